' Function button extended with a read-only BelegArtType.
Namespace POS.Touch
    Public Interface IFunktionsButton_BelegArt_AbschlussAuswahl
        Inherits IFunktionsButton

        ReadOnly Property BelegArtType As BelegArtType

    End Interface
End Namespace
