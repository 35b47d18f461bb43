Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Document
''' <summary>
''' Holds the name, bytes and document date of a file or e-mail to upload. Every instance gets a new
''' UniqueId.
''' </summary>
Public Class DocumentCreationItem
   Protected Sub New(name As String, emailDateTime As DateTime?, overwriteIfExists As Boolean, isAttachement As Boolean)
      Me._OverwriteIfExists = overwriteIfExists
      If emailDateTime.HasValue Then
         Me._DocumentDate = emailDateTime.Value.Date
      End If
      ' Attachments keep the given name. An e-mail gets a sanitized name with ".msg" appended.
      If isAttachement Then
         Me._FileName = name
      Else
         ' Name für Email konfigurieren

         Dim fileName = FileNameHelper.GetValidFileName(name)

         If String.IsNullOrEmpty(fileName) Then
            ' Used when no valid name remains, e.g. "Email 31.12.2007". With no date the date part
            ' is empty.
            fileName = String.Format("Email {0:dd.MM.yyyy}", emailDateTime)
         End If
         ' Truncated before ".msg" is added, so the full name is at most 104 characters. Only one
         ' trailing dot is then removed.
         If fileName.Length > 100 Then
            fileName = fileName.Substring(0, 100)
         End If
         If fileName.EndsWith(".") Then
            fileName = fileName.Substring(0, fileName.Length - 1)
         End If

         Me._FileName = String.Format("{0}.msg", fileName)
      End If
   End Sub

   Friend Sub New(fileName As String, fileContent As Byte(), overwriteIfExists As Boolean)
      Me._FileName = fileName
      Me._fileContent = fileContent
      Me._OverwriteIfExists = overwriteIfExists
   End Sub

   Friend Sub New(path As String, overwriteIfExists As Boolean)
      ' The file is read first, so a missing file throws before any date is looked at.
      Me.New(System.IO.Path.GetFileName(path), ReadFileContent(path), overwriteIfExists)

      Dim fileInfo As New System.IO.FileInfo(path)
      ' The last-write date is the default. An image's capture date replaces it when one can be
      ' read.
      Me._DocumentDate = fileInfo.LastWriteTime.Date

      ' EXIF-Tag 36867 [0x9003] für Bilder auswerten, sofern als Datum vorhanden
      ' https://exiv2.org/tags.html    ( http://exif.org/Exif2-2.PDF )
      ' https://www.exif.org/Exif2-2.PDF
      Dim extension = System.IO.Path.GetExtension(path)
      If Not String.IsNullOrEmpty(extension) Then
         Select Case extension.ToLower()
            Case ".bmp", ".gif", ".jpg", ".jpeg", ".png", ".tiff"
               ' Any failure (missing tag, unreadable image, unparsable text) is swallowed and the
               ' last-write date stays.
               Try
                  Using image As System.Drawing.Image = System.Drawing.Image.FromFile(path)
                     Dim propItem As System.Drawing.Imaging.PropertyItem = image.GetPropertyItem(36867)
                     Dim dateString = System.Text.Encoding.UTF8.GetString(propItem.Value) ' 2007:12:31 17:45:24 0
                     ' '2004:05:10 18:03:00
                     ' https://stackoverflow.com/questions/3256990/how-to-add-or-update-an-exif-property-on-an-image-file-using-net-system-drawing
                     '36867 [9003.H] - DateTimeOriginal [Exif IFD] The date and time when the original image data was generated. For a DSC the date and time the picture was taken. Used with DateTime and OffsetTimeOriginal tags. The format is YYYY:MM:DD HH:MM:SS with time shown in 24-hour format, and the date and time separated by one blank character. When the date and time are unknown, all the character spaces except colons (":") should be filled with blank characters, or else left blank. The character string length is 20 Bytes including NULL for termination. When the field is left blank, it is treated as unknown.
                     Dim imageDateTime = DateTime.Parse((New Regex(":")).Replace(dateString, "-", 2))
                     Me._DocumentDate = imageDateTime.Date
                  End Using
               Catch ex As Exception
               End Try

            Case Else
               ' nothing to do
         End Select
      End If
   End Sub

   Protected Shared Function ReadFileContent(path As String) As Byte()
      ' Only IOException is wrapped into MIVETIAException. Other exceptions, such as
      ' UnauthorizedAccessException, propagate unchanged.
      If Not File.Exists(path) Then
         Throw New MIVETIAException(String.Format("Datei '{0}' nicht gefunden.", path))
      End If
      Try
         Return IO.File.ReadAllBytes(path)
      Catch ex As IO.IOException
         Throw New MIVETIAException(String.Format("Öffnen der Datei '{0}' nicht möglich (Systemmeldung: {1}).", path, ex.Message))
      End Try
   End Function

   Public ReadOnly Property FileName As String

   Protected _fileContent As Byte()
   Public ReadOnly Property FileContent As Byte()
      Get
         Return _fileContent
      End Get
   End Property


   Public ReadOnly Property OverwriteIfExists As Boolean

   Public ReadOnly Property DocumentDate As DateTime?

   Public ReadOnly Property UniqueId As Guid = Guid.NewGuid()
End Class

End Namespace
