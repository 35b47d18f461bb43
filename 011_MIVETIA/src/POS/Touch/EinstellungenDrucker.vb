' Keeps two printer settings, a total width and a printer name, each stored in a private field and
' set through the inherited SetProperty helper under its property name.
Namespace POS.Touch
Public Class EinstellungenDrucker
    Inherits ObjectBase
    Implements IEinstellungenDrucker

#Region " Private Variables "

    Private _lngBreiteGesamt As Long
    ''' <summary>
    ''' Starts as String.Empty, so Druckername returns an empty string rather than Nothing before a
    ''' name is assigned.
    ''' </summary>
    Private _strDruckername As String = String.Empty

#End Region

#Region " Public Properties "

    Public Property BreiteGesamt() As Long Implements IEinstellungenDrucker.BreiteGesamt
        Get
            Return _lngBreiteGesamt
        End Get
        Set(ByVal value As Long)
            SetProperty(Me._lngBreiteGesamt, value, "BreiteGesamt")
        End Set
    End Property

    Public Property Druckername() As String Implements IEinstellungenDrucker.Druckername
        Get
            Return _strDruckername
        End Get
        Set(ByVal value As String)
            SetProperty(Me._strDruckername, value, "Druckername")
        End Set
    End Property

#End Region

End Class
End Namespace
