' Keeps per-document scratch files under the system temp folder, in an rzamaxx subfolder chosen by
' the program key. Initialize must run first with a key other than None, because every lookup
' without an explicit key goes through GetTempPath, which throws until then. Each document gets
' its own directory named by a GUID in "N" form, and the directory is created when its path is
' first asked for. ClearTempData deletes a whole program folder in the background.
Imports System.IO
Imports MIVETIA.MaxxClient.DataContracts

Namespace Document
''' <summary>
''' Stellt den DocumentCache dar
''' </summary>
Public NotInheritable Class DocumentCache

#Region "Empty Constructor"
   Private Sub New() : End Sub
#End Region

#Region "Initialize"
   ''' <summary>
   ''' Initialisiert den DocumentCache
   ''' </summary>
   Public Shared Sub Initialize(programKey As ProgramKey)
      If programKey = ProgramKey.None Then
         Throw New InvalidOperationException("programKey 'None' is not allowed.")
      End If

      DocumentCache.ProgramKey = programKey
   End Sub
#End Region

#Region "ProgramKey"
   Private Shared Property ProgramKey As ProgramKey = ProgramKey.None
#End Region

   Private Shared ReadOnly Property SyncLockObjectClearOldSessionData As New Object()


   Private Shared Function GetTempPath() As String
      ' None is the initial value of ProgramKey, so this catches a call made before Initialize.
      If DocumentCache.ProgramKey = ProgramKey.None Then
         Throw New InvalidOperationException("DocumentCache is not initialized.")
      End If

      Return GetTempPath(DocumentCache.ProgramKey)
   End Function

   Private Shared Function GetDocumentTempPath(document As DocumentItem) As String
      ' An unsaved document (Id 0) that carries a creation item is keyed by the creation item's
      ' UniqueId, so it lands in the same folder that GetDocumentTempFileName(Guid) uses for that
      ' GUID.
      If document.Id = 0 AndAlso (Not document.DocumentCreationItem Is Nothing) Then
         Return GetDocumentTempPath(document.DocumentCreationItem.UniqueId)
      Else

         Return GetDocumentTempPath(document.UniqueId)
      End If
   End Function

   Private Shared Function GetDocumentTempPath(uniqueId As Guid) As String
      Dim path = System.IO.Path.Combine(GetTempPath(), uniqueId.ToString("N"))
      If Not Directory.Exists(path) Then
         Directory.CreateDirectory(path)
      End If
      Return path
   End Function

   Public Shared Function GetDocumentTempFileName(document As DocumentItem) As String
      If document.Id = 0 AndAlso (Not document.DocumentCreationItem Is Nothing) Then
         Return Path.Combine(GetDocumentTempPath(document), String.Format("{0:N}.tmp", document.DocumentCreationItem.UniqueId))
      Else
         ' Example: ContentVersion "3" gives content_v3.tmp and an empty version gives
         ' content.tmp, so each version of one document gets its own file in the shared folder.
         If String.IsNullOrEmpty(document.ContentVersion) Then
            Return Path.Combine(GetDocumentTempPath(document), "content.tmp")
         Else
            Return Path.Combine(GetDocumentTempPath(document), String.Format("content_v{0}.tmp", document.ContentVersion))
         End If
      End If
   End Function

   Public Shared Function GetDocumentTempFileName(uniqueId As Guid) As String
      Return Path.Combine(GetDocumentTempPath(uniqueId), String.Format("{0:N}.tmp", uniqueId))
   End Function

   Private Shared Function GetTempPath(programKey As ProgramKey) As String
      Select Case programKey
         Case DataContracts.ProgramKey.Worxx
            Return Path.Combine(Path.GetTempPath(), "rzamaxx", "worxx")
         Case DataContracts.ProgramKey.Fakt
            Return Path.Combine(Path.GetTempPath(), "rzamaxx", "fakt")
         Case DataContracts.ProgramKey.Lohn
            Return Path.Combine(Path.GetTempPath(), "rzamaxx", "lohn")
         Case Else
            Return Path.Combine(Path.GetTempPath(), "rzamaxx", programKey.ToString().ToLowerInvariant())
      End Select
   End Function

   Public Shared Sub ClearTempData(programKey As ProgramKey)
      Task.Run(Sub()
                  ' The lock serializes clears started close together. The task is not returned,
                  ' so callers neither wait for the deletion nor see its errors, which are caught
                  ' here.
                  SyncLock SyncLockObjectClearOldSessionData
                     Dim directoryInfo As New System.IO.DirectoryInfo(GetTempPath(programKey))

                     If Not directoryInfo.Exists Then Exit Sub
                     Try
                        directoryInfo.Delete(recursive:=True)
                     Catch ex As Exception

                     End Try
                  End SyncLock
               End Sub)

   End Sub


End Class

End Namespace
