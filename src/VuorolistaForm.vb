''' <summary>
''' Dialog for planning permanent staff per role, a pay level above the collective-agreement wage
''' table, and monthly holiday days, with a live cost estimate for one selected year. The
''' constructor builds the editable roster _vl and all controls, then calls PaivitaKaikki. Every
''' input handler (staff counts, pay level, year choice, holiday cells, suggestion button) applies
''' its change to _vl and then calls PaivitaKaikki again. PaivitaKaikki redraws the labels, holiday
''' grid and chart from _vl, and sets _paivitetaan while it runs so that handlers fired by its own
''' writes are ignored. Months before _alkuKierros count as already played, and their holidays
''' cannot be changed. The edited roster is read back through the Vuorolista property.
''' </summary>
Public Class VuorolistaForm
    Inherits Form

#Region "Vuosilomien terminologia (yhtenäinen UI:ssa)"
    ' Lomaa ansaitaan 1.4.–31.3. ja pidetään seuraavalla lomakaudella:
    ' kesäloma (enintään 24 pv) 2.5.–30.9. ja talviloma 1.10.–30.4.
    Private Const LOMA_OHJE As String =
        "Lomaa ansaitaan 1.4.–31.3. ja pidetään seuraavalla lomakaudella: " &
        "kesäloma (enintään 24 pv) 2.5.–30.9., talviloma 1.10.–30.4. " &
        "Ensimmäiseen kesään on ansaittu 6 pv / hlö (tammi–maalis × 2 pv), sen jälkeen 30 pv vuodessa."

#End Region

#Region "Kentät ja ominaisuudet"

    ''' <summary>
    ''' Finnish culture is used both to format every figure and, first, to parse typed holiday days,
    ''' so a decimal comma is accepted.
    ''' </summary>
    Private Shared ReadOnly FI As Globalization.CultureInfo = New Globalization.CultureInfo("fi-FI")
    Private Shared ReadOnly TEAL As Color = Color.FromArgb(20, 95, 110)
    ''' <summary>
    ''' Short month stems serve as grid column headers and, with "kuu" appended, as month names in
    ''' warning texts.
    ''' </summary>
    Private Shared ReadOnly LYHYET As String() = {"tammi", "helmi", "maalis", "huhti", "touko", "kesä", "heinä", "elo", "syys", "loka", "marras", "joulu"}

    Private ReadOnly _peli As PeliTila
    Private _vl As VuorolistaTiedot
    ''' <summary>
    ''' First month still to be played, kept in the range 1–60; months below it are treated as
    ''' history.
    ''' </summary>
    Private ReadOnly _alkuKierros As Integer
    ''' <summary>
    ''' Game state used only by HenkilostoOsuusVuonna for the staff-cost share; it is the current
    ''' game when the caller passes none.
    ''' </summary>
    Private ReadOnly _ennustePeli As PeliTila
    ''' <summary>
    ''' One staff-count spinner and one wage label per role, indexed 0–3 like ROOLI_NIMET and the
    ''' grid rows.
    ''' </summary>
    Private ReadOnly _nudHenk(3) As NumericUpDown
    Private ReadOnly _lblPalkka(3) As Label
    ''' <summary>
    ''' True while PaivitaKaikki is writing to controls; handlers check it so a refresh does not
    ''' write back into _vl or start another refresh.
    ''' </summary>
    Private _paivitetaan As Boolean

    Public ReadOnly Property Vuorolista As VuorolistaTiedot
        Get
            Return _vl
        End Get
    End Property

#End Region

