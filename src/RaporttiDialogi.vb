''' <summary>
''' Pieni lomake ennen raportin tulostusta: raportin tekijän (= pelaajan) ja
''' ryhmän (= kurssi tms.) kirjoittaminen. Arvo voidaan tyhjätä, jolloin nimikenttä
''' tulostuu viivana, johon voi kirjoittaa käsin.
''' </summary>
Public Class RaporttiDialogi
    Inherits Form

    ''' <summary>
    ''' Report content that PaivitaTiedot fills with the trimmed author and group before every save,
    ''' preview or print, so each output reflects the text boxes at the moment of the click.
    ''' </summary>
    Private ReadOnly _s As RaporttiSisalto
    ''' <summary>
    ''' When this is Nothing, only the report part is built and the Tekija/Ryhma values are copied
    ''' nowhere else; when it is set, the constructor adds the result-card section and PaivitaTiedot
    ''' copies the same values into it.
    ''' </summary>
    Private ReadOnly _kortit As TuloskorttiSisalto  ' Nothing = pelkkä lomake (vanha malli)
    ''' <summary>
    ''' Assigned in the constructor through Me because a local variable of the same name hides it
    ''' there; PaivitaTiedot reads the field.
    ''' </summary>
    Private ReadOnly txtTekija As TextBox
    Private ReadOnly txtRyhma As TextBox

    ''' <summary>Uudet kentät näkyvät <b>molemmissa</b> malleissa, koska niiden
    ''' tiedot tulostuvat myös tuloskortteihin.
    ''' Kun <paramref name="kortit"/> on annettu (uusi malli), ikkunassa on lisäksi
    ''' osa, joka koskee <i>erillistä</i> tuloskortti-tiedostoa.</summary>
    Public Sub New(s As RaporttiSisalto, Optional kortit As TuloskorttiSisalto = Nothing)
        ' Both references are stored before any handler is attached, so the click lambdas below
        ' always see them set.
        _s = s : _kortit = kortit
        ' The caption tells which layout follows: without cards the window stays 500×300, with
        ' cards it grows to 500×450 further down.
        Text = If(kortit Is Nothing, "Tulosraportti — A4, 2 sivua", "Tulosraportti ja tuloskortit — A4")
        Kuvakkeet.AsetaIkoni(Me)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False : ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(500, 300)
        Font = New Font("Segoe UI", 9)
        BackColor = Color.White
        ' Windows-PDF-tulostin tarkistetaan vain kertaalleen.
        Dim pdfOk = RaporttiTulostus.PdfTulostinLoytyy()

        Dim lblOhje As New Label() With {
            .Location = New Point(16, 14), .Size = New Size(468, 40),
            .Text = "Raportti kokoaa pelin tuloksen, kaaviot ja analyysin kahdelle A4-sivulle. " &
                    "Tallenna se PDF-tiedostona ja palauta opettajalle tai säilytä omana mallinasi."}
        ' The labels sit at x 16 and the boxes at x 200, so the box width of 284 ends at the same
        ' right edge (484) as the wide labels.
        Dim lblTekija As New Label() With {.Text = "Tekijä (valinnainen):", .Location = New Point(16, 70), .AutoSize = True}
        Dim txtTekija As New TextBox() With {
            .Location = New Point(200, 66), .Size = New Size(284, 24), .Text = RaporttiTulostus.ViimeTekija}
        txtTekija.MaxLength = 60
        ' Without this assignment the ReadOnly field would stay Nothing and PaivitaTiedot would
        ' fail on its first click.
        Me.txtTekija = txtTekija
        Dim lblRyhma As New Label() With {.Text = "Ryhmä / kurssi (valinnainen):", .Location = New Point(16, 102), .AutoSize = True}
        Dim txtRyhma As New TextBox() With {
            .Location = New Point(200, 98), .Size = New Size(284, 24), .Text = RaporttiTulostus.ViimeRyhma}
        txtRyhma.MaxLength = 40
        Me.txtRyhma = txtRyhma
        Dim lblYksityis As New Label() With {
            .Location = New Point(16, 132), .Size = New Size(468, 34),
            .Font = New Font("Segoe UI", 8), .ForeColor = Color.DimGray,
            .Text = "Nimi tulostuu vain raporttiin — ohjelma ei tallenna sitä muualle. " &
                    "Tyhjäksi jätetty kenttä tulostuu viivana, johon voi kirjoittaa käsin."}
        ' Green text when the PDF printer check succeeded, orange otherwise; the same pdfOk flag
        ' later picks the button captions and which save method runs.
        Dim lblTulostin As New Label() With {
            .Location = New Point(16, 172), .Size = New Size(468, 50),
            .Font = New Font("Segoe UI", 8),
            .ForeColor = If(pdfOk, Color.FromArgb(30, 110, 55), Color.FromArgb(160, 90, 0)),
            .Text = If(pdfOk,
                "PDF tehdään Windowsin omalla Microsoft Print to PDF -tulostimella — lisäohjelmia ei tarvita. " &
                "Tiedosto tallentuu oletuksena Tiedostot-kansioon.",
                "Microsoft Print to PDF -tulostinta ei löytynyt tältä koneelta. " &
                "Voit tallentaa sivut PNG-kuvina, tulostaa paperille tai pyytää ylläpitoa ottamaan " &
                "PDF-tulostimen käyttöön.")}

        ' With no PDF printer the main button saves PNG images instead, so the dialog still
        ' produces a file.
        Dim btnPdf As New Button() With {
            .Text = If(pdfOk, "Tallenna PDF…", "Tallenna kuvina…"),
            .Location = New Point(16, 244), .Size = New Size(150, 38),
            .BackColor = Color.FromArgb(25, 80, 40), .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        Dim btnEsikat As New Button() With {
            .Text = "Esikatselu…", .Location = New Point(176, 244), .Size = New Size(100, 38)}
        Dim btnTulosta As New Button() With {
            .Text = "Tulosta…", .Location = New Point(284, 244), .Size = New Size(100, 38)}
        Dim btnSulje As New Button() With {
            .Text = "Sulje", .Location = New Point(392, 244), .Size = New Size(92, 38),
            .DialogResult = DialogResult.Cancel}
        ' Esc and the Sulje button both close the dialog through DialogResult.Cancel; Enter
        ' triggers the main save button.
        Me.CancelButton = btnSulje
        Me.AcceptButton = btnPdf

        ' Every output handler calls PaivitaTiedot first, so the printed names match what is in
        ' the boxes even if the user never left the field.
        AddHandler btnPdf.Click, Sub()
                                     PaivitaTiedot()
                                     ' The dialog closes only when the chosen save call returns
                                     ' True and there is no card section; in the card layout it
                                     ' stays open so the separate card file can be saved next.
                                     If If(pdfOk, RaporttiTulostus.TallennaPdf(Me, _s), RaporttiTulostus.TallennaKuvina(Me, _s)) AndAlso _kortit Is Nothing Then Close()
                                 End Sub
        AddHandler btnEsikat.Click, Sub()
                                        PaivitaTiedot()
                                        RaporttiTulostus.Esikatsele(Me, _s)
                                    End Sub
        AddHandler btnTulosta.Click, Sub()
                                         PaivitaTiedot()
                                         RaporttiTulostus.Tulosta(Me, _s)
                                     End Sub

        Controls.AddRange({lblOhje, lblTekija, txtTekija, lblRyhma, txtRyhma,
            lblYksityis, lblTulostin, btnPdf, btnEsikat, btnTulosta, btnSulje})

        ' Uusi malli: tuloskortit saavat oman osionsa.
        If _kortit IsNot Nothing Then
            ' Makes room for the divider at y 296 and the card buttons at y 390, which would
            ' otherwise fall outside the 300-pixel client area.
            ClientSize = New Size(500, 450)
            btnPdf.Text = If(pdfOk, "Raportti PDF…", "Raportti kuvina…")
            Dim lblEro As New Label() With {
                .Location = New Point(16, 296), .Size = New Size(468, 1),
                .BackColor = Color.FromArgb(220, 222, 226)}
            Dim lblKt As New Label() With {
                .Location = New Point(16, 306), .AutoSize = True,
                .Font = New Font("Segoe UI", 9, FontStyle.Bold),
                .Text = "Tuloskortit — oma tiedosto"}
            ' Number of yearly cards; the file has one summary page plus one page per card.
            Dim maara = _kortit.Kortit.Length
            ' An empty string means cards can be produced; any other text is the reason they
            ' cannot, shown in orange while all three card buttons are disabled.
            Dim syy = TuloskorttiTulostus.EiKorttejaSyy(_kortit)
            Dim lblKtOhje As New Label() With {
                .Location = New Point(16, 328), .Size = New Size(468, 54),
                .Font = New Font("Segoe UI", 8),
                .ForeColor = If(syy = "", Color.FromArgb(40, 45, 55), Color.FromArgb(160, 90, 0)),
                .Text = If(syy = "", $"Balanced Scorecard -yhteenveto ja {maara} vuosikorttia ({maara + 1} sivua). " & TuloskorttiTulostus.TilaMerkinta(_kortit, 0).Item1, syy)}
            Dim btnKt As New Button() With {
                .Text = If(pdfOk, "Tuloskortit PDF…", "Tuloskortit kuvina…"),
                .Location = New Point(16, 390), .Size = New Size(150, 38),
                .BackColor = If(syy = "", Color.FromArgb(25, 35, 55), Color.FromArgb(225, 228, 232)),
                .ForeColor = If(syy = "", Color.White, Color.FromArgb(130, 135, 145)),
                .FlatStyle = FlatStyle.Flat,
                .Font = New Font("Segoe UI", 9, FontStyle.Bold),
                .Enabled = (syy = "")}
            Dim btnKtEsikat As New Button() With {
                .Text = "Esikatselu…", .Location = New Point(176, 390), .Size = New Size(100, 38),
                .Enabled = (syy = "")}
            Dim btnKtTulosta As New Button() With {
                .Text = "Tulosta…", .Location = New Point(284, 390), .Size = New Size(100, 38),
                .Enabled = (syy = "")}
            ' Unlike the report button, this handler ignores the save result and never closes the
            ' dialog.
            AddHandler btnKt.Click, Sub()
                                        PaivitaTiedot()
                                        ' The print job is built on each click, after
                                        ' PaivitaTiedot, so it picks up the names just copied into
                                        ' _kortit.
                                        Dim tyo = TuloskorttiTulostus.Tyo(_kortit)
                                        If pdfOk Then
                                            RaporttiTulostus.TallennaPdf(Me, tyo)
                                        Else
                                            RaporttiTulostus.TallennaKuvina(Me, tyo)
                                        End If
                                    End Sub
            AddHandler btnKtEsikat.Click, Sub()
                                              PaivitaTiedot()
                                              RaporttiTulostus.Esikatsele(Me, TuloskorttiTulostus.Tyo(_kortit))
                                          End Sub
            AddHandler btnKtTulosta.Click, Sub()
                                               PaivitaTiedot()
                                               RaporttiTulostus.Tulosta(Me, TuloskorttiTulostus.Tyo(_kortit))
                                           End Sub
            Controls.AddRange({lblEro, lblKt, lblKtOhje, btnKt, btnKtEsikat, btnKtTulosta})
            ' Moves the close button down to the card button row so it stays at the bottom of the
            ' taller window.
            btnSulje.Location = New Point(392, 390)
        End If
    End Sub

    ''' <summary>Kenttien tiedot viedään raportille ja tarvittaessa tuloskorteille.</summary>
    Private Sub PaivitaTiedot()
        ' Trimming turns a whitespace-only entry into an empty value, which prints as a blank line
        ' for handwriting.
        _s.Tekija = txtTekija.Text.Trim()
        _s.Ryhma = txtRyhma.Text.Trim()
        If _kortit IsNot Nothing Then
            ' The card file gets exactly the same author and group as the report.
            _kortit.Tekija = _s.Tekija : _kortit.Ryhma = _s.Ryhma
        End If
        ' Kept in the shared fields the constructor reads back, so the next dialog starts with
        ' these values.
        RaporttiTulostus.ViimeTekija = _s.Tekija
        RaporttiTulostus.ViimeRyhma = _s.Ryhma
    End Sub
End Class
