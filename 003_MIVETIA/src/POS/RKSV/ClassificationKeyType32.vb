Imports System.Runtime.InteropServices
Namespace POS.RKSV

    ''' <summary>
    ''' Art der Kennzahl.
    ''' </summary>
    <ComVisible(True)> _
    Public Enum ClassificationKeyType32

        ''' <summary>
        ''' Buchhaltung UID
        ''' </summary>
        UID = 0

        ''' <summary>
        ''' Buchhaltung GLN
        ''' </summary>
        GLN = 1

        ''' <summary>
        ''' FA Steuer
        ''' </summary>
        FASteuer = 2

    End Enum

End Namespace
