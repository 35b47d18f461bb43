' Row linking a POSOptionButtonID to an ArtikelgruppenID and an UntergruppenID, all Long.
Namespace POS.Touch
    Public Interface IOptionButtonsZuordnungDataItem
        Inherits IObjectBase

        Property ID As Long

        Property POSOptionButtonID As Long

        Property ArtikelgruppenID As Long

        Property UntergruppenID As Long

    End Interface
End Namespace
