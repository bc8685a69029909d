''' <summary>Job 15: saved games (.rsim) and the autosave.</summary>
Public Class TallennusTestit

    ''' <summary>
    ''' Reads the autosave and drops its edited flag.
    ''' </summary>
    Private Shared Function Autotallennus() As PeliTallennusTiedosto
        Return PeliTallennus.Lue(PeliTallennus.AutomaattiTiedosto, False)
    End Function

    ''' <summary>
    ''' Tests that a game saved after month 1 resumes at month 2 with its pending marketing.
    ''' </summary>
    <Fact>
    Public Sub TallennettuPeliJatkuuSeuraavastaKuukaudestaMarkkinointeineen()
        Dim polku = TestiTiedosto("Kuukausi.rsim")
        Aja(Sub()
                Dim kuukausi = Kuukausinakyma()
                ' A marketing spend of 700 is set before month 1 runs, so it is still pending when
                ' the game is saved.
                Kentta(Of NumericUpDown)(kuukausi, "nudMarkkinointiKulu").Value = 700
                Klikkaa(kuukausi, "▶  Aja kuukausi")
                ' The path is queued before the click that asks for it.
                Vastaukset.Enqueue(polku)
                Klikkaa(kuukausi, "Tallenna peli…")
                Assert.StartsWith("Peli tallennettiin:", Viestit.Last())
            End Sub)
        ' A second run opens the saved file from a fresh welcome screen.
        Aja(Sub()
                Dim tervetulo = Polut.Tervetulo()
                Klikkaa(tervetulo, "↻")
                Vastaukset.Enqueue(polku)
                Valikosta("Avaa tallennettu peli tiedostosta")
                Assert.False(tervetulo.Visible)
                Dim kuukausi = Nakyva(Of KuukausiForm)()
                ' Month 1 was played, so the loaded game stands at month 2.
                Assert.Equal(2, Polut.Peli(kuukausi).AktiivinenKuukausi)
                Assert.Equal(1, Polut.Peli(kuukausi).KuukausiHistoria(0).Vuosi)
                ' The 700 is still in the two-slot pipeline, next to a zero.
                Assert.Equal({0.0, 700.0}, Kentta(Of Double())(kuukausi, "_markkinointiPutki"))
                ' The autosave written on resuming keeps the marketing still to take effect.
                Dim auto = Autotallennus()
                Assert.Equal({0.0, 700.0}, auto.MarkkinointiPutki)
                Assert.Equal(PeliTallennus.VAIHE_KUUKAUSI, auto.Vaihe)
            End Sub)
    End Sub

    ''' <summary>
    ''' Tests that the autosave records the stage reached, and that later runs resume at that
    ''' stage's screen.
    ''' </summary>
    <Fact>
    Public Sub AutomaattitallennusJaEdellinenPeliJatkuvatVaiheensaNaytolta()
        Aja(Sub()
                Klikkaa(VakavaraisenVuosi(), "Vuosiyhteenveto →")
                ' Opening the year summary autosaves with the year stage.
                Assert.Equal(PeliTallennus.VAIHE_VUOSI, Autotallennus().Vaihe)
            End Sub)
        Aja(Sub()
                Klikkaa(Polut.Tervetulo(), "↻")
                Valikosta("Jatka viimeisintä")
                Dim vuosi = Nakyva(Of VuosiYhteenvetoForm)()
                ' Resuming the latest save opens the year summary with 12 months played.
                Assert.Equal(12, PelatutKuukaudet(Polut.Peli(vuosi).KuukausiHistoria))
            End Sub, jatkaa:=True)
        ' A new game that has played nothing keeps the previous one as "Edellinen peli".
        Aja(Sub() Kuukausinakyma(), jatkaa:=True)
        ' After the new game that played nothing, "Edellinen peli" still opens the year 1 summary.
        Aja(Sub()
                Klikkaa(Polut.Tervetulo(), "↻")
                Valikosta("Edellinen peli")
                Assert.Equal(12, PelatutKuukaudet(Polut.Peli(Nakyva(Of VuosiYhteenvetoForm)()).KuukausiHistoria))
            End Sub, jatkaa:=True)
        Aja(Sub()
                Konkurssi()
                ' Bankruptcy autosaves with the end stage.
                Assert.Equal(PeliTallennus.VAIHE_LOPPU, Autotallennus().Vaihe)
            End Sub, jatkaa:=True)
        Aja(Sub()
                Klikkaa(Polut.Tervetulo(), "↻")
                Valikosta("Jatka viimeisintä")
                ' Resuming after bankruptcy opens the end analysis marked as unsuccessful.
                Assert.False(Kentta(Of Boolean)(Nakyva(Of LoppuAnalyysiForm)(), "_onnistui"))
            End Sub, jatkaa:=True)
    End Sub

    ''' <summary>
    ''' Tests that an edited save is opened only after the warning is accepted.
    ''' </summary>
    <Fact>
    Public Sub MuokattuTallennusAvautuuVastaVaroituksenJalkeen()
        Dim polku = TestiTiedosto("Muokattu.rsim")
        Aja(Sub()
                Konkurssi()
                ' The bankruptcy game keeps the default name "Ravintolani", which is swapped out
                ' so that the checksum no longer matches.
                IO.File.WriteAllText(polku, IO.File.ReadAllText(PeliTallennus.AutomaattiTiedosto).Replace("<Nimi>Ravintolani</Nimi>", "<Nimi>Muokattu</Nimi>"))
            End Sub)
        Aja(Sub()
                Dim tervetulo = Polut.Tervetulo()
                Klikkaa(tervetulo, "↻")
                Vastaukset.Enqueue(polku)
                ' Answering No to the warning keeps the welcome screen and loads nothing; the Yes
                ' answer queued below opens the game.
                Vastaukset.Enqueue(DialogResult.No)
                Valikosta("Avaa tallennettu peli tiedostosta")
                Assert.StartsWith("Tätä tallennusta on muokattu ohjelman ulkopuolella", Viestit.Single())
                Assert.True(tervetulo.Visible)
                Klikkaa(tervetulo, "↻")
                Vastaukset.Enqueue(polku)
                Vastaukset.Enqueue(DialogResult.Yes)
                Valikosta("Avaa tallennettu peli tiedostosta")
                Assert.Equal("Muokattu", Polut.Peli(Nakyva(Of LoppuAnalyysiForm)()).Perustiedot.Nimi)
                Assert.True(PeliTallennus.LadattuMuokatusta)
                ' Every later save of the resumed game stays marked.
                Assert.True(Autotallennus().Muokattu)
            End Sub)
    End Sub

End Class
