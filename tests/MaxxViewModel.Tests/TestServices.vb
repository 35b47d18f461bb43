''' <summary>
''' What the host (Fakt32 through DocumentListDataService) hands the document list: its
''' settings, user settings and address book, here held in memory.
''' </summary>
Public Class TestDataService
    Implements IDocumentListDataService(Of Object)

    ''' <summary>
    ''' Settings stays Nothing unless a test assigns it.
    ''' </summary>
    Public Property Settings As ConfigurationSettings Implements IDataService.Settings
    ''' <summary>Lohn: its temp folder is not the one the Fakt host's tests clear.</summary>
    Public Property ProgramKey As ProgramKey = ProgramKey.Lohn Implements IDataService.ProgramKey
    ''' <summary>
    ''' Each instance gets a fresh Guid, so every data service presents its own database identity.
    ''' </summary>
    Public Property DatabaseGuid As Guid = Guid.NewGuid() Implements IDataService.DatabaseGuid
    Public Property UserSettings As IUserSettingsDocumentList = New TestUserSettings Implements IDocumentListDataService.UserSettings
    Public Property CurrentKontakt As KontaktInfo Implements IDocumentListDataService.CurrentKontakt
    Public Property CurrentProdukt As ProduktInfo Implements IDocumentListDataService.CurrentProdukt
    Public Property CurrentBeleg As BelegInfo Implements IDocumentListDataService.CurrentBeleg
    Public Property IsMaxxBoxx As Boolean Implements IDocumentListDataService.IsMaxxBoxx
    ''' <summary>
    ''' ClientSettings and Dispatcher have no setter and no initializer, so they always return
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property ClientSettings As Object Implements IDocumentListDataService(Of Object).ClientSettings
    Public ReadOnly Property Dispatcher As Dispatcher Implements IDocumentListDataService.Dispatcher

    ''' <summary>The host's addresses by e-mail address.</summary>
    Public ReadOnly Property Addresses As New Dictionary(Of String, KontaktInfo)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The event is declared for the interface but nothing here raises it.
    ''' </summary>
    Public Event SelectedParameterChanged As EventHandler(Of EventArgs) Implements IDocumentListDataService.SelectedParameterChanged

    ''' <summary>
    ''' Returns an already completed task, so awaiting initialization finishes at once.
    ''' </summary>
    Public Function InitializeAsync() As Task Implements IDataService.InitializeAsync
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' This method and the booking-period getters below report no selected parameters, no current
    ''' month or year and no possible years. Empty sequences and Nothing stand for these cases.
    ''' </summary>
    Public Function GetSelectedParameterPropertyNames() As IEnumerable(Of String) Implements IDocumentListDataService.GetSelectedParameterPropertyNames
        Return {}
    End Function

    Public Function GetAktuellesBuchungsMonat() As Integer? Implements IDocumentListDataService.GetAktuellesBuchungsMonat
        Return Nothing
    End Function

    Public Function GetAktuellesBuchungsJahr() As Integer? Implements IDocumentListDataService.GetAktuellesBuchungsJahr
        Return Nothing
    End Function

    Public Function GetMoeglicheBuchungsJahre() As IEnumerable(Of Integer) Implements IDocumentListDataService.GetMoeglicheBuchungsJahre
        Return {}
    End Function

    Public Function GetMoeglicheWirtschaftsJahre() As IEnumerable(Of Integer) Implements IDocumentListDataService.GetMoeglicheWirtschaftsJahre
        Return {}
    End Function

    Public Function GetWirtschaftsjahrBeginntMitMonat() As Integer? Implements IDocumentListDataService.GetWirtschaftsjahrBeginntMitMonat
        Return Nothing
    End Function

    ''' <summary>
    ''' TryGetValue leaves kontakt as Nothing for an unknown address, so the task completes with
    ''' Nothing rather than faulting. A Nothing address throws, since Dictionary rejects null keys.
    ''' </summary>
    Public Function GetKontaktInfoByEmailAddressAsync(emailAddress As String) As Task(Of KontaktInfo) Implements IDocumentListDataService.GetKontaktInfoByEmailAddressAsync
        Dim kontakt As KontaktInfo = Nothing
        Addresses.TryGetValue(emailAddress, kontakt)
        Return Task.FromResult(kontakt)
    End Function

    Public Function UpdateKontaktEmailAddressAsync(kontaktInfo As KontaktInfo, emailAddress As String) As Task Implements IDocumentListDataService.UpdateKontaktEmailAddressAsync
        ' The indexer adds the address or overwrites it. An address already mapped to another
        ' contact is moved to kontaktInfo. Later lookups through GetKontaktInfoByEmailAddressAsync
        ' see the change.
        Addresses(emailAddress) = kontaktInfo
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Holds nothing that needs releasing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

