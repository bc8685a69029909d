' Computes a restaurant simulation's monthly figures as stateless module functions: alcohol volume
' from monthly history, itemised fixed costs with loan repayment, waste, payables turnover, equity
' and cash warning levels, serving revenue, event effects, self-monitoring and hygiene, staff
' satisfaction, and reputation. OmavalvontaTaso converts a budget-to-revenue ratio into a level
' 0–2, and the hygiene functions build on that level. HygieniaEnnuste feeds MaineMuutosEnnuste,
' which in turn drives both MaineNuoli and MaineSelitys. ArvoSomeTapahtuma draws event name
' strings that LaskeTapahtumanVaikutus turns into (reputation, cash, staff satisfaction) deltas.
' The functions read PeliTila fields but never assign to them, so every change reaches the game
' only through returned values.
Partial Public Module CalcEngine
    ' ========================================
    ' === VAKIOT ===
    ' ========================================


    ' ========================================
    ' === KULUT JA TALOUS ===
    ' ========================================

    ''' <summary>
    ''' Vuoden aikana myyty puhdas alkoholi litroina kuukausihistoriasta.
    ''' </summary>
    Public Function AlkoholiLitratVuonna(peli As PeliTila, vuosi As Integer) As Double
        If peli.KuukausiHistoria Is Nothing OrElse vuosi < 1 Then
            Return 0
        End If
        Dim summa As Double = 0
        ' History is indexed as twelve consecutive months per year, so year 2 scans indices
        ' 12..23. The upper bound is capped at the array length, so a short history yields only
        ' the months present, or none.
        For i As Integer = (vuosi - 1) * 12 To Math.Min(peli.KuukausiHistoria.Length, vuosi * 12) - 1
            Dim kk As KuukausiTila = peli.KuukausiHistoria(i)
            ' Entries whose own year differs from the requested one are skipped, which guards
            ' against a history that does not line up with the indexing.
            If kk.Vuosi = vuosi Then
                ' Stored litres are used whenever the month recorded litres or alcohol VAT.
                ' Otherwise litres are recomputed from sales minus transport sales, but only if
                ' the month had sales and no lost serving sales. Months matching neither case add
                ' nothing.
                If kk.PuhdasAlkoholiLitrat > 0 OrElse kk.AlkoholiLVEur > 0 Then
                    summa += kk.PuhdasAlkoholiLitrat
                ElseIf kk.MyyntiEur > 0 AndAlso kk.AnniskeluMenetettyMyyntiEur = 0 Then
                    Dim myynti As Dictionary(Of String, Double) = LaskeMyyntiJaLiikevaihto(1, kk.MyyntiEur - kk.KuljetusMyyntiEur, peli.Myyntirakenne, 1.0)
                    summa += myynti("PuhdasAlkoholiLitrat")
                End If
            End If
        Next
        Return summa
    End Function

    ''' <summary>
    ''' Kuukauden kiinteät kulut eriteltynä.
    ''' </summary>
    Public Function LaskeKiinteätKulut(perustiedot As RavintolaPerustiedot, Optional lainaSaldo As Double = -1) As Dictionary(Of String, Double)
        Dim kulut As New Dictionary(Of String, Double)()
        Dim palkat As Double = perustiedot.PalkkaYhteensa * SIVUKULU_KERROIN
        Dim tuntityo As Double = perustiedot.TuntityontekijatKk * SIVUKULU_KERROIN
        ' A negative lainaSaldo (the default -1) means no current balance was given, so the full
        ' original loan amount is used instead.
        Dim saldo As Double = If(lainaSaldo < 0, perustiedot.LainanMaara, lainaSaldo)
        Dim lyhennys As Double = 0
        If perustiedot.LainanTakaisinmaksuKk > 0 AndAlso saldo > 0 Then
            ' Repayment is the original loan divided evenly over the repayment months, capped at
            ' the remaining balance. For example, 60000 over 60 months gives 1000, but a balance
            ' of 500 gives 500.
            lyhennys = Math.Min(saldo, perustiedot.LainanMaara / perustiedot.LainanTakaisinmaksuKk)
        End If
        ' Rates above 1 are read as percentages and others as fractions, so both 5 and 0.05 mean 5
        ' %. A balance of 60000 at 5 % then gives 60000 × 0.05 / 12 = 250 in monthly interest.
        Dim korkoKanta As Double = If(perustiedot.LainanKorko > 1, perustiedot.LainanKorko / 100, perustiedot.LainanKorko)
        Dim korko As Double = saldo * korkoKanta / 12
        kulut("Vuokra") = perustiedot.Vuokra
        kulut("Palkat") = palkat + tuntityo
        kulut("YEL") = perustiedot.YEL
        kulut("Laina") = lyhennys + korko
        kulut("Energia") = perustiedot.EnergiaJaMuut
        kulut("Omavalvonta") = perustiedot.OmavalvontaBudjetti
        ' The total sums only the six primary keys. The keys set after it repeat or split these
        ' amounts, and adding them would double-count.
        kulut("Yhteensa") = kulut("Vuokra") + kulut("Palkat") + kulut("YEL") + kulut("Laina") + kulut("Energia") + kulut("Omavalvonta")
        ' PalkatYhteensa holds salaried wages with social costs only. The Palkat key above also
        ' includes hourly workers.
        kulut("PalkatYhteensa") = palkat
        kulut("Tuntityontekijat") = tuntityo
        kulut("LainaYhteensa") = lyhennys + korko
        kulut("EnergiaMuut") = perustiedot.EnergiaJaMuut
        kulut("Lyhennys") = lyhennys
        kulut("Korko") = korko
        Return kulut
    End Function

    ''' <summary>
    ''' Hävikkiprosentti asiakasmäärän suhteellisen muutoksen ja kassakriisin mukaan.
    ''' </summary>
    Public Function LaskeHavikki(asiakasMaaraKk As Integer, edellinenAsiakasMaara As Integer, kassaKriisi As Boolean) As Double
        Dim havikki As Double = 0.04
        ' Growth and decline in customers count equally, because the absolute difference is used.
        Dim ero As Integer = Math.Abs(asiakasMaaraKk - edellinenAsiakasMaara)
        Dim suhde As Double = 0
        ' With no previous customers the ratio stays 0, so only the base rate and the cash-crisis
        ' term apply.
        If edellinenAsiakasMaara > 0 Then
            suhde = ero / edellinenAsiakasMaara
        End If
        ' The brackets are checked from the largest down. For example, 100 → 130 customers gives a
        ' ratio of 0.3, which adds 0.04 for a rate of 0.08. A cash crisis makes it 0.10, before
        ' the HAVIKKI_MAKSIMI cap.
        If suhde > 0.4 Then
            havikki += 0.06
        ElseIf suhde > 0.25 Then
            havikki += 0.04
        ElseIf suhde > 0.15 Then
            havikki += 0.02
        ElseIf suhde > 0.08 Then
            havikki += 0.01
        End If
        If kassaKriisi Then
            havikki += 0.02
        End If
        Return Math.Min(HAVIKKI_MAKSIMI, havikki)
    End Function

    ''' <summary>
    ''' Ostovelkojen kierto päivinä (ostovelat / keskimääräinen päivämyynti).
    ''' </summary>
    Public Function LaskeOstovelkienKierto(ostovelat As Double, myyntiEur As Double) As Double
        If myyntiEur <= 0 Then
            Return 0
        End If
        ' A month is treated as 30 days. For example, payables of 3000 against sales of 9000 give
        ' 300 per day and a turnover of 10.0 days.
        Dim paivaMyynti As Double = myyntiEur / 30
        Return Math.Round(ostovelat / paivaMyynti, 1)
    End Function

    ''' <summary>
    ''' Returns 0 while equity is non-negative. Negative equity returns 1 for under 6 months, 2 for
    ''' 6–11 months and 3 from 12 months on.
    ''' </summary>
    Public Function TarkistaOmaPaaoma(omaPaaoma As Double, negKk As Integer) As Integer
        If omaPaaoma >= 0 Then
            Return 0
        ElseIf negKk >= 12 Then
            Return 3
        ElseIf negKk >= 6 Then
            Return 2
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Equity simply accumulates each month's result, and a loss lowers it.
    ''' </summary>
    Public Function PaivitaOmaPaaoma(nykyinenOmaPaaoma As Double, kuukausiTulos As Double) As Double
        Return nykyinenOmaPaaoma + kuukausiTulos
    End Function

    Public Function LaskeAnniskeluTuotto(anniskeluOikeus As Boolean, markkinointiTaso As Integer, liikevaihto As Double, Optional tuoteKerroin As Double = 1) As Double
        If Not anniskeluOikeus Then
            Return 0
        End If
        Dim osuus As Double
        ' Marketing levels outside 0..3, including negative ones, fall back to the same share as
        ' level 0.
        Select Case markkinointiTaso
            Case 0
                osuus = ANNISKELU_TUOTTO_HEIKKO
            Case 1
                osuus = 0.04
            Case 2
                osuus = 0.05
            Case 3
                osuus = 0.08
            Case Else
                osuus = ANNISKELU_TUOTTO_HEIKKO
        End Select
        ' The product multiplier is clamped to 0..1, so it can only reduce revenue. For example,
        ' revenue of 20000 at level 2 gives 20000 × 0.05 = 1000.
        Return liikevaihto * osuus * Math.Max(0, Math.Min(1, tuoteKerroin))
    End Function

    ' ========================================
    ' === TAPAHTUMAT ===
    ' ========================================

    ''' <summary>
    ''' Tapahtuman ja reaktion vaikutus: (maine, kassa, henkilöstön viihtyisyys).
    ''' </summary>
    Public Function LaskeTapahtumanVaikutus(tapahtuma As String, reaktio As String) As (Double, Double, Double)
        ' Only the exact string "nopea_hyva" counts as a fast reaction. Events that branch three
        ' ways also distinguish "hidas_hyva", and any other reaction gets the last case.
        Dim nopea As Boolean = reaktio = "nopea_hyva"
        Select Case tapahtuma
            Case "positiivinen_iso"
                Return (If(nopea, 10.0, 6.0), 0.0, 0.0)
            Case "positiivinen_pieni"
                Return (If(nopea, 4.0, 2.0), 0.0, 0.0)
            Case "tilaussopimus"
                ' A slow reaction to an order contract earns more cash but no reputation, while a
                ' fast one trades 600 of cash for 1 reputation point.
                Select Case reaktio
                    Case "nopea_hyva"
                        Return (1.0, 2000.0, 0.0)
                    Case "hidas_hyva"
                        Return (0.0, 2600.0, 0.0)
                    Case Else
                        Return (0.0, 0.0, 0.0)
                End Select
            Case "laiterikko"
                Return If(nopea, (0.0, -2500.0, 0.0), (-2.0, -4000.0, 0.0))
            Case "avainhenkilö_sairas"
                Return If(nopea, (0.0, -1500.0, 0.0), (-3.0, -500.0, -2.0))
            Case "terveystarkastus"
                Select Case reaktio
                    Case "nopea_hyva"
                        Return (-5.0, -1500.0, 5.0)
                    Case "hidas_hyva"
                        Return (-10.0, -1500.0, 3.0)
                    Case Else
                        Return (-20.0, 0.0, -10.0)
                End Select
            Case "raaka_aine_nousu"
                Return (0.0, -1500.0, 0.0)
            Case "kilpailija_avasi"
                Return If(nopea, (0.0, -1500.0, 0.0), (-3.0, -2500.0, 0.0))
            Case "negatiivinen_some"
                Select Case reaktio
                    Case "nopea_hyva"
                        Return (-2.0, 0.0, 0.0)
                    Case "hidas_hyva"
                        Return (-6.0, 0.0, 0.0)
                    Case Else
                        Return (-10.0, 0.0, 0.0)
                End Select
            ' Unknown event names have no effect on any of the three values.
            Case Else
                Return (0.0, 0.0, 0.0)
        End Select
    End Function

    ' ========================================
    ' === OMAVALVONTA JA HYGIENIA ===
    ' ========================================

    ''' <summary>
    ''' Omavalvonnan taso: 0 = heikko, 1 = kohtalainen, 2 = hyvä.
    ''' </summary>
    Public Function OmavalvontaTaso(omavalvontaBudjetti As Double, liikevaihtoNetto As Double) As Integer
        ' Without positive revenue the ratio is undefined, so any positive budget counts as level
        ' 2 and zero or less counts as level 0.
        If liikevaihtoNetto <= 0 Then
            Return If(omavalvontaBudjetti > 0, 2, 0)
        End If
        Dim osuus As Double = omavalvontaBudjetti / liikevaihtoNetto
        ' For example, a budget of 600 against net revenue of 20000 gives 0.03, which is level 2.
        If osuus >= 0.03 Then
            Return 2
        ElseIf osuus >= OMAVALVONTA_KOHTALAINEN_OSUUS Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Maps level 0/1/2 to 1/2/3, so even weak self-monitoring returns a positive value.
    ''' </summary>
    Public Function HygieniaKierrosVaikutus(omavalvontaBudjetti As Double, liikevaihtoNetto As Double) As Double
        Select Case OmavalvontaTaso(omavalvontaBudjetti, liikevaihtoNetto)
            Case 1
                Return 2
            Case 2
                Return 3
            Case Else
                Return 1
        End Select
    End Function

    ''' <summary>
    ''' Ehdotettu omavalvontabudjetti: 3 % liikevaihdosta pyöristettynä ylös satoihin.
    ''' </summary>
    Public Function OmavalvontaEhdotus(liikevaihtoNettoKk As Double) As Double
        If liikevaihtoNettoKk <= 0 Then
            Return 0
        End If
        ' 3 % is rounded up to whole hundreds. For example, 21000 gives 630, then 6.3, then 7, so
        ' 700. Because this never falls below 3 %, following the suggestion reaches level 2 in
        ' OmavalvontaTaso.
        Return Math.Ceiling(liikevaihtoNettoKk * 0.03 / 100) * 100
    End Function

    Public Function PaivitaHygieniaIndeksi(nykyinen As Double, omavalvontaBudjetti As Double, liikevaihtoNetto As Double, henkilostoViihtyisyys As Double) As Double
        Dim muutos As Double
        Select Case OmavalvontaTaso(omavalvontaBudjetti, liikevaihtoNetto)
            Case 1
                muutos = -0.5
            Case 2
                muutos = 0
            Case Else
                muutos = -3
        End Select
        ' Low staff satisfaction worsens hygiene on top of the level penalty. For example, level 0
        ' with satisfaction 35 moves 70 to 65.
        If henkilostoViihtyisyys < 40 Then
            muutos -= 2
        End If
        Return Math.Max(0, Math.Min(100, nykyinen + muutos))
    End Function

    ' ========================================
    ' === HENKILÖSTÖ ===
    ' ========================================

    Public Function PaivitaHenkilostoViihtyisyys(nykyinen As Double, palvelutaso As Double, palkkojenOsuusKuluista As Double, tappiollinen As Boolean, Optional mitoitusSuhde As Double = 1, Optional palkkataso As Double = Double.NaN) As Double
        Dim muutos As Double = 0
        ' Understaffing is judged by the staffing ratio: below 0.6 costs 3 points and 0.6–0.8
        ' costs 1.5.
        If mitoitusSuhde < 0.6 Then
            muutos -= 3
        ElseIf mitoitusSuhde < 0.8 Then
            muutos -= 1.5
        End If
        If palvelutaso >= 85 Then
            muutos += 1
        ElseIf palvelutaso < 60 Then
            muutos -= 2
        End If
        If tappiollinen Then
            muutos -= 1.5
        End If
        ' NaN marks a missing wage level. In that case only a wage share of costs of at least 35 %
        ' helps, by +0.5. Otherwise level 5 is neutral and each step adds or removes 0.1. For
        ' example, ratio 0.7, service 90 and wage level 8 give −1.5 + 1 + 0.3 = −0.2.
        If Double.IsNaN(palkkataso) Then
            If palkkojenOsuusKuluista >= 0.35 Then
                muutos += 0.5
            End If
        Else
            muutos += (palkkataso - 5) * 0.1
        End If
        Return Math.Max(0, Math.Min(100, nykyinen + muutos))
    End Function

    ' ========================================
    ' === MAINE ===
    ' ========================================

    Public Function MaineTavoiteErittely(palvelutaso As Double, hygienia As Double, viihtyvyys As Double, hintaSuhde As Double) As MaineErittely
        Dim erittely As New MaineErittely()
        erittely.Palvelu = 0.5 * palvelutaso
        erittely.Hygienia = 0.25 * hygienia
        ' Satisfaction exactly at VIIHTYVYYS_HAITTA_RAJA contributes nothing. Each point above it
        ' adds 0.1 and each point below it subtracts 0.1.
        erittely.Viihtyvyys = (viihtyvyys - VIIHTYVYYS_HAITTA_RAJA) * 0.1
        ' Pricing is asymmetric. Each unit above 1 costs 40 points, while cheaper pricing earns 10
        ' per unit, capped at +5. For example, 1.2 gives −8.
        erittely.Hinta = If(hintaSuhde > 1, -(hintaSuhde - 1) * 40, Math.Min(5, (1 - hintaSuhde) * 10))
        ' The target is 15 plus all parts, clamped to 0..100. For example, service 80 (+40),
        ' hygiene 80 (+20), neutral satisfaction (0) and price 1.2 (−8) give 67.
        erittely.Tavoite = Math.Max(0, Math.Min(100, 15 + erittely.Palvelu + erittely.Hygienia + erittely.Viihtyvyys + erittely.Hinta))
        Return erittely
    End Function

    Public Function MaineTavoite(palvelutaso As Double, hygienia As Double, viihtyvyys As Double, hintaSuhde As Double) As Double
        Return MaineTavoiteErittely(palvelutaso, hygienia, viihtyvyys, hintaSuhde).Tavoite
    End Function

    Public Function HintaSuhde(peli As PeliTila, hintaKerroin As Double) As Double
        ' The denominator is floored at 1, so a zero or tiny accepted average purchase cannot
        ' divide by zero or blow up the ratio.
        Return PelinKeskiostos(peli) * hintaKerroin / Math.Max(1.0, HyvaksyttyKeskiostos(peli.Perustiedot, peli.Sijainti))
    End Function

    Public Function MaineMuutosEnnuste(peli As PeliTila, hintaKerroin As Double) As Double
        Dim hygienia As Double = HygieniaEnnuste(peli)
        ' Reputation closes 10 % of the gap to its target each month, the same rule PaivitaMaine
        ' applies, but without event effects. It is measured against hygiene as forecast after
        ' this month's update.
        Dim muutos As Double = (MaineTavoite(peli.Palvelutaso, hygienia, peli.HenkilostoViihtyisyys, HintaSuhde(peli, hintaKerroin)) - peli.MaineIndeksi) * 0.1
        If hygienia < 50 Then
            muutos -= 3
        End If
        Return muutos
    End Function

    Public Function HygieniaEnnuste(peli As PeliTila) As Double
        ' Before an active year and month exist, no revenue can be estimated, so the current index
        ' is returned unchanged.
        If peli.AktiivinenVuosi < 1 OrElse peli.AktiivinenKuukausi < 1 Then
            Return peli.HygieniaIndeksi
        End If
        Dim liikevaihtoNetto As Double = ArvioiLiikevaihtoNetto(peli, peli.AktiivinenVuosi, peli.AktiivinenKuukausi)
        Return PaivitaHygieniaIndeksi(peli.HygieniaIndeksi, peli.Perustiedot.OmavalvontaBudjetti, liikevaihtoNetto, peli.HenkilostoViihtyisyys)
    End Function

    Public Function MaineNuoli(peli As PeliTila, hintaKerroin As Double) As String
        Dim muutos As Double = MaineMuutosEnnuste(peli, hintaKerroin)
        ' Changes within ±0.1 count as steady, and the same band is used for the wording in
        ' MaineSelitys.
        If muutos > 0.1 Then
            Return "↗"
        ElseIf muutos < -0.1 Then
            Return "↘"
        Else
            Return "→"
        End If
    End Function

    ''' <summary>
    ''' Selitysteksti maineen kehityksestä ja tavoitetason osista.
    ''' </summary>
    Public Function MaineSelitys(peli As PeliTila, hintaKerroin As Double) As String
        Dim hygienia As Double = HygieniaEnnuste(peli)
        Dim suhde As Double = HintaSuhde(peli, hintaKerroin)
        Dim erittely As MaineErittely = MaineTavoiteErittely(peli.Palvelutaso, hygienia, peli.HenkilostoViihtyisyys, suhde)
        Dim muutos As Double = MaineMuutosEnnuste(peli, hintaKerroin)
        ' The lambda formats a signed integer using the Unicode minus sign, so it matches the sign
        ' used for the monthly change text.
        Dim etumerkillinen = Function(x As Double) If(x >= 0, "+", "−") & Math.Abs(x).ToString("0")
        Dim muutosTeksti As String = Math.Abs(muutos).ToString("0.0")
        Dim etumerkki As String = If(muutos >= 0, "+", "−")
        Dim rivit As New List(Of String)()
        ' The weak-hygiene message takes priority over the rise and fall messages, because its −3
        ' penalty is part of the forecast change.
        If hygienia < 50 Then
            rivit.Add(String.Format("Maine {0:0}: ilman tapahtumia noin {1}{2} / kk. Hygienia on heikko (alle {3:0}), ", peli.MaineIndeksi, etumerkki, muutosTeksti, 50.0) & String.Format("mikä vie {0:0} pistettä kuukaudessa.", 3.0))
            rivit.Add(String.Format("Ilman sitä maine hakeutuisi tasolle {0:0}. Nosta omavalvontaa ja tee hygieniakierros.", erittely.Tavoite))
        ElseIf muutos > 0.1 Then
            rivit.Add(String.Format("Maine {0:0} nousee ilman tapahtumia noin {1} / kk kohti tasoa {2:0} (10 % erosta kuukaudessa).", peli.MaineIndeksi, muutosTeksti, erittely.Tavoite))
        ElseIf muutos < -0.1 Then
            rivit.Add(String.Format("Maine {0:0} laskee ilman tapahtumia noin {1} / kk kohti tasoa {2:0} (10 % erosta kuukaudessa).", peli.MaineIndeksi, muutosTeksti, erittely.Tavoite))
        Else
            rivit.Add(String.Format("Maine {0:0} pysyy tasollaan {1:0}.", peli.MaineIndeksi, erittely.Tavoite))
        End If
        rivit.Add("Satunnaiset tapahtumat (arvostelut, tarkastukset) siirtävät mainetta hetkeksi, mutta se palaa kohti tasoa.")
        rivit.Add(String.Format("Taso = {0:0} + palvelutaso {1} + hygienia {2} + henkilöstö {3} + hinta {4}", 15.0, etumerkillinen(erittely.Palvelu), etumerkillinen(erittely.Hygienia), etumerkillinen(erittely.Viihtyvyys), etumerkillinen(erittely.Hinta)))
        If peli.Palvelutaso < 95 Then
            ' This picks the next full ten above the current service level, capped at 100. For
            ' example, 73 gives 80 and 94 gives 100. Levels of 95 and above skip the hint.
            Dim seuraavaTaso As Double = Math.Min(100, Math.Floor(peli.Palvelutaso / 10 + 1) * 10)
            Dim uusiTavoite As Double = MaineTavoite(seuraavaTaso, hygienia, peli.HenkilostoViihtyisyys, suhde)
            rivit.Add(String.Format("Eniten tasoa nostaa palvelutaso (nyt {0:0}; {1:0} → taso {2:0}): vuorolista ja tuntityö.", peli.Palvelutaso, seuraavaTaso, uusiTavoite))
            rivit.Add("Lisäksi tasoon vaikuttavat omavalvonta, henkilöstön viihtyvyys ja sijaintiin sopiva hinta.")
        Else
            rivit.Add("Palvelutaso on huipussaan; tasoa pitävät yllä omavalvonta, henkilöstön viihtyvyys ja sijaintiin sopiva hinta.")
        End If
        Return String.Join(Environment.NewLine, rivit)
    End Function

    ''' <summary>
    ''' Arpoo kuukauden satunnaistapahtuman (tai "ei_tapahtumaa").
    ''' </summary>
    Public Function ArvoSomeTapahtuma(peli As PeliTila, rnd As Random) As String
        Dim kuukausi As Integer = peli.AktiivinenKuukausi
        Dim vuosi As Integer = peli.AktiivinenVuosi
        ' The base chance is 0.3 in June and July and 0.22 otherwise, before the additions below.
        ' For example, year 1, July and service 50 give 0.3 + 0.08 + 0.12 = 0.5.
        Dim todennakoisyys As Double = If(kuukausi = 6 OrElse kuukausi = 7, 0.3, 0.22)
        If vuosi = 1 Then
            todennakoisyys += 0.08
        End If
        If peli.Palvelutaso < 60 Then
            todennakoisyys += 0.12
        End If
        If peli.MaineIndeksi > 80 Then
            todennakoisyys += 0.05
        End If
        If peli.MaineIndeksi < 30 OrElse peli.HygieniaIndeksi < 50 Then
            todennakoisyys += 0.08
        End If
        If rnd.NextDouble() > todennakoisyys Then
            Return "ei_tapahtumaa"
        End If
        ' The positive share grows linearly from 0.05 at reputation 0 to 0.40 at 100, using
        ' reputation clamped to that range. Reputation 60 gives 0.26, and weak hygiene halves it
        ' to 0.13.
        Dim positiivisenTn As Double = 0.05 + Math.Max(0, Math.Min(100, peli.MaineIndeksi)) / 100 * 0.35
        If peli.HygieniaIndeksi < 50 Then
            positiivisenTn *= 0.5
        End If
        If rnd.NextDouble() < positiivisenTn Then
            ' Listing the small positive event twice weights the draw. At reputation 60 the list
            ' holds four entries, so the small event has a 50 % chance.
            Dim positiiviset As New List(Of String) From {"positiivinen_pieni", "positiivinen_pieni"}
            If peli.MaineIndeksi >= 40 Then
                positiiviset.Add("positiivinen_iso")
            End If
            If peli.MaineIndeksi >= 50 Then
                positiiviset.Add("tilaussopimus")
            End If
            Return positiiviset(rnd.Next(positiiviset.Count))
        Else
            Dim negatiiviset As New List(Of String) From {"laiterikko", "avainhenkilö_sairas", "terveystarkastus", "raaka_aine_nousu", "kilpailija_avasi", "negatiivinen_some"}
            If peli.HygieniaIndeksi < 50 Then
                ' Duplicate names raise the odds. With weak hygiene, an inspection is 3 of 8
                ' entries instead of 1 of 6.
                negatiiviset.AddRange(New String() {"terveystarkastus", "terveystarkastus"})
            End If
            If peli.MaineIndeksi < 40 Then
                negatiiviset.AddRange(New String() {"negatiivinen_some", "negatiivinen_some"})
            End If
            Dim valittu As String = negatiiviset(rnd.Next(negatiiviset.Count))
            ' The month argument is a running month count, so year 2, month 3 gives 15. When
            ' OnInvestointi holds for it, a drawn equipment failure is cancelled half the time.
            If valittu = "laiterikko" AndAlso OnInvestointi(peli, 1, (vuosi - 1) * 12 + kuukausi) AndAlso rnd.NextDouble() < 0.5 Then
                Return "ei_tapahtumaa"
            End If
            Return valittu
        End If
    End Function

    Public Function PaivitaMaine(nykyinen As Double, palvelutaso As Double, hygieniaIndeksi As Double, someTapahtuma As String, someReaktio As String, Optional viihtyvyys As Double = 70, Optional hintaSuhde As Double = 1) As Double
        ' Default satisfaction of 70 and a price ratio of 1 apply when the caller does not give
        ' them.
        Dim muutos As Double = (MaineTavoite(palvelutaso, hygieniaIndeksi, viihtyvyys, hintaSuhde) - nykyinen) * 0.1
        If hygieniaIndeksi < 50 Then
            muutos -= 3
        End If
        ' Only these three event names change reputation here. Any other string, including
        ' "ei_tapahtumaa", adds nothing, and a reaction counts as fast only when it is exactly
        ' "nopea".
        Select Case someTapahtuma
            Case "positiivinen_arvostelu"
                muutos += 5
            Case "negatiivinen_arvostelu"
                muutos += If(someReaktio = "nopea", -1.0, -4.0)
            Case "some_kriisi"
                muutos += If(someReaktio = "nopea", -3.0, -8.0)
        End Select
        Return Math.Max(0, Math.Min(100, nykyinen + muutos))
    End Function

    Public Function LaskeHygieniaTulos(hygieniaIndeksi As Double) As String
        ' The thresholds 85/70/50 give four grades. The "heikko" band matches the under-50 hygiene
        ' penalties used in the reputation functions.
        If hygieniaIndeksi >= 85 Then
            Return "priima"
        ElseIf hygieniaIndeksi >= 70 Then
            Return "kunnossa"
        ElseIf hygieniaIndeksi >= 50 Then
            Return "puutteita"
        Else
            Return "heikko"
        End If
    End Function

    ''' <summary>
    ''' Kassan varoitustaso: 3 = negatiivinen, 2 = alle kuukauden kulut, 1 = alle kahden kuukauden kulut, 0 = kunnossa.
    ''' </summary>
    Public Function TarkistaKassa(kassaLopussa As Double, kiinteätKulut As Double) As Integer
        ' The thresholds are multiples of monthly fixed costs. For example, with costs of 10000,
        ' cash of 15000 gives level 1 and 9000 gives level 2.
        If kassaLopussa < 0 Then
            Return 3
        ElseIf kassaLopussa < kiinteätKulut * 1 Then
            Return 2
        ElseIf kassaLopussa < kiinteätKulut * 2 Then
            Return 1
        Else
            Return 0
        End If
    End Function

End Module
