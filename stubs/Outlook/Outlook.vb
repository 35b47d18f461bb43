' Stand-in for Microsoft Outlook and its interop assembly (a host program that is not here): only
' the members that the view models' Email classes call. The mail store is a folder tree on disk, by default
' <temp>/outlook-store or the folder named by the environment variable OUTLOOK_STORE: each folder
' is a mail folder and each .msg file in it a mail item, read with the served MsgReader; the
' folders at the top are the mailboxes. Deleting moves the file to the first mailbox's
' "Gelöschte Elemente" folder. There is no Outlook window, so ActiveExplorer returns Nothing.

Namespace Microsoft.Office.Interop.Outlook
    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
    End Enum

    Public Enum OlItemType
        olMailItem = 0
    End Enum

    Public Enum OlSaveAsType
        olMSG = 3
    End Enum

    Public Enum OlAttachmentType
        olByValue = 1
        olEmbeddeditem = 5
        olOLE = 6
    End Enum

    Public Enum OlAddressEntryUserType
        olExchangeUserAddressEntry = 0
        olExchangeDistributionListAddressEntry = 1
        olSmtpAddressEntry = 30
    End Enum

    Public Class Application
        Private ReadOnly _root As String

        Public Sub New()
            _root = If(Environment.GetEnvironmentVariable("OUTLOOK_STORE"), Path.Combine(Path.GetTempPath(), "outlook-store"))
            Directory.CreateDirectory(_root)
        End Sub

        Public Function GetNamespace(type As String) As [NameSpace]
            ' The type argument is ignored here, while Outlook accepts only "MAPI".
            Return New [NameSpace](_root)
        End Function

        Public Function ActiveExplorer() As Explorer
            Return Nothing
        End Function
    End Class

    Public Class [NameSpace]
        Private ReadOnly _root As String

        Friend Sub New(root As String)
            _root = root
        End Sub

        Public ReadOnly Property Folders As IEnumerable(Of Folder)
            Get
                Return From d In Directory.GetDirectories(_root) Order By d Select New Folder(d, Me)
            End Get
        End Property

        Public Function GetDefaultFolder(folderType As OlDefaultFolders) As Folder
            ' The folderType argument is ignored, so every call gets the deleted-items folder,
            ' while Outlook returns the default folder of the type asked for.
            Return New Folder(DeletedItemsPath, Me)
        End Function

        Friend ReadOnly Property DeletedItemsPath As String
            Get
                Dim mailbox = If(Directory.GetDirectories(_root).OrderBy(Function(d) d).FirstOrDefault(), Path.Combine(_root, "Postfach"))
                Dim result = Path.Combine(mailbox, "Gelöschte Elemente")
                Directory.CreateDirectory(result)
                Return result
            End Get
        End Property

        ''' <summary>Every mail of the store, for conversations.</summary>
        Friend Function AllMailItems() As IEnumerable(Of MailItem)
            Return From f In Directory.GetFiles(_root, "*.msg", SearchOption.AllDirectories)
                   Select New MailItem(f, New Folder(Path.GetDirectoryName(f), Me))
        End Function
    End Class

    Public Class Folder
        Private ReadOnly _path As String
        Private ReadOnly _nameSpace As [NameSpace]

        Friend Sub New(path As String, [nameSpace] As [NameSpace])
            _path = path
            _nameSpace = [nameSpace]
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Path.GetFileName(_path)
            End Get
        End Property

        Public ReadOnly Property EntryID As String
            Get
                ' The folder's full path serves as its ID here, while Outlook gives an opaque hex
                ' string.
                Return _path
            End Get
        End Property

        Public ReadOnly Property DefaultItemType As OlItemType = OlItemType.olMailItem

        Public ReadOnly Property Folders As IEnumerable(Of Folder)
            Get
                Return From d In Directory.GetDirectories(_path) Order By d Select New Folder(d, _nameSpace)
            End Get
        End Property

        Public ReadOnly Property Items As IEnumerable(Of Object)
            Get
                ' Each call builds a new 0-based list of MailItem, unlike Outlook's live Items
                ' collection, whose indexes start at 1.
                Return (From f In Directory.GetFiles(_path, "*.msg") Order By f Select New MailItem(f, Me)).ToList()
            End Get
        End Property

        Friend ReadOnly Property [NameSpace] As [NameSpace]
            Get
                Return _nameSpace
            End Get
        End Property
    End Class

    Public Class Explorer
        Public ReadOnly Property CurrentFolder As Folder
        Public ReadOnly Property Selection As New Selection
    End Class

    Public Class Selection
        Private ReadOnly _items As New List(Of Object)

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>1-based, as in Outlook.</summary>
        Public Function Item(index As Integer) As Object
            Return _items(index - 1)
        End Function
    End Class

    Public Class PropertyAccessor
        Private ReadOnly _values As New Dictionary(Of String, Object)

        Friend Sub SetProperty(tag As String, value As Object)
            _values("http://schemas.microsoft.com/mapi/proptag/" & tag) = value
        End Sub

        Public Function GetProperty(schemaName As String) As Object
            Dim value As Object = Nothing
            ' A property that was never set gives Nothing here, while Outlook raises an error for
            ' a missing property.
            _values.TryGetValue(schemaName, value)
            Return value
        End Function
    End Class

    Public Class MailItem
        Private ReadOnly _path As String

        Friend Sub New(path As String, parent As Folder)
            _path = path
            Me.Parent = parent
            Using message As New Storage.Message(path, FileAccess.Read)
                SenderName = message.Sender?.DisplayName
                SenderEmailAddress = message.Sender?.Email
                If Not String.IsNullOrEmpty(SenderEmailAddress) Then
                    Sender = New AddressEntry With {.Address = SenderEmailAddress, .AddressEntryUserType = OlAddressEntryUserType.olSmtpAddressEntry}
                End If
                Subject = message.Subject
                Body = message.BodyText
                ' This holds the conversation topic, while Outlook's ConversationID is a separate
                ' ID string, so here any mails with equal topics share one conversation.
                ConversationID = message.ConversationTopic
                Dim received = If(message.ReceivedOn, message.SentOn)
                If received.HasValue Then ReceivedTime = received.Value.LocalDateTime
                PropertyAccessor.SetProperty("0x007D001E", message.TransportMessageHeaders)
                Recipients = New Recipients(From r In message.Recipients Select New Recipient(r.DisplayName, r.Email))
                For Each item In message.Attachments
                    Dim attachment = TryCast(item, Storage.Attachment)
                    If attachment IsNot Nothing Then
                        Attachments.Add(New Attachment(attachment.FileName, attachment.Data, OlAttachmentType.olByValue, attachment.IsInline))
                    Else
                        Dim embedded = TryCast(item, Storage.Message)
                        If embedded IsNot Nothing Then
                            Using content As New MemoryStream
                                embedded.Save(content)
                                Attachments.Add(New Attachment(embedded.FileName, content.ToArray(), OlAttachmentType.olEmbeddeditem, False))
                            End Using
                        End If
                    End If
                Next
            End Using
        End Sub

        Public ReadOnly Property SenderName As String
        Public ReadOnly Property SenderEmailAddress As String
        Public ReadOnly Property Sender As AddressEntry
        Public ReadOnly Property Subject As String
        Public ReadOnly Property Body As String
        Public ReadOnly Property ReceivedTime As Date
        Public ReadOnly Property ConversationID As String
        Public ReadOnly Property Recipients As Recipients
        Public ReadOnly Property Attachments As New List(Of Attachment)
        Public ReadOnly Property PropertyAccessor As New PropertyAccessor
        Public ReadOnly Property Parent As Object

        Public ReadOnly Property EntryID As String
            Get
                Return _path
            End Get
        End Property

        ''' <summary>The mails of the store with the same conversation topic, all as roots.</summary>
        Public Function GetConversation() As Conversation
            Dim folder = DirectCast(Parent, Folder)
            Return New Conversation(From m In folder.NameSpace.AllMailItems() Where m.ConversationID = ConversationID Select CObj(m))
        End Function

        Public Sub SaveAs(path As String, type As OlSaveAsType)
            ' The type argument is ignored and the .msg file is copied as it is, while Outlook
            ' writes the format asked for.
            File.Copy(_path, path, True)
        End Sub

        Public Sub Delete()
            Dim deletedItems = DirectCast(Parent, Folder).NameSpace.DeletedItemsPath
            If Path.GetDirectoryName(_path) = deletedItems Then
                File.Delete(_path)
            Else
                File.Move(_path, Path.Combine(deletedItems, $"{Guid.NewGuid()}.msg"))
            End If
        End Sub
    End Class

    Public Class Recipients
        Inherits List(Of Recipient)

        Friend Sub New(items As IEnumerable(Of Recipient))
            ' This is a 0-based List, unlike Outlook's Recipients collection, which is indexed
            ' from 1.
            MyBase.New(items)
        End Sub
    End Class

    Public Class Recipient
        Friend Sub New(name As String, email As String)
            Me.Name = name
            PropertyAccessor.SetProperty("0x39FE001E", email)
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property PropertyAccessor As New PropertyAccessor
    End Class

    Public Class AddressEntry
        Public Property Address As String
        Public Property AddressEntryUserType As OlAddressEntryUserType

        ''' <summary>The stand-in has no Exchange server.</summary>
        Public Function GetExchangeUser() As ExchangeUser
            Return Nothing
        End Function

        Public Function GetExchangeDistributionList() As ExchangeDistributionList
            Return Nothing
        End Function
    End Class

    Public Class ExchangeUser
        Public Property PrimarySmtpAddress As String
    End Class

    Public Class ExchangeDistributionList
        Public Property PrimarySmtpAddress As String
    End Class

    Public Class Attachment
        Private ReadOnly _content As Byte()

        Friend Sub New(displayName As String, content As Byte(), type As OlAttachmentType, isInline As Boolean)
            Me.DisplayName = displayName
            _content = content
            Me.Type = type
            ' PR_ATTACH_FLAGS: 4 marks an inline (MHTML) attachment.
            PropertyAccessor.SetProperty("0x37140003", If(isInline, 4, 0))
        End Sub

        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property Type As OlAttachmentType
        Public ReadOnly Property PropertyAccessor As New PropertyAccessor

        Public Sub SaveAsFile(path As String)
            File.WriteAllBytes(path, _content)
        End Sub
    End Class

    Public Class Conversation
        Private ReadOnly _items As List(Of Object)

        Friend Sub New(items As IEnumerable(Of Object))
            _items = items.ToList()
        End Sub

        Public Function GetRootItems() As SimpleItems
            Return New SimpleItems(_items)
        End Function

        Public Function GetChildren(item As Object) As SimpleItems
            ' This always gives an empty list, while Outlook returns the items under the given
            ' one.
            Return New SimpleItems(New List(Of Object))
        End Function
    End Class

    Public Class SimpleItems
        Inherits List(Of Object)

        Friend Sub New(items As IEnumerable(Of Object))
            MyBase.New(items)
        End Sub
    End Class
End Namespace
