' Regular-expression check for account names in e-mail form: the part before '@' allows letters,
' digits, ß and common symbols in dot-separated runs, and the domain must be dot-separated
' lowercase labels.
Imports System.ComponentModel.DataAnnotations

Namespace Management.User
Public Class UserNameAttribute
    Inherits RegularExpressionAttribute
    Public Sub New()
        MyBase.New("\A(?:[A-Za-z0-9ß!#$%&'*+/=?^_`{|}~-]+(?:\.[A-Za-z0-9ß!#$%&'*+/=?^_`{|}~-]+)*@(?:[a-z0-9](?:[a-z0-9-]*[a-z0-9])?\.)+[a-z0-9](?:[a-z0-9-]*[a-z0-9])?)\Z")
    End Sub

End Class
End Namespace
