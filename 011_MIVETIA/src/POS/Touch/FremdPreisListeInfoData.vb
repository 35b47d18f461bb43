' Describes one FremdPreisListe entry: its ID, Bezeichnung and Gruppe, plus a list of Warengruppen
' and a flag recording whether that list has been read. Each setter goes through SetProperty. The
' class never fills Warengruppen itself, so the list and its flag change only when a caller sets
' them.
Namespace POS.Touch
Public Class FremdPreisListeInfoData
    Inherits ObjectBase
    Implements IFremdPreisListeInfoData

    Private _lngPreislisteID As Long
    Private _strBezeichnung As String = String.Empty
    Private _strGruppe As String = String.Empty
    ''' <summary>
    ''' WarengruppeBereitsAusgelesen and Warengruppen are independent: setting one does not update
    ''' the other, so keeping them consistent is left to the code that assigns them.
    ''' </summary>
    Private _booWarengruppeBereitsAusgelesen As Boolean = False
    ''' <summary>
    ''' Starts Nothing, so Warengruppen returns Nothing rather than an empty sequence until
    ''' assigned. Readers must check for Nothing before enumerating.
    ''' </summary>
    Private _objWarengruppen As IEnumerable(Of String) = Nothing

    Public Property PreislisteID As Long Implements IFremdPreisListeInfoData.PreislisteID
        Get
            Return Me._lngPreislisteID
        End Get
        Set(ByVal value As Long)
            SetProperty(Me._lngPreislisteID, value, "PreislisteID")
        End Set
    End Property

    Public Property Bezeichnung As String Implements IFremdPreisListeInfoData.Bezeichnung
        Get
            Return Me._strBezeichnung
        End Get
        Set(ByVal value As String)
            SetProperty(Me._strBezeichnung, value, "Bezeichnung")
        End Set
    End Property

    Public Property Gruppe As String Implements IFremdPreisListeInfoData.Gruppe
        Get
            Return Me._strGruppe
        End Get
        Set(ByVal value As String)
            SetProperty(Me._strGruppe, value, "Gruppe")
        End Set
    End Property

    Public Property WarengruppeBereitsAusgelesen As Boolean Implements IFremdPreisListeInfoData.WarengruppeBereitsAusgelesen
        Get
            Return Me._booWarengruppeBereitsAusgelesen
        End Get
        Set(ByVal value As Boolean)
            SetProperty(Me._booWarengruppeBereitsAusgelesen, value, "WarengruppeBereitsAusgelesen")
        End Set
    End Property

    Public Property Warengruppen As IEnumerable(Of String) Implements IFremdPreisListeInfoData.Warengruppen
        Get
            Return Me._objWarengruppen
        End Get
        Set(ByVal value As IEnumerable(Of String))
            SetProperty(Me._objWarengruppen, value, "Warengruppen")
        End Set
    End Property

End Class
End Namespace
