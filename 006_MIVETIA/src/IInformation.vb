''' <summary>
''' Reports whether infos exist and returns them as IInfo items.
''' </summary>
Public Interface IInformation
    Function HasInfos() As Boolean
    Function GetInfos() As IEnumerable(Of IInfo)

End Interface
