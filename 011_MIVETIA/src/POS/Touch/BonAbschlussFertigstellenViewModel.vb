' Holds the commands offered once a receipt is closed: a second copy, a new cash sale and going
' back to split the receipt. Each is a FunktionsCommand built by the base class from a function
' type. Pressing one therefore runs that function through the base FunktionAusfuehren, which this
' class does not override.
Imports MIVETIA.POS.Client

Namespace POS.Touch
Public Class BonAbschlussFertigstellenViewModel
    Inherits POSViewModelBase

    Public Sub New(CurrentClient As POSClientBase)

        MyBase.New(CurrentClient)

        BonAbschlussZweitschriftCommand = CreateFunktionsCommand(FunktionsType.BonAbschlussZweitschrift)
        NeuerBarverkaufCommand = CreateFunktionsCommand(FunktionsType.NeuerBarverkauf)
        ' The property name differs from its function type, ZurueckBonSplitten. Bindings must use
        ' SplittenCommand.
        SplittenCommand = CreateFunktionsCommand(FunktionsType.ZurueckBonSplitten)

    End Sub

#Region "Commands"

    Private _BonAbschlussZweitschriftCommand As FunktionsCommand
    Public Property BonAbschlussZweitschriftCommand() As FunktionsCommand
        Get
            Return _BonAbschlussZweitschriftCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _BonAbschlussZweitschriftCommand = value
        End Set
    End Property

    Private _NeuerBarverkaufCommand As FunktionsCommand
    Public Property NeuerBarverkaufCommand() As FunktionsCommand
        Get
            Return _NeuerBarverkaufCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _NeuerBarverkaufCommand = value
        End Set
    End Property

    Private _SplittenCommand As FunktionsCommand
    Public Property SplittenCommand() As FunktionsCommand
        Get
            Return _SplittenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _SplittenCommand = value
        End Set
    End Property
#End Region

End Class
End Namespace
