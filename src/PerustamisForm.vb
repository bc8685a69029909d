' Runs the second setup step of the restaurant planner as a Windows Forms window. The user enters
' concept, opening hours, seats, capital, loan and monthly fixed costs, and a right-hand panel
' recomputes a 24-month cash forecast and a recommended starting cash after each change. Every
' input flows through KoostaPerustiedot into a RavintolaPerustiedot, which LaskeJaNayta passes to
' CalcEngine routines for fixed costs, a planning state, the forecast, the buffer recommendation
' and a profitability estimate. Values survive navigation through the shared PerustamisLuonnos
' draft: TallennaLuonnos writes it before leaving, and the constructor reads it back when the form
' is rebuilt. Boolean guard fields stop the ValueChanged handlers from re-running the calculation
' while the code itself is writing fields.
Option Strict On
Imports RavintolaSimulaatio.CalcEngine

Public Class PerustamisForm

    ''' <summary>
    ''' Builds all controls first, then fills them either from earlier data or from location
    ''' defaults, and only then runs a full calculation. A saved draft overrides the
    ''' aiempiPerustiedot argument, so returning from either neighbouring step shows the user's last
    ''' values.
    ''' </summary>
    Public Sub New(sijainti As SijaintiProfiili,
                   Optional aiempiPerustiedot As RavintolaPerustiedot = Nothing,
                   Optional onAiempi As Boolean = False)
        InitializeComponent()
        ' Automatic scaling is switched off so the fixed pixel coordinates used throughout
        ' AlustaKontrollit stay exactly as laid out.
        AutoScaleMode = AutoScaleMode.None
        _sijainti = sijainti

        ' Vaiheesta 3 palattaessa lomake luodaan uudelleen. Luonnokseen tallennetut
        ' perustiedot palautetaan aina, jotta vaiheessa 2 syötetyt arvot eivät katoa (D1).
        If PerustamisLuonnos.OnPerustiedot Then
            aiempiPerustiedot = PerustamisLuonnos.Perustiedot
            onAiempi = True
        End If

        _onAiempiPerustiedot = onAiempi
        ' _aiempiPerustiedot is left unset when there is nothing to restore; only
        ' PalautaAiemmatValinnat reads it, and only in that branch.
        If onAiempi Then _aiempiPerustiedot = aiempiPerustiedot

        AlustaLomake()
        AlustaKontrollit()
        _palautetaan = True  ' estä välilaskennat ja -ehdotukset palautuksen aikana
        ' Try/Finally makes sure the guard is cleared even if restoring throws; otherwise
        ' LaskeJaNayta would ignore every later field change.
        Try
            ' tallennettu vuorolista palautetaan luonnoksesta (C1)
            If PerustamisLuonnos.OnVuorolistaValinta Then
                ' The shift list is restored before the other fields. Setting chkVuorolista can
                ' fire CheckedChanged, which switches the wage fields on or off, and the guard
                ' makes its LaskeJaNayta call return at once.
                _vuorolista = PerustamisLuonnos.Vuorolista
                _vuorolistaMuokattu = PerustamisLuonnos.VuorolistaMuokattu
                chkVuorolista.Checked = PerustamisLuonnos.VuorolistaKaytossa
            End If
            If onAiempi Then
                ' SovitaUuteenSijaintiin must run after the restore, because it compares the
                ' restored rent, wage and terrace values with the previous location's defaults.
                PalautaAiemmatValinnat()
                SovitaUuteenSijaintiin()
            Else
                ' Fresh entry: rent, wages, terrace seats and concept come from the location type.
                AsetaOletusarvot()
            End If
        Finally
            _palautetaan = False
        End Try
        ' ennusteen ehdotus saa korvata palautetun omavalvonnan vain, jos luonnoksen
        ' mukaan käyttäjä ei ollut muuttanut sitä (C1)
        _omavalvontaMuokattu = onAiempi AndAlso (Not PerustamisLuonnos.OnPerustiedot OrElse PerustamisLuonnos.OmavalvontaMuokattu)
        VuorolistaTilaMuuttui() ' päivittää henkilöstökenttien tilan ja laskee vuorolistan
        LaskeJaNayta()
    End Sub

    ''' <summary>
    ''' Sets window-level properties only; the controls are created afterwards by AlustaKontrollit.
    ''' </summary>
    Private Sub AlustaLomake()
        Text = "RavintolaSimulaatio 2026 — Vaihe 2: Perustamistiedot"
        Kuvakkeet.AsetaIkoni(Me)
        Size = New Size(1020, 860)
        MinimumSize = New Size(950, 720)
        StartPosition = FormStartPosition.CenterScreen
        BackColor = Color.FromArgb(245, 245, 240)
        Font = New Font("Segoe UI", 9)

        ' Sovita näytön kokoon
        Sovellus.SovitaNaytolle(Me, True)
    End Sub

    ''' <summary>
    ''' Creates every control in code with absolute pixel positions, in three areas: inputs in a
    ''' scrolling panel on the left, the cash-buffer panel on the right and navigation at the
    ''' bottom. Most handlers are attached only after a control's default value is set, so building
    ''' the form does not reach LaskeJaNayta while controls it reads are still Nothing.
    ''' </summary>
    Private Sub AlustaKontrollit()
        ' === OTSIKKO ===
        pnlOtsikko = New Panel With {.Dock = DockStyle.Top, .Height = 70,
            .BackColor = Color.FromArgb(60, 80, 120), .Padding = New Padding(20, 0, 20, 0)}
        lblOtsikko = New Label With {.Text = "Vaihe 2 — Perustamistiedot",
            .Font = New Font("Segoe UI", 16, FontStyle.Bold),
            .ForeColor = Color.White, .AutoSize = True, .Location = New Point(20, 12)}
        lblVaiheInfo = New Label With {
            .Text = "Syötä ravintolan taloudelliset lähtötiedot. Kassapuskurilaskelma näyttää tarvittavan aloituspääoman.",
            .Font = New Font("Segoe UI", 9), .ForeColor = Color.FromArgb(180, 190, 220),
            .AutoSize = True, .Location = New Point(22, 42)}
        pnlOtsikko.Controls.AddRange({lblOtsikko, lblVaiheInfo})
        Controls.Add(pnlOtsikko)

        ' === VASEN PANEELI: PERUSTAMISTIEDOT ===
        Dim pnlTiedot As New Panel With {.Location = New Point(10, 80), .Size = New Size(580, 680),
            .AutoScroll = True}

        ' Ravintolan peruskentät
        grpRavintola = New GroupBox With {.Text = "Ravintolan perustiedot",
            .Location = New Point(10, 10), .Size = New Size(550, 130),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        ' AsetaKenttaRivi does not return the control it creates, so the TextBox is fetched back
        ' by its Name from the group's Controls collection.
        AsetaKenttaRivi(grpRavintola, "Ravintolan nimi:", 25, "txtNimi", GetType(TextBox), 0, 0, 300, 22)
        txtNimi = DirectCast(grpRavintola.Controls("txtNimi"), TextBox)
        txtNimi.Text = "Ravintolani"

        ' Konsepti
        Dim lblKonsepti As New Label With {.Text = "Konsepti:", .Location = New Point(15, 60), .AutoSize = True}
        cmbKonsepti = New ComboBox With {.Location = New Point(140, 57), .Size = New Size(200, 22),
            .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 9)}
        cmbKonsepti.Items.AddRange({"Fine dining / à la carte", "Lounasravintola",
            "Kahvila-ravintola", "Perheravintola", "Pikaruoka / take away", "Tapas / bar-konsepti"})
        ' The default index is set before the SelectedIndexChanged handler is attached, so it does
        ' not call KonseptiMuuttui; AsetaKonseptinAukiolo is called explicitly further down
        ' instead.
        cmbKonsepti.SelectedIndex = 0
        ' Aukioloaika konseptin oletukseksi (aukioloaika vaikuttaa kulurakenteeseen, v1.6)
        AddHandler cmbKonsepti.SelectedIndexChanged, AddressOf KonseptiMuuttui

        Dim lblAuki As New Label With {.Text = "Auki", .Location = New Point(348, 60), .AutoSize = True}
        ' Hours range from 3 to 20 in half-hour steps, and days from 1 to 7. AsetaKonseptinAukiolo
        ' overwrites both initial values with the concept default straight away.
        nudAukioloTunnit = New NumericUpDown With {.Location = New Point(384, 57),
            .Size = New Size(52, 22), .Minimum = 3, .Maximum = 20, .DecimalPlaces = 1,
            .Increment = 0.5D, .Value = 6, .Font = New Font("Segoe UI", 9)}
        Dim lblX As New Label With {.Text = "h ×", .Location = New Point(438, 60), .AutoSize = True}
        nudAukioloPaivat = New NumericUpDown With {.Location = New Point(468, 57),
            .Size = New Size(38, 22), .Minimum = 1, .Maximum = 7, .Value = 5, .Font = New Font("Segoe UI", 9)}
        Dim lblPv As New Label With {.Text = "pv/vk", .Location = New Point(507, 60), .AutoSize = True}
        ' Aukiolon vaikutus selitetään työkaluvihjeessä — kentän nimestä ei näe,
        ' että pidempi aukiolo nostaa salin, keittiön ja vuoropäällikön vähimmäismiehitystä (v1.14.1)
        _aukioloVihje = New ToolTip With {.AutoPopDelay = 20000, .InitialDelay = 300}
        Const AukioloVihje As String =
            "Aukioloaika: tuntia päivässä × päivää viikossa. Konsepti antaa oletuksen." & vbLf &
            "Pidempi aukiolo tuo lisää asiakkaita vain puolella teholla (hiljaiset tunnit)," & vbLf &
            "mutta salin, keittiön ja vuoropäällikön vähimmäismiehitys kasvaa koko ajalta." & vbLf &
            "Keittiön valmistelutunnit lisätään aukioloon."
        ' One ToolTip object serves all five controls of the opening-hours row, so hovering any
        ' part of the row shows the same explanation.
        For Each auki As Control In New Control() {lblAuki, nudAukioloTunnit, lblX, nudAukioloPaivat, lblPv}
            _aukioloVihje.SetToolTip(auki, AukioloVihje)
        Next
        ' The opening-hours handlers are attached only after the concept default has been written,
        ' so that default does not trigger a calculation.
        AsetaKonseptinAukiolo() ' aukiolo vastaa konseptin tyypillistä aukioloa
        AddHandler nudAukioloTunnit.ValueChanged, AddressOf KenttaMuuttui
        AddHandler nudAukioloPaivat.ValueChanged, AddressOf KenttaMuuttui

        ' Paikat
        Dim lblPaikat As New Label With {.Text = "Asiakaspaikkoja sisällä:", .Location = New Point(15, 95), .AutoSize = True}
        ' Indoor seats range from 10 to 300 and terrace seats from 0 to 200;
        ' PalautaAiemmatValinnat clamps restored values to these same limits.
        nudAsiakaspaikatSisalla = New NumericUpDown With {.Location = New Point(170, 92),
            .Size = New Size(70, 22), .Minimum = 10, .Maximum = 300, .Value = 60, .Font = New Font("Segoe UI", 9)}
        AddHandler nudAsiakaspaikatSisalla.ValueChanged, AddressOf KenttaMuuttui

        Dim lblTerassi As New Label With {.Text = "Terassipaikkoja:", .Location = New Point(260, 95), .AutoSize = True}
        nudAsiakaspaikatTerassi = New NumericUpDown With {.Location = New Point(380, 92),
            .Size = New Size(70, 22), .Minimum = 0, .Maximum = 200, .Value = 0, .Font = New Font("Segoe UI", 9)}
        AddHandler nudAsiakaspaikatTerassi.ValueChanged, AddressOf KenttaMuuttui

        grpRavintola.Controls.AddRange({lblKonsepti, cmbKonsepti, lblAuki, nudAukioloTunnit, lblX, nudAukioloPaivat, lblPv,
            lblPaikat, nudAsiakaspaikatSisalla, lblTerassi, nudAsiakaspaikatTerassi})

        ' Rahoitus
        grpRahoitus = New GroupBox With {.Text = "Pääoma ja rahoitus",
            .Location = New Point(10, 150), .Size = New Size(550, 155),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        ' The loan term runs from 12 to 240 months (default 84). The interest field is the only
        ' one with a decimal place; see LisaaNumeroKenttaDesimaalit.
        nudOmaPaaoma = LisaaNumeroKentta(grpRahoitus, "Oma pääoma (€):", 25, 0, 500000, 20000, "€")
        nudLaina = LisaaNumeroKentta(grpRahoitus, "Pankkilaina (€):", 55, 0, 500000, 50000, "€")
        nudLainaKorko = LisaaNumeroKenttaDesimaalit(grpRahoitus, "Lainan korko (% / v):", 85, 0, 15, 4.5D, "%")
        nudLainaTakaisinmaksuKk = LisaaNumeroKentta(grpRahoitus, "Takaisinmaksuaika (kk):", 115, 12, 240, 84, "kk")
        ' Automaattinen lyhennys/korko laskuri
        lblLainaKuukausiEra = New Label With {.Location = New Point(440, 118), .Size = New Size(160, 16),
            .Font = New Font("Segoe UI", 8, FontStyle.Italic), .ForeColor = Color.DimGray, .Text = "= 0 €/kk"}
        grpRahoitus.Controls.Add(lblLainaKuukausiEra)

        ' Kiinteät kulut
        grpKulut = New GroupBox With {.Text = "Kiinteät kulut kuukaudessa",
            .Location = New Point(10, 315), .Size = New Size(570, 355),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        nudVuokra = LisaaNumeroKentta(grpKulut, "Vuokra (€/kk):", 25, 0, 30000, 3000, "€")
        nudPalkat = LisaaNumeroKentta(grpKulut, "Vakituiset palkat brutto (€/kk):", 57, 0, 50000, 8000, "€")
        ' Sivukuluinfo
        Dim lblSivukulutInfo As New Label With {.Location = New Point(436, 60), .Size = New Size(130, 16),
            .Font = New Font("Segoe UI", 8, FontStyle.Italic), .ForeColor = Color.DimGray,
            .Text = "+ 34 % = " & (8000 * 1.34).ToString("N0") & " €"}
        grpKulut.Controls.Add(lblSivukulutInfo)
        ' The label is kept in a field because LaskeJaNayta must update it later; the local
        ' variable above goes out of scope.
        lblSivukuluTeksti = lblSivukulutInfo
        nudTuntityontekijat = LisaaNumeroKentta(grpKulut, "Tuntityöntekijät (€/kk):", 89, 0, 60000, 2000, "€")

        ' Henkilöstöminimin ohjearvo
        lblHenkilostoSuositus = New Label With {.Location = New Point(436, 84), .Size = New Size(130, 30),
            .Font = New Font("Segoe UI", 7.5!), .ForeColor = Color.DimGray, .Text = ""}
        grpKulut.Controls.Add(lblHenkilostoSuositus)

        ' Vuorolista kulurakenteen syöttötilana (v1.14): täyshenkilöstö roolettain,
        ' tuntityö tunteina. Kun vuorolista on käytössä, henkilöstökentät täytetään vuorolistasta.
        chkVuorolista = New CheckBox With {.Text = "Vuorolista", .Location = New Point(436, 16),
            .Size = New Size(125, 20), .Font = New Font("Segoe UI", 8.5!, FontStyle.Bold), .Checked = True}
        btnVuorolista = New Button With {.Text = "Vuorolista…", .Location = New Point(436, 36),
            .Size = New Size(110, 22), .Font = New Font("Segoe UI", 8), .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(20, 95, 110), .ForeColor = Color.White}
        Dim vuorolistaVihje As New ToolTip With {.AutoPopDelay = 15000}
        vuorolistaVihje.SetToolTip(chkVuorolista, "Vuorolista: vakituiset roolettain, lomat kalenteriin ja tuntityö tunteina." & Environment.NewLine &
            "Ilman valintaa henkilöstö syötetään euromääränä (helpompi pikatila, kuten versioissa 1.0–1.10).")
        ' A lambda is used because VuorolistaTilaMuuttui takes no sender or event-args parameters.
        AddHandler chkVuorolista.CheckedChanged, Sub() VuorolistaTilaMuuttui()
        AddHandler btnVuorolista.Click, AddressOf BtnVuorolista_Click
        grpKulut.Controls.AddRange({chkVuorolista, btnVuorolista})

        ' YEL — KOROSTETTU PANEELI
        Dim pnlYEL As New Panel With {.Location = New Point(10, 118), .Size = New Size(530, 110),
            .BackColor = Color.FromArgb(255, 248, 220), .BorderStyle = BorderStyle.FixedSingle}
        Dim lblYELOtsikko As New Label With {.Text = "Yrittäjän YEL-maksu (€/kk)  ← PAKOLLINEN lakisääteinen velvoite",
            .Location = New Point(8, 5), .AutoSize = True,
            .Font = New Font("Segoe UI", 8.5!, FontStyle.Bold), .ForeColor = Color.FromArgb(140, 80, 0)}
        ' This field takes the full monthly payment. The starter discount is applied only when
        ' KoostaPerustiedot builds the data.
        nudYEL = New NumericUpDown With {.Location = New Point(8, 25), .Size = New Size(100, 22),
            .Minimum = 0, .Maximum = 3000, .Value = 400, .Font = New Font("Segoe UI", 9),
            .BackColor = Color.FromArgb(255, 248, 220)}
        AddHandler nudYEL.ValueChanged, AddressOf KenttaMuuttui
        lblYELVaroitus = New Label With {.Location = New Point(120, 28), .Size = New Size(395, 16),
            .Font = New Font("Segoe UI", 8, FontStyle.Bold), .ForeColor = Color.FromArgb(180, 60, 0), .Text = ""}
        Dim lblYELErotin As New Label With {.Location = New Point(8, 48), .Size = New Size(510, 1),
            .BackColor = Color.FromArgb(220, 200, 150)}
        chkAloittajaYEL = New CheckBox With {
            .Text = "Olen aloittava yrittäjä (alle 48 kk yritystoimintaa) — 22 % YEL-alennus",
            .Location = New Point(8, 54), .Size = New Size(480, 18),
            .Font = New Font("Segoe UI", 8.5!, FontStyle.Bold),
            .ForeColor = Color.FromArgb(100, 60, 0), .BackColor = Color.FromArgb(255, 248, 220),
            .Checked = True}
        AddHandler chkAloittajaYEL.CheckedChanged, AddressOf KenttaMuuttui
        lblYELAlennus = New Label With {.Location = New Point(8, 76), .Size = New Size(300, 14),
            .Font = New Font("Segoe UI", 8, FontStyle.Italic), .ForeColor = Color.FromArgb(80, 120, 40),
            .Text = "Alennus voimassa ensimmäiset 48 kk — säästää ~2 112 € / vuosi"}
        lblYELLaskuri = New Label With {.Location = New Point(320, 72), .Size = New Size(205, 32),
            .Font = New Font("Segoe UI", 8, FontStyle.Bold), .ForeColor = Color.FromArgb(60, 100, 20),
            .Text = "Alennettu maksu: — €/kk" & vbLf & "Säästö 48 kk: — €", .AutoSize = False}
        pnlYEL.Controls.AddRange({lblYELOtsikko, nudYEL, lblYELVaroitus,
            lblYELErotin, chkAloittajaYEL, lblYELAlennus, lblYELLaskuri})
        grpKulut.Controls.Add(pnlYEL)

        nudEnergia = LisaaNumeroKentta(grpKulut, "Sähkö, vesi, vakuutus, kirjanpito (€/kk):", 239, 0, 10000, 1200, "€")

        ' Omavalvontasummapaneeli
        Dim pnlOmavalvonta As New Panel With {.Location = New Point(10, 270), .Size = New Size(530, 60),
            .BackColor = Color.FromArgb(230, 245, 235), .BorderStyle = BorderStyle.FixedSingle}
        Dim lblOmaO As New Label With {.Text = "Omavalvonta: hygienia, siivous, henkilöstökoulutus (€/kk)",
            .Location = New Point(8, 5), .AutoSize = True,
            .Font = New Font("Segoe UI", 8.5!, FontStyle.Bold), .ForeColor = Color.FromArgb(30, 80, 50)}
        nudOmavalvonta = New NumericUpDown With {.Location = New Point(8, 26), .Size = New Size(100, 22),
            .Minimum = 0, .Maximum = 5000, .Value = 600, .Font = New Font("Segoe UI", 9),
            .BackColor = Color.FromArgb(230, 245, 235)}
        ' Self-monitoring has its own handler instead of KenttaMuuttui, so user edits can be told
        ' apart from the forecast-based suggestions written by code.
        AddHandler nudOmavalvonta.ValueChanged, AddressOf OmavalvontaMuuttui
        lblOmavalvontaVinkki = New Label With {.Location = New Point(120, 30), .Size = New Size(400, 16),
            .Font = New Font("Segoe UI", 8, FontStyle.Italic), .ForeColor = Color.FromArgb(40, 100, 60),
            .Text = "Riittävä panostus pitää hygieniatason korkeana"}
        pnlOmavalvonta.Controls.AddRange({lblOmaO, nudOmavalvonta, lblOmavalvontaVinkki})
        grpKulut.Controls.Add(pnlOmavalvonta)

        pnlTiedot.Controls.AddRange({grpRavintola, grpRahoitus, grpKulut})
        Controls.Add(pnlTiedot)

        ' === OIKEA PANEELI: KASSAPUSKURILASKELMA ===
        pnlPuskuri = New Panel With {.Location = New Point(595, 80), .Size = New Size(405, 660),
            .BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}
        Dim pnlPuskuriOtsikko As New Panel With {.Dock = DockStyle.Top, .Height = 42,
            .BackColor = Color.FromArgb(60, 80, 120)}
        lblPuskuriOtsikko = New Label With {.Text = "Kassapuskurilaskelma — kassaennuste 24 kk",
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .ForeColor = Color.White, .AutoSize = True, .Location = New Point(12, 11)}
        pnlPuskuriOtsikko.Controls.Add(lblPuskuriOtsikko)
        pnlPuskuri.Controls.Add(pnlPuskuriOtsikko)

        Dim lblKiinteätOtsikko As New Label With {.Text = "Kiinteät kulut / kk yhteensä:",
            .Location = New Point(12, 52), .Size = New Size(250, 16),
            .Font = New Font("Segoe UI", 8), .ForeColor = Color.DimGray}
        pnlPuskuri.Controls.Add(lblKiinteätOtsikko)
        lblKiinteätYhteensa = New Label With {.Location = New Point(12, 70), .Size = New Size(370, 28),
            .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = Color.FromArgb(40, 60, 100),
            .Text = "— €"}
        pnlPuskuri.Controls.Add(lblKiinteätYhteensa)

        Dim lblErotinLine1 As New Label With {.Location = New Point(12, 104), .Size = New Size(375, 1),
            .BorderStyle = BorderStyle.FixedSingle, .BackColor = Color.LightGray}
        pnlPuskuri.Controls.Add(lblErotinLine1)

        Dim lblSuositusOtsikko As New Label With {.Text = "Suositeltava aloituskassa (kassa pysyy 24 kk minimin yläpuolella):",
            .Location = New Point(12, 112), .Size = New Size(370, 16),
            .Font = New Font("Segoe UI", 8), .ForeColor = Color.DimGray}
        pnlPuskuri.Controls.Add(lblSuositusOtsikko)
        lblPuskuriSuositus = New Label With {.Location = New Point(12, 130), .Size = New Size(375, 36),
            .Font = New Font("Segoe UI", 18, FontStyle.Bold), .ForeColor = Color.FromArgb(160, 80, 0),
            .Text = "— €"}
        pnlPuskuri.Controls.Add(lblPuskuriSuositus)

        Dim lblOmaPaaomaSuhteessa As New Label With {.Text = "Oma pääoma suhteessa suositukseen:",
            .Location = New Point(12, 174), .Size = New Size(370, 16),
            .Font = New Font("Segoe UI", 8), .ForeColor = Color.DimGray}
        pnlPuskuri.Controls.Add(lblOmaPaaomaSuhteessa)
        ' The bar runs from 0 to 100, matching the coverage percentage that LaskeJaNayta caps at
        ' 100.
        prgPuskuri = New ProgressBar With {.Location = New Point(12, 192), .Size = New Size(375, 20),
            .Minimum = 0, .Maximum = 100, .Value = 0}
        pnlPuskuri.Controls.Add(prgPuskuri)
        lblPuskuriTilanne = New Label With {.Location = New Point(12, 216), .Size = New Size(375, 20),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.FromArgb(160, 80, 0), .Text = ""}
        pnlPuskuri.Controls.Add(lblPuskuriTilanne)

        Dim lblErotinLine2 As New Label With {.Location = New Point(12, 242), .Size = New Size(375, 1),
            .BorderStyle = BorderStyle.FixedSingle, .BackColor = Color.LightGray}
        pnlPuskuri.Controls.Add(lblErotinLine2)

        Dim lblYhteenvetoOtsikko As New Label With {.Text = "Kulujen erittely:",
            .Location = New Point(12, 250), .Size = New Size(370, 16),
            .Font = New Font("Segoe UI", 8, FontStyle.Bold), .ForeColor = Color.DimGray}
        pnlPuskuri.Controls.Add(lblYhteenvetoOtsikko)
        lblYhteenvetoRivit = New Label With {.Location = New Point(12, 268), .Size = New Size(375, 162),
            .Font = New Font("Segoe UI", 8.5!), .ForeColor = Color.FromArgb(40, 40, 40), .Text = "", .AutoSize = False}
        pnlPuskuri.Controls.Add(lblYhteenvetoRivit)

        ' Kulurakennepalkki ja ennustekuvaaja (v1.13)
        kuluPalkki = New KulurakennePalkki With {.Location = New Point(12, 432), .Size = New Size(375, 44), .Etuliite = "Ennuste V1: "}
        pnlPuskuri.Controls.Add(kuluPalkki)

        kaavioEnnuste = New KassaEnnusteKaavio With {.Location = New Point(12, 480), .Size = New Size(375, 96),
            .BackColor = Color.FromArgb(250, 251, 253)}
        pnlPuskuri.Controls.Add(kaavioEnnuste)

        lblPuskuriSelite = New Label With {.Location = New Point(12, 580), .Size = New Size(375, 76),
            .Font = New Font("Segoe UI", 7.5!), .ForeColor = Color.FromArgb(80, 80, 80), .Text = "", .AutoSize = False}
        pnlPuskuri.Controls.Add(lblPuskuriSelite)
        Controls.Add(pnlPuskuri)

        ' === NAVIGOINTI ===
        Dim pnlNav As New Panel With {.Dock = DockStyle.Bottom, .Height = 55,
            .BackColor = Color.FromArgb(235, 235, 230)}
        btnEdellinen = New Button With {.Text = "← Sijaintianalyysi", .Size = New Size(140, 36),
            .Location = New Point(10, 9), .BackColor = Color.FromArgb(200, 200, 195), .FlatStyle = FlatStyle.Flat}
        AddHandler btnEdellinen.Click, AddressOf BtnEdellinen_Click
        btnSeuraava = New Button With {.Text = "Seuraava: Myyntirakenne →", .Size = New Size(230, 36),
            .Location = New Point(775, 9), .BackColor = Color.FromArgb(60, 80, 120),
            .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        AddHandler btnSeuraava.Click, AddressOf BtnSeuraava_Click

        ' Lähtöasetelman tallennus keskeneräisen istunnon palautusta varten (v1.14)
        Dim btnTallennaLahtoasa As New Button With {.Text = "💾 Tallenna lähtöasetelma…",
            .Size = New Size(220, 36), .Location = New Point(400, 9),
            .BackColor = Color.FromArgb(225, 228, 235), .FlatStyle = FlatStyle.Flat}
        ' The draft is written before Lahtoasetelma.Tallenna runs, so the shared PerustamisLuonnos
        ' already holds the current fields when this form is passed on.
        AddHandler btnTallennaLahtoasa.Click, Sub(s, e)
                                                  TallennaLuonnos()
                                                  Lahtoasetelma.Tallenna(Me)
                                              End Sub
        pnlNav.Controls.AddRange({btnEdellinen, btnTallennaLahtoasa, btnSeuraava})
        Controls.Add(pnlNav)

        ' These ValueChanged handlers are attached last, after every control exists, because
        ' LaskeJaNayta reads almost all of them.
        AddHandler nudOmaPaaoma.ValueChanged, AddressOf KenttaMuuttui
        AddHandler nudLaina.ValueChanged, AddressOf KenttaMuuttui
        AddHandler nudLainaKorko.ValueChanged, AddressOf KenttaMuuttui
        AddHandler nudLainaTakaisinmaksuKk.ValueChanged, AddressOf KenttaMuuttui
        AddHandler nudVuokra.ValueChanged, AddressOf KenttaMuuttui
        AddHandler nudPalkat.ValueChanged, AddressOf KenttaMuuttui
        AddHandler nudTuntityontekijat.ValueChanged, AddressOf KenttaMuuttui
        AddHandler nudEnergia.ValueChanged, AddressOf KenttaMuuttui
    End Sub

    ''' <summary>
    ''' Adds a caption, a NumericUpDown and a unit label on row y at x positions 15, 300 and 418.
    ''' The labels are moved 3 px down to line up with the spin box text. The initializer sets
    ''' Minimum and Maximum before Value, so a default such as 20 000 is checked against the new
    ''' range rather than the control's initial 0–100 range. Only the spin box is returned.
    ''' </summary>
    Private Function LisaaNumeroKentta(parent As GroupBox, otsikko As String, y As Integer,
                                       min As Decimal, max As Decimal, oletus As Decimal,
                                       yksikko As String) As NumericUpDown
        Dim lbl As New Label With {.Text = otsikko, .Location = New Point(15, y + 3), .AutoSize = True,
            .Font = New Font("Segoe UI", 8.5!)}
        Dim nud As New NumericUpDown With {.Location = New Point(300, y), .Size = New Size(110, 22),
            .Minimum = min, .Maximum = max, .Value = oletus, .ThousandsSeparator = True,
            .Font = New Font("Segoe UI", 9)}
        Dim lblYksikko As New Label With {.Text = yksikko, .Location = New Point(418, y + 3),
            .AutoSize = True, .Font = New Font("Segoe UI", 8.5!), .ForeColor = Color.DimGray}
        parent.Controls.AddRange({lbl, nud, lblYksikko})
        Return nud
    End Function

    ''' <summary>
    ''' Reuses LisaaNumeroKentta with a whole-number default, then switches to one decimal place
    ''' with a 0.1 step and writes the exact default. Example for 4.5: CInt rounds half to even, so
    ''' the field briefly holds 4 and is then set to 4.5.
    ''' </summary>
    Private Function LisaaNumeroKenttaDesimaalit(parent As GroupBox, otsikko As String, y As Integer,
                                                  min As Decimal, max As Decimal, oletus As Decimal,
                                                  yksikko As String) As NumericUpDown
        Dim nud = LisaaNumeroKentta(parent, otsikko, y, min, max, CInt(oletus), yksikko)
        nud.DecimalPlaces = 1 : nud.Increment = 0.1D : nud.Value = oletus
        Return nud
    End Function

    ''' <summary>
    ''' Adds a caption and either a TextBox or a NumericUpDown with the given Name at x 140. The
    ''' control is not returned, so callers look it up by Name in the parent's Controls.
    ''' </summary>
    Private Sub AsetaKenttaRivi(parent As GroupBox, otsikko As String, y As Integer,
                                nimi As String, tyyppi As Type, min As Integer, max As Integer,
                                leveys As Integer, korkeus As Integer)
        Dim lbl As New Label With {.Text = otsikko, .Location = New Point(15, y + 3), .AutoSize = True}
        Dim ctrl As Control
        If tyyppi Is GetType(TextBox) Then
            ctrl = New TextBox With {.Name = nimi, .Location = New Point(140, y),
                .Size = New Size(leveys, korkeus), .Font = New Font("Segoe UI", 9)}
        Else
            ctrl = New NumericUpDown With {.Name = nimi, .Location = New Point(140, y),
                .Size = New Size(leveys, korkeus)}
        End If
        parent.Controls.AddRange({lbl, ctrl})
    End Sub

    ''' <summary>Täyttää kentät aiemmilla arvoilla paluun yhteydessä (v1.16.3).</summary>
    Private Sub PalautaAiemmatValinnat()
        Dim pt = _aiempiPerustiedot
        If txtNimi IsNot Nothing Then txtNimi.Text = If(String.IsNullOrWhiteSpace(pt.Nimi), "Ravintolani", pt.Nimi)
        If cmbKonsepti IsNot Nothing Then
            Dim kons = pt.Konsepti
            For i = 0 To cmbKonsepti.Items.Count - 1
                ' Matches the stored concept by the text before its first slash, and the first
                ' item that contains it wins. Example: "Pikaruoka / take away" becomes
                ' "Pikaruoka", which selects index 4. An empty concept matches index 0, because
                ' every string contains the empty string.
                If cmbKonsepti.Items(i).ToString().Contains(kons.Split("/"c)(0).Trim()) Then
                    cmbKonsepti.SelectedIndex = i : Exit For
                End If
            Next
        End If
        ' Clamping example: 350 stored indoor seats become 300, the field maximum.
        nudAsiakaspaikatSisalla.Value = Math.Max(nudAsiakaspaikatSisalla.Minimum, Math.Min(nudAsiakaspaikatSisalla.Maximum, CInt(pt.AsiakaspaikatSisalla)))
        nudAsiakaspaikatTerassi.Value = Math.Max(nudAsiakaspaikatTerassi.Minimum, Math.Min(nudAsiakaspaikatTerassi.Maximum, CInt(pt.AsiakaspaikatTerassi)))
        nudOmaPaaoma.Value = Math.Max(nudOmaPaaoma.Minimum, Math.Min(nudOmaPaaoma.Maximum, CDec(pt.AlkupaaomaMaara)))
        nudLaina.Value = Math.Max(nudLaina.Minimum, Math.Min(nudLaina.Maximum, CDec(pt.LainanMaara)))
        nudLainaKorko.Value = Math.Max(nudLainaKorko.Minimum, Math.Min(nudLainaKorko.Maximum, CDec(pt.LainanKorko)))
        nudLainaTakaisinmaksuKk.Value = Math.Max(nudLainaTakaisinmaksuKk.Minimum, Math.Min(nudLainaTakaisinmaksuKk.Maximum, CDec(pt.LainanTakaisinmaksuKk)))
        nudVuokra.Value = Math.Max(nudVuokra.Minimum, Math.Min(nudVuokra.Maximum, CDec(pt.Vuokra)))
        nudPalkat.Value = Math.Max(nudPalkat.Minimum, Math.Min(nudPalkat.Maximum, CDec(pt.PalkkaYhteensa)))
        nudTuntityontekijat.Value = Math.Max(nudTuntityontekijat.Minimum, Math.Min(nudTuntityontekijat.Maximum, CDec(pt.TuntityontekijatKk)))
        nudYEL.Value = Math.Max(nudYEL.Minimum, Math.Min(nudYEL.Maximum, CDec(pt.YEL)))
        nudEnergia.Value = Math.Max(nudEnergia.Minimum, Math.Min(nudEnergia.Maximum, CDec(pt.EnergiaJaMuut)))
        nudOmavalvonta.Value = Math.Max(nudOmavalvonta.Minimum, Math.Min(nudOmavalvonta.Maximum, CDec(pt.OmavalvontaBudjetti)))
        ' luonnoksen omat arvot pidetään, jos luonnos on tallennettu
        If PerustamisLuonnos.OnPerustiedot Then
            ' pt.YEL holds the already discounted amount (an entry of 400 is stored as 312).
            ' Restoring that value and discounting it again would give 243.36, so the raw entry
            ' from the draft replaces it.
            nudYEL.Value = Math.Max(nudYEL.Minimum, Math.Min(nudYEL.Maximum, CDec(PerustamisLuonnos.YELSyotetty)))
            chkAloittajaYEL.Checked = PerustamisLuonnos.YELAloittaja
            If PerustamisLuonnos.KonseptiIndeksi >= 0 AndAlso PerustamisLuonnos.KonseptiIndeksi < cmbKonsepti.Items.Count Then
                cmbKonsepti.SelectedIndex = PerustamisLuonnos.KonseptiIndeksi
            End If
            ' With a draft, the name is restored exactly as stored, without the default-name
            ' fallback used above.
            txtNimi.Text = pt.Nimi
        End If
        ' A value of zero means no hours were stored, so the concept default set by the index
        ' change above stays in place.
        If pt.AukioloTunnitPv > 0 Then nudAukioloTunnit.Value = Math.Max(nudAukioloTunnit.Minimum, Math.Min(nudAukioloTunnit.Maximum, CDec(pt.AukioloTunnitPv)))
        If pt.AukioloPaivatVk > 0 Then nudAukioloPaivat.Value = Math.Max(nudAukioloPaivat.Minimum, Math.Min(nudAukioloPaivat.Maximum, CDec(pt.AukioloPaivatVk)))
    End Sub

    ''' <summary>Tallentaa perustiedot ja vuorolistan luonnokseen (v1.15.2).</summary>
    Private Sub TallennaLuonnos()
        PerustamisLuonnos.Perustiedot = KoostaPerustiedot()
        PerustamisLuonnos.YELSyotetty = CDbl(nudYEL.Value)
        PerustamisLuonnos.YELAloittaja = chkAloittajaYEL.Checked
        PerustamisLuonnos.KonseptiIndeksi = cmbKonsepti.SelectedIndex
        PerustamisLuonnos.OnPerustiedot = True
        ' Sijainti tallennetaan, jotta paluussa tunnistetaan sijainnin vaihtuminen.
        PerustamisLuonnos.PerustiedotSijaintiTyyppi = _sijainti.Tyyppi
        PerustamisLuonnos.PerustiedotTerassiAnkkuri = _sijainti.AnkkuriTerassi
        PerustamisLuonnos.OnVuorolistaValinta = True
        PerustamisLuonnos.VuorolistaKaytossa = chkVuorolista.Checked
        PerustamisLuonnos.Vuorolista = _vuorolista
        PerustamisLuonnos.VuorolistaMuokattu = _vuorolistaMuokattu
        PerustamisLuonnos.OmavalvontaMuokattu = _omavalvontaMuokattu
    End Sub

    ''' <summary>
    ''' Switches between the two staff-cost modes. With the shift list on, the wage fields become
    ''' outputs filled by PaivitaVuorolistaKentat and the editor button is enabled. With it off, the
    ''' user types the wages. The early return guards against a call before AlustaKontrollit has
    ''' created the checkbox.
    ''' </summary>
    Private Sub VuorolistaTilaMuuttui()
        If chkVuorolista Is Nothing Then Return
        Dim py = chkVuorolista.Checked
        nudPalkat.Enabled = Not py
        nudTuntityontekijat.Enabled = Not py
        btnVuorolista.Enabled = py
        LaskeJaNayta()
    End Sub

    ''' <summary>Rakentaa vuorolistan laskentaa varten alustavan suunnitelmatilan.
    ''' Se ei ole peli, eikä sitä käytetä missään muussa kuin vuorolistan laskennassa.</summary>
    Private Function SuunnittelupeliKuinEnnuste(pt As RavintolaPerustiedot) As PeliTila
        Return LuoSuunnittelupeli(pt, _sijainti, If(PerustamisLuonnos.OnMyyntirakenne, CType(PerustamisLuonnos.Myyntirakenne, MyyntiRakenne?), Nothing),
                                  If(PerustamisLuonnos.OnMyyntirakenne, PerustamisLuonnos.Keskiostos, 0),
                                  If(PerustamisLuonnos.OnKuljetus, CType(PerustamisLuonnos.Kuljetus, KuljetusSopimus?), Nothing),
                                  _vuorolista, True)
    End Function

    ''' <summary>Näyttää omavalvontabudjetin riittävyyden suhteessa ennusteen
    ''' kuukausiliikevaihtoon (v1.14.1).</summary>
    Private Sub PaivitaOmavalvontaVinkki(lvKk As Double)
        If lblOmavalvontaVinkki Is Nothing Then Return
        Dim o = CDbl(nudOmavalvonta.Value)
        Dim osuus As String = If(lvKk > 0, " (" & (o / lvKk * 100).ToString("0.0") & " % liikevaihdosta)", "")
        Select Case OmavalvontaTaso(o, lvKk)
            Case 1
                ' Level 1 shows 3 % of revenue rounded up to the next hundred. Example: 41 234 €
                ' gives 1 237.02, which is shown as 1 300 €.
                lblOmavalvontaVinkki.Text = "~ Kohtalainen" & osuus &
                    " — riittävä ≥ " & (Math.Ceiling(lvKk * 0.03 / 100) * 100).ToString("N0") & " €"
                lblOmavalvontaVinkki.ForeColor = Color.FromArgb(140, 100, 0)
            Case 2
                ' The level-2 text depends on whether the user has edited the budget or it still
                ' holds the forecast suggestion.
                lblOmavalvontaVinkki.Text = "✓ Riittävä" & osuus &
                    If(_omavalvontaMuokattu, " — pitää hygienian, kierros nostaa",
                       " — ehdotus ennusteen mukaan")
                lblOmavalvontaVinkki.ForeColor = Color.FromArgb(40, 100, 60)
            Case Else
                ' Any other level shows OmavalvontaEhdotus for the same revenue as the target.
                lblOmavalvontaVinkki.Text = "⚠ Liian vähän" & osuus &
                    " — riittävä ≥ " & OmavalvontaEhdotus(lvKk).ToString("N0") & " €"
                lblOmavalvontaVinkki.ForeColor = Color.FromArgb(160, 60, 0)
        End Select
    End Sub

    ' Vuorolistatilassa henkilöstökentät täytetään vuorolistasta lasketuilla
    ' bruttopalkoilla (syyskuun vuorot).
    Private Sub PaivitaVuorolistaKentat()
        Dim pt = KoostaPerustiedot()
        ' Until the user accepts a list in the editor, the default list is rebuilt from the
        ' current fields on every pass, so changes to seats or opening hours carry through. An
        ' edited list is kept, unless it has no full-time staff array yet.
        If Not _vuorolistaMuokattu OrElse _vuorolista.Kokoaikaiset Is Nothing Then _vuorolista = LuoOletusVuorolista(pt, _sijainti)
        Dim peli = SuunnittelupeliKuinEnnuste(pt)
        ' Month 9 is used at both ends of the range, matching the September label below and the
        ' month passed to LaskeHenkilostoMinimiBrutto in LaskeJaNayta.
        Dim laskelma = LaskeVuorot(peli, 9, 9, ArvioiVuoroAsiakkaat(peli, 1, 9), -1.0)
        ' This method runs inside LaskeJaNayta, so writing the wage fields would re-enter it
        ' through ValueChanged and KenttaMuuttui; the flag makes that inner call return at once.
        _paivitetaanVuoro = True
        Try
            ' The value is rounded to the nearest 10 € and clamped. Example: 8 234.60 becomes 8
            ' 230; a total above 50 000 stops at the field maximum.
            nudPalkat.Value = Math.Max(nudPalkat.Minimum, Math.Min(nudPalkat.Maximum, CDec(Math.Round(laskelma.KokoaikaisetBrutto / 10) * 10)))
            nudTuntityontekijat.Value = Math.Max(nudTuntityontekijat.Minimum, Math.Min(nudTuntityontekijat.Maximum, CDec(Math.Round(laskelma.TuntityoBrutto / 10) * 10)))
        Finally
            _paivitetaanVuoro = False
        End Try
        If lblHenkilostoSuositus IsNot Nothing Then
            lblHenkilostoSuositus.ForeColor = Color.FromArgb(20, 95, 110)
            lblHenkilostoSuositus.Text = "Tuntityö syyskuussa" & vbLf &
                "n. " & laskelma.TuntityoTunnit.ToString("N0") & " h (arvio)"
        End If
    End Sub

    ''' <summary>
    ''' Opens the shift editor modally on a planning state built from the current fields. Only an OK
    ''' result replaces _vuorolista and marks it as edited, which stops PaivitaVuorolistaKentat from
    ''' regenerating it. Cancel keeps the previous list and skips the recalculation.
    ''' </summary>
    Private Sub BtnVuorolista_Click(sender As Object, e As EventArgs)
        Dim pt = KoostaPerustiedot()
        If _vuorolista.Kokoaikaiset Is Nothing Then _vuorolista = LuoOletusVuorolista(pt, _sijainti)
        Dim peli = SuunnittelupeliKuinEnnuste(pt)
        Using frm As New VuorolistaForm(peli, 1, Nothing)
            If frm.ShowDialog(Me) = DialogResult.OK Then
                _vuorolista = frm.Vuorolista
                _vuorolistaMuokattu = True
                LaskeJaNayta()
            End If
        End Using
    End Sub

    ''' <summary>Sijaintityypin mukainen vuokra- ja palkkaoletus (v1.13.1).</summary>
    Private Shared Function SijainninEhdotus(tyyppi As String) As (vuokra As Decimal, palkka As Decimal)
        Select Case tyyppi
            Case "kantakaupunki" : Return (5000D, 10000D)
            Case "kauppakeskus_iso" : Return (6000D, 10000D)
            Case "kauppakeskus_lahio" : Return (3500D, 8000D)
            Case "toimisto" : Return (3000D, 8000D)
            Case "lahio" : Return (2000D, 6000D)
        End Select
        Return (3000D, 8000D)
    End Function

    ''' <summary>Vaiheesta 1 palattaessa vaihtaa vuokran uuden sijainnin ehdotukseen; palkan ja
    ''' terassipaikat vain, jos ne olivat edellisen sijainnin oletuksessa (v1.13.1).</summary>
    Private Sub SovitaUuteenSijaintiin()
        Dim tt = PerustamisLuonnos.PerustiedotSijaintiTyyppi
        If tt IsNot Nothing Then
            If tt <> _sijainti.Tyyppi Then
                Dim vanha = SijainninEhdotus(tt)
                Dim uusi = SijainninEhdotus(_sijainti.Tyyppi)
                ' vuokra: uuden sijainnin ehdotus
                nudVuokra.Value = Math.Max(nudVuokra.Minimum, Math.Min(nudVuokra.Maximum, uusi.vuokra))
                ' palkka: muutos vain jos edellisen ehdotuksen kohdalla oltiin
                If nudPalkat.Enabled AndAlso nudPalkat.Value = vanha.palkka Then
                    nudPalkat.Value = Math.Max(nudPalkat.Minimum, Math.Min(nudPalkat.Maximum, uusi.palkka))
                End If
            End If
            ' Terrace seats follow the same rule. The old default is 30 with a terrace anchor and
            ' 0 without, and the field changes to the new location's default only while it still
            ' holds the old default.
            If PerustamisLuonnos.PerustiedotTerassiAnkkuri <> _sijainti.AnkkuriTerassi Then
                Dim vanhaTer As Decimal = If(PerustamisLuonnos.PerustiedotTerassiAnkkuri, 30&, 0&)
                If nudAsiakaspaikatTerassi.Value = vanhaTer Then nudAsiakaspaikatTerassi.Value = If(_sijainti.AnkkuriTerassi, 30&, 0&)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Setting SelectedIndex here fires KonseptiMuuttui, which also resets opening hours to the
    ''' chosen concept. Its LaskeJaNayta call returns early because the constructor's guard is on.
    ''' </summary>
    Private Sub AsetaOletusarvot()
        ' Sijaintikohtainen oletus vuokralle, palkalle ja asiakaspaikoille (v1.13.1)
        Dim eh = SijainninEhdotus(_sijainti.Tyyppi)
        nudVuokra.Value = eh.vuokra
        nudPalkat.Value = eh.palkka
        If _sijainti.AnkkuriTerassi Then nudAsiakaspaikatTerassi.Value = 30&
        Select Case _sijainti.Tyyppi
            Case "kantakaupunki" : cmbKonsepti.SelectedIndex = 0
            Case "toimisto" : cmbKonsepti.SelectedIndex = 1
            Case "lahio" : cmbKonsepti.SelectedIndex = 3
            Case Else : cmbKonsepti.SelectedIndex = 3
        End Select
    End Sub

    ''' <summary>
    ''' Value-type shift list. Kokoaikaiset being Nothing marks it as not yet built, and several
    ''' methods check this before using it.
    ''' </summary>
    Private _vuorolista As VuorolistaTiedot
    ''' <summary>
    ''' Becomes True once the user accepts the editor dialog; while it is True,
    ''' PaivitaVuorolistaKentat keeps the list instead of rebuilding it.
    ''' </summary>
    Private _vuorolistaMuokattu As Boolean
    ''' <summary>
    ''' Set while PaivitaVuorolistaKentat writes the wage fields, so LaskeJaNayta does not re-enter.
    ''' </summary>
    Private _paivitetaanVuoro As Boolean
    ''' <summary>
    ''' True when the budget belongs to the user; while it is True, AsetaOmavalvontaEhdotus never
    ''' overwrites it.
    ''' </summary>
    Private _omavalvontaMuokattu As Boolean
    ''' <summary>
    ''' Set while code writes a suggestion, so OmavalvontaMuuttui ignores that change.
    ''' </summary>
    Private _asetetaanOmavalvonta As Boolean
    ''' <summary>
    ''' Set during the single re-run of LaskeJaNayta that follows a changed suggestion, so that run
    ''' cannot make another suggestion.
    ''' </summary>
    Private _omavalvontaUudelleen As Boolean

    ''' <summary>
    ''' Ignores changes written by code entirely, because LaskeJaNayta re-runs itself after a
    ''' suggestion. Changes made during restore still pass through, but they do not mark the budget
    ''' as user-edited.
    ''' </summary>
    Private Sub OmavalvontaMuuttui(sender As Object, e As EventArgs)
        If Not _asetetaanOmavalvonta Then
            If Not _palautetaan Then _omavalvontaMuokattu = True
            KenttaMuuttui(sender, e)
        End If
    End Sub

    ''' <summary>Asettaa omavalvonnan ennusteen liikevaihdon mukaiseen ehdotukseen, ellei käyttäjä
    ''' ole muuttanut sitä (v1.14.2). Palauttaa True, kun arvo muuttui ja laskenta on ajettava uudelleen.</summary>
    Private Function AsetaOmavalvontaEhdotus(lvKk As Double) As Boolean
        If _omavalvontaMuokattu OrElse lvKk <= 0 Then Return False
        Dim ehdotus As Decimal = Math.Max(nudOmavalvonta.Minimum, Math.Min(nudOmavalvonta.Maximum, CDec(OmavalvontaEhdotus(lvKk))))
        If ehdotus = nudOmavalvonta.Value Then Return False
        _asetetaanOmavalvonta = True
        Try : nudOmavalvonta.Value = ehdotus : Finally : _asetetaanOmavalvonta = False : End Try
        Return True
    End Function

    ''' <summary>
    ''' Skipped while AsetaKonseptinAukiolo writes both opening-hour fields, so a concept change
    ''' recalculates once through KonseptiMuuttui instead of three times.
    ''' </summary>
    Private Sub KenttaMuuttui(sender As Object, e As EventArgs)
        If Not _asetetaanAukiolo Then LaskeJaNayta()
    End Sub

    Private _asetetaanAukiolo As Boolean

    Private Sub KonseptiMuuttui(sender As Object, e As EventArgs)
        AsetaKonseptinAukiolo() : LaskeJaNayta()
    End Sub

    ''' <summary>
    ''' Looks up the concept by the combo text through CalcEngine.KonseptiIndeksi and copies its
    ''' typical hours and days. The early return guards against a call before the spin boxes exist.
    ''' </summary>
    Private Sub AsetaKonseptinAukiolo()
        If nudAukioloTunnit Is Nothing OrElse nudAukioloPaivat Is Nothing Then Return
        Dim k = CalcEngine.Konseptit()(CalcEngine.KonseptiIndeksi(cmbKonsepti.Text))
        _asetetaanAukiolo = True
        Try
            nudAukioloTunnit.Value = CDec(k.AukioloTunnit)
            nudAukioloPaivat.Value = CDec(k.AukioloPaivatVk)
        Finally : _asetetaanAukiolo = False : End Try
    End Sub

    ''' <summary>
    ''' Saves the draft, then shows step 1 before closing this form, so a visible form already
    ''' exists when OnFormClosed runs.
    ''' </summary>
    Private Sub BtnEdellinen_Click(sender As Object, e As EventArgs)
        TallennaLuonnos() : Call New SijaintiForm(_sijainti, True).Show() : Close()
    End Sub

    Private Sub BtnSeuraava_Click(sender As Object, e As EventArgs)
        ' The draft is saved before validation, so entries are kept even when validation fails or
        ' the user answers No to the warning.
        TallennaLuonnos()
        If Not ValidoiKentat() Then Return

        _perustiedot = KoostaPerustiedot()

        ' Kassapuskurivaroitus jos alle 70% suosituksesta
        Dim aloitusPaaoma = CDbl(nudOmaPaaoma.Value) + CDbl(nudLaina.Value)
        ' Example: with a 100 000 € recommendation the threshold is 70 000. Own capital of 20 000
        ' plus a loan of 45 000 (65 000) asks for confirmation, and No keeps the user on this
        ' step.
        If aloitusPaaoma < _kassaPuskuriSuositus * 0.7 Then
            Dim varoitus = "Aloituspääomasi (" & aloitusPaaoma.ToString("N0") & " €) on alle 70 % suositellusta kassapuskurista (" & _kassaPuskuriSuositus.ToString("N0") & " €)." & vbLf & vbLf &
                    "Tämä tarkoittaa suurta riskiä selviytyä hiljaisista kuukausista." & vbLf & vbLf &
                    "Haluatko jatkaa silti?"
            If MessageBox.Show(varoitus, "Kassapuskurivaroitus", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.No Then Return
        End If

        ' Siirrytään vaiheeseen 3 (v1.13)
        Dim vaihe3 = New MyyntiRakenneForm(_sijainti, _perustiedot)
        vaihe3.Show() : Close()
    End Sub

    ''' <summary>
    ''' Central recalculation, run after every input change. It refreshes the shift-list wages when
    ''' that mode is on, then the YEL, wage and loan helper labels, then fixed costs, a 24-month
    ''' planning forecast, the buffer recommendation, the profitability bar and the text summary. It
    ''' returns early during restore or while wage fields are being written, and may call itself
    ''' once when the self-monitoring suggestion changes.
    ''' </summary>
    Private Sub LaskeJaNayta()
        If _paivitetaanVuoro OrElse _palautetaan Then Return ' ohitetaan välilaskennat
        ' This runs first so the wage fields already hold shift-list values when KoostaPerustiedot
        ' reads them further down.
        If chkVuorolista IsNot Nothing AndAlso chkVuorolista.Checked Then PaivitaVuorolistaKentat()
        ' YEL varoitukset
        Dim yelKk = CDbl(nudYEL.Value)
        Dim onAloittaja = chkAloittajaYEL IsNot Nothing AndAlso chkAloittajaYEL.Checked
        ' The three warning levels are zero, under 200 €, and 200 € or more. They test the full
        ' entered amount, before any starter discount.
        If yelKk = 0 Then
            lblYELVaroitus.Text = "⚠ YEL ei voi olla nolla! Lakisääteinen velvoite."
            lblYELVaroitus.ForeColor = Color.FromArgb(180, 60, 0)
        ElseIf yelKk < 200 Then
            lblYELVaroitus.Text = "⚠ Matala YEL — tarkista onko riittävä"
            lblYELVaroitus.ForeColor = Color.FromArgb(160, 100, 0)
        Else
            lblYELVaroitus.Text = "✓ Hyvä" : lblYELVaroitus.ForeColor = Color.FromArgb(40, 120, 60)
        End If

        ' YEL alennus laskuri
        If lblYELLaskuri IsNot Nothing Then
            If onAloittaja AndAlso yelKk > 0 Then
                ' Example for 400 €: the discounted payment is 312 €/kk, a saving of 88 €/kk and 4
                ' 224 € over 48 months.
                Dim alennusProsentti = 0.22
                Dim alennettuKk = yelKk * (1 - alennusProsentti)
                Dim saasto48kk = (yelKk - alennettuKk) * 48
                lblYELLaskuri.Text = "Alennettu maksu: " & alennettuKk.ToString("N0") & " €/kk" & vbLf &
                                   "Säästö 48 kk: " & saasto48kk.ToString("N0") & " €"
                lblYELLaskuri.ForeColor = Color.FromArgb(40, 100, 20)
                If lblYELAlennus IsNot Nothing Then
                    lblYELAlennus.Text = "22 % alennus voimassa 48 kk — säästät " & (yelKk - alennettuKk).ToString("N0") & " €/kk normaaliin verrattuna"
                    lblYELAlennus.ForeColor = Color.FromArgb(40, 100, 20)
                End If
            Else
                lblYELLaskuri.Text = "Täysi maksu: " & yelKk.ToString("N0") & " €/kk" & vbLf & "(ei aloittajan alennusta)"
                lblYELLaskuri.ForeColor = Color.FromArgb(120, 80, 0)
                If lblYELAlennus IsNot Nothing Then
                    lblYELAlennus.Text = "Alennus myönnetään jos yrittäjänä alle 48 kk yhteensä"
                    lblYELAlennus.ForeColor = Color.DimGray
                End If
            End If
        End If

        ' Sivukuluinfo
        Dim sivukuluLabel = lblSivukuluTeksti
        If sivukuluLabel IsNot Nothing Then
            ' The 34 % on-cost is applied to whatever the wage field holds, including values
            ' filled from the shift list.
            sivukuluLabel.Text = "+ 34 % = " & (CDbl(nudPalkat.Value) * 1.34).ToString("N0") & " €"
        End If

        ' Henkilöstöminimin ohjearvo palkkojen syöttötietoihin (N4)
        If lblHenkilostoSuositus IsNot Nothing Then
            If chkVuorolista Is Nothing OrElse Not chkVuorolista.Checked Then ' vuorolistatilassa kenttä näyttää vuorolistan laskeman arvon
                Dim arvio = LaskeHenkilostoMinimiBrutto(KoostaPerustiedot, 9) ' sama kuukausi kuin vuorolistan laskennassa
                Dim palkatYht = CDbl(nudPalkat.Value) + CDbl(nudTuntityontekijat.Value)
                lblHenkilostoSuositus.Text = "Palkat + tuntityö yht." & vbLf & "suositus ≥ " & arvio.ToString("N0") & " €"
                ' Example, with a recommendation of 12 000 €: a total under 9 600 € gives the red
                ' warning, 9 600–11 999 € amber, and 12 000 € or more green.
                If palkatYht < arvio * 0.8 Then
                    lblHenkilostoSuositus.ForeColor = Color.FromArgb(170, 50, 30)
                    lblHenkilostoSuositus.Text = "⚠ Alimitoitettu: suositus" & vbLf & "≥ " & arvio.ToString("N0") & " € (paikat)"
                ElseIf palkatYht < arvio Then
                    lblHenkilostoSuositus.ForeColor = Color.FromArgb(150, 100, 0)
                Else
                    lblHenkilostoSuositus.ForeColor = Color.FromArgb(40, 110, 60)
                End If
            End If
        End If

        ' Lainan kuukausilyhennys laskuri
        If nudLaina.Value > 0 AndAlso nudLainaTakaisinmaksuKk.Value > 0 Then
            ' This is a flat estimate, not an annuity: an even principal share plus one month's
            ' interest on the full loan. With the defaults of 50 000 €, 84 months and 4.5 %:
            ' 595.24 + 187.50, shown as 783 €/kk.
            Dim lyhennysKk = CDbl(nudLaina.Value) / CDbl(nudLainaTakaisinmaksuKk.Value)
            Dim korkoKk = CDbl(nudLaina.Value) * (CDbl(nudLainaKorko.Value) / 100) / 12
            lblLainaKuukausiEra.Text = "= " & (lyhennysKk + korkoKk).ToString("N0") & " €/kk"
        Else
            lblLainaKuukausiEra.Text = "= 0 €/kk"
        End If

        ' Kiinteät kulut ja puskurilaskenta
        Dim pt = KoostaPerustiedot()
        ' The returned table is read by key here and in the breakdown below, so those keys must
        ' match the ones LaskeKiinteätKulut fills.
        Dim kiinteätKulut = LaskeKiinteätKulut(pt, -1)
        lblKiinteätYhteensa.Text = kiinteätKulut("Yhteensa").ToString("N0") & " €/kk"

        ' Simuloi kassaennuste 24 kk ja laske puskurisuositus.
        Dim peli = LuoSuunnittelupeli(pt, _sijainti,
            If(PerustamisLuonnos.OnMyyntirakenne, CType(PerustamisLuonnos.Myyntirakenne, MyyntiRakenne?), Nothing),
            If(PerustamisLuonnos.OnMyyntirakenne, PerustamisLuonnos.Keskiostos, 0),
            If(PerustamisLuonnos.OnKuljetus, CType(PerustamisLuonnos.Kuljetus, KuljetusSopimus?), Nothing),
            If(chkVuorolista IsNot Nothing AndAlso chkVuorolista.Checked AndAlso _vuorolista.Kokoaikaiset IsNot Nothing, _vuorolista, CType(Nothing, VuorolistaTiedot?)),
            True)
        ' The 250 here is the same figure the explanation text below shows as monthly marketing.
        _kassaPuskuriSuositus = LaskeEnnustePuskuriSuositus(peli, 1, 250)

        Dim ennuste = LaskeKassaEnnuste(peli, 1, 1, 24, 1, 250, Nothing)
        ' The chart gets all 24 months, while the profitability bar is built from the first 12
        ' through KulurakenneEnnusteesta.
        kaavioEnnuste.Ennuste = ennuste
        Dim kannattavuus = ArvioiKannattavuus(KulurakenneEnnusteesta(ennuste, 12))
        kuluPalkki.Arvio = kannattavuus

        ' Omavalvontaehdotus ja -vinkki perustuvat ennusteen ensimmäisen 12 kk:n
        ' keskimääräiseen kuukausiliikevaihtoon (v1.14)
        Dim lvKk As Double = If(ennuste IsNot Nothing AndAlso ennuste.Count > 0, ennuste.Take(12).Average(Function(k) k.RevenueEur), 0)
        ' jos ehdotus muutti omavalvontaa, lasketaan kerran uudelleen; lippu estää ketjuuntumisen
        If Not _omavalvontaUudelleen AndAlso AsetaOmavalvontaEhdotus(lvKk) Then
            _omavalvontaUudelleen = True : Try : LaskeJaNayta() : Finally : _omavalvontaUudelleen = False : End Try
            Return
        End If
        PaivitaOmavalvontaVinkki(lvKk)

        lblPuskuriSuositus.Text = _kassaPuskuriSuositus.ToString("N0") & " €"

        ' Puskurin kattavuus
        Dim omaPlusLaina = CDbl(nudOmaPaaoma.Value) + CDbl(nudLaina.Value)
        ' Coverage is a percentage capped at 100; Math.Max(1, …) avoids dividing by zero when the
        ' recommendation is 0. Example: 70 000 / 100 000 gives 70, which shows the middle level.
        Dim prosentti = CInt(Math.Min(100, omaPlusLaina / Math.Max(1, _kassaPuskuriSuositus) * 100))
        prgPuskuri.Value = prosentti
        If prosentti >= 100 Then
            lblPuskuriTilanne.Text = "✓ Aloituspääoma riittää — hyvä lähtökohta" : lblPuskuriTilanne.ForeColor = Color.FromArgb(40, 120, 60)
        ElseIf prosentti >= 70 Then
            lblPuskuriTilanne.Text = "~ " & prosentti & " % suosituksesta — kohtuullinen" : lblPuskuriTilanne.ForeColor = Color.FromArgb(160, 100, 0)
        Else
            lblPuskuriTilanne.Text = "⚠ Vain " & prosentti & " % suosituksesta — korkea riski" : lblPuskuriTilanne.ForeColor = Color.FromArgb(160, 40, 40)
        End If

        ' Kulujen erittely kiinteiden kulujen taulukosta
        Dim rivit = PadRivi("Vuokra:", kiinteätKulut("Vuokra").ToString("N0") & " €") &
                    PadRivi("Palkat + sivukulut:", kiinteätKulut("PalkatYhteensa").ToString("N0") & " €") &
                    PadRivi("Tuntityö + sivukulut:", kiinteätKulut("Tuntityontekijat").ToString("N0") & " €") &
                    PadRivi("YEL:", kiinteätKulut("YEL").ToString("N0") & " €") &
                    PadRivi("Lainan lyhennys + korko:", kiinteätKulut("LainaYhteensa").ToString("N0") & " €") &
                    PadRivi("Energia ja muut:", kiinteätKulut("EnergiaMuut").ToString("N0") & " €") &
                    PadRivi("Omavalvonta:", kiinteätKulut("Omavalvonta").ToString("N0") & " €") &
                    "──────────────────────────" & vbLf &
                    PadRivi("YHTEENSÄ:", kiinteätKulut("Yhteensa").ToString("N0") & " €") &
                    "+ muuttuvat kulut " & (8.0).ToString("N0") & " % liikevaihdosta (maksut, siivous, IT ym.)"

        ' Vuokravaroitus: vuokran osuus kiinteistä kuluista yli 30 %
        Dim vuokraOsuus = If(kiinteätKulut("Yhteensa") > 0, kiinteätKulut("Vuokra") / kiinteätKulut("Yhteensa") * 100, 0)
        If vuokraOsuus > 30 Then
            rivit += vbLf & "⚠ Vuokra " & vuokraOsuus.ToString("N0") & " % kiinteistä kuluista (suositus alle 25 %)"
        End If

        lblYhteenvetoRivit.Text = rivit

        ' Tulos viimeiseltä 12 kuukaudelta (ennusteen 2. vuosi)
        Dim tulosKk12 = ennuste.Skip(Math.Max(0, ennuste.Count - 12)).Sum(Function(x) x.TulosEur)
        ' The explanation text is built from the planning state's total cash and average purchase.
        ' Warning lines are added for a break-even row and for a loss in year 2, unless the bar is
        ' already red.
        lblPuskuriSelite.Text = "Ennuste: aloituskassa " & AikajanaKontrolli.Eur(peli.KassaYhteensa) & ", kausivaihtelu ja häiriöt, markkinointi " & (250.0).ToString("N0") & " €/kk. " &
            If(PerustamisLuonnos.OnMyyntirakenne, "Myyntirakenne ja keskiostos vaiheesta 3. ",
               "Keskiostos " & peli.Keskiostos.ToString("N0") & " € (konseptin oletus) — tarkentuu vaiheessa 3. ") &
            "Ei yllätyksiä, joten minimi (katkoviiva, 2 × kuukauden kulut) on turvamarginaali." &
            If(kannattavuus.PaasyyRivi >= 0, vbLf & "⚠ " & kannattavuus.Selitys, "") &
            If(tulosKk12 < 0 AndAlso kannattavuus.Taso <> KannattavuusTaso.Punainen, vbLf & "⚠ Ennusteen 2. vuosi on tappiollinen — puskuri ei korjaa kannattavuutta.", "")
        ' Puskurilaskelman selitys saa saman kannattavuusvärin kuin kulupalkki (N1)
        lblPuskuriSelite.ForeColor = If(tulosKk12 < 0 OrElse kannattavuus.PaasyyRivi >= 0, KulurakennePalkki.TasoVari(If(tulosKk12 < 0, KannattavuusTaso.Punainen, kannattavuus.Taso)), Color.FromArgb(80, 80, 80))
    End Sub

    ''' <summary>
    ''' The checks run in order and stop at the first failure. A blank name blocks, a zero YEL only
    ''' asks for confirmation, and zero own capital together with a zero loan blocks. Focus moves to
    ''' the offending field where there is one.
    ''' </summary>
    Private Function ValidoiKentat() As Boolean
        If String.IsNullOrWhiteSpace(txtNimi.Text) Then
            MessageBox.Show("Anna ravintolalle nimi.", "Puuttuva tieto", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtNimi.Focus() : Return False
        End If
        If nudYEL.Value = 0 Then
            If MessageBox.Show("YEL on nolla. Yrittäjän eläkevakuutus on lakisääteinen velvoite." & vbLf & "Haluatko silti jatkaa? (ei suositella)", "YEL puuttuu", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.No Then
                nudYEL.Focus() : Return False
            End If
        End If
        If nudOmaPaaoma.Value = 0 AndAlso nudLaina.Value = 0 Then
            MessageBox.Show("Anna aloituspääoma (oma tai laina).", "Puuttuva tieto", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Return True
    End Function

    Private _sijainti As SijaintiProfiili
    ''' <summary>
    ''' Set only in BtnSeuraava_Click, after validation; it is exposed through Perustiedot.
    ''' </summary>
    Private _perustiedot As RavintolaPerustiedot
    ''' <summary>
    ''' Rewritten by each LaskeJaNayta pass; BtnSeuraava_Click reads it for the 70 % warning.
    ''' </summary>
    Private _kassaPuskuriSuositus As Double = 0
    Private _aiempiPerustiedot As RavintolaPerustiedot
    Private _onAiempiPerustiedot As Boolean = False
    ''' <summary>
    ''' While True, LaskeJaNayta returns immediately and OmavalvontaMuuttui does not mark the budget
    ''' as edited.
    ''' </summary>
    Private _palautetaan As Boolean ' palautus ohittaa välilaskennat

    ''' <summary>
    ''' Reads every field into a new RavintolaPerustiedot without changing any state; this matters
    ''' because LaskeJaNayta and the shift-list methods call it several times per pass. The
    ''' opening-hour fields are read only if they exist.
    ''' </summary>
    Private Function KoostaPerustiedot() As RavintolaPerustiedot
        Dim pt As New RavintolaPerustiedot
        pt.Nimi = txtNimi.Text
        pt.Konsepti = cmbKonsepti.Text
        pt.AsiakaspaikatSisalla = CInt(nudAsiakaspaikatSisalla.Value)
        pt.AsiakaspaikatTerassi = CInt(nudAsiakaspaikatTerassi.Value)
        pt.Vuokra = CDbl(nudVuokra.Value)
        pt.AlkupaaomaMaara = CDbl(nudOmaPaaoma.Value)
        pt.LainanMaara = CDbl(nudLaina.Value)
        pt.LainanKorko = CDbl(nudLainaKorko.Value)
        pt.LainanTakaisinmaksuKk = CInt(nudLainaTakaisinmaksuKk.Value)
        pt.PalkkaYhteensa = CDbl(nudPalkat.Value)
        pt.TuntityontekijatKk = CDbl(nudTuntityontekijat.Value)
        ' aukioloaika vaikuttaa kulurakenteeseen (v1.6)
        If nudAukioloTunnit IsNot Nothing Then pt.AukioloTunnitPv = CDbl(nudAukioloTunnit.Value)
        If nudAukioloPaivat IsNot Nothing Then pt.AukioloPaivatVk = CInt(nudAukioloPaivat.Value)
        ' Jos aloittaja, tallennetaan jo alennettu YEL
        Dim syotetty = CDbl(nudYEL.Value)
        If chkAloittajaYEL IsNot Nothing AndAlso chkAloittajaYEL.Checked Then
            pt.YEL = syotetty * 0.78 ' 22% alennus
        Else
            pt.YEL = syotetty
        End If
        pt.EnergiaJaMuut = CDbl(nudEnergia.Value)
        pt.OmavalvontaBudjetti = CDbl(nudOmavalvonta.Value)
        Return pt
    End Function

    ''' <summary>
    ''' Pads the caption to 28 characters on the left and the value to 12 on the right, then ends
    ''' the line. Longer text is not cut, so that row's value shifts right.
    ''' </summary>
    Private Function PadRivi(otsikko As String, arvo As String) As String
        Return otsikko.PadRight(28) & arvo.PadLeft(12) & vbLf
    End Function

    ''' <summary>
    ''' Returns the index-th Label among the parent's direct children, or Nothing when there are
    ''' fewer.
    ''' </summary>
    Private Function TryGetLabel(parent As Control, index As Integer) As Label
        Return parent.Controls.OfType(Of Label)().Skip(index).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Nothing until Seuraava has passed validation and assembled the data.
    ''' </summary>
    Public ReadOnly Property Perustiedot As RavintolaPerustiedot
        Get
            Return _perustiedot
        End Get
    End Property
    ''' <summary>
    ''' The recommendation from the latest LaskeJaNayta pass, and 0 before the first one.
    ''' </summary>
    Public ReadOnly Property KassaPuskuriSuositus As Double
        Get
            Return _kassaPuskuriSuositus
        End Get
    End Property

    ''' <summary>
    ''' Unless the application itself is exiting, passes this form to
    ''' Sovellus.SuljeJosEiNakyviaLomakkeita. Navigation relies on this by showing the next form
    ''' before calling Close.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        If e.CloseReason <> CloseReason.ApplicationExitCall Then
            Sovellus.SuljeJosEiNakyviaLomakkeita(Me)
        End If
    End Sub
End Class
