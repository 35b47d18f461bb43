Imports System.Windows

''' <summary>
''' Supplies the styles, templates and converters of Style/Style.xaml to each view. The host is no
''' WPF application, so there are no application resources: every view and window merges them itself.
''' </summary>
Public NotInheritable Class ThemeManager

    Public Const StyleUri As String = "pack://application:,,,/MIVETIA.MaxxClient;component/Style/Style.xaml"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The program whose screens are shown (the list sets FaktWPF).
    ''' </summary>
    Public Shared Property ProgrammKey As DataContracts.ProgramKey

    Public Shared Sub GenerateTheme(ByVal element As FrameworkElement)
        ' Without an Application the pack:// scheme is registered only once PackUriHelper is touched.
        Dim packScheme As String = System.IO.Packaging.PackUriHelper.UriSchemePack
        Dim styleUri As New Uri(ThemeManager.StyleUri, UriKind.Absolute)
        If element.Resources.MergedDictionaries.Any(Function(d) styleUri.Equals(d.Source)) Then Return
        element.Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = styleUri})
    End Sub

End Class
