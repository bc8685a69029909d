' Shows the balanced scorecard for one fully played year in a modal window and rebuilds every
' control whenever the shown year changes. The shared Avaa entry point refreshes the game's
' scorecards. It shows an information message instead of the form when there are none, and
' otherwise opens the form modally. The constructor sets the form-level properties once, picks a
' year and calls NaytaVuosi, which fetches or computes the card, disposes the old controls and
' tooltip, and lets AlustaKontrollit build the header, footer and four perspective boxes. Each box
' is created by LuoNakokulmaKentta and then filled by TaytaNakokulma with labels at fixed pixel
' offsets. The current card, year and tooltip are fields shared by all of these steps.
Imports System.Drawing
Imports System.Windows.Forms
Imports RavintolaSimulaatio.CalcEngine
Imports RavintolaSimulaatio.PeliTallennus

''' <summary>
''' Basic Balanced Scorecard -lomake.
'''
''' Näyttää tuloskortin yhden vuoden kerrallaan. Tuloskortti tehdään vain
''' täysin pelatusta vuodesta (kaikki 12 kuukautta).
'''
''' Lomakkeen rakenne:
'''   [Otsikkorivi]   — pelin nimi, vuosi, kokonaistilanne, vuosinavigaatio
'''   [Huomautukset]  — esim. toimintakielto tai jälkikäteen laskettu kortti
'''   [Neljä kenttää] — yksi per näkökulma (Talous, Asiakas, Prosessit, Oppiminen)
'''     Jokainen kenttä sisältää:
'''       Strateginen tavoite
'''       Mittarit arvoineen ja liikennevaloineen
'''       Toimintasuositukset
'''   [Alaosa]        — selite, tulostus ja sulkeminen
''' </summary>
Public Partial Class BalancedScorecardForm
    Inherits Form

    ''' <summary>
    ''' Game state passed to HaeTuloskortti, LaskeTuloskortti and BscMittarit, and to the print
    ''' dialog.
    ''' </summary>
    Private _peli As PeliTila
    ''' <summary>
    ''' Year currently shown. It is 0 when ValitseVuosi finds no card at all, and the title then
    ''' shows year 0.
    ''' </summary>
    Private _vuosi As Integer
    ''' <summary>
    ''' Card behind every label in the form. NaytaVuosi replaces it before the controls are rebuilt,
    ''' so all builders read the same year's data.
    ''' </summary>
    Private _kortti As Tuloskortti

    ' Pelin päättymistiedot tulostusdialogille
    Private ReadOnly _paattynyt As Boolean
    ''' <summary>
    ''' Both end-of-game flags are only passed unchanged to TuloskorttiDialogi when the print button
    ''' is clicked.
    ''' </summary>
    Private ReadOnly _onnistui As Boolean

    ''' <summary>
    ''' Recreated on each rebuild and disposed in NaytaVuosi. LisaaMittariRivi uses it through ?. so
    ''' a missing tooltip only skips the hint.
    ''' </summary>
    Private _vihje As ToolTip

    ''' <summary>
    ''' Avaa Balanced Scorecard -lomakkeen, jossa näkyy peliperiodin tuloskortit.
    ''' </summary>
    Public Shared Sub Avaa(omistaja As IWin32Window, peli As PeliTila, Optional vuosi As Integer = 0,
                           Optional paattynyt As Boolean = False, Optional onnistui As Boolean = True)
        Dim irtonainen = peli
        ' The emptiness check below reads Tuloskortit after this refresh call, so the decision
        ' whether to open the form is made on the refreshed list.
        PaivitaTuloskortit(irtonainen, OHJELMAVERSIO, False)
        ' Nothing and an empty array are handled the same way: a message is shown instead of the
        ' form, and the method returns without constructing it.
        If irtonainen.Tuloskortit Is Nothing OrElse irtonainen.Tuloskortit.Length = 0 Then
            ' The played-month count only appears in the message when the game has ended; it is
            ' shown against 60, i.e. five years of 12 months.
            Dim pelatutKk = PelatutKuukaudet(irtonainen.KuukausiHistoria)
            MessageBox.Show(omistaja,
                (If(paattynyt,
                    $"Tuloskortteja ei ole: peli päättyi kuukauteen {pelatutKk} / 60 ennen ensimmäisen vuoden loppua.",
                    "Tuloskortteja ei ole vielä.") & vbCrLf & vbCrLf &
                "Balanced Scorecard -tuloskortti tehdään vuoden lopussa, kun vuoden kaikki 12 kuukautta on pelattu. " &
                "Vajaasta vuodesta korttia ei tehdä, koska sitä ei voi verrata täyteen vuoteen; " &
                "sen tiedot ovat vuosiyhteenvedossa ja tulosraportissa."),
                "Tuloskortit", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Using disposes the form once the modal dialog closes. The default vuosi of 0 means
        ' "latest card", because ValitseVuosi only honours positive years.
        Using frm As New BalancedScorecardForm(irtonainen, vuosi, paattynyt, onnistui)
            frm.ShowDialog(omistaja)
        End Using
    End Sub

    Public Sub New(peli As PeliTila, vuosi As Integer, Optional paattynyt As Boolean = False, Optional onnistui As Boolean = True)
        InitializeComponent()
        ' Disabling automatic scaling keeps the hard-coded pixel coordinates used throughout the
        ' form from being rescaled.
        AutoScaleMode = AutoScaleMode.None
        _peli = peli
        _paattynyt = paattynyt
        _onnistui = onnistui
        ' Varmistetaan tuloskortit ajan tasalle.
        PaivitaTuloskortit(_peli, OHJELMAVERSIO, False)
        ' Form-level properties are set once here, while the controls are built in NaytaVuosi so
        ' that a year change can rebuild them.
        AlustaLomake()
        NaytaVuosi(ValitseVuosi(vuosi))
    End Sub

    ''' <summary>
    ''' Valitsee näytettävän vuoden: jos pyydetty vuosi on pelattu kokonaan,
    ''' näytetään se; muuten uusin käytettävissä oleva tuloskortti.
    ''' </summary>
    Private Function ValitseVuosi(pyydetty As Integer) As Integer
        ' Only the Boolean result of the lookup matters here; this card object is just a receiver
        ' for it.
        Dim kortti As New Tuloskortti
        ' For example, a request for year 3 with an existing card returns 3. A request of 0 skips
        ' the lookup entirely.
        If pyydetty > 0 AndAlso HaeTuloskortti(_peli, pyydetty, kortti) Then Return pyydetty
        If _peli.Tuloskortit Is Nothing OrElse _peli.Tuloskortit.Length = 0 Then Return 0
        ' Otherwise the year of the last card in the array is used. The line above returns 0 when
        ' there are no cards.
        Return _peli.Tuloskortit(_peli.Tuloskortit.Length - 1).Year
    End Function

    ''' <summary>
    ''' Näyttää annetun vuoden tuloskortin — laskee sen tarvittaessa.
    ''' </summary>
    Private Sub NaytaVuosi(vuosi As Integer)
        _vuosi = vuosi
        ' When no stored card exists, one is computed. Math.Max(1, vuosi) turns year 0 into year 1
        ' for the calculation, while _vuosi keeps the original value.
        If Not HaeTuloskortti(_peli, vuosi, _kortti) Then
            _kortti = LaskeTuloskortti(_peli, Math.Max(1, vuosi), False)
        End If
        Text = $"RavintolaSimulaatio 2026 — Balanced Scorecard — Vuosi {_vuosi}"
        SuspendLayout()
        ' The old tooltip is disposed because AlustaKontrollit creates a new one for the new
        ' buttons and metric labels.
        _vihje?.Dispose()
        ' ToList takes a snapshot so that removing controls does not alter the collection being
        ' enumerated.
        For Each c As Control In Controls.Cast(Of Control)().ToList()
            Controls.Remove(c)
            ' Removing and then disposing frees the old panels together with all their child
            ' labels and buttons.
            c.Dispose()
        Next
        AlustaKontrollit()
        ' SuspendLayout and ResumeLayout(True) batch all removals and additions into a single
        ' layout pass.
        ResumeLayout(True)
    End Sub

    Private Sub AlustaLomake()
        Kuvakkeet.AsetaIkoni(Me)
        Size = New Size(1060, 850)
        MinimumSize = New Size(960, 680)
        StartPosition = FormStartPosition.CenterScreen
        BackColor = Color.FromArgb(245, 245, 242)
        Font = New Font("Segoe UI", 9)
        ' A fixed border and no maximize box keep the window at the size the absolute layout was
        ' designed for.
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        ' Called last, after Size and MinimumSize are set, so it works on the final dimensions.
        Sovellus.SovitaNaytolle(Me, False)
    End Sub

