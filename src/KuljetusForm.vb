' Drives the optional home-delivery step of the restaurant setup: the player picks one of four
' delivery models and edits contract and operating assumptions, and every change immediately
' recomputes a per-order comparison and a one-month estimate. Field values flow from a contract
' object into the controls through AsetaKentat, and from the controls back into a contract through
' KoostaSopimus (for calculation and the game) or TallennaLuonnos (for the setup draft). The
' current model index in _malli decides which groups are enabled, which contract fields are
' zeroed, and whether LaskeJaNayta shows figures or dashes. Leaving backwards stores the draft and
' closes the form. Starting the simulation writes the contract into the game state, clears the
' draft and opens the monthly view.
Imports CalcEngine

Public Class KuljetusForm

    Private _peli As PeliTila
    Private ReadOnly _edellinen As Form
    ''' <summary>
    ''' Selected delivery model, 0–3, matching both the index in _malliNapit and each radio button's
    ''' Tag; 0 means no delivery.
    ''' </summary>
    Private _malli As Integer = 0
    ''' <summary>
    ''' True while AsetaKentat fills the fields in bulk, so that each NumericUpDown's ValueChanged
    ''' does not start a recalculation on half-updated values.
    ''' </summary>
    Private _paivitetaan As Boolean = False

    ''' <summary>
    ''' Four radio buttons, one per delivery model, indexed by model number.
    ''' </summary>
    Private _malliNapit(3) As RadioButton
    ''' <summary>
    ''' Value cells of the eight-row per-order table: hall column and delivery column, filled by
    ''' LaskeJaNayta in the order of the row captions.
    ''' </summary>
    Private _tauluSali(7), _tauluKuljetus(7) As Label

    ''' <summary>
    ''' Starting values come from the setup draft if it already holds a delivery contract, else from
    ''' the game if it has a non-zero model, else from model 1 defaults while _malli stays 0. That
    ''' last case lets a later model choice start from sensible volume figures. The stored weekday
    ''' choice is clamped to 0–2 because the combo box has exactly three items.
    ''' </summary>
    Public Sub New(peli As PeliTila, edellinen As Form)
        _peli = peli
        _edellinen = edellinen

        AlustaLomake()
        AlustaKontrollit()

        If PerustamisLuonnos.OnKuljetus Then
            _malli = PerustamisLuonnos.Kuljetus.Malli
            AsetaKentat(PerustamisLuonnos.Kuljetus)
            cmbPaivat.SelectedIndex = Math.Max(0, Math.Min(2, PerustamisLuonnos.KuljetusPaivat))
        ElseIf _peli.Kuljetus.Malli <> 0 Then
            _malli = _peli.Kuljetus.Malli
            AsetaKentat(_peli.Kuljetus)
            cmbPaivat.SelectedIndex = Math.Max(0, Math.Min(2, _peli.KuljetusPaivat))
        Else
            AsetaKentat(OletusSopimus(1))
        End If

        ' Checking the button raises MalliMuuttui. For a loaded non-zero model that handler takes
        ' its early-return branch, so the loaded values are not overwritten by model defaults.
        _malliNapit(_malli).Checked = True
        PaivitaKaytettavyys()
        LaskeJaNayta()
    End Sub

    Private Sub AlustaLomake()
        Text = "RavintolaSimulaatio 2026 — Vaihe 4: Kotiinkuljetus (valinnainen)"
        Kuvakkeet.AsetaIkoni(Me)
        Size = New Size(1060, 840)
        MinimumSize = New Size(980, 720)
        StartPosition = FormStartPosition.CenterScreen
        BackColor = Color.FromArgb(245, 245, 240)
        Font = New Font("Segoe UI", 9)
        Sovellus.SovitaNaytolle(Me, True)
    End Sub

    ''' <summary>
    ''' Builds the whole layout in code. The left side holds the editable groups and the right panel
    ''' holds the result table, the monthly cards and the notes; the result labels are kept in
    ''' fields for LaskeJaNayta.
    ''' </summary>
    Private Sub AlustaKontrollit()
        Dim ots = New Panel With {.Dock = DockStyle.Top, .Height = 70, .BackColor = Color.FromArgb(150, 90, 20)}
        ots.Controls.AddRange(New Control() {
            New Label() With {.Text = "Vaihe 4 — Kotiinkuljetus (valinnainen)", .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = Color.White, .AutoSize = True, .Location = New Point(20, 12)},
            New Label() With {.Text = "Kuljetus kannattaa vain, jos se tuo lisämyyntiä eikä syö omaa salimyyntiä. Kokeile eri sopimuksia — laskelma päivittyy heti.", .Font = New Font("Segoe UI", 9), .ForeColor = Color.FromArgb(250, 225, 190), .AutoSize = True, .Location = New Point(22, 42)}})
        Controls.Add(ots)

        Dim vasen = New Panel With {.Location = New Point(10, 80), .Size = New Size(520, 660), .AutoScroll = True}

        Dim grpMalli = New GroupBox With {.Text = "Toimitusmalli", .Location = New Point(10, 6), .Size = New Size(490, 150), .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        Dim mallit = {
            ("Ei kotiinkuljetusta", "Pelkkä sali (kuten versiossa 1.4)"),
            ("Kuljetusalusta kuljettaa", "Alusta hoitaa tilaukset ja lähetit — korkein komissio"),
            ("Oma kuljetus, tilaus alustalta", "Pienempi komissio, kuljettajat ja auto omalla kustannuksella"),
            ("Oma verkkokauppa ja oma kuljetus", "Ei komissiota, mutta asiakkaat on houkuteltava itse")}
        Dim my = 22
        ' Each pass places a radio button and its description 31 px below the previous one,
        ' starting at y = 22.
        For i = 0 To 3
            Dim nap = New RadioButton() With {.Text = mallit(i).Item1, .Location = New Point(14, my), .Size = New Size(272, 20), .Font = New Font("Segoe UI", 8.5, FontStyle.Bold), .Tag = i}
            AddHandler nap.CheckedChanged, AddressOf MalliMuuttui
            Dim kuv = New Label() With {.Text = mallit(i).Item2, .Location = New Point(290, my + 2), .Size = New Size(194, 30), .Font = New Font("Segoe UI", 7.5), .ForeColor = Color.DimGray}
            grpMalli.Controls.AddRange(New Control() {nap, kuv})
            _malliNapit(i) = nap
            my += 31
        Next

        ' Each LisaaKentta call sets the field's minimum, maximum, decimal places and step. These
        ' ranges are also the limits that Rajaa clamps stored contract values into.
        grpSopimus = New GroupBox With {.Text = "Sopimusehdot", .Location = New Point(10, 162), .Size = New Size(490, 140), .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        nudKomissio = LisaaKentta(grpSopimus, "Komissio %", 12, 24, 0D, 50D, 1, 1D)
        nudNakyvyys = LisaaKentta(grpSopimus, "Näkyvyyslisä %", 12, 52, 0D, 20D, 1, 0.5D)
        nudTilitysviive = LisaaKentta(grpSopimus, "Tilitysviive vrk", 12, 80, 0D, 60D, 0, 1D)
        nudKkMaksu = LisaaKentta(grpSopimus, "Kuukausimaksu €/kk", 250, 24, 0D, 3000D, 0, 50D)
        nudKayttoonotto = LisaaKentta(grpSopimus, "Käyttöönotto €", 250, 52, 0D, 20000D, 0, 250D)
        nudMaksuliikenne = LisaaKentta(grpSopimus, "Maksuliikenne %", 250, 80, 0D, 5D, 1, 0.1D)
        Dim vinkki = New Label() With {.Text = "Komissio lasketaan kuljetusmyynnistä. Sopimukset vaihtelevat ravintolakohtaisesti — syötä oman (tai kuvitellun) sopimuksesi luvut.", .Location = New Point(12, 106), .Size = New Size(470, 30), .Font = New Font("Segoe UI", 7.5, FontStyle.Italic), .ForeColor = Color.DimGray}
        grpSopimus.Controls.Add(vinkki)

        grpToiminta = New GroupBox With {.Text = "Toimintaoletukset (arvioita, ei tilastoja)", .Location = New Point(10, 308), .Size = New Size(490, 170), .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        nudTilauksiaPv = LisaaKentta(grpToiminta, "Tilauksia / päivä", 12, 24, 0D, 300D, 0, 1D)
        nudTilausKeskiostos = LisaaKentta(grpToiminta, "Tilaus salihinnoin €", 12, 52, 3D, 150D, 1, 0.5D)
        nudPakkaus = LisaaKentta(grpToiminta, "Pakkaus €/tilaus", 12, 80, 0D, 10D, 2, 0.05D)
        nudKannibalisaatio = LisaaKentta(grpToiminta, "Salista siirtyy %", 250, 24, 0D, 100D, 0, 5D)
        nudKorotus = LisaaKentta(grpToiminta, "Hinnankorotus %", 250, 52, -20D, 60D, 0, 1D)
        Dim lpaiva = New Label() With {.Text = "Toimituspäivät", .Location = New Point(250, 83), .Size = New Size(130, 16), .Font = New Font("Segoe UI", 8.5)}
        ' The item order fixes the stored day-choice index: 0 all days, 1 Monday–Thursday, 2
        ' Friday–Sunday.
        cmbPaivat = New ComboBox() With {.Location = New Point(385, 80), .Size = New Size(95, 22), .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 8.5)}
        cmbPaivat.Items.AddRange(New Object() {"Kaikki päivät", "Vain ma–to", "Vain pe–su"})
        cmbPaivat.SelectedIndex = 0
        AddHandler cmbPaivat.SelectedIndexChanged, AddressOf KenttaMuuttui
        grpToiminta.Controls.AddRange(New Control() {lpaiva, cmbPaivat})
        Dim vinkki2 = New Label() With {.Text = "Tilaus salihinnoin = pelkkä ruoka, jonka asiakas tilaisi salissa. Salista siirtyy = osuus tilaajista, jotka olisivat muuten syöneet salissa (kannibalisaatio). Kuukausisivulla voit kytkeä kuljetuksen päälle/pois ja muuttaa päiviä ja hinnankorotusta.", .Location = New Point(12, 110), .Size = New Size(470, 56), .Font = New Font("Segoe UI", 7.5, FontStyle.Italic), .ForeColor = Color.DimGray}
        grpToiminta.Controls.Add(vinkki2)

        ' The group caption numbers the models from 1, while the code numbers them from 0; this
        ' group is enabled for models 2 and 3 in code.
        grpOmaKuljetus = New GroupBox With {.Text = "Oma kuljetus (mallit 3 ja 4)", .Location = New Point(10, 484), .Size = New Size(490, 112), .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        nudKuljetusKulu = LisaaKentta(grpOmaKuljetus, "Kuljetuskulu €/tilaus", 12, 24, 0D, 30D, 2, 0.1D)
        nudToimitusmaksu = LisaaKentta(grpOmaKuljetus, "Toimitusmaksu €", 12, 52, 0D, 20D, 2, 0.1D)
        nudKiinteaKk = LisaaKentta(grpOmaKuljetus, "Auto ym. €/kk", 250, 24, 0D, 10000D, 0, 50D)
        Dim vinkki3 = New Label() With {.Text = "Kuljetuskulu = kuljettajan palkka sivukuluineen ja ajokulut tilausta kohden. Toimitusmaksu (alv 0 %) = asiakkaan maksama maksu, joka jää ravintolalle. Auto ym. = leasing, vakuutus ja muut kiinteät kulut kuukaudessa.", .Location = New Point(12, 78), .Size = New Size(470, 30), .Font = New Font("Segoe UI", 7.5, FontStyle.Italic), .ForeColor = Color.DimGray}
        vinkki3.Height = 44
        grpOmaKuljetus.Height = 128
        grpOmaKuljetus.Controls.Add(vinkki3)

        vasen.Controls.AddRange(New Control() {grpMalli, grpSopimus, grpToiminta, grpOmaKuljetus})
        Controls.Add(vasen)

        pnlTulos = New Panel With {.Location = New Point(545, 80), .Size = New Size(495, 660), .BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}
        Dim tOts = New Panel With {.Dock = DockStyle.Top, .Height = 42, .BackColor = Color.FromArgb(150, 90, 20)}
        tOts.Controls.Add(New Label() With {.Text = "Kotiinkuljetus — laskennallinen vertailu", .Font = New Font("Segoe UI", 9.5, FontStyle.Bold), .ForeColor = Color.White, .AutoSize = True, .Location = New Point(12, 11)})
        pnlTulos.Controls.Add(tOts)

        pnlTulos.Controls.Add(Otsikko("Yksi tilaus (€, alv 0 %) — sama ruoka salissa ja kuljetuksena:", 12, 50))
        pnlTulos.Controls.Add(Solu("", 12, 70, 200, True, ContentAlignment.MiddleLeft))
        pnlTulos.Controls.Add(Solu("Salissa", 230, 70, 110, True, ContentAlignment.MiddleRight))
        pnlTulos.Controls.Add(Solu("Kuljetus", 350, 70, 120, True, ContentAlignment.MiddleRight))
        ' Row captions must stay in the same order as the value arrays saliArvot and kuljetusArvot
        ' in LaskeJaNayta, which fill rows by index.
        Dim rivit = {"Myyntihinta (sis. ALV)", "Liikevaihto (alv 0 %)", "− Komissio", "− Raaka-aineet", "− Pakkaus", "− Oma kuljetus (netto)", "− Keittiötyö ja muut kulut", "= Jää ravintolalle"}
        Dim yr = 90
        ' Rows start at y = 90 and step 20 px, so the last row sits at y = 230. Only the final
        ' "left for the restaurant" row gets a separator line above it and bold text.
        For i = 0 To 7
            Dim tuplaRaja = (i = 7)
            If tuplaRaja Then pnlTulos.Controls.Add(New Label() With {.Location = New Point(12, yr - 2), .Size = New Size(460, 1), .BackColor = Color.Silver})
            pnlTulos.Controls.Add(Solu(rivit(i), 12, yr, 210, tuplaRaja, ContentAlignment.MiddleLeft))
            _tauluSali(i) = Solu("—", 230, yr, 110, tuplaRaja, ContentAlignment.MiddleRight)
            _tauluKuljetus(i) = Solu("—", 350, yr, 120, tuplaRaja, ContentAlignment.MiddleRight)
            pnlTulos.Controls.AddRange(New Control() {_tauluSali(i), _tauluKuljetus(i)})
            yr += 20
        Next
        lblTarvittavaKorotus = New Label() With {.Location = New Point(12, 254), .Size = New Size(468, 30), .Font = New Font("Segoe UI", 8.5, FontStyle.Bold), .ForeColor = Color.FromArgb(150, 90, 20)}
        pnlTulos.Controls.Add(lblTarvittavaKorotus)

        pnlTulos.Controls.Add(Otsikko("Normaalikuukausi (syyskuu, kuljetus käytössä vuoden) — arvio:", 12, 288))
        Dim kortit = {
            ("Tilauksia / kk", "til", Color.FromArgb(255, 245, 225)),
            ("Kuljetuksen tulos / kk", "tulos", Color.FromArgb(230, 255, 235)),
            ("Salista siirtyy (asiakasta / kk)", "siirtyy", Color.FromArgb(255, 238, 230)),
            ("Menetetty salikate / kk", "menetys", Color.FromArgb(255, 235, 235)),
            ("NETTOVAIKUTUS / kk", "netto", Color.FromArgb(235, 240, 255)),
            ("Keittiön kuormitus", "kuorma", Color.FromArgb(245, 245, 245))}
        ' Lays the six monthly cards out in two columns. Even indexes go left at x = 12 and switch
        ' x to 252, and odd indexes go right then wrap to the next row 60 px lower. For example,
        ' card 0 sits at (12, 308), card 1 at (252, 308) and card 2 at (12, 368).
        Dim kx = 12 : Dim ky = 308
        For i = 0 To 5
            Dim p = New Panel With {.Location = New Point(kx, ky), .Size = New Size(228, 54), .BackColor = kortit(i).Item3, .BorderStyle = BorderStyle.FixedSingle}
            p.Controls.Add(New Label() With {.Text = kortit(i).Item1, .Location = New Point(6, 4), .Size = New Size(215, 14), .Font = New Font("Segoe UI", 7.5), .ForeColor = Color.DimGray})
            Dim arvo = New Label() With {.Text = "—", .Location = New Point(6, 20), .Size = New Size(215, 28), .Font = New Font("Segoe UI", 13, FontStyle.Bold), .ForeColor = Color.FromArgb(40, 40, 80)}
            p.Controls.Add(arvo)
            pnlTulos.Controls.Add(p)
            ' The text key in each card tuple decides which result field receives the card's value
            ' label.
            Select Case kortit(i).Item2
                Case "til" : lblKkTilaukset = arvo
                Case "tulos" : lblKkTulos = arvo
                Case "siirtyy" : lblKkSiirtyy = arvo
                Case "menetys" : lblKkMenetys = arvo
                Case "netto" : lblKkNetto = arvo
                Case "kuorma" : lblKkKuormitus = arvo
            End Select
            If i Mod 2 = 0 Then
                kx = 252
            Else
                kx = 12 : ky += 60
            End If
        Next

        pnlTulos.Controls.Add(Otsikko("Huomioita:", 12, 490))
        lblVinkit = New Label() With {.Location = New Point(12, 508), .Size = New Size(468, 96), .Font = New Font("Segoe UI", 8), .ForeColor = Color.FromArgb(50, 50, 80)}
        pnlTulos.Controls.Add(lblVinkit)
        pnlTulos.Controls.Add(New Label() With {.Text = "Opetussimulaatio: luvut ovat laskennallisia arvioita pelaajan omista oletuksista. Oletusarvot eivät ole minkään kuljetusalustan todellisia ehtoja eivätkä suosituksia. Tarkista todelliset sopimusehdot ja laskelmat aina itse tai asiantuntijan kanssa.", .Location = New Point(12, 604), .Size = New Size(468, 48), .Font = New Font("Segoe UI", 7.5), .ForeColor = Color.FromArgb(120, 125, 135)})

        Controls.Add(pnlTulos)

        Dim napit = New Panel With {.Dock = DockStyle.Bottom, .Height = 55, .BackColor = Color.FromArgb(235, 235, 230)}
        Dim btnEd = New Button() With {.Text = "← Myyntirakenne", .Size = New Size(160, 36), .Location = New Point(10, 9), .BackColor = Color.FromArgb(200, 200, 195), .FlatStyle = FlatStyle.Flat}
        AddHandler btnEd.Click, AddressOf BtnEdellinen_Click
        Dim btnAloita = New Button() With {.Text = "Aloita simulaatio →", .Size = New Size(240, 36), .Location = New Point(805, 9), .BackColor = Color.FromArgb(150, 90, 20), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        AddHandler btnAloita.Click, AddressOf BtnAloita_Click
        Dim btnTallenna = New Button() With {.Text = "💾 Tallenna lähtöasetelma…", .Size = New Size(220, 36), .Location = New Point(420, 9), .BackColor = Color.FromArgb(225, 228, 235), .FlatStyle = FlatStyle.Flat}
        ' The draft is refreshed from the current fields before the setup snapshot is saved, so
        ' the snapshot reflects what is on screen.
        AddHandler btnTallenna.Click, Sub(s2, e2)
                                          TallennaLuonnos()
                                          Lahtoasetelma.Tallenna(Me)
                                      End Sub
        napit.Controls.AddRange(New Control() {btnEd, btnTallenna, btnAloita})
        Controls.Add(napit)
    End Sub

    ''' <summary>
    ''' Creates a caption and a NumericUpDown 140 px to its right inside the group. It wires
    ''' ValueChanged to KenttaMuuttui, so any edit recalculates unless a bulk update is in progress.
    ''' </summary>
    Private Function LisaaKentta(parent As GroupBox, teksti As String, x As Integer, y As Integer,
                                 min As Decimal, max As Decimal, desimaalit As Integer, askel As Decimal) As NumericUpDown
        Dim lbl = New Label() With {.Text = teksti, .Location = New Point(x, y + 3), .Size = New Size(140, 16), .Font = New Font("Segoe UI", 8.5)}
        Dim nud = New NumericUpDown() With {.Location = New Point(x + 140, y), .Size = New Size(90, 22), .Minimum = min, .Maximum = max, .DecimalPlaces = desimaalit, .Increment = askel, .ThousandsSeparator = True, .Font = New Font("Segoe UI", 8.5)}
        AddHandler nud.ValueChanged, AddressOf KenttaMuuttui
        parent.Controls.AddRange(New Control() {lbl, nud})
        Return nud
    End Function

    Private Function Otsikko(teksti As String, x As Integer, y As Integer) As Label
        Return New Label() With {.Text = teksti, .Location = New Point(x, y), .Size = New Size(468, 16), .Font = New Font("Segoe UI", 8, FontStyle.Bold), .ForeColor = Color.DimGray}
    End Function

    Private Function Solu(teksti As String, x As Integer, y As Integer, leveys As Integer, lihava As Boolean,
                          Optional tasaus As ContentAlignment = ContentAlignment.MiddleLeft) As Label
        Return New Label() With {.Text = teksti, .Location = New Point(x, y), .Size = New Size(leveys, 18), .Font = New Font("Segoe UI", 8.5, If(lihava, FontStyle.Bold, FontStyle.Regular)), .TextAlign = tasaus}
    End Function

    ''' <summary>
    ''' Clamps a stored double into the field's Minimum–Maximum range so that assigning Value cannot
    ''' throw for out-of-range data. For example, a 60 % commission becomes 50 in the 0–50
    ''' commission field.
    ''' </summary>
    Private Shared Function Rajaa(arvo As Double, nud As NumericUpDown) As Decimal
        Return Math.Max(nud.Minimum, Math.Min(nud.Maximum, CDec(arvo)))
    End Function

    ''' <summary>
    ''' Both the unchecked and the newly checked radio button raise this handler, so only the
    ''' checked one is handled. Choosing a different non-zero model loads that model's default
    ''' terms, keeping four volume fields. Choosing model 0 only disables the groups and leaves the
    ''' field values as they were.
    ''' </summary>
    Private Sub MalliMuuttui(sender As Object, e As EventArgs)
        Dim nap = CType(sender, RadioButton)
        If Not nap.Checked Then Return
        Dim uusi = CInt(nap.Tag)
        ' Re-checking the model that is already active, as the constructor does for a loaded
        ' contract, only refreshes the view and keeps all current values.
        If uusi = _malli AndAlso _malli <> 0 Then
            PaivitaKaytettavyys()
            LaskeJaNayta()
            Return
        End If
        _malli = uusi
        If _malli <> 0 Then
            ' Käyttäjän tekemät volyymi-/kustannusarvot (sekä tallennetun luonnoksen)
            ' säilytetään, kun mallin oletukset sovitetaan.
            Dim nykyinen As KuljetusSopimus = KoostaSopimus()
            Dim oletus As KuljetusSopimus = OletusSopimus(_malli)
            oletus.TilauksiaPaivassa = nykyinen.TilauksiaPaivassa
            oletus.TilausKeskiostos = nykyinen.TilausKeskiostos
            oletus.PakkausKulu = nykyinen.PakkausKulu
            oletus.KannibalisaatioProsentti = nykyinen.KannibalisaatioProsentti
            AsetaKentat(oletus)
        End If
        PaivitaKaytettavyys()
        LaskeJaNayta()
    End Sub

    ''' <summary>
    ''' Every field and the weekday combo box route here; the flag check drops the intermediate
    ''' events raised by AsetaKentat.
    ''' </summary>
    Private Sub KenttaMuuttui(sender As Object, e As EventArgs)
        If _paivitetaan Then Return
        LaskeJaNayta()
    End Sub

    ''' <summary>
    ''' The contract and operating groups are usable for any delivery model. The own-delivery costs
    ''' apply only to models 2 and 3, and the payment-traffic fee only to model 3, which matches the
    ''' fields KoostaSopimus keeps for each model.
    ''' </summary>
    Private Sub PaivitaKaytettavyys()
        Dim kaytossa As Boolean = (_malli <> 0)
        grpSopimus.Enabled = kaytossa
        grpToiminta.Enabled = kaytossa
        grpOmaKuljetus.Enabled = (_malli = 2 OrElse _malli = 3)
        nudMaksuliikenne.Enabled = (_malli = 3)
    End Sub

    ''' <summary>
    ''' Saves the draft so the choices reappear when returning to this step, then shows the previous
    ''' form before closing this one.
    ''' </summary>
    Private Sub BtnEdellinen_Click(sender As Object, e As EventArgs)
        TallennaLuonnos()
        If _edellinen IsNot Nothing Then _edellinen.Show()
        Close()
    End Sub

    ''' <summary>
    ''' Commits the on-screen choices to the game: model 0 becomes an empty contract with delivery
    ''' switched off. The run-time delivery counters are reset here, so the values set by the
    ''' monthly preview in LaskeJaNayta do not carry into the game.
    ''' </summary>
    Private Sub BtnAloita_Click(sender As Object, e As EventArgs)
        _peli.Kuljetus = If(_malli <> 0, KoostaSopimus(), New KuljetusSopimus())
        _peli.KuljetusKaytossa = (_malli <> 0)
        _peli.KuljetusPaivat = Math.Max(0, cmbPaivat.SelectedIndex)
        _peli.KuljetusHinnanKorotus = CDbl(nudKorotus.Value)
        _peli.KuljetusAktiivisiaKk = 0
        _peli.KuljetusKayttoonottoMaksettu = False
        _peli.KuljetusSaamiset = 0
        _peli.KuljetusTaukoKk = 0
        _peli.KuljetusAlustaLopettanut = False

        Dim laskentaPeli = _peli
        ' When the sales structure contains licensed sales and no alcohol-serving plan is found,
        ' an investment is added before the opening buffer recommendation is computed, so that
        ' recommendation includes it.
        If OnLuvanvaraisia(laskentaPeli.Myyntirakenne) AndAlso Not AnniskeluSuunniteltu(laskentaPeli) Then
            LisaaInvestointi(laskentaPeli, LuoInvestointi(5, 1, 2))
        End If
        _peli.PuskuriSuositusAlussa = LaskeEnnustePuskuriSuositus(laskentaPeli, 1.0, 250.0)

        ' The draft is stored, the game is marked with the setup, and only then is the draft
        ' emptied, in that order. The form is hidden rather than closed, so OnFormClosed does not
        ' run on this path.
        TallennaLuonnos()
        Lahtoasetelma.MerkitsePeliin(_peli)
        PerustamisLuonnos.Tyhjenna()
        Dim kuuka = New KuukausiForm(_peli)
        kuuka.Show()
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Writes every contract value into its field through Rajaa, with the update flag raised so
    ''' that none of the fourteen assignments triggers its own recalculation. LaskeJaNayta must be
    ''' called separately afterwards.
    ''' </summary>
    Private Sub AsetaKentat(s As KuljetusSopimus)
        _paivitetaan = True
        nudKomissio.Value = Rajaa(s.KomissioProsentti, nudKomissio)
        nudNakyvyys.Value = Rajaa(s.NakyvyysProsentti, nudNakyvyys)
        nudTilitysviive.Value = Rajaa(s.TilitysviiveVrk, nudTilitysviive)
        nudKkMaksu.Value = Rajaa(s.KuukausiMaksu, nudKkMaksu)
        nudKayttoonotto.Value = Rajaa(s.KayttoonottoMaksu, nudKayttoonotto)
        nudMaksuliikenne.Value = Rajaa(s.MaksuliikenneProsentti, nudMaksuliikenne)
        nudTilauksiaPv.Value = Rajaa(s.TilauksiaPaivassa, nudTilauksiaPv)
        nudTilausKeskiostos.Value = Rajaa(s.TilausKeskiostos, nudTilausKeskiostos)
        nudPakkaus.Value = Rajaa(s.PakkausKulu, nudPakkaus)
        nudKannibalisaatio.Value = Rajaa(s.KannibalisaatioProsentti, nudKannibalisaatio)
        nudKorotus.Value = Rajaa(s.HinnanKorotusProsentti, nudKorotus)
        nudKuljetusKulu.Value = Rajaa(s.KuljetusKuluTilaus, nudKuljetusKulu)
        nudToimitusmaksu.Value = Rajaa(s.ToimitusmaksuTulo, nudToimitusmaksu)
        nudKiinteaKk.Value = Rajaa(s.OmaKuljetusKiinteaKk, nudKiinteaKk)
        _paivitetaan = False
    End Sub

    ''' <summary>
    ''' Unlike KoostaSopimus, the draft keeps every field value, including those unused by the
    ''' current model, so switching models later can still show what was typed. OnKuljetus marks the
    ''' draft as holding delivery data, which the constructor checks first.
    ''' </summary>
    Private Sub TallennaLuonnos()
        PerustamisLuonnos.Kuljetus = New KuljetusSopimus With {
            .Malli = _malli,
            .KomissioProsentti = CDbl(nudKomissio.Value),
            .NakyvyysProsentti = CDbl(nudNakyvyys.Value),
            .TilitysviiveVrk = CDbl(nudTilitysviive.Value),
            .KuukausiMaksu = CDbl(nudKkMaksu.Value),
            .KayttoonottoMaksu = CDbl(nudKayttoonotto.Value),
            .MaksuliikenneProsentti = CDbl(nudMaksuliikenne.Value),
            .TilauksiaPaivassa = CDbl(nudTilauksiaPv.Value),
            .TilausKeskiostos = CDbl(nudTilausKeskiostos.Value),
            .PakkausKulu = CDbl(nudPakkaus.Value),
            .KannibalisaatioProsentti = CDbl(nudKannibalisaatio.Value),
            .HinnanKorotusProsentti = CDbl(nudKorotus.Value),
            .KuljetusKuluTilaus = CDbl(nudKuljetusKulu.Value),
            .ToimitusmaksuTulo = CDbl(nudToimitusmaksu.Value),
            .OmaKuljetusKiinteaKk = CDbl(nudKiinteaKk.Value)}
        PerustamisLuonnos.KuljetusPaivat = Math.Max(0, cmbPaivat.SelectedIndex)
        PerustamisLuonnos.OnKuljetus = True
    End Sub

    ''' <summary>
    ''' Builds the contract used for calculations and for the game, zeroing inputs that do not
    ''' belong to the chosen model. The payment-traffic fee is kept only for model 3, and the three
    ''' own-delivery costs only for models 2 and 3.
    ''' </summary>
    Private Function KoostaSopimus() As KuljetusSopimus
        Dim oletFee = _malli = 2 OrElse _malli = 3
        Return New KuljetusSopimus With {
            .Malli = _malli,
            .KomissioProsentti = CDbl(nudKomissio.Value),
            .NakyvyysProsentti = CDbl(nudNakyvyys.Value),
            .TilitysviiveVrk = CDbl(nudTilitysviive.Value),
            .KuukausiMaksu = CDbl(nudKkMaksu.Value),
            .KayttoonottoMaksu = CDbl(nudKayttoonotto.Value),
            .MaksuliikenneProsentti = If(_malli = 3, CDbl(nudMaksuliikenne.Value), 0.0),
            .TilauksiaPaivassa = CDbl(nudTilauksiaPv.Value),
            .TilausKeskiostos = CDbl(nudTilausKeskiostos.Value),
            .PakkausKulu = CDbl(nudPakkaus.Value),
            .KannibalisaatioProsentti = CDbl(nudKannibalisaatio.Value),
            .HinnanKorotusProsentti = CDbl(nudKorotus.Value),
            .KuljetusKuluTilaus = If(oletFee, CDbl(nudKuljetusKulu.Value), 0.0),
            .ToimitusmaksuTulo = If(oletFee, CDbl(nudToimitusmaksu.Value), 0.0),
            .OmaKuljetusKiinteaKk = If(oletFee, CDbl(nudKiinteaKk.Value), 0.0)}
    End Function

    Private Sub LaskeJaNayta()
        ' Result labels do not exist until AlustaKontrollit has built them, so events raised
        ' before that are ignored.
        If lblVinkit Is Nothing Then Return

        ' With no delivery, every figure is replaced by a dash and the card colours are reset to
        ' the neutral text colour.
        If _malli = 0 Then
            For i = 0 To 7
                _tauluSali(i).Text = "—"
                _tauluKuljetus(i).Text = "—"
            Next
            lblTarvittavaKorotus.Text = ""
            For Each l In {lblKkTilaukset, lblKkTulos, lblKkSiirtyy, lblKkMenetys, lblKkNetto, lblKkKuormitus}
                l.Text = "—" : l.ForeColor = Color.FromArgb(40, 40, 80)
            Next
            lblVinkit.Text = "Ei kotiinkuljetusta — ravintola toimii pelkällä salilla." & vbLf &
                "Voit palata tähän vaiheeseen ennen simulaation alkua ja verrata tuloksia pelaamalla saman ravintolan kuljetuksen kanssa ja ilman."
            Return
        End If

        Dim s = KoostaSopimus()
        Dim korotus = CDbl(nudKorotus.Value)
        ' Per-order figures come back as a dictionary keyed by name. The hall column has no
        ' commission, packaging or delivery cost, so those rows are shown as 0 for the hall.
        Dim er = LaskeTilausLaskelma(s, _peli.Myyntirakenne, korotus, KuljetusTyoPerTilaus(_peli))
        Dim saliArvot = {s.TilausKeskiostos, er("SaliLV"), 0.0, er("SaliRaakaAine"), 0.0, 0.0,
                        er("SaliMuut"), er("SaliJaa")}
        Dim kuljetusArvot = {er("Hinta"), er("LV"), er("Komissio"), er("RaakaAine"), er("Pakkaus"),
                       er("Kuljetus"), er("Muut"), er("Jaa")}
        For i = 0 To 7
            _tauluSali(i).Text = saliArvot(i).ToString("N2") & " €"
            _tauluKuljetus(i).Text = kuljetusArvot(i).ToString("N2") & " €"
        Next
        ' The delivery result turns green when an order delivered leaves at least as much as the
        ' same order in the hall, amber when it is positive but smaller, and red at zero or below.
        ' For example, 3.20 € against 4.00 € in the hall shows amber.
        _tauluKuljetus(7).ForeColor = If(er("Jaa") >= er("SaliJaa"), Color.FromArgb(20, 100, 50),
                                         If(er("Jaa") > 0, Color.FromArgb(150, 90, 0), Color.FromArgb(160, 30, 30)))

        ' A required price raise of 999 % or more is treated as meaning that no raise can close
        ' the gap.
        If er("TarvittavaKorotus") >= 999 Then
            lblTarvittavaKorotus.Text = "Kulut vievät lähes koko myynnin — mikään hinnankorotus ei riitä."
        Else
            lblTarvittavaKorotus.Text = "Jotta tilauksesta jäisi sama kuin salissa, kuljetushintaa pitäisi nostaa " &
                $"{er("TarvittavaKorotus"):N0} % (nyt {korotus:N0} %). Komissio lasketaan korotetusta hinnasta."
        End If

        ' The monthly estimate runs on the game state with fixed standard conditions: reputation
        ' 70, service level 75, loyalty factor 1.0, delivery active for 12 months with its setup
        ' fee already paid. Month 9 is used, matching the September heading above the cards.
        Dim p = _peli : p.MaineIndeksi = 70 : p.Palvelutaso = 75 : p.KantaAsiakasKerroin = 1.0
        p.Kuljetus = s : p.KuljetusKaytossa = True
        p.KuljetusPaivat = Math.Max(0, cmbPaivat.SelectedIndex)
        p.KuljetusHinnanKorotus = korotus : p.KuljetusAktiivisiaKk = 12
        p.KuljetusKayttoonottoMaksettu = True : p.KuljetusTaukoKk = 0
        Dim kys = LaskeKysynta(p.Sijainti, p, 1, 9, False)
        Dim kap = LaskeTehollinenKapasiteetti(p.Perustiedot, 9, p.Palvelutaso, p.MaineIndeksi)
        ' Hall customers are the smaller of demand and effective capacity, but never fewer than
        ' 10. For example, demand 800 and capacity 650 give 650, and demand 5 gives 10.
        Dim ka = Math.Max(10.0, Math.Min(kys, kap))
        Dim r = LaskeKuljetus(p, 9, ka, kys, kap, 1.0, 1.0, False, False)
        lblKkTilaukset.Text = r.Tilaukset.ToString("N0")
        AsetaEuro(lblKkTulos, r.TulosEur)
        lblKkSiirtyy.Text = r.SiirtyneetSalista.ToString("N0")
        ' The minus sign is added only from 0.5 upward, because N0 rounds smaller amounts to 0 and
        ' would otherwise show "−0 €".
        lblKkMenetys.Text = If(r.SaliMenetysKateEur >= 0.5, "−", "") & r.SaliMenetysKateEur.ToString("N0") & " €"
        lblKkMenetys.ForeColor = Color.FromArgb(160, 60, 30)
        AsetaEuro(lblKkNetto, r.NettoEur)
        ' Kitchen load is a fraction and is shown as a percentage, for example 0.83 → "83 %"; it
        ' turns red above KEITTIO_KUORMITUS_RAJA.
        lblKkKuormitus.Text = (r.KeittionKuormitus * 100).ToString("N0") & " %"
        lblKkKuormitus.ForeColor = If(r.KeittionKuormitus > KEITTIO_KUORMITUS_RAJA, Color.FromArgb(160, 30, 30), Color.FromArgb(20, 100, 50))

        lblVinkit.Text = LaskeVinkit(s, er, r)
    End Sub

    ''' <summary>
    ''' Zero counts as a gain, so it shows "+0 €" in green; negative values get their minus sign
    ''' from ToString.
    ''' </summary>
    Private Shared Sub AsetaEuro(lbl As Label, arvo As Double)
        lbl.Text = If(arvo >= 0, "+", "") & arvo.ToString("N0") & " €"
        lbl.ForeColor = If(arvo >= 0, Color.FromArgb(20, 100, 50), Color.FromArgb(160, 30, 30))
    End Sub

    ''' <summary>
    ''' Builds the notes shown under the results; each condition adds one line, so several warnings
    ''' can appear together.
    ''' </summary>
    Private Function LaskeVinkit(s As KuljetusSopimus, t As Dictionary(Of String, Double), k As KuljetusLaskelma) As String
        Dim sb As New System.Text.StringBuilder
        ' The overall verdict uses the monthly net effect: below 0 is a warning, 0–499 € is
        ' marginal, and 500 € or more is positive.
        If k.NettoEur < 0 Then
            sb.AppendLine("⚠ Nettovaikutus on negatiivinen: kuljetus syö salimyyntiä enemmän kuin tuo." &
                " Kokeile hiljaisia päiviä (ma–to), hinnankorotusta tai parempaa sopimusta.")
        ElseIf k.NettoEur < 500 Then
            sb.AppendLine("~ Kuljetus tuottaa vain vähän lisäkatetta — pienikin muutos voi kääntää sen tappiolliseksi.")
        Else
            sb.AppendLine("✓ Kuljetus tuo lisäkatetta näillä oletuksilla. Seuraa kuukausittain, pitävätkö oletukset.")
        End If
        ' The 0.5 thresholds follow the N0 display rounding: customers do move from the hall but
        ' the lost margin rounds to zero.
        If k.SiirtyneetSalista > 0.5 AndAlso k.SaliMenetys < 0.5 Then
            sb.AppendLine("~ Sali on tässä kuussa täynnä: salista siirtyvien tilalle tulee jonossa olevia asiakkaita," &
                " joten kannibalisaatio ei maksa mitään. Hiljaisina kuukausina tilanne muuttuu.")
        End If
        If s.KannibalisaatioProsentti >= 40 Then
            sb.AppendLine("⚠ Iso osa tilaajista olisi syönyt salissa — heiltä menetetään myös juomamyynti.")
        End If
        If k.KeittionKuormitus > KEITTIO_KUORMITUS_RAJA Then
            sb.AppendLine("⚠ Keittiö ruuhkautuu: palvelutaso ja maine kärsivät. Rajaa toimituspäiviä tai lisää henkilöstöä.")
        End If
        If s.TilausKeskiostos < 12 Then
            sb.AppendLine("⚠ Pieni tilaus (esim. kahvi ja pulla) ei kestä komissiota ja pakkauskuluja.")
        End If
        If _peli.Myyntirakenne.RuokaOsuus < 40 Then
            sb.AppendLine("~ Ruoan osuus myynnistä on pieni — kuljetus sopii parhaiten ruokapainotteiseen konseptiin.")
        End If
        ' The model-specific note applies only to models 3 and 2; model 1 adds no line here.
        If s.Malli = 3 Then
            sb.AppendLine("~ Oma verkkokauppa: tilauksia aluksi vähän (35 %), kasvaa 24 kk aikana. Asiakasdata jää" &
                " omaan käyttöön. Arvio on vuoden kohdalta.")
        ElseIf s.Malli = 2 Then
            sb.AppendLine("~ Oma kuljetus kannattaa vasta riittävällä tilausmäärällä: auton kiinteä kulu" &
                " jakautuu tilauksille.")
        End If
        ' Only the monthly platform fee and the own-delivery fixed cost are summed. Fields that
        ' KoostaSopimus zeroed for the current model add nothing.
        Dim kkKulut = s.KuukausiMaksu + s.OmaKuljetusKiinteaKk
        If kkKulut > 0 Then
            sb.AppendLine($"i Kiinteät kuukausikulut {kkKulut:N0} €/kk sisältyvät kuukausiarvioon" &
                If(s.KayttoonottoMaksu > 0, $", käyttöönotto {s.KayttoonottoMaksu:N0} € veloitetaan 1. kuukautena.", "."))
        End If
        sb.AppendLine("i Kuljetus lisää keittiötyötä — tarkista tuntityöbudjetti kuukausisivulla.")
        ' The receivables note appears only for a settlement delay over 7 days, for example 14
        ' days.
        If s.TilitysviiveVrk > 7 Then
            sb.AppendLine($"~ Tilitysviive {s.TilitysviiveVrk:N0} vrk sitoo kassaa: n. {k.Saamiset:N0} € on jatkuvasti saamisena.")
        End If
        ' Trimming removes the line break left by the last AppendLine.
        Return sb.ToString.TrimEnd
    End Function

    ''' <summary>
    ''' A close caused by an application exit call skips the hand-off to
    ''' Sovellus.SuljeJosEiNakyviaLomakkeita; every other close, such as the back button, goes
    ''' through it.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        If e.CloseReason <> CloseReason.ApplicationExitCall Then Sovellus.SuljeJosEiNakyviaLomakkeita(Me)
    End Sub
End Class
