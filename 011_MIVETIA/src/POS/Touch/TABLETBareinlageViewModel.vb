' View model for the tablet cash-deposit screen. It builds on BareinlageBarentnahmeBaseViewModel
' and forwards cancel, save, and save-and-print to Client.BarEinlageEntnahme. It owns two input
' models, a text keyboard and a numeric keypad. It exposes the one the view should show through
' KeyboardViewModel, which EingabeFocusChanged switches. Anzeigen brings the screen to the front
' in TABLETMainViewModel.
Imports System.ComponentModel
Imports MIVETIA.Caching.Client

Namespace POS.Touch
    Public Class TABLETBareinlageViewModel
        Inherits BareinlageBarentnahmeBaseViewModel

        Public Sub New(CurrentClient As MIVETIA.POS.Client.POSClientBase)
            MyBase.New(CurrentClient)
            _objKeyboardViewModel = Me.TabletKeyboardViewModel
            Me.TabletKeyboardViewModel = New TabletKeyboardViewModel(Me.Client)
            Me.NumericKeyPad = New NumericKeyPadViewModel(Me.Client, False, True)
            Me.ZeichenLoeschenCommand = New FunktionsCommand(New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.ZeichenLoeschen, "Zeichen", Nothing, "Backspace.png"), AddressOf Me.FunktionAusfuehren)
        End Sub

        Public Property ZeichenLoeschenCommand As FunktionsCommand
        Public Property TabletKeyboardViewModel As TabletKeyboardViewModel
        Public Property NumericKeyPad As NumericKeyPadViewModel
        Public ReadOnly Property KeyboardViewModel As ViewModelBase
            Get
                Return _objKeyboardViewModel
            End Get
        End Property
        ''' <summary>
        ''' Backing field for KeyboardViewModel. It is set only in the constructor and in
        ''' EingabeFocusChanged, and only the latter raises the property notification.
        ''' </summary>
        Dim _objKeyboardViewModel As ViewModelBase

        ''' <summary>
        ''' Called with True when a text field gains focus and False for a numeric field. Raising
        ''' PropertyChanged for KeyboardViewModel lets the bound view swap the keyboard it shows.
        ''' </summary>
        Public Sub EingabeFocusChanged(Textfeld As Boolean)
            If Textfeld Then
                _objKeyboardViewModel = Me.TabletKeyboardViewModel
            Else
                _objKeyboardViewModel = Me.NumericKeyPad
            End If
            Me.OnPropertyChanged(NameOf(KeyboardViewModel))
        End Sub

        Public Shared Sub Anzeigen()
            ' SelectViewModel returns False when it cannot select an existing instance of this
            ' type. Only then is a new instance built and made the active view model.
            If Not TABLETMainViewModel.Current.SelectViewModel(GetType(TABLETBareinlageViewModel)) Then
                TABLETMainViewModel.Current.ActiveViewModel = New TABLETBareinlageViewModel(TABLETMainViewModel.Current.Client)
            End If
        End Sub

        Public Overrides Sub Abbrechen()
            Me.Client.BarEinlageEntnahme.BarEinlageEntnahmeAbbrechen()

        End Sub

        Public Overrides Sub Speichern()
            Try
                ' ValidateObject runs before saving, so a validation exception stops the save and
                ' its message is shown in an error box instead.
                Me.Client.BarEinlageEntnahme.ValidateObject()
                Me.Client.BarEinlageEntnahme.BarEinlageEntnahmeSpeichern()
            Catch ex As Exception
                CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
            End Try
        End Sub

        Public Overrides Sub SpeichernDrucken()
            Try
                ' Same order as Speichern: validate first, then save and print, with any exception
                ' shown as a message.
                Me.Client.BarEinlageEntnahme.ValidateObject()
                Me.Client.BarEinlageEntnahme.BarEinlageEntnahmeSpeichernDrucken()

            Catch ex As Exception
                CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
            End Try

        End Sub

    End Class
End Namespace
