' Takes a read-only snapshot of an Outlook mail item for binding. The constructor copies sender,
' subject, recipients, time and IDs, classifies the mail as incoming or outgoing, picks one
' lowercased counterpart address, keeps the filtered attachments and computes a German day group
' header. The MailItem itself is kept so that the body can be loaded lazily, the mail saved or
' deleted, and its conversation walked. GetConversationItems walks the conversation tree
' depth-first through AddConversionItems and wraps the other mails it finds in new EmailItems.
Imports System.Collections.ObjectModel
Imports Microsoft.Office.Interop.Outlook
Imports MIVETIA

Namespace Email
    Public Class EmailItem
        Inherits BindingObjectBase
        Private _mailItem As MailItem

        Private _SenderName As String
        Private _SenderEmailAddress As String
        Private _Subject As String
        Private _GroupHeader As String
        Private _Recipients As String
        Private _EmailDateTime As Date
        Private _EmailAddress As String
        Private _HasAttachments As Boolean
        Private _AttachmentItemsCollection As New ObservableCollection(Of AttachmentItem)
        ''' <summary>
        ''' Wraps the collection the constructor fills, so bindings see it read-only. This
        ''' initializer needs _AttachmentItemsCollection declared, and so initialised, above it.
        ''' </summary>
        Private _AttachmentItems As New ReadOnlyObservableCollection(Of AttachmentItem)(AttachmentItemsCollection)
        Private _EntryID As String
        Private _FolderName As String
        Private _ConversationID As String
        Private _Direction As EmailDirection
        Friend Sub New(mailItem As MailItem, folder As OutlookFolder)
            Me.New(mailItem, folder.Name)
        End Sub

        Friend Sub New(mailItem As MailItem, folderName As String)
            _mailItem = mailItem
            _SenderName = mailItem.SenderName
            _SenderEmailAddress = mailItem.SenderEmailAddress
            _Subject = mailItem.Subject
            Dim recipients As New List(Of String)
            Dim recipientEmailAddress As String = Nothing
            ' Every recipient's name is collected, but only the first recipient whose MAPI address
            ' property can be read supplies recipientEmailAddress. Later recipients are not
            ' queried once it is set.
            For Each recipient As Microsoft.Office.Interop.Outlook.Recipient In mailItem.Recipients
                recipients.Add(recipient.Name)
                If recipientEmailAddress Is Nothing Then
                    Dim pa = GetPropertyOrNothing(recipient.PropertyAccessor, "http://schemas.microsoft.com/mapi/proptag/0x39FE001E")
                    If pa IsNot Nothing Then
                        recipientEmailAddress = pa.ToString.ToLower()
                    End If
                End If
            Next
            ' Two recipients give "A; B"; none give an empty string.
            _Recipients = String.Join("; ", recipients)
            _EmailDateTime = mailItem.ReceivedTime
            _EntryID = mailItem.EntryID
            _ConversationID = mailItem.ConversationID
            _FolderName = folderName


            ' Convert.ToString turns a missing property (Nothing) into an empty string, so a mail
            ' that lacks this property, or has it empty, counts as outgoing.
            If String.IsNullOrEmpty(Convert.ToString(GetPropertyOrNothing(mailItem.PropertyAccessor, "http://schemas.microsoft.com/mapi/proptag/0x007D001E"))) Then
                _Direction = EmailDirection.Outgoing
                ' With several recipients, or none, EmailAddress stays Nothing for outgoing mail.
                If mailItem.Recipients.Count = 1 Then
                    _EmailAddress = recipientEmailAddress
                End If
            Else
                _Direction = EmailDirection.Incoming
                If mailItem.Sender IsNot Nothing Then

                    ' The address comes from the sender entry according to its type: the primary
                    ' SMTP address for Exchange users and distribution lists, and Address for SMTP
                    ' entries. Other types or empty values leave EmailAddress as Nothing.
                    Select Case mailItem.Sender.AddressEntryUserType
                        Case OlAddressEntryUserType.olExchangeUserAddressEntry
                            Dim exchangeUser As ExchangeUser = mailItem.Sender.GetExchangeUser
                            If exchangeUser Is Nothing Then Exit Select
                            If String.IsNullOrEmpty(exchangeUser.PrimarySmtpAddress) Then Exit Select
                            _EmailAddress = exchangeUser.PrimarySmtpAddress.ToLower
                        Case OlAddressEntryUserType.olExchangeDistributionListAddressEntry
                            Dim distributionList As ExchangeDistributionList = mailItem.Sender.GetExchangeDistributionList()
                            If distributionList Is Nothing Then Exit Select
                            If String.IsNullOrEmpty(distributionList.PrimarySmtpAddress) Then Exit Select
                            _EmailAddress = distributionList.PrimarySmtpAddress.ToLower
                        Case OlAddressEntryUserType.olSmtpAddressEntry
                            If Not String.IsNullOrEmpty(mailItem.Sender.Address) Then
                                _EmailAddress = mailItem.Sender.Address.ToLower
                            End If
                        Case Else
                    End Select
                End If
            End If


            For Each attachement As Attachment In mailItem.Attachments
                ' OLE attachments and those whose MAPI property reads 4 are skipped. A missing
                ' property gives Nothing, which Convert.ToInt32 turns into 0, so such attachments
                ' are kept.
                If attachement.Type = OlAttachmentType.olOLE OrElse Convert.ToInt32(GetPropertyOrNothing(attachement.PropertyAccessor, "http://schemas.microsoft.com/mapi/proptag/0x37140003")) = 4 Then
                    Continue For
                End If
                AttachmentItemsCollection.Add(New AttachmentItem(attachement))
            Next

            ' Counted after filtering, so a mail with only skipped attachments reports False.
            _HasAttachments = AttachmentItems.Count > 0

            ' Must follow the assignment of _EmailDateTime, which GetGroupHeader reads. The header
            ' is fixed at construction and does not move as days pass.
            _GroupHeader = GetGroupHeader()

        End Sub

        ''' <summary>
        ''' Turns a COMException, which GetProperty raises for instance when the property is not
        ''' set, into Nothing. Other exception types still propagate.
        ''' </summary>
        Private Shared Function GetPropertyOrNothing(accessor As PropertyAccessor, schemaName As String) As Object
            Try
                Return accessor.GetProperty(schemaName)
            Catch ex As System.Runtime.InteropServices.COMException
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Mails from before this week's Monday get "Letzte Woche", "Vorletzte Woche" or "Älter"
        ''' (last week, week before last, older) by their day distance to that Monday. Mails from
        ''' this week get "Heute", "Gestern", "Vorgestern" (today, yesterday, day before yesterday),
        ''' or else the weekday name in the current culture.
        ''' </summary>
        Private Function GetGroupHeader() As String
            GetGroupHeader = Nothing

            Dim dateTemp As Date = EmailDateTime.Date
            ' Goes back to Monday: DayOfWeek runs from Sunday=0 to Saturday=6, and (d - 1 + 7) Mod
            ' 7 is the number of days since Monday. Wednesday gives 2; Sunday gives 6, reaching
            ' the Monday before.
            Dim dateStartOfWeek As Date = Today.AddDays(-1 * ((CInt(Today.DayOfWeek) - 1 + 7) Mod 7)).Date


            If dateTemp < dateStartOfWeek Then
                ' dayDiff is at least 1 here. A mail from the day before this week's Monday gives
                ' 1 (last week), one from eight days before gives 8 (week before last), and 15 or
                ' more days counts as older.
                Dim dayDiff As Long = DateDiff(DateInterval.Day, dateTemp, dateStartOfWeek)
                If dayDiff >= 0 AndAlso dayDiff <= 7 Then
                    Return "Letzte Woche"
                ElseIf dayDiff >= 8 AndAlso dayDiff <= 14 Then
                    Return "Vorletzte Woche"
                Else
                    Return "Älter"
                End If


            Else

                ' Counts from today, not from Monday. A mail dated after today gives a negative
                ' difference and shows its weekday name.
                Select Case DateDiff(DateInterval.Day, dateTemp, Today)
                    Case 0
                        Return "Heute"
                    Case 1
                        Return "Gestern"
                    Case 2
                        Return "Vorgestern"
                    Case Else
                        Return dateTemp.ToString("dddd")
                End Select
            End If
        End Function


        Public ReadOnly Property SenderName() As String
            Get
                Return _SenderName
            End Get
        End Property

        Public ReadOnly Property SenderEmailAddress() As String
            Get
                Return _SenderEmailAddress
            End Get
        End Property

        Public ReadOnly Property Subject() As String
            Get
                Return _Subject
            End Get
        End Property

        Public ReadOnly Property GroupHeader() As String
            Get
                Return _GroupHeader
            End Get
        End Property

        Public ReadOnly Property Recipients() As String
            Get
                Return _Recipients
            End Get
        End Property

        Public ReadOnly Property EmailDateTime() As Date
            Get
                Return _EmailDateTime
            End Get
        End Property

        Public ReadOnly Property EmailAddress() As String
            Get
                Return _EmailAddress
            End Get
        End Property

        Public ReadOnly Property HasAttachments() As Boolean
            Get
                Return _HasAttachments
            End Get
        End Property

        Private ReadOnly Property AttachmentItemsCollection() As ObservableCollection(Of AttachmentItem)
            Get
                Return _AttachmentItemsCollection
            End Get
        End Property

        Public ReadOnly Property AttachmentItems() As ReadOnlyObservableCollection(Of AttachmentItem)
            Get
                Return _AttachmentItems
            End Get
        End Property

        Public ReadOnly Property EntryID() As String
            Get
                Return _EntryID
            End Get
        End Property

        Public ReadOnly Property FolderName() As String
            Get
                Return _FolderName
            End Get
        End Property

        Friend ReadOnly Property ConversationID() As String
            Get
                Return _ConversationID
            End Get
        End Property

        Public ReadOnly Property Direction() As EmailDirection
            Get
                Return _Direction
            End Get
        End Property

        ''' <summary>
        ''' Starts at each root item, or at this mail alone when there are no roots. One dictionary
        ''' and one visited list are shared across the walk, so each EntryID is added and expanded
        ''' at most once. This mail and mails in the folder whose EntryID is
        ''' folderDeletedItemsEntryID are left out.
        ''' </summary>
        Public Function GetConversationItems(folderDeletedItemsEntryID As String) As IEnumerable(Of EmailItem)
            Dim conversationCollection As New Dictionary(Of String, EmailItem)
            Dim visitedEntries As New List(Of String)
            Dim rootItems As SimpleItems = _mailItem.GetConversation().GetRootItems()

            If rootItems.Count > 0 Then
                For Each Item As Object In rootItems
                    AddConversionItems(Item, conversationCollection, visitedEntries, folderDeletedItemsEntryID)

                Next
            Else
                AddConversionItems(_mailItem, conversationCollection, visitedEntries, folderDeletedItemsEntryID)
            End If

            Return conversationCollection.Values

        End Function

        ''' <summary>
        ''' Non-MailItem entries are ignored together with their children, and an already visited
        ''' EntryID ends the branch. An excluded mail is not added, but its children are still
        ''' visited, so replies below it are still found.
        ''' </summary>
        Private Sub AddConversionItems(item As Object, conversationCollection As Dictionary(Of String, EmailItem), visitedEntries As List(Of String), folderDeletedItemsEntryID As String)
            Dim mail As MailItem = TryCast(item, MailItem)
            If mail Is Nothing Then Exit Sub
            If visitedEntries.Contains(mail.EntryID) Then Exit Sub


            visitedEntries.Add(mail.EntryID)
            If conversationCollection.ContainsKey(mail.EntryID) = False AndAlso (EntryID.Equals(mail.EntryID) = False) Then
                Dim folderName As String = Nothing
                Dim InDeletedItemsFolder As Boolean = False
                If mail.Parent IsNot Nothing Then
                    Dim folder = TryCast(mail.Parent, Microsoft.Office.Interop.Outlook.Folder)
                    ' If the parent is not a Folder, folderName stays Nothing and the mail counts
                    ' as not deleted, so it is added.
                    If folder IsNot Nothing Then
                        folderName = folder.Name
                        InDeletedItemsFolder = folder.EntryID.Equals(folderDeletedItemsEntryID)
                    End If


                End If
                If InDeletedItemsFolder = False Then
                    conversationCollection.Add(mail.EntryID, New EmailItem(mail, folderName))
                End If


            End If
            Dim ChildItems As SimpleItems = mail.GetConversation().GetChildren(mail)
            If ChildItems.Count > 0 Then
                For Each ChildItem As Object In ChildItems
                    AddConversionItems(ChildItem, conversationCollection, visitedEntries, folderDeletedItemsEntryID)
                Next
            End If
        End Sub
        Private _body As String = Nothing
        ''' <summary>
        ''' Read from Outlook on first access and then cached. TrimEmptyLines returns String.Empty
        ''' rather than Nothing for an empty body, so even then Outlook is read only once.
        ''' </summary>
        Public ReadOnly Property Body() As String
            Get
                If _body Is Nothing Then
                    _body = TrimEmptyLines(_mailItem.Body)
                End If
                Return _body
            End Get
        End Property


        ''' <summary>
        ''' Emails start unselected, unlike attachments.
        ''' </summary>
        Private _isSelected As Boolean = False
        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                SetProperty(_isSelected, value, NameOf(IsSelected))
            End Set
        End Property

        ''' <summary>
        ''' Writes the mail to path in Outlook's .msg format.
        ''' </summary>
        Public Sub Save(path As String)
            _mailItem.SaveAs(path, OlSaveAsType.olMSG)
        End Sub

        ''' <summary>
        ''' Collapses each run of blank lines into one. Environment.NewLine becomes LF before
        ''' splitting, and lines are trimmed of CR, LF and spaces but not tabs. AppendLine re-adds
        ''' the newlines, so the result ends with one. For example, the lines "a", "", "", "  b  "
        ''' become "a", "", "b". Since lineContainsText starts True, a leading blank run also keeps
        ''' one empty line.
        ''' </summary>
        Private Shared Function TrimEmptyLines(text As String) As String
            If String.IsNullOrEmpty(text) Then Return String.Empty
            Dim lines As String() = text.Replace(Environment.NewLine, vbLf).Split(vbLf.ToCharArray)
            Dim b As New System.Text.StringBuilder(text.Length)
            Dim lineContainsText As Boolean = True
            For Each line As String In lines
                Dim tmp As String = line.Trim(ControlChars.Cr, ControlChars.Lf, " "c)
                If String.IsNullOrEmpty(tmp) Then
                    If lineContainsText Then
                        b.AppendLine()
                    End If
                    lineContainsText = False
                Else
                    lineContainsText = True
                    b.AppendLine(tmp)
                End If
            Next
            Return b.ToString
        End Function


        Public Enum EmailDirection
            Incoming
            Outgoing
        End Enum

        Public Sub Delete()
            _mailItem.Delete()
        End Sub
    End Class
End Namespace
