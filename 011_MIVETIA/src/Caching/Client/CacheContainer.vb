Namespace Caching.Client
    Public NotInheritable Class CacheContainer

        Private Shared _objUIFunctions As IUserInterfaceFunctions = Nothing
        ''' <summary>
        ''' The message boxes; a host without WPF sets its own before the first use.
        ''' </summary>
        Public Shared Property UIFunctions As IUserInterfaceFunctions
            Set(value As IUserInterfaceFunctions)
                _objUIFunctions = value
            End Set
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
