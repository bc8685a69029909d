''' <summary>Job 6: starting setups (.rsla).</summary>
Public Class LahtoasetelmaTestit

    <Fact>
    Public Sub TallennettuAsetelmaAvataanJatkaValikostaUudenPelinPohjaksi()
        ' Any earlier Kurssi* file is deleted first, so the first run writes this file fresh.
        Dim polku = TestiTiedosto("Kurssi.rsla")
        Aja(Sub()
                Kuukausinakyma(
                    vaihe1:=Sub(s) Etsi(Of RadioButton)(s, "Toimistokeskittymä").Checked = True,
                    vaihe2:=Sub(p)
                                Kentta(Of TextBox)(p, "txtNimi").Text = "Asetelmabistro"
                                Kentta(Of NumericUpDown)(p, "nudOmavalvonta").Value = 1400
                            End Sub,
                    vaihe4:=Sub(k)
                                Etsi(Of RadioButton)(k, "Oma kuljetus, tilaus alustalta").Checked = True
                                ' The path is queued for the save dialog, where it is typed into
                                ' the file name box before Save is clicked.
                                Vastaukset.Enqueue(polku)
                                Klikkaa(k, "💾 Tallenna lähtöasetelma…")
                                ' The last message box confirms that all four setup phases were
                                ' saved.
                                Assert.Contains("Mukana vaiheet: 1 sijainti, 2 perustamistiedot, 3 myyntirakenne, 4 kotiinkuljetus.", Viestit.Last())
                            End Sub)
            End Sub)
        ' A second run without jatkaa starts from an emptied draft, so the setup can come back
        ' only through the open dialog.
        Aja(Sub()
                Dim tervetulo = Polut.Tervetulo()
                Klikkaa(tervetulo, "↻")
                ' The queued path answers the open dialog that the menu entry shows.
                Vastaukset.Enqueue(polku)
                Valikosta("Aloita uusi peli lähtöasetelmasta")
                Dim sijainti = Nakyva(Of SijaintiForm)()
                Assert.True(Etsi(Of RadioButton)(sijainti, "Toimistokeskittymä").Checked)
                Klikkaa(sijainti, "Seuraava")
                Dim perustaminen = Nakyva(Of PerustamisForm)()
                Assert.Equal("Asetelmabistro", Kentta(Of TextBox)(perustaminen, "txtNimi").Text)
                ' NumericUpDown.Value is a Decimal, hence 1400D.
                Assert.Equal(1400D, Kentta(Of NumericUpDown)(perustaminen, "nudOmavalvonta").Value)
                ' The name is not part of the setup: renaming does not make it changed.
                Kentta(Of TextBox)(perustaminen, "txtNimi").Text = "Toinen bistro"
                Klikkaa(perustaminen, "Seuraava")
                Klikkaa(Nakyva(Of MyyntiRakenneForm)(), "Seuraava")
                Dim kuljetus = Nakyva(Of KuljetusForm)()
                Assert.True(Etsi(Of RadioButton)(kuljetus, "Oma kuljetus, tilaus alustalta").Checked)
                Klikkaa(kuljetus, "Aloita simulaatio")
                Dim peli = Polut.Peli(Nakyva(Of KuukausiForm)())
                ' The setup is named after the file without its extension: Kurssi.rsla gives
                ' Kurssi.
                Assert.Equal("Kurssi", peli.LahtoasetelmaNimi)
                Assert.Equal(8, peli.LahtoasetelmaTunniste.Length)
                ' The flag stays False even though the name was changed in the founding form.
                Assert.False(peli.LahtoasetelmaMuutettu)
                Assert.Equal(KULJETUS_OMA_ALUSTALLA, peli.Kuljetus.Malli)
            End Sub)
    End Sub

    <Fact>
    Public Sub OhjelmanUlkopuolellaMuokattuAsetelmaHylataan()
        Dim polku = TestiTiedosto("Muokattu.rsla")
        Aja(Sub()
                Klikkaa(Polut.Tervetulo(), "Aloita simulaatio")
                Dim sijainti = Nakyva(Of SijaintiForm)()
                Vastaukset.Enqueue(polku)
                Klikkaa(sijainti, "💾 Tallenna lähtöasetelma…")
                ' The saved text is edited outside the program, with kantakaupunki changed to
                ' toimisto.
                IO.File.WriteAllText(polku, IO.File.ReadAllText(polku).Replace("kantakaupunki", "toimisto"))
                Vastaukset.Enqueue(polku)
                Klikkaa(sijainti, "📂 Avaa lähtöasetelma…")
                Assert.StartsWith("Lähtöasetelmaa on muokattu ohjelman ulkopuolella, joten sitä ei avata.", Viestit.Last())
                ' After the refusal the location form stays open.
                Assert.True(sijainti.Visible)
                ' Nothing from the rejected file reached the draft: the location is still
                ' kantakaupunki.
                Assert.Equal("kantakaupunki", PerustamisLuonnos.Sijainti.Tyyppi)
                ' No setup is recorded as loaded.
                Assert.Null(Lahtoasetelma.LadattuNimi)
            End Sub)
    End Sub

End Class
