' Represents a parked receipt, either newly started or loaded with stored totals. The shared
' Create functions are the only way to build one. CreateNeuenFreiDefinierbarenBon and
' CreateNeuenTischBon go through the constructor that marks the bon as new and shows "NEU".
' CreateVorhandenenBon and Clone use the constructor that takes the stored ID, counts and amount.
' AnzahlPositionen and Betrag are kept as given and are not computed from Positionen, and setting
' Text also replaces AnzeigeText.
Namespace POS.Touch
Public Class GeparkterBon
    Inherits ObjectBase
    Implements IGeparkterBon

#Region "Fields"

    Private _booNeuerBon As Boolean = False
    Private _lngAdressenID As Long = 0
    Private _intAnzahlPositionen As Integer = 0
    Private _lngBenutzerID As Long = 0
    Private _decBetrag As Decimal = Nothing
    Private _lngID As Long = 0
    Private _strText As String = String.Empty
    Private _lngTischBereichID As Long = 0
    Private _intTischNummer As Integer = 0
    ''' <summary>
    ''' Starts empty for every bon and is filled from outside; Clone hands this same instance to the
    ''' copy.
    ''' </summary>
    Private _objPositionen As System.Collections.ObjectModel.ObservableCollection(Of IGeparktePosition) = New System.Collections.ObjectModel.ObservableCollection(Of IGeparktePosition)
    Private _strAnzeigeText As String = Nothing
    Private _booIsSelected As Boolean
    Private _lngTischBezeichnungID As Long = 0

#End Region 'Fields

#Region "Constructors"

    ''' <summary>
    ''' A free bon has no table: area, table number and label ID are all 0.
    ''' </summary>
    Public Shared Function CreateNeuenFreiDefinierbarenBon(Text As String) As IGeparkterBon
        Return New GeparkterBon(Text)
    End Function

    Public Shared Function CreateNeuenTischBon(TischBereichID As Long, TischNummer As Integer, Text As String, TischBezeichnungID As Long) As IGeparkterBon
        Return New GeparkterBon(TischBereichID, TischNummer, Text, TischBezeichnungID)
    End Function

    Public Shared Function CreateVorhandenenBon(ID As Long, AdressenID As Long, AnzahlPositionen As Integer, BenutzerID As Long,
                                                Betrag As Decimal, TischBereichID As Long, TischNummer As Integer, Text As String, TischBezeichnungID As Long) As IGeparkterBon
        Return New GeparkterBon(ID, AdressenID, AnzahlPositionen, BenutzerID, Betrag, TischBereichID, TischNummer, Text, TischBezeichnungID)
    End Function

    ''' <summary>
    ''' Delegates with zeros for area, table and label ID, so the bon is still flagged as new.
    ''' </summary>
    Private Sub New(Text As String)
        Me.New(0, 0, Text, 0)
    End Sub

    Private Sub New(TischBereichID As Long, TischNummer As Integer, Text As String, TischBezeichnungID As Long)
        Me._booNeuerBon = True
        ' New bons display this placeholder until Text is assigned a different value through its
        ' setter.
        Me._strAnzeigeText = "NEU"
        Me._strText = Text
        Me._lngTischBereichID = TischBereichID
        Me._intTischNummer = TischNummer
        Me._lngTischBezeichnungID = TischBezeichnungID
    End Sub

    Private Sub New(ID As Long, AdressenID As Long, AnzahlPositionen As Integer, BenutzerID As Long, Betrag As Decimal,
                    TischBereichID As Long, TischNummer As Integer, Text As String, TischBezeichnungID As Long)
        ' ID, address, position count, user and amount are set only here, so new bons keep 0 for
        ' each, and NeuerBon stays False for bons built this way.
        Me._lngID = ID
        Me._lngAdressenID = AdressenID
        Me._intAnzahlPositionen = AnzahlPositionen
        Me._lngBenutzerID = BenutzerID
        Me._lngTischBereichID = TischBereichID
        Me._intTischNummer = TischNummer
        Me._decBetrag = Betrag
        ' Existing bons show their own text in place of the placeholder.
        Me._strAnzeigeText = Text
        Me._strText = Text
        Me._lngTischBezeichnungID = TischBezeichnungID
    End Sub

#End Region 'Constructors

#Region "Properties"

    Public ReadOnly Property NeuerBon As Boolean Implements IGeparkterBon.NeuerBon
        Get
            Return _booNeuerBon
        End Get
    End Property

    Public ReadOnly Property AdressenID As Long Implements IGeparkterBon.AdressenID
        Get
            Return _lngAdressenID
        End Get
    End Property

    Public ReadOnly Property AnzahlPositionen As Integer Implements IGeparkterBon.AnzahlPositionen
        Get
            Return _intAnzahlPositionen
        End Get
    End Property

    Public ReadOnly Property BenutzerID As Long Implements IGeparkterBon.BenutzerID
        Get
            Return _lngBenutzerID
        End Get
    End Property

    Public ReadOnly Property Betrag As Decimal Implements IGeparkterBon.Betrag
        Get
            Return _decBetrag
        End Get
    End Property

    Public ReadOnly Property ID As Long Implements IGeparkterBon.ID
        Get
            Return _lngID
        End Get
    End Property

    Public Property Text As String Implements IGeparkterBon.Text
        Get
            Return _strText
        End Get
        Set(value As String)
            ' AnzeigeText is overwritten only when SetProperty returns True, and its change is
            ' announced separately because it has no setter of its own.
            If SetProperty(_strText, value, "Text") Then
                Me._strAnzeigeText = value
                OnPropertyChanged("AnzeigeText")
            End If
        End Set
    End Property

    Public ReadOnly Property TischBereichID As Long Implements IGeparkterBon.TischBereichID
        Get
            Return _lngTischBereichID
        End Get
    End Property

    Public ReadOnly Property TischNummer As Integer Implements IGeparkterBon.TischNummer
        Get
            Return _intTischNummer
        End Get
    End Property

    Public ReadOnly Property Positionen As System.Collections.ObjectModel.ObservableCollection(Of IGeparktePosition) Implements IGeparkterBon.Positionen
        Get
            Return _objPositionen
        End Get
    End Property

    Public ReadOnly Property AnzeigeText As String Implements IGeparkterBon.AnzeigeText
        Get
            Return _strAnzeigeText
        End Get
    End Property

    Public Property IsSelected As Boolean Implements IGeparkterBon.IsSelected
        Get
            Return _booIsSelected
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_booIsSelected, value, "IsSelected")
        End Set
    End Property


    Public ReadOnly Property TischBezeichnungID As Long Implements IGeparkterBon.TischBezeichnungID
        Get
            Return _lngTischBezeichnungID
        End Get
    End Property


#End Region 'Properties

#Region "Public Functions"

    ''' <summary>
    ''' The copy is rebuilt through the existing-bon constructor, so it has NeuerBon False,
    ''' AnzeigeText equal to Text and IsSelected False, even if the source was new or selected.
    ''' </summary>
    Public Function Clone() As IGeparkterBon Implements IGeparkterBon.Clone
        Dim objBon As IGeparkterBon = New GeparkterBon(Me.ID, Me.AdressenID, Me.AnzahlPositionen, Me.BenutzerID, Me.Betrag, Me.TischBereichID,
                                                       Me.TischNummer, Me.Text, Me.TischBezeichnungID)
        ' The positions collection is shared, not copied: adding or removing positions on the
        ' clone also changes the source bon.
        CType(objBon, GeparkterBon)._objPositionen = Me.Positionen

        Return objBon
    End Function


#End Region 'Public Functions

End Class
End Namespace
