' Supplies fixed demonstration data for the POS touch screens: function and navigation buttons,
' cash-state journal lines, three sample receipts and product buttons. Every member is shared and
' builds fresh objects on each call, so the methods share no state and need no call order. The
' receipt builders first add positions through AddPosition, then derive totals from sums over
' Positionen.
Imports System.IO
Imports MIVETIA.POS.Touch

Namespace POS.Data


   Public NotInheritable Class SampleData
      ''' <summary>
      ''' The private constructor stops instantiation, since the class only holds shared members.
      ''' </summary>
      Private Sub New()

      End Sub


      ''' <summary>
      ''' Builds six buttons that all receive the same Konten sequence and a final argument of 0.
      ''' The two MwSt buttons carry long values 4000 and 4010, which are the same numbers used as
      ''' KontoID in GetBelegSample2. The discount buttons carry their percentage as a decimal, for
      ''' example 25 for "-25%".
      ''' </summary>
      Public Shared Function GetBenutzerDefinierteFunktionsbuttons(ByVal Konten As IEnumerable(Of IKontoAuswahlItem)) As List(Of IFunktionsButton)
         Dim liFunktionsButtons As New List(Of IFunktionsButton)
         liFunktionsButtons.Add(New FunktionsButton(FunktionsType.MWSt, "MwSt.", "20%", True, Konten, 0) With {.UserDataLongValue = 4000})
         liFunktionsButtons.Add(New FunktionsButton(FunktionsType.MWSt, "MwSt.", "10%", True, Konten, 0) With {.UserDataLongValue = 4010})
         liFunktionsButtons.Add(New FunktionsButton(FunktionsType.PositionsRabattProzent, "RABATT", "-25%", True, Konten, 0) With {.UserDataDecimalValue = 25})
         liFunktionsButtons.Add(New FunktionsButton(FunktionsType.PositionsRabattProzent, "RABATT", "-50%", True, Konten, 0) With {.UserDataDecimalValue = 50})
         liFunktionsButtons.Add(New FunktionsButton(FunktionsType.GesamtRabattProzent, "AKTION", "-5%", True, Konten, 0) With {.UserDataDecimalValue = 5})
         liFunktionsButtons.Add(New FunktionsButton(FunktionsType.KontoWaehlen, "KONTO", "wählen", True, Konten, 0))
         Return liFunktionsButtons
      End Function


      ''' <summary>
      ''' Appends to the caller's collection rather than replacing its contents, so calling it twice
      ''' duplicates the entries. It adds two Favorit entries first, then six Warengruppe entries.
      ''' </summary>
      Public Shared Sub AddNavigationsButtons(ByVal NavigationsButtonsCollection As ObjectModel.ObservableCollection(Of INavigationsButton))
         NavigationsButtonsCollection.Add(New NavigationsButton With {.Type = NavigationsButtonType.Favorit, .Text = "Favoriten 1"})
         NavigationsButtonsCollection.Add(New NavigationsButton With {.Type = NavigationsButtonType.Favorit, .Text = "Favoriten 2"})
         NavigationsButtonsCollection.Add(New NavigationsButton With {.Type = NavigationsButtonType.Warengruppe, .Text = "Kaffee"})
         NavigationsButtonsCollection.Add(New NavigationsButton With {.Type = NavigationsButtonType.Warengruppe, .Text = "Getränke"})
         NavigationsButtonsCollection.Add(New NavigationsButton With {.Type = NavigationsButtonType.Warengruppe, .Text = "Mehlspeisen"})
         NavigationsButtonsCollection.Add(New NavigationsButton With {.Type = NavigationsButtonType.Warengruppe, .Text = "Snacks"})
         NavigationsButtonsCollection.Add(New NavigationsButton With {.Type = NavigationsButtonType.Warengruppe, .Text = "Eis"})
         NavigationsButtonsCollection.Add(New NavigationsButton With {.Type = NavigationsButtonType.Warengruppe, .Text = "Verschiedenes"})
      End Sub


      ''' <summary>
      ''' The figures are consistent: 423.75 + 2423.56 - 23.5 = 2823.81, which is the value of both
      ''' the sum line and the cash-state line.
      ''' </summary>
      Public Shared Sub AddTagesJournalKassastandZeilen(ByVal TagesJournalKassastand As ObjectModel.ObservableCollection(Of IJournalZeile))
         TagesJournalKassastand.Add(New JournalZeile("Wechselgeld", 423.75D))
         TagesJournalKassastand.Add(New JournalZeile("Verkäufe", 2423.56D))
         TagesJournalKassastand.Add(New JournalZeile("Ausgaben", 23.5D))
         TagesJournalKassastand.Add(New JournalZeile("SUMME EUR", 2823.81D))
         TagesJournalKassastand.Add(New JournalZeile("Kassastand", 2823.81D))
      End Sub


      Public Shared Function GetBelegSample1() As IPOSBeleg
         Dim posBeleg = New POSBeleg

         For i = 1 To 20
            ' PosIndex is zero-based, Menge alternates between 2 and 1, and Preis is (i Mod 3 + 1)
            ' * i. For example, i = 1 gives Menge 2, Preis 2 and Betrag 4, and i = 2 gives Menge
            ' 1, Preis 6 and Betrag 6.
            Dim Position = New POSPosition With {.PosIndex = i - 1, .Menge = i Mod 2 + 1, .Preis = (i Mod 3 + 1) * i}
            ' Preis is read through .Value, so it is nullable; it was assigned on the line above,
            ' so it has a value here.
            Position.Betrag = Position.Menge * Position.Preis.Value
            Position.Text = $"Postion {i}"
            posBeleg.AddPosition(Position)
         Next

         posBeleg.GesamtSumme = posBeleg.Positionen.Sum(Function(p) p.Betrag)
         posBeleg.GesamtMenge = posBeleg.Positionen.Sum(Function(p) p.Menge)
         ' Twenty positions give 19 here, which equals the highest PosIndex.
         posBeleg.AnzahlPositionen = posBeleg.Positionen.Count - 1
         Return posBeleg
      End Function


      Public Shared Function GetBelegSample2() As IPOSBeleg

         Dim posBeleg = New POSBeleg
         ' Betrag is stored directly on each position rather than computed. Mohnzelten is 300 ×
         ' 1.5 = 450, less 10 percent, giving 405. The next position is 55.5 less 5, giving 50.5.
         posBeleg.AddPosition(New POSPosition With {
            .PosIndex = 0,
            .Menge = 1,
            .Preis = 11000,
            .Betrag = 11000,
            .Text = "Sachertorte",
            .KontoID = 4000,
            .LieferscheinPosition = True,
            .Lagerstand = 33,
            .DB = 56
            })

         posBeleg.AddPosition(New POSPosition With {
            .PosIndex = 1,
            .Menge = 10,
            .Preis = 2.5D,
            .Betrag = 25,
            .Text = "Schaumrolle",
            .KontoID = 4010,
            .Lagerstand = 1450,
            .DB = 120
            })

         posBeleg.AddPosition(New POSPosition With {
            .PosIndex = 2,
            .Menge = 300,
            .Preis = 1.5D,
            .Betrag = 405D,
            .Text = "Mohnzelten",
            .RabattArt = RabattArt.Prozent,
            .RabattSatz = 10})

         posBeleg.AddPosition(New POSPosition With {
            .PosIndex = 3,
            .Menge = 1,
            .Preis = 55.5D,
            .Betrag = 50.5D,
            .Text = "BeispielPosition",
            .RabattArt = RabattArt.Betrag,
            .RabattSatz = 5})

         ' This text-only position sets no Menge, Preis or Betrag, so it adds nothing to the sums
         ' below.
         posBeleg.AddPosition(New POSPosition With {
            .PosIndex = 4,
            .Text = "TextPOS",
            .NurText = True})

         ' The subtotal is 11000 + 25 + 405 + 50.5 = 11480.5.
         posBeleg.Zwischensumme = posBeleg.Positionen.Sum(Function(p) p.Betrag)
         posBeleg.RabattArt = RabattArt.Prozent
         posBeleg.RabattSatz = 10
         ' The discount is derived here as one tenth of the subtotal, about 1148.05 before
         ' Extensions.Rounded. It matches RabattSatz 10 only because both are written by hand, so
         ' changing RabattSatz alone leaves this amount unchanged.
         posBeleg.RabattBetrag = Extensions.Rounded(posBeleg.Zwischensumme / 10)
         posBeleg.GesamtSumme = posBeleg.Zwischensumme - posBeleg.RabattBetrag
         ' Runs after GesamtSumme is set, because the discount text is built from the final total.
         posBeleg.TextRabatt = POSBelegFormatter.GetRabattText(posBeleg.RabattArt, posBeleg.RabattSatz, posBeleg.GesamtSumme)
         posBeleg.GesamtMenge = posBeleg.Positionen.Sum(Function(p) p.Menge)
         posBeleg.AnzahlPositionen = posBeleg.Positionen.Count - 1

         Return posBeleg

      End Function


      ''' <summary>
      ''' Five positions with Menge 1 and Preis 2, 6, 3, 8 and 15, so GesamtSumme is 34, GesamtMenge
      ''' is 5 and AnzahlPositionen is 4.
      ''' </summary>
      Public Shared Function GetBelegSample3() As IPOSBeleg
         Dim posBeleg = New POSBeleg
         For i = 1 To 5
            Dim Position = New POSPosition With {.PosIndex = i - 1, .Menge = 1, .Preis = (i Mod 3 + 1) * i}
            Position.Betrag = Position.Menge * Position.Preis.Value
            Position.Text = $"Postion {i}"
            posBeleg.AddPosition(Position)
         Next

         posBeleg.GesamtSumme = posBeleg.Positionen.Sum(Function(p) p.Betrag)
         posBeleg.GesamtMenge = posBeleg.Positionen.Sum(Function(p) p.Menge)
         posBeleg.AnzahlPositionen = posBeleg.Positionen.Count - 1
         Return posBeleg
      End Function

      Public Shared Function GetProduktButtons() As List(Of IProduktButton)
         Dim liProduktButtons As New List(Of IProduktButton)

         Dim da1 As New WarengruppenAuswahlItem(1, "1", "Text1", RGB(255, 2004, 0), "DefaultText1", 0, 0)

         ' Image paths resolve against the folder of the executing assembly, under Resources and
         ' then SampleData.
         Dim SampleDataPath = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "Resources", "SampleData")
         Dim Foto1 As ProduktFoto = New ProduktFoto(Path.Combine(SampleDataPath, "Zwettler.png"), "Zwettler.png")
         Dim Foto2 As ProduktFoto = New ProduktFoto(Path.Combine(SampleDataPath, "Schremser.png"), "Schremser.png")

         ' All three group buttons share the same ProduktFoto instance.
         liProduktButtons.Add(New ProduktButton(Foto2) With {.Type = ProduktButtonType.Warengruppe})
         liProduktButtons.Add(New ProduktButton(Foto2) With {.Type = ProduktButtonType.Warengruppe})
         liProduktButtons.Add(New ProduktButton(Foto2) With {.Type = ProduktButtonType.Warengruppe})

         ' Fifty product buttons follow the three group buttons, for 53 entries in total.
         For i As Integer = 1 To 50
            liProduktButtons.Add(New ProduktButton With {.Bezeichnung = $"Produkt {i.ToString}", .Type = ProduktButtonType.Produkt})
         Next

         For Each liProduktButton In liProduktButtons
            ' The price is shown only for buttons whose Preis is not zero.
            liProduktButton.PreisAnzeigen = liProduktButton.Preis <> 0
         Next
         Return liProduktButtons
      End Function
   End Class
End Namespace
