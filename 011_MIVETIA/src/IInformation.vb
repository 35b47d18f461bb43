''' <summary>
''' Reports whether informational items exist and returns them as IInfo.
''' </summary>
Public Interface IInformation

    Function HasInfos() As Boolean
    Function GetInfos() As IEnumerable(Of IInfo)

End Interface
