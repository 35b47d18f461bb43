' Turns each call of the POS data service interface into background work by wrapping the matching
' Data.DataAccess32 call in Task.Factory.StartNew and returning that task to the caller. The
' caller awaits or continues the task, and an exception thrown by the data access is captured in
' the task rather than thrown at the call site. The Warengruppen collection given to the
' constructor is the one piece of shared state. It is passed on to the navigation button, product
' button and Warengruppe saves. A small holder class pairs an integer type code with an untyped
' payload.
Imports System.Threading.Tasks
Imports System.Collections.ObjectModel
Imports MIVETIA.POS.Client
Imports MIVETIA.POS.Data.Entity
Imports MIVETIA.POS.Touch
Imports MIVETIA.POS.Touch.Client

Namespace POS.Fakt32.Client
  Public Class POSDataServiceClient32
    Implements IPOSDataServiceClient


    ''' <summary>
    ''' Held for the object's lifetime and never replaced. Each save that needs it reads it from
    ''' inside the task, so it may be read on another thread while the caller still uses it.
    ''' </summary>
    Private _objWarengruppenCollection As WarengruppenCollection

    ''' <summary>
    ''' The collection is stored as given, without a copy or a null check, so any later changes to
    ''' it by the caller are seen by later saves.
    ''' </summary>
    Public Sub New(WarengruppenCollection As WarengruppenCollection)
      _objWarengruppenCollection = WarengruppenCollection
    End Sub

    ''' <summary>
    ''' asynch. Funktionsbutton speichern
    ''' </summary>
    ''' <param name="FunktionsButton">der Funktionsbutton</param>
    ''' <returns>Task</returns>
    Public Function FunktionsButtonSpeichern(FunktionsButton As IFunktionsButton) As Task Implements IPOSDataServiceClient.FunktionsButtonSpeichern
      ' StartNew queues the lambda on the current task scheduler and returns at once. No call here
      ' waits for an earlier task, so two saves started one after another may overlap or finish in
      ' any order. The caller must chain them if order matters.
      Return Task.Factory.StartNew(Sub()
                                     Data.DataAccess32.FunktionsButtonSpeichern(FunktionsButton)
                                   End Sub)
    End Function

    ''' <summary>
    ''' asynch. Mehrere Funktionsbuttons speichern
    ''' </summary>
    ''' <param name="FunktionsButtons">Funktionsbuttons (List oder Collection)</param>
    ''' <returns>Task</returns>
    Public Function FunktionsButtonsSpeichern(FunktionsButtons As IEnumerable(Of IFunktionsButton)) As Task Implements IPOSDataServiceClient.FunktionsButtonsSpeichern
      ' The lambda captures the sequence itself, not its items. If the caller changes a List
      ' before the task enumerates it, the saved set reflects the change.
      Return Task.Factory.StartNew(Sub()
                                     Data.DataAccess32.FunktionsButtonsSpeichern(FunktionsButtons)
                                   End Sub)
    End Function

    ''' <summary>
    ''' asynch. Navigationsbutton Löschen
    ''' </summary>
    ''' <param name="NavigationsButton">der Navigationsbutton</param>
    ''' <returns>Task</returns>
    Public Function NavigationsButtonLoeschen(NavigationsButton As INavigationsButton, Einstellungen As IEinstellungenKassa) As Task Implements IPOSDataServiceClient.NavigationsButtonLoeschen
      Return Task.Factory.StartNew(Sub()
                                     Data.DataAccess32.NavigationsButtonLoeschen(NavigationsButton, Einstellungen)
                                   End Sub)
    End Function

    ''' <summary>
    ''' asynch. speichert alle Navigationsbuttons im Favoritenbereich
    ''' </summary>
    ''' <param name="NavigationsButtons">alle Navigationsbuttons</param>
    ''' <returns>Task</returns>
    Public Function NavigationsButtonReihenfolgeSpeichern(NavigationsButtons As INavigationsButtonsCollection) As Task Implements IPOSDataServiceClient.NavigationsButtonReihenfolgeSpeichern
      Return Task.Factory.StartNew(Sub()
                                     Data.DataAccess32.NavigationsButtonReihenfolgeSpeichern(NavigationsButtons)
                                   End Sub)
    End Function

    ''' <summary>
    ''' asynch. Navigationsbutton speichern
    ''' </summary>
    ''' <param name="NavigationsButton">der Navigationsbutton</param>
    ''' <returns>Task</returns>
    Public Function NavigationsButtonSpeichern(NavigationsButton As INavigationsButton, Einstellungen As IEinstellungenKassa) As Task Implements IPOSDataServiceClient.NavigationsButtonSpeichern
      Return Task.Factory.StartNew(Sub()
                                     ' Unlike the delete, the save also gets the shared
                                     ' Warengruppen collection. A change to navigation buttons
                                     ' therefore has that context available on saving but not on
                                     ' deleting.
                                     Data.DataAccess32.NavigationsButtonSpeichern(_objWarengruppenCollection, NavigationsButton, Einstellungen)
                                   End Sub)
    End Function

    ''' <summary>
    ''' asynch. Optionsbutton speichern
    ''' </summary>
    ''' <param name="OptionsButton">der Optionsbutton</param>
    ''' <returns>Task</returns>
    Public Function OptionsButtonSpeichern(OptionsButton As IOptionsButton, Einstellungen As IEinstellungenKassa) As Task Implements IPOSDataServiceClient.OptionsButtonSpeichern
      Return Task.Factory.StartNew(Sub()
                                     Data.DataAccess32.OptionsButtonSpeichern(OptionsButton, Einstellungen)
                                   End Sub)
    End Function

    ''' <summary>
    ''' asynch. Optionsbutton löschen
    ''' </summary>
    ''' <param name="OptionsButton">der Optionsbutton</param>
    ''' <returns>Task</returns>
    Public Function OptionsButtonLoeschen(OptionsButton As IOptionsButton, Einstellungen As IEinstellungenKassa) As Task Implements IPOSDataServiceClient.OptionsButtonLoeschen
      Return Task.Factory.StartNew(Sub()
                                     Data.DataAccess32.OptionsButtonLoeschen(OptionsButton, Einstellungen)
                                   End Sub)
    End Function

    ''' <summary>
    ''' asynch. Produktbutton speichern
    ''' </summary>
    ''' <param name="ProduktButton">der Produktbutton</param>
    ''' <returns>Task</returns>
    Public Function ProduktButtonSpeichern(ProduktButton As IProduktButton, FavoritenBereich As INavigationsButton) As Task Implements IPOSDataServiceClient.ProduktButtonSpeichern
      Return Task.Factory.StartNew(Sub()
                                     ' Here the second argument is a favourites-area navigation
                                     ' button and not the cash register settings, as in the other
                                     ' button saves.
                                     Data.DataAccess32.ProduktButtonSpeichern(_objWarengruppenCollection, ProduktButton, FavoritenBereich)
                                   End Sub)
    End Function


    ''' <summary>
    ''' asynch. Produktbutton löschen
    ''' </summary>
    ''' <param name="ProduktButton">der Produktbutton</param>
    ''' <returns>Task</returns>
    Public Function ProduktButtonLoeschen(ProduktButton As IProduktButton, Einstellungen As IEinstellungenKassa) As Task Implements IPOSDataServiceClient.ProduktButtonLoeschen
      Return Task.Factory.StartNew(Sub()
                                     Data.DataAccess32.ProduktButtonLoeschen(ProduktButton, Einstellungen)
                                   End Sub)
    End Function

    ''' <summary>
    ''' asynch. Warengruppe abspeichern
    ''' </summary>
    ''' <param name="Warengruppe">Warengruppe</param>
    ''' <param name="Einstellungen">Einstellungen</param>
    ''' <returns>Task</returns>
    Public Function WarengruppeSpeichern(Warengruppe As IWarengruppenAuswahlItem, Einstellungen As IEinstellungenKassa) As Task Implements IPOSDataServiceClient.WarengruppeSpeichern
      Return Task.Factory.StartNew(Sub()
                                     ' The argument order differs from the other calls: the item
                                     ' comes first, then the shared collection, then the settings.
                                     Data.DataAccess32.WarengruppeSpeichern(Warengruppe, _objWarengruppenCollection, Einstellungen)
                                   End Sub)

    End Function

    Public Function KundenSucheStarten(FilterKundeSuchen As FilterKundeSuchen) As Task(Of IKundenSucheData) Implements IPOSDataServiceClient.KundenSucheStarten
      ' This is the only member with a result. A Function lambda makes StartNew return Task(Of
      ' IKundenSucheData), whose Result is the value GetKunden returns. Reading Result before the
      ' task ends blocks, and it rethrows a search failure wrapped in an AggregateException.
      Return Task.Factory.StartNew(Function() Data.DataAccess32.GetKunden(FilterKundeSuchen))
    End Function

    Public Function KundenNotizenSpeichern(KundenID As Long, Notizen As String) As Task Implements IPOSDataServiceClient.KundenNotizenSpeichern
      ' The ID and notes are passed by value into the closure, so the values saved are the ones
      ' given at the call.
      Return Task.Factory.StartNew(Sub()
                                     Data.DataAccess32.KundenNotizenSpeichern(KundenID, Notizen)
                                   End Sub)
    End Function

    Public Function EinstellungNotizblockAufrufSpeichern(VerkaeuferID As Long, Value As Boolean) As Task Implements IPOSDataServiceClient.EinstellungNotizblockAufrufSpeichern
      Return Task.Factory.StartNew(Sub()
                                     ' The Boolean is passed by value, so the flag saved for this
                                     ' seller is the value at the time of the call.
                                     Data.DataAccess32.EinstellungNotizblockAufrufSpeichern(VerkaeuferID, Value)
                                   End Sub)
    End Function
  End Class

  ''' <summary>
  ''' A plain container with no behaviour. Any meaning of DataType and any cast of Data are left to
  ''' the code that fills and reads it.
  ''' </summary>
  Public Class EventDataItem

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The default is 0 until it is set, because the empty constructor assigns nothing.
    ''' </summary>
    Public Property DataType As Integer

    ''' <summary>
    ''' Untyped, so a reader must know the matching DataType to cast the value correctly. It is
    ''' Nothing until set.
    ''' </summary>
    Public Property Data As Object
  End Class

End Namespace
