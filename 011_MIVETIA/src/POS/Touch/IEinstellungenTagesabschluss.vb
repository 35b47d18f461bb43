' Holds JournalAutomatischDrucken, a DruckOption with two printer-name strings, an
' AbschlussOption, and a read-only nested IEinstellungenAusdruckExport.
Imports System.ComponentModel

Namespace POS.Touch
    ''' <summary>
    ''' Allgemeine Einstellungen
    ''' </summary>
    Public Interface IEinstellungenTagesabschluss
        Inherits IObjectBase

        Property JournalAutomatischDrucken As Boolean

        Property DruckOption As DruckOption
        Property NameDruckerKassa As String

        Property NameDruckerFakt As String

        Property AbschlussOption As AbschlussOption

        ReadOnly Property EinstellungenAusdruckExport As IEinstellungenAusdruckExport

    End Interface
End Namespace
