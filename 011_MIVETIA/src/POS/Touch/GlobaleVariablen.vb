Namespace Global.My
    ''' <summary>
    ''' Values shown on every screen of the till: TILLFORMULAR is the name of the till form
    ''' (the till's own name), shown under the cashier in the closing area.
    ''' </summary>
    Public NotInheritable Class GlobaleVariablen
        Inherits MIVETIA.BindingObjectBase

        Public Shared ReadOnly Property VarInfo As New GlobaleVariablen

        Private _strTillFormular As String = String.Empty
        Public Property TILLFORMULAR As String
            Get
                Return _strTillFormular
            End Get
            Set(value As String)
                _strTillFormular = value
                OnPropertyChanged("TILLFORMULAR")
            End Set
        End Property

    End Class
End Namespace
