' Draws a two-page A4 report from a RaporttiSisalto, using the drawing helpers of the A4Piirtaja
' base class. The constructor caches the game state and its month history, and picks the one
' accent colour that every banner, card header and section title uses. Sivu1 stacks its sections
' from top to bottom with a running y cursor. Each block either returns its own height or advances
' y by a fixed amount, and the two text boxes take whatever space is left down to the bottom limit
' of 1079. Sivu2 searches for the largest font size at which both text columns fit, with or
' without a notes area. Most helpers read the shared historia array through Kuukaudet or
' CalcEngine.LaskeVuosiYhteenveto, so their year numbering agrees.
Imports System.Drawing.Drawing2D
Imports System.Text

''' <summary>
''' Piirtää raportin kahdelle A4-sivulle.
''' Sivu 1: tulos, lähtötilanne, vuosientaulukko, kaaviot.
''' Sivu 2: tiivis osioteksti tekstiarvioineen ja oppilaan omat muistiinpanot.
''' </summary>
Friend Class RaporttiPiirtaja
    Inherits A4Piirtaja

    ''' <summary>
    ''' Width of one column in the side-by-side layouts on both pages; the second column always
    ''' starts SARAKE + 14 to the right of Margin. SarakeKorkeus measures with this width, so
    ''' PiirraSarake must be given the same width for the measured heights to match what is drawn.
    ''' </summary>
    Private Const SARAKE As Single = 360.5F
    ''' <summary>
    ''' The report content; the constructor reads the game state, flags and texts from it.
    ''' </summary>
    Private ReadOnly s As RaporttiSisalto
    ''' <summary>
    ''' Shortcut to s.Peli, used by the starting-situation rows, the development-chart legend and
    ''' the observations text.
    ''' </summary>
    Private ReadOnly p As CalcEngine.PeliTila
    ''' <summary>
    ''' Accent colour for banners, card headers and section titles on both pages, fixed once in the
    ''' constructor.
    ''' </summary>
    Private ReadOnly paaVari As Color
    ''' <summary>
    ''' Month history of the game; the constructor guarantees it is never Nothing.
    ''' </summary>
    Private ReadOnly historia As CalcEngine.KuukausiTila()

    Public Sub New(g As Graphics, s As RaporttiSisalto)
        MyBase.New(g)
        Me.s = s
        Me.p = s.Peli
        Lahtoasetelma.AlatunnisteOsat(s.Peli, Me.LahtoasetelmaNimi, Me.LahtoasetelmaLoppu)
        ' Falling back to an empty array lets every later Where, Count and Length call run
        ' unchanged when the game has no history; the report then shows unplayed years and an
        ' empty cash chart.
        Me.historia = If(s.Peli.KuukausiHistoria, System.Array.Empty(Of CalcEngine.KuukausiTila)())
        ' Keskeytetty is checked before Onnistui, so an interrupted game gets the first colour
        ' whatever its outcome. A finished game gets the second colour on success and the third
        ' otherwise.
        Me.paaVari = If(s.Keskeytetty, Color.FromArgb(40, 60, 95),
                       If(s.Onnistui, Color.FromArgb(25, 80, 40), Color.FromArgb(100, 25, 25)))
    End Sub

    ' ════════════════════════════════════════════════════
    ' SIVU 1  — tulossivu
    ' ════════════════════════════════════════════════════
    Public Sub Sivu1()
        ' Running vertical cursor; every section below is placed at y and then advances it.
        Dim y As Single = Margin

        ' Tulosbanneri
        Tayta(New RectangleF(Margin, y, PageWidth, 86), paaVari)
        ' The banner texts sit at fixed offsets inside the 86-unit banner. The title and subtitle
        ' are cut to 515 units so they end before the score box, which starts at x 591.
        Kirjoita("RAVINTOLASIMULAATIO 2026  ·  TULOSRAPORTTI", GetFont(7, FontStyle.Bold, False), HimmeaValkoinen, Margin + 14, y + 11)
        Kirjoita(Lyhenna(s.Otsikko, GetFont(15, FontStyle.Bold, False), 515), GetFont(15, FontStyle.Bold, False), Color.White, Margin + 14, y + 25)
        Dim alaotsikko As String = p.Perustiedot.Nimi & "  |  " & p.Perustiedot.Konsepti & "  |  " & A4Piirtaja.SijaintiNimi(p.Sijainti.Tyyppi)
        Kirjoita(Lyhenna(alaotsikko, GetFont(8.5F, FontStyle.Regular, False), 515), GetFont(8.5F, FontStyle.Regular, False), HimmeaValkoinen, Margin + 14, y + 59)
        ' Pistelaatikko
        Dim pistR As New RectangleF(591, y + 10, 178, 66)
        ' The alpha value of 40 makes this a translucent white overlay, so the accent colour still
        ' shows through the score box.
        Tayta(pistR, Color.FromArgb(40, 255, 255, 255))
        Dim keskiX As Single = pistR.X + pistR.Width / 2
        KirjoitaKeskelle("KOKONAISPISTEET", GetFont(6, FontStyle.Bold, False), HimmeaValkoinen, keskiX, pistR.Y + 5)
        KirjoitaKeskelle(s.Pisteet & " / 100", GetFont(17, FontStyle.Bold, False), Color.White, keskiX, pistR.Y + 13)
        ' Splits the score text at the first " — " into at most two parts. For example, "Hyvä —
        ' kannattava" gives a bold first line "Hyvä" and a lighter second line "kannattava". Text
        ' without the separator gives only the first line.
        Dim pt() As String = s.PisteTeksti.Split(New String() {" — "}, 2, StringSplitOptions.None)
        KirjoitaKeskelle(Lyhenna(pt(0), GetFont(6.5F, FontStyle.Bold, False), pistR.Width - 8), GetFont(6.5F, FontStyle.Bold, False), Color.White, keskiX, pistR.Y + 44)
        If pt.Length > 1 Then KirjoitaKeskelle(Lyhenna(pt(1), GetFont(6, FontStyle.Regular, False), pistR.Width - 8), GetFont(6, FontStyle.Regular, False), HimmeaValkoinen, keskiX, pistR.Y + 54)
        ' Banner height 86 plus an 8-unit gap.
        y += 94

        ' Opiskelijatietorivi
        Reunus(New RectangleF(Margin, y, PageWidth, 24), ViivaVari, 0.8F)
        ' Each InfoKentta returns its right edge, so the fields follow each other: 54 + 232 = 286,
        ' + 178 = 464, + 142 = 606. The last field takes the rest up to 781, here 781 − 606 − 4 =
        ' 171.
        Dim x As Single = 54
        x = InfoKentta("Tekijä:", s.Tekija, x, y, 232)
        x = InfoKentta("Ryhmä / kurssi:", s.Ryhma, x, y, 178)
        x = InfoKentta("Päivämäärä:", Date.Now.ToString("d.M.yyyy"), x, y, 142)
        InfoKentta("Pelattu:", PelatutKuukaudet() & " / 60 kk", x, y, 781 - x - 4)
        y += 36

        ' Avainluvut + lähtötilanne rinnakkain
        Dim lt As List(Of RaporttiRivi) = LahtotilanneRivit()
        ' Both cards get the same row count, so they end at the same height. The shorter list is
        ' padded with empty striped rows.
        Dim rm As Integer = Math.Max(s.Tunnusluvut.Count, lt.Count)
        Dim k1 As Single = Kortti(Margin, y, SARAKE, "Kokonaistulos", s.Tunnusluvut, rm)
        Kortti(Margin + SARAKE + 14, y, SARAKE, "Lähtötilanne ja valinnat", lt, rm)
        ' Only k1 is needed because the two cards are equally tall.
        y += k1 + 14

        ' VuosiTaulukko returns its full height, including the title and any footnote.
        y += VuosiTaulukko(y) + 12
        PalkkiKaavio(Margin, y, SARAKE, 172)
        KassaKaavio(Margin + SARAKE + 14, y, SARAKE, 172)
        ' Chart height 172 plus a 14-unit gap.
        y += 186

        KehitysKaavio(Margin, y, PageWidth, 168)
        y += 180

        ' Whatever is left down to the bottom limit goes to the two text boxes. TekstiLaatikko
        ' draws nothing if this is under 30.
        Dim tilaLoppuun As Single = 1079 - y
        TekstiLaatikko("Kriittiset hetket", s.KriittisetHetket, Margin, y, SARAKE, tilaLoppuun)
        TekstiLaatikko("Huomiot", Huomiot(), Margin + SARAKE + 14, y, SARAKE, tilaLoppuun)

        Alatunniste(1, 2)
    End Sub

    ''' <summary>
    ''' Draws a grey label followed by its bold value, 5 units after the label's measured width.
    ''' When the value is empty or whitespace, a blank underline is drawn in its place so it can be
    ''' filled in by hand. Returns x + leveys, the start of the next field.
    ''' </summary>
    Private Function InfoKentta(otsikko As String, arvo As String, x As Single, y As Single, leveys As Single) As Single
        Kirjoita(otsikko, GetFont(7, FontStyle.Regular, False), HarmaaVari, x, y + 7)
        Dim ax As Single = x + Mittaa(otsikko, GetFont(7, FontStyle.Regular, False)) + 5
        If String.IsNullOrWhiteSpace(arvo) Then
            Viiva(ax, y + 17, x + leveys - 12, y + 17, HarmaaVari, 0.6F, False)
        Else
            ' The value is cut to the space left before the field's right edge, minus a 10-unit
            ' gap.
            Kirjoita(Lyhenna(arvo, GetFont(8, FontStyle.Bold, False), x + leveys - ax - 10), GetFont(8, FontStyle.Bold, False), TekstiVari, ax, y + 6)
        End If
        Return x + leveys
    End Function

    ''' <summary>Värillinen otsikko + vuorottain värjätyt tasavälit rivit. Palauttaa kokonaiskorkeuden.</summary>
    Private Function Kortti(x As Single, y As Single, w As Single, otsikko As String,
                            rivit As List(Of RaporttiRivi), rivimaara As Integer) As Single
        ' Header 20 plus 16.5 per row; for example, 12 rows give 20 + 198 = 218. The height
        ' depends on rivimaara, not on rivit.Count, so rows beyond the list stay empty.
        Dim h As Single = 20 + rivimaara * 16.5F
        Tayta(New RectangleF(x, y, w, 20), paaVari)
        Kirjoita(otsikko, GetFont(8.5F, FontStyle.Bold, False), Color.White, x + 8, y + 4)
        For i As Integer = 0 To rivimaara - 1
            Dim ry As Single = y + 20 + i * 16.5F
            ' Every second row is shaded, starting with the second.
            If i Mod 2 = 1 Then Tayta(New RectangleF(x, ry, w, 16.5F), VaaleaVari)
            If i < rivit.Count Then
                Dim rr As RaporttiRivi = rivit(i)
                ' The name may take at most 52 % of the card width, about 187 units at SARAKE. The
                ' value gets what remains after the name and 24 units of padding and gap, and is
                ' right-aligned 8 units from the edge.
                Dim nimiL As Single = Math.Min(Mittaa(rr.Nimi, GetFont(7.5F, FontStyle.Regular, False)), w * 0.52F)
                Kirjoita(Lyhenna(rr.Nimi, GetFont(7.5F, FontStyle.Regular, False), w * 0.52F), GetFont(7.5F, FontStyle.Regular, False), TekstiVari, x + 8, ry + 3.5F)
                Dim arvoLev As Single = w - 24 - nimiL
                KirjoitaOikealle(Lyhenna(rr.Arvo, GetFont(7.5F, FontStyle.Bold, False), arvoLev), GetFont(7.5F, FontStyle.Bold, False), rr.Vari, x + w - 8, ry + 3.5F)
            End If
        Next
        ' The border is drawn last so the header and shaded fills do not cover it.
        Reunus(New RectangleF(x, y, w, h), ViivaVari, 0.8F)
        Return h
    End Function

    ''' <summary>
    ''' Builds the rows of the starting-situation card in display order. Some rows are colour-coded
    ''' against thresholds, and the roster and investment rows are added only when that data exists.
    ''' </summary>
    Private Function LahtotilanneRivit() As List(Of RaporttiRivi)
        Dim rp As CalcEngine.RavintolaPerustiedot = p.Perustiedot
        Dim r As New List(Of RaporttiRivi)
        r.Add(New RaporttiRivi("Sijainti", A4Piirtaja.SijaintiNimi(p.Sijainti.Tyyppi), TekstiVari))
        Dim op As Double = p.Sijainti.OleskeluPotentiaali
        ' Colour bands: 60 or more is green, 35 to 59 is yellow, anything lower is red.
        r.Add(New RaporttiRivi("Oleskelupotentiaali", op.ToString("N0") & " / 100", If(op >= 60, Vihrea, If(op >= 35, Keltainen, Punainen))))
        r.Add(New RaporttiRivi("Asiakaspaikat", rp.AsiakaspaikatSisalla & " sisällä + " & rp.AsiakaspaikatTerassi & " terassilla", TekstiVari))
        r.Add(New RaporttiRivi("Oma alkupääoma", A4Piirtaja.Eur(rp.AlkupaaomaMaara), TekstiVari))
        Dim laina As Double = CalcEngine.AlkuperainenLaina(p)
        r.Add(New RaporttiRivi("Pankkilaina", If(laina > 0, A4Piirtaja.Eur(laina), "Ei lainaa"), TekstiVari))
        r.Add(New RaporttiRivi("Vuokra", A4Piirtaja.Eur(rp.Vuokra) & " / kk", TekstiVari))
        Dim palkat As Double = rp.PalkkaYhteensa + rp.TuntityontekijatKk
        Dim minimi As Double = CalcEngine.LaskeHenkilostoMinimiBrutto(rp, 9)
        ' Wages are compared with the staffing minimum for the seats. With a minimum of 10 000, 7
        ' 900 is red (below 80 %), 9 000 is yellow, and 10 000 or more uses the normal colour.
        r.Add(New RaporttiRivi("Palkat + tuntityö (viim. kk)", A4Piirtaja.Eur(palkat) & " / kk",
                               If(palkat < minimi * 0.8, Punainen, If(palkat < minimi, Keltainen, TekstiVari))))
        r.Add(New RaporttiRivi("Vähimmäistaso paikoille", "≥ " & A4Piirtaja.Eur(minimi) & " / kk", HarmaaVari))
        r.Add(New RaporttiRivi("Omavalvonta (viim. kk)", A4Piirtaja.Eur(rp.OmavalvontaBudjetti) & " / kk", TekstiVari))
        ' A YEL value of zero or less is shown as not paid, in red.
        r.Add(New RaporttiRivi("YEL", If(rp.YEL > 0, A4Piirtaja.Eur(rp.YEL) & " / kk", "Ei maksettu ✗"), If(rp.YEL > 0, TekstiVari, Punainen)))
        r.Add(New RaporttiRivi("Kotiinkuljetus", CalcEngine.ToimitusmalliNimi(p.Kuljetus.Malli), TekstiVari))
        ' Runs only when the roster is in use and its array exists. It reads the first four role
        ' indices, skips roles with zero full-time staff, and names each role with its ROOLI_NIMET
        ' entry in lower case.
        If p.VuorolistaKaytossa AndAlso p.Vuorolista.Kokoaikaiset IsNot Nothing Then
            Dim tyot As New List(Of String)
            For i As Integer = 0 To 3
                If p.Vuorolista.Kokoaikaiset(i) > 0 Then tyot.Add(CalcEngine.ROOLI_NIMET(i).ToLower() & " " & p.Vuorolista.Kokoaikaiset(i))
            Next
            r.Add(New RaporttiRivi("Henkilöstö (vuorolista)", "vakituiset: " & String.Join(", ", tyot), TekstiVari))
        End If
        If p.Investoinnit IsNot Nothing Then
            Dim pk As Integer = PelatutKuukaudet()
            ' Only investments whose Kierros falls within the months already played are counted.
            Dim sisa = p.Investoinnit.Where(Function(i) i.Kierros <= pk).ToList()
            If sisa.Count > 0 Then
                Dim poistotSisa As Double = 0
                ' Depreciation is summed month by month from month 1 to the number of played
                ' months.
                For k As Integer = 1 To pk : poistotSisa += CalcEngine.LaskePoistot(p, k) : Next
                r.Add(New RaporttiRivi("Investoinnit ja kampanjat",
                    sisa.Count & " kpl, " & A4Piirtaja.Eur(sisa.Sum(Function(i) i.Hinta)) & " (poistot " & A4Piirtaja.Eur(poistotSisa) & ")", TekstiVari))
            End If
        End If
        Return r
    End Function

    ''' <summary>Vuodet riveiksi: lihavoitu yhteensä-rivi alimpana.</summary>
    Private Function VuosiTaulukko(y0 As Single) As Single
        ' Draws the yearly table: a title, a header row, one row per year 1–5 and a bold totals
        ' row. Returns the height used from y0.
        Dim y As Single = y0
        OsioOtsikko("Vuodet lukuina", Margin, y)
        y += 16
        Dim otsikot() As String = {"Vuosi", "Kk", "Liikevaihto", "Käyttökate", "Käyttökate-%", "Asiakkaita/kk", "Maine", "Hygienia", "Viihtyvyys", "Kassa lopussa"}
        ' Column widths matching the headers above; together they span 731 units.
        Dim leveys() As Single = {62, 34, 84, 80, 94, 84, 50, 64, 72, 107}
        Tayta(New RectangleF(Margin, y, PageWidth, 18), Color.FromArgb(228, 232, 237))
        Dim x As Single = Margin
        For i As Integer = 0 To otsikot.Length - 1
            ' The first column is left-aligned; all the others are right-aligned 8 units inside
            ' their column's right edge.
            If i = 0 Then Kirjoita(otsikot(i), GetFont(7, FontStyle.Bold, False), TekstiVari, x + 8, y + 4) _
            Else KirjoitaOikealle(otsikot(i), GetFont(7, FontStyle.Bold, False), TekstiVari, x + leveys(i) - 8, y + 4)
            x += leveys(i)
        Next
        y += 18

        ' Running totals for the totals row, plus the last played month, whose indices and cash
        ' represent the end of the game.
        Dim lv0 As Double = 0, kate0 As Double = 0, kk0 As Integer = 0
        Dim asiakasSumma0 As Double = 0, kieltoKk0 As Integer = 0
        Dim viim As New CalcEngine.KuukausiTila, onViim As Boolean = False

        For vv As Integer = 1 To 5
            Dim kk = Kuukaudet(vv)
            ' Even-numbered years are shaded so the rows alternate.
            If vv Mod 2 = 0 Then Tayta(New RectangleF(Margin, y, PageWidth, 16.5F), VaaleaVari)
            Dim solut(9) As String, varit(9) As Color
            ' Cells default to "—", so columns left unset for a year still show a dash.
            For i As Integer = 0 To 9 : varit(i) = TekstiVari : solut(i) = "—" : Next
            solut(0) = "Vuosi " & vv
            If kk.Count = 0 Then
                ' A year with no months is greyed out across all columns and marked as not played.
                For i As Integer = 0 To 9 : varit(i) = Color.FromArgb(170, 170, 175) : Next
                solut(1) = "ei pelattu"
            Else
                Dim yh = CalcEngine.LaskeVuosiYhteenveto(historia, vv)
                Dim lv As Double = yh("LVVuosi"), kate As Double = yh("TulosVuosi")
                Dim kieltoKk As Integer = CInt(yh("ToimintakieltoKk"))
                Dim loppu As CalcEngine.KuukausiTila = kk.Last()
                Dim asiakasKk As Double = kk.Average(Function(k) k.AsiakasMaaraKk)
                ' An asterisk on the month count marks a year with closure months; the footnote
                ' below explains it.
                solut(1) = kk.Count.ToString & If(kieltoKk > 0, "*", "")
                solut(2) = A4Piirtaja.Keur(lv, False)
                solut(3) = A4Piirtaja.Keur(kate, True) : varit(3) = If(kate < 0, Punainen, Vihrea)
                ' Margin as a percentage of revenue: revenue 400 000 with an EBITDA of 30 000
                ' gives "7.5 %". With zero revenue a dash is shown instead, avoiding division by
                ' zero.
                solut(4) = If(lv > 0, (kate / lv * 100).ToString("N1") & " %", "—") : varit(4) = varit(3)
                solut(5) = asiakasKk.ToString("N0")
                ' Maine, hygiene and wellbeing come from the last month of the year, not from a
                ' yearly average.
                solut(6) = CInt(loppu.MaineIndeksi).ToString()
                varit(6) = Arvovari(loppu.MaineIndeksi)
                solut(7) = CInt(loppu.HygieniaIndeksi).ToString()
                varit(7) = Arvovari(loppu.HygieniaIndeksi)
                solut(8) = CInt(loppu.HenkilostoViihtyisyys).ToString()
                varit(8) = Arvovari(loppu.HenkilostoViihtyisyys)
                solut(9) = A4Piirtaja.Eur(loppu.KassaLopussa)
                varit(9) = If(loppu.KassaLopussa < 0, Punainen, TekstiVari)
                lv0 += lv : kate0 += kate : kk0 += kk.Count
                ' The customer average is weighted by months. Year 1 with 12 months averaging 800
                ' and year 2 with 6 months averaging 1 000 give (9 600 + 6 000) / 18 ≈ 867 in the
                ' totals row.
                asiakasSumma0 += asiakasKk * kk.Count : kieltoKk0 += kieltoKk
                viim = loppu : onViim = True
            End If
            RiviSolut(solut, varit, leveys, y, False)
            y += 16.5F
        Next
        Viiva(Margin, y, 781, y, HarmaaVari, 0.8F, False)

        ' Yhteensä-rivi (summat ja painotetut keskiarvot)
        Dim sol(9) As String, var(9) As Color
        For i As Integer = 0 To 9 : sol(i) = "" : var(i) = TekstiVari : Next
        sol(0) = "Yhteensä"
        ' When no year was played, the totals row shows only its label, because its other cells
        ' start as empty strings.
        If onViim Then
            sol(1) = kk0.ToString()
            sol(2) = A4Piirtaja.Keur(lv0, False)
            sol(3) = A4Piirtaja.Keur(kate0, True) : var(3) = If(kate0 < 0, Punainen, Vihrea)
            sol(4) = If(lv0 > 0, (kate0 / lv0 * 100).ToString("N1") & " %", "—") : var(4) = var(3)
            sol(5) = If(kk0 > 0, (asiakasSumma0 / kk0).ToString("N0"), "—")
            ' The totals row repeats the indices and cash of the last played month, since sums of
            ' those would have no meaning.
            sol(6) = CInt(viim.MaineIndeksi).ToString() : var(6) = Arvovari(viim.MaineIndeksi)
            var(7) = Arvovari(viim.HygieniaIndeksi)
            var(8) = Arvovari(viim.HenkilostoViihtyisyys)
            sol(7) = CInt(viim.HygieniaIndeksi).ToString()
            sol(8) = CInt(viim.HenkilostoViihtyisyys).ToString()
            sol(9) = A4Piirtaja.Eur(viim.KassaLopussa) : var(9) = If(viim.KassaLopussa < 0, Punainen, TekstiVari)
        End If
        RiviSolut(sol, var, leveys, y, True)
        y += 16.5F
        ' The border starts 16 units below y0, under the section title, and encloses the header,
        ' year rows and totals row.
        Reunus(New RectangleF(Margin, y0 + 16, PageWidth, y - y0 - 16), ViivaVari, 0.8F)
        ' The footnote appears only when some year had closure months and adds 12 units to the
        ' returned height.
        If kieltoKk0 > 0 Then
            y += 2
            Kirjoita("* sisältää " & kieltoKk0 & " kk viranomaisen toimintakieltoa (ravintola suljettuna)", GetFont(6.5F, FontStyle.Italic, False), Punainen, Margin + 4, y)
            y += 10
        End If
        Return y - y0
    End Function

    ''' <summary>
    ''' Writes one table row with the same column geometry as the header. The first column is
    ''' left-aligned; the first and the EBITDA columns are always bold, and lihava makes every cell
    ''' bold.
    ''' </summary>
    Private Sub RiviSolut(solut() As String, varit() As Color, lev() As Single, y As Single, lihava As Boolean)
        Dim x As Single = Margin
        For i As Integer = 0 To solut.Length - 1
            Dim fo As Font = GetFont(7.3F, If(lihava OrElse i = 0 OrElse i = 3, FontStyle.Bold, FontStyle.Regular), False)
            If i = 0 Then
                Kirjoita(solut(i), fo, varit(i), x + 8, y + 3.5F)
            Else
                KirjoitaOikealle(solut(i), fo, varit(i), x + lev(i) - 8, y + 3.5F)
            End If
            x += lev(i)
        Next
    End Sub

    ''' <summary>
    ''' Bar chart of yearly EBITDA. pos and neg hold the tallest positive value and the deepest
    ''' negative value, and the zero line is placed in proportion between them.
    ''' </summary>
    Private Sub PalkkiKaavio(x As Single, y As Single, w As Single, h As Single)
        OsioOtsikko("Käyttökate vuosittain", x, y)
        Dim kr As New RectangleF(x, y + 16, w, h - 16)
        Reunus(kr, ViivaVari, 0.8F)
        Dim kat(4) As Double
        Dim pelattu(4) As Boolean
        Dim pos As Double = 0, neg As Double = 0
        For v As Integer = 1 To 5
            pelattu(v - 1) = (Kuukaudet(v).Count > 0)
            If pelattu(v - 1) Then
                kat(v - 1) = CalcEngine.LaskeVuosiYhteenveto(historia, v)("TulosVuosi")
                pos = Math.Max(pos, kat(v - 1)) : neg = Math.Max(neg, -kat(v - 1))
            End If
        Next
        ' With no played years, or all values zero, pos is set to 1 so koko is never zero.
        If pos + neg <= 0 Then pos = 1
        Dim px As Single = kr.X + 44, pw As Single = kr.Width - 54
        ' The plot height is the inner box height minus label room. With h = 172 the box is 156
        ' tall and korkea = 156 − 16 − 34 = 106.
        Dim y0 As Single = kr.Y + 16, korkea As Single = kr.Height - 16 - 34
        Dim koko As Double = pos + neg
        ' With pos 60 000 and neg 20 000, koko is 80 000 and the zero line falls at y0 + 106 ×
        ' 0.75 = y0 + 79.5. A −20 000 bar then reaches 26.5 units below it.
        Dim nollaY As Single = y0 + CSng(korkea * pos / koko)
        Dim fa As Font = GetFont(6, FontStyle.Regular, False)
        ' The top grid line is skipped when pos is 1 or less, so the placeholder value from above
        ' never gets a label.
        If pos > 1 Then Viiva(px, y0, px + pw, y0, ViivaVari, 0.5F, True) : KirjoitaOikealle(A4Piirtaja.Keur(pos, True), fa, HarmaaVari, px - 4, y0 - 4)
        If neg > 0 Then Viiva(px, y0 + korkea, px + pw, y0 + korkea, ViivaVari, 0.5F, True) : KirjoitaOikealle(A4Piirtaja.Keur(-neg, True), fa, HarmaaVari, px - 4, y0 + korkea - 4)
        KirjoitaOikealle("0", fa, HarmaaVari, px - 4, nollaY - 4)
        ' Each year gets a fifth of the plot width; its bar is half that slot wide and centred in
        ' it.
        Dim vaLev As Single = pw / 5, palkLev As Single = vaLev * 0.5F
        For i As Integer = 0 To 4
            Dim kaistaX As Single = px + vaLev * i + (vaLev - palkLev) / 2
            Dim keskiX As Single = px + vaLev * i + vaLev / 2
            If pelattu(i) Then
                Dim palkkiKorkea As Single = CSng(Math.Abs(kat(i)) / koko * korkea)
                Dim teksti As String = A4Piirtaja.Keur(kat(i), True)
                If kat(i) >= 0 Then
                    Tayta(New RectangleF(kaistaX, nollaY - palkkiKorkea, palkLev, palkkiKorkea), Color.FromArgb(40, 130, 60))
                    ' The value label sits above a positive bar and below a negative one, so it
                    ' never overlaps the bar.
                    KirjoitaKeskelle(teksti, GetFont(6.5F, FontStyle.Bold, False), Vihrea, keskiX, nollaY - palkkiKorkea - 11)
                Else
                    Tayta(New RectangleF(kaistaX, nollaY, palkLev, palkkiKorkea), Color.FromArgb(175, 55, 55))
                    KirjoitaKeskelle(teksti, GetFont(6.5F, FontStyle.Bold, False), Punainen, keskiX, nollaY + palkkiKorkea + 2)
                End If
                KirjoitaKeskelle("V" & (i + 1), GetFont(7, FontStyle.Bold, False), TekstiVari, keskiX, kr.Bottom - 14)
            Else
                KirjoitaKeskelle("V" & (i + 1), GetFont(7, FontStyle.Bold, False), Color.FromArgb(175, 175, 180), keskiX, kr.Bottom - 14)
                ' Unplayed years get a greyed year label and a note just above the zero line
                ' instead of a bar.
                KirjoitaKeskelle("ei pelattu", GetFont(5.5F, FontStyle.Regular, False), Color.FromArgb(175, 175, 180), keskiX, nollaY - 10)
            End If
        Next
        ' The zero line is drawn last so it lies on top of the bar ends.
        Viiva(px, nollaY, px + pw, nollaY, HarmaaVari, 0.8F, False)
    End Sub

    ''' <summary>
    ''' Line chart of month-end cash across up to 60 months. It adds shading for year bands and
    ''' closure months, and dots for crisis months.
    ''' </summary>
    Private Sub KassaKaavio(x As Single, y As Single, w As Single, h As Single)
        OsioOtsikko("Kassa kuukausittain", x, y)
        Dim kr As New RectangleF(x, y + 16, w, h - 16)
        Reunus(kr, ViivaVari, 0.8F)
        Dim pisteet As New List(Of System.ValueTuple(Of Integer, CalcEngine.KuukausiTila))
        ' Only the first 60 history entries are read, and only those with a year set. The array
        ' index is kept as the month's x position, so gaps stay in place.
        For i As Integer = 0 To Math.Min(59, historia.Length - 1)
            If historia(i).Vuosi > 0 Then pisteet.Add((i, historia(i)))
        Next
        If pisteet.Count = 0 Then KirjoitaKeskelle("Ei kuukausitietoja", GetFont(7.5F, FontStyle.Regular, False), HarmaaVari, kr.X + kr.Width / 2, kr.Y + kr.Height / 2) : Exit Sub
        ' Including 0 in both the minimum and the maximum keeps the zero line inside the plot.
        Dim min As Double = Math.Min(0, pisteet.Min(Function(t) t.Item2.KassaLopussa))
        Dim maks As Double = Math.Max(0, pisteet.Max(Function(t) t.Item2.KassaLopussa))
        If maks - min <= 0 Then maks = 1
        ' Adds 6 % of the range as headroom above, and below only when cash went negative. With
        ' min −20 000 and max 80 000 the range is 100 000, so the plot runs from −26 000 to 86
        ' 000.
        Dim marg As Double = (maks - min) * 0.06
        maks += marg : If min < 0 Then min -= marg
        Dim px As Single = kr.X + 48, pw As Single = kr.Width - 56
        Dim y0 As Single = kr.Y + 8, kork As Single = kr.Height - 8 - 20
        Dim kkLev As Single = pw / 60
        ' Each month gets pw / 60 of width, and its point sits in the middle of its slot.
        Dim xpix As Func(Of Integer, Single) = Function(i) px + kkLev * (i + 0.5F)
        ' Linear mapping from value to pixel: maks goes to y0 and min goes to y0 + kork.
        Dim ypix As Func(Of Double, Single) = Function(v) y0 + CSng(kork * (maks - v) / (maks - min))
        For vv As Integer = 0 To 4
            Dim kaistaX As Single = px + kkLev * vv * 12
            ' Each year is a band 12 months wide, with the first, third and fifth bands shaded.
            If vv Mod 2 = 0 Then Tayta(New RectangleF(kaistaX, y0, kkLev * 12, kork), VaaleaVari)
            KirjoitaKeskelle("V" & (vv + 1), GetFont(7, FontStyle.Bold, False), TekstiVari, kaistaX + kkLev * 6, kr.Bottom - 14)
        Next
        For Each t In pisteet
            ' Months under a closure order get a pink band behind the line.
            If t.Item2.Toimintakielto Then Tayta(New RectangleF(px + kkLev * t.Item1, y0, kkLev, kork), Color.FromArgb(255, 222, 222))
        Next
        Dim fa As Font = GetFont(6, FontStyle.Regular, False)
        ' Subtracting marg again labels the top at the true maximum rather than the padded one.
        KirjoitaOikealle(A4Piirtaja.Keur(maks - marg, False), fa, HarmaaVari, px - 4, ypix(maks - marg) - 4)
        KirjoitaOikealle("0", fa, HarmaaVari, px - 4, ypix(0) - 4)
        ' The negative label is drawn only when it would sit more than 10 units below the zero
        ' label, so the two cannot overlap.
        If min < 0 AndAlso ypix(min + marg) - ypix(0) > 10 Then
            KirjoitaOikealle(A4Piirtaja.Keur(min + marg, True), fa, HarmaaVari, px - 4, ypix(min + marg) - 4)
        End If
        Viiva(px, ypix(0), px + pw, ypix(0), HarmaaVari, 0.7F, True)
        ' Graphics.DrawLines needs at least two points, so a single month draws no line.
        If pisteet.Count > 1 Then
            Dim pts() As PointF = pisteet.Select(Function(t) New PointF(xpix(t.Item1), ypix(t.Item2.KassaLopussa))).ToArray()
            Using p As New Pen(Color.FromArgb(30, 90, 160), 1.6F)
                p.LineJoin = LineJoin.Round
                Canvas.DrawLines(p, pts)
            End Using
        End If
        For Each t In pisteet
            ' Alarm level 2 gets a small red dot and level 3 or higher a larger one, drawn over
            ' the line.
            If t.Item2.HalytysTaso >= 2 Then
                Dim hx As Single = xpix(t.Item1), hy As Single = ypix(t.Item2.KassaLopussa)
                Dim r As Single = If(t.Item2.HalytysTaso >= 3, 3.5F, 2.4F)
                Using b As New SolidBrush(Punainen) : Canvas.FillEllipse(b, hx - r, hy - r, r * 2, r * 2) : End Using
            End If
        Next
        ' Legend in the top-right corner of the box: a red dot for a cash crisis and a pink square
        ' for closure.
        Dim lg As Single = kr.Y + 4
        Using b As New SolidBrush(Punainen) : Canvas.FillEllipse(b, kr.Right - 118, lg + 3, 4.5F, 4.5F) : End Using
        Kirjoita("kassakriisi", GetFont(5.8F, FontStyle.Regular, False), HarmaaVari, kr.Right - 111, lg)
        Tayta(New RectangleF(kr.Right - 62, lg + 2, 7, 6.5F), Color.FromArgb(255, 205, 205))
        Kirjoita("suljettu", GetFont(5.8F, FontStyle.Regular, False), HarmaaVari, kr.Right - 52, lg)
    End Sub

    ''' <summary>
    ''' Draws four 0–100 indicators as monthly lines over the same 60-month grid as the cash chart.
    ''' A legend above the plot shows each indicator's current value.
    ''' </summary>
    Private Sub KehitysKaavio(x As Single, y As Single, w As Single, h As Single)
        OsioOtsikko("Maine, hygienia, henkilöstö ja palvelutaso kuukausittain (0–100)", x, y)
        Dim kr As New RectangleF(x, y + 16, w, h - 16)
        Reunus(kr, ViivaVari, 0.8F)
        Dim kkit As New List(Of System.ValueTuple(Of Integer, CalcEngine.KuukausiTila))
        For i As Integer = 0 To Math.Min(59, historia.Length - 1)
            If historia(i).Vuosi > 0 Then kkit.Add((i, historia(i)))
        Next
        ' Each indicator carries its line style, a selector for its monthly value and its current
        ' value from the game state, which the legend shows.
        Dim mittarit() As (nimi As String, vari As Color, leveys As Single, katkoviiva As Boolean,
                           arvo As Func(Of CalcEngine.KuukausiTila, Double), loppu As Double) = {
            ("Maine", Color.FromArgb(30, 90, 170), 1.8F, False, Function(k) k.MaineIndeksi, p.MaineIndeksi),
            ("Hygienia", Color.FromArgb(35, 130, 70), 1.4F, False, Function(k) k.HygieniaIndeksi, p.HygieniaIndeksi),
            ("Henkilöstön viihtyvyys", Color.FromArgb(210, 125, 20), 1.4F, False, Function(k) k.HenkilostoViihtyisyys, p.HenkilostoViihtyisyys),
            ("Palvelutaso", Color.FromArgb(120, 120, 135), 1.2F, True, Function(k) k.Palvelutaso, p.Palvelutaso)}
        Dim lx As Single = kr.X + 36
        For Each m In mittarit
            Using pn As New Pen(m.vari, 2) : If m.katkoviiva Then pn.DashPattern = New Single() {3, 2}
                Canvas.DrawLine(pn, lx, kr.Y + 9, lx + 14, kr.Y + 9)
            End Using
            Dim teksti As String = m.nimi & " (loppu " & Math.Max(0, Math.Min(100, m.loppu)).ToString("N0") & ")"
            Kirjoita(teksti, GetFont(6.5F, FontStyle.Regular, False), TekstiVari, lx + 18, kr.Y + 4)
            ' Legend items are laid out left to right, each advanced by its measured text width
            ' plus fixed spacing.
            lx += 18 + Mittaa(teksti, GetFont(6.5F, FontStyle.Regular, False)) + 16
        Next
        Dim px As Single = kr.X + 36, pw As Single = kr.Width - 46
        ' With h = 168 the box is 152 tall and the plot 152 − 40 = 112 tall.
        Dim y0 As Single = kr.Y + 20, kork As Single = kr.Height - 20 - 20
        Dim kkLev As Single = pw / 60
        Dim xpix As Func(Of Integer, Single) = Function(i) px + kkLev * (i + 0.5F)
        ' Values are clamped to 0–100 before mapping, so the lines stay inside the plot. A value
        ' of 30 maps to y0 + 112 × 0.7 = y0 + 78.4.
        Dim ypix As Func(Of Double, Single) = Function(v) y0 + CSng(kork * (100 - Math.Max(0, Math.Min(100, v))) / 100)
        For vv As Integer = 0 To 4
            Dim kaistaX As Single = px + kkLev * vv * 12
            If vv Mod 2 = 0 Then Tayta(New RectangleF(kaistaX, y0, kkLev * 12, kork), VaaleaVari)
            KirjoitaKeskelle("V" & (vv + 1), GetFont(7, FontStyle.Bold, False), TekstiVari, kaistaX + kkLev * 6, kr.Bottom - 14)
        Next
        For Each t In kkit
            If t.Item2.Toimintakielto Then Tayta(New RectangleF(px + kkLev * t.Item1, y0, kkLev, kork), Color.FromArgb(255, 222, 222))
        Next
        ' Grid lines at 0, 50 and 100; the last argument differs for 0 from the other two.
        For Each taso As Integer In {0, 50, 100}
            Viiva(px, ypix(taso), px + pw, ypix(taso), ViivaVari, 0.5F, taso <> 0)
            KirjoitaOikealle(taso.ToString(), GetFont(6, FontStyle.Regular, False), HarmaaVari, px - 4, ypix(taso) - 4)
        Next
        ' Reference line at hygiene 30, labelled at the right end as the closure-risk level.
        Viiva(px, ypix(30), px + pw, ypix(30), Color.FromArgb(200, 90, 90), 0.6F, True)
        KirjoitaOikealle("hygienia < 30 → toimintakieltoriski", GetFont(5.8F, FontStyle.Regular, False), Color.FromArgb(170, 60, 60), px + pw - 2, ypix(30) + 1)
        For Each m In mittarit
            ' As in the cash chart, lines need at least two months of data.
            If kkit.Count > 1 Then
                Dim pts() As PointF = kkit.Select(Function(t) New PointF(xpix(t.Item1), ypix(m.arvo(t.Item2)))).ToArray()
                Using pn As New Pen(m.vari, m.leveys)
                    pn.LineJoin = LineJoin.Round
                    If m.katkoviiva Then pn.DashPattern = New Single() {3, 2}
                    Canvas.DrawLines(pn, pts)
                End Using
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the observations text for page 1, one line per finding. Yearly figures are aggregated
    ''' over played years, and most findings are added only when their condition holds.
    ''' </summary>
    Private Function Huomiot() As String
        Dim sb As New StringBuilder()
        Dim suljettuKk As Double = 0
        ' Starts at 1, so with no played years the staffing check passes and its positive line is
        ' written.
        Dim minMitoitus As Double = 1
        Dim kuljetusKk As Double = 0
        Dim kuljetusTilaukset As Double = 0
        Dim kuljetusNetto As Double = 0
        For vv As Integer = 1 To 5
            If Kuukaudet(vv).Count <> 0 Then
                Dim yh = CalcEngine.LaskeVuosiYhteenveto(historia, vv)
                suljettuKk += yh("ToimintakieltoKk")
                ' The worst monthly staffing ratio over all played years is kept.
                minMitoitus = Math.Min(minMitoitus, yh("MinHenkilostoMitoitus"))
                kuljetusKk += yh("KuljetusKuukaudet")
                kuljetusTilaukset += yh("KuljetusTilaukset")
                kuljetusNetto += yh("KuljetusNetto")
            End If
        Next
        ' Counts months at alarm level 2 and above, the same months the cash chart marks.
        Dim kriisit As Integer = historia.Count(Function(k) k.Vuosi > 0 AndAlso k.HalytysTaso >= 2)
        If p.ToimintakieltojaYhteensa > 0 Then
            sb.AppendLine(String.Format("⚠ Viranomaisen toimintakielto {0} kertaa, suljettuna {1:N0} kk.", p.ToimintakieltojaYhteensa, suljettuKk))
        Else
            sb.AppendLine("✓ Ei toimintakieltoja.")
        End If
        ' Ratios under 0.8 are reported as a percentage; for example, 0.65 gives "65 %".
        If minMitoitus < 0.8 Then
            sb.AppendLine(String.Format("⚠ Henkilöstö alimitoitettu: pahimmillaan {0:N0} % tarpeesta.", minMitoitus * 100))
        Else
            sb.AppendLine("✓ Henkilöstön mitoitus vähintään 80 % tarpeesta koko pelin ajan.")
        End If
        If kriisit > 0 Then
            sb.AppendLine(String.Format("⚠ Kassakriisikuukausia {0}.", kriisit))
        End If
        Dim arvio As CalcEngine.KannattavuusArvio = CalcEngine.ArvioiKannattavuus(CalcEngine.KulurakenneHistoriasta(p, 0))
        If arvio.Taso <> CalcEngine.KannattavuusTaso.EiTietoa Then
            ' A green level gets ✓, a blue level gets ℹ and any other level gets ⚠. The
            ' explanation is added only when the level is not green.
            Dim merkki As String = If(arvio.Taso = CalcEngine.KannattavuusTaso.Vihrea, "✓", If(arvio.Taso = CalcEngine.KannattavuusTaso.Sininen, "ℹ", "⚠"))
            sb.AppendLine(String.Format("{0} Kulurakenne: {1}.", merkki, CalcEngine.KulurakenneTeksti(arvio.Rakenne, ", ")))
            If arvio.Taso <> CalcEngine.KannattavuusTaso.Vihrea Then
                sb.AppendLine("   " & arvio.Selitys)
            End If
        End If
        If CalcEngine.OnKannattavuusOngelma(historia) Then
            sb.AppendLine(String.Format("⚠ Tappiollisia kuukausia {0} / {1}.", CalcEngine.TappiollisetKuukaudet(historia), CalcEngine.PelatutKuukaudet(historia)))
        End If
        If kuljetusKk > 0 Then
            sb.AppendLine(String.Format("Kotiinkuljetus {0:N0} kk: {1:N0} tilausta, nettovaikutus {2}.", kuljetusKk, kuljetusTilaukset, A4Piirtaja.Keur(kuljetusNetto, True)))
        End If
        If p.LisalainojaMyonnetty > 0 OrElse p.PaaomalainojaSaatu > 0 Then
            sb.AppendLine(String.Format("Lisärahoitus: pankin lisälainoja {0}, pääomalainoja {1}.", p.LisalainojaMyonnetty, p.PaaomalainojaSaatu))
        End If
        If p.OmaPaaoma < 0 Then
            sb.AppendLine("⚠ Oma pääoma negatiivinen — kaupparekisteri-ilmoitus " & If(p.KaupparekisteriIlmoitettu, "tehty.", "tekemättä."))
        End If
        ' TrimEnd drops the newline left by the last AppendLine.
        Return sb.ToString().TrimEnd()
    End Function

    ' ════════════════════════════════════════════════════
    ' SIVU 2  — tiivis osioteksti tekstiarvioineen + muistiinpanot
    ' ════════════════════════════════════════════════════
    Public Sub Sivu2()
        ' Page 2: a 40-unit banner, two text columns, and a ruled notes area if space allows.
        Dim y As Single = Margin
        Tayta(New RectangleF(Margin, y, PageWidth, 40), paaVari)
        Kirjoita("Analyysi — mitä tapahtui ja miksi", GetFont(12, FontStyle.Bold, False), Color.White, Margin + 14, y + 10)
        ' The author and group are appended only when they are not empty strings.
        Dim otsTeksti As String = p.Perustiedot.Nimi & If(s.Tekija <> "", "  ·  " & s.Tekija, "") & If(s.Ryhma <> "", "  ·  " & s.Ryhma, "")
        KirjoitaOikealle(Lyhenna(otsTeksti, GetFont(8, FontStyle.Regular, False), 330), GetFont(8, FontStyle.Regular, False), HimmeaValkoinen, 767, y + 15)
        y += 52

        ' Same bottom limit as on page 1.
        Dim bkY As Single = 1079
        ' Left column for the assessments, right column for the reflections. Osat drops any part
        ' the content lacks.
        Dim vas As List(Of RaporttiOsa) = Osat("kokonaisarvio", "sijainti_arvio", "talous_arvio", "hyg_arvio")
        Dim oik As List(Of RaporttiOsa) = Osat("toisin", "opit")
        ' Suurin tekstikoko, jolla molemmat palstat ja muistiinpanoalue mahtuvat sivulle;
        ' ellei sellaista ole, muistiinpanoalue jätetään pois.
        Dim tila As Single = bkY - y - 118
        Dim omaYks As Boolean = False
        Dim pt As Single = EtsiKoko(vas, oik, tila, 7)
        If pt > 0 Then omaYks = True Else pt = EtsiKoko(vas, oik, bkY - y, 5.5F)
        If pt = 0 Then pt = 5.5F
        Dim y1 As Single = PiirraSarake(vas, Margin, y, SARAKE, pt)
        Dim y2 As Single = PiirraSarake(oik, Margin + SARAKE + 14, y, SARAKE, pt)
        If omaYks Then
            ' The notes area starts 6 units below the taller column and reaches the bottom limit.
            Dim ty As Single = Math.Max(y1, y2) + 6
            Dim tila2 As New RectangleF(Margin, ty, PageWidth, bkY - ty)
            Reunus(tila2, ViivaVari, 0.8F)
            Kirjoita("Omat muistiinpanot / opettajan kommentit", GetFont(8, FontStyle.Bold, False), paaVari, Margin + 10, ty + 7)
            ' Writing lines every 20 units, starting 36 below the area's top and stopping 8 above
            ' its bottom.
            Dim yy As Single = ty + 36
            While yy < tila2.Bottom - 8
                Viiva(Margin + 10, yy, 771, yy, ViivaVari, 0.5F, False)
                yy += 20
            End While
        End If

        Alatunniste(2, 2)
    End Sub

    ''' <summary>Palauttaa annetuilla tunnisteilla löytyvät osat järjestyksessä.</summary>
    Private Function Osat(ParamArray tunnisteet() As String) As List(Of RaporttiOsa)
        ' Keeps the order of the arguments and skips identifiers for which s.Osa gives Nothing.
        Return tunnisteet.Select(Function(t) s.Osa(t)).Where(Function(o) o IsNot Nothing).ToList()
    End Function

    ''' <summary>Suurin kokonaisuudessaan mahtuva tekstikoko osille annetussa tilassa.</summary>
    Private Function EtsiKoko(vasen As List(Of RaporttiOsa), oikea As List(Of RaporttiOsa), tila As Single, minimi As Single) As Single
        ' With no space available, no size can fit.
        If tila <= 0 Then Return 0
        ' Tries sizes from 8.5 down in 0.25 steps. The 0.001 allowance makes sure the minimum
        ' itself is tried despite Single rounding: with a minimum of 7, sizes 8.5, 8.25, … 7.0 are
        ' tried. The first size at which both columns fit is returned, and 0 means none fits.
        For pt As Single = 8.5F To minimi - 0.001F Step -0.25F
            If SarakeKorkeus(vasen, pt) <= tila AndAlso SarakeKorkeus(oikea, pt) <= tila Then Return pt
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Measures a column without drawing by calling OsaLaatikko with piirra False. Each box adds
    ''' its height plus an 8-unit gap, and the final gap is removed; an empty list gives 0.
    ''' </summary>
    Private Function SarakeKorkeus(osat As List(Of RaporttiOsa), pt As Single) As Single
        Dim h As Single = 0
        For Each o As RaporttiOsa In osat
            h += OsaLaatikko(o, 0, 0, SARAKE, pt, False) + 8
        Next
        Return Math.Max(0F, h - 8)
    End Function

    ''' <summary>
    ''' Draws the boxes one below another with 8-unit gaps and returns the bottom of the last box.
    ''' With no parts the result is 8 above the start.
    ''' </summary>
    Private Function PiirraSarake(osat As List(Of RaporttiOsa), x As Single, y As Single, w As Single, pt As Single) As Single
        For Each o As RaporttiOsa In osat
            y += OsaLaatikko(o, x, y, w, pt, True) + 8
        Next
        Return y - 8
    End Function

    ''' <summary>Piirtää yhden osan (värillisellä reunaviivalla ja otsikolla) ja palauttaa korkeuden.</summary>
    Private Function OsaLaatikko(o As RaporttiOsa, x As Single, y As Single, w As Single, pt As Single, piirra As Boolean) As Single
        Dim foOts As Font = GetFont(pt + 0.5F, FontStyle.Bold, False)
        Dim fo As Font = GetFont(pt, FontStyle.Regular, False)
        ' Title line height is 1.3 times the title font size, which is pt + 0.5.
        Dim lisay As Single = foOts.Size * 1.3F
        Const reuna As Single = 3
        ' The text starts 10 units in from the left edge: the 3-unit colour bar plus 7 units of
        ' padding.
        Dim tx As Single = x + 7 + reuna
        Dim tLev As Single = w - 14 - reuna
        Dim teksti As Single = Tekstilohko(o.Teksti, fo, TekstiVari, tx, y + 7 + lisay + 2, tLev, False)
        ' Layout: 7 top padding, the title line, a 2-unit gap, the text, and 5 units at the
        ' bottom. At pt 7 the title is 7.5, so lisay is 9.75. With text 40 tall, h = 7 + 9.75 + 2
        ' + 40 + 5 = 63.75.
        Dim h As Single = 7 + lisay + 2 + teksti + 7 - 2
        If piirra Then
            Tayta(New RectangleF(x, y, w, h), o.Tausta)
            Tayta(New RectangleF(x, y, 3, h), o.OtsikkoVari)
            Kirjoita(o.Otsikko, foOts, o.OtsikkoVari, tx, y + 7)
            Tekstilohko(o.Teksti, fo, TekstiVari, tx, y + 7 + lisay + 2, tLev, True)
        End If
        Return h
    End Function

    ' ═════════════════════════════ APUJA ═════════════════════════════
    Private Sub OsioOtsikko(teksti As String, x As Single, y As Single)
        Kirjoita(teksti, GetFont(8.5F, FontStyle.Bold, False), paaVari, x, y)
    End Sub

    ''' <summary>
    ''' Draws a titled box with wrapped text that shrinks to fit. Boxes under 30 units tall are
    ''' skipped.
    ''' </summary>
    Private Sub TekstiLaatikko(otsikko As String, teksti As String, x As Single, y As Single, w As Single, h As Single)
        If h < 30 Then Exit Sub
        Dim ta As New RectangleF(x, y, w, h)
        Tayta(ta, Color.FromArgb(250, 250, 251))
        Reunus(ta, ViivaVari, 0.8F)
        Kirjoita(otsikko, GetFont(8, FontStyle.Bold, False), paaVari, x + 8, y + 6)
        ' The clip is saved and restored so the limit set here does not affect later drawing.
        ' Clipping 2 units above the bottom keeps text that still does not fit off the border.
        Dim tila As GraphicsState = Canvas.Save()
        Canvas.SetClip(New RectangleF(x, y, w, h - 2))
        Dim pt As Single = 7.5F
        ' Shrinks the font from 7.5 in 0.25 steps until the text fits the space below the title,
        ' but never below 6. Anything still too tall is cut off by the clip.
        While pt > 6 AndAlso Tekstilohko(teksti, GetFont(pt, FontStyle.Regular, False), TekstiVari, x + 8, y + 22, w - 16, False) > h - 28
            pt -= 0.25F
        End While
        ' Empty or whitespace text is shown as a dash.
        Tekstilohko(If(String.IsNullOrWhiteSpace(teksti), "—", teksti), GetFont(pt, FontStyle.Regular, False), TekstiVari, x + 8, y + 22, w - 16, True)
        Canvas.Restore(tila)
    End Sub

    ''' <summary>
    ''' Returns the history entries of the given year, sorted by month number; an unplayed year
    ''' gives an empty list.
    ''' </summary>
    Private Function Kuukaudet(vuosi As Integer) As List(Of CalcEngine.KuukausiTila)
        Return historia.Where(Function(k) k.Vuosi = vuosi).OrderBy(Function(k) k.Kuukausi).ToList()
    End Function

    ''' <summary>
    ''' Entries with Vuosi 0 or less are not counted as played months.
    ''' </summary>
    Private Function PelatutKuukaudet() As Integer
        Return historia.Count(Function(k) k.Vuosi > 0)
    End Function

End Class
