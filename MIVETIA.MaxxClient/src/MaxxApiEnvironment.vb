' COM-visible choice of API environment; None is zero.
Imports System.Runtime.InteropServices

<ComVisible(True)>
Public Enum MaxxApiEnvironment As Integer
    None = 0
    Production = 1
    Test = 2
    Local = 3
End Enum
