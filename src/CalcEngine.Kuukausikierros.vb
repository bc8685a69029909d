' Simulates one month of the restaurant game and keeps the investment bookkeeping that the month
' depends on. AjaKuukausiKierros reads the game state and the previous month's record, then works
' out capacity, customers, delivery, sales, margin, costs, cash, equity, staff mood, hygiene,
' reputation and service level, in that order, and returns a KuukausiTila. It also writes some
' results straight into peli, such as terrace seats, the serving licence and payroll. The
' investment helpers turn each Investointi's Kind, Kierros, Hinta, PoistoKk and ExpensePart into
' payments, expensed parts, depreciation and remaining book value for a given round. The other
' functions handle negative-equity warnings, loan eligibility, the default sales mix and the
' yearly summary built from the monthly history.
Partial Public Module CalcEngine

#Region "Kuukausikierroksen laskenta"

    ''' <summary>
    ''' Ajaa yhden kuukausikierroksen: päivittää maineen, hygienian ja henkilöstön viihtyvyyden,
    ''' laskee myynnin, kulut, tuloksen ja kassan. Palauttaa kierroksen kuukausitilan.
    ''' </summary>
    Public Function AjaKuukausiKierros(peli As PeliTila, vuosi As Integer, kuukausi As Integer, hintaKerroin As Double, markkinointiKulu As Double, tapahtumaLisa As Double, someTapahtuma As String, someReaktio As String, Optional markkinointiVaikutusKulu As Double = -1, Optional satunnainen As Boolean = True) As KuukausiTila
        Dim tila As KuukausiTila = Nothing
        tila.Vuosi = vuosi
        tila.Kuukausi = kuukausi
        ' indeksi is the zero-based position of this month in KuukausiHistoria and kierros is
        ' one-based: year 2, month 3 gives indeksi 14 and kierros 15.
        Dim indeksi As Integer = (vuosi - 1) * 12 + kuukausi - 1
        Dim edellinen As KuukausiTila = Nothing
        ' The previous month is read only when the history holds at least indeksi entries, so the
        ' first month of a game has no predecessor.
        Dim onEdellinen As Boolean = indeksi > 0 AndAlso peli.KuukausiHistoria IsNot Nothing AndAlso peli.KuukausiHistoria.Length > indeksi - 1
        If onEdellinen Then
            edellinen = peli.KuukausiHistoria(indeksi - 1)
        End If
        Dim kierros As Integer = indeksi + 1

        ' Kind 2 matches from its purchase round onward, and the seats are added straight into
        ' peli.Perustiedot on each run where it matches.
        If OnInvestointi(peli, 2, kierros) Then
            peli.Perustiedot.AsiakaspaikatTerassi += TERASSIKALUSTEET_PAIKAT
        End If
        ' The licence comes from the first INV_ANNISKELU entry whose round has arrived, and its
        ' AnniskeluTaso becomes the marketing level. Once AnniskeluOikeus is true, this check is
        ' skipped.
        If Not peli.AnniskeluOikeus Then
            Dim lupaIndeksi As Integer = InvestoinninIndeksi(peli, INV_ANNISKELU, kierros)
            If lupaIndeksi >= 0 Then
                peli.AnniskeluOikeus = True
                peli.AnniskeluMarkkinointi = peli.Investoinnit(lupaIndeksi).AnniskeluTaso
            End If
        End If
        Dim alkuperainenRakenne As MyyntiRakenne = peli.Myyntirakenne
        If Not peli.AnniskeluOikeus Then
            peli.Myyntirakenne = RakenneIlmanAnniskelua(peli.Myyntirakenne)
        End If

        Dim kapasiteetti As Double = LaskeTehollinenKapasiteetti(peli.Perustiedot, kuukausi, peli.Palvelutaso, peli.MaineIndeksi)
        ' The capacity is halved only in the exact round of a kind 4 investment, not in the rounds
        ' after it.
        Dim remontti As Boolean = OnInvestointiKierroksella(peli, 4, kierros)
        If remontti Then
            kapasiteetti *= 0.5
        End If
        Dim hintaVaikutus As Double = LaskeHintaVaikutus(hintaKerroin, peli.Sijainti)
        Dim kysynta As Double = LaskeKysynta(peli.Sijainti, peli, vuosi, kuukausi, satunnainen) * hintaVaikutus
        kysynta *= 1 + SomeKampanjaLisa(peli, kierros)
        Dim asiakkaat As Double = CInt(Math.Max(10.0, Math.Min(kysynta, kapasiteetti)))
        Dim vaikuttavaMarkkinointi As Double = If(markkinointiVaikutusKulu >= 0, markkinointiVaikutusKulu, markkinointiKulu)
        ' The multiplier rises 0.05 per 5000 € and caps at 1.15: 10000 € gives 1.10, and 15000 €
        ' or more gives 1.15.
        Dim markkinointiKerroin As Double = Math.Min(1.15, 1 + vaikuttavaMarkkinointi / 5000 * 0.05)
        asiakkaat *= markkinointiKerroin

        Dim vuorot As VuoroLaskelma = Nothing
        ' The shift-roster path needs a roster with Kokoaikaiset set. It overwrites PalkkaYhteensa
        ' and TuntityontekijatKk in peli.Perustiedot, so later wage ratios use the roster's pay.
        Dim vuorolistaKaytossa As Boolean = peli.VuorolistaKaytossa AndAlso peli.Vuorolista.Kokoaikaiset IsNot Nothing
        If vuorolistaKaytossa Then
            vuorot = LaskeVuorot(peli, kierros, kuukausi, Math.Min(kysynta * markkinointiKerroin, kapasiteetti), peli.Vuorolista.TuntityoTunnit)
            kapasiteetti = Math.Min(kapasiteetti, vuorot.VuoroKapasiteetti)
            peli.Perustiedot.PalkkaYhteensa = vuorot.KokoaikaisetBrutto + vuorot.Lomaraha
            peli.Perustiedot.TuntityontekijatKk = vuorot.TuntityoBrutto
            tila.VuoroMitoitus = vuorot.Mitoitus
            tila.PullonkaulaRooli = vuorot.PullonkaulaRooli
            tila.VuoroTarveTunnit = vuorot.Tarve.Sum()
            tila.VuoroTarjontaTunnit = vuorot.Tarjonta.Sum()
            tila.TuntityoTunnit = vuorot.TuntityoTunnit
            tila.LomaTunnit = vuorot.LomaTunnit.Sum()
            tila.LomarahaEur = vuorot.Lomaraha
            tila.VuoroPalkatEur = peli.Perustiedot.PalkkaYhteensa
            tila.VuoroTuntityoEur = peli.Perustiedot.TuntityontekijatKk
        End If
        Dim pikaMitoitus As Double = 1
        If Not vuorolistaKaytossa Then
            kapasiteetti = Math.Min(kapasiteetti, PikatilaKapasiteetti(peli, kierros))
            pikaMitoitus = PikatilaMitoitus(peli, kierros, kuukausi, Math.Min(kysynta * markkinointiKerroin, kapasiteetti), peli.Perustiedot.PalkkaYhteensa + peli.Perustiedot.TuntityontekijatKk)
        End If
        asiakkaat = Math.Min(asiakkaat, kapasiteetti)

        ' Delivery is computed from salon customers floored at 10. When it is active, it replaces
        ' the salon customer count with its own SaliAsiakkaat.
        Dim kuljetus As KuljetusLaskelma = LaskeKuljetus(peli, kuukausi, Math.Max(10.0, asiakkaat), kysynta * markkinointiKerroin, kapasiteetti, hintaKerroin, markkinointiKerroin, satunnainen, False)
        If kuljetus.Aktiivinen Then
            asiakkaat = kuljetus.SaliAsiakkaat
        End If

        Dim kielto As Boolean = peli.ToimintakieltoKk > 0
        tila.Toimintakielto = kielto
        ' Under an operating ban, the delivery calculation is discarded and the customer count is
        ' 0. Otherwise the floor of 10 customers applies again.
        If kielto Then
            kuljetus = Nothing
            tila.AsiakasMaaraKk = 0
        Else
            tila.AsiakasMaaraKk = CInt(Math.Max(10.0, asiakkaat))
        End If

        Dim keskiostos As Double = PelinKeskiostos(peli)
        ' The average purchase scales linearly with the price multiplier, so 20 € at 1.1 becomes
        ' 22 €.
        tila.KeskiostosEur = keskiostos * hintaKerroin
        Dim myynti As Dictionary(Of String, Double) = LaskeMyyntiJaLiikevaihto(tila.AsiakasMaaraKk, tila.KeskiostosEur, peli.Myyntirakenne, 1)
        tila.KuljetusTilaukset = kuljetus.Tilaukset
        tila.KuljetusMyyntiEur = kuljetus.SalesEur
        tila.KuljetusLVEur = kuljetus.RevenueEur
        tila.KuljetusKateEur = kuljetus.KateEur
        tila.KuljetusKomissioEur = kuljetus.KomissioEur
        tila.KuljetusKulutEur = kuljetus.KulutEur
        tila.KuljetusTyoEur = kuljetus.LaborEur
        tila.KuljetusTulosEur = kuljetus.TulosEur
        tila.KuljetusSaliMenetys = CInt(kuljetus.SaliMenetys)
        tila.KuljetusSaliMenetysKateEur = kuljetus.SaliMenetysKateEur
        tila.KuljetusNettoEur = kuljetus.NettoEur
        tila.KeittionKuormitus = kuljetus.KeittionKuormitus
        tila.KuljetusSaamisetLopussa = kuljetus.Saamiset
        ' The sales and revenue totals include delivery, but lvYhteensa holds only salon revenue.
        ' Other costs, the licence yield and the wage base use that salon-only figure.
        tila.MyyntiEur = myynti("MyyntiYhteensa") + kuljetus.SalesEur
        tila.LiikevaihtoBrutto = myynti("LVYhteensa") + kuljetus.RevenueEur
        Dim lvYhteensa As Double = myynti("LVYhteensa")
        tila.AlkoholiLVEur = myynti("LVLuvanvarainen")
        tila.PuhdasAlkoholiLitrat = myynti("PuhdasAlkoholiLitrat")
        ' Lost licensed sales are reported only without a licence, only when the original mix
        ' contained licensed products and only outside a ban.
        If Not peli.AnniskeluOikeus AndAlso OnLuvanvaraisia(alkuperainenRakenne) AndAlso Not kielto Then
            Dim menetetty As Dictionary(Of String, Double) = LaskeMyyntiJaLiikevaihto(tila.AsiakasMaaraKk, tila.KeskiostosEur, alkuperainenRakenne, 1)
            tila.AnniskeluMenetettyMyyntiEur = menetetty("LuvanvarainenMyynti")
        End If
        tila.AnniskeluTuottoLisa = LaskeAnniskeluTuotto(peli.AnniskeluOikeus, peli.AnniskeluMarkkinointi, lvYhteensa, AnniskeluTuoteKerroin(alkuperainenRakenne))

        Dim edellisetAsiakkaat As Integer = If(onEdellinen, edellinen.AsiakasMaaraKk, 0)
        ' The previous month counts as an alarm when its HalytysTaso was 2 or higher. This feeds
        ' the waste calculation.
        Dim edellinenHalytys As Boolean = onEdellinen AndAlso Not (edellinen.HalytysTaso < 2)
        tila.HavikkiProsentti = LaskeHavikki(tila.AsiakasMaaraKk, edellisetAsiakkaat, edellinenHalytys)
        ' Raw material cost is salon revenue minus margin, never negative. With revenue 20000 and
        ' margin 13000, it is 7000, and a waste share of 0.04 gives 280 € of waste.
        Dim raakaAineKulu As Double = Math.Max(0, myynti("LVYhteensa") - myynti("KateYhteensa"))
        tila.HavikkiEur = raakaAineKulu * tila.HavikkiProsentti
        tila.MyyntiKateEur = myynti("KateYhteensa") - tila.HavikkiEur + tapahtumaLisa + tila.AnniskeluTuottoLisa + kuljetus.KateEur

        Dim kiinteat As Dictionary(Of String, Double) = LaskeKiinteätKulut(peli.Perustiedot, peli.VierasPaaoma)
        Dim anniskeluMarkkinointiKulu As Double = LaskeAnniskeluMarkkinointiKulu(peli.AnniskeluOikeus, peli.AnniskeluMarkkinointi)
        ' Other costs are a flat 8 % of salon revenue: 20000 € gives 1600 €.
        tila.MuutKulutEur = lvYhteensa * 0.08
        tila.KiinteätKulutEur = kiinteat("Yhteensa") + markkinointiKulu + anniskeluMarkkinointiKulu + tila.MuutKulutEur + kuljetus.KulutEur
        tila.AnniskeluValvontamaksuEur = AnniskeluValvontamaksuKierroksella(peli, vuosi, kuukausi)
        tila.KiinteätKulutEur += tila.AnniskeluValvontamaksuEur
        If kielto Then
            tila.KiinteätKulutEur += TOIMINTAKIELTO_KORJAUSKULU
        End If
        Dim investointiMaksut As (Double, Double) = LaskeInvestointiMaksut(peli, kierros)
        tila.InvestoinnitEur = investointiMaksut.Item1
        tila.InvestointiKulutEur = investointiMaksut.Item2
        tila.KiinteätKulutEur += investointiMaksut.Item2
        ' The energy saving is subtracted from every round's costs from the purchase round of kind
        ' 1 onward.
        If OnInvestointi(peli, 1, kierros) Then
            tila.KiinteätKulutEur -= KEITTIOLAITE_ENERGIASAASTO
        End If
        tila.PoistotEur = LaskePoistot(peli, kierros)
        tila.KuukausiTulosEur = tila.MyyntiKateEur - tila.KiinteätKulutEur

        tila.KassaAlussa = peli.KassaYhteensa
        ' Cash falls by the growth in delivery receivables. With cash 50000, result 3000,
        ' receivables rising from 1500 to 2000 and no investments, the closing cash is 52500.
        Dim saamisetMuutos As Double = kuljetus.Saamiset - peli.KuljetusSaamiset
        tila.KassaLopussa = peli.KassaYhteensa + tila.KuukausiTulosEur - saamisetMuutos - tila.InvestoinnitEur
        tila.LainanLyhennysEur = kiinteat("Lyhennys")
        tila.VierasPaaomaLopussa = Math.Max(0, peli.VierasPaaoma - tila.LainanLyhennysEur)
        ' The equity change is the month result plus the loan repayment minus depreciation.
        tila.OmaPaaomaKk = PaivitaOmaPaaoma(peli.OmaPaaoma, tila.KuukausiTulosEur + tila.LainanLyhennysEur - tila.PoistotEur)

        Dim henkilostokulut As Double = LaskeHenkilostokulut(peli.Perustiedot)
        Dim palkkaPohja As Double = lvYhteensa + kuljetus.RevenueEur * 0.5
        Dim minimiTarve As Double = LaskeHenkilostoMinimiTarve(peli.Perustiedot, kuukausi)
        Dim tarve As Double = Math.Max(palkkaPohja * 0.3, minimiTarve)
        tila.HenkilostoMitoitus = henkilostokulut / Math.Max(1, tarve)
        If vuorolistaKaytossa Then
            tila.HenkilostoMitoitus = vuorot.Mitoitus
        End If
        If Not vuorolistaKaytossa Then
            tila.HenkilostoMitoitus = pikaMitoitus
        End If
        ' The wage ratio is payroll over the fixed-cost total. During a ban, the staffing ratio is
        ' forced to 1.0. A pay multiplier of 1.05 is passed as 5.
        tila.HenkilostoViihtyisyys = PaivitaHenkilostoViihtyisyys(peli.HenkilostoViihtyisyys, peli.Palvelutaso, peli.Perustiedot.PalkkaYhteensa / Math.Max(1, kiinteat("Yhteensa")), tila.KuukausiTulosEur < 0, If(kielto, 1.0, tila.HenkilostoMitoitus), (PalkkatasoKerroin(peli) - 1) * 100)
        If remontti Then
            tila.HenkilostoViihtyisyys = Math.Min(100, tila.HenkilostoViihtyisyys + SISUSTUS_VIIHTYVYYS)
        End If

        ' Hygiene uses this month's staff mood. A ban raises the index to at least 60 and clears
        ' the weak streak. ToimintakieltoAlkaa turns true on the third month in a row below 30.
        tila.HygieniaIndeksi = PaivitaHygieniaIndeksi(peli.HygieniaIndeksi, peli.Perustiedot.OmavalvontaBudjetti, tila.LiikevaihtoBrutto, tila.HenkilostoViihtyisyys)
        If kielto Then
            tila.HygieniaIndeksi = Math.Max(tila.HygieniaIndeksi, 60)
            tila.HygieniaHeikkoKk = 0
        ElseIf tila.HygieniaIndeksi < 30 Then
            tila.HygieniaHeikkoKk = peli.HygieniaHeikkoKk + 1
        Else
            tila.HygieniaHeikkoKk = 0
        End If
        tila.ToimintakieltoAlkaa = tila.HygieniaHeikkoKk >= 3
        tila.HygieniaTulos = LaskeHygieniaTulos(tila.HygieniaIndeksi)

        ' Reputation uses the new hygiene value but the previous month's staff mood. Delivery harm
        ' is applied and clamped at 0 before the ban penalty and the renovation bonus.
        tila.MaineIndeksi = PaivitaMaine(peli.MaineIndeksi, peli.Palvelutaso, tila.HygieniaIndeksi, someTapahtuma, someReaktio, peli.HenkilostoViihtyisyys, HintaSuhde(peli, hintaKerroin))
        tila.MaineIndeksi = Math.Max(0, tila.MaineIndeksi - kuljetus.MaineHaitta)
        If kielto Then
            tila.MaineIndeksi = Math.Max(0, tila.MaineIndeksi - 15)
        End If
        If remontti Then
            tila.MaineIndeksi = Math.Min(100, tila.MaineIndeksi + 8)
        End If

        Dim palvelutasoTavoite As Double = Math.Max(20, LaskePalvelutaso(henkilostokulut, palkkaPohja, minimiTarve) - kuljetus.PalvelutasoHaitta)
        If vuorolistaKaytossa Then
            ' With a roster, staffing ratio 1.0 gives 80 points, and weak supervisor coverage
            ' costs up to 8 points: coverage 0.5 costs 4. The target never drops below 20.
            palvelutasoTavoite = Math.Max(20, Math.Min(100, vuorot.Mitoitus * 80) - kuljetus.PalvelutasoHaitta - 8 * (1 - Math.Min(1, vuorot.EsimiesKattavuus)))
        Else
            palvelutasoTavoite = Math.Max(20, Math.Min(100, pikaMitoitus * 80) - kuljetus.PalvelutasoHaitta)
        End If
        ' The service level moves halfway toward the target and is rounded to one decimal: 70 with
        ' a target of 90 gives 80.0. During a ban, it is frozen.
        tila.Palvelutaso = If(kielto, peli.Palvelutaso, Math.Round(0.5 * peli.Palvelutaso + 0.5 * palvelutasoTavoite, 1))

        ' The cash alarm compares closing cash with fixed costs excluding this round's expensed
        ' investments.
        tila.HalytysTaso = TarkistaKassa(tila.KassaLopussa, tila.KiinteätKulutEur - tila.InvestointiKulutEur)
        Dim maksuaikaVrk As Double = If(tila.HalytysTaso >= 2, OSTOVELKA_MAKSUAIKA_KRIISI_VRK, 14.0)
        Dim ostot As Double = raakaAineKulu + tila.HavikkiEur + kuljetus.RaakaAineEur + kuljetus.PakkausEur
        ' Payables equal purchases times payment days over 30: 9000 € at 14 days gives 4200 €. A
        ' crisis alarm level switches to OSTOVELKA_MAKSUAIKA_KRIISI_VRK.
        tila.OstovelatLopussa = ostot * maksuaikaVrk / 30
        tila.OstovelkienKiertoVrk = LaskeOstovelkienKierto(tila.OstovelatLopussa, ostot)
        Return tila
    End Function

