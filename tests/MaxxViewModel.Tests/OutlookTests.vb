''' <summary>
''' Reading Outlook's mail folders (OutlookHelper, EmailItem) through the Outlook stand-in, over
''' .msg files in a folder of the test's own.
''' </summary>
Public Class OutlookTests

    ''' <summary>
    ''' Writes one .msg file, creating its folder first. The body repeats the subject, and an
    ''' optional attachment holds only the bytes "%PDF-1.4".
    ''' </summary>
    Private Shared Sub WriteMessage(path As String, sender As String, recipient As String, subject As String, Optional headers As String = Nothing, Optional attachment As String = Nothing)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        Using email As New MsgKit.Email(New MsgKit.Sender(sender, sender), subject)
            email.Recipients.AddTo(recipient, recipient)
            email.BodyText = subject
            If headers IsNot Nothing Then email.TransportMessageHeadersText = headers
            If attachment IsNot Nothing Then email.Attachments.Add(New IO.MemoryStream(Text.Encoding.ASCII.GetBytes("%PDF-1.4")), attachment)
            email.Save(path)
        End Using
    End Sub

    ''' <summary>OutlookHelper attaches only to a running Outlook: a process of that name.</summary>
    Private Shared Function StartOutlook() As Process
        ' Copies /bin/sleep to a file named OUTLOOK in a new temp folder and runs it with 60. This
        ' gives a process named OUTLOOK that lives for 60 s; cp means it needs a Unix-like system.
        Dim program = IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "maxx-outlook-" & Guid.NewGuid().ToString("N"))).FullName, "OUTLOOK")
        Process.Start("cp", $"/bin/sleep {program}").WaitForExit()
        Return Process.Start(program, "60")
    End Function

    <Fact>
    Public Sub Outlook_MailsGetTheirContactsAddress()
        Dim store = IO.Path.Combine(IO.Path.GetTempPath(), "maxx-outlook-store-" & Guid.NewGuid().ToString("N"))
        ' The Outlook side reads the store path from OUTLOOK_STORE, laid out as store, mailbox,
        ' folder and .msg file.
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", store)
        ' Only the inbox mail carries transport headers and a PDF attachment; the sent mail has
        ' neither.
        WriteMessage(IO.Path.Combine(store, "anna@maxx.test", "Posteingang", "1.msg"), "Kunde@Example.com", MaxxSite.UserName, "Rechnung 7",
                     "Received: from mail.example.com" & vbCrLf & "Subject: Rechnung 7" & vbCrLf, "Rechnung 7.pdf")
        WriteMessage(IO.Path.Combine(store, "anna@maxx.test", "Gesendete Elemente", "2.msg"), MaxxSite.UserName, "Lieferant@Example.com", "Bestellung 8")

        Using outlookProcess = StartOutlook()
            Try
                Dim outlook As New OutlookHelper()
                ' One mailbox folder in the store gives exactly one root element.
                Dim mailbox = outlook.RootElements.Single()
                Dim inbox = mailbox.SubFolders.Single(Function(f) f.Name = "Posteingang")
                Dim sent = mailbox.SubFolders.Single(Function(f) f.Name = "Gesendete Elemente")
                ' The test writes no Gelöschte Elemente folder, yet it must exist and be flagged
                ' as deleted items.
                Assert.True(mailbox.SubFolders.Single(Function(f) f.Name = "Gelöschte Elemente").IsFolderDeletedItems)
                outlook.SelectedFolder = inbox
                inbox.RefreshEmailItems()
                sent.RefreshEmailItems()

                Dim received = inbox.EmailItems.Single()
                Assert.Equal(EmailItem.EmailDirection.Incoming, received.Direction)
                Assert.Equal("kunde@example.com", received.EmailAddress)
                Assert.Equal({"Rechnung 7.pdf"}, received.AttachmentItems.Select(Function(a) a.DisplayName))
                Dim outgoing = sent.EmailItems.Single()
                Assert.Equal(EmailItem.EmailDirection.Outgoing, outgoing.Direction)
                Assert.Equal("lieferant@example.com", outgoing.EmailAddress)
            Finally
                ' Killing in Finally stops the 60 s process even when an assertion fails.
                outlookProcess.Kill()
            End Try
        End Using
    End Sub
End Class
