''' <summary>
''' Shows the end-of-game analysis for a finished, bankrupt or stopped restaurant simulation and
''' keeps the same figures in a report object for the PDF dialog. The constructor refreshes the
''' scorecards and builds every control with a string tag. TayteLoppuAnalyysi then computes yearly
''' totals from the month history and writes them through AsetaLopputulos and AsetaAnalyysiOsa,
''' which each update a control and _raportti. Controls are found again by tag and by the order they
''' were added, so building must finish before filling. The game is autosaved once construction
''' ends.
''' </summary>
Public Class LoppuAnalyysiForm


    Private _peli As CalcEngine.PeliTila
    Private _kokonaisPoistot As Double
    Private _kokonaisInvestoinnit As Double
    Private _onnistui As Boolean
    ''' <summary>
    ''' True only when the caller reports success but fewer than 60 months were played. A bankruptcy
    ''' (onnistui False) is never treated as stopped, so every stopped game also has _onnistui set,
    ''' and any branch that tests only _onnistui includes stopped games.
    ''' </summary>
    Private _keskeytetty As Boolean
    Private _pelatutKk As Integer
    Private _kokonaisAnalyysi As Dictionary(Of String, String)

    ' Raporttisisältö jota raporttidialogi käyttää (tunnusluvut, analyysit, kriittiset
    ' hetket sekä otsikko- ja pistetiedot).
    Private ReadOnly _raportti As New RaporttiSisalto

    ' Tuloskortin rivin näkyvä nimi teknisen tagin mukaan. Täytetään AlustaKontrolleissa.
    Private ReadOnly _korttiNimet As New Dictionary(Of String, String)

    ' Analyysiosion otsikot ja värit tekniselle tagille; sama tietolähde kuin teksteille.
    Private ReadOnly _osaTiedot As New Dictionary(Of String, (Otsikko As String, Tausta As Color, OtsikkoVari As Color))

    Private ReadOnly _kuukaudet As String() = {
    "Tam", "Hel", "Maa", "Huh", "Tou", "Kes",
    "Hei", "Elo", "Syy", "Lok", "Mar", "Jou"
}

    ' Keskeytetyn pelin otsikkoväri: neutraali harmaansininen.
    Private Shared ReadOnly VARI_KESKEYTETTY As Color = Color.FromArgb(40, 60, 95)

    Public Sub New(peli As CalcEngine.PeliTila, onnistui As Boolean)
        InitializeComponent()
        ' AutoScaleMode poistetaan käytöstä InitializeComponentin jälkeen, jotta koodissa
        ' asetetut koot ja fontit eivät skaalaudu.
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        _peli = peli
        _onnistui = onnistui
        _pelatutKk = CalcEngine.PelatutKuukaudet(_peli.KuukausiHistoria)
        ' Example: onnistui True with 40 played months gives a stopped game, and 60 months gives a
        ' completed one. With onnistui False the game is always shown as a bankruptcy, whatever
        ' the month count.
        _keskeytetty = _onnistui AndAlso _pelatutKk < 60

        ' Tuloskortit päivitetään ennen kuin kontrollit ja raportti kootaan.
        CalcEngine.PaivitaTuloskortit(_peli, PeliTallennus.OHJELMAVERSIO, False)

        ' AlustaKontrollit must run before TayteLoppuAnalyysi. The filling pass finds its labels,
        ' bars and text boxes by tag. AsetaLopputulos and AsetaAnalyysiOsa also read the display
        ' names and section styles that AlustaKontrollit stores, so in the other order those
        ' lookups would not find anything to fill.
        AlustaLomake()
        AlustaKontrollit()
        TayteLoppuAnalyysi()

        ' Automaattitallennus, jotta peli löytyy myös, jos käyttäjä sulkee ohjelman analyysin jälkeen.
        PeliTallennus.AutomaattiTallenna(LuoTallennus(), Me)
    End Sub

    ''' <summary>
    ''' Builds a fresh save record on every call, pointing at the same game state and marking the
    ''' phase as the end stage. The autosave and the manual save button both use it, so both write
    ''' the same content.
    ''' </summary>
    Private Function LuoTallennus() As PeliTallennusTiedosto
        Return New PeliTallennusTiedosto With {
        .Peli = _peli,
        .Onnistui = _onnistui,
        .Vaihe = "loppu"
    }
    End Function

    ''' <summary>
    ''' Sets a fixed window size because every control in AlustaKontrollit is placed at absolute
    ''' pixel positions within roughly this client area.
    ''' </summary>
    Private Sub AlustaLomake()
        Text = "RavintolaSimulaatio 2026 — Loppuanalyysi"
        Kuvakkeet.AsetaIkoni(Me)
        Size = New Size(1120, 900)
        MinimumSize = New Size(1020, 780)
        StartPosition = FormStartPosition.CenterScreen
        BackColor = Color.FromArgb(238, 240, 242)
        Font = New Font("Segoe UI", 9.0F)
        Sovellus.SovitaNaytolle(Me, True)
    End Sub

    ''' <summary>
    ''' Builds the whole layout in code: a coloured header, a left column with the result card, a
    ''' yearly bar chart and a critical-moments box, a right column of analysis text boxes, and a
    ''' bottom bar. Value controls start with placeholder text and carry string tags.
    ''' TayteLoppuAnalyysi later finds them by those tags, so changing a tag here means changing the
    ''' matching lookup there.
    ''' </summary>
    Private Sub AlustaKontrollit()
        Dim vari As Color
        ' The stopped case is tested first because a stopped game also has _onnistui set and would
        ' otherwise get the success green. The chosen colour is reused for the header, the section
        ' title strips, the button colours and the bottom bar.
        If _keskeytetty Then
            vari = VARI_KESKEYTETTY
        ElseIf _onnistui Then
            vari = Color.FromArgb(25, 80, 40)
        Else
            vari = Color.FromArgb(100, 25, 25)
        End If

        pnlOtsikko = New Panel With {
        .Dock = DockStyle.Top,
        .Height = 90,
        .BackColor = vari
    }
        Dim otsikkoTeksti As String
        If _keskeytetty Then
            otsikkoTeksti = $"Simulaatio lopetettu kesken — ravintola toimi {KestoTeksti(_pelatutKk)}"
        ElseIf _onnistui Then
            otsikkoTeksti = "Onnistuit! — Ravintola toimii 5 vuoden jälkeen"
        Else
            otsikkoTeksti = "Konkurssi — Ravintola jouduttiin sulkemaan"
        End If

        lblOtsikko = New Label With {
        .Text = otsikkoTeksti,
        .Font = New Font("Segoe UI", 18.0F, FontStyle.Bold),
        .ForeColor = Color.White,
        .AutoSize = True,
        .Location = New Point(20, 14)
    }
        ' Example: a stopped game reads 'Nimi | Konsepti | Lopetettu kesken: vuosi 3, kuukausi 4
        ' (28 / 60 kk)'. The bracketed count comes from _pelatutKk, not from the year and month
        ' fields.
        lblAlateksti = New Label With {
            .Text = $"{_peli.Perustiedot.Nimi}  |  {_peli.Perustiedot.Konsepti}  |  " &
                    $"{If(_keskeytetty, "Lopetettu kesken: ", "Simulaatio päättyi ")}" &
                    $"vuosi {_peli.AktiivinenVuosi}, kuukausi {_peli.AktiivinenKuukausi}  " &
                    $"({_pelatutKk} / 60 kk)",
            .Font = New Font("Segoe UI", 10.0F),
            .ForeColor = Color.FromArgb(200, 220, 200),
            .AutoSize = True,
            .Location = New Point(22, 54)
        }
        ' The default light green text suits a success. Stopped and bankrupt games override it
        ' with a bluish or reddish tint that matches their header colour.
        If _keskeytetty Then
            lblAlateksti.ForeColor = Color.FromArgb(200, 210, 230)
        ElseIf Not _onnistui Then
            lblAlateksti.ForeColor = Color.FromArgb(220, 180, 180)
        End If

        ' Raportin vienti: avaa modaalisen raporttidialogin.
        btnRaportti = New Button With {
        .Text = "Tulosraportti (PDF)…",
        .Size = New Size(210, 40),
        .Location = New Point(ClientSize.Width - 230, 24),
        .BackColor = Color.White,
        .ForeColor = vari,
        .FlatStyle = FlatStyle.Flat,
        .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
        .Cursor = Cursors.Hand
    }
        btnRaportti.FlatAppearance.BorderColor = Color.White
        AddHandler btnRaportti.Click, AddressOf BtnRaportti_Click

        ' The click handler builds a new save record at click time, so it saves the game as it is
        ' then. It uses the named-save path, not the autosave.
        Dim nappeja1 As New Button With {
            .Text = "Tallenna peli…", .Size = New Size(130, 40),
            .BackColor = vari, .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9.0F),
            .Cursor = Cursors.Hand
        }
        ' The border is white with alpha 200, which gives a slightly translucent outline on the
        ' coloured header.
        nappeja1.FlatAppearance.BorderColor = Color.FromArgb(200, 255, 255, 255)
        AddHandler nappeja1.Click, Sub(s, e) PeliTallennus.TallennaNimella(Me, LuoTallennus())

        Dim nappeja2 As New Button With {
            .Text = "📊 Tuloskortit…", .Size = New Size(130, 40),
            .BackColor = vari, .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9.0F),
            .Cursor = Cursors.Hand
        }
        nappeja2.FlatAppearance.BorderColor = Color.FromArgb(200, 255, 255, 255)
        AddHandler nappeja2.Click, Sub(s, e) BalancedScorecardForm.Avaa(Me, _peli, 0, True, _onnistui)

        pnlOtsikko.Controls.AddRange({lblOtsikko, lblAlateksti, btnRaportti, nappeja1, nappeja2})
        Controls.Add(pnlOtsikko)

        ' Raportti-nappi sijoitetaan vasta, kun paneeli on lisätty lomakkeelle.
        btnRaportti.Location = New Point(pnlOtsikko.ClientSize.Width - btnRaportti.Width - 20, 24)
        btnRaportti.Anchor = AnchorStyles.Right Or AnchorStyles.Top

        ' Tallenna peli- ja Tuloskortit-napit Raportti-napin vasemmalle puolelle.
        nappeja1.Size = New Size(130, 34)
        ' The two buttons are stacked in one column left of the report button, at y 8 and y 48
        ' with a height of 34 px each. All three are anchored right, so they follow the header's
        ' right edge when the form is resized.
        nappeja1.Location = New Point(btnRaportti.Left - nappeja1.Width - 10, 8)
        nappeja1.Anchor = AnchorStyles.Right Or AnchorStyles.Top
        nappeja2.Size = New Size(130, 34)
        nappeja2.Location = New Point(nappeja1.Left, 48)
        nappeja2.Anchor = AnchorStyles.Right Or AnchorStyles.Top

        ' Vasen paneeli
        pnlVasen = New Panel With {
        .Location = New Point(10, 100),
        .Size = New Size(430, 690),
        .AutoScroll = False
    }

        ' Tuloskortti-paneeli
        pnlTuloskortti = New Panel With {
        .Location = New Point(8, 8),
        .Size = New Size(414, 295),
        .BackColor = Color.White,
        .BorderStyle = BorderStyle.FixedSingle
    }
        Dim tuloskorttiOtsikko As New Panel With {
        .Dock = DockStyle.Top,
        .Height = 36,
        .BackColor = vari
    }
        Dim tuloskorttiNimi As Label
        ' Only a full 60 months earns the five-year title. Shorter games, whether stopped or
        ' bankrupt, show their month count instead, e.g. 'Kokonaistulos (28 kk)'.
        If _pelatutKk >= 60 Then
            tuloskorttiNimi = New Label With {
            .Text = "5-vuotinen kokonaistulos",
            .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
            .ForeColor = Color.White,
            .AutoSize = True,
            .Location = New Point(12, 8)
        }
        Else
            tuloskorttiNimi = New Label With {
            .Text = $"Kokonaistulos ({_pelatutKk} kk)",
            .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
            .ForeColor = Color.White,
            .AutoSize = True,
            .Location = New Point(12, 8)
        }
        End If
        tuloskorttiOtsikko.Controls.Add(tuloskorttiNimi)
        pnlTuloskortti.Controls.Add(tuloskorttiOtsikko)

        ' The same period text is put into the revenue and margin row names, e.g. '5 v' or '28
        ' kk'.
        Dim vuosivali As String = If(_pelatutKk >= 60, "5 v", $"{_pelatutKk} kk")

        ' Each tuple holds the visible row name, a technical tag, whether the row is bold at 9 pt
        ' instead of regular 8.5 pt, and the row background. The tag becomes the value label's Tag
        ' with the 'loppu_' prefix, which is what AsetaLopputulos searches for.
        Dim kortit As (Nimi As String, Arvo As String, Korostus As Boolean, Tausta As Color)() = {
        ("Kassa simulaation lopussa", "kassa", True, Color.FromArgb(235, 255, 240)),
        ($"Liikevaihto yhteensä ({vuosivali})", "lv5v", True, Color.FromArgb(235, 243, 255)),
        ($"Käyttökate yhteensä ({vuosivali})", "tulos5v", True, Color.FromArgb(240, 235, 255)),
        ("Liikevoitto-% keskiarvo", "lv_pros", False, Color.White),
        ("Paras vuosi (käyttökate)", "paras_v", False, Color.White),
        ("Heikoin vuosi (käyttökate)", "heikoin_v", False, Color.White),
        ("Toimintakuukausia selvitty", "selviytyi", False, Color.White),
        ("Omavalvonnan taso (yleisin)", "hyg_ka", False, Color.White),
        ("Oma pääoma lopussa", "oma_paaoma", False, Color.FromArgb(240, 248, 255)),
        ("Anniskelu hankittu", "anniskelu", False, Color.White)
    }

        ' Rows are stacked 28 px apart starting at y 42, just under the 36 px title strip.
        Dim yPos As Integer = 42
        For Each kortti In kortit
            ' Näkyvä nimi talteen teknisen tagin alle raportin riviä varten.
            _korttiNimet(kortti.Arvo) = kortti.Nimi

            Dim rivi As New Panel With {
            .Location = New Point(0, yPos),
            .Size = New Size(414, 28),
            .BackColor = kortti.Tausta
        }
            Dim nimi As New Label With {
            .Text = kortti.Nimi,
            .Location = New Point(12, 6),
            .Size = New Size(220, 16),
            .Font = New Font("Segoe UI", If(kortti.Korostus, 9.0F, 8.5F),
                              If(kortti.Korostus, FontStyle.Bold, FontStyle.Regular))
        }
            Dim arvo As New Label With {
            .Text = "—",
            .Location = New Point(240, 6),
            .Size = New Size(165, 16),
            .Font = New Font("Segoe UI", If(kortti.Korostus, 9.0F, 8.5F),
                              If(kortti.Korostus, FontStyle.Bold, FontStyle.Regular)),
            .TextAlign = ContentAlignment.MiddleRight,
            .Tag = "loppu_" & kortti.Arvo
        }
            rivi.Controls.AddRange({nimi, arvo})
            pnlTuloskortti.Controls.Add(rivi)

            ' Eight of the tags also get their value label stored in a form field. 'oma_paaoma'
            ' and 'anniskelu' are reached only through the tag search in AsetaLopputulos.
            Select Case kortti.Arvo
                Case "kassa" : lblKassaLoppu = arvo
                Case "lv5v" : lblLVYhteensa = arvo
                Case "tulos5v" : lblTulosYhteensa = arvo
                Case "lv_pros" : lblLiikevoittoKeskiarvo = arvo
                Case "paras_v" : lblParasVuosi = arvo
                Case "heikoin_v" : lblHeikoinVuosi = arvo
                Case "selviytyi" : lblSelviytyiKk = arvo
                Case "hyg_ka" : lblHygieniaKeskiarvo = arvo
            End Select

            yPos += 28
        Next

        pnlVasen.Controls.Add(pnlTuloskortti)

        ' Trendipalkit
        Dim trendiRyhma As New GroupBox With {
        .Text = "Käyttökate vuosittain (k€)",
        .Location = New Point(8, 310),
        .Size = New Size(414, 195),
        .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
    }

        ' Nollalinja ja sen merkki.
        Dim nollalinja As New Label With {
        .Text = "0 —",
        .Location = New Point(6, 114),
        .Size = New Size(28, 12),
        .Font = New Font("Segoe UI", 7.0F),
        .ForeColor = Color.DimGray
    }
        ' The '0 —' marker and this 1 px grey line at y 120 form the chart's zero axis. Bars are
        ' positioned above or below it in TayteLoppuAnalyysi.
        Dim nollaviiva As New Label With {
        .Location = New Point(36, 120),
        .Size = New Size(368, 1),
        .BackColor = Color.FromArgb(160, 160, 160)
    }
        trendiRyhma.Controls.AddRange({nollalinja, nollaviiva})

        ' Bar centres for years 1 to 5, placed 84 px apart. Each bar panel is 36 px wide and sits
        ' 18 px left of its centre. A 68 px panel at y 50 ends just above the zero line at y 120.
        Dim trendiX As Integer() = {46, 130, 214, 298, 382}
        For i As Integer = 0 To 4
            Dim palkki As New Panel With {
            .Location = New Point(trendiX(i) - 18, 50),
            .Size = New Size(36, 68),
            .BackColor = Color.FromArgb(220, 220, 215),
            .Tag = "trendi_palkki_" & (i + 1)
        }
            ' The fill starts with zero height at the bottom of its panel. For every played year
            ' TayteLoppuAnalyysi resizes, moves and recolours it once the yearly result is known.
            Dim fill As New Panel With {
            .Location = New Point(0, 68),
            .Size = New Size(36, 0),
            .BackColor = If(_onnistui, Color.FromArgb(40, 120, 60), Color.FromArgb(160, 50, 50)),
            .Tag = "trendi_fill_" & (i + 1)
        }
            palkki.Controls.Add(fill)
            trendiRyhma.Controls.Add(palkki)

            Dim vLabel As New Label With {
            .Text = "V" & (i + 1),
            .Tag = "trendi_v_" & (i + 1),
            .Location = New Point(trendiX(i) - 12, 124),
            .Size = New Size(24, 14),
            .Font = New Font("Segoe UI", 8.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(50, 50, 50),
            .TextAlign = ContentAlignment.MiddleCenter
        }
            Dim vArvo As New Label With {
            .Text = "—",
            .Location = New Point(trendiX(i) - 22, 140),
            .Size = New Size(44, 14),
            .Font = New Font("Segoe UI", 7.0F),
            .ForeColor = Color.FromArgb(40, 55, 40),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Tag = "trendi_arvo_" & (i + 1)
        }
            trendiRyhma.Controls.AddRange({vLabel, vArvo})
        Next

        ' Asteikon ääriarvot täytetään TayteLoppuAnalyysissa.
        Dim asteikkoPlus As New Label With {
        .Text = "", .Tag = "trendi_asteikko_yla",
        .Location = New Point(2, 42),
        .Size = New Size(40, 12),
        .Font = New Font("Segoe UI", 6.5F),
        .ForeColor = Color.DimGray
    }
        Dim asteikkoMiinus As New Label With {
        .Text = "", .Tag = "trendi_asteikko_ala",
        .Location = New Point(2, 176),
        .Size = New Size(40, 12),
        .Font = New Font("Segoe UI", 6.5F),
        .ForeColor = Color.DimGray
    }
        trendiRyhma.Controls.AddRange({asteikkoPlus, asteikkoMiinus})

        pnlVasen.Controls.Add(trendiRyhma)

        ' Aikajana-paneeli
        Dim aikajanaPaneeli As New GroupBox With {
        .Text = "Kriittiset hetket simulaatiossa",
        .Location = New Point(8, 512),
        .Size = New Size(414, 170),
        .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
    }
        ' The placeholder text stays until TayteLoppuAnalyysi replaces it with the
        ' critical-moments list. The label is found by its Tag inside the last GroupBox of the
        ' left panel.
        Dim aikajanaTeksti As New Label With {
        .Location = New Point(12, 22),
        .Size = New Size(388, 140),
        .Font = New Font("Segoe UI", 8.5F),
        .ForeColor = Color.FromArgb(40, 40, 60),
        .Text = "Ladataan...",
        .AutoSize = False,
        .Tag = "aikajana_teksti"
    }
        aikajanaPaneeli.Controls.Add(aikajanaTeksti)
        pnlVasen.Controls.Add(aikajanaPaneeli)

        Controls.Add(pnlVasen)

        ' Analyysipaneeli
        pnlOikea = New Panel With {
        .Location = New Point(452, 100),
        .Size = New Size(648, 690),
        .BackColor = Color.White,
        .BorderStyle = BorderStyle.FixedSingle
    }
        Dim analyysiHeader As New Panel With {
        .Dock = DockStyle.Top,
        .Height = 38,
        .BackColor = vari
    }
        Dim analyysiNimi As New Label With {
        .Text = "Analyysi — mitä tapahtui ja miksi",
        .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
        .ForeColor = Color.White,
        .AutoSize = True,
        .Location = New Point(12, 9)
    }
        analyysiHeader.Controls.Add(analyysiNimi)
        pnlOikea.Controls.Add(analyysiHeader)

        ' Sections are stacked by explicit Y and height with 10 px gaps, e.g. 48 + 100 = 148, so
        ' the next one starts at 158; changing one height means shifting every later Y. The
        ' Tunniste value is both the text box Tag and the key in _osaTiedot used for the report.
        Dim analyysiOsat As (Nimi As String, Tunniste As String, Y As Integer, Korkeus As Integer, Tausta As Color, OtsikkoVari As Color)() = {
        ("Kokonaisarvio", "kokonaisarvio", 48, 100, Color.FromArgb(240, 248, 255), Color.FromArgb(20, 50, 120)),
        ("Sijaintipäätöksen arviointi", "sijainti_arvio", 158, 90, Color.FromArgb(240, 255, 244), Color.FromArgb(20, 90, 40)),
        ("Taloudenhallinta", "talous_arvio", 258, 90, Color.FromArgb(255, 248, 235), Color.FromArgb(120, 70, 10)),
        ("Hygienia ja maine", "hyg_arvio", 358, 90, Color.FromArgb(245, 240, 255), Color.FromArgb(60, 20, 100)),
        ("Mitä olisi pitänyt tehdä toisin", "toisin", 458, 100, Color.FromArgb(255, 242, 242), Color.FromArgb(140, 20, 20)),
        ("Opit — vie mukanasi", "opit", 568, 110, Color.FromArgb(255, 252, 235), Color.FromArgb(100, 80, 0))
    }

        For Each osa In analyysiOsat
            ' Otsikko ja värit talteen raportin osaa varten.
            _osaTiedot(osa.Tunniste) = (osa.Nimi, osa.Tausta, osa.OtsikkoVari)

            Dim osaPaneeli As New Panel With {
            .Location = New Point(10, osa.Y),
            .Size = New Size(622, osa.Korkeus),
            .BackColor = osa.Tausta,
            .BorderStyle = BorderStyle.FixedSingle
        }
            Dim osaOtsikko As New Label With {
            .Text = osa.Nimi,
            .Location = New Point(10, 5),
            .Size = New Size(600, 16),
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Bold),
            .ForeColor = osa.OtsikkoVari
        }
            ' The height leaves 24 px for the title above and a 4 px margin below. The box is
            ' read-only and not a tab stop, so it only displays text and scrolls vertically when
            ' an analysis is long.
            Dim osaTeksti As New TextBox With {
            .Location = New Point(10, 24),
            .Size = New Size(600, osa.Korkeus - 28),
            .Font = New Font("Segoe UI", 8.5F),
            .ForeColor = Color.FromArgb(40, 40, 60),
            .BackColor = osa.Tausta,
            .BorderStyle = BorderStyle.None,
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Vertical,
            .TabStop = False,
            .Text = "—",
            .Tag = osa.Tunniste
        }
            osaPaneeli.Controls.AddRange({osaOtsikko, osaTeksti})
            pnlOikea.Controls.Add(osaPaneeli)
        Next

        Controls.Add(pnlOikea)

        ' The bottom bar is the last Panel added to the form, and TayteLoppuAnalyysi finds the
        ' score label by taking the last Panel in Controls. Adding another panel to the form after
        ' this one would break that lookup.
        Dim alarivi As New Panel With {
        .Dock = DockStyle.Bottom,
        .Height = 60,
        .BackColor = vari
    }
        btnSulje = New Button With {
        .Text = "Sulje ohjelma",
        .Size = New Size(140, 38),
        .Location = New Point(10, 11),
        .BackColor = Color.FromArgb(80, 40, 40),
        .ForeColor = Color.White,
        .FlatStyle = FlatStyle.Flat,
        .Font = New Font("Segoe UI", 9.0F)
    }
        ' Application.Exit closes the forms with CloseReason.ApplicationExitCall, which
        ' OnFormClosed checks so it can skip its own close handling.
        AddHandler btnSulje.Click, Sub(s, e) Application.Exit()

        btnUusiPeli = New Button With {
        .Text = "↻  Aloita uusi simulaatio",
        .Size = New Size(230, 38),
        .Location = New Point(876, 11),
        .BackColor = Color.FromArgb(40, 120, 60),
        .ForeColor = Color.White,
        .FlatStyle = FlatStyle.Flat,
        .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
    }
        AddHandler btnUusiPeli.Click, AddressOf BtnUusiPeli_Click

        ' Kokonaispisteet ja vertailu yhdellä rivillä.
        Dim pisteetLabel As New Label With {
        .Location = New Point(170, 15),
        .Size = New Size(680, 30),
        .Font = New Font("Segoe UI", 10.0F),
        .ForeColor = Color.White,
        .Text = "",
        .Tag = "pisteet_teksti"
    }
        alarivi.Controls.AddRange({btnSulje, btnUusiPeli, pisteetLabel})
        Controls.Add(alarivi)
    End Sub

    ''' <summary>
    ''' Computes every figure from the month history with one summary per year. It then writes, in
    ''' order, the result card, the bar chart, the critical-moments list, the six analysis texts,
    ''' the score line and finally the remaining report fields. It needs the tagged controls from
    ''' AlustaKontrollit, and its arrays are indexed by year minus one.
    ''' </summary>
    Private Sub TayteLoppuAnalyysi()
        Dim vuositulokset(4) As Double
        Dim vuosiLV(4) As Double
        Dim vuosiKate(4) As Double

        Dim kokonaisLV As Double = 0
        Dim kokonaisTulos As Double = 0
        Dim kokonaisPoistot As Double = 0
        Dim kokonaisInvestoinnit As Double = 0
        ' The extremes start at the Double limits, so the first qualifying year always replaces
        ' them. If no year had revenue they stay at those limits and the card shows a dash.
        Dim parasVuosi As Double = Double.MinValue
        Dim heikoinVuosi As Double = Double.MaxValue
        Dim parasV As Integer = 1
        Dim heikoinV As Integer = 1
        Dim vajaillaVuosinKuukaudet(4) As Integer
        Dim selviytyiKuukausia As Integer = 0

        Dim hygieniaLaskuri As New Dictionary(Of String, Integer) From {
        {"priima", 0}, {"kunnossa", 0}, {"puutteita", 0}, {"heikko", 0}
    }

        ' Years 1 to 5 are always queried, even for a short game, and every year's values are
        ' added into the totals.
        For vu As Integer = 1 To 5
            Dim vuosi = CalcEngine.LaskeVuosiYhteenveto(_peli.KuukausiHistoria, vu)
            vuositulokset(vu - 1) = vuosi("TulosVuosi")
            vuosiLV(vu - 1) = vuosi("LVVuosi")
            vuosiKate(vu - 1) = vuosi("KateVuosi")
            kokonaisLV += vuosi("LVVuosi")
            kokonaisTulos += vuosi("TulosVuosi")
            kokonaisPoistot += vuosi("PoistotVuosi")
            kokonaisInvestoinnit += vuosi("InvestoinnitVuosi")

            ' Only years with positive revenue compete for best and worst, and ties keep the
            ' earlier year because the comparisons are strict. Example: results of 20k, -5k and
            ' 30k, with revenue in each year, give best year 3 and worst year 2.
            If vuosi("LVVuosi") > 0 AndAlso vuosi("TulosVuosi") > parasVuosi Then
                parasVuosi = vuosi("TulosVuosi")
                parasV = vu
            End If
            If vuosi("LVVuosi") > 0 AndAlso vuosi("TulosVuosi") < heikoinVuosi Then
                heikoinVuosi = vuosi("TulosVuosi")
                heikoinV = vu
            End If

            For kk As Integer = 1 To 12
                ' Maps year and month to a flat history index, e.g. year 3, month 5 gives 2 * 12 +
                ' 5 - 1 = 28. Indexes past the end of a shorter history are skipped.
                Dim idx = (vu - 1) * 12 + kk - 1
                If idx < _peli.KuukausiHistoria.Length Then
                    Dim tila = _peli.KuukausiHistoria(idx)
                    ' A month counts as played when it has revenue or a hygiene result. The
                    ' per-year count feeds the partial-year marker on the best and worst rows.
                    If tila.LiikevaihtoBrutto <> 0 OrElse
                   Not String.IsNullOrEmpty(tila.HygieniaTulos) Then
                        vajaillaVuosinKuukaudet(vu - 1) += 1
                        ' Months at alarm level 3 or higher are not counted as survived, so
                        ' selviytyiKuukausia can be lower than the number of played months.
                        If tila.HalytysTaso < 3 Then

                            selviytyiKuukausia += 1
                        End If
                        If Not String.IsNullOrEmpty(tila.HygieniaTulos) AndAlso
                       hygieniaLaskuri.ContainsKey(tila.HygieniaTulos) Then
                            hygieniaLaskuri(tila.HygieniaTulos) += 1
                        End If
                    End If
                End If
            Next
        Next

        ' OrderByDescending is stable, so ties go to whichever key the dictionary enumerates
        ' first. With no counted months, no level is picked and the key is empty.
        Dim yleisinHyg = If(hygieniaLaskuri.Values.Sum() = 0, "",
                            hygieniaLaskuri.OrderByDescending(Function(kvp) kvp.Value).First().Key)
        ' Case Else only ever receives 'heikko', because yleisinHyg is either empty or one of the
        ' four counter keys.
        Dim hygStr As String
        Select Case yleisinHyg
            Case "" : hygStr = "—"
            Case "priima" : hygStr = "★★★★ Priima"
            Case "kunnossa" : hygStr = "★★★ Kunnossa"
            Case "puutteita" : hygStr = "★★ Puutteita"
            Case Else : hygStr = "★ Heikko"
        End Select

        ' Operating margin over the whole period: the margin total minus depreciation, divided by
        ' total revenue. Example: revenue 1 000 000, margin 120 000 and depreciation 20 000 give
        ' 10.0. With no revenue the value is 0 instead of a division by zero.
        Dim lvpros = If(kokonaisLV > 0, (kokonaisTulos - kokonaisPoistot) / kokonaisLV * 100, 0)

        ' Kept in fields because LaskeTalousArvio prints these totals, so it must run after this
        ' point.
        _kokonaisPoistot = kokonaisPoistot
        _kokonaisInvestoinnit = kokonaisInvestoinnit

        ' Each call updates the matching card label and adds the same text and colour to the
        ' report. Sums are shown in thousands with N0, so a revenue of 1 234 567 € is shown as
        ' 1235 thousands.
        AsetaLopputulos("kassa", $"{_peli.KassaYhteensa:N0} €",
                        If(_peli.KassaYhteensa > 0, Color.FromArgb(20, 100, 50), Color.FromArgb(160, 30, 30)))
        AsetaLopputulos("lv5v", $"{kokonaisLV / 1000:N0} k€", Color.FromArgb(20, 50, 120))
        AsetaLopputulos("tulos5v", $"{If(kokonaisTulos >= 0, "+", "")}{kokonaisTulos / 1000:N0} k€",
                        If(kokonaisTulos >= 0, Color.FromArgb(60, 20, 120), Color.FromArgb(160, 30, 30)))
        AsetaLopputulos("lv_pros", $"{lvpros:N1} % / vuosi",
                        If(lvpros >= 10, Color.FromArgb(20, 100, 50),
                           If(lvpros >= 0, Color.FromArgb(130, 80, 0), Color.FromArgb(160, 30, 30))))
        ' The suffix from VajaaVuosi marks a best or worst year with fewer than 12 played months,
        ' e.g. 'Vuosi 3 (5 kk): +12 k€'. This keeps a short final year from being read as a full
        ' one.
        AsetaLopputulos("paras_v", If(parasVuosi = Double.MinValue, "—", $"Vuosi {parasV}{VajaaVuosi(vajaillaVuosinKuukaudet(parasV - 1))}: {EtumerkkiK(parasVuosi)} k€"),
                        If(parasVuosi = Double.MinValue, Color.DimGray, If(parasVuosi >= 0, Color.FromArgb(20, 100, 50), Color.FromArgb(160, 30, 30))))
        AsetaLopputulos("heikoin_v", If(heikoinVuosi = Double.MaxValue, "—", $"Vuosi {heikoinV}{VajaaVuosi(vajaillaVuosinKuukaudet(heikoinV - 1))}: {EtumerkkiK(heikoinVuosi)} k€"),
                        If(heikoinVuosi = Double.MaxValue, Color.DimGray, If(heikoinVuosi >= 0, Color.FromArgb(130, 100, 0), Color.FromArgb(160, 30, 30))))

        ' Stopped games also take the first branch, because _onnistui is set for them. The colour
        ' bands are 55 months or more green, 40 to 54 amber and below 40 red.
        AsetaLopputulos("selviytyi",
                If(_onnistui,
                   $"{selviytyiKuukausia} / 60 kuukautta",
                   $"{selviytyiKuukausia} / 60 kk (konkurssi {_pelatutKk}. kk)"),
                If(selviytyiKuukausia >= 55, Color.FromArgb(20, 100, 50),
                    If(selviytyiKuukausia >= 40, Color.FromArgb(130, 80, 0), Color.FromArgb(160, 30, 30))))

        AsetaLopputulos("hyg_ka", hygStr,
                If(yleisinHyg = "priima" OrElse yleisinHyg = "kunnossa",
                   Color.FromArgb(20, 100, 50), Color.FromArgb(160, 30, 30)))

        Dim omaPaaomaTeksti As String
        Dim omaPaaomaVari As Color
        ' Three levels: equity zero or above, negative for fewer than 6 months with an amber
        ' warning, or negative for longer, in which case the month count is shown in the text.
        If _peli.OmaPaaoma >= 0 Then
            omaPaaomaTeksti = $"{_peli.OmaPaaoma:N0} € ✓"
            omaPaaomaVari = Color.FromArgb(20, 100, 50)
        ElseIf _peli.OmaPaaomaNegKk < 6 Then

            omaPaaomaTeksti = $"{_peli.OmaPaaoma:N0} € ⚠"
            omaPaaomaVari = Color.FromArgb(160, 100, 0)
        Else
            omaPaaomaTeksti = $"{_peli.OmaPaaoma:N0} € ({_peli.OmaPaaomaNegKk} kk neg.)"
            omaPaaomaVari = Color.FromArgb(160, 30, 30)
        End If
        AsetaLopputulos("oma_paaoma", omaPaaomaTeksti, omaPaaomaVari)

        ' Marketing levels 3 and 2 share the green text and level 1 is amber. Level 0, or any
        ' other value, falls to the warning branch.
        If _peli.AnniskeluOikeus Then

            Dim anniskeluTeksti As String
            Dim anniskeluVari As Color
            Select Case _peli.AnniskeluMarkkinointi
                Case 3
                    anniskeluTeksti = "Kyllä — täyspanos markkinointi ✓"
                    anniskeluVari = Color.FromArgb(20, 100, 50)
                Case 2
                    anniskeluTeksti = "Kyllä — aktiivinen markkinointi ✓"
                    anniskeluVari = Color.FromArgb(20, 100, 50)
                Case 1
                    anniskeluTeksti = "Kyllä — perusmarkkinointi"
                    anniskeluVari = Color.FromArgb(130, 80, 0)
                Case Else

                    anniskeluTeksti = "Kyllä — ei markkinointia ⚠"
                    anniskeluVari = Color.FromArgb(160, 60, 0)
            End Select
            AsetaLopputulos("anniskelu", anniskeluTeksti, anniskeluVari)
        Else
            AsetaLopputulos("anniskelu", "Ei hankittu", Color.DimGray)
        End If

        ' The largest absolute yearly result sets the scale, so that year's bar reaches 60 px. A
        ' zero maximum is replaced by 1 to avoid dividing by zero, which leaves every bar empty.
        Dim maxAbs As Double = vuositulokset.Max(Function(x) Math.Abs(x))
        If maxAbs = 0 Then maxAbs = 1

        ' The chart is the first GroupBox added to the left panel, so this lookup depends on that
        ' order.
        Dim trendiRyhma = pnlVasen.Controls.OfType(Of GroupBox)().FirstOrDefault()
        If trendiRyhma IsNot Nothing Then

            For Each l As Label In trendiRyhma.Controls.OfType(Of Label)().
            Where(Function(lbl) TypeOf lbl.Tag Is String AndAlso CStr(lbl.Tag).StartsWith("trendi_asteikko_")).ToList()
                ' With the substitute scale of 1 the end labels stay empty. Otherwise they show
                ' the rounded maximum in thousands, e.g. 48 600 gives '+49k' on top and '−49k'
                ' below, using a Unicode minus sign.
                If maxAbs > 1 Then
                    l.Text = If(l.Tag.ToString().EndsWith("yla"), "+", "−") &
                             EtumerkitonK(maxAbs) & "k"
                End If
            Next
        End If

        For tt As Integer = 0 To 4

            Dim vuosiArvo As Double = vuositulokset(tt)
            Dim pelattuVuosi As Boolean = OnPelattuVuosi(tt + 1)

            ' Example: with maxAbs 40 000, a year at -10 000 gives |−0.25| * 60 = 15 px. CInt
            ' rounds halves to even.
            Dim fullKorkeus As Integer = CInt(Math.Abs(vuosiArvo / maxAbs) * 60)

            Dim palkkiPaneeli = trendiRyhma?.Controls.OfType(Of Panel)().
            FirstOrDefault(Function(p) p.Tag?.ToString() = "trendi_palkki_" & (tt + 1))
            Dim fillPaneeli = palkkiPaneeli?.Controls.OfType(Of Panel)().
            FirstOrDefault(Function(p) p.Tag?.ToString() = "trendi_fill_" & (tt + 1))
            Dim vLabel = trendiRyhma?.Controls.OfType(Of Label)().
            FirstOrDefault(Function(l) l.Tag?.ToString() = "trendi_v_" & (tt + 1))
            ' A year with no month in the history hides its bar and greys out its year label; its
            ' value label is greyed further down.
            If palkkiPaneeli IsNot Nothing Then palkkiPaneeli.Visible = pelattuVuosi
            If vLabel IsNot Nothing AndAlso Not pelattuVuosi Then vLabel.ForeColor = Color.Silver

            ' Positiivinen tulos kasvattaa palkkia nollalinjalta ylöspäin, negatiivinen alaspäin.
            If palkkiPaneeli IsNot Nothing AndAlso fillPaneeli IsNot Nothing AndAlso pelattuVuosi Then
                ' A non-negative year keeps the 68 px panel above the zero line and bottom-aligns
                ' the fill, e.g. a 45 px fill sits at y 23 inside the panel.
                If vuosiArvo >= 0 Then
                    palkkiPaneeli.Location = New Point(palkkiPaneeli.Left, 50)
                    palkkiPaneeli.Size = New Size(36, 68)
                    fillPaneeli.Size = New Size(36, fullKorkeus)
                    fillPaneeli.Location = New Point(0, 68 - fullKorkeus)
                    fillPaneeli.BackColor = Color.FromArgb(40, 130, 60)
                Else

                    ' A negative year moves the panel to y 121, just under the zero line, shrinks
                    ' it to the fill height (at least 1 px) and makes it transparent. The red fill
                    ' then hangs from the panel's top edge.
                    palkkiPaneeli.Location = New Point(palkkiPaneeli.Left, 121)
                    palkkiPaneeli.Size = New Size(36, Math.Max(1, fullKorkeus))
                    palkkiPaneeli.BackColor = Color.Transparent
                    fillPaneeli.Size = New Size(36, fullKorkeus)
                    fillPaneeli.Location = New Point(0, 0)
                    fillPaneeli.BackColor = Color.FromArgb(170, 50, 50)
                End If
            End If

            Dim vArvoLabel = trendiRyhma?.Controls.OfType(Of Label)().
            FirstOrDefault(Function(l) l.Tag?.ToString() = "trendi_arvo_" & (tt + 1))
            If vArvoLabel IsNot Nothing Then
                If Not pelattuVuosi Then
                    vArvoLabel.Text = "—"
                    vArvoLabel.ForeColor = Color.Silver
                Else
                    vArvoLabel.Text = EtumerkkiK(vuosiArvo) & "k"

                    vArvoLabel.ForeColor = If(vuosiArvo >= 0,
                                          Color.FromArgb(20, 100, 50), Color.FromArgb(160, 30, 30))
                    ' A below-zero bar fills the space under the line where the labels normally
                    ' sit. The value label therefore moves up to y 88 and the year label to y 102,
                    ' both above the zero line.
                    If vuosiArvo < 0 Then
                        vArvoLabel.Top = 88
                        Dim vNumeroTila = trendiRyhma?.Controls.OfType(Of Label)().
                        FirstOrDefault(Function(l) l.Tag?.ToString() = "trendi_v_" & (tt + 1))
                        If vNumeroTila IsNot Nothing Then vNumeroTila.Top = 102
                    End If
                End If
            End If
        Next

        ' The critical-moments box is the last GroupBox in the left panel, after the chart.
        Dim aikajanaPaneeli = pnlVasen.Controls.OfType(Of GroupBox)().LastOrDefault()
        Dim aikajanaLabel = aikajanaPaneeli?.Controls.OfType(Of Label)().
        FirstOrDefault(Function(l) l.Tag?.ToString() = "aikajana_teksti")
        If aikajanaLabel IsNot Nothing Then
            aikajanaLabel.Text = LaskeKriittisetHetket()
        End If

        ' Each call fills one text box and replaces the same section in the report.
        AsetaAnalyysiOsa("kokonaisarvio", LaskeKokonaisarvio(kokonaisTulos, lvpros, selviytyiKuukausia))
        AsetaAnalyysiOsa("sijainti_arvio", LaskeSijaintiArvio())
        AsetaAnalyysiOsa("talous_arvio", LaskeTalousArvio(kokonaisLV, kokonaisTulos, vuositulokset))
        AsetaAnalyysiOsa("hyg_arvio", LaskeHygieniaArvio(hygieniaLaskuri, yleisinHyg))
        AsetaAnalyysiOsa("toisin", LaskeMitaToisin(kokonaisTulos, lvpros, yleisinHyg, selviytyiKuukausia))
        AsetaAnalyysiOsa("opit", LaskeOpit(kokonaisTulos, selviytyiKuukausia, lvpros))

        ' The score and its rating use the totals above plus the game's current reputation. The
        ' label sits in the bottom bar, found as the form's last Panel.
        Dim pisteet As Integer = LaskePisteet(kokonaisTulos, lvpros, selviytyiKuukausia, _peli.MaineIndeksi, yleisinHyg)
        Dim pisteAlareunaPanel = Controls.OfType(Of Panel)().LastOrDefault()
        Dim pisteetLabel = pisteAlareunaPanel?.Controls.OfType(Of Label)().
        FirstOrDefault(Function(l) l.Tag?.ToString() = "pisteet_teksti")
        If pisteetLabel IsNot Nothing Then
            pisteetLabel.Text = $"Kokonaispisteet: {pisteet} / 100  |  {LaskePisteVertailu(pisteet)}"
        End If

        ' The report gets its own header wording. Its bankruptcy text names the year and month
        ' from the game state, unlike the on-screen header.
        _raportti.Peli = _peli
        _raportti.Onnistui = _onnistui
        _raportti.Keskeytetty = _keskeytetty
        _raportti.Otsikko = If(_keskeytetty, $"Lopetettu kesken — ravintola toimi {KestoTeksti(_pelatutKk)}",
            If(_onnistui, "Onnistui — ravintola toimi 5 vuotta",
            $"Konkurssi vuonna {_peli.AktiivinenVuosi}, kuukautena {_peli.AktiivinenKuukausi}"))
        _raportti.Pisteet = pisteet
        _raportti.PisteTeksti = LaskePisteVertailu(pisteet)
        ' The list is computed again rather than read back from the label; both calls read the
        ' same history, so the report matches the screen.
        _raportti.KriittisetHetket = LaskeKriittisetHetket()

    End Sub

    ''' <summary>
    ''' Picks one opening paragraph by outcome: stopped, success by margin band, or bankruptcy by
    ''' survival length. For games that did not go bankrupt it then adds a warning when reputation
    ''' is below 40 or hygiene below 50.
    ''' </summary>
    Private Function LaskeKokonaisarvio(kokonaisTulos As Double, lvpros As Double, selviytyiKk As Integer) As String
        Dim sb As New System.Text.StringBuilder()
        If _keskeytetty Then
            sb.AppendLine($"Simulaatio lopetettiin kesken, kun ravintola oli toiminut {KestoTeksti(_pelatutKk)}. " &
               $"Liikevoittoprosentti pelatuilta kuukausilta oli {lvpros:N1} %.")
            sb.AppendLine("Arvio koskee vain pelattua aikaa. Hiljaiset kuukaudet, häiriöiden päättyminen ja lainan lyhennykset voivat vielä muuttaa kuvaa, joten pisteet eivät ole vertailukelpoisia loppuun pelatun pelin kanssa.")
        ElseIf _onnistui Then
            ' Bands: 10 % and above is excellent, 5 to 10 % is good, and below 5 % is thin. lvpros
            ' is the whole-period ratio from TayteLoppuAnalyysi.
            If lvpros >= 10 Then
                sb.AppendLine("Erinomainen suoritus! Liikevoittoprosentti " & lvpros.ToString("N1") & "% ylittää alan keskiarvon selvästi.")
                sb.AppendLine("Vertailu: alan keskimääräinen liikevoitto on vain muutama prosentti; 10 % saavuttaa harva ravintola.")
            ElseIf lvpros >= 5 Then
                sb.AppendLine("Hyvä suoritus. Ravintola on kannattava ja toiminta on vakiintunut 5 vuodessa.")
            Else
                sb.AppendLine("Ravintola selvisi, mutta kannattavuus jäi ohueksi. Liikevoittoprosentti " & lvpros.ToString("N1") & "% on parantamisen varaa.")
            End If
        Else
            ' Under a year the length is given in months. From 12 months it is given in years with
            ' one decimal, e.g. 30 months is 2.5 years.
            Dim vuosia As Double = selviytyiKk / 12.0
            If selviytyiKk < 12 Then
                sb.AppendLine($"Ravintola toimi {selviytyiKk} kuukautta ennen konkurssia.")
            Else
                sb.AppendLine($"Ravintola toimi {vuosia:N1} vuotta ennen konkurssia.")
            End If

            If selviytyiKk < 12 Then
                sb.AppendLine("Ensimmäinen vuosi osoittautui liian haastavaksi — kassapuskuri tai myyntikate ei riittänyt.")
            ElseIf selviytyiKk < 36 Then
                sb.AppendLine("Ravintola ehti löytää asiakaskunnan, mutta taloudenhallinnassa oli liian suuria aukkoja.")
            Else
                sb.AppendLine("Pitkä taistelu — ravintola piti pintansa yli " & $"{selviytyiKk} kuukautta ennen kuin kassa tyhjeni.")
            End If
        End If

        ' Stopped games pass this test too, since they carry _onnistui.
        If _onnistui Then

            If _peli.MaineIndeksi < 40 OrElse _peli.HygieniaIndeksi < 50 Then
                sb.AppendLine()
                sb.AppendLine($"⚠ Tulos syntyi, mutta maine ({CInt(_peli.MaineIndeksi)}/100) ja hygienia " &
                       $"({CInt(_peli.HygieniaIndeksi)}/100) ovat romahtaneet. Todellisuudessa tällainen " &
                       "ravintola menettäisi asiakkaansa tai saisi viranomaiselta toimintakiellon — kannattavuus on lainassa tulevaisuudelta.")
            End If
        End If

        Return sb.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Describes the location in a fixed order: readable type name, stay potential, the anchors
    ''' that were on, and any disturbances. An unknown type string is shown as it is.
    ''' </summary>
    Private Function LaskeSijaintiArvio() As String
        Dim sb As New System.Text.StringBuilder()
        Dim s = _peli.Sijainti

        Dim sijaintiNimi As String
        Select Case s.Tyyppi
            Case "kantakaupunki" : sijaintiNimi = "Kantakaupunki — korkea oleskelupotentiaali"
            Case "kauppakeskus_iso" : sijaintiNimi = "Iso kauppakeskus — suuri asiakasvirta"
            Case "kauppakeskus_lahio" : sijaintiNimi = "Lähiökauppakeskus — rajattu asiakaskunta"
            Case "toimisto" : sijaintiNimi = "Toimistokeskittymä — lounasvaltainen"
            Case "lahio" : sijaintiNimi = "Lähiö — paikallinen asiakaskunta"
            Case Else : sijaintiNimi = s.Tyyppi
        End Select

        sb.AppendLine("Sijaintityyppi: " & sijaintiNimi)
        sb.AppendLine("Oleskelupotentiaali: " & s.OleskeluPotentiaali.ToString("N0") & " / 100")

        Dim ankkurit As New List(Of String)
        If s.AnkkuriTeatteri Then ankkurit.Add("teatteri")
        If s.AnkkuriKeikkapaikka Then ankkurit.Add("keikkapaikka")
        If s.AnkkuriYliopisto Then ankkurit.Add("yliopisto")
        If s.AnkkuriTyonantaja Then ankkurit.Add("työnantaja")
        If s.AnkkuriTuristi Then ankkurit.Add("turistikohde")
        If s.AnkkuriTerassi Then ankkurit.Add("terassi")
        If s.AnkkuriJoulumarkkinat Then ankkurit.Add("joulumarkkinat")
        If s.AnkkuriUrheiluareena Then ankkurit.Add("urheiluareena")

        ' With no anchors, the message is split over two lines to fit the narrow text box.
        If ankkurit.Count > 0 Then
            sb.AppendLine("Ankkurit: " & String.Join(", ", ankkurit))
        Else
            sb.AppendLine("Ankkureita ei valittu — spontaania asiakasvirran")
            sb.AppendLine("tukea ei ollut.")
        End If

        Dim hairiot As New List(Of String)
        If s.HairioRemontti Then hairiot.Add("rakennusremontti")
        If s.HairioKatutyot Then hairiot.Add("katutyöt")
        If s.HairioAnkkuriSuljettu Then hairiot.Add("ankkurikohde suljettu")
        If s.HairioKilpailija Then hairiot.Add("kilpailija lähellä")
        If s.HairioRaitiotie Then hairiot.Add("raitiotietyömaa")

        If hairiot.Count > 0 Then
            sb.AppendLine("Häiriötekijät: " & String.Join(", ", hairiot) & ".")
            sb.AppendLine("Nämä leikkasivat asiakasmäärää koko simulaation ajan.")
        End If

        Return sb.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Builds the finance section from cost structure, rent share, pension insurance, loans,
    ''' investments, the yearly trend, equity, the serving licence, lost alcohol sales and home
    ''' delivery. The cost-structure block is skipped entirely when the assessment level is
    ''' EiTietoa.
    ''' </summary>
    Private Function LaskeTalousArvio(kokonaisLV As Double, kokonaisTulos As Double,
                                    vuositulokset() As Double) As String
        Dim sb As New System.Text.StringBuilder()
        Dim kulut = CalcEngine.LaskeKiinteätKulut(_peli.Perustiedot, -1.0)
        Dim kulurakenne As CalcEngine.KannattavuusArvio = CalcEngine.ArvioiKannattavuus(CalcEngine.KulurakenneHistoriasta(_peli, 0))
        If kulurakenne.Taso <> CalcEngine.KannattavuusTaso.EiTietoa Then
            If kulurakenne.Taso = CalcEngine.KannattavuusTaso.Vihrea Then
                sb.AppendLine("✓ Kulurakenne alan tasolla: " & CalcEngine.KulurakenneTeksti(kulurakenne.Rakenne, " · "))
            Else
                sb.AppendLine("Kulurakenne: " & CalcEngine.KulurakenneTeksti(kulurakenne.Rakenne, " · "))
                sb.AppendLine(If(kulurakenne.Taso = CalcEngine.KannattavuusTaso.Sininen, "ℹ ", "⚠ ") &
                          kulurakenne.Title & ". " & kulurakenne.Selitys)
            End If
        End If

        ' The share is rent over total fixed costs, with the divisor floored at 1 for the printed
        ' percentage. Above 30 % the line is flagged as high, e.g. 3 500 of 10 000 prints 35% with
        ' a warning.
        sb.AppendLine("Vuokra suhteessa kuluihin: " &
              (kulut("Vuokra") / Math.Max(1, kulut("Yhteensa")) * 100).ToString("N0") & "%" &
              If(kulut("Vuokra") / kulut("Yhteensa") > 0.3, " ⚠ Korkea", " ✓ OK"))

        sb.AppendLine("YEL huomioitu: " &
              If(_peli.Perustiedot.YEL > 0, "✓ Kyllä", "✗ Ei — lakisääteinen velvoite laiminlyöty"))

        ' Any loan above the starting amount is reported as extra loans, e.g. 80 000 now against
        ' 50 000 at the start shows 30 000 of extra borrowing.
        If _peli.Perustiedot.LainanMaara > 0 Then
            Dim alkuperainenLaina = CalcEngine.AlkuperainenLaina(_peli)
            Dim lisalainaYhteensa = _peli.Perustiedot.LainanMaara - alkuperainenLaina
            sb.AppendLine("Lainaa otettiin: " & _peli.Perustiedot.LainanMaara.ToString("N0") & " €" &
                If(lisalainaYhteensa > 0,
                   $" (alussa {alkuperainenLaina:N0} € + lisälainat {lisalainaYhteensa:N0} €)", ""))
        End If

        ' Only investments made within the played months are listed. The euro totals are the
        ' fields saved by TayteLoppuAnalyysi.
        If _peli.Investoinnit IsNot Nothing AndAlso _peli.Investoinnit.Length > 0 Then
            Dim pelattuKk = CalcEngine.PelatutKuukaudet(_peli.KuukausiHistoria)
            Dim pelatut = _peli.Investoinnit.Where(Function(i) i.Kierros <= pelattuKk).ToList()

            If pelatut.Count > 0 Then
                sb.AppendLine("Investoinnit: " & String.Join(", ",
                              pelatut.Select(Function(i) CalcEngine.InvestointiNimi(i.Kind) &
                                            " " & CalcEngine.KierrosTeksti(i.Kierros))) &
                              $" — yhteensä {_kokonaisInvestoinnit:N0} €, poistot {_kokonaisPoistot:N0} €")
            End If
        End If

        ' A year is full when at least 12 history entries carry its year number. The trend is
        ' judged only across full years, so a short final year does not count.
        Dim vuosittaisetTäydet As List(Of Integer) = Enumerable.Range(1, 5).
            Where(Function(v) _peli.KuukausiHistoria.Where(Function(k) k.Vuosi = v).Count() >= 12).ToList()

        If vuosittaisetTäydet.Count < 2 Then
            sb.AppendLine("Tulostrendi: — ei arvioitavissa (alle kaksi täyttä toimintavuotta)")
        Else
            ' The flag stays true only if each full year is at least as good as the full year
            ' before it. Example: 10k, 15k, 12k fails that check, but the last year still beats
            ' the first, so the trend is called varying rather than falling.
            Dim vVajaista = True
            For i As Integer = 1 To vuosittaisetTäydet.Count - 1
                If vuositulokset(vuosittaisetTäydet(i) - 1) < vuositulokset(vuosittaisetTäydet(i - 1) - 1) Then
                    vVajaista = False
                End If
            Next
            Dim varsinainenAlku = vuositulokset(vuosittaisetTäydet(0) - 1)
            Dim varsinainenLoppu = vuositulokset(vuosittaisetTäydet(vuosittaisetTäydet.Count - 1) - 1)
            sb.AppendLine("Tulostrendi: " &
                          If(vVajaista, "✓ Kasvava — hyvä merkki",
                             If(varsinainenLoppu >= varsinainenAlku,
                                "~ Vaihteleva, viimeinen vuosi ensimmäistä parempi",
                                "⚠ Laskeva — viimeinen vuosi ensimmäistä heikompi")))
        End If

        sb.AppendLine()
        ' Negative equity gets the longer note only after six or more negative months, which
        ' matches the red band on the result card.
        If _peli.OmaPaaoma < 0 Then
            sb.AppendLine($"⚠ Oma pääoma negatiivinen lopussa ({_peli.OmaPaaoma:N0} €).")
            If _peli.OmaPaaomaNegKk >= 6 Then
                sb.AppendLine($"  Oma pääoma oli negatiivisena {_peli.OmaPaaomaNegKk} kk — vakava riski.")
                sb.AppendLine("  Ratkaisu: pääomalaina tai kannattavuuden nopea parantaminen.")
            End If
        Else
            sb.AppendLine($"✓ Oma pääoma positiivinen lopussa ({_peli.OmaPaaoma:N0} €).")
        End If

        If _peli.AnniskeluOikeus Then
            If _peli.AnniskeluMarkkinointi = 0 Then
                sb.AppendLine($"⚠ Anniskeluoikeudet hankittu mutta ei markkinoitu.")
                sb.AppendLine($"  8 000 € investointi tuotti vain minimituloksen.")
                sb.AppendLine($"  Oppi: lupa ilman markkinointia on hukkainvestointi.")
            Else
                sb.AppendLine($"✓ Anniskelu hankittu ja markkinoitu (taso {_peli.AnniskeluMarkkinointi}/3) — lisätulovirtaa.")
            End If
        Else

            sb.AppendLine($"~ Anniskeluoikeuksia ei hankittu.")
            sb.AppendLine($"  Markkinarako jäi hyödyntämättä.")
        End If

        ' MenetettyAlkoholiMyynti sums the whole history on each call, so it runs twice here when
        ' the amount is positive.
        If MenetettyAlkoholiMyynti() > 0 Then
            sb.AppendLine($"⚠ Ilman lupaa alkoholimyyntiä jäi syntymättä {MenetettyAlkoholiMyynti():N0} €.")
        End If

        ' The delivery figures are five-year totals from LaskeKuljetusYhteensa. The section
        ' appears only if delivery ran in at least one month.
        Dim kuljetusYhteensa = LaskeKuljetusYhteensa()
        If kuljetusYhteensa("Kuukaudet") > 0 Then
            sb.AppendLine()
            sb.AppendLine($"Kotiinkuljetus ({CalcEngine.ToimitusmalliNimi(_peli.Kuljetus.Malli)}), " &
                          $"{kuljetusYhteensa("Kuukaudet"):N0} kk:")
            sb.AppendLine($"  {kuljetusYhteensa("Tilaukset"):N0} tilausta, komissiot {kuljetusYhteensa("Komissio") / 1000:N0} k€, " &
                          $"salista menetetty kate {kuljetusYhteensa("SaliMenetysKate") / 1000:N0} k€.")
            If kuljetusYhteensa("Netto") >= 0 Then
                sb.AppendLine($"✓ Nettovaikutus +{kuljetusYhteensa("Netto") / 1000:N0} k€ — kuljetus toi lisäkatetta.")
            Else
                sb.AppendLine($"⚠ Nettovaikutus {kuljetusYhteensa("Netto") / 1000:N0} k€ — kuljetus heikensi tulosta.")
            End If
        End If

        Return sb.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Adds up the delivery figures of the five yearly summaries. Every key is summed except the
    ''' kitchen load, which keeps the highest yearly value because LaskeMitaToisin compares it with
    ''' a threshold.
    ''' </summary>
    Private Function LaskeKuljetusYhteensa() As Dictionary(Of String, Double)
        Dim kuljetusYhteensa As New Dictionary(Of String, Double) From {
            {"Kuukaudet", 0D}, {"Tilaukset", 0D}, {"Komissio", 0D}, {"Tulos", 0D},
            {"SaliMenetysKate", 0D}, {"Netto", 0D}, {"MaksKuormitus", 0D}}
        For vuosi As Integer = 1 To 5
            Dim vuosi_ = CalcEngine.LaskeVuosiYhteenveto(_peli.KuukausiHistoria, vuosi)
            kuljetusYhteensa("Kuukaudet") += vuosi_("KuljetusKuukaudet")
            kuljetusYhteensa("Tilaukset") += vuosi_("KuljetusTilaukset")
            kuljetusYhteensa("Komissio") += vuosi_("KuljetusKomissio")
            kuljetusYhteensa("Tulos") += vuosi_("KuljetusTulos")
            kuljetusYhteensa("SaliMenetysKate") += vuosi_("KuljetusSaliMenetysKate")
            kuljetusYhteensa("Netto") += vuosi_("KuljetusNetto")
            kuljetusYhteensa("MaksKuormitus") = Math.Max(kuljetusYhteensa("MaksKuormitus"), vuosi_("KuljetusMaksKuormitus"))
        Next
        Return kuljetusYhteensa
    End Function

    ''' <summary>
    ''' Prints the month count and share of each hygiene level, then at most one verdict and a fixed
    ''' disclaimer. kokonaisKk counts only months with a recognised hygiene result, so it can be
    ''' lower than the number of played months.
    ''' </summary>
    Private Function LaskeHygieniaArvio(hygieniaLaskuri As Dictionary(Of String, Integer),
                                        yleisinHygTaso As String) As String
        Dim sb As New System.Text.StringBuilder()
        Dim kokonaisKk As Integer = hygieniaLaskuri.Values.Sum()
        sb.AppendLine(If(kokonaisKk >= 60,
            "Omavalvonnan tasojakauma 5 vuodelta:",
            $"Omavalvonnan tasojakauma {kokonaisKk} toimintakuukaudelta:"))
        ' The / operator on integers gives a Double in Visual Basic, so 7 of 60 months is 11.67
        ' and prints as 12. With no counted months the share is written as 0 directly.
        sb.AppendLine($"  ★★★★ Priima:    {hygieniaLaskuri("priima")} kk " &
                      $"({If(kokonaisKk > 0, (hygieniaLaskuri("priima") * 100 / kokonaisKk).ToString("N0"), "0")}%)")
        sb.AppendLine($"  ★★★ Kunnossa:  {hygieniaLaskuri("kunnossa")} kk " &
                      $"({If(kokonaisKk > 0, (hygieniaLaskuri("kunnossa") * 100 / kokonaisKk).ToString("N0"), "0")}%)")
        sb.AppendLine($"  ★★ Puutteita: {hygieniaLaskuri("puutteita")} kk " &
                      $"({If(kokonaisKk > 0, (hygieniaLaskuri("puutteita") * 100 / kokonaisKk).ToString("N0"), "0")}%)")
        sb.AppendLine($"  ★ Heikko:    {hygieniaLaskuri("heikko")} kk " &
                      $"({If(kokonaisKk > 0, (hygieniaLaskuri("heikko") * 100 / kokonaisKk).ToString("N0"), "0")}%)")

        ' Poor months take precedence. More than 12 months at the two lowest levels adds a
        ' warning; otherwise more than 40 top-level months adds praise; otherwise no verdict is
        ' added.
        If hygieniaLaskuri("puutteita") + hygieniaLaskuri("heikko") > 12 Then
            sb.AppendLine()
            sb.AppendLine("⚠ Yli vuosi heikolla hygieniatasolla. Tämä näkyi")
            sb.AppendLine("  asiakasmäärässä ja maineessa.")
        ElseIf hygieniaLaskuri("priima") > 40 Then
            sb.AppendLine()
            sb.AppendLine("✓ Erinomainen hygieniataso koko simulaation ajan.")
            sb.AppendLine("  Omavalvontaan panostaminen kannatti.")
        End If

        sb.AppendLine()
        sb.AppendLine("Simuloitu omavalvonnan seuranta — ei virallinen Oiva-raportti.")
        sb.AppendLine("Hygieniaindeksin logiikka pohjautuu Ruokaviraston julkisiin")
        sb.AppendLine("Oiva-arviointiohjeisiin (2026, ruokavirasto.fi). Simulaation")
        sb.AppendLine("hygieniaindeksi ei vastaa Oiva-arviointiohjeiden mukaisesti")
        sb.AppendLine("tehtävää elintarvikevalvontaa.")

        Return sb.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Collects advice as bullet lines. The first chain picks at most one main cause: a
    ''' profitability problem, operating bans, bankruptcy within 24 months, or staff costs at 40 %
    ''' or more of revenue. The checks after it are independent and may all add lines.
    ''' </summary>
    Private Function LaskeMitaToisin(kokonaisTulos As Double, lvpros As Double,
                                   yleisinHygTaso As String, selviytyiKk As Integer) As String
        Dim sb As New System.Text.StringBuilder()

        Dim kiinteätKulut = CalcEngine.LaskeKiinteätKulut(_peli.Perustiedot, -1.0)
        Dim kannattavuusOngelma As Boolean = CalcEngine.OnKannattavuusOngelma(_peli.KuukausiHistoria)
        Dim henkilöstöOsuus As Double = CalcEngine.HenkilostokuluOsuus(_peli)
        If kannattavuusOngelma Then
            Dim pelatutKk = CalcEngine.PelatutKuukaudet(_peli.KuukausiHistoria)
            Dim tappiolliset = CalcEngine.TappiollisetKuukaudet(_peli.KuukausiHistoria)

            sb.AppendLine($"• Kannattavuus: kulut ylittivät katteen {tappiolliset}/{pelatutKk}")
            sb.AppendLine($"  kuukautena. Isompi kassapuskuri olisi vain siirtänyt")
            sb.AppendLine($"  konkurssia — kulut olisi pitänyt sovittaa myyntiin.")
            If henkilöstöOsuus >= 0.4 Then
                sb.AppendLine($"• Henkilöstökulut olivat {henkilöstöOsuus * 100:N0} % liikevaihdosta")
                sb.AppendLine($"  (alalla tyypillisesti {CalcEngine.ViiteTeksti(1)}). Vähemmän vakituisia ja")
                sb.AppendLine($"  enemmän tuntityötä kiireisiin kuukausiin olisi joustanut.")
            End If
            If CalcEngine.EnnusteVaroittiAlussa(_peli) Then
                sb.AppendLine($"• Kassaennuste näytti ongelman jo ennen avausta:")
                sb.AppendLine($"  suositus {_peli.PuskuriSuositusAlussa:N0} €, aloituskassa {CalcEngine.Aloituskassa(_peli):N0} €.")
                sb.AppendLine($"  Suunnitelma olisi kannattanut korjata vaiheissa 2–4.")
            End If
        ElseIf _peli.ToimintakieltojaYhteensa > 0 Then
            ' Bans are explained through RivitaLuettelo, which wraps the sentence at 55 characters
            ' into bullet lines shaped like the hand-written ones.
            For Each r In RivitaLuettelo(CalcEngine.ToimintakieltoSelitys(_peli.KuukausiHistoria, _peli.Perustiedot, False) & ".", 55)
                sb.AppendLine(r)
            Next
        ElseIf Not _onnistui AndAlso selviytyiKk < 24 Then

            sb.AppendLine($"• Kassapuskuri oli alimitoitettu. Kahden kuukauden")
            sb.AppendLine($"  kulujen turvamarginaali ei riittänyt — hiljaiset")
            sb.AppendLine($"  kuukaudet tyhjensivät kassan liian nopeasti.")
        ElseIf henkilöstöOsuus >= 0.4 Then
            sb.AppendLine($"• Henkilöstökulut olivat {henkilöstöOsuus * 100:N0} % liikevaihdosta")
            sb.AppendLine($"  (alalla tyypillisesti {CalcEngine.ViiteTeksti(1)}). Mitoitus liikevaihdon mukaan")
            sb.AppendLine($"  olisi parantanut tulosta.")
        End If

        ' Only remodelling and street works trigger this note; the other disturbances do not.
        If _peli.Sijainti.HairioRemontti OrElse _peli.Sijainti.HairioKatutyot Then
            sb.AppendLine($"• Ympäristöriskit tiedettiin etukäteen — nämä olisi")
            sb.AppendLine($"  voinut selvittää rakennuslupahakemuksista ja")
            sb.AppendLine($"  kaupungin katutyöohjelmasta ennen avausta.")
        End If

        If _peli.Perustiedot.YEL = 0 Then
            sb.AppendLine($"• YEL jäi maksamatta — lakisääteinen velvoite")
            sb.AppendLine($"  laiminlyötiin. Tämä on sekä laillinen että")
            sb.AppendLine($"  taloudellinen riski.")
        End If

        ' Uses the same 30 % rent threshold as the finance section.
        If kiinteätKulut("Vuokra") / Math.Max(1, kiinteätKulut("Yhteensa")) > 0.3 Then
            sb.AppendLine($"• Vuokra oli liian suuri osuus kuluista. Tiukempi")
            sb.AppendLine($"  vuokraneuvottelu tai edullisempi tila olisi")
            sb.AppendLine($"  parantanut kannattavuutta merkittävästi.")
        End If

        If yleisinHygTaso = "puutteita" OrElse yleisinHygTaso = "heikko" Then
            sb.AppendLine($"• Omavalvontaan panostettiin liian vähän.")
            sb.AppendLine($"  Hygieniataso laski ja omavalvonta petti.")
            sb.AppendLine($"  Tämä vaikutti suoraan maineeseen ja myyntiin.")
        End If

        ' Played months here are history entries with a positive year number.
        Dim historiaQuery As IEnumerable(Of CalcEngine.KuukausiTila) = _peli.KuukausiHistoria.Where(Function(k) k.Vuosi > 0)
        Dim pelatut As List(Of CalcEngine.KuukausiTila) = historiaQuery.ToList()
        If pelatut.Count > 0 Then
            ' Average revenue uses at most the last 12 played months, e.g. with 30 played months
            ' the first 18 are skipped.
            Dim viimeiset12 As List(Of CalcEngine.KuukausiTila) = pelatut.Skip(Math.Max(0, pelatut.Count - 12)).ToList()
            Dim keskLV As Double = viimeiset12.Average(Function(k) k.LiikevaihtoBrutto)
            Dim budjetti As Double = _peli.Perustiedot.OmavalvontaBudjetti
            Dim priimaKk As Integer = pelatut.Where(Function(k) k.HygieniaTulos = "priima").Count()

            If CalcEngine.OmavalvontaTaso(budjetti, keskLV) < 2 Then
                ' The percentage has one decimal. With zero average revenue a dash is shown
                ' instead of dividing by zero.
                Dim prosTeksti As String = If(keskLV > 0, (budjetti / keskLV * 100).ToString("0.0") & " %", "—")
                sb.AppendLine($"• Omavalvontabudjetti {budjetti:N0} €/kk oli {prosTeksti} liikevaihdosta")
                sb.AppendLine($"  (riittävä ≥ 3 % eli noin {CalcEngine.OmavalvontaEhdotus(keskLV):N0} €). Budjettia voi")
                sb.AppendLine($"  muuttaa kuukausisivulla, kun liikevaihto kasvaa.")
            End If

            ' Fires only when 'kunnossa' was most common, at least 12 months were played and
            ' top-level months are under half, using integer division. Example: with 25 played
            ' months, 12 or more top-level months avoid the note.
            If yleisinHygTaso = "kunnossa" AndAlso pelatut.Count >= 12 AndAlso priimaKk < pelatut.Count \ 2 Then
                sb.AppendLine($"• Omavalvonta oli Priima-tasolla {priimaKk}/{pelatut.Count} kk. Priima vaatii")
                sb.AppendLine($"  riittävän budjetin ja hygieniatarkastuskierroksen")
                sb.AppendLine($"  joka kuukausi; pelkkä budjetti pitää tason ennallaan.")
            End If
        End If

        If _peli.HenkilostoViihtyisyys < 50 Then
            sb.AppendLine($"• Henkilöstön viihtyvyys laski {_peli.HenkilostoViihtyisyys:N0}/100:aan. Henkilöstö-")
            sb.AppendLine($"  koulutus (+2 / kk) ja palkkataso TES:n yläpuolella pitävät")
            sb.AppendLine($"  sitä yllä. Alle 70 lisää poissaoloja, alle 40 heikentää hygieniaa.")
        End If

        If _peli.AnniskeluOikeus AndAlso _peli.AnniskeluMarkkinointi = 0 Then
            sb.AppendLine($"• Anniskelulupa hankittiin mutta ei markkinoitu.")
            sb.AppendLine($"  8 000 € investointi tuotti minimituoton. Markkinointiin")
            sb.AppendLine($"  panostaminen olisi moninkertaistanut tuoton.")
        End If

        Dim krisissa As (Ajettu As Boolean, Kierros As Integer) = CalcEngine.AnniskeluHankittuKriisissa(_peli)
        If krisissa.Ajettu Then
            sb.AppendLine($"• Anniskelulupa haettiin kriisissä ({CalcEngine.KierrosTeksti(krisissa.Kierros)}):")
            sb.AppendLine($"  todellisuudessa lupa olisi voitu evätä, koska hakijan on")
            sb.AppendLine($"  pystyttävä suoriutumaan taloudellisista velvoitteistaan.")
            sb.AppendLine($"  Hae lupa ennen avaamista, kun talous on kunnossa.")
        End If

        Dim menetettyAlkoholi As Double = MenetettyAlkoholiMyynti()
        If menetettyAlkoholi > 0 Then
            sb.AppendLine($"• Valikoimassa oli yli 2,8 %:n juomia ilman anniskelulupaa:")
            sb.AppendLine($"  myyntiä jäi syntymättä {menetettyAlkoholi:N0} € (sis. ALV). Lupa ennen")
            sb.AppendLine($"  avaamista — tai valikoima ilman luvanvaraisia juomia.")
        End If

        ' Bans are mentioned here only when a profitability problem was found. Without one, the
        ' first chain has already explained them, so they appear at most once.
        If _peli.ToimintakieltojaYhteensa > 0 Then
            If kannattavuusOngelma Then
                sb.AppendLine($"• Viranomainen sulki ravintolan {_peli.ToimintakieltojaYhteensa} kertaa heikon")
                sb.AppendLine($"  hygienian takia. Omavalvontaan panostaminen olisi ollut")
                sb.AppendLine($"  halvempaa kuin suljetut kuukaudet ja menetetty maine.")
            End If
        End If

        Dim kuljetusYhteensa = LaskeKuljetusYhteensa()
        If kuljetusYhteensa("Kuukaudet") > 0 AndAlso kuljetusYhteensa("Netto") < 0 Then
            sb.AppendLine($"• Kotiinkuljetus söi enemmän katetta kuin toi. Parempi")
            sb.AppendLine($"  sopimus, hinnankorotus tai kuljetus vain hiljaisina")
            sb.AppendLine($"  päivinä olisi voinut kääntää sen kannattavaksi.")
        End If
        ' A peak kitchen load above 0.9 in any year adds the congestion note, even if delivery
        ' paid off overall.
        If kuljetusYhteensa("MaksKuormitus") > 0.9 Then
            sb.AppendLine($"• Keittiö ruuhkautui kuljetustilausten takia — salin")
            sb.AppendLine($"  asiakkaat odottivat ja maine kärsi.")
        End If

        If _peli.OmaPaaomaNegKk >= 3 Then
            sb.AppendLine("• Oma pääoma oli negatiivisena " & _peli.OmaPaaomaNegKk & " kuukautta.")
            sb.AppendLine($"  Aiempi reagointi (pääomalaina tai kululeikkaukset)")
            sb.AppendLine($"  olisi estänyt tilanteen pahenemisen.")
        End If

        ' If no rule added a line, a short generic verdict is returned instead of an empty
        ' section.
        If sb.Length = 0 Then
            sb.AppendLine($"Suoritus oli kokonaisuutena hyvä. Pieniä")
            sb.AppendLine($"parannuksia olisi löytynyt hinnoittelusta")
            sb.AppendLine($"ja markkinoinnin ajoituksesta.")
        End If

        Return sb.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Gathers lessons as arrays of text lines, the first line numbered and the rest indented.
    ''' Seven conditional lessons are checked first, and if none applied two general ones take their
    ''' place. After them come the lost-alcohol lesson and the licence, outcome and delivery
    ''' lessons, and those last three are always added.
    ''' </summary>
    Private Function LaskeOpit(kokonaisTulos As Double, selviytyiKk As Integer, lvpros As Double) As String
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine("Tärkeimmät opit tästä simulaatiosta:")
        sb.AppendLine()

        Dim opit As New List(Of String())
        Dim kannattavuusOngelma As Boolean = CalcEngine.OnKannattavuusOngelma(_peli.KuukausiHistoria)
        Dim henkilöstöOsuus As Double = CalcEngine.HenkilostokuluOsuus(_peli)
        Dim pelatut As List(Of CalcEngine.KuukausiTila) = _peli.KuukausiHistoria.Where(Function(k) k.Vuosi > 0).ToList()
        Dim halytysKk As Integer = pelatut.Where(Function(k) k.HalytysTaso >= 2).Count()
        Dim heikkoHygieniaKk As Integer = pelatut.Where(Function(k) k.HygieniaIndeksi < 50).Count()
        ' Waste is compared as a fraction, so 0.08 means 8 %. An empty played list gives 0 rather
        ' than calling Max on no items.
        Dim suurinHavikki As Double = If(pelatut.Count <= 0, 0.0, pelatut.Max(Function(k) k.HavikkiProsentti))

        If kannattavuusOngelma AndAlso CalcEngine.EnnusteVaroittiAlussa(_peli) Then
            opit.Add({"Kassaennuste näytti ongelman jo ennen avausta. Kun ennuste",
                      "on punainen, korjaa suunnitelma ennen kuin aloitat."})
        End If
        If kannattavuusOngelma Then
            opit.Add({"Kannattavuus ratkaisee ennen kassaa — jos kulut ylittävät",
                      "katteen joka kuukausi, isompi puskuri vain siirtää konkurssia."})
        End If
        If henkilöstöOsuus >= 0.4 Then
            opit.Add({$"Henkilöstökulut olivat {henkilöstöOsuus * 100:N0} % liikevaihdosta. Mitoita vakituiset",
                      "liikevaihdon mukaan ja jousta tuntityöllä kiireisinä kuukausina."})
        End If
        If _peli.Sijainti.OleskeluPotentiaali < 50 Then
            opit.Add({"Sijainti, sijainti, sijainti — se asetti kaiken",
                      "muun potentiaalin ylärajan."})
        End If
        If Not kannattavuusOngelma AndAlso halytysKk > 0 Then
            opit.Add({"Kassapuskuri on vakuutus yllätyksiä vastaan —",
                      "ei luksus vaan välttämättömyys."})
        End If
        If heikkoHygieniaKk > 0 OrElse _peli.ToimintakieltojaYhteensa > 0 Then
            opit.Add({"Omavalvonta ja hygieniataso näkyvät suoraan maineessa",
                      "ja sitä kautta asiakasmäärässä."})
        End If
        If suurinHavikki > 0.08 Then
            opit.Add({"Hävikki kasvaa kun asiakasmäärä muuttuu äkillisesti.",
                      "Ennakoi hankinnat — älä osta liikaa hiljaiselle kaudelle."})
        End If
        If opit.Count = 0 Then
            opit.Add({"Sijainti asettaa potentiaalin ylärajan, mutta kulurakenne",
                      "ratkaisee, paljonko siitä jää viivan alle."})
            opit.Add({"Omavalvonta ja hygieniataso näkyvät suoraan maineessa",
                      "ja sitä kautta asiakasmäärässä."})
        End If
        If MenetettyAlkoholiMyynti() > 0 Then
            opit.Add({"Olut ja siideri (yli 2,8 %) vaatii anniskeluoikeudet",
                      "kuten viini ja väkevät — ilman lupaa myyntiä ei synny."})
        End If

        If _peli.AnniskeluOikeus AndAlso _peli.AnniskeluMarkkinointi = 0 Then
            opit.Add({"Anniskelulupa ilman markkinointia on hukkainvestointi.",
                      "Investointi kannattaa vain jos asiakkaat tietävät siitä."})
        ElseIf _peli.AnniskeluOikeus Then
            opit.Add({"Anniskelun markkinointi toi lisätulovirtaa",
                      "ilta-asiakkailta."})
        Else
            opit.Add({"Anniskelulupa olisi voinut avata uuden tulovirran",
                      "— erityisesti ilta-asiakkaat ovat katetuotoltaan hyviä."})
        End If

        If _keskeytetty Then
            opit.Add({"Peli jäi kesken — pelaa loppuun tai aloita uudelleen,",
                      "niin näet, kestääkö ratkaisusi koko viiden vuoden ajan."})
        ElseIf _onnistui Then
            opit.Add({"Hyvä tulos — seuraava askel on tarkistaa oletukset",
                      "todellisilla tarjouksilla ja asiantuntijan kanssa."})
        Else
            opit.Add({"Konkurssi simulaatiossa on paras tapa oppia —",
                      "nyt tiedät mitä välttää oikeassa elämässä."})
        End If

        If _peli.Kuljetus.Malli <> 0 Then
            opit.Add({"Kotiinkuljetus kannattaa vain lisämyyntinä: kun se",
                      "täyttää keittiön hiljaisia hetkiä eikä vie salin asiakkaita."})
        Else
            opit.Add({"Kokeile seuraavaksi samaa ravintolaa kotiinkuljetuksen",
                      "kanssa ja vertaa, mihin sopimusehdot riittävät."})
        End If

        ' The indent equals the number's width plus 2: 3 spaces for '1. ' and 4 for '10. '. This
        ' lines up continuation lines with the first line's text.
        For n As Integer = 0 To opit.Count - 1
            Dim sisennys As New String(" "c, (n + 1).ToString().Length + 2)
            sb.AppendLine($"{n + 1}. {opit(n)(0)}")
            For r As Integer = 1 To opit(n).Length - 1
                sb.AppendLine(sisennys & opit(n)(r))
            Next
            sb.AppendLine()
        Next

        sb.AppendLine("Huom. Tämä on opetussimulaatio. Tulokset perustuvat")
        sb.AppendLine("yksinkertaistettuun malliin ja omiin oletuksiisi — ne eivät")
        sb.AppendLine("ennusta todellisen ravintolan tulosta eivätkä ole liike-,")
        sb.AppendLine("talous-, vero- tai oikeudellista neuvontaa.")

        Return sb.ToString().TrimEnd()
    End Function

    ' Rivittää tekstin luettelokohdaksi: ensimmäinen rivi alkaa •-merkillä ja
    ' jatkorivit sisennetään, jotta mikään rivi ei ylitä annettua leveyttä.
    Private Shared Function RivitaLuettelo(teksti As String, leveys As Integer) As List(Of String)
        Dim tulos As New List(Of String)
        Dim viiva As String = "•"
        For Each sana As String In teksti.Split(" "c)
            If sana = "" Then Continue For
            ' A line breaks only when it already holds a word after the bullet, so an overlong
            ' first word stays on the bullet line; empty words from repeated spaces were skipped
            ' above. Example with width 10 and 'aa bbbb cc': '• aa bbbb' is 9 characters and
            ' adding ' cc' would make 12, so 'cc' starts a new line as '  cc'.
            If viiva.Length + 1 + sana.Length > leveys AndAlso viiva.Trim().Length > 1 Then
                tulos.Add(viiva)
                viiva = " "
            End If
            viiva &= " " & sana
        Next
        tulos.Add(viiva)
        Return tulos
    End Function

    ''' <summary>
    ''' Lists played months that have a ban or an alarm level of 2 or more, up to six entries,
    ''' followed by a closing line. If no month qualifies, a reassuring sentence is returned
    ''' instead.
    ''' </summary>
    Private Function LaskeKriittisetHetket() As String
        Dim sb As New System.Text.StringBuilder()
        Dim hetkiä As Integer = 0

        For Each tila In _peli.KuukausiHistoria
            If tila.LiikevaihtoBrutto <> 0 OrElse
               Not String.IsNullOrEmpty(tila.HygieniaTulos) Then
                If tila.Toimintakielto OrElse tila.HalytysTaso >= 2 Then
                    ' The seventh matching month adds the overflow line and ends the loop, so at
                    ' most six dated entries appear.
                    If hetkiä >= 6 Then
                        sb.AppendLine("... ja muita kriittisiä hetkiä.")
                        Exit For
                    End If
                    ' Year and month come from the month's position in the history, e.g. index 27
                    ' gives V3/4.
                    Dim vuosi As Integer = CInt(Math.Floor(Array.IndexOf(_peli.KuukausiHistoria, tila) / 12)) + 1
                    Dim kk As Integer = Array.IndexOf(_peli.KuukausiHistoria, tila) Mod 12 + 1
                    ' Label priority: alarm level 3 means bankruptcy even if a ban is set, then
                    ' comes a ban, then the level-2 cash crisis.
                    sb.AppendLine($"V{vuosi}/{kk}: " &
                        If(tila.HalytysTaso = 3, "KONKURSSI",
                        If(tila.Toimintakielto, "Toimintakielto — suljettu heikon hygienian takia",
                        "Kriisi — kassa alle kuukauden kulut")))
                    hetkiä += 1
                End If
            End If
        Next

        If sb.Length = 0 Then
            Return "Ei vakavia kassakriisejä — hallittu simulaatio."
        End If

        Return sb.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Adds the lost licensed sales of every history month. A missing history counts as zero.
    ''' </summary>
    Private Function MenetettyAlkoholiMyynti() As Double
        If _peli.KuukausiHistoria Is Nothing Then Return 0D
        Return _peli.KuukausiHistoria.Sum(Function(t) t.AnniskeluMenetettyMyyntiEur)
    End Function

    ''' <summary>
    ''' Score parts: survival up to 25, margin band up to 25, reputation up to 20, hygiene up to 15,
    ''' equity up to 10 and licence marketing up to 5, which add up to exactly 100. The final Min
    ''' only matters if an input goes past its expected range.
    ''' </summary>
    Private Function LaskePisteet(kokonaisTulos As Double, lvpros As Double,
                              selviytyiKk As Integer, maine As Double,
                              yleisinHygTaso As String) As Integer
        Dim pisteet As Integer = 0

        ' Example: 60 months gives 25, while 30 months gives 12.5, which CInt rounds to even as
        ' 12.
        pisteet += CInt(selviytyiKk / 60 * 25)

        If lvpros >= 10 Then
            pisteet += 25
        ElseIf lvpros >= 6 Then
            pisteet += 18
        ElseIf lvpros >= 3 Then
            pisteet += 11
        ElseIf lvpros >= 0 Then
            pisteet += 5
        End If

        ' Example: reputation 80 adds 16.
        pisteet += CInt(maine / 100 * 20)

        Select Case yleisinHygTaso
            Case "priima" : pisteet += 15
            Case "kunnossa" : pisteet += 10
            Case "puutteita" : pisteet += 4
            Case "heikko" : pisteet += 0
        End Select

        ' Exactly zero equity does not earn the 10 points. It falls to the next check and gets 8
        ' while the negative-month counter is 0.
        If _peli.OmaPaaoma > 0 Then
            pisteet += 10

        ElseIf _peli.OmaPaaomaNegKk = 0 Then

            pisteet += 8
        ElseIf _peli.OmaPaaomaNegKk <= 3 Then

            pisteet += 4
        End If

        If _peli.AnniskeluOikeus Then
            Select Case _peli.AnniskeluMarkkinointi
                Case 3 : pisteet += 5
                Case 2 : pisteet += 4
                Case 1 : pisteet += 2
                Case 0 : pisteet += 0
            End Select
        End If

        ' Example: 60 months, 7 % margin, reputation 80, 'kunnossa', positive equity and marketing
        ' level 2 give 25 + 18 + 16 + 10 + 10 + 4 = 83.
        Return Math.Min(100, pisteet)
    End Function

    ''' <summary>
    ''' Returns a suffix only for partial years of 1 to 11 months, e.g. 7 gives ' (7 kk)'. Full and
    ''' empty years get nothing.
    ''' </summary>
    Private Shared Function VajaaVuosi(kuukausia As Integer) As String
        If kuukausia <= 0 OrElse kuukausia >= 12 Then Return ""
        Return $" ({kuukausia} kk)"
    End Function

    ''' <summary>
    ''' Stopped games always get the not-comparable text, whatever the score. Otherwise the bands
    ''' start at 85, 70, 50 and 30, e.g. 83 gives the experienced-entrepreneur text.
    ''' </summary>
    Private Function LaskePisteVertailu(pisteet As Integer) As String
        If _keskeytetty Then Return $"Lopetettu kesken ({_pelatutKk} / 60 kk) — ei vertailukelpoinen"
        If pisteet >= 85 Then Return "Mestariravintolitsija — huippuluokan suoritus!"
        If pisteet >= 70 Then Return "Kokenut yrittäjä — hyvä hallinta"
        If pisteet >= 50 Then Return "Harjoittelija — kehittämisen varaa"
        If pisteet >= 30 Then Return "Aloittelija — paljon opittavaa"
        Return "Konkurssiyrittäjä — yritä uudelleen!"
    End Function

    ''' <summary>
    ''' Turns a month count into Finnish duration text in the form used after 'toimi'. Examples: 1
    ''' gives '1 kuukauden', 12 gives 'vuoden', 24 gives '2 vuotta', 14 gives '1 vuoden ja 2
    ''' kuukautta' and 0 gives '0 kuukautta'.
    ''' </summary>
    Friend Shared Function KestoTeksti(kk As Integer) As String
        Dim vuodet As Integer = kk \ 12
        Dim kuukaudet As Integer = kk Mod 12
        Dim vuosiTeksti As String = If(vuodet = 1, "vuoden", $"{vuodet} vuotta")
        Dim kuukausiTeksti As String = If(kuukaudet = 1, "1 kuukauden", $"{kuukaudet} kuukautta")
        If vuodet = 0 Then Return kuukausiTeksti
        If kuukaudet = 0 Then Return vuosiTeksti
        Return $"{If(vuodet = 1, "1 vuoden", $"{vuodet} vuotta")} ja {kuukausiTeksti}"
    End Function

    ''' <summary>
    ''' Writes one result-card value and copies it into the report. Report rows are keyed by the
    ''' visible name, so a second call for the same tag replaces the row instead of adding a
    ''' duplicate. An unknown tag uses the tag itself as the name.
    ''' </summary>
    Private Sub AsetaLopputulos(tag As String, teksti As String, vari As Color)
        Dim lbl = pnlTuloskortti.Controls.OfType(Of Panel)().
        SelectMany(Function(p) p.Controls.OfType(Of Label)()).
        FirstOrDefault(Function(l) l.Tag?.ToString() = "loppu_" & tag)
        If lbl IsNot Nothing Then
            lbl.Text = teksti
            lbl.ForeColor = vari
        End If

        Dim nimi = If(_korttiNimet.ContainsKey(tag), _korttiNimet(tag), tag)
        _raportti.Tunnusluvut.RemoveAll(Function(r) r.Nimi = nimi)
        _raportti.Tunnusluvut.Add(New RaporttiRivi(nimi, teksti, vari))
    End Sub

    ''' <summary>
    ''' Fills one analysis text box and, for tags registered in _osaTiedot, replaces the matching
    ''' report section. An unregistered tag can still update a box with that Tag but never reaches
    ''' the report.
    ''' </summary>
    Private Sub AsetaAnalyysiOsa(tag As String, teksti As String)
        Dim txt = pnlOikea.Controls.OfType(Of Panel)().
                  SelectMany(Function(p) p.Controls.OfType(Of TextBox)()).
                  FirstOrDefault(Function(l) l.Tag?.ToString() = tag)
        If txt IsNot Nothing Then
            ' CRLF first becomes LF, then every LF becomes CRLF, so both CRLF and bare LF come out
            ' as CRLF, which a multiline TextBox needs to break lines. The report keeps the
            ' unchanged text.
            txt.Text = teksti.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
        End If

        If _osaTiedot.ContainsKey(tag) Then
            Dim osa = _osaTiedot(tag)
            _raportti.Analyysit.RemoveAll(Function(o) o.Tunniste = tag)
            _raportti.Analyysit.Add(New RaporttiOsa(tag, osa.Otsikko, teksti, osa.Tausta, osa.OtsikkoVari))
        End If
    End Sub

    ''' <summary>
    ''' Rounds the absolute value to whole thousands, e.g. -48 600 gives '49'. Math.Round rounds
    ''' halves to even, so 2 500 gives '2'.
    ''' </summary>
    Private Shared Function EtumerkitonK(arvo As Double) As String
        Return Math.Round(Math.Abs(arvo) / 1000).ToString("N0")
    End Function

    ''' <summary>
    ''' Adds a plus sign only to positive thousands, e.g. 12 400 gives '+12' and -12 400 gives
    ''' '-12'.
    ''' </summary>
    Private Shared Function EtumerkkiK(arvo As Double) As String
        Dim k = Math.Round(arvo / 1000)
        ' Assigning 0 turns the negative zero that rounding produces for values such as -300 into
        ' positive zero, so the text has no minus sign.
        If k = 0 Then k = 0

        Return If(k > 0, "+", "") & k.ToString("N0")
    End Function

    ''' <summary>
    ''' A year counts as played when any history entry carries its year number, even a single month.
    ''' A missing history means no year counts as played.
    ''' </summary>
    Private Function OnPelattuVuosi(vuosi As Integer) As Boolean
        Return _peli.KuukausiHistoria IsNot Nothing AndAlso
               _peli.KuukausiHistoria.Any(Function(k) k.Vuosi = vuosi)
    End Function

    ''' <summary>
    ''' The dialog gets the collected report together with printable scorecard content, and it is
    ''' disposed when the modal window closes.
    ''' </summary>
    Private Sub BtnRaportti_Click(sender As Object, e As EventArgs)
        Using dlg As New RaporttiDialogi(_raportti, TuloskorttiTulostus.LuoSisalto(_peli, True, _onnistui, 0))
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Sub BtnUusiPeli_Click(sender As Object, e As EventArgs)
        Dim vastaus = MessageBox.Show(
            "Aloitetaanko uusi simulaatio alusta?" & vbLf &
            "Nykyinen peli päättyy.",
            "Uusi simulaatio",
            MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        ' Clears the loaded-from-edit flag and the founding draft, then shows the location form
        ' before closing this one, so another form is already open when OnFormClosed runs.
        If vastaus = DialogResult.Yes Then
            PeliTallennus.LadattuMuokatusta = False
            PerustamisLuonnos.Tyhjenna()
            Dim uusiLomake As New SijaintiForm(Nothing, False)
            uusiLomake.Show()
            Me.Close()
        End If
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        ' Skips the shared close handling when the close came from Application.Exit, as with the
        ' close button. Any other close passes the form to Sovellus.
        If e.CloseReason <> CloseReason.ApplicationExitCall Then Sovellus.SuljeJosEiNakyviaLomakkeita(Me)
    End Sub
End Class
