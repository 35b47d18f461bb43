' Keeps the ordered list of navigation buttons for the touch till and decides which buttons are
' shown. Initialize stores the till settings and the button assignments and then filters
' visibility. InitializeAdminModus instead stores lookup lists and gives each button one fresh
' selection item. Turning AdminModus on inserts a single "+" button and shows every button;
' turning it off removes that button and filters again. Any change to the list renumbers each
' button's Index to its position.
Imports System.ComponentModel

Namespace POS.Touch

    Public Class NavigationsButtonsCollection
        Inherits ObjectCollection(Of INavigationsButton)
        Implements INavigationsButtonsCollection

        ''' <summary>
        ''' Set only by Initialize. Filtering reads BelegkreisID from the settings object, not from
        ''' this copy.
        ''' </summary>
        Private _lngAktuellerBelegkreisID As Long

        Private _objEinstellungenKassa As IEinstellungenKassa
        ''' <summary>
        ''' Must be set by Initialize or InitializeAdminModus before filtering outside admin mode,
        ''' because its Count is read there.
        ''' </summary>
        Private _objKassaDataItems As IEnumerable(Of INavigationsButtonKassaDataItem)

#Region "Admin"
        Private _booAdminModus As Boolean = False
        ''' <summary>
        ''' Kept so that AddNavigationsButton can build selection items for new buttons the same way
        ''' InitializeAdminModus does.
        ''' </summary>
        Private _objFiliallager As IEnumerable(Of IFiliallager)
        Private _objBelegkreise As IEnumerable(Of IKassaBelegkreis)
#End Region

        Sub New()
            ' Renumbering after every add, insert or remove keeps each Index equal to the button's
            ' list position.
            AddHandler Me.CollectionChanged, AddressOf Me.KollektionChanged
        End Sub

        Public Sub Initialize(EinstellungenKassa As IEinstellungenKassa, KassaDataItems As IEnumerable(Of INavigationsButtonKassaDataItem)) Implements INavigationsButtonsCollection.Initialize
            _lngAktuellerBelegkreisID = EinstellungenKassa.BelegkreisID
            OnPropertyChanged(NameOf(AktuellerBelegkreisID))
            _objEinstellungenKassa = EinstellungenKassa
            _objKassaDataItems = KassaDataItems
            ' Runs last because filtering reads both fields stored just above.
            CheckButtonsVisibility()
        End Sub
        Private Sub SetButtonVisibility(Button As INavigationsButton, IsVisible As Boolean)
            ' Visibility is set through the concrete class, so every button in the list must be a
            ' NavigationsButton or the cast throws.
            CType(Button, NavigationsButton).SetVisibility(IsVisible)
        End Sub

