Imports System.Windows.Threading
Imports MIVETIA.MaxxClient.DataContracts
Imports MIVETIA.MaxxClient.Management

Namespace ViewModel
''' <summary>
''' Data service behind a document list view. It inherits Settings, ProgramKey and DatabaseGuid from
''' IDataService, and IDisposable, so whoever creates it should dispose it. The booking month and
''' year getters are nullable, so any validity check must handle Nothing. The fiscal year start
''' month counts from January = 0, so a result of 3 means the year starts in April; Nothing means
''' there is only one fiscal year per program package. After SelectedParameterChanged, listeners can
''' re-read GetSelectedParameterPropertyNames.
''' </summary>
Public Interface IDocumentListDataService
    Inherits IDataService
    Inherits IDisposable

    ''' <summary>
    ''' Benutzereinstellungen für die View und ihre ViewModels.
    ''' </summary>
    ReadOnly Property UserSettings As IUserSettingsDocumentList

    ''' <summary>
    ''' Zur Zeit aktueller Kontakt.
    ''' </summary>
    ReadOnly Property CurrentKontakt As KontaktInfo

    ''' <summary>
    ''' Zur Zeit aktuelles Produkt.
    ''' </summary>
    ReadOnly Property CurrentProdukt As ProduktInfo

    ''' <summary>
    ''' Zur Zeit aktueller Beleg.
    ''' </summary>
    ReadOnly Property CurrentBeleg As BelegInfo

    ''' <summary>
    ''' True ===> MaxxBoxx soll benutzt werden. Die Konfiguration ist aktiv.
    ''' </summary>
    ReadOnly Property IsMaxxBoxx As Boolean

    ''' <summary>
    ''' Dispatcher des MainThread.
    ''' </summary>
    ReadOnly Property Dispatcher As Dispatcher

    ''' <summary>
    ''' Wird aufgerufen wenn eine Parameteränderung ausgelöst wurde.
    ''' </summary>
    Event SelectedParameterChanged As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Return the list of parameters which have been selected by the user.
    ''' </summary>
    Function GetSelectedParameterPropertyNames() As IEnumerable(Of String)

    ''' <remarks>
    ''' Wird benötigt um die Gültigkeit zu prüfen.
    ''' </remarks>
    Function GetAktuellesBuchungsMonat() As Integer?

    ''' <remarks>
    ''' Wird benötigt um die Gültigkeit zu prüfen.
    ''' </remarks>
    Function GetAktuellesBuchungsJahr() As Integer?

    ''' <remarks>
    ''' Wird als Information benötigt um ggf. in einem Jahr die Monate freizugeben.
    ''' </remarks>
    Function GetMoeglicheBuchungsJahre() As IEnumerable(Of Integer)

    ''' <remarks>
    ''' Wird benötigt um die Belege zu filtern.
    ''' </remarks>
    Function GetMoeglicheWirtschaftsJahre() As IEnumerable(Of Integer)

    ''' <returns>
    ''' Den Monat (Januar=0) in dem das Wirtschaftsjahr beginnt.
    ''' Liefert Null wenn es nur ein Wirtschaftsjahr pro Programmpaket gibt.
    ''' </returns>
    ''' <remarks>
    ''' Wird benötigt um die Belege zu filtern.
    ''' </remarks>
    Function GetWirtschaftsjahrBeginntMitMonat() As Integer?


    ''' <summary>
    ''' Liefert ein <seealso cref="KontaktInfo"/> Objekt wenn eine passende E-Mail Adresse gefunden wurde.
    ''' </summary>
    ''' <param name="emailAddress">Die E-Mail Adresse welche ermittelt werden soll.</param>
    ''' <returns>
    ''' Liefert das erste <seealso cref="KontaktInfo"/> Objekt mit einer passenden E-Mail Adresse.
    ''' </returns>
    Function GetKontaktInfoByEmailAddressAsync(emailAddress As String) As Task(Of KontaktInfo)

    ''' <summary>
    ''' Bereinigen der Datensätze durch Zusammenführung
    ''' </summary>
    ''' <param name="kontaktInfo"></param>
    ''' <param name="emailAddress"></param>
    ''' <returns></returns>
    Function UpdateKontaktEmailAddressAsync(kontaktInfo As KontaktInfo,
                                            emailAddress As String) As Task

End Interface
End Namespace
