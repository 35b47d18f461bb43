' Stand-in for ComponentOne C1.WPF.4: text box base, the standard WPF TextBox.

Public Class C1TextBoxBase
    Inherits TextBox
End Class
