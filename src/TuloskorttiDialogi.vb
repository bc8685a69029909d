' Shows a fixed-layout modal dialog for outputting result cards. The user picks either one year's
' card or a summary with every yearly card, and can enter an optional author and group. The output
' is saved as PDF, or as PNG images when no PDF printer is found, previewed, or printed. The
' constructor builds one content object and keeps it. Each output button first runs PaivitaTiedot,
' which writes the name fields and the chosen scope into that shared object, and then passes it to
' TuloskorttiTulostus.Tyo. The name fields start from RaporttiTulostus's remembered values and are
' written back there.
Imports CalcEngine

Public Class TuloskorttiDialogi
    Inherits Form

    Private ReadOnly _s As TuloskorttiSisalto
    Private ReadOnly _vuosi As Integer
    Private ReadOnly txtTekija As TextBox
    Private ReadOnly txtRyhma As TextBox
    Private ReadOnly rbVuosi As RadioButton
    Private ReadOnly rbKaikki As RadioButton

    Public Sub New(peli As PeliTila, paattynyt As Boolean, onnistui As Boolean, vuosi As Integer)
        ' The content is created with year 0. The real year scope is applied later by
        ' PaivitaTiedot through AsetaVuodet, so every button press reuses and re-configures this
        ' same object.
        _s = TuloskorttiTulostus.LuoSisalto(peli, paattynyt, onnistui, 0)
        _vuosi = vuosi
        Text = "Tuloskortit — A4, PDF tai paperi"
        Kuvakkeet.AsetaIkoni(Me)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(520, 372)
        Font = New Font("Segoe UI", 9.0F)
        BackColor = Color.White

        ' The printer check runs only once, here. Its result fixes the save button's text, the
        ' hint text and colour, and whether the click runs TallennaPdf or TallennaKuvina for the
        ' dialog's whole lifetime.
        Dim pdf As Boolean = RaporttiTulostus.PdfTulostinLoytyy()
        Dim n As Integer = _s.Kortit.Length
        Dim merkinta = TuloskorttiTulostus.TilaMerkinta(_s, 0)

        Dim ohje As New Label With {.Location = New Point(16, 12), .Size = New Size(488, 52),
            .Text = "Tuloskortti tallentuu vuoden lopussa, ja tuloste näyttää samat luvut kuin ikkuna. " &
                    If(paattynyt, "", "Kesken pelin tulostetussa sivussa on merkintä, että simulaatio on kesken. ") &
                    "Voit tallentaa pelin ja jatkaa myöhemmin."}

        Dim rbV As New RadioButton With {.Location = New Point(16, 70), .Size = New Size(488, 22),
            .Checked = True, .Text = $"Vuoden {vuosi} tuloskortti (1 sivu)"}
        rbVuosi = rbV
        ' The page count adds one summary page to the n cards. For example, n = 3 gives "V1–V3 …
        ' (4 sivua)". An n of 0 or 1 uses the single-card wording, and zero cards is stopped later
        ' by PaivitaTiedot.
        Dim rbK As New RadioButton With {.Location = New Point(16, 94), .Size = New Size(488, 22),
            .Text = If(n <= 1, $"Yhteenveto ja vuosikortti V1 ({n + 1} sivua)",
                       $"Yhteenveto V1–V{n} ja kaikki vuosikortit ({n + 1} sivua)")}
        rbKaikki = rbK
        ' Only the first item of the pair returned by TilaMerkinta is shown, as the small grey
        ' note under the scope choices.
        Dim huom As New Label With {.Location = New Point(34, 118), .Size = New Size(470, 32),
            .Font = New Font("Segoe UI", 8.0F), .ForeColor = Color.DimGray, .Text = merkinta.Item1}

        Dim lblT As New Label With {.Text = "Tekijä (valinnainen):", .Location = New Point(16, 160), .AutoSize = True}
        ' The length limits of 60 and 40 characters bound how much name text can reach the printed
        ' card.
        Dim txtT As New TextBox With {.Location = New Point(210, 156), .Size = New Size(294, 24),
            .Text = RaporttiTulostus.ViimeTekija, .MaxLength = 60}
        txtTekija = txtT
        Dim lblR As New Label With {.Text = "Ryhmä / kurssi (valinnainen):", .Location = New Point(16, 192), .AutoSize = True}
        Dim txtRy As New TextBox With {.Location = New Point(210, 188), .Size = New Size(294, 24),
            .Text = RaporttiTulostus.ViimeRyhma, .MaxLength = 40}
        txtRyhma = txtRy
        Dim huomNimi As New Label With {.Location = New Point(16, 220), .Size = New Size(488, 32),
            .Font = New Font("Segoe UI", 8.0F), .ForeColor = Color.DimGray,
            .Text = "Nimi tulostuu vain tulosteeseen — ohjelma ei tallenna sitä muualle. " &
                    "Tyhjäksi jätetty kenttä tulostuu viivana, johon voi kirjoittaa käsin."}

        Dim pdfOhje As New Label With {.Location = New Point(16, 256), .Size = New Size(488, 46),
            .Font = New Font("Segoe UI", 8.0F), .ForeColor = If(pdf, Color.FromArgb(30, 110, 55), Color.FromArgb(160, 90, 0)),
            .Text = If(pdf,
                "PDF tehdään Windowsin omalla Microsoft Print to PDF -tulostimella. " &
                "Tiedosto tallentuu oletuksena Tiedostot-kansioon, tai valitse esimerkiksi OneDrive tai muistitikku.",
                "Microsoft Print to PDF -tulostinta ei löytynyt tältä koneelta. " &
                "Voit tallentaa sivut PNG-kuvina, tulostaa paperille tai pyytää ylläpitoa ottamaan PDF-tulostimen käyttöön.")}

        Dim btnPdf As New Button With {.Text = If(pdf, "Tallenna PDF…", "Tallenna kuvina…"),
            .Location = New Point(16, 316), .Size = New Size(150, 38),
            .BackColor = Color.FromArgb(25, 35, 55), .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)}
        ' The dialog closes only when the save routine reports success. A failed or cancelled save
        ' leaves it open so the user can retry.
        AddHandler btnPdf.Click,
            Sub()
                If Not PaivitaTiedot() Then
                    Return
                End If
                Dim tyo = TuloskorttiTulostus.Tyo(_s)
                Dim ok = If(pdf,
                    RaporttiTulostus.TallennaPdf(Me, tyo),
                    RaporttiTulostus.TallennaKuvina(Me, tyo))
                If ok Then
                    Close()
                End If
            End Sub

        Dim btnEsi As New Button With {.Text = "Esikatselu…", .Location = New Point(176, 316), .Size = New Size(100, 38)}
        AddHandler btnEsi.Click,
            Sub()
                If Not PaivitaTiedot() Then
                    Return
                End If
                RaporttiTulostus.Esikatsele(Me, TuloskorttiTulostus.Tyo(_s))
            End Sub
        Dim btnTulosta As New Button With {.Text = "Tulosta…", .Location = New Point(284, 316), .Size = New Size(100, 38)}
        AddHandler btnTulosta.Click,
            Sub()
                If Not PaivitaTiedot() Then
                    Return
                End If
                RaporttiTulostus.Tulosta(Me, TuloskorttiTulostus.Tyo(_s))
            End Sub
        ' Sulje has no click handler and closes through its Cancel result. It is also the
        ' CancelButton, so Esc does the same, while Enter triggers the save button.
        Dim btnSulje As New Button With {.Text = "Sulje", .Location = New Point(412, 316), .Size = New Size(92, 38),
            .DialogResult = DialogResult.Cancel}
        CancelButton = btnSulje
        AcceptButton = btnPdf

        Controls.AddRange(New Control() {ohje, rbVuosi, rbKaikki, huom, lblT, txtT, lblR, txtRy, huomNimi, pdfOhje,
                                         btnPdf, btnEsi, btnTulosta, btnSulje})
    End Sub

    ''' <summary>
    ''' Acts as the gate for all three output buttons. With no cards it shows the reason and returns
    ''' False without touching the content. Otherwise it stores the trimmed names both in the
    ''' content and as the remembered defaults, then sets the scope.
    ''' </summary>
    Private Function PaivitaTiedot() As Boolean
        If _s.Kortit.Length = 0 Then
            MessageBox.Show(Me, TuloskorttiTulostus.EiKorttejaSyy(_s), "Tuloskortit", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        _s.Tekija = txtTekija.Text.Trim()
        _s.Ryhma = txtRyhma.Text.Trim()
        RaporttiTulostus.ViimeTekija = _s.Tekija
        RaporttiTulostus.ViimeRyhma = _s.Ryhma
        ' The two radio buttons share one container, so exactly one is checked. The selected year
        ' is passed for the single-card option, and 0 for the all-cards option.
        TuloskorttiTulostus.AsetaVuodet(_s, If(rbVuosi.Checked, _vuosi, 0))
        Return True
    End Function

End Class