#Region "Kontrollit"

    ''' <summary>
    ''' Builds all controls from _kortti and _vuosi. The order in which the three docked panels are
    ''' added at the end decides how they share the space.
    ''' </summary>
    Private Sub AlustaKontrollit()
        ' === Otsikkorivi ===
        Dim pnlOtsikko As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 70,
            .BackColor = Color.FromArgb(25, 35, 55)
        }

        Dim lblNimi = New Label With {
            .Text = "Balanced Scorecard — Tuloskortti",
            .Font = New Font("Segoe UI", 15, FontStyle.Bold),
            .ForeColor = Color.White,
            .AutoSize = True,
            .Location = New Point(18, 10)
        }

        ' The doubled && is needed because an ordinary label treats a single & as a mnemonic
        ' marker.
        Dim lblOtsikko = New Label With {
            .Text = $"{_peli.Perustiedot.Nimi}  |  Vuosi {_vuosi} / 5  |  " &
                    "Perustuu: Korhonen && Lehto 2022, Torvinor AMK",
            .Font = New Font("Segoe UI", 8.5F),
            .ForeColor = Color.FromArgb(160, 185, 220),
            .AutoSize = True,
            .Location = New Point(20, 40)
        }

        ' The overall status uses the same KokonaisVari palette as the year-button borders, so the
        ' header and the buttons agree on colour.
        Dim lblKokonais = New Label With {
            .Text = "● Kokonaistilanne: " & BscTilaTeksti(_kortti.Kokonaistila),
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .ForeColor = KokonaisVari(_kortti.Kokonaistila),
            .AutoSize = True,
            .Location = New Point(690, 8)
        }

        ' Vuosinavigaatio: yksi nappi per vuosi 1–5. Napin saa painaa vain
        ' vuodelle, jolta on jo tuloskortti (eli kyseinen vuosi on pelattu
        ' kokonaan). Puuttuvan vuoden napin vihje kertoo, miksi korttia ei ole.
        Dim lblVuosi = New Label With {
            .Text = "Vuosi:",
            .Font = New Font("Segoe UI", 8.5F),
            .ForeColor = Color.FromArgb(160, 185, 220),
            .AutoSize = True,
            .Location = New Point(690, 42)
        }
        pnlOtsikko.Controls.AddRange({lblNimi, lblOtsikko, lblKokonais, lblVuosi})

        _vihje = New ToolTip()
        For vuosiNro = 1 To 5
            ' Each handler captures its own copy of the year, so every button opens the year it
            ' shows rather than a shared loop variable.
            Dim vuosiNro2 = vuosiNro
            Dim vuodenKortti As New Tuloskortti
            Dim pelattu = HaeTuloskortti(_peli, vuosiNro2, vuodenKortti)
            ' X position is 738 + (year − 1) × 50, so V1 sits at 738 and V3 at 838. A button is
            ' enabled only when its year has a card and is not the year already shown.
            Dim nappi As New Button With {
                .Text = "V" & vuosiNro2,
                .Size = New Size(44, 24),
                .Location = New Point(738 + (vuosiNro2 - 1) * 50, 38),
                .FlatStyle = FlatStyle.Flat,
                .Font = New Font("Segoe UI", 8.5F, If(vuosiNro2 = _vuosi, FontStyle.Bold, FontStyle.Regular)),
                .BackColor = If(vuosiNro2 = _vuosi,
                                Color.FromArgb(60, 80, 120),
                                Color.FromArgb(35, 48, 72)),
                .ForeColor = If(pelattu, Color.White, Color.FromArgb(90, 105, 130)),
                .Enabled = pelattu AndAlso vuosiNro2 <> _vuosi,
                .Cursor = Cursors.Hand
            }
            ' A played year's border shows that year's overall status colour. Unplayed years get a
            ' neutral border.
            nappi.FlatAppearance.BorderColor = If(pelattu, KokonaisVari(vuodenKortti.Kokonaistila), Color.FromArgb(55, 68, 92))
            _vihje.SetToolTip(nappi,
                If(pelattu, $"Vuosi {vuosiNro2}: {BscTilaTeksti(vuodenKortti.Kokonaistila).ToLower()}",
                            $"Vuosi {vuosiNro2}: ei tuloskorttia (vuotta ei ole pelattu kokonaan)"))
            ' BeginInvoke defers NaytaVuosi until this Click handler has returned, because
            ' NaytaVuosi disposes the very button whose event is running.
            AddHandler nappi.Click, Sub() BeginInvoke(Sub() NaytaVuosi(vuosiNro2))
            pnlOtsikko.Controls.Add(nappi)
        Next

        ' === Alaosa (toiminnot) ===
        Dim pnlAlaosa As New Panel With {
            .Dock = DockStyle.Bottom,
            .Height = 46,
            .BackColor = Color.FromArgb(25, 35, 55)
        }

        Dim lblInfo = New Label With {
            .Text = "● Hyvä  ● Kehitettävää  ● Kriittinen  " &
                    "|  BSC perustuu Kaplan && Norton 1992 — mukautettu pk-yritykselle",
            .Font = New Font("Segoe UI", 8),
            .ForeColor = Color.FromArgb(140, 165, 200),
            .AutoSize = True,
            .Location = New Point(14, 14)
        }

        Dim btnTulosta = New Button With {
            .Text = "Tulosta / PDF…",
            .Size = New Size(150, 30),
            .Location = New Point(706, 8),
            .BackColor = Color.FromArgb(40, 110, 70),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        AddHandler btnTulosta.Click, Sub()
                                         ' The dialog gets the game, both end flags and the year
                                         ' currently shown, and it is disposed after it closes.
                                         Using dlg As New TuloskorttiDialogi(_peli, _paattynyt, _onnistui, _vuosi)
                                             dlg.ShowDialog(Me)
                                         End Using
                                     End Sub

        Dim btnSulje = New Button With {
            .Text = "Sulje tuloskortti",
            .Size = New Size(160, 30),
            .Location = New Point(870, 8),
            .BackColor = Color.FromArgb(60, 80, 120),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9)
        }
        AddHandler btnSulje.Click, Sub() Me.Close()
        ' Setting CancelButton lets the Escape key close the form through this button.
        CancelButton = btnSulje

        pnlAlaosa.Controls.AddRange({lblInfo, btnTulosta, btnSulje})

        ' === Neljä näkökulmakenttää ===
        Dim pnlNakokulmat As New Panel With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = Me.BackColor
        }

        Const KENTAN_LEVEYS = 500
        ' The boxes form two columns at x 12 and 520, i.e. 500 px wide with an 8 px gap. Rows are
        ' 310 px tall with the same gap.
        Const KENTAN_KORKEUS = 310

        Dim nakokulmanimet = {
            "💰 TALOUDELLINEN NÄKÖKULMA",
            "👥 ASIAKASNÄKÖKULMA",
            "⚙️ SISÄISTEN PROSESSIEN NÄKÖKULMA",
            "📚 OPPIMINEN, UUDISTUMINEN & HENKILÖSTÖ"
        }
        Dim kenttäVärit = {
            Color.FromArgb(230, 240, 255),   ' Taloudellinen
            Color.FromArgb(230, 250, 235),   ' Asiakas
            Color.FromArgb(255, 248, 230),   ' Prosessit
            Color.FromArgb(245, 235, 255)    ' Oppiminen
        }

        ' Huomautusrivi ylös — ilman huomautuksia kentät alkavat heti ylhäältä.
        Dim y0 = 8
        ' An empty result means there are no notes. The boxes then start at y 8; with notes they
        ' start at 44, below the 32 px notice placed at 6.
        Dim huom = Huomautukset()
        If huom <> "" Then
            Dim lblHuom As New Label With {
                .Text = huom,
                .Location = New Point(12, 6),
                .Size = New Size(1008, 32),
                .Font = New Font("Segoe UI", 8),
                .ForeColor = Color.FromArgb(120, 60, 0),
                .BackColor = Color.FromArgb(255, 246, 225),
                .Padding = New Padding(6, 2, 6, 2),
                .TextAlign = ContentAlignment.MiddleLeft
            }
            pnlNakokulmat.Controls.Add(lblHuom)
            y0 = 44
        End If

        For nakokulma = 0 To 3
            Dim x = If(nakokulma Mod 2 = 0, 12, 520)
            ' For example, perspective 3 goes to x 520 and y = y0 + 318, i.e. 326 without notes or
            ' 362 with them.
            Dim y = If(nakokulma < 2, y0, y0 + KENTAN_KORKEUS + 8)
            Dim kentta = LuoNakokulmaKentta(x, y, KENTAN_LEVEYS, KENTAN_KORKEUS,
                                             nakokulmanimet(nakokulma), BSC_KYSYMYKSET(nakokulma),
                                             _kortti.Valo(nakokulma), kenttäVärit(nakokulma))
            TaytaNakokulma(kentta, nakokulma)
            pnlNakokulmat.Controls.Add(kentta)
        Next

        Me.Controls.Add(pnlNakokulmat)
        Me.Controls.Add(pnlOtsikko)
        Me.Controls.Add(pnlAlaosa)
        ' Bringing the Fill panel to the front makes docking place the top and bottom panels
        ' first, so the perspective area gets only the space between them.
        pnlNakokulmat.BringToFront()
    End Sub

    ''' <summary>
    ''' Collects the scorecard notes and joins them with two spaces. With no notes the list is empty
    ''' and the result is "".
    ''' </summary>
    Private Function Huomautukset() As String
        Dim vastaus As New List(Of String)
        ' Only a positive month count produces the closure note, and that count is shown in the
        ' text.
        If _kortti.ToimintakieltoKk > 0 Then
            vastaus.Add($"⚠ Ravintola oli suljettuna {_kortti.ToimintakieltoKk} kk viranomaisen toimintakiellon takia. " &
                        "Suljettujen kuukausien kulut, tappio ja maineen lasku sisältyvät vuoden lukuihin.")
        End If
        If _kortti.JalkikateenLaskettu Then
            vastaus.Add("ℹ Laskettu jälkikäteen tallennuksesta (tallennus on tehty ennen versiota 1.16.3).")
        End If
        Return String.Join("  ", vastaus)
    End Function

    ''' <summary>
    ''' Luo yksittäisen näkökulmakentän (neliö). Sisältö täytetään erikseen TaytaNakokulma()-metodilla.
    ''' </summary>
    Private Function LuoNakokulmaKentta(x As Integer, y As Integer, leveys As Integer, korkeus As Integer,
                                         otsikko As String, kysymys As String, ampelTaso As Integer,
                                         taustaVari As Color) As Panel
        ' The header is docked at the top with a height of 46 px. The content that TaytaNakokulma
        ' adds from y 54 downward therefore sits below it.
        Dim pnl As New Panel With {
            .Location = New Point(x, y),
            .Size = New Size(leveys, korkeus),
            .BackColor = taustaVari,
            .BorderStyle = BorderStyle.FixedSingle
        }

        ' Otsikkopalkki
        Dim pnlHeader As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 46,
            .BackColor = AmpelTaustaVari(ampelTaso)
        }

        Dim lblAmpeli = New Label With {
            .Text = "●",
            .Font = New Font("Segoe UI", 16),
            .ForeColor = AmpelVari(ampelTaso),
            .Location = New Point(8, 10),
            .AutoSize = True
        }

        ' UseMnemonic is off so that the & in the fourth perspective title is shown literally
        ' instead of becoming an access key.
        Dim lblOtsikko = New Label With {
            .Text = otsikko,
            .UseMnemonic = False,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .ForeColor = Color.FromArgb(20, 20, 40),
            .Location = New Point(34, 6),
            .Size = New Size(420, 16),
            .AutoSize = False
        }

        Dim lblKysymys = New Label With {
            .Text = kysymys,
            .Font = New Font("Segoe UI", 7.5F, FontStyle.Italic),
            .ForeColor = Color.FromArgb(60, 60, 80),
            .Location = New Point(34, 24),
            .AutoSize = True
        }

        pnlHeader.Controls.AddRange({lblAmpeli, lblOtsikko, lblKysymys})
        pnl.Controls.Add(pnlHeader)

        Return pnl
    End Function

    ''' <summary>
    ''' Täyttää näkökulmakentän sisällön: tavoite, mittarit ja toimintasuositukset.
    '''
    ''' Asettelu (korkeus yhteensä 310 px kenttää kohti):
    '''   Y=54   Tavoite
    '''   Y=78   Viiva
    '''   Y=82   Mittarien otsikko
    '''   Y=100+ Mittaririvit (26 px per mittari)
    '''   sitten Viiva + toimintasuositukset
    ''' </summary>
    Private Sub TaytaNakokulma(pnl As Panel, nakokulma As Integer)
        ' 1. Strateginen tavoite
        LisaaOtsikkoRivi(pnl, 54, "Strateginen tavoite:", BSC_TAVOITTEET(nakokulma))

        LisaaValiviiva(pnl, 78)

        ' 2. Mittarit — jokainen mittari on yksi rivi: ampeli • nimi • arvo • ohje.
        LisaaOtsikkoRivi(pnl, 82, "Avainmittarit:", "")
        ' Metric rows start at y 100 and step by 26. With four metrics, the loop leaves y at 204,
        ' the divider at 206 and the advice heading at 210.
        Dim y = 100
        For Each m In BscMittarit(_kortti, nakokulma)
            LisaaMittariRivi(pnl, y, m.Nimi, m.Arvo, m.Valo, m.Guidance)
            y += 26
        Next

        ' 3. Toimintasuositukset
        Dim sr = y + 2
        LisaaValiviiva(pnl, sr)
        ' The advice for this perspective is stripped of its redundant heading before display.
        LisaaNeuvoteksti(pnl, sr + 4, NeuvoTeksti(_kortti.AdviceByView(nakokulma)))
    End Sub

    ''' <summary>
    ''' Poistaa tekstistä mahdollisen etuliitteen "Toimintasuositukset:",
    ''' koska kentällä on sille jo oma otsikko.
    ''' </summary>
    Private Shared Function NeuvoTeksti(t As String) As String
        If t Is Nothing Then Return ""
        ' For example, "Toimintasuositukset: Lisää..." becomes "Lisää..." after this line and the
        ' Trim below. Text without that exact prefix is only trimmed.
        If t.StartsWith("Toimintasuositukset:") Then t = t.Substring("Toimintasuositukset:".Length)
        Return t.Trim()
    End Function

    Private Sub LisaaOtsikkoRivi(pnl As Panel, y As Integer, otsikko As String, arvo As String)
        Dim lblOtsikko = New Label With {
            .Text = otsikko,
            .Location = New Point(10, y),
            .Size = New Size(140, 14),
            .Font = New Font("Segoe UI", 7.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(60, 60, 80)
        }
        Dim lblArvo = New Label With {
            .Text = arvo,
            .Location = New Point(150, y),
            .Size = New Size(335, 14),
            .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.FromArgb(40, 40, 60)
        }
        pnl.Controls.AddRange({lblOtsikko, lblArvo})
    End Sub

    ''' <summary>
    ''' Yksittäisen mittarin rivi: liikennevalo, nimi, arvo ja ohje.
    ''' Ohje näytetään myös vihjeenä.
    ''' </summary>
    Private Sub LisaaMittariRivi(pnl As Panel, y As Integer, nimi As String, arvo As String,
                                 ampelTaso As Integer, ohje As String)
        Dim lblAmpeli = New Label With {
            .Text = "●",
            .Location = New Point(10, y),
            .Size = New Size(14, 14),
            .Font = New Font("Segoe UI", 9),
            .ForeColor = AmpelVari(ampelTaso)
        }
        Dim lblNimi = New Label With {
            .Text = nimi,
            .Location = New Point(26, y),
            .Size = New Size(180, 14),
            .Font = New Font("Segoe UI", 8),
            .ForeColor = Color.FromArgb(40, 40, 60)
        }
        Dim lblArvo = New Label With {
            .Text = arvo,
            .Location = New Point(210, y),
            .Size = New Size(If(String.IsNullOrEmpty(ohje), 278, 120), 26),
            .UseMnemonic = False,
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = AmpelVari(ampelTaso)
        }
        Dim lblOhje = New Label With {
            .Text = ohje,
            .Location = New Point(334, y),
            .Size = New Size(155, 26),
            .UseMnemonic = False,
            .Font = New Font("Segoe UI", 6.5F, FontStyle.Italic),
            .ForeColor = Color.FromArgb(110, 110, 130)
        }
        ' A tooltip is attached only when guidance exists, so that long guidance cut off by the
        ' 155 px label can still be read in full.
        If ohje <> "" Then _vihje?.SetToolTip(lblOhje, ohje)
        pnl.Controls.AddRange({lblAmpeli, lblNimi, lblArvo, lblOhje})
    End Sub

    Private Sub LisaaValiviiva(pnl As Panel, y As Integer)
        ' A 1 px high, borderless label serves as a horizontal divider line.
        Dim erotin = New Label With {
            .Location = New Point(8, y),
            .Size = New Size(478, 1),
            .BackColor = Color.FromArgb(180, 180, 200),
            .BorderStyle = BorderStyle.None
        }
        pnl.Controls.Add(erotin)
    End Sub

    Private Sub LisaaNeuvoteksti(pnl As Panel, y As Integer, teksti As String)
        Dim lblNeuvoOtsikko = New Label With {
            .Text = "Toimintasuositukset",
            .Location = New Point(10, y),
            .Size = New Size(478, 14),
            .Font = New Font("Segoe UI", 7.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(50, 50, 80)
        }
        ' Korkeus rajataan niin, että teksti ei lähde kenttäkehyksen yli.
        Dim lblNeuvo = New Label With {
            .Text = teksti,
            .Location = New Point(10, y + 16),
            .Size = New Size(478, Math.Max(40, 306 - (y + 16))),
            .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.FromArgb(40, 40, 60),
            .AutoSize = False
        }
        pnl.Controls.AddRange({lblNeuvoOtsikko, lblNeuvo})
    End Sub

    ''' <summary>
    ''' Level 2 maps to green and level 1 to amber. Every other value, including 0 and any
    ''' out-of-range number, falls through to red.
    ''' </summary>
    Private Shared Function AmpelVari(taso As Integer) As Color
        Select Case taso
            Case 1 : Return Color.FromArgb(170, 120, 0)
            Case 2 : Return Color.FromArgb(20, 130, 60)
            Case Else : Return Color.FromArgb(170, 40, 40)
        End Select
    End Function

    ''' <summary>
    ''' Uses the same level mapping as AmpelVari but with pale tones, so the dark light symbol stays
    ''' visible on the header background.
    ''' </summary>
    Private Shared Function AmpelTaustaVari(taso As Integer) As Color
        Select Case taso
            Case 1 : Return Color.FromArgb(255, 243, 195)
            Case 2 : Return Color.FromArgb(210, 240, 218)
            Case Else : Return Color.FromArgb(248, 215, 215)
        End Select
    End Function

    ''' <summary>
    ''' Uses the same level mapping with brighter tones, which are readable on the dark header and
    ''' work as year-button border colours.
    ''' </summary>
    Private Shared Function KokonaisVari(taso As Integer) As Color
        Select Case taso
            Case 1 : Return Color.FromArgb(200, 160, 0)
            Case 2 : Return Color.FromArgb(40, 160, 80)
            Case Else : Return Color.FromArgb(180, 50, 50)
        End Select
    End Function

#End Region

End Class
