' Maps parked bons onto the tables of the touch POS areas for display. AnzeigeTischeAktualisieren
' drives the whole process. It stores the reset flag and lets ResetAnzeigeTische note which bons
' were selected and then clear every table. It then places each incoming bon on its matching table
' and gives each table still left empty a newly created bon. The flag and the list of selected IDs
' are state shared between the two methods.
Namespace POS.Touch
Public Class TischBereiche
    Inherits ObjectCollection(Of ITischBereich)
    Implements ITischBereiche

    ''' <summary>
    ''' Set only by AnzeigeTischeAktualisieren. When True, ResetAnzeigeTische records the selected
    ''' bons so that their selection can be restored after the refresh.
    ''' </summary>
    Private _booResetSelected As Boolean
    Private _objSelectedBons As List(Of Long) = New List(Of Long)

    Public Sub ResetAnzeigeTische() Implements ITischBereiche.ResetAnzeigeTische
        For Each objTischBereich In Me.AsParallel
            For Each objTisch In objTischBereich.Tische.AsParallel
                If _booResetSelected Then
                    If objTisch.GeparkterBon IsNot Nothing Then
                        If objTisch.GeparkterBon.IsSelected Then
                            ' The selection must be captured here, before the bon is cleared
                            ' below; otherwise the IDs would be lost.
                            _objSelectedBons.Add(objTisch.GeparkterBon.ID)
                        End If
                    End If
                End If
                ' Every table loses its bon whether or not the flag is set, so a refresh always
                ' starts from empty tables.
                objTisch.GeparkterBon = Nothing
            Next
        Next
    End Sub

    Public Sub AnzeigeTischeAktualisieren(GeparkteBons As IEnumerable(Of IGeparkterBon), ResetSelected As Boolean) Implements ITischBereiche.AnzeigeTischeAktualisieren
        _booResetSelected = ResetSelected
        _objSelectedBons.Clear()

        ' Must run before the placement loop, because it clears the tables and fills
        ' _objSelectedBons, which the loop then reads.
        ResetAnzeigeTische()

        For Each objGeparkterBon In GeparkteBons.AsParallel
            ' Areas flagged NeuerBarverkauf never receive parked bons. A bon whose area ID matches
            ' no area is skipped.
            Dim TischBereich = (From t In Me.Elements Where t.ID = objGeparkterBon.TischBereichID And t.NeuerBarverkauf = False).FirstOrDefault
            If TischBereich IsNot Nothing Then
                Dim Tisch As ITisch = Nothing
                ' A positive TischBezeichnungID selects the table by that ID, while zero or less
                ' falls back to the table number.
                If objGeparkterBon.TischBezeichnungID > 0 Then
                    Tisch = (From t In TischBereich.Tische Where t.TischBezeichnungID = objGeparkterBon.TischBezeichnungID).FirstOrDefault
                Else
                    Tisch = (From t In TischBereich.Tische Where t.Nummer = objGeparkterBon.TischNummer).FirstOrDefault
                End If

                If Tisch IsNot Nothing Then
                    If objGeparkterBon.TischBezeichnungID > 0 Then
                        objGeparkterBon.Text = String.Format("{0} {1}", TischBereich.Bezeichnung, Tisch.Bezeichnung)
                    Else
                        ' For example, an area named Terrasse and table number 5 give the text
                        ' "Terrasse 5".
                        objGeparkterBon.Text = String.Format("{0} {1}", TischBereich.Bezeichnung, Tisch.Nummer)
                    End If

                    Tisch.GeparkterBon = objGeparkterBon

                    If _booResetSelected Then
                        If objGeparkterBon IsNot Nothing Then
                            ' FirstOrDefault returns 0 when the ID is not in the list, so only
                            ' bons with an ID above zero can have their selection restored.
                            If (From b In _objSelectedBons Where b.Equals(objGeparkterBon.ID)).FirstOrDefault > 0 Then
                                objGeparkterBon.IsSelected = True
                            End If
                        End If
                    End If
                End If
            End If
        Next

        'Für Tische ohne Bons
        For Each objTischBereich In Me
            ' This pass is not filtered by NeuerBarverkauf, so every table in every area ends up
            ' with a bon, either a parked one or a newly created one.
            For Each objTisch In objTischBereich.Tische
                If objTisch.GeparkterBon Is Nothing Then
                    If objTisch.TischBezeichnungID > 0 Then
                        'Wenn bei diesem Tisch mit einer Tischbezeichnung gearbeitet wird
                        'Bon erzeugen
                        objTisch.GeparkterBon = MIVETIA.POS.Touch.GeparkterBon.CreateNeuenTischBon(objTischBereich.ID,
                                                                                               objTisch.Nummer,
                                                                                               String.Format("{0} {1}", objTischBereich.Bezeichnung, objTisch.Bezeichnung),
                                                                                               objTisch.TischBezeichnungID)
                    Else
                        'Bon erzeugen
                        objTisch.GeparkterBon = MIVETIA.POS.Touch.GeparkterBon.CreateNeuenTischBon(objTischBereich.ID,
                                                                                               objTisch.Nummer,
                                                                                               String.Format("{0} {1}", objTischBereich.Bezeichnung, objTisch.Nummer),
                                                                                               0)
                    End If
                End If
            Next
        Next

    End Sub

End Class
End Namespace
