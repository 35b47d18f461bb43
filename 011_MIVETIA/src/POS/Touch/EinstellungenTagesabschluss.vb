' Holds the user's choices for the day-end close: print option, export settings, automatic journal
' printing, the two printer names and what happens after closing. Every settable value is stored
' through SetProperty of the base class. The AbschlussOption getter replaces a stored None with
' InKassaBleiben, so readers always get a concrete choice.
Namespace POS.Touch
    Public Class EinstellungenTagesabschluss
        Inherits ObjectBase
        Implements IEinstellungenTagesabschluss


        Public Property DruckOption As DruckOption Implements IEinstellungenTagesabschluss.DruckOption
            Get
                Return _objDruckOption
            End Get
            Set(value As DruckOption)
                SetProperty(_objDruckOption, value)
            End Set
        End Property
        ''' <summary>
        ''' Starts as None until the setter assigns a print option.
        ''' </summary>
        Private _objDruckOption As DruckOption = MIVETIA.POS.Touch.DruckOption.None

        Public ReadOnly Property EinstellungenAusdruckExport As IEinstellungenAusdruckExport Implements IEinstellungenTagesabschluss.EinstellungenAusdruckExport
            Get
                Return _objEinstellungenAusdruckExport
            End Get
        End Property
        ''' <summary>
        ''' Created together with the settings object and never replaced, because the property has
        ''' no setter; callers change its contents, not the reference.
        ''' </summary>
        Private _objEinstellungenAusdruckExport As New EinstellungenAusdruckExport

        Public Property JournalAutomatischDrucken As Boolean Implements IEinstellungenTagesabschluss.JournalAutomatischDrucken
            Get
                Return _booJournalAutomatischDrucken
            End Get
            Set(value As Boolean)
                SetProperty(_booJournalAutomatischDrucken, value)
            End Set
        End Property
        Private _booJournalAutomatischDrucken As Boolean = False


        Public Property NameDruckerKassa As String Implements IEinstellungenTagesabschluss.NameDruckerKassa
            Get
                Return _strNameDruckerKassa
            End Get
            Set(value As String)
                SetProperty(_strNameDruckerKassa, value)
            End Set
        End Property
        ''' <summary>
        ''' Both printer names start as empty strings, not Nothing.
        ''' </summary>
        Private _strNameDruckerKassa As String = String.Empty

        Public Property NameDruckerFakt As String Implements IEinstellungenTagesabschluss.NameDruckerFakt
            Get
                Return _strNameDruckerFakt
            End Get
            Set(value As String)
                SetProperty(_strNameDruckerFakt, value)
            End Set
        End Property
        Private _strNameDruckerFakt As String = String.Empty

        Public Property AbschlussOption As AbschlussOption Implements IEinstellungenTagesabschluss.AbschlussOption
            Get
                ' A stored None is never returned. A fresh instance therefore reads
                ' InKassaBleiben, while the field itself keeps None until a value is set.
                If _objAbschlussOption = MIVETIA.POS.Touch.AbschlussOption.None Then
                    Return MIVETIA.POS.Touch.AbschlussOption.InKassaBleiben
                Else
                    Return _objAbschlussOption
                End If

            End Get
            Set(value As AbschlussOption)
                SetProperty(_objAbschlussOption, value)
            End Set
        End Property
        Private _objAbschlussOption As AbschlussOption = MIVETIA.POS.Touch.AbschlussOption.None
    End Class
End Namespace
