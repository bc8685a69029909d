' Turns the monthly history in PeliTila into yearly scorecards and holds the data structures the
' engine shares. PaivitaTuloskortit finds each full year from 1 to 5 that has no card yet and has
' LaskeTuloskortti build it. It then stores the cards back on the ByRef state, sorted by year.
' LaskeTuloskortti sums and averages the year's slots and takes end-of-year equity, licence and
' loyalty values, either from the live state when the year just ended is the latest played one or
' by replaying history. From those figures it derives four traffic lights, a total and advice
' strings, while BscMittarit, BscTilaTeksti and BscValoSana only read a finished card to produce
' display rows and labels.
Option Strict On

Imports System.Math

Partial Public Module CalcEngine


    ' =========================================================================
    ' TALOUSANALYYTIKON NÄKÖKULMA
    ' =========================================================================


    Public Sub PaivitaTuloskortit(ByRef peli As PeliTila, Optional ohjelmaVersio As String = "", Optional vanhaTallennus As Boolean = False)
        ' Without a monthly history no card can be computed, so the stored cards are left
        ' untouched.
        If peli.KuukausiHistoria Is Nothing Then Return
        ' Works on a new list seeded with the existing cards, so cards already stored are kept as
        ' they are and are not recomputed here.
        Dim tk As New List(Of Tuloskortti)
        If peli.Tuloskortit IsNot Nothing Then tk.AddRange(peli.Tuloskortit)

        ' ViimeisinPelattuKierros gives the round of the last played month; below it decides
        ' whether a year's card may read the live state fields.
        Dim viimeisinKierros = ViimeisinPelattuKierros(peli.KuukausiHistoria)

        Dim uusiLisatty = False
        ' Years 1 to 5 cover the 60-slot history; a year is scored only once OnTaysiVuosi reports
        ' it full and no card with that Year is already in the list.
        For v = 1 To 5
            If Not OnTaysiVuosi(peli.KuukausiHistoria, v) Then Continue For
            Dim onJo = False
            For Each t In tk
                If t.Year = v Then onJo = True
            Next
            If onJo Then Continue For

            ' Nykytilasta, jos viimeisin pelattu kuukausi on vuoden viimeinen
            Dim t0 = LaskeTuloskortti(peli, v, viimeisinKierros = v * 12)
            t0.OhjelmaVersio = ohjelmaVersio
            ' Vanha tallennus = tulos on laskettu jälkikäteen
            If vanhaTallennus Then t0.JalkikateenLaskettu = True
            tk.Add(t0)
            uusiLisatty = True
        Next

        ' The array is replaced only when a card was added; sorting by Year keeps the order even
        ' when an earlier year is filled in after a later one. Because peli is ByRef and PeliTila
        ' is a structure, this assignment is what reaches the caller.
        If uusiLisatty Then
            tk.Sort(Function(a, b) a.Year.CompareTo(b.Year))
            peli.Tuloskortit = tk.ToArray()
        End If
    End Sub

    ''' <summary>
    ''' Builds one year's card in a fixed order: sums over the year's slots, ratios and averages,
    ''' end-of-year equity, licence and loyalty, then the four lights, the total and the advice
    ''' texts, each step reading fields already set on k.
    ''' </summary>
    Public Function LaskeTuloskortti(peli As PeliTila, vuosi As Integer, nykytilasta As Boolean) As Tuloskortti
        Dim k As New Tuloskortti
        k.Year = vuosi
        k.Laskettu = Date.Now
        ' Marked as computed afterwards whenever the live state is not used; PaivitaTuloskortit
        ' may also force it for old saves.
        k.JalkikateenLaskettu = Not nykytilasta

        ' A missing history is treated as empty, so every loop below ends at once and the averages
        ' come out as zero.
        Dim h = If(peli.KuukausiHistoria, Array.Empty(Of KuukausiTila)())

        ' aktiivisia counts slots belonging to this year; aktiivisiaPelattu counts only those that
        ' were open and had revenue.
        Dim aktiivisia = 0, aktiivisiaPelattu = 0     ' Pelattuja kuukausia
        Dim myyntiLV As Double = 0, tulosSum As Double = 0, kateSum As Double = 0
        Dim havikkiSum As Double = 0, ostovelkaKiertoSum As Double = 0
        Dim maineSum As Double = 0, asiakasSum As Double = 0, hygieniaSum As Double = 0, viihtyvyysSum As Double = 0

        For m = 1 To 12
            ' Slot index for month m, e.g. year 3 month 1 gives 24; a history shorter than the
            ' year stops the loop early.
            Dim i = (vuosi - 1) * 12 + m - 1
            If i >= h.Length Then Exit For
            With h(i)
            ' Unplayed slots and slots of another year are skipped, so a partly played year
            ' averages only its played months.
            If .Vuosi <> vuosi Then Continue For
            aktiivisia += 1

            myyntiLV += .LiikevaihtoBrutto
            tulosSum += .KuukausiTulosEur
            kateSum += .MyyntiKateEur
            asiakasSum += .AsiakasMaaraKk
            maineSum += .MaineIndeksi
            hygieniaSum += .HygieniaIndeksi
            viihtyvyysSum += .HenkilostoViihtyisyys
            ' Loss months and closure months are counted straight onto the card; a closed month
            ' with a loss counts in both.
            If .KuukausiTulosEur < 0 Then k.TappiollisiaKk += 1
            If .Toimintakielto Then k.ToimintakieltoKk += 1

            ' Hävikki ja ostovelkakierto lasketaan vain avoimista kuukausista
            If Not .Toimintakielto AndAlso .LiikevaihtoBrutto > 0 Then
                ' These two sums get their own divisor, so the waste and payables averages are
                ' taken over open months with revenue rather than over all months of the year.
                aktiivisiaPelattu += 1
                havikkiSum += .HavikkiProsentti
                ostovelkaKiertoSum += .OstovelkienKiertoVrk
            End If
            End With
        Next

        ' Keskiarvojen turvajaot (nolla-hylkäys)
        Dim jakajaAktiiviset As Integer = Max(1, aktiivisia)
        ' With no qualifying month the divisor is 1 and the sums are 0, so the averages become 0
        ' instead of the NaN that 0 / 0 gives for Double.
        Dim jakajaPelatut As Integer = Max(1, aktiivisiaPelattu)

        ' --- Talous ---
        k.RevenueYear = myyntiLV
        k.TulosVuosi = tulosSum
        ' Both percentages are shares of gross revenue, e.g. margin 120 000 on revenue 200 000
        ' gives 60; with no revenue they are set to 0 rather than dividing by zero.
        k.KatePros = If(myyntiLV > 0, kateSum / myyntiLV * 100.0, 0.0)
        k.LiikevoittoPros = If(myyntiLV > 0, tulosSum / myyntiLV * 100.0, 0.0)

        ' --- Asiakas / markkinointi ---
        k.HavikkiKeski = (havikkiSum / jakajaPelatut) * 100.0
        k.OstovelkaKierto = ostovelkaKiertoSum / jakajaPelatut
        ' Customers, reputation, hygiene and wellbeing are averaged over every month of the year,
        ' closed months included.
        k.AsiakasMaaraKeski = asiakasSum / jakajaAktiiviset
        k.MaineKeski = maineSum / jakajaAktiiviset
        k.HygieniaKeski = hygieniaSum / jakajaAktiiviset
        k.AverageWellbeing = viihtyvyysSum / jakajaAktiiviset

        ' Maineen muutos edellisen vuoden viimeiseen kuukauteen verrattuna
        If vuosi >= 2 Then
            ' Index of month 12 of the previous year, e.g. 11 for year 2; if that slot is
            ' unplayed, MaineMuutos keeps its default 0, as it does in year 1.
            Dim ed = (vuosi - 2) * 12 + 11
            If ed < h.Length AndAlso h(ed).Vuosi > 0 Then k.MaineMuutos = k.MaineKeski - h(ed).MaineIndeksi
        End If

        ' --- Omat talous- ja kanta-asiakastiedot ---
        ' Nykytila: arvot peli-tilasta.
        ' Jälkikäteen: katsotaan vuoden viimeisestä kuukaudesta
        Dim vuodenViimeinen = vuosi * 12 - 1
        If nykytilasta Then
            ' The live state fields describe the present, which matches the year end only when
            ' nykytilasta is set.
            k.OmaPaaoma = peli.OmaPaaoma
            k.OmaPaaomaNegKk = peli.OmaPaaomaNegKk
            k.AnniskeluOikeus = peli.AnniskeluOikeus
            k.AnniskeluMarkkinointi = peli.AnniskeluMarkkinointi
            k.KantaAsiakasKerroin = peli.KantaAsiakasKerroin
        Else
            ' Equity comes from the year's last slot; if the history is too short, OmaPaaoma stays
            ' 0.
            If vuodenViimeinen < h.Length Then k.OmaPaaoma = h(vuodenViimeinen).OmaPaaomaKk
            ' Counts the run of consecutive negative-equity months ending at the year's last slot,
            ' e.g. negative in months 10 to 12 and positive in 9 gives 3. An unplayed slot or a
            ' non-negative month ends the run, and an empty history runs the loop zero times.
            For v = Min(vuodenViimeinen, h.Length - 1) To 0 Step -1
                If h(v).Vuosi <= 0 OrElse h(v).OmaPaaomaKk >= 0 Then Exit For
                k.OmaPaaomaNegKk += 1
            Next
            ' Anniskelutila vuoden lopun investoinneista
            If peli.Investoinnit IsNot Nothing Then
                ' InvestoinninIndeksi is asked about the year's final round vuosi * 12; a negative
                ' result gives no licence and marketing level 0.
                Dim lupaIndeksi = InvestoinninIndeksi(peli, 5, vuosi * 12)
                k.AnniskeluOikeus = lupaIndeksi >= 0
                k.AnniskeluMarkkinointi = If(lupaIndeksi >= 0, peli.Investoinnit(lupaIndeksi).AnniskeluTaso, 0)
            Else
                ' Vanha peli-tila ilman investointihistoriaa
                k.AnniskeluOikeus = peli.AnniskeluOikeus
                k.AnniskeluMarkkinointi = peli.AnniskeluMarkkinointi
            End If
            ' Loyalty is not stored per month, so it is replayed from 1.0 through
            ' PaivitaKantaAsiakasKerroin over every played slot from the first month to this
            ' year's end. The replay runs in month order because each step feeds the next.
            Dim kerroin = 1.0
            For v = 0 To Min(vuodenViimeinen, h.Length - 1)
                If h(v).Vuosi > 0 Then kerroin = PaivitaKantaAsiakasKerroin(kerroin, h(v).Palvelutaso, h(v).MaineIndeksi)
            Next
            k.KantaAsiakasKerroin = kerroin
        End If

        ' --- Analyytikon arvio: liikennevalot ---
        ' 2 = Hyvä (vihreä), 1 = Kehitettävää (keltainen), 0 = Kriittinen (punainen)

        ' Talous
        If k.LiikevoittoPros >= 8 AndAlso k.OmaPaaoma >= 0 AndAlso k.TappiollisiaKk <= 2 Then
            ' Green needs all three: margin at least 8 %, non-negative equity and at most 2 loss
            ' months. Yellow needs a non-negative margin and at most 3 negative-equity months in a
            ' row, so a 5 % margin with 2 such months gives 1.
            k.TalousValo = 2
        ElseIf k.LiikevoittoPros >= 0 AndAlso k.OmaPaaomaNegKk <= 3 Then
            k.TalousValo = 1
        Else
            k.TalousValo = 0
        End If

        ' Asiakas ja markkinointi
        If k.MaineKeski >= 75 AndAlso k.AsiakasMaaraKeski > 800 Then
            ' Green also needs more than 800 customers a month on average; reputation alone
            ' separates yellow (55 or more) from red.
            k.AsiakasValo = 2
        ElseIf k.MaineKeski >= 55 Then
            k.AsiakasValo = 1
        Else
            k.AsiakasValo = 0
        End If

        ' Prosessit: hävikki ja ostovelka
        If k.HavikkiKeski <= 5 AndAlso k.OstovelkaKierto <= 30 Then
            ' Waste and payables days must both stay within a tier's limits: waste 4 % with 40
            ' days misses green on days and lands on yellow.
            k.ProsessitValo = 2
        ElseIf k.HavikkiKeski <= 9 AndAlso k.OstovelkaKierto <= 50 Then
            k.ProsessitValo = 1
        Else
            k.ProsessitValo = 0
        End If

        ' Oppiminen: viihtyvyys ja hygienia
        If k.AverageWellbeing >= VIIHTYVYYS_HAITTA_RAJA AndAlso k.HygieniaKeski >= 75 Then
            ' Green compares wellbeing with VIIHTYVYYS_HAITTA_RAJA and hygiene with 75; yellow
            ' needs wellbeing 50 and hygiene 55.
            k.OppiminenValo = 2
        ElseIf k.AverageWellbeing >= 50 AndAlso k.HygieniaKeski >= 55 Then
            k.OppiminenValo = 1
        Else
            k.OppiminenValo = 0
        End If

        ' Kokonaisarvio
        k.KokonaisPisteet = k.TalousValo + k.AsiakasValo + k.ProsessitValo + k.OppiminenValo
        ' The sum of the four lights runs from 0 to 8: 7 or 8 is good overall, 4 to 6 needs
        ' development (e.g. 2+2+1+1 = 6 gives 1), and 3 or less is critical.
        k.Kokonaistila = If(k.KokonaisPisteet >= 7, 2, If(k.KokonaisPisteet >= 4, 1, 0))

        ' Advice is built last because each builder reads the finished figures on k; the customer
        ' advice also needs the sales mix from peli.
        k.TalousNeuvot = BscTalousNeuvot(k)
        k.AsiakasNeuvot = BscAsiakasNeuvot(k, peli.Myyntirakenne)
        k.ProsessitNeuvot = BscProsessitNeuvot(k)
        k.OppiminenNeuvot = BscOppiminenNeuvot(k)

        Return k
    End Function

    ' --- BSC valot: 2 = hyvä, 1 = kehitettävää, 0 = kriittinen ---

    Private Function BscTalousNeuvot(k As Tuloskortti) As String
        ' Every advice builder starts from the same 22-character prefix. Any appended note is far
        ' longer than 3 characters, so a length under 25 means no rule fired and the all-clear
        ' sentence is added instead.
        Dim s As New System.Text.StringBuilder("Toimintasuositukset:  ")
        If k.OmaPaaoma < 0 Then s.Append("▶ Oma pääoma negatiivinen — harkitse pääomalainaa. ")
        ' The two margin notes exclude each other: a loss gives only the cost note, and a margin
        ' from 0 up to 8 gives only the pricing note.
        If k.LiikevoittoPros < 0 Then
            s.Append("▶ Tappiollinen toiminta — leikkaa kiinteitä kuluja. ")
        ElseIf k.LiikevoittoPros < 8 Then
            s.Append("▶ Kate heikko — kasvata myyntiä tai nosta hintoja. ")
        End If
        ' This limit differs from the light's: 3 or 4 loss months cost the green light but add no
        ' note here.
        If k.TappiollisiaKk > 4 Then s.Append("▶ Yli 4 tappiollista kuukautta — kassapuskuri riittämätön. ")
        If k.KatePros < 60 Then s.Append("▶ Myyntikate alle toimialan keskiarvon — tarkista hinnoittelu. ")
        If k.ToimintakieltoKk > 0 Then s.Append($"▶ Suljettuna {k.ToimintakieltoKk} kk: kulut juoksivat ilman myyntiä. ")
        If s.Length < 25 Then s.Append("✓ Taloustilanne kunnossa — pidä kurssissa.")
        Return s.ToString()
    End Function

    ''' <summary>
    ''' The licence notes cover three cases: a licence without marketing, no licence while
    ''' OnLuvanvaraisia flags the sales mix, and no licence with no such items.
    ''' </summary>
    Private Function BscAsiakasNeuvot(k As Tuloskortti, rakenne As MyyntiRakenne) As String
        Dim s As New System.Text.StringBuilder("Toimintasuositukset:  ")
        If k.MaineKeski < 60 Then s.Append("▶ Maine heikko — reagoi palautteisiin nopeasti. ")
        If k.AnniskeluOikeus AndAlso k.AnniskeluMarkkinointi = 0 Then
            s.Append("▶ Anniskelulupa hankittu mutta ei markkinoida — asiakkaat eivät tiedä! Aktivoi markkinointi. ")
        End If
        If Not k.AnniskeluOikeus Then
            If OnLuvanvaraisia(rakenne) Then
                s.Append("▶ " & LupavaatimusTeksti(rakenne) & " Ilman lupaa niiden myyntiä ei synny. ")
            Else
                s.Append("▶ Harkitse anniskeluoikeuksia — erottautumistekijä alueen muista kahviloista. ")
            End If
        End If
        ' A fall of more than 5 points against the previous year's last month adds a note; in year
        ' 1 MaineMuutos is 0, so this never fires.
        If k.MaineMuutos < -5 Then s.Append("▶ Maine laski merkittävästi — selvitä syy ja korjaa. ")
        If s.Length < 25 Then s.Append("✓ Asiakastilanne hyvä — jatka samaan malliin.")
        Return s.ToString()
    End Function

    Private Function BscProsessitNeuvot(k As Tuloskortti) As String
        Dim s As New System.Text.StringBuilder("Toimintasuositukset:  ")
        ' Waste and payables notes fire only above the yellow limits 9 and 50, while the margin
        ' note uses 63, not the 55 and 65 that BscMittarit uses for the same figure.
        If k.HavikkiKeski > 9 Then s.Append("▶ Korkea hävikki — ennakoi hankintoja asiakasmäärän mukaan. ")
        If k.OstovelkaKierto > 50 Then s.Append("▶ Ostovelat kierolla yli 50 vrk — neuvottele maksuaikaa tai paranna kassaa etukäteen. ")
        If k.KatePros < 63 Then s.Append("▶ Kate matala — tarkista reseptiikka ja raaka-ainekustannukset. ")
        If s.Length < 25 Then s.Append("✓ Prosessit toimivat hyvin — seuraa hävikkiä kuukausittain.")
        Return s.ToString()
    End Function

    Private Function BscOppiminenNeuvot(k As Tuloskortti) As String
        Dim s As New System.Text.StringBuilder("Toimintasuositukset:  ")
        ' A closure is reported here as well as in the financial advice, with the month count
        ' taken from the card.
        If k.ToimintakieltoKk > 0 Then s.Append($"▶ Viranomainen sulki ravintolan {k.ToimintakieltoKk} kk — omavalvonta ja hygieniakierros kuntoon. ")
        If k.AverageWellbeing < 55 Then s.Append("▶ Henkilöstön viihtyvyys heikko — kuuntele palautetta, pidä viikkopalaverit. ")
        If k.HygieniaKeski < 65 Then s.Append("▶ Hygieniaindeksi matala — lisää omavalvontabudjettia ja järjestä koulutus. ")
        ' 0.95 matches the red limit of the loyalty metric in BscMittarit.
        If k.KantaAsiakasKerroin < 0.95 Then s.Append("▶ Kanta-asiakaskunta kutistuu — paranna palvelutasoa. ")
        If s.Length < 25 Then s.Append("✓ Henkilöstö ja oppiminen hyvällä tolalla — jatka koulutukseen panostamista.")
        Return s.ToString()
    End Function

    ''' <summary>
    ''' Upper-case label for a light value; any value other than 1 or 2, negatives included, reads
    ''' as critical.
    ''' </summary>
    Public Function BscTilaTeksti(valo As Integer) As String
        Select Case valo
            Case 2 : Return "HYVÄ"
            Case 1 : Return "KEHITETTÄVÄÄ"
            Case Else : Return "KRIITTINEN"
        End Select
    End Function

    ''' <summary>
    ''' Same mapping as BscTilaTeksti, in sentence case.
    ''' </summary>
    Public Function BscValoSana(valo As Integer) As String
        Select Case valo
            Case 2 : Return "Hyvä"
            Case 1 : Return "Kehitettävää"
            Case Else : Return "Kriittinen"
        End Select
    End Function

    ' Palauttaa näkökulman mittarit: nimi, arvo, valo ja ohje
    ' nakokulma: 0 = Talous, 1 = Asiakas & mainonta, 2 = Prosessit, 3 = Oppiminen & kasvu

    Public Function BscMittarit(k As Tuloskortti, nakokulma As Integer) As List(Of BscMittari)
        ' Each perspective lists its own metrics, with light thresholds that are not always those
        ' of the card's four lights; any nakokulma other than 0, 1 or 2 shows the learning
        ' metrics, as Tuloskortti.Valo does.
        Dim l As New List(Of BscMittari)
        Select Case nakokulma
            Case 0  ' Talous
                ' Revenue is shown in thousands without decimals, e.g. 185 400 shows 185 k€ with a
                ' yellow light, since it lies between 120 000 and 200 000.
                l.Add(New BscMittari("Liikevaihto / vuosi", (k.RevenueYear / 1000.0).ToString("N0") & " k€", If(k.RevenueYear >= 200000, 2, If(k.RevenueYear >= 120000, 1, 0)), "Tavoite: >200 k€"))
                l.Add(New BscMittari("Liikevoittoprosentti", k.LiikevoittoPros.ToString("N1") & " %", If(k.LiikevoittoPros >= 8, 2, If(k.LiikevoittoPros >= 0, 1, 0)), "Hyvä ≥8 % | Tyydyttävä 0–8 %"))
                l.Add(New BscMittari("Myyntikateprosentti", k.KatePros.ToString("N1") & " %", If(k.KatePros >= 65, 2, If(k.KatePros >= 55, 1, 0)), "Toimiala ka ~60 % | Hyvä ≥65 %"))
                ' Negative-equity months are appended only when there are any; a negative balance
                ' stays yellow while the run is 3 months or less.
                l.Add(New BscMittari("Oma pääoma (vuoden lopussa)", k.OmaPaaoma.ToString("N0") & " €" & If(k.OmaPaaomaNegKk > 0, $" ({k.OmaPaaomaNegKk} kk negat.)", ""), If(k.OmaPaaoma >= 0, 2, If(k.OmaPaaomaNegKk <= 3, 1, 0)), "Negatiivinen → kaupparekisteri-ilmoitus!"))
                l.Add(New BscMittari("Tappiollisia kuukausia", k.TappiollisiaKk & " / 12 kk", If(k.TappiollisiaKk = 0, 2, If(k.TappiollisiaKk <= 3, 1, 0)), If(k.ToimintakieltoKk > 0, $"Sis. {k.ToimintakieltoKk} kk suljettuna (toimintakielto)", "Tavoite: 0 | Tyydyttävä ≤3")))
            Case 1  ' Asiakas & mainonta
                ' CInt rounds only the shown value; the light uses the unrounded average, so 74.6
                ' shows 75 / 100 yet stays yellow.
                l.Add(New BscMittari("Maine-indeksi (ka)", CInt(k.MaineKeski) & " / 100", If(k.MaineKeski >= 75, 2, If(k.MaineKeski >= 55, 1, 0)), "Tavoite ≥75 | Kriittinen <55"))
                ' A plus sign is prepended for zero and for rises; falls already carry the minus
                ' sign from ToString.
                l.Add(New BscMittari("Maine-indeksin muutos (vs ed.v)", (If(k.MaineMuutos >= 0, "+", "")) & k.MaineMuutos.ToString("N1") & " pistettä", If(k.MaineMuutos >= 2, 2, If(k.MaineMuutos >= -3, 1, 0)), "Kasvu = asiakkaat palaavat"))
                l.Add(New BscMittari("Asiakasmäärä / kk (ka)", CInt(k.AsiakasMaaraKeski).ToString("N0") & " hlö", If(k.AsiakasMaaraKeski >= 900, 2, If(k.AsiakasMaaraKeski >= 600, 1, 0)), "Hyvä ≥900 | Tyydyttävä 600–900"))
                Dim amv As Integer, ams As String
                ' A missing licence is yellow, not red; only a licence with marketing level 0 is
                ' red, and levels 2 and up are green.
                If Not k.AnniskeluOikeus Then
                    amv = 1 : ams = "Ei hankittu"
                ElseIf k.AnniskeluMarkkinointi >= 2 Then
                    amv = 2 : ams = $"Aktiivinen (taso {k.AnniskeluMarkkinointi}/3)"
                ElseIf k.AnniskeluMarkkinointi = 1 Then
                    amv = 1 : ams = "Perus (taso 1/3)"
                Else
                    amv = 0 : ams = "Lupa muttei markkinointia!"
                End If
                l.Add(New BscMittari("Anniskelun markkinointi", ams, amv, "Lupa yksin ei riitä — markkinointi ratkaisee"))
            Case 2  ' Prosessit
                l.Add(New BscMittari("Hävikki (ka)", k.HavikkiKeski.ToString("N1") & " %", If(k.HavikkiKeski <= 5, 2, If(k.HavikkiKeski <= 9, 1, 0)), "Hyvä ≤5 % | Normaali 5–9 % | Kriisi ≥9 %"))
                l.Add(New BscMittari("Ostovelkojen kiertoaika", k.OstovelkaKierto.ToString("N0") & " vrk", If(k.OstovelkaKierto <= 30, 2, If(k.OstovelkaKierto <= 50, 1, 0)), "Normaali ≤30 vrk | Yli 50 vrk = heikko maksuvalmius"))
                l.Add(New BscMittari("Myyntikate (prosessitehokkuus)", k.KatePros.ToString("N1") & " %", If(k.KatePros >= 65, 2, If(k.KatePros >= 55, 1, 0)), "Korkea kate = raaka-aineet ja reseptiikka kunnossa"))
                ' This row depends only on AnniskeluOikeus: green with a licence, yellow without.
                l.Add(New BscMittari("Lisätulovirrat", If(k.AnniskeluOikeus, "Anniskelu + tilaukset", "Ei anniskelua — tilaukset käytössä"), If(k.AnniskeluOikeus, 2, 1), "Monipuolinen myynti vähentää kausivaihtelun riskiä"))
            Case Else  ' Oppiminen & kasvu
                l.Add(New BscMittari("Henkilöstön viihtyvyys (ka)", CInt(k.AverageWellbeing) & " / 100", If(k.AverageWellbeing >= VIIHTYVYYS_HAITTA_RAJA, 2, If(k.AverageWellbeing >= 50, 1, 0)), "Hyvä ≥70 | Riski alle 50 → irtisanoutumiset"))
                l.Add(New BscMittari("Hygieniaindeksi (ka)", CInt(k.HygieniaKeski) & " / 100", If(k.HygieniaKeski >= 75, 2, If(k.HygieniaKeski >= 55, 1, 0)), "Priima ≥85 | Puutteita <70 | Hygieniariski <55"))
                Dim kv As String, f = 0
                ' The stage light is set by the card's year. Year 1 is yellow, years 2 and 3 turn
                ' green from reputation 65, and year 4 turns green with a profit. Year 5 is green
                ' only with both a profit and positive equity, and red otherwise. Any other year
                ' is yellow.
                Select Case k.Year
                    Case 1 : kv = "Perustamisvuosi — oppimiskäyrä" : f = 1
                    Case 2, 3 : kv = "Kanta-asiakaskunta rakentuu" : f = If(k.MaineKeski >= 65, 2, 1)
                    Case 4 : kv = "Vakiintumisvaihe — laajentaminen?" : f = If(k.TulosVuosi > 0, 2, 1)
                    Case 5 : kv = "Kypsyysvaihe — jatkuvuus varmistettava" : f = If(k.TulosVuosi > 0 AndAlso k.OmaPaaoma > 0, 2, 0)
                    Case Else : kv = "—" : f = 1
                End Select
                l.Add(New BscMittari("Kehitysvaihe", kv, f, ""))
                ' Loyalty at 1.1 or above is green and from 0.95 yellow, e.g. 1.02 shows 1.02×
                ' with a yellow light.
                l.Add(New BscMittari("Kanta-asiakaskerroin", k.KantaAsiakasKerroin.ToString("N2") & "×", If(k.KantaAsiakasKerroin >= 1.1, 2, If(k.KantaAsiakasKerroin >= 0.95, 1, 0)), "Yli 1.0 = asiakaskunta kasvaa | Alle 0.95 = kutistuu"))
        End Select
        Return l
    End Function

    ' =========================================================================
    ' TIETORAKENTEET
    ' =========================================================================

    Public Structure AikajanaTapahtuma
        ''' <summary>
        ''' A timeline entry that starts at round StartMonth, optionally lasts KestoKk rounds, and
        ''' applies only in the calendar months whose bits are set in KuukausiMaski.
        ''' </summary>
        Public Tunniste As String
        Public Nimi As String
        Public Kind As Integer
        Public StartMonth As Integer
        Public KestoKk As Integer
        Public KuukausiMaski As Integer
        Public KausiVaikutus As Double

        Public Function Aktiivinen(kierrosNro As Integer, kuukausi As Integer) As Boolean
            ' The start round counts as active and the end is exclusive: StartMonth 13 with
            ' KestoKk 6 is active in rounds 13 to 18, and KestoKk 0 or less never ends. Month m is
            ' bit m − 1 of the mask, so month 12 checks bit 11, and a mask of 0 allows every
            ' month.
            If kierrosNro < StartMonth Then
                Return False
            ElseIf KestoKk > 0 AndAlso kierrosNro >= StartMonth + KestoKk Then
                Return False
            ElseIf KuukausiMaski <> 0 AndAlso (KuukausiMaski And (1 << (kuukausi - 1))) = 0 Then
                Return False
            Else
                Return True
            End If
        End Function

        Public ReadOnly Property LoppuKk As Integer
            Get
                ' 0 means open-ended; otherwise this is the last active round, 18 in the example
                ' above.
                If KestoKk <= 0 Then Return 0
                Return StartMonth + KestoKk - 1
            End Get
        End Property
    End Structure

    Public Structure EnnusteKuukausi
        Public Kierros As Integer
        Public Year As Integer
        Public Month As Integer
        Public RevenueEur As Double
        Public KulutEur As Double
        Public TulosEur As Double
        Public KassaLopussa As Double
        Public Minimi As Double
        Public InvestoinnitEur As Double
        Public OmaPaaoma As Double
        Public RaakaAineEur As Double
        Public HenkilostoEur As Double
        Public RentEur As Double
        Public MuutKulutEur As Double

        Public ReadOnly Property Vaje As Double
            Get
                ' Positive when the month ends below Minimi, e.g. a minimum of 5 000 with 3 200 in
                ' cash gives 1 800; a negative value is headroom.
                Return Minimi - KassaLopussa
            End Get
        End Property
    End Structure

    Public Structure Kulurakenne
        ''' <summary>
        ''' Revenue and four cost rows over Months months, accumulated with Lisaa and read as shares
        ''' of revenue.
        ''' </summary>
        Public Months As Integer
        Public RevenueEur As Double
        Public RaakaAineEur As Double
        Public HenkilostoEur As Double
        Public RentEur As Double
        Public MuutKulutEur As Double

        Public ReadOnly Property KayttokateEur As Double
            Get
                ' Revenue left after all four cost rows; negative when costs exceed revenue.
                Return RevenueEur - RaakaAineEur - HenkilostoEur - RentEur - MuutKulutEur
            End Get
        End Property

        Public Function GetCostByRow(rivi As Integer) As Double
            ' Rows 0 to 3 map to the four costs; any other row, negatives included, returns
            ' MuutKulutEur.
            Select Case rivi
                Case 0 : Return RaakaAineEur
                Case 1 : Return HenkilostoEur
                Case 2 : Return RentEur
                Case Else : Return MuutKulutEur
            End Select
        End Function

        Public Function Osuus(rivi As Integer) As Double
            ' Not (x > 0) also catches NaN, so zero, negative or undefined revenue gives a share
            ' of 0; otherwise rent 4 000 on revenue 40 000 gives 0.1.
            If Not (RevenueEur > 0) Then Return 0.0
            Return GetCostByRow(rivi) / RevenueEur
        End Function

        Public ReadOnly Property KateOsuus As Double
            Get
                If Not (RevenueEur > 0) Then Return 0.0
                Return KayttokateEur / RevenueEur
            End Get
        End Property

        Public Sub Lisaa(k As Kulurakenne)
            ' As a structure method this changes the instance it is called on, so calling it on a
            ' copy, such as a value read from a property, leaves the original unchanged.
            Months += k.Months
            RevenueEur += k.RevenueEur
            RaakaAineEur += k.RaakaAineEur
            HenkilostoEur += k.HenkilostoEur
            RentEur += k.RentEur
            MuutKulutEur += k.MuutKulutEur
        End Sub
    End Structure

    Public Structure Tuloskortti
        ''' <summary>
        ''' One year's scorecard as filled by LaskeTuloskortti; each of the four light fields holds
        ''' 0, 1 or 2.
        ''' </summary>
        Public Year As Integer
        Public Laskettu As Date
        Public OhjelmaVersio As String
        Public JalkikateenLaskettu As Boolean
        Public ToimintakieltoKk As Integer
        Public RevenueYear As Double
        Public TulosVuosi As Double
        Public KatePros As Double
        Public LiikevoittoPros As Double
        Public OmaPaaoma As Double
        Public OmaPaaomaNegKk As Integer
        Public TappiollisiaKk As Integer
        Public MaineKeski As Double
        Public MaineMuutos As Double
        Public AsiakasMaaraKeski As Double
        Public AnniskeluOikeus As Boolean
        Public AnniskeluMarkkinointi As Integer
        Public HavikkiKeski As Double
        Public OstovelkaKierto As Double
        Public AverageWellbeing As Double
        Public HygieniaKeski As Double
        Public KantaAsiakasKerroin As Double
        Public TalousValo As Integer
        Public AsiakasValo As Integer
        Public ProsessitValo As Integer
        Public OppiminenValo As Integer
        Public KokonaisPisteet As Integer
        Public Kokonaistila As Integer
        Public TalousNeuvot As String
        Public AsiakasNeuvot As String
        Public ProsessitNeuvot As String
        Public OppiminenNeuvot As String

        Public Function Valo(nakokulma As Integer) As Integer
            ' Indexes 0 to 2 pick finance, customer and process, and every other value picks
            ' learning, the same mapping BscMittarit uses.
            Select Case nakokulma
                Case 0 : Return TalousValo
                Case 1 : Return AsiakasValo
                Case 2 : Return ProsessitValo
                Case Else : Return OppiminenValo
            End Select
        End Function

        Public Function AdviceByView(nakokulma As Integer) As String
            ' Same perspective mapping as Valo, returning the advice text built with that light.
            Select Case nakokulma
                Case 0 : Return TalousNeuvot
                Case 1 : Return AsiakasNeuvot
                Case 2 : Return ProsessitNeuvot
                Case Else : Return OppiminenNeuvot
            End Select
        End Function
    End Structure

    Public Structure BscMittari
        Public Nimi As String
        Public Arvo As String
        Public Valo As Integer
        Public Guidance As String

        Public Sub New(nimi As String, arvo As String, valo As Integer, ohje As String)
            ' Me is needed because Visual Basic ignores case, so the parameters nimi, arvo and
            ' valo hide the fields of the same name.
            Me.Nimi = nimi
            Me.Arvo = arvo
            Me.Valo = valo
            Me.Guidance = ohje
        End Sub
    End Structure

    Public Structure Investointi
        ''' <summary>
        ''' LaskeTuloskortti reads AnniskeluTaso from the entry InvestoinninIndeksi picks as a past
        ''' year's marketing level.
        ''' </summary>
        Public Kind As Integer
        Public Kierros As Integer
        Public Hinta As Double
        Public PoistoKk As Integer
        Public AnniskeluTaso As Integer
        Public ExpensePart As Double
    End Structure

    Public Structure InvestointiKohde
        Public Kind As Integer
        Public Nimi As String
        Public Hinta As Double
        Public PoistoKk As Integer
        Public Vaikutus As String
        Public Ajoitus As String
    End Structure

    Public Structure KannattavuusArvio
        Public Taso As KannattavuusTaso
        Public Title As String
        Public Selitys As String
        Public PaasyyRivi As Integer
        Public Rakenne As Kulurakenne
    End Structure

    Public Enum KannattavuusTaso As Integer
        EiTietoa = -1
        Vihrea = 0
        Keltainen = 1
        Punainen = 2
        Sininen = 3
    End Enum

    Public Structure KonseptiProfiili
        Public Nimi As String
        Public Keskiostos As Double
        Public KeskiostosMin As Double
        Public KeskiostosMax As Double
        Public AukioloTunnit As Double
        Public AukioloPaivatVk As Integer
        Public ValmisteluTunnit As Double
        Public Kierrot As Double
        Public MaxKierrot As Double
        Public SaliNormi As Double
        Public KeittioNormi As Double
        Public SaliPaikkaaHlo As Double
        Public KeittioPaikkaaHlo As Double
        Public BaariOsuus As Double
        Public BaariMinimi As Double
        Public Jousto As Double
        Public OstovoimaViite As Double
        Public Rakenne As MyyntiRakenne
    End Structure

    Public Structure KuljetusLaskelma
        Public Aktiivinen As Boolean
        Public Tilaukset As Integer
        Public SalesEur As Double
        Public RevenueEur As Double
        Public RaakaAineEur As Double
        Public KateEur As Double
        Public KomissioEur As Double
        Public PakkausEur As Double
        Public LogistiikkaEur As Double
        Public MuutEur As Double
        Public KulutEur As Double
        Public TulosEur As Double
        Public SiirtyneetSalista As Double
        Public SaliAsiakkaat As Double
        Public SaliMenetys As Double
        Public SaliMenetysKateEur As Double
        Public NettoEur As Double
        Public KeittionKuormitus As Double
        Public PalvelutasoHaitta As Double
        Public MaineHaitta As Double
        Public Saamiset As Double
        Public TyoTunnit As Double
        Public LaborEur As Double
    End Structure

    Public Structure PeliTila
        ''' <summary>
        ''' The full game state. As a structure it is copied on assignment, which is why
        ''' PaivitaTuloskortit takes it ByRef; its array fields are copied as references, so a copy
        ''' still shares KuukausiHistoria.
        ''' </summary>
        Public Perustiedot As RavintolaPerustiedot
        Public Sijainti As SijaintiProfiili
        Public Myyntirakenne As MyyntiRakenne
        Public Kuljetus As KuljetusSopimus
        Public Vuorolista As VuorolistaTiedot
        ''' <summary>
        ''' 60 slots, index (vuosi - 1) * 12 + kuukausi - 1. Vuosi = 0 marks an unplayed slot.
        ''' </summary>
        Public KuukausiHistoria As KuukausiTila()
        Public Investoinnit As Investointi()
        ''' <summary>
        ''' PaivitaTuloskortit keeps these sorted by Year and adds a year only when no card for it
        ''' exists.
        ''' </summary>
        Public Tuloskortit As Tuloskortti()
        Public Keskiostos As Double
        Public KassaYhteensa As Double
        Public MaineIndeksi As Double
        Public Palvelutaso As Double
        Public HygieniaIndeksi As Double
        Public HenkilostoViihtyisyys As Double
        Public KantaAsiakasKerroin As Double
        ''' <summary>
        ''' LaskeTuloskortti copies the live equity and the negative-month run onto a card only when
        ''' the card is for the year just finished.
        ''' </summary>
        Public OmaPaaoma As Double
        Public VierasPaaoma As Double
        Public Ostovelat As Double
        Public KuljetusHinnanKorotus As Double
        Public KuljetusSaamiset As Double
        Public PuskuriSuositusAlussa As Double
        Public AktiivinenVuosi As Integer
        Public AktiivinenKuukausi As Integer
        Public AnniskeluMarkkinointi As Integer
        Public OmaPaaomaNegKk As Integer
        Public KuljetusPaivat As Integer
        Public KuljetusAktiivisiaKk As Integer
        Public KuljetusTaukoKk As Integer
        Public ToimintakieltoKk As Integer
        Public ToimintakieltojaYhteensa As Integer
        Public HygieniaHeikkoKk As Integer
        Public LisalainojaMyonnetty As Integer
        Public PaaomalainojaSaatu As Integer
        ''' <summary>
        ''' Together with AnniskeluMarkkinointi, this is also the fallback for past-year cards when
        ''' Investoinnit is Nothing.
        ''' </summary>
        Public AnniskeluOikeus As Boolean
        Public KaupparekisteriIlmoitettu As Boolean
        Public VuorolistaKaytossa As Boolean
        Public KuljetusKaytossa As Boolean
        Public KuljetusKayttoonottoMaksettu As Boolean
        Public KuljetusAlustaLopettanut As Boolean
        Public LahtoasetelmaMuutettu As Boolean
        Public LahtoasetelmaNimi As String
        Public LahtoasetelmaTunniste As String
    End Structure

    Public Structure RavintolaPerustiedot
        Public Nimi As String
        Public Konsepti As String
        Public AsiakaspaikatSisalla As Integer
        Public AsiakaspaikatTerassi As Integer
        Public AukioloPaivatVk As Integer
        Public LainanTakaisinmaksuKk As Integer
        Public AukioloTunnitPv As Double
        Public Vuokra As Double
        Public AlkupaaomaMaara As Double
        Public LainanMaara As Double
        Public LainanKorko As Double
        Public PalkkaYhteensa As Double
        Public TuntityontekijatKk As Double
        Public YEL As Double
        Public EnergiaJaMuut As Double
        Public OmavalvontaBudjetti As Double
    End Structure

    ''' <summary>
    ''' One played month, written by AjaKuukausiKierros.
    ''' </summary>
    Public Structure KuukausiTila
        ''' <summary>
        ''' Compared with the card's year, so a slot whose Vuosi is 0 or another year is left out of
        ''' that year's totals.
        ''' </summary>
        Public Vuosi As Integer
        Public Kuukausi As Integer
        Public AsiakasMaaraKk As Integer
        Public HalytysTaso As Integer
        Public HygieniaHeikkoKk As Integer
        Public KuljetusTilaukset As Integer
        Public KuljetusSaliMenetys As Integer
        Public PullonkaulaRooli As Integer
        Public Toimintakielto As Boolean
        Public ToimintakieltoAlkaa As Boolean
        ''' <summary>
        ''' "priima", "kunnossa", "puutteita" or "heikko".
        ''' </summary>
        Public HygieniaTulos As String
        Public AlkoholiLVEur As Double
        Public AnniskeluMenetettyMyyntiEur As Double
        Public AnniskeluTuottoLisa As Double
        Public AnniskeluValvontamaksuEur As Double
        Public HavikkiEur As Double
        Public HavikkiProsentti As Double
        Public HenkilostoMitoitus As Double
        Public HenkilostoViihtyisyys As Double
        Public HygieniaIndeksi As Double
        Public InvestoinnitEur As Double
        Public InvestointiKulutEur As Double
        Public KassaAlussa As Double
        Public KassaLopussa As Double
        Public KeittionKuormitus As Double
        Public KeskiostosEur As Double
        Public KiinteätKulutEur As Double
        Public KuljetusKateEur As Double
        Public KuljetusKomissioEur As Double
        Public KuljetusKulutEur As Double
        Public KuljetusLVEur As Double
        Public KuljetusMyyntiEur As Double
        Public KuljetusNettoEur As Double
        Public KuljetusSaamisetLopussa As Double
        Public KuljetusSaliMenetysKateEur As Double
        Public KuljetusTulosEur As Double
        Public KuljetusTyoEur As Double
        ''' <summary>
        ''' A negative value counts the month as a loss on the year's card.
        ''' </summary>
        Public KuukausiTulosEur As Double
        Public LainanLyhennysEur As Double
        Public LiikevaihtoBrutto As Double
        Public LomaTunnit As Double
        Public LomarahaEur As Double
        Public MaineIndeksi As Double
        Public MuutKulutEur As Double
        Public MyyntiEur As Double
        Public MyyntiKateEur As Double
        ''' <summary>
        ''' Read at a year's last slot for a past year's equity, and walked backwards for its
        ''' negative-equity run.
        ''' </summary>
        Public OmaPaaomaKk As Double
        Public OstovelatLopussa As Double
        Public OstovelkienKiertoVrk As Double
        Public Palvelutaso As Double
        Public PoistotEur As Double
        Public PuhdasAlkoholiLitrat As Double
        Public TuntityoTunnit As Double
        Public VierasPaaomaLopussa As Double
        Public VuoroMitoitus As Double
        Public VuoroPalkatEur As Double
        Public VuoroTarjontaTunnit As Double
        Public VuoroTarveTunnit As Double
        Public VuoroTuntityoEur As Double
    End Structure

    Public Structure SijaintiProfiili
        ''' <summary>
        ''' "kantakaupunki", "kauppakeskus_iso", "kauppakeskus_lahio", "toimisto" or "lahio".
        ''' </summary>
        Public Tyyppi As String
        Public OleskeluPotentiaali As Double
        Public AnkkuriTeatteri As Boolean
        Public AnkkuriKeikkapaikka As Boolean
        Public AnkkuriYliopisto As Boolean
        Public AnkkuriTyonantaja As Boolean
        Public AnkkuriTuristi As Boolean
        Public AnkkuriTerassi As Boolean
        Public AnkkuriJoulumarkkinat As Boolean
        Public AnkkuriUrheiluareena As Boolean
        Public HairioRemontti As Boolean
        Public HairioKatutyot As Boolean
        Public HairioAnkkuriSuljettu As Boolean
        Public HairioKilpailija As Boolean
        Public HairioRaitiotie As Boolean

        ''' <summary>
        ''' The location's seasonal demand in round 1–60. Summer holidays go to the rounds where
        ''' it is lowest.
        ''' </summary>
        Public Function KorkeaKysyntä(kierros As Integer) As Double
            ' Round 1 to 60 is split into year and month before LaskeKausiKerroin is called, e.g.
            ' round 25 gives year 3, month 1.
            Return LaskeKausiKerroin(Me, (kierros - 1) \ 12 + 1, (kierros - 1) Mod 12 + 1)
        End Function

        ''' <summary>
        ''' The same demand, read when the rest of the holidays go to the quietest round.
        ''' </summary>
        Public Function HiljainenKysyntä(kierros As Integer) As Double
            ' Returns the same value as KorkeaKysyntä for the same round.
            Return KorkeaKysyntä(kierros)
        End Function
    End Structure

    Public Structure VuorolistaTiedot
        ''' <summary>
        ''' Full-time staff by role: 0 kitchen, 1 floor, 2 bar, 3 supervisor. Nothing means no
        ''' roster.
        ''' </summary>
        Public Kokoaikaiset As Integer()
        ''' <summary>
        ''' 240 slots, index rooli * 60 + kierros - 1.
        ''' </summary>
        Public LomaPaivat As Double()
        Public Palkkataso As Double
        ''' <summary>
        ''' -1 follows the recommendation.
        ''' </summary>
        Public TuntityoTunnit As Double
        Public SeuraaSuositusta As Boolean
    End Structure

    ''' <summary>
    ''' Shares and margins are per cent, and the six shares sum to 100.
    ''' </summary>
    Public Structure MyyntiRakenne
        ''' <summary>
        ''' BscAsiakasNeuvot passes this to OnLuvanvaraisia and LupavaatimusTeksti when the card has
        ''' no licence.
        ''' </summary>
        Public RuokaOsuus As Double
        Public AlkoholiOsuus As Double
        Public OlutSiideriOsuus As Double
        Public ViiniOsuus As Double
        Public KahviVesiOsuus As Double
        Public MuuOsuus As Double
        Public RuokaKate As Double
        Public AlkoholiKate As Double
        Public OlutKate As Double
        Public ViiniKate As Double
        Public KahviKate As Double
        Public MuuKate As Double
    End Structure

    Public Structure KuljetusSopimus
        ''' <summary>
        ''' One of the KULJETUS_* models, 0 for none.
        ''' </summary>
        Public Malli As Integer
        Public TilauksiaPaivassa As Double
        Public TilausKeskiostos As Double
        Public PakkausKulu As Double
        Public KannibalisaatioProsentti As Double
        Public HinnanKorotusProsentti As Double
        Public TilitysviiveVrk As Double
        Public KomissioProsentti As Double
        Public NakyvyysProsentti As Double
        Public KuljetusKuluTilaus As Double
        Public ToimitusmaksuTulo As Double
        Public OmaKuljetusKiinteaKk As Double
        Public MaksuliikenneProsentti As Double
        Public KuukausiMaksu As Double
        Public KayttoonottoMaksu As Double
    End Structure

    ''' <summary>
    ''' Built by LaskeVuorot and not saved. The arrays hold one value per role.
    ''' </summary>
    Public Structure VuoroLaskelma
        Public Tarve As Double()
        Public Tarjonta As Double()
        Public TuntityoRooleittain As Double()
        Public LomaTunnit As Double()
        Public KokoaikaisetBrutto As Double
        Public Lomaraha As Double
        Public TuntityoBrutto As Double
        Public TuntityoTunnit As Double
        Public Mitoitus As Double
        Public EsimiesKattavuus As Double
        Public VuoroKapasiteetti As Double
        Public PullonkaulaRooli As Integer
        Public SaliHoitaaBaarin As Boolean
    End Structure

    Public Structure MaineErittely
        Public Palvelu As Double
        Public Hygienia As Double
        Public Viihtyvyys As Double
        Public Hinta As Double
        Public Tavoite As Double
    End Structure

    ''' <summary>
    ''' The engine and the timeline name the same kinds differently, so each value has both names.
    ''' </summary>
    Public Enum InvestointiTyyppi As Integer
        ''' <summary>
        ''' Because pairs of names share one underlying value, converting such a value back to a
        ''' name can give either name.
        ''' </summary>
        Jattiperunapannu = INV_KEITTIOLAITE
        Terassi = INV_TERASSIKALUSTEET
        Markkinointikampanja = INV_SOMEKAMPANJA
        Lasielementti = INV_SOMEKAMPANJA
        Remontti = INV_SISUSTUS
        Anniskeluoikeudet = INV_ANNISKELU
        Anniskelulupareservi = INV_ANNISKELU
    End Enum

    Public Enum TapahtumaLaji As Integer
        IkiAikainen = AIKAJANA_PYSYVA
        TalviAjaTokaisee = AIKAJANA_TOISTUVA
    End Enum

    Public Enum ToimitusMalli As Integer
        EiKuljetusta = KULJETUS_EI
    End Enum

End Module
