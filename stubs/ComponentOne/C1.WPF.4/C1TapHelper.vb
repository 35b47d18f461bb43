' Stand-in for ComponentOne C1.WPF.4: tap helper (no member is called).

Public Class C1TapHelper
End Class
