' Holds one line of a parked receipt and tracks how much of its quantity is to be taken over.
' Menge is fixed at construction, and MengeUebernehmen starts at Menge. MengeUebernahmeErhoehen
' and MengeUebernahmeVerringern move MengeUebernehmen in whole steps, using GetMenge to keep the
' sign of Menge. The Uebernehmen flag and MengeUebernehmen are kept in step through the setters
' and MengeUebernehmenKontrolle: zero taken over means not taken over, anything else means taken
' over. Changes end in OnUebernehmenChanged, which raises UebernehmenChanged and refreshes
' TabletViewAnzeigeMenge.
Namespace POS.Touch
Public Class GeparktePosition
    Inherits ObjectBase
    Implements IGeparktePosition

#Region "Fields"

    Private _lngID As Long = 0
    Private _decMenge As Decimal = Nothing
    Private _decRabattBetrag As Decimal = Nothing
    Private _strProduktNummer As String = Nothing
    Private _strText As String = Nothing
    Private _booUebernehmen As Boolean = True
    Private _decMengeUebernehmen As Decimal = Nothing

#End Region 'Fields

#Region "Constructors"

    Public Sub New(ID As Long, Menge As Decimal, ProduktNummer As String, Text As String,
                   RabattBetrag As Decimal, AutoUebernahme As Boolean)
        Me._lngID = ID
        Me._decMenge = Menge
        ' MengeUebernehmen starts at the full quantity; when AutoUebernahme is False, passing it
        ' through the Uebernehmen setter below is what can reset it to 0.
        Me._decMengeUebernehmen = Menge
        Me._strProduktNummer = ProduktNummer
        Me._strText = Text
        Me._decRabattBetrag = RabattBetrag
        Me.Uebernehmen = AutoUebernahme
        Me.DisableEdit = True
    End Sub

#End Region 'Constructors

#Region "Properties"

    Public ReadOnly Property ID As Long Implements IGeparktePosition.ID
        Get
            Return _lngID
        End Get
    End Property

    Public ReadOnly Property Menge As Decimal Implements IGeparktePosition.Menge
        Get
            Return _decMenge
        End Get
    End Property

    Public ReadOnly Property RabattBetrag As Decimal Implements IGeparktePosition.RabattBetrag
        Get
            Return _decRabattBetrag
        End Get
    End Property

    ''' <summary>
    ''' Whole-step values between 0 and Menge inclusive, counting upward: Menge 3 gives 0,1,2,3;
    ''' Menge -2 gives -2,-1,0; Menge 2.5 gives 0,1,2.
    ''' </summary>
    Public ReadOnly Property MengeListe() As List(Of Decimal) Implements IGeparktePosition.MengeListe
        Get
            Dim list As List(Of Decimal) = New List(Of Decimal)

            If Me.Menge < 0 Then
                For d As Decimal = Me.Menge To 0
                    list.Add(d)
                Next
            Else
                For d As Decimal = 0 To Me.Menge
                    list.Add(d)
                Next
            End If

            Return list
        End Get
    End Property

    Public ReadOnly Property ProduktNummer As String Implements IGeparktePosition.ProduktNummer
        Get
            Return _strProduktNummer
        End Get
    End Property

    Public ReadOnly Property Text As String Implements IGeparktePosition.Text
        Get
            Return _strText
        End Get
    End Property

    Public Property Uebernehmen As Boolean Implements IGeparktePosition.Uebernehmen
        Get
            Return _booUebernehmen
        End Get
        Set(value As Boolean)
            ' The quantity is moved only when SetProperty returns True: False clears it to 0, and
            ' True restores the full Menge. For a non-zero Menge the MengeUebernehmen setter also
            ' runs MengeUebernehmenKontrolle, so change events can fire more than once per
            ' assignment.
            If SetProperty(_booUebernehmen, value, "Uebernehmen") Then
                If value = False Then
                    Me.MengeUebernehmen = 0
                Else
                    Me.MengeUebernehmen = Me.Menge
                End If

                OnUebernehmenChanged()
            End If
        End Set
    End Property

    Public Property MengeUebernehmen As Decimal Implements IGeparktePosition.MengeUebernehmen
        Get
            Return _decMengeUebernehmen
        End Get
        Set(value As Decimal)
            SetProperty(_decMengeUebernehmen, value, "MengeUebernehmen")
            ' For a zero-quantity line the flag is not recomputed, so Uebernehmen can stay True
            ' while 0 is taken over.
            If Me.Menge <> 0 Then
                Me.MengeUebernehmenKontrolle()
            End If
        End Set
    End Property

    Public ReadOnly Property TabletViewAnzeigeMenge As Decimal Implements IGeparktePosition.TabletViewAnzeigeMenge
        Get
            ' Quantity still left on the parked line, e.g. Menge 5 with 2 taken over shows 3.
            Return Me.Menge - Me.MengeUebernehmen
        End Get
    End Property


