Public Enum Belegart
   Nullbeleg
   Standardbeleg   ' für Bar und Unbar
   Startbeleg      ' Startbeleg
   Stornobeleg
   Trainingsbeleg   ' ungültiger Beleg der als Trainingsbeleg bezeichnet werden muss
End Enum

''' <summary>
''' Receipt data that ISignaturParameter.Belegdaten carries into CreateSignatur.
''' </summary>
Public Interface IBelegdaten

   Property KassenID As String
   Property Belegnummer As String
   Property Belegdatum As Date
   ''' <summary>
   ''' Amounts are Decimal, avoiding binary floating-point rounding on money.
   ''' </summary>
   Property BetragNormal As Decimal
   Property BetragErmaessigt1 As Decimal
   Property BetragErmaessigt2 As Decimal
   Property BetragNull As Decimal
   Property BetragBesonders As Decimal

   Property UmsatzZaehler As Decimal

   Property Art As Belegart

End Interface
