' Models one table in a table area, either numbered or named, together with the parked bon
' currently on it. Assigning GeparkterBon caches that bon's position count in AnzahlPositionen and
' announces both properties. Clone copies the table along with a clone of its bon.
Namespace POS.Touch
Public Class Tisch
    Inherits ObjectBase
    Implements ITisch

#Region "Fields"

    ''' <summary>
    ''' Cached copy of the bon's count, refreshed only when GeparkterBon is assigned.
    ''' </summary>
    Private _intAnzahlPositionen As Integer = 0
    Private _objGeparkterBon As IGeparkterBon = Nothing
    Private _intNummer As Integer = 0
    Private _strBezeichnung As String = String.Empty
    Private _booFreiDefinierbar As Boolean = False
    Private _lngTischBezeichnungID As Long = 0

#End Region 'Fields

#Region "Constructors"

    ''' <summary>
    ''' Plain numbered table: no label, not free-definable, label ID 0.
    ''' </summary>
    Public Sub New(Nummer As Integer)
        Me._intNummer = Nummer
    End Sub

    Public Sub New(Nummer As Integer, Bezeichnung As String, FreiDefinierbar As Boolean, TischBezeichnungID As Long)
        Me._intNummer = Nummer
        Me._lngTischBezeichnungID = TischBezeichnungID
        Me._strBezeichnung = Bezeichnung
        Me._booFreiDefinierbar = FreiDefinierbar
    End Sub

#End Region 'Constructors

#Region "Properties"

    Public ReadOnly Property AnzahlPositionen As Integer Implements ITisch.AnzahlPositionen
        Get
            Return _intAnzahlPositionen
        End Get
    End Property

    Public Property GeparkterBon As IGeparkterBon Implements ITisch.GeparkterBon
        Get
            Return _objGeparkterBon
        End Get
        Set(value As IGeparkterBon)
            _objGeparkterBon = value

            ' Assigning Nothing clears the table and gives a count of 0.
            If value Is Nothing Then
                Me._intAnzahlPositionen = 0
            Else
                Me._intAnzahlPositionen = value.AnzahlPositionen
            End If

            ' Both notifications are raised on every assignment, even when the same bon is set
            ' again.
            OnPropertyChanged("GeparkterBon")
            OnPropertyChanged("AnzahlPositionen")
        End Set
    End Property

    Public ReadOnly Property Nummer As Integer Implements ITisch.Nummer
        Get
            Return _intNummer
        End Get
    End Property

    Public ReadOnly Property Bezeichnung As String Implements ITisch.Bezeichnung
        Get
            Return _strBezeichnung
        End Get
    End Property

    Public ReadOnly Property FreiDefinierbar As Boolean Implements ITisch.FreiDefinierbar
        Get
            Return _booFreiDefinierbar
        End Get
    End Property

    Public ReadOnly Property TischBezeichnungID As Long Implements ITisch.TischBezeichnungID
        Get
            Return _lngTischBezeichnungID
        End Get
    End Property


#End Region 'Properties

#Region "Public Functions"

    Public Function Clone() As ITisch Implements ITisch.Clone
        ' Built with the four-value constructor so the label, the free-definable flag and the
        ' label ID carry over.
        Dim objTisch As Tisch = New Tisch(Me.Nummer, Me.Bezeichnung, Me.FreiDefinierbar, Me.TischBezeichnungID)
        If Me.GeparkterBon IsNot Nothing Then
            ' Goes through the setter so the clone's cached count is taken from the cloned bon.
            objTisch.GeparkterBon = Me.GeparkterBon.Clone
        End If

        Return objTisch
    End Function

#End Region 'Public Functions

End Class
End Namespace
