' Gives COM callers a reset of the shared helper, a standalone check of the stored notification
' flag, and a file logger. NotificationIsEnabled first initialises either the SQL Server or the
' JET database from the passed DTO. It then reads the same settings key as the shared helper and
' returns False when the value is empty or the flag is off. WriteLog adds one time-stamped line
' per call.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
<Guid("9A27F76B-F77E-4029-8422-D93287BE20CB"), _
ClassInterface(ClassInterfaceType.AutoDual), _
ComVisible(True)>
Public Class MaxxBoxxHelper32

    Private Const _strFilePath As String = "C:\temp\maxx\maxxDLL_Log.txt"

    Public Sub ResetMaxxBoxx()
        MaxxBoxxHelper.Current.ResetMaxxBoxx()
    End Sub

    Public Function NotificationIsEnabled(setting32_DTO As Data.Settings32_DTO) As Boolean
        Dim settings32 As New Data.Settings32
        ' Initialisation happens before the settings read below; settings32 itself is not used
        ' after this branch.
        If setting32_DTO.UseSQLServer Then
            settings32.InitialzeSQLDatabase(
                setting32_DTO.SQLServerName,
                setting32_DTO.SQLUserName,
                setting32_DTO.SQLUserPassword,
                setting32_DTO.SQLDatabaseName,
                setting32_DTO.SQLDatabaseNameBenutzer,
                setting32_DTO.BenutzerID)
        Else
            settings32.InitialzeJETDatabase(setting32_DTO.JETFileName,
                                            setting32_DTO.BenutzerID,
                                            setting32_DTO.JETFileNameBenutzer)
        End If

        Dim strValue As String = Data.DataAccess32.GetMaxxBoxxUserSettings($"{"maxxboxx"}{"Settings"}")

        If Not String.IsNullOrEmpty(strValue) Then
            Dim maxxBoxx As Boxx.MaxxBoxxSetting = Boxx.MaxxBoxxSetting.FromJsonString(strValue)
            If maxxBoxx.NotificationIsEnabled Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function


    Public Shared Sub WriteLog(Message As String, Optional Details As Boolean = False)
        ' The True argument opens the file for appending. Details adds the managed thread ID and
        ' the current task ID, which prints empty when the code is not running inside a task.
        Using w As IO.StreamWriter = New IO.StreamWriter(_strFilePath, True)
            If Details Then
                w.WriteLine(String.Format("{0}: Message={1} - ManagedThreadId={2}, Task.CurrentId={3}", Now.ToString("HH:mm:ss.fff"), Message, System.Threading.Thread.CurrentThread.ManagedThreadId, Threading.Tasks.Task.CurrentId))
            Else
                w.WriteLine(String.Format("{0}: Message={1}", Now.ToString("HH:mm:ss.fff"), Message))
            End If
        End Using
    End Sub


End Class
