' COM-visible entry points; Boxx puts the document list service into MaxxBoxx mode.
Imports System.Runtime.InteropServices

<ComVisible(True)>
Public Enum ProgrammEinstiegsPunkt As Integer
    Liste = 0
    DateiHinzufuegen = 1
    EmailHinzufuegen = 2
    Boxx = 3
End Enum
