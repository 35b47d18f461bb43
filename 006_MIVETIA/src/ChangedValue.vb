''' <summary>
''' Holds one recorded change as an old value, a new value and a dot-separated path, which both
''' constructors build through Combine from an optional parent path and a property name.
''' </summary>
Public Class ChangedValue
    Implements IChangedValue

    Private _objNewValue As Object
    Private _objOldValue As Object
    Private _strPropertyPath As String

    Friend Sub New(PropertyName As String, OldValue As Object, NewValue As Object)
        Me.New(Nothing, PropertyName, OldValue, NewValue)
    End Sub

    Friend Sub New(PropertyPath As String, PropertyName As String, OldValue As Object, NewValue As Object)
        Me._strPropertyPath = Combine(PropertyPath, PropertyName)
        Me._objOldValue = OldValue
        Me._objNewValue = NewValue
    End Sub

    Public ReadOnly Property NewValue As Object Implements IChangedValue.NewValue
        Get
            Return Me._objNewValue
        End Get
    End Property

    Public ReadOnly Property OldValue As Object Implements IChangedValue.OldValue
        Get
            Return Me._objOldValue
        End Get
    End Property

    Public ReadOnly Property PropertyPath As String Implements IChangedValue.PropertyPath
        Get
            Return Me._strPropertyPath
        End Get
    End Property

    ''' <summary>
    ''' Joins path and name with a dot and drops whichever side is null or empty: ("Order", "Total")
    ''' gives "Order.Total", (Nothing, "Total") gives "Total", and ("Order", "") gives "Order".
    ''' </summary>
    Public Shared Function Combine(PropertyPath As String, PropertyName As String) As String
        If String.IsNullOrEmpty(PropertyName) Then
            Return PropertyPath
        End If
        If String.IsNullOrEmpty(PropertyPath) Then
            Return PropertyName
        End If
        Return PropertyPath & "." & PropertyName
    End Function
End Class
