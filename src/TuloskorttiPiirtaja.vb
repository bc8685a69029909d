' Draws the balanced scorecard report pages onto a Graphics surface through the drawing helpers
' inherited from A4Piirtaja: one summary page covering all five years and one full page for each
' year that has a scorecard. Each page method moves a vertical cursor y downward and adds the
' height returned by each block helper (header band, info row, note box, tables, perspective
' boxes). Several helpers take a piirra flag: a first call with it False only measures, and a
' second call draws into a box sized from that measurement. Scorecards are fetched per year with
' CalcEngine.HaeTuloskortti, and years without one show placeholder text instead of values.
Option Strict On
Option Explicit On

Friend Class TuloskorttiPiirtaja
    Inherits A4Piirtaja

    ''' <summary>
    ''' Width of one perspective box on a year page. With boxes at x = 46 and x = 420.5, the first
    ''' ends at 406.5, leaving a 14-unit gap, and the second ends at 781, the right edge used by the
    ''' other blocks.
    ''' </summary>
    Private Const SARAKE As Single = 360.5F

    Private ReadOnly s As TuloskorttiSisalto
    ''' <summary>
    ''' Cached from s.Peli so table cells and the header band can read game state without going
    ''' through the content object.
    ''' </summary>
    Private ReadOnly p As CalcEngine.PeliTila

    ' Tuloskortin profiilivärit.
    Private Shared ReadOnly Tumma As Color = Color.FromArgb(25, 35, 55)
    ''' <summary>
    ''' Used for the placeholder text in cells of years that have no scorecard.
    ''' </summary>
    Private Shared ReadOnly Harmaa2 As Color = Color.FromArgb(170, 170, 175)

    Public Sub New(g As Graphics, s As TuloskorttiSisalto)
        MyBase.New(g)
        Me.s = s
        p = s.Peli
        ' Runs once at construction, before any page method can be called, with the game state and
        ' the inherited LahtoasetelmaNimi and LahtoasetelmaLoppu members.
        Lahtoasetelma.AlatunnisteOsat(s.Peli, LahtoasetelmaNimi, LahtoasetelmaLoppu)
    End Sub

    ''' <summary>Yhteenvetosivu (sivu 1 / <paramref name="sivuja"/>).</summary>
    Public Sub Yhteenvetosivu(sivu As Integer, sivuja As Integer)
        ' Vertical cursor. Every block below draws at y and then advances it by its own returned
        ' height plus a fixed gap, so reordering blocks only requires moving their code.
        Dim y As Single = 46

        Dim vuodetKr As String
        ' Chooses the header wording from the number of completed-year cards: 0 gives "ei täysiä
        ' vuosia", 1 gives "vuosi 1", and 3 gives "vuodet 1–3".
        Select Case s.Kortit.Length
            Case 0 : vuodetKr = "ei täysiä vuosia"
            Case 1 : vuodetKr = "vuosi 1"
            Case Else : vuodetKr = $"vuodet 1–{s.Kortit.Length}"
        End Select
        y += Otsikkokaista(y, "RAVINTOLASIMULAATIO 2026  ·  BALANCED SCORECARD -TULOSKORTIT",
                           "Tuloskortit — yhteenveto (" & vuodetKr & ")",
                           "TÄYDET VUODET", $"{s.Kortit.Length} / 5",
                           $"pelattu {s.PelatutKk} / 60 kk", Color.White) + 8
        y += InfoRivi(y) + 10

        ' Jääkö peli kesken? Pelin tilan yhteenvetohuomautus.
        Dim t = TuloskorttiTulostus.TilaMerkinta(s, 0)
        ' The status marker is requested with year 0 for the summary page. Its second element is
        ' passed as the emphasis flag, so it selects the yellow or the green note style.
        y += Huomautus(y, t.Item1, t.Item2) + 12

        ' Näkökulmien liikennevalot vuosittain (taulukko).
        OsioOtsikko("Näkökulmat ja kokonaistila vuosittain", 46, y)
        y += 16
        Const vuosiSarake As Single = 104
        Tayta(New RectangleF(46, y, PageWidth, 18), Color.FromArgb(228, 232, 237))
        Kirjoita("Näkökulma", GetFont(7, FontStyle.Bold, False), TekstiVari, 54, y + 4)
        For v = 1 To 5
            ' Centres each year heading in its 104-unit column: for year 1 the centre is 261 + 104
            ' × 0.5 = 313.
            KirjoitaKeskelle("Vuosi " & v, GetFont(7, FontStyle.Bold, False), TekstiVari, 261 + vuosiSarake * (v - 0.5F), y + 4)
        Next
        ' Remembers the table's top edge so the border drawn after the rows encloses the header
        ' and all five rows.
        Dim ruutuAlku = y
        y += 18
        For rivi = 0 To 4
            ' Shades every odd row to give an alternating stripe pattern.
            If rivi Mod 2 = 1 Then Tayta(New RectangleF(46, y, PageWidth, 22), VaaleaVari)
            ' Only the fifth row, the overall status, gets a separator line above it. The same row
            ' also uses a bold font and adds the point score.
            If rivi = 4 Then Viiva(46, y, 781, y, HarmaaVari, 0.8F, False)
            Dim nimi = If(rivi < 4, CalcEngine.BSC_LYHYET(rivi), "Kokonaistila")
            Kirjoita(nimi, GetFont(7.5F, If(rivi = 4, FontStyle.Bold, FontStyle.Regular), False), TekstiVari, 54, y + 6)
            For v = 1 To 5
                Dim kx = 261 + vuosiSarake * (v - 1)
                Dim kort As CalcEngine.Tuloskortti = Nothing
                ' Each cell is filled independently for years 1–5. A year without a card falls
                ' through to the explanation text from EiKorttiaTeksti.
                If CalcEngine.HaeTuloskortti(p, v, kort) Then
                    Dim tila = If(rivi < 4, kort.Valo(rivi), kort.Kokonaistila)
                    Dim tila2 = CalcEngine.BscValoSana(tila) & If(rivi = 4, $" ({kort.KokonaisPisteet}/8)", "")
                    Dim fo = GetFont(If(rivi = 4, 6.6F, 7.0F), If(rivi = 4, FontStyle.Bold, FontStyle.Regular), False)
                    ' Measures the dot plus the label as one unit (9 units for the dot and its
                    ' gap, plus the text width) so the pair can be centred in the column. For
                    ' example, a 40-wide label gives 49, so x = kx + (104 − 49) / 2 = kx + 27.5.
                    Dim paloL As Single = 9 + Mittaa(tila2, fo)
                    Dim x As Single = kx + (vuosiSarake - paloL) / 2
                    ' The dot centre sits 3 units right of the unit's left edge, and the text
                    ' starts at x + 9, which matches the 9 reserved above.
                    Pallo(x + 3, y + 11 + 0.5F, 3.2F, ValoVari(tila))
                    Kirjoita(tila2, fo, ValoVari(tila), x + 9, y + 6.5F)
                Else
                    KirjoitaKeskelle(EiKorttiaTeksti(v), GetFont(6.3F, FontStyle.Italic, False), Harmaa2, kx + vuosiSarake / 2, y + 7)
                End If
            Next
            y += 22
        Next
        Reunus(New RectangleF(46, ruutuAlku, PageWidth, y - ruutuAlku), ViivaVari, 0.8F)
        y += 14

        ' Avainluvut vuosittain -taulukko: jokainen mittari eroteltuna omalle riville.
        OsioOtsikko("Avainluvut vuosittain (vuoden lopun tilannekuva)", 46, y)
        y += 16
        Tayta(New RectangleF(46, y, PageWidth, 18), Color.FromArgb(228, 232, 237))
        Kirjoita("Mittari", GetFont(7, FontStyle.Bold, False), TekstiVari, 54, y + 4)
        For v = 1 To 5
            ' Values are right-aligned 10 units inside each column's right edge: year 1 gives 261
            ' + 104 − 10 = 355. The cells below use the same expression for xo so they line up
            ' with these headings.
            KirjoitaOikealle("V" & v, GetFont(7, FontStyle.Bold, False), TekstiVari, 261 + vuosiSarake * v - 10, y + 4)
        Next
        ruutuAlku = y
        y += 18

        Dim avainRivit = Me.AvainRivit()
        For rivi = 0 To avainRivit.Count - 1
            If rivi Mod 2 = 1 Then Tayta(New RectangleF(46, y, PageWidth, 15.5F), VaaleaVari)
            Kirjoita(avainRivit(rivi).Item1, GetFont(7.2F, FontStyle.Regular, False), TekstiVari, 54, y + 3)
            For v = 1 To 5
                Dim xo = 261 + vuosiSarake * v - 10
                Dim kort As CalcEngine.Tuloskortti = Nothing
                If CalcEngine.HaeTuloskortti(p, v, kort) Then
                    ' Each row's function returns the formatted text and a light value. A negative
                    ' light means no traffic-light meaning, and the text is then drawn in the
                    ' normal text colour instead of a light colour.
                    Dim m = avainRivit(rivi).Item2(kort)
                    KirjoitaOikealle(m.Item1, GetFont(7.2F, FontStyle.Bold, False), If(m.Item2 >= 0, ValoVari(m.Item2), TekstiVari), xo, y + 3)
                Else
                    KirjoitaOikealle("—", GetFont(7.2F, FontStyle.Regular, False), Harmaa2, xo, y + 3)
                End If
            Next
            y += 15.5F
        Next
        Reunus(New RectangleF(46, ruutuAlku, PageWidth, y - ruutuAlku), ViivaVari, 0.8F)
        y += 4

        ' Tallennuksesta jälkikäteen lasketut vuodet mainitaan taulukon alla.
        If s.Kortit.Any(Function(k) k.JalkikateenLaskettu) Then
            Kirjoita("ℹ Laskettu jälkikäteen tallennuksesta (tallennus tehty ennen versiota 1.16.3): " &
                     String.Join(", ", s.Kortit.Where(Function(k) k.JalkikateenLaskettu).Select(Function(k) "V" & k.Year)) & ".",
                     GetFont(6.5F, FontStyle.Italic, False), HarmaaVari, 50, y)
            y += 10
        End If
        y += 10

        ' Sivun loppu: kortin lukuohje ja sen alla muistiinpanot.
        Const opasTila As String =
            "• Liikennevalo: vihreä = hyvä, keltainen = kehitettävää, punainen = kriittinen. " &
                                        "Kokonaistila lasketaan neljän näkökulman valoista (0–8 pistettä): vähintään 7 = hyvä, " &
                                        "4–6 = kehitettävää, alle 4 = kriittinen." & vbLf &
            "• Tuloskortti tehdään vuoden lopussa ja vain täysistä vuosista (12 kk), jotta vuodet ja ryhmät ovat vertailukelpoisia. " &
                                        "Kesken jääneen vuoden tiedot ovat tulosraportissa." & vbLf &
            "• Vuoden luvut sisältävät kaikki 12 kuukautta, myös kuukaudet, joina ravintola oli suljettuna viranomaisen toimintakiellon takia." & vbLf &
            "• Perusta: Kaplan & Norton 1992 (Balanced Scorecard); Määttä & Ruponen 2022, Savonia AMK (pienen kahvilayrityksen tuloskortti)."
        ' The guide box is measured first with piirra False and height 0, then drawn with the
        ' measured height. This way the notes box below starts right after the guide's real
        ' height.
        Dim opasKork = TekstiLaatikko("Miten tuloskorttia luetaan", opasTila, 46, y, PageWidth, 0, False)
        TekstiLaatikko("Miten tuloskorttia luetaan", opasTila, 46, y, PageWidth, opasKork, True)
        y += opasKork + 10
        ' The notes box fills the remaining space from the cursor down to the fixed lower edge
        ' passed here. It is skipped if that space is too small.
        Muistiinpanot(y, 1079)

        Alatunniste(sivu, sivuja)
    End Sub

    ''' <summary>Yhteenvedon avainluvut vuosittain, yksi mittari per rivi (nimi, arvo-funktio).</summary>
    Private Function AvainRivit() As List(Of (String, Func(Of CalcEngine.Tuloskortti, (String, Integer))))
        Dim r = New List(Of (String, Func(Of CalcEngine.Tuloskortti, (String, Integer))))
        ' Picks the light of metric i in perspective n from the list returned by
        ' CalcEngine.BscMittarit. The rows below therefore depend on the order of that list within
        ' each perspective.
        Dim ValueSelector = Function(k As CalcEngine.Tuloskortti, n As Integer, i As Integer) CalcEngine.BscMittarit(k, n)(i).Valo
        r.Add(("Liikevaihto", Function(k) (Keur(k.RevenueYear, False), ValueSelector(k, 0, 0))))
        ' Profit before depreciation has no scorecard light. A negative result is shown red (light
        ' 0), and otherwise −1 keeps it in plain text colour.
        r.Add(("Tulos (ennen poistoja)", Function(k) (Keur(k.TulosVuosi, True), If(k.TulosVuosi < 0, 0, -1))))
        r.Add(("Liikevoittoprosentti", Function(k) (k.LiikevoittoPros.ToString("N1") & " %", ValueSelector(k, 0, 1))))
        r.Add(("Myyntikateprosentti", Function(k) (k.KatePros.ToString("N1") & " %", ValueSelector(k, 0, 2))))
        r.Add(("Oma pääoma vuoden lopussa", Function(k) (Eur(k.OmaPaaoma), ValueSelector(k, 0, 3))))
        r.Add(("Tappiollisia kuukausia", Function(k) ($"{k.TappiollisiaKk} / 12", ValueSelector(k, 0, 4))))
        ' Closure months are flagged red only when there were any. Otherwise the row shows a dash
        ' in plain text colour.
        r.Add(("Suljettuna (toimintakielto)", Function(k) (If(k.ToimintakieltoKk > 0, $"{k.ToimintakieltoKk} kk", "—"),
                                                          If(k.ToimintakieltoKk > 0, 0, -1))))
        ' CInt rounds the yearly average to a whole number for display, so an average of 62.5
        ' becomes 62 under banker's rounding.
        r.Add(("Maine-indeksi (ka)", Function(k) (CInt(k.MaineKeski).ToString(), ValueSelector(k, 1, 0))))
        r.Add(("Asiakasmäärä / kk (ka)", Function(k) (CInt(k.AsiakasMaaraKeski).ToString("N0"), ValueSelector(k, 1, 2))))
        r.Add(("Hävikki (ka)", Function(k) (k.HavikkiKeski.ToString("N1") & " %", ValueSelector(k, 2, 0))))
        r.Add(("Ostovelkojen kiertoaika", Function(k) (k.OstovelkaKierto.ToString("N0") & " vrk", ValueSelector(k, 2, 1))))
        r.Add(("Henkilöstön viihtyvyys (ka)", Function(k) (CInt(k.AverageWellbeing).ToString(), ValueSelector(k, 3, 0))))
        r.Add(("Hygieniaindeksi (ka)", Function(k) (CInt(k.HygieniaKeski).ToString(), ValueSelector(k, 3, 1))))
        r.Add(("Kanta-asiakaskerroin", Function(k) (k.KantaAsiakasKerroin.ToString("N2") & "×", ValueSelector(k, 3, 3))))
        Return r
    End Function

    ''' <summary>Ruudukon tyhjän solun (vuosi ilman tuloskorttia) teksti: miksi siltä puuttuu.</summary>
    Private Function EiKorttiaTeksti(vuosi As Integer) As String
        Dim pelattu = s.PelatutKk
        ' A year counts as not played when the months played do not reach past its start. For
        ' example, with 30 months played, year 3 (start at 24) shows "vajaa vuosi (6 kk)" and year
        ' 4 (start at 36) shows "ei pelattu".
        Return If(pelattu <= (vuosi - 1) * 12, "ei pelattu",
                  $"vajaa vuosi ({pelattu - (vuosi - 1) * 12} kk)")
    End Function

    ''' <summary>Yksittäisen vuoden koko A4-sivu (sivu <paramref name="sivu"/> / <paramref name="sivuja"/>).</summary>
    Public Sub YearPage(vuosi As Integer, sivu As Integer, sivuja As Integer)
        Dim k As CalcEngine.Tuloskortti = Nothing
        ' If the requested year has no scorecard, nothing is drawn, not even the footer.
        If Not CalcEngine.HaeTuloskortti(p, vuosi, k) Then Return

        Dim y As Single = 46
        y += Otsikkokaista(y, "RAVINTOLASIMULAATIO 2026  ·  BALANCED SCORECARD -TULOSKORTTI",
                           $"Tuloskortti — vuosi {vuosi} / 5",
                           "KOKONAISTILANNE", CalcEngine.BscTilaTeksti(k.Kokonaistila),
                           $"{k.KokonaisPisteet} / 8 pistettä", KokonaisVariTummalla(k.Kokonaistila)) + 8
        y += InfoRivi(y) + 10
        Dim huomiot As New List(Of String)
        ' For the year page only the text of the status marker is used. All notes on this page go
        ' into one emphasised box, joined by line feeds.
        Dim t = TuloskorttiTulostus.TilaMerkinta(s, vuosi)
        ' The game-status note is added only while the game has not ended.
        If Not s.Paattynyt Then huomiot.Add(t.Item1)
        If k.ToimintakieltoKk > 0 Then
            huomiot.Add($"⚠ Ravintola oli suljettuna {k.ToimintakieltoKk} kk viranomaisen toimintakiellon takia. " &
                        "Suljettujen kuukausien kulut, tappio ja maineen lasku sisältyvät vuoden lukuihin.")
        End If
        If k.JalkikateenLaskettu Then
            huomiot.Add("ℹ Laskettu jälkikäteen tallennuksesta (tallennus tehty ennen versiota 1.16.3).")
        End If
        If huomiot.Count > 0 Then y += Huomautus(y, String.Join(vbLf, huomiot), True) + 10

        ' Runko: neljä näkökulmaa kahdessa rivissä, alla muistiinpanot sivun loppuun asti.
        Dim rivikork = Math.Max(NakokulmaKorkeus(k, 0), NakokulmaKorkeus(k, 1))
        Dim riviala = Math.Max(NakokulmaKorkeus(k, 2), NakokulmaKorkeus(k, 3))
        For n = 0 To 3
            ' Even-numbered perspectives go in the left column and odd ones in the right, giving a
            ' 2 × 2 grid: 0 and 1 on top, 2 and 3 below.
            Dim x = If(n Mod 2 = 0, CSng(46), 420.5F)
            Dim y2 = If(n < 2, y, y + rivikork + 14)
            Nakokulma(k, n, x, y2, SARAKE, If(n < 2, rivikork, riviala), True)
        Next
        y += rivikork + 14 + riviala + 12
        Muistiinpanot(y, 1079)

        Alatunniste(sivu, sivuja)
    End Sub

    ''' <summary>Yhden näkökulman kokonaiskorkeus piirtämättä.</summary>
    Private Function NakokulmaKorkeus(k As CalcEngine.Tuloskortti, n As Integer) As Single
        ' Runs the same layout code as drawing, with piirra False and height 0. Because Nakokulma
        ' returns ty − y, the result does not depend on the position passed in.
        Return Nakokulma(k, n, 0, 0, SARAKE, 0, False)
    End Function

    ''' <summary>Yksi näkökulmaruutu: värillinen otsikkopalkki, tasot ja neuvot. Palauttaa kokonaiskorkeuden.</summary>
    Private Function Nakokulma(k As CalcEngine.Tuloskortti, n As Integer,
                               x As Single, y As Single, w As Single, h As Single,
                               Optional piirra As Boolean = True) As Single
        ' The perspective's light value (0 red, 1 yellow, 2 green by the colour mapping below)
        ' drives the header tint, the dot and the status word.
        Dim valo = k.Valo(n)

        If piirra Then
            ' Ruutu ja värillinen otsikkopalkki, jonka väri = kyseisen näkökulman liikennevalo.
            Tayta(New RectangleF(x, y, w, h), Color.FromArgb(252, 252, 250))
            Tayta(New RectangleF(x, y, w, 34), ValoTausta(valo))
            Pallo(x + 12, y + 17, 5, ValoVari(valo))
            Kirjoita(CalcEngine.BSC_OTSIKOT(n), GetFont(8, FontStyle.Bold, False), TekstiVari, x + 24, y + 5)
            Kirjoita(CalcEngine.BSC_KYSYMYKSET(n), GetFont(6.8F, FontStyle.Italic, False), HarmaaVari, x + 24, y + 18)
            KirjoitaOikealle(CalcEngine.BscValoSana(valo), GetFont(7, FontStyle.Bold, False), ValoVari(valo), x + w - 8, y + 12)
        End If
        ' Every piece of content advances ty whether or not anything is drawn. This keeps the
        ' measuring pass and the drawing pass in agreement about the height.
        Dim ty = y + 34 + 6

        ' Strateginen tavoite (selite mittareiden taustalle).
        If piirra Then Kirjoita("Strateginen tavoite:", GetFont(6.8F, FontStyle.Bold, False), HarmaaVari, x + 8, ty)
        ty += 10
        ty += Tekstilohko(CalcEngine.BSC_TAVOITTEET(n), GetFont(7, FontStyle.Regular, False), TekstiVari,
                          x + 8, ty, w - 16, piirra) + 4
        If piirra Then Viiva(x + 8, ty, x + w - 8, ty, ViivaVari, 0.5F, False)
        ty += 5

        ' Mittarit: vasen nimi ja selite, oikea arvo (tasovärillä).
        For Each m In CalcEngine.BscMittarit(k, n)
            If piirra Then
                Pallo(x + 8 + 3, ty + 5.5F, 2.6F, ValoVari(m.Valo))
                ' The metric name is limited to half the box width. The value then gets the width
                ' left after the name, the dot indent and the margins, so long values are
                ' shortened instead of overlapping the name.
                Dim nimi = Lyhenna(m.Nimi, GetFont(7.2F, FontStyle.Regular, False), w * 0.5F)
                Kirjoita(nimi, GetFont(7.2F, FontStyle.Regular, False), TekstiVari, x + 8 + 10, ty)
                Dim mWid = w - 16 - 10 - Mittaa(nimi, GetFont(7.2F, FontStyle.Regular, False)) - 10
                KirjoitaOikealle(Lyhenna(m.Arvo, GetFont(7.2F, FontStyle.Bold, False), mWid), GetFont(7.2F, FontStyle.Bold, False), ValoVari(m.Valo), x + w - 8, ty)
            End If
            ty += 10.5F
            ' Guidance adds a 9-unit line only when it is non-empty, so metrics without guidance
            ' take 13.5 units and metrics with guidance take 22.5.
            If m.Guidance <> "" Then
                If piirra Then Kirjoita(Lyhenna(m.Guidance, GetFont(6.0F, FontStyle.Italic, False), w - 16 - 10),
                                        GetFont(6.0F, FontStyle.Italic, False), HarmaaVari, x + 8 + 10, ty)
                ty += 9
            End If
            ty += 3
        Next

        If piirra Then Viiva(x + 8, ty, x + w - 8, ty, ViivaVari, 0.5F, False)
        ty += 5

        ' Neuvot.
        If piirra Then Kirjoita("Toimintasuositukset", GetFont(7, FontStyle.Bold, False), TekstiVari, x + 8, ty)
        ty += 11
        ty += Tekstilohko(Suositukset(k.AdviceByView(n)), GetFont(6.8F, FontStyle.Regular, False), TekstiVari, x + 8, ty, w - 16, piirra)
        ty += 8

        ' The border is drawn last, around the full assigned height h, which may exceed this box's
        ' own content height when its row partner is taller.
        If piirra Then Reunus(New RectangleF(x, y, w, h), ViivaVari, 0.8F)
        Return ty - y
    End Function

    ''' <summary>"Toimintasuositukset:" (-etuliitteen riisuttu) ja ▶-erotetut neuvot rivitettyinä.</summary>
    Private Shared Function Suositukset(t As String) As String
        ' Null or empty advice is shown as a single dash.
        If String.IsNullOrEmpty(t) Then Return "—"
        If t.StartsWith("Toimintasuositukset:") Then t = t.Substring("Toimintasuositukset:".Length)
        ' For example, "Toimintasuositukset: ▶ Lisää myyntiä ▶ ✓ Hyvä" becomes "• Lisää myyntiä"
        ' and "✓ Hyvä" on separate lines. Entries that are empty after trimming are dropped.
        Dim b = t.Split({"▶"}, StringSplitOptions.RemoveEmptyEntries).Select(Function(o) o.Trim()).Where(Function(o) o <> "").ToList()
        Dim k As New List(Of String)
        For Each o In b
            k.Add(If(o.StartsWith("✓"), o, "• " & o))
        Next
        Return String.Join(vbLf, k)
    End Function

    ''' <summary>Tuloskortin otsikkokaista (profiilivärinen) ja oikea koonti. Palauttaa korkeuden.</summary>
    Private Function Otsikkokaista(y As Single, pieni As String, otsikko As String,
                                   oikeaOts As String, oikeaArvo As String,
                                   oikeaAla As String, oikeaVari As Color) As Single
        Const korkeus As Single = 86
        Tayta(New RectangleF(46, y, PageWidth, korkeus), Tumma)
        Kirjoita(pieni, GetFont(7.0F, FontStyle.Bold, False), HimmeaValkoinen, 60, y + 11)
        ' Both the title and the details line below it are shortened to 515 units, so they stay
        ' clear of the summary box that starts at x = 591.
        Kirjoita(Lyhenna(otsikko, GetFont(15, FontStyle.Bold, False), 515), GetFont(15, FontStyle.Bold, False), Color.White, 60, y + 25)
        Dim ala = $"{p.Perustiedot.Nimi}  |  {p.Perustiedot.Konsepti}  |  {SijaintiNimi(p.Sijainti.Tyyppi)}"
        Kirjoita(Lyhenna(ala, GetFont(8.5F, FontStyle.Regular, False), 515), GetFont(8.5F, FontStyle.Regular, False), HimmeaValkoinen, 60, y + 59)

        Dim oikeaLaatikko = New RectangleF(591, y + 10, 178, 66)
        ' An alpha of 40 gives a faint translucent white panel over the dark band.
        Tayta(oikeaLaatikko, Color.FromArgb(40, 255, 255, 255))
        Dim keski = oikeaLaatikko.X + oikeaLaatikko.Width / 2
        KirjoitaKeskelle(oikeaOts, GetFont(6.0F, FontStyle.Bold, False), HimmeaValkoinen, keski, oikeaLaatikko.Y + 5)
        ' The value is drawn at 15 pt if it fits within the box width minus 10 (168 units).
        ' Otherwise it drops to 11 pt.
        Dim arvoFont = GetFont(If(Mittaa(oikeaArvo, GetFont(15, FontStyle.Bold, False)) > oikeaLaatikko.Width - 10, 11, 15), FontStyle.Bold, False)
        KirjoitaKeskelle(oikeaArvo, arvoFont, oikeaVari, keski, oikeaLaatikko.Y + 16)
        KirjoitaKeskelle(oikeaAla, GetFont(6.5F, FontStyle.Regular, False), HimmeaValkoinen, keski, oikeaLaatikko.Y + 48)
        Return korkeus
    End Function

    ''' <summary>Tietorivi: tekijä, ryhmä, päivämäärä, pelattu kuukausimäärä. Palauttaa korkeuden.</summary>
    Private Function InfoRivi(y As Single) As Single
        Const korkeus As Single = 24
        Reunus(New RectangleF(46, y, PageWidth, korkeus), ViivaVari, 0.8F)
        Dim x As Single = 54
        ' Each field returns its right edge, which becomes the next field's start, so the fields
        ' are chained left to right with fixed widths.
        x = InfoKentta("Tekijä:", s.Tekija, x, y, 232)
        x = InfoKentta("Ryhmä / kurssi:", s.Ryhma, x, y, 178)
        x = InfoKentta("Päivämäärä:", DateTime.Now.ToString("d.M.yyyy"), x, y, 142)
        ' The last field takes whatever width remains up to the 781 right edge, minus a 4-unit
        ' margin.
        InfoKentta("Pelattu:", $"{s.PelatutKk} / 60 kk", x, y, 781 - x - 4)
        Return korkeus
    End Function

    Private Function InfoKentta(otsikko As String, arvo As String, x As Single, y As Single, leveys As Single) As Single
        Kirjoita(otsikko, GetFont(7.0F, FontStyle.Regular, False), HarmaaVari, x, y + 7)
        ' This local p is the x where the value starts, just after the label. Inside this method
        ' it hides the p field.
        Dim p As Single = x + Mittaa(otsikko, GetFont(7.0F, FontStyle.Regular, False)) + 5
        ' A blank value is drawn as an underline, leaving space to write it in by hand.
        If String.IsNullOrWhiteSpace(arvo) Then
            Viiva(p, y + 17, x + leveys - 12, y + 17, HarmaaVari, 0.6F, False)
        Else
            Kirjoita(Lyhenna(arvo, GetFont(8.0F, FontStyle.Bold, False), x + leveys - p - 10), GetFont(8.0F, FontStyle.Bold, False), TekstiVari, p, y + 6)
        End If
        Return x + leveys
    End Function

    ''' <summary>Korostava tai vihreä huomautuslaatikko (taustaväri mukaan). Palauttaa korkeuden.</summary>
    Private Function Huomautus(y As Single, teksti As String, korostus As Boolean) As Single
        Dim fo = GetFont(7.3F, FontStyle.Regular, False)
        ' The text height is measured before anything is drawn, so the background can be sized to
        ' fit. The text is drawn after the fill so the fill does not cover it.
        Dim h = Tekstilohko(teksti, fo, TekstiVari, 58, y + 6, 715, False) + 12
        Tayta(New RectangleF(46, y, PageWidth, h), If(korostus, Color.FromArgb(255, 246, 225), Color.FromArgb(232, 245, 236)))
        ' A 3-unit accent strip on the left edge uses the same yellow or green as the note style.
        Tayta(New RectangleF(46, y, 3, h), If(korostus, Keltainen, Vihrea))
        Tekstilohko(teksti, fo, If(korostus, Color.FromArgb(110, 60, 0), Color.FromArgb(25, 85, 45)), 58, y + 6, 715, True)
        Return h
    End Function

    ''' <summary>Opasteilmoitus-laatikko. Palauttaa tarvittavan korkeuden.</summary>
    Private Function TekstiLaatikko(otsikko As String, teksti As String, x As Single, y As Single,
                                    w As Single, h As Single, piirra As Boolean) As Single
        Dim fo = GetFont(6.8F, FontStyle.Regular, False)
        Dim tekstinKorkeus = Tekstilohko(teksti, fo, TekstiVari, x + 10, y + 22, w - 20, False)
        ' The required height is 22 for the title area, plus the text, plus an 8-unit bottom
        ' margin. This is returned in both passes.
        Dim ka = 22 + tekstinKorkeus + 8
        If piirra Then
            ' Math.Max lets a caller request a box taller than the text needs. A height of 0 falls
            ' back to the measured height.
            Dim r = New RectangleF(x, y, w, Math.Max(h, ka))
            Tayta(r, Color.FromArgb(250, 250, 251))
            Reunus(r, ViivaVari, 0.8F)
            Kirjoita(otsikko, GetFont(8, FontStyle.Bold, False), Tumma, x + 10, y + 6)
            Tekstilohko(teksti, fo, TekstiVari, x + 10, y + 22, w - 20, True)
        End If
        Return ka
    End Function

    ''' <summary>Muistiinpanolaatikko täyttäen sivun alareunaan asti (rivinuotit). Alku = lohkon yläreuna.</summary>
    Private Sub Muistiinpanot(y As Single, ala As Single)
        ' When fewer than 60 units remain, the box is left out entirely instead of being drawn too
        ' small.
        If ala - y < 60 Then Return
        Dim r = New RectangleF(46, y, PageWidth, ala - y)
        Reunus(r, ViivaVari, 0.8F)
        Kirjoita("Omat muistiinpanot / opettajan kommentit", GetFont(8, FontStyle.Bold, False), Tumma, 56, y + 7)
        ' Writing lines start 36 units below the top, repeat every 20 units, and stop 8 units
        ' short of the bottom edge.
        Dim linja = y + 36
        While linja < r.Bottom - 8
            Viiva(56, linja, 771, linja, ViivaVari, 0.5F, False)
            linja += 20
        End While
    End Sub

    Private Sub OsioOtsikko(teksti As String, x As Single, y As Single)
        Kirjoita(teksti, GetFont(8.5F, FontStyle.Bold, False), Tumma, x, y)
    End Sub

    Private Sub Pallo(cx As Single, cy As Single, sade As Single, vari As Color)
        ' The brush is disposed after this single ellipse. The ellipse is centred on (cx, cy) with
        ' radius sade.
        Using s As New SolidBrush(vari)
            Canvas.FillEllipse(s, cx - sade, cy - sade, sade * 2, sade * 2)
        End Using
    End Sub

    Private Shared Function ValoVari(valo As Integer) As Color
        Select Case valo
            Case 1 : Return Keltainen
            Case 2 : Return Vihrea
            ' Every value other than 1 or 2, including negative ones, maps to red. This is why the
            ' summary table avoids this function for light −1.
            Case Else : Return Punainen
        End Select
    End Function

    Private Shared Function ValoTausta(valo As Integer) As Color
        Select Case valo
            Case 1 : Return Color.FromArgb(255, 243, 195)
            Case 2 : Return Color.FromArgb(210, 240, 218)
            Case Else : Return Color.FromArgb(248, 215, 215)
        End Select
    End Function

    ''' <summary>
    ''' The brighter variants here are used for the header band, where the value is drawn on the
    ''' dark Tumma background.
    ''' </summary>
    Private Shared Function KokonaisVariTummalla(valo As Integer) As Color
        Select Case valo
            Case 1 : Return Color.FromArgb(245, 200, 80)
            Case 2 : Return Color.FromArgb(110, 215, 140)
            Case Else : Return Color.FromArgb(245, 120, 120)
        End Select
    End Function
End Class