#End Region

    ''' <summary>
    ''' Stores the new equity in peli (ByRef) and counts consecutive negative months. A non-negative
    ''' value resets the counter and returns (0, ""). Otherwise, the level from TarkistaOmaPaaoma
    ''' chooses the message, and a level outside 1–3 returns an empty text.
    ''' </summary>
    Public Function KasitteleOmaPaaomaTilanne(ByRef peli As PeliTila, uusiOmaPaaoma As Double) As (Integer, String)
        peli.OmaPaaoma = uusiOmaPaaoma
        If uusiOmaPaaoma >= 0 Then
            peli.OmaPaaomaNegKk = 0
            Return (0, "")
        End If
        peli.OmaPaaomaNegKk += 1
        Dim taso As Integer = TarkistaOmaPaaoma(uusiOmaPaaoma, peli.OmaPaaomaNegKk)
        Dim viesti As String = ""
        Select Case taso
            Case 1
                ' The level 1 notice is suppressed once KaupparekisteriIlmoitettu is true. This
                ' function never sets that flag.
                If Not peli.KaupparekisteriIlmoitettu Then
                    viesti = "⚠ OMA PÄÄOMA NEGATIIVINEN" & vbCrLf &
                        $"Oma pääoma: {uusiOmaPaaoma:N0} €" & vbCrLf & vbCrLf &
                        "Kaupparekisteriin on tehtävä ilmoitus viipymättä." & vbCrLf &
                        "Hallituksen jäsenet voivat joutua henkilökohtaiseen vastuuseen, jos ilmoitus laiminlyödään." & vbCrLf & vbCrLf &
                        "Keinoja tilanteen korjaamiseen:" & vbCrLf &
                        "• Pääomalaina osakkaalta" & vbCrLf &
                        "• Myynnin kasvattaminen" & vbCrLf &
                        "• Kustannusten karsiminen"
                End If
            Case 2
                viesti = "⛔ KRIISI — OMA PÄÄOMA NEGATIIVISENA " & CStr(peli.OmaPaaomaNegKk) & " KUUKAUTTA" & vbCrLf &
                    $"Oma pääoma: {uusiOmaPaaoma:N0} €" & vbCrLf & vbCrLf &
                    "Tilanne on kriittinen. Ilman toimenpiteitä yritys" & vbCrLf &
                    "ajautuu konkurssiin lähikuukausina." & vbCrLf & vbCrLf &
                    "Välttämättömät toimenpiteet:" & vbCrLf &
                    "• Neuvottele lainojen maksuaikataulu uudelleen" & vbCrLf &
                    "• Harkitse henkilöstövähennyksiä" & vbCrLf &
                    "• Etsi pääomalainaa tai lisärahoitusta"
            Case 3
                viesti = "⛔ KONKURSSIUHKA" & vbCrLf &
                    $"Oma pääoma on ollut negatiivinen {peli.OmaPaaomaNegKk} kuukautta." & vbCrLf &
                    $"Nykyinen taso: {uusiOmaPaaoma:N0} €" & vbCrLf & vbCrLf &
                    "Yritystoiminta ei ole enää elinkelpoista nykyisillä" & vbCrLf &
                    "kustannuksilla ja tuloilla."
        End Select
        Return (taso, viesti)
    End Function

    ''' <summary>
    ''' The count limit is checked first, so a game with two loans and a long negative-equity streak
    ''' gets the count message. Under two loans and fewer than three negative months, the loan is
    ''' granted with an empty text.
    ''' </summary>
    Public Function PankkiMyontaaLisalainan(peli As PeliTila) As (Boolean, String)
        If peli.LisalainojaMyonnetty >= 2 Then
            Return (False, $"Pankki on jo myöntänyt {peli.LisalainojaMyonnetty} lisälainaa. " &
                "Lisää lainaa ei myönnetä ilman näyttöä kannattavuuden paranemisesta.")
        ElseIf peli.OmaPaaomaNegKk >= 3 Then
            Return (False, $"Oma pääoma on ollut negatiivinen {peli.OmaPaaomaNegKk} kk. " &
                "Pankki ei lainaa ylivelkaantuneelle yritykselle — omistajien on ensin vahvistettava omaa pääomaa.")
        End If
        Return (True, "")
    End Function

    Public Function PaaomalainaSaatavilla(peli As PeliTila) As Boolean
        ' Only one capital loan is available per game.
        Return peli.PaaomalainojaSaatu < 1
    End Function

    <Obsolete("v1.10: anniskelu on investointivalikossa (LisaaInvestointi, INV_ANNISKELU)")>
    Public Function TeaAnniskeluInvestointi(ByRef peli As PeliTila) As Boolean
        If peli.KassaYhteensa < ANNISKELU_HINTA Then
            Return False
        End If
        peli.KassaYhteensa -= ANNISKELU_HINTA
        peli.AnniskeluOikeus = True
        peli.AnniskeluMarkkinointi = 0
        Return True
    End Function

    Public Function AlustaMyyntiRakenne() As MyyntiRakenne
        ' The shares sum to 100 (67+15+6+7+3+2). The Kate fields are each product group's own
        ' margin.
        Return New MyyntiRakenne With {
            .RuokaOsuus = 67,
            .AlkoholiOsuus = 15,
            .OlutSiideriOsuus = 6,
            .ViiniOsuus = 7,
            .KahviVesiOsuus = 3,
            .MuuOsuus = 2,
            .RuokaKate = 64,
            .AlkoholiKate = 68,
            .OlutKate = 58,
            .ViiniKate = 67,
            .KahviKate = 80,
            .MuuKate = 26
        }
    End Function

    ''' <summary>
    ''' The multiplier rises 0.003 a month only when service is above 85 and reputation above 70. It
    ''' falls 0.005 when service is below 60 and is kept within 0.8–1.3, so 1.298 becomes 1.3.
    ''' </summary>
    Public Function PaivitaKantaAsiakasKerroin(nykyinen As Double, palvelutaso As Double, maine As Double) As Double
        Dim muutos As Double = 0
        If palvelutaso > 85 AndAlso maine > 70 Then
            muutos = 0.003
        ElseIf palvelutaso < 60 Then
            muutos = -0.005
        End If
        Return Math.Max(0.8, Math.Min(1.3, nykyinen + muutos))
    End Function

    ''' <summary>
    ''' Only months whose Vuosi matches are summed. Delivery totals count only months with orders,
    ''' and the peak kitchen load is a maximum, not a sum.
    ''' </summary>
    Public Function LaskeVuosiYhteenveto(historia As KuukausiTila(), vuosi As Integer) As Dictionary(Of String, Double)
        Dim tulos As New Dictionary(Of String, Double)
        Dim lv As Double = 0
        Dim kate As Double = 0
        Dim tulosYht As Double = 0
        Dim kulut As Double = 0
        Dim muutKulut As Double = 0
        Dim kuljTilaukset As Double = 0
        Dim kuljLV As Double = 0
        Dim kuljKate As Double = 0
        Dim kuljKomissio As Double = 0
        Dim kuljKulut As Double = 0
        Dim kuljTulos As Double = 0
        Dim kuljSaliMenetys As Double = 0
        Dim kuljSaliMenetysKate As Double = 0
        Dim kuljNetto As Double = 0
        Dim kuljKuukaudet As Double = 0
        Dim maksKuormitus As Double = 0
        Dim kieltoKk As Double = 0
        Dim minMitoitus As Double = 99
        Dim poistot As Double = 0
        Dim investoinnit As Double = 0
        ' With no months for the year, ParasKuukausi and HeikoinKuukausi keep these extreme
        ' sentinel values.
        Dim paras As Double = Double.MinValue
        Dim heikoin As Double = Double.MaxValue
        For Each kk As KuukausiTila In historia
            If kk.Vuosi = vuosi Then
                lv += kk.LiikevaihtoBrutto
                kate += kk.MyyntiKateEur
                tulosYht += kk.KuukausiTulosEur
                kulut += kk.KiinteätKulutEur
                muutKulut += kk.MuutKulutEur
                poistot += kk.PoistotEur
                investoinnit += kk.InvestoinnitEur + kk.InvestointiKulutEur
                If kk.Toimintakielto Then
                    kieltoKk += 1
                End If
                If kk.HenkilostoMitoitus > 0 Then
                    minMitoitus = Math.Min(minMitoitus, kk.HenkilostoMitoitus)
                End If
                If kk.KuljetusTilaukset > 0 Then
                    kuljKuukaudet += 1
                    kuljTilaukset += kk.KuljetusTilaukset
                    kuljLV += kk.KuljetusLVEur
                    kuljKate += kk.KuljetusKateEur
                    kuljKomissio += kk.KuljetusKomissioEur
                    kuljKulut += kk.KuljetusKulutEur
                    kuljTulos += kk.KuljetusTulosEur
                    kuljSaliMenetys += kk.KuljetusSaliMenetys
                    kuljSaliMenetysKate += kk.KuljetusSaliMenetysKateEur
                    kuljNetto += kk.KuljetusNettoEur
                    maksKuormitus = Math.Max(maksKuormitus, kk.KeittionKuormitus)
                End If
                If kk.KuukausiTulosEur > paras Then
                    paras = kk.KuukausiTulosEur
                End If
                If kk.KuukausiTulosEur < heikoin Then
                    heikoin = kk.KuukausiTulosEur
                End If
            End If
        Next
        tulos("LVVuosi") = lv
        tulos("KateVuosi") = kate
        tulos("TulosVuosi") = tulosYht
        tulos("KulutVuosi") = kulut
        tulos("MuutKulutVuosi") = muutKulut
        tulos("KuljetusKuukaudet") = kuljKuukaudet
        tulos("KuljetusTilaukset") = kuljTilaukset
        tulos("KuljetusLV") = kuljLV
        tulos("KuljetusKate") = kuljKate
        tulos("KuljetusKomissio") = kuljKomissio
        tulos("KuljetusKulut") = kuljKulut
        tulos("KuljetusTulos") = kuljTulos
        tulos("KuljetusSaliMenetys") = kuljSaliMenetys
        tulos("KuljetusSaliMenetysKate") = kuljSaliMenetysKate
        tulos("KuljetusNetto") = kuljNetto
        tulos("KuljetusMaksKuormitus") = maksKuormitus
        tulos("ToimintakieltoKk") = kieltoKk
        tulos("MinHenkilostoMitoitus") = If(minMitoitus > 90, 1.0, minMitoitus)
        tulos("PoistotVuosi") = poistot
        tulos("InvestoinnitVuosi") = investoinnit
        tulos("LiikevoittoVuosi") = tulosYht - poistot
        tulos("ParasKuukausi") = paras
        tulos("HeikoinKuukausi") = heikoin
        ' The key LiikevoittoProsentti exists only when revenue is positive, so readers must check
        ' for it first.
        If lv > 0 Then
            tulos("LiikevoittoProsentti") = (tulosYht - poistot) / lv * 100
        End If
        Return tulos
    End Function

    ''' <summary>
    ''' A new list is built on each call. The renovation's +8 reputation and the campaign's 10 % and
    ''' 5 % in the texts match the fixed values in AjaKuukausiKierros and SomeKampanjaLisa.
    ''' </summary>
    Public Function InvestointiKohteet() As List(Of InvestointiKohde)
        Return New List(Of InvestointiKohde) From {
            New InvestointiKohde With {
                .Kind = 1,
                .Nimi = "Keittiölaite",
                .Hinta = KEITTIOLAITE_HINTA,
                .PoistoKk = 60,
                .Vaikutus = $"Energiakulu −{KEITTIOLAITE_ENERGIASAASTO:N0} €/kk. Laiterikkoja puolet vähemmän.",
                .Ajoitus = "Pitkä hyöty pienissä erissä: takaisinmaksu vuosia, poisto 60 kk."
            },
            New InvestointiKohde With {
                .Kind = 2,
                .Nimi = "Terassikalusteet",
                .Hinta = TERASSIKALUSTEET_HINTA,
                .PoistoKk = 60,
                .Vaikutus = $"Terassipaikat +{TERASSIKALUSTEET_PAIKAT} touko–elokuussa. Lisäpaikat tarvitsevat myös henkilöstöä.",
                .Ajoitus = "Huhtikuussa hankittu tuottaa koko kesän, heinäkuussa hankittu puolet."
            },
            New InvestointiKohde With {
                .Kind = 3,
                .Nimi = "Some-kampanja",
                .Hinta = SOMEKAMPANJA_HINTA,
                .PoistoKk = 0,
                .Vaikutus = String.Format("Kysyntä +{0:N0} % seuraavana kuukautena ja +{1:N0} % sitä seuraavana.", 10.0, 5.0),
                .Ajoitus = "Kulu heti. Sesongin alussa vahvistaa huippua, hiljaisena aikana täyttää kuoppaa — jos sali ei ole jo täynnä."
            },
            New InvestointiKohde With {
                .Kind = 4,
                .Nimi = "Sisustus ja pintaremontti",
                .Hinta = 15000,
                .PoistoKk = SISUSTUS_POISTO_KK,
                .Vaikutus = String.Format("Maine +{0:N0} ja viihtyvyys +{1:N0}. Remonttikuukautena kiinni noin 2 viikkoa (kapasiteetti puolet).", 8.0, SISUSTUS_VIIHTYVYYS),
                .Ajoitus = "Remontti kannattaa ajoittaa hiljaiseen kuukauteen."
            },
            New InvestointiKohde With {
                .Kind = INV_ANNISKELU,
                .Nimi = "Anniskeluoikeudet",
                .Hinta = ANNISKELU_HINTA,
                .PoistoKk = 60,
                .Vaikutus = "Yli 2,8 %:n juomat (alkoholi, olut ja siideri, viini) saa myydä vasta luvalla. Lisäksi ilta-aukiolon tuottolisä 2–8 % salin liikevaihdosta markkinoinnin ja valikoiman mukaan.",
                .Ajoitus = "Pelkkä lupa ei riitä — ilman markkinointia asiakkaat eivät tiedä anniskelusta. Valvontamaksu 105–790 € joka huhtikuu toisesta vuodesta alkaen."
            }
        }
    End Function

    ''' <summary>
    ''' An unknown type gets a fallback item with only Kind and Nimi set, so its price and
    ''' depreciation period keep their defaults.
    ''' </summary>
    Public Function HaeInvestointiKohde(tyyppi As Integer) As InvestointiKohde
        For Each kohde As InvestointiKohde In InvestointiKohteet()
            If kohde.Kind = tyyppi Then
                Return kohde
            End If
        Next
        Return New InvestointiKohde With {.Kind = tyyppi, .Nimi = "Investointi"}
    End Function

    Public Function InvestointiNimi(tyyppi As Integer) As String
        Return HaeInvestointiKohde(tyyppi).Nimi
    End Function

    ''' <summary>
    ''' With no depreciation period, nothing is capitalised. Otherwise, the price minus its expensed
    ''' part is capitalised, never below 0: price 15000 with ExpensePart 0 capitalises 15000.
    ''' </summary>
    Public Function AktivoitavaOsa(inv As Investointi) As Double
        If inv.PoistoKk <= 0 Then
            Return 0
        End If
        Return Math.Max(0, inv.Hinta - inv.ExpensePart)
    End Function

    Public Function KuluksiKirjattavaOsa(inv As Investointi) As Double
        ' Together with AktivoitavaOsa, this always splits Hinta exactly, so an investment with
        ' PoistoKk 0 is fully expensed in its round.
        Return inv.Hinta - AktivoitavaOsa(inv)
    End Function

    Public Function KuukausiPoisto(inv As Investointi) As Double
        If inv.PoistoKk <= 0 Then
            Return 0
        End If
        ' Straight-line depreciation: 15000 € over 60 months is 250 € a month.
        Return AktivoitavaOsa(inv) / inv.PoistoKk
    End Function

    ''' <summary>
    ''' Only the serving licence gets a level and an expensed licence fee. Other types get level 0
    ''' and capitalise the whole price when PoistoKk is positive.
    ''' </summary>
    Public Function LuoInvestointi(tyyppi As Integer, kierros As Integer, Optional anniskeluTaso As Integer = 2) As Investointi
        Dim kohde As InvestointiKohde = HaeInvestointiKohde(tyyppi)
        Return New Investointi With {
            .Kind = tyyppi,
            .Kierros = kierros,
            .Hinta = kohde.Hinta,
            .PoistoKk = kohde.PoistoKk,
            .AnniskeluTaso = If(tyyppi = INV_ANNISKELU, anniskeluTaso, 0),
            .ExpensePart = If(tyyppi = INV_ANNISKELU, ANNISKELU_LUPAMAKSU, 0.0)
        }
    End Function

    ''' <summary>
    ''' Returns the first match in array order whose round has arrived, which need not be the
    ''' earliest purchase. It returns -1 when nothing matches.
    ''' </summary>
    Public Function InvestoinninIndeksi(peli As PeliTila, tyyppi As Integer, kierros As Integer) As Integer
        If peli.Investoinnit Is Nothing Then
            Return -1
        End If
        For i As Integer = 0 To peli.Investoinnit.Length - 1
            If peli.Investoinnit(i).Kind = tyyppi AndAlso peli.Investoinnit(i).Kierros <= kierros Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Function OnInvestointi(peli As PeliTila, tyyppi As Integer, kierros As Integer) As Boolean
        Return InvestoinninIndeksi(peli, tyyppi, kierros) >= 0
    End Function

    ''' <summary>
    ''' Matches only the exact purchase round, unlike OnInvestointi, which stays true afterward.
    ''' </summary>
    Public Function OnInvestointiKierroksella(peli As PeliTila, tyyppi As Integer, kierros As Integer) As Boolean
        If peli.Investoinnit Is Nothing Then
            Return False
        End If
        For Each inv As Investointi In peli.Investoinnit
            If inv.Kind = tyyppi AndAlso inv.Kierros = kierros Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Each campaign adds 10 % in the round after its purchase and 5 % in the round after that. A
    ''' campaign in round 5 lifts rounds 6 and 7, and overlapping campaigns add up.
    ''' </summary>
    Public Function SomeKampanjaLisa(peli As PeliTila, kierros As Integer) As Double
        If peli.Investoinnit Is Nothing Then
            Return 0
        End If
        Dim lisa As Double = 0
        For Each inv As Investointi In peli.Investoinnit
            If inv.Kind = 3 Then
                If kierros = inv.Kierros + 1 Then
                    lisa += 0.1
                End If
                If kierros = inv.Kierros + 2 Then
                    lisa += 0.05
                End If
            End If
        Next
        Return lisa
    End Function

    ''' <summary>
    ''' Only investments made in exactly this round count. Item1 is the capitalised sum, paid from
    ''' cash, and Item2 is the expensed sum.
    ''' </summary>
    Public Function LaskeInvestointiMaksut(peli As PeliTila, kierros As Integer) As (Double, Double)
        If peli.Investoinnit Is Nothing Then
            Return (0.0, 0.0)
        End If
        Dim aktivoitava As Double = 0
        Dim kuluksi As Double = 0
        For Each inv As Investointi In peli.Investoinnit
            If inv.Kierros = kierros Then
                aktivoitava += AktivoitavaOsa(inv)
                kuluksi += KuluksiKirjattavaOsa(inv)
            End If
        Next
        Return (aktivoitava, kuluksi)
    End Function

    Public Function LaskePoistot(peli As PeliTila, kierros As Integer) As Double
        If peli.Investoinnit Is Nothing Then
            Return 0
        End If
        Dim poistot As Double = 0
        For Each inv As Investointi In peli.Investoinnit
            ' Depreciation runs from the purchase round through Kierros + PoistoKk − 1, so a
            ' 60-month item bought in round 10 depreciates in rounds 10–69.
            If inv.PoistoKk > 0 AndAlso kierros >= inv.Kierros AndAlso kierros < inv.Kierros + inv.PoistoKk Then
                poistot += KuukausiPoisto(inv)
            End If
        Next
        Return poistot
    End Function

    Public Function PoistamatonArvo(peli As PeliTila, kierros As Integer) As Double
        If peli.Investoinnit Is Nothing Then
            Return 0
        End If
        Dim arvo As Double = 0
        For Each inv As Investointi In peli.Investoinnit
            If inv.PoistoKk > 0 AndAlso inv.Kierros <= kierros Then
                ' The purchase round counts as used, as in LaskePoistot. With 15000 capitalised
                ' over 60 months, bought in round 10, round 12 gives 3 used months and a value of
                ' 14250.
                Dim kulunut As Integer = Math.Min(inv.PoistoKk, kierros - inv.Kierros + 1)
                arvo += AktivoitavaOsa(inv) * (1 - kulunut / inv.PoistoKk)
            End If
        Next
        Return arvo
    End Function

End Module
