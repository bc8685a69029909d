' Computes the financial figures and Finnish-language verdicts for a restaurant simulation: cash
' buffer recommendations, a fresh planning game state, played and loss month counts over a monthly
' history, cost structures from history or forecast, a traffic-light profitability assessment and
' a bankruptcy analysis. History slots whose Vuosi is 0 count as unplayed, and every counter here
' skips them. The history is created with 60 slots, and other helpers assume that size:
' ViimeisinPelattuKierros scans at most 60 slots, TaydetVuodet stops at five years, and
' LomienLisakulu steps through holiday days 60 at a time. ArvioiKannattavuus, KuluRivinTila and
' KulurakenneTeksti all use YliViitteen's whole-percent rounding, so a row flagged in one is
' flagged in the others. LaskeKonkurssiAnalyysi combines the loss counters, ToimintakieltoSelitys
' and the fixed-cost total to name one main cause of failure.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Text

Partial Public Module CalcEngine


    ''' <summary>
    ''' Finds a starting cash amount by running the 24-month forecast twice. Each round adds the
    ''' forecast's largest Vaje to the cash tried, with a floor of zero, and the result is rounded
    ''' up to the next 100. Example: with 50000 cash and a largest Vaje of 12345, the second round
    ''' runs with 62345; if its largest Vaje is 0, the result is 62400. The second round checks the
    ''' raised amount, because extra cash can change the forecast.
    ''' </summary>
    Public Function LaskeEnnustePuskuriSuositus(peli As PeliTila, Optional hintaKerroin As Double = 1.0, Optional markkinointiKulu As Double = 250.0) As Double
        Dim kassa As Double = peli.KassaYhteensa
        For kierros As Integer = 1 To 2
            ' Only the copy's KassaYhteensa is changed, so the caller's peli keeps its own cash.
            Dim koe As PeliTila = peli
            koe.KassaYhteensa = kassa
            Dim ennuste As List(Of EnnusteKuukausi) = LaskeKassaEnnuste(koe, 1, 1, 24, hintaKerroin, markkinointiKulu, Nothing)
            Dim suurinVaje As Double = ennuste.Max(Function(x) x.Vaje)
            kassa = Math.Max(0, kassa + suurinVaje)
        Next
        Return Math.Ceiling(kassa / 100) * 100
    End Function

    ''' <summary>
    ''' Builds the opening state for a new game from the setup choices. If no sales mix or average
    ''' purchase is given, the concept defaults are used. Starting cash is equity plus loan, and the
    ''' indices start at fixed values.
    ''' </summary>
    Public Function LuoSuunnittelupeli(perustiedot As RavintolaPerustiedot, sijainti As SijaintiProfiili, Optional rakenne As MyyntiRakenne? = Nothing, Optional keskiostos As Double = 0, Optional kuljetus As KuljetusSopimus? = Nothing, Optional vuorolista As VuorolistaTiedot? = Nothing, Optional oletaAnniskelu As Boolean = False) As PeliTila
        Dim peli As PeliTila = Nothing
        peli.Perustiedot = perustiedot
        peli.Sijainti = sijainti
        peli.Myyntirakenne = If(rakenne.HasValue, rakenne.Value, Konsepti(perustiedot).Rakenne)
        peli.Keskiostos = If(keskiostos > 0, keskiostos, OletusKeskiostos(perustiedot))
        peli.KassaYhteensa = perustiedot.AlkupaaomaMaara + perustiedot.LainanMaara
        peli.MaineIndeksi = 70.0
        peli.Palvelutaso = 75.0
        peli.HygieniaIndeksi = 80.0
        peli.HenkilostoViihtyisyys = 75.0
        peli.KantaAsiakasKerroin = 1.0
        peli.AktiivinenVuosi = 1
        peli.AktiivinenKuukausi = 1
        peli.OmaPaaoma = perustiedot.AlkupaaomaMaara
        peli.VierasPaaoma = perustiedot.LainanMaara
        If kuljetus.HasValue Then
            peli.Kuljetus = kuljetus.Value
            ' Delivery counts as in use only when the contract's Malli is not 0.
            peli.KuljetusKaytossa = kuljetus.Value.Malli <> 0
        End If
        ' A shift list without full-time staff (Kokoaikaiset is Nothing) is ignored, and the game
        ' keeps its default shift settings.
        If vuorolista.HasValue AndAlso vuorolista.Value.Kokoaikaiset IsNot Nothing Then
            peli.VuorolistaKaytossa = True
            peli.Vuorolista = vuorolista.Value
            ' Set on the copy stored in peli, not on the caller's argument.
            peli.Vuorolista.TuntityoTunnit = -1
        End If
        If oletaAnniskelu AndAlso OnLuvanvaraisia(peli.Myyntirakenne) Then
            LisaaInvestointi(peli, LuoInvestointi(5, 1, 2))
        End If
        ' An upper bound of 59 gives 60 monthly slots. All start with Vuosi 0, which counts as
        ' unplayed.
        peli.KuukausiHistoria = New KuukausiTila(59) {}
        Return peli
    End Function

    ''' <summary>
    ''' The recommendation is the sum of three parts: the seasonal shortfall over one year, two
    ''' months of fixed costs, and extra months for each location disruption. Each month's sales are
    ''' the target sales (fixed costs times MAINE_KYSYNTA_LISA) times that month's seasonal factor.
    ''' The gap below fixed costs is added up only for months that fall short. Example: with 10000
    ''' fixed costs, all three disruptions and no seasonal shortfall, the result is 20000 + 70000 =
    ''' 90000.
    ''' </summary>
    Public Function LaskeKassaPuskuriSuositus(kiinteätKulutKk As Double, sijainti As SijaintiProfiili, vuosi As Integer) As Double
        Dim kausiVaje As Double = 0
        Dim tavoiteMyynti As Double = kiinteätKulutKk * MAINE_KYSYNTA_LISA
        For kuukausi As Integer = 1 To 12
            Dim kerroin As Double = LaskeKausiKerroin(sijainti, vuosi, kuukausi)
            Dim myynti As Double = tavoiteMyynti * kerroin
            If myynti < kiinteätKulutKk Then
                kausiVaje += kiinteätKulutKk - myynti
            End If
        Next
        Dim perusPuskuri As Double = kiinteätKulutKk * 2
        Dim hairioPuskuri As Double = 0
        If sijainti.HairioRemontti Then
            hairioPuskuri += kiinteätKulutKk * 3
        End If
        If sijainti.HairioKatutyot Then
            hairioPuskuri += kiinteätKulutKk * 2
        End If
        If sijainti.HairioAnkkuriSuljettu Then
            hairioPuskuri += kiinteätKulutKk * 2
        End If
        Return kausiVaje + perusPuskuri + hairioPuskuri
    End Function

    Public Function PelatutKuukaudet(historia As KuukausiTila()) As Integer
        If historia Is Nothing Then
            Return 0
        End If
        Return historia.Count(Function(k) k.Vuosi > 0)
    End Function

    Public Function AlkuperainenLaina(peli As PeliTila) As Double
        ' Each extra loan granted is taken as 15000 of the current loan total. Example: a 40000
        ' loan with two extra loans gives 10000, and the result never goes below zero.
        Return Math.Max(0, peli.Perustiedot.LainanMaara - peli.LisalainojaMyonnetty * 15000.0)
    End Function

    ''' <summary>
    ''' Returns the recommendation stored at the start if there is one. Otherwise it recalculates it
    ''' from fixed costs with the original loan, so extra loans taken during play don't raise the
    ''' figure.
    ''' </summary>
    Public Function PerustamisvaiheenPuskuriSuositus(peli As PeliTila) As Double
        If peli.PuskuriSuositusAlussa > 0 Then
            Return peli.PuskuriSuositusAlussa
        End If
        Dim perustiedot As RavintolaPerustiedot = peli.Perustiedot
        ' Changes the local perustiedot used for the fixed-cost calculation, not peli.
        perustiedot.LainanMaara = AlkuperainenLaina(peli)
        Return LaskeKassaPuskuriSuositus(LaskeKiinteätKulut(perustiedot, -1)("Yhteensa"), peli.Sijainti, 1)
    End Function

    Public Function TappiollisetKuukaudet(historia As KuukausiTila()) As Integer
        If historia Is Nothing Then
            Return 0
        End If
        Return historia.Count(Function(k) k.Vuosi > 0 AndAlso k.KuukausiTulosEur < 0)
    End Function

    Public Function OnKannattavuusOngelma(historia As KuukausiTila()) As Boolean
        Dim pelatut As Integer = PelatutKuukaudet(historia)
        ' Needs at least three played months, of which at least 80% lost money. Example: with 10
        ' played months, 8 losses gives 8 ≥ 8.0 and returns True, while 7 losses returns False.
        Return pelatut >= 3 AndAlso TappiollisetKuukaudet(historia) >= 0.8 * pelatut
    End Function

    ''' <summary>
    ''' Counts the unbroken run of losing months that ends at round kierros (1-based). It walks
    ''' backwards and stops at the first unplayed or non-negative month. Example: with kierros 5,
    ''' losses in rounds 3 to 5 and a profit in round 2, the result is 3. A kierros of 0 or less
    ''' gives 0.
    ''' </summary>
    Public Function PerakkaisetTappiot(historia As KuukausiTila(), kierros As Integer) As Integer
        If historia Is Nothing Then
            Return 0
        End If
        Dim tappiot As Integer = 0
        For i As Integer = Math.Min(kierros, historia.Length) - 1 To 0 Step -1
            If historia(i).Vuosi = 0 OrElse historia(i).KuukausiTulosEur >= 0 Then
                Exit For
            End If
            tappiot += 1
        Next
        Return tappiot
    End Function

    ''' <summary>
    ''' Returns total staff cost divided by total gross revenue over the played months. A month
    ''' without recorded shift wages is charged the payroll base figures times SIVUKULU_KERROIN.
    ''' With no revenue the result is 0, so there is no division by zero.
    ''' </summary>
    Public Function HenkilostokuluOsuus(peli As PeliTila) As Double
        If peli.KuukausiHistoria Is Nothing Then
            Return 0
        End If
        Dim liikevaihto As Double = 0
        Dim henkilosto As Double = 0
        Dim oletusKulu As Double = (peli.Perustiedot.PalkkaYhteensa + peli.Perustiedot.TuntityontekijatKk) * SIVUKULU_KERROIN
        For Each t As KuukausiTila In peli.KuukausiHistoria
            If t.Vuosi <> 0 Then
                liikevaihto += t.LiikevaihtoBrutto
                Dim vuoroKulu As Double = (t.VuoroPalkatEur + t.VuoroTuntityoEur) * SIVUKULU_KERROIN
                henkilosto += If(vuoroKulu > 0, vuoroKulu, oletusKulu)
            End If
        Next
        If liikevaihto <= 0 Then
            Return 0
        End If
        Return henkilosto / liikevaihto
    End Function

    Public Function Aloituskassa(peli As PeliTila) As Double
        ' Leaves out extra loans, so this is the cash available at opening.
        Return peli.Perustiedot.AlkupaaomaMaara + AlkuperainenLaina(peli)
    End Function

    Public Function EnnusteVaroittiAlussa(peli As PeliTila) As Boolean
        ' True only when a start recommendation was stored and the opening cash fell short of it.
        Return peli.PuskuriSuositusAlussa > 0 AndAlso Aloituskassa(peli) < peli.PuskuriSuositusAlussa
    End Function

    ''' <summary>
    ''' Splits one played month into cost rows. Staff cost comes from shift wages, or from
    ''' LaskeHenkilostokulut if those are zero, plus delivery labour. Raw materials are revenue
    ''' minus margin. Other costs are whatever remains of fixed costs after staff, rent and loan
    ''' repayment. The two derived rows are floored at zero.
    ''' </summary>
    Public Function KuukaudenKulurakenne(t As KuukausiTila, perustiedot As RavintolaPerustiedot) As Kulurakenne
        Dim henkilosto As Double = (t.VuoroPalkatEur + t.VuoroTuntityoEur) * SIVUKULU_KERROIN
        If henkilosto <= 0 Then
            henkilosto = LaskeHenkilostokulut(perustiedot)
        End If
        henkilosto += t.KuljetusTyoEur
        Dim vuokra As Double = perustiedot.Vuokra
        Return New Kulurakenne With {
            .Months = 1,
            .RevenueEur = t.LiikevaihtoBrutto,
            .RaakaAineEur = Math.Max(0, t.LiikevaihtoBrutto - t.MyyntiKateEur),
            .HenkilostoEur = henkilosto,
            .RentEur = vuokra,
            .MuutKulutEur = Math.Max(0, t.KiinteätKulutEur - henkilosto - vuokra - t.LainanLyhennysEur)
        }
    End Function

    ''' <summary>
    ''' Adds up the cost structure of played months, or only of the last viimeiset of them when
    ''' viimeiset is positive. Example: with 30 played months and viimeiset 12, the first 18 are
    ''' skipped. A null history returns the default Kulurakenne.
    ''' </summary>
    Public Function KulurakenneHistoriasta(peli As PeliTila, Optional viimeiset As Integer = 0) As Kulurakenne
        Dim summa As Kulurakenne = Nothing
        If peli.KuukausiHistoria Is Nothing Then
            Return summa
        End If
        Dim kuukaudet As List(Of KuukausiTila) = peli.KuukausiHistoria.Where(Function(k) k.Vuosi > 0).ToList()
        If viimeiset > 0 AndAlso kuukaudet.Count > viimeiset Then
            kuukaudet = kuukaudet.Skip(kuukaudet.Count - viimeiset).ToList()
        End If
        For Each t As KuukausiTila In kuukaudet
            summa.Lisaa(KuukaudenKulurakenne(t, peli.Perustiedot))
        Next
        Return summa
    End Function

    Public Function KulurakenneEnnusteesta(ennuste As List(Of EnnusteKuukausi), Optional kuukausia As Integer = 12) As Kulurakenne
        Dim summa As Kulurakenne = Nothing
        If ennuste Is Nothing Then
            Return summa
        End If
        ' Take uses only as many months as the forecast has, and a kuukausia of zero or less gives
        ' an empty sum.
        For Each kk As EnnusteKuukausi In ennuste.Take(kuukausia)
            summa.Lisaa(New Kulurakenne With {
                .Months = 1,
                .RevenueEur = kk.RevenueEur,
                .RaakaAineEur = kk.RaakaAineEur,
                .HenkilostoEur = kk.HenkilostoEur,
                .RentEur = kk.RentEur,
                .MuutKulutEur = kk.MuutKulutEur
            })
        Next
        Return summa
    End Function

    ''' <summary>
    ''' Compares whole percentages, so small overruns are ignored. Example: against a 40% limit,
    ''' 40.4% rounds to 40 and is not over, while 40.6% rounds to 41 and is over. Math.Round rounds
    ''' halves to even by default, so 40.5% also counts as 40.
    ''' </summary>
    Public Function YliViitteen(osuus As Double, rivi As Integer) As Boolean
        Return Math.Round(osuus * 100) > Math.Round(KULU_VIITE_YLA(rivi) * 100)
    End Function

    ''' <summary>
    ''' Returns 1 above the reference range, -1 below it and 0 inside it, using the same
    ''' whole-percent rounding on both limits.
    ''' </summary>
    Public Function KuluRivinTila(kr As Kulurakenne, rivi As Integer) As Integer
        Dim osuus As Double = kr.Osuus(rivi)
        If YliViitteen(osuus, rivi) Then
            Return 1
        ElseIf Math.Round(osuus * 100) < Math.Round(KULU_VIITE_ALA(rivi) * 100) Then
            Return -1
        Else
            Return 0
        End If
    End Function

    Public Function Pros(osuus As Double) As String
        ' Adding 0.0 turns a negative zero from rounding a tiny loss (such as -0.004) into
        ' positive zero, so the text does not show "-0 %".
        Return (Math.Round(osuus * 100) + 0.0).ToString("N0") & " %"
    End Function

    Public Function ViiteTeksti(rivi As Integer) As String
        Return (KULU_VIITE_ALA(rivi) * 100).ToString("N0") & "–" & (KULU_VIITE_YLA(rivi) * 100).ToString("N0") & " %"
    End Function

    ''' <summary>
    ''' The row index picks the advice: 0 margins and pricing, 1 staffing, 2 rent, and any other
    ''' index general fixed costs.
    ''' </summary>
    Private Function KuluNeuvo(rivi As Integer) As String
        Select Case rivi
            Case 0
                Return "Tarkista myyntirakenteen katteet (vaihe 3) ja hinnoittelu."
            Case 1
                Return "Mitoita vakituiset myynnin mukaan ja tarkista aukioloaika ja keskiostos (vaiheet 2–3)."
            Case 2
                Return "Liiketila on kallis myyntiin nähden: vuokra vaatii enemmän asiakkaita tai halvemman tilan."
            Case Else
                Return "Tarkista markkinointi, energia ja muut kiinteät kulut."
        End Select
    End Function

    ''' <summary>
    ''' Grades a cost structure. No revenue means no data. A negative result is red. A profit with
    ''' any row above its reference is yellow. A result above BAARI_NORMI (in whole percents) is
    ''' blue. Everything else is green.
    ''' </summary>
    Public Function ArvioiKannattavuus(kr As Kulurakenne) As KannattavuusArvio
        Dim arvio As KannattavuusArvio = Nothing
        arvio.Rakenne = kr
        arvio.PaasyyRivi = -1
        If kr.RevenueEur <= 0 Then
            arvio.Taso = KannattavuusTaso.EiTietoa
            arvio.Title = "Ei vielä liikevaihtoa"
            arvio.Selitys = "Kulurakenne näkyy, kun liikevaihtoa on."
            Return arvio
        End If

        Dim suurinYlitys As Double = 0
        ' The main-cause row is the one exceeding its upper reference by the largest raw margin
        ' among the rows YliViitteen flags. On a tie the earlier row is kept, because the test is
        ' strictly greater.
        For rivi As Integer = 0 To 3
            Dim ylitys As Double = kr.Osuus(rivi) - KULU_VIITE_YLA(rivi)
            If YliViitteen(kr.Osuus(rivi), rivi) AndAlso ylitys > suurinYlitys Then
                suurinYlitys = ylitys
                arvio.PaasyyRivi = rivi
            End If
        Next

        Dim tulos As Double = kr.KateOsuus
        Dim paasyy As String = ""
        If arvio.PaasyyRivi >= 0 Then
            paasyy = $"{KULU_NIMET(arvio.PaasyyRivi)} {Pros(kr.Osuus(arvio.PaasyyRivi))} liikevaihdosta " &
                $"(alalla tyypillisesti {ViiteTeksti(arvio.PaasyyRivi)}). {KuluNeuvo(arvio.PaasyyRivi)}"
        End If

        If tulos < 0 Then
            arvio.Taso = KannattavuusTaso.Punainen
            arvio.Title = $"Tappiollinen: tulos {Pros(tulos)} liikevaihdosta"
            ' When a loss has no row over its reference, the text says costs are normal but
            ' revenue is too low.
            arvio.Selitys = If(arvio.PaasyyRivi >= 0, paasyy, "Kulut ovat alan tasolla, mutta liikevaihto ei riitä niiden kattamiseen. Tarkista asiakasmäärä, keskiostos ja kiinteät kulut suhteessa sijaintiin.")
        ElseIf arvio.PaasyyRivi >= 0 Then
            arvio.Taso = KannattavuusTaso.Keltainen
            arvio.Title = $"Kannattava, mutta {KULU_NIMET(arvio.PaasyyRivi).ToLower()} {Pros(kr.Osuus(arvio.PaasyyRivi))}"
            arvio.Selitys = paasyy & $" Tulos {Pros(tulos)} on herkkä hiljaisille kuukausille."
        ElseIf Math.Round(tulos * 100) > Math.Round(BAARI_NORMI) Then
            arvio.Taso = KannattavuusTaso.Sininen
            arvio.Title = $"Poikkeuksellisen hyvä tulos: {Pros(tulos)}"
            Dim selitys As New StringBuilder("Ravintola-alalla tulos jää tyypillisesti muutamaan prosenttiin liikevaihdosta. ")
            ' Row 2 is named rent in the text here. The note is added only when that row falls
            ' below its reference range.
            If KuluRivinTila(kr, 2) < 0 Then
                selitys.Append($"Vuokra on vain {Pros(kr.Osuus(2))} liikevaihdosta (tyypillisesti {ViiteTeksti(2)}). ")
            End If
            selitys.Append("Oikeassa ravintolassa näin hyvä tulos on harvinainen.")
            arvio.Selitys = selitys.ToString()
        Else
            arvio.Taso = KannattavuusTaso.Vihrea
            arvio.Title = $"Kulurakenne alan tasolla, tulos {Pros(tulos)}"
            arvio.Selitys = "Kaikki kulut ovat alan tyypillisellä tasolla."
        End If
        Return arvio
    End Function

    ''' <summary>
    ''' Joins the four cost rows and the result into one line. A warning sign marks each row that
    ''' KuluRivinTila reports as above its range.
    ''' </summary>
    Public Function KulurakenneTeksti(kr As Kulurakenne, Optional erotin As String = " · ") As String
        Dim osat As New List(Of String)()
        For rivi As Integer = 0 To 3
            Dim varoitus As String = If(KuluRivinTila(kr, rivi) > 0, " ⚠", "")
            osat.Add($"{KULU_NIMET(rivi)} {Pros(kr.Osuus(rivi))}{varoitus}")
        Next
        osat.Add($"tulos {Pros(kr.KateOsuus)}")
        Return String.Join(erotin, osat)
    End Function

    ''' <summary>
    ''' Returns, per calendar month of the given year, the holiday pay and the extra hourly-work
    ''' cost of covering holidays, both times SIVUKULU_KERROIN. Both arrays stay all zero when no
    ''' shift list or holiday data is in use.
    ''' </summary>
    Public Function LomienLisakulu(peli As PeliTila, vuosi As Integer) As (Double(), Double())
        Dim lomarahat(11) As Double
        Dim sijaiskulut(11) As Double
        If Not peli.VuorolistaKaytossa OrElse peli.Vuorolista.LomaPaivat Is Nothing Then
            Return (lomarahat, sijaiskulut)
        End If
        ' The loop writes zeros into this state's LomaPaivat, so it uses the array returned by
        ' KopioiVuorolista instead of sharing peli's array through the structure copy.
        Dim ilmanLomia As PeliTila = peli
        ilmanLomia.Vuorolista = KopioiVuorolista(peli.Vuorolista)
        For kuukausi As Integer = 1 To 12
            ' Game round of this month. Example: year 2, month 3 gives round 15.
            Dim kierros As Integer = (vuosi - 1) * 12 + kuukausi
            Dim lomia As Boolean = False
            For henkilo As Integer = 0 To 3
                ' Holiday days are stored in blocks of 60 rounds for each of four people. Example:
                ' person 1 in round 15 uses index 60 + 14 = 74. Indexes past the array's end are
                ' skipped.
                Dim indeksi As Integer = henkilo * 60 + kierros - 1
                If indeksi < ilmanLomia.Vuorolista.LomaPaivat.Length AndAlso ilmanLomia.Vuorolista.LomaPaivat(indeksi) > 0 Then
                    lomia = True
                    ilmanLomia.Vuorolista.LomaPaivat(indeksi) = 0
                End If
            Next
            If lomia Then
                Dim asiakkaat As Double = ArvioiVuoroAsiakkaat(peli, vuosi, kuukausi)
                Dim lomienKanssa As VuoroLaskelma = LaskeVuorot(peli, kierros, kuukausi, asiakkaat, -1)
                Dim lomitta As VuoroLaskelma = LaskeVuorot(ilmanLomia, kierros, kuukausi, asiakkaat, -1)
                lomarahat(kuukausi - 1) = lomienKanssa.Lomaraha * SIVUKULU_KERROIN
                ' The substitute cost is the extra hourly gross that holidays cause, found by
                ' recalculating the month's shifts with the holiday days cleared. It is floored at
                ' zero.
                sijaiskulut(kuukausi - 1) = Math.Max(0, lomienKanssa.TuntityoBrutto - lomitta.TuntityoBrutto) * SIVUKULU_KERROIN
            End If
        Next
        Return (lomarahat, sijaiskulut)
    End Function

    ''' <summary>
    ''' Builds the text about an operating ban from the played months. Ban months add to the ban
    ''' count and the ban-time result, and set the first and last ban index. Other months with
    ''' positive revenue give the average revenue used in the budget remark. It returns an empty
    ''' string when there was no ban.
    ''' </summary>
    Public Function ToimintakieltoSelitys(historia As KuukausiTila(), perustiedot As RavintolaPerustiedot, Optional sisallytaBudjetti As Boolean = True) As String
        If historia Is Nothing Then
            Return ""
        End If
        Dim ensimmainen As Integer = -1
        Dim viimeinen As Integer = -1
        Dim kieltoKuukausia As Integer = 0
        Dim kieltoTulos As Double = 0
        Dim liikevaihto As Double = 0
        Dim toimintaKuukausia As Integer = 0
        For i As Integer = 0 To historia.Length - 1
            Dim t As KuukausiTila = historia(i)
            If t.Vuosi <> 0 Then
                If t.Toimintakielto Then
                    kieltoKuukausia += 1
                    kieltoTulos += t.KuukausiTulosEur
                    If ensimmainen < 0 Then
                        ensimmainen = i
                    End If
                    viimeinen = i
                ElseIf t.LiikevaihtoBrutto > 0 Then
                    liikevaihto += t.LiikevaihtoBrutto
                    toimintaKuukausia += 1
                End If
            End If
        Next
        If kieltoKuukausia = 0 Then
            Return ""
        End If
        ' Reputation is read 12 slots before the first ban month, clamped to slot 0. Example: a
        ' first ban at index 20 reads index 8, and a first ban at index 5 reads index 0.
        Dim maineEnnen As Double = historia(Math.Max(0, ensimmainen - 12)).MaineIndeksi
        Dim maineLopuksi As Double = historia(viimeinen).MaineIndeksi
        Dim teksti As String = $"Hygienia laiminlyöty — viranomainen sulki ravintolan {kieltoKuukausia} kk " &
            $"(hygieniaindeksi oli {3} kk peräkkäin alle {30.0:0}). " &
            $"Suljettuna tappio {Math.Abs(kieltoTulos):N0} € ja maine {maineEnnen:N0} → {maineLopuksi:N0}"
        If sisallytaBudjetti AndAlso toimintaKuukausia > 0 Then
            ' toimintaKuukausia counts only months with revenue above zero, so this average and
            ' the percentage below are positive.
            Dim keskiLiikevaihto As Double = liikevaihto / toimintaKuukausia
            ' The budget remark is added only when OmavalvontaTaso returns less than 2 for this
            ' budget and average revenue.
            If OmavalvontaTaso(perustiedot.OmavalvontaBudjetti, keskiLiikevaihto) < 2 Then
                teksti = teksti & $". Omavalvontabudjetti {perustiedot.OmavalvontaBudjetti:N0} €/kk oli " &
                    $"{perustiedot.OmavalvontaBudjetti / keskiLiikevaihto * 100:0.0} % liikevaihdosta (riittävä ≥ 3 %)"
            End If
        End If
        Return teksti
    End Function

    ''' <summary>
    ''' Returns labelled Finnish texts explaining a bankruptcy. Callers read the values by these
    ''' exact key strings. Only one main cause (SuurinVirhe) is chosen, checked in this order: an
    ''' operating ban without a profitability problem, a profitability problem, rent above 30% of
    ''' fixed costs, a small opening buffer, and otherwise seasonality.
    ''' </summary>
    Public Function LaskeKonkurssiAnalyysi(historia As KuukausiTila(), perustiedot As RavintolaPerustiedot, kassaPuskuriAlussa As Double, Optional puskuriSuositus As Double = 0, Optional sijainti As SijaintiProfiili? = Nothing, Optional henkilostoOsuus As Double = 0) As Dictionary(Of String, String)
        Dim analyysi As New Dictionary(Of String, String)()
        Dim selviytyi As Integer = 0
        Dim tappioKuukausia As Integer = 0
        Dim tappiotYhteensa As Double = 0
        For Each t As KuukausiTila In historia
            If t.Vuosi <> 0 Then
                ' A played month counts as survived when its HalytysTaso is below 3.
                If t.HalytysTaso < 3 Then
                    selviytyi += 1
                End If
                If t.KuukausiTulosEur < 0 Then
                    tappioKuukausia += 1
                    tappiotYhteensa += t.KuukausiTulosEur
                End If
            End If
        Next
        analyysi("SelviytyiKuukausia") = selviytyi.ToString()
        analyysi("PelattujaKuukausia") = PelatutKuukaudet(historia).ToString()
        analyysi("TappiokKuukausia") = tappioKuukausia.ToString()
        If tappioKuukausia > 0 Then
            analyysi("KeskimaaraineenTappio") = Math.Round(tappiotYhteensa / tappioKuukausia).ToString("N0") & " €/kk"
        End If
        Dim kiinteatKulut As Double = LaskeKiinteätKulut(perustiedot, -1)("Yhteensa")
        If perustiedot.YEL = 0 Then
            analyysi("YELHuomio") = "YEL jäi maksamatta — lakisääteinen velvoite laiminlyöty. Euroina pieni erä, mutta yrittäjän eläke- ja sosiaaliturva jäi ilman perustaa"
        End If
        Dim kielto As String = ToimintakieltoSelitys(historia, perustiedot, True)
        ' If there was a ban and also a profitability problem, the ban text goes under its own
        ' key, and SuurinVirhe describes profitability instead.
        If kielto <> "" AndAlso OnKannattavuusOngelma(historia) Then
            analyysi("ToimintakieltoHuomio") = kielto
        End If
        If kielto <> "" AndAlso Not OnKannattavuusOngelma(historia) Then
            analyysi("SuurinVirhe") = kielto
        ElseIf OnKannattavuusOngelma(historia) Then
            analyysi("SuurinVirhe") = $"Kannattavuus — kulut ylittivät katteen {tappioKuukausia}/{PelatutKuukaudet(historia)} kuukautena. " &
                "Isompi puskuri olisi vain siirtänyt konkurssia; kulut, hinnoittelu ja henkilöstö olisi pitänyt sovittaa sijaintiin"
            If henkilostoOsuus >= 0.4 Then
                analyysi("SuurinVirhe") &= $". Henkilöstökulut olivat {henkilostoOsuus * 100:N0} % liikevaihdosta " &
                    $"(alalla tyypillisesti {30.0:N0}–{40.0:N0} %)"
            End If
        ElseIf perustiedot.Vuokra > kiinteatKulut * 0.3 Then
            analyysi("SuurinVirhe") = "Vuokra liian suuri suhteessa muihin kuluihin"
        ElseIf kassaPuskuriAlussa < perustiedot.Vuokra * 3 OrElse (puskuriSuositus > 0 AndAlso kassaPuskuriAlussa < puskuriSuositus * 0.5) Then
            analyysi("SuurinVirhe") = "Kassapuskuri liian pieni aloitusvaiheessa"
        Else
            analyysi("SuurinVirhe") = "Kausivaihtelu aliarviotu — hiljaiset kuukaudet tyhjensivät kassan"
        End If
        If puskuriSuositus > 0 AndAlso kassaPuskuriAlussa < puskuriSuositus Then
            ' Example: 30000 € against a 60000 € recommendation reads as 50 %.
            analyysi("OlisitSelviytynyt") = "Aloituskassa " & kassaPuskuriAlussa.ToString("N0") & " € oli " & Math.Round(kassaPuskuriAlussa / puskuriSuositus * 100).ToString("N0") & " % kassapuskurisuosituksesta (" & puskuriSuositus.ToString("N0") & " €). Suositus laskettiin simulaation alkaessa lopullisilla valinnoilla (myyntirakenne, kotiinkuljetus ja vuorolista mukana), joten se voi poiketa vaiheen 2 luvusta. Kassaennuste varoitti tästä jo ennen avausta."
        ElseIf puskuriSuositus > 0 Then
            analyysi("OlisitSelviytynyt") = "Aloituskassa ylitti kassapuskurisuosituksen (" & puskuriSuositus.ToString("N0") & " €), joten ongelma oli kannattavuudessa: kulut olivat katetta suuremmat."
        Else
            analyysi("OlisitSelviytynyt") = "Aloituskassa oli " & kassaPuskuriAlussa.ToString("N0") & " €."
        End If
        ' Only the renovation and street-works flags trigger this remark. If a location is given
        ' without either flag, the key is left out.
        If sijainti.HasValue AndAlso (sijainti.Value.HairioRemontti OrElse sijainti.Value.HairioKatutyot) Then
            analyysi("EtukateenSelvitettavaa") = "Rakennuslupahakemukset ja katutyöohjelma olisi pitänyt tarkistaa ennen avausta — häiriöt olivat tiedossa etukäteen"
        ElseIf Not sijainti.HasValue Then
            analyysi("EtukateenSelvitettavaa") = "Rakennuslupahakemukset, katutyöohjelma ja omavalvontasuunnitelma olisi pitänyt tarkistaa ennen avausta"
        End If
        Return analyysi
    End Function

    ''' <summary>
    ''' A year is full when all 12 of its slots exist and carry that year's number. Example: year 2
    ''' needs indices 12 to 23 set to 2, so the history must hold at least 24 slots.
    ''' </summary>
    Public Function OnTaysiVuosi(historia As KuukausiTila(), vuosi As Integer) As Boolean
        If historia Is Nothing OrElse vuosi < 1 OrElse vuosi * 12 > historia.Length Then
            Return False
        End If
        For i As Integer = (vuosi - 1) * 12 To vuosi * 12 - 1
            If historia(i).Vuosi <> vuosi Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Counts full years from year 1 and stops at the first incomplete one, up to five. Example:
    ''' years 1 and 2 full and year 3 partial gives 2, even if year 4 is full.
    ''' </summary>
    Public Function TaydetVuodet(historia As KuukausiTila()) As Integer
        Dim vuodet As Integer = 0
        While vuodet < 5 AndAlso OnTaysiVuosi(historia, vuodet + 1)
            vuodet += 1
        End While
        Return vuodet
    End Function

    ''' <summary>
    ''' Returns the 1-based round of the last played slot among the first 60, or 0 when none has
    ''' been played.
    ''' </summary>
    Public Function ViimeisinPelattuKierros(historia As KuukausiTila()) As Integer
        If historia Is Nothing Then
            Return 0
        End If
        For i As Integer = Math.Min(59, historia.Length - 1) To 0 Step -1
            If historia(i).Vuosi > 0 Then
                Return i + 1
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Copies the first card whose Year matches into kortti. On False, kortti keeps the value the
    ''' caller passed in.
    ''' </summary>
    Public Function HaeTuloskortti(peli As PeliTila, vuosi As Integer, ByRef kortti As Tuloskortti) As Boolean
        If peli.Tuloskortit Is Nothing Then
            Return False
        End If
        For Each k As Tuloskortti In peli.Tuloskortit
            If k.Year = vuosi Then
                kortti = k
                Return True
            End If
        Next
        Return False
    End Function

End Module