#End Region 'Properties

#Region "Public Functions"

    Public Sub MengeUebernahmeErhoehen() Implements IGeparktePosition.MengeUebernahmeErhoehen
        ' A zero-quantity line cannot be counted up, so only the flag is switched on.
        If Me.Menge = 0 Then
            _booUebernehmen = True
            OnPropertyChanged("Uebernehmen")
            OnUebernehmenChanged()
        End If

        ' Stops at the full quantity by magnitude: Menge -3 with -1 taken over passes the check (2
        ' <= 3), and GetMenge(False) yields -2; at -3 taken over nothing happens.
        If Math.Abs(Me.MengeUebernehmen) + 1 <= Math.Abs(Me.Menge) Then
            Me.MengeUebernehmen = GetMenge(False)

            If Me.Uebernehmen = False Then
                _booUebernehmen = True
                OnPropertyChanged("Uebernehmen")
            End If

            OnUebernehmenChanged()
        End If
    End Sub

    Public Sub MengeUebernahmeVerringern() Implements IGeparktePosition.MengeUebernahmeVerringern
        If Me.Menge = 0 Then
            _booUebernehmen = False
            OnPropertyChanged("Uebernehmen")
            OnUebernehmenChanged()
        End If

        ' Nothing is removed when the taken-over quantity is already zero; a step down may reach
        ' 0, after which MengeUebernehmenKontrolle clears Uebernehmen.
        If Me.MengeUebernehmen <> 0 Then
            Me.MengeUebernehmen = GetMenge(True)
            OnUebernehmenChanged()
        End If
    End Sub

    Private Sub MengeUebernehmenKontrolle()
        If Me.MengeUebernehmen = 0 Then
            _booUebernehmen = False
            OnPropertyChanged("Uebernehmen")
        Else
            _booUebernehmen = True
            OnPropertyChanged("Uebernehmen")
        End If

        OnUebernehmenChanged()
    End Sub

    ''' <summary>
    ''' Works on the magnitude and reapplies the sign of Menge, so negative lines step toward more
    ''' negative values: Menge -4, taken over -2, Minus False gives -3. Decreasing is floored at 0
    ''' (0.5 minus 1 gives 0), and Menge 0 makes every result 0.
    ''' </summary>
    Private Function GetMenge(Minus As Boolean) As Decimal
        Dim dcmSign As Integer = Math.Sign(Me.Menge)
        Dim dcmNewMenge As Decimal = Math.Abs(Me.MengeUebernehmen)

        If Minus = True Then
            dcmNewMenge = Math.Max(dcmNewMenge - 1, 0D)
        Else
            dcmNewMenge += 1
        End If

        dcmNewMenge *= dcmSign

        Return dcmNewMenge
    End Function

    Private Sub OnUebernehmenChanged()
        RaiseEvent UebernehmenChanged(Me, EventArgs.Empty)
        OnPropertyChanged("TabletViewAnzeigeMenge")
    End Sub

#End Region 'Public Functions

#Region "Events"

    Public Event UebernehmenChanged As EventHandler(Of EventArgs) Implements IGeparktePosition.UebernehmenChanged

#End Region 'Events

End Class
End Namespace
