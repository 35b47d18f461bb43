' ReferenceValue pairs a nonzero integer id with a display string, which is also its ToString.
' ReferenceValues collects them, builds entries from list items through ToReferenceValue for a
' given field, and renders them as one joined string.
Imports MIVETIA.Base

Namespace List


  Public Class ReferenceValue
    Inherits ObjectBase

    Friend Sub New(internalId As Integer, value As String)
      ' An id of 0 is rejected.
      If internalId = 0 Then Throw New InvalidOperationException("Id of reference value can not be null!")
      _Value = value
      _InternalId = internalId

    End Sub

    Private ReadOnly _InternalId As Integer

    Public ReadOnly Property InternalId As Integer
      Get
        Return _InternalId
      End Get
    End Property

    Private ReadOnly _Value As String
    Public ReadOnly Property Value As String
      Get
        Return _Value
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return Me.Value
    End Function

  End Class

  Public Class ReferenceValues
    Inherits ObjectCollection(Of ReferenceValue)

    Sub New()

    End Sub

    Sub New(collection As IEnumerable(Of ReferenceValue))
      MyBase.New(collection)
    End Sub

    ''' <summary>
    ''' An empty collection yields Nothing rather than an empty string; otherwise the values are
    ''' joined, e.g. "A; B".
    ''' </summary>
    Public Overrides Function ToString() As String
      'Wird gebraucht bei der Suche
      Return If(Me.Count = 0, Nothing, String.Join("; ", Me))
    End Function

    Public Overloads Sub Add(fieldDefinition As FieldDefinition, listItem As ListItemBase)
      MyBase.Add(listItem.ToReferenceValue(fieldDefinition))
    End Sub

    ''' <summary>
    ''' Each item goes through the single-item overload using the same field definition.
    ''' </summary>
    Public Overloads Sub Add(fieldDefinition As FieldDefinition, listItems As IEnumerable(Of ListItemBase))
      For Each listItem In listItems
        Add(fieldDefinition, listItem)
      Next
    End Sub


  End Class

End Namespace