''' <summary>
''' Plain auto-properties; each user setting starts as Nothing until code under test writes it.
''' </summary>
Public Class TestUserSettings
    Implements IUserSettingsDocumentList

    Public Property DeleteSourceFileIsChecked As Boolean? Implements IUserSettingsDocumentList.DeleteSourceFileIsChecked
    Public Property EmailAddOption As Integer? Implements IUserSettingsDocumentList.EmailAddOption
    Public Property MaxxBoxxSettingJsonString As String Implements IUserSettingsDocumentList.MaxxBoxxSettingJsonString
End Class

''' <summary>
''' The user's answers: every question is answered with Answer; errors are collected.
''' </summary>
Public Class TestMessageService
    Implements IMessageService

    ''' <summary>
    ''' Answer defaults to True. A test sets it to False to decline every question.
    ''' </summary>
    Public Property Answer As Boolean = True
    Public ReadOnly Property Questions As New List(Of String)
    Public ReadOnly Property Errors As New List(Of String)

    Public Function ShowYesNoMessageBox(message As String) As Boolean Implements IMessageService.ShowYesNoMessageBox
        Questions.Add(message)
        Return Answer
    End Function

    ''' <summary>
    ''' Answer widens from Boolean to Boolean?, so this never returns Nothing: a cancel answer
    ''' cannot happen here.
    ''' </summary>
    Public Function ShowYesNoCancelMessageBox(message As String) As Boolean? Implements IMessageService.ShowYesNoCancelMessageBox
        Questions.Add(message)
        Return Answer
    End Function

    ''' <summary>
    ''' Errors are recorded, not shown, so a test can assert on their texts.
    ''' </summary>
    Public Sub ShowErrorMessageBox(message As String) Implements IMessageService.ShowErrorMessageBox
        Errors.Add(message)
    End Sub

    ''' <summary>
    ''' Only the exception's message is kept.
    ''' </summary>
    Public Sub ShowException(ex As Exception) Implements IMessageService.ShowException
        Errors.Add(ex.Message)
    End Sub

    ''' <summary>
    ''' Information messages are dropped without being recorded.
    ''' </summary>
    Public Sub ShowInfoMessageBox(message As String) Implements IMessageService.ShowInfoMessageBox
    End Sub

    ''' <summary>The folder the user picks in the save dialogs.</summary>
    Public Property Folder As String = IO.Path.GetTempPath()

    ''' <summary>
    ''' Accepts the suggested name inside Folder without asking. For example, a suggested
    ''' "Brief.docx" becomes the file Brief.docx in the temp folder.
    ''' </summary>
    Public Function ShowSaveFileDialog(initialFileName As String) As String Implements IMessageService.ShowSaveFileDialog
        Return IO.Path.Combine(Folder, initialFileName)
    End Function

    ''' <summary>
    ''' Returns Folder directly, as if the user picked it.
    ''' </summary>
    Public Function ShowFolderBrowserDialog() As String Implements IMessageService.ShowFolderBrowserDialog
        Return Folder
    End Function
End Class
