' Shows a profitability assessment as a colored marker and title, a single stacked bar of cost
' shares against revenue, and a legend that wraps nothing and drops the items that don't fit.
' Assigning Arvio stores the value, builds the tooltip text once through VihjeTeksti and repaints.
' OnPaint then draws from the stored value. In both the tooltip and the bar, KuluRivinTila > 0
' marks a cost above the typical level for the industry: the tooltip adds a ⚠, and the bar adds a
' red border and red legend text. The four cost categories are always addressed by index 0–3,
' matching KULU_VARIT and LyhytNimi.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Text
Imports System.Windows.Forms
Imports RavintolaSimulaatio.CalcEngine

''' <summary>
''' Kannattavuusarvion ja kulurakenteen visualisointi: tason värinen otsikko ja yksi
''' pinottu kulurakennepalkki, jossa on segmentti kullekin kulukategorialle. Kun kulu
''' ylittää alan tyypillisen tason, segmentti korostetaan punaisella reunaviivalla.
''' Vihjetekstissä on rivi kerrallaan, miten kukin kulu suhteutuu alan tasoon.
''' </summary>
Public Class KulurakennePalkki
    Inherits Control

    ''' <summary>Kulukategorioiden järjestysvärit (raaka-aineet, henkilöstö, vuokra, muut).</summary>
    Friend Shared ReadOnly KULU_VARIT As Color() = {
        Color.FromArgb(214, 160, 90),
        Color.FromArgb(90, 130, 200),
        Color.FromArgb(140, 110, 190),
        Color.FromArgb(160, 165, 175)}

    Private _arvio As KannattavuusArvio
    ''' <summary>
    ''' This is True once Arvio has been assigned; until then the control paints only the
    ''' placeholder text.
    ''' </summary>
    Private _onArvio As Boolean
    Private _etuliite As String = ""
    ''' <summary>
    ''' The auto-pop delay is longer than usual because the tooltip holds several lines of
    ''' breakdown.
    ''' </summary>
    Private ReadOnly _vihje As New ToolTip With {.InitialDelay = 200, .ReshowDelay = 100, .AutoPopDelay = 20000}

    Public Sub New()
        DoubleBuffered = True
        MyBase.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        BackColor = Color.White
        Font = New Font("Segoe UI", 7.5F)
    End Sub

    ''' <summary>
    ''' This is the foreground color for a level, used for the marker and the title; any other
    ''' level, including EiTietoa, falls through to gray.
    ''' </summary>
    Public Shared Function TasoVari(taso As KannattavuusTaso) As Color
        Select Case taso
            Case KannattavuusTaso.Vihrea : Return Color.FromArgb(30, 110, 55)
            Case KannattavuusTaso.Keltainen : Return Color.FromArgb(160, 100, 0)
            Case KannattavuusTaso.Punainen : Return Color.FromArgb(165, 35, 35)
            Case KannattavuusTaso.Sininen : Return Color.FromArgb(24, 95, 165)
            Case Else : Return Color.FromArgb(110, 115, 125)
        End Select
    End Function

    ''' <summary>
    ''' A light background tint for each level, using the same cases and fallback as TasoVari.
    ''' </summary>
    Public Shared Function TasoTausta(taso As KannattavuusTaso) As Color
        Select Case taso
            Case KannattavuusTaso.Vihrea : Return Color.FromArgb(230, 248, 235)
            Case KannattavuusTaso.Keltainen : Return Color.FromArgb(255, 248, 220)
            Case KannattavuusTaso.Punainen : Return Color.FromArgb(255, 232, 228)
            Case KannattavuusTaso.Sininen : Return Color.FromArgb(230, 241, 251)
            Case Else : Return Color.FromArgb(240, 240, 240)
        End Select
    End Function

    ''' <summary>Etuliite (esim. "Halli: "), jotta useampi palkki samassa osiossa erottuu.</summary>
    <DefaultValue("")>
    Public Property Etuliite As String
        Get
            Return _etuliite
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, so the prefix can be concatenated without
            ' checks.
            _etuliite = If(value, "")
            Invalidate()
        End Set
    End Property

    ''' <summary>Näytettävä arvio; <see cref="KannattavuusTaso.EiTietoa"/>, kun dataa ei ole tarpeeksi.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Arvio As KannattavuusArvio
        Get
            Return _arvio
        End Get
        Set(value As KannattavuusArvio)
            _arvio = value
            _onArvio = True
            ' The tooltip text is a snapshot taken at assignment, so the arvio has to be
            ' reassigned for the text to change.
            _vihje.SetToolTip(Me, VihjeTeksti(value))
            Invalidate()
        End Set
    End Property

    ''' <summary>Arvion perustelu vihjetekstinä: kulurakenne prosentteina ja kunkin kulun
    ''' vertailu alan tyypilliseen tasoon.</summary>
    Public Shared Function VihjeTeksti(a As KannattavuusArvio) As String
        Dim rh = Environment.NewLine
        Dim sb As New StringBuilder(a.Title & rh & a.Selitys & rh & rh)
        ' The percentage breakdown appears only when revenue is positive; otherwise the text has
        ' just the title, the explanation and the closing sentence.
        If a.Rakenne.RevenueEur > 0D Then
            sb.Append(String.Format("Liikevaihto {0} ({1} kk) = 100 %", AikajanaKontrolli.Eur(a.Rakenne.RevenueEur), a.Rakenne.Months) & rh)
            For i = 0 To 3
                sb.Append(String.Format("{0} {1} ", KULU_NIMET(i), Pros(a.Rakenne.Osuus(i))) &
                    String.Format("(alalla {0})", ViiteTeksti(i)) & If(KuluRivinTila(a.Rakenne, i) > 0, " ⚠", "") & rh)
            Next
            sb.Append(String.Format("Tulos ennen poistoja {0}", Pros(a.Rakenne.KateOsuus)) & rh)
        End If
        sb.Append("Arvio ei estä mitään: se kertoo, mikä kulu poikkeaa alan tyypillisestä tasosta.")
        Return sb.ToString()
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.None
        Dim leveys As Integer = ClientSize.Width

        Using fOt As New Font("Segoe UI", 8.25F, FontStyle.Bold), fSelite As New Font("Segoe UI", 7.5F)
            ' This placeholder covers both the case where no arvio has been assigned and an arvio
            ' without enough data.
            If Not _onArvio OrElse _arvio.Taso = KannattavuusTaso.EiTietoa Then
                TextRenderer.DrawText(g, _etuliite & "kulurakenne näkyy, kun liikevaihtoa on", fSelite,
                    New Point(0, 2), Color.FromArgb(110, 115, 125), TextFormatFlags.NoPadding)
                Return
            End If

            Dim v As Color = TasoVari(_arvio.Taso)
            Using siv As New SolidBrush(v)
                g.FillRectangle(siv, 0, 3, 9, 9)
            End Using
            TextRenderer.DrawText(g, _etuliite & _arvio.Title, fOt, New Rectangle(13, 0, leveys - 13, 15),
                v, TextFormatFlags.NoPadding Or TextFormatFlags.EndEllipsis)

            ' Kulurakennepalkki: yksi pinottu palkki, jossa segmentti kullekin
            ' kulukategorialle. Liikevaihto = 100 %; jos kulut ylittävät liikevaihdon,
            ' palkki jatkuu erottimen yli. Kun kulu ylittää alan tyypillisen tason,
            ' segmentillä on punainen reunaviiva.
            Dim r As Kulurakenne = _arvio.Rakenne
            Dim yht As Double = 0D
            For i = 0 To 3 : yht += r.Osuus(i) : Next
            ' Osuus is a fraction of revenue, with 1 meaning revenue. Example: shares 0.30 + 0.35
            ' + 0.10 + 0.15 = 0.90 give max(1, 0.90) × 1.04 = 1.04. Costs at 1.2 give 1.248, so a
            ' loss still fits with a little room.
            Dim maxOsuus As Double = Math.Max(1D, yht) * 1.04 ' hieman ilmaa, jos tappio ylittää leveyden
            Dim palkkiY = 17
            Dim palkkiK = 12
            ' This is the number of pixels for a share of 1.0, which is also the x position of the
            ' revenue divider. Example: a width of 210 with maxOsuus 1.04 gives 208 / 1.04 = 200
            ' px.
            Dim pxPerPct = CSng((leveys - 2) / maxOsuus)
            Using taustaSiv As New SolidBrush(Color.FromArgb(240, 241, 244))
                g.FillRectangle(taustaSiv, 0, palkkiY, leveys - 1, palkkiK)
            End Using
            Dim x As Single = 0
            For i = 0 To 3
                Dim w = CSng(r.Osuus(i) * pxPerPct)
                ' Zero or negative shares draw nothing and do not advance x.
                If w <= 0 Then Continue For
                Using sv As New SolidBrush(KULU_VARIT(i))
                    g.FillRectangle(sv, x, palkkiY, w, palkkiK)
                End Using
                If KuluRivinTila(r, i) > 0 Then
                    Using reunaKyn As New Pen(Color.FromArgb(190, 30, 30), 2.0F)
                        ' The border is inset by 1 px because the 2 px pen straddles the rectangle
                        ' edge. Math.Max keeps very narrow segments at least 1 px wide.
                        g.DrawRectangle(reunaKyn, x + 1, palkkiY + 1, Math.Max(1, w - 2), palkkiK - 2)
                    End Using
                End If
                x += w
            Next
            ' Voitto-osuus vihreänä ja erotin liikevaihdon (100 %) kohdalla
            If x < pxPerPct Then
                Using voittoSiv As New SolidBrush(Color.FromArgb(120, 190, 140))
                    g.FillRectangle(voittoSiv, x, palkkiY, pxPerPct - x, palkkiK)
                End Using
            End If
            Using eroVari As New Pen(Color.FromArgb(40, 45, 55), 2.0F)
                g.DrawLine(eroVari, pxPerPct, palkkiY - 2, pxPerPct, palkkiY + palkkiK + 1)
            End Using

            ' Selite: ⚠ merkitsee kulua, joka ylittää alan tyypillisen tason
            Dim selX = 0
            Dim selY = palkkiY + palkkiK + 3
            For i = 0 To 3
                Dim yli = KuluRivinTila(r, i) > 0
                Dim teksti = String.Format("{0} {1}{2}", LyhytNimi(i), Pros(r.Osuus(i)), If(yli, " ⚠", ""))
                Dim selMitta = TextRenderer.MeasureText(g, teksti, fSelite, Size.Empty, TextFormatFlags.NoPadding)
                ' The legend stops at the first item that does not fit, so the items after it are
                ' dropped too, even if they are shorter.
                If selX + 10 + selMitta.Width > leveys Then Exit For
                Using ruutu As New SolidBrush(KULU_VARIT(i))
                    g.FillRectangle(ruutu, selX, selY + 3, 7, 7)
                End Using
                TextRenderer.DrawText(g, teksti, fSelite, New Point(selX + 10, selY),
                    If(yli, Color.FromArgb(165, 35, 35), Color.FromArgb(70, 75, 90)), TextFormatFlags.NoPadding)
                ' Each step adds 10 px for the swatch and its gap, then the text width, then 10 px
                ' of spacing.
                selX += 10 + selMitta.Width + 10
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Short lowercase names for the legend. Any index of 3 or more maps to "muut".
    ''' </summary>
    Private Shared Function LyhytNimi(i As Integer) As String
        Select Case i
            Case 0 : Return "raaka-aineet"
            Case 1 : Return "henkilöstö"
            Case 2 : Return "vuokra"
            Case Else : Return "muut"
        End Select
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The tooltip belongs to this control, so it is disposed here together with the control.
        If disposing Then _vihje.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
