''' <summary>
''' Anzeige von Dialogen mit Nachrichten.
''' </summary>
Public Interface IMessageService
    ''' <summary>
    ''' Zeigt eine Nachricht in einer modalen Dialogbox an die OK und Cancel enthält.
    ''' </summary>
    ''' <param name="message"></param>
    ''' <returns>
    ''' Returns True when the OK option was selected;
    ''' otherwise, False.
    ''' </returns>
    Function ShowYesNoMessageBox(message As String) As Boolean

    ''' <overloads>
    ''' Zeigt eine Nachricht in der aktuellen Anwendung an, und erwartet Benutzereingabe, um die Anwendung abzuschließen.
    ''' </overloads>
    ''' <summary>Zeigt eine Nachricht in einer modalen Dialogbox an die OK und Cancel enthält.</summary>
    ''' <param name="message">Text der Nachricht</param>
    ''' <returns>
    ''' <list type="bullet">
    '''     <item>True, wenn JA gewählt wurde.</item>
    '''     <item>Null, wenn ABBRECHEN gewählt wurde.</item>
    '''     <item>False, wenn NEIN gewählt wurde</item>
    ''' </list>
    ''' </returns>
    Function ShowYesNoCancelMessageBox(message As String) As Boolean?

    ''' <summary>Zeigt eine Fehlermeldung in einer modalen Dialogbox an.</summary>
    ''' <param name="message">Text der Nachricht</param>
    Sub ShowErrorMessageBox(message As String)

    ''' <summary>Die Details einer Exception werden in einer modalen Dialogbox angezeigt.</summary>
    ''' <param name="ex">Die anzuzeigende Exception</param>
    Sub ShowException(ex As Exception)

    ''' <summary>Zeigt eine Info-Nachricht in einer modalen Dialogbox an.</summary>
    ''' <param name="message">Nachricht die angezeigt werden soll.</param>
    Sub ShowInfoMessageBox(message As String)

    ''' <summary>
    ''' Zeigt einen Dialog "Save file..." an.
    ''' </summary>
    ''' <param name="initialFileName">
    ''' The hint of which path to present in the dialog.
    ''' </param>
    ''' <returns>
    ''' Liefert den Pfad zur Startup-Folder, 
    ''' wenn der Dialog abgebrochen wurde.
    ''' </returns>
    Function ShowSaveFileDialog(initialFileName As String) As String


    ''' <summary>
    ''' Zeigt einen Dialog "Requesting user's input for a path" an.
    ''' </summary>
    ''' <returns>
    ''' Liefert <see cref="String.Empty"/>, 
    ''' wenn der Dialog abgebrochen wurde.
    ''' </returns>
    Function ShowFolderBrowserDialog() As String

End Interface
