Namespace Document
Public Class EmailDocumentCreationItem
   Inherits DocumentCreationItem

   Public Sub New(name As String, emailDateTime As DateTime?, overwriteIfExists As Boolean, isAttachement As Boolean)
      MyBase.New(name, emailDateTime, overwriteIfExists, isAttachement)

   End Sub

   ''' <summary>
   ''' Replaces the content set by the base constructor. Throws MIVETIAException if the file is
   ''' missing or unreadable.
   ''' </summary>
   Public Sub LoadContentFromFile(path As String)
      MyBase._fileContent = ReadFileContent(path)
   End Sub

End Class

End Namespace
