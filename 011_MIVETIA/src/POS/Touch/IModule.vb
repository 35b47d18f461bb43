' Two settable flags, BasicKassa and ErweitertesModul, exposed through
' IEinstellungenKassa.FaktModul.
Namespace POS.Touch
    Public Interface IModule
        Inherits IObjectBase

        Property BasicKassa As Boolean

        Property ErweitertesModul As Boolean

    End Interface
End Namespace
