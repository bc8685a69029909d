' Builds and fills a fixed-pixel WinForms summary window for one year of the shared game state.
' The window shows an income statement, a monthly revenue bar chart, end-of-year index bars, a
' five-year EBITDA trend, year-over-year changes and generated notes. The constructor lays out
' every control in AlustaKontrollit and only then fills them in TaytelomakeVuosiDatalla, because
' the fill step finds controls through fields, arrays and Tag strings set during layout. Figures
' come from CalcEngine.LaskeVuosiYhteenveto dictionaries and from KuukausiHistoria, indexed as
' (year − 1) × 12 + month − 1. The buttons hand the same PeliTila object on to the next year, the
' final analysis or a save, and then hide this window instead of closing it.
Imports System.Text

Public Class VuosiYhteenvetoForm

    ''' <summary>
    ''' The game state shared with the other forms. BtnJatka_Click changes its active year and month
    ''' in place before passing the same object to KuukausiForm.
    ''' </summary>
    Private _peli As CalcEngine.PeliTila
    ''' <summary>
    ''' Year shown by this window, read once in the constructor. Every title, history index and
    ''' comparison uses it, so later changes to the game state's active year do not affect an open
    ''' window.
    ''' </summary>
    Private _vuosi As Integer
    ''' <summary>
    ''' Twelve month abbreviations for the bar chart, indexed 0–11 in the same order as the months
    ''' within a year in KuukausiHistoria.
    ''' </summary>
    Private ReadOnly _kuukaudet() As String = {"Tam", "Hel", "Maa", "Huh", "Tou", "Kes",
                                                 "Hei", "Elo", "Syy", "Lok", "Mar", "Jou"}

    ' Suojaus: kattaa vain ohjelman kokonaisen lopetuksen. Normaalissa
    ' Jatka → KuukausiForm-vuoden vaihdossa tätä EI sulje, vaan se vain Hide():taan.
    Private _sulkeminenVahvistettu As Boolean = False

    ''' <summary>
    ''' Order matters: the scorecards are refreshed first, and the controls must exist before
    ''' TaytelomakeVuosiDatalla writes into them and into the bar and label arrays.
    ''' </summary>
    Public Sub New(peli As CalcEngine.PeliTila)
        InitializeComponent()
        ' Layout below uses absolute pixel positions and sizes, so automatic font/DPI scaling is
        ' switched off before any controls are added.
        AutoScaleMode = AutoScaleMode.None ' K18-korjaus
        _peli = peli
        ' Snapshot of the active year. For example, if AktiivinenVuosi is 3, the window summarises
        ' history entries 24–35.
        _vuosi = peli.AktiivinenVuosi
        ' Varmista että vuosiyhteenveto näyttää aina tuoreen strategiakurssin,
        ' vaikka pelaaja olisi jatkanut automaattitallennuksesta, muttei käynyt
        ' Strategiapalaverissa.
        CalcEngine.PaivitaTuloskortit(_peli, PeliTallennus.OHJELMAVERSIO, False)
        AlustaLomake()
        AlustaKontrollit()
        TaytelomakeVuosiDatalla()
    End Sub

    ''' <summary>
    ''' Sets window-level properties only. The screen-fitting call comes last, after the size and
    ''' minimum size it may adjust have been set.
    ''' </summary>
    Private Sub AlustaLomake()
        Text = $"RavintolaSimulaatio 2026 — Vuosiyhteenveto: Vuosi {_vuosi}"
        Kuvakkeet.AsetaIkoni(Me)
        Size = New Size(1100, 920)
        MinimumSize = New Size(1000, 740)
        StartPosition = FormStartPosition.CenterScreen
        BackColor = Color.FromArgb(242, 242, 238)
        Font = New Font("Segoe UI", 9)
        Sovellus.SovitaNaytolle(Me, True)
    End Sub

    ''' <summary>
    ''' Creates all controls at fixed coordinates. Value labels start as "—" or placeholders, and
    ''' each is stored in a field, an array or a Tag so that the fill methods can find it later.
    ''' </summary>
    Private Sub AlustaKontrollit()

        ' ---- OTSIKKO ----
        pnlOtsikko = New Panel With {.Dock = DockStyle.Top, .Height = 80,
                                      .BackColor = Color.FromArgb(40, 55, 40)}
        lblOtsikko = New Label With {
            .Text = $"Vuosiyhteenveto — Vuosi {_vuosi} / 5",
            .Font = New Font("Segoe UI", 16, FontStyle.Bold),
            .ForeColor = Color.White, .AutoSize = True,
            .Location = New Point(20, 12)
        }
        lblVuosiInfo = New Label With {
            .Text = _peli.Perustiedot.Nimi & "  |  " & _peli.Perustiedot.Konsepti,
            .Font = New Font("Segoe UI", 10),
            .ForeColor = Color.FromArgb(160, 210, 160), .AutoSize = True,
            .Location = New Point(22, 44)
        }
        ' Vuosimerkkikortit oikealla
        For v = 1 To 5
            ' One 36×36 marker per year, 50 px apart from x=700. Earlier years are green, the
            ' current year is white and later years are grey. For _vuosi = 3, V1 and V2 are green,
            ' V3 is white, and V4 and V5 are grey.
            Dim kortti = New Panel With {
                .Location = New Point(700 + (v - 1) * 50, 28),
                .Size = New Size(36, 36),
                .BackColor = If(v < _vuosi, Color.FromArgb(40, 140, 70),
                           If(v = _vuosi, Color.White, Color.FromArgb(80, 80, 70))),
                .BorderStyle = BorderStyle.None
            }
            ' The current-year marker is white, so its text switches to the dark header colour to
            ' stay readable; other markers use white text.
            Dim vLbl = New Label With {
                .Text = "V" & v, .Font = New Font("Segoe UI", 9, FontStyle.Bold),
                .ForeColor = If(v = _vuosi, Color.FromArgb(40, 55, 40), Color.White),
                .TextAlign = ContentAlignment.MiddleCenter, .Dock = DockStyle.Fill
            }
            kortti.Controls.Add(vLbl)
            pnlOtsikko.Controls.Add(kortti)
        Next
        ' The title labels are added after the year markers.
        pnlOtsikko.Controls.AddRange({lblOtsikko, lblVuosiInfo})
        Controls.Add(pnlOtsikko)

        ' ---- VASEN PALSTA: Tuloslaskelma + Kassaflow ----
        Dim vasenPalsta = New Panel With {
            .Location = New Point(10, 90), .Size = New Size(510, 730),
            .AutoScroll = False
        }

        ' PL-kortti: Tuloslaskelma vuosi
        pnlPL = New Panel With {
            .Location = New Point(8, 8), .Size = New Size(494, 280),
            .BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle
        }
        Dim plOt = New Panel With {.Dock = DockStyle.Top, .Height = 38,
                                    .BackColor = Color.FromArgb(40, 55, 40)}
        plOt.Controls.Add(New Label With {
            .Text = $"Tuloslaskelma — Vuosi {_vuosi}",
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .ForeColor = Color.White, .AutoSize = True,
            .Location = New Point(12, 9)
        })
        pnlPL.Controls.Add(plOt)

        ' Container for the income-statement rows. HaePLLabel searches only the row panels
        ' directly inside it, so every row must stay a direct child here.
        pnlPLRivit = New Panel With {.Location = New Point(0, 38),
                                      .Size = New Size(494, 242),
                                      .BackColor = Color.White}

        ' Rivit: Label | Arvo | %-osuus
        For Each rivi In {
            ("Liikevaihto yhteensä (alv 0%)", "lv", 0, True, Color.FromArgb(240, 248, 255)),
            ("  Myyntikate", "kate", 12, False, Color.White),
            ("  Kateprosentti", "katepros", 12, False, Color.White),
            ("Kulut yhteensä", "kulut", 0, True, Color.FromArgb(255, 245, 240)),
            ("  Vuokra", "vuokra", 12, False, Color.White),
            ("  Palkat + sivukulut", "palkat", 12, False, Color.White),
            ("  Tuntityö + sivukulut", "tuntityo", 12, False, Color.White),
            ("  YEL", "yel", 12, False, Color.White),
            ("  Laina", "laina", 12, False, Color.White),
            ("  Energia ja muut", "muut", 12, False, Color.White),
            ("  Omavalvonta", "omav", 12, False, Color.White),
            ("  Muuttuvat kulut, markkinointi, kuljetus", "muuttuvat", 12, False, Color.White),
            ("KÄYTTÖKATE (EBITDA)", "tulos", 0, True, Color.FromArgb(235, 255, 240)),
            ("  Poistot (investoinnit, v1.10)", "poistot", 12, False, Color.White),
            ("LIIKEVOITTO (EBIT)", "liikevoitto", 0, True, Color.FromArgb(235, 255, 240)),
            ("Liikevoittoprosentti", "liikevpros", 0, False, Color.FromArgb(235, 255, 240))
        }
            ' Row y is derived from how many rows already exist: 4 + count × 14. The first row
            ' lands at y=4, and the sixteenth (index 15) at 4 + 15 × 14 = 214, so it ends at 228
            ' inside the 242 px container.
            Dim riviPnl = New Panel With {
                .Location = New Point(0, 4 + (pnlPLRivit.Controls.Count * 14)),
                .Size = New Size(494, 14), .BackColor = rivi.Item5
            }
            Dim riviLbl = New Label With {
                .Text = rivi.Item1, .Location = New Point(8 + rivi.Item3, 0),
                .Size = New Size(300, 14), .Font = New Font("Segoe UI", If(rivi.Item4, 8.5F, 8.0F), If(rivi.Item4, FontStyle.Bold, FontStyle.Regular))
            }
            ' Right-aligned value cell that starts as "—". Its Tag carries the key used to fill
            ' it.
            Dim riviArvo = New Label With {
                .Text = "—", .Location = New Point(330, 0),
                .Size = New Size(150, 14), .Font = New Font("Segoe UI", If(rivi.Item4, 8.5F, 8.0F), If(rivi.Item4, FontStyle.Bold, FontStyle.Regular)),
                .TextAlign = ContentAlignment.MiddleRight, .Tag = "pl_" & rivi.Item2
            }
            riviPnl.Controls.AddRange({riviLbl, riviArvo})
            pnlPLRivit.Controls.Add(riviPnl)
        Next
        pnlPL.Controls.Add(pnlPLRivit)

        ' PL-henkilökortit (3 numeerista, rinnakkain)
        lblLVVuosi = AlustaKorttiKentta(vasenPalsta, "Liikevaihto / vuosi", 8, 298,
                                         Color.FromArgb(230, 240, 255), Color.FromArgb(20, 40, 120))
        lblKateVuosi = AlustaKorttiKentta(vasenPalsta, "Myyntikate / vuosi", 170, 298,
                                           Color.FromArgb(225, 248, 230), Color.FromArgb(20, 90, 40))
        lblTulosVuosi = AlustaKorttiKentta(vasenPalsta, "Käyttökate / vuosi", 332, 298,
                                           Color.FromArgb(240, 230, 255), Color.FromArgb(60, 20, 120))

        ' ---- Kausikaavio: kuukausittainen liikevaihto ----
        Dim kausi = New GroupBox With {
            .Text = $"Kuukausittainen liikevaihto — vuosi {_vuosi}",
            .Location = New Point(8, 382), .Size = New Size(494, 220),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        ' Left edge of the first month column. It advances 38 px per month, so the twelve columns
        ' sit at x = 18, 56, …, 436.
        Dim x = 18
        For kk = 0 To 11
            ' Palkkikehys + palkki
            Dim kehys = New Panel With {
                .Location = New Point(x, 28), .Size = New Size(32, 120),
                .BackColor = Color.FromArgb(235, 235, 230),
                .BorderStyle = BorderStyle.FixedSingle
            }
            ' The bar starts with zero height at the bottom of its 120 px frame. The fill step
            ' grows it upward by setting height h and top 120 − h, capped at 112 px.
            Dim palkki = New Panel With {
                .Location = New Point(0, 120), .Size = New Size(32, 0),
                .BackColor = Color.FromArgb(40, 55, 40)
            }
            kehys.Controls.Add(palkki)
            kausi.Controls.Add(kehys)
            ' The bar, month label and value label are kept in arrays indexed 0–11 so the fill
            ' step can reach each month without searching the control tree.
            _kausiPalkit(kk) = palkki

            ' Kuukausi-lyhenne
            Dim kkLbl = New Label With {
                .Text = _kuukaudet(kk), .Location = New Point(x, 152),
                .Size = New Size(32, 12), .Font = New Font("Segoe UI", 6.5F),
                .ForeColor = Color.DimGray, .TextAlign = ContentAlignment.MiddleCenter
            }
            kausi.Controls.Add(kkLbl)
            _kausiKkLabelit(kk) = kkLbl

            ' Arvo-label palkin alapuolella
            Dim arvoLbl = New Label With {
                .Text = "", .Location = New Point(x - 8, 168),
                .Size = New Size(48, 22), .Font = New Font("Segoe UI", 6.0F),
                .ForeColor = Color.FromArgb(40, 55, 40),
                .TextAlign = ContentAlignment.MiddleCenter
            }
            kausi.Controls.Add(arvoLbl)
            _kausiArvoLabelit(kk) = arvoLbl

            x += 38
        Next
        ' Kausilegenda
        For Each legenda In {
            (Color.FromArgb(40, 140, 70), "Hyvä ≥ 85 %", 18, 78),
            (Color.FromArgb(40, 55, 40), "65–85 %", 116, 58),
            (Color.FromArgb(160, 120, 0), "50–65 %", 194, 58),
            (Color.FromArgb(180, 50, 50), "Heikko < 50 % huipusta", 272, 150)
        }
            kausi.Controls.Add(New Panel With {.Location = New Point(legenda.Item3, 198),
                                                .Size = New Size(12, 8), .BackColor = legenda.Item1})
            kausi.Controls.Add(New Label With {.Text = legenda.Item2,
                .Location = New Point(legenda.Item3 + 16, 194),
                .Size = New Size(legenda.Item4, 12),
                .Font = New Font("Segoe UI", 6.5F), .ForeColor = Color.DimGray})
        Next

        ' ---- Indeksit: tila vuoden lopussa ----
        Dim tilaBox = New GroupBox With {
            .Text = "Tila vuoden lopussa",
            .Location = New Point(8, 610), .Size = New Size(494, 110),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        Dim yIndeks = 22
        ' Each tuple is (caption, key, colour). The key only selects which field pair receives the
        ' created progress bar and value label; the colour item is not read in this loop.
        For Each ind In {("Maine-indeksi", "maine", Color.FromArgb(200, 180, 240)),
                          ("Hygieniaindeksi", "hygienia", Color.FromArgb(180, 220, 190)),
                          ("Henkilöstön viihtyvyys", "viihtyisyys", Color.FromArgb(200, 220, 240))}
            Dim indLbl = New Label With {
                .Text = ind.Item1 & ":", .Location = New Point(12, yIndeks),
                .Size = New Size(155, 14), .Font = New Font("Segoe UI", 8)
            }
            ' Starts at 70 out of 100. The fill step overwrites it only when the year's last month
            ' exists in the history, so otherwise this placeholder stays on screen.
            Dim indPrg = New ProgressBar With {
                .Location = New Point(170, yIndeks), .Size = New Size(220, 12),
                .Minimum = 0, .Maximum = 100, .Value = 70
            }
            Dim indArvo = New Label With {
                .Location = New Point(398, yIndeks),
                .Size = New Size(70, 14), .Font = New Font("Segoe UI", 8, FontStyle.Bold),
                .Text = "70 / 100"
            }
            tilaBox.Controls.AddRange({indLbl, indPrg, indArvo})
            ' Tallennetaan kontrollit kenttiin
            Select Case ind.Item2
                Case "maine" : prgMaine = indPrg : lblMaineArvo = indArvo
                Case "hygienia" : prgHygienia = indPrg : lblHygieniaArvo = indArvo
                Case "viihtyisyys" : prgViihtyisyys = indPrg : lblViihtyisyysArvo = indArvo
            End Select
            yIndeks += 26
        Next

        vasenPalsta.Controls.AddRange({pnlPL, kausi, tilaBox})
        Controls.Add(vasenPalsta)

        ' ---- OIKEA PALSTA: Trendit + Huomiot ----
        Dim oikeaPalsta = New Panel With {
            .Location = New Point(528, 95), .Size = New Size(552, 720),
            .BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle
        }
        ' The right column is white with a border. Its sections are group boxes stacked at fixed y
        ' offsets of 48, 238 and 368.
        Dim trOt = New Panel With {.Dock = DockStyle.Top, .Height = 38,
                                    .BackColor = Color.FromArgb(40, 55, 40)}
        trOt.Controls.Add(New Label With {
            .Text = "5-vuotistrendit ja analyysi",
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .ForeColor = Color.White, .AutoSize = True,
            .Location = New Point(12, 9)
        })
        oikeaPalsta.Controls.Add(trOt)

        ' Trendiviiva: pisteet vuodelle 1–5
        Dim trendiBox = New GroupBox With {
            .Text = "Käyttökate vuosittain (€)",
            .Location = New Point(12, 48), .Size = New Size(524, 180),
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Bold)
        }
        ' Nollaviiva
        Dim nollaLbl = New Label With {.Text = "0",
                                        .Location = New Point(6, 130),
                                        .Size = New Size(20, 12),
                                        .Font = New Font("Segoe UI", 7),
                                        .ForeColor = Color.DimGray}
        ' One-pixel zero baseline for the trend chart. PaivitaTrendiviiva moves it vertically to
        ' match the data's scale, so its y here is only a starting point.
        Dim nollaViiva = New Label With {.Location = New Point(28, 136),
                                          .Size = New Size(488, 1),
                                          .BackColor = Color.FromArgb(180, 180, 180),
                                          .BorderStyle = BorderStyle.None}
        trendiBox.Controls.AddRange({nollaLbl, nollaViiva})
        ' Kept in fields because PaivitaTrendiviiva repositions this line and its "0" label.
        _trendiNollaViiva = nollaViiva
        _trendiNollaLbl = nollaLbl

        For v = 1 To 5
            ' One bar per year at 100 px intervals. Its height and top are set from the year's
            ' EBITDA. The Tag is set, but the bar itself is reached through _trendiPisteet.
            Dim piste = New Panel With {
                .Location = New Point(22 + (v - 1) * 100, 120),
                .Size = New Size(28, 16), .BackColor = Color.FromArgb(40, 55, 40),
                .Tag = "trendi_" & v
            }
            Dim lblVuosiNro = New Label With {
                .Text = "V" & v, .Location = New Point(24 + (v - 1) * 100, 140),
                .Size = New Size(24, 12), .Font = New Font("Segoe UI", 7),
                .ForeColor = Color.DimGray, .TextAlign = ContentAlignment.MiddleCenter
            }
            ' The value label under each trend bar. Its Tag "trendiarvo_" & year is how
            ' PaivitaTrendiviiva finds it among the group box's labels.
            Dim vArvo = New Label With {
                .Text = "—", .Location = New Point(14 + (v - 1) * 100, 155),
                .Size = New Size(44, 12), .Font = New Font("Segoe UI", 6.5F),
                .ForeColor = Color.FromArgb(40, 55, 40),
                .TextAlign = ContentAlignment.MiddleCenter,
                .Tag = "trendiarvo_" & v
            }
            trendiBox.Controls.AddRange({piste, lblVuosiNro, vArvo})
            ' Stores the bar at index v − 1 (0–4) so that PaivitaTrendiviiva can address it by
            ' year.
            If v <= 5 Then ReDim Preserve _trendiPisteet(4) : _trendiPisteet(v - 1) = piste
        Next
        oikeaPalsta.Controls.Add(trendiBox)

        ' Vertailu edelliseen vuoteen
        Dim vertailu = New GroupBox With {
            .Text = "Vertailu edelliseen vuoteen",
            .Location = New Point(12, 238), .Size = New Size(524, 120),
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Bold)
        }
        Dim vY = 20
        ' Each tuple is (caption, tag). The tags are matched by AsetaVertailuArvo and
        ' AsetaVertailuMuutos, which search for labels inside group boxes inside the form's direct
        ' child panels, so these labels must stay at that depth.
        For Each verts In {
            ("Liikevaihto", "lv_muutos"), ("Myyntikate", "kate_muutos"),
            ("Käyttökate", "tulos_muutos"), ("Asiakasmäärä / kk", "as_muutos")
        }
            Dim verL = New Label With {.Text = verts.Item1, .Location = New Point(12, vY),
                                        .Size = New Size(160, 16), .Font = New Font("Segoe UI", 8)}
            Dim verA = New Label With {.Text = "—", .Location = New Point(180, vY),
                                        .Size = New Size(140, 16), .Font = New Font("Segoe UI", 8, FontStyle.Bold),
                                        .Tag = verts.Item2}
            vertailu.Controls.AddRange({verL, verA})
            vY += 22
        Next
        oikeaPalsta.Controls.Add(vertailu)

        ' Analyysi ja Huomiot
        Dim huomBox = New GroupBox With {
            .Text = "Analyysi ja huomiot",
            .Location = New Point(12, 368), .Size = New Size(524, 340),
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Bold)
        }
        ' A read-only, borderless multiline TextBox instead of a Label, so long note text can
        ' scroll vertically. LaskeHuomiot supplies its text.
        lblHuomiotTeksti = New TextBox With {
            .Location = New Point(12, 22), .Size = New Size(498, 308),
            .Font = New Font("Segoe UI", 8.5F), .ForeColor = Color.FromArgb(40, 40, 60),
            .BackColor = Color.White, .BorderStyle = BorderStyle.None,
            .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
            .TabStop = False, .Text = ""
        }
        huomBox.Controls.Add(lblHuomiotTeksti)
        oikeaPalsta.Controls.Add(huomBox)
        Controls.Add(oikeaPalsta)

        ' ---- NÄPPÄIMET ----
        Dim napPan = New Panel With {.Dock = DockStyle.Bottom, .Height = 58,
                                      .BackColor = Color.FromArgb(40, 55, 40)}
        btnLopeta = New Button With {
            .Text = "Lopeta simulaatio", .Size = New Size(160, 36),
            .Location = New Point(10, 11),
            .BackColor = Color.FromArgb(100, 60, 60), .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9)
        }
        AddHandler btnLopeta.Click, AddressOf BtnLopeta_Click

        ' In years 1–4 the button continues to the next year; in year 5 it leads to the final
        ' analysis. BtnJatka_Click makes the same choice with its _vuosi >= 5 test.
        Dim jatkaTeksti = If(_vuosi < 5, $"Jatka vuoteen {_vuosi + 1} →", "Loppuanalyysi →")
        btnJatka = New Button With {
            .Text = jatkaTeksti, .Size = New Size(200, 36),
            .Location = New Point(885, 11),
            .BackColor = Color.FromArgb(40, 120, 65), .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }
        AddHandler btnJatka.Click, AddressOf BtnJatka_Click

        ' Tuloskortit (Balanced Scorecard) -avausnappi
        Dim btnBSC = New Button With {
            .Text = "📊 Tuloskortit (BSC)…", .Size = New Size(190, 36),
            .Location = New Point(190, 11),
            .BackColor = Color.FromArgb(40, 60, 110), .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        AddHandler btnBSC.Click, AddressOf BtnBSC_Click

        ' Tallenna peli -nappi: pelaaja voi tallentaa pelin itse valitsemallaan nimellä.
        Dim btnTallenna = New Button With {
            .Text = "Tallenna peli…", .Size = New Size(140, 36),
            .Location = New Point(390, 11),
            .BackColor = Color.FromArgb(55, 70, 95), .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9)
        }
        AddHandler btnTallenna.Click, AddressOf BtnTallennaNimella_Click

        napPan.Controls.AddRange({btnLopeta, btnBSC, btnTallenna, btnJatka})
        Controls.Add(napPan)
    End Sub

    ''' <summary>
    ''' Builds a bordered card with a small caption and a large value label inside the given parent
    ''' panel. It returns the value label, so the caller can set the text and colour without keeping
    ''' the card panel.
    ''' </summary>
    Private Function AlustaKorttiKentta(parent As Panel, otsikko As String,
                                          x As Integer, y As Integer,
                                          taustaVari As Color, tekstiVari As Color) As Label
        Dim pnl = New Panel With {
            .Location = New Point(x, y), .Size = New Size(155, 68),
            .BackColor = taustaVari, .BorderStyle = BorderStyle.FixedSingle
        }
        pnl.Controls.Add(New Label With {
            .Text = otsikko, .Location = New Point(8, 6),
            .Size = New Size(140, 14), .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.DimGray
        })
        Dim arvoLbl = New Label With {
            .Text = "—", .Location = New Point(8, 24),
            .Size = New Size(140, 32), .Font = New Font("Segoe UI", 13, FontStyle.Bold),
            .ForeColor = tekstiVari
        }
        pnl.Controls.Add(arvoLbl)
        parent.Controls.Add(pnl)
        Return arvoLbl
    End Function

    ' ============================================================
    '  TÄYTTÖ DATALLA
    ' ============================================================
    Private Sub TaytelomakeVuosiDatalla()
        ' The year's aggregate figures, keyed by name (LVVuosi, KateVuosi, KulutVuosi, TulosVuosi,
        ' PoistotVuosi and optional extra keys). LaskeHuomiot reuses them, and the comparison with
        ' the previous year starts from them.
        Dim vuosiData = CalcEngine.LaskeVuosiYhteenveto(_peli.KuukausiHistoria, _vuosi)

        ' PL-rivit
        AsetaPLArvo("lv", vuosiData("LVVuosi").ToString("N0") & " €")
        AsetaPLArvo("kate", vuosiData("KateVuosi").ToString("N0") & " €")
        ' The margin percentage is guarded against zero revenue. For example, revenue 500 000 and
        ' margin 330 000 give 66.0 %, and revenue 0 gives 0.
        Dim katePros = If(vuosiData("LVVuosi") > 0, vuosiData("KateVuosi") / vuosiData("LVVuosi") * 100, 0)
        AsetaPLArvo("katepros", katePros.ToString("N1") & " %")

        ' Kulut: eritellään PL-kulut
        Dim kiinteät = CalcEngine.LaskeKiinteätKulut(_peli.Perustiedot, -1)
        Dim kulutVuosi = vuosiData("KulutVuosi")
        ' If the history yields no positive cost total, the total falls back to twelve times the
        ' monthly fixed costs, so the cost rows never show a zero or negative total.
        If kulutVuosi <= 0 Then kulutVuosi = kiinteät("Yhteensa") * 12
        ' Annual sum of the fixed-cost rows shown below. It is subtracted from the total to get
        ' the variable-cost row.
        Dim kiinteätVuodessa = (_peli.Perustiedot.Vuokra + kiinteät("PalkatYhteensa") +
                                 kiinteät("Tuntityontekijat") + _peli.Perustiedot.YEL +
                                 kiinteät("LainaYhteensa") + kiinteät("EnergiaMuut") +
                                 kiinteät("Omavalvonta")) * 12

        AsetaPLArvo("kulut", kulutVuosi.ToString("N0") & " €")
        AsetaPLArvo("vuokra", (_peli.Perustiedot.Vuokra * 12).ToString("N0") & " €")
        AsetaPLArvo("palkat", (kiinteät("PalkatYhteensa") * 12).ToString("N0") & " €")
        AsetaPLArvo("tuntityo", (kiinteät("Tuntityontekijat") * 12).ToString("N0") & " €")
        AsetaPLArvo("yel", (_peli.Perustiedot.YEL * 12).ToString("N0") & " €")
        AsetaPLArvo("laina", (kiinteät("LainaYhteensa") * 12).ToString("N0") & " €")
        AsetaPLArvo("muut", (kiinteät("EnergiaMuut") * 12).ToString("N0") & " €")
        AsetaPLArvo("omav", (kiinteät("Omavalvonta") * 12).ToString("N0") & " €")
        ' Variable costs are the remainder after fixed costs, floored at zero. For example, a
        ' total of 420 000 with fixed costs of 300 000 gives 120 000; a total below the fixed
        ' costs shows 0.
        AsetaPLArvo("muuttuvat", Math.Max(0, kulutVuosi - kiinteätVuodessa).ToString("N0") & " €")

        ' v1.10: Käyttökatteen (EBITDA) jälkeen näytetään vuoden poistot ja liikevoitto (EBIT).
        Dim tulosVuosi = vuosiData("TulosVuosi")
        Dim poistotVuosi = vuosiData("PoistotVuosi")
        ' EBIT = EBITDA − depreciation. For example, 50 000 − 12 000 = 38 000; with revenue 400
        ' 000, the EBIT margin is 9.5 %.
        Dim liLaskemisenJälkeen = tulosVuosi - poistotVuosi
        Dim liPros = If(vuosiData("LVVuosi") > 0, liLaskemisenJälkeen / vuosiData("LVVuosi") * 100, 0)
        ' Poistot-rivin arvo näytetään miinusmerkillisenä.
        AsetaPLArvo("poistot", If(poistotVuosi > 0, "−" & poistotVuosi.ToString("N0") & " €", "0 €"))

        ' The EBITDA, EBIT and EBIT-margin rows also get a sign and a colour, so the code looks up
        ' the label itself instead of using AsetaPLArvo, which sets only text.
        Dim liLbl = HaePLLabel("liikevoitto")
        If liLbl IsNot Nothing Then
            liLbl.Text = If(liLaskemisenJälkeen >= 0, "+", "") & liLaskemisenJälkeen.ToString("N0") & " €"
            liLbl.ForeColor = If(liLaskemisenJälkeen >= 0, Color.FromArgb(20, 100, 50), Color.FromArgb(160, 30, 30))
        End If

        Dim tuLbl = HaePLLabel("tulos")
        If tuLbl IsNot Nothing Then
            tuLbl.Text = If(tulosVuosi >= 0, "+", "") & tulosVuosi.ToString("N0") & " €"
            tuLbl.ForeColor = If(tulosVuosi >= 0, Color.FromArgb(20, 100, 50), Color.FromArgb(160, 30, 30))
        End If

        Dim liProsLbl = HaePLLabel("liikevpros")
        If liProsLbl IsNot Nothing Then
            liProsLbl.Text = liPros.ToString("N1") & " %"
            ' Three bands: 10 % or more is green, 0–10 % is amber and below 0 is red. The 9.5 %
            ' example above shows amber.
            liProsLbl.ForeColor = If(liPros >= 10, Color.FromArgb(20, 100, 50),
                                  If(liPros >= 0, Color.FromArgb(140, 90, 0), Color.FromArgb(160, 30, 30)))
        End If

        ' Korttikentät
        lblLVVuosi.Text = (vuosiData("LVVuosi") / 1000).ToString("N0") & " k€"
        lblKateVuosi.Text = (vuosiData("KateVuosi") / 1000).ToString("N0") & " k€"
        lblTulosVuosi.Text = If(tulosVuosi >= 0, "+", "") & (tulosVuosi / 1000).ToString("N0") & " k€"
        lblTulosVuosi.ForeColor = If(tulosVuosi >= 0, Color.FromArgb(60, 20, 120), Color.FromArgb(160, 30, 30))

        ' Kausikaaviodata
        Dim kkLv(11) As Double
        Dim maxLv As Double = 0
        For kk = 1 To 12
            ' History index for month kk of the shown year. For year 2, month 1 is index 12 and
            ' month 12 is index 23.
            Dim idx = (_vuosi - 1) * 12 + kk - 1
            If idx < _peli.KuukausiHistoria.Length Then
                kkLv(kk - 1) = _peli.KuukausiHistoria(idx).LiikevaihtoBrutto
                If kkLv(kk - 1) > maxLv Then maxLv = kkLv(kk - 1)
            End If
        Next
        For kk = 0 To 11
            ' Each bar is scaled to the best month of the year. For example, with a peak of 40
            ' 000, a month of 30 000 gives ratio 0.75, height CInt(84) = 84 and top 36, coloured
            ' dark green (0.65–0.85 band).
            Dim ratio = If(maxLv > 0, kkLv(kk) / maxLv, 0)
            ' The maximum height is 112 px, a little below the 120 px frame, so even the peak bar
            ' leaves a gap at the top.
            Dim palkinKorkeus = CInt(ratio * 112)
            _kausiPalkit(kk).Size = New Size(30, palkinKorkeus)
            _kausiPalkit(kk).Location = New Point(0, 120 - palkinKorkeus)
            _kausiPalkit(kk).BackColor = If(ratio >= 0.85, Color.FromArgb(40, 140, 70),
                                          If(ratio >= 0.65, Color.FromArgb(40, 55, 40),
                                          If(ratio >= 0.5, Color.FromArgb(160, 120, 0),
                                                           Color.FromArgb(180, 50, 50))))
            _kausiArvoLabelit(kk).Text = (kkLv(kk) / 1000).ToString("N0") & "k"
            ' Kuukausi-labelin väritys
            If kkLv(kk) = maxLv Then
                _kausiKkLabelit(kk).Font = New Font("Segoe UI", 7, FontStyle.Bold)
                _kausiKkLabelit(kk).ForeColor = Color.FromArgb(20, 100, 40)
            ElseIf ratio < 0.5 Then
                _kausiKkLabelit(kk).ForeColor = Color.FromArgb(160, 50, 50)
            End If
        Next

        ' Indeksit vuoden lopusta
        Dim viimeKkIdx = (_vuosi - 1) * 12 + 11
        If viimeKkIdx < _peli.KuukausiHistoria.Length Then
            Dim vk = _peli.KuukausiHistoria(viimeKkIdx)
            AsetaIndeksi(prgMaine, lblMaineArvo, CInt(vk.MaineIndeksi))
            AsetaIndeksi(prgHygienia, lblHygieniaArvo, CInt(vk.HygieniaIndeksi))
            AsetaIndeksi(prgViihtyisyys, lblViihtyisyysArvo, CInt(vk.HenkilostoViihtyisyys))
        End If

        ' Trendiviiva pisteet
        PaivitaTrendiviiva()

        ' Vertailu edelliseen vuoteen
        PaivitaVertailu(vuosiData)

        ' Huomiot
        lblHuomiotTeksti.Text = LaskeHuomiot(vuosiData, tulosVuosi, liPros, katePros)
    End Sub

    ''' <summary>
    ''' Sets a statement row's text by key. An unknown key finds no label and does nothing.
    ''' </summary>
    Private Sub AsetaPLArvo(tag As String, arvo As String)
        Dim lbl = HaePLLabel(tag)
        If lbl IsNot Nothing Then lbl.Text = arvo
    End Sub

    ''' <summary>
    ''' Flattens the row panels' labels and returns the first whose Tag is "pl_" &amp; key, or
    ''' Nothing. Caption labels have no Tag, so only value cells can match.
    ''' </summary>
    Private Function HaePLLabel(tag As String) As Label
        Return pnlPLRivit.Controls.OfType(Of Panel).
               SelectMany(Function(p) p.Controls.OfType(Of Label)).
               FirstOrDefault(Function(l) l.Tag?.ToString() = "pl_" & tag)
    End Function

    ''' <summary>
    ''' Fills one index bar and its text. The bar value is capped at 100, but the label shows the
    ''' raw number. Colour bands are ≥75 green, 55–74 amber and below 55 red.
    ''' </summary>
    Private Sub AsetaIndeksi(prg As ProgressBar, lbl As Label, arvo As Integer)
        If prg Is Nothing OrElse lbl Is Nothing Then Return
        prg.Value = Math.Min(100, arvo)
        lbl.Text = arvo & " / 100"
        lbl.ForeColor = If(arvo >= 75, Color.FromArgb(20, 100, 50),
                        If(arvo >= 55, Color.FromArgb(140, 90, 0), Color.FromArgb(160, 30, 30)))
    End Sub

    ''' <summary>
    ''' Scales the EBITDA bars of years 1 to _vuosi around a moving zero line. Positive years grow
    ''' upward from it and negative years grow downward.
    ''' </summary>
    Private Sub PaivitaTrendiviiva()
        ' Lasketaan kaikki vuodet 1…_vuosi
        Dim maxArvo As Double = 0
        Dim minArvo As Double = 0
        Dim arvot(4) As Double
        For v = 1 To _vuosi
            Dim d = CalcEngine.LaskeVuosiYhteenveto(_peli.KuukausiHistoria, v)
            arvot(v - 1) = d("TulosVuosi")
            maxArvo = Math.Max(maxArvo, d("TulosVuosi"))
            minArvo = Math.Min(minArvo, d("TulosVuosi"))
        Next

        ' Nollaviivan paikka ja skaalaus
        Dim kuvKm = 108 ' käytettävissä oleva korkeus pikseleinä
        ' Total span from the lowest to the highest value, at least 1 to avoid dividing by zero.
        ' With +30 000 and −10 000 the span is 40 000.
        Dim vaihteluvali = Math.Max(1, maxArvo + Math.Abs(minArvo))
        ' The zero line sits below the top margin (22 px) by the positive share of 108 px. In the
        ' example, 22 + CInt(108 × 0.75) = 103.
        Dim nollaY = 22 + CInt(kuvKm * (maxArvo / vaihteluvali))
        ' When every year is 0 or below, the positive share is 0, and this places the zero line
        ' near the bottom at 120 instead of at the top margin.
        If maxArvo + Math.Abs(minArvo) <= 0 Then nollaY = 120

        If _trendiNollaViiva IsNot Nothing Then
            _trendiNollaViiva.Location = New Point(_trendiNollaViiva.Left, nollaY)
            _trendiNollaLbl.Location = New Point(_trendiNollaLbl.Left, nollaY - 6)
        End If

        ' Pisteet
        For v = 0 To 4
            If _trendiPisteet(v) IsNot Nothing Then
                ' Bars for years after the shown year are hidden. Index v is year v + 1.
                _trendiPisteet(v).Visible = v < _vuosi
                If v < _vuosi Then
                    Dim piirre = arvot(v)
                    ' Pixel offset from the zero line. In the example, +30 000 gives yPx 103 − 81
                    ' = 22 (top 22, height 81), and −10 000 gives 103 + 27 = 130 (top 103, height
                    ' 27).
                    Dim yPx = nollaY - CInt(kuvKm * (piirre / vaihteluvali))
                    Dim ylempi = Math.Min(yPx, nollaY)
                    ' A year with exactly zero EBITDA still gets a 2 px sliver so it stays
                    ' visible.
                    Dim korkeus = Math.Max(2, Math.Abs(nollaY - yPx))
                    _trendiPisteet(v).Bounds = New Rectangle(_trendiPisteet(v).Location.X, ylempi, _trendiPisteet(v).Width, korkeus)
                    _trendiPisteet(v).BackColor = If(piirre >= 0, Color.FromArgb(40, 140, 70), Color.FromArgb(180, 50, 50))
                    ' Brought to the front so a bar that reaches the zero line is drawn over it.
                    _trendiPisteet(v).BringToFront()

                    ' Päivitetään arvo-label
                    Dim arvoLbl = _trendiPisteet(v).Parent?.Controls.OfType(Of Label)().
                        FirstOrDefault(Function(l) l.Tag?.ToString() = "trendiarvo_" & (v + 1))
                    If arvoLbl IsNot Nothing Then
                        arvoLbl.Text = If(piirre >= 0, "+", "") & (piirre / 1000).ToString("N0") & "k"
                        arvoLbl.ForeColor = If(piirre >= 0, Color.FromArgb(20, 100, 50), Color.FromArgb(160, 30, 30))
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills the four year-over-year change labels. Year 1 has no previous year, so all four show a
    ''' dash.
    ''' </summary>
    Private Sub PaivitaVertailu(vuosiData As Dictionary(Of String, Double))
        ' Edelliseen vuoteen vertailu
        If _vuosi < 2 Then
            AsetaVertailuArvo("lv_muutos", "— (ensimmäinen vuosi)")
            AsetaVertailuArvo("kate_muutos", "—")
            AsetaVertailuArvo("tulos_muutos", "—")
            AsetaVertailuArvo("as_muutos", "—")
            Return
        End If

        ' Previous year's totals, recomputed from the history.
        Dim edVuosi = CalcEngine.LaskeVuosiYhteenveto(_peli.KuukausiHistoria, _vuosi - 1)
        AsetaVertailuMuutos("lv_muutos", edVuosi("LVVuosi"), vuosiData("LVVuosi"))
        AsetaVertailuMuutos("kate_muutos", edVuosi("KateVuosi"), vuosiData("KateVuosi"))
        AsetaVertailuMuutos("tulos_muutos", edVuosi("TulosVuosi"), vuosiData("TulosVuosi"))

        ' Asiakasmäärä keskimäärin
        Dim nykyAsiakas As Double = 0, edAsiakas As Double = 0
        ' Sums customers per month for both years. Each sum is divided by 12 whatever number of
        ' months was found, so a missing month counts as zero.
        For kk = 1 To 12
            Dim ni = (_vuosi - 1) * 12 + kk - 1
            Dim ei = (_vuosi - 2) * 12 + kk - 1
            If ni < _peli.KuukausiHistoria.Length Then nykyAsiakas += _peli.KuukausiHistoria(ni).AsiakasMaaraKk
            If ei >= 0 AndAlso ei < _peli.KuukausiHistoria.Length Then edAsiakas += _peli.KuukausiHistoria(ei).AsiakasMaaraKk
        Next
        AsetaVertailuMuutos("as_muutos", edAsiakas / 12, nykyAsiakas / 12)
    End Sub

    ''' <summary>
    ''' Percentage change relative to the magnitude of the previous value. A previous value of 0
    ''' shows "—" instead of dividing by zero.
    ''' </summary>
    Private Sub AsetaVertailuMuutos(tag As String, edellinen As Double, nykyinen As Double)
        If edellinen = 0 Then AsetaVertailuArvo(tag, "—") : Return
        ' Dividing by Math.Abs keeps an improvement positive even from a loss. For example, from
        ' −20 000 to −10 000 the change is +50 %; from 100 000 to 92 000 it is −8.0 %.
        Dim muutosPros = (nykyinen - edellinen) / Math.Abs(edellinen) * 100
        Dim teksti = If(muutosPros >= 0, "+", "") & muutosPros.ToString("N1") & "%"
        Dim lbl = Me.Controls.OfType(Of Panel)().
                  SelectMany(Function(p) p.Controls.OfType(Of GroupBox)()).
                  SelectMany(Function(g) g.Controls.OfType(Of Label)()).
                  FirstOrDefault(Function(l) l.Tag?.ToString() = tag)
        If lbl IsNot Nothing Then
            lbl.Text = teksti
            ' Four bands: ≥5 % is green, 0–5 % is dark grey, between −10 % and 0 is amber (so −8.0
            ' % is amber) and −10 % or worse is red.
            lbl.ForeColor = If(muutosPros >= 5, Color.FromArgb(20, 100, 50),
                            If(muutosPros >= 0, Color.FromArgb(40, 40, 40),
                            If(muutosPros > -10, Color.FromArgb(140, 90, 0), Color.FromArgb(160, 30, 30))))
        End If
    End Sub

    ''' <summary>
    ''' Sets plain text on a comparison label found by the same three-level search as
    ''' AsetaVertailuMuutos, without changing its colour.
    ''' </summary>
    Private Sub AsetaVertailuArvo(tag As String, teksti As String)
        Dim lbl = Me.Controls.OfType(Of Panel)().
                  SelectMany(Function(p) p.Controls.OfType(Of GroupBox)()).
                  SelectMany(Function(g) g.Controls.OfType(Of Label)()).
                  FirstOrDefault(Function(l) l.Tag?.ToString() = tag)
        If lbl IsNot Nothing Then lbl.Text = teksti
    End Sub

    ' ============================================================
    '  HUOMIOT
    ' ============================================================
    Private Function LaskeHuomiot(vuosiData As Dictionary(Of String, Double),
                                    tulos As Double, liikevpros As Double,
                                    katePros As Double) As String
        ' Builds the notes text one line per AppendLine. Blank lines separate the sections, and
        ' TrimEnd at the end drops the final newline.
        Dim sc As New StringBuilder

        ' Only a result above zero counts as a profit. A result of exactly 0 takes the loss
        ' branch.
        If tulos > 0 Then
            sc.AppendLine($"✓ Vuosi {_vuosi} päättyi voitollisena (+{tulos / 1000:N0} k€).")
            ' EBIT-margin remarks are added only for profitable years: 10 % or more is called
            ' excellent, 5–10 % is called reasonable, and below 5 % gets no remark.
            If liikevpros >= 10 Then
                sc.AppendLine("  Liikevoittoprosentti " & liikevpros.ToString("N1") & "% on alalla erinomainen (alan keskimääräinen liikevoitto on vain muutama prosentti).")
            ElseIf liikevpros >= 5 Then
                sc.AppendLine("  Liikevoittoprosentti " & liikevpros.ToString("N1") & "% on kohtuullinen — pyri kasvattamaan.")
            End If
        Else
            sc.AppendLine($"⚠ Vuosi {_vuosi} päättyi tappiollisena ({tulos / 1000:N0} k€).")
            sc.AppendLine("  Analysoi mistä kuluista voisi säästää tai miten myyntiä voisi kasvattaa.")
        End If

        ' Investoinnit ja kampanjat (v1.7): näytä johtopäätös investointien kokonaismäärästä
        ' ja poistojen vaikutuksesta tulokseen.
        sc.AppendLine()
        ' Optional keys default to 0 when missing, so the investment line appears only when
        ' investments or depreciation were positive.
        Dim investoinnitVuosi = If(vuosiData.ContainsKey("InvestoinnitVuosi"), vuosiData("InvestoinnitVuosi"), 0.0)
        Dim poistotVuosi = If(vuosiData.ContainsKey("PoistotVuosi"), vuosiData("PoistotVuosi"), 0.0)
        If investoinnitVuosi > 0 OrElse poistotVuosi > 0 Then
            sc.AppendLine($"• Investoinnit ja kampanjat vuonna {_vuosi}: {investoinnitVuosi:N0} € (kassasta). " &
                          $"Poistot {poistotVuosi:N0} € " &
                          "pienensivät liikevoittoa ja omaa pääomaa, mutta eivät kassaa.")
            sc.AppendLine()
        End If

        ' The gross-margin percentage has a gap: 65 % or more is praised, below 58 % is warned
        ' about, and 58–65 % gets no line. For example, 66.0 % is praised.
        If katePros >= 65 Then
            sc.AppendLine("✓ Myyntikateprosentti " & katePros.ToString("N1") & "% — hyvä tuoteryhmärakenne.")
        ElseIf katePros < 58 Then
            sc.AppendLine("⚠ Myyntikateprosentti " & katePros.ToString("N1") & "% on matala. Tarkista raaka-ainekulut ja hinnoittelu.")
        End If

        ' Toimintakielto
        If vuosiData.ContainsKey("ToimintakieltoKk") AndAlso vuosiData("ToimintakieltoKk") > 0 Then
            sc.AppendLine()
            sc.AppendLine($"⛔ Ravintola oli viranomaisen määräämänä suljettuna {vuosiData("ToimintakieltoKk"):N0} kk.")
            sc.AppendLine("  Syynä pitkään jatkunut heikko hygienia. Suljettuna kulut juoksevat ilman myyntiä.")
        End If

        ' Henkilöstömitoitus
        If vuosiData.ContainsKey("MinHenkilostoMitoitus") AndAlso vuosiData("MinHenkilostoMitoitus") < 0.8 Then
            sc.AppendLine()
            sc.AppendLine($"⚠ Henkilöstöä oli pahimmillaan vain {vuosiData("MinHenkilostoMitoitus") * 100:N0} % tarpeesta.")
            sc.AppendLine("  Alimitoitus kuormittaa työntekijöitä: viihtyvyys, hygienia ja palvelu kärsivät.")
        End If

        ' Kotiinkuljetus (v1.13)
        If vuosiData.ContainsKey("KuljetusKuukaudet") AndAlso vuosiData("KuljetusKuukaudet") > 0 Then
            Dim kuljetuksenNetto = vuosiData("KuljetusNetto")
            sc.AppendLine()
            sc.AppendLine($"Kotiinkuljetus {vuosiData("KuljetusKuukaudet"):N0} kk: {vuosiData("KuljetusTilaukset"):N0} tilausta, " &
                          $"myynti {vuosiData("KuljetusLV") / 1000:N0} k€ (alv 0).")
            sc.AppendLine($"  Komissiot {vuosiData("KuljetusKomissio") / 1000:N1} k€, kuljetuksen tulos " &
                          $"{vuosiData("KuljetusTulos") / 1000:N1} k€, salista menetetty kate " &
                          $"{vuosiData("KuljetusSaliMenetysKate") / 1000:N1} k€.")
            ' A net value of exactly zero counts as a positive contribution.
            If kuljetuksenNetto >= 0 Then
                sc.AppendLine($"✓ Nettovaikutus +{kuljetuksenNetto / 1000:N1} k€ — kuljetus toi lisäkatetta.")
            Else
                sc.AppendLine($"⚠ Nettovaikutus {kuljetuksenNetto / 1000:N1} k€ — kuljetus söi enemmän kuin toi.")
                sc.AppendLine("  Tarkista komissio, hinnankorotus, toimituspäivät ja salista siirtyvien osuus.")
            End If
            ' The kitchen-load value is compared against 0.9. Any higher value adds the congestion
            ' warning.
            If vuosiData("KuljetusMaksKuormitus") > 0.9 Then
                sc.AppendLine("⚠ Keittiö ruuhkautui ainakin yhtenä kuukautena — palvelutaso ja maine kärsivät.")
            End If
        End If

        Dim parasKuukausi = If(vuosiData.ContainsKey("ParasKuukausi"), vuosiData("ParasKuukausi"), 0.0)
        Dim heikoinKuukausi = If(vuosiData.ContainsKey("HeikoinKuukausi"), vuosiData("HeikoinKuukausi"), 0.0)
        ' A loss-making weakest month gets the cash-buffer warning instead of the
        ' seasonal-variation check. Otherwise variation is the gap as a share of the best month:
        ' best 20 000 and weakest 10 000 give 50 %, which is above 40 and is reported.
        If parasKuukausi > 0 AndAlso heikoinKuukausi < 0 Then
            sc.AppendLine()
            sc.AppendLine("⚠ Heikoin kuukausi oli tappiollinen. Kassapuskuri on")
            sc.AppendLine("  välttämätön selviytymiseen hiljaisina aikoina.")
        ElseIf parasKuukausi > 0 Then
            Dim vaihtelu = (parasKuukausi - heikoinKuukausi) / Math.Max(1, parasKuukausi) * 100
            If vaihtelu > 40 Then
                sc.AppendLine()
                sc.AppendLine("⚠ Kausivaihtelu on suurta (" & vaihtelu.ToString("N0") & "%). Harkitse erikoistapahtumia hiljaisille kuukausille.")
            End If
        End If

        ' Indeksianalyysi (vuoden viimeinen kuukausi)
        sc.AppendLine()
        ' Same last-month index as the index bars, so the index notes match the bars shown on the
        ' left.
        Dim viimeKkIdx = (_vuosi - 1) * 12 + 11
        If viimeKkIdx < _peli.KuukausiHistoria.Length Then
            Dim vk = _peli.KuukausiHistoria(viimeKkIdx)
            ' The hygiene index has a gap: below 65 gets a warning, 85 or more gets praise, and
            ' 65–84 gets no line.
            If vk.HygieniaIndeksi < 65 Then
                sc.AppendLine("⚠ Hygieniaindeksi on heikko (" & CInt(vk.HygieniaIndeksi) & "/100).")
                sc.AppendLine("  Hygieniariski on korkea — lisää omavalvontabudjettia.")
            ElseIf vk.HygieniaIndeksi >= 85 Then
                sc.AppendLine("✓ Hygienia erinomaisella tasolla — omavalvonta kunnossa.")
            End If
            If vk.HenkilostoViihtyisyys < 55 Then
                sc.AppendLine("⚠ Henkilöstön viihtyvyys heikko — riski avainhenkilön")
                sc.AppendLine("  irtisanoutumiseen ja hygieniatason laskuun.")
            End If
            If vk.MaineIndeksi < 60 Then
                sc.AppendLine("⚠ Maine-indeksi alhainen (" & CInt(vk.MaineIndeksi) & "/100).")
                sc.AppendLine("  Reagoi some-palautteeseen nopeammin.")
            End If
        End If

        ' Vuosikohtaiset huomiot
        sc.AppendLine()
        ' A fixed closing remark for years 1–5. Any other year adds only the blank line above.
        Select Case _vuosi
            Case 1
                sc.AppendLine("• Ensimmäinen vuosi on aina haastavin — tunnettuus")
                sc.AppendLine("  kasvaa hitaasti. Pysytään kurssissa vuodelle 2.")
            Case 2, 3
                sc.AppendLine("• Kanta-asiakaskunta rakentuu nyt. Palvelutaso")
                sc.AppendLine("  ratkaisee kuka palaa — ja kuka ei.")
            Case 4
                sc.AppendLine("• Neljäs vuosi — onko laina pysynyt hallinnassa?")
                sc.AppendLine("  Tarkista lainan saldo ja korkorasitus.")
            Case 5
                sc.AppendLine("• Viimeinen vuosi — tämä ratkaisee kokonaistuloksen.")
                sc.AppendLine("  Sijoita maineeseen ja kanta-asiakkaisiin.")
        End Select

        Return sc.ToString().TrimEnd()
    End Function

    ' ============================================================
    '  BALANCED SCORECARD (tuloskortit) -näkymä
    ' ============================================================
    ''' <summary>
    ''' Avaa Balanced Scorecard -näkymän (tuloskortit).
    ''' </summary>
    Private Sub BtnBSC_Click(sender As Object, e As EventArgs)
        ' Opens the scorecard view for this form's game state and year.
        BalancedScorecardForm.Avaa(Me, _peli, _vuosi, False, True)
    End Sub

    ''' <summary>
    ''' Both branches open the next form with the same game state and then hide this one, so it
    ''' stays alive and the OnFormClosing prompt does not appear for it.
    ''' </summary>
    Private Sub BtnJatka_Click(sender As Object, e As EventArgs)
        If _vuosi >= 5 Then
            ' Viimeisen vuoden jälkeen siirrytään loppuanalyysiin.
            Dim tiivistelma = New LoppuAnalyysiForm(_peli, True)
            tiivistelma.Show()
            Hide()
        Else
            ' Seuraava vuosi: suoraan KuukausiFormiin.
            _peli.AktiivinenVuosi += 1
            _peli.AktiivinenKuukausi = 1
            Dim kuukausiForm = New KuukausiForm(_peli)
            kuukausiForm.Show()
            Hide()
        End If
    End Sub

    Private Sub BtnLopeta_Click(sender As Object, e As EventArgs)
        ' Asks before leaving early. On Yes, the final analysis is opened with the current state
        ' and this window hides.
        If MessageBox.Show("Haluatko lopettaa simulaation kesken?" & vbLf &
                           "Siirry silti loppuanalyysiin?",
                           "Lopeta simulaatio", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            ' The second argument is True only when KassaYhteensa is above 0. The normal end in
            ' BtnJatka_Click always passes True.
            Dim loppuLomake = New LoppuAnalyysiForm(_peli, _peli.KassaYhteensa > 0)
            loppuLomake.Show()
            Hide()
        End If
    End Sub

    ''' <summary>
    ''' Tallentaa pelin käyttäjän valitsemalla nimellä.
    ''' </summary>
    Private Sub BtnTallennaNimella_Click(sender As Object, e As EventArgs)
        ' Saves a record of the current game marked as being in the "vuosi" phase, with a
        ' two-element zero marketing array. The save routine gets this form as its first argument.
        PeliTallennus.TallennaNimella(Me, New PeliTallennusTiedosto With {
            .Peli = _peli,
            .MarkkinointiPutki = {0.0, 0.0},
            .Vaihe = "vuosi"
        })
    End Sub

    ''' <summary>
    ''' Näkyvän vuosiyhteenvetoikkunan sulkeminen kesken simulaation lopettaa ohjelman,
    ''' joten käyttäjältä kysytään vahvistus.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' The confirmation is shown only when a user closes a visible window that has not yet been
        ' confirmed. Hidden instances and closes from other causes pass straight through.
        If e.CloseReason = CloseReason.UserClosing AndAlso Me.Visible AndAlso
           Not _sulkeminenVahvistettu Then
            Dim sulkemisViesti As String =
                "Olet sulkemassa ohjelman kesken simulaation." & vbCrLf & vbCrLf &
                $"Peli ei katoa: vuoden {_vuosi} tilanne on tallessa automaattitallennuksessa. " &
                "Voit jatkaa sitä aloitusikkunan Jatka tallennettua peliä -painikkeella." & vbCrLf & vbCrLf &
                "Jos haluat tallentaa pelin omalla nimellä (esim. palautettavaksi), valitse Ei " &
                "ja paina Tallenna peli… -painiketta." & vbCrLf & vbCrLf &
                "Suljetaanko ohjelma?"
            ' The default button is No, so pressing Enter cancels the close. Answering Yes sets
            ' the flag so that the same close is not asked about a second time.
            If MessageBox.Show(Me, sulkemisViesti, "Suljetaanko RavintolaSimulaatio?",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                e.Cancel = True
            Else
                _sulkeminenVahvistettu = True
            End If
        End If
        ' The base call runs in every case, after e.Cancel may have been set.
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Suljettaessa lopetetaan sovellus, jos näkyviä lomakkeita ei enää ole.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' The base handlers run first. After that, the program may be shut down if this was its
        ' last visible window.
        MyBase.OnFormClosed(e)
        ' Application.Exit-kutsusta lähtevässä sulkemisessa ohitetaan oheistoiminnot.
        If e.CloseReason <> CloseReason.ApplicationExitCall Then
            Sovellus.SuljeJosEiNakyviaLomakkeita(Me)
        End If
    End Sub

End Class
