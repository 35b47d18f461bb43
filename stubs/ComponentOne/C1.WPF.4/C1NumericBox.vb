' Stand-in for ComponentOne C1.WPF.4: numeric box, a standard WPF Control whose template holds
' a C1TextBoxBase part named "Text".

Public Class C1NumericBox
    Inherits Control
End Class
