' Draws a monthly cash forecast as a timeline in which each forecast month gets an equal-width
' column, each January gets a divider line and a year label, and month letters run along the
' bottom. Sarake is the single column geometry. OnPaint uses it for the labels, passes it to
' AikajanaKontrolli.PiirraKassaKayra for the curve, and OnMouseMove uses it to find the month
' under the pointer. The Ennuste and Vertailu setters only store the list and repaint. The tooltip
' text is built on mouse movement, so it always reads the current lists.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Linq
Imports System.Windows.Forms
Imports RavintolaSimulaatio.CalcEngine

''' <summary>
''' Kassaennuste aikajanana: sarake per kuukausi, vuoden vaihtuessa pystyviiva ja
''' vuosiluku, kassakäyrä sekä vihje kuukauden kassasta, minimistä ja tuloksesta.
''' </summary>
Public Class KassaEnnusteKaavio
    Inherits Control

    ''' <summary>
    ''' One letter per month, indexed by the month number minus one (January is index 0).
    ''' </summary>
    Private Shared ReadOnly KIRJAIMET As String() = {"T", "H", "M", "H", "T", "K", "H", "E", "S", "L", "M", "J"}

    Private _ennuste As List(Of EnnusteKuukausi) = Nothing
    Private _vertailu As List(Of EnnusteKuukausi) = Nothing
    Private ReadOnly _vihje As New ToolTip With {.InitialDelay = 200, .ReshowDelay = 100, .AutoPopDelay = 15000}
    ''' <summary>
    ''' Kierros of the month whose tooltip is currently set, or -1 for none; it keeps the tooltip
    ''' from being rebuilt while the pointer stays in one column.
    ''' </summary>
    Private _vihjeKk As Integer = -1

    Public Sub New()
        DoubleBuffered = True
        MyBase.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        BackColor = Color.White
        Font = New Font("Segoe UI", 7.0F)
    End Sub

    ''' <summary>Vertailuennuste, jonka kassa näytetään vihjeessä ("Ilman").</summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Vertailu As List(Of EnnusteKuukausi)
        Get
            Return _vertailu
        End Get
        Set(value As List(Of EnnusteKuukausi))
            _vertailu = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Näytettävä ennuste kuukausittain.</summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Ennuste As List(Of EnnusteKuukausi)
        Get
            Return _ennuste
        End Get
        Set(value As List(Of EnnusteKuukausi))
            ' The control keeps the caller's list rather than a copy, so later edits to that list
            ' appear only after the next repaint.
            _ennuste = value
            Invalidate()
        End Set
    End Property

    Private ReadOnly Property Kuukausia As Integer
        Get
            ' At least 12 columns are laid out, so short forecasts do not stretch across the whole
            ' width; with no forecast the count is 24.
            Return If(_ennuste IsNot Nothing, Math.Max(12, _ennuste.Count), 24)
        End Get
    End Property

    Private Function Sarake(kierros As Integer) As RectangleF
        ' Columns are placed relative to the first item's Kierros, so the list is expected to be
        ' in ascending Kierros order without gaps; an empty or missing list falls back to 1.
        Dim alku = If(_ennuste Is Nothing OrElse _ennuste.Count = 0, 1, _ennuste(0).Kierros)
        ' A 2 px margin is kept on each side. Example: a width of 244 with 24 months gives w = 240
        ' / 24 = 10, so the month at alku + 3 starts at x = 2 + 30 = 32.
        Dim w = CSng(ClientSize.Width - 4) / CSng(Kuukausia)
        Return New RectangleF(2 + (kierros - alku) * w, 0, CSng(w), ClientSize.Height)
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If _ennuste Is Nothing OrElse _ennuste.Count = 0 Then Return

        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        Using fKk As New Font("Segoe UI", 7.0F),
              fKkV As New Font("Segoe UI", 7.0F, FontStyle.Bold)
            Dim alaRivi = 11
            For Each k In _ennuste
                Dim s = Sarake(k.Kierros)
                If k.Month = 1 Then
                    Using paperi As New Pen(Color.FromArgb(215, 218, 225))
                        ' The first column gets no divider even in January, so the left edge of
                        ' the chart stays clean; its year label is still drawn.
                        If k.Kierros <> _ennuste(0).Kierros Then g.DrawLine(paperi, s.X, 0, s.X, ClientSize.Height)
                    End Using
                    TextRenderer.DrawText(g, "V" & CStr(k.Year), fKkV, New Point(CInt(s.X) + 2, 0), Color.FromArgb(60, 70, 90), TextFormatFlags.NoPadding)
                End If
                ' Month letters are skipped when columns are narrower than 8 px, because they
                ' would overlap.
                If s.Width >= 8 Then
                    TextRenderer.DrawText(g, KIRJAIMET(k.Month - 1), fKk, New Rectangle(CInt(s.X), ClientSize.Height - alaRivi, CInt(Math.Ceiling(s.Width)), alaRivi), Color.FromArgb(130, 135, 145), TextFormatFlags.NoPadding Or TextFormatFlags.HorizontalCenter)
                End If
            Next
            ' The curve area leaves 12 px at the top for the year labels and alaRivi + 1 px at the
            ' bottom for the month letters.
            Dim kayra As New RectangleF(2, 12, ClientSize.Width - 4, ClientSize.Height - 12 - alaRivi - 1)
            AikajanaKontrolli.PiirraKassaKayra(g, kayra, _ennuste, Function(kier) Sarake(kier), fKk, True, _vertailu)
        End Using
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _ennuste Is Nothing OrElse _ennuste.Count = 0 Then Return
        ' The y coordinate is fixed at 1 because every column spans the full height, so only the
        ' horizontal position decides the month.
        Dim kk = _ennuste.FirstOrDefault(Function(k) Sarake(k.Kierros).Contains(CSng(e.X), 1))
        ' A Kierros of 0 is treated as no month under the pointer, and moving within the same
        ' month keeps the existing tooltip.
        If kk.Kierros = 0 OrElse kk.Kierros = _vihjeKk Then Return
        _vihjeKk = kk.Kierros
        _vihje.SetToolTip(Me, AikajanaKontrolli.KkNimi(kk.Kierros) & Environment.NewLine & "Kassa " & AikajanaKontrolli.Eur(kk.KassaLopussa) &
            ", minimi " & AikajanaKontrolli.Eur(kk.Minimi) &
            Environment.NewLine & "Tulos " & AikajanaKontrolli.Eur(kk.TulosEur) &
            (If(kk.InvestoinnitEur > 0D, Environment.NewLine & "Investoinnit " & AikajanaKontrolli.Eur(kk.InvestoinnitEur), "")) &
            (If(_vertailu IsNot Nothing AndAlso _vertailu.Any(Function(v) v.Kierros = kk.Kierros),
                Environment.NewLine & "Ilman: kassa " & AikajanaKontrolli.Eur(_vertailu.First(Function(v) v.Kierros = kk.Kierros).KassaLopussa), "")) &
            (If(kk.Vaje > 0D, Environment.NewLine & "Alle minimin " & AikajanaKontrolli.Eur(kk.Vaje), "")))
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        ' Resetting to -1 makes the tooltip reappear when the pointer re-enters the same month.
        _vihje.Hide(Me)
        _vihjeKk = -1
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The tooltip is created by this control, so this control disposes of it.
        If disposing Then _vihje.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
