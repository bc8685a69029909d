' Draws a custom-painted monthly staffing chart and shows a per-month hover breakdown. Aseta
' stores the month list and year, then triggers a repaint. OnPaint scales every month against the
' largest value and draws, for each month, a blue bar of permanent hours, an orange gap block when
' need is higher, and a dashed need line. OnMouseMove finds the month column under the pointer
' with the same column geometry as OnPaint and fills the shared tooltip.
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Text

Public Class VuoroKaavio
    Inherits Control

    Private _kk As List(Of CalcEngine.VuoroLaskelma)
    Private _vuosi As Integer = 1
    Private ReadOnly _vihje As New ToolTip With {.InitialDelay = 200, .AutoPopDelay = 15000}
    ''' <summary>
    ''' Index of the month whose tooltip is showing, so the tooltip text is rebuilt only when the
    ''' pointer enters a different column; -1 means no month.
    ''' </summary>
    Private _vihjeKk As Integer = -1

    Private Shared ReadOnly LYHYET() As String =
        {"tammi", "helmi", "maalis", "huhti", "touko", "kesä", "heinä", "elo", "syys", "loka", "marras", "joulu"}

    Public Sub New()
        DoubleBuffered = True
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        BackColor = Color.White
    End Sub

    Public Sub Aseta(kuukaudet As List(Of CalcEngine.VuoroLaskelma), vuosi As Integer)
        _kk = kuukaudet
        _vuosi = vuosi
        ' Clearing the hovered index makes the next mouse move rebuild the tooltip from the new
        ' data, even over the same column.
        _vihjeKk = -1
        Invalidate()
    End Sub

    Private Function Vakituiset(vr As CalcEngine.VuoroLaskelma) As Double
        Dim s = 0.0
        ' Only roles 0 to 2 are summed, matching Tarve; for each role, hourly work is subtracted
        ' from supply.
        For i = 0 To 3
            If i <> 3 Then s += vr.Tarjonta(i) - vr.TuntityoRooleittain(i)
        Next
        Return s
    End Function

    Private Function Tarve(vr As CalcEngine.VuoroLaskelma) As Double
        Return vr.Tarve(0) + vr.Tarve(1) + vr.Tarve(2)
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If _kk Is Nothing OrElse _kk.Count = 0 Then Return
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        Using fontti = New Font("Segoe UI", 8.0F)
            Dim alku = ClientSize.Height - 18
            Dim lopp = 10
            ' Every month's need and permanent hours share one scale, with a floor of 1 and 10%
            ' headroom above the tallest value.
            Dim maks = Math.Max(1.0, _kk.Max(Function(v) Math.Max(Tarve(v), Vakituiset(v)))) * 1.1
            ' The width is always split into twelve column slots, however many months are given.
            Dim leveys As Single = (ClientSize.Width - 60) / 12.0F
            ' Y-akselin sovitus ja vaakaruudukko
            Dim y = Function(arvo As Double) CSng(alku - arvo / maks * (alku - lopp))
            For Each prosentti In {0.25, 0.5, 0.75, 1.0}
                ' Grid levels are rounded to whole hundreds. With maks 1100, the 25% line is 275 →
                ' Round(2.75) = 3 → 300 h.
                Dim taso = Math.Round(maks * prosentti / 100) * 100
                Using ruudukko = New Pen(Color.FromArgb(230, 232, 236))
                    g.DrawLine(ruudukko, 50.0F, y(taso), ClientSize.Width - 4.0F, y(taso))
                End Using
                TextRenderer.DrawText(g, taso.ToString("N0", New CultureInfo("fi-FI")) & " h", fontti, New Point(2, CInt(y(taso)) - 7), Color.Gray)
            Next
            For i = 0 To _kk.Count - 1
                Dim vr = _kk(i)
                Dim x = 56.0F + i * leveys
                Dim vakit = Vakituiset(vr)
                Dim tarveMaara = Tarve(vr)
                ' Vaje jos vakituisia ei riitä tarpeeseen.
                Using vaje = New SolidBrush(Color.FromArgb(250, 225, 200))
                    ' The block is drawn only when need is higher, so y(tarveMaara) lies above
                    ' y(vakit) and the height stays positive.
                    If tarveMaara > vakit Then g.FillRectangle(vaje, x + 6, y(tarveMaara), leveys - 12, y(vakit) - y(tarveMaara))
                End Using
                Using ylij = New SolidBrush(Color.FromArgb(90, 140, 200))
                    g.FillRectangle(ylij, x + 6, y(vakit), leveys - 12, alku - y(vakit))
                End Using
                Using tarveViiva = New Pen(Color.FromArgb(120, 60, 20), 1.5F) With {.DashStyle = DashStyle.Dash}
                    g.DrawLine(tarveViiva, x + 2, y(tarveMaara), x + leveys - 2, y(tarveMaara))
                End Using
                If vr.LomaTunnit.Sum() > 0 Then
                    TextRenderer.DrawText(g, "loma", fontti, New Point(CInt(x + 8), CInt(y(vakit)) - 14), Color.FromArgb(20, 95, 110))
                End If
                TextRenderer.DrawText(g, LYHYET(i), fontti, New Rectangle(CInt(x), alku + 2, CInt(leveys), 16),
                                      Color.FromArgb(90, 95, 110), TextFormatFlags.HorizontalCenter)
            Next
            TextRenderer.DrawText(g, "sininen = vakituiset lomien jälkeen · oranssi = tuntityöllä täytettävä · katkoviiva = tarve",
                                  fontti, New Point(60, 0), Color.DimGray)
        End Using
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _kk Is Nothing OrElse _kk.Count = 0 Then Return
        Dim leveys As Single = (ClientSize.Width - 60) / 12.0F
        ' Uses the same 56-pixel offset and column width as OnPaint, so the hit-tested column
        ' matches the drawn one.
        Dim i = CInt(Math.Floor((e.X - 56) / leveys))
        If i < 0 OrElse i >= _kk.Count OrElse i = _vihjeKk Then Return
        _vihjeKk = i
        Dim vr = _kk(i)
        Dim sb = New StringBuilder
        sb.AppendLine($"V{_vuosi} {LYHYET(i)}kuu")
        For r = 0 To 3
            ' Roles with no need are left out, but role 3 does appear here when it has need,
            ' although the bars leave it out.
            If vr.Tarve(r) <= 0 Then Continue For
            Dim nimi = CalcEngine.ROOLI_NIMET(r) & If(r = 1 AndAlso vr.SaliHoitaaBaarin, " (+ baari)", "")
            sb.AppendLine($"{nimi}: tarve {vr.Tarve(r):N0} h, vakituiset {vr.Tarjonta(r) - vr.TuntityoRooleittain(r):N0} h" &
                If(vr.LomaTunnit(r) > 0, $" (lomilla {vr.LomaTunnit(r):N0} h)", "") &
                If(vr.TuntityoRooleittain(r) > 0, $", tuntityö {vr.TuntityoRooleittain(r):N0} h", ""))
        Next
        sb.Append($"Tuntityö yhteensä {vr.TuntityoTunnit:N0} h · lomaraha {vr.Lomaraha:N0} €")
        _vihje.SetToolTip(Me, sb.ToString())
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _vihje.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
