' Computes a simulated restaurant's monthly demand, capacity, staffing, sales and home-delivery
' economics, plus alcohol-licence warnings and fees. Demand starts from the location's purchasing
' power and how well the average purchase fits it (LaskeOstovoima, HyvaksyttyKeskiostos,
' HintaSopivuus). LaskeKysynta turns that into customers, LaskeAsiakasMaara caps them by effective
' capacity, and LaskeMyyntiJaLiikevaihto converts customers into tax-free revenue and margin. When
' delivery is active, ArvioiLiikevaihtoNetto routes through LaskeKuljetus, which estimates orders,
' cannibalisation and kitchen congestion and shrinks the hall customer count before revenue is
' counted. Random variation draws from the shared _satunnais generator, so with randomness on,
' results depend on call order.
Partial Public Module CalcEngine


    ' -----------------------------------------------------------------------
    ' Ostovoima
    ' -----------------------------------------------------------------------

    Public Function LaskeOstovoima(tyyppi As String, tyonantaja As Boolean, turisti As Boolean) As Integer
        ' An unmatched type keeps 0 here, so without anchors it ends up at the lower clamp of 5.
        Dim perus As Integer = 0
        Select Case tyyppi
            Case "kantakaupunki" : perus = 82
            Case "kauppakeskus_iso" : perus = 75
            Case "kauppakeskus_lahio" : perus = 55
            Case "toimisto" : perus = 78
            Case "lahio" : perus = 50
        End Select
        ' Anchor bonuses add on top of the base, e.g. kantakaupunki with both anchors gives 82 + 8
        ' + 5 = 95.
        If tyonantaja Then perus += 8
        If turisti Then perus += 5
        ' With the listed bases the sum peaks at 95, so in practice only the lower bound of 5
        ' acts.
        Return Math.Max(5, Math.Min(100, perus))
    End Function

    Public Function LaskeOstovoima(sijainti As SijaintiProfiili) As Integer
        Return LaskeOstovoima(sijainti.Tyyppi, sijainti.AnkkuriTyonantaja, sijainti.AnkkuriTuristi)
    End Function

    Public Function HyvaksyttyKeskiostos(perustiedot As RavintolaPerustiedot, sijainti As SijaintiProfiili) As Double
        Dim profiili = Konsepti(perustiedot)
        ' Each point of purchasing power above the concept's reference raises the accepted spend
        ' by 0.6 %, e.g. power 95 against reference 75 gives 1 + 20 / 100 × 0.6 = 1.12.
        Dim ovk = 1.0 + (LaskeOstovoima(sijainti) - profiili.OstovoimaViite) / 100.0 * 0.6
        ' The 0.5 floor keeps the accepted spend at no less than half the concept's basic average
        ' purchase, however low the purchasing power.
        Return profiili.Keskiostos * Math.Max(0.5, ovk)
    End Function

    Public Function HintaSopivuus(peli As PeliTila) As Double
        Dim profiili = Konsepti(peli.Perustiedot)
        ' The divisor is floored at 1 € so a zero or tiny accepted spend cannot divide by zero.
        Dim suhde = PelinKeskiostos(peli) / Math.Max(1.0, HyvaksyttyKeskiostos(peli.Perustiedot, peli.Sijainti))
        ' Overpricing is penalised at full elasticity but underpricing rewarded at only 40 % of
        ' it, e.g. Jousto 1.0 gives 0.8 at ratio 1.2 and 1.08 at ratio 0.8.
        Dim sopivuus = If(suhde >= 1,
            1.0 - (suhde - 1.0) * profiili.Jousto,  ' ylihinta laskee kysyntää
            1.0 + (1.0 - suhde) * profiili.Jousto * 0.4)   ' alihinta nostaa kysyntää
        ' The clamp keeps the price fit between 0.35 and 1.25 before it multiplies base demand in
        ' LaskeKysynta.
        Return Math.Max(0.35, Math.Min(1.25, sopivuus))
    End Function

    Public Function KeskiostosVaroitus(perustiedot As RavintolaPerustiedot, sijainti As SijaintiProfiili, keskiostos As Double) As String
        ' Only the first matching warning is returned, and the concept's own min–max range is
        ' checked before the location-based target.
        Dim profiili = Konsepti(perustiedot)
        Dim tavoite = HyvaksyttyKeskiostos(perustiedot, sijainti)
        If keskiostos < profiili.KeskiostosMin Then
            Return $"Keskiostos {keskiostos:N0} € on konseptille matala (tyypillisesti {profiili.KeskiostosMin:N0}–{profiili.KeskiostosMax:N0} €): " &
                   "myynti asiakasta kohden ei riitä konseptin henkilöstökuluihin."
        ElseIf keskiostos > profiili.KeskiostosMax Then
            Return $"Keskiostos {keskiostos:N0} € on konseptille korkea (tyypillisesti {profiili.KeskiostosMin:N0}–{profiili.KeskiostosMax:N0} €): " &
                   "asiakkaita tulee selvästi vähemmän."
        ElseIf keskiostos > tavoite * MAINE_KYSYNTA_LISA Then
            Return $"Keskiostos {keskiostos:N0} € on yli sijainnin hintatason (noin {tavoite:N0} €): asiakkaita tulee vähemmän, ja maine kärsii ylihinnasta."
        ElseIf keskiostos < tavoite * KANAVA_OMA_ALUSTALLA Then
            Return $"Keskiostos {keskiostos:N0} € on selvästi alle sijainnin hintatason (noin {tavoite:N0} €): asiakkaita tulee hieman enemmän, mutta myynti ei kata kuluja."
        End If
        ' An empty string means no warning applies.
        Return ""
    End Function

    ' -----------------------------------------------------------------------
    ' Asiakasmäärä, kysyntä ja kapasiteetti
    ' -----------------------------------------------------------------------
    Public Function LaskeAsiakasMaara(sijainti As SijaintiProfiili, peli As PeliTila, vuosi As Integer, kuukausi As Integer, Optional satunnainen As Boolean = False) As Integer
        Dim kysynta As Double = LaskeKysynta(sijainti, peli, vuosi, kuukausi, satunnainen)
        ' Demand is computed first and then capped, so customers above effective capacity are
        ' lost, not carried over.
        kysynta = Math.Min(kysynta, LaskeTehollinenKapasiteetti(peli.Perustiedot, kuukausi, peli.Palvelutaso, peli.MaineIndeksi))
        ' The floor uses SISUSTUS_VIIHTYVYYS as the minimum count, and CInt rounds halves to the
        ' nearest even integer.
        Return CInt(Math.Max(SISUSTUS_VIIHTYVYYS, kysynta))
    End Function

    Public Function LaskeKysynta(sijainti As SijaintiProfiili, peli As PeliTila, vuosi As Integer, kuukausi As Integer, Optional satunnainen As Boolean = False) As Double
        ' Base demand is seats in use × opening days × turns per day × price fit, so the terrace
        ' season and pricing both scale it directly.
        Dim perusKysynta As Double = LaskeKaytossaOlevatPaikat(peli.Perustiedot, kuukausi) * AukioloPaivatKk(peli.Perustiedot) * KierrotPaivassa(peli.Perustiedot) * HintaSopivuus(peli)
        Dim kausiKerroin As Double = LaskeKausiKerroin(sijainti, vuosi, kuukausi)
        ' The reputation factor runs linearly from MAINE_KYSYNTA_POHJA at index 0 to POHJA + LISA
        ' at 100; unlike LaskeTehollinenKapasiteetti, nothing clamps the index here.
        Dim maineKerroin As Double = MAINE_KYSYNTA_POHJA + peli.MaineIndeksi / 100.0 * MAINE_KYSYNTA_LISA
        ' Service level 0 gives 0.5, 50 gives 0.875 and 100 gives 1.25.
        Dim palveluKerroin As Double = 0.5 + peli.Palvelutaso / 100.0 * 0.75
        Dim kantaAsiakkaat As Double = peli.KantaAsiakasKerroin
        Dim oleskeluKerroin As Double = OLESKELU_POHJA + sijainti.OleskeluPotentiaali / 100.0 * OLESKELU_LISA
        ' All factors multiply, so any single zero factor zeroes demand.
        Dim kysynta As Double = perusKysynta * kausiKerroin * maineKerroin * palveluKerroin * kantaAsiakkaat * oleskeluKerroin
        If satunnainen Then
            ' Each call with randomness advances the shared generator and scales demand uniformly
            ' between 0.9 and just under 1.1.
            Dim vaihtelu As Double = 0.9 + _satunnais.NextDouble() * 0.2
            kysynta *= vaihtelu
        End If
        ' A negative factor could make the product negative, so it is floored at zero.
        Return Math.Max(0.0, kysynta)
    End Function

    ' Terassipaikat ovat käytössä touko–elokuussa
    Public Function LaskeKaytossaOlevatPaikat(perustiedot As RavintolaPerustiedot, kuukausi As Integer) As Integer
        ' Months 5 through 8 inclusive count as terrace season, with kuukausi 1-based; any other
        ' value counts indoor seats only.
        Dim terassiKausi As Boolean = kuukausi >= 5 AndAlso Not kuukausi > 8
        Return perustiedot.AsiakaspaikatSisalla + If(terassiKausi, perustiedot.AsiakaspaikatTerassi, 0)
    End Function

    Public Function LaskeKapasiteetti(perustiedot As RavintolaPerustiedot, kuukausi As Integer) As Double
        Dim profiili = Konsepti(perustiedot)
        ' Turns scale with the ratio of actual to normal daily turns, capped at 1.5, e.g. 3 turns
        ' against a norm of 2 gives MaxKierrot × 1.5; there is no lower cap.
        Dim kierrot As Double = profiili.MaxKierrot * Math.Min(1.5, KierrotPaivassa(perustiedot) / profiili.Kierrot)
        Return LaskeKaytossaOlevatPaikat(perustiedot, kuukausi) * AukioloPaivatKk(perustiedot) * kierrot
    End Function

    Public Function LaskeTehollinenKapasiteetti(perustiedot As RavintolaPerustiedot, kuukausi As Integer, palvelutaso As Double, maineIndeksi As Double) As Double
        ' Service level and reputation are clamped to 0–100 here, so capacity stays bounded even
        ' if the game state drifts outside that range.
        Dim palveluKerroin As Double = PALVELUKAPASITEETTI_POHJA + Math.Max(0.0, Math.Min(100.0, palvelutaso)) / 100.0 * PALVELUKAPASITEETTI_LISA
        Dim maineKerroin As Double = MAINEKAPASITEETTI_POHJA + Math.Max(0.0, Math.Min(100.0, maineIndeksi)) / 100.0 * MAINEKAPASITEETTI_LISA
        Return LaskeKapasiteetti(perustiedot, kuukausi) * palveluKerroin * maineKerroin
    End Function

    ' -----------------------------------------------------------------------
    ' Henkilöstöresurssi ja palvelutaso
    ' -----------------------------------------------------------------------
    Public Function LaskeHenkilostokulut(perustiedot As RavintolaPerustiedot) As Double
        ' Fixed salaries and hourly work are summed before the side-cost multiplier, so both carry
        ' the same overhead.
        Return (perustiedot.PalkkaYhteensa + perustiedot.TuntityontekijatKk) * SIVUKULU_KERROIN
    End Function

    ' Ravintolan minimihenkilöstöresurssi kuukaudessa sivukuluineen
    Public Function LaskeHenkilostoMinimiTarve(perustiedot As RavintolaPerustiedot, kuukausi As Integer) As Double
        Dim minimiBrutto = LaskeHenkilostoMinimiBrutto(perustiedot, kuukausi)
        Return minimiBrutto * SIVUKULU_KERROIN
    End Function

    ' Henkilöstöresurssin minimin brutto-komponentti ilman sivukuluja
    Public Function LaskeHenkilostoMinimiBrutto(perustiedot As RavintolaPerustiedot, Optional kuukausi As Integer = 9) As Double
        ' The default month 9 lies outside terrace season, so the minimum is based on indoor seats
        ' only.
        Dim paikat As Double = LaskeKaytossaOlevatPaikat(perustiedot, kuukausi)

        ' The first two elements of the shift array are summed below.
        Dim vuorot = LaskeVuoroTarve(perustiedot, kuukausi, 0, False)
        ' The divisor grows in steps of seats per 60 and per 50, each floored at 1, e.g. 120 seats
        ' gives 286 × (2 + 2.4) = 1258.4.
        Dim vuoroJakaja = 286.0 * (Math.Max(1.0, paikat / 60) + Math.Max(1.0, paikat / 50))
        Return paikat * HENKILOSTO_MIN_PER_PAIKKA * (vuorot(0) + vuorot(1)) / Math.Max(1.0, vuoroJakaja)
    End Function

    ' Suositeltu tuntityö kiinteiden palkkojen lisäksi tavoitellun palvelutason saavuttamiseksi
    Public Function LaskeSuositeltuTuntityo(perustiedot As RavintolaPerustiedot,
                                             liikevaihtoNetto As Double,
                                             Optional tavoite As Double = 85,
                                             Optional kuukausi As Integer = 9) As Double
        ' Without revenue no extra hourly work is recommended.
        If liikevaihtoNetto <= 0 Then Return 0.0
        ' This is the same base as LaskePalvelutaso, where costs / base × 80 give the level, so
        ' spending base × tavoite / 80 yields a level of tavoite when that function gets the same
        ' revenue and minimum.
        Dim netto = Math.Max(liikevaihtoNetto * 0.3, LaskeHenkilostoMinimiTarve(perustiedot, kuukausi)) * (tavoite / 80.0)
        ' Dividing out the side-cost multiplier gives gross wages, which LaskeHenkilostokulut
        ' multiplies back.
        Dim bruttoPalkatKk = netto / SIVUKULU_KERROIN
        ' Fixed salaries already cover part of the need, and the result never goes negative.
        Return Math.Max(0.0, bruttoPalkatKk - perustiedot.PalkkaYhteensa)
    End Function

    Public Function LaskeAnniskeluMarkkinointiKulu(anniskeluOikeus As Boolean, markkinointiTaso As Integer) As Double
        ' Without a licence the cost is zero whatever the marketing level.
        If Not anniskeluOikeus Then Return 0.0
        Select Case markkinointiTaso
            Case 2 : Return ANNISKELU_MARKKINOINTI_KULU_TASO2
            Case 3 : Return ANNISKELU_MARKKINOINTI_KULU_TASO3
        End Select
        ' Levels other than 2 and 3 cost nothing.
        Return 0.0
    End Function

    ' -----------------------------------------------------------------------
    ' Hinnankorotuksen vaikutus kysyntään
    ' -----------------------------------------------------------------------
    Public Function LaskeHintaVaikutus(hintaKerroin As Double, sijainti As SijaintiProfiili) As Double
        ' City-centre locations use elasticity 0.8 and all other types HINTAJOUSTO_MUU.
        Dim jousto As Double = If(sijainti.Tyyppi = "kantakaupunki", 0.8, HINTAJOUSTO_MUU)
        ' E.g. a 10 % price rise in the city centre gives 1 − 0.1 × 0.8 = 0.92.
        Dim vaikutus = 1.0 - (hintaKerroin - 1.0) * jousto
        ' The clamp holds the effect between 0.6 and 1.4.
        Return Math.Max(0.6, Math.Min(1.4, vaikutus))
    End Function

    ' -----------------------------------------------------------------------
    ' Palvelutaso
    ' -----------------------------------------------------------------------
    Public Function LaskePalvelutaso(henkilostokulut As Double, liikevaihtoNetto As Double, Optional minimiTarve As Double = 0) As Double
        ' With neither revenue nor a minimum there is nothing to compare against, so a default of
        ' 75 is returned.
        If liikevaihtoNetto <= 0 AndAlso minimiTarve <= 0 Then Return 75.0
        Dim netto = Math.Max(liikevaihtoNetto * 0.3, minimiTarve)
        ' Costs equal to the base give 80 and 1.25 × the base gives 100; the divisor floor of 1
        ' avoids division by zero.
        Dim todellinenSuhde = henkilostokulut / Math.Max(1.0, netto)
        Return Math.Max(20.0, Math.Min(100.0, todellinenSuhde * 80))
    End Function

    ' -----------------------------------------------------------------------
    ' Myynti ja liikevaihto
    ' -----------------------------------------------------------------------
    Public Function ArvioiLiikevaihtoNetto(peli As PeliTila, vuosi As Integer, kuukausi As Integer) As Double
        Dim keskiostos As Double = PelinKeskiostos(peli)

        ' With delivery active, hall customers come from the delivery simulation, because orders
        ' can cannibalise and congest the hall.
        If KuljetusAktiivinenKuussa(peli) Then
            ' Demand is taken uncapped so LaskeKuljetus can move unserved demand to delivery
            ' before it eats into served customers.
            Dim ilmanKuljetusta = LaskeKysynta(peli.Sijainti, peli, vuosi, kuukausi, False)
            Dim kapasiteetti = LaskeTehollinenKapasiteetti(peli.Perustiedot, kuukausi, peli.Palvelutaso, peli.MaineIndeksi)
            ' The call passes capped hall customers with a floor, the raw demand and capacity,
            ' neutral price and marketing multipliers, no randomness and no forcing.
            Dim laskelma = LaskeKuljetus(peli, kuukausi,
                                         Math.Max(SISUSTUS_VIIHTYVYYS, Math.Min(ilmanKuljetusta, kapasiteetti)),
                                         ilmanKuljetusta, kapasiteetti, 1.0, 1.0, False, False)
            ' The floor is applied again because cannibalisation and congestion can push the hall
            ' count below it.
            Dim saliAsiakkaat = Math.Max(SISUSTUS_VIIHTYVYYS, laskelma.SaliAsiakkaat)
            Dim saliMyynti = LaskeMyyntiJaLiikevaihto(CInt(saliAsiakkaat), keskiostos, peli.Myyntirakenne, 1.0)
            ' Only half of the delivery revenue is added to the hall revenue in this estimate.
            Return saliMyynti("LVYhteensa") + laskelma.RevenueEur * 0.5
        End If

        ' Without delivery, the capacity-capped customer count feeds revenue directly.
        Return LaskeMyyntiJaLiikevaihto(LaskeAsiakasMaara(peli.Sijainti, peli, vuosi, kuukausi, False), keskiostos, peli.Myyntirakenne, 1.0)("LVYhteensa")
    End Function

    ' -----------------------------------------------------------------------
    ' Kotiinkuljetus ja ruuhkautuminen
    ' -----------------------------------------------------------------------
    ' Vakiosopimus kullekin kolmesta toimitusmallista
    Public Function OletusSopimus(malli As Integer) As KuljetusSopimus
        ' Defaults shared by every model come first, and the Select below overrides them per
        ' model.
        Dim s As New KuljetusSopimus()
        s.Malli = malli
        s.TilauksiaPaivassa = 15.0
        ' TilausKeskiostos and HinnanKorotusProsentti take the values of KESALOMA_MAX_PV and
        ' SISUSTUS_VIIHTYVYYS, so changing those constants also moves these defaults.
        s.TilausKeskiostos = KESALOMA_MAX_PV
        s.PakkausKulu = 0.8    ' €/tilaus
        s.KannibalisaatioProsentti = 25.0
        s.HinnanKorotusProsentti = SISUSTUS_VIIHTYVYYS
        s.TilitysviiveVrk = 14

        ' Any malli value other than 1–3 keeps only the common defaults.
        Select Case malli
            Case 1
                ' Kuljetusalusta kuljettaa ja perii komission
                s.KomissioProsentti = 30.0

            Case 2
                ' Oma kuljetus, tilaukset alustan kautta
                s.KomissioProsentti = 14.0
                s.KuljetusKuluTilaus = SALI_NORMI
                s.ToimitusmaksuTulo = 3.5
                s.OmaKuljetusKiinteaKk = 600.0

            Case 3
                ' Oma verkkokauppa ja oma kuljetus
                s.KomissioProsentti = 0.0
                ' The own web shop pays a payment-processing percentage and monthly fees instead
                ' of a commission.
                s.MaksuliikenneProsentti = 2.0
                s.KuukausiMaksu = ENNUSTE_MARKKINOINTI_OLETUS
                s.KayttoonottoMaksu = SOMEKAMPANJA_HINTA
                s.KuljetusKuluTilaus = SALI_NORMI
                s.ToimitusmaksuTulo = 4.0
                s.OmaKuljetusKiinteaKk = 600.0
                ' The shorter settlement delay lowers the receivables computed at the end of
                ' LaskeKuljetus.
                s.TilitysviiveVrk = 2
                s.HinnanKorotusProsentti = 0.0
        End Select

        Return s
    End Function

    Public Function ToimitusmalliNimi(malli As Integer) As String
        Select Case malli
            Case 1 : Return "Kuljetusalusta kuljettaa"
            Case 2 : Return "Oma kuljetus, tilaukset alustan kautta"
            Case 3 : Return "Oma verkkokauppa ja oma kuljetus"
            ' 0 and any unknown model number both read as no delivery.
            Case Else : Return "Ei kotiinkuljetusta"
        End Select
    End Function

    ' Onko kuljetus käytössä tässä kuukaudessa: malli valittu, kuljetus päällä eikä tauolla
    Public Function KuljetusAktiivinenKuussa(peli As PeliTila) As Boolean
        ' A pause counter of zero or below means no pause.
        Return peli.Kuljetus.Malli <> 0 AndAlso peli.KuljetusKaytossa AndAlso peli.KuljetusTaukoKk <= 0
    End Function

    ' Kanavakerroin: kuinka suuren osan tilauspotentiaalista toimitusmalli tavoittaa
    Public Function LaskeKanavaKerroin(malli As Integer, aktiivisiaKk As Integer) As Double
        Select Case malli
            Case 1 : Return 1.0
            Case 2 : Return KANAVA_OMA_ALUSTALLA
            Case 3
                ' Oma verkkokauppa kasvaa vähitellen (35 → 80 %)
                Dim v = Math.Min(1.0, Math.Max(0, aktiivisiaKk) / KESALOMA_MAX_PV)
                ' Halfway through the ramp the reach is 0.35 + 0.45 × 0.5 = 0.575.
                Return 0.35 + (0.8 - 0.35) * v
        End Select
        ' No model, or an unknown one, reaches nothing.
        Return 0.0
    End Function

    Public Function LaskeSaliKatePerAsiakas(peli As PeliTila, hintaKerroin As Double) As Double
        Dim keskiostos = PelinKeskiostos(peli)
        ' One customer at the price scaled by hintaKerroin gives per-customer net revenue and
        ' margin.
        Dim perus = LaskeMyyntiJaLiikevaihto(1, keskiostos * hintaKerroin, peli.Myyntirakenne, 1.0)
        ' 8 % of net revenue is deducted as other costs, the same share used for SaliMuut in
        ' LaskeTilausLaskelma.
        Return perus("KateYhteensa") - perus("LVYhteensa") * 0.08
    End Function

    ' Keittiön työn kustannus yhtä kuljetustilausta kohti
    Public Function KuljetusTyoPerTilaus(peli As PeliTila) As Double
        ' Each order takes half an hour divided by the concept's kitchen norm, the same hours
        ' formula as TyoTunnit in LaskeKuljetus.
        Dim tunnitPerTilaus = 0.5 / Konsepti(peli.Perustiedot).KeittioNormi
        Return tunnitPerTilaus * Tuntipalkka(0, peli.AnniskeluOikeus) * PalkkatasoKerroin(peli) *
               TYOAIKALISAT_KERROIN * SIVUKULU_KERROIN
    End Function

    ' Yhden kuljetustilauksen laskelma ja vertailu salissa myytyyn annokseen
    Public Function LaskeTilausLaskelma(sopimus As KuljetusSopimus, rakenne As MyyntiRakenne,
                                         korotusProsentti As Double,
                                         Optional tyoPerTilaus As Double = 0) As Dictionary(Of String, Double)
        Dim tulos As New Dictionary(Of String, Double)
        Dim perusHinta = sopimus.TilausKeskiostos
        Dim tilausHinta = perusHinta * (1.0 + korotusProsentti / 100.0)
        ' Dividing by 1.135 strips a 13.5 % tax from the gross price.
        Dim saliLV = perusHinta / 1.135
        Dim tilausLV = tilausHinta / 1.135

        ' RuokaKate is a margin percentage, so 1 − margin is the ingredient share; it is taken
        ' from the unmarked hall price because the food is the same.
        Dim ruokaKateEur = saliLV * (1.0 - rakenne.RuokaKate / 100.0)
        ' Commission and visibility fees apply to the marked-up net price.
        Dim komissioEUR = tilausLV * (sopimus.KomissioProsentti + sopimus.NakyvyysProsentti) / 100.0
        ' Only own-delivery models 2 and 3 bear courier cost, netted against the delivery fee
        ' charged to the customer.
        Dim kuljetusMuut = If(sopimus.Malli = 2 OrElse sopimus.Malli = 3, sopimus.KuljetusKuluTilaus - sopimus.ToimitusmaksuTulo, 0.0)
        Dim muutEur = tilausLV * (0.03 + sopimus.MaksuliikenneProsentti / 100.0) + tyoPerTilaus

        tulos("Hinta") = tilausHinta
        tulos("LV") = tilausLV
        tulos("Komissio") = komissioEUR
        tulos("RaakaAine") = ruokaKateEur
        tulos("Pakkaus") = sopimus.PakkausKulu
        tulos("Kuljetus") = kuljetusMuut
        tulos("Muut") = muutEur
        ' What one order leaves after every cost, to compare with SaliJaa.
        tulos("Jaa") = tilausLV - komissioEUR - ruokaKateEur - sopimus.PakkausKulu - kuljetusMuut - muutEur

        tulos("SaliLV") = saliLV
        tulos("SaliRaakaAine") = ruokaKateEur
        tulos("SaliMuut") = saliLV * 0.08
        tulos("SaliJaa") = saliLV - ruokaKateEur - saliLV * 0.08

        ' Korotus, jolla tilaus jättää saman katteen kuin salissa myyty annos
        Dim kulutKokonaisuusJaa = 1.0 - (sopimus.KomissioProsentti + sopimus.NakyvyysProsentti) / 100.0 - 0.03 - sopimus.MaksuliikenneProsentti / 100.0
        ' Below a 5 % remaining share, no realistic markup can match the hall, so 999 marks that
        ' case.
        If kulutKokonaisuusJaa > 0.05 AndAlso saliLV > 0 Then
            ' Solving X × share − fixed costs = SaliJaa gives X, e.g. SaliJaa 12, fixed 10, share
            ' 0.67 and saliLV 20 give X = 32.84, a 64.2 % markup.
            Dim tarvittavaSaliLV = (tulos("SaliJaa") + ruokaKateEur + sopimus.PakkausKulu + kuljetusMuut + tyoPerTilaus) / kulutKokonaisuusJaa
            tulos("TarvittavaKorotus") = (tarvittavaSaliLV / saliLV - 1.0) * 100.0
        Else
            tulos("TarvittavaKorotus") = 999.0
        End If

        Return tulos
    End Function

    ' Simuloi kuukauden kuljetustilaukset, keittiön ruuhkan ja kuljetuksen talouden
    Public Function LaskeKuljetus(peli As PeliTila, kuukausi As Integer,
                                   saliIlmanKuljetusta As Double, saliKysynta As Double, tehollinenKapasiteetti As Double,
                                   hintaKerroin As Double, markkinointiKerroin As Double,
                                   satunnainen As Boolean, Optional pakotaAktiivinen As Boolean = False) As KuljetusLaskelma
        Dim T As New KuljetusLaskelma()
        Dim saliAsiakkaat = saliIlmanKuljetusta
        T.SaliAsiakkaat = saliAsiakkaat
        ' The kitchen can serve KEITTIO_KAPASITEETTI_KERROIN times the effective capacity, floored
        ' at 1 to keep the load ratio finite.
        Dim keittionKapasiteetti As Double = Math.Max(1.0, tehollinenKapasiteetti * KEITTIO_KAPASITEETTI_KERROIN)
        T.KeittionKuormitus = saliAsiakkaat / keittionKapasiteetti

        ' When forced, only a chosen model is needed; otherwise the full active check applies, and
        ' an early return reports the hall load without delivery.
        If Not If(pakotaAktiivinen, peli.Kuljetus.Malli <> 0, KuljetusAktiivinenKuussa(peli)) Then Return T

        T.Aktiivinen = True
        Dim s = peli.Kuljetus
        ' The delivery-day option is clamped to 0–2 because it indexes the per-day arrays below.
        Dim paiva = Math.Max(0, Math.Min(2, peli.KuljetusPaivat))
        Dim korotusVaikutus = peli.KuljetusHinnanKorotus / 100.0
        ' Reputation scales orders from 0.4 at index 0 to 1.2 at 100.
        Dim maineKerroin As Double = 0.4 + peli.MaineIndeksi / 100.0 * 0.8
        Dim kuljetusHintaKerroin As Double = hintaKerroin * (1.0 + korotusVaikutus)
        ' Orders react to the combined hall and delivery price with elasticity 0.9, bounded below
        ' by 0.4 and above by HINTAJOUSTO_MUU.
        Dim hintaVaikutus As Double = Math.Max(0.4, Math.Min(HINTAJOUSTO_MUU, 1.0 - (kuljetusHintaKerroin - 1.0) * 0.9))
        Dim kanavaKerroin As Double = LaskeKanavaKerroin(s.Malli, peli.KuljetusAktiivisiaKk)
        ' KULJETUS_KAUSI is zero-based, so kuukausi must be 1–12.
        Dim alunperin As Double = s.TilauksiaPaivassa * LOMA_KK_MAX_PV * KULJETUS_PAIVAOSUUS(paiva) * KULJETUS_KAUSI(kuukausi - 1) * maineKerroin * hintaVaikutus * kanavaKerroin
        ' The marketing multiplier only affects the own web shop.
        If s.Malli = 3 Then alunperin *= markkinointiKerroin
        ' The random multiplier runs from KANAVA_OMA_ALUSTALLA to 0.3 above it and advances the
        ' shared generator.
        If satunnainen Then alunperin *= KANAVA_OMA_ALUSTALLA + _satunnais.NextDouble() * 0.3

        ' Math.Round rounds halves to the nearest even integer.
        T.Tilaukset = CInt(Math.Max(0, Math.Round(alunperin)))

        ' The cannibalised share is capped at 100 % of orders.
        Dim kanibalisaatioProsentti As Double = Math.Min(1.0, s.KannibalisaatioProsentti / 100.0 * KULJETUS_KANNIBALISAATIO_PAIVA(paiva))
        T.SiirtyneetSalista = T.Tilaukset * kanibalisaatioProsentti
        ' Moved customers are subtracted from raw demand before capping by served customers, so
        ' unserved demand absorbs them first, e.g. demand 3000, served 2500 and 400 moved give
        ' 2600, capped to 2500.
        Dim JaljelleJaava = Math.Min(saliAsiakkaat, Math.Max(0.0, saliKysynta - T.SiirtyneetSalista))
        ' Orders are weighted by the peak factor of the chosen day option, since they load the
        ' kitchen at busy times.
        T.KeittionKuormitus = (JaljelleJaava + T.Tilaukset * KULJETUS_HUIPPUPAINO(paiva)) / keittionKapasiteetti
        If T.KeittionKuormitus > KEITTIO_KUORMITUS_RAJA Then
            Dim ruuhka = T.KeittionKuormitus - KEITTIO_KUORMITUS_RAJA
            ' Each 0.01 of overload costs one service point, up to 20.
            T.PalvelutasoHaitta = Math.Min(20.0, ruuhka * 100.0)
            ' The hall loses 0.6 × the overload as a fraction, capped by
            ' VIITE_KATE_POIKKEUKSELLINEN, e.g. an overload of 0.2 removes up to 12 %.
            JaljelleJaava *= 1.0 - Math.Min(VIITE_KATE_POIKKEUKSELLINEN, ruuhka * 0.6)
            ' Reputation damage is flagged only when the load exceeds full capacity, not merely
            ' the congestion limit.
            If T.KeittionKuormitus > 1.0 Then T.MaineHaitta = 1.0
        End If
        T.SaliAsiakkaat = JaljelleJaava
        T.SaliMenetys = Math.Max(0.0, saliAsiakkaat - JaljelleJaava)
        ' Lost hall customers are valued at the per-customer hall margin, so NettoEur can compare
        ' delivery against what it displaced.
        T.SaliMenetysKateEur = T.SaliMenetys * LaskeSaliKatePerAsiakas(peli, hintaKerroin)

        ' ─── Talous ─────────────────────────────────────────────
        Dim salihi = s.TilausKeskiostos * hintaKerroin
        ' Delivery sales include the delivery markup on top of the hall price multiplier.
        T.SalesEur = T.Tilaukset * salihi * (1.0 + korotusVaikutus)
        T.RevenueEur = T.SalesEur / 1.135
        ' Ingredient cost uses the unmarked base price, so neither multiplier raises it.
        T.RaakaAineEur = T.Tilaukset * (s.TilausKeskiostos / 1.135) * (1.0 - peli.Myyntirakenne.RuokaKate / 100.0)
        T.KateEur = T.RevenueEur - T.RaakaAineEur
        T.KomissioEur = T.RevenueEur * (s.KomissioProsentti + s.NakyvyysProsentti) / 100.0
        T.PakkausEur = T.Tilaukset * s.PakkausKulu
        If s.Malli = 2 OrElse s.Malli = 3 Then
            ' The fixed monthly own-delivery cost is added however few orders there are.
            T.LogistiikkaEur = T.Tilaukset * (s.KuljetusKuluTilaus - s.ToimitusmaksuTulo) + s.OmaKuljetusKiinteaKk
        End If
        T.MuutEur = T.RevenueEur * (0.03 + s.MaksuliikenneProsentti / 100.0) + s.KuukausiMaksu
        ' The one-off fee is charged in every month while the flag is false; nothing here sets the
        ' flag.
        If Not peli.KuljetusKayttoonottoMaksettu Then T.MuutEur += s.KayttoonottoMaksu
        ' Tilausten valmistus keittiössä
        T.TyoTunnit = T.Tilaukset / Konsepti(peli.Perustiedot).KeittioNormi * 0.5
        T.LaborEur = T.Tilaukset * KuljetusTyoPerTilaus(peli)
        T.KulutEur = T.KomissioEur + T.PakkausEur + T.LogistiikkaEur + T.MuutEur + T.LaborEur
        T.TulosEur = T.KateEur - T.KulutEur
        ' Net result after subtracting the margin lost from displaced hall customers.
        T.NettoEur = T.TulosEur - T.SaliMenetysKateEur
        ' Receivables are revenue after commission times delay / 30, e.g. 9000 € with 14 days
        ' gives 4200 €.
        T.Saamiset = Math.Max(0.0, T.RevenueEur - T.KomissioEur) * Math.Max(0.0, s.TilitysviiveVrk) / 30.0

        Return T
    End Function

    ' Toimitusalustan satunnaistapahtumat: alusta lopettaa tai komissio nousee
    Public Function ArvoAlustaTapahtuma(peli As PeliTila) As String
        ' Only platform models 1 and 2 can trigger platform events.
        If Not KuljetusAktiivinenKuussa(peli) OrElse peli.Kuljetus.Malli < 1 OrElse peli.Kuljetus.Malli > 2 Then Return ""
        ' One draw decides both events, and quitting is tested first, so a call returns at most
        ' one event.
        Dim r = _satunnais.NextDouble()
        If Not peli.KuljetusAlustaLopettanut AndAlso r < ALUSTA_LOPETTAA_TN Then Return "alusta_lopettaa"
        ' Alusta voi nostaa komissiota
        If r > 0.985 AndAlso peli.Kuljetus.KomissioProsentti < 40.0 Then Return "komissio_nousee"
        Return ""
    End Function

    ' Myynti, liikevaihto (alv 0 %) ja kate tuoteryhmittäin
    Public Function LaskeMyyntiJaLiikevaihto(asiakasMaara As Integer, keskiostos As Double,
                                             rakenne As MyyntiRakenne,
                                             hintaKerroin As Double) As Dictionary(Of String, Double)
        Dim tulos As New Dictionary(Of String, Double)
        Dim myynti As Double = asiakasMaara * keskiostos * hintaKerroin
        ' Shares are percentages of total sales; if they do not sum to 100, the per-group totals
        ' will not add up to myynti.
        Dim ruokaMyynti As Double = myynti * (rakenne.RuokaOsuus / 100.0)
        Dim alkoholiMyynti As Double = myynti * (rakenne.AlkoholiOsuus / 100.0)
        Dim olutMyynti As Double = myynti * (rakenne.OlutSiideriOsuus / 100.0)
        Dim viiniMyynti As Double = myynti * (rakenne.ViiniOsuus / 100.0)
        Dim kahviMyynti As Double = myynti * (rakenne.KahviVesiOsuus / 100.0)
        Dim muuMyynti As Double = myynti * (rakenne.MuuOsuus / 100.0)

        ' Food, coffee and other sales carry 13.5 % tax and alcoholic groups 25.5 %, removed by
        ' these divisors.
        Dim ruokaLV As Double = ruokaMyynti / 1.135
        Dim alkoholiLV As Double = alkoholiMyynti / 1.255
        Dim olutLV As Double = olutMyynti / 1.255
        Dim viiniLV As Double = viiniMyynti / 1.255
        Dim kahviLV As Double = kahviMyynti / 1.135
        Dim muuLV As Double = muuMyynti / 1.135

        Dim ruokaKate As Double = ruokaLV * (rakenne.RuokaKate / 100.0)
        Dim alkoholiKate As Double = alkoholiLV * (rakenne.AlkoholiKate / 100.0)
        Dim olutKate As Double = olutLV * (rakenne.OlutKate / 100.0)
        Dim viiniKate As Double = viiniLV * (rakenne.ViiniKate / 100.0)
        Dim kahviKate As Double = kahviLV * (rakenne.KahviKate / 100.0)
        Dim muuKate As Double = muuLV * (rakenne.MuuKate / 100.0)

        tulos("MyyntiYhteensa") = myynti
        tulos("LVYhteensa") = ruokaLV + alkoholiLV + olutLV + viiniLV + kahviLV + muuLV
        tulos("KateYhteensa") = ruokaKate + alkoholiKate + olutKate + viiniKate + kahviKate + muuKate
        ' A zero-revenue month yields a 0 % margin instead of dividing by zero.
        tulos("KateProsentti") = If(tulos("LVYhteensa") > 0, tulos("KateYhteensa") / tulos("LVYhteensa") * 100.0, 0.0)
        tulos("KateRuoka") = ruokaKate
        tulos("KateAlkoholi") = alkoholiKate
        tulos("KateOlut") = olutKate
        tulos("KateViini") = viiniKate
        tulos("KateKahvi") = kahviKate
        tulos("KateMuu") = muuKate
        tulos("LuvanvarainenMyynti") = alkoholiMyynti + olutMyynti + viiniMyynti
        tulos("LVLuvanvarainen") = alkoholiLV + olutLV + viiniLV
        ' Each group's net sales are divided by its own per-litre constant to get pure alcohol
        ' litres.
        tulos("PuhdasAlkoholiLitrat") = alkoholiLV / ALKOHOLI_LV_PER_LITRA_ALKOHOLI + olutLV / ALKOHOLI_LV_PER_LITRA_OLUT + viiniLV / ALKOHOLI_LV_PER_LITRA_VIINI
        Return tulos
    End Function

    ' ─── Lupaharkinta ──────────────────────────────────────────
    ' Varoitus, jos talous on kunnossa vain simulaatiossa: todellisuudessa lupa voitaisiin evätä
    Public Function AnniskeluLupaVaroitus(peli As PeliTila) As (Harkinta As String, Kommentti As String)
        Dim syyt As New List(Of String)
        If peli.OmaPaaoma < 0 Then syyt.Add("oma pääoma on negatiivinen" & If(peli.OmaPaaomaNegKk > 0, $" ({peli.OmaPaaomaNegKk} kk)", ""))
        If peli.KaupparekisteriIlmoitettu Then syyt.Add("oman pääoman menetyksestä on tehty kaupparekisteri-ilmoitus")
        ' n is the count of played months, so n − 1 is the latest entry.
        Dim n = PelatutKuukaudet(peli.KuukausiHistoria)
        If n > 0 AndAlso peli.KuukausiHistoria(n - 1).HalytysTaso >= 2 Then syyt.Add("kassa on kriisitasolla")
        If syyt.Count = 0 Then Return ("", "")
        ' The short warning names only the first reason, while the comment lists them all.
        Dim harkinta = $"⚠ Lupaharkinta: {syyt(0)} — todellisuudessa lupa voitaisiin evätä."
        Dim kommentti = "⚠ LUPAHARKINTA: " & String.Join(", ", syyt) & ". " &
            "Todellisuudessa Lupa- ja valvontavirasto arvioi, pystyykö hakija suoriutumaan " &
            "taloudellisista velvoitteistaan, ja voi pyytää lausunnon verottajalta. " &
            "Tässä tilanteessa hakemus todennäköisesti hylättäisiin tai käsittely viivästyisi. " &
            "Simulaatio myöntää luvan, mutta lupa kannattaa hakea ennen avaamista, kun talous on kunnossa."
        Return (harkinta, kommentti)
    End Function

    ' Hankittiinko anniskeluoikeus kuukautena, jolloin talous oli kriisissä
    Public Function AnniskeluHankittuKriisissa(peli As PeliTila) As (Kriisissa As Boolean, Kierros As Integer)
        ' Finds the investment of kind 5 with no month limit; a negative index means none exists.
        Dim i = InvestoinninIndeksi(peli, 5, Integer.MaxValue)
        If i < 0 OrElse peli.KuukausiHistoria Is Nothing Then Return (False, 0)
        Dim k = peli.Investoinnit(i).Kierros
        ' The history entry at index k − 2 is read, e.g. round 5 reads entry 3.
        Dim ki = k - 2
        ' Rounds below 2 or beyond the recorded history cannot be judged, so only the round is
        ' returned.
        If k < 2 OrElse ki >= peli.KuukausiHistoria.Length Then Return (False, k)
        Dim kk = peli.KuukausiHistoria(ki)
        ' Vuosi > 0 skips unfilled history entries; a crisis means negative equity or alarm level
        ' 2 or higher.
        Return (kk.Vuosi > 0 AndAlso (kk.OmaPaaomaKk < 0 OrElse kk.HalytysTaso >= 2), k)
    End Function

    ' -----------------------------------------------------------------------
    ' Anniskeluluvat
    ' -----------------------------------------------------------------------
    Public Function OnLuvanvaraisia(rakenne As MyyntiRakenne) As Boolean
        Return rakenne.AlkoholiOsuus > 0 OrElse rakenne.OlutSiideriOsuus > 0 OrElse rakenne.ViiniOsuus > 0
    End Function

    Public Function LuvanvarainenOsuus(rakenne As MyyntiRakenne) As Double
        Return rakenne.AlkoholiOsuus + rakenne.OlutSiideriOsuus + rakenne.ViiniOsuus
    End Function

    Public Function LuvanvaraisetNimet(rakenne As MyyntiRakenne) As String
        Dim nimet As New List(Of String)
        If rakenne.AlkoholiOsuus > 0 Then nimet.Add("Alkoholi")
        If rakenne.OlutSiideriOsuus > 0 Then nimet.Add("Olut ja siideri")
        If rakenne.ViiniOsuus > 0 Then nimet.Add("Viini")
        Return String.Join(", ", nimet)
    End Function

    Public Function LupavaatimusTeksti(rakenne As MyyntiRakenne) As String
        Dim nimet = LuvanvaraisetNimet(rakenne)
        If nimet = "" Then Return ""
        ' A comma appears only when two or more names were joined, which selects the plural verb.
        Dim onMonikko = nimet.Contains(",")
        Return $"{nimet} (yli 2,8 %) {If(onMonikko, "vaativat", "vaatii")} anniskeluoikeudet."
    End Function

    Public Function RakenneIlmanAnniskelua(rakenne As MyyntiRakenne) As MyyntiRakenne
        Dim uusi = rakenne
        uusi.AlkoholiOsuus = 0
        uusi.OlutSiideriOsuus = 0
        uusi.ViiniOsuus = 0
        Return uusi
    End Function

    Public Function AnniskeluTuoteKerroin(rakenne As MyyntiRakenne) As Double
        Dim kerroin As Double = 0
        ' The weights sum to 1.0 when all three alcoholic groups are sold.
        If rakenne.OlutSiideriOsuus > 0 Then kerroin += 0.5
        If rakenne.ViiniOsuus > 0 Then kerroin += 0.3
        If rakenne.AlkoholiOsuus > 0 Then kerroin += 0.2
        Return kerroin
    End Function

    ' -----------------------------------------------------------------------
    ' Anniskeluvalvonnan maksut (vuosimaksu)
    ' -----------------------------------------------------------------------
    ' Vuosimaksu määräytyy edellisen vuoden myynnin puhtaan alkoholin litramäärän mukaan.
    Public Function LaskeAnniskelunValvontamaksu(litratEdellinenVuosi As Double) As Double
        ' Limits must be ascending, since the first limit above the litres picks the fee, e.g.
        ' litres under the first limit get the first fee.
        For i = 0 To ANNISKELU_VALVONTA_RAJAT_L.Length - 1
            If litratEdellinenVuosi < ANNISKELU_VALVONTA_RAJAT_L(i) Then
                Return ANNISKELU_VALVONTA_MAKSUT(i)
            End If
        Next
        ' Litres at or above every limit fall to the last fee.
        Return ANNISKELU_VALVONTA_MAKSUT(ANNISKELU_VALVONTA_MAKSUT.Length - 1)
    End Function


    Public Function AnniskeluValvontamaksuKierroksella(peli As PeliTila, vuosi As Integer, kuukausi As Integer) As Double
        ' The fee is charged only in month 4 from year 2 onward.
        If kuukausi <> 4 OrElse vuosi < 2 Then Return 0
        ' Converts the year to the number of months played before it, used as the bound for the
        ' investment search.
        Dim aloitusKuukausi = (vuosi - 1) * 12
        Dim i = InvestoinninIndeksi(peli, 5, aloitusKuukausi)
        ' Covers a licence held without any kind 5 investment record.
        Dim jatkuva = peli.AnniskeluOikeus AndAlso InvestoinninIndeksi(peli, 5, Integer.MaxValue) < 0
        If i < 0 AndAlso Not jatkuva Then Return 0
        ' The fee depends on the previous year's pure alcohol litres.
        Return LaskeAnniskelunValvontamaksu(AlkoholiLitratVuonna(peli, vuosi - 1))
    End Function

End Module
