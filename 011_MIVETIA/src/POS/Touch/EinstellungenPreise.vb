' Stores the price settings used by EinstellungenKassa: flags, a VKPreislisteID, a base column, a
' percentage change with per-key group percentages, and a rounding mode. Most setters assign the
' field and call OnPropertyChanged on every set, while FremdpreislistenVerwenden goes through
' SetProperty. Clear pushes start values back through the setters and empties the group
' dictionary, so listeners receive a notification for each property it resets.
Namespace POS.Touch
Public Class EinstellungenPreise
    Inherits ObjectBase
    Implements IEinstellungenPreise

#Region " Private Variables "

    Private _booBruttoJaNein As Boolean = False
    Private _lngVKPreislisteID As Integer = 0
    Private _intBasisspalte As PreisBasisSpalte = PreisBasisSpalte.None
    Private _decProzentVeraenderung As Decimal = 0
    ''' <summary>
    ''' StandardpreisVerwenden and PreiskorrekturErlaubt start True, and the other flags start
    ''' False.
    ''' </summary>
    Private _booStandardpreisVerwenden As Boolean = True
    Private _objProzentGruppe As Prozentgruppe = Prozentgruppe.None
    ''' <summary>
    ''' Keyed by Long with a Decimal percentage per key. The dictionary is created once and is never
    ''' replaced in this class, so references obtained from ProzentVeraenderungGruppen stay valid.
    ''' </summary>
    Private _dicProzentVeraenderungGruppen As Dictionary(Of Long, Decimal) = New Dictionary(Of Long, Decimal)
    Private _enuRundenPreis As RundenWert = RundenWert.None
    Private _booPreiskorrekturErlaubt As Boolean = True
    Private _booFremdpreislistenVerwenden As Boolean = False

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Assigns and then notifies unconditionally, so setting the same value again still raises a
    ''' BruttoJaNein change. The setters down to PreiskorrekturErlaubt follow the same pattern.
    ''' </summary>
    Public Property BruttoJaNein() As Boolean Implements IEinstellungenPreise.BruttoJaNein
        Get
            Return _booBruttoJaNein
        End Get
        Set(ByVal Value As Boolean)
            Me._booBruttoJaNein = Value
            OnPropertyChanged("BruttoJaNein")
        End Set
    End Property

    Public Property VKPreislisteID() As Integer Implements IEinstellungenPreise.VKPreislisteID
        Get
            Return _lngVKPreislisteID
        End Get
        Set(ByVal Value As Integer)
            Me._lngVKPreislisteID = Value
            OnPropertyChanged("VKPreislisteID")
        End Set
    End Property

    Public Property Basisspalte() As PreisBasisSpalte Implements IEinstellungenPreise.Basisspalte
        Get
            Return _intBasisspalte
        End Get
        Set(ByVal Value As PreisBasisSpalte)
            Me._intBasisspalte = Value
            OnPropertyChanged("Basisspalte")
        End Set
    End Property

    Public Property ProzentVeraenderung() As Decimal Implements IEinstellungenPreise.ProzentVeraenderung
        Get
            Return _decProzentVeraenderung
        End Get
        Set(ByVal Value As Decimal)
            Me._decProzentVeraenderung = Value
            OnPropertyChanged("ProzentVeraenderung")
        End Set
    End Property

    Public Property StandardpreisVerwenden() As Boolean Implements IEinstellungenPreise.StandardpreisVerwenden
        Get
            Return _booStandardpreisVerwenden
        End Get
        Set(ByVal Value As Boolean)
            Me._booStandardpreisVerwenden = Value
            OnPropertyChanged("StandardpreisVerwenden")
        End Set
    End Property

    Public Property ProzentGruppe() As Prozentgruppe Implements IEinstellungenPreise.ProzentGruppe
        Get
            Return Me._objProzentGruppe
        End Get
        Set(ByVal value As Prozentgruppe)
            Me._objProzentGruppe = value
            OnPropertyChanged("ProzentGruppe")
        End Set
    End Property

    ''' <summary>
    ''' Hands out the live dictionary. Adding or removing entries through it changes these settings
    ''' directly and raises no property notification from this class.
    ''' </summary>
    Public ReadOnly Property ProzentVeraenderungGruppen() As Dictionary(Of Long, Decimal) Implements IEinstellungenPreise.ProzentVeraenderungGruppen
        Get
            Return Me._dicProzentVeraenderungGruppen
        End Get
    End Property

    Public Property RundenPreis() As RundenWert Implements IEinstellungenPreise.RundenPreis
        Get
            Return Me._enuRundenPreis
        End Get
        Set(ByVal value As RundenWert)
            Me._enuRundenPreis = value
            OnPropertyChanged("RundenPreis")
        End Set
    End Property

    Public Property PreiskorrekturErlaubt() As Boolean Implements IEinstellungenPreise.PreiskorrekturErlaubt
        Get
            Return Me._booPreiskorrekturErlaubt
        End Get
        Set(ByVal value As Boolean)
            Me._booPreiskorrekturErlaubt = value
            OnPropertyChanged("PreiskorrekturErlaubt")
        End Set
    End Property

    Public Property FremdpreislistenVerwenden() As Boolean Implements IEinstellungenPreise.FremdpreislistenVerwenden
        Get
            Return Me._booFremdpreislistenVerwenden
        End Get
        Set(ByVal value As Boolean)
            ' Unlike the setters above, this one goes through SetProperty.
            SetProperty(Me._booFremdpreislistenVerwenden, value, "FremdpreislistenVerwenden")
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Resets through the property setters rather than the fields, so each reset raises its own
    ''' notification. For example, after Clear, VKPreislisteID is 0 and
    ''' ProzentVeraenderungGruppen.Count is 0. The dictionary is cleared in place, keeping the same
    ''' instance.
    ''' </summary>
    Public Sub Clear() Implements IEinstellungenPreise.Clear
        Me.BruttoJaNein = False
        Me.VKPreislisteID = 0
        Me.Basisspalte = PreisBasisSpalte.None
        Me.ProzentVeraenderung = 0
        Me.StandardpreisVerwenden = True
        Me.ProzentGruppe = Prozentgruppe.None
        Me.RundenPreis = RundenWert.None
        Me.PreiskorrekturErlaubt = True
        Me.ProzentVeraenderungGruppen.Clear()
    End Sub

#End Region

End Class
End Namespace
