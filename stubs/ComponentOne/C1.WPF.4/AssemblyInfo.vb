' Stand-in for ComponentOne C1.WPF.4: XAML namespace of the controls.

<Assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF")>
