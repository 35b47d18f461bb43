Imports System.Runtime.InteropServices
Namespace POS.RKSV

    ''' <summary>
    ''' Belegart
    ''' </summary>
    <ComVisible(True)> _
    Public Enum Belegart32
        ''' <summary>
        ''' Nullbeleg
        ''' </summary>
        Nullbeleg = 0

        ''' <summary>
        ''' Standardbeleg
        ''' </summary>
        Standardbeleg = 1

        ''' <summary>
        ''' Startbeleg
        ''' </summary>
        Startbeleg = 2

        ''' <summary>
        ''' Stornobeleg
        ''' </summary>
        Stornobeleg = 3

        ''' <summary>
        ''' Trainingsbeleg
        ''' </summary>
        Trainingsbeleg = 4
    End Enum

End Namespace
