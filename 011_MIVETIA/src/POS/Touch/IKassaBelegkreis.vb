' Settable ID, KassaNummer and FiliallagerID; passed as a sequence to InitializeAdminModus.
Namespace POS.Touch
    Public Interface IKassaBelegkreis
        Property ID As Long

        Property KassaNummer As Integer

        Property FiliallagerID As Long

    End Interface
End Namespace