#Region "Alustus"

    Public Sub New(peli As PeliTila, alkuKierros As Integer, Optional ennustePeli As PeliTila? = Nothing)
        _peli = peli
        ' Ennustepeliä käytetään henkilöstökulujen osuuden laskemiseen; oletuksena nykyinen peli.
        _ennustePeli = If(ennustePeli.HasValue, ennustePeli.Value, peli)
        ' _vl is the roster this dialog edits; it starts from KopioiVuorolista of the game's
        ' roster, and a default roster replaces it when no staff array exists yet.
        _vl = KopioiVuorolista(peli.Vuorolista)
        If _vl.Kokoaikaiset Is Nothing Then _vl = LuoOletusVuorolista(peli.Perustiedot, peli.Sijainti)
        ' 240 slots hold 4 roles × 60 months, indexed rooli * 60 + month − 1 as in LomaMuuttui.
        If _vl.LomaPaivat Is Nothing Then _vl.LomaPaivat = New Double(239) {}
        _alkuKierros = Math.Max(1, Math.Min(60, alkuKierros))
        AlustaKontrollit()
        ' Opens on the year that contains the first playable month, e.g. month 14 gives index (14
        ' − 1) \ 12 = 1, i.e. year 2. Setting the index already fires SelectedIndexChanged, so
        ' PaivitaKaikki runs here and again on the next line.
        cmbVuosi.SelectedIndex = (_alkuKierros - 1) \ 12
        PaivitaKaikki()
        ' Clears the grid's default cell selection once the form is visible, so no cell starts out
        ' highlighted.
        AddHandler Shown, Sub() dgvLomat.ClearSelection()
    End Sub

    Private Sub AlustaKontrollit()
        Text = "RavintolaSimulaatio 2026 — Vuorolista ja lomat"
        AsetaIkoni(Me)
        Size = New Size(1000, 812)
        MinimumSize = New Size(1000, 812)
        StartPosition = FormStartPosition.CenterParent
        BackColor = Color.FromArgb(245, 245, 240)
        Font = New Font("Segoe UI", 9.0!)
        SovitaNaytolle(Me, True)
        ShowInTaskbar = False

        Dim otsikko As New Panel With {.Dock = DockStyle.Top, .Height = 58, .BackColor = TEAL}
        otsikko.Controls.Add(New Label With {
            .Text = "Vuorolista ja lomat",
            .Font = New Font("Segoe UI", 13.0!, FontStyle.Bold),
            .ForeColor = Color.White,
            .AutoSize = True,
            .Location = New Point(16, 8)})
        otsikko.Controls.Add(New Label With {
            .Text = "Vakituiset tekevät 37,5 h viikossa ja pitävät lomansa. Loput tunnit tehdään tuntityönä, jonka määrän päätät kuukausisivulla.",
            .Font = New Font("Segoe UI", 8.5!),
            .ForeColor = Color.FromArgb(205, 230, 235),
            .AutoSize = True,
            .Location = New Point(18, 34)})

        ' 1. Vakituiset
        Dim vakGrp As New GroupBox With {
            .Text = "1. Vakituiset (kokoaikaiset, 37,5 h/vk)",
            .Location = New Point(12, 70), .Size = New Size(470, 212)}
        For i = 0 To 3
            Dim y0 = 24 + i * 30
            vakGrp.Controls.Add(New Label With {
                .Text = ROOLI_NIMET(i), .Location = New Point(12, y0 + 3), .AutoSize = True})
            ' The value is set in the initializer, before the handler is attached, so building the
            ' spinner does not trigger a refresh.
            _nudHenk(i) = New NumericUpDown With {
                .Location = New Point(130, y0), .Width = 50, .Minimum = 0, .Maximum = 12, .Value = Kokoaikaisia(_vl, i)}
            ' The loop variable is copied so each lambda keeps its own role index.
            Dim rooli As Integer = i
            AddHandler _nudHenk(i).ValueChanged, Sub()
                                                     If Not _paivitetaan Then
                                                         _vl.Kokoaikaiset(rooli) = CInt(_nudHenk(rooli).Value)
                                                         PaivitaKaikki()
                                                     End If
                                                 End Sub
            _lblPalkka(i) = New Label With {
                .Location = New Point(190, y0 + 3), .Size = New Size(275, 18),
                .ForeColor = Color.FromArgb(60, 70, 90)}
            vakGrp.Controls.AddRange({_nudHenk(i), _lblPalkka(i)})
        Next
        ' Anniskelupaikan vakituisia ei voi palkata ilman suunniteltua anniskeluoikeutta.
        If Not AnniskeluSuunniteltu(_peli) Then
            ' Setting Value to 0 may fire ValueChanged, but PaivitaKaikki exits at once because
            ' dgvLomat does not exist yet; _vl is therefore also zeroed explicitly on the next
            ' lines.
            _nudHenk(2).Enabled = False
            _nudHenk(2).Value = 0
            _vl.Kokoaikaiset(2) = 0
        End If

        ' Palkkataso TES-taulukon päälle (0–30 %)
        vakGrp.Controls.Add(New Label With {.Text = "Palkkataso", .Location = New Point(12, 147), .AutoSize = True})
        vakGrp.Controls.Add(New Label With {.Text = "TES +", .Location = New Point(84, 147), .AutoSize = True})
        ' The stored level is clamped to 0–30 first, because NumericUpDown rejects a Value outside
        ' Minimum..Maximum.
        nudPalkkataso = New NumericUpDown With {
            .Location = New Point(130, 144), .Width = 50, .Minimum = 0, .Maximum = 30, .Increment = 1D,
            .Value = CDec(Math.Max(0, Math.Min(30, _vl.Palkkataso)))}
        AddHandler nudPalkkataso.ValueChanged, Sub()
                                                   If Not _paivitetaan Then
                                                       _vl.Palkkataso = CDbl(nudPalkkataso.Value)
                                                       PaivitaKaikki()
                                                   End If
                                               End Sub
        lblPalkkatasoInfo = New Label With {
            .Location = New Point(190, 147), .Size = New Size(275, 18), .ForeColor = Color.FromArgb(60, 70, 90)}
        vakGrp.Controls.AddRange({nudPalkkataso, lblPalkkatasoInfo})
        Dim palkkataVihje As New ToolTip With {.InitialDelay = 200, .AutoPopDelay = 20000}
        Dim palkkataTeksti As String = "Palkkataso yli TES-taulukon (0–30 %). Koskee vakituisia, lomarahaa, tuntityötä ja kuljetuksen keittiötyötä." & Environment.NewLine &
            "• Tuottavuus kasvaa puolet korotuksesta (10 % → +5 %)." & Environment.NewLine &
            "• Viihtyvyys muuttuu (palkkataso − 5) × 0,1 pistettä kuukaudessa: TES −0,5, +5 % 0, +10 % +0,5." & Environment.NewLine &
            "• Viihtyvyys alle 70 lisää sairauspoissaoloja (enintään 12 %) ja hidastaa työtä (enintään −15 %)."
        palkkataVihje.SetToolTip(nudPalkkataso, palkkataTeksti)
        palkkataVihje.SetToolTip(lblPalkkatasoInfo, palkkataTeksti)
        vakGrp.Controls.Add(New Label With {
            .Text = "Yrittäjä toimii itse vuoropäällikkönä noin " & (100.0).ToString("N0") & " h/kk (YEL). Baari vain anniskeluoikeuksilla; ilman baarihenkilöä sali hoitaa baarin.",
            .Location = New Point(12, 172), .Size = New Size(450, 34),
            .Font = New Font("Segoe UI", 7.5!, FontStyle.Italic), .ForeColor = Color.DimGray})

        lblYhteenveto = New Label With {
            .Location = New Point(494, 76), .Size = New Size(480, 206),
            .BackColor = Color.White, .Font = New Font("Segoe UI", 8.5!),
            .Padding = New Padding(8, 6, 8, 6), .ForeColor = Color.FromArgb(50, 50, 70)}

        ' 2. Lomat
        Dim lomaGrp As New GroupBox With {
            .Text = "2. Lomat (lomapäivät kuukaudessa, roolin vakituiset yhteensä)",
            .Location = New Point(12, 284), .Size = New Size(962, 190)}
        lomaGrp.Controls.Add(New Label With {.Text = "Vuosi:", .Location = New Point(12, 26), .AutoSize = True})
        cmbVuosi = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(60, 22), .Width = 80}
        cmbVuosi.Items.AddRange({"Vuosi 1", "Vuosi 2", "Vuosi 3", "Vuosi 4", "Vuosi 5"})
        AddHandler cmbVuosi.SelectedIndexChanged, Sub() PaivitaKaikki()
        ' The suggestion button works on a copy of the roster and swaps it in only after
        ' EhdotaLomat has finished.
        Dim ehdotaBtn As New Button With {
            .Text = "Ehdota lomat hiljaisimpiin kuukausiin",
            .Location = New Point(160, 20), .Size = New Size(270, 26), .FlatStyle = FlatStyle.Flat}
        AddHandler ehdotaBtn.Click, AddressOf BtnEhdota_Click
        lblLomaInfo = New Label With {
            .Text = LOMA_OHJE,
            .Location = New Point(440, 16), .Size = New Size(510, 36),
            .Font = New Font("Segoe UI", 7.5!), .ForeColor = Color.DimGray}
        lomaGrp.Controls.Add(lblLomaInfo)
        dgvLomat = New DataGridView With {
            .Location = New Point(12, 54), .Size = New Size(938, 126),
            .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .AllowUserToResizeRows = False,
            .RowHeadersWidth = 130,
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing,
            .SelectionMode = DataGridViewSelectionMode.CellSelect,
            .BackgroundColor = Color.White, .Font = New Font("Segoe UI", 8.5!)}
        For k = 0 To 11
            dgvLomat.Columns.Add(New DataGridViewTextBoxColumn With {
                .HeaderText = LYHYET(k), .Width = 51, .SortMode = DataGridViewColumnSortMode.NotSortable})
        Next
        ' The thirteenth column (index 12) shows the season total. It is read-only, and
        ' LomaMuuttui ignores edits to it.
        dgvLomat.Columns.Add(New DataGridViewTextBoxColumn With {
            .HeaderText = "Lomakausi 5/v–4/v+1", .Width = 180, .ReadOnly = True, .SortMode = DataGridViewColumnSortMode.NotSortable})
        For r = 0 To 3
            dgvLomat.Rows.Add()
            dgvLomat.Rows(r).HeaderCell.Value = ROOLI_NIMET(r)
        Next
        ' Holiday edits are applied when a cell edit ends, not on every keystroke.
        AddHandler dgvLomat.CellEndEdit, AddressOf LomaMuuttui
        lomaGrp.Controls.AddRange({cmbVuosi, ehdotaBtn, dgvLomat})

        ' 3. Kuukausikaavio: tarve ja kyky samaan kuvaan
        Dim kaavioLbl As New Label With {
            .Text = "3. Tunnit kuukausittain: tarve (katkoviiva) ja vakituisten tunnit lomien jälkeen (sininen). Väli tehdään tuntityönä.",
            .Location = New Point(12, 482), .Size = New Size(962, 18),
            .Font = New Font("Segoe UI", 9.0!, FontStyle.Bold),
            .ForeColor = Color.FromArgb(40, 60, 95)}
        kaavio = New VuoroKaavio With {
            .Location = New Point(12, 502), .Size = New Size(962, 214),
            .BackColor = Color.FromArgb(250, 251, 253)}

        ' Alapalkki
        Dim paneeli As New Panel With {.Dock = DockStyle.Bottom, .Height = 46, .BackColor = Color.FromArgb(235, 235, 230)}
        Dim btnValmis As New Button With {
            .Text = "Valmis", .Size = New Size(110, 30), .FlatStyle = FlatStyle.Flat,
            .BackColor = TEAL, .ForeColor = Color.White,
            .DialogResult = DialogResult.OK,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Dim btnPeruuta As New Button With {
            .Text = "Peruuta", .Size = New Size(100, 30), .FlatStyle = FlatStyle.Flat,
            .DialogResult = DialogResult.Cancel,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        paneeli.Controls.Add(New Label With {
            .Text = "Opetuskäyttö: arvio omista oletuksistasi, ei työvuorosuunnitelma todelliselle ravintolalle." & Environment.NewLine &
                    "Palkat: PAM–MaRa TES 1.9.2025 (esimerkki).",
            .AutoSize = True, .Location = New Point(14, 8),
            .ForeColor = Color.DimGray, .Font = New Font("Segoe UI", 7.5!)})
        paneeli.Controls.AddRange({btnValmis, btnPeruuta})
        ' Right-aligns the buttons on every resize: Valmis sits 14 px from the right edge and
        ' Peruuta 8 px to its left.
        AddHandler paneeli.Resize, Sub()
                                       btnValmis.Location = New Point(paneeli.ClientSize.Width - btnValmis.Width - 14, 8)
                                       btnPeruuta.Location = New Point(btnValmis.Left - btnPeruuta.Width - 8, 8)
                                   End Sub

        ' The buttons carry DialogResult values, so Enter and Esc close the dialog with OK or
        ' Cancel.
        AcceptButton = btnValmis
        CancelButton = btnPeruuta
        Controls.AddRange({otsikko, vakGrp, lblYhteenveto, lomaGrp, kaavioLbl, kaavio, paneeli})
    End Sub

#End Region

#Region "Lomaehdotus"

    Private ReadOnly Property Vuosi As Integer
        Get
            ' If no year is selected (index −1), year 1 is used.
            Return Math.Max(0, cmbVuosi.SelectedIndex) + 1
        End Get
    End Property

    Private Sub BtnEhdota_Click(sender As Object, e As EventArgs)
        Dim uusi = KopioiVuorolista(_vl)
        ' The suggestion starts from _alkuKierros, so the months already played stay as they are.
        EhdotaLomat(uusi, _peli.Sijainti, _alkuKierros)
        _vl = uusi
        lblLomaInfo.Text = LOMA_OHJE
        lblLomaInfo.ForeColor = Color.DimGray
        ' Selitä, jos ehdotettavan lomakauden lomat on jo pidetty pelattuina kuukausina (niitä ei muuteta)
        Dim lkNro As Integer = LomakausiKierroksella(_alkuKierros)
        If lkNro >= 1 Then
            ' A role is listed when it has permanent staff, holidays were taken before
            ' _alkuKierros, and those holidays reach its entitlement within half a day. In that
            ' case the suggestion had nothing left to place for the role.
            Dim jo = Enumerable.Range(0, 4).
                Where(Function(r) Kokoaikaisia(_vl, r) > 0 AndAlso PidetytEnnen(_vl, r, lkNro, _alkuKierros, False) >= LomaOikeus(_vl, r, lkNro) - 0.5 AndAlso PidetytEnnen(_vl, r, lkNro, _alkuKierros, False) > 0).
                Select(Function(r) ROOLI_NIMET(r).ToLower()).ToList()
            If jo.Count > 0 Then
                lblLomaInfo.ForeColor = TEAL
                lblLomaInfo.Text = $"Lomakauden V{lkNro} lomat on jo pidetty ({String.Join(", ", jo)}), joten tuleville kuukausille ei jää " &
                                   "ehdotettavaa. Pelattujen kuukausien lomia ei muuteta."
            End If
        End If
        PaivitaKaikki()
    End Sub

#End Region

#Region "Päivitys"

    Private Sub LomaMuuttui(sender As Object, e As DataGridViewCellEventArgs)
        ' Skips edits caused by a refresh and edits to the season-total column.
        If _paivitetaan OrElse e.ColumnIndex > 11 Then Return
        ' Maps the grid column to an absolute month, e.g. year 2, column 3 (huhti) gives 12 + 3 +
        ' 1 = 16.
        Dim kuukausiInd As Integer = (Vuosi - 1) * 12 + e.ColumnIndex + 1
        Dim seka As String = Convert.ToString(dgvLomat.Rows(e.RowIndex).Cells(e.ColumnIndex).Value)
        ' Pelattujen kuukausien lomat ovat jo tapahtuneita — niitä ei enää muokata.
        If kuukausiInd >= _alkuKierros Then
            Dim pv As Double
            ' Parses Finnish first, so "2,0" works, and then invariant, so "2.0" also works.
            If Double.TryParse(seka, Globalization.NumberStyles.Float, FI, pv) OrElse
               Double.TryParse(seka, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, pv) Then
                Dim oikeus As Double = LomaaVoiMerkita(_vl, e.RowIndex, kuukausiInd)
                ' Rounds to whole days and clamps negatives to 0; the stored value is capped at
                ' LomaaVoiMerkita. E.g. an allowance of 10 and an input of 12.4 gives paivat 12,
                ' stores 10 and shows the warning.
                Dim paivat As Double = Math.Max(0, Math.Round(pv))
                _vl.LomaPaivat(e.RowIndex * 60 + kuukausiInd - 1) = Math.Min(oikeus, paivat)
                If paivat > oikeus Then
                    Dim lkNro As Integer = LomakausiKierroksella(kuukausiInd)
                    lblLomaInfo.ForeColor = Color.FromArgb(170, 40, 40)
                    ' A season number below 1 means the month falls before any holiday has been
                    ' earned, so a separate message is shown instead of the entitlement figures.
                    lblLomaInfo.Text = If(lkNro < 1,
                        $"⚠ {ROOLI_NIMET(e.RowIndex)}, {LYHYET(e.ColumnIndex)}kuu V1: lomaa ei ole vielä ansaittu. " &
                        "Ensimmäinen lomakausi alkaa toukokuussa (6 pv / hlö).",
                        $"⚠ {ROOLI_NIMET(e.RowIndex)}, {LYHYET(e.ColumnIndex)}kuu V{Vuosi}: merkitty {oikeus:0} pv ({paivat:0} ei mahdu). " &
                        $"Lomakauden V{lkNro} oikeus on {LomaOikeus(_vl, e.RowIndex, lkNro):0} pv" &
                        If(OnKesalomakausi(kuukausiInd), $", kesäloma enintään {KesalomaMax(_vl, e.RowIndex, lkNro):0} pv.", "."))
                Else
                    lblLomaInfo.Text = LOMA_OHJE
                    lblLomaInfo.ForeColor = Color.DimGray
                End If
            ElseIf seka = "" Then
                _vl.LomaPaivat(e.RowIndex * 60 + kuukausiInd - 1) = 0
            End If
        End If
        PaivitaKaikki()
    End Sub

    Private Sub PaivitaKaikki()
        ' Makes calls made during construction, before the grid and year list exist, return
        ' harmlessly.
        If dgvLomat Is Nothing OrElse cmbVuosi.SelectedIndex < 0 Then Exit Sub
        _paivitetaan = True
        Try
            ' Bar wages apply if alcohol service is in force at the first playable month of the
            ' selected year, or at that year's first month if it comes later.
            Dim anniskelu As Boolean = AnniskeluVoimassa(_peli, Math.Max(_alkuKierros, (Vuosi - 1) * 12 + 1))
            ' Pay-level multiplier kept in range, e.g. Palkkataso 10 gives 1.10.
            Dim tasoKerroin As Double = 1.0 + Math.Max(0, Math.Min(30, _vl.Palkkataso)) / 100.0

            ' Roolikohtainen tuntipalkka ja kuukausipalkat
            For rooli = 0 To 3
                Dim henk As Integer = Kokoaikaisia(_vl, rooli)
                Dim palkkaH As Double = Tuntipalkka(rooli, anniskelu) * tasoKerroin
                ' 162.5 h is 37.5 h/week × 52 / 12. The factor 1.1 is the extras the label says
                ' are included, e.g. 2 staff at 14 €/h give 2 × 162.5 × 14 × 1.1 = 5 005 €/kk.
                Dim kkPalkka As Double = henk * 162.5 * palkkaH * 1.1
                _lblPalkka(rooli).Text = $"{palkkaH.ToString("N2", FI)} €/h · {kkPalkka.ToString("N0", FI)} €/kk (lisät mukana)"
            Next

            ' Lomataulukko
            For rooli = 0 To 3
                For kk = 0 To 11
                    Dim kierros As Integer = (Vuosi - 1) * 12 + kk + 1
                    Dim pv As Double = LomaPaiviaKuussa(_vl, rooli, kierros)
                    Dim solu As DataGridViewCell = dgvLomat.Rows(rooli).Cells(kk)
                    solu.Value = If(pv > 0, pv.ToString("0", FI), "")
                    ' A cell is locked for played months, for roles with no permanent staff, and
                    ' for months that belong to no holiday season.
                    solu.ReadOnly = kierros < _alkuKierros OrElse Kokoaikaisia(_vl, rooli) = 0 OrElse LomakausiKierroksella(kierros) = 0
                    solu.Style.BackColor = If(solu.ReadOnly, Color.FromArgb(238, 238, 236), If(pv > 0, Color.FromArgb(225, 240, 245), Color.White))
                Next
                Dim oikeus As Double = LomaOikeus(_vl, rooli, Vuosi)
                Dim pidetty As Double = PidetytLomakaudella(_vl, rooli, Vuosi, False)
                Dim ylitys As Double = LomaYlitys(_vl, rooli, Vuosi, _alkuKierros)
                ' "Taken earlier" is shown when holidays taken before _alkuKierros exceed today's
                ' entitlement by more than half a day without counting as an overrun. This
                ' happens, for example, after staff numbers were lowered.
                Dim aiemmin As Boolean = PidetytEnnen(_vl, rooli, Vuosi, _alkuKierros, False) > oikeus + 0.5 AndAlso ylitys <= 0.5
                ' Only one note is shown, in priority order: overrun, then taken earlier, then
                ' days still remaining.
                dgvLomat.Rows(rooli).Cells(12).Value = $"{pidetty:0} / {oikeus:0} pv" &
                    If(ylitys > 0.5, $"  (yli {ylitys:0})",
                       If(aiemmin, "  (pidetty aiemmin)",
                          If(oikeus - pidetty > 0.5, $"  (jäljellä {oikeus - pidetty:0})", "")))
                dgvLomat.Rows(rooli).Cells(12).Style.ForeColor = If(ylitys > 0.5, Color.FromArgb(170, 40, 40), Color.FromArgb(60, 70, 90))
                dgvLomat.Rows(rooli).Cells(12).ToolTipText = If(aiemmin,
                    $"Lomat pidettiin, kun vakituisia oli enemmän. Nykyisellä {Kokoaikaisia(_vl, rooli)} hengellä oikeus olisi {oikeus:0} pv." &
                    Environment.NewLine & "Pelattujen kuukausien lomia ei voi muuttaa, eikä tämän lomakauden lomaa jää tuleville kuukausille.",
                    "")
            Next

            Dim laskelmat As New List(Of VuoroLaskelma)
            ' PeliTila is a value type (it is used as Nullable in the constructor), so this local
            ' copy carries the edited roster into the calculations without changing _peli.
            Dim peli As PeliTila = _peli
            peli.Vuorolista = _vl
            peli.VuorolistaKaytossa = True

            ' Pay level 0 gives −0.5 per month, 5 gives 0 and 10 gives +0.5, as the tooltip
            ' explains.
            Dim viihtyvyysMuutos As Double = (_vl.Palkkataso - 5) * 0.1
            ' The text begins with "%" so that, next to the "TES +" label and the spinner, it
            ' reads as "TES + 10 % · …".
            lblPalkkatasoInfo.Text = $"% · tuottavuus +{(_vl.Palkkataso * 0.5).ToString("0.#", FI)} % · " &
                $"viihtyvyys {If(viihtyvyysMuutos >= 0, "+", "−")}{Math.Abs(viihtyvyysMuutos).ToString("0.0#", FI)} / kk"
            lblPalkkatasoInfo.ForeColor = If(viihtyvyysMuutos < 0, Color.FromArgb(150, 90, 0), Color.FromArgb(40, 110, 60))

            Dim vakPalkat As Double = 0
            Dim tuntiPalkat As Double = 0
            Dim lomarahat As Double = 0
            Dim tuntityoTunnit As Double = 0
            For kuukausi = 1 To 12
                Dim asiakkaat As Double = ArvioiVuoroAsiakkaat(peli, Vuosi, kuukausi)
                ' Builds the shift calculation for each month of the selected year, using the
                ' absolute month number and the calendar month; the totals and the chart use these
                ' 12 results.
                Dim laskelma As VuoroLaskelma = LaskeVuorot(peli, (Vuosi - 1) * 12 + kuukausi, kuukausi, asiakkaat, -1)
                laskelmat.Add(laskelma)
                vakPalkat += laskelma.KokoaikaisetBrutto
                tuntiPalkat += laskelma.TuntityoBrutto
                lomarahat += laskelma.Lomaraha
                tuntityoTunnit += laskelma.TuntityoTunnit
            Next
            kaavio.Aseta(laskelmat, Vuosi)

            ' The factor 1.34 adds the side costs named in the summary line, e.g. 100 000 € of
            ' wages becomes 134 000 €.
            Dim henkilostokulut As Double = (vakPalkat + tuntiPalkat + lomarahat) * 1.34
            Dim nl As String = Environment.NewLine
            Dim osuus As Double = HenkilostoOsuusVuonna()
            Dim yli As Boolean = YliViitteen(osuus, 1)
            Dim lomaKulut As (Double(), Double()) = LomienLisakulu(peli, Vuosi)
            Dim lomarahaLisa As Double = lomaKulut.Item1.Sum()
            Dim korvaava As Double = lomaKulut.Item2.Sum()
            ' Counts the months that have any holiday pay or replacement cost. The per-month
            ' average is shown only when this count is positive, which also avoids dividing by
            ' zero, e.g. 3 000 € over 3 months gives +1 000 €/kk.
            Dim lomaKuukausia As Integer = Enumerable.Range(0, 12).Count(Function(i) lomaKulut.Item1(i) + lomaKulut.Item2(i) > 0)

            lblYhteenveto.Text =
                $"VUOSI {Vuosi} — ARVIO · auki {AukioloTunnitPaiva(peli.Perustiedot).ToString("0.#", FI)} h × " &
                $"{AukioloPaivatViikossa(peli.Perustiedot)} pv/vk, valmistelu {Konsepti(peli.Perustiedot).ValmisteluTunnit.ToString("0.#", FI)} h/pv" &
                nl &
                If(anniskelu, "• Anniskelupaikan palkat (lupa voimassa tai suunniteltu); baarin tarve mukana" & nl, "") &
                $"• Vakituisten palkat {vakPalkat.ToString("N0", FI)} € ja lomaraha {lomarahat.ToString("N0", FI)} €" &
                If(_vl.Palkkataso > 0, $" (TES + {_vl.Palkkataso.ToString("0", FI)} %)", " (TES)") &
                nl &
                If(peli.HenkilostoViihtyisyys < 70,
                   $"• Viihtyvyys {peli.HenkilostoViihtyisyys.ToString("0", FI)}: sairauspoissaolot {(SairausOsuus(peli.HenkilostoViihtyisyys) * 100).ToString("0", FI)} %, " &
                   $"tuottavuus {(Tuottavuus(peli) * 100).ToString("0", FI)} %" & nl,
                   "") &
                $"• Suositeltu tuntityö noin {(tuntityoTunnit / 12).ToString("N0", FI)} h/kk, {tuntiPalkat.ToString("N0", FI)} € vuodessa" &
                nl &
                $"• Henkilöstökulut sivukuluineen {henkilostokulut.ToString("N0", FI)} € ({(henkilostokulut / 12).ToString("N0", FI)} €/kk)" &
                nl &
                If(osuus > 0, $"• {Pros(osuus)} arvioidusta liikevaihdosta (alalla {ViiteTeksti(1)})" & If(yli, " ⚠", "") & nl, "") &
                If(lomaKuukausia > 0,
                   $"• Lomat maksavat {(lomarahaLisa + korvaava).ToString("N0", FI)} € (lomaraha {lomarahaLisa.ToString("N0", FI)} €, " &
                   $"korvaava tuntityö {korvaava.ToString("N0", FI)} €): lomakuukausina palkat " &
                   $"+{((lomarahaLisa + korvaava) / lomaKuukausia).ToString("N0", FI)} €/kk" & nl,
                   "") &
                If(yli,
                   "Henkilöstökulut ylittävät alan tyypillisen tason: vähemmän vakituisia ja enemmän tuntityötä kiireisiin kuukausiin, tai lyhyempi aukiolo ja konseptiin sopiva keskiostos (vaiheet 2–3).",
                   "Asiakasmäärä on arvio nykyisellä maineella ja palvelutasolla. Korvaavaa tuntityötä tarvitaan vähemmän kuukausina, joina vakituisia on tarpeeseen nähden enemmän.")
            lblYhteenveto.BackColor = If(yli, Color.FromArgb(255, 248, 220), Color.White)
        Finally
            ' Reset in Finally so that an exception during the refresh cannot leave every handler
            ' disabled.
            _paivitetaan = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds the staff-cost share for the selected year from the forecast game with the edited
    ''' roster: recorded cost structures for the year's played months, plus a cash forecast for its
    ''' remaining months. The result is read with the same index 1 that YliViitteen and ViiteTeksti
    ''' use.
    ''' </summary>
    Private Function HenkilostoOsuusVuonna() As Double
        Dim peli As PeliTila = _ennustePeli
        peli.Vuorolista = _vl
        peli.VuorolistaKaytossa = True
        Dim k As New Kulurakenne()
        Dim vAlku As Integer = (Vuosi - 1) * 12 + 1
        Dim vLoppu As Integer = Vuosi * 12
        If peli.KuukausiHistoria IsNot Nothing Then
            ' Only months before _alkuKierros come from history.
            For kk = vAlku To Math.Min(vLoppu, _alkuKierros - 1)
                ' Entries beyond the history array, or with Vuosi 0 or less, are skipped.
                If kk <= peli.KuukausiHistoria.Length AndAlso
                   peli.KuukausiHistoria(kk - 1).Vuosi > 0 Then
                    k.Lisaa(KuukaudenKulurakenne(peli.KuukausiHistoria(kk - 1), peli.Perustiedot))
                End If
            Next
        End If
        ' The forecast covers the rest of the year, e.g. year 2 with _alkuKierros 17 starts at
        ' year (16 \ 12) + 1 = 2, month (16 Mod 12) + 1 = 5, for 24 − 17 + 1 = 8 months. A year
        ' that is fully played gets no forecast.
        Dim ennusteAlku As Integer = Math.Max(vAlku, _alkuKierros)
        If ennusteAlku <= vLoppu Then
            Dim ennuste As List(Of EnnusteKuukausi) =
                LaskeKassaEnnuste(peli, (ennusteAlku - 1) \ 12 + 1, (ennusteAlku - 1) Mod 12 + 1,
                    vLoppu - ennusteAlku + 1, 1.0, 250.0, Nothing)
            k.Lisaa(KulurakenneEnnusteesta(ennuste, 12))
        End If
        Return k.Osuus(1)
    End Function

#End Region

End Class
