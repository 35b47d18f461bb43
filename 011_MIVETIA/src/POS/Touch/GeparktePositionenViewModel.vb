' Holds the data for a dialog listing parked positions together with a receipt text. Both are
' filled once in the constructor from the client's park function and read through two read-only
' properties. The close command calls Close(False) on the view model.
Imports MIVETIA.POS.Client

Namespace POS.Touch
Public Class GeparktePositionenViewModel
    Inherits POSViewModelBase

#Region "Primitive Properties"

    Public Property SchliessenCommand As Command

#End Region

#Region "Web Properties"
    ''' <summary>
    ''' Created once and never replaced, so the constructor fills this same instance through
    ''' AnzeigePositionen with AddRange.
    ''' </summary>
    Private _objAnzeigePositionen As New ObjectList(Of IGeparktePosition)
    Private _AnzeigeBonText As String = String.Empty


#End Region


#Region "Methods"

    Public Sub New(ByVal CurrentClient As POSClientBase, ByVal Umparken As Boolean)
        MyBase.New(CurrentClient)

        SchliessenCommand = New Command(Sub()
                                            Me.Close(False)
                                        End Sub)

        ' With Umparken the text and positions come from the one bon chosen for re-parking.
        ' Otherwise they come from the display text of the selected bons and from the existing
        ' positions.
        If Umparken = True Then
            Me._AnzeigeBonText = Me.Client.ParkFunktion.UmparkenSelectedBon.Text
            Me.AnzeigePositionen.AddRange(Me.Client.ParkFunktion.UmparkenSelectedBon.Positionen)
        Else
            Me._AnzeigeBonText = Me.Client.ParkFunktion.AnzeigeSelectedBons
            Me.AnzeigePositionen.AddRange(Me.Client.ParkFunktion.VorhandenePositionen)
        End If

    End Sub

#End Region

#Region "Folder"

    Public ReadOnly Property AnzeigePositionen As ObjectList(Of IGeparktePosition)
        Get
            Return _objAnzeigePositionen
        End Get
    End Property

    Public ReadOnly Property AnzeigeBonText As String
        Get
            Return _AnzeigeBonText
        End Get
    End Property


#End Region

End Class
End Namespace
