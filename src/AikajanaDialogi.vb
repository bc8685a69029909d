''' <summary>
''' Suunnittelun aikajana: 5 vuotta eteenpäin — kysyntä, ympäristöhäiriöt
''' ja (ennusteen kanssa) kassaennuste. Numerot kertovat menneen kuukauden,
''' aikajana näyttää tulevan — ja kassaennuste yhdistää molemmat yhdeksi luvuksi.
''' </summary>
Public Class AikajanaDialogi
  Inherits Form

  Private Shared ReadOnly FI As Globalization.CultureInfo =
      New Globalization.CultureInfo("fi-FI")

  ''' <summary>Avaa aikajanadialogin. <paramref name="ennuste"/> lisää kassaennusteen;
  ''' <paramref name="nykyinenKk"/> korostaa parhaillaan pelattua kuukautta.
  ''' <paramref name="vuorolista"/> näyttää henkilöstön lomat kuukausittain.</summary>
  Public Sub New(sijainti As CalcEngine.SijaintiProfiili, Optional nykyinenKk As Integer = 0,
                 Optional lisaHuomiot As IEnumerable(Of String) = Nothing,
                 Optional ennuste As List(Of CalcEngine.EnnusteKuukausi) = Nothing,
                 Optional investoinnit As CalcEngine.Investointi() = Nothing,
                 Optional vuorolista As CalcEngine.VuorolistaTiedot? = Nothing,
                 Optional historia As CalcEngine.KuukausiTila() = Nothing,
                 Optional perustiedot As CalcEngine.RavintolaPerustiedot? = Nothing)
    ' The constructor stacks four docked areas: a title strip, the timeline, the explanation text
    ' and a bottom strip with the close button. The timeline control and the explanation text
    ' receive the same optional data.
    Text = "RavintolaSimulaatio 2026 — Suunnittelun aikajana"
    Kuvakkeet.AsetaIkoni(Me)
    Size = New Size(1080, 700)
    MinimumSize = New Size(820, 520)
    StartPosition = FormStartPosition.CenterParent
    BackColor = Color.FromArgb(245, 245, 240)
    Font = New Font("Segoe UI", 9.0F)
    Sovellus.SovitaNaytolle(Me, True)
    ShowInTaskbar = False

    ' The title text depends only on whether a forecast was passed. With no forecast, the header
    ' promises demand and disturbances but not cash.
    Dim kaistaOtsikko As New Panel With {
      .Dock = DockStyle.Top, .Height = 58,
      .BackColor = Color.FromArgb(40, 60, 95)}
    kaistaOtsikko.Controls.Add(New Label With {
      .Text = If(ennuste Is Nothing,
        "Suunnittelun aikajana — kysyntä ja ympäristöhäiriöt 5 vuoden ajalta",
        "Suunnittelun aikajana — kysyntä, ympäristöhäiriöt ja kassaennuste"),
      .Font = New Font("Segoe UI", 13.0F, FontStyle.Bold),
      .ForeColor = Color.White,
      .AutoSize = True,
      .Location = New Point(16, 8)})
    kaistaOtsikko.Controls.Add(New Label With {
      .Text = "Numerot kertovat, mitä tapahtui. Aikajana näyttää, mitä on tulossa. " &
              "Vie hiiri kuukauden päälle nähdäksesi tarkat luvut.",
      .Font = New Font("Segoe UI", 8.5F),
      .ForeColor = Color.FromArgb(200, 210, 230),
      .AutoSize = True,
      .Location = New Point(18, 34)})

    ' Aikajana ja selitys täyttävät loput: aikajana yläpalkkiin ja teksti keskelle,
    ' jotta viisi vuotta mahtuu näkyviin järkevällä korkeudella.
    Dim aikajana As New AikajanaKontrolli With {
      .Laaja = True, .Kuukausia = 60, .Sijainti = sijainti,
      .NykyinenKk = nykyinenKk, .Ennuste = ennuste, .Investoinnit = investoinnit,
      .Vuorolista = vuorolista, .Historia = historia}
    ' The panel height is the timeline's own required height plus 16, which equals the top and
    ' bottom padding (10 + 6). The docked-fill timeline therefore gets exactly the height it asks
    ' for.
    Dim ylakołumni As New Panel With {
      .Dock = DockStyle.Top,
      .Padding = New Padding(12, 10, 12, 6),
      .Height = aikajana.TarvittavaKorkeus() + 16}
    aikajana.Dock = DockStyle.Fill
    ylakołumni.Controls.Add(aikajana)

    ' The text comes from the shared Selitys function with the same arguments the timeline
    ' received, so the written explanation covers the same forecast, investments, leave and
    ' history that the graphic draws.
    Dim laatikko As New TextBox With {
      .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
      .Dock = DockStyle.Fill, .BackColor = Color.White,
      .BorderStyle = BorderStyle.None, .Font = New Font("Segoe UI", 9.5F),
      .Text = Selitys(sijainti, nykyinenKk, lisaHuomiot, ennuste, investoinnit, vuorolista, historia, perustiedot)}
    Dim keskikerros As New Panel With {
      .Dock = DockStyle.Fill,
      .Padding = New Padding(14, 8, 14, 8),
      .BackColor = Color.White}
    keskikerros.Controls.Add(laatikko)

    Dim alaKaistale As New Panel With {
      .Dock = DockStyle.Bottom, .Height = 46,
      .BackColor = Color.FromArgb(235, 235, 230)}
    Dim painikeSulje As New Button With {
      .Text = "Sulje", .Size = New Size(110, 30),
      .FlatStyle = FlatStyle.Flat,
      .BackColor = Color.FromArgb(40, 60, 95), .ForeColor = Color.White,
      .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
      .DialogResult = DialogResult.OK}
    alaKaistale.Controls.Add(New Label With {
      .Text = "Opetussimulaatio: kertoimet ovat esimerkkejä, eivät ennuste todellisesta sijainnista.",
      .AutoSize = True, .Location = New Point(14, 15),
      .ForeColor = Color.DimGray, .Font = New Font("Segoe UI", 8.0F)})
    alaKaistale.Controls.Add(painikeSulje)
    ' The button position is recalculated on every resize so that it sits 14 pixels from the right
    ' edge. For example, a client width of 1064 gives x = 1064 − 110 − 14 = 940.
    AddHandler alaKaistale.Resize,
      Sub()
        painikeSulje.Location = New Point(
          alaKaistale.ClientSize.Width - painikeSulje.Width - 14, 8)
      End Sub
    ' The button is both the accept and the cancel button, and its DialogResult is OK. Enter and
    ' Esc therefore both close the dialog with OK.
    AcceptButton = painikeSulje
    CancelButton = painikeSulje

    ' Teksti aukeaa alusta ilman valintaa, ja fokus siirtyy Sulje-painikkeelle.
    AddHandler Shown,
      Sub()
        ' Without this, the read-only text box could open with its text selected or scrolled away
        ' from the start.
        laatikko.SelectionStart = 0
        laatikko.SelectionLength = 0
        painikeSulje.Focus()
      End Sub

    ' WinForms docks the last-added control first. So the title strip takes the very top, the
    ' timeline panel goes below it, and the bottom strip takes the bottom edge. The filling middle
    ' panel gets whatever remains. Changing this order changes the stacking.
    Controls.Add(keskikerros)
    Controls.Add(alaKaistale)
    Controls.Add(ylakołumni)
    Controls.Add(kaistaOtsikko)
  End Sub

  ''' <summary>Tekstiselitys: mitä häiriöt tekevät ja miten luvut luetaan.</summary>
  Public Shared Function Selitys(sijainti As CalcEngine.SijaintiProfiili, Optional nykyinenKk As Integer = 0,
                                 Optional lisaHuomiot As IEnumerable(Of String) = Nothing,
                                 Optional ennuste As List(Of CalcEngine.EnnusteKuukausi) = Nothing,
                                 Optional investoinnit As CalcEngine.Investointi() = Nothing,
                                 Optional vuorolista As CalcEngine.VuorolistaTiedot? = Nothing,
                                 Optional historia As CalcEngine.KuukausiTila() = Nothing,
                                 Optional perustiedot As CalcEngine.RavintolaPerustiedot? = Nothing) As String
    ' Sections are appended in a fixed order: cash forecast and cost structure, investments,
    ' environmental disturbances, the recovery note, the quietest months, extra notes, the current
    ' month, and finally the reading guide.
    Dim t As New System.Text.StringBuilder()
    Dim c As String = Environment.NewLine
    Dim hairiot As List(Of CalcEngine.AikajanaTapahtuma) = CalcEngine.LuoAikajana(sijainti)

    ' Count > 0 is required because KassaEnnusteTeksti reads ennuste(0) and the last item. An
    ' empty list skips both forecast sections.
    If ennuste IsNot Nothing AndAlso ennuste.Count > 0 Then
      t.Append(KassaEnnusteTeksti(ennuste) & c & c)
      t.Append(KulurakenneOsio(ennuste, historia, perustiedot) & c & c)
    End If
    If investoinnit IsNot Nothing AndAlso investoinnit.Length > 0 Then
      t.Append(InvestointiTeksti(investoinnit, nykyinenKk) & c & c)
    End If

    t.Append("YMPÄRISTÖHÄIRIÖT" & c)
    If hairiot.Count = 0 Then
      t.Append("• Ei valittuja häiriöitä. Kausivaihtelu tulee sijaintityypistä ja ankkureista." & c)
    End If
    ' This holds the latest end month of the temporary disturbances (Kind 1). It stays 0 when
    ' there are none, which suppresses the recovery paragraph below.
    Dim viimeMaaraaika As Integer = 0
    For Each h As CalcEngine.AikajanaTapahtuma In hairiot
      Dim v As String = "kausikerroin " & AikajanaKontrolli.Kerroin(h.KausiVaikutus)
      ' Only kinds 1, 2 and 3 produce a line. Any other Kind value is silently omitted from the
      ' text.
      Select Case h.Kind
        Case 1 ' Väliaikainen: kysyntä palautuu häiriön päätyttyä
          ' Demand is said to recover in the month after LoppuKk. For example, a disturbance over
          ' months 4–9 recovers in month 10.
          t.Append($"• {h.Nimi}: kuukaudet {h.StartMonth}–{h.LoppuKk} " &
                   $"({AikajanaKontrolli.KkNimi(h.StartMonth)} – " &
                   $"{AikajanaKontrolli.KkNimi(h.LoppuKk)}), {v}. " &
                   $"Väliaikainen: kysyntä palautuu " &
                   $"{AikajanaKontrolli.KkNimi(h.LoppuKk + 1)}." & c)
          viimeMaaraaika = Math.Max(viimeMaaraaika, h.LoppuKk)
        Case 2 ' Pysyvä: ei korjaannu, vaatii toimenpiteitä
          t.Append($"• {h.Nimi}: koko pelin ajan, {v}. Pysyvä muutos: " &
                   "se ei korjaannu odottamalla, " &
                   "vaan vaatii toimenpiteitä (hinnoittelu, konsepti, markkinointi, palvelu)." & c)
        Case 3 ' Toistuva kausi: joka talvi, siihen voi varautua
          t.Append($"• {h.Nimi}: joka talvi marras–helmikuussa, {v}. Toistuva: " &
                   "sama kuoppa joka vuosi, joten siihen voi varautua etukäteen." & c)
      End Select
    Next

    ' The season multiplier is averaged over all twelve months of year 1 and of year 5, and the
    ' relative change is shown. For example, averages of 0.80 and 0.96 give (0.96 / 0.80 − 1) ×
    ' 100 = +20 %. Math.Max(0.01, …) prevents division by zero.
    If viimeMaaraaika > 0 Then
      Dim ennen As Double = 0
      Dim jalkeen As Double = 0
      For k As Integer = 1 To 12
        ennen += CalcEngine.LaskeKausiKerroin(sijainti, 1, k)
        jalkeen += CalcEngine.LaskeKausiKerroin(sijainti, 5, k)
      Next
      ennen /= 12
      jalkeen /= 12
      ' The two averages are formatted with FI, so they appear with a decimal comma, such as "0,80
      ' → 0,96".
      t.Append(c & $"Kun määräaikaiset häiriöt ovat päättyneet ({AikajanaKontrolli.KkNimi(viimeMaaraaika + 1)} alkaen), " &
               $"kausikertoimen keskiarvo nousee {ennen.ToString("0.00", FI)} → {jalkeen.ToString("0.00", FI)} " &
               $"(+{((jalkeen / Math.Max(0.01, ennen) - 1) * 100).ToString("0", FI)} %). " &
               "Vaikea alku ei siis kerro koko pelistä, mutta kassan on kestettävä siihen asti." & c)
    End If

    ' This maps the month number to a game year capped at 5. Month 25 gives (24 \ 12) + 1 = 3,
    ' month 75 is capped to 5, and 0 (no current month) falls back to year 1.
    Dim vuosi As Integer = If(nykyinenKk > 0,
        Math.Min(5, (nykyinenKk - 1) \ 12 + 1), 1)
    ' The twelve months are ranked by season multiplier and the three lowest are kept. OrderBy is
    ' stable, so ties stay in calendar order. KUUKAUDET is indexed from zero, hence p.Kk − 1.
    Dim hiljaisimmat = Enumerable.Range(1, 12).
        Select(Function(kk) (Kk:=kk, Kerroin:=CalcEngine.LaskeKausiKerroin(sijainti, vuosi, kk))).
        OrderBy(Function(p) p.Kerroin).Take(3).ToList()
    t.Append(c & $"HILJAISIMMAT KUUKAUDET VUONNA {vuosi}" & c)
    t.Append("• " & String.Join(", ",
        hiljaisimmat.Select(Function(p) $"{AikajanaKontrolli.KUUKAUDET(p.Kk - 1)} " &
            p.Kerroin.ToString("0.00", FI))) & c)

    If lisaHuomiot IsNot Nothing AndAlso lisaHuomiot.Any() Then
      t.Append(c & "MUUT KAUSIHUOMIOT" & c)
      For Each rivi As String In lisaHuomiot
        t.Append("• " & rivi & c)
      Next
    End If
    If nykyinenKk > 0 Then
      t.Append(c & $"Nyt menossa: {AikajanaKontrolli.KkNimi(nykyinenKk)} " &
               "(tummennettu palkki)." & c)
    End If

    t.Append(c & "MITEN LUKEA" & c)
    t.Append("• Palkki on sijainnin kausikerroin: 1,00 on normaali kuukausi. " &
             "Oranssi osa on häiriöiden viemä kysyntä." & c)
    t.Append("• Todellinen asiakasmäärä riippuu lisäksi maineesta, palvelutasosta, " &
             "hinnasta, markkinoinnista ja kapasiteetista." & c)
    t.Append("• Väliaikaisen häiriön yli pääsee kassapuskurilla. " &
             "Pysyvä muutos vaatii suunnitelman muutosta." & c)
    ' Unlike the section check above, this only tests for Nothing, so an empty forecast list still
    ' adds the forecast reading notes.
    If ennuste IsNot Nothing Then
      t.Append("• Kassaennuste laskee saman kuukausilaskennan kuin peli " &
               "nykyisillä päätöksilläsi (hinta, markkinointi, tuntityö), mutta " &
               "ilman satunnaisvaihtelua ja yllätyksiä. Siksi se on optimistinen, " &
               "ja minimi (2 × kuukauden kulut) on turvamarginaali." & c)
    End If
    t.Append("• Investoinnit (Investoinnit…-painike kuukausisivulla): tumma " &
             "ruutu on maksukuukausi, vaalea palkki vaikutusaika." & c)
    If ennuste IsNot Nothing Then
      t.Append("• Kuukausitulos (k€): vihreä on voitollinen ja punainen " &
               "tappiollinen kuukausi. Täysi väri on toteutunut, vaalea ennuste." & c)
    End If
    ' A roster takes precedence. The staffing note in euros appears only when there is no roster
    ' but a forecast exists. Neither final line ends with a newline.
    If vuorolista.HasValue Then
      t.Append("• Lomat (Vuorolista…-painike): lomapäivät kuukaudessa, kaikki " &
               "roolit yhteensä. Lomakuukausina maksetaan lomaraha, ja korvaava " &
               "tuntityö nostaa palkkoja.")
    ElseIf ennuste IsNot Nothing Then
      t.Append("• Henkilöstö on euromääräinen (pikatila), joten lomia ei " &
               "suunnitella erikseen.")
    End If
    Return t.ToString()
  End Function

  ''' <summary>Investointien selitysosio: maksukuukausi, tila sekä poistot
  ''' tai välitön kulu kullekin investoinnille.</summary>
  Public Shared Function InvestointiTeksti(investoinnit As CalcEngine.Investointi(),
                                           nykyinenKk As Integer) As String
    Dim c As String = Environment.NewLine
    Dim t As New System.Text.StringBuilder()
    t.Append("INVESTOINNIT" & c)
    ' Investments are listed by payment month (Kierros), regardless of the order in which they
    ' were passed.
    For Each inv As CalcEngine.Investointi In investoinnit.OrderBy(Function(x) x.Kierros)
      ' An investment counts as paid only when its month is strictly before the current month. One
      ' due this month, or any investment when nykyinenKk is 0, is shown as planned.
      Dim tila As String = If(nykyinenKk > 0 AndAlso inv.Kierros < nykyinenKk,
                               "maksettu", "suunniteltu")
      ' A positive PoistoKk spreads the cost as monthly depreciation computed by KuukausiPoisto.
      ' Zero or less means the whole price is expensed immediately.
      Dim kasvus As String = If(inv.PoistoKk > 0,
        $"poisto {AikajanaKontrolli.Eur(CalcEngine.KuukausiPoisto(inv))}/kk {inv.PoistoKk} kk " &
        "ajan (kassa ei muutu, liikevoitto ja oma pääoma pienenevät)",
        "kulu heti")
      ' When part of the price is an immediately expensed fee, that part is named first and the
      ' depreciation or expense text is then applied to the equipment.
      If inv.ExpensePart > 0 Then
        kasvus = $"lupamaksu {AikajanaKontrolli.Eur(inv.ExpensePart)} kulu heti, " &
                 "varustelun " & kasvus
      End If
      t.Append($"• {CalcEngine.InvestointiNimi(inv.Kind)} {AikajanaKontrolli.Eur(inv.Hinta)}, " &
               $"maksu {AikajanaKontrolli.KkNimi(inv.Kierros)} ({tila}); {kasvus}." & c)
    Next
    ' TrimEnd drops the final newline, so the caller's two appended newlines leave exactly one
    ' blank line between sections.
    Return t.ToString().TrimEnd()
  End Function

  ''' <summary>Kulurakenteen selitysosio: ennusteen kulurakenne
  ''' alan viitteiden rinnalla ja kannattavuusluokka (ei estä mitään).</summary>
  Public Shared Function KulurakenneOsio(ennuste As List(Of CalcEngine.EnnusteKuukausi),
                                         Optional historia As CalcEngine.KuukausiTila() = Nothing,
                                         Optional perustiedot As CalcEngine.RavintolaPerustiedot? = Nothing) As String
    Dim c As String = Environment.NewLine
    Dim t As New System.Text.StringBuilder()
    t.Append("KANNATTAVUUS — KULURAKENNE OSUUTENA LIIKEVAIHDOSTA" & c)
    ' The forecast cost structure is built from at most 12 forecast months. The heading shows
    ' Math.Min(12, Count), so a 7-month forecast is labelled 7 kk.
    Dim arvio As CalcEngine.KannattavuusArvio = CalcEngine.ArvioiKannattavuus(
      CalcEngine.KulurakenneEnnusteesta(ennuste, 12))
    t.Append($"• Ennuste {Math.Min(12, ennuste.Count)} kk: {CalcEngine.KulurakenneTeksti(arvio.Rakenne, " · ")}." & c)
    t.Append($"  {arvio.Title}. {arvio.Selitys}" & c)
    ' The actual structure is added only when history and basic info are both given and at least
    ' three months have been played. With fewer, the comparison is left out entirely.
    If historia IsNot Nothing AndAlso perustiedot.HasValue AndAlso
       CalcEngine.PelatutKuukaudet(historia) >= 3 Then
      ' A game state is assembled only to carry the history and basic info that
      ' KulurakenneHistoriasta reads.
      Dim tayttoTila As New CalcEngine.PeliTila With {.KuukausiHistoria = historia,
                                                       .Perustiedot = perustiedot.Value}
      Dim tot As CalcEngine.KannattavuusArvio = CalcEngine.ArvioiKannattavuus(
        CalcEngine.KulurakenneHistoriasta(tayttoTila, 12))
      ' The month count comes from the computed structure itself, so it can be less than 12 early
      ' in the game.
      t.Append($"• Toteutunut, viimeiset {tot.Rakenne.Months} kk: " &
               $"{CalcEngine.KulurakenneTeksti(tot.Rakenne, " · ")}." & c)
      t.Append($"  {tot.Title}. {tot.Selitys}" & c)
    End If
    ' ViiteTeksti is called with indexes 0–3 in the order raw materials, staff, rent and other
    ' costs. This line matches each index to its label.
    t.Append($"• Alalla tyypillisesti: raaka-aineet {CalcEngine.ViiteTeksti(0)}, " &
             $"henkilöstö {CalcEngine.ViiteTeksti(1)}, vuokra {CalcEngine.ViiteTeksti(2)} " &
             $"ja muut kulut {CalcEngine.ViiteTeksti(3)}. Tulos jää usein muutamaan " &
             "prosenttiin. Arvio ei estä mitään: se kertoo, mikä kulu poikkeaa " &
             "alan tasosta.")
    Return t.ToString()
  End Function

  ''' <summary>Kassaennusteen selitysosio: asema, vaje, selviämisennuste.</summary>
  Public Shared Function KassaEnnusteTeksti(ennuste As List(Of CalcEngine.EnnusteKuukausi)) As String
    Dim c As String = Environment.NewLine
    Dim t As New System.Text.StringBuilder()
    ' The function needs a non-empty list, because ennuste(0) fails on an empty one. Selitys
    ' guarantees this through its Count > 0 check.
    Dim ekaKk As CalcEngine.EnnusteKuukausi = ennuste(0)
    Dim vikaKk As CalcEngine.EnnusteKuukausi = ennuste(ennuste.Count - 1)
    ' If several months share the same lowest ending cash, stable ordering picks the earliest of
    ' them.
    Dim pahimmillaan As CalcEngine.EnnusteKuukausi =
      ennuste.OrderBy(Function(x) x.KassaLopussa).First()
    ' As used below, Item1 is the largest shortfall below the minimum, and Item2 is the first
    ' month under the minimum, or no value when cash never drops below it.
    Dim vaje = CalcEngine.EnnusteenVaje(ennuste)
    t.Append($"KASSAENNUSTE {AikajanaKontrolli.KkNimi(ekaKk.Kierros)} – " &
             $"{AikajanaKontrolli.KkNimi(vikaKk.Kierros)}" & c)
    t.Append($"• Kassa jakson lopussa {AikajanaKontrolli.Eur(vikaKk.KassaLopussa)}, " &
             $"pienimmillään {AikajanaKontrolli.Eur(pahimmillaan.KassaLopussa)} " &
             $"({AikajanaKontrolli.KkNimi(pahimmillaan.Kierros)})." & c)
    If vaje.Item2.HasValue Then
      Dim ensimmainenMinimi As CalcEngine.EnnusteKuukausi = vaje.Item2.Value
      t.Append($"• Kassa alittaa minimin ensimmäisen kerran " &
               $"{AikajanaKontrolli.KkNimi(ensimmainenMinimi.Kierros)} " &
               $"(minimi {AikajanaKontrolli.Eur(ensimmainenMinimi.Minimi)}). " &
               $"Suurin vaje on {AikajanaKontrolli.Eur(vaje.Item1)}: sen verran lisää " &
               "kassaa tai parempaa tulosta tarvitaan ennen sitä." & c)
    Else
      t.Append("• Kassa pysyy koko jakson minimin yläpuolella." & c)
    End If
    ' Viimeisen vuoden yhteenlaskettu tulos: jos se on tappiollinen,
    ' kyse on kannattavuudesta eikä hiljaisesta kaudesta.
    Const VUOSI_KK As Integer = 12
    ' Only the last 12 months are summed. With 60 forecast months, 48 are skipped; with 8 months,
    ' none are skipped and the text says 8. A negative sum triggers the profitability warning.
    Dim viimVuosiTulos As Double =
      ennuste.Skip(Math.Max(0, ennuste.Count - VUOSI_KK)).Sum(Function(x) x.TulosEur)
    If viimVuosiTulos < 0 Then
      t.Append($"• Viimeisten {Math.Min(VUOSI_KK, ennuste.Count)} ennustekuukauden tulos on yhteensä " &
               $"{AikajanaKontrolli.Eur(viimVuosiTulos)}. Kassa pienenee " &
               "jatkuvasti, joten kyse ei ole hiljaisesta kaudesta vaan " &
               "kannattavuudesta: puskuri vain siirtää ongelmaa. Tarkista kulut, " &
               "hinnoittelu ja henkilöstömitoitus." & c)
    End If
    ' The trailing newline is trimmed so that Selitys controls the spacing between sections.
    Return t.ToString().TrimEnd()
  End Function

End Class
