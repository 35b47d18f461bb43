Imports System.Runtime.InteropServices
Namespace POS.RKSV

    ''' <summary>
    ''' Art des Karten
    ''' </summary>
    <ComVisible(True)> _
    Public Enum ZugriffsArt32

        ''' <summary>
        ''' Chipkartenleser
        ''' </summary>
        Chip = 0

        ''' <summary>
        ''' Chipkartenleser im Netzwerk
        ''' </summary>
        ChipImNetzwerk = 1

        ''' <summary>
        ''' Mobile-Signatur
        ''' </summary>
        Mobile = 2

    End Enum

End Namespace
