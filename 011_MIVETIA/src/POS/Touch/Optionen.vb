' Keeps four option flags, each set through SetProperty. Ausgeklappt is the only one with extra
' behavior: when SetProperty reports True, it also raises OptionenAusgeklapptChanged, a plain
' event alongside the property notification, so listeners can react without watching property
' names.
Namespace POS.Touch
Public Class Optionen
    Inherits ObjectBase
    Implements IOptionen

#Region " Private Variables "

    Private _booAmBonNichtDrucken As Boolean = False
    Private _booAusgeklappt As Boolean = False
    Private _booOhnePreisUebernehmen As Boolean = False
    Private _booVerwenden As Boolean = False

#End Region

#Region " Public Properties "

    Public Property AmBonNichtDrucken() As Boolean Implements IOptionen.AmBonNichtDrucken
        Get
            Return _booAmBonNichtDrucken
        End Get
        Set(ByVal value As Boolean)
            SetProperty(Me._booAmBonNichtDrucken, value, "AmBonNichtDrucken")
        End Set
    End Property

    Public Property Ausgeklappt() As Boolean Implements IOptionen.Ausgeklappt
        Get
            Return _booAusgeklappt
        End Get
        Set(ByVal Value As Boolean)
            ' The event fires after SetProperty returns, with Me as sender and empty EventArgs. If
            ' SetProperty returns False, no event is raised.
            If SetProperty(Me._booAusgeklappt, Value, "Ausgeklappt") Then
                RaiseEvent OptionenAusgeklapptChanged(Me, New System.EventArgs)
            End If
        End Set
    End Property

    Public Property OhnePreisUebernehmen() As Boolean Implements IOptionen.OhnePreisUebernehmen
        Get
            Return _booOhnePreisUebernehmen
        End Get
        Set(ByVal value As Boolean)
            SetProperty(Me._booOhnePreisUebernehmen, value, "OhnePreisUebernehmen")
        End Set
    End Property

    Public Property Verwenden() As Boolean Implements IOptionen.Verwenden
        Get
            Return _booVerwenden
        End Get
        Set(ByVal value As Boolean)
            SetProperty(Me._booVerwenden, value, "Verwenden")
        End Set
    End Property

#End Region

#Region " Events "

    ''' <summary>
    ''' Declared as part of IOptionen, so handlers can subscribe through the interface that
    ''' EinstellungenKassa.Optionen returns.
    ''' </summary>
    Public Event OptionenAusgeklapptChanged As System.EventHandler(Of System.EventArgs) Implements IOptionen.OptionenAusgeklapptChanged

#End Region

End Class
End Namespace
