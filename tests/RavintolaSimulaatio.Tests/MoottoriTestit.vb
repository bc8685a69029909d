''' <summary>The rules and error paths that the jobs rest on, in the engine and the save files.</summary>
Public Class MoottoriTestit

    <Fact>
    Public Sub KuukausiEiMuutaKutsujanPelitilaa()
        Dim peli = SuunniteltuPeli()
        peli.Sijainti.AnkkuriTerassi = True
        peli.Investoinnit = {LuoInvestointi(INV_TERASSIKALUSTEET, 6), LuoInvestointi(INV_ANNISKELU, 6, 3)}
        Dim tila = AjaKuukausiKierros(peli, 1, 6, 1.0, 0, 0, "ei_tapahtumaa", "ei_vastausta", -1, False)
        ' The month used the terrace seats and the licence, the caller's copy keeps its own.
        Assert.Equal(0, peli.Perustiedot.AsiakaspaikatTerassi)
        Assert.False(peli.AnniskeluOikeus)
        Assert.Equal(15.0, peli.Myyntirakenne.AlkoholiOsuus)
        Assert.Equal(0.0, tila.AnniskeluMenetettyMyyntiEur)
        Assert.True(tila.AnniskeluTuottoLisa > 0)
        Assert.Equal(KuluksiKirjattavaOsa(peli.Investoinnit(1)), tila.InvestointiKulutEur)
        Assert.Equal(TERASSIKALUSTEET_HINTA + ANNISKELU_VARUSTELU, tila.InvestoinnitEur)
        Assert.Equal(tila.KassaAlussa + tila.KuukausiTulosEur - tila.InvestoinnitEur, tila.KassaLopussa, 6)
    End Sub

    <Fact>
    Public Sub LomatMenevatSijainninHiljaisimpiinKuukausiin()
        ' In the city centre July is the quietest summer month, then August; February the quietest
        ' of the rest of the holiday season.
        Dim sijainti As New SijaintiProfiili With {.Tyyppi = "kantakaupunki"}
        Assert.True(sijainti.KorkeaKysyntä(7) < sijainti.KorkeaKysyntä(8))
        Assert.Equal(LaskeKausiKerroin(sijainti, 2, 2), sijainti.HiljainenKysyntä(14))
        Dim vl As New VuorolistaTiedot With {.Kokoaikaiset = {2, 0, 0, 0}}
        EhdotaLomat(vl, sijainti, 1)
        ' Season 1: 6 summer days a person in July. Season 2: 24 summer days over July and August,
        ' the other 6 in February.
        Assert.Equal(12.0, LomaPaiviaKuussa(vl, ROOLI_KEITTIO, 7))
        Assert.Equal(24.0, LomaPaiviaKuussa(vl, ROOLI_KEITTIO, 19))
        Assert.Equal(24.0, LomaPaiviaKuussa(vl, ROOLI_KEITTIO, 20))
        Assert.Equal(12.0, LomaPaiviaKuussa(vl, ROOLI_KEITTIO, 26))
        Assert.Equal(60.0, PidetytLomakaudella(vl, ROOLI_KEITTIO, 2))
        Assert.Equal(0.0, PidetytLomakaudella(vl, ROOLI_SALI, 2))
        ' At the toimisto site the summer dip is in July as well, but its quietest other month is
        ' December.
        Dim toimisto As New SijaintiProfiili With {.Tyyppi = "toimisto"}
        Dim vl2 As New VuorolistaTiedot With {.Kokoaikaiset = {1, 0, 0, 0}}
        EhdotaLomat(vl2, toimisto, 1)
        Assert.Equal(6.0, LomaPaiviaKuussa(vl2, ROOLI_KEITTIO, 24))
    End Sub

    <Fact>
    Public Sub InvestointiSallitaanVainKerranJaPelinSisalla()
        Dim peli = SuunniteltuPeli()
        Assert.Equal("Kuukausi on pelin ulkopuolella.", InvestointiMahdollinen(peli, INV_KEITTIOLAITE, 61).Viesti)
        Assert.False(InvestointiMahdollinen(peli, INV_TERASSIKALUSTEET, 2).Mahdollinen)
        LisaaInvestointi(peli, LuoInvestointi(INV_SOMEKAMPANJA, 4))
        LisaaInvestointi(peli, LuoInvestointi(INV_KEITTIOLAITE, 3))
        Assert.Equal({3, 4}, peli.Investoinnit.Select(Function(i) i.Kierros))
        Assert.Equal("Samalle kuukaudelle on jo some-kampanja.", InvestointiMahdollinen(peli, INV_SOMEKAMPANJA, 4).Viesti)
        Assert.True(InvestointiMahdollinen(peli, INV_SOMEKAMPANJA, 5).Mahdollinen)
        Assert.Equal("Tämä hankinta on jo tehty tai suunniteltu.", InvestointiMahdollinen(peli, INV_KEITTIOLAITE, 9).Viesti)
        peli.AnniskeluOikeus = True
        Assert.Equal("Anniskeluoikeudet on jo hankittu.", InvestointiMahdollinen(peli, INV_ANNISKELU, 9).Viesti)
        ' The licence fee is expensed at once and the equipment written off over 60 months.
        Dim lupa = LuoInvestointi(INV_ANNISKELU, 2)
        Assert.Equal(ANNISKELU_LUPAMAKSU, KuluksiKirjattavaOsa(lupa))
        Assert.Equal(ANNISKELU_VARUSTELU / 60, KuukausiPoisto(lupa), 9)
        PoistaInvestointi(peli, 5)
        PoistaInvestointi(peli, 0)
        Assert.Equal(INV_SOMEKAMPANJA, peli.Investoinnit.Single().Kind)
    End Sub

    <Fact>
    Public Sub OmanPaaomanKriisiEteneeJaPankkiKieltaytyy()
        Dim peli = SuunniteltuPeli()
        Assert.Equal(0, KasitteleOmaPaaomaTilanne(peli, 100).Item1)
        Dim taso = KasitteleOmaPaaomaTilanne(peli, -100)
        Assert.Equal(1, taso.Item1)
        Assert.StartsWith("⚠ OMA PÄÄOMA NEGATIIVINEN", taso.Item2)
        ' Once the register notice is made, level 1 says nothing more.
        peli.KaupparekisteriIlmoitettu = True
        Assert.Equal("", KasitteleOmaPaaomaTilanne(peli, -100).Item2)
        Assert.True(PankkiMyontaaLisalainan(peli).Item1)
        KasitteleOmaPaaomaTilanne(peli, -100)
        Assert.StartsWith("Oma pääoma on ollut negatiivinen 3 kk.", PankkiMyontaaLisalainan(peli).Item2)
        For kk = 4 To 6
            taso = KasitteleOmaPaaomaTilanne(peli, -100)
        Next
        Assert.Equal(2, taso.Item1)
        For kk = 7 To 12
            taso = KasitteleOmaPaaomaTilanne(peli, -100)
        Next
        Assert.Equal(3, taso.Item1)
        Assert.StartsWith("⛔ KONKURSSIUHKA", taso.Item2)
        ' Positive equity clears the count.
        KasitteleOmaPaaomaTilanne(peli, 1)
        Assert.Equal(0, peli.OmaPaaomaNegKk)
        peli.LisalainojaMyonnetty = 2
        Assert.StartsWith("Pankki on jo myöntänyt 2 lisälainaa.", PankkiMyontaaLisalainan(peli).Item2)
        Assert.Equal(3, TarkistaKassa(-1, 1000))
        Assert.Equal(2, TarkistaKassa(999, 1000))
        Assert.Equal(1, TarkistaKassa(1999, 1000))
        Assert.Equal(0, TarkistaKassa(2000, 1000))
    End Sub

    <Fact>
    Public Sub HeikkoHygieniaJohtaaToimintakieltoon()
        Dim peli = SuunniteltuPeli()
        peli.HygieniaIndeksi = 20
        peli.Perustiedot.OmavalvontaBudjetti = 0
        Dim tila As KuukausiTila = Nothing
        For kk = 1 To 3
            tila = AjaKuukausiKierros(peli, 1, kk, 1.0, 0, 0, "ei_tapahtumaa", "ei_vastausta", -1, False)
            peli.HygieniaIndeksi = tila.HygieniaIndeksi
            peli.HygieniaHeikkoKk = tila.HygieniaHeikkoKk
            Assert.Equal(kk, tila.HygieniaHeikkoKk)
            Assert.Equal("heikko", tila.HygieniaTulos)
        Next
        Assert.True(tila.ToimintakieltoAlkaa)
        peli.ToimintakieltoKk = 1
        Dim suljettu = AjaKuukausiKierros(peli, 1, 4, 1.0, 0, 0, "ei_tapahtumaa", "ei_vastausta", -1, False)
        Assert.True(suljettu.Toimintakielto)
        Assert.Equal(0, suljettu.AsiakasMaaraKk)
        Assert.Equal(0, suljettu.KuljetusTilaukset)
        Assert.Equal(60.0, suljettu.HygieniaIndeksi)
        Assert.Equal(peli.Palvelutaso, suljettu.Palvelutaso)
        Assert.True(suljettu.KiinteätKulutEur >= TOIMINTAKIELTO_KORJAUSKULU)
    End Sub

    <Fact>
    Public Sub KiinteatKulutJaLainanLyhennys()
        Dim pt = SuunniteltuPeli().Perustiedot
        pt.LainanMaara = 60000 : pt.LainanTakaisinmaksuKk = 60 : pt.LainanKorko = 6
        Dim kulut = LaskeKiinteätKulut(pt)
        Assert.Equal(1000.0, kulut("Lyhennys"))
        Assert.Equal(300.0, kulut("Korko"), 9)
        ' A rate of 0.06 is read as a fraction, the same rate.
        pt.LainanKorko = 0.06
        Assert.Equal(300.0, LaskeKiinteätKulut(pt)("Korko"), 9)
        ' The last instalment is no larger than what is left.
        Assert.Equal(400.0, LaskeKiinteätKulut(pt, 400)("Lyhennys"))
        Assert.Equal(pt.Vuokra + (pt.PalkkaYhteensa + pt.TuntityontekijatKk) * SIVUKULU_KERROIN + pt.YEL + 1300 + pt.EnergiaJaMuut + pt.OmavalvontaBudjetti,
                     kulut("Yhteensa"), 6)
    End Sub

    <Fact>
    Public Sub KausikerroinRajataanJaHairiotPaattyvat()
        ' July at an office site: 0.45 − 0.30 for the employer's holidays is clamped up to 0.3.
        Assert.Equal(0.3, LaskeKausiKerroin(New SijaintiProfiili With {.Tyyppi = "toimisto", .AnkkuriTyonantaja = True}, 1, 7))
        Dim sijainti As New SijaintiProfiili With {.Tyyppi = "kantakaupunki", .HairioRemontti = True}
        ' The renovation takes 0.25 for its 18 months and is then over.
        Assert.Equal(0.85 - 0.25, LaskeKausiKerroin(sijainti, 2, 6), 9)
        Assert.Equal(0.78, LaskeKausiKerroin(sijainti, 2, 7), 9)
        ' A new competitor stays for good; tram works come back each winter.
        sijainti.HairioKilpailija = True
        sijainti.HairioRaitiotie = True
        Assert.Equal(0.82 - 0.1 - 0.1, LaskeKausiKerroin(sijainti, 5, 1), 9)
        Assert.Equal(0.92 - 0.1, LaskeKausiKerroin(sijainti, 5, 5), 9)
        Assert.Equal(0.92, LaskeKausiKerroinIlmanHairioita(sijainti, 5, 5), 9)
    End Sub

    <Fact>
    Public Sub TuloskorttiVainTaysistaVuosista()
        Dim peli = SuunniteltuPeli()
        For kk = 1 To 11
            peli.KuukausiHistoria(kk - 1) = New KuukausiTila With {.Vuosi = 1, .Kuukausi = kk, .LiikevaihtoBrutto = 1000, .KuukausiTulosEur = 100}
        Next
        PaivitaTuloskortit(peli)
        Assert.Null(peli.Tuloskortit)
        peli.KuukausiHistoria(11) = New KuukausiTila With {.Vuosi = 1, .Kuukausi = 12, .LiikevaihtoBrutto = 1000, .KuukausiTulosEur = -100}
        PaivitaTuloskortit(peli, "1.16.4")
        Dim kortti = peli.Tuloskortit.Single()
        Assert.Equal(12000.0, kortti.RevenueYear)
        Assert.Equal(1000.0, kortti.TulosVuosi)
        Assert.Equal(1, kortti.TappiollisiaKk)
        ' An existing card is never recalculated.
        peli.KuukausiHistoria(0).LiikevaihtoBrutto = 5000
        PaivitaTuloskortit(peli)
        Assert.Equal(12000.0, peli.Tuloskortit.Single().RevenueYear)
    End Sub

    <Fact>
    Public Sub KuljetusRuuhkauttaaKeittion()
        Dim peli = SuunniteltuPeli()
        peli.Kuljetus = OletusSopimus(KULJETUS_ALUSTA)
        Dim pois = LaskeKuljetus(peli, 9, 1000, 1000, 2000, 1.0, 1.0, False)
        Assert.False(pois.Aktiivinen)
        peli.KuljetusKaytossa = True
        peli.Kuljetus.TilauksiaPaivassa = 60
        Dim ruuhka = LaskeKuljetus(peli, 9, 1000, 1000, 1000, 1.0, 1.0, False)
        ' Past 1.1 of the kitchen's capacity the penalties are at their caps: 20 service points,
        ' one reputation point and 12 % of the remaining dining guests.
        Assert.True(ruuhka.KeittionKuormitus > 1.1)
        Assert.Equal(20.0, ruuhka.PalvelutasoHaitta)
        Assert.Equal(1.0, ruuhka.MaineHaitta)
        Assert.Equal(ruuhka.Tilaukset * 0.25, ruuhka.SiirtyneetSalista, 9)
        Assert.Equal((1000 - ruuhka.SiirtyneetSalista) * 0.88, ruuhka.SaliAsiakkaat, 6)
        Assert.Equal(ruuhka.TulosEur - ruuhka.SaliMenetysKateEur, ruuhka.NettoEur, 6)
        ' A platform pause stops delivery for the month.
        peli.KuljetusTaukoKk = 2
        Assert.False(LaskeKuljetus(peli, 9, 1000, 1000, 1000, 1.0, 1.0, False).Aktiivinen)
    End Sub

End Class
