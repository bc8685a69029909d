' Collects the restaurant's location choices (location type, a 10–100 dwell score, nearby anchors
' and environmental disruptions) and recomputes an estimate panel whenever any of them changes.
' Every change handler ends in LaskeJaNayta, which snapshots the controls into a SijaintiProfiili
' through KoostaProfiili, derives foot-traffic and purchasing-power scores, and asks CalcEngine
' for monthly customers, demand against capacity and yearly revenue, using fixed example seats and
' reputation values. The choices are copied into the shared PerustamisLuonnos draft when the user
' goes back, goes forward or saves. The constructor prefills from that draft when no earlier
' profile is passed. Controls must be built before earlier choices are restored, because restoring
' fires the change handlers, and those read every control.
Partial Public Class SijaintiForm
    Inherits Form

    ''' <summary>
    ''' One ToolTip instance is reused for the timeline caption, and each recompute overwrites its
    ''' text with SetToolTip.
    ''' </summary>
    Private ReadOnly _vihje As New ToolTip()

    ''' <summary>
    ''' Holds the latest snapshot of the controls. LaskeJaNayta rebuilds it on every change and the
    ''' Next button rebuilds it before moving on. SijaintiProfiili exposes it.
    ''' </summary>
    Private _sijainti As CalcEngine.SijaintiProfiili
    ''' <summary>
    ''' Holds the monthly customer estimate from the last recompute. It feeds the big number label
    ''' and the revenue estimate, and LaskettuAsiakasMaara exposes it.
    ''' </summary>
    Private _laskettuAsiakasMaara As Integer = 0

    ' Edellisen kerran valinnat voidaan esitäyttää (round-trip)
    Private _aiempiSijainti As CalcEngine.SijaintiProfiili
    Private _onAiempiSijainti As Boolean = False

    ' ============================================================
    '  KONSTRUKTORI
    ' ============================================================

    Public Sub New(Optional aiempiSijainti As CalcEngine.SijaintiProfiili = Nothing, Optional onAiempi As Boolean = False)
        InitializeComponent()
        ' The whole layout uses fixed pixel positions and sizes. AutoScaleMode.None stops WinForms
        ' from rescaling them automatically from font or DPI.
        AutoScaleMode = AutoScaleMode.None
        ' Muisti: ilman annettua sijaintia esitäytetään aiemmat valinnat luonnoksesta.
        If Not onAiempi AndAlso PerustamisLuonnos.OnSijainti Then
            aiempiSijainti = PerustamisLuonnos.Sijainti
            onAiempi = True
        End If
        _onAiempiSijainti = onAiempi
        ' The earlier profile is kept only when onAiempi is set, and PalautaAiemmatValinnat reads
        ' it only in that same case.
        If onAiempi Then _aiempiSijainti = aiempiSijainti
        AlustaLomake()
        ' The controls must exist before the restore below sets them. Each restored value can fire
        ' a CheckedChanged or ValueChanged handler, and those handlers read all the controls and
        ' the result panel.
        AlustaKontrollit()
        If onAiempi Then PalautaAiemmatValinnat()
        ' This final recompute fills the result panel even when nothing was restored and no
        ' handler has fired yet.
        LaskeJaNayta()
    End Sub

    ''' <summary>
    ''' Sets window-level properties. The form font set here is inherited by child controls that do
    ''' not set their own font.
    ''' </summary>
    Private Sub AlustaLomake()
        Text = "RavintolaSimulaatio 2026 — Vaihe 1: Sijaintianalyysi"
        Kuvakkeet.AsetaIkoni(Me)
        Size = New Size(1000, 840)
        MinimumSize = New Size(900, 700)
        StartPosition = FormStartPosition.CenterScreen
        BackColor = Color.FromArgb(245, 245, 240)
        Font = New Font("Segoe UI", 9)
        Sovellus.SovitaNaytolle(Me, True)
    End Sub

    ''' <summary>
    ''' Builds the whole layout in code: a docked header, a scrolling left panel with four input
    ''' groups, a fixed result panel on the right and a docked button bar. Several controls are
    ''' created in loops and then picked back out of their container by index into the declared
    ''' fields, so the add order matters.
    ''' </summary>
    Private Sub AlustaKontrollit()
        ' ── Otsikko ──
        pnlOtsikko = New Panel With {
            .Dock = DockStyle.Top, .Height = 70,
            .BackColor = Color.FromArgb(40, 80, 60),
            .Padding = New Padding(20, 0, 20, 0)
        }
        lblOtsikko = New Label With {
            .Text = "Vaihe 1 — Sijaintianalyysi",
            .Font = New Font("Segoe UI", 16, FontStyle.Bold),
            .ForeColor = Color.White, .AutoSize = True,
            .Location = New Point(20, 12)
        }
        lblVaiheInfo = New Label With {
            .Text = "Sijainti on tärkein yksittäinen päätös. Tämä analyysi asettaa koko simulaation asiakasmääräpohjan.",
            .Font = New Font("Segoe UI", 9), .ForeColor = Color.FromArgb(180, 220, 180),
            .AutoSize = True, .Location = New Point(22, 42)
        }
        pnlOtsikko.Controls.AddRange({lblOtsikko, lblVaiheInfo})
        Controls.Add(pnlOtsikko)

        ' ── Vasen panel: kyselyt ──
        Dim pn As New System.Windows.Forms.Panel With {
            .Location = New Point(10, 80), .Size = New Size(560, 650),
            .AutoScroll = True
        }

        ' ── Sijaintityyppi ──
        grpSijaintityyppi = New GroupBox With {
            .Text = "1. Sijaintityyppi",
            .Location = New Point(10, 10), .Size = New Size(540, 185),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }

        ' Each tuple holds the radio button, its caption, a description and the tag string. The
        ' tag is the key that every calculation and the draft use for the location type.
        Dim sijaintiData = {
            (New RadioButton(), "Kantakaupunki / ydinkeskusta", "Korkea jalankulku, 70 % autottomia asukkaita — spontaanin käynnin potentiaali maksimaalinen", "kantakaupunki"),
            (New RadioButton(), "Kauppakeskus — iso vetovoima-ankkuri", "Suuri sisäinen virta — oleskelupotentiaali ratkaisee", "kauppakeskus_iso"),
            (New RadioButton(), "Kauppakeskus — lähiö / aluekeskus", "Paikallinen asiointi, nopea läpikulku — harkitse tarkkaan", "kauppakeskus_lahio"),
            (New RadioButton(), "Toimistokeskittymä / julkinen työnantaja", "Lounas vahva, illat ja viikonloput hiljaiset", "toimisto"),
            (New RadioButton(), "Esikaupunki / lähiö ilman vahvaa ankkuria", "Asiakkaat tulevat autolla — pysäköinti kriittinen", "lahio")
        }
        ' The radio buttons stack 28 px apart from y 25, so the five of them sit at 25, 53, 81,
        ' 109 and 137, and the description label at y 165 falls below them.
        Dim yPos As Integer = 25
        For Each rivi In sijaintiData
            Dim rb As RadioButton = rivi.Item1
            Dim tunniste As String = rivi.Item4
            rb.Text = rivi.Item2 : rb.Tag = tunniste
            rb.Location = New Point(15, yPos) : rb.Size = New Size(510, 20)
            rb.Font = New Font("Segoe UI", 9)
            ' City centre is the default choice. Checked is set before the handler is attached, so
            ' no recompute runs while the progress bars and result labels do not exist yet.
            rb.Checked = (tunniste = "kantakaupunki")
            AddHandler rb.CheckedChanged, AddressOf SijaintityyppiMuuttui
            grpSijaintityyppi.Controls.Add(rb)
            yPos += 28
        Next

        ' The label starts with a city-centre description to match the default selection.
        ' SijaintityyppiMuuttui replaces it when the type changes.
        lblSijaintiSelite = New Label With {
            .Location = New Point(15, 165), .Size = New Size(510, 16),
            .Font = New Font("Segoe UI", 8, FontStyle.Italic),
            .ForeColor = Color.FromArgb(80, 120, 80),
            .Text = "Korkea jalankulku, 70 % autottomia asukkaita — spontaanin käynnin potentiaali maksimaalinen"
        }
        grpSijaintityyppi.Controls.Add(lblSijaintiSelite)

        ' These index casts rely on add order. The five radio buttons were added first, so indices
        ' 0–4 are the buttons and the description label at index 5 is never cast. Reordering
        ' sijaintiData changes which field gets which button.
        rbKantakaupunki = CType(grpSijaintityyppi.Controls(0), RadioButton)
        rbKauppakeskusIso = CType(grpSijaintityyppi.Controls(1), RadioButton)
        rbKauppakeskusLahio = CType(grpSijaintityyppi.Controls(2), RadioButton)
        rbToimisto = CType(grpSijaintityyppi.Controls(3), RadioButton)
        rbLahio = CType(grpSijaintityyppi.Controls(4), RadioButton)

        ' ── Oleskelupotentiaali ──
        grpOlesk = New GroupBox With {
            .Text = "2. Oleskelupotentiaali — Gehl-indeksi",
            .Location = New Point(10, 205), .Size = New Size(540, 120),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        lblOleskGehl = New Label With {
            .Text = "Pysähtyvätkö ihmiset vai kulkevatko vain läpi? (Jan Gehlin metodiikka)",
            .Location = New Point(15, 22), .Size = New Size(510, 16),
            .Font = New Font("Segoe UI", 8, FontStyle.Italic),
            .ForeColor = Color.DimGray
        }
        ' The dwell score runs from 10 to 100 and starts at 65. The value goes straight into the
        ' profile, the first progress bar, the combined score and the concept suggestions.
        trkOlesk = New TrackBar With {
            .Location = New Point(15, 42), .Size = New Size(420, 40),
            .Minimum = 10, .Maximum = 100, .Value = 65,
            .TickFrequency = 10, .SmallChange = 5, .LargeChange = 10
        }
        AddHandler trkOlesk.ValueChanged, AddressOf OleskuMuuttui
        lblOleskArvo = New Label With {
            .Location = New Point(435, 50), .Size = New Size(90, 25),
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .ForeColor = Color.FromArgb(40, 80, 60),
            .Text = "65/100"
        }
        ' The initial text matches the default 65, which falls in the 60–79 band of OleskuMuuttui.
        lblOleskSelite = New Label With {
            .Location = New Point(15, 88), .Size = New Size(510, 16),
            .Font = New Font("Segoe UI", 8),
            .ForeColor = Color.DimGray,
            .Text = "Kohtalainen — osa ohikulkijoista pysähtyy, osa jatkaa matkaa"
        }
        grpOlesk.Controls.AddRange({lblOleskGehl, trkOlesk, lblOleskArvo, lblOleskSelite})

        ' ── Ankkurit ──
        grpAnkkurit = New GroupBox With {
            .Text = "3. Lähiympäristön ankkurit (valitse kaikki sopivat)",
            .Location = New Point(10, 335), .Size = New Size(540, 150),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        Dim ankkuriData = {
            ("Teatteri tai konserttitalo", "Syys-joulukauteen lisää asiakkaita ennen/jälkeen esityksiä", "teatteri"),
            ("Keikkapaikka / yökerho", "Viikonloppupiikkejä — kesällä hiljaisempaa", "keikkapaikka"),
            ("Yliopisto tai oppilaitos", "Lounasvirta lukukausilla — kesä putoaa", "yliopisto"),
            ("Suuri työnantaja lähellä", "Tasainen lounasvirta arkipäivisin", "tyonantaja"),
            ("Turistikohde tai museo", "Kesäsesonki huipussaan", "turisti"),
            ("Terassi mahdollinen kesällä", "Kesäkuukaudet nousevat merkittävästi", "terassi"),
            ("Joulu-/tapahtumamarkkinat", "Marras–joulukuun huippu kasvaa entisestään", "joulumarkkinat"),
            ("Urheiluareena / stadion", "Ottelu- ja tapahtumakausi syys–huhtikuu", "urheiluareena")
        }
        ' Two-column layout. The x position alternates between 15 and 280, and the row drops 22 px
        ' after every second box, so the eight anchors fill four rows at y 22, 44, 66 and 88.
        Dim lx As Integer = 15, ly As Integer = 22
        For Each rivi In ankkuriData
            Dim chk As New CheckBox With {
                .Text = rivi.Item1, .Tag = rivi.Item3,
                .Location = New Point(lx, ly), .Size = New Size(250, 18),
                .Font = New Font("Segoe UI", 8.5)
            }
            AddHandler chk.CheckedChanged, AddressOf AnkkuriMuuttui
            grpAnkkurit.Controls.Add(chk)
            If lx = 15 Then
                lx = 280
            Else
                lx = 15 : ly += 22
            End If
        Next
        ' The same index rule applies here: the fields follow the row order of ankkuriData,
        ' because each checkbox was added in that order.
        chkTeatteri = CType(grpAnkkurit.Controls(0), CheckBox)
        chkKeikkapaikka = CType(grpAnkkurit.Controls(1), CheckBox)
        chkYliopisto = CType(grpAnkkurit.Controls(2), CheckBox)
        chkTyonantaja = CType(grpAnkkurit.Controls(3), CheckBox)
        chkTuristi = CType(grpAnkkurit.Controls(4), CheckBox)
        chkTerassi = CType(grpAnkkurit.Controls(5), CheckBox)
        chkJoulumarkkinat = CType(grpAnkkurit.Controls(6), CheckBox)
        chkUrheiluareena = CType(grpAnkkurit.Controls(7), CheckBox)

        ' ── Riskit ──
        grpRiskit = New GroupBox With {
            .Text = "4. Tiedossa olevat ympäristöriskit",
            .Location = New Point(10, 495), .Size = New Size(540, 150),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        Dim riskiData = {
            ("Oman rakennuksen julkisivuremontti käynnissä", "remontti"),
            ("Naapurirakennuksen remontti / häiriö", "katutyot"),
            ("Ankkurikohde suljettu tai lopettanut", "ankkuri_suljettu"),
            ("Iso kilpailija avaa lähelle", "kilpailija"),
            ("Raitiotie- tai metrolinja rakenteilla", "raitiotie")
        }
        ' The risk boxes go in one per row at y 22, 44, 66, 88 and 110, so the warning label at y
        ' 128 sits below the last one.
        Dim ry As Integer = 22
        For Each rivi In riskiData
            Dim chk As New CheckBox With {
                .Text = rivi.Item1, .Tag = rivi.Item2,
                .Location = New Point(15, ry), .Size = New Size(510, 18),
                .Font = New Font("Segoe UI", 8.5),
                .ForeColor = Color.FromArgb(140, 60, 40)
            }
            AddHandler chk.CheckedChanged, AddressOf RiskiMuuttui
            grpRiskit.Controls.Add(chk)
            ry += 22
        Next
        ' The five checkboxes were added before the warning label, so indices 0–4 are the boxes
        ' and the label becomes index 5.
        chkRemontti = CType(grpRiskit.Controls(0), CheckBox)
        chkKatutyot = CType(grpRiskit.Controls(1), CheckBox)
        chkAnkkuriSuljettu = CType(grpRiskit.Controls(2), CheckBox)
        chkKilpailija = CType(grpRiskit.Controls(3), CheckBox)
        chkRaitiotie = CType(grpRiskit.Controls(4), CheckBox)

        ' Stays empty until RiskiMuuttui finds at least one ticked risk.
        lblRiskiVaroitus = New Label With {
            .Location = New Point(15, 128), .Size = New Size(510, 16),
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = Color.FromArgb(180, 80, 0),
            .Text = ""
        }
        grpRiskit.Controls.Add(lblRiskiVaroitus)

        pn.Controls.AddRange({grpSijaintityyppi, grpOlesk, grpAnkkurit, grpRiskit})
        Controls.Add(pn)

        ' ── Oikea panel: tulos ──
        pnlTulos = New Panel With {
            .Location = New Point(580, 80), .Size = New Size(400, 650),
            .BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle
        }

        Dim pnlTH As New Panel With {.Dock = DockStyle.Top, .Height = 40, .BackColor = Color.FromArgb(40, 80, 60)}
        lblTulosOtsikko = New Label With {
            .Text = "Sijaintianalyysin tulos", .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .ForeColor = Color.White, .AutoSize = True, .Location = New Point(12, 10)
        }
        pnlTH.Controls.Add(lblTulosOtsikko)
        pnlTulos.Controls.Add(pnlTH)

        ' Sijainnin luokka (iso otsikko)
        lblSijaintiLuokka = New Label With {
            .Location = New Point(12, 52), .Size = New Size(370, 32),
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .ForeColor = Color.FromArgb(40, 80, 60),
            .Text = "Hyvä sijainti"
        }
        pnlTulos.Controls.Add(lblSijaintiLuokka)

        ' Potentiaalipalkit
        Dim ptY As Integer = 95
        ' Selecting with an index pairs each caption with its position, so the Select Case below
        ' can store each new bar in its own field. The bars sit 48 px apart from y 95, at 95, 143
        ' and 191.
        For Each kohta In New String() {"Oleskelupotentiaali", "Ohikulkijapotentiaali", "Ostovoima"}.Select(Function(t, i) New With {.Teksti = t, .Index = i})
            Dim lbl As New Label With {
                .Location = New Point(12, ptY), .Size = New Size(200, 16),
                .Font = New Font("Segoe UI", 8), .ForeColor = Color.DimGray,
                .Text = kohta.Teksti
            }
            pnlTulos.Controls.Add(lbl)
            Dim pb As New ProgressBar With {
                .Location = New Point(12, ptY + 18), .Size = New Size(370, 14),
                .Minimum = 0, .Maximum = 100, .Value = 65
            }
            Select Case kohta.Index
                Case 0 : prgOleskeluPotentiaali = pb
                Case 1 : prgOhikulku = pb
                Case 2 : prgOstovoima = pb
            End Select
            pnlTulos.Controls.Add(pb)
            ptY += 48
        Next

        ' Asiakasmäärä — iso luku
        lblAsMaaraOtsikko = New Label With {
            .Location = New Point(12, 245), .Size = New Size(370, 16),
            .Font = New Font("Segoe UI", 8), .ForeColor = Color.DimGray,
            .Text = "Arvioitu asiakasmäärä / kuukausi (normaali)"
        }
        pnlTulos.Controls.Add(lblAsMaaraOtsikko)

        lblAsiakasMaaraArvo = New Label With {
            .Location = New Point(12, 265), .Size = New Size(370, 36),
            .Font = New Font("Segoe UI", 20, FontStyle.Bold),
            .ForeColor = Color.FromArgb(40, 80, 60),
            .Text = "— asiakasta"
        }
        pnlTulos.Controls.Add(lblAsiakasMaaraArvo)

        ' LV-arvio
        Dim lvOtsikko As New Label With {
            .Location = New Point(12, 308), .Size = New Size(370, 16),
            .Font = New Font("Segoe UI", 8), .ForeColor = Color.DimGray,
            .Text = "Arvioitu liikevaihto / vuosi (alv 0 %, perheravintolan oletuksin)"
        }
        pnlTulos.Controls.Add(lvOtsikko)

        lblLVArvo = New Label With {
            .Location = New Point(12, 328), .Size = New Size(370, 30),
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .ForeColor = Color.FromArgb(40, 80, 60),
            .Text = "— €"
        }
        pnlTulos.Controls.Add(lblLVArvo)

        ' ── Konseptisuositus ──
        Dim erotin As New Label With {
            .Location = New Point(12, 368), .Size = New Size(370, 1),
            .BorderStyle = BorderStyle.FixedSingle, .BackColor = Color.LightGray
        }
        pnlTulos.Controls.Add(erotin)

        Dim lblKonseptiOtsikko As New Label With {
            .Location = New Point(12, 378), .Size = New Size(370, 16),
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = Color.DimGray,
            .Text = "Sopivat ravintolakonseptit tähän sijaintiin:"
        }
        pnlTulos.Controls.Add(lblKonseptiOtsikko)

        lblKonseptiSuositus = New Label With {
            .Location = New Point(12, 398), .Size = New Size(370, 80),
            .Font = New Font("Segoe UI", 9),
            .ForeColor = Color.FromArgb(30, 70, 50),
            .Text = "—", .AutoSize = False
        }
        pnlTulos.Controls.Add(lblKonseptiSuositus)

        ' ── Aikajana (click → dialogi) ──
        lblAikajanaOtsikko = New Label With {
            .Location = New Point(12, 482), .Size = New Size(376, 16),
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = Color.FromArgb(40, 60, 95),
            .Text = "Aikajana: kysyntä ja häiriöt, vuodet 1–2  ·  koko 5 v ↗",
            .Cursor = Cursors.Hand
        }
        AddHandler lblAikajanaOtsikko.Click, AddressOf AvaaAikajana
        pnlTulos.Controls.Add(lblAikajanaOtsikko)

        ' Shows 24 months to match the "years 1–2" caption. Clicking the control or its caption
        ' opens the longer view in AikajanaDialogi.
        janaSijainti = New AikajanaKontrolli() With {
            .Location = New Point(8, 500), .Size = New Size(384, 144),
            .Kuukausia = 24, .Cursor = Cursors.Hand
        }
        AddHandler janaSijainti.Click, AddressOf AvaaAikajana
        pnlTulos.Controls.Add(janaSijainti)

        Controls.Add(pnlTulos)

        ' ── Alapalkki ──
        Dim pnlAlap As New Panel With {
            .Dock = DockStyle.Bottom, .Height = 55,
            .BackColor = Color.FromArgb(235, 235, 230), .Padding = New Padding(10)
        }
        btnEdellinen = New Button With {
            .Text = "Edellinen: Aloitussivu", .Size = New Size(250, 36),
            .Location = New Point(10, 9),
            .BackColor = Color.FromArgb(200, 200, 195), .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Enabled = True
        }
        AddHandler btnEdellinen.Click, AddressOf BtnEdellinen_Click
        btnSeuraava = New Button With {
            .Text = "Seuraava: Perustamistiedot →", .Size = New Size(250, 36),
            .Location = New Point(730, 9),
            .BackColor = Color.FromArgb(40, 80, 60), .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        AddHandler btnSeuraava.Click, AddressOf BtnSeuraava_Click
        ' Lähtöasetelman tallennus/avaus
        Dim btnAvaaLahto As New Button With {
            .Text = "📂 Avaa lähtöasetelma…", .Size = New Size(205, 36),
            .Location = New Point(290, 9),
            .BackColor = Color.FromArgb(225, 228, 235), .FlatStyle = FlatStyle.Flat
        }
        AddHandler btnAvaaLahto.Click, AddressOf BtnAvaaLahto_Click
        Dim btnTallennaLahto As New Button With {
            .Text = "💾 Tallenna lähtöasetelma…", .Size = New Size(215, 36),
            .Location = New Point(505, 9),
            .BackColor = Color.FromArgb(225, 228, 235), .FlatStyle = FlatStyle.Flat
        }
        ' The draft is refreshed from the current controls before Lahtoasetelma.Tallenna runs, so
        ' the draft's step-1 data matches what is on screen at that moment.
        AddHandler btnTallennaLahto.Click, Sub(s, e)
                                                TallennaLuonnos()
                                                Lahtoasetelma.Tallenna(Me)
                                            End Sub
        pnlAlap.Controls.AddRange({btnEdellinen, btnAvaaLahto, btnTallennaLahto, btnSeuraava})
        Controls.Add(pnlAlap)
    End Sub

    ''' <summary>
    ''' Asks for confirmation only when the draft already holds data from a later step, and No is
    ''' the default button. If Avaa returns False, this form stays as it is. After a successful
    ''' open, a new instance is created without a profile, so its constructor prefills from the
    ''' draft. It is shown before this form closes, so it is already visible when FormClosed runs.
    ''' </summary>
    Private Sub BtnAvaaLahto_Click(sender As Object, e As EventArgs)
        If (PerustamisLuonnos.OnPerustiedot OrElse PerustamisLuonnos.OnMyyntirakenne OrElse PerustamisLuonnos.OnKuljetus) AndAlso MessageBox.Show(Me, "Lähtöasetelman avaaminen korvaa vaiheiden 1–4 nykyiset tiedot. Jatketaanko?", "Avaa lähtöasetelma", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        If Lahtoasetelma.Avaa(Me) Then
            Dim uusi = New SijaintiForm(Nothing, False)
            uusi.Show()
            Close()
        End If
    End Sub

    ' ============================================================
    '  LASKENTA JA PÄIVITYS
    ' ============================================================

    Private Sub SijaintityyppiMuuttui(sender As Object, e As EventArgs)
        ' CheckedChanged fires both for the button being cleared and for the one being set.
        ' Returning on the cleared one gives a single description update and recompute per switch.
        Dim rb = CType(sender, RadioButton)
        If Not rb.Checked Then Return
        ' The dictionary is keyed by the radio button tags. A tag missing from it leaves the
        ' description text unchanged, but the recompute below still runs.
        Dim selitteet As New Dictionary(Of String, String) From {
            {"kantakaupunki", "Korkea jalankulku, 70 % autottomia — spontaanin käynnin potentiaali maksimaalinen"},
            {"kauppakeskus_iso", "Suuri sisäinen virta — oleskelupotentiaali ratkaisee onko asiointi- vai viettämisympäristö"},
            {"kauppakeskus_lahio", "Paikallinen asiointi, nopea läpikulku — illat ja viikonloput usein hiljaisia"},
            {"toimisto", "Lounas vahva arkisin, mutta viikonloput ja kesälomat lähes tyhjinä"},
            {"lahio", "Asiakkaat tulevat autolla — pysäköinti kriittinen, ei spontaania ohikulkua"}
        }
        If selitteet.ContainsKey(rb.Tag.ToString()) Then lblSijaintiSelite.Text = selitteet(rb.Tag.ToString())
        LaskeJaNayta()
    End Sub

    ''' <summary>
    ''' Maps the dwell score to a band: 80 and above is high, 60–79 moderate, 40–59 low and below 40
    ''' weak. For example, 65 gives moderate and 39 gives weak. Afterwards it recomputes.
    ''' </summary>
    Private Sub OleskuMuuttui(sender As Object, e As EventArgs)
        Dim arvo As Integer = trkOlesk.Value
        lblOleskArvo.Text = CStr(arvo) & "/100"
        Dim selite As String
        If arvo >= 80 Then
            selite = "Korkea — ihmiset oleskelevat vapaaehtoisesti, pysähtyvät helposti"
        ElseIf arvo >= 60 Then
            selite = "Kohtalainen — osa ohikulkijoista pysähtyy, osa jatkaa matkaa"
        ElseIf arvo >= 40 Then
            selite = "Matala — useimmat vain läpikulussa, konversio asiakkaiksi pieni"
        Else
            selite = "Heikko — pääasiassa pakollinen läpikulkureitti, ei oleskelua"
        End If
        lblOleskSelite.Text = selite
        LaskeJaNayta()
    End Sub

    ''' <summary>
    ''' Anchors have no label of their own, so a change only needs the recompute.
    ''' </summary>
    Private Sub AnkkuriMuuttui(sender As Object, e As EventArgs)
        LaskeJaNayta()
    End Sub

    ''' <summary>
    ''' Counts the ticked checkboxes in the risk group. The TypeOf test skips the warning label that
    ''' lives in the same group. Zero clears the warning, one and two each get their own text, and
    ''' three to five share the most severe text.
    ''' </summary>
    Private Sub RiskiMuuttui(sender As Object, e As EventArgs)
        Dim riskejaValittuna As Integer = 0
        For Each c As Control In grpRiskit.Controls
            If TypeOf c Is CheckBox AndAlso CType(c, CheckBox).Checked Then riskejaValittuna += 1
        Next
        Select Case riskejaValittuna
            Case 0 : lblRiskiVaroitus.Text = ""
            Case 1 : lblRiskiVaroitus.Text = "⚠ Yksi häiriötekijä aktiivisena — huomioi kassapuskurissa"
            Case 2 : lblRiskiVaroitus.Text = "⚠⚠ Kaksi häiriötä — harkitse avauksen ajoitusta uudelleen"
            Case Else : lblRiskiVaroitus.Text = "⚠⚠⚠ Useita häiriöitä — vakava riski toiminnan käynnistämiselle"
        End Select
        LaskeJaNayta()
    End Sub

    ''' <summary>
    ''' The profile is rebuilt first so _sijainti matches the screen when it is handed on. If no
    ''' type button is checked, the user stays on this form. That can happen after restoring a
    ''' Tyyppi that matches no tag. Otherwise the draft is saved, the next form receives the
    ''' profile, and it is shown before this form closes.
    ''' </summary>
    Private Sub BtnSeuraava_Click(sender As Object, e As EventArgs)
        _sijainti = KoostaProfiili()
        If EiSijaintiaValittu() Then
            System.Windows.Forms.MessageBox.Show("Valitse sijaintityyppi ennen jatkamista.", "Puuttuva tieto", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        TallennaLuonnos()
        Dim perustiedot As New PerustamisForm(_sijainti, Nothing, False)
        perustiedot.Show()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Saves the draft before leaving, so a later new SijaintiForm built without a profile restores
    ''' these choices.
    ''' </summary>
    Private Sub BtnEdellinen_Click(sender As Object, e As EventArgs)
        TallennaLuonnos()
        TervetuloForm.Show() : Me.Close()
    End Sub

    ' ============================================================
    '  PALAUTA AIEMMAT VALINNAT
    ' ============================================================

    Private Sub PalautaAiemmatValinnat()
        ' Every assignment below can fire a change handler, and each handler recomputes. The
        ' handlers also refresh the dwell and risk labels, so going through the controls keeps
        ' those labels consistent with the restored values.
        Dim s = _aiempiSijainti
        For Each c As Control In grpSijaintityyppi.Controls
            If TypeOf c Is RadioButton Then
                Dim rb = CType(c, RadioButton)
                ' Every type button is assigned, so the one whose tag equals Tyyppi ends up
                ' checked and the rest are cleared. A Tyyppi that matches no tag leaves all five
                ' cleared.
                rb.Checked = (rb.Tag.ToString() = s.Tyyppi)
            End If
        Next
        ' The value is clamped into the track bar range, because setting Value outside
        ' Minimum..Maximum throws. For example, a stored 5 becomes 10 and a stored 120 becomes
        ' 100. CInt rounds a fractional score to the nearest integer.
        trkOlesk.Value = Math.Max(trkOlesk.Minimum, Math.Min(trkOlesk.Maximum, CInt(s.OleskeluPotentiaali)))
        chkTeatteri.Checked = s.AnkkuriTeatteri : chkKeikkapaikka.Checked = s.AnkkuriKeikkapaikka
        chkYliopisto.Checked = s.AnkkuriYliopisto : chkTyonantaja.Checked = s.AnkkuriTyonantaja
        chkTuristi.Checked = s.AnkkuriTuristi : chkTerassi.Checked = s.AnkkuriTerassi
        chkJoulumarkkinat.Checked = s.AnkkuriJoulumarkkinat : chkUrheiluareena.Checked = s.AnkkuriUrheiluareena
        chkRemontti.Checked = s.HairioRemontti : chkKatutyot.Checked = s.HairioKatutyot
        chkAnkkuriSuljettu.Checked = s.HairioAnkkuriSuljettu : chkKilpailija.Checked = s.HairioKilpailija
        chkRaitiotie.Checked = s.HairioRaitiotie
    End Sub

    ''' <summary>
    ''' Writes a fresh snapshot into the shared draft and marks it present. The constructor reads
    ''' both the snapshot and the flag when it is called without a profile.
    ''' </summary>
    Private Sub TallennaLuonnos()
        PerustamisLuonnos.Sijainti = KoostaProfiili()
        PerustamisLuonnos.OnSijainti = True
    End Sub
    ''' <summary>
    ''' This is the central recompute, called by the constructor and by every input handler. It
    ''' refreshes the snapshot, the three bars, the customer, demand and revenue figures, the
    ''' overall class, the concept suggestions and the timeline, always in that order, because the
    ''' later steps reuse the earlier values.
    ''' </summary>
    Private Sub LaskeJaNayta()
        _sijainti = KoostaProfiili()
        ' Laske ohikulkupotentiaali ja ostovoima
        Dim ohikulku As Integer = LaskeOhikulkuPotentiaali()
        Dim ostovoima As Integer = LaskeOstovoima()
        Dim oleskelu As Integer = trkOlesk.Value

        ' Setting a ProgressBar Value above Maximum throws, so each score is capped at 100. The
        ' dwell score cannot go below 10 and foot traffic cannot go below 5.
        prgOleskeluPotentiaali.Value = Math.Min(100, oleskelu)
        prgOhikulku.Value = Math.Min(100, ohikulku)
        prgOstovoima.Value = Math.Min(100, ostovoima)

        ' ── Asiakasmäärä (keskimääräinen asiakasprofiili) ──
        Dim esimerkkiPaikat As Integer
        ' Picks an example indoor seat count per location type, used only to give CalcEngine a
        ' capacity. Case Else repeats the city-centre value of 60.
        Select Case _sijainti.Tyyppi
            Case "kantakaupunki" : esimerkkiPaikat = 60
            Case "kauppakeskus_iso" : esimerkkiPaikat = 80
            Case "kauppakeskus_lahio" : esimerkkiPaikat = 50
            Case "toimisto" : esimerkkiPaikat = 50
            Case "lahio" : esimerkkiPaikat = 40
            Case Else : esimerkkiPaikat = 60
        End Select

        ' A terrace anchor adds 30 example terrace seats; without it there are none.
        Dim terassiKerroin As Integer = If(_sijainti.AnkkuriTerassi, 30, 0)
        Dim perustiedotLaskenta As New CalcEngine.RavintolaPerustiedot()
        perustiedotLaskenta.AsiakaspaikatSisalla = esimerkkiPaikat
        perustiedotLaskenta.AsiakaspaikatTerassi = terassiKerroin

        ' Reputation 70, service level 75 and a regular-customer factor of 1.0 are fixed, so the
        ' estimate changes only with the location inputs and the example seat counts.
        Dim tilaLaskenta As New CalcEngine.PeliTila()
        tilaLaskenta.MaineIndeksi = 70
        tilaLaskenta.Palvelutaso = 75
        tilaLaskenta.KantaAsiakasKerroin = 1.0
        tilaLaskenta.Sijainti = _sijainti
        tilaLaskenta.Perustiedot = perustiedotLaskenta

        ' The customer count and the demand use the same period arguments, and capacity uses the
        ' same 9, so the header below compares figures for the same period.
        _laskettuAsiakasMaara = CalcEngine.LaskeAsiakasMaara(_sijainti, tilaLaskenta, 1, 9, False)
        lblAsiakasMaaraArvo.Text = _laskettuAsiakasMaara.ToString("N0") & " asiakasta"

        Dim kysynta As Double = CalcEngine.LaskeKysynta(_sijainti, tilaLaskenta, 1, 9, False)
        Dim kapasiteettiLaskenta As Double = CalcEngine.LaskeTehollinenKapasiteetti(perustiedotLaskenta, 9, tilaLaskenta.Palvelutaso, tilaLaskenta.MaineIndeksi)
        ' When demand exceeds capacity, the header adds the note that capacity limits the count
        ' and turns amber. For example, demand 4,200 and capacity 3,600 shows both figures with
        ' that note; demand 3,000 and capacity 3,600 stays grey without it.
        If kysynta > kapasiteettiLaskenta Then
            lblAsMaaraOtsikko.Text = $"Asiakasmäärä / kk — kysyntä {kysynta:N0}, kapasiteetti {kapasiteettiLaskenta:N0} (rajoittaa)"
            lblAsMaaraOtsikko.ForeColor = Color.FromArgb(160, 100, 0)
        Else
            lblAsMaaraOtsikko.Text = $"Asiakasmäärä / kk — kysyntä {kysynta:N0}, kapasiteetti {kapasiteettiLaskenta:N0}"
            lblAsMaaraOtsikko.ForeColor = Color.DimGray
        End If

        ' ── Liikevaihtoarvio (MyyntiJaLiikevaihto, alv 0 %) ──
        Dim LVKK As Double = CalcEngine.LaskeMyyntiJaLiikevaihto(_laskettuAsiakasMaara,
                                                       CalcEngine.OletusKeskiostos(perustiedotLaskenta),
                                                       CalcEngine.Konsepti(perustiedotLaskenta).Rakenne, 1.0)("LVYhteensa") * 12.0
        ' Revenue uses the default average purchase and the concept structure for the example
        ' seats. The monthly LVYhteensa entry is multiplied by 12 before display, so 25,000 € a
        ' month shows as 300,000 €.
        lblLVArvo.Text = LVKK.ToString("N0") & " €"

        ' ── Sijainnin yleisluokka ──
        Dim yhdistetty As Integer = CInt(ohikulku * 0.35 + oleskelu * 0.35 + ostovoima * 0.3)
        ' The combined score weights foot traffic 0.35, dwell 0.35 and purchasing power 0.3, and
        ' CInt rounds the result. Foot traffic 90, dwell 65 and power 80 give 31.5 + 22.75 + 24 =
        ' 78.25, which becomes 78.
        Dim luokka As String
        Dim vari As Color
        ' The bands are 75 and above excellent, 55–74 good, 38–54 moderate and below 38 risky. The
        ' 78 from the example therefore shows as excellent in dark green.
        If yhdistetty >= 75 Then
            luokka = "Erinomainen sijainti"
            vari = Color.FromArgb(30, 100, 50)
        ElseIf yhdistetty >= 55 Then
            luokka = "Hyvä sijainti"
            vari = Color.FromArgb(40, 80, 60)
        ElseIf yhdistetty >= 38 Then
            luokka = "Kohtalainen sijainti — riskit huomioitava"
            vari = Color.FromArgb(160, 100, 0)
        Else
            luokka = "Riskisijainti — harkitse uudelleen"
            vari = Color.FromArgb(160, 40, 40)
        End If
        lblSijaintiLuokka.Text = luokka
        lblSijaintiLuokka.ForeColor = vari

        ' ── Konseptisuositus ──
        lblKonseptiSuositus.Text = LaskeKonseptiSuositus(oleskelu, ostovoima)

        ' ── Aikajana ja sen vihje ──
        If janaSijainti IsNot Nothing Then
            ' The timeline receives the new profile. The tooltip lists the seasonal notes as
            ' bullet lines, or invites the user to open the full five-year view when there are no
            ' notes. The null check guards against a recompute before the timeline control exists.
            janaSijainti.Sijainti = _sijainti
            Dim sijaintiHuomiot = KausiHuomiot()
            _vihje.SetToolTip(lblAikajanaOtsikko, If(sijaintiHuomiot.Count > 0,
                "Huomioitavaa:" & vbLf & String.Join(vbLf, sijaintiHuomiot.Select(Function(v) "• " & v)),
                "Avaa koko 5 vuoden aikajana"))
        End If
    End Sub

    ''' <summary>Avaa aikajanadialogin modaalisena.</summary>
    Private Sub AvaaAikajana(sender As Object, e As EventArgs)
        ' The dialog gets a fresh snapshot and the same seasonal notes that the tooltip shows.
        ' Using disposes it once the modal ShowDialog returns.
        Using dlg As New AikajanaDialogi(KoostaProfiili(), 0, KausiHuomiot(), Nothing, Nothing, Nothing, Nothing, Nothing)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Function LaskeOhikulkuPotentiaali() As Integer
        ' Perusarvo sijaintityypin mukaan
        Dim perus As Integer = 0
        ' HaeValittuSijaintiTyyppi only returns one of the five tags, so one of these cases always
        ' sets the base. The closed-anchor and competitor risks do not enter this score.
        Select Case HaeValittuSijaintiTyyppi()
            Case "kantakaupunki" : perus = 90
            Case "kauppakeskus_iso" : perus = 85
            Case "kauppakeskus_lahio" : perus = 55
            Case "toimisto" : perus = 60
            Case "lahio" : perus = 30
        End Select
        ' Ankkureiden lisäpotentiaali läpikulkuvirtaan
        If chkTeatteri.Checked Then perus += 5
        If chkKeikkapaikka.Checked Then perus += 8
        If chkYliopisto.Checked Then perus += 6
        ' Häiriöt vähentävät ohikulkua
        If chkRemontti.Checked Then perus -= 15
        If chkKatutyot.Checked Then perus -= 12
        If chkRaitiotie.Checked Then perus -= 18
        Return Math.Max(5, Math.Min(100, perus))
    End Function

    ''' <summary>
    ''' Purchasing power comes entirely from CalcEngine, based on the type plus the large-employer
    ''' and tourist anchors. The other anchors and the risks do not enter it.
    ''' </summary>
    Private Function LaskeOstovoima() As Integer
        Return CalcEngine.LaskeOstovoima(HaeValittuSijaintiTyyppi(),
                                         chkTyonantaja.Checked, chkTuristi.Checked)
    End Function

    ''' <summary>
    ''' Each rule adds a concept on its own, so several can apply at once. Dwell 65 and power 80
    ''' give fine dining and café-restaurant. Dwell 45 and power 70, with no employer anchor and no
    ''' office type, match nothing and return the prompt text instead.
    ''' </summary>
    Private Function LaskeKonseptiSuositus(olesk As Integer, ostovoima As Integer) As String
        Dim konseptit As New List(Of String)
        If olesk >= 65 AndAlso ostovoima >= 75 Then konseptit.Add("Fine dining / à la carte")
        If olesk >= 50 Then konseptit.Add("Kahvila-ravintola")
        If chkTyonantaja.Checked OrElse HaeValittuSijaintiTyyppi() = "toimisto" Then konseptit.Add("Lounasravintola")
        If chkTerassi.Checked AndAlso olesk >= 50 Then konseptit.Add("Terassiravintola (kesä)")
        If ostovoima < 60 Then konseptit.Add("Edullinen pikaruoka / take away")

        If konseptit.Count = 0 Then Return "Valitse enemmän tietoja tarkemman suosituksen saamiseksi"
        ' The lines are joined with line feeds and indented bullets to fit the multi-line
        ' suggestion label.
        Return String.Join(vbLf, konseptit.Select(Function(s) "  • " & s))
    End Function

    ''' <summary>
    ''' Builds seasonal notes from the type and the anchors. The same list feeds both the timeline
    ''' tooltip and the dialog, and an empty list switches the tooltip to its default text.
    ''' </summary>
    Private Function KausiHuomiot() As List(Of String)
        Dim h As New List(Of String)
        Select Case HaeValittuSijaintiTyyppi()
            Case "toimisto" : h.Add("Kesäkuukaudet ja lomat: myynti voi pudota 40–60 %")
        End Select
        If chkTeatteri.Checked OrElse chkKeikkapaikka.Checked Then
            h.Add("Kesä: ankkurit lomalla — asiakasmäärä laskee selvästi")
        End If
        If chkYliopisto.Checked Then h.Add("Kesä–heinäkuu: yliopisto kiinni — lounasmyynti putoaa")

        If chkJoulumarkkinat.Checked Then
            h.Add("Joulumarkkinat: marraskuu +0,10 ja joulukuu +0,20 — varaa henkilöstö ja hankinnat ajoissa")
        End If

        If chkUrheiluareena.Checked Then
            h.Add("Urheiluareena: syys–huhtikuu +0,06 — kysyntä keskittyy ottelu- ja tapahtumapäiviin")
        End If
        Return h
    End Function

    ''' <summary>
    ''' Returns the tag of the checked type button. With none checked it falls back to city centre,
    ''' so the calculations still run even while EiSijaintiaValittu reports that nothing is chosen.
    ''' </summary>
    Private Function HaeValittuSijaintiTyyppi() As String
        For Each c As Control In grpSijaintityyppi.Controls
            If TypeOf c Is RadioButton AndAlso CType(c, RadioButton).Checked Then
                Return CType(c, RadioButton).Tag.ToString()
            End If
        Next
        Return "kantakaupunki"
    End Function

    ''' <summary>
    ''' Creates a new object on every call from the current control values, so the snapshots stored
    ''' in the draft or in _sijainti are not altered by later edits on the form.
    ''' </summary>
    Private Function KoostaProfiili() As CalcEngine.SijaintiProfiili
        Return New CalcEngine.SijaintiProfiili With {
            .Tyyppi = HaeValittuSijaintiTyyppi(),
            .OleskeluPotentiaali = trkOlesk.Value,
            .AnkkuriTeatteri = chkTeatteri.Checked,
            .AnkkuriKeikkapaikka = chkKeikkapaikka.Checked,
            .AnkkuriYliopisto = chkYliopisto.Checked,
            .AnkkuriTyonantaja = chkTyonantaja.Checked,
            .AnkkuriTuristi = chkTuristi.Checked,
            .AnkkuriTerassi = chkTerassi.Checked,
            .AnkkuriJoulumarkkinat = chkJoulumarkkinat.Checked,
            .AnkkuriUrheiluareena = chkUrheiluareena.Checked,
            .HairioRemontti = chkRemontti.Checked,
            .HairioKatutyot = chkKatutyot.Checked,
            .HairioAnkkuriSuljettu = chkAnkkuriSuljettu.Checked,
            .HairioKilpailija = chkKilpailija.Checked,
            .HairioRaitiotie = chkRaitiotie.Checked
        }
    End Function

    ''' <summary>
    ''' This is true only when none of the five type buttons is checked. The Next button uses it to
    ''' block moving on.
    ''' </summary>
    Private Function EiSijaintiaValittu() As Boolean
        For Each c As Control In grpSijaintityyppi.Controls
            If TypeOf c Is RadioButton AndAlso CType(c, RadioButton).Checked Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' When the application itself is exiting, the visible-form check is skipped. For every other
    ''' close reason, SuljeJosEiNakyviaLomakkeita receives this form.
    ''' </summary>
    Private Sub SijaintiForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Sulje sovellus vain, kun yksikään muu lomake ei ole näkyvissä.
        If e.CloseReason = CloseReason.ApplicationExitCall Then Exit Sub
        Sovellus.SuljeJosEiNakyviaLomakkeita(Me)
    End Sub

    Private Sub SijaintiForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
    End Sub

    ''' <summary>
    ''' LaskeJaNayta runs in the constructor, so this is set once construction finishes. It then
    ''' reflects the screen as of the last recompute or Next click.
    ''' </summary>
    Public ReadOnly Property SijaintiProfiili As CalcEngine.SijaintiProfiili
        Get
            Return _sijainti
        End Get
    End Property

    ''' <summary>
    ''' Returns the monthly estimate from the last recompute, computed with the fixed example seats
    ''' and reputation values.
    ''' </summary>
    Public ReadOnly Property LaskettuAsiakasMaara As Integer
        Get
            Return _laskettuAsiakasMaara
        End Get
    End Property

End Class
