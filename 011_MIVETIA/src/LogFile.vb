' Appends timestamped lines or the current call stack to a log file at a fixed path, and
' serialises all writers through one shared lock.
Imports System.IO
Imports System.Threading

Public NotInheritable Class LogFile

    Private Const _strFilePath As String = "C:\DalvoVel\POSLog.txt"

    Private Shared ReadOnly _objLock As New Object()

    Public Shared Sub Write(Message As String, Optional Details As Boolean = False)
        SyncLock _objLock
        Using writer As New StreamWriter(_strFilePath, True)
            Dim strLine As String
            If Details Then
                ' Details adds the managed thread id and Task.CurrentId, which is empty outside a
                ' task.
                strLine = String.Format("{0}: Message={1} - ManagedThreadId={2}, Task.CurrentId={3}", Now.ToString("HH:mm:ss.fff"), Message, Thread.CurrentThread.ManagedThreadId, Task.CurrentId)
            Else
                strLine = String.Format("{0}: Message={1}", Now.ToString("HH:mm:ss.fff"), Message)
            End If
            writer.WriteLine(strLine)
        End Using
        End SyncLock
    End Sub

    Public Shared Sub WriteCallstack()
        SyncLock _objLock
        Using writer As New StreamWriter(_strFilePath, True)
            ' True captures file names and line numbers when symbol files are available.
            Dim objStackTrace As New StackTrace(True)
            writer.WriteLine(objStackTrace.ToString())
        End Using
        End SyncLock
    End Sub

End Class
