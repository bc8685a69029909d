' These tests cover the year's end and the game's end: the year summary and going on to year 2,
' the scorecards, the end by bankruptcy or by quitting, and the result report. Games are built
' with Polut.VakavaraisenVuosi and Polut.Konkurssi and then driven by button text. Dialogissa
' handlers, nested where one dialog opens another, are registered before the click that opens each
' dialog, and Dialogit is then checked for the order in which the dialogs opened. OnA4Sivut checks
' the PNG pages written by a save, and reflection reaches the report drawer's private notes.
Imports System.Reflection

''' <summary>Jobs 11–14: the year summary, scorecards, the end of the game and the result report.</summary>
Public Class VuosiJaLoppuTestit

    ''' <summary>The pages saved from a print job are A4 at 200 dpi, with something on them.</summary>
    Private Shared Sub OnA4Sivut(pohja As String, sivuja As Integer)
        ' Pages are named base_sivu1.png, base_sivu2.png and so on.
        For sivu = 1 To sivuja
            Using kuva As New Bitmap($"{pohja}_sivu{sivu}.png")
                ' A4 at 200 dpi gives 8.27 in × 200 ≈ 1654 and 11.69 in × 200 ≈ 2338 pixels.
                Assert.Equal(New Size(1654, 2338), kuva.Size)
                Assert.True(Kuvassa(kuva))
            End Using
        Next
        ' A page past the expected count must not exist, so the page count is exact.
        Assert.False(IO.File.Exists($"{pohja}_sivu{sivuja + 1}.png"))
    End Sub

    <Fact>
    Public Sub VuosiPaattyyYhteenvetoonJaPeliJatkuuSeuraavaanVuoteen()
        Aja(Sub()
                Dim kuukausi = VakavaraisenVuosi()
                ' After month 12 there is no next month button, because AjaKuukausi does not move
                ' past month 12.
                Assert.False(Kaikki(Of Button)(kuukausi).Any(Function(b) b.Text.StartsWith("Seuraava kuukausi")))
                Klikkaa(kuukausi, "Vuosiyhteenveto →")
                Dim vuosi = Nakyva(Of VuosiYhteenvetoForm)()
                Dim peli = Polut.Peli(vuosi)
                ' The summary's VAT for year 1 is recomputed from the history and formatted the
                ' way the label shows it.
                Dim lv = LaskeVuosiYhteenveto(peli.KuukausiHistoria, 1)("LVVuosi").ToString("N0") & " €"
                Assert.Contains(Kaikki(Of Label)(vuosi), Function(l) l.Text = lv)
                Assert.Equal(1, peli.Tuloskortit.Single().Year)
                Klikkaa(vuosi, "Jatka vuoteen 2")
                Dim toinen = Nakyva(Of KuukausiForm)()
                Assert.Equal(2, Polut.Peli(toinen).AktiivinenVuosi)
                Assert.Equal(1, Polut.Peli(toinen).AktiivinenKuukausi)
                Assert.True(Etsi(Of Button)(toinen, "📊 Tuloskortit").Visible)
                AjaKuukausi(toinen, False)
                ' History slot 12 is the first month after the first twelve, so it belongs to year
                ' 2.
                Assert.Equal(2, Polut.Peli(toinen).KuukausiHistoria(12).Vuosi)
            End Sub)
    End Sub

    <Fact>
    Public Sub TuloskortitNaytetaanTallennetaanJaEsikatsellaan()
        ' The extension is removed so that the page names can be built from the base.
        Dim pohja = IO.Path.ChangeExtension(TestiTiedosto("Tuloskortit.png"), Nothing)
        Aja(Sub()
                Klikkaa(VakavaraisenVuosi(), "Vuosiyhteenveto →")
                Dim sivut As Integer = 0
                ' The scorecard form's handler queues two nested handlers, one for each opening of
                ' the card dialog, before clicking the print button twice.
                Dialogissa(Sub(bsc)
                               Assert.IsType(Of BalancedScorecardForm)(bsc)
                               Assert.Contains("Vuosi 1", bsc.Text)
                               Dialogissa(Sub(dlg)
                                              Assert.IsType(Of TuloskorttiDialogi)(dlg)
                                              ' Saving all cards writes two pages: the summary and
                                              ' the year 1 card.
                                              Kentta(Of RadioButton)(dlg, "rbKaikki").Checked = True
                                              Vastaukset.Enqueue(pohja & ".png")
                                              Klikkaa(dlg, "Tallenna kuvina…")
                                          End Sub)
                               Klikkaa(bsc, "Tulosta / PDF…")
                               Dialogissa(Sub(dlg)
                                              Dialogissa(Sub(esikatselu) sivut = Esikatselusivut(esikatselu))
                                              Klikkaa(dlg, "Esikatselu…")
                                          End Sub)
                               Klikkaa(bsc, "Tulosta / PDF…")
                           End Sub)
                Klikkaa(Nakyva(Of VuosiYhteenvetoForm)(), "📊 Tuloskortit (BSC)…")
                ' The dialogs opened in the order the nested handlers expect.
                Assert.Equal({GetType(BalancedScorecardForm), GetType(TuloskorttiDialogi), GetType(TuloskorttiDialogi), GetType(PrintPreviewDialog)}, Dialogit)
                ' The summary and the year 1 card; the preview shows the chosen year's card.
                OnA4Sivut(pohja, 2)
                ' The preview holds only the chosen year's card.
                Assert.Equal(1, sivut)
            End Sub)
    End Sub

    ''' <summary>
    ''' Tests that bankruptcy ends in an analysis with its own title, and that a new game starts
    ''' with an empty draft.
    ''' </summary>
    <Fact>
    Public Sub KonkurssiPaattaaPelinAnalyysiinJaUusiPeliAlkaa()
        Aja(Sub()
                Dim loppu = Konkurssi()
                Assert.Equal("Konkurssi — Ravintola jouduttiin sulkemaan", Kentta(Of Label)(loppu, "lblOtsikko").Text)
                Dim raportti = Kentta(Of RaporttiSisalto)(loppu, "_raportti")
                Assert.False(raportti.Onnistui)
                Assert.Equal("Konkurssi vuonna 1, kuukautena 1", raportti.Otsikko)
                Assert.NotEmpty(raportti.Analyysit)
                Klikkaa(loppu, "↻  Aloita uusi simulaatio")
                Assert.True(loppu.IsDisposed)
                Assert.False(Nakyva(Of SijaintiForm)().IsDisposed)
                ' The new game's location step starts without a saved location in the draft.
                Assert.False(PerustamisLuonnos.OnSijainti)
            End Sub)
    End Sub

    <Fact>
    Public Sub VuosiyhteenvedostaVoiLopettaaKesken()
        Aja(Sub()
                Klikkaa(VakavaraisenVuosi(), "Vuosiyhteenveto →")
                Klikkaa(Nakyva(Of VuosiYhteenvetoForm)(), "Lopeta simulaatio")
                Dim loppu = Nakyva(Of LoppuAnalyysiForm)()
                ' Quitting from the year summary leads to the end analysis with the title for a
                ' game stopped early.
                Assert.StartsWith("Simulaatio lopetettu kesken — ravintola toimi", Kentta(Of Label)(loppu, "lblOtsikko").Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub TulosraporttiTallennetaanA4SivuinaJaEsikatsellaan()
        Dim pohja = IO.Path.ChangeExtension(TestiTiedosto("Raportti.png"), Nothing)
        Aja(Sub()
                Dim loppu = Konkurssi()
                Dim sivut As Integer = 0
                Dialogissa(Sub(dlg)
                               ' The spaces around the name are trimmed before ViimeTekija stores
                               ' it.
                               Kentta(Of TextBox)(dlg, "txtTekija").Text = " Testi Opiskelija "
                               ' No "Microsoft Print to PDF" here: the dialog offers PNG pages.
                               Vastaukset.Enqueue(pohja & ".png")
                               Klikkaa(dlg, "Raportti kuvina…")
                               Dialogissa(Sub(esikatselu) sivut = Esikatselusivut(esikatselu))
                               Klikkaa(dlg, "Esikatselu…")
                               ' The print button runs last, after the pages are saved and
                               ' previewed.
                               Klikkaa(dlg, "Tulosta…")
                           End Sub)
                Klikkaa(loppu, "Tulosraportti")
                ' The report dialog opens the preview first and the print dialog after it.
                Assert.Equal({GetType(RaporttiDialogi), GetType(PrintPreviewDialog), GetType(PrintDialog)}, Dialogit)
                OnA4Sivut(pohja, 2)
                Assert.Equal(2, sivut)
                Assert.Equal("Testi Opiskelija", RaporttiTulostus.ViimeTekija)
                ' The month that ended with negative cash counts among the cash-crisis months of the notes.
                Using kuva As New Bitmap(10, 10), g = Graphics.FromImage(kuva),
                      piirtaja As New RaporttiPiirtaja(g, Kentta(Of RaporttiSisalto)(loppu, "_raportti"))
                    ' Huomiot is a private instance method, so it is called through reflection,
                    ' with no arguments, and its result is read as a string.
                    Dim huomiot = GetType(RaporttiPiirtaja).GetMethod("Huomiot", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(piirtaja, Nothing)
                    Assert.Contains("⚠ Kassakriisikuukausia 1.", CStr(huomiot))
                End Using
            End Sub)
    End Sub

End Class
