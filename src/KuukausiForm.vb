' Runs the restaurant simulation one month at a time. The left panel collects the player's
' decisions: price factor, hourly staff, marketing, special events, self-monitoring budget and
' home delivery. The right panel shows the month's results, and the bottom bar runs the month,
' saves and opens dialogs. Game state is the PeliTila value in _peli. The decision handlers
' refresh previews and the cash forecast from it, while BtnAjaKierros_Click writes the decisions
' back, calls AjaKuukausiKierros, copies the returned KuukausiTila into _peli and its history,
' then handles events, crises and the autosave. _kierrosAjettu splits each month into a decide
' phase and a ran phase, and BtnSeuraavaKk_Click advances the month and reopens the decide phase.
Partial Public Class KuukausiForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set the first time the start-of-game licence check runs, so TarkistaAnniskeluAlussa offers
    ''' the alcohol licence from OnShown only once for this form.
    ''' </summary>
    Private _anniskeluAlkuKysytty As Boolean  ' kysyttiinkö anniskeluinvestointia pelin alussa?

    ' Viimeisin laskettu kassaennuste
    Private _ennuste As List(Of EnnusteKuukausi) = Nothing
    ''' <summary>
    ''' Twelve bar panels of the cash history strip, one per month. They are created in
    ''' AlustaKontrollit and resized and recoloured in PaivitaKassaHistoria, with index 0 holding
    ''' the oldest month shown.
    ''' </summary>
    Private _kassaHistoriaPalkit(11) As Panel
    ''' <summary>
    ''' Shared tooltip for the reputation controls and the message panel. AsetaViestiPaneeli clears
    ''' the panel's tips before each new message, so a profitability hint from an earlier message
    ''' does not stay. Delays are in milliseconds: 0.2 s before it shows, 20 s on screen.
    ''' </summary>
    Private ReadOnly _viestiVihje As New ToolTip With {.InitialDelay = 200, .AutoPopDelay = 20000}

    ' ---- Kentät ----
    Private _peli As PeliTila
    ''' <summary>
    ''' False during the decide phase and True once BtnAjaKierros_Click has run the month.
    ''' LuoTallennus, LaskeEnnuste and SeuraavaMaksettavaKierros all look one month ahead while it
    ''' is True, and BtnSeuraavaKk_Click sets it back to False.
    ''' </summary>
    Private _kierrosAjettu As Boolean = False  ' onko tämä kuukausi ajettu jo?
    ''' <summary>
    ''' Set by the bankruptcy paths (KasitteleOmaPaaomaTilanne level 3 and NaytaKonkurssianalyysi).
    ''' Once True, saving, investments, roster edits and forecast refreshes return early, and
    ''' closing no longer asks for confirmation.
    ''' </summary>
    Private _peliPaattynyt As Boolean = False  ' konkurssi tms.
    ''' <summary>
    ''' One generator per form feeds both the theme-week outcome and ArvoSomeTapahtuma, so their
    ''' draws come from the same sequence in the order the steps run.
    ''' </summary>
    Private _satunnaisGeneroija As New Random()
    ''' <summary>
    ''' Two-month marketing delay line: slot 0 holds the budget from two months back and slot 1 last
    ''' month's. Each run feeds slot 0 to the engine, moves slot 1 down and stores this month's
    ''' budget in slot 1. Example: starting from 0, 0, budgets of 500 in January and 700 in February
    ''' give January and February a delayed spend of 0 and March 500.
    ''' </summary>
    Private _markkinointiPutki(1) As Double    ' edelliset 2 kuukauden markkinointibudjetit
    ''' <summary>
    ''' Month names indexed by AktiivinenKuukausi − 1, so the active month must stay within 1..12
    ''' for PaivitaYlapalkki to find a name.
    ''' </summary>
    Private ReadOnly _kuukaudet() As String = {
        "Tammikuu", "Helmikuu", "Maaliskuu", "Huhtikuu",
        "Toukokuu", "Kesäkuu", "Heinäkuu", "Elokuu",
        "Syyskuu", "Lokakuu", "Marraskuu", "Joulukuu"}
    ''' <summary>
    ''' Tooltip on the hours field in roster mode, set by HenkilostoMuuttuiVuorolista with the
    ''' staffing and wage breakdown; it stays up for 15 s.
    ''' </summary>
    Private ReadOnly _vuoroVihje As New ToolTip With {.AutoPopDelay = 15000}
    ''' <summary>
    ''' Alarm level of the previous run month. KasitteleHalytysTaso reads it before overwriting it,
    ''' so the level-1 warning box appears when the level first reaches 1 or the month made a loss,
    ''' not every month the cash stays low.
    ''' </summary>
    Private _edellinenHalytysTaso As Integer = 0  ' varoitustason muutoksen seuraamiseen
    ''' <summary>
    ''' Set after the player answers Yes to closing, so any later FormClosing for this form skips
    ''' the question.
    ''' </summary>
    Private _sulkeminenVahvistettu As Boolean = False

    ' ---- Muodostin ----
    Public Sub New(peli As PeliTila)
        InitializeComponent()
        ' Automatic scaling is turned off after InitializeComponent so the absolute pixel
        ' positions and sizes set in AlustaLomake and AlustaKontrollit are used exactly as
        ' written.
        Me.AutoScaleMode =
            Windows.Forms.AutoScaleMode.None

        ' This constructor leaves the marketing pipeline at 0, 0; the second constructor fills it
        ' before calling the same Alusta.
        Alusta(peli)
    End Sub
    ''' <summary>
    ''' Order matters here. The window and every control must exist before the header, result panel,
    ''' help message and forecast are filled, because those calls write straight into the labels
    ''' built by AlustaKontrollit.
    ''' </summary>
    Private Sub Alusta(peli As PeliTila)
        _peli = peli
        AlustaLomake()
        AlustaKontrollit()
        PaivitaYlapalkki()
        PaivitaTulosPaneeli()
        NaytaOhjeViesti()
        ' Autosaves as soon as the month opens, so the saved game matches the month now on screen
        ' before any decision is made.
        PeliTallennus.AutomaattiTallenna(LuoTallennus(), Me)
        ' Palvelutasoarvio ja tuntisuositus ajan tasalle
        HenkilostoMuuttui(Nothing, EventArgs.Empty)
        PaivitaKuljetusRyhma()
        PaivitaOmavalvontaVinkki()
    End Sub

    ''' <summary>
    ''' Sets the title, icon and starting size 1100 × 875 with a minimum of 1000 × 760, centred on
    ''' screen, before Sovellus.SovitaNaytolle is called with the form.
    ''' </summary>
    Private Sub AlustaLomake()
        Me.Text = "RavintolaSimulaatio 2026 — Kuukausikierros"
        Kuvakkeet.AsetaIkoni(Me)
        Me.Size = New Drawing.Size(1100, 875)
        Me.MinimumSize = New Drawing.Size(1000, 760)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Drawing.Color.FromArgb(242, 242, 238)
        Me.Font = New Drawing.Font("Segoe UI", 9)
        Sovellus.SovitaNaytolle(Me, True)
    End Sub

    ' ============================================================
    ' KONTROLLIEN ALUSTUS
    ' ============================================================
    Private Sub AlustaKontrollit()
        ' ---- Yläpalkki ----
        pnlYla = New Panel With {.Dock = DockStyle.Top, .Height = 80, .BackColor = Drawing.Color.FromArgb(30, 40, 60)}
        ' Builds every control in code with absolute pixel positions: the top bar, the left
        ' decision panel with six numbered groups, the right result panel and the bottom bar. The
        ' Designer fields such as lblKassaArvo and prgMaine are assigned here, so no update method
        ' that reads them may run before this method.
        lblRavintolanNimi = New Label With {.Text = _peli.Perustiedot.Nimi, .Font = New Drawing.Font("Segoe UI", 14, Drawing.FontStyle.Bold),
            .ForeColor = Drawing.Color.White, .AutoSize = True, .Location = New Drawing.Point(16, 10)}
        lblVuosiKk = New Label With {.Text = "Vuosi 1 / Tammikuu", .Font = New Drawing.Font("Segoe UI", 11),
            .ForeColor = Drawing.Color.FromArgb(180, 200, 240), .AutoSize = True, .Location = New Drawing.Point(16, 38)}
        ' Progress runs over 60 months, five years of twelve; PaivitaYlapalkki sets it to the
        ' number of months already completed.
        prgVuosiEdistys = New ProgressBar With {.Location = New Drawing.Point(400, 28), .Size = New Drawing.Size(300, 14),
            .Minimum = 0, .Maximum = 60, .Value = 0}
        Dim lblEdistyminen As New Label With {.Text = "Edistyminen:", .Location = New Drawing.Point(310, 28), .AutoSize = True,
            .ForeColor = Drawing.Color.FromArgb(160, 180, 220), .Font = New Drawing.Font("Segoe UI", 8)}
        lblKassaTilanne = New Label With {.Text = "Kassa: — €", .Font = New Drawing.Font("Segoe UI", 10, Drawing.FontStyle.Bold),
            .ForeColor = Drawing.Color.FromArgb(120, 220, 140), .AutoSize = True, .Location = New Drawing.Point(720, 10)}
        lblMaineTilanne = New Label With {.Text = "Maine: — / 100", .Font = New Drawing.Font("Segoe UI", 9),
            .ForeColor = Drawing.Color.FromArgb(180, 200, 240), .AutoSize = True, .Location = New Drawing.Point(720, 34)}
        lblOmaPaaomaTilanne = New Label With {.Text = "Oma pääoma: — €", .Font = New Drawing.Font("Segoe UI", 9, Drawing.FontStyle.Bold),
            .ForeColor = Drawing.Color.FromArgb(120, 220, 140), .AutoSize = True, .Location = New Drawing.Point(720, 56)}
        ' The scorecard button is visible only when the game already holds scorecards;
        ' BtnAjaKierros_Click checks this again after updating them in month 12.
        btnTuloskortit = New Button With {
            .Text = "📊 Tuloskortit…",
            .Size = New Drawing.Size(140, 26),
            .Location = New Drawing.Point(560, 48),
            .BackColor = Drawing.Color.FromArgb(40, 60, 110),
            .ForeColor = Drawing.Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Drawing.Font("Segoe UI", 8.5F),
            .Cursor = Cursors.Hand,
            .Visible = _peli.Tuloskortit IsNot Nothing AndAlso _peli.Tuloskortit.Length > 0}
        btnTuloskortit.FlatAppearance.BorderColor = Drawing.Color.FromArgb(90, 110, 160)
        AddHandler btnTuloskortit.Click, Sub(s, e) BalancedScorecardForm.Avaa(Me, _peli, 0, False, True)
        pnlYla.Controls.AddRange(New Control() {lblRavintolanNimi, lblVuosiKk, lblEdistyminen, prgVuosiEdistys,
                                                lblKassaTilanne, lblMaineTilanne, lblOmaPaaomaTilanne, btnTuloskortit})
        Controls.Add(pnlYla)

        ' ---- Päätökset (vasen paneeli) ----
        Dim pnlPaatokset As New Panel With {.Location = New Drawing.Point(10, 90), .Size = New Drawing.Size(500, 680), .AutoScroll = True}

        ' 1. Hinnoittelu
        grpHinta = New GroupBox With {.Text = "1. Hinnoittelu", .Location = New Drawing.Point(8, 8), .Size = New Drawing.Size(482, 110),
            .Font = New Drawing.Font("Segoe UI", 9, Drawing.FontStyle.Bold)}
        Dim lblHintaOtsikko As New Label With {.Text = "Hintakerroin (normaali = 1.00):", .Location = New Drawing.Point(12, 22),
            .AutoSize = True, .Font = New Drawing.Font("Segoe UI", 8.5F)}
        ' The slider works in hundredths: 70..130 maps to a price factor of 0.70..1.30, with 100
        ' as the normal price; HintaMuuttui and BtnAjaKierros_Click both divide by 100.
        trkHintaKerroin = New TrackBar With {.Location = New Drawing.Point(12, 40), .Size = New Drawing.Size(300, 36),
            .Minimum = 70, .Maximum = 130, .Value = 100, .TickFrequency = 5, .SmallChange = 1, .LargeChange = 5}
        ' Each slider move refreshes the demand preview, the reputation tooltip and the cash
        ' forecast through HintaMuuttui.
        AddHandler trkHintaKerroin.ValueChanged, AddressOf HintaMuuttui
        lblHintaKerroinArvo = New Label With {.Location = New Drawing.Point(320, 44), .Size = New Drawing.Size(60, 22),
            .Font = New Drawing.Font("Segoe UI", 12, Drawing.FontStyle.Bold), .ForeColor = Drawing.Color.FromArgb(30, 40, 80), .Text = "1.00×"}
        lblHintaVaikutus = New Label With {.Location = New Drawing.Point(12, 82), .Size = New Drawing.Size(460, 16),
            .Font = New Drawing.Font("Segoe UI", 8, Drawing.FontStyle.Italic), .ForeColor = Drawing.Color.DimGray,
            .Text = "Normaali hinta — ei muutosta asiakasmäärässä"}
        grpHinta.Controls.AddRange(New Control() {lblHintaOtsikko, trkHintaKerroin, lblHintaKerroinArvo, lblHintaVaikutus})

        ' 2. Henkilöstö
        grpHenkilosto = New GroupBox With {.Text = "2. Henkilöstö tällä kuulla", .Location = New Drawing.Point(8, 126), .Size = New Drawing.Size(482, 110),
            .Font = New Drawing.Font("Segoe UI", 9, Drawing.FontStyle.Bold)}
        Dim lblTuntiOtsikko As New Label With {.Text = "Tuntityöntekijät (€/kk):", .Location = New Drawing.Point(12, 24),
            .AutoSize = True, .Font = New Drawing.Font("Segoe UI", 8.5F)}
        ' In euro mode the field holds hourly wages per month. The saved TuntityontekijatKk must
        ' lie within 0..60000, because setting NumericUpDown.Value outside Minimum..Maximum
        ' throws.
        nudTuntityontekijat = New NumericUpDown With {.Location = New Drawing.Point(200, 21), .Size = New Drawing.Size(100, 22),
            .Minimum = 0, .Maximum = 60000, .Increment = 250, .Value = CDec(_peli.Perustiedot.TuntityontekijatKk),
            .ThousandsSeparator = True, .Font = New Drawing.Font("Segoe UI", 9)}
        ' Attached before the roster branch below, so setting Value there already runs
        ' HenkilostoMuuttui during construction. The methods it reaches test later-built controls
        ' such as lblEnnuste for Nothing.
        AddHandler nudTuntityontekijat.ValueChanged, AddressOf HenkilostoMuuttui
        Dim lblTuntiYksikko As New Label With {.Text = "€", .Location = New Drawing.Point(308, 24), .AutoSize = True, .ForeColor = Drawing.Color.DimGray}
        lblTuntiSuositus = New Label With {.Location = New Drawing.Point(324, 24), .Size = New Drawing.Size(150, 16),
            .Font = New Drawing.Font("Segoe UI", 8), .ForeColor = Drawing.Color.FromArgb(60, 90, 140), .Text = ""}
        Dim lblPalvelutasoOtsikko As New Label With {.Text = "Arvioitu palvelutaso:", .Location = New Drawing.Point(12, 54),
            .AutoSize = True, .Font = New Drawing.Font("Segoe UI", 8)}
        prgPalvelutaso = New ProgressBar With {.Location = New Drawing.Point(140, 54), .Size = New Drawing.Size(220, 14),
            .Minimum = 0, .Maximum = 100, .Value = 75}
        lblPalvelutasoArvio = New Label With {.Location = New Drawing.Point(368, 52), .Size = New Drawing.Size(100, 16),
            .Font = New Drawing.Font("Segoe UI", 8), .ForeColor = Drawing.Color.DimGray, .Text = "75 / 100"}
        Dim lblHenkilostoOhje As New Label With {.Location = New Drawing.Point(12, 78), .Size = New Drawing.Size(460, 26),
            .Font = New Drawing.Font("Segoe UI", 7.5F, Drawing.FontStyle.Italic), .ForeColor = Drawing.Color.DimGray,
            .Text = "Syötä tuntityön palkkasumma ilman sivukuluja (sivukulut 34 % lisätään automaattisesti)." & vbLf &
                    "Matala palvelutaso → hitaampi kierto, asiakkaita menetetään → maine kärsii viiveellä."}
        grpHenkilosto.Controls.AddRange(New Control() {lblTuntiOtsikko, nudTuntityontekijat, lblTuntiYksikko, lblTuntiSuositus,
                                                       lblPalvelutasoOtsikko, prgPalvelutaso, lblPalvelutasoArvio, lblHenkilostoOhje})
        ' In roster mode the same field switches to hours. Maximum drops to 8000 and Increment to
        ' 10 before Value is set, and the start value is the suggestion or the saved hours,
        ' rounded and clamped to 0..8000.
        If OnVuorolista Then
            lblTuntiOtsikko.Text = "Tuntityö (h/kk):"
            lblTuntiYksikko.Text = "h"
            nudTuntityontekijat.Maximum = 8000
            nudTuntityontekijat.Increment = 10
            nudTuntityontekijat.Value = CDec(Math.Max(0.0, Math.Min(8000.0, Math.Round(AlkuTuntityoTunnit()))))
            lblHenkilostoOhje.Text = "Vuorolista: vakituiset ja lomat Vuorolista…-painikkeesta, tuntityö täyttää vajeen." & vbLf &
                                     "Pullonkaularooli (keittiö, sali tai baari) ratkaisee palvelutason ja asiakasmäärän."
        End If

        ' 3. Markkinointi
        grpMarkkinointi = New GroupBox With {.Text = "3. Markkinointi tällä kuulla", .Location = New Drawing.Point(8, 244), .Size = New Drawing.Size(482, 90),
            .Font = New Drawing.Font("Segoe UI", 9, Drawing.FontStyle.Bold)}
        Dim lblMarkkinointiOtsikko As New Label With {.Text = "Markkinointibudjetti (€/kk):", .Location = New Drawing.Point(12, 24),
            .AutoSize = True, .Font = New Drawing.Font("Segoe UI", 8.5F)}
        ' Every new form starts the marketing budget at 500 €. The delayed amounts that reach
        ' demand come from _markkinointiPutki, not from this field.
        nudMarkkinointiKulu = New NumericUpDown With {.Location = New Drawing.Point(210, 21), .Size = New Drawing.Size(100, 22),
            .Minimum = 0, .Maximum = 10000, .Value = 500, .ThousandsSeparator = True, .Increment = 100,
            .Font = New Drawing.Font("Segoe UI", 9)}
        ' A marketing change only affects the forecast preview, so the handler just recomputes it.
        AddHandler nudMarkkinointiKulu.ValueChanged, AddressOf KenttaMuuttui
        Dim lblMarkkinointiYksikko As New Label With {.Text = "€", .Location = New Drawing.Point(318, 24), .AutoSize = True, .ForeColor = Drawing.Color.DimGray}
        lblMarkkinointiVaikutus = New Label With {.Location = New Drawing.Point(12, 54), .Size = New Drawing.Size(460, 30),
            .Font = New Drawing.Font("Segoe UI", 7.5F, Drawing.FontStyle.Italic), .ForeColor = Drawing.Color.DimGray,
            .Text = "Vaikutus näkyy 2 kuukauden viiveellä asiakasmäärässä." & vbLf &
                    "Markkinointi ei saa asiakasmäärää nousemaan heti — investointi tulevaisuuteen."}
        grpMarkkinointi.Controls.AddRange(New Control() {lblMarkkinointiOtsikko, nudMarkkinointiKulu, lblMarkkinointiYksikko, lblMarkkinointiVaikutus})

        ' 4. Erikoistapahtumat
        grpTapahtumat = New GroupBox With {.Text = "4. Erikoistapahtumat tällä kuulla", .Location = New Drawing.Point(8, 342), .Size = New Drawing.Size(482, 145),
            .Font = New Drawing.Font("Segoe UI", 9, Drawing.FontStyle.Bold)}
        chkTilausravintola = New CheckBox With {.Text = "Tilausravintolailta (ryhmävaraus)", .Location = New Drawing.Point(12, 24),
            .Size = New Drawing.Size(240, 18), .Font = New Drawing.Font("Segoe UI", 8.5F)}
        ' The event amount fields start disabled and are enabled only while their check box is
        ' ticked, through the two short handlers below.
        nudTilausTulo = New NumericUpDown With {.Location = New Drawing.Point(260, 22), .Size = New Drawing.Size(90, 22),
            .Minimum = 0, .Maximum = 15000, .Value = 2500, .ThousandsSeparator = True, .Enabled = False,
            .Font = New Drawing.Font("Segoe UI", 8.5F)}
        Dim lblTilausYksikko As New Label With {.Text = "€ lisätulo", .Location = New Drawing.Point(358, 24), .AutoSize = True,
            .ForeColor = Drawing.Color.DimGray, .Font = New Drawing.Font("Segoe UI", 8)}
        AddHandler chkTilausravintola.CheckedChanged, Sub(s, e) nudTilausTulo.Enabled = chkTilausravintola.Checked
        chkTeemaviikko = New CheckBox With {.Text = "Teemaviikko (kulu + mahdollinen lisämyynti)", .Location = New Drawing.Point(12, 54),
            .Size = New Drawing.Size(280, 18), .Font = New Drawing.Font("Segoe UI", 8.5F)}
        nudTeemaKulu = New NumericUpDown With {.Location = New Drawing.Point(300, 52), .Size = New Drawing.Size(90, 22),
            .Minimum = 0, .Maximum = 5000, .Value = 800, .ThousandsSeparator = True, .Enabled = False,
            .Font = New Drawing.Font("Segoe UI", 8.5F)}
        Dim lblTeemaYksikko As New Label With {.Text = "€ kulu", .Location = New Drawing.Point(398, 54), .AutoSize = True,
            .ForeColor = Drawing.Color.DimGray, .Font = New Drawing.Font("Segoe UI", 8)}
        AddHandler chkTeemaviikko.CheckedChanged, Sub(s, e) nudTeemaKulu.Enabled = chkTeemaviikko.Checked
        ' The lunch offer has no amount of its own: BtnAjaKierros_Click multiplies the price
        ' factor by 0.88 when it is ticked.
        chkLounastarjous = New CheckBox With {.Text = "Lounastarjous (hiljaiselle kaudelle — leikkaa katetta)", .Location = New Drawing.Point(12, 84),
            .Size = New Drawing.Size(460, 18), .Font = New Drawing.Font("Segoe UI", 8.5F)}
        Dim lblTapahtumaOhje As New Label With {.Location = New Drawing.Point(12, 110), .Size = New Drawing.Size(460, 26),
            .Font = New Drawing.Font("Segoe UI", 7.5F, Drawing.FontStyle.Italic), .ForeColor = Drawing.Color.DimGray,
            .Text = "Tilausravintolailta: varma tulo etukäteen, kate usein parempi kuin à la carte." & vbLf &
                    "Teemaviikko: riski vs. tuotto — voi tuoda uusia asiakkaita tai jäädä kuluksi."}
        grpTapahtumat.Controls.AddRange(New Control() {chkTilausravintola, nudTilausTulo, lblTilausYksikko, chkTeemaviikko,
                                                       nudTeemaKulu, lblTeemaYksikko, chkLounastarjous, lblTapahtumaOhje})

        ' 5. Omavalvonta ja hygienia
        grpOmavalvonta = New GroupBox With {.Text = "5. Omavalvonta ja hygienia", .Location = New Drawing.Point(8, 495), .Size = New Drawing.Size(482, 110),
            .Font = New Drawing.Font("Segoe UI", 9, Drawing.FontStyle.Bold)}
        ' Both check boxes act only in the month they are ticked: BtnAjaKierros_Click reads them
        ' before the run and BtnSeuraavaKk_Click clears them.
        chkHygieniaKierros = New CheckBox With {.Text = "Hygieniatarkastuskierros tehty (sisäinen)", .Location = New Drawing.Point(12, 22),
            .Size = New Drawing.Size(300, 18), .Font = New Drawing.Font("Segoe UI", 8.5F)}
        chkHenkilostokoulutus = New CheckBox With {.Text = "Henkilöstökoulutus (hygieniapassi, allergeenit)", .Location = New Drawing.Point(12, 46),
            .Size = New Drawing.Size(300, 18), .Font = New Drawing.Font("Segoe UI", 8.5F)}
        lblOmavalvontaEnnakointi = New Label With {.Location = New Drawing.Point(12, 72), .Size = New Drawing.Size(460, 30),
            .Font = New Drawing.Font("Segoe UI", 8, Drawing.FontStyle.Italic), .ForeColor = Drawing.Color.FromArgb(40, 100, 60),
            .Text = "Riittävä budjetti pitää hygienian ennallaan; vain hygieniakierros nostaa sitä."}
        Dim lblBudjettiOtsikko As New Label With {.Text = "Budjetti €/kk", .Location = New Drawing.Point(318, 22), .AutoSize = True,
            .Font = New Drawing.Font("Segoe UI", 8)}
        ' The saved budget is clamped to 0..20000 before it becomes Value, because an out-of-range
        ' Value would throw.
        nudOmavalvontaKk = New NumericUpDown With {.Location = New Drawing.Point(318, 42), .Size = New Drawing.Size(90, 22),
            .Minimum = 0, .Maximum = 20000, .Increment = 100, .ThousandsSeparator = True, .Font = New Drawing.Font("Segoe UI", 9),
            .Value = CDec(Math.Max(0.0, Math.Min(20000.0, _peli.Perustiedot.OmavalvontaBudjetti)))}
        ' A budget change is written straight into _peli.Perustiedot, so the forecast and the hint
        ' see it before the month runs.
        AddHandler nudOmavalvontaKk.ValueChanged, AddressOf OmavalvontaBudjettiMuuttui
        grpOmavalvonta.Controls.AddRange(New Control() {chkHygieniaKierros, chkHenkilostokoulutus, lblBudjettiOtsikko, nudOmavalvontaKk, lblOmavalvontaEnnakointi})

        ' 6. Kotiinkuljetus
        grpKuljetus = New GroupBox With {.Text = "6. Kotiinkuljetus tällä kuulla", .Location = New Drawing.Point(8, 613), .Size = New Drawing.Size(482, 112),
            .Font = New Drawing.Font("Segoe UI", 9, Drawing.FontStyle.Bold)}
        ' The initial values of the delivery controls are set before their handlers are attached
        ' further down, so building the group does not run KuljetusMuuttui or write back into
        ' _peli.
        chkKuljetus = New CheckBox With {.Text = "Kuljetus päällä", .Location = New Drawing.Point(12, 24), .Size = New Drawing.Size(120, 18),
            .Font = New Drawing.Font("Segoe UI", 8.5F), .Checked = _peli.KuljetusKaytossa}
        cmbKuljetusPaivat = New ComboBox With {.Location = New Drawing.Point(138, 21), .Size = New Drawing.Size(110, 22),
            .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Drawing.Font("Segoe UI", 8.5F)}
        cmbKuljetusPaivat.Items.AddRange(New Object() {"Kaikki päivät", "Vain ma–to", "Vain pe–su"})
        ' The stored day choice is clamped to the three list entries: 0 every day, 1 Monday to
        ' Thursday, 2 Friday to Sunday.
        cmbKuljetusPaivat.SelectedIndex = Math.Max(0, Math.Min(2, _peli.KuljetusPaivat))
        Dim lblKorotusOtsikko As New Label With {.Text = "Hinnankorotus %:", .Location = New Drawing.Point(262, 24), .AutoSize = True,
            .Font = New Drawing.Font("Segoe UI", 8.5F)}
        nudKuljetusKorotus = New NumericUpDown With {.Location = New Drawing.Point(370, 21), .Size = New Drawing.Size(60, 22),
            .Minimum = -20, .Maximum = 60, .Value = CDec(Math.Max(-20.0, Math.Min(60.0, _peli.KuljetusHinnanKorotus))),
            .Font = New Drawing.Font("Segoe UI", 8.5F)}
        lblKuljetusArvio = New Label With {.Location = New Drawing.Point(12, 50), .Size = New Drawing.Size(460, 56),
            .Font = New Drawing.Font("Segoe UI", 7.5F, Drawing.FontStyle.Italic), .ForeColor = Drawing.Color.DimGray}
        AddHandler chkKuljetus.CheckedChanged, AddressOf KuljetusMuuttui
        AddHandler cmbKuljetusPaivat.SelectedIndexChanged, AddressOf KuljetusMuuttui
        AddHandler nudKuljetusKorotus.ValueChanged, AddressOf KuljetusMuuttui
        grpKuljetus.Controls.AddRange(New Control() {chkKuljetus, cmbKuljetusPaivat, lblKorotusOtsikko, nudKuljetusKorotus, lblKuljetusArvio})

        ' The six groups stack down to y = 613 + 112 = 725 inside a 680 px tall panel, so the
        ' panel has to scroll.
        pnlPaatokset.Controls.AddRange(New Control() {grpHinta, grpHenkilosto, grpMarkkinointi, grpTapahtumat, grpOmavalvonta, grpKuljetus})
        ' AutoScroll is switched off while the horizontal scroll bar is zeroed and hidden, then
        ' switched on again, which leaves the panel with vertical scrolling only.
        pnlPaatokset.AutoScroll = False
        pnlPaatokset.HorizontalScroll.Maximum = 0
        pnlPaatokset.HorizontalScroll.Visible = False
        pnlPaatokset.AutoScroll = True
        Controls.Add(pnlPaatokset)

        ' ---- Tulospaneeli (oikea) ----
        pnlTulos = New Panel With {.Location = New Drawing.Point(518, 90), .Size = New Drawing.Size(560, 680),
            .BackColor = Drawing.Color.White, .BorderStyle = BorderStyle.FixedSingle}
        Dim pnlTulosOtsikko As New Panel With {.Dock = DockStyle.Top, .Height = 44, .BackColor = Drawing.Color.FromArgb(30, 40, 60)}
        Dim lblTulosOtsikko As New Label With {.Text = "Kuukauden tulos", .Font = New Drawing.Font("Segoe UI", 11, Drawing.FontStyle.Bold),
            .ForeColor = Drawing.Color.White, .AutoSize = True, .Location = New Drawing.Point(12, 11)}
        pnlTulosOtsikko.Controls.Add(lblTulosOtsikko)
        pnlTulos.Controls.Add(pnlTulosOtsikko)

        ' Each card's Avain is used twice: in the panel and label Tags, and in the Select Case
        ' below that binds the value label to its field such as lblKassaArvo. Adding a card needs
        ' a tuple here and a case there, and the loop bound 7 assumes exactly eight cards.
        Dim kortit As (Otsikko As String, Avain As String, Tausta As Drawing.Color, Vari As Drawing.Color)() = {
            ("Asiakkaita / kk", "as", Drawing.Color.FromArgb(240, 244, 255), Drawing.Color.FromArgb(30, 40, 100)),
            ("Myynti (sis. ALV)", "myynti", Drawing.Color.FromArgb(240, 250, 245), Drawing.Color.FromArgb(20, 80, 40)),
            ("Liikevaihto (alv 0%)", "lv", Drawing.Color.FromArgb(235, 245, 255), Drawing.Color.FromArgb(20, 60, 120)),
            ("Myyntikate", "kate", Drawing.Color.FromArgb(235, 255, 240), Drawing.Color.FromArgb(20, 100, 50)),
            ("Kulut yhteensä", "kulut", Drawing.Color.FromArgb(255, 245, 235), Drawing.Color.FromArgb(120, 60, 20)),
            ("Kuukausitulos", "tulos", Drawing.Color.FromArgb(245, 235, 255), Drawing.Color.FromArgb(60, 20, 100)),
            ("Kassa nyt", "kassa", Drawing.Color.FromArgb(240, 255, 245), Drawing.Color.FromArgb(20, 100, 50)),
            ("Kassa edellinen kk", "kassaed", Drawing.Color.FromArgb(248, 248, 248), Drawing.Color.DimGray)}
        ' Cards fill a two-column grid: even indexes at x = 10, odd ones at x = 284, with y
        ' growing by 72 after each odd card. Eight cards leave y = 54 + 4 × 72 = 342, which places
        ' every panel below.
        Dim x = 10
        Dim y = 54
        For i = 0 To 7
            Dim kortti = kortit(i)
            Dim pnlKortti As New Panel With {.Location = New Drawing.Point(x, y), .Size = New Drawing.Size(262, 62),
                .BackColor = kortti.Tausta, .BorderStyle = BorderStyle.FixedSingle, .Tag = "kortti_" & kortti.Avain}
            Dim lblKorttiOtsikko As New Label With {.Text = kortti.Otsikko, .Location = New Drawing.Point(8, 6), .Size = New Drawing.Size(245, 14),
                .Font = New Drawing.Font("Segoe UI", 7.5F), .ForeColor = Drawing.Color.DimGray}
            Dim lblKorttiArvo As New Label With {.Text = "—", .Location = New Drawing.Point(8, 24), .Size = New Drawing.Size(245, 28),
                .Font = New Drawing.Font("Segoe UI", 15, Drawing.FontStyle.Bold), .ForeColor = kortti.Vari, .Tag = "arvo_" & kortti.Avain}
            pnlKortti.Controls.AddRange(New Control() {lblKorttiOtsikko, lblKorttiArvo})
            pnlTulos.Controls.Add(pnlKortti)
            Select Case kortti.Avain
                Case "as" : lblAsiakasMaaraArvo = lblKorttiArvo
                Case "myynti" : lblMyyntiArvo = lblKorttiArvo
                Case "lv" : lblLVArvo = lblKorttiArvo
                Case "kate" : lblKateArvo = lblKorttiArvo
                Case "kulut" : lblKuluArvo = lblKorttiArvo
                Case "tulos" : lblTulosArvo = lblKorttiArvo
                Case "kassa" : lblKassaArvo = lblKorttiArvo
                Case "kassaed" : lblKassaEdArvo = lblKorttiArvo
            End Select
            If i Mod 2 = 0 Then
                x = 284
            Else
                x = 10
                y += 72
            End If
        Next

        ' The waste and payables panels sit side by side under the grid, at y = 346 with eight
        ' cards.
        Dim pnlHavikki As New Panel With {.Location = New Drawing.Point(10, y + 4), .Size = New Drawing.Size(262, 46),
            .BackColor = Drawing.Color.FromArgb(255, 250, 235), .BorderStyle = BorderStyle.FixedSingle}
        Dim lblHavikkiOtsikko As New Label With {.Text = "Hävikki tällä kuulla", .Location = New Drawing.Point(8, 5), .Size = New Drawing.Size(245, 13),
            .Font = New Drawing.Font("Segoe UI", 7.5F), .ForeColor = Drawing.Color.DimGray}
        lblHavikkiArvo = New Label With {.Text = "—", .Location = New Drawing.Point(8, 20), .Size = New Drawing.Size(245, 20),
            .Font = New Drawing.Font("Segoe UI", 11, Drawing.FontStyle.Bold), .ForeColor = Drawing.Color.FromArgb(120, 70, 0)}
        pnlHavikki.Controls.AddRange(New Control() {lblHavikkiOtsikko, lblHavikkiArvo})
        pnlTulos.Controls.Add(pnlHavikki)

        Dim pnlOstovelat As New Panel With {.Location = New Drawing.Point(284, y + 4), .Size = New Drawing.Size(262, 46),
            .BackColor = Drawing.Color.FromArgb(245, 240, 255), .BorderStyle = BorderStyle.FixedSingle}
        Dim lblOstovelatOtsikko As New Label With {.Text = "Ostovelkojen kiertoaika", .Location = New Drawing.Point(8, 5), .Size = New Drawing.Size(245, 13),
            .Font = New Drawing.Font("Segoe UI", 7.5F), .ForeColor = Drawing.Color.DimGray}
        lblOstovelkiKiertoArvo = New Label With {.Text = "—", .Location = New Drawing.Point(8, 20), .Size = New Drawing.Size(245, 20),
            .Font = New Drawing.Font("Segoe UI", 11, Drawing.FontStyle.Bold), .ForeColor = Drawing.Color.FromArgb(60, 40, 100)}
        pnlOstovelat.Controls.AddRange(New Control() {lblOstovelatOtsikko, lblOstovelkiKiertoArvo})
        pnlTulos.Controls.Add(pnlOstovelat)

        ' Every later block is placed relative to the grid: hygiene at y + 58 = 400, history title
        ' at 440, bars at 456 and the message panel at 502, ending at 567 above the fixed notice
        ' at 585.
        Dim hygieniaY = y + 58
        pnlHygienia = New Panel With {.Location = New Drawing.Point(10, hygieniaY), .Size = New Drawing.Size(240, 32),
            .BackColor = Drawing.Color.FromArgb(240, 255, 240), .BorderStyle = BorderStyle.FixedSingle}
        Dim lblOmavalvontaOtsikko As New Label With {.Text = "Omavalvonta:", .Location = New Drawing.Point(8, 8), .AutoSize = True,
            .Font = New Drawing.Font("Segoe UI", 8)}
        ' The hygiene rating shows an image when Kuvakkeet.TahtiKuvake returns one; otherwise
        ' AsetaHygieniaTaso hides the picture and shows this text label in the same place.
        picHygieniaKuvake = New PictureBox With {.Location = New Drawing.Point(92, 3), .Size = New Drawing.Size(26, 26),
            .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Drawing.Color.Transparent}
        lblHygieniaKuvake = New Label With {.Text = "★★★★", .Location = New Drawing.Point(92, 6), .AutoSize = True, .Visible = False,
            .Font = New Drawing.Font("Segoe UI", 11)}
        lblHygieniaSelite = New Label With {.Text = "Priima", .Location = New Drawing.Point(122, 9), .Size = New Drawing.Size(130, 14),
            .Font = New Drawing.Font("Segoe UI", 8, Drawing.FontStyle.Bold), .ForeColor = Drawing.Color.FromArgb(30, 120, 50)}
        pnlHygienia.Controls.AddRange(New Control() {lblOmavalvontaOtsikko, picHygieniaKuvake, lblHygieniaKuvake, lblHygieniaSelite})
        pnlTulos.Controls.Add(pnlHygienia)

        Dim lblMaineOtsikko As New Label With {.Text = "Maine-indeksi:", .Location = New Drawing.Point(264, hygieniaY + 2), .Size = New Drawing.Size(100, 14),
            .Font = New Drawing.Font("Segoe UI", 8), .ForeColor = Drawing.Color.DimGray}
        prgMaine = New ProgressBar With {.Location = New Drawing.Point(264, hygieniaY + 16), .Size = New Drawing.Size(200, 14),
            .Minimum = 0, .Maximum = 100, .Value = 70}
        lblMaineArvo = New Label With {.Location = New Drawing.Point(472, hygieniaY + 14), .Size = New Drawing.Size(84, 16),
            .Font = New Drawing.Font("Segoe UI", 8, Drawing.FontStyle.Bold), .Text = "70 / 100"}
        pnlTulos.Controls.AddRange(New Control() {lblMaineOtsikko, prgMaine, lblMaineArvo})

        Dim historiaY = hygieniaY + 40
        Dim lblKassaHistoriaOtsikko As New Label With {.Text = "Kassahistoria (viime 12 kk):", .Location = New Drawing.Point(10, historiaY),
            .Size = New Drawing.Size(160, 14), .Font = New Drawing.Font("Segoe UI", 8), .ForeColor = Drawing.Color.DimGray}
        pnlTulos.Controls.Add(lblKassaHistoriaOtsikko)
        lblEnnuste = New Label With {.Text = "", .Location = New Drawing.Point(170, historiaY), .Size = New Drawing.Size(368, 14),
            .Font = New Drawing.Font("Segoe UI", 8, Drawing.FontStyle.Bold), .ForeColor = Drawing.Color.FromArgb(30, 80, 150),
            .TextAlign = Drawing.ContentAlignment.TopRight, .Cursor = Cursors.Hand}
        ' Clicking the forecast line opens the same timeline dialog as the Aikajana… button.
        AddHandler lblEnnuste.Click, AddressOf BtnAikajana_Click
        pnlTulos.Controls.Add(lblEnnuste)
        pnlKassaHistoria = New Panel With {.Location = New Drawing.Point(10, historiaY + 16), .Size = New Drawing.Size(528, 40),
            .BackColor = Drawing.Color.FromArgb(248, 248, 248), .BorderStyle = BorderStyle.FixedSingle}
        ' Twelve bars 38 px wide at a 44 px step: the last starts at 4 + 11 × 44 = 488 and ends at
        ' 526, inside the 528 px strip. Each starts 30 px tall and gray until PaivitaKassaHistoria
        ' sizes it.
        For i = 0 To 11
            Dim palkki As New Panel With {.Location = New Drawing.Point(4 + i * 44, 4), .Size = New Drawing.Size(38, 30),
                .BackColor = Drawing.Color.FromArgb(200, 200, 200)}
            pnlKassaHistoria.Controls.Add(palkki)
            _kassaHistoriaPalkit(i) = palkki
        Next
        pnlTulos.Controls.Add(pnlKassaHistoria)

        Dim viestiY = historiaY + 62
        pnlViesti = New Panel With {.Location = New Drawing.Point(10, viestiY), .Size = New Drawing.Size(534, 65),
            .BackColor = Drawing.Color.FromArgb(240, 248, 255), .BorderStyle = BorderStyle.FixedSingle}
        lblViestiOtsikko = New Label With {.Text = "Ohje", .Location = New Drawing.Point(8, 5), .Size = New Drawing.Size(515, 14),
            .Font = New Drawing.Font("Segoe UI", 8, Drawing.FontStyle.Bold), .ForeColor = Drawing.Color.FromArgb(30, 60, 120)}
        lblViestiTeksti = New Label With {.Location = New Drawing.Point(8, 20), .Size = New Drawing.Size(515, 41),
            .Font = New Drawing.Font("Segoe UI", 8), .ForeColor = Drawing.Color.FromArgb(40, 40, 80), .Text = ""}
        pnlViesti.Controls.AddRange(New Control() {lblViestiOtsikko, lblViestiTeksti})
        pnlTulos.Controls.Add(pnlViesti)

        Dim lblOivaHuomautus As New Label With {
            .Text = "Simuloitu omavalvonnan seuranta — ei virallinen Oiva-raportti. Oiva on Ruokaviraston koordinoima valtakunnallinen elintarvikevalvonnan julkistamisjärjestelmä. Tämä ohjelma ei ole yhteydessä siihen eivätkä viranomaiset ole mukana sen kehityksessä.",
            .Location = New Drawing.Point(10, 585), .Size = New Drawing.Size(534, 42),
            .Font = New Drawing.Font("Segoe UI", 7.5F), .ForeColor = Drawing.Color.FromArgb(120, 125, 135), .BackColor = Drawing.Color.Transparent}
        pnlTulos.Controls.Add(lblOivaHuomautus)
        ' The delivery result line stays hidden until NaytaKuljetusTulos receives a month that had
        ' delivery orders.
        lblKuljetusTulos = New Label With {.Text = "", .Location = New Drawing.Point(10, 630), .Size = New Drawing.Size(534, 44),
            .Font = New Drawing.Font("Segoe UI", 8), .ForeColor = Drawing.Color.FromArgb(110, 70, 10),
            .BackColor = Drawing.Color.FromArgb(255, 248, 232), .Visible = False}
        pnlTulos.Controls.Add(lblKuljetusTulos)
        Controls.Add(pnlTulos)

        ' ---- Alapalkki ----
        Dim pnlAla As New Panel With {.Dock = DockStyle.Bottom, .Height = 58, .BackColor = Drawing.Color.FromArgb(30, 40, 60)}
        lblOhje = New Label With {.Text = "Tee päätöksesi vasemmalla ja paina 'Aja kuukausi' kun olet valmis.",
            .Location = New Drawing.Point(12, 20), .AutoSize = True, .Font = New Drawing.Font("Segoe UI", 9),
            .ForeColor = Drawing.Color.FromArgb(160, 180, 220)}
        ' The run button sits at x = 700. The next-month button added after a run takes the same
        ' spot and is brought to the front over it.
        btnAjaKierros = New Button With {
            .Text = "▶  Aja kuukausi",
            .Size = New Drawing.Size(180, 38),
            .Location = New Drawing.Point(700, 10),
            .BackColor = Drawing.Color.FromArgb(40, 140, 70),
            .ForeColor = Drawing.Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Drawing.Font("Segoe UI", 10, Drawing.FontStyle.Bold)}
        AddHandler btnAjaKierros.Click, AddressOf BtnAjaKierros_Click
        ' The yearly summary stays disabled until month 12 has been run.
        btnYhteenveto = New Button With {
            .Text = "Vuosiyhteenveto →",
            .Size = New Drawing.Size(160, 38),
            .Location = New Drawing.Point(890, 10),
            .BackColor = Drawing.Color.FromArgb(80, 60, 120),
            .ForeColor = Drawing.Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Drawing.Font("Segoe UI", 9, Drawing.FontStyle.Bold),
            .Enabled = False}
        AddHandler btnYhteenveto.Click, AddressOf BtnYhteenveto_Click
        Dim btnTallenna As New Button With {
            .Text = "Tallenna peli…",
            .Size = New Drawing.Size(130, 38),
            .Location = New Drawing.Point(560, 10),
            .BackColor = Drawing.Color.FromArgb(55, 70, 95),
            .ForeColor = Drawing.Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Drawing.Font("Segoe UI", 9)}
        AddHandler btnTallenna.Click, AddressOf BtnTallenna_Click
        Dim btnAikajana As New Button With {
            .Text = "Aikajana…",
            .Size = New Drawing.Size(110, 38),
            .Location = New Drawing.Point(440, 10),
            .BackColor = Drawing.Color.FromArgb(40, 60, 95),
            .ForeColor = Drawing.Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Drawing.Font("Segoe UI", 9)}
        AddHandler btnAikajana.Click, AddressOf BtnAikajana_Click
        Dim btnInvestoinnit As New Button With {
            .Text = "Investoinnit…",
            .Size = New Drawing.Size(110, 38),
            .Location = New Drawing.Point(320, 10),
            .BackColor = Drawing.Color.FromArgb(80, 60, 120),
            .ForeColor = Drawing.Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Drawing.Font("Segoe UI", 9)}
        AddHandler btnInvestoinnit.Click, AddressOf BtnInvestoinnit_Click
        ' The roster button is built in both modes but is visible only when OnVuorolista is True.
        Dim btnVuorolista As New Button With {
            .Text = "Vuorolista…",
            .Size = New Drawing.Size(110, 38),
            .Location = New Drawing.Point(200, 10),
            .BackColor = Drawing.Color.FromArgb(20, 95, 110),
            .ForeColor = Drawing.Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Drawing.Font("Segoe UI", 9),
            .Visible = OnVuorolista}
        AddHandler btnVuorolista.Click, AddressOf BtnVuorolista_Click
        pnlAla.Controls.Add(btnVuorolista)
        ' The help label is narrowed to 185 px in roster mode so it ends at x = 197, before the
        ' roster button at x = 200. Otherwise it is 300 px wide, ending before the investments
        ' button at x = 320.
        lblOhje.AutoSize = False
        lblOhje.Size = New Drawing.Size(If(OnVuorolista, 185, 300), 40)
        If OnVuorolista Then
            lblOhje.Font = New Drawing.Font("Segoe UI", 7.5F)
        End If
        lblOhje.Location = New Drawing.Point(12, 9)
        lblOhje.TextAlign = Drawing.ContentAlignment.MiddleLeft
        ' pnlAla is the last Panel added to the form, which the next-month button code relies on
        ' when it looks up the last Panel in Controls.
        pnlAla.Controls.AddRange(New Control() {lblOhje, btnInvestoinnit, btnAikajana, btnTallenna, btnAjaKierros, btnYhteenveto})
        Controls.Add(pnlAla)
    End Sub

    ' ============================================================
    ' PÄÄTÖS-KONTROLLIEN KÄSITTELIJÄT
    ' ============================================================
    Private Sub HintaMuuttui(sender As Object, e As EventArgs)
        ' Turns the slider value into a factor, refreshes the reputation tooltip, which also
        ' depends on price, and previews the customer change at current capacity without a
        ' marketing campaign.
        Dim kerroin = trkHintaKerroin.Value / 100.0
        lblHintaKerroinArvo.Text = kerroin.ToString("N2") & "×"
        AsetaMaineVihje()

        ' Kysyntävaikutus nykyiselle kapasiteetille (ilman markkinointikampanjaa)
        Dim hintaVaikutus = LaskeHintaVaikutus(kerroin, _peli.Sijainti)
        ' kysynta is the base demand and kapasiteetti the effective capacity this month; the
        ' preview compares customers served at the new price with those served at normal price.
        Dim kysynta = LaskeKysynta(_peli.Sijainti, _peli,
            _peli.AktiivinenVuosi, _peli.AktiivinenKuukausi, False)
        Dim kapasiteetti = LaskeTehollinenKapasiteetti(
            _peli.Perustiedot, _peli.AktiivinenKuukausi,
            _peli.Palvelutaso, _peli.MaineIndeksi)
        ' Sali täyttyneenä vain jonoa riittää alennuksellakin: kysyntä ei siitä nouse
        Dim saliTaynna = (kysynta * hintaVaikutus >= kapasiteetti)

        ' Nettovaikutus asiakasmäärään: nousu estetään kapasiteettikaton kautta
        Dim vaikutusPros = (Math.Min(kysynta * hintaVaikutus, kapasiteetti) /
                            Math.Max(1.0, Math.Min(kysynta, kapasiteetti)) - 1.0) * 100.0
        ' vaikutusPros divides customers served after the change, capped by capacity, by those
        ' served at normal price, with the divisor floored at 1. Example: demand 900, multiplier
        ' 1.10 and capacity 950 give min(990, 950) / min(900, 950) − 1 = 5.6 %, shown as "+6 %".
        ' The hall also counts as full, since 990 ≥ 950.
        Dim vaikutusTeksti = If(vaikutusPros >= 0, "+", "") & vaikutusPros.ToString("N0") & " %"
        ' The full-hall note is added only for price rises, when even the changed demand still
        ' fills capacity, so the customer count does not fall.
        If saliTaynna AndAlso kerroin > 1.0 Then
            vaikutusTeksti &= " (sali täynnä, jonoa riittää)"
        End If

        Dim vaikutus As String
        ' Bands by factor: above 1.15 high, above 1.05 a rise, 0.95..1.05 normal, 0.85..0.95 a
        ' discount, below 0.85 a heavy discount. The factor label colour follows the same bands.
        ' Example: slider 112 gives 1.12, which falls in the price-rise band.
        If kerroin > 1.15 Then
            vaikutus = "Hinta korkea — asiakasmäärä " & vaikutusTeksti & " (riski asiakaskadosta)"
            lblHintaKerroinArvo.ForeColor = Drawing.Color.FromArgb(160, 40, 40)
        ElseIf kerroin > 1.05 Then
            vaikutus = "Hinnan nosto — asiakasmäärä " & vaikutusTeksti & ", kate / asiakas paranee"
            lblHintaKerroinArvo.ForeColor = Drawing.Color.FromArgb(120, 80, 0)
        ElseIf kerroin >= 0.95 Then
            vaikutus = "Normaali hinta — asiakasmäärä " & vaikutusTeksti
            lblHintaKerroinArvo.ForeColor = Drawing.Color.FromArgb(30, 40, 80)
        ElseIf kerroin >= 0.85 Then
            vaikutus = "Hinnanalennus — asiakasmäärä " & vaikutusTeksti & ", kate / asiakas laskee"
            lblHintaKerroinArvo.ForeColor = Drawing.Color.FromArgb(120, 80, 0)
        Else
            vaikutus = "Voimakas alennus — asiakasmäärä " & vaikutusTeksti & ", kate kärsii pahasti"
            lblHintaKerroinArvo.ForeColor = Drawing.Color.FromArgb(160, 40, 40)
        End If
        lblHintaVaikutus.Text = vaikutus
        ' Each decision handler ends by refreshing the cash forecast, so the forecast line
        ' reflects the current choices.
        PaivitaKassaEnnuste()
    End Sub


    ' Vuorolistatilassa tuntityö syötetään tunteina, muuten euroina.
    Private ReadOnly Property OnVuorolista() As Boolean
        Get
            ' Roster mode needs both the game flag and a roster with a full-time staff list; with
            ' either missing, the hours field stays in euros.
            Return _peli.VuorolistaKaytossa AndAlso _peli.Vuorolista.Kokoaikaiset IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Converts year and month to the engine's round number, (vuosi − 1) × 12 + kk, so year 2 month
    ''' 3 is round 15. It then asks for the suggested hourly-work hours for the estimated customer
    ''' count.
    ''' </summary>
    Private Function SuositusTunnit() As Double
        Dim vuosi = _peli.AktiivinenVuosi
        Dim kk = _peli.AktiivinenKuukausi
        Return SuositeltuTuntityoTunnit(_peli, (vuosi - 1) * 12 + kk, kk,
            ArvioiVuoroAsiakkaat(_peli, vuosi, kk))
    End Function

    ''' <summary>Tuntityötunnit kuluvalle kuulle — suositus, kunnes pelaaja säätää itse.</summary>
    Private Function AlkuTuntityoTunnit() As Double
        ' A negative saved value means the player has not chosen hours yet, and SeuraaSuositusta
        ' means the player kept the suggestion last time. In both cases the current suggestion is
        ' used; otherwise the saved hours.
        Return If(_peli.Vuorolista.TuntityoTunnit < 0 OrElse _peli.Vuorolista.SeuraaSuositusta,
                 SuositusTunnit(), _peli.Vuorolista.TuntityoTunnit)
    End Function

    ''' <summary>
    ''' Roster-mode staffing preview. It runs the shift calculation with the field's hours, then
    ''' shows the suggestion, a service estimate and a tooltip with the cost breakdown, and
    ''' refreshes the forecast.
    ''' </summary>
    Private Sub HenkilostoMuuttuiVuorolista()
        Dim vuosi = _peli.AktiivinenVuosi
        Dim kk = _peli.AktiivinenKuukausi
        Dim kierros = (vuosi - 1) * 12 + kk
        Dim asiakkaat = ArvioiVuoroAsiakkaat(_peli, vuosi, kk)
        ' LaskeVuorot receives the hours currently in the field, so every edit recomputes staffing
        ' ratio, holidays and wages from scratch.
        Dim v = LaskeVuorot(_peli, kierros, kk, asiakkaat, CDbl(nudTuntityontekijat.Value))
        ' Vakituisten lomatunnit korvataan tuntityöllä, joten kuukausi maksaa tavallista enemmän
        Dim lomaTunnitYht = v.LomaTunnit.Sum()
        ' Holiday hours turn the suggestion orange and add a note, since those hours are covered
        ' with hourly work.
        If lblTuntiSuositus IsNot Nothing Then
            lblTuntiSuositus.Text = "suositus " & SuositeltuTuntityoTunnit(_peli, kierros, kk, asiakkaat).ToString("N0") & " h" &
                                    If(lomaTunnitYht > 0, " (lomat)", "")
            lblTuntiSuositus.ForeColor = If(lomaTunnitYht > 0,
                Drawing.Color.FromArgb(170, 90, 0),
                Drawing.Color.FromArgb(60, 90, 140))
        End If
        ' Palvelutasoarvio: mitoitus ratkaisee, puuttuva esimieskattavuus vähentää enintään 8 pistettä.
        Dim palvelutaso = Math.Max(20.0, Math.Min(100.0, v.Mitoitus * 80.0) -
            8.0 * (1.0 - Math.Min(1.0, v.EsimiesKattavuus)))
        ' The estimate is staffing ratio × 80, capped at 100, minus up to 8 points when supervisor
        ' coverage is below 1, floored at 20. The shown score averages it with the current service
        ' level. Example: ratio 1.1 and coverage 0.5 give 88 − 4 = 84; with a current level of 70
        ' the score is 77, shown green.
        Dim pistemaara = CInt((0.5 * _peli.Palvelutaso + 0.5 * palvelutaso))
        ' The bar value is clamped to 0..100 because ProgressBar.Value throws outside its
        ' Minimum..Maximum.
        prgPalvelutaso.Value = Math.Max(0, Math.Min(100, pistemaara))
        lblPalvelutasoArvio.Text = pistemaara & " / 100"
        ' Colour bands: below 60 red, 60..74 amber, 75 and above green; the euro-mode path uses
        ' the same bands.
        If pistemaara < 60 Then
            lblPalvelutasoArvio.ForeColor = Drawing.Color.FromArgb(160, 40, 40)
        ElseIf pistemaara < 75 Then
            lblPalvelutasoArvio.ForeColor = Drawing.Color.FromArgb(140, 90, 0)
        Else
            lblPalvelutasoArvio.ForeColor = Drawing.Color.FromArgb(30, 100, 50)
        End If
        ' Vihje: mitoituksen ja palkkakulujen erittely
        _vuoroVihje.SetToolTip(nudTuntityontekijat,
            $"Mitoitus {v.Mitoitus:N2} (pullonkaula: {ROOLI_NIMET(v.PullonkaulaRooli).ToLower()})" &
            If(v.SaliHoitaaBaarin, " · sali hoitaa myös baarin", "") & Environment.NewLine &
            $"Tuntityö {v.TuntityoBrutto:N0} € + sivukulut · vakituiset {v.KokoaikaisetBrutto:N0} €" &
            If(v.Lomaraha > 0, $" · lomaraha {v.Lomaraha:N0} €", "") & Environment.NewLine &
            $"Palkkataso TES + {_peli.Vuorolista.Palkkataso:N0} % (vuorolista)" &
            If(_peli.HenkilostoViihtyisyys < 70,
               $" · viihtyvyys {_peli.HenkilostoViihtyisyys:N0}: poissaolot {SairausOsuus(_peli.HenkilostoViihtyisyys) * 100.0:N0} %, " &
               $"tuottavuus {Tuottavuus(_peli) * 100.0:N0} %", "") &
            If(lomaTunnitYht > 0, Environment.NewLine &
               $"Vakituisia lomilla {lomaTunnitYht:N0} h — tunnit korvataan tuntityöllä, joten kuukausi maksaa tavallista enemmän.", ""))
        ' The tooltip set above lists the bottleneck role, wages and pay level, adds absence share
        ' and productivity when wellbeing is below 70, and explains the cost of covering holidays.
        PaivitaKassaEnnuste()
    End Sub

    ''' <summary>Jos tuntityö vastasi vanhaa suositusta, siirtää sen uuteen suositukseen.
    ''' Kutsu ennen kuin suositukseen vaikuttava muutos on tehty, ja anna vanha suositus.</summary>
    Private Sub SeuraaSuositusta(vanhaSuositus As Double)
        ' Returns unless roster mode is on, the month is still open and the field is within 0.5 h
        ' of the rounded old suggestion, meaning the player had kept it. Example: an old
        ' suggestion of 412.4 rounds to 412; a field at 412 follows the new suggestion, one at 420
        ' is left alone.
        If Not OnVuorolista OrElse _kierrosAjettu OrElse
           Math.Abs(CDbl(nudTuntityontekijat.Value) - Math.Round(vanhaSuositus)) > 0.5 Then Return
        ' The new suggestion is rounded and clamped to the field's range. Setting Value runs
        ' HenkilostoMuuttui through ValueChanged.
        Dim suositus = CDec(Math.Max(0, Math.Min(CDbl(nudTuntityontekijat.Maximum),
                                      Math.Round(SuositusTunnit()))))
        If suositus <> nudTuntityontekijat.Value Then nudTuntityontekijat.Value = suositus
    End Sub

    Private Sub BtnVuorolista_Click(sender As Object, e As EventArgs)
        ' The roster dialog gets the next round to be paid, so after the run it edits the coming
        ' month.
        If _peliPaattynyt OrElse Not OnVuorolista Then Return
        Using dlg As New VuorolistaForm(_peli, SeuraavaMaksettavaKierros(), Nothing)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' The player's hours are saved before the dialog's roster replaces the stored one
                ' and restored afterwards. The old suggestion is read before the swap so
                ' SeuraaSuositusta can compare against it.
                Dim tunnitKayttaja = _peli.Vuorolista.TuntityoTunnit
                Dim suositusEnnen = SuositusTunnit()
                _peli.Vuorolista = dlg.Vuorolista  ' DialogResult.OK vain tallennuksesta → muutettu
                _peli.Vuorolista.TuntityoTunnit = tunnitKayttaja
                SeuraaSuositusta(suositusEnnen)
                HenkilostoMuuttui(Nothing, EventArgs.Empty)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Euro-mode staffing preview; roster mode hands off to HenkilostoMuuttuiVuorolista. It is also
    ''' called with a Nothing sender whenever something that affects staffing or the forecast
    ''' changes.
    ''' </summary>
    Private Sub HenkilostoMuuttui(sender As Object, e As EventArgs)
        If OnVuorolista Then
            HenkilostoMuuttuiVuorolista()
            Return
        End If
        Dim tuntiTunnit = CDbl(nudTuntityontekijat.Value)
        Dim kuukaudenNumero = _peli.AktiivinenKuukausi
        Dim kierros = (_peli.AktiivinenVuosi - 1) * 12 + kuukaudenNumero
        Dim asiakkaat = ArvioiVuoroAsiakkaat(_peli, _peli.AktiivinenVuosi, kuukaudenNumero)

        ' Mitoitus lasketaan vakituisten palkkojen ja tuntityön yhteissummasta
        Dim tuntiNyt = _peli.Perustiedot.PalkkaYhteensa + tuntiTunnit
        ' The staffing ratio comes from permanent wages plus the hourly-work euros in the field.
        ' The service estimate is ratio × 80 clamped to 20..100, with no supervisor deduction in
        ' this mode. Example: ratio 0.9 gives 72.
        Dim mitoitus = PikatilaMitoitus(_peli, kierros, kuukaudenNumero,
                                        asiakkaat, tuntiNyt)
        Dim palvelutaso = Math.Max(20.0, Math.Min(100.0, mitoitus * 80.0))
        Dim suositus = PikatilaSuositeltuTuntityo(_peli, kierros, kuukaudenNumero, asiakkaat)
        If lblTuntiSuositus IsNot Nothing Then
            ' A suggestion of zero or less means the permanent staff already covers the estimated
            ' customers.
            If suositus <= 0.0 Then
                lblTuntiSuositus.Text = "vakituinen henkilöstö riittää"
            Else
                lblTuntiSuositus.Text = "suositus n. " & suositus.ToString("N0") & " €"
            End If
        End If

        ' Averaged with the current service level as in roster mode, and coloured by the same
        ' bands.
        Dim pistemaara = CInt((0.5 * _peli.Palvelutaso + 0.5 * palvelutaso))
        prgPalvelutaso.Value = Math.Min(100, pistemaara)
        lblPalvelutasoArvio.Text = pistemaara & " / 100"

        If pistemaara < 60 Then
            lblPalvelutasoArvio.ForeColor = Drawing.Color.FromArgb(160, 40, 40)
        ElseIf pistemaara < 75 Then
            lblPalvelutasoArvio.ForeColor = Drawing.Color.FromArgb(140, 90, 0)
        Else
            lblPalvelutasoArvio.ForeColor = Drawing.Color.FromArgb(30, 100, 50)
        End If

        PaivitaKassaEnnuste()
    End Sub


    Private Sub OmavalvontaBudjettiMuuttui(sender As Object, e As EventArgs)
        ' The budget goes into the game at once rather than at run time, so the hint and the
        ' forecast below read the new value.
        _peli.Perustiedot.OmavalvontaBudjetti = CDbl(nudOmavalvontaKk.Value)

        PaivitaOmavalvontaVinkki()
        PaivitaKassaEnnuste()
    End Sub

    ' Budjetin suhde liikevaihtoon: onko budjetti riittävä pitämään/parantamaan hygieniaa?
    Private Sub PaivitaOmavalvontaVinkki()
        ' Returns until the label exists and the game has a valid month. It shows the budget as a
        ' share of estimated net turnover and states the effect of the tier from OmavalvontaTaso:
        ' 2 keeps hygiene, 1 and any other value lower it. Example: 600 € against 50 000 € reads
        ' 1.2 %.
        If lblOmavalvontaEnnakointi Is Nothing OrElse
           _peli.AktiivinenVuosi < 1 OrElse _peli.AktiivinenKuukausi < 1 Then Return
        Dim budjetti = _peli.Perustiedot.OmavalvontaBudjetti
        Dim lv = ArvioiLiikevaihtoNetto(_peli, _peli.AktiivinenVuosi,
                                        _peli.AktiivinenKuukausi)
        ' With no positive turnover the share text is left empty instead of dividing by zero.
        Dim osuusTeksti As String =
            If(lv <= 0, "", (budjetti / lv * 100.0).ToString("0.0") & " % arv. liikevaihdosta")
        Dim riittava = OmavalvontaEhdotus(lv).ToString("N0")
        Select Case OmavalvontaTaso(budjetti, lv)
            Case 1
                lblOmavalvontaEnnakointi.Text = $"~ Kohtalainen ({osuusTeksti}): hygienia {-0.5:0.0} / kk, " &
                                                $"kierros +2. Riittävä ≥ {riittava} €."
                lblOmavalvontaEnnakointi.ForeColor = Drawing.Color.FromArgb(140, 100, 0)
            Case 2
                lblOmavalvontaEnnakointi.Text = $"✓ Riittävä ({osuusTeksti}): hygienia pysyy, kierros +3."
                lblOmavalvontaEnnakointi.ForeColor = Drawing.Color.FromArgb(40, 100, 60)
            Case Else
                lblOmavalvontaEnnakointi.Text = $"⚠ Liian vähän ({osuusTeksti}): hygienia {-3.0:0} / kk, " &
                                                $"kierros +1. Riittävä ≥ {riittava} €."
                lblOmavalvontaEnnakointi.ForeColor = Drawing.Color.FromArgb(160, 60, 0)
        End Select
    End Sub

    Private Sub KenttaMuuttui(sender As Object, e As EventArgs)
        PaivitaKassaEnnuste()
    End Sub

    ''' <summary>Kuljetuksen päälle-/pois-kytkin ja -ohjaimet.</summary>
    Private Sub KuljetusMuuttui(sender As Object, e As EventArgs)
        ' With no delivery model nothing is written. Otherwise every change writes the check box,
        ' day choice and price rise into _peli at once, then refreshes the estimate and, through
        ' HenkilostoMuuttui, the forecast.
        If _peli.Kuljetus.Malli = ToimitusMalli.EiKuljetusta Then Return
        _peli.KuljetusKaytossa = chkKuljetus.Checked
        ' SelectedIndex is −1 when nothing is selected, so Max keeps the stored day choice at 0 or
        ' more.
        _peli.KuljetusPaivat = Math.Max(0, cmbKuljetusPaivat.SelectedIndex)
        _peli.KuljetusHinnanKorotus = CDbl(nudKuljetusKorotus.Value)
        cmbKuljetusPaivat.Enabled = chkKuljetus.Checked
        nudKuljetusKorotus.Enabled = chkKuljetus.Checked
        PaivitaKuljetusArvio()
        HenkilostoMuuttui(Nothing, EventArgs.Empty)  ' kassaennuste päivittyy
    End Sub

    ''' <summary>Kuljetusryhmä on käytössä vain, kun alusta on valittu vaiheessa 4. Alustan tauko
    ''' lukitsee ohjaimet.</summary>
    Private Sub PaivitaKuljetusRyhma()
        ' Three states: no delivery model disables the whole group, and a platform pause locks the
        ' three controls and shows the months left. Otherwise the day and price controls follow
        ' the check box and the estimate is redrawn.
        If grpKuljetus Is Nothing Then Return
        If _peli.Kuljetus.Malli = ToimitusMalli.EiKuljetusta Then
            grpKuljetus.Enabled = False
            lblKuljetusArvio.Text = "Kotiinkuljetusta ei valittu vaiheessa 4. Ravintola toimii pelkällä salilla."
        ElseIf _peli.KuljetusTaukoKk > 0 Then
            chkKuljetus.Enabled = False
            cmbKuljetusPaivat.Enabled = False
            nudKuljetusKorotus.Enabled = False
            lblKuljetusArvio.Text = $"Alusta lopetti toimintansa — kuljetus tauolla vielä {_peli.KuljetusTaukoKk} kk, " &
                                    "kunnes uusi sopimus on voimassa."
        Else
            chkKuljetus.Enabled = True
            cmbKuljetusPaivat.Enabled = chkKuljetus.Checked
            nudKuljetusKorotus.Enabled = chkKuljetus.Checked
            PaivitaKuljetusArvio()
        End If
    End Sub

    ''' <summary>
    ''' Estimates the month's delivery effect at the current price factor before the run.
    ''' LaskeKuljetus gets the dining-room customers as the smaller of demand and capacity, never
    ''' below 10.
    ''' </summary>
    Private Sub PaivitaKuljetusArvio()
        If lblKuljetusArvio Is Nothing Then Return
        Dim s = _peli.Kuljetus
        ' The commission shown is the base commission plus the visibility share, since both go to
        ' the platform.
        Dim alustaTeksti = ToimitusmalliNimi(s.Malli) & $" · komissio {s.KomissioProsentti + s.NakyvyysProsentti:N0} %"
        ' When delivery is not active this month only the platform line is shown, with no
        ' estimate.
        If Not KuljetusAktiivinenKuussa(_peli) Then
            lblKuljetusArvio.Text = alustaTeksti & vbLf & "Kuljetus pois päältä tässä kuussa."
            Return
        End If
        Dim vuosi = _peli.AktiivinenVuosi
        Dim kk = _peli.AktiivinenKuukausi
        Dim kenttaKysynta = LaskeKysynta(_peli.Sijainti, _peli, vuosi, kk, False)
        Dim kapasiteetti = LaskeTehollinenKapasiteetti(
            _peli.Perustiedot, kk, _peli.Palvelutaso, _peli.MaineIndeksi)
        ' Karkea esiarvio: sali täyttyy, jos kysyntä ylittää kapasiteetin
        Dim kuljetus = LaskeKuljetus(_peli, kk, Math.Max(10.0, Math.Min(kenttaKysynta, kapasiteetti)),
                                     kenttaKysynta, kapasiteetti,
                                     trkHintaKerroin.Value / 100.0, 1.0, False, False)
        ' A warning line is added when kitchen load exceeds KEITTIO_KUORMITUS_RAJA.
        lblKuljetusArvio.Text = alustaTeksti & vbLf &
            $"Arvio: n. {kuljetus.Tilaukset:N0} tilausta, salista siirtyy n. {kuljetus.SaliMenetys:N0} asiakasta, " &
            $"nettovaikutus n. {If(kuljetus.NettoEur >= 0, "+", "")}{kuljetus.NettoEur:N0} €, " &
            $"keittiö {kuljetus.KeittionKuormitus * 100.0:N0} %." &
            If(kuljetus.KeittionKuormitus > KEITTIO_KUORMITUS_RAJA, vbLf &
               "⚠ Keittiö ruuhkautuu — rajaa päiviä tai lisää henkilöstöä.", "")
    End Sub

    ''' <summary>Näyttää kuukauden kuljetustuloksen tulospaneelin alla.</summary>
    Private Sub NaytaKuljetusTulos(tila As KuukausiTila)
        ' Hidden when the month had no delivery orders. Otherwise it shows two lines of sales,
        ' commissions, kitchen labour and net effect, in green when the net is zero or more and
        ' red below.
        If lblKuljetusTulos Is Nothing Then Return
        If tila.KuljetusTilaukset <= 0 Then
            lblKuljetusTulos.Visible = False
            Return
        End If
        lblKuljetusTulos.Visible = True
        lblKuljetusTulos.Text = $" Kotiinkuljetus: {tila.KuljetusTilaukset:N0} tilausta · " &
            $"myynti {tila.KuljetusLVEur:N0} € (alv 0) · komissiot {tila.KuljetusKomissioEur:N0} € · " &
            $"keittiötyö {tila.KuljetusTyoEur:N0} € · kuljetuksen tulos {tila.KuljetusTulosEur:N0} €" &
            vbLf &
            $" Salista siirtyi {tila.KuljetusSaliMenetys:N0} asiakasta (−{tila.KuljetusSaliMenetysKateEur:N0} €) · " &
            $"NETTOVAIKUTUS {If(tila.KuljetusNettoEur >= 0, "+", "")}{tila.KuljetusNettoEur:N0} € · " &
            $"keittiö {tila.KeittionKuormitus * 100.0:N0} %"
        lblKuljetusTulos.ForeColor = If(tila.KuljetusNettoEur >= 0,
            Drawing.Color.FromArgb(30, 90, 40), Drawing.Color.FromArgb(150, 30, 30))
    End Sub

    ''' <summary>Näyttää hygienia- ja henkilöstövaroituksen kuukauden tuloksen jälkeen.</summary>
    Private Sub KasitteleHygieniaJaHenkilosto(tila As KuukausiTila)
        ' Toimintakielto: ravintola on ollut suljettuna tämän kuukauden
        If tila.Toimintakielto Then
            ' Three cases in order. A month under an operating ban shows the ban message. A ban
            ' starting now sets the ban counters and shows a dialog and message. Otherwise, unless
            ' the cash alarm is 2 or more, a critical-hygiene or understaffing warning may replace
            ' the message panel.
            AsetaViestiPaneeli("Toimintakielto — ravintola suljettuna",
                $"Kuukauden myynti 0 €, mutta vuokra, palkat ja lainat juoksevat. Korjauksiin ja " &
                $"uusintatarkastukseen kului {4000.0:N0} €. " &
                $"Maine −{15.0:N0}.",
                Drawing.Color.FromArgb(255, 225, 225),
                Drawing.Color.FromArgb(140, 20, 20))
            Return
        End If
        If tila.ToimintakieltoAlkaa Then
            ' ToimintakieltoKk = 1 makes the next month a ban month: BtnAjaKierros_Click then
            ' skips the random event and lowers the counter after that run. HygieniaHeikkoKk is
            ' reset so the three-month count starts over.
            _peli.ToimintakieltoKk = 1
            _peli.ToimintakieltojaYhteensa += 1
            _peli.HygieniaHeikkoKk = 0
            MessageBox.Show(
                "Terveystarkastaja löysi vakavia puutteita, joita ei ole korjattu." & vbLf & vbLf &
                "Hygieniaindeksi on ollut alle 30 kolme kuukautta peräkkäin. " &
                "Viranomainen määrää ravintolan suljettavaksi seuraavaksi kuukaudeksi, kunnes " &
                "puutteet on korjattu." & vbLf & vbLf &
                "Suljettuna ei ole myyntiä, mutta vuokra, palkat ja lainat on maksettava. " &
                $"Korjaukset maksavat noin {4000.0:N0} €, ja uutinen " &
                "sulkemisesta vie mainetta." & vbLf & vbLf &
                "Oppi: omavalvonnasta säästäminen tulee lopulta kalliimmaksi kuin itse omavalvonta.",
                "Toimintakielto", MessageBoxButtons.OK, MessageBoxIcon.Error)
            AsetaViestiPaneeli("Toimintakielto ensi kuussa",
                "Ravintola on suljettuna seuraavan kuukauden. Nosta omavalvontabudjettia " &
                "ja tee hygieniakierrokset, ettei tilanne toistu.",
                Drawing.Color.FromArgb(255, 225, 225),
                Drawing.Color.FromArgb(140, 20, 20))
            Return
        End If
        ' A cash crisis message already set by KasitteleHalytysTaso at level 2 or higher stays on
        ' the panel.
        If tila.HalytysTaso >= 2 Then Return  ' kassakriisin viesti on tärkeämpi
        If tila.HygieniaHeikkoKk > 0 Then
            AsetaViestiPaneeli($"⚠ Hygienia kriittinen ({tila.HygieniaHeikkoKk}/3 kk)",
                $"Hygieniaindeksi {CInt(tila.HygieniaIndeksi)}/100. Jos se on alle 30 " &
                "3 kuukautta peräkkäin, viranomainen sulkee ravintolan. " &
                "Nosta omavalvontaa ja rastita hygieniakierros.",
                Drawing.Color.FromArgb(255, 238, 220),
                Drawing.Color.FromArgb(150, 60, 0))
        ElseIf tila.HenkilostoMitoitus < 0.8 AndAlso tila.HenkilostoViihtyisyys < 60 Then
            ' Understaffing warns only when staffing is below 80 % of need and wellbeing is also
            ' below 60.
            AsetaViestiPaneeli("⚠ Henkilöstö on alimitoitettu",
                $"Henkilöstöä on noin {tila.HenkilostoMitoitus * 100.0:N0} % tarpeesta. Ylikuormitus laskee viihtyvyyttä " &
                $"({CInt(tila.HenkilostoViihtyisyys)}/100) ja sitä kautta hygieniaa ja palvelua. Katso tuntityön suositus.",
                Drawing.Color.FromArgb(255, 245, 220),
                Drawing.Color.FromArgb(130, 80, 0))
        End If
    End Sub

    ''' <summary>Käsittelee kuukauden arvotun kuljetusalustan tapahtuman: alustan lopettaminen
    ''' tai komission nousu.</summary>
    Private Sub KasitteleAlustaTapahtuma()
        ' ArvoAlustaTapahtuma is called once per run month; any return value other than the two
        ' handled here does nothing.
        Select Case ArvoAlustaTapahtuma(_peli)
            Case "alusta_lopettaa"
                _peli.KuljetusAlustaLopettanut = True
                ' A 3-month pause; BtnSeuraavaKk_Click and LuoTallennus each take one month off as
                ' the month advances.
                _peli.KuljetusTaukoKk = 3
                MessageBox.Show(
                    "Kuljetusalusta ilmoittaa lopettavansa toimintansa alueella." & vbLf & vbLf &
                    "Kotiinkuljetus on tauolla 3 kuukautta, kunnes uuden alustan " &
                    "sopimus ja näkyvyys on saatu kuntoon." & vbLf & vbLf &
                    "Oppi: yhden kanavan varassa oleva myynti voi kadota hetkessä. Asiakastiedot jäävät " &
                    "alustalle, joten asiakkaita on vaikea tavoittaa itse.",
                    "Alusta lopettaa", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Case "komissio_nousee"
                Dim vanha = _peli.Kuljetus.KomissioProsentti
                ' The commission rises by 3 points, capped at 40: 35 becomes 38, and 38 becomes
                ' 40.
                _peli.Kuljetus.KomissioProsentti = Math.Min(40.0, vanha + 3.0)
                MessageBox.Show(
                    $"Kuljetusalusta päivittää sopimusehtojaan: komissio nousee {vanha:N0} % → " &
                    $"{_peli.Kuljetus.KomissioProsentti:N0} % ensi kuusta alkaen." & vbLf & vbLf &
                    "Voit nostaa kuljetushintoja, rajata toimituspäiviä tai lopettaa kuljetuksen " &
                    "kuukausipäätöksissä.",
                    "Komissio nousee", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Select
    End Sub


    ''' <summary>
    ''' Second constructor, which also takes the two delayed marketing budgets before the same setup
    ''' as the first.
    ''' </summary>
    Public Sub New(peli As PeliTila, markkinointiPutki As Double())
        InitializeComponent()
        Me.AutoScaleMode =
            Windows.Forms.AutoScaleMode.None

        ' The pipeline is copied only when it has exactly two entries. Any other input leaves both
        ' slots at 0. It is copied before Alusta, whose autosave and forecast read it.
        If markkinointiPutki IsNot Nothing AndAlso markkinointiPutki.Length = 2 Then
            _markkinointiPutki(0) = markkinointiPutki(0)
            _markkinointiPutki(1) = markkinointiPutki(1)
        End If
        Alusta(peli)
    End Sub

    ''' <summary>Rakentaa tallennustiedoston nykytilasta tallennusta tai automaattitallennusta varten.
    ''' Jos kuukausi on jo ajettu, tallennetaan peli siirrettynä
    ''' seuraavan kuukauden alkuun, ettei samaa kiertoa voi ajaa uudelleen tallennuksesta.</summary>
    Private Function LuoTallennus() As PeliTallennusTiedosto
        ' Builds the save from the live game. Before the run it saves this month as it is. After
        ' the run, month 12 is saved with stage "vuosi", and any other month as a copy moved on
        ' one month with the delivery pause shortened, as BtnSeuraavaKk_Click will do. The
        ' pipeline values go into a new array, so later shifts do not change the save.
        Dim tallennus As New PeliTallennusTiedosto With {
            .Peli = _peli,
            .MarkkinointiPutki = New Double() {_markkinointiPutki(0), _markkinointiPutki(1)},
            .Vaihe = "kuukausi"}
        If _kierrosAjettu Then
            If _peli.AktiivinenKuukausi >= 12 Then
                tallennus.Vaihe = "vuosi"
            Else
                ' PeliTila is a structure (it is used as PeliTila?), so this local is a copy and
                ' the changes below leave _peli unchanged. Fields that hold arrays, such as the
                ' month history, still refer to the same arrays.
                Dim peli = _peli
                peli.AktiivinenKuukausi += 1
                If peli.KuljetusTaukoKk > 0 Then peli.KuljetusTaukoKk -= 1 ' tauko kuluu kuukausi kerrallaan
                tallennus.Peli = peli
            End If
        End If
        Return tallennus
    End Function

    ' ============================================================
    ' APUFUNKTIOT
    ' ============================================================

    Private Sub BtnAikajana_Click(sender As Object, e As EventArgs)
        ' Opens the timeline with a fresh 24-month forecast from the current decisions; the roster
        ' is passed only in roster mode.
        Dim kierros = (_peli.AktiivinenVuosi - 1) * 12 + _peli.AktiivinenKuukausi
        Using dlg As New AikajanaDialogi(_peli.Sijainti, kierros,
            Nothing, LaskeEnnuste(24), _peli.Investoinnit,
            If(OnVuorolista, New VuorolistaTiedot?(_peli.Vuorolista), Nothing),
            _peli.KuukausiHistoria, _peli.Perustiedot)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Round whose payments the next decisions affect: the current one before the run and the next
    ''' after it. Example: after running year 5 month 12 this gives 61, past the last round, 60.
    ''' </summary>
    Private Function SeuraavaMaksettavaKierros() As Integer
        Dim kierros = (_peli.AktiivinenVuosi - 1) * 12 + _peli.AktiivinenKuukausi
        If Not _kierrosAjettu Then Return kierros
        Return kierros + 1
    End Function

    ' ============================================================
    ' INVESTOINNIT
    ' ============================================================
    Private Sub BtnInvestoinnit_Click(sender As Object, e As EventArgs)
        ' Investments can be planned only up to round 60. The dialog gets a forecast function so
        ' it can preview any game state it builds.
        If _peliPaattynyt Then Return
        Dim kierros = SeuraavaMaksettavaKierros()
        If kierros > 60 Then
            MessageBox.Show("Peli on viimeisellä kuukaudella — uusia investointeja ei voi enää tehdä.",
                            "Investoinnit", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using dlg As New InvestointiForm(_peli, kierros, Function(p As PeliTila) LaskeEnnuste(24, p))
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' The old suggestion is read before the investments change, so SeuraaSuositusta
                ' can tell whether the field still matched it.
                Dim suositusEnnen = If(OnVuorolista, SuositusTunnit(), 0.0)
                _peli.Investoinnit = dlg.Investoinnit
                SeuraaSuositusta(suositusEnnen)
                HenkilostoMuuttui(Nothing, EventArgs.Empty)
            End If
        End Using
    End Sub

    ''' <summary>Peruu kuukauden investoinnit, joihin kassa ei riitä.</summary>
    Private Sub TarkistaInvestointiMaksut(kierros As Integer)
        ' Sums this round's investments. If cash cannot cover them all, every item due this round
        ' is removed and the player is told which. Example: 5 000 + 8 000 due with 10 000 in cash
        ' cancels both.
        If _peli.Investoinnit Is Nothing Then Return
        Dim maksettavat = _peli.Investoinnit.Where(Function(x) x.Kierros = kierros).ToList()
        If maksettavat.Count = 0 Then Return
        Dim summa = maksettavat.Sum(Function(x) x.Hinta)
        If _peli.KassaYhteensa >= summa Then Return
        _peli.Investoinnit = _peli.Investoinnit.Where(Function(x) x.Kierros <> kierros).ToArray()
        MessageBox.Show(
            $"Kassa {AikajanaKontrolli.Eur(_peli.KassaYhteensa)} ei riitä tämän kuukauden investointeihin " &
            $"({AikajanaKontrolli.Eur(summa)})." & Environment.NewLine & Environment.NewLine &
            "Peruttu: " & String.Join(", ", maksettavat.Select(Function(x) InvestointiNimi(x.Kind))) & "." &
            Environment.NewLine &
            "Voit suunnitella ne uudelleen Investoinnit…-valikosta, kun kassa riittää.",
            "Investointi peruttu", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Private Sub BtnTallenna_Click(sender As Object, e As EventArgs)
        ' A named save is offered only while the game is running.
        If Not _peliPaattynyt Then
            PeliTallennus.TallennaNimella(Me, LuoTallennus())
        End If
    End Sub

    ' ============================================================
    ' KUUKAUDEN AJO
    ' ============================================================
    Private Sub BtnAjaKierros_Click(sender As Object, e As EventArgs)
        ' Runs the month in a fixed order: block a second run, write decisions into _peli, cancel
        ' unaffordable investments, work out event money, shift the marketing pipeline, apply the
        ' hygiene round and training, run the engine and copy results back. It then handles the
        ' equity crisis, shows results, the random event and the cash alarm, and finally locks the
        ' month and autosaves.
        If _kierrosAjettu Then
            MessageBox.Show("Tämä kuukausi on jo ajettu. Siirry seuraavaan kuukauteen.", "Kuukausi ajettu",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim hintaKerroin = trkHintaKerroin.Value / 100.0
        Dim markkinointi = CDbl(nudMarkkinointiKulu.Value)
        ' In roster mode the field is in hours, and SeuraaSuositusta records whether the player
        ' kept the suggestion to within 0.5 h; AlkuTuntityoTunnit and BtnSeuraavaKk_Click read it
        ' next month.
        If OnVuorolista Then
            _peli.Vuorolista.SeuraaSuositusta =
                Math.Abs(CDbl(nudTuntityontekijat.Value) - Math.Round(SuositusTunnit())) <= 0.5
            _peli.Vuorolista.TuntityoTunnit = CDbl(nudTuntityontekijat.Value)
        Else
            _peli.Perustiedot.TuntityontekijatKk = CDbl(nudTuntityontekijat.Value)
        End If
        ' Delivery settings are written only when a delivery model exists, in the same way as
        ' KuljetusMuuttui.
        If _peli.Kuljetus.Malli <> ToimitusMalli.EiKuljetusta Then
            _peli.KuljetusKaytossa = chkKuljetus.Checked
            _peli.KuljetusPaivat = Math.Max(0, cmbKuljetusPaivat.SelectedIndex)
            _peli.KuljetusHinnanKorotus = CDbl(nudKuljetusKorotus.Value)
        End If
        ' Runs before AjaKuukausiKierros, so the engine sees the investment list with this round's
        ' unaffordable items already removed.
        TarkistaInvestointiMaksut((_peli.AktiivinenVuosi - 1) * 12 + _peli.AktiivinenKuukausi)

        ' Erikoistapahtumien lisätulo ja kulut
        Dim lisaTulo = 0.0
        Dim lisaKulu = 0.0
        ' The group dinner adds 65 % of the entered income to lisaTulo and records 35 % in
        ' lisaKulu. Example: 2 500 € gives +1 625 €.
        If chkTilausravintola.Checked Then
            lisaTulo += CDbl(nudTilausTulo.Value) * 0.65
            lisaKulu += CDbl(nudTilausTulo.Value) * 0.35
        End If
        ' Theme week: with probability 0.6 it earns 1.5 × its cost, and its cost is always taken
        ' off lisaTulo. Example: an 800 € cost nets +400 € on success and −800 € otherwise.
        If chkTeemaviikko.Checked Then
            If _satunnaisGeneroija.NextDouble() < 0.6 Then
                lisaTulo += CDbl(nudTeemaKulu.Value) * 1.5
            End If
            lisaKulu += CDbl(nudTeemaKulu.Value)
            lisaTulo -= CDbl(nudTeemaKulu.Value)
        End If

        ' Markkinointi vaikuttaa viiveellä
        Dim viiveMarkkinointi = _markkinointiPutki(0)
        ' The delayed budget is read from slot 0 before the shift; in the other order the engine
        ' would get last month's budget instead of the one from two months back.
        _markkinointiPutki(0) = _markkinointiPutki(1)
        _markkinointiPutki(1) = markkinointi

        ' The hygiene round is applied before the engine, raised by HygieniaKierrosVaikutus for
        ' this budget and estimated turnover and capped at 100, so the run starts from the raised
        ' index.
        If chkHygieniaKierros.Checked Then
            Dim liikevaihto = ArvioiLiikevaihtoNetto(_peli, _peli.AktiivinenVuosi, _peli.AktiivinenKuukausi)
            _peli.HygieniaIndeksi = Math.Min(100.0, _peli.HygieniaIndeksi +
                HygieniaKierrosVaikutus(_peli.Perustiedot.OmavalvontaBudjetti, liikevaihto))
        End If
        ' Staff training adds 2 wellbeing points, capped at 100, also before the run.
        If chkHenkilostokoulutus.Checked Then
            _peli.HenkilostoViihtyisyys = Math.Min(100.0, _peli.HenkilostoViihtyisyys + 2.0)
        End If
        Dim tehollinenKerroin = hintaKerroin
        ' The lunch offer lowers the effective price factor by 12 %: 1.00 becomes 0.88 and 1.10
        ' becomes 0.968. The slider itself is not changed.
        If chkLounastarjous.Checked Then
            tehollinenKerroin *= 0.88
        End If

        ' No random event is drawn in a ban month. The drawn event is not passed to the engine; it
        ' is handled after the results are shown, through its own dialog and effects.
        Dim tapahtuma = If(_peli.ToimintakieltoKk > 0, "ei_tapahtumaa", ArvoSomeTapahtuma())
        Dim reaktio = "ei_vastausta"
        Dim tila = AjaKuukausiKierros(_peli, _peli.AktiivinenVuosi, _peli.AktiivinenKuukausi,
                                      tehollinenKerroin, markkinointi, lisaTulo, "ei_tapahtumaa", reaktio,
                                      viiveMarkkinointi, True)
        ' Zero-based history slot for this month: year 2 month 3 is slot 14.
        ' PaivitaInvestointiTila below gets the one-based round, 15.
        Dim indeksi = (_peli.AktiivinenVuosi - 1) * 12 + _peli.AktiivinenKuukausi - 1
        ' Results are copied back field by field, so the engine's output sets the new cash,
        ' reputation, service, hygiene, wellbeing, debt and payables.
        _peli.KuukausiHistoria(indeksi) = tila
        _peli.KassaYhteensa = tila.KassaLopussa
        _peli.MaineIndeksi = tila.MaineIndeksi
        _peli.Palvelutaso = tila.Palvelutaso
        _peli.HygieniaIndeksi = tila.HygieniaIndeksi
        _peli.HenkilostoViihtyisyys = tila.HenkilostoViihtyisyys
        ' The loyal-customer factor is updated from the new service level and reputation.
        _peli.KantaAsiakasKerroin = PaivitaKantaAsiakasKerroin(_peli.KantaAsiakasKerroin, tila.Palvelutaso, tila.MaineIndeksi)
        _peli.VierasPaaoma = tila.VierasPaaomaLopussa
        _peli.Ostovelat = tila.OstovelatLopussa
        _peli.HygieniaHeikkoKk = tila.HygieniaHeikkoKk
        ' After a ban month the remaining ban count drops by one, never below zero.
        If tila.Toimintakielto Then
            _peli.ToimintakieltoKk = Math.Max(0, _peli.ToimintakieltoKk - 1)
        End If
        _peli.KuljetusSaamiset = tila.KuljetusSaamisetLopussa
        ' Any delivery orders count the month as an active delivery month and mark the onboarding
        ' fee as paid.
        If tila.KuljetusTilaukset > 0 Then
            _peli.KuljetusAktiivisiaKk += 1
            _peli.KuljetusKayttoonottoMaksettu = True
        End If
        PaivitaInvestointiTila(_peli, indeksi + 1)
        ' In roster mode the engine's actual wage totals replace the euro fields, and the hint
        ' shows the staffing ratio that actually occurred.
        If OnVuorolista Then
            _peli.Perustiedot.PalkkaYhteensa = tila.VuoroPalkatEur
            _peli.Perustiedot.TuntityontekijatKk = tila.VuoroTuntityoEur
            lblTuntiSuositus.ForeColor = Drawing.Color.FromArgb(60, 90, 140)
            lblTuntiSuositus.Text = $"toteutui: mitoitus {tila.VuoroMitoitus:N2} ({ROOLI_NIMET(tila.PullonkaulaRooli).ToLower()})"
        End If

        ' Item1 is the equity crisis level and Item2 its message; level 3 ends the game. The
        ' handler may add loan money to tila by reference, so the history slot is written again
        ' after it.
        Dim paaomaTilanne = CalcEngine.KasitteleOmaPaaomaTilanne(_peli, tila.OmaPaaomaKk)
        If paaomaTilanne.Item1 > 0 AndAlso paaomaTilanne.Item2 <> "" Then
            KasitteleOmaPaaomaTilanne(paaomaTilanne.Item1, paaomaTilanne.Item2, tila)
            _peli.KuukausiHistoria(indeksi) = tila
        End If
        ' Level 3 has ended the game and hidden the form, so nothing more is shown.
        If _peliPaattynyt Then Return

        ' The month is first drawn before the random event dialog, so the player sees the result
        ' the event reacts to.
        NaytaTulos(tila)
        NaytaKuljetusTulos(tila)
        PaivitaYlapalkki()
        PaivitaKassaHistoria()

        ' Satunnainen tapahtuma ja pelaajan reaktio
        If tapahtuma <> "ei_tapahtumaa" Then
            ' Event effects come as a tuple: Item1 reputation change, Item2 money and Item3
            ' hygiene change. Both indices are clamped to 0..100.
            reaktio = NaytaSomeTapahtumaDialogi(tapahtuma, tila)
            Dim vaikutus = LaskeTapahtumanVaikutus(tapahtuma, reaktio)
            _peli.MaineIndeksi = Math.Max(0.0, Math.Min(100.0, _peli.MaineIndeksi + vaikutus.Item1))
            _peli.HygieniaIndeksi = Math.Max(0.0, Math.Min(100.0, _peli.HygieniaIndeksi + vaikutus.Item3))
            tila.MaineIndeksi = _peli.MaineIndeksi
            tila.HygieniaIndeksi = _peli.HygieniaIndeksi
            If vaikutus.Item2 <> 0 Then
                ' Event money is added to five totals together so cash, equity and the month
                ' record stay consistent. The alarm level is then recomputed from fixed costs
                ' without investment costs.
                _peli.KassaYhteensa += vaikutus.Item2
                _peli.OmaPaaoma += vaikutus.Item2
                tila.KuukausiTulosEur += vaikutus.Item2
                tila.KassaLopussa += vaikutus.Item2
                tila.OmaPaaomaKk += vaikutus.Item2
                tila.HalytysTaso = TarkistaKassa(tila.KassaLopussa, tila.KiinteätKulutEur - tila.InvestointiKulutEur)
            End If
            ' The changed month is stored and redrawn so history and screen agree.
            _peli.KuukausiHistoria(indeksi) = tila
            NaytaTulos(tila)
            PaivitaYlapalkki()
            PaivitaKassaHistoria()
        End If

        ' May show dialogs, add a loan to tila by reference or end the game; the check after it
        ' returns if the game has ended.
        KasitteleHalytysTaso(tila)
        If _peliPaattynyt Then Return
        _peli.KuukausiHistoria(indeksi) = tila
        ' A crisis loan taken in the dialogs changes the cash, so the month is drawn again.
        NaytaTulos(tila)
        PaivitaYlapalkki()
        PaivitaKassaHistoria()

        If tila.InvestoinnitEur > 0 OrElse tila.InvestointiKulutEur > 0 Then
            ' Appended to the current message title with "·" separators; investments paid from
            ' cash are listed apart from investment costs booked as expenses.
            lblViestiOtsikko.Text &= "  ·  " &
                If(tila.InvestoinnitEur > 0, $"investointi {tila.InvestoinnitEur:N0} € kassasta (ei kulu)", "") &
                If(tila.InvestoinnitEur > 0 AndAlso tila.InvestointiKulutEur > 0, ", ", "") &
                If(tila.InvestointiKulutEur > 0, $"kuluksi {tila.InvestointiKulutEur:N0} € (kampanja tai lupamaksu)", "")
        End If
        If tila.AnniskeluMenetettyMyyntiEur > 0 Then
            lblViestiOtsikko.Text &= $"  ·  ei anniskelulupaa: alkoholimyyntiä jäi syntymättä {tila.AnniskeluMenetettyMyyntiEur:N0} €"
        End If
        If tila.AnniskeluValvontamaksuEur > 0 Then
            lblViestiOtsikko.Text &= $"  ·  anniskelun valvontamaksu {tila.AnniskeluValvontamaksuEur:N0} € kuluissa"
        End If

        ' Platform and hygiene messages come after the alarm handling.
        ' KasitteleHygieniaJaHenkilosto may set the message panel again unless the alarm level is
        ' 2 or more.
        KasitteleAlustaTapahtuma()
        KasitteleHygieniaJaHenkilosto(tila)
        ' In year 1 month 3 the licence is offered again if none is planned, this time payable
        ' next month.
        If _peli.AktiivinenVuosi = 1 AndAlso _peli.AktiivinenKuukausi = 3 AndAlso Not AnniskeluSuunniteltu(_peli) Then
            TarjoaAnniskeluInvestointi(False)
        End If

        ' The month counts as run only from here. PaivitaKassaEnnuste and the autosave below use
        ' this to start from the next month.
        _kierrosAjettu = True
        PaivitaKassaEnnuste()
        ' After month 12 the scorecards are updated and the button is shown if any now exist.
        If _peli.AktiivinenKuukausi = 12 Then
            PaivitaTuloskortit(_peli, PeliTallennus.OHJELMAVERSIO, False)
            btnTuloskortit.Visible = _peli.Tuloskortit IsNot Nothing AndAlso _peli.Tuloskortit.Length > 0
        End If
        ' Saved with the month already advanced (see LuoTallennus), so loading the save cannot run
        ' this month again.
        PeliTallennus.AutomaattiTallenna(LuoTallennus(), Me)

        btnAjaKierros.Enabled = False
        btnAjaKierros.Text = "✓ Kuukausi ajettu"
        btnAjaKierros.BackColor = Drawing.Color.FromArgb(60, 80, 60)

        ' Month 12 returns before the next-month button is made, leaving the yearly summary button
        ' as the way on.
        If _peli.AktiivinenKuukausi = 12 Then
            btnYhteenveto.Enabled = True
            btnYhteenveto.BackColor = Drawing.Color.FromArgb(40, 140, 70)
            lblOhje.Text = "Vuosi " & _peli.AktiivinenVuosi & " päättyi — katso vuosiyhteenveto →"
            Return
        End If

        ' The next-month button is built for each run and removed again in BtnSeuraavaKk_Click, so
        ' only one exists at a time.
        Dim btnSeuraava As New Button With {
            .Text = "Seuraava kuukausi →",
            .Size = New Drawing.Size(180, 38),
            .Location = New Drawing.Point(700, 10),
            .BackColor = Drawing.Color.FromArgb(60, 80, 120),
            .ForeColor = Drawing.Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Drawing.Font("Segoe UI", 9, Drawing.FontStyle.Bold)}
        AddHandler btnSeuraava.Click, AddressOf BtnSeuraavaKk_Click
        ' This finds the bottom bar as the last Panel in the form's Controls. Panels are added in
        ' the order top bar, decisions, results, bottom bar, so adding any Panel to the form after
        ' pnlAla would send this button to the wrong place. Controls.Add puts it at the back, so
        ' it is brought to the front over the run button.
        pnlYla.Parent.Controls.OfType(Of Panel)().LastOrDefault()?.Controls.Add(btnSeuraava)
        btnSeuraava.BringToFront()
    End Sub

    ''' <summary>
    ''' Moves to the next month, wrapping month 13 to month 1 of the next year, and reopens the
    ''' decide phase. It restores the run button, clears the one-month check boxes, removes the
    ''' next-month button and shortens the delivery pause.
    ''' </summary>
    Private Sub BtnSeuraavaKk_Click(sender As Object, e As EventArgs)
        _peli.AktiivinenKuukausi += 1
        If _peli.AktiivinenKuukausi > 12 Then
            _peli.AktiivinenKuukausi = 1
            _peli.AktiivinenVuosi += 1
        End If
        _kierrosAjettu = False
        btnAjaKierros.Enabled = True
        btnAjaKierros.Text = "▶  Aja kuukausi"
        btnAjaKierros.BackColor = Drawing.Color.FromArgb(40, 140, 70)
        chkTilausravintola.Checked = False
        chkTeemaviikko.Checked = False
        chkLounastarjous.Checked = False
        chkHygieniaKierros.Checked = False
        chkHenkilostokoulutus.Checked = False

        ' Finds the bottom bar the same way as when the button was added, then the button by its
        ' text, so that text must keep containing "Seuraava kuukausi".
        Dim pnlAla = pnlYla.Parent.Controls.OfType(Of Panel)().LastOrDefault()
        If pnlAla IsNot Nothing Then
            Dim btnSeuraava = pnlAla.Controls.OfType(Of Button)().
                FirstOrDefault(Function(btn) btn.Text.Contains("Seuraava kuukausi"))
            If btnSeuraava IsNot Nothing Then
                pnlAla.Controls.Remove(btnSeuraava)
            End If
        End If
        ' Matches the pause decrement in LuoTallennus, so the live game now equals the autosave
        ' made after the run.
        If _peli.KuljetusTaukoKk > 0 Then
            _peli.KuljetusTaukoKk -= 1
        End If

        PaivitaYlapalkki()
        NaytaOhjeViesti()
        ' If the player kept the suggestion last month, the field moves to this month's
        ' suggestion. HenkilostoMuuttui is also called directly below for the case where the value
        ' did not change and no event fired.
        If OnVuorolista AndAlso _peli.Vuorolista.SeuraaSuositusta Then
            Dim suositus = CDec(Math.Max(0.0, Math.Min(CDbl(nudTuntityontekijat.Maximum),
                                                        Math.Round(SuositusTunnit()))))
            If suositus <> nudTuntityontekijat.Value Then nudTuntityontekijat.Value = suositus
        End If
        HenkilostoMuuttui(Nothing, EventArgs.Empty)
        PaivitaKuljetusRyhma()
        PaivitaOmavalvontaVinkki()
    End Sub

    Private Sub BtnYhteenveto_Click(sender As Object, e As EventArgs)
        ' The summary form is shown and this form only hidden, so OnFormClosing, which asks only
        ' while Visible, does not ask for this form later.
        Call New VuosiYhteenvetoForm(_peli).Show()
        Me.Hide()
    End Sub

    ' ============================================================
    ' OMA PÄÄOMA JA RAHOITUS
    ' ============================================================
    Private Sub KasitteleOmaPaaomaTilanne(kriisitaso As Integer, viesti As String, ByRef tila As KuukausiTila)
        ' Acts on the equity crisis level. Level 1 asks whether the trade register notice was
        ' filed, level 2 offers funding or cost cuts, and level 3 ends the game. Cash changes go
        ' into both _peli and tila, which the caller stores back into history.
        Select Case kriisitaso
            Case 1
                If MessageBox.Show(viesti & vbLf & vbLf & "Haluatko merkitä kaupparekisteri-ilmoituksen tehdyksi?",
                                   "⚠️ Oma pääoma negatiivinen",
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                    _peli.KaupparekisteriIlmoitettu = True
                    AsetaViestiPaneeli("Kaupparekisteri-ilmoitus tehty",
                        "Ilmoitus on tehty. Oma pääoma on negatiivinen — korjaa tilanne mahdollisimman nopeasti myynnin kasvulla tai kustannusten karsinnalla.",
                        Drawing.Color.FromArgb(255, 248, 220), Drawing.Color.FromArgb(140, 90, 0))
                    Return
                End If
                AsetaViestiPaneeli("⚠️ Kaupparekisteri-ilmoitus tekemättä!",
                    "Laiminlyönnistä voi seurata hallituksen jäsenten henkilökohtainen vastuu. Tee ilmoitus viipymättä.",
                    Drawing.Color.FromArgb(255, 235, 220), Drawing.Color.FromArgb(160, 60, 0))

            Case 2
                Dim toimenpiteet As New List(Of Integer)
                Dim vaihtoehdot As New List(Of String)
                ' toimenpiteet maps each shown option to a fixed action code, so the chosen index
                ' stays right when unavailable loans are left out. Example: with no shareholder
                ' loan, option 0 is the bank loan, code 1.
                If PaaomalainaSaatavilla(_peli) Then
                    toimenpiteet.Add(0)
                    vaihtoehdot.Add("Pääomalaina osakkaalta (+20 000 €, ei korkorasitetta)")
                End If
                If PankkiMyontaaLisalainan(_peli).Item1 Then
                    toimenpiteet.Add(1)
                    vaihtoehdot.Add("Pankkilaina (+15 000 €, lyhennys +500 €/kk)")
                End If
                toimenpiteet.Add(2)
                vaihtoehdot.Add("Henkilöstövähennykset (säästää 2 000–4 000 €/kk)")
                toimenpiteet.Add(3)
                vaihtoehdot.Add("Neuvottele vuokranalennus (säästää 500–1 500 €/kk)")

                Dim lisatiedot = ""
                If Not PaaomalainaSaatavilla(_peli) Then
                    lisatiedot &= vbLf & "• Osakkaiden pääomalaina on jo käytetty."
                End If
                If Not PankkiMyontaaLisalainan(_peli).Item1 Then
                    lisatiedot &= vbLf & "• Pankki ei myönnä lisälainaa: " & PankkiMyontaaLisalainan(_peli).Item2
                End If

                Dim dlg As New TapahtumaDialog("KRIISI — Oma pääoma negatiivisena yli 6 kk",
                    viesti & If(lisatiedot <> "", vbLf & lisatiedot, ""), vaihtoehdot.ToArray(), False)
                dlg.ShowDialog(Me)
                ' An index outside the option list maps to −1, and no action is taken.
                Dim valinta = If(dlg.ValittuVaihtoehto >= 0 AndAlso dlg.ValittuVaihtoehto < toimenpiteet.Count,
                                 toimenpiteet(dlg.ValittuVaihtoehto), -1)
                Select Case valinta
                    Case 0
                        ' Availability is checked again before the loan is taken.
                        If PaaomalainaSaatavilla(_peli) Then
                            OtaPaaomalaina(tila)
                            Return
                        End If
                        MessageBox.Show("Osakkaat ovat jo antaneet pääomalainan, eikä lisää varoja ole.",
                                        "Pääomalaina ei mahdollinen", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Case 1
                        Dim pankki = PankkiMyontaaLisalainan(_peli)
                        If pankki.Item1 Then
                            ' A bank loan adds 15 000 € to cash, loan principal and debt in _peli
                            ' and to end cash and debt in tila. The alarm level is then
                            ' recomputed.
                            _peli.LisalainojaMyonnetty += 1
                            _peli.KassaYhteensa += 15000.0
                            _peli.Perustiedot.LainanMaara += 15000.0
                            _peli.VierasPaaoma += 15000.0
                            Dim vanhaKassa = tila.KassaLopussa
                            tila.KassaLopussa += 15000.0
                            tila.VierasPaaomaLopussa += 15000.0
                            tila.HalytysTaso = TarkistaKassa(tila.KassaLopussa, tila.KiinteätKulutEur - tila.InvestointiKulutEur)
                            MessageBox.Show($"Pankki myönsi lisälainan {15000.0:N0}{ChrW(160)}€." & vbLf & vbLf &
                                            $"Kassa {vanhaKassa:N0}{ChrW(160)}€ → {tila.KassaLopussa:N0}{ChrW(160)}€",
                                            "Pankkilaina myönnetty", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            AsetaViestiPaneeli("Pankkilaina haettu", "+15 000 € pankkilainaa. Kuukausittainen lyhennys kasvaa.",
                                Drawing.Color.FromArgb(255, 248, 220), Drawing.Color.FromArgb(120, 80, 0))
                            Return
                        End If
                        MessageBox.Show("Pankki hylkäsi lainahakemuksen." & vbLf & vbLf & pankki.Item2,
                                        "Lainahakemus hylätty", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Case 2
                        ' The cut is 3 000 €, or in roster mode the hours that cost about that
                        ' much: 3 000 / (hourly wage × 1.1). Example: if Tuntipalkka returns 15,
                        ' that is 3 000 / 16.5 ≈ 182 h. The field never goes below its Minimum.
                        Dim vahennys As Decimal = 3000
                        If OnVuorolista Then
                            Dim kierros = (_peli.AktiivinenVuosi - 1) * 12 + _peli.AktiivinenKuukausi
                            Dim tuntihinta = Tuntipalkka(1, AnniskeluVoimassa(_peli, kierros)) * 1.1
                            vahennys = CDec(Math.Round(3000.0 / tuntihinta))
                        End If
                        nudTuntityontekijat.Value = Math.Max(nudTuntityontekijat.Minimum, nudTuntityontekijat.Value - vahennys)
                        If OnVuorolista Then
                            _peli.Vuorolista.TuntityoTunnit = CDbl(nudTuntityontekijat.Value)
                        Else
                            _peli.Perustiedot.TuntityontekijatKk = CDbl(nudTuntityontekijat.Value)
                        End If
                        AsetaViestiPaneeli("Henkilöstövähennykset tehty",
                            If(OnVuorolista, $"Tuntityö −{vahennys:N0} h/kk (noin 3 000 €). ", "Tuntityöntekijöiden kulut -3 000 €/kk. ") &
                            "Palvelutaso saattaa laskea — seuraa asiakastyytyväisyyttä.",
                            Drawing.Color.FromArgb(255, 248, 220), Drawing.Color.FromArgb(120, 80, 0))
                    Case 3
                        ' Rent drops by 800 € a month, never below zero.
                        _peli.Perustiedot.Vuokra = Math.Max(0.0, _peli.Perustiedot.Vuokra - 800.0)
                        AsetaViestiPaneeli("Vuokraneuvottelu onnistui", "Vuokra -800 €/kk. Neuvottelu vaatii hyvät välit vuokranantajaan.",
                            Drawing.Color.FromArgb(235, 255, 235), Drawing.Color.FromArgb(20, 100, 50))
                End Select

            Case 3
                ' Bankruptcy: the game ends, the final analysis opens and this form is hidden
                ' rather than closed.
                MessageBox.Show(viesti & vbLf & vbLf & "Simulaatio päättyy — yritys ajautuu konkurssiin.",
                                "💀 Konkurssiuhka", MessageBoxButtons.OK, MessageBoxIcon.Error)
                _peliPaattynyt = True
                Call New LoppuAnalyysiForm(_peli, False).Show()
                Me.Hide()
        End Select
    End Sub

    ' ============================================================
    ' ANNISKELU
    ' ============================================================
    Private Sub TarjoaAnniskeluInvestointi(Optional alussa As Boolean = False)
        ' Offers the alcohol licence as investment kind 5 with three marketing tiers or a
        ' deferral. alussa True means before opening, with payment and serving this month;
        ' otherwise they start next month. The 8 000 € is 1 230 € fee plus 6 770 € fittings,
        ' written off at about 113 € a month over 60 months.
        Dim eur = Function(x As Double) x.ToString("N0")
        Dim kustannus = eur(8000.0) & " €"
        Dim vaihtoehdot = New String() {
            $"Investoi ({kustannus}) + aktiivinen markkinointi — paras tuotto",
            $"Investoi ({kustannus}) + perusmarkkinointi — kohtalainen tuotto",
            $"Investoi ({kustannus}) ilman markkinointia — minimituotto",
            "Ei nyt — voin hankkia myöhemmin Investoinnit-valikosta"}
        Dim rivi = vbLf
        Dim lupaTeksti As String
        ' The licence text depends on whether the product mix has drinks that need a licence; any
        ' warning from AnniskeluLupaVaroitus is put in front of it.
        If OnLuvanvaraisia(_peli.Myyntirakenne) Then
            lupaTeksti = LupavaatimusTeksti(_peli.Myyntirakenne) & " Ilman lupaa niiden myyntiä ei synny" &
                If(alussa, " — tuotteet voivat olla hyllyssä, mutta niitä ei saa myydä.", ".")
        Else
            lupaTeksti = "Valikoimassasi ei nyt ole yli 2,8 %:n juomia — lupa hyödyttää vasta, kun lisäät niitä."
        End If
        Dim ajankohta = If(alussa, "tässä kuussa", "ensi kuussa")
        Dim varoitus = AnniskeluLupaVaroitus(_peli)
        If varoitus.Item2 <> "" Then
            lupaTeksti = varoitus.Item2 & rivi & rivi & lupaTeksti
        End If

        Dim dlg As New TapahtumaDialog(
            If(alussa, "Anniskelulupa ennen avaamista?", "Anniskeluoikeudet ovat haettavissa!"),
            lupaTeksti & rivi &
            $"Kustannus {kustannus}: lupamaksu {eur(1230.0)} € (Lupa- ja valvontavirasto, kulu heti) " &
            $"+ varustelu {eur(6770.0)} € (astiat, baari; poisto {eur(6770.0 / 60)} €/kk 60 kk). " &
            $"Maksu ja anniskelu alkavat {ajankohta}. Valvontamaksu 105–790 € joka huhtikuu toisesta vuodesta alkaen." &
            rivi & rivi & "HUOM: Opinnäytetyön keskeinen havainto — pelkkä lupa ei riitä!" & rivi &
            "Ilman aktiivista markkinointia asiakkaat eivät tiedä anniskelusta, ja ilta-aukiolon tuottolisä jää minimiin.",
            vaihtoehdot, True)
        dlg.ShowDialog(Me)

        Dim markkinointiTaso As Integer
        ' Option 0 gives marketing level 3, option 1 level 2 and option 2 level 0. Any other
        ' value, including the deferral option, leaves the licence unplanned.
        Select Case dlg.ValittuVaihtoehto
            Case 0
                markkinointiTaso = 3
            Case 1
                markkinointiTaso = 2
            Case 2
                markkinointiTaso = 0
            Case Else
                AsetaViestiPaneeli("Anniskeluinvestointi siirretty",
                    If(OnLuvanvaraisia(_peli.Myyntirakenne),
                       LupavaatimusTeksti(_peli.Myyntirakenne) & " Niiden myyntiä ei synny ennen lupaa. ", "") &
                    "Voit hankkia anniskeluoikeudet myöhemmin Investoinnit…-valikosta. Valikko näyttää, miten maksukuukausi vaikuttaa kassaennusteeseen.",
                    Drawing.Color.FromArgb(240, 248, 255), Drawing.Color.FromArgb(30, 60, 120))
                Return
        End Select

        Dim kierros = (_peli.AktiivinenVuosi - 1) * 12 + _peli.AktiivinenKuukausi
        ' The payment round is this round at the start of the game and the next round otherwise.
        ' InvestointiMahdollinen can still refuse it, and its reason is shown.
        Dim maksuKierros = If(alussa, kierros, kierros + 1)
        Dim mahdollinen = InvestointiMahdollinen(_peli, 5, maksuKierros)
        If Not mahdollinen.Item1 Then
            MessageBox.Show(mahdollinen.Item2, "Anniskeluoikeudet", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The suggestion is read before the investment is added so SeuraaSuositusta can compare.
        ' Only the start-of-game offer updates the hours here.
        Dim suositusEnnen = If(OnVuorolista, SuositusTunnit(), 0.0)
        LisaaInvestointi(_peli, LuoInvestointi(5, maksuKierros, markkinointiTaso))
        Dim tuoteKerroin = AnniskeluTuoteKerroin(_peli.Myyntirakenne)
        ' Return text by tier: ~8 %, ~5 % or ~2 %, with the product-mix factor added when it is
        ' below 1.
        Dim tuottoTeksti = If(markkinointiTaso = 3, "~8 %",
                              If(markkinointiTaso = 2, "~5 %", "~2 % — asiakkaat eivät tiedä anniskelusta!")) &
                           If(tuoteKerroin < 1, $" × valikoimakerroin {tuoteKerroin:0.0}", "")
        AsetaViestiPaneeli("Anniskeluoikeudet tilattu — markkinointi " & markkinointiTaso & "/3",
            $"{kustannus} maksetaan {AikajanaKontrolli.KkNimi(maksuKierros)}, jolloin anniskelu alkaa (tuottolisä {tuottoTeksti} salin liikevaihdosta). " &
            "Näkyy aikajanalla; peruttavissa Investoinnit…-valikosta.",
            Drawing.Color.FromArgb(230, 255, 235), Drawing.Color.FromArgb(20, 100, 50))
        If alussa Then
            SeuraaSuositusta(suositusEnnen)
            HenkilostoMuuttui(Nothing, EventArgs.Empty)
        End If
        PaivitaKassaEnnuste()
    End Sub

    Private Sub TarkistaAnniskeluAlussa()
        ' Runs once, only for year 1 month 1 before the run. It offers the licence only if the
        ' product mix needs one and none is planned.
        If _anniskeluAlkuKysytty OrElse _peliPaattynyt OrElse _kierrosAjettu OrElse
           _peli.AktiivinenVuosi <> 1 OrElse _peli.AktiivinenKuukausi <> 1 Then Return
        _anniskeluAlkuKysytty = True
        If OnLuvanvaraisia(_peli.Myyntirakenne) AndAlso Not AnniskeluSuunniteltu(_peli) Then
            TarjoaAnniskeluInvestointi(True)
        End If
    End Sub

    ''' <summary>
    ''' The licence check runs after the base OnShown, once the form is on screen.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        TarkistaAnniskeluAlussa()
    End Sub

    ' ============================================================
    ' SATUNNAISET TAPAHTUMAT
    ' ============================================================
    Private Function ArvoSomeTapahtuma() As String
        ' Passes the form's shared generator, so this draw comes from the same sequence as the
        ' theme-week roll.
        Return CalcEngine.ArvoSomeTapahtuma(_peli, _satunnaisGeneroija)
    End Function

    Private Function NaytaSomeTapahtumaDialogi(tapahtuma As String, tila As KuukausiTila) As String
        Dim otsikko As String
        Dim teksti As String
        Dim vaihtoehdot As String()
        ' Positive events and the contract offer get the positive dialog style.
        Dim positiivinen = tapahtuma.StartsWith("positiivinen") OrElse tapahtuma = "tilaussopimus"

        ' The order of each option list matters, because MuunnaReaktioksi maps the chosen index to
        ' a reaction for each event.
        Select Case tapahtuma
            Case "positiivinen_iso"
                otsikko = "Paikallismedia teki jutun ravintolastasi!"
                teksti = "Ruokablogisti tai paikallislehti julkaisi positiivisen artikkelin. Uusia asiakkaita on jo tulossa." & vbLf & vbLf &
                         "Maine +" & vbLf & "Asiakasmäärä +20 % seuraava kk"
                vaihtoehdot = {"Hyödynnä markkinoinnissa — jatka näkyvyyttä", "Kiitä somessa — ylläpidä momentum",
                               "Ei toimenpiteitä — piikki hiipuu nopeammin"}
            Case "positiivinen_pieni"
                otsikko = "Positiivisia somearvosteluja!"
                teksti = "Useampi asiakas on jakanut positiivisia kokemuksia." & vbLf & "Maine kasvaa hiljalleen."
                vaihtoehdot = {"Tykkää ja kiitä julkisesti", "Jaa omalla tilillä", "Ei toimenpiteitä"}
            Case "tilaussopimus"
                otsikko = "Tilausravintolasopimus tarjottu!"
                teksti = "Yritys haluaa kuukausittaisia tilausravintolailtoja." & vbLf & "Lisätulo +2 500–4 000 €/kk, sopimus 6 kk."
                vaihtoehdot = {"Hyväksy sopimus — vakaa lisätulo", "Neuvottele parempaa katetta", "Hylkää — kapasiteetti ei riitä"}
            Case "laiterikko"
                otsikko = "Keittiölaite hajosi!"
                teksti = "Uuni tai kylmiö hajosi äkillisesti." & vbLf & "Myynti kärsii kunnes laite on korjattu." & vbLf & vbLf &
                         "Kustannus: 1 200–3 500 €"
                vaihtoehdot = {"Korjaa heti — toiminta palautuu nopeasti", "Lykkää viikolla — säästää, myynti kärsii"}
            Case "terveystarkastus"
                otsikko = "Viranomaistarkastus — huomautus!"
                teksti = "Terveydensuojeluviranomainen löysi puutteita." & vbLf & "Korjausvelvoite 3 viikon sisään." & vbLf & vbLf &
                         "Maine -15 pistettä. Korjauskulu: 500–2 500 €"
                vaihtoehdot = {"Korjaa heti ja tiedota — luottamus säilyy", "Korjaa mutta älä tiedota", "Laiminlyö — riski toimintakiellosta!"}
            Case "negatiivinen_some"
                otsikko = "Negatiivinen some-arvostelu!"
                teksti = "Asiakas on julkaissut kriittisen arvostelun." & vbLf & "Jo satoja nähnyt sen." & vbLf & vbLf &
                         "Maine -10 pistettä ilman reagointia"
                vaihtoehdot = {"Vastaa nopeasti ja asiallisesti — minimoi vahinko", "Vastaa myöhemmin — lisävaurio", "Älä vastaa — pahin vaihtoehto"}
            Case "avainhenkilö_sairas"
                otsikko = "Avainhenkilö sairastui!"
                teksti = "Keittiömestari tai salipäällikkö on sairauslomalla 2–4 viikkoa." & vbLf & vbLf &
                         "Sijainen maksaa n. 1 500 €. Ilman sijaista palvelu ja maine kärsivät."
                vaihtoehdot = {"Palkkaa sijainen — palvelutaso säilyy", "Ei sijaista — säästää, mutta palvelu kärsii"}
            Case "raaka_aine_nousu"
                otsikko = "Raaka-aineiden hinnat nousivat!"
                teksti = "Keskeisen raaka-aineen (liha, kala tai öljy) hinta nousi äkillisesti." & vbLf & vbLf &
                         "Tämän kuun lisäkustannus n. 1 500 €. Seuraa kateprosenttia ja harkitse hinnoittelua."
                vaihtoehdot = {"Selvä — tarkistan hinnoittelun", "Vaihdan raaka-ainetta ensi kuussa"}
            Case "kilpailija_avasi"
                otsikko = "Uusi ravintola avasi lähellä!"
                teksti = If(_peli.Sijainti.HairioKilpailija,
                    "Toinen uusi ravintola avasi lähistöllä — tiedossa olleen kilpailijan lisäksi." & vbLf &
                    "Uutuudenviehätys vie asiakkaita: asiakasmäärä laski tilapäisesti -15 %.",
                    "Kilpailija avasi toimintansa lähistöllä." & vbLf & "Asiakasmäärä laski tilapäisesti -15 %.")
                vaihtoehdot = {"Markkinointikampanja — puolustaudu aktiivisesti", "Erikoistarjous — houkuttele asiakkaita takaisin",
                               "Odota — asiakasmäärä toipuu hitaasti"}
            Case Else
                otsikko = "Yllättävä tapahtuma"
                teksti = "Jotain odottamatonta tapahtui."
                vaihtoehdot = {"Reagoi", "Odota"}
        End Select

        Dim dlg As New TapahtumaDialog(otsikko, teksti, vaihtoehdot, positiivinen)
        dlg.ShowDialog(Me)
        Return MuunnaReaktioksi(tapahtuma, dlg.ValittuVaihtoehto)
    End Function

    ''' <summary>
    ''' Maps the option index to the reaction string given to LaskeTapahtumanVaikutus. For the
    ''' health inspection option 1 maps to hidas_hyva and option 2 to puolustava, and for other
    ''' listed events any index but 0 is hidas_hyva or the last fallback. Unlisted events count as
    ''' nopea_hyva.
    ''' </summary>
    Private Function MuunnaReaktioksi(tapahtuma As String, valinta As Integer) As String
        Dim reaktio As String
        Select Case tapahtuma
            Case "negatiivinen_some"
                reaktio = If(valinta = 0, "nopea_hyva", If(valinta = 1, "hidas_hyva", "ei_vastausta"))
            Case "terveystarkastus"
                reaktio = If(valinta = 0, "nopea_hyva", If(valinta = 2, "puolustava", "hidas_hyva"))
            Case "positiivinen_iso", "positiivinen_pieni"
                reaktio = If(valinta = 0, "nopea_hyva", "hidas_hyva")
            Case "tilaussopimus"
                reaktio = If(valinta = 0, "nopea_hyva", If(valinta = 1, "hidas_hyva", "hylkaa"))
            Case "laiterikko", "kilpailija_avasi", "avainhenkilö_sairas"
                reaktio = If(valinta = 0, "nopea_hyva", "hidas_hyva")
            Case Else
                reaktio = "nopea_hyva"
        End Select
        Return reaktio
    End Function

    ' ============================================================
    ' VAROITUKSET JA KRIISIT
    ' ============================================================
    Private Sub NaytaHygieniaViesti(tila As KuukausiTila, turvattuKk As Double, tappiot As Integer)
        ' Builds the hygiene message for alarm level 0. If the budget tier is below 2 and turnover
        ' is positive, the advice names the budget's share and the suggested amount; otherwise it
        ' tells the player to tick the hygiene round. The title reports either a loss month or the
        ' months of costs covered.
        Dim heikko = tila.HygieniaTulos = "heikko"
        Dim budjetti = _peli.Perustiedot.OmavalvontaBudjetti
        Dim liikevaihto = tila.LiikevaihtoBrutto
        Dim neuvo As String
        If OmavalvontaTaso(budjetti, liikevaihto) < 2 AndAlso liikevaihto > 0 Then
            neuvo = $"Omavalvontabudjetti {budjetti:N0} € on {budjetti / liikevaihto * 100.0:0.0} % liikevaihdosta: " &
                    $"nosta se vähintään {OmavalvontaEhdotus(liikevaihto):N0} €:oon (kohta 5) ja rastita hygieniakierros."
        Else
            neuvo = "Budjetti riittää pitämään tason; rastita hygieniakierros, niin hygienia nousee."
        End If
        Dim seuraus = If(heikko,
            " Alle 50 hygienia vie mainetta 3 pistettä kuukaudessa, " &
            "ja 3 kk alle 30:n johtaa toimintakieltoon.",
            " Puutteet laskevat mainetta ja altistavat viranomaistarkastuksen huomautuksille.")
        AsetaViestiPaneeli(
            If(tappiot = 1, "Kuukausi tappiollinen", $"Kassa kunnossa ({turvattuKk:N1} kk kulut)") &
            $" · ⚠ Omavalvonta: {If(heikko, "Heikko", "Puutteita")} (hygienia {tila.HygieniaIndeksi:0}/100)",
            neuvo & seuraus,
            If(heikko, Drawing.Color.FromArgb(255, 225, 225), Drawing.Color.FromArgb(255, 238, 220)),
            If(heikko, Drawing.Color.FromArgb(150, 30, 30), Drawing.Color.FromArgb(150, 70, 0)))
    End Sub

    ''' <summary>
    ''' Shows the message for the month's cash alarm level and stores the level for next month.
    ''' Level 0 picks one message in order: two or more loss months in a row, weak hygiene, amber,
    ''' red or blue profitability, hygiene with shortcomings, then all well. Level 1 warns, level 2
    ''' offers crisis funding and level 3 ends the game.
    ''' </summary>
    Private Sub KasitteleHalytysTaso(ByRef tila As KuukausiTila)
        Dim edellinenTaso = _edellinenHalytysTaso
        _edellinenHalytysTaso = tila.HalytysTaso
        Select Case tila.HalytysTaso
            Case 0
                Dim kierros = (tila.Vuosi - 1) * 12 + tila.Kuukausi
                Dim tappiot = PerakkaisetTappiot(_peli.KuukausiHistoria, kierros)
                ' Months of fixed costs covered, with costs floored at 1: 30 000 € cash against 12
                ' 000 € costs gives 2.5.
                Dim turvattuKk = tila.KassaLopussa / Math.Max(1.0, tila.KiinteätKulutEur)
                Dim kannattavuus = KannattavuusNyt()
                Dim arvio = kannattavuus.Item1
                If tappiot >= 2 Then
                    AsetaViestiPaneeli($"Kassa riittää — mutta {tappiot} tappiollista kuukautta peräkkäin",
                        $"Kassa {tila.KassaLopussa:N0} € ({turvattuKk:N1} kk kulut). " &
                        If(arvio.PaasyyRivi >= 0, "Syy: " & arvio.Selitys,
                           "Tappio syö kassaa joka kuukausi: tarkista henkilöstö, hinnat ja kulut."),
                        Drawing.Color.FromArgb(255, 248, 220), Drawing.Color.FromArgb(140, 90, 0))
                    AsetaKannattavuusVihje(arvio)
                    Return
                End If
                If tila.HygieniaTulos = "heikko" Then
                    NaytaHygieniaViesti(tila, turvattuKk, tappiot)
                    Return
                End If
                If arvio.Taso = KannattavuusTaso.Keltainen OrElse arvio.Taso = KannattavuusTaso.Punainen OrElse
                   arvio.Taso = KannattavuusTaso.Sininen Then
                    AsetaViestiPaneeli(
                        If(tappiot = 1, "Kuukausi tappiollinen · ", $"Kassa kunnossa ({turvattuKk:N1} kk kulut) · ") &
                        kannattavuus.Item2 & arvio.Title,
                        arvio.Selitys, KulurakennePalkki.TasoTausta(arvio.Taso), KulurakennePalkki.TasoVari(arvio.Taso))
                    AsetaKannattavuusVihje(arvio)
                    Return
                End If
                If tila.HygieniaTulos = "puutteita" Then
                    NaytaHygieniaViesti(tila, turvattuKk, tappiot)
                    Return
                End If
                AsetaViestiPaneeli(If(tappiot = 1, "Kassa kunnossa — kuukausi tappiollinen", "Kaikki hyvin"),
                    $"Kassa {tila.KassaLopussa:N0} € — " & $"{turvattuKk:N1} " & "kuukauden kulut turvattuna." &
                    If(arvio.Taso = KannattavuusTaso.Vihrea, " " & kannattavuus.Item2 & arvio.Title.ToLower() & ".", ""),
                    Drawing.Color.FromArgb(230, 248, 235), Drawing.Color.FromArgb(20, 100, 50))
                ' The profitability hint is skipped only when there is no data to assess.
                If arvio.Taso <> KannattavuusTaso.EiTietoa Then
                    AsetaKannattavuusVihje(arvio)
                End If

            Case 1
                Dim arvio = KannattavuusNyt().Item1
                AsetaViestiPaneeli("⚠️ Varoitus — kassa lähestyy varoitusrajaa",
                    $"Kassa {tila.KassaLopussa:N0} € on alle kahden kuukauden kulujen. " &
                    If(arvio.PaasyyRivi >= 0, "Syy: " & arvio.Selitys,
                       "Harkitse markkinointikampanjaa tai erikoisillan järjestämistä."),
                    Drawing.Color.FromArgb(255, 248, 220), Drawing.Color.FromArgb(140, 90, 0))
                If arvio.Taso <> KannattavuusTaso.EiTietoa Then
                    AsetaKannattavuusVihje(arvio)
                End If
                ' The warning box appears when the level first reaches 1 or when the month lost
                ' money, so a low but profitable cash shows only the panel.
                If edellinenTaso < 1 OrElse tila.KuukausiTulosEur < 0 Then
                    MessageBox.Show(
                        $"Kassa ({tila.KassaLopussa:N0}{ChrW(160)}€) on alle kahden kuukauden kulujen " &
                        $"({tila.KiinteätKulutEur * 2.0:N0}{ChrW(160)}€)." & vbLf & vbLf &
                        "Ehdotuksia:" & vbLf &
                        "• Järjestä tilausravintolailta ensi kuussa" & vbLf &
                        "• Lisää markkinointibudjettia" & vbLf &
                        "• Vähennä tuntityöntekijöitä väliaikaisesti",
                        "Kassavaroitus — Taso 1", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If

            Case 2
                AsetaViestiPaneeli("🚨 KRIISI — Kassa kriittisellä tasolla!",
                    $"Kassa {tila.KassaLopussa:N0} € on alle yhden kuukauden kulujen. " &
                    "Välittömät toimenpiteet pakollisia.",
                    Drawing.Color.FromArgb(255, 230, 225), Drawing.Color.FromArgb(160, 30, 30))
                ' NaytaKriisilomake may add a loan to tila; tila is passed on by reference, so the
                ' change reaches the caller.
                NaytaKriisilomake(tila)

            Case 3
                NaytaKonkurssianalyysi(tila)
        End Select
    End Sub

    ''' <summary>
    ''' Shareholder loan: 20 000 € goes into equity and cash in _peli and into end cash and month
    ''' equity in tila, then the alarm level is recomputed.
    ''' </summary>
    Private Sub OtaPaaomalaina(ByRef tila As KuukausiTila)
        _peli.PaaomalainojaSaatu += 1
        _peli.OmaPaaoma += 20000.0
        _peli.KassaYhteensa += 20000.0
        Dim vanhaKassa = tila.KassaLopussa
        tila.KassaLopussa += 20000.0
        tila.OmaPaaomaKk += 20000.0
        tila.HalytysTaso = TarkistaKassa(tila.KassaLopussa, tila.KiinteätKulutEur - tila.InvestointiKulutEur)
        AsetaViestiPaneeli("Pääomalaina vastaanotettu",
            "+20 000 € pääomalainaa. Oma pääoma paranee. Pidemmällä tähtäimellä toiminnan on oltava kannattavaa.",
            Drawing.Color.FromArgb(235, 255, 235), Drawing.Color.FromArgb(20, 100, 50))
        MessageBox.Show(
            $"Osakkaat myönsivät pääomalainan {20000.0:N0}{ChrW(160)}€." & vbLf & vbLf &
            $"Kassa {vanhaKassa:N0}{ChrW(160)}€ → {tila.KassaLopussa:N0}{ChrW(160)}€" & vbLf &
            $"Oma pääoma {tila.OmaPaaomaKk:N0}{ChrW(160)}€" & vbLf & vbLf &
            "Pääomalaina on kertaluonteinen: lisää ei ole saatavilla.",
            "Pääomalaina myönnetty", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub NaytaKriisilomake(ByRef tila As KuukausiTila)
        ' lyhennysLisa spreads the 15 000 € loan over the repayment months: 60 months gives 250 €
        ' a month, and no repayment period gives 0.
        Dim lyhennysLisa = If(_peli.Perustiedot.LainanTakaisinmaksuKk > 0,
                              15000.0 / _peli.Perustiedot.LainanTakaisinmaksuKk, 0.0)
        Dim viesti = $"KRIISI! Kassa on {tila.KassaLopussa:N0} €" & vbLf &
                     $"Kuukausittaiset kiinteät kulut: {tila.KiinteätKulutEur:N0} €" & vbLf & vbLf &
                     "Pakollinen päätös — valitse toimenpide:" & vbLf & vbLf &
                     $"Pankkilaina: +{15000.0:N0} €, lyhennys kasvaa noin {lyhennysLisa:N0} €/kk ja korko juoksee." & vbLf & vbLf &
                     "Muut keinot teet itse kuukausisivulla:" & vbLf &
                     "• vähennä tuntityötä tai vakituisia (Vuorolista…)" & vbLf &
                     "• karsi markkinointia ja muita kuluja" & vbLf &
                     "• järjestä tilausravintolailtoja tai nosta myyntiä" & vbLf & vbLf &
                     "VAROITUS: Ilman toimenpiteitä seuraava kuukausi voi olla konkurssi. Laina ostaa aikaa, mutta ei korjaa kannattavuutta."
        ' If the bank refuses, the shareholder loan is offered when still available, otherwise the
        ' remaining options are explained; if the bank agrees, a 15 000 € loan is offered below.
        Dim pankki = PankkiMyontaaLisalainan(_peli)
        If Not pankki.Item1 Then
            If PaaomalainaSaatavilla(_peli) Then
                If MessageBox.Show(
                    $"KRIISI! Kassa on {tila.KassaLopussa:N0}{ChrW(160)}€" & vbLf &
                    $"Kuukausittaiset kiinteät kulut: {tila.KiinteätKulutEur:N0}{ChrW(160)}€" & vbLf & vbLf &
                    "Pankki ei myönnä lisälainaa:" & vbLf & pankki.Item2 & vbLf & vbLf &
                    $"Osakkaat voivat antaa pääomalainan {20000.0:N0}{ChrW(160)}€ (kerran pelissä, ei korkoa). " &
                    "Se vahvistaa myös omaa pääomaa, mutta ei korjaa kannattavuutta." & vbLf & vbLf &
                    "Kyllä = ota pääomalaina" & vbLf &
                    "Ei = ei tässä kuussa (karsi kuluja tai nosta myyntiä)",
                    "KRIISI — Taso 2", MessageBoxButtons.YesNo, MessageBoxIcon.Error) = DialogResult.Yes Then
                    OtaPaaomalaina(tila)
                    Return
                End If
            Else
                MessageBox.Show(
                    $"KRIISI! Kassa on {tila.KassaLopussa:N0} €" & vbLf &
                    $"Kuukausittaiset kiinteät kulut: {tila.KiinteätKulutEur:N0} €" & vbLf & vbLf &
                    "Pankki ei myönnä lisälainaa:" & vbLf & pankki.Item2 & vbLf & vbLf &
                    "Osakkaiden pääomalaina on jo käytetty." & vbLf & vbLf &
                    "Jäljellä olevat keinot: karsi kuluja (henkilöstö, vuokraneuvottelu), järjestä tilausravintolailtoja tai nosta myyntiä.",
                    "KRIISI — Taso 2", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            AsetaViestiPaneeli("🚨 Lisälaina hylätty", "Pankki ei myönnä enempää lainaa. Kulut on sopeutettava nopeasti.",
                Drawing.Color.FromArgb(255, 230, 225), Drawing.Color.FromArgb(160, 30, 30))
            Return
        End If

        ' The remaining count shown is 2 minus the bank loans already granted; taking a loan
        ' raises LisalainojaMyonnetty and adds the money to both _peli and tila.
        If MessageBox.Show(viesti & vbLf & vbLf &
                           $"OK = hae pankkilaina (+15 000 €, lisälainoja jäljellä {2 - _peli.LisalainojaMyonnetty} kpl)" & vbLf &
                           "Peruuta = ei lainaa tässä kuussa",
                           "KRIISI — Taso 2", MessageBoxButtons.OKCancel, MessageBoxIcon.Error) = DialogResult.OK Then
            _peli.LisalainojaMyonnetty += 1
            _peli.KassaYhteensa += 15000.0
            _peli.Perustiedot.LainanMaara += 15000.0
            _peli.VierasPaaoma += 15000.0
            tila.KassaLopussa += 15000.0
            tila.VierasPaaomaLopussa += 15000.0
            AsetaViestiPaneeli("Lisärahoitus haettu", "Pankkilaina +15 000 € — kuukausittainen lyhennys kasvaa.",
                Drawing.Color.FromArgb(255, 248, 220), Drawing.Color.FromArgb(120, 80, 0))
        End If
    End Sub

    Private Sub NaytaKonkurssianalyysi(tila As KuukausiTila)
        ' LaskeKonkurssiAnalyysi returns a string dictionary. The three optional notes are read
        ' only if present, while the other keys used below must exist, since the indexer throws
        ' for a missing key. Trailing line feeds are trimmed from the message.
        Dim analyysi = LaskeKonkurssiAnalyysi(_peli.KuukausiHistoria, _peli.Perustiedot, Aloituskassa(_peli),
                                              PerustamisvaiheenPuskuriSuositus(_peli), _peli.Sijainti,
                                              HenkilostokuluOsuus(_peli))
        Dim etukateen = If(analyysi.ContainsKey("EtukateenSelvitettavaa"), analyysi("EtukateenSelvitettavaa"), "")
        Dim yel = If(analyysi.ContainsKey("YELHuomio"), analyysi("YELHuomio"), "")
        Dim toimintakielto = If(analyysi.ContainsKey("ToimintakieltoHuomio"), analyysi("ToimintakieltoHuomio"), "")
        MessageBox.Show(
            ("KONKURSSI — Kassa on tyhjentynyt." & vbLf & vbLf &
             "Toimintakuukausia selvitty: " & analyysi("SelviytyiKuukausia") & " / 60 (konkurssi " & analyysi("PelattujaKuukausia") & ". kuukautena)" & vbLf &
             "Tappiollisia kuukausia: " & analyysi("TappiokKuukausia") & " / " & analyysi("PelattujaKuukausia") & vbLf &
             "Keskimääräinen tappio: " & If(analyysi.ContainsKey("KeskimaaraineenTappio"), analyysi("KeskimaaraineenTappio"), "—") & vbLf & vbLf &
             "Suurin virhe: " & analyysi("SuurinVirhe") & vbLf & vbLf &
             analyysi("OlisitSelviytynyt") & vbLf & vbLf &
             If(toimintakielto <> "", "Lisäksi: " & toimintakielto & vbLf & vbLf, "") &
             If(yel <> "", "Lisäksi: " & yel & vbLf & vbLf, "") &
             If(etukateen <> "", etukateen, "")).TrimEnd(ChrW(10)),
            "Konkurssianalyysi", MessageBoxButtons.OK, MessageBoxIcon.Error)
        _peliPaattynyt = True
        Call New LoppuAnalyysiForm(_peli, False).Show()
        Me.Hide()
    End Sub

    ' ============================================================
    ' NÄYTÖN PÄIVITYS
    ' ============================================================
    Private Sub NaytaTulos(tila As KuukausiTila)
        ' Fills the eight cards from a month result. Cash colour follows the alarm level: 0 green,
        ' 1 amber, higher red. Waste is green up to 5 %, amber up to 9 % and red above; payables
        ' turnover is green up to 30 days, amber up to 50 and red above.
        lblAsiakasMaaraArvo.Text = tila.AsiakasMaaraKk.ToString("N0") & " hlö"
        lblMyyntiArvo.Text = tila.MyyntiEur.ToString("N0") & " €"
        lblLVArvo.Text = tila.LiikevaihtoBrutto.ToString("N0") & " €"
        lblKateArvo.Text = tila.MyyntiKateEur.ToString("N0") & " €"
        lblKuluArvo.Text = tila.KiinteätKulutEur.ToString("N0") & " €"
        lblTulosArvo.Text = If(tila.KuukausiTulosEur >= 0, "+", "") & tila.KuukausiTulosEur.ToString("N0") & " €"
        lblTulosArvo.ForeColor = If(tila.KuukausiTulosEur >= 0,
            Drawing.Color.FromArgb(20, 100, 50), Drawing.Color.FromArgb(160, 30, 30))
        lblKassaArvo.Text = tila.KassaLopussa.ToString("N0") & " €"
        If lblKassaEdArvo IsNot Nothing Then
            lblKassaEdArvo.Text = tila.KassaAlussa.ToString("N0") & " €"
            lblKassaEdArvo.ForeColor = If(tila.KassaAlussa >= 0, Drawing.Color.DimGray, Drawing.Color.FromArgb(160, 30, 30))
        End If
        Select Case tila.HalytysTaso
            Case 0
                lblKassaArvo.ForeColor = Drawing.Color.FromArgb(20, 100, 50)
            Case 1
                lblKassaArvo.ForeColor = Drawing.Color.FromArgb(140, 90, 0)
            Case Else
                lblKassaArvo.ForeColor = Drawing.Color.FromArgb(160, 30, 30)
        End Select
        If lblHavikkiArvo IsNot Nothing Then
            Dim havikkiPros = tila.HavikkiProsentti * 100.0
            lblHavikkiArvo.Text = havikkiPros.ToString("N1") & " %"
            lblHavikkiArvo.ForeColor = If(havikkiPros <= 5, Drawing.Color.FromArgb(20, 100, 50),
                                       If(havikkiPros <= 9, Drawing.Color.FromArgb(140, 90, 0), Drawing.Color.FromArgb(160, 30, 30)))
        End If
        If lblOstovelkiKiertoArvo IsNot Nothing Then
            Dim kiertoVrk = tila.OstovelkienKiertoVrk
            lblOstovelkiKiertoArvo.Text = kiertoVrk.ToString("N0") & " vrk"
            lblOstovelkiKiertoArvo.ForeColor = If(kiertoVrk <= 30, Drawing.Color.FromArgb(20, 100, 50),
                                               If(kiertoVrk <= 50, Drawing.Color.FromArgb(140, 90, 0), Drawing.Color.FromArgb(160, 30, 30)))
        End If
        AsetaHygieniaTaso(tila.HygieniaTulos)
        ' The reputation bar is capped at 100 for the ProgressBar. AsetaMaineVihje then rewrites
        ' the label from _peli's reputation with a trend arrow.
        prgMaine.Value = CInt(Math.Min(100.0, tila.MaineIndeksi))
        lblMaineArvo.Text = CInt(tila.MaineIndeksi) & " / 100"
        lblMaineArvo.ForeColor = If(tila.MaineIndeksi >= 70, Drawing.Color.FromArgb(20, 100, 50), Drawing.Color.FromArgb(160, 80, 0))
        AsetaMaineVihje()
    End Sub

    Private Sub PaivitaYlapalkki()
        ' Progress counts completed months: year 2 month 3 gives 14, capped at the bar's 60.
        lblVuosiKk.Text = $"Vuosi {_peli.AktiivinenVuosi} / " & _kuukaudet(_peli.AktiivinenKuukausi - 1)
        Dim edistys = (_peli.AktiivinenVuosi - 1) * 12 + _peli.AktiivinenKuukausi - 1
        prgVuosiEdistys.Value = Math.Min(60, edistys)
        lblKassaTilanne.Text = $"Kassa: {_peli.KassaYhteensa:N0} €"
        lblKassaTilanne.ForeColor = If(_peli.KassaYhteensa > 0,
            Drawing.Color.FromArgb(120, 220, 140), Drawing.Color.FromArgb(255, 120, 100))
        lblMaineTilanne.Text = $"Maine: {CInt(_peli.MaineIndeksi)} / 100"
        AsetaMaineVihje()
        lblOmaPaaomaTilanne.Text = $"Oma pääoma: {_peli.OmaPaaoma:N0} €"
        ' Equity colour is green when zero or more, amber while negative for under six months, and
        ' red after that.
        If _peli.OmaPaaoma >= 0 Then
            lblOmaPaaomaTilanne.ForeColor = Drawing.Color.FromArgb(120, 220, 140)
        ElseIf _peli.OmaPaaomaNegKk < 6 Then
            lblOmaPaaomaTilanne.ForeColor = Drawing.Color.FromArgb(255, 200, 80)
        Else
            lblOmaPaaomaTilanne.ForeColor = Drawing.Color.FromArgb(255, 100, 80)
        End If
    End Sub

    Private Sub AsetaMaineVihje()
        ' Needs both the bar and the slider, since the reputation explanation and trend arrow
        ' depend on the price factor.
        If prgMaine Is Nothing OrElse trkHintaKerroin Is Nothing Then Return
        Dim kerroin = trkHintaKerroin.Value / 100.0
        Dim selitys = MaineSelitys(_peli, kerroin)
        For Each ctl As Control In New Object() {prgMaine, lblMaineArvo, lblMaineTilanne}
            If ctl IsNot Nothing Then
                _viestiVihje.SetToolTip(ctl, selitys)
            End If
        Next
        If lblMaineArvo IsNot Nothing Then
            lblMaineArvo.Text = CInt(_peli.MaineIndeksi) & " / 100 " & MaineNuoli(_peli, kerroin)
        End If
    End Sub

    ''' <summary>
    ''' Maps the hygiene result string to label text and colours; any string other than priima,
    ''' kunnossa or puutteita counts as weak.
    ''' </summary>
    Private Sub AsetaHygieniaTaso(hygieniaTulos As String)
        Dim selite As String
        Dim tausta As Drawing.Color
        Select Case hygieniaTulos
            Case "priima"
                selite = "Priima"
                tausta = Drawing.Color.FromArgb(220, 255, 225)
                lblHygieniaSelite.ForeColor = Drawing.Color.FromArgb(20, 120, 50)
            Case "kunnossa"
                selite = "Kunnossa"
                tausta = Drawing.Color.FromArgb(255, 252, 210)
                lblHygieniaSelite.ForeColor = Drawing.Color.FromArgb(120, 100, 0)
            Case "puutteita"
                selite = "Puutteita"
                tausta = Drawing.Color.FromArgb(255, 235, 210)
                lblHygieniaSelite.ForeColor = Drawing.Color.FromArgb(160, 80, 0)
            Case Else
                selite = "Heikko"
                tausta = Drawing.Color.FromArgb(255, 220, 220)
                lblHygieniaSelite.ForeColor = Drawing.Color.FromArgb(160, 30, 30)
        End Select
        pnlHygienia.BackColor = tausta
        lblHygieniaSelite.Text = selite
        Dim kuvake = Kuvakkeet.TahtiKuvake(hygieniaTulos, 32)
        If kuvake IsNot Nothing Then
            picHygieniaKuvake.Image = kuvake
            picHygieniaKuvake.Visible = True
            lblHygieniaKuvake.Visible = False
            Return
        End If
        picHygieniaKuvake.Visible = False
        lblHygieniaKuvake.Text = Kuvakkeet.TahtiTeksti(hygieniaTulos)
        lblHygieniaKuvake.Visible = True
    End Sub

    ''' <summary>
    ''' Resets the result cards to dashes at the start of a month, then shows the current cash,
    ''' reputation and hygiene. The history strip is drawn only after round 1, when past months can
    ''' exist.
    ''' </summary>
    Private Sub PaivitaTulosPaneeli()
        For Each lbl As Label In New Label() {lblAsiakasMaaraArvo, lblMyyntiArvo, lblLVArvo, lblKateArvo,
                                              lblKuluArvo, lblTulosArvo, lblKassaArvo, lblKassaEdArvo}
            If lbl IsNot Nothing Then
                lbl.Text = "—"
            End If
        Next
        lblKassaArvo.Text = _peli.KassaYhteensa.ToString("N0") & " €"
        prgMaine.Value = CInt(Math.Min(100.0, _peli.MaineIndeksi))
        lblMaineArvo.Text = CInt(_peli.MaineIndeksi) & " / 100"
        AsetaMaineVihje()
        AsetaHygieniaTaso(LaskeHygieniaTulos(_peli.HygieniaIndeksi))
        If (_peli.AktiivinenVuosi - 1) * 12 + _peli.AktiivinenKuukausi > 1 Then
            PaivitaKassaHistoria()
        End If
    End Sub

    Private Sub PaivitaKassaHistoria()
        Dim viimeisin = (_peli.AktiivinenVuosi - 1) * 12 + _peli.AktiivinenKuukausi - 1
        Dim kassat As New List(Of Double)
        ' This reads up to 13 slots, from viimeisin − 12 to viimeisin. Slots that have not run
        ' have Vuosi 0 and are skipped, and the list is trimmed to the last 12. For example, in
        ' year 2, month 8, slots 7..19 are read.
        For i = Math.Max(0, viimeisin - 12) To viimeisin
            If i < _peli.KuukausiHistoria.Length AndAlso _peli.KuukausiHistoria(i).Vuosi > 0 Then
                kassat.Add(_peli.KuukausiHistoria(i).KassaLopussa)
            End If
        Next
        ' RemoveRange drops the oldest entries, so only the last 12 remain for the 12 bars.
        If kassat.Count > 12 Then
            kassat.RemoveRange(0, kassat.Count - 12)
        End If
        ' Bars are scaled against the largest cash, with the divisor floored at 1. They are at
        ' least 2 px tall and grow up from y = 34. Example: 10 000 against a top of 40 000 is 7 px
        ' at y = 27. Zero or negative cash draws a 2 px red bar.
        Dim suurin = If(kassat.Count > 0, kassat.Max(), _peli.KassaYhteensa)
        For i = 0 To Math.Min(11, kassat.Count - 1)
            Dim kassa = kassat(i)
            Dim korkeus = CInt(Math.Max(2.0, kassa / Math.Max(1.0, suurin) * 28.0))
            _kassaHistoriaPalkit(i).Size = New Drawing.Size(38, korkeus)
            _kassaHistoriaPalkit(i).Location = New Drawing.Point(4 + i * 44, 34 - korkeus)
            _kassaHistoriaPalkit(i).BackColor = If(kassa > 0,
                Drawing.Color.FromArgb(60, 140, 80), Drawing.Color.FromArgb(180, 50, 50))
        Next
    End Sub

    ''' <summary>Laskee kassaennusteen nykyisillä päätöksillä seuraavasta maksettavasta kuukaudesta alkaen.</summary>
    Private Function LaskeEnnuste(kuukausia As Integer, Optional pelitila As PeliTila? = Nothing) As List(Of EnnusteKuukausi)
        ' Returns Nothing until the decision controls exist. The forecast starts from the next
        ' month once this month is run and is empty past round 60. The field's hours are put into
        ' the game copy before LaskeKassaEnnuste runs.
        If trkHintaKerroin Is Nothing OrElse nudMarkkinointiKulu Is Nothing OrElse nudTuntityontekijat Is Nothing Then
            Return Nothing
        End If
        Dim vuosi = _peli.AktiivinenVuosi
        Dim kk = _peli.AktiivinenKuukausi
        If _kierrosAjettu Then
            kk += 1
            If kk > 12 Then
                kk = 1
                vuosi += 1
            End If
        End If
        If (vuosi - 1) * 12 + kk > 60 Then
            Return New List(Of EnnusteKuukausi)()
        End If
        ' pelitila lets the investment dialog forecast a state it is editing; otherwise the copy
        ' is taken from _peli.
        Dim peli = If(pelitila.HasValue, pelitila.Value, _peli)
        If OnVuorolista Then
            peli.Vuorolista.TuntityoTunnit = CDbl(nudTuntityontekijat.Value)
        Else
            Dim perustiedot = peli.Perustiedot
            perustiedot.TuntityontekijatKk = CDbl(nudTuntityontekijat.Value)
            peli.Perustiedot = perustiedot
        End If
        Return LaskeKassaEnnuste(peli, vuosi, kk, kuukausia, trkHintaKerroin.Value / 100.0,
                                 CDbl(nudMarkkinointiKulu.Value), _markkinointiPutki)
    End Function

    ''' <summary>
    ''' Refreshes the forecast line. If EnnusteenVaje finds a shortfall, the line names the first
    ''' month under the minimum; otherwise it shows the lowest end-of-month cash in the next 12
    ''' months. It is left empty when there is no forecast.
    ''' </summary>
    Private Sub PaivitaKassaEnnuste()
        If lblEnnuste Is Nothing OrElse _peliPaattynyt Then Return
        _ennuste = LaskeEnnuste(12)
        If _ennuste Is Nothing OrElse _ennuste.Count = 0 Then
            lblEnnuste.Text = ""
            Return
        End If
        Dim vaje = EnnusteenVaje(_ennuste)
        If vaje.Item2.HasValue Then
            Dim vajeKuukausi = vaje.Item2.Value
            lblEnnuste.Text = "⚠ Ennuste: kassa alittaa minimin " & AikajanaKontrolli.KkNimiLyhyt(vajeKuukausi.Kierros) &
                              " (vaje " & AikajanaKontrolli.Eur(vaje.Item1) & ") ›"
            lblEnnuste.ForeColor = Drawing.Color.FromArgb(170, 40, 40)
            Return
        End If
        ' OrderBy keeps the original order for equal keys, so on a tie First returns the earliest
        ' month with the lowest cash.
        Dim pienin = _ennuste.OrderBy(Function(x) x.KassaLopussa).First()
        lblEnnuste.Text = "Ennuste 12 kk: pienin kassa " & AikajanaKontrolli.Eur(pienin.KassaLopussa) &
                          " (" & AikajanaKontrolli.KkNimiLyhyt(pienin.Kierros) & ") ›"
        lblEnnuste.ForeColor = Drawing.Color.FromArgb(30, 80, 150)
    End Sub

    Private Sub NaytaOhjeViesti()
        ' The forecast is refreshed before the help text, which includes this month's seasonal
        ' factor and a licence reminder.
        PaivitaKassaEnnuste()
        AsetaViestiPaneeli("Ohje — tee kuukausipäätöksesi",
            "Säädä hinnoittelu, henkilöstö, markkinointi ja tapahtumat. Paina 'Aja kuukausi' kun olet valmis. Kausikerroin: " &
            LaskeKausiKerroin(_peli.Sijainti, _peli.AktiivinenVuosi, _peli.AktiivinenKuukausi).ToString("N2") & "×" &
            AnniskeluMuistutus(),
            Drawing.Color.FromArgb(235, 240, 255), Drawing.Color.FromArgb(30, 50, 120))
    End Sub

    Private Function AnniskeluMuistutus() As String
        ' No reminder without licensed products, or once the licence is in force for this round.
        If Not OnLuvanvaraisia(_peli.Myyntirakenne) Then Return ""
        Dim kierros = (_peli.AktiivinenVuosi - 1) * 12 + _peli.AktiivinenKuukausi
        If AnniskeluVoimassa(_peli, kierros) Then Return ""
        Return " ⚠ " & LupavaatimusTeksti(_peli.Myyntirakenne) &
               $" Niiden osuus ({LuvanvarainenOsuus(_peli.Myyntirakenne):N0} % myynnistä) jää pois, kunnes lupa on voimassa (Investoinnit…)."
    End Function

    ''' <summary>Kannattavuusarvio toteutuneista kuukausista (vähintään 3) tai muuten 12 kk ennusteesta.</summary>
    Private Function KannattavuusNyt() As (KannattavuusArvio, String)
        ' Uses actual results, up to the last 12 months, once at least 3 months are played; before
        ' that it uses the 12-month forecast. The string is the prefix shown before the assessment
        ' title.
        If PelatutKuukaudet(_peli.KuukausiHistoria) >= 3 Then
            Dim rakenne = KulurakenneHistoriasta(_peli, 12)
            Return (ArvioiKannattavuus(rakenne), $"{rakenne.Months} kk: ")
        End If
        Dim ennuste = LaskeEnnuste(12)
        Return (ArvioiKannattavuus(KulurakenneEnnusteesta(ennuste, 12)), "ennuste 12 kk: ")
    End Function

    Private Sub AsetaKannattavuusVihje(arvio As KannattavuusArvio)
        ' The hint covers the whole message panel. AsetaViestiPaneeli clears it at the next
        ' message, so it has to be set after that call.
        Dim vihje = KulurakennePalkki.VihjeTeksti(arvio)
        For Each ctl As Control In New Object() {pnlViesti, lblViestiOtsikko, lblViestiTeksti}
            _viestiVihje.SetToolTip(ctl, vihje)
        Next
    End Sub

    Private Sub AsetaViestiPaneeli(otsikko As String, teksti As String, taustaVari As Drawing.Color, tekstiVari As Drawing.Color)
        ' Clears the profitability tooltip first, so a new message does not carry an old hint.
        For Each ctl As Control In New Object() {pnlViesti, lblViestiOtsikko, lblViestiTeksti}
            _viestiVihje.SetToolTip(ctl, Nothing)
        Next
        pnlViesti.BackColor = taustaVari
        lblViestiOtsikko.Text = otsikko
        lblViestiOtsikko.ForeColor = tekstiVari
        lblViestiTeksti.Text = teksti
        lblViestiTeksti.ForeColor = tekstiVari
    End Sub

    Private Sub KuukausiForm_Load(sender As Object, e As EventArgs) Handles Me.Load
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Asks only when the user closes a visible form of a running game that has not already
        ' been confirmed. Hidden forms, ended games and other close reasons pass straight through.
        ' No is the default button, and any answer but Yes cancels the close.
        If e.CloseReason = Windows.Forms.CloseReason.UserClosing AndAlso Visible AndAlso
           Not _peliPaattynyt AndAlso Not _sulkeminenVahvistettu Then
            Dim tilanne = If(_kierrosAjettu,
                $"vuosi {_peli.AktiivinenVuosi}, kuukausi {_peli.AktiivinenKuukausi} ajettu",
                $"vuoden {_peli.AktiivinenVuosi} kuukauden {_peli.AktiivinenKuukausi} alku")
            Dim viesti = "Olet sulkemassa ohjelman kesken simulaation." & vbCrLf & vbCrLf &
                         $"Peli ei katoa: se on tallessa automaattitallennuksessa ({tilanne}). " &
                         "Voit jatkaa sitä aloitusikkunan Jatka tallennettua peliä -painikkeella." & vbCrLf &
                         If(_kierrosAjettu, "", "Tämän kuukauden päätökset eivät tallennu, koska kuukautta ei ole vielä ajettu." & vbCrLf) &
                         vbCrLf & "Jos haluat tallentaa pelin omalla nimellä (esim. palautettavaksi), valitse Ei ja paina Tallenna peli… -painiketta." &
                         vbCrLf & vbCrLf & "Suljetaanko ohjelma?"
            If MessageBox.Show(Me, viesti, "Suljetaanko RavintolaSimulaatio?", MessageBoxButtons.YesNo,
                               MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                e.Cancel = True
            Else
                _sulkeminenVahvistettu = True
            End If
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        ' Nothing more is done when the application itself is exiting; otherwise
        ' Sovellus.SuljeJosEiNakyviaLomakkeita is called with this form.
        If e.CloseReason <> Windows.Forms.CloseReason.ApplicationExitCall Then
            Sovellus.SuljeJosEiNakyviaLomakkeita(Me)
        End If
    End Sub

End Class
