' Defines an area of tables and builds its Tisch list once at construction. A list of named
' entries yields one free-definable table per entry; without a list, AnzahlTische numbered tables
' are created starting at StartNummer. The tables sit in a private observable collection that is
' handed out only through a read-only wrapper, so outside code sees additions but cannot make
' them. Clone uses a constructor that skips building the list, then fills the copy with clones of
' the existing tables.
Imports System.Collections.ObjectModel

Namespace POS.Touch
Public Class TischBereich
    Inherits ObjectBase
    Implements ITischBereich

#Region "Fields"

    Private _intAnzahlTische As Integer = 0
    Private _strBezeichnung As String = String.Empty
    Private _lngID As Long = 0
    Private _intStartNummer As Integer = 0
    Private _objTische As ObservableCollection(Of ITisch) = New ObservableCollection(Of ITisch)
    ''' <summary>
    ''' Wraps the field above at construction and stays a live view of that same collection, so
    ''' later Adds show through it.
    ''' </summary>
    Private _objTischeReadOnly As ReadOnlyObservableCollection(Of ITisch) = New ReadOnlyObservableCollection(Of ITisch)(_objTische)
    Private _booFreiDefinierbar As Boolean = False
    Private _booNeuerBarverkauf As Boolean = False
    Private _booIsEnabled As Boolean = True

#End Region 'Fields

#Region "Constructors"

    ''' <summary>
    ''' Passes 0 tables and no label list, so this area starts with an empty table list.
    ''' </summary>
    Public Sub New(Text As String, FreiDefinierbar As Boolean, NeuerBarverkauf As Boolean)
        Me.New(0, Text, 0, 0, FreiDefinierbar, NeuerBarverkauf, Nothing)
    End Sub

    ''' <summary>
    ''' FreiDefinierbar and NeuerBarverkauf are always False here, even when named tables are
    ''' supplied.
    ''' </summary>
    Public Sub New(AnzahlTische As Integer, Bezeichnung As String, ID As Long, StartNummer As Integer, BezeichnungTischeData As List(Of IBezeichnungTischeData))
        Me.New(AnzahlTische, Bezeichnung, ID, StartNummer, False, False, BezeichnungTischeData)
    End Sub

    Private Sub New(AnzahlTische As Integer, Bezeichnung As String, ID As Long, StartNummer As Integer, FreiDefinierbar As Boolean, NeuerBarverkauf As Boolean, BezeichnungTischeData As List(Of IBezeichnungTischeData))
        Me._intAnzahlTische = AnzahlTische
        Me._strBezeichnung = Bezeichnung
        Me._lngID = ID
        Me._intStartNummer = StartNummer
        Me._booFreiDefinierbar = FreiDefinierbar
        Me._booNeuerBarverkauf = NeuerBarverkauf

        Me.InitializeTische(BezeichnungTischeData)
    End Sub

    ''' <summary>
    ''' Leaves the table list empty so Clone can fill it with copies instead of freshly numbered
    ''' tables.
    ''' </summary>
    Private Sub New(AnzahlTische As Integer, Bezeichnung As String, ID As Long, StartNummer As Integer, FreiDefinierbar As Boolean, NeuerBarverkauf As Boolean)
        Me._intAnzahlTische = AnzahlTische
        Me._strBezeichnung = Bezeichnung
        Me._lngID = ID
        Me._intStartNummer = StartNummer
        Me._booFreiDefinierbar = FreiDefinierbar
        Me._booNeuerBarverkauf = NeuerBarverkauf
    End Sub

#End Region 'Constructors

#Region "Methods"

    Private Sub InitializeTische(BezeichnungTischeData As List(Of IBezeichnungTischeData))
        If BezeichnungTischeData IsNot Nothing Then
            For Each item As IBezeichnungTischeData In BezeichnungTischeData
                ' Named tables get number 0, are marked free-definable and carry the entry's ID;
                ' AnzahlTische and StartNummer play no part in this branch.
                Me._objTische.Add(New Tisch(0, item.Bezeichnung, True, item.ID))
            Next
        Else
            Dim intNummer = 1
            intNummer = Me.StartNummer
            ' A StartNummer of 0 is treated as 1: StartNummer 10 with AnzahlTische 3 numbers the
            ' tables 10, 11, 12, while StartNummer 0 gives 1, 2, 3.
            If (intNummer = 0) Then intNummer = 1

            ' With AnzahlTische 0 or less the loop does not run and the area has no tables.
            For i As Integer = 1 To Me.AnzahlTische
                Me._objTische.Add(New Tisch(intNummer))
                intNummer += 1
            Next
        End If
    End Sub

#End Region 'Methods


#Region "Properties"

    Public ReadOnly Property AnzahlTische As Integer Implements ITischBereich.AnzahlTische
        Get
            Return _intAnzahlTische
        End Get
    End Property

    Public ReadOnly Property Bezeichnung As String Implements ITischBereich.Bezeichnung
        Get
            Return _strBezeichnung
        End Get
    End Property

    Public ReadOnly Property ID As Long Implements ITischBereich.ID
        Get
            Return _lngID
        End Get
    End Property

    Public ReadOnly Property StartNummer As Integer Implements ITischBereich.StartNummer
        Get
            Return _intStartNummer
        End Get
    End Property

    Public ReadOnly Property Tische As ReadOnlyObservableCollection(Of ITisch) Implements ITischBereich.Tische
        Get
            Return _objTischeReadOnly
        End Get
    End Property

    Public ReadOnly Property FreiDefinierbar As Boolean Implements ITischBereich.FreiDefinierbar
        Get
            Return _booFreiDefinierbar
        End Get
    End Property

    Public ReadOnly Property NeuerBarverkauf As Boolean Implements ITischBereich.NeuerBarverkauf
        Get
            Return _booNeuerBarverkauf
        End Get
    End Property

    Public Property IsEnabled As Boolean Implements ITischBereich.IsEnabled
        Get
            Return _booIsEnabled
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_booIsEnabled, value, "IsEnabled")
        End Set
    End Property

#End Region 'Properties

#Region "Public Functions"

    Public Function Clone() As ITischBereich Implements ITischBereich.Clone
        ' IsEnabled is not passed on, so the copy always starts enabled.
        Dim objBereich As TischBereich = New TischBereich(Me.AnzahlTische, Me.Bezeichnung, Me.ID, Me.StartNummer, Me.FreiDefinierbar, Me.NeuerBarverkauf)

        For Each item As ITisch In Me.Tische
            objBereich._objTische.Add(item.Clone)
        Next

        Return objBereich
    End Function

#End Region 'Public Functions

End Class
End Namespace
