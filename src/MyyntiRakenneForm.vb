' Implements the sales-structure step as a Windows Forms form: the user enters an average purchase
' and, for six product groups, a revenue share and a margin percentage. The form then shows a
' normal-month result, a 12-month seasonal bar chart, the margin split by group, hints and a
' 24-month cash forecast. The inputs live in NumericUpDown controls. KoostaRakenne turns them into
' a MyyntiRakenne, and LaskeJaNayta, reached from every value-change handler, recomputes every
' displayed figure from that structure. The constructor must build the controls before filling
' them from the shared PerustamisLuonnos draft or from concept defaults, and the navigation
' buttons write the current values back to the draft before moving on.
Option Strict On
Option Explicit On
Imports System.Text

Public Class MyyntiRakenneForm

    ' Controls
    Private pnlOtsikko As Panel
    Private btnEdellinen, btnSeuraava As Button
    Private grpTuoteryhmat As GroupBox
    ''' <summary>
    ''' lblKeskiostos shows the concept's typical range once, at build time; lblKeskiostosSopivuus
    ''' is rewritten on every recalculation with the price-level check.
    ''' </summary>
    Private lblKeskiostos, lblKeskiostosSopivuus As Label
    Private _asetetaanOletuksia As Boolean  ' estää LinkLabel-klikin aiheuttamat turhat laskennat
    ''' <summary>
    ''' One shared ToolTip instance for the suitability label, so each recalculation replaces its
    ''' text through SetToolTip instead of adding another tooltip.
    ''' </summary>
    Private ReadOnly _sopivuusVihje As New ToolTip With {.AutoPopDelay = 20000, .InitialDelay = 300}
    ''' <summary>
    ''' Range 5–150 is set in AlustaKontrollit, and every later write goes through Rajaa so it stays
    ''' inside that range.
    ''' </summary>
    Private nudKeskiostos As NumericUpDown

    ''' <summary>
    ''' Six rows by two columns: row i is the product group at index i of _ryhmat, column 0 holds
    ''' its revenue share and column 1 its margin percentage. KoostaRakenne, PalautaLuonnos,
    ''' AsetaKonseptinOletukset and LaskeVinkit all index it this way.
    ''' </summary>
    Private _tuoteryhmaNudit(5, 1) As NumericUpDown
    Private _tuoteryhmaLabelit(5) As Label
    Private lblOsuusYhteensa, lblOsuusVaroitus As Label
    Private grpKausi As GroupBox
    ''' <summary>
    ''' Bar, month label and value label per month: index 0 is January through 11 for December, in
    ''' the same order as _kuukaudet.
    ''' </summary>
    Private _kausiPalkit(11) As Panel
    Private _kausiLabelit(11) As Label
    Private _kausiArvoLabelit(11) As Label
    Private pnlTulos As Panel
    ''' <summary>
    ''' Value labels of the six result boxes, picked out by tag in AlustaKontrollit and written by
    ''' LaskeJaNayta.
    ''' </summary>
    Private lblLVNormaaliArvo, lblKateNormaaliArvo, lblKateProsenttiArvo As Label
    Private lblParasKkArvo, lblHeikoinKkArvo, lblVaihteluArvo As Label
    Private lblKonseptiVinkki As Label

    Private _sijainti As SijaintiProfiili
    Private _perustiedot As RavintolaPerustiedot

    Private lblEnnusteOts As Label
    Private kaavioEnnuste As KassaEnnusteKaavio
    ''' <summary>
    ''' Last structure assembled from the inputs; refreshed by LaskeJaNayta and before moving
    ''' forward, and exposed through Rakenne.
    ''' </summary>
    Private _rakenne As MyyntiRakenne
    ' Tuoteryhmät: nimi, oletus osuus %, oletus kate %, väri
    Private ReadOnly _ryhmat() As (String, Double, Double, Color) = {
        ("Ruoka", 67, 64, Color.FromArgb(220, 240, 220)),
        ("Alkoholi", 15, 68, Color.FromArgb(220, 220, 240)),
        ("Olut ja siideri", 6, 58, Color.FromArgb(240, 235, 210)),
        ("Viini", 7, 67, Color.FromArgb(240, 220, 225)),
        ("Kahvi ja vesi", 3, 80, Color.FromArgb(210, 235, 240)),
        ("Muu", 2, 26, Color.FromArgb(235, 235, 235))
    }

    ''' <summary>
    ''' Month abbreviations indexed 0–11; LaskeJaNayta maps month number kk to kk - 1.
    ''' </summary>
    Private ReadOnly _kuukaudet() As String _
        = {"Tam", "Hel", "Maa", "Huh", "Tou", "Kes",
           "Hei", "Elo", "Syy", "Lok", "Mar", "Jou"}

    Public Sub New(sijainti As SijaintiProfiili, perustiedot As RavintolaPerustiedot)
        InitializeComponent()
        AutoScaleMode = AutoScaleMode.None
        _sijainti = sijainti
        _perustiedot = perustiedot
        ' _rakenne gets a value here because the controls that KoostaRakenne reads are only
        ' created later, in AlustaKontrollit.
        _rakenne = AlustaMyyntiRakenne()
        AlustaLomake()
        ' This must run before the draft or the defaults are applied, since both write into the
        ' NumericUpDown controls it creates.
        AlustaKontrollit()
        ' A saved draft takes precedence over concept defaults, so returning to this step keeps
        ' the user's earlier values.
        If PerustamisLuonnos.OnMyyntirakenne Then
            PalautaLuonnos()
        Else
            AsetaKonseptinOletukset()
        End If
        ' Refreshes the displays once more whichever of the two paths above was taken.
        LaskeJaNayta()
    End Sub

    ''' <summary>
    ''' Copies the saved draft into the inputs; the arrays list the groups in _ryhmat order so index
    ''' i lines up with row i of _tuoteryhmaNudit. No suppression flag is raised here, so each value
    ''' that actually changes fires its ValueChanged handler and recalculates along the way.
    ''' </summary>
    Private Sub PalautaLuonnos()
        Dim ryhma = PerustamisLuonnos.Myyntirakenne
        Dim osuudet = New Double() {ryhma.RuokaOsuus, ryhma.AlkoholiOsuus,
                                     ryhma.OlutSiideriOsuus, ryhma.ViiniOsuus,
                                     ryhma.KahviVesiOsuus, ryhma.MuuOsuus}
        Dim katteet = New Double() {ryhma.RuokaKate, ryhma.AlkoholiKate,
                                     ryhma.OlutKate, ryhma.ViiniKate,
                                     ryhma.KahviKate, ryhma.MuuKate}
        ' Values are clamped first because assigning a NumericUpDown Value outside
        ' Minimum..Maximum throws; for example a stored average purchase of 200 becomes 150.
        nudKeskiostos.Value = Rajaa(PerustamisLuonnos.Keskiostos, nudKeskiostos)
        For i = 0 To 5
            _tuoteryhmaNudit(i, 0).Value = Rajaa(osuudet(i), _tuoteryhmaNudit(i, 0))
            _tuoteryhmaNudit(i, 1).Value = Rajaa(katteet(i), _tuoteryhmaNudit(i, 1))
        Next
        ' Reassembles the structure from the clamped control values, which may differ from the
        ' draft, then refreshes the share total and the displays through OsuusMuuttui.
        _rakenne = KoostaRakenne()
        OsuusMuuttui(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Clamps into the control's own range: against a margin control of 0–95, 120 gives 95 and -3
    ''' gives 0.
    ''' </summary>
    Private Shared Function Rajaa(arvo As Double, nud As NumericUpDown) As Decimal
        Return Math.Max(nud.Minimum, Math.Min(nud.Maximum, CDec(arvo)))
    End Function

    ''' <summary>
    ''' Same clamp with explicit bounds, needed where the control's range cannot be read yet.
    ''' </summary>
    Private Shared Function Rajaa(arvo As Double, min As Decimal, max As Decimal) As Decimal
        Return Math.Max(min, Math.Min(max, CDec(arvo)))
    End Function

    ''' <summary>
    ''' Writes the concept profile's average purchase, shares and margins for the current basic data
    ''' into the inputs.
    ''' </summary>
    Private Sub AsetaKonseptinOletukset()
        Dim k As KonseptiProfiili = Konsepti(_perustiedot)
        Dim r = k.Rakenne
        Dim osuudet = New Double() {r.RuokaOsuus, r.AlkoholiOsuus,
                                     r.OlutSiideriOsuus, r.ViiniOsuus,
                                     r.KahviVesiOsuus, r.MuuOsuus}
        Dim katteet = New Double() {r.RuokaKate, r.AlkoholiKate,
                                     r.OlutKate, r.ViiniKate,
                                     r.KahviKate, r.MuuKate}
        ' While the flag is raised, LaskeJaNayta returns immediately for each of the up to
        ' thirteen value changes below. The Finally lowers it even if an assignment throws;
        ' otherwise every later recalculation would be skipped.
        _asetetaanOletuksia = True
        Try
            nudKeskiostos.Value = Rajaa(k.Keskiostos, nudKeskiostos)
            For i = 0 To 5
                _tuoteryhmaNudit(i, 0).Value = Rajaa(osuudet(i), _tuoteryhmaNudit(i, 0))
                _tuoteryhmaNudit(i, 1).Value = Rajaa(katteet(i), _tuoteryhmaNudit(i, 1))
            Next
        Finally
            _asetetaanOletuksia = False
        End Try
        ' With the flag down again, OsuusMuuttui refreshes the share total and runs one full
        ' recalculation.
        _rakenne = KoostaRakenne()
        OsuusMuuttui(Nothing, EventArgs.Empty)
    End Sub

    Private Sub KonseptinOletukset_Click(sender As Object, e As LinkLabelLinkClickedEventArgs)
        ' AsetaKonseptinOletukset has already refreshed the displays through OsuusMuuttui;
        ' LaskeJaNayta then runs once more.
        AsetaKonseptinOletukset()
        LaskeJaNayta()
    End Sub

    ''' <summary>
    ''' Writes the current inputs to the shared draft and marks it present, so the next instance of
    ''' this form restores them in its constructor instead of loading concept defaults.
    ''' </summary>
    Private Sub TallennaLuonnos()
        PerustamisLuonnos.Myyntirakenne = KoostaRakenne()
        PerustamisLuonnos.Keskiostos = Convert.ToDouble(nudKeskiostos.Value)
        PerustamisLuonnos.OnMyyntirakenne = True
    End Sub

