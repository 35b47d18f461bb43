Option Strict On
Option Explicit On

Imports System.Windows

Namespace POS.Touch
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
Partial Public Class WiederaufnahmeView
    Inherits System.Windows.Controls.UserControl
    Implements Global.System.Windows.Markup.IComponentConnector, Global.System.Windows.Markup.IStyleConnector
    
    '''<summary>
    '''DataGridVorhandenePos Name-Feld.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Verschieben in die Code-Behind-Datei.
    '''</remarks>
    Friend WithEvents DataGridVorhandenePos As Global.System.Windows.Controls.DataGrid
    
    '''<summary>
    '''DataGridUebername Name-Feld.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Verschieben in die Code-Behind-Datei.
    '''</remarks>
    Friend WithEvents DataGridUebername As Global.System.Windows.Controls.DataGrid
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/MIVETIA.POS.WPFLib32;component/views/parkbereich/wiederaufnahmeview.xaml", Global.System.UriKind.Relative)
        
        #ExternalSource("C:\BTRSource\MIVETIA.POS.WPFLib\MIVETIA.POS.WPFLib32\Views\Parkbereich\WiederaufnahmeView.xaml",1)
        Global.System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.DataGridVorhandenePos = CType(target,Global.System.Windows.Controls.DataGrid)
            Return
        End If
        If (connectionId = 3) Then
            Me.DataGridUebername = CType(target,Global.System.Windows.Controls.DataGrid)
            Return
        End If
        Me._contentLoaded = true
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Sub System_Windows_Markup_IStyleConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IStyleConnector.Connect
        If (connectionId = 2) Then
            Dim eventSetter As Global.System.Windows.EventSetter = New Global.System.Windows.EventSetter()
            eventSetter.Event = Global.System.Windows.UIElement.MouseUpEvent
            eventSetter.Handler = New Global.System.Windows.Input.MouseButtonEventHandler(AddressOf Me.ItemVorhanden_MouseUp)
            CType(target,Global.System.Windows.Style).Setters.Add(eventSetter)
        End If
        If (connectionId = 4) Then
            Dim eventSetter As Global.System.Windows.EventSetter = New Global.System.Windows.EventSetter()
            eventSetter.Event = Global.System.Windows.UIElement.MouseUpEvent
            eventSetter.Handler = New Global.System.Windows.Input.MouseButtonEventHandler(AddressOf Me.ItemUebernahme_MouseUp)
            CType(target,Global.System.Windows.Style).Setters.Add(eventSetter)
        End If
    End Sub
End Class
End Namespace
