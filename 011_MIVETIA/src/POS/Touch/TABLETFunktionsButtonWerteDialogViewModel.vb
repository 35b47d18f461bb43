' A dialog model for editing either the numeric value or the header text of the function button
' held by a FunktionsButtonDefinitionClient. The constructor copies the button's current value and
' text into editable properties and picks a numeric keypad or a text keyboard view model depending
' on the mode. Fertig writes back only the field of the active mode and closes; Abbrechen closes
' without writing, so edits stay in the dialog until confirmed. The backspace key is carried out
' by the POS client's function execution.
Imports System
Imports MIVETIA.POS.Client
Imports MIVETIA.Caching.Client

Namespace POS.Touch
Public Class TABLETFunktionsButtonWerteDialogViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Taken from the client at construction and changed only in Fertig.
    ''' </summary>
    Private _objFunktionsButton As IFunktionsButton = Nothing
    Private _objPOSClient As POSClientBase = Nothing

#Region "Abbrechen Command"

    Private _AbbrechenCommand As Command = New Command(AddressOf Abbrechen)

    Public Property AbbrechenCommand() As Command
        Get
            Return _AbbrechenCommand
        End Get
        Set(ByVal value As Command)
            _AbbrechenCommand = value
        End Set
    End Property
#End Region

#Region "Fertig Command"

    Private _FertigCommand As Command = New Command(AddressOf Fertig)

    Public Property FertigCommand() As Command
        Get
            Return _FertigCommand
        End Get
        Set(ByVal value As Command)
            _FertigCommand = value
        End Set
    End Property
#End Region

#Region "ZeichenLoeschen Command"

    ''' <summary>
    ''' Built as an input-group button of type ZeichenLoeschen; pressing it runs FunktionAusfuehren,
    ''' so the character deletion is performed by the POS client and not in this class.
    ''' </summary>
    Private _ZeichenLoeschenCommand As FunktionsCommand = New FunktionsCommand(New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.ZeichenLoeschen, "Zeichen", Nothing, "Backspace.png"), AddressOf FunktionAusfuehren)


    Public Property ZeichenLoeschenCommand As FunktionsCommand
        Get
            Return _ZeichenLoeschenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _ZeichenLoeschenCommand = value
        End Set
    End Property
#End Region

#Region "Tablet Keyboard ViewModel"

    Private _KeyboardViewModel As ViewModelBase = Nothing
    Public Property KeyboardViewModel() As ViewModelBase
        Get
            Return _KeyboardViewModel
        End Get
        Set(ByVal value As ViewModelBase)
            _KeyboardViewModel = value
        End Set
    End Property

#End Region



#Region "EingabeWert"

    ''' <summary>
    ''' Initialising a Decimal with Nothing gives 0, so the input starts at 0 unless the button
    ''' already holds a decimal value.
    ''' </summary>
    Private _decEingabeWert As Decimal = Nothing
    Public Property EingabeWert() As Decimal
        Get
            Return _decEingabeWert
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_decEingabeWert, value, "EingabeWert")
        End Set
    End Property


    Private _strEingabeText As String = String.Empty
    Public Property EingabeText() As String
        Get
            Return _strEingabeText
        End Get
        Set(ByVal value As String)
            SetProperty(_strEingabeText, value, "EingabeText")
        End Set
    End Property

    ''' <summary>
    ''' MaxValue and MaxLength are fixed by the constructor; the definition screen passes length 0
    ''' for numeric mode and 10 for text mode.
    ''' </summary>
    Private _decMaxValue As Decimal = Nothing
    Public ReadOnly Property MaxValue() As Decimal
        Get
            Return _decMaxValue
        End Get

    End Property


    Private _intMaxLength As Integer = Nothing
    Public ReadOnly Property MaxLength() As Integer
        Get
            Return _intMaxLength
        End Get
    End Property

    Private _booAnzeigeNummeric As Boolean = False
    Public ReadOnly Property AnzeigeNummeric() As Boolean
        Get
            Return _booAnzeigeNummeric
        End Get
    End Property


#End Region

    ''' <summary>
    ''' CurrentClient.FunktionsButton must be set, because its members are read directly here.
    ''' </summary>
    Public Sub New(ByVal CurrentClient As FunktionsButtonDefinitionClient, ByVal AnzeigeNummeric As Boolean, ByVal MaxValue As Decimal, ByVal MaxLength As Integer)
        _objPOSClient = CurrentClient.POSClient
        _objFunktionsButton = CurrentClient.FunktionsButton
        _intMaxLength = MaxLength
        _decMaxValue = MaxValue


        ' Only a present decimal value replaces the default 0. An empty or missing header text
        ' leaves EingabeText as String.Empty.
        If _objFunktionsButton.UserDataDecimalValue IsNot Nothing Then
            EingabeWert = _objFunktionsButton.UserDataDecimalValue
        End If

        If String.IsNullOrEmpty(_objFunktionsButton.HeaderText) = False Then
            EingabeText = _objFunktionsButton.HeaderText
        End If

        If AnzeigeNummeric Then
            _booAnzeigeNummeric = True
            OnPropertyChanged("AnzeigeNummeric")
            KeyboardViewModel = New NumericKeyPadViewModel(CurrentClient.POSClient, True, True)
        Else
            KeyboardViewModel = New TabletKeyboardViewModel(CurrentClient.POSClient)
        End If
    End Sub


    ''' <summary>
    ''' Closes with True, where Fertig passes False; the button is left unchanged.
    ''' </summary>
    Private Sub Abbrechen()
        Close(True)
    End Sub


    ''' <summary>
    ''' Numeric mode writes only UserDataDecimalValue and text mode only HeaderText, so the other
    ''' field keeps its previous value.
    ''' </summary>
    Private Sub Fertig()
        If AnzeigeNummeric Then
            _objFunktionsButton.UserDataDecimalValue = EingabeWert
        Else
            _objFunktionsButton.HeaderText = EingabeText
        End If

        Close(False)

    End Sub

    ''' <summary>
    ''' Errors from the POS client are shown through ShowException here, because an Async Sub has no
    ''' caller that could receive them.
    ''' </summary>
    Protected Overridable Async Sub FunktionAusfuehren(Of T As IFunktionsButton)(ByVal Funktion As T)
        Try
            Await _objPOSClient.FunktionAusfuehren(Funktion)
        Catch ex As Exception
            CacheContainer.UIFunctions.ShowException(ex)
        End Try
    End Sub

End Class
End Namespace
