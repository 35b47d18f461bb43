Namespace Caching.Client
    Public NotInheritable Class CacheContainer

        Private Shared _objUIFunctions As IUserInterfaceFunctions = Nothing
        Public Shared ReadOnly Property UIFunctions As IUserInterfaceFunctions
            Get
                ' Created on first access, then the same instance is returned to every caller.
                If _objUIFunctions Is Nothing Then
                    _objUIFunctions = New MIVETIA.POS.Touch.UserInterfaceFunctions
                End If
                Return _objUIFunctions
            End Get
        End Property

    End Class
End Namespace
