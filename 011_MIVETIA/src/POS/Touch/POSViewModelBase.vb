' A view-model base that holds the POS client and builds function-button commands from it. Each
' command looks up its button on the client and routes execution to FunktionAusfuehren. In admin
' mode, every button except AdminSettings goes to the overridable FunktionAusfuehrenAdminModus
' hook, which does nothing by default. Otherwise the client runs the function, and any exception
' is shown to the user.
Imports MIVETIA.POS.Client
Imports MIVETIA.Caching.Client

Namespace POS.Touch

    Public Class POSViewModelBase
        Inherits ViewModelBase

        Private _objClient As POSClientBase = Nothing
        Public ReadOnly Property Client As POSClientBase
            Get
                Return _objClient
            End Get
        End Property

        Public Sub New(CurrentClient As POSClientBase)
            _objClient = CurrentClient
        End Sub

        Protected Function CreateFunktionsCommand(Type As FunktionsType) As FunktionsCommand
            Return New FunktionsCommand(Me.Client.GetFunktionsButton(Type), AddressOf Me.FunktionAusfuehren(Of IFunktionsButton))
        End Function

        Protected Function CreateFunktionsCommand(Type As FunktionsType, TabletButton As Boolean) As FunktionsCommand
            Return New FunktionsCommand(Me.Client.GetFunktionsButton(Type, TabletButton), AddressOf Me.FunktionAusfuehren(Of IFunktionsButton))
        End Function

        ''' <summary>
        ''' Override this to handle buttons pressed in admin mode. The base version ignores them.
        ''' </summary>
        Protected Overridable Sub FunktionAusfuehrenAdminModus(Funktion As IFunktionsButton)

        End Sub

        ''' <summary>
        ''' As an Async Sub it can't be awaited by the command. Exceptions are therefore caught here
        ''' and shown, not passed back to the caller.
        ''' </summary>
        Protected Overridable Async Sub FunktionAusfuehren(Of T As IFunktionsButton)(Funktion As T)
            Try
                ' AdminSettings always bypasses the admin hook, so it can still run while admin
                ' mode is active.
                If Me.Client.AdminModus And Funktion.Type <> FunktionsType.AdminSettings Then
                    FunktionAusfuehrenAdminModus(Funktion)
                Else
                    Await Me.Client.FunktionAusfuehren(Funktion)
                End If
            Catch ex As Exception
                CacheContainer.UIFunctions.ShowException(ex)
            End Try
        End Sub

    End Class
End Namespace
