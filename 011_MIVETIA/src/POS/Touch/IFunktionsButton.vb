' Touch button contract built on IImageContent, so it also exposes ImageData and ShowImage. Type
' holds a FunktionsType and Gruppe a FunktionsGruppe; BenutzerDefiniert and TabletButton are
' read-only.
Namespace POS.Touch
    Public Interface IFunktionsButton
        Inherits IImageContent

        Property ID As Long

        Property Type As FunktionsType

        Property Gruppe As FunktionsGruppe

        Property Text As String

        Property HeaderText As String

        Property Visible As Boolean

        Property Enabled As Boolean

        ReadOnly Property BenutzerDefiniert As Boolean

        Property UserDataDecimalValue As Decimal?

        Property UserDataLongValue As Long?

        Property ButtonIndex As Integer

        Property Flag As Integer

        ReadOnly Property TabletButton As Boolean

    End Interface
End Namespace
