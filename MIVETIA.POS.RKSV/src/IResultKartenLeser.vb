''' <summary>
''' Describes one card reader by its name and a serial number.
''' </summary>
Public Interface IResultKartenLeser

  Property Name() As String
  Property Seriennummer() As String

End Interface
