' Dialog where the player picks an investment or campaign, sets its payment month and, for the
' licence, a marketing level, then adds it to a plan held in _peli or removes it. Every change of
' choice runs PaivitaValinta, which builds the candidate Investointi and checks with
' InvestointiMahdollinen whether it can be added. It then shows the injected forecast function's
' result without and with the candidate in the chart and in the comparison text. PaivitaLista
' rebuilds the plan list from _peli.Investoinnit, and each row's Tag holds the array index that
' the cancel button relies on. The caller reads the final plan through the Investoinnit property.
Imports RavintolaSimulaatio.CalcEngine

''' <summary>
''' Investointi- ja kampanjavalinnat: käyttäjä lisää suunnitelmaan investointeja
''' (myöhempiä kuukausia) ja näkee kassaennusteen erikseen ilman ja kanssa.
''' </summary>
Public Class InvestointiForm

    Private _peli As PeliTila
    Private ReadOnly _alkuKierros As Integer
    ''' <summary>
    ''' Forecast function supplied by the caller. PaivitaValinta calls it once on the current state
    ''' and, when the choice is possible, once more on a trial state with the candidate added.
    ''' </summary>
    Private ReadOnly _ennuste As Func(Of PeliTila, List(Of EnnusteKuukausi))

    ''' <summary>
    ''' Radio buttons in creation order. Each Tag holds the kind number that ValittuTyyppi reads
    ''' back.
    ''' </summary>
    Private ReadOnly _napit As New List(Of RadioButton)

    Private Shared ReadOnly FI As New System.Globalization.CultureInfo("fi-FI")
    Private Shared ReadOnly VIOLETTI As Color = Color.FromArgb(80, 60, 120)

    ''' <summary>
    ''' Returns the array as it stands after the adds and removals made in this form, so the caller
    ''' can read it after the dialog closes.
    ''' </summary>
    Public ReadOnly Property Investoinnit As Investointi()
        Get
            Return _peli.Investoinnit
        End Get
    End Property

    Public Sub New(peli As PeliTila, alkuKierros As Integer,
                   ennuste As Func(Of PeliTila, List(Of EnnusteKuukausi)))
        _peli = peli
        ' Stores a clone of the array, so the array object the caller passed in is not the one
        ' this form edits.
        If peli.Investoinnit IsNot Nothing Then _peli.Investoinnit = DirectCast(peli.Investoinnit.Clone(), Investointi())
        ' Clamps the start month to 1–60. For example, 0 becomes 1 and 75 becomes 60. The month
        ' list and the rule for what counts as already paid both depend on this value.
        _alkuKierros = Math.Max(1, Math.Min(60, alkuKierros))
        _ennuste = ennuste
        ' The controls must exist before the two refreshes below, because both read and write
        ' them.
        AlustaKontrollit()
        PaivitaValinta()
        PaivitaLista()
    End Sub

    Private Sub AlustaKontrollit()
        Text = "RavintolaSimulaatio 2026 — Investoinnit ja kampanjat"
        Kuvakkeet.AsetaIkoni(Me)
        Size = New Size(1000, 800)
        MinimumSize = New Size(1000, 800)
        StartPosition = FormStartPosition.CenterParent
        BackColor = Color.FromArgb(245, 245, 240)
        Font = New Font("Segoe UI", 9.0!)
        Sovellus.SovitaNaytolle(Me, True)
        ShowInTaskbar = False

        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 58, .BackColor = VIOLETTI}
        header.Controls.Add(New Label With {
            .Text = "Investoinnit ja kampanjat", .Font = New Font("Segoe UI", 13.0!, FontStyle.Bold),
            .ForeColor = Color.White, .AutoSize = True, .Location = New Point(16, 8)})
        header.Controls.Add(New Label With {
            .Text = "Jokaisella investoinnilla on kolme ajankohtaa: milloin raha lähtee, milloin vaikutus alkaa ja kuinka kauan se kestää.",
            .Font = New Font("Segoe UI", 8.5!), .ForeColor = Color.FromArgb(220, 210, 240),
            .AutoSize = True, .Location = New Point(18, 34)})

        ' --- 1. Valitse kohde (vasen ylänurkka) ---
        Dim grpKohde As New GroupBox With {
            .Text = "1. Valitse kohde", .Location = New Point(12, 70), .Size = New Size(440, 180)}
        Dim y = 22
        For Each kohde In InvestointiKohteet()
            Dim aika = If(kohde.PoistoKk > 0, $"  (poisto {kohde.PoistoKk} kk)", "  (kulu heti)")
            ' The licence (kind 5) gets its own label: a fixed licence fee booked as an expense,
            ' plus depreciation over the item's PoistoKk months.
            If kohde.Kind = 5 Then aika = $"  (lupa {CDbl(1230).ToString("N0", FI)} € kulu, poisto {kohde.PoistoKk} kk)"
            Dim rb As New RadioButton With {
                .Text = $"{kohde.Nimi} — {kohde.Hinta.ToString("N0", FI)} €{aika}",
                .Tag = kohde.Kind, .Location = New Point(14, y), .AutoSize = True}
            ' Reacts only to the button becoming checked. Without this test, each switch would
            ' also refresh for the button being unchecked.
            AddHandler rb.CheckedChanged, Sub(s, e)
                                              If DirectCast(s, RadioButton).Checked Then PaivitaValinta()
                                          End Sub
            grpKohde.Controls.Add(rb)
            _napit.Add(rb)
            y += 32
        Next
        ' Checking the first button fires CheckedChanged before the combo boxes exist. That is why
        ' PaivitaValinta returns early while they are Nothing. It also assumes InvestointiKohteet
        ' returns at least one item.
        _napit(0).Checked = True

        lblKuvaus = New Label With {
            .Location = New Point(12, 254), .Size = New Size(440, 132),
            .BackColor = Color.White, .Padding = New Padding(8, 6, 8, 6),
            .ForeColor = Color.FromArgb(50, 50, 70)}

        ' --- 2. Ajoita ---
        Dim grpAjoitus As New GroupBox With {
            .Text = "2. Ajoita", .Location = New Point(12, 390), .Size = New Size(440, 104)}
        grpAjoitus.Controls.Add(New Label With {.Text = "Maksukuukausi:", .Location = New Point(14, 28), .AutoSize = True})
        cmbKuukausi = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(130, 24), .Width = 180}
        ' Index 0 of the list is the start month, and each later index is one month later, up to
        ' month 60. ValittuKierros relies on this mapping.
        For k = _alkuKierros To 60
            cmbKuukausi.Items.Add(AikajanaKontrolli.KkNimi(k) & If(k = _alkuKierros, " (tämä kuukausi)", ""))
        Next
        cmbKuukausi.SelectedIndex = 0
        AddHandler cmbKuukausi.SelectedIndexChanged, Sub() PaivitaValinta()
        grpAjoitus.Controls.Add(cmbKuukausi)

        lblAnniskelu = New Label With {
            .Text = "Anniskelun markkinointi:", .Location = New Point(14, 56), .AutoSize = True}
        cmbAnniskelu = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(170, 52), .Width = 250}
        ' The order of these entries matters: ValittuAnniskeluTaso maps index 0 to level 3, index
        ' 1 to level 2 and index 2 to level 0.
        cmbAnniskelu.Items.AddRange({
            "Aktiivinen (taso 3) — paras tuotto",
            "Perus (taso 2) — kohtalainen tuotto",
            "Ei markkinointia (taso 0) — minimituotto"})
        cmbAnniskelu.SelectedIndex = 1
        AddHandler cmbAnniskelu.SelectedIndexChanged, Sub() PaivitaValinta()
        grpAjoitus.Controls.AddRange({lblAnniskelu, cmbAnniskelu})

        lblEste = New Label With {
            .Location = New Point(14, 80), .Size = New Size(415, 20), .ForeColor = Color.FromArgb(170, 40, 40)}
        grpAjoitus.Controls.Add(lblEste)

        btnLisaa = New Button With {
            .Text = "3. Lisää suunnitelmaan", .Location = New Point(12, 502), .Size = New Size(200, 34),
            .FlatStyle = FlatStyle.Flat, .BackColor = VIOLETTI, .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)}
        AddHandler btnLisaa.Click, AddressOf BtnLisaa_Click

        ' --- Kaavio + vastaava vertailuteksti ---
        Dim lblKaavio As New Label With {
            .Text = "Kassaennuste 24 kk:  sininen = valinnan kanssa,  harmaa = ilman",
            .Location = New Point(466, 70), .Size = New Size(510, 18),
            .Font = New Font("Segoe UI", 9.0!, FontStyle.Bold), .ForeColor = Color.FromArgb(40, 60, 95)}
        kaavio = New KassaEnnusteKaavio With {
            .Location = New Point(466, 92), .Size = New Size(510, 190),
            .BackColor = Color.FromArgb(250, 251, 253)}
        lblVertailu = New Label With {
            .Location = New Point(466, 288), .Size = New Size(510, 204),
            .BackColor = Color.White, .Padding = New Padding(8, 6, 8, 6),
            .ForeColor = Color.FromArgb(50, 50, 70)}

        ' --- 4. Suunnitelma ja tehdyt ---
        Dim lblLista As New Label With {
            .Text = "Suunnitelma ja tehdyt investoinnit", .Location = New Point(12, 544),
            .AutoSize = True, .Font = New Font("Segoe UI", 9.0!, FontStyle.Bold),
            .ForeColor = Color.FromArgb(40, 60, 95)}
        lvSuunnitelma = New ListView With {
            .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False,
            .Location = New Point(12, 564), .Size = New Size(830, 140),
            .HeaderStyle = ColumnHeaderStyle.Nonclickable,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        lvSuunnitelma.Columns.Add("Investointi", 190)
        lvSuunnitelma.Columns.Add("Maksu", 120)
        lvSuunnitelma.Columns.Add("Hinta", 80, HorizontalAlignment.Right)
        lvSuunnitelma.Columns.Add("Kirjaus", 245)
        lvSuunnitelma.Columns.Add("Tila", 165)
        AddHandler lvSuunnitelma.SelectedIndexChanged, Sub() PaivitaPeruNappi()
        btnPeru = New Button With {
            .Text = "Peru valittu", .Location = New Point(852, 564), .Size = New Size(124, 30),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right, .FlatStyle = FlatStyle.Flat, .Enabled = False}
        AddHandler btnPeru.Click, AddressOf BtnPeru_Click

        ' --- Alapaneeli ---
        Dim alat As New Panel With {.Dock = DockStyle.Bottom, .Height = 46, .BackColor = Color.FromArgb(235, 235, 230)}
        Dim btnHyvaksy As New Button With {
            .Text = "Valmis", .Size = New Size(110, 30), .FlatStyle = FlatStyle.Flat,
            .BackColor = VIOLETTI, .ForeColor = Color.White, .DialogResult = DialogResult.OK,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Dim btnPeruuta As New Button With {
            .Text = "Peruuta", .Size = New Size(100, 30), .FlatStyle = FlatStyle.Flat,
            .DialogResult = DialogResult.Cancel, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        alat.Controls.Add(New Label With {.Text = "Opetussimulaatio: hinnat ja vaikutukset ovat esimerkkejä, eivät tarjouksia. Ennusteessa ei ole satunnaisia tapahtumia.",
                                          .AutoSize = True, .Location = New Point(14, 15), .ForeColor = Color.DimGray, .Font = New Font("Segoe UI", 8.0!)})
        alat.Controls.AddRange({btnHyvaksy, btnPeruuta})
        ' Keeps both buttons pinned to the right edge. With a client width of 984, Valmis goes to
        ' x = 984 − 110 − 14 = 860 and Peruuta to x = 860 − 100 − 8 = 752.
        AddHandler alat.Resize, Sub()
                                    btnHyvaksy.Location = New Point(alat.ClientSize.Width - btnHyvaksy.Width - 14, 8)
                                    btnPeruuta.Location = New Point(btnHyvaksy.Left - btnPeruuta.Width - 8, 8)
                                End Sub
        AcceptButton = btnHyvaksy
        CancelButton = btnPeruuta

        Controls.AddRange({header, grpKohde, lblKuvaus, grpAjoitus, btnLisaa, lblKaavio, kaavio, lblVertailu,
                           lblLista, lvSuunnitelma, btnPeru, alat})
    End Sub

    ' --- Valittu kohde, kuukausi ja anniskelun taso ---

    Private Function ValittuTyyppi() As Integer
        ' Returns the kind of the first checked button. If none is checked, it falls back to kind
        ' 1.
        For Each r In _napit
            If r.Checked Then Return CInt(r.Tag)
        Next
        Return 1
    End Function

    Private Function ValittuKierros() As Integer
        ' Turns the list index back into a month. With a start month of 10 and index 3, the result
        ' is month 13. The Max treats index −1 (no selection) as the start month.
        Return _alkuKierros + Math.Max(0, cmbKuukausi.SelectedIndex)
    End Function

    Private Function ValittuAnniskeluTaso() As Integer
        ' Any other index, including −1, gives the default level 2.
        Select Case cmbAnniskelu.SelectedIndex
            Case 0 : Return 3
            Case 2 : Return 0
            Case Else : Return 2
        End Select
    End Function

    Private Function ValittuInvestointi() As Investointi
        Return LuoInvestointi(ValittuTyyppi(), ValittuKierros(), ValittuAnniskeluTaso())
    End Function

    Private Sub PaivitaValinta()
        ' Guard for refreshes fired while the controls are still being built in AlustaKontrollit.
        If cmbKuukausi Is Nothing OrElse cmbAnniskelu Is Nothing Then Return
        Dim tyyppi = ValittuTyyppi()
        Dim kohde = HaeInvestointiKohde(tyyppi)
        Dim inv = ValittuInvestointi()
        Dim nl = Environment.NewLine

        ' The marketing choice applies only to the licence, kind 5, so it is hidden for every
        ' other kind.
        lblAnniskelu.Visible = (tyyppi = 5)
        cmbAnniskelu.Visible = lblAnniskelu.Visible

        Dim maksu As String
        ' Three payment texts. The first is a cost split into an immediate licence expense and a
        ' depreciated remainder. The second is fully capitalised with monthly depreciation. The
        ' third is booked in full as an expense in the payment month.
        If inv.PoistoKk > 0 AndAlso inv.ExpensePart > 0 Then
            maksu = $"Kassa −{inv.Hinta.ToString("N0", FI)} €: lupamaksu {inv.ExpensePart.ToString("N0", FI)} € kulu heti, " &
                    $"varustelu {AktivoitavaOsa(inv).ToString("N0", FI)} € aktivoidaan (poisto {KuukausiPoisto(inv).ToString("N0", FI)} €/kk {inv.PoistoKk} kk)."
        ElseIf inv.PoistoKk > 0 Then
            maksu = $"Aktivoidaan: kassa −{inv.Hinta.ToString("N0", FI)} € maksukuukautena, " &
                    $"poisto {KuukausiPoisto(inv).ToString("N0", FI)} €/kk {inv.PoistoKk} kk ajan."
        Else
            maksu = $"Kulu heti: kassa ja tulos −{inv.Hinta.ToString("N0", FI)} € maksukuukautena."
        End If

        ' Anniskelu: kuvaus kertoo valikoiman luvanvaraiset juomat ja tuottolisän,
        ' tai varoittaa, jos valikoimassa ei ole luvanvaraisia juomia.
        Dim kuvaus = kohde.Vaikutus
        ' For the licence, the item's generic effect text is replaced. If the sales mix holds
        ' drinks that need a licence, the text lists them and the product multiplier. Otherwise it
        ' warns that the licence brings nothing.
        If tyyppi = 5 Then
            If OnLuvanvaraisia(_peli.Myyntirakenne) Then
                kuvaus = $"Valikoimassasi: {LupavaatimusTeksti(_peli.Myyntirakenne)} " &
                         $"Ilman lupaa niiden myyntiä ei synny. " &
                         $"Tuottolisä 2–8 % × valikoimakerroin {AnniskeluTuoteKerroin(_peli.Myyntirakenne).ToString("0.0", FI)}."
            Else
                kuvaus = "⚠ Valikoimassasi ei ole yli 2,8 %:n juomia — lupa ei tuo myyntiä eikä tuottolisää."
            End If
        End If
        lblKuvaus.Text = kuvaus & nl & kohde.Ajoitus & nl & maksu

        ' Este: valinta ei ole mahdollinen (investointia ei voi lisätä)
        Dim este = InvestointiMahdollinen(_peli, tyyppi, inv.Kierros)
        lblEste.Text = If(este.Mahdollinen, "", "⚠ " & este.Viesti)
        ' The colour is reset on every refresh, because the crisis branch below switches it to
        ' orange.
        lblEste.ForeColor = Color.FromArgb(170, 40, 40)
        ' Kriisiteksti: anniskeluluvan varoitus näytetään esteen paikalla,
        ' ja sen selitys lisätään vertailutekstin alkuun.
        Dim kriisi As New ValueTuple(Of String, String)("", "")
        If tyyppi = 5 Then kriisi = AnniskeluLupaVaroitus(_peli)
        ' The crisis warning takes the obstacle label only when there is no real obstacle. A
        ' blocking message always wins.
        If este.Mahdollinen AndAlso kriisi.Item1 <> "" Then
            lblEste.Text = "⚠ Kriisissä lupa voitaisiin evätä (selitys oikealla)."
            lblEste.ForeColor = Color.FromArgb(170, 100, 0)
        End If
        btnLisaa.Enabled = este.Mahdollinen

        ' Vertailuennuste on tila ilman valintaa. Jos valinta on mahdollinen, se lisätään
        ' kopioon ja ennustetaan erikseen, joten suunnitelma ei muutu ennen lisäystä.
        Dim vertailuEnnuste As List(Of EnnusteKuukausi) = _ennuste(_peli)
        Dim ennuste = vertailuEnnuste
        If este.Mahdollinen Then
            Dim kokeilu As PeliTila = _peli
            ' The trial addition works on a cloned array. When the choice is not possible, both
            ' forecasts stay the same list.
            If _peli.Investoinnit IsNot Nothing Then kokeilu.Investoinnit = DirectCast(_peli.Investoinnit.Clone(), Investointi())
            LisaaInvestointi(kokeilu, inv)
            ennuste = _ennuste(kokeilu)
        End If

        kaavio.Ennuste = ennuste
        ' When the choice is impossible there is no comparison line, and the chart shows only the
        ' current plan.
        kaavio.Vertailu = If(este.Mahdollinen, vertailuEnnuste, Nothing)
        ' The crisis explanation goes in front of the comparison text, separated by a blank line,
        ' only when the choice is possible.
        Dim kriisiPrefiksi = If(este.Mahdollinen AndAlso kriisi.Item2 <> "", kriisi.Item2 & nl & nl, "")
        lblVertailu.Text = kriisiPrefiksi & VertailuTeksti(inv, este.Mahdollinen, vertailuEnnuste, ennuste)
    End Sub

    Private Function VertailuTeksti(inv As Investointi, mahdollinen As Boolean,
                                    ilman As List(Of EnnusteKuukausi),
                                    kanssa As List(Of EnnusteKuukausi)) As String
        ' Without the current-plan forecast there is nothing to compare, so a fixed message is
        ' returned.
        If ilman Is Nothing OrElse ilman.Count = 0 Then Return "Peli on lopussa — ennustetta ei ole."
        Dim nl = Environment.NewLine
        Dim s As New Text.StringBuilder

        ' Kun investointia ei voi lisätä, näytetään vain nykyisen suunnitelman pienin kassa.
        ' Muuten esitetään kokeiluskenaarion ja nykytila-vertailun erot.
        Dim minIlman = ilman.OrderBy(Function(x) x.KassaLopussa).First()
        ' When the choice is impossible, kanssa is the same list as ilman, so this gives the same
        ' month.
        Dim minKanssa = kanssa.OrderBy(Function(x) x.KassaLopussa).First()
        If Not mahdollinen Then
            s.Append($"Nykyinen suunnitelma: pienin kassa {AikajanaKontrolli.Eur(minIlman.KassaLopussa)} ({AikajanaKontrolli.KkNimiLyhyt(minIlman.Kierros)})." & nl)
            Return s.ToString()
        End If

        Dim pituus = kanssa.Count
        Dim loppuIlman = ilman.Last().KassaLopussa, loppuKanssa = kanssa.Last().KassaLopussa
        ' The sums cover the whole forecast period. Equity is taken from the last month only.
        Dim tulosIlman = ilman.Sum(Function(x) x.TulosEur), tulosKanssa = kanssa.Sum(Function(x) x.TulosEur)
        Dim paaomaIlman = ilman.Last().OmaPaaoma, paaomaKanssa = kanssa.Last().OmaPaaoma
        s.Append($"{InvestointiNimi(inv.Kind)}, maksu {AikajanaKontrolli.KkNimi(inv.Kierros)} — ennuste {pituus} kk:" & nl)
        s.Append($"• Pienin kassa {AikajanaKontrolli.Eur(minKanssa.KassaLopussa)} ({AikajanaKontrolli.KkNimiLyhyt(minKanssa.Kierros)}), ilman {AikajanaKontrolli.Eur(minIlman.KassaLopussa)}." & nl)
        s.Append($"• Kassa jakson lopussa {Muutos(loppuKanssa - loppuIlman)} verrattuna nykyiseen suunnitelmaan." & nl)
        s.Append($"• Käyttökate (tulos ennen poistoja) {Muutos(tulosKanssa - tulosIlman)}; oma pääoma {Muutos(paaomaKanssa - paaomaIlman)} (poistot mukana)." & nl)

        Dim vajeKanssa = EnnusteenVaje(kanssa), vajeIlman = EnnusteenVaje(ilman)
        ' Warning priority: first, the cash falls below the minimum only with the investment.
        ' Next, the shortfall grows by more than 1 €. Otherwise, a check mark is shown if there is
        ' no shortfall at all. A shortfall that exists in both cases and barely changes adds no
        ' line.
        If vajeKanssa.Item2.HasValue AndAlso Not vajeIlman.Item2.HasValue Then
            s.Append($"⚠ Investoinnin kanssa kassa alittaa minimin {AikajanaKontrolli.KkNimi(vajeKanssa.Item2.Value.Kierros)}. " &
                     "Kokeile myöhempää maksukuukautta tai kasvata kassaa ensin." & nl)
        ElseIf vajeKanssa.Item1 > vajeIlman.Item1 + 1 Then
            s.Append($"⚠ Vaje minimiin kasvaa {AikajanaKontrolli.Eur(vajeIlman.Item1)} → {AikajanaKontrolli.Eur(vajeKanssa.Item1)}." & nl)
        ElseIf Not vajeKanssa.Item2.HasValue Then
            s.Append("✓ Kassa pysyy minimin yläpuolella koko ennustejakson." & nl)
        End If

        ' Terävä huomio vain, jos investointi ei pysty maksamaan itseään takaisin
        ' näkyvässä ennustejaksossa.
        If loppuKanssa < loppuIlman Then
            s.Append(nl & MiksiEiTakaisin(inv.Kind, pituus))
            If inv.PoistoKk > 0 Then s.Append(" Kassa ei ole sama asia kuin kannattavuus: poisto jakaa hankinnan kulun koko käyttöajalle.")
        End If
        Return s.ToString()
    End Function

    ' Miksi laite tai toimenpide ei ehdi maksaa itseään takaisin näkyvässä jaksossa
    Private Shared Function MiksiEiTakaisin(tyyppi As Integer, n As Integer) As String
        ' One explanation per investment kind. Any other kind gets a generic text that names the
        ' forecast length n.
        Select Case tyyppi
            Case 1 ' Energiasäästö
                Return $"Energiasäästö {150:N0} €/kk maksaa laitteen takaisin noin {40:N0} kuukaudessa; harvemmat laiterikot eivät näy ennusteessa."
            Case 2 ' Lisäpaikat
                Return "Lisäpaikat nostavat myös henkilöstötarvetta. Jos tuntityötä ei lisätä kesäksi, palvelutaso ja maine laskevat ja vievät asiakkaita muinakin kuukausina. Kokeile suuremmalla tuntityöllä."
            Case 3 ' Kampanja
                Return "Kampanja ei maksa itseään takaisin tässä ajoituksessa — onko sali jo täynnä tai kysyntä hiljaista?"
            Case 4 ' Remontti
                Return "Remonttikuukauden menetetty myynti ja hankintahinta palautuvat hitaasti. Maine- ja viihtyvyyslisä hyödyttää eniten, kun maine on heikko; kiireisenä kuukautena remontti maksaa eniten."
            Case 5 ' Anniskelulupa
                Return "Ilman markkinointia anniskelun tuottolisä jää pieneksi, eikä se kata hankintaa ja markkinointikuluja. Tarkista myös valikoima: pelkällä oluella ja siiderillä tuottolisä on puolet."
            Case Else
                Return $"Hyöty ei ehdi näkyä {n} kuukauden ennusteessa."
        End Select
    End Function

    Private Shared Function Muutos(arvo As Double) As String
        ' Differences under 50 € either way count as unchanged. For example, 30 gives "ennallaan"
        ' and −1200 gives "−1 200 €" with fi-FI grouping.
        If Math.Abs(arvo) < 50 Then Return "ennallaan"
        Return If(arvo > 0, "+", "−") & Math.Abs(arvo).ToString("N0", FI) & " €"
    End Function

    Private Sub BtnLisaa_Click(sender As Object, e As EventArgs)
        Dim inv = ValittuInvestointi()
        ' The check is repeated at click time, so an addition is refused even if the button state
        ' is out of date.
        If InvestointiMahdollinen(_peli, inv.Kind, inv.Kierros).Mahdollinen Then
            LisaaInvestointi(_peli, inv)
        Else
            Return
        End If
        ' The list is rebuilt before the selection refresh, so the obstacle check and the forecast
        ' see the new plan.
        PaivitaLista()
        PaivitaValinta()
    End Sub

    Private Sub BtnPeru_Click(sender As Object, e As EventArgs)
        If lvSuunnitelma.SelectedItems.Count = 0 Then Return
        ' The Tag is an index into _peli.Investoinnit, or −1 for the placeholder row.
        Dim idx = CInt(lvSuunnitelma.SelectedItems(0).Tag)
        ' Vain uudet (suunnitellut) investoinnit voidaan perua; jo tehdyt ovat kirjattuja.
        If idx >= 0 AndAlso _peli.Investoinnit(idx).Kierros >= _alkuKierros Then
            ' Removal shifts the indices of later items, so the list is rebuilt right away to
            ' refresh every row's Tag.
            PoistaInvestointi(_peli, idx)
            PaivitaLista()
            PaivitaValinta()
        End If
    End Sub

    Private Sub PaivitaPeruNappi()
        ' Same rule as BtnPeru_Click: a real row whose payment month is not before the start
        ' month. AndAlso keeps the placeholder's −1 from ever being used as an index.
        btnPeru.Enabled = lvSuunnitelma.SelectedItems.Count > 0 AndAlso
                          CInt(lvSuunnitelma.SelectedItems(0).Tag) >= 0 AndAlso
                          _peli.Investoinnit(CInt(lvSuunnitelma.SelectedItems(0).Tag)).Kierros >= _alkuKierros
    End Sub

    ' --- Suunnitelman lista ---

    Private Sub PaivitaLista()
        lvSuunnitelma.Items.Clear()
        If _peli.Investoinnit IsNot Nothing Then
            For i = 0 To _peli.Investoinnit.Length - 1
                Dim inv = _peli.Investoinnit(i)
                ' Items paid before the start month count as done. They are shown as paid and
                ' cannot be removed.
                Dim tehty = inv.Kierros < _alkuKierros
                Dim maksu = If(inv.PoistoKk > 0,
                               $"poisto {KuukausiPoisto(inv).ToString("N0", FI)} €/kk × {inv.PoistoKk} kk",
                               "kulu")
                ' A cost with both an expense part and depreciation gets the licence fee in front,
                ' for example "lupa … € kulu, poisto … €/kk × … kk".
                If inv.ExpensePart > 0 AndAlso inv.PoistoKk > 0 Then
                    maksu = $"lupa {inv.ExpensePart.ToString("N0", FI)} € kulu, " & maksu
                End If
                If inv.Kind = 5 Then maksu &= $", markkinointi {inv.AnniskeluTaso}/3"
                Dim rivi As New ListViewItem(New String() {
                    InvestointiNimi(inv.Kind),
                    AikajanaKontrolli.KkNimi(inv.Kierros),
                    inv.Hinta.ToString("N0", FI) & " €",
                    maksu,
                    If(tehty, "maksettu", "suunniteltu — voi perua")}) With {.Tag = i}
                If Not tehty Then rivi.ForeColor = VIOLETTI
                lvSuunnitelma.Items.Add(rivi)
            Next
        End If
        ' A grey placeholder row with Tag −1 keeps the empty list readable. The cancel rule never
        ' accepts it.
        If lvSuunnitelma.Items.Count = 0 Then
            lvSuunnitelma.Items.Add(New ListViewItem(New String() {
                "Ei investointeja", "", "", "", ""}) With {.Tag = -1, .ForeColor = Color.Gray})
        End If
        ' The rebuilt rows have no selection, so the cancel button state is recomputed here.
        PaivitaPeruNappi()
    End Sub
End Class
