''' <summary>
''' Contract for a paged list: the view reports each shown item index, and another page is loaded
''' while HasMorePages is True.
''' </summary>
Public Interface IAutoPaging

    ''' <summary>
    ''' Wird um aktuell angezeigte Position (100%) in der ItemList mitzuteilen.
    ''' </summary>
    ''' <param name="itemIndex"></param>
    Sub ItemLoaded(itemIndex As Integer)

    ''' <summary>
    ''' Nächste Seite laden (falls vorhanden).
    ''' </summary>
    Sub LoadNextPage()

    ''' <summary>
    ''' Wenn True, dann gibt es weitere Daten welche geladen werden können.
    ''' </summary>
    ReadOnly Property HasMorePages As Boolean
End Interface
