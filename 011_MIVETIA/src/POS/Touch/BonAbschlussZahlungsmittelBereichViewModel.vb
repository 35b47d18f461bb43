' Exposes a single command for the payment-method area, created by the base class for the function
' type ZahlungenZuruecksetzen. Execution is left entirely to the base class, since this class adds
' no override.
Imports MIVETIA.POS.Client

Namespace POS.Touch
Public Class BonAbschlussZahlungsmittelBereichViewModel
    Inherits POSViewModelBase

    Public Sub New(CurrentClient As POSClientBase)

        MyBase.New(CurrentClient)

        ZahlungenZuruecksetzenCommand = CreateFunktionsCommand(FunktionsType.ZahlungenZuruecksetzen)

    End Sub

#Region "Commands"
    Private _ZahlungenZuruecksetzenCommand As FunktionsCommand
    Public Property ZahlungenZuruecksetzenCommand() As FunktionsCommand
        Get
            Return _ZahlungenZuruecksetzenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _ZahlungenZuruecksetzenCommand = value
        End Set
    End Property
#End Region

End Class
End Namespace