#Region "Lomake"

    ''' <summary>
    ''' Window title, icon, size limits, colours and font are set before any control is created.
    ''' </summary>
    Private Sub AlustaLomake()
        Text = "RavintolaSimulaatio 2026 — Vaihe 3: Myyntirakenne"
        Kuvakkeet.AsetaIkoni(Me)
        Size = New Size(1060, 840)
        MinimumSize = New Size(980, 720)
        StartPosition = FormStartPosition.CenterScreen
        BackColor = Color.FromArgb(245, 245, 240)
        Font = New Font("Segoe UI", 9)
        Sovellus.SovitaNaytolle(Me, True)
    End Sub

    ''' <summary>
    ''' Builds the whole layout in code: a header, a scrollable left panel with inputs and the
    ''' seasonal chart, a right results panel and a bottom button bar. References needed later are
    ''' kept in fields or found again by Tag. Handlers are attached only after initial values are
    ''' set, so building the controls triggers no recalculation.
    ''' </summary>
    Private Sub AlustaKontrollit()
        ' Otsikko
        pnlOtsikko = New Panel With {
            .Dock = DockStyle.Top, .Height = 70,
            .BackColor = Color.FromArgb(80, 60, 120),
            .Padding = New Padding(20, 0, 20, 0)
        }
        pnlOtsikko.Controls.Add(New Label With {
            .Text = "Vaihe 3 — Myyntirakenne ja kausiprofiilit",
            .Font = New Font("Segoe UI", 16, FontStyle.Bold),
            .ForeColor = Color.White,
            .AutoSize = True, .Location = New Point(20, 12)
        })
        pnlOtsikko.Controls.Add(New Label With {
            .Text = "Määritä tuoteryhmien osuudet ja kateprosent it. Kaaviosta näet miten kausivaihtelut vaikuttavat liikevaihtoon.",
            .Font = New Font("Segoe UI", 9),
            .ForeColor = Color.FromArgb(200, 185, 220),
            .AutoSize = True, .Location = New Point(22, 42)
        })
        Controls.Add(pnlOtsikko)

        ' --- Vasen puoli: syötteet ---
        Dim pnlVasen As New Panel With {
            .Location = New Point(10, 80),
            .Size = New Size(520, 660),
            .AutoScroll = True
        }

        ' Keskiostos ja asiakasmäärä
        Dim grpOstos As New GroupBox With {
            .Text = "Asiakaskohtainen myynti",
            .Location = New Point(10, 10), .Size = New Size(500, 70),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        grpOstos.Controls.Add(New Label With {
            .Text = "Keskiostos (€ / asiakas, sisältää ALV):",
            .Location = New Point(15, 28), .AutoSize = True,
            .Font = New Font("Segoe UI", 9)
        })
        ' The initializer uses the explicit-bounds Rajaa because nudKeskiostos is not assigned
        ' until this object is complete; the default comes from OletusKeskiostos.
        nudKeskiostos = New NumericUpDown With {
            .Location = New Point(290, 25), .Size = New Size(80, 22),
            .Minimum = 5D, .Maximum = 150D,
            .Value = Rajaa(OletusKeskiostos(_perustiedot), 5D, 150D),
            .DecimalPlaces = 1, .Increment = 0.5D,
            .Font = New Font("Segoe UI", 9)
        }
        ' An average-purchase change only needs a recalculation, not a share-total update.
        AddHandler nudKeskiostos.ValueChanged, AddressOf KenttaMuuttui
        grpOstos.Controls.Add(nudKeskiostos)
        ' The concept profile supplies the typical range shown next to the field and the name used
        ' in the link's tooltip.
        Dim profiili As KonseptiProfiili = Konsepti(_perustiedot)
        lblKeskiostos = New Label With {
            .Location = New Point(378, 28), .Size = New Size(118, 16),
            .Font = New Font("Segoe UI", 8, FontStyle.Italic),
            .ForeColor = Color.DimGray,
            .Text = $"Tyypillisesti {profiili.KeskiostosMin:N0}–{profiili.KeskiostosMax:N0} €"
        }
        lblKeskiostosSopivuus = New Label With {
            .Location = New Point(15, 49), .Size = New Size(355, 16),
            .Font = New Font("Segoe UI", 8),
            .ForeColor = Color.DimGray
        }
        Dim lnkOletukset As New LinkLabel With {
            .Text = "Konseptin oletukset",
            .Location = New Point(378, 49),
            .AutoSize = True,
            .Font = New Font("Segoe UI", 8)
        }
        AddHandler lnkOletukset.LinkClicked, AddressOf KonseptinOletukset_Click
        ' A local ToolTip with fixed text, separate from _sopivuusVihje, which is rewritten on
        ' every recalculation.
        Dim vihje As New ToolTip With {.AutoPopDelay = 20000}
        vihje.SetToolTip(lnkOletukset,
            "Palauttaa keskiostoksen ja tuoteryhmien osuudet ja katteet" & vbLf &
            "konseptin (" & profiili.Nimi & ") oletuksiin.")
        grpOstos.Controls.AddRange({lblKeskiostos, lblKeskiostosSopivuus, lnkOletukset})

        ' Tuoteryhmät
        grpTuoteryhmat = New GroupBox With {
            .Text = "Tuoteryhmät — osuus liikevaihdosta ja kateprosentti",
            .Location = New Point(10, 90), .Size = New Size(500, 320),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }

        ' Otsikkorivi
        grpTuoteryhmat.Controls.Add(New Label With {
            .Text = "Osuus %",
            .Location = New Point(220, 20), .Size = New Size(70, 16),
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = Color.DimGray, .TextAlign = ContentAlignment.MiddleCenter
        })
        grpTuoteryhmat.Controls.Add(New Label With {
            .Text = "Kate %",
            .Location = New Point(310, 20), .Size = New Size(70, 16),
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = Color.DimGray, .TextAlign = ContentAlignment.MiddleCenter
        })
        grpTuoteryhmat.Controls.Add(New Label With {
            .Text = "Konseptin oletus",
            .Location = New Point(395, 20), .Size = New Size(100, 16),
            .Font = New Font("Segoe UI", 8),
            .ForeColor = Color.Gray
        })

        ' Row top inside the group box: rows are 36 px high and 38 px apart, so the six rows span
        ' y 40 to 266, just above the total label at 272.
        Dim y As Integer = 40
        ' Konseptin oletukset kateinfoa varten
        Dim rakOlet = Konsepti(_perustiedot).Rakenne
        Dim oletOsuudet = New Double() {rakOlet.RuokaOsuus, rakOlet.AlkoholiOsuus,
                                         rakOlet.OlutSiideriOsuus, rakOlet.ViiniOsuus,
                                         rakOlet.KahviVesiOsuus, rakOlet.MuuOsuus}
        Dim oletKatteet = New Double() {rakOlet.RuokaKate, rakOlet.AlkoholiKate,
                                         rakOlet.OlutKate, rakOlet.ViiniKate,
                                         rakOlet.KahviKate, rakOlet.MuuKate}

        ' Kateviestit per ryhmä
        Dim kateTekstit(5) As String
        For i = 0 To 5
            kateTekstit(i) = $"{oletOsuudet(i):0}% / {oletKatteet(i):0}%"
        Next

        ' One row per product group in _ryhmat order. The starting values come from the built-in
        ' _ryhmat defaults and are overwritten afterwards in the constructor, by the draft or by
        ' the concept defaults.
        For i = 0 To 5
            Dim pnlRyhma As New Panel With {
                .Location = New Point(10, y), .Size = New Size(480, 36),
                .BackColor = _ryhmat(i).Item4, .BorderStyle = BorderStyle.FixedSingle
            }
            ' A trailing asterisk marks the groups flagged by OnLuvanvarainenRyhma, matching the
            ' footnote under the rows.
            Dim lblNimi As New Label With {
                .Text = _ryhmat(i).Item1 & If(OnLuvanvarainenRyhma(i), " *", ""),
                .Location = New Point(8, 10), .Size = New Size(130, 16),
                .Font = New Font("Segoe UI", 9, FontStyle.Bold)
            }
            Dim nudO As New NumericUpDown With {
                .Location = New Point(145, 8), .Size = New Size(65, 20),
                .Minimum = 0D, .Maximum = 100D, .Value = CDec(_ryhmat(i).Item2),
                .DecimalPlaces = 1, .Increment = 0.5D,
                .Font = New Font("Segoe UI", 9)
            }
            nudO.BackColor = _ryhmat(i).Item4
            nudO.Tag = i
            ' Share changes go to OsuusMuuttui and margin changes to KenttaMuuttui; both end in
            ' LaskeJaNayta.
            AddHandler nudO.ValueChanged, AddressOf OsuusMuuttui

            ' Margin is limited to 0–95, while share allows 0–100.
            Dim nudK As New NumericUpDown With {
                .Location = New Point(225, 8), .Size = New Size(65, 20),
                .Minimum = 0D, .Maximum = 95D, .Value = CDec(_ryhmat(i).Item3),
                .DecimalPlaces = 1, .Increment = 0.5D,
                .Font = New Font("Segoe UI", 9)
            }
            nudK.BackColor = _ryhmat(i).Item4
            nudK.Tag = i
            AddHandler nudK.ValueChanged, AddressOf KenttaMuuttui

            Dim lblVinkki As New Label With {
                .Text = kateTekstit(i),
                .Location = New Point(305, 10), .Size = New Size(80, 16),
                .Font = New Font("Segoe UI", 7.5, FontStyle.Italic),
                .ForeColor = Color.Gray
            }

            ' The bar starts at the default margin; ProgressBar.Value must lie within 0–100, which
            ' every _ryhmat margin does.
            Dim prgOsuus As New ProgressBar With {
                .Location = New Point(395, 10), .Size = New Size(75, 16),
                .Minimum = 0, .Maximum = 100,
                .Value = CInt(_ryhmat(i).Item3),
                .Tag = "prg_" & i.ToString
            }

            pnlRyhma.Controls.AddRange({lblNimi, nudO, nudK, lblVinkki, prgOsuus})
            grpTuoteryhmat.Controls.Add(pnlRyhma)

            ' Kept in the grid field so later code reads values by index instead of searching the
            ' controls.
            _tuoteryhmaNudit(i, 0) = nudO
            _tuoteryhmaNudit(i, 1) = nudK
            _tuoteryhmaLabelit(i) = lblNimi

            y += 38
        Next

        ' Osuusyhteenveto
        lblOsuusYhteensa = New Label With {
            .Location = New Point(10, 272), .Size = New Size(300, 16),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .Text = "Osuudet yhteensä: 100.0 %"
        }
        lblOsuusVaroitus = New Label With {
            .Location = New Point(315, 272), .Size = New Size(175, 16),
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = Color.FromArgb(180, 60, 0),
            .Text = ""
        }
        grpTuoteryhmat.Controls.AddRange({lblOsuusYhteensa, lblOsuusVaroitus})
        grpTuoteryhmat.Controls.Add(New Label With {
            .Location = New Point(10, 290), .Size = New Size(480, 28),
            .Font = New Font("Segoe UI", 7.5),
            .ForeColor = Color.FromArgb(80, 60, 120),
            .Text = "* Luvanvarainen (yli 2,8 %): olut ja siideri vaatii anniskeluoikeudet kuten alkoholi ja viini. " &
                    "Ryhmän voi valita, mutta myyntiä ei synny ennen lupaa. " &
                    "Enintään 2,8 %:n juomat: Kahvi ja vesi tai Muu."
        })

        ' Kausiprofiili
        grpKausi = New GroupBox With {
            .Text = "Kausiprofiili — arvioitu liikevaihto kuukausittain",
            .Location = New Point(10, 420), .Size = New Size(500, 220),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }

        ' Bars are 34 px wide and placed every 40 px from x 18, so the twelfth starts at 458 and
        ' ends at 492, inside the 500 px group box.
        Dim xK As Integer = 18
        Dim maxH As Integer = 130
        For i = 0 To 11
            ' Palkkikontti (harmaa tausta)
            Dim pnlTaus As New Panel With {
                .Location = New Point(xK, 30), .Size = New Size(34, maxH),
                .BackColor = Color.FromArgb(235, 235, 230),
                .BorderStyle = BorderStyle.FixedSingle
            }
            ' Itse palkki (väri suhteellisen liikevaihdon mukaan)
            Dim pnlPalkki As New Panel With {
                .Location = New Point(0, maxH), .Size = New Size(34, 0),
                .BackColor = Color.FromArgb(80, 60, 120)
            }
            ' The bar starts with zero height at the bottom of its 130 px background; LaskeJaNayta
            ' later sets its height and moves its top so it grows upward.
            pnlTaus.Controls.Add(pnlPalkki)
            grpKausi.Controls.Add(pnlTaus)
            _kausiPalkit(i) = pnlPalkki

            ' Kuukausilabel
            Dim lblKk As New Label With {
                .Text = _kuukaudet(i),
                .Location = New Point(xK, 166), .Size = New Size(34, 14),
                .Font = New Font("Segoe UI", 7), .ForeColor = Color.DimGray,
                .TextAlign = ContentAlignment.MiddleCenter
            }
            grpKausi.Controls.Add(lblKk)
            _kausiLabelit(i) = lblKk

            ' Arvo (lasketaan, täytetään myöhemmin)
            Dim lblArvo As New Label With {
                .Text = "",
                .Location = New Point(xK - 8, 185), .Size = New Size(50, 26),
                .Font = New Font("Segoe UI", 6.5), .ForeColor = Color.FromArgb(80, 60, 120),
                .TextAlign = ContentAlignment.MiddleCenter
            }
            grpKausi.Controls.Add(lblArvo)
            _kausiArvoLabelit(i) = lblArvo

            xK += 40
        Next

        pnlVasen.Controls.AddRange({grpOstos, grpTuoteryhmat, grpKausi})
        Controls.Add(pnlVasen)

        ' --- Oikea puoli: tulossarakkeet ---
        pnlTulos = New Panel With {
            .Location = New Point(545, 80),
            .Size = New Size(495, 660),
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle
        }

        Dim pnlOtsikkoTulos As New Panel With {
            .Dock = DockStyle.Top, .Height = 42,
            .BackColor = Color.FromArgb(80, 60, 120)
        }
        pnlOtsikkoTulos.Controls.Add(New Label With {
            .Text = "Myyntirakenne — laskennallinen yhteenveto",
            .Font = New Font("Segoe UI", 9.5, FontStyle.Bold),
            .ForeColor = Color.White,
            .AutoSize = True, .Location = New Point(12, 11)
        })
        pnlTulos.Controls.Add(pnlOtsikkoTulos)

        ' Normaalikuukauden kate
        pnlTulos.Controls.Add(New Label With {
            .Text = "Normaalikuukausi (syyskuu, kausikerroin ~1.0):",
            .Location = New Point(12, 52), .Size = New Size(460, 16),
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = Color.DimGray
        })

        ' Tulosruudut normaalikuukaudelle (2x3 grid)
        Dim tulosInfot As (txt As String, tag As String, bg As Color)() = {
            ("Liikevaihto / kk", "lv", Color.FromArgb(230, 240, 255)),
            ("Myyntikate / kk", "kate", Color.FromArgb(230, 255, 235)),
            ("Kateprosentti", "katepros", Color.FromArgb(240, 235, 255)),
            ("Paras kuukausi (LV)", "paras", Color.FromArgb(220, 255, 225)),
            ("Heikoin kuukausi (LV)", "heikoin", Color.FromArgb(255, 235, 230)),
            ("Kausivaihtelun laajuus", "vaihtelu", Color.FromArgb(255, 248, 220))
        }
        ' Result boxes fill a two-column grid. After an even index the next box moves to x 252 in
        ' the same row; after an odd index it returns to x 12 one row (80 px) lower. This gives
        ' rows at y 72, 152 and 232.
        Dim xP As Integer = 12, yP As Integer = 72
        For i = 0 To 5
            Dim info = tulosInfot(i)
            Dim pnl As New Panel With {
                .Location = New Point(xP, yP), .Size = New Size(228, 68),
                .BackColor = info.bg, .BorderStyle = BorderStyle.FixedSingle
            }
            pnl.Controls.AddRange({
                New Label With {.Text = info.txt, .Location = New Point(8, 6),
                    .Size = New Size(210, 14), .Font = New Font("Segoe UI", 7.5),
                    .ForeColor = Color.DimGray},
                New Label With {.Location = New Point(8, 24), .Size = New Size(210, 30),
                    .Font = New Font("Segoe UI", 14, FontStyle.Bold),
                    .ForeColor = Color.FromArgb(40, 40, 80), .Text = "—"}
            })
            pnlTulos.Controls.Add(pnl)
            ' Tallenna viittaus tulos-labeliin
            Select Case info.tag
                ' Controls(1) is the large value label because AddRange added the caption first;
                ' the tag picks which field keeps the reference.
                Case "lv" : lblLVNormaaliArvo = CType(pnl.Controls(1), Label)
                Case "kate" : lblKateNormaaliArvo = CType(pnl.Controls(1), Label)
                Case "katepros" : lblKateProsenttiArvo = CType(pnl.Controls(1), Label)
                Case "paras" : lblParasKkArvo = CType(pnl.Controls(1), Label)
                Case "heikoin" : lblHeikoinKkArvo = CType(pnl.Controls(1), Label)
                Case "vaihtelu" : lblVaihteluArvo = CType(pnl.Controls(1), Label)
            End Select
            If i Mod 2 = 0 Then
                xP = 252
            Else
                xP = 12
                yP += 80
            End If
        Next

        ' Myyntirakenne-kaavio (tuoteryhmien jakauma)
        pnlTulos.Controls.Add(New Label With {
            .Text = "Myyntikatteen rakenne tuoteryhmittäin:",
            .Location = New Point(12, 322), .Size = New Size(460, 16),
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = Color.DimGray
        })

        ' Per-group margin rows start at y 342, 22 px apart. The fill panel and euro label carry
        ' the tags katefill_i and kateeuro_i so that LaskeJaNayta can find them again without
        ' fields.
        Dim yBar As Integer = 342
        For i = 0 To 5
            Dim lblR As New Label With {
                .Text = _ryhmat(i).Item1,
                .Location = New Point(12, yBar), .Size = New Size(110, 14),
                .Font = New Font("Segoe UI", 8), .ForeColor = Color.DimGray
            }
            Dim pnlBarTaus As New Panel With {
                .Location = New Point(125, yBar), .Size = New Size(260, 12),
                .BackColor = Color.FromArgb(235, 235, 230),
                .BorderStyle = BorderStyle.None,
                .Tag = "katebar_" & i.ToString
            }
            Dim pnlBarArvo As New Panel With {
                .Location = New Point(0, 0), .Size = New Size(0, 12),
                .BackColor = _ryhmat(i).Item4,
                .Tag = "katefill_" & i.ToString
            }
            pnlBarTaus.Controls.Add(pnlBarArvo)
            Dim lblE As New Label With {
                .Text = "—",
                .Location = New Point(393, yBar), .Size = New Size(90, 14),
                .Font = New Font("Segoe UI", 8), .ForeColor = Color.FromArgb(60, 60, 60),
                .Tag = "kateeuro_" & i.ToString
            }
            pnlTulos.Controls.AddRange({lblR, pnlBarTaus, lblE})
            yBar += 22
        Next

        ' Vinkki konsepti-profiilin mukaisesti
        pnlTulos.Controls.Add(New Label With {
            .Location = New Point(12, 480), .Size = New Size(460, 1),
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.LightGray
        })
        pnlTulos.Controls.Add(New Label With {
            .Text = "Huomioita tähän myyntirakenteeseen:",
            .Location = New Point(12, 490), .Size = New Size(460, 16),
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = Color.DimGray
        })
        lblKonseptiVinkki = New Label With {
            .Location = New Point(12, 510), .Size = New Size(468, 44),
            .Font = New Font("Segoe UI", 8.5),
            .ForeColor = Color.FromArgb(50, 50, 80),
            .Text = "",
            .AutoSize = False
        }
        pnlTulos.Controls.Add(lblKonseptiVinkki)
        ' Kassaennuste-palkki — suositeltava aloituskassa ja ennustekaavio
        lblEnnusteOts = New Label With {
            .Location = New Point(12, 558), .Size = New Size(468, 16),
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = Color.FromArgb(30, 80, 150)
        }
        pnlTulos.Controls.Add(lblEnnusteOts)
        ' Filled by PaivitaKassaEnnuste through its Ennuste property on every recalculation.
        kaavioEnnuste = New KassaEnnusteKaavio With {
            .Location = New Point(12, 576), .Size = New Size(468, 78),
            .BackColor = Color.FromArgb(250, 251, 253)
        }
        pnlTulos.Controls.Add(kaavioEnnuste)

        Controls.Add(pnlTulos)

        ' Alapalkki
        Dim pnlAlapalkki As New Panel With {
            .Dock = DockStyle.Bottom, .Height = 55,
            .BackColor = Color.FromArgb(235, 235, 230)
        }
        btnEdellinen = New Button With {
            .Text = "← Perustamistiedot", .Size = New Size(160, 36),
            .Location = New Point(10, 9),
            .BackColor = Color.FromArgb(200, 200, 195), .FlatStyle = FlatStyle.Flat
        }
        AddHandler btnEdellinen.Click, AddressOf BtnEdellinen_Click
        btnSeuraava = New Button With {
            .Text = "Seuraava: Kotiinkuljetus →", .Size = New Size(240, 36),
            .Location = New Point(805, 9),
            .BackColor = Color.FromArgb(80, 60, 120), .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        AddHandler btnSeuraava.Click, AddressOf BtnSeuraava_Click
        Dim btnTallennaLuonnos As New Button With {
            .Text = "💾 Tallenna lähtöasetelma…", .Size = New Size(220, 36),
            .Location = New Point(400, 9),
            .BackColor = Color.FromArgb(225, 228, 235), .FlatStyle = FlatStyle.Flat
        }
        ' Updates the draft first, so it holds the current inputs when Lahtoasetelma.Tallenna runs
        ' with this form.
        AddHandler btnTallennaLuonnos.Click,
            Sub()
                TallennaLuonnos()
                Lahtoasetelma.Tallenna(Me)
            End Sub
        pnlAlapalkki.Controls.AddRange({btnEdellinen, btnTallennaLuonnos, btnSeuraava})
        Controls.Add(pnlAlapalkki)
    End Sub

#End Region

#Region "Laskenta"

    ''' <summary>
    ''' Handler for the average purchase and the margin fields; all the work is in LaskeJaNayta.
    ''' </summary>
    Private Sub KenttaMuuttui(sender As Object, e As EventArgs)
        LaskeJaNayta()
    End Sub

    ' True, jos tuoteryhmä vaatii anniskeluluvan (alkoholi, olut ja siideri, viini: indeksit 1–3)
    Private Shared Function OnLuvanvarainenRyhma(i As Integer) As Boolean
        ' Indices refer to _ryhmat order, so reordering that array changes which rows get the
        ' asterisk.
        Return i >= 1 AndAlso i <= 3
    End Function

    ''' <summary>
    ''' Updates the share total line and then recalculates; it is also called directly, with Nothing
    ''' as sender, after bulk value changes.
    ''' </summary>
    Private Sub OsuusMuuttui(sender As Object, e As EventArgs)
        ' Laske osuuksien summa
        Dim summa As Double = 0
        For i = 0 To 5 : summa += Convert.ToDouble(_tuoteryhmaNudit(i, 0).Value) : Next

        ' Päivitä yhteenveto
        If Math.Abs(summa - 100) < 0.1 Then
            ' A total within 0.1 of 100 counts as complete. For example, 99.95 shows the check
            ' mark, 100.5 the over-limit warning, and 99.5 reads as 0.5 % missing.
            lblOsuusYhteensa.Text = "Osuudet yhteensä: 100.0 %  ✓"
            lblOsuusYhteensa.ForeColor = Color.FromArgb(40, 120, 60)
            lblOsuusVaroitus.Text = ""
        ElseIf summa > 100.1 Then
            lblOsuusYhteensa.Text = $"Osuudet yhteensä: {summa:N1} %  — yli 100 %!"
            lblOsuusYhteensa.ForeColor = Color.FromArgb(160, 40, 40)
            lblOsuusVaroitus.Text = "→ laske osuuksia"
        Else
            lblOsuusYhteensa.Text = $"Osuudet yhteensä: {summa:N1} %  — puuttuu {100 - summa:N1} %"
            lblOsuusYhteensa.ForeColor = Color.FromArgb(160, 100, 0)
            lblOsuusVaroitus.Text = ""
        End If

        Dim nud = TryCast(sender, NumericUpDown)
        If nud IsNot Nothing AndAlso nud.Tag IsNot Nothing Then
            Dim idx As Integer = CInt(nud.Tag)
            Dim grp = grpTuoteryhmat.Controls.OfType(Of Panel)().ElementAtOrDefault(idx)
            If grp IsNot Nothing Then
                Dim prg = grp.Controls.OfType(Of ProgressBar)().FirstOrDefault()
            End If
        End If

        ' Recalculation runs whatever the sender, including while the total differs from 100.
        LaskeJaNayta()
    End Sub

    ''' <summary>
    ''' Saves the draft, opens the basic-data form with True as its third argument, and closes this
    ''' form; the new form is shown before Close runs.
    ''' </summary>
    Private Sub BtnEdellinen_Click(sender As Object, e As EventArgs)
        TallennaLuonnos()
        Call New PerustamisForm(_sijainti, _perustiedot, True).Show()
        Close()
    End Sub

    Private Sub BtnSeuraava_Click(sender As Object, e As EventArgs)
        ' The draft is saved even when validation then fails, so the entered values survive.
        ' Moving on requires shares within 0.5 of 100.
        TallennaLuonnos()
        If Not ValidoiOsuudet() Then Exit Sub
        _rakenne = KoostaRakenne()
        ' Starting game state: cash is own capital plus loan, equity and debt come from the same
        ' two amounts, and the month history has room for 60 months (indices 0–59).
        Dim tila As New PeliTila With {
            .Perustiedot = _perustiedot, .Sijainti = _sijainti,
            .Myyntirakenne = _rakenne, .KassaYhteensa = _perustiedot.AlkupaaomaMaara + _perustiedot.LainanMaara, .MaineIndeksi = 70, .Palvelutaso = 75, .HygieniaIndeksi = 80,
            .HenkilostoViihtyisyys = 75, .KantaAsiakasKerroin = 1.0, .Keskiostos = Convert.ToDouble(nudKeskiostos.Value),
            .AktiivinenVuosi = 1, .AktiivinenKuukausi = 1, .OmaPaaoma = _perustiedot.AlkupaaomaMaara, .VierasPaaoma = _perustiedot.LainanMaara, .Ostovelat = 0,
            .AnniskeluOikeus = False, .AnniskeluMarkkinointi = 0, .OmaPaaomaNegKk = 0, .KaupparekisteriIlmoitettu = False,
            .KuukausiHistoria = New KuukausiTila(59) {}
        }
        ' A shift list planned in the draft is carried over and switched on. Because it comes out
        ' of a Nullable it is a value type, so setting TuntityoTunnit to -1 changes only the
        ' state's copy, not the draft.
        Dim suunniteltuVuorolista = PerustamisLuonnos.ValittuVuorolista()
        If suunniteltuVuorolista.HasValue Then
            tila.VuorolistaKaytossa = True
            tila.Vuorolista = suunniteltuVuorolista.Value
            tila.Vuorolista.TuntityoTunnit = -1
        End If
        ' This form is passed to KuljetusForm and only hidden, not closed, so it stays alive, its
        ' Rakenne stays readable and OnFormClosed does not run.
        Call New KuljetusForm(tila, Me).Show()
        Hide()
    End Sub

    ''' <summary>
    ''' Central recalculation reached from every input handler. It assembles the structure and
    ''' computes a normal month and all twelve months. It then redraws the bars and result boxes,
    ''' the per-group margin split, the price-level line and the hints, and finally the cash
    ''' forecast.
    ''' </summary>
    Private Sub LaskeJaNayta()
        If _asetetaanOletuksia Then Return

        _rakenne = KoostaRakenne()
        ' A minimal state holding only the fields this preview sets; everything else keeps its
        ' default.
        Dim tila As New PeliTila With {
            .Perustiedot = _perustiedot, .Sijainti = _sijainti,
            .Myyntirakenne = _rakenne,
            .Keskiostos = Convert.ToDouble(nudKeskiostos.Value),
            .MaineIndeksi = 70, .Palvelutaso = 75,
            .KantaAsiakasKerroin = 1.0
        }

        ' Normaalikuukauden laskenta (syyskuu, kerroin ~1.0)
        Dim myyntiNormaali = LaskeMyyntiJaLiikevaihto(
            LaskeAsiakasMaara(_sijainti, tila, 1, 9, False),
            Convert.ToDouble(nudKeskiostos.Value), _rakenne, 1.0)

        ' The result dictionary is read by key. Month 9 passed to LaskeAsiakasMaara above is the
        ' normal month shown in these three boxes.
        lblLVNormaaliArvo.Text = myyntiNormaali("LVYhteensa").ToString("N0") & " €"
        lblKateNormaaliArvo.Text = myyntiNormaali("KateYhteensa").ToString("N0") & " €"
        lblKateProsenttiArvo.Text = myyntiNormaali("KateProsentti").ToString("N1") & " %"

        ' Kausiprofiili — laske kaikkien 12 kuukauden LV
        Dim kausiLVt(11) As Double
        ' The highest monthly revenue scales the bars, so the best month reaches the full 120 px
        ' whenever revenue is positive.
        Dim maxLV As Double = 0
        For kk = 1 To 12
            Dim tl As Dictionary(Of String, Double) = LaskeMyyntiJaLiikevaihto(
                LaskeAsiakasMaara(_sijainti, tila, 1, kk, False),
                Convert.ToDouble(nudKeskiostos.Value), _rakenne, 1.0)
            kausiLVt(kk - 1) = tl("LVYhteensa")
            If tl("LVYhteensa") > maxLV Then maxLV = tl("LVYhteensa")
        Next

        ' Palkkigraafien takaisinkorttaus
        Dim maxKateArvo As Double = 0 : Dim minKateArvo As Double = Double.MaxValue
        Dim paras As Integer = 0 : Dim heikoin As Integer = 0
        For kk = 0 To 11
            ' Height is proportional to the best month, and the top moves to 130 - h so bars stand
            ' on the bottom edge. Example: best 50 000 €, this month 30 000 € gives ratio 0.6,
            ' height 72 px, top 58, and the amber band (0.45–0.65).
            Dim suhde As Double = If(maxLV > 0, kausiLVt(kk) / maxLV, 0)
            Dim h As Integer = CInt(suhde * 120)
            _kausiPalkit(kk).Size = New Size(32, h)
            _kausiPalkit(kk).Location = New Point(0, 130 - h)

            ' Väri liikevaihto-%
            If suhde >= 0.85 Then
                _kausiPalkit(kk).BackColor = Color.FromArgb(60, 140, 80)
            ElseIf suhde >= 0.65 Then
                _kausiPalkit(kk).BackColor = Color.FromArgb(80, 60, 120)
            ElseIf suhde >= 0.45 Then
                _kausiPalkit(kk).BackColor = Color.FromArgb(180, 140, 0)
            Else
                _kausiPalkit(kk).BackColor = Color.FromArgb(180, 60, 40)
            End If

            ' Shown in thousands without decimals: 30 000 € reads 30k.
            _kausiArvoLabelit(kk).Text = (kausiLVt(kk) / 1000).ToString("N0") & "k"

            ' Strict comparisons keep the earliest month on ties. If every month is zero, both
            ' best and worst end up as January with 0.
            If kausiLVt(kk) > maxKateArvo Then maxKateArvo = kausiLVt(kk) : paras = kk
            If kausiLVt(kk) < minKateArvo Then minKateArvo = kausiLVt(kk) : heikoin = kk
        Next

        lblParasKkArvo.Text = $"{_kuukaudet(paras)}: {maxKateArvo / 1000:N0}k €"
        lblHeikoinKkArvo.Text = $"{_kuukaudet(heikoin)}: {minKateArvo / 1000:N0}k €"
        ' Spread is the gap between best and worst as a percentage of the best. For example, 60
        ' 000 and 30 000 give 50 %, which is not above 50 and so gets the middle colour.
        Dim vaihteluKpl As Double = If(maxKateArvo > 0, (maxKateArvo - minKateArvo) / maxKateArvo * 100, 0)
        lblVaihteluArvo.Text = vaihteluKpl.ToString("N0") & " %"
        If vaihteluKpl > 50 Then
            lblVaihteluArvo.ForeColor = Color.FromArgb(160, 60, 0)
        ElseIf vaihteluKpl > 30 Then
            lblVaihteluArvo.ForeColor = Color.FromArgb(140, 100, 0)
        Else
            lblVaihteluArvo.ForeColor = Color.FromArgb(40, 120, 60)
        End If

        ' Myyntikatteen rakenne tuoteryhmittäin (normaalikuukausi)
        Dim katetot As Double = myyntiNormaali("KateYhteensa")
        Dim ryhmienKatteet() As String = {"KateRuoka", "KateAlkoholi", "KateOlut",
                                           "KateViini", "KateKahvi", "KateMuu"}
        ' Each group's normal-month margin is divided by the total margin; the fill width is that
        ' share of 258 px and the label adds the percentage. Example: 6 000 € of 20 000 € gives
        ' 0.3, a 77 px fill and (30%).
        For j = 0 To 5
            Dim kateRyhmassa As Double = myyntiNormaali(ryhmienKatteet(j))
            Dim suhdeBar As Double = If(katetot > 0, kateRyhmassa / katetot, 0)
            ' The fill panel sits inside its background panel, so the search goes one level down
            ' from pnlTulos's panels and matches by tag.
            Dim barP = pnlTulos.Controls.OfType(Of Panel)().
                SelectMany(Function(t) t.Controls.OfType(Of Panel)()).
                FirstOrDefault(Function(p) p.Tag?.ToString() = "katefill_" & j)
            If barP IsNot Nothing Then
                barP.Size = New Size(CInt(suhdeBar * 258), 12)
                ' Colour steps with the index, so j = 2 gives RGB 120, 80, 100; a group with no
                ' margin is grey.
                barP.BackColor = If(kateRyhmassa > 0,
                    Color.FromArgb(80 + (j * 20), 60 + (j * 10), 120 - (j * 10)),
                    Color.LightGray)
            End If
            ' Euro labels are direct children of pnlTulos, so they are matched there by tag.
            Dim lblE = pnlTulos.Controls.OfType(Of Label)().FirstOrDefault(
                Function(l) l.Tag?.ToString() = "kateeuro_" & j)
            If lblE IsNot Nothing Then
                lblE.Text = CStr(kateRyhmassa.ToString("N0") & " € " &
                    If(katetot > 0, "(" & (suhdeBar * 100).ToString("N0") & "%)", ""))
            End If
        Next

        ' The warning text picks the branch: an empty result gives the green line with the
        ' location price level and the HintaSopivuus factor.
        If lblKeskiostosSopivuus IsNot Nothing Then
            Dim sopivuusVaroitus As String = KeskiostosVaroitus(_perustiedot, _sijainti, Convert.ToDouble(nudKeskiostos.Value))
            Dim hintaTaso As Double = HyvaksyttyKeskiostos(_perustiedot, _sijainti)
            Dim sopivuus As Double = HintaSopivuus(tila)
            If sopivuusVaroitus = "" Then
                lblKeskiostosSopivuus.Text = $"✓ Sijainnin hintataso noin {hintaTaso:N0} € · asiakasmäärä × {sopivuus:N2}"
                lblKeskiostosSopivuus.ForeColor = Color.FromArgb(40, 110, 60)
            Else
                Dim profiili As KonseptiProfiili = Konsepti(_perustiedot)
                Dim os As Double = Convert.ToDouble(nudKeskiostos.Value)
                Dim vali As String = $"(tyypillisesti {profiili.KeskiostosMin:N0}–{profiili.KeskiostosMax:N0} €)"
                ' Branch order: below the concept minimum, above the concept maximum, then below
                ' or above the location price level; the customer factor is appended in every
                ' case.
                lblKeskiostosSopivuus.Text = If(os < profiili.KeskiostosMin,
                    "⚠ Matala konseptille " & vali,
                    If(os > profiili.KeskiostosMax,
                        "⚠ Korkea konseptille " & vali,
                        If(os < hintaTaso,
                            $"⚠ Selvästi alle hintatason (noin {hintaTaso:N0} €)",
                            $"⚠ Yli sijainnin hintatason (noin {hintaTaso:N0} €)"))) & $" · asiakkaat × {sopivuus:N2}"
                lblKeskiostosSopivuus.ForeColor = Color.FromArgb(170, 50, 30)
            End If
            ' The tooltip puts any warning first, followed by a blank line, before the fixed
            ' explanation.
            _sopivuusVihje.SetToolTip(lblKeskiostosSopivuus,
                (If(sopivuusVaroitus = "", "", sopivuusVaroitus & vbLf & vbLf)) &
                "Keskiostos suhteessa sijainnin hintatasoon vaikuttaa asiakasmäärään: yli tason tulee" & vbLf &
                "vähemmän asiakkaita, alle tason hieman enemmän, mutta myynti asiakasta kohden pienenee.")
        End If

        ' Vinkit konseptin mukaisesti
        lblKonseptiVinkki.Text = LaskeVinkit(myyntiNormaali, vaihteluKpl)
        ' Runs last and uses the _rakenne assembled at the top of this method.
        PaivitaKassaEnnuste()
    End Sub

    ''' <summary>
    ''' Builds two planning simulations with the draft's delivery contract and shift list. One uses
    ''' this step's structure and average purchase; the other has Nothing and 0 in their place, and
    ''' its recommendation is shown as the step 2 figure. The chart gets a 24-month forecast of the
    ''' first.
    ''' </summary>
    Private Sub PaivitaKassaEnnuste()
        If kaavioEnnuste Is Nothing Then Exit Sub
        ' An empty Nullable is passed when the draft has no delivery contract.
        Dim kuljetus As KuljetusSopimus? =
            If(PerustamisLuonnos.OnKuljetus, New KuljetusSopimus?(PerustamisLuonnos.Kuljetus), New KuljetusSopimus?())
        Dim vuorolista = PerustamisLuonnos.ValittuVuorolista()
        Dim sim = LuoSuunnittelupeli(_perustiedot, _sijainti, _rakenne,
                                     Convert.ToDouble(nudKeskiostos.Value), kuljetus, vuorolista, True)
        Dim simJos = LuoSuunnittelupeli(_perustiedot, _sijainti, Nothing, 0, kuljetus, vuorolista, True)
        Dim suositus = LaskeEnnustePuskuriSuositus(sim, 1.0, 250.0)
        Dim suositusJos = LaskeEnnustePuskuriSuositus(simJos, 1.0, 250.0)
        kaavioEnnuste.Ennuste = LaskeKassaEnnuste(sim, 1, 1, 24, 1.0, 250.0, Nothing)
        ' The simulation's starting cash is compared with the recommendation. Enough cash gives
        ' the check mark and blue text; too little gives the warning, red text and the actual cash
        ' figure.
        Dim riittaa = sim.KassaYhteensa >= suositus
        lblEnnusteOts.Text = "Kassaennuste 24 kk: suositeltava aloituskassa " &
            AikajanaKontrolli.Eur(suositus) & " (vaihe 2: " & AikajanaKontrolli.Eur(suositusJos) & ") " &
            If(riittaa, "✓", "⚠ aloituskassa " & AikajanaKontrolli.Eur(sim.KassaYhteensa))
        lblEnnusteOts.ForeColor = If(riittaa, Color.FromArgb(30, 80, 150), Color.FromArgb(170, 40, 40))
    End Sub

    ''' <summary>
    ''' Collects hint lines in a fixed order: licence requirement, overall margin tier, single-group
    ''' checks, seasonal spread, then location anchors. Thresholds are overall margin 65 and 58,
    ''' food margin 60, coffee share 5 and spread 50 (the same limit that colours the spread box).
    ''' The anchor checks use food share 70 and alcohol plus beer share 20.
    ''' </summary>
    Private Function LaskeVinkit(myyntiData As Dictionary(Of String, Double), vaihteluPros As Double) As String
        Dim ts As New StringBuilder

        ' The structure for the licence check is rebuilt from the controls rather than taken from
        ' myyntiData.
        Dim omaTila = KoostaRakenne()
        If OnLuvanvaraisia(omaTila) Then
            ts.AppendLine($"⚠ {LupavaatimusTeksti(omaTila)} Ennuste olettaa luvan 1. kuukaudesta.")
        End If

        Dim kateProsentti As Double = myyntiData("KateProsentti")

        ' Kate tason mukaan
        If kateProsentti >= 65 Then
            ts.AppendLine("✓ Kateprosentti hyvä — myyntikate kattaa kulut hyvin")
        ElseIf kateProsentti >= 58 Then
            ts.AppendLine("~ Kateprosentti kohtuullinen — seuraa kulujen kehitystä")
        Else
            ts.AppendLine("⚠ Matala kateprosentti — tarkista tuoteryhmäjakauma")
        End If

        ' Tarkista yksittäisiä poikkeamia
        If Convert.ToDouble(_tuoteryhmaNudit(0, 1).Value) < 60 Then
            ts.AppendLine("⚠ Ruokakatesi alle 60 % — tarkista raaka-ainekulut")
        End If
        If Convert.ToDouble(_tuoteryhmaNudit(4, 0).Value) > 5 Then
            ts.AppendLine("✓ Kahvi ja vesi hyvä osuus — kate 80 % on alan paras")
        End If

        ' Kausiprofiilin vinkki
        If vaihteluPros > 50 Then
            ts.AppendLine("⚠ Suuri kausivaihtelu — varmista riittävä kassapuskuri")
        End If

        ' Sijaintikohtainen (jos ankkurit valittu)
        If _sijainti.AnkkuriTyonantaja AndAlso Convert.ToDouble(_tuoteryhmaNudit(0, 0).Value) > 70 Then
            ts.AppendLine("✓ Lounaspainotteinen rakenne sopii toimistoalueelle")
        End If
        If _sijainti.AnkkuriTerassi AndAlso
           Convert.ToDouble(_tuoteryhmaNudit(1, 0).Value) +
           Convert.ToDouble(_tuoteryhmaNudit(2, 0).Value) > 20 Then
            ts.AppendLine("✓ Alkoholi- ja olutvalikoima tukee terassimyyntiä")
        End If

        ' TrimEnd drops the newline left by the last AppendLine, and an empty builder yields an
        ' empty hint.
        Return ts.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Accepts totals within 0.5 of 100, a wider tolerance than the 0.1 used by the total label. A
    ''' total of 100.3 therefore passes here while the label reports it as over 100.
    ''' </summary>
    Private Function ValidoiOsuudet() As Boolean
        Dim summa As Double = 0
        For i = 0 To 5 : summa += Convert.ToDouble(_tuoteryhmaNudit(i, 0).Value) : Next
        If Math.Abs(summa - 100) > 0.5 Then
            MessageBox.Show($"Tuoteryhmien osuudet yhteensä {summa:N1} %. " &
                "Yhteissumman pitää olla tasan 100 %." & vbLf & vbLf &
                "Säädä osuuksia niin että ne summautuvat 100:aan.",
                "Osuusvirhe", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Return True
    End Function

#End Region

#Region "Apufunktiot"

    ''' <summary>
    ''' Reads every input into a new MyyntiRakenne: row i of the grid maps to the group at index i
    ''' of _ryhmat, column 0 to the share and column 1 to the margin.
    ''' </summary>
    Private Function KoostaRakenne() As MyyntiRakenne
        Return New MyyntiRakenne With {
            .RuokaOsuus = Convert.ToDouble(_tuoteryhmaNudit(0, 0).Value),
            .AlkoholiOsuus = Convert.ToDouble(_tuoteryhmaNudit(1, 0).Value),
            .OlutSiideriOsuus = Convert.ToDouble(_tuoteryhmaNudit(2, 0).Value),
            .ViiniOsuus = Convert.ToDouble(_tuoteryhmaNudit(3, 0).Value),
            .KahviVesiOsuus = Convert.ToDouble(_tuoteryhmaNudit(4, 0).Value),
            .MuuOsuus = Convert.ToDouble(_tuoteryhmaNudit(5, 0).Value),
            .RuokaKate = Convert.ToDouble(_tuoteryhmaNudit(0, 1).Value),
            .AlkoholiKate = Convert.ToDouble(_tuoteryhmaNudit(1, 1).Value),
            .OlutKate = Convert.ToDouble(_tuoteryhmaNudit(2, 1).Value),
            .ViiniKate = Convert.ToDouble(_tuoteryhmaNudit(3, 1).Value),
            .KahviKate = Convert.ToDouble(_tuoteryhmaNudit(4, 1).Value),
            .MuuKate = Convert.ToDouble(_tuoteryhmaNudit(5, 1).Value)
        }
    End Function

#End Region


    ''' <summary>
    ''' Returns the structure from the latest recalculation or from the forward button, not a fresh
    ''' read of the controls.
    ''' </summary>
    Public ReadOnly Property Rakenne As MyyntiRakenne
        Get
            Return _rakenne
        End Get
    End Property

    ''' <summary>
    ''' Base handling runs first; unless the application itself is exiting, this form is handed to
    ''' Sovellus.SuljeJosEiNakyviaLomakkeita.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        If e.CloseReason <> CloseReason.ApplicationExitCall Then
            Sovellus.SuljeJosEiNakyviaLomakkeita(Me)
        End If
    End Sub
End Class
