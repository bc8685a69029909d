' Provides the shared base for drawing A4 report pages in 1/100-inch page units: layout constants,
' theme colours, a font cache, text measuring, wrapping and drawing helpers, and a page footer.
' Text always goes through Palat, which splits a string into runs of ordinary characters and
' symbol characters, so Mittaa and Kirjoita can give each run its own font and agree on widths.
' Rivita builds wrapped lines from Kappaleet paragraphs, and Tekstilohko draws or only measures
' them. Subclasses draw through the Canvas they pass in and must call Dispose to release the
' cached fonts.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Text.RegularExpressions

''' <summary>
''' A4-raportin piirtäjän pohja: mitat, teemavärit, fontit, yhteiset Kirjoita/Rivita/Tayta/Viiva-apurit
''' ja alatunniste.
''' </summary>
''' <remarks>
''' Fontit (Segoe UI ja symbolifontti) luodaan täällä ja välimuistitetaan. Piirtoalustalle asetetaan
''' reunanpehmennys ja tekstin antialiasointi. Rivita palauttaa (rivi, sisennys)-parit.
''' </remarks>
Friend MustInherit Class A4Piirtaja
    Implements IDisposable

    ' Mitat
    Protected Const Margin As Single = 46.0F          ' sivumarginaali
    ''' <summary>
    ''' The right content edge is Margin + PageWidth = 781. The footer uses this value directly as
    ''' its right edge.
    ''' </summary>
    Protected Const PageWidth As Single = 735.0F      ' sisältöleveys (827 - 2*46)
    Protected Const VALI As Single = 14.0F            ' lohkojen pystyväli
    Protected Const ALATUNNISTE_Y As Single = 1089.0F ' alatunnisteviivan y

    ''' <summary>
    ''' Any character in this string is drawn and measured with the symbol font rather than the text
    ''' font.
    ''' </summary>
    Private Const SYMBOLIT As String = "★☆✓✔✗✘⚠↻●▶"

    ''' <summary>
    ''' The caller owns the Graphics object. Dispose leaves it alone.
    ''' </summary>
    Protected ReadOnly Canvas As Graphics
    ''' <summary>
    ''' The footer shows the start-setup segment only when subclasses set this to a non-empty value;
    ''' LahtoasetelmaLoppu is then drawn in bold right after it.
    ''' </summary>
    Protected LahtoasetelmaNimi As String = ""
    Protected LahtoasetelmaLoppu As String = ""
    ''' <summary>
    ''' Cache keyed by size, style and symbol flag. The cache owns these fonts, so callers must not
    ''' dispose the fonts they get back.
    ''' </summary>
    Private ReadOnly fontit As New Dictionary(Of String, Font)
    Protected ReadOnly TextFormat As StringFormat

    ' Värit
    Protected Shared ReadOnly HarmaaVari As Color = Color.FromArgb(95, 98, 108)
    Protected Shared ReadOnly ViivaVari As Color = Color.FromArgb(200, 204, 210)
    Protected Shared ReadOnly VaaleaVari As Color = Color.FromArgb(244, 246, 248)
    Protected Shared ReadOnly Vihrea As Color = Color.FromArgb(30, 110, 55)
    Protected Shared ReadOnly Keltainen As Color = Color.FromArgb(165, 105, 0)
    Protected Shared ReadOnly Punainen As Color = Color.FromArgb(170, 40, 40)
    Protected Shared ReadOnly TekstiVari As Color = Color.FromArgb(35, 38, 48)
    ''' <summary>
    ''' White with alpha 205, so it is slightly see-through.
    ''' </summary>
    Protected Shared ReadOnly HimmeaValkoinen As Color = Color.FromArgb(205, 255, 255, 255)

    Protected Sub New(g As Graphics)
        Me.Canvas = g
        ' Clones the shared GenericTypographic instance so its flags can be changed without
        ' touching the global one. MeasureTrailingSpaces makes spaces at run edges, such as "  ·
        ' ", count in widths.
        TextFormat = CType(StringFormat.GenericTypographic.Clone, StringFormat)
        TextFormat.FormatFlags = TextFormat.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces Or StringFormatFlags.NoWrap
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
    End Sub

    ''' <summary>Vapauttaa välimuistitetut fontit ja tekstimuodon</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each fnt In fontit.Values : fnt.Dispose() : Next
        fontit.Clear()
        TextFormat.Dispose()
    End Sub

    ''' <summary>Alatunniste: vastuuvapauslauseke, versio- ja tulostusrivi, lähtöasetelma ja "Sivu x / n"</summary>
    Protected Sub Alatunniste(sivu As Integer, sivuja As Integer)
        ' The footer is three stacked parts: a rule, a wrapped notice, then one line that is
        ' left-packed and ends with a right-aligned page counter.
        Dim u As Single = ALATUNNISTE_Y
        Viiva(Margin, u, 781, u, ViivaVari, 0.6F)
        Const Teks As String = "Opetussimulaatio — tulokset ovat laskennallisia arvioita omista oletuksistasi, eivät ennusteita eivätkä liike-, talous-, vero- tai oikeudellista neuvontaa. " +
            "Simuloitu omavalvonta ei ole virallinen Oiva-raportti. " +
            "Uusin versio: www.esimerkki.example"
        Dim h As Single = Tekstilohko(Teks, GetFont(6.3F), HarmaaVari, Margin, u + 4, PageWidth)
        Dim y As Single = u + 6 + h
        Dim versio = $"RavintolaSimulaatio 2026 v{RaporttiTulostus.VERSIO}  ·  {My.Application.Info.Copyright}  ·  tulostettu {Date.Now:d.M.yyyy HH:mm}"
        Kirjoita(versio, GetFont(6.3F), HarmaaVari, Margin, y)
        Dim x As Single = Margin + Mittaa(versio, GetFont(6.3F))
        Dim sivuTeksti = $"Sivu {sivu} / {sivuja}"
        If Not String.IsNullOrEmpty(LahtoasetelmaNimi) Then
            Dim etuliite = "  ·  lähtöasetelma "
            ' The name's room is the right edge 781, minus the bold page text, a 16-unit gap, the
            ' current x, the prefix, the bold ending and, if shown, the warning width. Math.Max
            ' keeps at least 30 units even when the result goes negative.
            Dim tilaa As Single = 781 - Mittaa(sivuTeksti, GetFont(6.3F, FontStyle.Bold)) - 16 - x - Mittaa(etuliite, GetFont(6.3F)) - Mittaa(LahtoasetelmaLoppu, GetFont(6.3F, FontStyle.Bold)) - If(PeliTallennus.LadattuMuokatusta, Mittaa("  ·  ⚠ ladattu muokatusta tallennustiedostosta", GetFont(6.3F, FontStyle.Bold)), 0.0F)
            Dim nimi = Lyhenna(LahtoasetelmaNimi, GetFont(6.3F), Math.Max(30.0F, tilaa))
            Kirjoita(etuliite & nimi, GetFont(6.3F), HarmaaVari, x, y)
            x += Mittaa(etuliite & nimi, GetFont(6.3F))
            Kirjoita(LahtoasetelmaLoppu, GetFont(6.3F, FontStyle.Bold), HarmaaVari, x, y)
            x += Mittaa(LahtoasetelmaLoppu, GetFont(6.3F, FontStyle.Bold))
        End If
        If PeliTallennus.LadattuMuokatusta Then
            Kirjoita("  ·  ⚠ ladattu muokatusta tallennustiedostosta", GetFont(6.3F, FontStyle.Bold), Punainen, x, y)
        End If
        KirjoitaOikealle(sivuTeksti, GetFont(6.3F, FontStyle.Bold), HarmaaVari, 781, y)
    End Sub

    ''' <summary>
    ''' Known location keys map to display names. Any other value passes through unchanged, and
    ''' Nothing becomes "".
    ''' </summary>
    Public Shared Function SijaintiNimi(tyyppi As String) As String
        Select Case tyyppi
            Case "kantakaupunki" : Return "Kantakaupunki"
            Case "kauppakeskus_iso" : Return "Iso kauppakeskus"
            Case "kauppakeskus_lahio" : Return "Lähiökauppakeskus"
            Case "toimisto" : Return "Toimistokeskittymä"
            Case "lahio" : Return "Lähiö"
            Case Else : Return If(tyyppi, "")
        End Select
    End Function
    ''' <summary>
    ''' Colours a score by threshold: 70 and up is green, 40 up to 70 is yellow, and anything lower
    ''' is red. For example, 55 gives Keltainen.
    ''' </summary>
    Protected Shared Function Arvovari(arvo As Double) As Color
        If arvo >= 70 Then Return Vihrea
        If arvo >= 40 Then Return Keltainen
        Return Punainen
    End Function
    Protected Shared Function Eur(arvo As Double) As String
        Dim r = Math.Round(arvo)
        ' Rounding -0.4 gives -0.0, which equals 0. Assigning 0 replaces it with a positive zero
        ' so the output is not "-0 €".
        If r = 0 Then r = 0
        Return r.ToString("N0") & " €"
    End Function
    Protected Shared Function Keur(arvo As Double, etumerkki As Boolean) As String
        ' Shows whole thousands. For example, 12499 rounds to 12, giving "+12 k€" when etumerkki
        ' is set. Zero and negative values get no plus sign.
        Dim r = Math.Round(arvo / 1000)
        If r = 0 Then r = 0
        Return (If(etumerkki AndAlso r > 0, "+", "")) & r.ToString("N0") & " k€"
    End Function

    Protected Function GetFont(pt As Single, Optional tyyli As FontStyle = FontStyle.Regular, Optional symboli As Boolean = False) As Font
        ' The F2 formatting makes sizes that differ only by floating-point noise share one cache
        ' entry.
        Dim avain = $"{pt:F2}|{CInt(tyyli)}|{symboli}"
        Dim fnt As Font = Nothing
        If Not fontit.TryGetValue(avain, fnt) Then
            ' Converts points to 1/100-inch world units. For example, 6.3 pt becomes 8.75 units.
            fnt = New Font(If(symboli, "Segoe UI Symbol", "Segoe UI"), pt * 100 / 72, tyyli, GraphicsUnit.World)
            fontit(avain) = fnt
        End If
        Return fnt
    End Function
    Protected Function SymboliFontti(fnt As Font) As Font
        ' Turns the world-unit size back into points, so 8.75 gives 6.3, which finds the same
        ' cache key as the original request.
        Return GetFont(fnt.Size * 72 / 100, fnt.Style, True)
    End Function
    Protected Shared Function OnSymboli(c As Char) As Boolean
        Return SYMBOLIT.IndexOf(c) >= 0
    End Function
    Protected Function Mittaa(t As String, fnt As Font) As Single
        Dim leveys = 0.0F
        For Each p In Palat(t)
            ' Each run is measured with the font Kirjoita will draw it in, so this sum equals the
            ' width Kirjoita actually advances.
            leveys += Canvas.MeasureString(p.teksti, If(p.symboli, SymboliFontti(fnt), fnt), PointF.Empty, TextFormat).Width
        Next
        Return leveys
    End Function
    Protected Sub Kirjoita(t As String, fnt As Font, vari As Color, x As Single, y As Single)
        Using b = New SolidBrush(vari)
            For Each p In Palat(t)
                Dim fnt2 = If(p.symboli, SymboliFontti(fnt), fnt)
                Canvas.DrawString(p.teksti, fnt2, b, x, y, TextFormat)
                ' Advances by the measured width of each run, so mixed-font text runs on without
                ' gaps or overlaps.
                x += Canvas.MeasureString(p.teksti, fnt2, PointF.Empty, TextFormat).Width
            Next
        End Using
    End Sub
    Protected Sub KirjoitaOikealle(t As String, fnt As Font, vari As Color, oikea As Single, y As Single)
        Kirjoita(t, fnt, vari, oikea - Mittaa(t, fnt), y)
    End Sub
    Protected Sub KirjoitaKeskelle(t As String, fnt As Font, vari As Color, keski As Single, y As Single)
        Kirjoita(t, fnt, vari, keski - Mittaa(t, fnt) / 2, y)
    End Sub

    Protected Function Lyhenna(t As String, fnt As Font, maksimi As Single) As String
        If t Is Nothing Then Return ""
        If Mittaa(t, fnt) <= maksimi Then Return t
        Dim n = t.Length
        ' Drops one character at a time until the trimmed prefix plus "…" fits. At least one
        ' character is kept, so a very small maksimi can still give a result wider than maksimi.
        Do While n > 1 AndAlso Mittaa(t.Substring(0, n).TrimEnd & "…", fnt) > maksimi
            n -= 1
        Loop
        Return t.Substring(0, n).TrimEnd & "…"
    End Function

    ''' <summary>Piirtää rivitetyn tekstin; palauttaa lohkon korkeuden</summary>
    Protected Function Tekstilohko(teksti As String, fnt As Font, vari As Color, x As Single, y As Single, leveys As Single, Optional piirra As Boolean = True) As Single
        ' Uses a line height of 1.3 × the font size. For example, 8.75 gives 11.375. When piirra
        ' is False, only the height is computed, for layout.
        Dim rivikorko = fnt.Size * 1.3F
        Dim k = y
        For Each rivi In Rivita(teksti, fnt, leveys)
            If rivi.teksti = "" Then
                k += rivikorko * 0.45F  'tyhjä rivi: 0,45 rivikorkeutta
            Else
                If piirra Then Kirjoita(rivi.teksti, fnt, vari, x + rivi.sisennys, k)
                k += rivikorko
            End If
        Next
        Return k - y
    End Function

    ''' <summary>Rivittää tekstin annetulle leveydelle sana sanalta. Palauttaa rivit sisennyksineen</summary>
    Protected Function Rivita(teksti As String, fnt As Font, leveys As Single) As List(Of (teksti As String, sisennys As Single))
        Dim r As New List(Of (teksti As String, sisennys As Single))
        Dim loppusisennys = 0.0F  'edellisen luettelokohdan merkin leveys sisennettyjä jatkorivejä varten
        For Each kappale In Kappaleet(teksti)
            If kappale.Trim = "" Then
                r.Add(("", 0))
                loppusisennys = 0
                Continue For
            End If
            ' Counts leading spaces, and those spaces become a pixel indent measured in this font.
            Dim sis = kappale.Length - kappale.TrimStart.Length
            Dim sisL = If(sis > 0, Mittaa(New String(" "c, sis), fnt), 0.0F)
            ' A paragraph indented by two or more spaces after a bullet paragraph aligns with the
            ' text after that bullet's marker, not with its own spaces.
            If sis >= 2 AndAlso loppusisennys > 0 Then sisL = loppusisennys  'sisennetty rivi jatkaa edellisen luettelokohdan tekstin tasalta
            Dim bullettiLev = 0.0F
            ' Matches a marker followed by whitespace: •, -, a number with a dot, or a run of
            ' symbol marks. Lines after the first are pushed right by the marker's width so
            ' wrapped text lines up under the item text.
            Dim bulletti = Regex.Match(kappale.Trim, "^(•|-|\d+\.|[★✓✗⚠~]+)\s+")  'luettelomerkin jälkeiset rivit sisennetään merkin leveydellä
            If bulletti.Success Then bullettiLev = Mittaa(bulletti.Value, fnt)
            ' Only an unindented paragraph sets the marker width used by later indented
            ' paragraphs. It sets zero when there is no marker.
            If sis = 0 Then loppusisennys = bullettiLev
            Dim rivi = ""
            Dim ekaSana = True
            For Each sana In kappale.Trim.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim kokeilu = If(rivi = "", sana, rivi & " " & sana)
                Dim nLev = sisL + (If(ekaSana, 0.0F, bullettiLev))
                ' The rivi <> "" check puts a single word wider than the available width on its
                ' own line instead of looping. nLev is computed before ekaSana changes, so the
                ' first line gets no bullet offset.
                If rivi <> "" AndAlso Mittaa(kokeilu, fnt) > leveys - nLev Then
                    r.Add((rivi, nLev))
                    rivi = sana
                    ekaSana = False
                Else
                    rivi = kokeilu
                End If
            Next
            If rivi <> "" Then r.Add((rivi, sisL + (If(ekaSana, 0.0F, bullettiLev))))
        Next
        Return r
    End Function

    ''' <summary>Jakaa tekstin kappaleiksi ja yhdistää katkenneet rivit edelliseen kappaleeseen</summary>
    Protected Shared Function Kappaleet(teksti As String) As List(Of String)
        Dim t As New List(Of String)
        If String.IsNullOrEmpty(teksti) Then Return t
        ' Removes CR characters so both CRLF and LF line breaks split the same way.
        For Each kappale In teksti.Replace(vbCr, "").Split(CChar(vbLf))
            Dim rivi = kappale.TrimEnd
            ' pehmeät rivinvaihdot eivät ole kappalejakoja
            If t.Count > 0 AndAlso OnJatkoa(t(t.Count - 1), rivi) Then
                ' A soft break is merged into the previous paragraph with a single space.
                t(t.Count - 1) = t(t.Count - 1).TrimEnd & " " & rivi.Trim
            Else
                t.Add(rivi)
            End If
        Next
        Return t
    End Function
    Protected Shared Function OnJatkoa(edellinen As String, seuraava As String) As Boolean
        Dim v = edellinen.Trim, s = seuraava.Trim
        If v = "" OrElse s = "" Then Return False
        ' A line ending in one of ". : ! ? )" closes its paragraph.
        If ".:!?)".IndexOf(v(v.Length - 1)) >= 0 Then Return False 'lause päättyy, uusi kappale
        If Not Char.IsLetterOrDigit(s(0)) Then Return False 'luettelomerkki tai muu merkki aloittaa uuden kappaleen
        If Regex.IsMatch(s, "^\d+\.\s") Then Return False 'numeroitu kohta "9. ..." on uusi kappale
        If seuraava.Length - seuraava.TrimStart.Length >= 2 OrElse Char.IsLower(s(0)) Then Return True  'sisennys tai pieni alkukirjain tarkoittaa jatkoriviä
        ' With no other clue, the lines are joined when the previous one ends in a lowercase
        ' letter and the next one does not look like a "label: value" line.
        Return Char.IsLower(v(v.Length - 1)) AndAlso Not s.Contains(": ")
    End Function

    Protected Sub Tayta(r As RectangleF, vari As Color)
        Using b = New SolidBrush(vari)
            Canvas.FillRectangle(b, r)
        End Using
    End Sub
    Protected Sub Reunus(r As RectangleF, vari As Color, Optional paksuus As Single = 0.8F)
        Using p = New Pen(vari, paksuus)
            Canvas.DrawRectangle(p, r.X, r.Y, r.Width, r.Height)
        End Using
    End Sub
    Protected Sub Viiva(x1 As Single, y1 As Single, x2 As Single, y2 As Single, vari As Color, Optional paksuus As Single = 0.8F, Optional katko As Boolean = False)
        Using p = New Pen(vari, paksuus)
            ' Dashes are 4 units drawn and 3 left blank, scaled by the pen width.
            If katko Then p.DashPattern = New Single() {4, 3}
            Canvas.DrawLine(p, x1, y1, x2, y2)
        End Using
    End Sub

    ''' <summary>Pilkkoo tekstin palasiksi symbolifontin ja tekstifontin välillä mittausta ja piirtoa varten</summary>
    Protected Iterator Function Palat(t As String) As IEnumerable(Of (teksti As String, symboli As Boolean))
        If String.IsNullOrEmpty(t) Then Return
        Dim alku = 0
        For i = 1 To t.Length
            ' Yields a run each time symbol-ness changes and once at the end. For example, "✓ ok"
            ' gives ("✓", True) and (" ok", False), and a one-character string gives one run.
            If i = t.Length OrElse OnSymboli(t(i)) <> OnSymboli(t(alku)) Then
                Yield (t.Substring(alku, i - alku), OnSymboli(t(alku)))
                alku = i
            End If
        Next
    End Function

End Class
