''' <summary>
''' One test per register job, through the host's entries (IPOSTouchUserControl, IPOSClient32)
''' against MariaDB.
''' </summary>
<Collection("Kassa")>
Public Class JobTests

    <Fact>
    Public Sub Verkauf_ZweiProdukteMitMengeUndRabatt()
        Dim k As New Kassa()
        k.Eingabe(FunktionsType.ProduktEingeben, "300")
        k.Eingabe(FunktionsType.MengeEingeben, "2")
        k.Eingabe(FunktionsType.ProduktEingeben, "100")
        k.Eingabe(FunktionsType.PositionsRabattProzent, "10")
        Dim Beleg = CType(k.Client.GetValue("Beleg"), IPOSBeleg)
        Assert.Equal(2, Beleg.AnzahlPositionen)
        Assert.Equal(2D, Beleg.Positionen(1).Menge)
        Assert.Equal(10.26D, Beleg.GesamtSumme)
        Assert.Equal(2, k.Events.Where(Function(e) e.Item1 = EventDataType.PositionAbschliessen).Count())
    End Sub

End Class
