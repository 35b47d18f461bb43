Imports System
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Application
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Media3D
Imports System.Windows.Media.TextFormatting
Imports System.Windows.Shell


Namespace POS.Touch
    
    <Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
    Partial Public Class TABLETMainView
        Inherits System.Windows.Controls.UserControl
        Implements System.Windows.Markup.IComponentConnector
        
        
        #ExternalSource("..\..\..\Views\TABLETVersion\TABLETMainView.xaml",15)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents MainViewBox As System.Windows.Controls.Viewbox
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Views\TABLETVersion\TABLETMainView.xaml",16)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents MainGrid As System.Windows.Controls.Grid
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Views\TABLETVersion\TABLETMainView.xaml",17)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents TABLETActiveViewModelPlaceholder As System.Windows.Controls.ContentControl
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Views\TABLETVersion\TABLETMainView.xaml",20)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents BonAbschlussFertigstellen As System.Windows.Controls.Grid
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Views\TABLETVersion\TABLETMainView.xaml",21)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents BonAbschlussFertigstellenPlaceholder As System.Windows.Controls.ContentControl
        
        #End ExternalSource
        
        Private _contentLoaded As Boolean
        
        '''<summary>
        '''InitializeComponent
        '''</summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
        Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
            If _contentLoaded Then
                Return
            End If
            _contentLoaded = true
            Dim resourceLocater As System.Uri = New System.Uri("/MIVETIA.POS.WPFLib32;component/views/tabletversion/tabletmainview.xaml", System.UriKind.Relative)
            
            #ExternalSource("..\..\..\Views\TABLETVersion\TABLETMainView.xaml",1)
            System.Windows.Application.LoadComponent(Me, resourceLocater)
            
            #End ExternalSource
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
         System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never),  _
         System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
         System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
         System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
        Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
            If (connectionId = 1) Then
                Me.MainViewBox = CType(target,System.Windows.Controls.Viewbox)
                Return
            End If
            If (connectionId = 2) Then
                Me.MainGrid = CType(target,System.Windows.Controls.Grid)
                Return
            End If
            If (connectionId = 3) Then
                Me.TABLETActiveViewModelPlaceholder = CType(target,System.Windows.Controls.ContentControl)
                Return
            End If
            If (connectionId = 4) Then
                Me.BonAbschlussFertigstellen = CType(target,System.Windows.Controls.Grid)
                Return
            End If
            If (connectionId = 5) Then
                Me.BonAbschlussFertigstellenPlaceholder = CType(target,System.Windows.Controls.ContentControl)
                Return
            End If
            Me._contentLoaded = true
        End Sub
    End Class
End Namespace
