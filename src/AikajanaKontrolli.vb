' Draws a month-by-month timeline of 12 to 60 columns: seasonal-factor bars, one row per
' environmental event, and optional rows for investments, holiday days, monthly results and a cash
' forecast. Setting Sijainti fills the factor arrays and the event list through Laske, and nothing
' is drawn until a location has been set; the other data properties only store their input and
' repaint. OnPaint stacks the rows top to bottom with a running y offset whose row sizes match
' TarvittavaKorkeus, and every row places its cells through Sarake so the columns line up. Mouse
' movement maps the pointer to a column and builds a tooltip from the same data. PiirraKassaKayra
' is Friend Shared and takes the column mapping as a delegate.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports RavintolaSimulaatio.CalcEngine

''' <summary>
''' Aikajana: sijainnin kausikerroin kuukausittain, ympäristöhäiriöt, investoinnit, lomat,
''' kuukausitulos ja kassaennuste. Laaja = nimisarake ja selitteet.
''' </summary>
Public Class AikajanaKontrolli
    Inherits Control

    ''' <summary>
    ''' Finnish culture, so decimals use a comma in every label and tooltip, e.g. 1.25 becomes
    ''' "1,25".
    ''' </summary>
    Private Shared ReadOnly FI As New Globalization.CultureInfo("fi-FI")
    ''' <summary>
    ''' Full month names indexed 0–11; KkNimi maps a round to them with (kierros - 1) Mod 12.
    ''' </summary>
    Friend Shared ReadOnly KUUKAUDET() As String =
        {"tammikuu", "helmikuu", "maaliskuu", "huhtikuu", "toukokuu", "kesäkuu",
         "heinäkuu", "elokuu", "syyskuu", "lokakuu", "marraskuu", "joulukuu"}
    ''' <summary>
    ''' One-letter month initials drawn under each bar, but only when a column is at least 9 px
    ''' wide.
    ''' </summary>
    Private Shared ReadOnly KIRJAIMET() As String = {"T", "H", "M", "H", "T", "K", "H", "E", "S", "L", "M", "J"}

    Private Shared ReadOnly VARI_PALKKI As Color = Color.FromArgb(120, 160, 215)
    Private Shared ReadOnly VARI_PALKKI_NYT As Color = Color.FromArgb(40, 90, 160)
    Private Shared ReadOnly VARI_MENETYS As Color = Color.FromArgb(250, 215, 185)
    Private Shared ReadOnly VARI_MENETYS_REUNA As Color = Color.FromArgb(200, 110, 40)
    Private Shared ReadOnly VARI_TEKSTI As Color = Color.FromArgb(60, 70, 90)
    Private Shared ReadOnly VARI_HIMMEA As Color = Color.FromArgb(130, 135, 145)
    Private Shared ReadOnly VARI_VIIVA As Color = Color.FromArgb(215, 218, 225)
    Private Shared ReadOnly INV_TAUSTA As Color = Color.FromArgb(232, 228, 250)
    Private Shared ReadOnly INV_REUNA As Color = Color.FromArgb(95, 80, 170)
    Private Shared ReadOnly INV_MAKSU As Color = Color.FromArgb(95, 80, 170)
    Private Shared ReadOnly TULOS_PLUS As Color = Color.FromArgb(46, 125, 70)
    Private Shared ReadOnly TULOS_MIINUS As Color = Color.FromArgb(180, 45, 45)
    ''' <summary>
    ''' Short month names used by KkNimiLyhyt, for example in an event's "last month" text and the
    ''' lowest-cash label.
    ''' </summary>
    Private Shared ReadOnly LYHYET() As String = {"tammi", "helmi", "maalis", "huhti", "touko", "kesä",
                                                  "heinä", "elo", "syys", "loka", "marras", "joulu"}

    ''' <summary>
    ''' Friend so the legend and the cash curve in PiirraKassaKayra share the same solid line
    ''' colour.
    ''' </summary>
    Friend Shared ReadOnly KASSA_VARI As Color = Color.FromArgb(30, 80, 150)
    Friend Shared ReadOnly MINIMI_VARI As Color = Color.FromArgb(190, 45, 45)
    Private Shared ReadOnly VAJE_TAUSTA As Color = Color.FromArgb(252, 225, 225)
    Friend Shared ReadOnly VERTAILU_VARI As Color = Color.FromArgb(150, 150, 160)
    ''' <summary>
    ''' Top margin: the year headings sit above it, the bars start at it, and the wide layout also
    ''' uses it as the right end of the short legend line samples.
    ''' </summary>
    Private Const YLA = 16

    ''' <summary>
    ''' Only meaningful once _onSijainti is True; Laske returns early until then.
    ''' </summary>
    Private _sijainti As SijaintiProfiili
    Private _onSijainti As Boolean
    ''' <summary>
    ''' Number of month columns, kept within 12–60 by the Kuukausia setter.
    ''' </summary>
    Private _kuukausia As Integer = 24
    ''' <summary>
    ''' 1-based round to highlight; 0 or anything outside 1.._kuukausia highlights nothing.
    ''' </summary>
    Private _nykyinenKk As Integer = 0
    Private _laaja As Boolean = False

    ''' <summary>
    ''' Per-month factor including disturbances, index kk - 1; empty until Laske runs, and OnPaint
    ''' and OnMouseMove check the empty length to skip work.
    ''' </summary>
    Private _kerroin() As Double = {}
    ''' <summary>
    ''' Per-month factor without disturbances, same indexing as _kerroin; the gap between the two is
    ''' drawn as the lost share.
    ''' </summary>
    Private _perus() As Double = {}
    Private _tapahtumat As New List(Of AikajanaTapahtuma)
    Private _ennuste As List(Of EnnusteKuukausi) = Nothing
    Private _investoinnit() As Investointi = Nothing
    ''' <summary>
    ''' Holiday days summed over roles for months 1–60, or Nothing when there are none, which hides
    ''' the holiday row.
    ''' </summary>
    Private _lomat() As Double = Nothing
    ''' <summary>
    ''' Tooltip text per month listing each role's holiday days, same indexing as _lomat.
    ''' </summary>
    Private _lomaTeksti() As String = Nothing
    Private _historia() As KuukausiTila = Nothing
    Private ReadOnly _vihje As New ToolTip With {.InitialDelay = 200, .ReshowDelay = 100, .AutoPopDelay = 15000}
    ''' <summary>
    ''' Month whose tooltip text is currently set, -1 when hidden; lets OnMouseMove rebuild the text
    ''' only when the pointer crosses into another column.
    ''' </summary>
    Private _vihjeKk As Integer = -1

    Public Sub New()
        ' Double buffering plus UserPaint and AllPaintingInWmPaint avoid flicker, and ResizeRedraw
        ' repaints on resize because every column width is derived from ClientSize.
        DoubleBuffered = True
        SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        BackColor = Color.White
        Font = New Font("Segoe UI", 8.0!)
    End Sub

    ''' <summary>
    ''' Setting a location marks the control ready and recomputes both factor arrays and the event
    ''' list for the current month count.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Sijainti() As SijaintiProfiili
        Get
            Return _sijainti
        End Get
        Set(value As SijaintiProfiili)
            _sijainti = value
            _onSijainti = True
            Laske()
        End Set
    End Property

    ''' <summary>
    ''' Values are clamped and the arrays rebuilt, e.g. 6 becomes 12 and 100 becomes 60; before a
    ''' location is set Laske does nothing, but the clamped count is kept for later.
    ''' </summary>
    <DefaultValue(24)>
    Public Property Kuukausia() As Integer
        Get
            Return _kuukausia
        End Get
        Set(value As Integer)
            _kuukausia = Math.Max(12, Math.Min(60, value))
            Laske()
        End Set
    End Property

    ''' <summary>Nykyinen kierros (1…) — sen sarake korostetaan.</summary>
    <DefaultValue(0)>
    Public Property NykyinenKk() As Integer
        Get
            Return _nykyinenKk
        End Get
        Set(value As Integer)
            ' Only repaints; no recomputation is needed because the highlight is applied while
            ' drawing.
            _nykyinenKk = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Tuleva kassaennuste. Tyhjä = kassariviä ei piirretä.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Ennuste() As List(Of EnnusteKuukausi)
        Get
            Return _ennuste
        End Get
        Set(value As List(Of EnnusteKuukausi))
            ' Only stores and repaints; the extra height the cash row needs is reported by
            ' TarvittavaKorkeus, not applied here.
            _ennuste = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Tehdyt investoinnit — näytetään omalla rivillään.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Investoinnit() As Investointi()
        Get
            Return _investoinnit
        End Get
        Set(value As Investointi())
            _investoinnit = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Vuorolistan lomapäivät per kuukausi (60 kk:n ulottuma) — näytetään lomat-rivillä.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public WriteOnly Property Vuorolista() As VuorolistaTiedot?
        Set(value As VuorolistaTiedot?)
            ' Cleared first so a missing value, or one without holiday data, removes the row.
            _lomat = Nothing
            _lomaTeksti = Nothing
            If value.HasValue AndAlso value.Value.LomaPaivat IsNot Nothing Then
                ' Fixed 60 slots regardless of Kuukausia, since 60 is the largest allowed month
                ' count.
                _lomat = New Double(59) {}
                _lomaTeksti = New String(59) {}
                For kk = 1 To 60
                    Dim kuka As New List(Of String)
                    ' Four roles, 0–3, summed into one number per month while each role's share
                    ' goes into the tooltip text.
                    For roo = 0 To 3
                        Dim pv = LomaPaiviaKuussa(value.Value, roo, kk)
                        If pv > 0 Then
                            _lomat(kk - 1) += pv
                            kuka.Add($"{ROOLI_NIMET(roo).ToLower} {pv:0} pv")
                        End If
                    Next
                    _lomaTeksti(kk - 1) = String.Join(", ", kuka)
                Next
                ' A roster with no holiday days at all is treated like no roster, so the row and
                ' its height disappear.
                If _lomat.Sum() = 0 Then _lomat = Nothing
            End If
            Invalidate()
        End Set
    End Property

    ''' <summary>Toteutuneet kuukausitulokset (peli käynnissä) — jatkumo toteutuneesta ennusteeksi.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public WriteOnly Property Historia() As KuukausiTila()
        Set(value As KuukausiTila())
            ' Entries with Vuosi 0 count as not yet played; KuukaudenTulos and OnTulos skip them.
            _historia = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Kuukauden tulos (EUR). Toteutunut tulos ensisijaisesti; muuten ennusteesta.</summary>
    Private Function KuukaudenTulos(kierros As Integer, ByRef toteutunut As Boolean) As Double?
        ' Realised history wins over the forecast: a round within the history array whose Vuosi is
        ' above 0 returns its result with toteutunut True; otherwise the first forecast entry with
        ' the same round is used, and Nothing when neither has it.
        toteutunut = False
        If _historia IsNot Nothing AndAlso kierros >= 1 AndAlso kierros <= _historia.Length AndAlso _historia(kierros - 1).Vuosi > 0 Then
            toteutunut = True
            Return _historia(kierros - 1).KuukausiTulosEur
        End If
        If OnEnnuste Then
            For Each e As EnnusteKuukausi In _ennuste
                If e.Kierros = kierros Then Return e.TulosEur
            Next
        End If
        Return Nothing
    End Function

    Private ReadOnly Property OnTulos() As Boolean
        Get
            ' The result row is shown when there is a forecast or at least one played history
            ' month.
            Return If(OnEnnuste OrElse (_historia IsNot Nothing AndAlso _historia.Any(Function(k) k.Vuosi > 0)), True, False)
        End Get
    End Property

    Private ReadOnly Property OnLomat() As Boolean
        Get
            Return _lomat IsNot Nothing
        End Get
    End Property

    Private ReadOnly Property OnInvestoinnit() As Boolean
        Get
            Return _investoinnit IsNot Nothing AndAlso _investoinnit.Length > 0
        End Get
    End Property

    <DefaultValue(False)>
    Public Property Laaja() As Boolean
        Get
            Return _laaja
        End Get
        Set(value As Boolean)
            _laaja = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Nimisarakkeen leveys (vain laajassa tilassa).</summary>
    Private ReadOnly Property NimiLeveys() As Integer
        Get
            ' Width of the name column at the left; in compact mode it is 0 and the columns start
            ' at the left edge.
            Return If(_laaja, 170, 0)
        End Get
    End Property

    Private ReadOnly Property PalkkiKorkeus() As Integer
        Get
            ' Height of the bar area; the wide layout needs 140 px so its four-line legend fits
            ' beside the bars.
            Return If(_laaja, 140, 46)
        End Get
    End Property

    Private ReadOnly Property RiviKorkeus() As Integer
        Get
            Return If(_laaja, 22, 13)
        End Get
    End Property

    Private ReadOnly Property KkRivi() As Integer
        Get
            ' Height of the month-letter strip under the bars.
            Return If(_laaja, YLA, 12)
        End Get
    End Property

    ''' <summary>Tarvittava korkeus nykyisillä tiedoilla.</summary>
    Public Function TarvittavaKorkeus() As Integer
        ' Sums the same row heights OnPaint advances by, counting at least one event row because
        ' an empty list still draws the "no disturbances" line. Example compact, two events,
        ' investments and a history-only result row: 16+46+12+6+2·13+4+17+17 = 144.
        Dim rivit = Math.Max(1, _tapahtumat.Count)
        Return YLA + PalkkiKorkeus + KkRivi + 6 + rivit * RiviKorkeus + 4 +
               If(OnInvestoinnit, RiviKorkeus + 4, 0) + If(OnLomat, RiviKorkeus + 4, 0) +
               If(OnTulos, RiviKorkeus + 4, 0) + If(OnEnnuste, KassaKorkeus + 8, 0)
    End Function

    Private ReadOnly Property KassaKorkeus() As Integer
        Get
            Return If(_laaja, 96, 36)
        End Get
    End Property

    Private ReadOnly Property OnEnnuste() As Boolean
        Get
            Return _ennuste IsNot Nothing AndAlso _ennuste.Count > 0
        End Get
    End Property

    Private Function Sarake(kk As Integer) As RectangleF
        Dim alku As Single = NimiLeveys + 2.0F
        ' Available width is split evenly; e.g. compact at width 484 with 24 months gives alku 2
        ' and (484-4)/24 = 20, so month 3 starts at x 42 and spans the full client height.
        Dim pSar As Single = (ClientSize.Width - alku - 2.0F) / _kuukausia
        Return New RectangleF(alku + (kk - 1) * pSar, 0, pSar, ClientSize.Height)
    End Function

    Private Sub Laske()
        ' Without a location there is nothing to compute from, so the arrays stay empty and
        ' OnPaint draws nothing.
        If Not _onSijainti Then Return
        ReDim _kerroin(_kuukausia - 1)
        ReDim _perus(_kuukausia - 1)
        For kk = 1 To _kuukausia
            ' Round to year and calendar month, e.g. kk 14 gives year 2 and month 2.
            Dim v As Integer = (kk - 1) \ 12 + 1
            Dim kkNum As Integer = (kk - 1) Mod 12 + 1
            _kerroin(kk - 1) = LaskeKausiKerroin(_sijainti, v, kkNum)
            _perus(kk - 1) = LaskeKausiKerroinIlmanHairioita(_sijainti, v, kkNum)
        Next
        ' The event list is rebuilt with the location, so events and factors always come from the
        ' same profile.
        _tapahtumat = LuoAikajana(_sijainti)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit

        ' Before a location is set, or if the factors were never computed, only the background is
        ' painted.
        If Not _onSijainti OrElse _kerroin.Length = 0 Then Return
        Using fB = New Font(Font.FontFamily, If(_laaja, 8.0!, 7.0!))
        Using fO = New Font(Font.FontFamily, If(_laaja, 8.5!, 7.0!), FontStyle.Bold)

        ' palkkiY is the top of the bar area and viivaY its bottom baseline; every later row is
        ' placed below viivaY.
        Dim palkkiY As Integer = YLA
        Dim viivaY As Integer = YLA + PalkkiKorkeus

        ' Skaala sijainnin vuosihuippuun asti, pieni reunavara yläpuolelle.
        Dim skHuippu As Double = Math.Max(1.3, _perus.Max()) + 0.05

        ' Vuosien otsikot ja erottimet
        Dim vuosia As Integer = (_kuukausia + 11) \ 12
        For v As Integer = 1 To vuosia
            ' Each year heading is drawn at the first column of that year; years after the first
            ' also get a vertical separator just left of it.
            With Sarake((v - 1) * 12 + 1)
                Using erottaja As New Pen(VARI_VIIVA)
                    If v > 1 Then g.DrawLine(erottaja, .X - 1.0F, 2.0F, .X - 1.0F, ClientSize.Height - 2)
                End Using
                TextRenderer.DrawText(g, "Vuosi " & v, fO, New Point(CInt(.X) + 2, 1), VARI_TEKSTI,
                              TextFormatFlags.Left Or TextFormatFlags.NoPadding)
            End With
        Next


        ' Dotted reference line at factor 1.00. Example: with a largest undisturbed factor of 1.2
        ' the scale top is 1.35, so in compact mode the line sits 46/1.35 ≈ 34 px above the
        ' baseline.
        Dim perusY As Single = CSng(viivaY - 1.0 / skHuippu * PalkkiKorkeus)
        Using perusViiva As New Pen(Color.FromArgb(170, 175, 185)) With {.DashStyle = DashStyle.Dot}
            g.DrawLine(perusViiva, NimiLeveys + 2.0F, perusY, ClientSize.Width - 2, perusY)
        End Using

        ' Palkit: kysyntä + häiriöiden viemä osuus
        For kk = 1 To _kuukausia
            Dim s = Sarake(kk)
            ' A gap of 1.5 px on each side for columns wider than 8 px, otherwise 0.5 px, with at
            ' least 1 px of bar left.
            Dim irrotus As Single = If(s.Width > 8.0F, 1.5F, 0.5F)
            Dim vasen As Single = s.X + irrotus
            Dim lev As Single = Math.Max(1.0F, s.Width - 2 * irrotus)
            ' Bar heights in pixels on the same scale; e.g. factors 1.1 and 0.9 at scale 1.35 and
            ' height 46 give 37.5 and 30.7 px.
            Dim yPerus As Single = CSng(_perus(kk - 1) / skHuippu * PalkkiKorkeus)
            Dim yKys As Single = CSng(_kerroin(kk - 1) / skHuippu * PalkkiKorkeus)
            ' The lost-share band is drawn only when the undisturbed bar is over half a pixel
            ' taller, and it sits on top of the disturbed bar, which is filled next.
            If yPerus > yKys + 0.5 Then ' häiriöiden viemä osuus
                Using pb As New SolidBrush(VARI_MENETYS)
                    g.FillRectangle(pb, vasen, viivaY - yPerus, lev, yPerus - yKys)
                End Using
                Using rp As New Pen(VARI_MENETYS_REUNA, 1.0F)
                    g.DrawLine(rp, vasen, viivaY - yPerus, vasen + lev, viivaY - yPerus)
                End Using
            End If
            ' The current round's bar uses the darker colour, and later a frame is drawn around
            ' its whole column.
            Using p As New SolidBrush(If(kk = _nykyinenKk, VARI_PALKKI_NYT, VARI_PALKKI))
                g.FillRectangle(p, vasen, viivaY - yKys, lev, yKys)
            End Using

            If s.Width >= 9 Then
                Dim kkIndeksi = (kk - 1) Mod 12
                TextRenderer.DrawText(g, KIRJAIMET(kkIndeksi), fB,
                                      New Rectangle(CInt(s.X), viivaY + 1, CInt(Math.Ceiling(s.Width)), KkRivi),
                                      VARI_HIMMEA, TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPadding)
            End If
        Next

        ' Perusviiva palkkien alle
        Using suorite As New Pen(Color.FromArgb(150, 155, 165))
            g.DrawLine(suorite, NimiLeveys + 2.0F, viivaY, ClientSize.Width - 2, viivaY)
        End Using

        ' The wide layout's legend for the bars; its line and swatch positions are fixed offsets
        ' from the top of the bar area.
        If _laaja Then
            ' Selite nimisarakkeeseen
            TextRenderer.DrawText(g, "Kysyntä (kausikerroin)", fO, New Point(4, palkkiY + 2), VARI_TEKSTI,
                                  TextFormatFlags.Left Or TextFormatFlags.NoPadding)
            Using perusViiva As New Pen(Color.FromArgb(170, 175, 185)) With {.DashStyle = DashStyle.Dot}
                g.DrawLine(perusViiva, 4, palkkiY + 30, YLA, palkkiY + 30)
            End Using
            TextRenderer.DrawText(g, "1,00 = normaali kuukausi", fB, New Point(20, palkkiY + 23), VARI_HIMMEA,
                                  TextFormatFlags.Left Or TextFormatFlags.NoPadding)
            Using pb As New SolidBrush(VARI_PALKKI)
                g.FillRectangle(pb, 4, palkkiY + 43, 12, 10)
            End Using
            TextRenderer.DrawText(g, "kysyntä häiriöineen", fB, New Point(20, palkkiY + 41), VARI_HIMMEA,
                                  TextFormatFlags.Left Or TextFormatFlags.NoPadding)
            Using pm As New SolidBrush(VARI_MENETYS)
                g.FillRectangle(pm, 4, palkkiY + 61, 12, 10)
            End Using
            TextRenderer.DrawText(g, "häiriöiden viemä osuus", fB, New Point(20, palkkiY + 59), VARI_HIMMEA,
                                  TextFormatFlags.Left Or TextFormatFlags.NoPadding)
        End If

        ' Nykyinen kierros: korostetun palkin reunus
        If _nykyinenKk >= 1 AndAlso _nykyinenKk <= _kuukausia Then
            Dim s = Sarake(_nykyinenKk)
            Using kehys As New Pen(VARI_PALKKI_NYT, 1.5F)
                g.DrawRectangle(kehys, s.X, palkkiY - 1, s.Width - 1, PalkkiKorkeus + 1)
            End Using
        End If

        ' Start of the event rows; the same offsets are summed in TarvittavaKorkeus.
        Dim rivi As Integer = viivaY + KkRivi + 6

        ' An empty event list still takes one row for this message, matching the minimum of one
        ' row counted in TarvittavaKorkeus.
        If _tapahtumat.Count = 0 Then
            TextRenderer.DrawText(g, "Ei ympäristöhäiriöitä valittuna", fB,
                                  New Point(NimiLeveys + 4, rivi), VARI_HIMMEA,
                                  TextFormatFlags.Left Or TextFormatFlags.NoPadding)
        End If

        For Each t In _tapahtumat
            If _laaja Then
                TextRenderer.DrawText(g, t.Nimi, fB,
                                      New Rectangle(4, rivi, NimiLeveys - 6, RiviKorkeus - 4),
                                      VARI_TEKSTI, TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding Or
                                                   TextFormatFlags.EndEllipsis)
            End If
            ' Bars are inset by 1 px top and 3 px in total height so neighbouring event rows don't
            ' touch.
            PiirraTapahtuma(g, t, rivi + 1, RiviKorkeus - 3, fB)
            rivi += RiviKorkeus
        Next
        If _tapahtumat.Count = 0 Then rivi += RiviKorkeus

        ' Tehdyt investoinnit: maksukuukausi tummalla, vaikutuskuukaudet vaalealla taustalla.
        If OnInvestoinnit Then
            Using erottaja As New Pen(VARI_VIIVA)
                g.DrawLine(erottaja, 2, rivi + 1, ClientSize.Width - 2, rivi + 1)
            End Using
            If _laaja Then
                TextRenderer.DrawText(g, "Investoinnit", fO, New Rectangle(4, rivi + 4, NimiLeveys - 6, RiviKorkeus - 4),
                                      VARI_TEKSTI, TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            End If
            PiirraInvestoinnit(g, rivi + 5, RiviKorkeus - 3, fB)
            rivi += RiviKorkeus + 4
        End If

        ' Lomapäivät (60 kk:n ulottuma vuorolistasta)
        If OnLomat Then
            Using erottaja As New Pen(VARI_VIIVA)
                g.DrawLine(erottaja, 2, rivi + 1, ClientSize.Width - 2, rivi + 1)
            End Using
            If _laaja Then
                TextRenderer.DrawText(g, "Lomat (pv)", fO, New Rectangle(4, rivi + 4, NimiLeveys - 6, RiviKorkeus - 4),
                                      VARI_TEKSTI, TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            End If
            ' Capped at 60 because _lomat only has 60 slots; the clamp on Kuukausia keeps this
            ' within range.
            For kk = 1 To Math.Min(_kuukausia, 60)
                If _lomat(kk - 1) <= 0 Then Continue For
                Dim s = Sarake(kk)
                Using pb As New SolidBrush(Color.FromArgb(200, 230, 235))
                    g.FillRectangle(pb, s.X + 1.0F, rivi + 5, Math.Max(2.0F, s.Width - 2.0F), RiviKorkeus - 3)
                End Using
                Dim teksti = _lomat(kk - 1).ToString("0")
                ' The day count is printed only if it fits in the column; the tinted cell alone
                ' marks the month otherwise.
                If TextRenderer.MeasureText(g, teksti, fB, Size.Empty, TextFormatFlags.NoPadding).Width <= s.Width - 1 Then
                    TextRenderer.DrawText(g, teksti, fB,
                                          New Rectangle(CInt(s.X), rivi + 5, CInt(Math.Ceiling(s.Width)), RiviKorkeus - 3),
                                          Color.FromArgb(20, 95, 110), TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or
                                                       TextFormatFlags.NoPadding)
                End If
            Next
            rivi += RiviKorkeus + 4
        End If

        ' Kuukausitulos (k€) — toteutunut täytenä, ennuste läpikuultavana
        If OnTulos Then
            Using erottaja As New Pen(VARI_VIIVA)
                g.DrawLine(erottaja, 2, rivi + 1, ClientSize.Width - 2, rivi + 1)
            End Using
            If _laaja Then TextRenderer.DrawText(g, "Kuukausitulos (k€)", fO,
                                                 New Rectangle(4, rivi + 4, NimiLeveys - 6, RiviKorkeus - 4),
                                                 VARI_TEKSTI, TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            PiirraTulosrivi(g, rivi + 5, RiviKorkeus - 3, fB)
            rivi += RiviKorkeus + 4
        End If

        ' Kassaennuste samoilla sarakkeilla kuin kuukausipalkit
        If OnEnnuste Then
            ' The cash area starts 6 px below the previous row and gets the separator 3 px above
            ' it.
            Dim enY As Integer = rivi + 6
            Using erottaja As New Pen(VARI_VIIVA)
                g.DrawLine(erottaja, 2, enY - 3, ClientSize.Width - 2, enY - 3)
            End Using
            If _laaja Then
                TextRenderer.DrawText(g, "Kassaennuste", fO, New Point(4, enY + 2), VARI_TEKSTI,
                                      TextFormatFlags.Left Or TextFormatFlags.NoPadding)
                Using kp As New Pen(KASSA_VARI, 2.0F)
                    g.DrawLine(kp, 4, enY + 27, YLA, enY + 27)
                End Using
                TextRenderer.DrawText(g, "kassa kuukauden lopussa", fB, New Point(20, enY + 20), VARI_HIMMEA,
                                      TextFormatFlags.Left Or TextFormatFlags.NoPadding)
                Using mp As New Pen(MINIMI_VARI, 1.2F) With {.DashStyle = DashStyle.Dot}
                    g.DrawLine(mp, 4, enY + 45, YLA, enY + 45)
                End Using
                TextRenderer.DrawText(g, "minimi 2 × kuukauden kulut", fB, New Point(20, enY + 38), VARI_HIMMEA,
                                      TextFormatFlags.Left Or TextFormatFlags.NoPadding)
                TextRenderer.DrawText(g, "ei satunnaisia tapahtumia", fB, New Point(20, enY + 56), VARI_HIMMEA,
                                      TextFormatFlags.Left Or TextFormatFlags.NoPadding)
            End If
            Dim kassaAlue As New RectangleF(NimiLeveys + 2, enY, CSng(ClientSize.Width - NimiLeveys - 4), KassaKorkeus)
            ' Sarake is passed as the column mapping so the cash points sit at the same column
            ' centres as the bars; the wide flag also turns on the lowest-cash label.
            PiirraKassaKayra(g, kassaAlue, _ennuste, Function(kierros) Sarake(kierros), fB, _laaja)
        End If

        End Using
        End Using
    End Sub

    ''' <summary>Piirtää tapahtuman aktiiviset jaksot ja selitetekstin.</summary>
    Private Sub PiirraTapahtuma(g As Graphics, t As AikajanaTapahtuma, y As Integer, h As Integer, f As Font)
        ' Colour set by event kind: permanent events red, winter-recurring ones amber, everything
        ' else orange.
        Dim tausta As Color, reuna As Color, teksti As Color
        Select Case t.Kind
            Case TapahtumaLaji.IkiAikainen
                tausta = Color.FromArgb(250, 222, 222)
                reuna = Color.FromArgb(165, 50, 50)
                teksti = Color.FromArgb(110, 25, 25)
            Case TapahtumaLaji.TalviAjaTokaisee
                tausta = Color.FromArgb(252, 236, 200)
                reuna = Color.FromArgb(170, 120, 20)
                teksti = Color.FromArgb(95, 60, 5)
            Case Else
                tausta = Color.FromArgb(253, 232, 214)
                reuna = Color.FromArgb(192, 102, 27)
                teksti = Color.FromArgb(90, 46, 8)
        End Select

        Dim segmentit As New List(Of RectangleF)
        Dim kk As Integer = 1
        ' Scans the months once, merging each run of consecutive active months into one rectangle;
        ' e.g. active months 3, 4, 5 and 9 give two segments, from the left of column 3 to the
        ' right of column 5, and column 9 alone.
        While kk <= _kuukausia
            If Not t.Aktiivinen(kk, (kk - 1) Mod 12 + 1) Then
                kk += 1
                Continue While
            End If
            Dim alku As Integer = kk
            While kk <= _kuukausia AndAlso t.Aktiivinen(kk, (kk - 1) Mod 12 + 1)
                kk += 1
            End While
            Dim sSar = Sarake(alku)
            Dim eSar = Sarake(kk - 1)
            Dim seg As New RectangleF(sSar.X + 1.0F, y, eSar.Right - sSar.X - 2.0F, h)
            segmentit.Add(seg)
            Using b As New SolidBrush(tausta)
                g.FillRectangle(b, seg)
            End Using
            Using p As New Pen(reuna)
                g.DrawRectangle(p, seg.X, seg.Y, seg.Width, seg.Height)
            End Using
        End While
        ' An event with no active month in range draws nothing, not even its label.
        If segmentit.Count = 0 Then Return

        ' In compact mode the short name is prefixed because there is no name column; the suffix
        ' tells whether the effect is permanent, wintertime, or ends in a given month.
        Dim teksti2 As String = If(_laaja, "", LyhytNimi(t) & " ") &
            Kerroin(t.KausiVaikutus) &
            If(t.Kind = TapahtumaLaji.IkiAikainen, " · pysyvä →",
               If(t.Kind = TapahtumaLaji.TalviAjaTokaisee, " · talvisin",
                  " · viimeinen kk " & KkNimiLyhyt(t.LoppuKk)))
        Dim koko As Size = TextRenderer.MeasureText(g, teksti2, f, Size.Empty, TextFormatFlags.NoPadding)

        ' Tekstin paikka: ensimmäinen segmentti, johon teksti mahtuu; muuten ensimmäisen
        ' segmentin oikealle puolelle, jos tilaa on ennen seuraavaa segmenttiä.
        Dim paikka As Single = -1
        Dim vari As Color = teksti
        For Each kapea In segmentit
            ' Needs 5 px of slack: 3 px left padding plus room on the right.
            If koko.Width <= kapea.Width - 5 Then
                paikka = kapea.X + 3
                Exit For
            End If
        Next
        If paikka < 0 Then
            ' Outside placement may run up to the second segment, or to the control edge when
            ' there is only one, leaving a 2 px gap; text outside a bar uses the edge colour for
            ' contrast on white.
            Dim raja As Single = If(segmentit.Count > 1, segmentit(1).X, ClientSize.Width)
            If segmentit(0).Right + 4 + koko.Width <= raja - 2 Then
                paikka = segmentit(0).Right + 4
                vari = reuna
            End If
        End If
        If paikka >= 0 Then
            TextRenderer.DrawText(g, teksti2, f, New Point(CInt(paikka), CInt(y + (h - koko.Height) / 2)),
                                  vari, TextFormatFlags.NoPadding)
        End If
    End Sub

    ''' <summary>Onko investointi vaikuttava tälle kierrokselle.</summary>
    Friend Shared Function InvestointiVaikuttaa(inv As Investointi, kierros As Integer) As Boolean
        ' Which rounds an investment affects, by kind. Examples for an investment in round 5:
        ' Lasielementti affects 6 and 7, Remontti only 5; a Terassi bought in round 3 affects
        ' months May–August from then on, i.e. rounds 5–8 and 17–20; other kinds affect every
        ' round from the purchase onward.
        Select Case inv.Kind
            Case InvestointiTyyppi.Lasielementti ' kaksi seuraavaa kuukautta
                Return kierros = inv.Kierros + 1 OrElse kierros = inv.Kierros + 2
            Case InvestointiTyyppi.Remontti ' vain maksukuukausi
                Return kierros = inv.Kierros
            Case InvestointiTyyppi.Terassi ' kesäkausi (touko–elo)
                Dim kk = (kierros - 1) Mod 12 + 1
                Return kierros >= inv.Kierros AndAlso kk >= 5 AndAlso kk <= 8
            Case Else
                Return kierros >= inv.Kierros
        End Select
    End Function

    ''' <summary>
    ''' The first letter of these labels is the column marker, so "Some" and "Terassi" give S and T.
    ''' </summary>
    Private Shared Function InvLyhyt(tyyppi As Integer) As String
        Select Case tyyppi
            Case InvestointiTyyppi.Jattiperunapannu : Return "Keittiö"
            Case InvestointiTyyppi.Terassi : Return "Terassi"
            Case InvestointiTyyppi.Lasielementti : Return "Some"
            Case InvestointiTyyppi.Remontti : Return "Remontti"
            Case InvestointiTyyppi.Anniskelulupareservi : Return "Anniskelu"
            Case Else : Return "Investointi"
        End Select
    End Function

    Private Sub PiirraInvestoinnit(g As Graphics, y As Integer, h As Integer, f As Font)
        ' vaalea tausta vaikutuskuukausille
        For Each inv In _investoinnit
            For kk = 1 To _kuukausia
                If Not InvestointiVaikuttaa(inv, kk) Then Continue For
                Dim s = Sarake(kk)
                Using pb As New SolidBrush(INV_TAUSTA)
                    g.FillRectangle(pb, s.X, y + 2, s.Width, h - 4)
                End Using
            Next
        Next
        ' Samana kuukautena tehdyt investoinnit yhdeksi merkiksi
        Dim ryhmiteltyna = _investoinnit.Where(Function(x) x.Kierros >= 1 AndAlso x.Kierros <= _kuukausia).
            GroupBy(Function(x) x.Kierros).OrderBy(Function(gr) gr.Key).ToList()
        ' Investments outside the visible months were filtered out above, and grouping by round
        ' gives one dark marker per payment month in ascending order.
        For Each ryhma In ryhmiteltyna
            Dim s = Sarake(ryhma.Key)
            Using mp As New SolidBrush(INV_MAKSU)
                g.FillRectangle(mp, s.X + 1, y, Math.Max(2, s.Width - 2), h)
            End Using
            Dim alkukirjaimet = String.Concat(ryhma.Select(Function(x) InvLyhyt(x.Kind).Substring(0, 1)))
            Dim koko = TextRenderer.MeasureText(g, alkukirjaimet, f, Size.Empty, TextFormatFlags.NoPadding)
            ' When the initials don't fit the column, a single investment keeps its first letter
            ' and a group shows its count, e.g. "TR" becomes "2".
            If koko.Width > s.Width Then
                alkukirjaimet = If(ryhma.Count() <= 1, alkukirjaimet.Substring(0, 1),
                    ryhma.Count().ToString())
            End If
            If s.Width >= 8 Then
                TextRenderer.DrawText(g, alkukirjaimet, f, New Rectangle(CInt(s.X), y, CInt(Math.Ceiling(s.Width)), h),
                                      Color.White, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or
                                                    TextFormatFlags.NoPadding)
            End If
        Next

        ' Teksti maksukuukauden oikealle puolelle (tarvittaessa lyhennetään)
        For i As Integer = 0 To ryhmiteltyna.Count() - 1
            Dim ryhma = ryhmiteltyna(i)
            Dim s = Sarake(ryhma.Key)
            ' The label may extend to 3 px before the next payment month's column, or to the right
            ' edge for the last group.
            Dim raja = If(i >= ryhmiteltyna.Count() - 1, ClientSize.Width - 2, Sarake(ryhmiteltyna(i + 1).Key).X - 3)
            ' Wide mode appends the price in thousands, e.g. 12500 gives "12,5 k€".
            Dim nimiTeksti = String.Join(" + ", ryhma.Select(Function(x) InvLyhyt(x.Kind) & If(_laaja, " " & ((x.Hinta / 1000).ToString("0.#", FI) & " k€"), "")))
            Dim koko = TextRenderer.MeasureText(g, nimiTeksti, f, Size.Empty, TextFormatFlags.NoPadding)
            ' Shortening order: names with prices, then names only in wide mode, then for groups
            ' "Terassi +1" and finally "2 kpl"; a label that still doesn't fit is not drawn.
            If s.Right + 2 + koko.Width > raja AndAlso _laaja Then
                nimiTeksti = String.Join(" + ", ryhma.Select(Function(x) InvLyhyt(x.Kind)))
                koko = TextRenderer.MeasureText(g, nimiTeksti, f, Size.Empty, TextFormatFlags.NoPadding)
            End If
            If s.Right + 2 + koko.Width > raja AndAlso ryhma.Count() > 1 Then
                For Each lyhennetty In {InvLyhyt(ryhma.First.Kind) & " +" & (ryhma.Count() - 1).ToString(), ryhma.Count().ToString() & " kpl"}
                    nimiTeksti = lyhennetty
                    koko = TextRenderer.MeasureText(g, nimiTeksti, f, Size.Empty, TextFormatFlags.NoPadding)
                    If s.Right + 2 + koko.Width <= raja Then Exit For
                Next
            End If
            If s.Right + 2 + koko.Width <= raja Then
                TextRenderer.DrawText(g, nimiTeksti, f, New Point(CInt(s.Right + 2), CInt(y + (h - koko.Height) / 2)),
                                      INV_REUNA, TextFormatFlags.Left Or TextFormatFlags.NoPadding)
            End If
        Next
    End Sub

    ''' <summary>Kuukausitulosrivi: vihreä voitto, punainen tappio; toteutunut täytenä, ennuste läpikuultavana.</summary>
    Private Sub PiirraTulosrivi(g As Graphics, y As Integer, h As Integer, f As Font)
        ' Starts at 1 so the division below never divides by zero when every result is 0.
        Dim huippuEur As Double = 1.0
        Dim onToteutunut As Boolean
        ' First pass finds the largest absolute result so colour strength is relative to the
        ' visible months.
        For kk = 1 To _kuukausia
            Dim x = KuukaudenTulos(kk, onToteutunut)
            If x.HasValue Then huippuEur = Math.Max(huippuEur, Math.Abs(x.Value))
        Next
        For kk = 1 To _kuukausia
            Dim tulos = KuukaudenTulos(kk, onToteutunut)
            If Not tulos.HasValue Then Continue For
            Dim s = Sarake(kk)
            Dim vari As Color = If(tulos.Value >= 0, TULOS_PLUS, TULOS_MIINUS)
            ' Strength runs from 0.25 to 1. Example: peak 20000 and result -5000 give 0.25 +
            ' 0.75·0.25 = 0.4375, so opacity 111 when realised and 48 for a forecast.
            Dim voima As Double = 0.25 + 0.75 * Math.Min(1.0, Math.Abs(tulos.Value) / huippuEur)
            Dim peitto As Integer = CInt(If(onToteutunut, 255 * voima, 110 * voima))
            Dim pala As New RectangleF(s.X + 1, y, Math.Max(2, s.Width - 2), h)
            Using pb As New SolidBrush(Color.FromArgb(peitto, vari))
                g.FillRectangle(pb, pala)
            End Using
            ' Forecast cells get a solid outline so they stay visible even at low opacity.
            If Not onToteutunut Then
                Using rp As New Pen(vari)
                    g.DrawRectangle(rp, pala.X, pala.Y, pala.Width - 1, pala.Height - 1)
                End Using
            End If
            ' Shown in whole thousands with a minus sign, e.g. -5000 gives "−5"; white text is
            ' used only on realised cells strong enough to be dark.
            Dim luku As String = If(tulos.Value < 0, "−", "") & Math.Abs(tulos.Value / 1000).ToString("0", FI)
            If TextRenderer.MeasureText(g, luku, f, Size.Empty, TextFormatFlags.NoPadding).Width <= s.Width - 1 Then
                TextRenderer.DrawText(g, luku, f, Rectangle.Round(pala),
                                      If(onToteutunut AndAlso voima > 0.55, Color.White, vari),
                                      TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or
                                      TextFormatFlags.NoPadding)
            End If
        Next
    End Sub

    ''' <summary>Lyhyt tapahtumanimi kapeaan tilaan.</summary>
    Private Shared Function LyhytNimi(t As AikajanaTapahtuma) As String
        ' Unlisted identifiers fall back to the full event name.
        Select Case t.Tunniste
            Case "remontti" : Return "Remontti"
            Case "katutyot" : Return "Katutyöt"
            Case "ankkuri" : Return "Ankkuri suljettu"
            Case "kilpailija" : Return "Kilpailija"
            Case "raitiotie" : Return "Raitiotie"
            Case Else : Return t.Nimi
        End Select
    End Function

    ' ===================== Vihjeikkuna =====================

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' No tooltip before the factors exist or while over the name column.
        If _kerroin.Length = 0 OrElse e.X < NimiLeveys + 2 Then
            _vihje.Hide(Me)
            _vihjeKk = -1
            Return
        End If
        Dim kk As Integer = 1
        ' Walks right until the column reaches the pointer; the loop stops at the last month, so
        ' positions past the right edge map to the final column.
        While kk < _kuukausia AndAlso Sarake(kk).Right < e.X
            kk += 1
        End While
        ' The text is set only on a column change, so moving within one column keeps the tooltip
        ' steady.
        If kk <> _vihjeKk Then
            _vihjeKk = kk
            _vihje.SetToolTip(Me, KuukausiSelitys(kk))
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _vihje.Hide(Me)
        _vihjeKk = -1
    End Sub

    Private Function KuukausiSelitys(kierros As Integer) As String
        ' Calendar month 1–12 used by the events' Aktiivinen test.
        Dim kk As Integer = (kierros - 1) Mod 12 + 1
        Dim sb As New Text.StringBuilder
        sb.AppendLine(KkNimi(kierros) & If(kierros = _nykyinenKk, " (nyt)", ""))
        sb.Append("Kausikerroin " & _kerroin(kierros - 1).ToString("0.00", FI))
        ' The undisturbed factor is added only when disturbances lower it by more than 0.001,
        ' hiding rounding noise.
        If _perus(kierros - 1) - _kerroin(kierros - 1) > 0.001 Then
            sb.Append(" (ilman häiriöitä " & _perus(kierros - 1).ToString("0.00", FI) & ")")
        End If
        sb.AppendLine()
        Dim toteutuneenko As Boolean
        For Each tap In _tapahtumat
            If tap.Aktiivinen(kierros, kk) Then sb.AppendLine("• " & tap.Nimi & " " & Kerroin(tap.KausiVaikutus))
        Next
        If OnInvestoinnit Then
            For Each inv In _investoinnit
                If inv.Kierros = kierros Then
                    sb.AppendLine("• " & InvestointiNimi(inv.Kind) & ": maksu " & Eur(inv.Hinta) &
                                  If(inv.ExpensePart > 0, ", lupamaksu " & Eur(inv.ExpensePart) & " kulu", "") &
                                  If(inv.PoistoKk > 0, ", poisto " & Eur(KuukausiPoisto(inv)) & "/kk", " (kulu)"))
                ElseIf InvestointiVaikuttaa(inv, kierros) AndAlso inv.Kind <> InvestointiTyyppi.Jattiperunapannu AndAlso
                       inv.Kind <> InvestointiTyyppi.Anniskelulupareservi Then
                    sb.AppendLine("• " & InvestointiNimi(inv.Kind) & " vaikuttaa")
                End If
            Next
        End If
        ' The round check keeps the index within _lomat's 60 slots.
        If OnLomat AndAlso kierros <= 60 AndAlso _lomat(kierros - 1) > 0 Then
            sb.AppendLine("• Lomat: " & _lomaTeksti(kierros - 1))
        End If
        Dim t = KuukaudenTulos(kierros, toteutuneenko)
        If t.HasValue Then sb.AppendLine("Kuukausitulos " & Eur(t.Value) & If(toteutuneenko, " (toteutunut)", " (ennuste)"))
        If OnEnnuste Then
            Dim e = _ennuste.FirstOrDefault(Function(x) x.Kierros = kierros)
            If e.Kierros = kierros Then
                sb.AppendLine("Kassaennuste " & Eur(e.KassaLopussa) & " (minimi " & Eur(e.Minimi) & ")" &
                              If(e.Vaje > 0, " — alle minimin", ""))
            End If
        End If
        ' In compact mode the tooltip ends with a hint that clicking shows the full five-year
        ' timeline.
        If Not _laaja Then sb.Append("Klikkaa: koko 5 vuoden aikajana")
        ' TrimEnd removes the trailing line break left by AppendLine.
        Return sb.ToString.TrimEnd()
    End Function

    ' ===================== Muotoiluapurit =====================

    ''' <summary>1… → "V1 tammikuu" / "V2 maaliskuu".</summary>
    Friend Shared Function KkNimi(kierros As Integer) As String
        ' Rounds below 1 give an empty string; e.g. 14 gives "V2 helmikuu".
        If kierros < 1 Then Return ""
        Return "V" & ((kierros - 1) \ 12 + 1) & " " & KUUKAUDET((kierros - 1) Mod 12)
    End Function

    Friend Shared Function KkNimiLyhyt(kierros As Integer) As String
        ' Same mapping with short names, e.g. 14 gives "V2/helmi".
        If kierros < 1 Then Return ""
        Return "V" & ((kierros - 1) \ 12 + 1) & "/" & LYHYET((kierros - 1) Mod 12)
    End Function

    Friend Shared Function Kerroin(arvo As Double) As String
        ' Always signed with two decimals: 0.2 gives "+0,20" and -0.15 gives "−0,15" with a
        ' typographic minus.
        Return If(arvo < 0, "−", "+") & Math.Abs(arvo).ToString("0.00", FI)
    End Function

    Friend Shared Function Eur(arvo As Double) As String
        ' Whole euros grouped by the fi-FI separator with a typographic minus in front; the
        ' absolute value is formatted so the minus is not doubled.
        Return If(arvo < 0, "−", "") & Math.Abs(arvo).ToString("N0", FI) & " €"
    End Function

    ''' <summary>
    ''' Piirtää kassaennusteen alueelle: vajekuukausien tausta, minimiviiva, kassaviiva
    ''' ja pyydettäessä pienimmän kassan merkintä.
    ''' </summary>
    ''' <param name="vertailu">Vertailuennuste katkoviivalla.</param>
    Friend Shared Sub PiirraKassaKayra(g As Graphics, alue As RectangleF, ennuste As List(Of EnnusteKuukausi),
                                       sarake As Func(Of Integer, RectangleF), f As Font, arvot As Boolean,
                                       Optional vertailu As List(Of EnnusteKuukausi) = Nothing)
        ' With a null or empty forecast both stay 0 and nothing is drawn.
        Dim huippu As Double = 0
        Dim pohja As Double = 0
        If ennuste IsNot Nothing AndAlso ennuste.Count > 0 Then
            huippu = ennuste.Max(Function(x) x.KassaLopussa)
            huippu = Math.Max(huippu, ennuste.Max(Function(x) x.Minimi))
            ' The floor is never above 0, so the zero line always falls inside the scale, and the
            ' minimum line is included in both ends.
            pohja = Math.Min(0, Math.Min(ennuste.Min(Function(x) x.KassaLopussa), ennuste.Min(Function(x) x.Minimi)))
            ' A comparison forecast widens the scale only when it has at least two points, the
            ' same condition under which it is drawn.
            Dim vertailuToistaan = vertailu IsNot Nothing AndAlso vertailu.Count > 1
            If vertailuToistaan Then
                huippu = Math.Max(huippu, vertailu.Max(Function(x) x.KassaLopussa))
                pohja = Math.Min(pohja, vertailu.Min(Function(x) x.KassaLopussa))
            End If
            ' 8% headroom on the range, and a range of at least 1 so a flat forecast doesn't
            ' divide by zero.
            Dim skaala = Math.Max(1.0, huippu - pohja) * 1.08

            ' Maps euros to y with 2 px padding. Example: area bottom 300, height 36, floor 0,
            ' scale 54000: 25000 € maps to 298 - 25000/54000·32 ≈ 283.2.
            Dim Y = Function(a As Double) _
                    CSng(alue.Bottom - 2 - (a - pohja) / skaala * (alue.Height - 4))

            ' Months with a shortfall get a full-height tinted column behind the lines.
            For Each e In ennuste
                If e.Vaje <= 0 Then Continue For
                Dim s = sarake(e.Kierros)
                Using b As New SolidBrush(VAJE_TAUSTA)
                    g.FillRectangle(b, s.X, alue.Y, s.Width, alue.Height)
                End Using
            Next
            ' A zero line is drawn only when the scale goes below zero, to show where the cash
            ' turns negative.
            If pohja < 0 Then
                Using suorite As New Pen(Color.FromArgb(150, 155, 165))
                    g.DrawLine(suorite, alue.X, Y(0), alue.Right, Y(0))
                End Using
            End If

            Dim kassaPisteet As New List(Of PointF)
            Dim minimiPisteet As New List(Of PointF)
            For Each e In ennuste
                Dim s = sarake(e.Kierros)
                Dim x As Single = s.X + s.Width / 2
                kassaPisteet.Add(New PointF(x, Y(e.KassaLopussa)))
                minimiPisteet.Add(New PointF(x, Y(e.Minimi)))
            Next
            If vertailu IsNot Nothing AndAlso vertailu.Count > 1 Then
                Dim vpisteet = vertailu.Select(Function(e) New PointF(sarake(e.Kierros).X + sarake(e.Kierros).Width / 2, Y(e.KassaLopussa))).ToArray()
                Using vp As New Pen(VERTAILU_VARI, 1.6F) With {.DashStyle = DashStyle.Dash}
                    g.DrawLines(vp, vpisteet)
                End Using
            End If
            ' DrawLines needs at least two points, so a one-month forecast shows only its dot.
            If minimiPisteet.Count > 1 Then
                Using mp As New Pen(MINIMI_VARI, 1.2F) With {.DashStyle = DashStyle.Dot}
                    g.DrawLines(mp, minimiPisteet.ToArray())
                End Using

                Using kp As New Pen(KASSA_VARI, 2.0F)
                    g.DrawLines(kp, kassaPisteet.ToArray())
                End Using
            End If
            For i As Integer = 0 To kassaPisteet.Count - 1
                Dim p = kassaPisteet(i)
                ' Each dot uses the minimum colour in months with a shortfall; ennuste(i) matches
                ' kassaPisteet(i) because both follow the same list order.
                Using b As New SolidBrush(If(ennuste(i).Vaje > 0, MINIMI_VARI, KASSA_VARI))
                    g.FillEllipse(b, p.X - 2.5F, p.Y - 2.5F, 5, 5)
                End Using
            Next

            If arvot Then
                ' The lowest end-of-month cash; on ties the earliest in list order wins because
                ' OrderBy is stable.
                Dim pienin = ennuste.OrderBy(Function(kuu) kuu.KassaLopussa).First()
                Dim luku As String = "pienin " & Eur(pienin.KassaLopussa) &
                                     " (" & KkNimiLyhyt(pienin.Kierros) & ")"
                Dim koko As Size = TextRenderer.MeasureText(g, luku, f, Size.Empty, TextFormatFlags.NoPadding)
                Dim x As Single = alue.X + 4
                Dim tY As Single = alue.Y + 2
                Dim suurinEtaisyys As Single = -1

                ' Tries the four corners, top-left first, and keeps the one whose nearest cash or
                ' minimum point within the label's horizontal span plus 6 px is vertically
                ' farthest away; a corner with no points under it scores Single.MaxValue and wins,
                ' and on equal scores the earlier corner stays.
                For Each oikealla In {False, True}
                    For Each alhaalla In {False, True}
                        Dim lX As Single = If(oikealla, alue.Right - koko.Width - 4, alue.X + 4)
                        Dim lY As Single = If(alhaalla, alue.Bottom - koko.Height - 3, alue.Y + 2)
                        Dim lahinEtaisyys As Single = Single.MaxValue
                        For i As Integer = 0 To kassaPisteet.Count - 1
                            If kassaPisteet(i).X >= lX - 6 AndAlso kassaPisteet(i).X <= lX + koko.Width + 6 Then
                                For Each a As Single In {kassaPisteet(i).Y, minimiPisteet(i).Y}
                                    ' Vertical distance from the point to the label box, 0 when
                                    ' the point lies within its height.
                                    Dim e = If(a < lY, lY - a, If(a > lY + koko.Height, a - lY - koko.Height, 0))
                                    lahinEtaisyys = Math.Min(lahinEtaisyys, e)
                                Next
                            End If
                        Next
                        If lahinEtaisyys > suurinEtaisyys Then
                            suurinEtaisyys = lahinEtaisyys
                            x = lX
                            tY = lY
                        End If
                    Next
                Next
                ' A semi-transparent white box keeps the label readable over the lines.
                Using taustaTaju As New SolidBrush(Color.FromArgb(225, 255, 255, 255))
                    g.FillRectangle(taustaTaju, x - 2, tY - 1, koko.Width + 4, koko.Height + 2)
                End Using
                TextRenderer.DrawText(g, luku, f, New Point(CInt(x), CInt(tY)),
                                      If(pienin.Vaje > 0, MINIMI_VARI, KASSA_VARI), TextFormatFlags.NoPadding)
            End If
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The tooltip component is owned by this control, so it is disposed with it.
        If disposing Then _vihje.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
