''' <summary>
''' Ausrichtung von Inhalten einer <see cref="ColumnMember"></see>
''' bzw. Inhalten von Report - Zeilen
''' </summary>
''' <remarks></remarks>
Public Enum VerticalAlignmentReport
    Auto
    Top
    Center
    Bottom
End Enum

''' <summary>
''' Members take implicit values from 0 in order, so inserting one renumbers every later member.
''' </summary>
Public Enum Sonderfunktion
    None
    MehrfachZuordnung
    PeriodenVergleich
End Enum
