' Long ID with Bezeichnung text; passed as a sequence to InitializeAdminModus.
Namespace POS.Touch
    Public Interface IFiliallager
        Property ID As Long

        Property Bezeichnung As String

    End Interface
End Namespace
