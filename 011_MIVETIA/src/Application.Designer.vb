Option Strict On
Option Explicit On



Friend Class Application
    Inherits Global.System.Windows.Application
    
    <Global.System.Diagnostics.DebuggerHidden()>  _
    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Dim Value As New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
            Return Value
        End Get
    End Property
End Class
