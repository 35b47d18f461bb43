' Backs a document properties view: it edits the keywords, product references and contact
' references of `DocumentProperties.CurrentDocument`, then saves the document or closes the view.
' Product and contact search and detail lookups are not done here but through shared delegates
' that the host program assigns before the commands are used. The search commands resolve the
' delegate's result to a list item and add it to the current document. The info commands read an
' item's IDs from `DocumentListViewModel` and show a dialog. Closing asks for confirmation while
' the document is new or modified, and the close event disposes `DocumentProperties`.
Imports System.Windows

Namespace ViewModel.Document
Public Class PropertiesViewModel
    Inherits ViewModelBase

#Region "Declarations"
    ''' <summary>
    ''' Optional window handle, passed as the final argument to every product and contact info
    ''' dialog; it stays Nothing when the caller supplies none.
    ''' </summary>
    Private _faktMainWindow_hWnd As IntPtr? = Nothing
    ''' <summary>
    ''' Delegation für die Produktsuche in FAKTURA. Die Produktsuche muss in FAKTURA implementiert werden,
    ''' da sie von der Datenbank abhängig ist.
    ''' </summary>
    Public Shared Property GetProduktInfoDelegate As GetProduktInfo = Nothing
    ''' <summary>
    ''' Shared delegates are static, so one assignment serves every instance; while a delegate is
    ''' Nothing, the command that depends on it shows an error instead of running.
    ''' </summary>
    Public Delegate Function GetProduktInfo() As DataContracts.ProduktInfo

    Public Shared Property GetProduktInfoByIDDelegate As GetProduktInfoByID = Nothing
    Public Delegate Function GetProduktInfoByID(ByVal id As Integer) As ProduktPropertiesInfo

    ''' <summary>
    ''' Wraps the by-ID delegate and never throws. A missing delegate or a failing call is shown to
    ''' the user and yields Nothing, so `ProduktInfoDelegate` falls back to a minimal dialog.
    ''' </summary>
    Private Function GetProduktByID(ByVal id As Integer) As ProduktPropertiesInfo
        Try
            If GetProduktInfoByIDDelegate Is Nothing Then Throw New MIVETIAException("Produktinformationen in diesem Programm nicht möglich.")

            Return GetProduktInfoByIDDelegate.Invoke(id)
        Catch ex As Exception
            ShowException(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Delegation für die Adresssuche in FAKTURA. Die Adresssuche muss in FAKTURA implementiert werden,
    ''' da sie von der Datenbank abhängig ist.
    ''' </summary>
    Public Shared Property GetKontaktInfoDelegate As GetKontaktInfo = Nothing
    Public Delegate Function GetKontaktInfo() As DataContracts.KontaktInfo

    Public Shared Property GetKontaktInfoByIDDelegate As GetKontaktInfoByID = Nothing
    Public Delegate Function GetKontaktInfoByID(ByVal id As Integer) As KontaktPropertiesInfo

    ''' <summary>
    ''' Same contract as `GetProduktByID`: errors are shown here and reported as Nothing, and
    ''' `KontaktInfoDelegate` then builds a fallback dialog from the list entry.
    ''' </summary>
    Private Function GetKontaktByID(ByVal id As Integer) As KontaktPropertiesInfo
        Try
            If GetKontaktInfoByIDDelegate Is Nothing Then Throw New MIVETIAException("Kontaktinformationen in diesem Programm nicht möglich.")

            Return GetKontaktInfoByIDDelegate.Invoke(id)
        Catch ex As Exception
            ShowException(ex)
            Return Nothing
        End Try
    End Function

#End Region

#Region "ViewModels"
    ''' <summary>
    ''' Both references are set only in the constructor. Info commands read from
    ''' `_DocumentListViewModel`, while search, save and keyword edits go through
    ''' `_DocumentProperties`.
    ''' </summary>
    Private _DocumentListViewModel As DocumentListViewModel = Nothing
    Private _DocumentProperties As DocumentPropertiesViewModel
#End Region

#Region "Properties"
    ''' <summary>Holt die DocumentListeViewModel</summary>
    ''' <value>The DocumentListViewModel</value>
    ''' <returns>Das Model</returns>
    Public ReadOnly Property DocumentListViewModel As DocumentListViewModel
        Get
            Return _DocumentListViewModel
        End Get
    End Property

    ''' <summary>Holt die DocumentPropertiesViewModel</summary>
    ''' <value>The DocumentProperties</value>
    ''' <returns>Das Model</returns>
    Public ReadOnly Property DocumentProperties As DocumentPropertiesViewModel
        Get
            Return _DocumentProperties
        End Get
    End Property

    ''' <summary>Holt oder setzt das Command zum Entfernen einer Kategorie</summary>
    ''' <value>The RemoveKategorieCommand</value>
    ''' <returns>Das Command</returns>
    Public Property RemoveKategorieCommand As Command = New Command(AddressOf RemoveKategorieDelegate)

    ''' <summary>Holt oder setzt das Command zum Entfernen eines Produkts</summary>
    ''' <value>The RemoveProduktDokumentCommand</value>
    ''' <returns>Das Command</returns>
    Public Property RemoveProduktDokumentCommand As Command = New Command(AddressOf RemoveProduktDokumentDelegate)

    ''' <summary>Holt oder setzt das Command zum Entfernen eines Kontakts</summary>
    ''' <value>The RemoveKontaktDokumentCommand</value>
    ''' <returns>Das Command</returns>
    Public Property RemoveKontaktDokumentCommand As Command = New Command(AddressOf RemoveKontaktDokumentDelegate)

    ''' <summary>Holt oder setzt das Kontakt-Info Command</summary>
    ''' <value>The KontaktInfoCommand</value>
    ''' <returns>Das Command</returns>
    Public Property KontaktInfoCommand As Command = New Command(AddressOf KontaktInfoDelegate)

    ''' <summary>Holt oder setzt das Produkt-Info Command</summary>
    ''' <value>The ProduktInfoCommand</value>
    ''' <returns>Das Command</returns>
    Public Property ProduktInfoCommand As Command = New Command(AddressOf ProduktInfoDelegate)

    ''' <summary>
    ''' Holds the keyword picked in the selector until `SelectionCommited` moves it onto the
    ''' document.
    ''' </summary>
    Private _currentKeyword As Taxonomy.KeywordItem = Nothing
    ''' <summary>Holt oder setzt die CurrentKeyword.</summary>
    ''' <value>The CurrentKeyword</value>
    ''' <returns>Ein KeywordItem</returns>
    Public Property CurrentKeyword As Taxonomy.KeywordItem
        Get
            Return _currentKeyword
        End Get
        Set(ByVal value As Taxonomy.KeywordItem)
            ' Routed through the base class's `SetProperty`, so the binding sees the reset to
            ' Nothing in `SelectionKeyWordCommitted`.
            SetProperty(_currentKeyword, value, "CurrentKeyword")
        End Set
    End Property

    ''' <summary>Holt die Breite der RemoveColumn-Spalte auf den Eigenschaften-Seiten</summary>
    ''' <value>The RWColWidth</value>
    ''' <returns>Die Breite der Spalte</returns>
    ''' <remarks>Diese Property wird als Bindung in verschiedenen XAML-Dateien verwendet,
    ''' damit die Spalte überall die gleiche Breite hat.</remarks>
    Public ReadOnly Property RWColWidth As GridLength
        Get
            ' With `GridUnitType.Auto` the numeric value 0 is ignored, so every bound column sizes
            ' to its content.
            Return New GridLength(0, GridUnitType.Auto)
        End Get
    End Property
#End Region

#Region "Commands"
    ''' <summary>Holt oder setzt das Auswahl übernommen Command</summary>
    ''' <value>The SelectionCommited</value>
    ''' <returns>Das Command</returns>
    Public Property SelectionCommited As Command(Of C1.WPF.PropertyChangedEventArgs(Of Object))

    ''' <summary>Holt oder setzt das Close Command</summary>
    ''' <value>The CloseCommand</value>
    ''' <returns>Das Command</returns>
    Public Property CloseCommand As Command

    ''' <summary>Holt oder setzt das Save Command</summary>
    ''' <value>The SaveCommand</value>
    ''' <returns>Das Command</returns>
    Public Property SaveCommand As Command

    ''' <summary>Holt oder setzt das ArtikelSuche Command</summary>
    ''' <value>The ArtikelSucheCommand</value>
    ''' <returns>Das Command</returns>
    Public Property ArtikelSucheCommand As Command

    ''' <summary>Holt oder setzt das KontaktSuche Command</summary>
    ''' <value>The KontaktSucheCommand</value>
    ''' <returns>Das Command</returns>
    Public Property KontaktSucheCommand As Command
#End Region

#Region "Implementations"
    ''' <summary>
    ''' `DocumentPropertiesViewModel` must already hold a `CurrentDocument` before the commands run,
    ''' because those handlers dereference it without a null check.
    ''' </summary>
    Public Sub New(ByVal DocumentPropertiesViewModel As DocumentPropertiesViewModel, ByVal DocumentListViewModel As DocumentListViewModel, ByVal FaktMainWindow_hWnd As IntPtr?)
        _DocumentProperties = DocumentPropertiesViewModel
        _DocumentListViewModel = DocumentListViewModel
        _faktMainWindow_hWnd = FaktMainWindow_hWnd

        'Übernehmen Command initialisieren
        SelectionCommited = New Command(Of C1.WPF.PropertyChangedEventArgs(Of Object))(AddressOf SelectionKeyWordCommitted)

        CloseCommand = New Command(AddressOf CloseDelegate)
        SaveCommand = New Command(AddressOf SaveDelegate)
        ArtikelSucheCommand = New Command(AddressOf GetProdukt)
        KontaktSucheCommand = New Command(AddressOf GetKontakt)

    End Sub

    ''' <summary>
    ''' Errors from `Close` are shown rather than propagated to the command source.
    ''' </summary>
    Private Sub CloseDelegate()
        Try
            Me.Close(True)
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    Private Sub SelectionKeyWordCommitted(ByVal e As C1.WPF.PropertyChangedEventArgs(Of Object))
        Try
            ' A commit without a selected keyword is a no-op.
            If CurrentKeyword Is Nothing Then Return
            Me.DocumentProperties.CurrentDocument.AddKeyword(CurrentKeyword)
            ' Clearing the selection after adding means a repeated commit returns at the guard
            ' above instead of adding the same keyword again.
            CurrentKeyword = Nothing
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    ''' <summary>Führt die Speicherung des Dokuments aus</summary>
    Private Async Sub SaveDelegate()

        Try
            ' `Save` is awaited inside the Try, so a failure after the await still reaches
            ' `ShowException` instead of escaping the Async Sub.
            Dim save = Await Me.DocumentProperties.Save()
            Dim result = save

            'Prüfen, ob eine Erfassungsfehler vorliegt
            If result.Infos.Count > 0 Then

                ' Any entry in `Infos` opens the error dialog, even when `Completed` is also true;
                ' both branches can run for one save.
                Dim errorDialog As New PropertiesErrorViewModel(result)
                UIFunction.ShowDialog(errorDialog, "maxx")

                ' After errors the current document is dropped, so the unsaved-changes prompt in
                ' `PropertiesViewModel_Closing` no longer fires for it.
                Me.DocumentProperties.CurrentDocument = Nothing
            End If

            'Wenn gespeichert, die Properties-View schließen
            If result.Completed Then
                ' The view closes only when the save reports completion; otherwise it stays open
                ' for correction.
                Close(False)
            End If
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disposing here ties the lifetime of `DocumentProperties` to this view, so the instance must
    ''' not be reused after the close event.
    ''' </summary>
    Private Sub PropertiesViewModel_CloseEvent(sender As Object, e As CloseEventArgs) Handles Me.CloseEvent

        If Not Me.DocumentProperties Is Nothing Then
            Me.DocumentProperties.Dispose()
        End If
    End Sub

    Private Sub RemoveKategorieDelegate()
        Try
            ' The keyword arrives through the command's `Parameter`, set by the bound row; an
            ' exception from the removal is shown to the user.
            Dim keyword As Taxonomy.KeywordItem = RemoveKategorieCommand.Parameter
            Me.DocumentProperties.CurrentDocument.RemoveKeyword(keyword)

        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    Private Sub RemoveProduktDokumentDelegate()
        ' Null parameters, non-`ReferenceValue` parameters and values not in the list are all
        ' ignored silently.
        If RemoveProduktDokumentCommand.Parameter IsNot Nothing Then
            Dim referenceValue As List.ReferenceValue = TryCast(RemoveProduktDokumentCommand.Parameter, List.ReferenceValue)
            If referenceValue IsNot Nothing Then
                ' The value is removed only if the document's product references contain it.
                If Me.DocumentProperties.CurrentDocument.ProduktReferenceValues.Contains(referenceValue) Then
                    Me.DocumentProperties.CurrentDocument.ProduktReferenceValues.Remove(referenceValue)
                End If
            End If
        End If
    End Sub

    Private Sub RemoveKontaktDokumentDelegate()
        ' Mirrors the product removal, acting on `KontaktReferenceValues`.
        If RemoveKontaktDokumentCommand.Parameter IsNot Nothing Then
            Dim referenceValue As List.ReferenceValue = TryCast(RemoveKontaktDokumentCommand.Parameter, List.ReferenceValue)
            If referenceValue IsNot Nothing Then
                If Me.DocumentProperties.CurrentDocument.KontaktReferenceValues.Contains(referenceValue) Then
                    Me.DocumentProperties.CurrentDocument.KontaktReferenceValues.Remove(referenceValue)
                End If
            End If
        End If
    End Sub

    Private Sub PropertiesViewModel_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        'Wenn nicht gespeichert und modifiziert, fragen!
        If Not Me.DocumentProperties Is Nothing Then
            If Not Me.DocumentProperties.CurrentDocument Is Nothing Then
                ' An `Id` of 0 counts as never saved, so a new document prompts even without
                ' `HasChanges`; a saved, unchanged document closes without asking.
                If Me.DocumentProperties.CurrentDocument.Id = 0 OrElse Me.DocumentProperties.CurrentDocument.HasChanges Then
                    ' Any answer other than Yes sets `Cancel` and keeps the view open.
                    If System.Windows.MessageBox.Show("Wollen Sie wirklich ohne Speichern beenden?", "maxx", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then
                        e.Cancel = True
                    End If
                End If
            End If
        End If
    End Sub
#End Region

#Region "Async"
    Private Async Sub GetProdukt()
        Try
            ' The delegate runs the host's product search; a Nothing result means the user picked
            ' nothing and ends the command quietly.
            If GetProduktInfoDelegate Is Nothing Then Throw New MIVETIAException("Produktsuche in diesem Programm nicht möglich.")
            Dim produktInfo = GetProduktInfoDelegate.Invoke
            If produktInfo Is Nothing Then Exit Sub
            ' The info is resolved through the product library of
            ' `DocumentProperties.ListViewModel`, not `DocumentListViewModel`, and only a non-null
            ' item is added to the document.
            Dim listitem As List.CustomListItem = Await Me.DocumentProperties.ListViewModel.ProduktLibrary.GetOrCreateListItemAsync(produktInfo)
            If listitem IsNot Nothing Then
                DocumentProperties.CurrentDocument.AddProdukt(listitem)
            End If
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    Private Async Sub GetKontakt()
        Try
            ' The contact counterpart of `GetProdukt`, using the contact search delegate and
            ' `KontaktLibrary`.
            If GetKontaktInfoDelegate Is Nothing Then Throw New MIVETIAException("Kontaktsuche in diesem Programm nicht möglich.")
            Dim adressinfo = GetKontaktInfoDelegate.Invoke
            If adressinfo Is Nothing Then Exit Sub
            Dim listitem As List.CustomListItem = Await Me.DocumentProperties.ListViewModel.KontaktLibrary.GetOrCreateListItemAsync(adressinfo)
            If listitem IsNot Nothing Then
                DocumentProperties.CurrentDocument.AddKontakt(listitem)
            End If
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    Private Async Sub KontaktInfoDelegate()
        Try
            ' The command parameter is handed to the list's contact library to load the stored
            ' contact info.
            Dim adressItem As DataContracts.KontaktInfo = Await Me.DocumentListViewModel.KontaktLibrary.GetKontaktInfoAsync(KontaktInfoCommand.Parameter)

            If adressItem IsNot Nothing Then
                ' A null or zero `FaktAdressenId` skips the dialog and falls through to the info
                ' message below. For example, an ID of 0 shows the message, while 42 leads to a
                ' lookup of contact 42.
                If adressItem.FaktAdressenId IsNot Nothing AndAlso adressItem.FaktAdressenId <> 0 Then
                    Dim kontaktInfo As KontaktPropertiesInfo = GetKontaktByID(adressItem.FaktAdressenId)
                    ' If the lookup yields Nothing, the dialog still opens, using only the ID and
                    ' title from the list entry. When the delegate is missing, the user therefore
                    ' sees the error first and then this reduced dialog.
                    If kontaktInfo IsNot Nothing Then
                        UIFunction.ShowDialog(New KontaktInfoViewModel(kontaktInfo), "Kontakt-Info", False, String.Empty, Nothing, Nothing, Nothing, Me._faktMainWindow_hWnd)
                    Else
                        Dim kontaktInfoVieModel As New KontaktInfoViewModel(New KontaktPropertiesInfo With {.FaktAdressenId = adressItem.FaktAdressenId, .Title = adressItem.Title})
                        UIFunction.ShowDialog(kontaktInfoVieModel, "Kontakt-Info", False, String.Empty, Nothing, Nothing, Nothing, Me._faktMainWindow_hWnd)
                    End If
                    ' Leaving here keeps the message below for contacts without a usable ID.
                    Exit Sub
                End If
            End If
            MaxxClient.UIFunction.ShowMessageBoxInfo("Öffnen nicht möglich, da der Kontakt aus worxx stammt.")
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    Private Async Sub ProduktInfoDelegate()
        Try
            ' Product counterpart of `KontaktInfoDelegate`: the item's `FaktArtikelId` selects
            ' between the full lookup, the reduced dialog and the info message.
            Dim artikelItem As DataContracts.ProduktInfo = Await Me.DocumentListViewModel.ProduktLibrary.GetProduktInfoAsync(ProduktInfoCommand.Parameter)

            If artikelItem IsNot Nothing Then
                If artikelItem.FaktArtikelId IsNot Nothing AndAlso artikelItem.FaktArtikelId <> 0 Then

                    ' `GetProduktByID` has already shown any error, so a Nothing here only selects
                    ' the fallback dialog built from the article ID and title.
                    Dim produktInfo As ProduktPropertiesInfo = GetProduktByID(artikelItem.FaktArtikelId)
                    If produktInfo IsNot Nothing Then
                        UIFunction.ShowDialog(New ProduktInfoViewModel(produktInfo), "Produkt-Info", False, String.Empty, Nothing, Nothing, Nothing, Me._faktMainWindow_hWnd)
                    Else
                        Dim produktInfoVieModel As New ProduktInfoViewModel(New ProduktPropertiesInfo With {.FaktArtikelId = artikelItem.FaktArtikelId, .Title = artikelItem.Title})
                        UIFunction.ShowDialog(produktInfoVieModel, "Produkt-Info", False, String.Empty, Nothing, Nothing, Nothing, Me._faktMainWindow_hWnd)
                    End If
                    Exit Sub
                End If
            End If
            ' Reached only when no article was found or its ID is null or 0.
            MaxxClient.UIFunction.ShowMessageBoxInfo("Öffnen nicht möglich, da das Produkt aus worxx stammt.")
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

#End Region

End Class
End Namespace
