Namespace ViewModel
''' <summary>
''' Adds the client-specific settings type, such as the Capture, Upload Filter or MyDocs settings.
''' </summary>
Public Interface IDocumentListDataService(Of TClientSettings)
    Inherits IDocumentListDataService

    ''' <summary>
    ''' Benutzereinstellungen des Clients (Capture, Upload Filter oder MyDocs) für die View und ihre ViewModels.
    ''' </summary>
    ReadOnly Property ClientSettings As TClientSettings

End Interface
End Namespace