#Region "Admin-Modus"
        Public Sub InitializeAdminModus(KassaDataItems As IEnumerable(Of INavigationsButtonKassaDataItem), Filiallager As IEnumerable(Of IFiliallager), Belegkreise As IEnumerable(Of IKassaBelegkreis)) Implements INavigationsButtonsCollection.InitializeAdminModus
            _objKassaDataItems = KassaDataItems
            _objFiliallager = Filiallager
            _objBelegkreise = Belegkreise
            ' Clear followed by Add leaves each button with exactly one selection item.
            For Each Button In Me
                Button.KassenAuswahl.Clear()
                Dim i As New NavigationsButtonKassaItem(KassaDataItems, Filiallager, Belegkreise, Button.ID)
                Button.KassenAuswahl.Add(i)
            Next
        End Sub

        Public Property AdminModus As Boolean Implements INavigationsButtonsCollection.AdminModus
            Get
                Return _booAdminModus
            End Get
            Set(value As Boolean)
                ' Setting the same value again raises no event and leaves the list untouched.
                If _booAdminModus <> value Then
                    _booAdminModus = value
                    OnPropertyChanged(NameOf(AdminModus))
                    OnAdminModusChanged()
                End If
            End Set
        End Property

        Public ReadOnly Property AktuellerBelegkreisID As Long Implements INavigationsButtonsCollection.AktuellerBelegkreisID
            Get
                Return _lngAktuellerBelegkreisID
            End Get
        End Property

        Private Sub OnAdminModusChanged()
            ' This is a deferred query, so each Count or First call below re-reads the current
            ' list.
            Dim AdminButtonHinzufuegen = Me.Where(Function(b) b.Type = NavigationsButtonType.ButtonHinzufuegen)
            If Me.AdminModus Then
                If AdminButtonHinzufuegen.Count = 0 Then
                    ' Insert at Count - 1 puts "+" before the last button. With no buttons it
                    ' goes in at index 0.
                    Dim AddButton As New NavigationsButton With {.Type = NavigationsButtonType.ButtonHinzufuegen, .Text = "+"}
                    'Schaltfläche +:
                    Insert(If(Me.Count > 0, Me.Count - 1, 0), AddButton)
                End If
            Else
                If AdminButtonHinzufuegen.Count > 0 Then
                    Remove(AdminButtonHinzufuegen.First)
                End If
            End If
            ' Runs in both directions, so leaving admin mode hides again any buttons the settings
            ' do not allow.
            CheckButtonsVisibility()
        End Sub

        Private Sub CheckButtonsVisibility()
            ' In admin mode, or when there are no assignments, every button is shown. Only
            ' otherwise is each button checked against its own assignments.
            If AdminModus Then
                For Each Button In Me
                    SetButtonVisibility(Button, True)
                Next
                Return
            Else
                If _objKassaDataItems.Count = 0 Then
                    For Each Button In Me
                        SetButtonVisibility(Button, True)
                    Next
                    Return
                End If
            End If

            For Each Button In Me
                ' A button with no assignments stays visible. Otherwise it is shown if any
                ' assignment matches the till's FiliallagerID, and failing that only if one
                ' matches its BelegkreisID. Example: assignment (Filiallager 2, Belegkreis 7) with
                ' settings Filiallager 3, Belegkreis 7 shows the button; with Belegkreis 8 it is
                ' hidden.
                Dim ButtonDaten = _objKassaDataItems.Where(Function(i) i.NavigationsButtonID.Equals(Button.ID))
                If ButtonDaten.Count = 0 Then
                    SetButtonVisibility(Button, True)
                Else

                    If ButtonDaten.Where(Function(i) i.FiliallagerID.Equals(_objEinstellungenKassa.FiliallagerID)).Count <> 0 Then
                        'Filiallager-Treffer:
                        SetButtonVisibility(Button, True)
                    Else
                        SetButtonVisibility(Button, ButtonDaten.Where(Function(i) i.BelegkreisID.Equals(_objEinstellungenKassa.BelegkreisID)).Count > 0)
                    End If
                End If
            Next
        End Sub

        Public Sub AddNavigationsButton(Button As INavigationsButton) Implements INavigationsButtonsCollection.AddNavigationsButton
            If Not Me.AdminModus Then
                Throw New InvalidOperationException("AddNavigationsButton nur im Admin-Modus möglich.")
            End If
            ' New buttons go just before the "+" button, so [A, B, +, C] plus D gives [A, B, D, +,
            ' C]. First throws if there is no "+" button in the list.
            Dim BeforeButtonAdd = Me.IndexOf(Me.Where(Function(b) b.Type = NavigationsButtonType.ButtonHinzufuegen).First)
            Insert(BeforeButtonAdd, Button)

            'KassenAuswahl automatisch hinzufuegen:
            Dim i As New NavigationsButtonKassaItem(_objKassaDataItems, _objFiliallager, _objBelegkreise, Button.ID)
            ' Uses the lists from InitializeAdminModus and the button's ID at the time it is
            ' added.
            Button.KassenAuswahl.Add(i)
        End Sub

        Private Sub KollektionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
            For Each objButton In Me
                objButton.Index = Me.IndexOf(objButton)
            Next
        End Sub

#End Region


    End Class

End Namespace
