' Stand-in for ComponentOne C1.WPF.Extended.4: expander, the standard WPF Expander (no own member is used).

Public Class C1Expander
    Inherits Expander
End Class
