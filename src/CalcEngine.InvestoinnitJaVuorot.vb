' Holds a restaurant simulation's game rules for investments, staffing and vacation plans, and
' runs a month-by-month cash forecast. Investments sit in an array sorted by round, and round
' numbers 1–60 run five twelve-month years. LaskeVuoroTarve turns customers and opening hours into
' hours needed per role (0 kitchen, 1 hall, 2 bar, 3 supervisor). LaskeVuorot sets those needs
' against full-time and hourly supply, reduced by sick leave and productivity. LomaPaivat is a
' flat array of 60 slots per role that the vacation functions read and EhdotaLomat fills.
' LaskeKassaEnnuste runs AjaKuukausiKierros each month and carries its results into the next
' month's state.
Partial Public Module CalcEngine

    Function InvestointiMahdollinen(peli As PeliTila, tyyppi As Integer,
                                    kierros As Integer) As (Mahdollinen As Boolean, Viesti As String)
        ' Only rounds 1–60 are valid; anything outside is rejected before the investment list is
        ' read.
        If kierros < 1 OrElse kierros > 60 Then
            Return (False, "Kuukausi on pelin ulkopuolella.")
        End If
        Dim tehty = False
        If peli.Investoinnit IsNot Nothing Then
            ' Marketing campaigns may repeat but only one per round, while any other type already
            ' in the list blocks a second one for any round.
            For Each i In peli.Investoinnit
                If i.Kind = tyyppi Then
                    If tyyppi = InvestointiTyyppi.Markkinointikampanja Then
                        If i.Kierros = kierros Then Return (False, "Samalle kuukaudelle on jo some-kampanja.")
                    Else
                        tehty = True
                    End If
                End If
            Next
        End If
        If tehty Then Return (False, "Tämä hankinta on jo tehty tai suunniteltu.")
        Select Case tyyppi
            Case InvestointiTyyppi.Anniskeluoikeudet
                If peli.AnniskeluOikeus Then Return (False, "Anniskeluoikeudet on jo hankittu.")
            Case InvestointiTyyppi.Terassi
                ' Terassin rakentaminen vaatii sijainnilta terassimahdollisuuden.
                If Not peli.Sijainti.AnkkuriTerassi AndAlso peli.Perustiedot.AsiakaspaikatTerassi <= 0 Then
                    Return (False, "Sijainnissa ei ole terassimahdollisuutta (sijaintianalyysi).")
                End If
        End Select
        Return (True, "")
    End Function

    ' Lisää hankinnan pelitilaan ja pitää listan järjestettynä kierroksen mukaan.
    Sub LisaaInvestointi(ByRef peli As PeliTila, inv As Investointi)
        Dim lista As New List(Of Investointi)
        If peli.Investoinnit IsNot Nothing Then lista.AddRange(peli.Investoinnit)
        lista.Add(inv)
        ' LINQ Order By is stable, so entries on the same round keep their insertion order and the
        ' newest goes last among them.
        peli.Investoinnit = (From x In lista Order By x.Kierros).ToArray()
    End Sub

    Sub PoistaInvestointi(ByRef peli As PeliTila, indeksi As Integer)
        ' The index points into the round-sorted array; a missing array or an index out of range
        ' leaves the state unchanged.
        If peli.Investoinnit Is Nothing OrElse indeksi < 0 OrElse indeksi >= peli.Investoinnit.Length Then Return
        Dim lista As New List(Of Investointi)(peli.Investoinnit)
        lista.RemoveAt(indeksi)
        peli.Investoinnit = lista.ToArray()
    End Sub

    ' Kun anniskeluoikeudet astuvat voimaan, merkitsee ne pysyvästi pelitilaan
    ' ja ottaa anniskelumarkkinoinnin tason hankinnasta.
    Sub PaivitaInvestointiTila(ByRef peli As PeliTila, kierros As Integer)
        ' Returns early once the licence is recorded, so a later call cannot overwrite the bar
        ' marketing level copied at activation.
        If peli.AnniskeluOikeus Then Return
        Dim idx = InvestoinninIndeksi(peli, InvestointiTyyppi.Anniskeluoikeudet, kierros)
        If idx >= 0 Then
            peli.AnniskeluOikeus = True
            peli.AnniskeluMarkkinointi = peli.Investoinnit(idx).AnniskeluTaso
        End If
    End Sub

    Function KierrosTeksti(kierros As Integer) As String
        Dim kuuVuosi = {"tammi", "helmi", "maalis", "huhti", "touko", "kesä", "heinä", "elo", "syys", "loka", "marras", "joulu"}
        ' Integer division gives the year and Mod the month: round 13 gives (12 \ 12)+1 = 2 and
        ' index 0, so "V2/tammi".
        Dim vuosi = (kierros - 1) \ 12 + 1
        Dim kuu = kuuVuosi((kierros - 1) Mod 12)
        Return $"V{vuosi}/{kuu}"
    End Function

    Function PikatilaKapasiteetti(peli As PeliTila, kierros As Integer) As Double
        Dim profiili = Konsepti(peli.Perustiedot)
        ' Divides hours by the time one customer takes in hall plus kitchen, with both norms
        ' scaled by 1.3. For example, both norms at 10 make the divisor 2/13, so 100 hours give
        ' 650.
        Return PikatilaTunnit(peli, kierros) / (1.0 / (profiili.SaliNormi * 1.3) + 1.0 / (profiili.KeittioNormi * 1.3))
    End Function

    Function PalkkatasoKerroin(peli As PeliTila) As Double
        If Not peli.VuorolistaKaytossa Then Return 1
        ' The wage level is clamped to 0–30 percent, so a level of 45 gives 1.3 and a negative one
        ' gives 1.0. Without a shift roster the factor stays 1.
        Return 1 + Math.Max(0, Math.Min(30, peli.Vuorolista.Palkkataso)) / 100.0
    End Function

    Function SairausOsuus(viihtyvyys As Double) As Double
        ' Sick share is 4% at or above VIIHTYVYYS_HAITTA_RAJA and rises linearly to 12% at zero
        ' wellbeing.
        Return 0.04 + 0.08 * Math.Max(0, VIIHTYVYYS_HAITTA_RAJA - viihtyvyys) / VIIHTYVYYS_HAITTA_RAJA
    End Function

    Function Tuottavuus(peli As PeliTila) As Double
        Dim v = peli.HenkilostoViihtyisyys
        ' Low wellbeing cuts output by up to VIIHTYVYYS_TUOTTAVUUS_HAITTA, and half of any wage
        ' premium comes back as productivity: a 20% premium gives ×1.1.
        Return (1.0 - VIIHTYVYYS_TUOTTAVUUS_HAITTA * Math.Max(0, VIIHTYVYYS_HAITTA_RAJA - v) / VIIHTYVYYS_HAITTA_RAJA) *
               (1.0 + 0.5 * (PalkkatasoKerroin(peli) - 1.0))
    End Function

    Function PikatilaTunnit(peli As PeliTila, kierros As Integer, palkat As Double) As Double
        ' The hall rate (role 1) prices every hourly worker, so hours bought follow the licence
        ' state of the round.
        Dim PalkkaTunti = Tuntipalkka(1, AnniskeluVoimassa(peli, kierros)) * TYOAIKALISAT_KERROIN
        ' Wage money becomes paid hours, then effective hours after efficiency, and a flat 100
        ' hours are added when YEL is positive.
        Return palkat / PalkkaTunti * PikatilaTeho(peli) + If(peli.Perustiedot.YEL > 0, 100, 0)
    End Function

    Private Function PikatilaTeho(peli As PeliTila) As Double
        Return PIKATILA_LOMA_KERROIN * (1.0 - SairausOsuus(peli.HenkilostoViihtyisyys)) * Tuottavuus(peli)
    End Function

    ' Pikatilan mitoitus = kapasiteetti (tuntityö) / tarve (tunteina).
    Function PikatilaMitoitus(peli As PeliTila, kierros As Integer, kuukausi As Integer, asiakkaat As Double,
                              palkat As Double) As Double
        ' Sums the hours needed over all four roles; the Max(1, …) on the next line keeps a zero
        ' need from dividing by zero.
        Dim tarve As Double = LaskeVuoroTarve(peli.Perustiedot, kuukausi, asiakkaat, AnniskeluVoimassa(peli, kierros)).Sum()
        Return PikatilaTunnit(peli, kierros, palkat) / Math.Max(1, tarve)
    End Function

    Function PikatilaSuositeltuTuntityo(peli As PeliTila, kierros As Integer, kuukausi As Integer,
                                        asiakkaat As Double) As Double
        ' Inverts PikatilaTunnit: the need is raised by 85/80, the same 100 YEL hours are removed,
        ' and the result is divided by efficiency and priced. Only the part above PalkkaYhteensa
        ' is returned, never below 0.
        Dim ideaali As Double = LaskeVuoroTarve(peli.Perustiedot, kuukausi, asiakkaat,
                                                AnniskeluVoimassa(peli, kierros)).Sum() * 85 / 80 -
                                If(peli.Perustiedot.YEL > 0, 100, 0)
        Dim PalkkaTunti = Tuntipalkka(1, AnniskeluVoimassa(peli, kierros)) * TYOAIKALISAT_KERROIN
        Return Math.Max(0, (ideaali / PikatilaTeho(peli)) * PalkkaTunti - peli.Perustiedot.PalkkaYhteensa)
    End Function

    Function PikatilaTunnit(peli As PeliTila, kierros As Integer) As Double
        ' The budget used is the base wage total plus the monthly hourly-worker sum.
        Return PikatilaTunnit(peli, kierros, peli.Perustiedot.PalkkaYhteensa + peli.Perustiedot.TuntityontekijatKk)
    End Function

    Function AukioloTunnitKk(perustiedot As RavintolaPerustiedot) As Double
        Return AukioloPaivatKk(perustiedot) * AukioloTunnitPaiva(perustiedot)
    End Function

    Function AnniskeluVoimassa(peli As PeliTila, kierros As Integer) As Boolean
        If peli.AnniskeluOikeus Then Return True
        Return InvestoinninIndeksi(peli, InvestointiTyyppi.Anniskeluoikeudet, kierros) >= 0
    End Function

    Function AnniskeluSuunniteltu(peli As PeliTila) As Boolean
        If peli.AnniskeluOikeus Then Return True
        ' Integer.MaxValue as the round lets a licensing investment planned for any future round
        ' count as well.
        Return InvestoinninIndeksi(peli, InvestointiTyyppi.Anniskeluoikeudet, Integer.MaxValue) >= 0 ' Tehty tai investointipäätös annettu
    End Function

    Function Tuntipalkka(rooli As Integer, anniskelu As Boolean) As Double
        ' The supervisor rate ignores the licence; every other role is priced by whether serving
        ' alcohol is active.
        Return If(rooli = 3, TUNTIPALKKA_ESIMIES,
               If(anniskelu, TUNTIPALKKA_ANNISKELU, TUNTIPALKKA_EI_ANNISKELUA))
    End Function

    ' --- Lomajärjestelmä -------------------------------------------------------
    ' Lomakausi alkaa toukokuussa (kierros 5) ja kestää 12 kuukautta.
    ' Kaudella 1 lomaoikeus on 6 pv/henkilö, myöhemmillä kausilla 30 pv/henkilö.

    Function LomakausiKierroksella(kierros As Integer) As Integer
        ' Rounds 1–4 come before the first season and give 0. Round 5 gives season 1, round 16
        ' still season 1, round 17 season 2.
        If kierros < 5 Then Return 0
        Return (kierros - 5) \ 12 + 1
    End Function

    Function LomakaudenKierrokset(lomakausi As Integer) As (Integer, Integer)
        ' Season n covers rounds 12n−7 … 12n+4, cut at 60, so season 5 is only rounds 53–60.
        Return ((lomakausi - 1) * 12 + 5,
                      Math.Min(60, lomakausi * 12 + 4))
    End Function

    Function OnKesalomakausi(kierros As Integer) As Boolean
        ' Converts the round to a calendar month 1–12; May to September count as summer.
        Dim kuu = (kierros - 1) Mod 12 + 1
        Return kuu >= 5 AndAlso kuu <= 9
    End Function

    ' Lomaoikeus per kokoaikainen henkilö lomakaudella.
    Function LomaOikeusHenkiloa(lomakausi As Integer) As Double
        ' Seasons outside 1–5 give no entitlement, which also zeroes every limit built on this
        ' value.
        If lomakausi < 1 OrElse lomakausi > 5 Then Return 0
        Return If(lomakausi = 1, 6, 30)
    End Function

    ' Roolin koko lomaoikeus.
    Function LomaOikeus(vl As VuorolistaTiedot, rooli As Integer, lomakausi As Integer) As Double
        Return Kokoaikaisia(vl, rooli) * LomaOikeusHenkiloa(lomakausi)
    End Function

    ' Roolin kesäloman enimmäismäärä (enintään 24 pv/henkilö).
    Function KesalomaMax(vl As VuorolistaTiedot, rooli As Integer, lomakausi As Integer) As Double
        Return Kokoaikaisia(vl, rooli) * Math.Min(KESALOMA_MAX_PV, LomaOikeusHenkiloa(lomakausi))
    End Function

    ' Lomakaudella pidetyt lomapäivät yhteensä, valinnaisesti vain kesäkuukausilta.
    Function PidetytLomakaudella(vl As VuorolistaTiedot, rooli As Integer,
                                 lomakausi As Integer, Optional vainKesa As Boolean = False) As Double
        If lomakausi < 1 Then Return 0
        Dim kaudenKierrokset = LomakaudenKierrokset(lomakausi)
        Dim summa As Double = 0
        ' Walks every round of the season; with vainKesa only the summer months are counted.
        For kk = kaudenKierrokset.Item1 To kaudenKierrokset.Item2
            If vainKesa AndAlso Not OnKesalomakausi(kk) Then Continue For
            summa += LomaPaiviaKuussa(vl, rooli, kk)
        Next
        Return summa
    End Function

    ' Kuinka monta lomapäivää kierrokselle voi vielä merkitä.
    Function LomaaVoiMerkita(vl As VuorolistaTiedot, rooli As Integer, kierros As Integer) As Double
        Dim lomakausi = LomakausiKierroksella(kierros)
        If lomakausi < 1 OrElse lomakausi > 5 Then Return 0
        ' This month's days are taken out of the used total, so the result is how much this month
        ' may hold in all, not how much more can be added on top.
        Dim nykyKk = LomaPaiviaKuussa(vl, rooli, kierros)
        ' For example, an entitlement of 30 with 20 used, 5 of them this month, leaves 30 − 15 =
        ' 15.
        Dim kap = LomaOikeus(vl, rooli, lomakausi) - (PidetytLomakaudella(vl, rooli, lomakausi, False) - nykyKk)
        If OnKesalomakausi(kierros) Then
            ' In summer the summer cap is applied the same way, and the lower of the two limits
            ' wins.
            kap = Math.Min(kap, KesalomaMax(vl, rooli, lomakausi) - (PidetytLomakaudella(vl, rooli, lomakausi, True) - nykyKk))
        End If
        ' Also capped by LOMA_KK_MAX_PV per full-timer for one month, and never negative.
        Return Math.Max(0, Math.Min(kap, Kokoaikaisia(vl, rooli) * LOMA_KK_MAX_PV))
    End Function

    Function LomaYlitys(vl As VuorolistaTiedot, rooli As Integer, lomakausi As Integer, Optional alkaen As Integer = 1) As Double
        ' Days already booked before round alkaen raise the limit to their own total, so excess
        ' booked earlier is not counted again. With the default of 1 that sum is 0.
        Dim lomaylitysPv = PidetytLomakaudella(vl, rooli, lomakausi, False) - Math.Max(LomaOikeus(vl, rooli, lomakausi), PidetytEnnen(vl, rooli, lomakausi, alkaen, False))
        Dim kesaylitys = PidetytLomakaudella(vl, rooli, lomakausi,
                True) - Math.Max(KesalomaMax(vl, rooli, lomakausi), PidetytEnnen(vl, rooli, lomakausi, alkaen, True))
        ' Reports the larger of the total excess and the summer excess, never below zero.
        Return Math.Max(0, Math.Max(lomaylitysPv, kesaylitys))
    End Function

    Function PidetytEnnen(vl As VuorolistaTiedot, rooli As Integer, lomakausi As Integer, alkaen As Integer, Optional vainKesa As Boolean = False) As Double
        If lomakausi < 1 Then Return 0
        Dim kaudenKierrokset = LomakaudenKierrokset(lomakausi)
        Dim summa As Double = 0
        ' The loop ends at alkaen − 1, so it is empty when alkaen is at or before the start of the
        ' season.
        For kk = kaudenKierrokset.Item1 To Math.Min(kaudenKierrokset.Item2, alkaen - 1)
            If vainKesa AndAlso Not OnKesalomakausi(kk) Then Continue For
            summa += LomaPaiviaKuussa(vl, rooli, kk)
        Next
        Return summa
    End Function

    Function LomaPaiviaKuussa(vl As VuorolistaTiedot, rooli As Integer, kierros As Integer) As Double
        If vl.LomaPaivat Is Nothing OrElse kierros < 1 OrElse kierros > 60 Then Return 0
        ' Layout is 60 slots per role in role order: role 2, round 3 sits at index 122.
        Dim idx As Integer = rooli * 60 + kierros - 1
        ' A short array reads as zero days instead of throwing.
        Return If(idx < vl.LomaPaivat.Length, vl.LomaPaivat(idx), 0)
    End Function

    Function Kokoaikaisia(vl As VuorolistaTiedot, rooli As Integer) As Integer
        ' A missing array or a role beyond its length counts as zero staff.
        Return If(vl.Kokoaikaiset Is Nothing OrElse rooli >= vl.Kokoaikaiset.Length, 0,
                      vl.Kokoaikaiset(rooli))
    End Function

    ' Roolit: 0=keittiö, 1=sali, 2=baari, 3=esimies.
    Function LaskeVuoroTarve(perustiedot As RavintolaPerustiedot, kuukausi As Integer, asiakkaat As Double,
                             anniskelu As Boolean) As Double()
        Dim profiili = Konsepti(perustiedot)
        Dim aukioloTunnit = AukioloTunnitKk(perustiedot)
        Dim valmistusTunnit = profiili.ValmisteluTunnit * AukioloPaivatKk(perustiedot)
        Dim aukiolevat = LaskeKaytossaOlevatPaikat(perustiedot, kuukausi)

        ' Kitchen hours are the larger of opening plus preparation hours, multiplied by the
        ' parallel cooks the open seats need (at least one), and customers divided by the kitchen
        ' norm.
        Dim keittiöTarve = Math.Max((aukioloTunnit + valmistusTunnit) *
        Math.Max(1.0, aukiolevat / profiili.KeittioPaikkaaHlo),
                                    asiakkaat / profiili.KeittioNormi)
        ' Hall need follows the same rule but without preparation hours.
        Dim saliTarve = Math.Max(aukioloTunnit * Math.Max(1.0,
                                 aukiolevat / profiili.SaliPaikkaaHlo),
                                 asiakkaat / profiili.SaliNormi)

        ' Bar need exists only while serving alcohol is active: the larger of a minimum per
        ' opening hour and the bar share of customers over BAARI_NORMI.
        Dim baariTarve = If(anniskelu, Math.Max(aukioloTunnit * profiili.BaariMinimi, asiakkaat * profiili.BaariOsuus / BAARI_NORMI), 0)

        ' Esimiehen tarve on puolet aukiolotunneista.
        Dim esimiesTarve = aukioloTunnit * 0.5

        Return {keittiöTarve, saliTarve, baariTarve, esimiesTarve}
    End Function

    Function LaskeVuorot(peli As PeliTila, kierros As Integer, kuukausi As Integer,
                         asiakkaat As Double, tuntityoTunnit As Double) As VuoroLaskelma
        Dim inv = peli.Vuorolista
        Dim anniskelu = AnniskeluVoimassa(peli, kierros)
        Dim laskelma As New VuoroLaskelma
        laskelma.Tarve = LaskeVuoroTarve(peli.Perustiedot, kuukausi, asiakkaat, anniskelu)
        ' Supply, hourly hours and holiday hours start at zero for all four roles, so the += below
        ' accumulate from a clean state.
        laskelma.Tarjonta = {0.0, 0.0, 0.0, 0.0}
        laskelma.TuntityoRooleittain = {0.0, 0.0, 0.0, 0.0}
        laskelma.LomaTunnit = {0.0, 0.0, 0.0, 0.0}
        Dim palkkakerroin = PalkkatasoKerroin(peli)
        Dim tehokkuus = (1.0 - SairausOsuus(peli.HenkilostoViihtyisyys)) * Tuottavuus(peli)

        For rooli = 0 To 3
            Dim tyontekijoita = Kokoaikaisia(inv, rooli)
            ' Holiday hours cannot exceed the role's full monthly hours, so surplus vacation days
            ' cost nothing extra.
            laskelma.LomaTunnit(rooli) =
                Math.Min(tyontekijoita * KOKOAIKA_TUNNIT_KK,
                         LomaPaiviaKuussa(inv, rooli, kierros) * LOMAPAIVA_TUNNIT)
            laskelma.Tarjonta(rooli) = (tyontekijoita * KOKOAIKA_TUNNIT_KK - laskelma.LomaTunnit(rooli)) * tehokkuus
            Dim PalkkaTunti = Tuntipalkka(rooli, anniskelu) * palkkakerroin
            ' Full-timers are paid for all their hours, holidays included, while their supply
            ' above excludes holiday hours.
            laskelma.KokoaikaisetBrutto += tyontekijoita * KOKOAIKA_TUNNIT_KK * PalkkaTunti * TYOAIKALISAT_KERROIN
            ' Holiday pay adds half the hourly rate for each holiday hour.
            laskelma.Lomaraha += laskelma.LomaTunnit(rooli) * PalkkaTunti * 0.5
        Next

        ' Set only when a bar is needed but no full-time bar staff exist.
        laskelma.SaliHoitaaBaarin = laskelma.Tarve(2) > 0 AndAlso Kokoaikaisia(inv, 2) = 0
        ' Without bar need or bar staff, bar need and supply move into the hall, so role 2 ends
        ' with zero need and zero supply.
        If laskelma.Tarve(2) <= 0 OrElse Kokoaikaisia(inv, 2) = 0 Then
            laskelma.Tarve(1) += laskelma.Tarve(2)
            laskelma.Tarve(2) = 0
            laskelma.Tarjonta(1) += laskelma.Tarjonta(2)
            laskelma.Tarjonta(2) = 0
        End If

        Dim kokoaikaisetAlijaama(3) As Double
        Dim kokoaikaisetAlijaamaSumma As Double = 0
        Dim tarveSumma As Double = 0
        For rooli = 0 To 3
            If rooli <> 3 Then
                ' The supervisor role is left out of the hourly-worker calculation; its shortfall
                ' stays zero.
                kokoaikaisetAlijaama(rooli) = Math.Max(0, laskelma.Tarve(rooli) - laskelma.Tarjonta(rooli))
                kokoaikaisetAlijaamaSumma += kokoaikaisetAlijaama(rooli)
                tarveSumma += laskelma.Tarve(rooli)
            End If
        Next

        Dim sujuvuuskerroin = 1.0625
        Dim sujuvuusAlijaama As Double = 0
        For rooli = 0 To 3
            If rooli <> 3 Then
                ' Sizes hourly work to need × 1.0625 rather than bare need, so auto mode buys a
                ' margin beyond the plain shortfall.
                sujuvuusAlijaama += Math.Max(0, laskelma.Tarve(rooli) * sujuvuuskerroin - laskelma.Tarjonta(rooli))
            End If
        Next

        Dim ideaaliTunnit As Double
        If tuntityoTunnit < 0 Then
            ' A negative input means automatic sizing: the padded shortfall divided by efficiency
            ' gives the paid hours.
            ideaaliTunnit = sujuvuusAlijaama / tehokkuus
        Else
            ideaaliTunnit = tuntityoTunnit
        End If
        laskelma.TuntityoTunnit = ideaaliTunnit

        Dim tuntityötarjonta = ideaaliTunnit * tehokkuus
        For rooli = 0 To 3
            If rooli <> 3 Then
                Dim kohdistus As Double
                ' When hourly supply cannot cover the full-time shortfall, it is split by
                ' shortfall share: shortfalls 30 and 10 with 20 hours give 15 and 5.
                If tuntityötarjonta <= kokoaikaisetAlijaamaSumma AndAlso kokoaikaisetAlijaamaSumma > 0 Then
                    kohdistus = tuntityötarjonta * kokoaikaisetAlijaama(rooli) / kokoaikaisetAlijaamaSumma
                Else
                    ' Otherwise each shortfall is filled first and the rest is spread by share of
                    ' need, so a role with no shortfall still gets part of the surplus.
                    kohdistus = kokoaikaisetAlijaama(rooli) +
                                If(tarveSumma > 0,
                                   (tuntityötarjonta - kokoaikaisetAlijaamaSumma) * laskelma.Tarve(rooli) / tarveSumma,
                                   0)
                End If
                laskelma.TuntityoRooleittain(rooli) = kohdistus
                laskelma.Tarjonta(rooli) += kohdistus
                ' Dividing by efficiency turns effective hours back into paid hours before
                ' pricing.
                laskelma.TuntityoBrutto += kohdistus / tehokkuus * Tuntipalkka(rooli, anniskelu) * palkkakerroin * TYOAIKALISAT_KERROIN
            End If
        Next

        laskelma.Mitoitus = Double.MaxValue
        ' Sizing is the lowest supply-to-need ratio among kitchen, hall and bar, skipping roles
        ' with no need, and that role becomes the bottleneck.
        For Each rooli In {0, 1, 2}
            If laskelma.Tarve(rooli) <= 0 Then Continue For
            Dim kattavuus = laskelma.Tarjonta(rooli) / laskelma.Tarve(rooli)
            If kattavuus < laskelma.Mitoitus Then
                laskelma.Mitoitus = kattavuus
                laskelma.PullonkaulaRooli = rooli
            End If
        Next
        ' With no need anywhere, sizing defaults to 1 and PullonkaulaRooli keeps its previous
        ' value.
        If laskelma.Mitoitus = Double.MaxValue Then laskelma.Mitoitus = 1

        Dim esimiesVentit = If(peli.Perustiedot.YEL > 0, 100, 0)
        ' The same 100 YEL hours count toward supervisor cover, and Max(1, …) keeps zero need from
        ' dividing by zero.
        laskelma.EsimiesKattavuus = (laskelma.Tarjonta(3) + esimiesVentit) / Math.Max(1, laskelma.Tarve(3))

        Dim profiili = Konsepti(peli.Perustiedot)
        ' Service capacity is the smaller of what hall and kitchen supply can serve at 1.3 times
        ' their norms.
        laskelma.VuoroKapasiteetti = Math.Min(laskelma.Tarjonta(1) * profiili.SaliNormi * 1.3,
                                              laskelma.Tarjonta(0) * profiili.KeittioNormi * 1.3)
        Return laskelma
    End Function

    Function ArvioiVuoroAsiakkaat(peli As PeliTila, vuosi As Integer, kuukausi As Integer) As Double
        ' Converts year and month to a round number: year 2, month 3 is round 15.
        Dim alku = (vuosi - 1) * 12 + kuukausi
        If OnInvestointi(peli, InvestointiTyyppi.Terassi, alku) Then
            ' Terrace furniture seats are added to this call's copy of the basic data before
            ' demand and capacity are calculated.
            peli.Perustiedot.AsiakaspaikatTerassi += TERASSIKALUSTEET_PAIKAT
        End If
        Dim kysynta = LaskeKysynta(peli.Sijainti, peli, vuosi, kuukausi, False)
        Dim kapasiteetti = LaskeTehollinenKapasiteetti(peli.Perustiedot, kuukausi, peli.Palvelutaso, peli.MaineIndeksi)
        ' Customers are capped by effective capacity, whatever the demand.
        Return Math.Min(kysynta, kapasiteetti)
    End Function

    Function SuositeltuTuntityoTunnit(peli As PeliTila, kierros As Integer, kuukausi As Integer,
                                      asiakkaat As Double) As Double
        ' Passing −1 makes LaskeVuorot size hourly work itself.
        Return LaskeVuorot(peli, kierros, kuukausi, asiakkaat, -1).TuntityoTunnit
    End Function

    Function LuoOletusVuorolista(perustiedot As RavintolaPerustiedot, sijainti As SijaintiProfiili) As VuorolistaTiedot
        Dim suositus As New VuorolistaTiedot
        ' −1 marks hourly work as automatically sized.
        suositus.TuntityoTunnit = -1
        suositus.Kokoaikaiset = New Integer(3) {}

        ' Sizes from September need with zero customers and no licence, so only the opening-hour
        ' minimums count.
        Dim tarve = LaskeVuoroTarve(perustiedot, 9, 0, False)
        ' Sixty percent of that need is turned into full-time heads with CInt, which rounds rather
        ' than truncates. At least one cook and one hall worker are always assigned; bar and
        ' supervisor stay at zero.
        suositus.Kokoaikaiset(0) = Math.Max(1, CInt((tarve(0) * 0.6) / KOKOAIKA_TUNNIT_KK))
        suositus.Kokoaikaiset(1) = Math.Max(1, CInt((tarve(1) * 0.6) / KOKOAIKA_TUNNIT_KK))
        suositus.Kokoaikaiset(3) = 0
        EhdotaLomat(suositus, sijainti, 1)
        Return suositus
    End Function

    Sub EhdotaLomat(ByRef vl As VuorolistaTiedot, sijainti As SijaintiProfiili, Optional alkaen As Integer = 1)
        ' A copy is kept because LomaPaivat is replaced with an empty array right after, and
        ' months before alkaen are then restored from the copy.
        Dim vanha = KopioiVuorolista(vl)
        vl.LomaPaivat = New Double(239) {}
        For rooli = 0 To 3
            For kk = 1 To Math.Min(60, alkaen - 1)
                vl.LomaPaivat(rooli * 60 + kk - 1) = LomaPaiviaKuussa(vanha, rooli, kk)
            Next
            Dim tyontekijoita = Kokoaikaisia(vl, rooli)
            If tyontekijoita = 0 Then Continue For
            For lomakausi = 1 To 5
                Dim kaudenKierrokset = LomakaudenKierrokset(lomakausi)

                ' The summer target is the part of the summer cap not yet booked within the
                ' season.
                Dim tavoitetarve = Math.Max(0, KesalomaMax(vl, rooli, lomakausi) - PidetytLomakaudella(vl, rooli, lomakausi, True))
                ' Candidates are the season's first five rounds (May–September), lowest
                ' high-demand value first. Two are kept when the target exceeds 12 days per
                ' worker, then put back in round order.
                Dim jaettavat = Enumerable.Range(kaudenKierrokset.Item1, 5).Where(Function(kk) kk >= alkaen AndAlso kk <= 60).OrderBy(Function(kk) sijainti.KorkeaKysyntä(kk)).Take(If(tavoitetarve > 12 * tyontekijoita, 2, 1)).OrderBy(Function(k) k).ToList
                If jaettavat.Count = 0 Then tavoitetarve = 0
                Dim lisatty As Double = 0
                For i = 0 To jaettavat.Count - 1
                    ' The last month receives the remainder, so the parts add up exactly: 25 days
                    ' over two months gives 12 and 13.
                    Dim lisaa = If(i = jaettavat.Count - 1, tavoitetarve - lisatty, Math.Floor(tavoitetarve / jaettavat.Count))
                    vl.LomaPaivat(rooli * 60 + jaettavat(i) - 1) += lisaa
                    lisatty += lisaa
                Next

                ' Computed after summer days are added, so only the rest of the annual entitlement
                ' remains.
                Dim tavoitetarveLoma = Math.Max(0, LomaOikeus(vl, rooli, lomakausi) - PidetytLomakaudella(vl, rooli, lomakausi, False))
                ' The later seven rounds (October–April) are ordered by the quiet-demand value,
                ' and all remaining days go into the first of them.
                Dim jaettavatLoma = Enumerable.Range(kaudenKierrokset.Item1 + 5, 7).Where(Function(kk) kk >= alkaen AndAlso kk <= 60).OrderBy(Function(kk) sijainti.HiljainenKysyntä(kk)).ToList
                If tavoitetarveLoma > 0 AndAlso jaettavatLoma.Count > 0 Then vl.LomaPaivat(rooli * 60 + jaettavatLoma(0) - 1) += tavoitetarveLoma
            Next
        Next
    End Sub

    Function KopioiVuorolista(vl As VuorolistaTiedot) As VuorolistaTiedot
        Dim kopio = vl
        ' Both arrays are cloned, so writes to the copy's arrays never reach the arrays the
        ' argument holds.
        If vl.Kokoaikaiset IsNot Nothing Then kopio.Kokoaikaiset = DirectCast(vl.Kokoaikaiset.Clone(), Integer())
        If vl.LomaPaivat IsNot Nothing Then kopio.LomaPaivat = DirectCast(vl.LomaPaivat.Clone(), Double())
        Return kopio
    End Function

    ' Laskee kuukausittaisen ennusteen alkukuukaudelta lähtien. markkinointiPutki
    ' antaa muutettavissa olevan markkinointimäärän kuukaudelle.
    Function LaskeKassaEnnuste(peli As PeliTila, alkuVuosi As Integer, alkuKuukausi As Integer,
                               kuukausia As Integer, hintaKerroin As Double, markkinointiKulu As Double,
                               Optional markkinointiPutki As Double() = Nothing) As List(Of EnnusteKuukausi)
        Dim ennuste As New List(Of EnnusteKuukausi)
        If peli.KuukausiHistoria IsNot Nothing AndAlso peli.KuukausiHistoria.Length = 60 Then
            ' Results are written into a clone or a fresh 60-month array, not into the array the
            ' argument held on entry.
            peli.KuukausiHistoria = DirectCast(peli.KuukausiHistoria.Clone(), KuukausiTila())
        Else
            peli.KuukausiHistoria = New KuukausiTila(59) {}
        End If

        Dim vuosi = alkuVuosi
        Dim kuukausi = alkuKuukausi
        For i = 1 To kuukausia
            Dim kierros = (vuosi - 1) * 12 + kuukausi
            ' The forecast stops at the end of the game, even if more months were requested.
            If kierros < 1 OrElse kierros > 60 Then Exit For
            peli.AktiivinenVuosi = vuosi
            peli.AktiivinenKuukausi = kuukausi
            Dim markkinointi = markkinointiKulu
            ' A pipeline value, when present, overrides the marketing spend for its month.
            If markkinointiPutki IsNot Nothing AndAlso i <= markkinointiPutki.Length Then markkinointi = markkinointiPutki(i - 1)

            ' Ensimmäisen kuukauden jälkeen tuntityö lasketaan suosituksen mukaan.
            If peli.VuorolistaKaytossa AndAlso i > 1 Then peli.Vuorolista.TuntityoTunnit = -1
            Dim t = AjaKuukausiKierros(peli, vuosi, kuukausi, hintaKerroin, markkinointiKulu, 0.0, "ei_tapahtumaa", "ei_vastausta", markkinointi, False)
            peli.KuukausiHistoria(kierros - 1) = t
            ' Each month's closing figures become the starting state of the next month, so months
            ' must run in order.
            peli.KassaYhteensa = t.KassaLopussa
            peli.MaineIndeksi = t.MaineIndeksi
            peli.Palvelutaso = t.Palvelutaso
            peli.HygieniaIndeksi = t.HygieniaIndeksi
            peli.HenkilostoViihtyisyys = t.HenkilostoViihtyisyys
            peli.KantaAsiakasKerroin = PaivitaKantaAsiakasKerroin(peli.KantaAsiakasKerroin, t.Palvelutaso, t.MaineIndeksi)
            peli.VierasPaaoma = t.VierasPaaomaLopussa
            peli.Ostovelat = t.OstovelatLopussa
            peli.HygieniaHeikkoKk = t.HygieniaHeikkoKk
            peli.KuljetusSaamiset = t.KuljetusSaamisetLopussa
            If t.KuljetusTilaukset > 0 Then
                peli.KuljetusAktiivisiaKk += 1
                peli.KuljetusKayttoonottoMaksettu = True
            End If
            If t.Toimintakielto Then
                ' During an operating ban the remaining months count down to zero; a new ban sets
                ' one month and clears the weak-hygiene count.
                peli.ToimintakieltoKk = Math.Max(0, peli.ToimintakieltoKk - 1)
            ElseIf t.ToimintakieltoAlkaa Then
                peli.ToimintakieltoKk = 1
                peli.HygieniaHeikkoKk = 0
            End If
            KasitteleOmaPaaomaTilanne(peli, t.OmaPaaomaKk)
            ' Licensing is activated after the month runs, so it affects the following months.
            PaivitaInvestointiTila(peli, kierros)

            Dim rakenne = KuukaudenKulurakenne(t, peli.Perustiedot)
            ennuste.Add(New EnnusteKuukausi With {
                .Kierros = kierros,
                .Year = vuosi,
                .Month = kuukausi,
                .RevenueEur = t.LiikevaihtoBrutto,
                .KulutEur = t.KiinteätKulutEur,
                .TulosEur = t.KuukausiTulosEur,
                .KassaLopussa = t.KassaLopussa,
                .InvestoinnitEur = t.InvestoinnitEur + t.InvestointiKulutEur,
                .OmaPaaoma = t.OmaPaaomaKk,
                .Minimi = 2 * (t.KiinteätKulutEur - t.InvestointiKulutEur),
                .RaakaAineEur = rakenne.RaakaAineEur,
                .HenkilostoEur = rakenne.HenkilostoEur,
                .RentEur = rakenne.RentEur,
                .MuutKulutEur = rakenne.MuutKulutEur
            })
            kuukausi += 1
            ' Month 12 rolls over to month 1 of the next year.
            If kuukausi > 12 Then
                kuukausi = 1
                vuosi += 1
            End If
        Next
        Return ennuste
    End Function

    ' Palauttaa suurimman vajeen ja ensimmäisen kuukauden, jolla on vajetta.
    Function EnnusteenVaje(ennuste As List(Of EnnusteKuukausi)) As (Vaje As Double, Ensimmaisessa As EnnusteKuukausi?)
        Dim vaje As Double = 0
        Dim ensimmaisessa As EnnusteKuukausi? = Nothing
        For Each k In ennuste
            ' Tracks the largest shortfall over all months, and separately the first month with
            ' any shortfall; that month stays Nothing when there is none.
            If k.Vaje > vaje Then vaje = k.Vaje
            If k.Vaje > 0 AndAlso ensimmaisessa Is Nothing Then ensimmaisessa = k
        Next
        Return (vaje, ensimmaisessa)
    End Function
End Module
