' Builds and runs the start window entirely in code: a dark left column with logo, four counting
' figures, notices and a continue-saved-game button, and a light right side with five tabs, a
' scrollable content area and a bottom bar. The constructor sets up the form, creates all
' controls, fills the first tab and then starts two timers. One timer advances a progress bar and
' the other counts the four figures up to their targets. The start and continue buttons unlock
' only after the bar reaches 100 and the acknowledgement box is ticked. Starting or continuing
' hides this window and passes control to the location form or to the save helpers.
Option Strict On
Option Explicit On

''' <summary>
''' The form keeps running while hidden after a game starts, so its timers are stopped explicitly
''' before it is hidden and again when it closes.
''' </summary>
Public Class TervetuloForm

#Region "Vakiot"
    ''' <summary>
    ''' Numeric target for the second left-column counter. The counter climbs toward this value in
    ''' steps of 170 000 and then shows LAHTOASETELMAT_TEKSTI instead of the number.
    ''' </summary>
    Const LAHTOASETELMAT As Integer = 10000000
    ''' <summary>
    ''' Final text for the second counter, used in place of the raw number once the count reaches
    ''' LAHTOASETELMAT.
    ''' </summary>
    Const LAHTOASETELMAT_TEKSTI As String = "~10 milj."
#End Region

#Region "Kontrollit"
    ''' <summary>
    ''' The left column is 310 px wide and the right column starts at x = 310 with width 670, so
    ''' together they span 980 px of the 1000 px form.
    ''' </summary>
    Dim pnlVasempi As Panel
    Dim pnlOikea As Panel

    ' Välilehdet
    Dim pnlValilehdet As Panel
    ''' <summary>
    ''' One button per tab, indexed 0–4 in the same order as the Select Case in NaytaValilehti. An
    ''' index only means something if those two orders match.
    ''' </summary>
    Dim _valilehtinapit(0 To 4) As Button
    ''' <summary>
    ''' Written by NaytaValilehti each time a tab is shown.
    ''' </summary>
    Dim _aktiivinenValilehti As Integer = 0
    ''' <summary>
    ''' Holds only the controls of the current tab. NaytaValilehti disposes and clears them before
    ''' building the next tab's content.
    ''' </summary>
    Dim pnlSisalto As Panel

    ' Alapalkki
    Dim btnAloita As Button
    ''' <summary>
    ''' Starts disabled. PaivitaAloitaNappi sets its Enabled state to the same value as btnAloita,
    ''' so both open at the same moment.
    ''' </summary>
    Dim btnJatka As Button
    ''' <summary>
    ''' Shows either the last autosave description or a general hint, chosen once while the controls
    ''' are built.
    ''' </summary>
    Dim lblJatkaInfo As Label
    Dim btnSulje As Button

    ' Animaatio-timerit
    Dim WithEvents tmrAnimaatio As Timer
    ''' <summary>
    ''' Step counter for the count-up timer. LukujenAnimaatioTick increments it on each tick.
    ''' </summary>
    Dim _animaatioVaihe As Integer = 0
    ''' <summary>
    ''' Progress value, from 0 to 100. AnimaatioTick adds 2 per tick and caps it at 100.
    ''' </summary>
    Dim _latausArvo As Integer = 0
    Dim prgLataus As ProgressBar
    Dim lblLatausTeksti As Label
    Dim chkEhdot As CheckBox
    ''' <summary>
    ''' Becomes True only when the progress bar reaches 100. It is one half of the condition that
    ''' unlocks the start and continue buttons.
    ''' </summary>
    Dim _latausValmis As Boolean = False

    ' Lukulista-animaatio
    Dim _lukuLabelit(0 To 3) As Label
    ''' <summary>
    ''' Ticks every 20 ms and drives the four left-column counters. It stops itself once all four
    ''' have reached their targets.
    ''' </summary>
    Dim WithEvents tmrLuvut As Timer
    Dim _lukuVaihe As Integer = 0
    ''' <summary>
    ''' _lukuLabelit, _lukuNykyiset, _lukuTavoitteet and _lukuLoppuTekstit are parallel arrays.
    ''' Index i in each refers to the same counter, 0–3, in the order of the lukulista tuple array
    ''' in AlustaKontrollit.
    ''' </summary>
    Dim _lukuNykyiset(0 To 3) As Integer
    Dim _lukuTavoitteet(0 To 3) As Integer
    Dim _lukuLoppuTekstit(0 To 3) As String  ' Lopullinen teksti (esim. "~10 milj.")
    ''' <summary>
    ''' Kept in a field so the next click on btnJatka can dispose the previous menu and its font
    ''' before building a fresh one.
    ''' </summary>
    Dim _jatkaValikko As ContextMenuStrip
#End Region

    ' =====================================================================
    '  Konstruktori: laukaisee kaiken
    ' =====================================================================
    Public Sub New()
        InitializeComponent()

        ' Estetään skaalauksen tuplaantuminen (150 % -> 225 %)
        AutoScaleMode = AutoScaleMode.None
        ' The order of these calls matters. NaytaValilehti needs pnlSisalto and the tab buttons
        ' that AlustaKontrollit creates. The timers start last, so their first ticks already find
        ' the progress bar, the counters and the start button.
        AlustaLomake()
        AlustaKontrollit()
        NaytaValilehti(0)
        KaynnistyAnimaatio()
    End Sub

    ''' <summary>
    ''' Sets the fixed window frame, size, colours and font of the form.
    ''' </summary>
    Private Sub AlustaLomake()
        Me.Text = "RavintolaSimulaatio 2026"
        ' Icon assignment is delegated to the shared Kuvakkeet helper.
        Kuvakkeet.AsetaIkoni(Me)
        Me.Size = New Size(1000, 780)
        ' With FixedSingle borders and no maximize box, the user cannot resize the window, so the
        ' fixed pixel layout in AlustaKontrollit stays aligned.
        Me.MinimumSize = New Size(900, 560)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.FromArgb(28, 34, 46)
        Me.Font = New Font("Segoe UI", 9.0F)
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        ' Runs after Size and MinimumSize are set, so the helper receives the form with its final
        ' dimensions.
        Sovellus.SovitaNaytolle(Me, True)
    End Sub

    ''' <summary>
    ''' Creates every permanent control of both columns with absolute pixel positions. The right
    ''' column stacks as follows: title bar 0–64, tab row 64–108, content 108–678, bottom bar
    ''' 678–750. A height change in one band requires moving the bands below it.
    ''' </summary>
    Private Sub AlustaKontrollit()
        ' ==========================================================
        '  VASEN PYSTYPALKKI (tummanvihreä-harmaa)
        ' ==========================================================
        pnlVasempi = New Panel With {
            .Location = New Point(0, 0),
            .Size = New Size(310, 750),
            .BackColor = Color.FromArgb(22, 27, 38)
        }

        ' === Logo (kuva + teksti) ===
        Dim pnlLogo As New Panel With {
            .Location = New Point(30, 40),
            .Size = New Size(250, 120),
            .BackColor = Color.Transparent
        }
        ' The picture box sits at the logo panel's origin, and the text labels start at x = 66 to
        ' its right.
        Dim picLogo As New PictureBox With {
            .Location = New Point(0, 0),
            .Size = New Size(62, 82),
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.Transparent
        }
        Dim logoKuva As Image = LataaLogo()
        picLogo.Image = logoKuva
        ' When no logo image could be loaded, a green block fills the picture box area so the logo
        ' layout keeps its shape.
        If logoKuva Is Nothing Then picLogo.BackColor = Color.FromArgb(40, 130, 80)
        Dim lblLogoTeksti As New Label With {
            .Text = "Ravintola" & vbLf & "Simulaatio",
            .Location = New Point(66, 4),
            .Size = New Size(180, 68),
            .Font = New Font("Segoe UI", 16.0F, FontStyle.Bold),
            .ForeColor = Color.White,
            .BackColor = Color.Transparent
        }
        Dim lblLogo2026 As New Label With {
            .Text = "2026",
            .Location = New Point(66, 72),
            .AutoSize = True,
            .Font = New Font("Segoe UI", 13.0F),
            .ForeColor = Color.FromArgb(40, 160, 90),
            .BackColor = Color.Transparent
        }
        ' Logo parts go into their own transparent sub-panel, so the whole logo can be moved by
        ' changing only pnlLogo.Location.
        pnlLogo.Controls.AddRange({picLogo, lblLogoTeksti, lblLogo2026})
        pnlVasempi.Controls.Add(pnlLogo)

        ' === Kuvausteksti ===
        Dim lblKuvaus As New Label With {
            .Text = "Opi ravintolan perustaminen" & vbLf & "tekemällä — ilman oikeaa riskiä",
            .Location = New Point(30, 155),
            .Size = New Size(250, 34),
            .Font = New Font("Segoe UI", 9.5F),
            .ForeColor = Color.FromArgb(140, 160, 180),
            .BackColor = Color.Transparent
        }
        pnlVasempi.Controls.Add(lblKuvaus)

        ' === Copyright + verkkotunnus ===
        Dim lblFooter As New Label With {
            .Text = My.Application.Info.Copyright & " · kotisivu.example",
            .Location = New Point(30, 197),
            .Size = New Size(270, 16),
            .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.FromArgb(110, 128, 145),
            .BackColor = Color.Transparent
        }
        pnlVasempi.Controls.Add(lblFooter)

        ' === Vaakaviiva ===
        Dim pnlViiva As New Label With {
            .Location = New Point(30, 215),
            .Size = New Size(250, 1),
            .BackColor = Color.FromArgb(45, 55, 70)
        }
        ' A one-pixel-high Label with a background colour serves as the separator line.
        pnlVasempi.Controls.Add(pnlViiva)

        ' === Lukulista (4 kpl) ===
        Dim lukulista = {
            ("60", 60, "kuukausipäätöstä per peli", Color.FromArgb(40, 160, 90)),
            (LAHTOASETELMAT_TEKSTI, LAHTOASETELMAT, "erilaista aloitusyhdistelmää", Color.FromArgb(80, 130, 220)),
            ("7", 7, "vaihetta sijainnista loppuanalyysiin", Color.FromArgb(180, 130, 40)),
            ("100", 100, "pistettä loppuanalyysissa", Color.FromArgb(180, 70, 70))
        }
        ' The four figure panels start at y = 232 and step by 58 px, giving tops at 232, 290, 348
        ' and 406. The last one ends at 458, above the notice label at 472.
        Dim y As Integer = 232
        ' Each tuple holds (final display text, numeric target, caption, colour). The loop copies
        ' them into the parallel animation arrays.
        For i As Integer = 0 To 3
            Dim pnlLuku As New Panel With {
                .Location = New Point(30, y),
                .Size = New Size(250, 52),
                .BackColor = Color.Transparent
            }
            ' Value labels start at "0" and are updated only by LukujenAnimaatioTick. Tag keeps
            ' the target as a string.
            Dim lblArvo As New Label With {
                .Text = "0",
                .Location = New Point(0, -2),
                .Size = New Size(250, 38),
                .Font = New Font("Segoe UI", 20.0F, FontStyle.Bold),
                .ForeColor = lukulista(i).Item4,
                .BackColor = Color.Transparent,
                .Tag = lukulista(i).Item2.ToString()  ' lopullinen arvo
            }
            Dim lblSelite As New Label With {
                .Text = lukulista(i).Item3,
                .Location = New Point(0, 36),
                .Size = New Size(250, 16),
                .Font = New Font("Segoe UI", 8.0F),
                .ForeColor = Color.FromArgb(120, 140, 160),
                .BackColor = Color.Transparent
            }
            pnlLuku.Controls.AddRange({lblArvo, lblSelite})
            pnlVasempi.Controls.Add(pnlLuku)

            ' Tallennetaan lukuanimaatiolle
            _lukuLabelit(i) = lblArvo
            ' Every counter restarts from zero, so the animation always counts up from 0 to the
            ' tuple's numeric target.
            _lukuNykyiset(i) = 0
            _lukuTavoitteet(i) = lukulista(i).Item2
            ' Item1 replaces the number once the target is reached. For the second counter this
            ' gives the short text form instead of the full figure.
            _lukuLoppuTekstit(i) = lukulista(i).Item1

            ' The 58 px step is the 52 px panel height plus a 6 px gap.
            y += 58
        Next

        ' === Versioteksti ===
        Dim lblVersio As New Label With {
            .Text = "v" & PeliTallennus.OHJELMAVERSIO & " · VB.NET · WinForms · Ei ulkoisia riippuvuuksia",
            .Location = New Point(30, 572),
            .Size = New Size(250, 16),
            .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.FromArgb(70, 85, 100),
            .BackColor = Color.Transparent
        }
        ' The notice label is placed at y = 472, above the version label at 572, even though it is
        ' added to the panel first.
        Dim lblOiva As New Label With {
            .Text = "Simuloitu omavalvonnan seuranta — ei virallinen Oiva-raportti." &
                    " Oiva on Ruokaviraston koordinoima valtakunnallinen elintarvikevalvonnan julkistamisjärjestelmä. " &
                    "Tämä ohjelma ei ole yhteydessä siihen eivätkä viranomaiset ole mukana sen kehityksessä.",
            .Location = New Point(30, 472),
            .Size = New Size(250, 90),
            .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.FromArgb(120, 135, 150),
            .BackColor = Color.Transparent
        }
        pnlVasempi.Controls.Add(lblOiva)
        pnlVasempi.Controls.Add(lblVersio)
        Dim lblKotisivu As New Label With {
            .Text = "Uusin versio: www.kotisivu.example",
            .Location = New Point(30, 590),
            .Size = New Size(250, 16),
            .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.FromArgb(110, 128, 145),
            .BackColor = Color.Transparent
        }
        pnlVasempi.Controls.Add(lblKotisivu)

        ' === Jatka tallennettua peliä ===
        btnJatka = New Button With {
            .Text = "↻  Jatka tallennettua peliä",
            .Location = New Point(30, 612), .Size = New Size(250, 38),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(34, 42, 58),
            .ForeColor = Color.FromArgb(120, 130, 145),
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold),
            .Cursor = Cursors.Hand,
            .Enabled = False
        }
        btnJatka.FlatAppearance.BorderColor = Color.FromArgb(70, 85, 105)
        AddHandler btnJatka.Click, AddressOf BtnJatka_Click

        ' The info label sits directly under btnJatka, at 654 for a button that ends at 650.
        lblJatkaInfo = New Label With {
            .Location = New Point(30, 654), .Size = New Size(250, 48),
            .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.FromArgb(120, 135, 150), .BackColor = Color.Transparent
        }
        ' A Nothing result from AutomaattiKuvaus selects the general explanatory text. Any other
        ' value is shown after "Viimeisin: ".
        Dim auto As String = PeliTallennus.AutomaattiKuvaus()
        lblJatkaInfo.Text = If(auto Is Nothing,
            "Peli tallentuu automaattisesti joka kuukauden jälkeen. Voit avata myös itse tallentamasi .rsim-tiedoston.",
            "Viimeisin: " & auto)

        pnlVasempi.Controls.AddRange({btnJatka, lblJatkaInfo})

        Me.Controls.Add(pnlVasempi)

        ' ==========================================================
        '  OIKEA SISÄLTÖPALKKI (valkoinen sisältö)
        ' ==========================================================
        pnlOikea = New Panel With {
            .Location = New Point(310, 0),
            .Size = New Size(670, 750),
            .BackColor = Color.FromArgb(248, 248, 246)
        }

        ' === Välilehtipalkki ===
        Dim pnlTabBar As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 64,
            .BackColor = Color.White
        }

        ' Otsikko
        Dim lblOtsikko As New Label With {
            .Text = "Tervetuloa",
            .Location = New Point(28, 12),
            .AutoSize = True,
            .Font = New Font("Segoe UI", 18.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(28, 34, 46)
        }
        ' The subtitle sits 30 px from the top of the title, inside the 64 px white header strip.
        Dim lblAlaotsikko As New Label With {
            .Text = "5-vuotinen ravintolan johtamis- ja perustamissimulaatio",
            .Location = New Point(30, 42),
            .AutoSize = True,
            .Font = New Font("Segoe UI", 9.0F),
            .ForeColor = Color.FromArgb(100, 110, 120)
        }
        pnlTabBar.Controls.AddRange({lblOtsikko, lblAlaotsikko})
        ' pnlTabBar is docked to the top at 64 px. The tab row below is positioned explicitly at y
        ' = 64 to line up with it.
        pnlOikea.Controls.Add(pnlTabBar)


        ' === Välilehtipalkkirivi ===
        pnlValilehdet = New Panel With {
            .Location = New Point(0, 64),
            .Size = New Size(670, 44),
            .BackColor = Color.White
        }
        ' Alaviiva
        Dim pnlAlaviiva As New Label With {
            .Location = New Point(0, 43),
            .Size = New Size(670, 1),
            .BackColor = Color.FromArgb(230, 230, 225)
        }
        ' The 1 px grey label at y = 43 draws the bottom edge of the 44 px tab row.
        pnlValilehdet.Controls.Add(pnlAlaviiva)
        ' Välilehtinapit
        Dim valilehtinimet = {"Yleiskatsaus", "Pelin kulku", "Kenelle?", "Miksi pelata?", "Uutta v1.16.4"}
        ' Tab buttons are 120 px wide and step by 128 px from x = 20, giving 20, 148, 276, 404 and
        ' 532. The last one ends at 652, inside the 670 px row.
        Dim xPos As Integer = 20
        For i As Integer = 0 To 4
            ' Tag stores the button's own tab index, and the click handler reads it from there.
            Dim btn As New Button With {
                .Text = valilehtinimet(i), .Location = New Point(xPos, 8),
                .Size = New Size(120, 30), .FlatStyle = FlatStyle.Flat,
                .Font = New Font("Segoe UI", 9.0F),
                .BackColor = Color.Transparent,
                .ForeColor = Color.FromArgb(100, 110, 120),
                .Cursor = Cursors.Hand,
                .Tag = i
            }
            ' With a zero flat border, the only visual cue for the active tab is the bold, darker
            ' font that NaytaValilehti applies.
            btn.FlatAppearance.BorderSize = 0
            btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(240, 240, 238)
            ' The index is read from the clicked button's Tag at click time, so the handler does
            ' not depend on the loop variable i after the loop ends.
            AddHandler btn.Click, Sub(s, e) NaytaValilehti(CInt(CType(s, Button).Tag))
            pnlValilehdet.Controls.Add(btn)
            _valilehtinapit(i) = btn
            xPos += 128
        Next
        ' The tab row is added after the docked header, but its explicit Location places it, not
        ' the docking order.
        pnlOikea.Controls.Add(pnlValilehdet)

        ' === Sisältöpaneli ===
        pnlSisalto = New Panel With {
            .Location = New Point(0, 108),
            .Size = New Size(670, 570),
            .BackColor = Color.FromArgb(248, 248, 246),
            .AutoScroll = True
        }
        ' AutoScroll lets tabs whose content is taller than 570 px scroll. The news tab and the
        ' game-flow tab both exceed that height.
        pnlOikea.Controls.Add(pnlSisalto)

        ' === Alapalkki ===
        Dim pnlAlabar As New Panel With {
            .Location = New Point(0, 678),
            .Size = New Size(670, 72),
            .BackColor = Color.White
        }
        ' Yläviiva
        Dim pnlAlaviiva2 As New Label With {
            .Location = New Point(0, 0),
            .Size = New Size(670, 1),
            .BackColor = Color.FromArgb(225, 225, 220)
        }
        pnlAlabar.Controls.Add(pnlAlaviiva2)

        ' Latauspalkki
        prgLataus = New ProgressBar With {
            .Location = New Point(24, 14), .Size = New Size(300, 6),
            .Minimum = 0, .Maximum = 100, .Value = 0,
            .Style = ProgressBarStyle.Continuous
        }
        ' Shows the loading stage text. AnimaatioTick rewrites it as the progress value crosses
        ' each 20-point band.
        lblLatausTeksti = New Label With {
            .Location = New Point(24, 24), .Size = New Size(300, 14),
            .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.FromArgb(140, 150, 160),
            .Text = "Valmistellaan simulaatiota..."
        }
        pnlAlabar.Controls.AddRange({prgLataus, lblLatausTeksti})

        ' Ehtojen kuittaus
        chkEhdot = New CheckBox With {
            .Text = "Ymmärrän, että tämä on opetussimulaatio",
            .Location = New Point(24, 44), .Size = New Size(260, 20),
            .Font = New Font("Segoe UI", 8.0F),
            .ForeColor = Color.FromArgb(60, 70, 80),
            .Cursor = Cursors.Hand
        }
        ' Every tick or untick recomputes the start-button state. The box alone is not enough:
        ' loading must also be finished.
        AddHandler chkEhdot.CheckedChanged, Sub(s, e) PaivitaAloitaNappi()
        ' "Lue käyttöehdot" -linkki checkboxin rivissä, aloita-napin viereen
        Dim lnkEhdot As New LinkLabel With {
            .Text = "Lue käyttöehdot",
            .Location = New Point(288, 47),
            .AutoSize = True,
            .Font = New Font("Segoe UI", 8.0F)
        }
        ' Opens the terms view through Vastuunrajaus with this form passed as the argument.
        AddHandler lnkEhdot.LinkClicked, Sub(s, e) Vastuunrajaus.Nayta(Me)
        pnlAlabar.Controls.AddRange({chkEhdot, lnkEhdot})

        ' Sulje-painike
        btnSulje = New Button With {
            .Text = "Sulje",
            .Location = New Point(410, 18), .Size = New Size(90, 36),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(240, 240, 238),
            .ForeColor = Color.FromArgb(80, 90, 100),
            .Font = New Font("Segoe UI", 9.0F),
            .Cursor = Cursors.Hand
        }
        btnSulje.FlatAppearance.BorderColor = Color.FromArgb(210, 210, 205)
        btnSulje.FlatAppearance.BorderSize = 1
        ' Application.Exit closes all open forms. OnFormClosed then sees
        ' CloseReason.ApplicationExitCall and skips its own shutdown check.
        AddHandler btnSulje.Click, Sub(s, e) System.Windows.Forms.Application.Exit()

        ' Aloita-painike
        btnAloita = New Button With {
            .Text = "Aloita simulaatio  →",
            .Location = New Point(512, 18), .Size = New Size(126, 36),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(28, 34, 46),
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .Cursor = Cursors.Hand,
            .Enabled = False
        }
        ' Starts disabled with the dark passive colour. PaivitaAloitaNappi switches it to green
        ' once it is enabled.
        btnAloita.FlatAppearance.BorderSize = 0
        AddHandler btnAloita.Click, AddressOf BtnAloita_Click

        pnlAlabar.Controls.AddRange({btnSulje, btnAloita})
        pnlOikea.Controls.Add(pnlAlabar)

        ' The right column is added after the left one. Both are direct children of the form and
        ' do not overlap.
        Me.Controls.Add(pnlOikea)
    End Sub

    ''' <summary>
    ''' Lataa logokuvan ohjelman kansiosta tai sen alikansioista.
    ''' Palauttaa Nothing, jos kuvaa ei löydy tai sitä ei voi avata.
    ''' </summary>
    Private Function LataaLogo() As Image
        ' The Try encloses the whole search. An exception while reading any candidate file ends
        ' the search and returns Nothing, and later folders are not tried.
        Try
            ' Folders are searched in this order, and the first one that contains the logo file
            ' wins.
            Dim polut As String() = {
                Application.StartupPath,
                IO.Path.Combine(Application.StartupPath, "Resources"),
                IO.Path.Combine(Application.StartupPath, "Kuvat"),
                IO.Path.Combine(Application.StartupPath, "Images")
            }
            For Each hakemisto In polut
                Dim tiedosto As String = IO.Path.Combine(hakemisto, "RS_Logo.png")
                If IO.File.Exists(tiedosto) Then
                    ' The file is opened read-only through a FileStream that is closed at the end
                    ' of the Using block.
                    Using fs = New IO.FileStream(tiedosto, IO.FileMode.Open, IO.FileAccess.Read)
                        Using tmp = Image.FromStream(fs)
                            ' Copying into a new Bitmap gives an image that no longer needs the
                            ' stream. GDI+ images created from a stream require that stream to
                            ' stay open, and here the stream is closed immediately.
                            Return New Bitmap(tmp)
                        End Using
                    End Using
                End If
            Next
        Catch
        End Try
        ' Reached when no folder contains the file or when loading failed. The caller then shows
        ' the green placeholder.
        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces the content area with the tab given by indeksi. It first disposes the old controls,
    ''' then restyles all five tab buttons, then builds the new content. An index outside 0–4 leaves
    ''' the area empty, with no tab shown as active.
    ''' </summary>
    Private Sub NaytaValilehti(indeksi As Integer)
        _aktiivinenValilehti = indeksi
        ' Disposal comes before Clear, because Clear only detaches controls and would leave their
        ' handles and fonts alive.
        VapautaSisalto(pnlSisalto.Controls)
        pnlSisalto.Controls.Clear()

        ' Päivitä välilehtinappien tyylit
        For i As Integer = 0 To 4
            ' The Nothing check allows this method to run even when the button array is only
            ' partly filled.
            If _valilehtinapit(i) IsNot Nothing Then
                _valilehtinapit(i).ForeColor = If(i = indeksi,
                                                   Color.FromArgb(28, 34, 46),
                                                   Color.FromArgb(100, 110, 120))
                ' A new Font is created for every button on every switch. The active tab gets bold
                ' and the others regular.
                _valilehtinapit(i).Font = New Font("Segoe UI", 9.0F, If(i = indeksi, FontStyle.Bold, FontStyle.Regular))
            End If
        Next

        ' Each case builds its own content into pnlSisalto from inline data, starting from an
        ' empty panel.
        Select Case indeksi
            Case 0 : NaytaYleiskatsaus()
            Case 1 : NaytaPelinKulku()
            Case 2 : NaytaKenelle()
            Case 3 : NaytaMiksiPelata()
            Case 4 : NaytaUudetOminaisuudet()
        End Select
    End Sub

    ''' <summary>
    ''' Walks the control tree depth first, disposing children before their parent together with any
    ''' font the control does not share with its parent. The loop runs from the last index down,
    ''' because disposing a control removes it from its parent's collection, which would shift the
    ''' later indexes in a forward loop.
    ''' </summary>
    Private Sub VapautaSisalto(kontrollit As Control.ControlCollection)
        For i As Integer = kontrollit.Count - 1 To 0 Step -1
            Dim c As Control = kontrollit(i)
            ' The recursion reaches the grandchildren first, so a card panel's labels are freed
            ' before the panel itself.
            VapautaSisalto(c.Controls)
            ' A control that never had its Font set returns its parent's Font object. That shared
            ' instance must not be disposed here. Only a font that differs from the parent's is
            ' captured.
            Dim fontti As Font = If(c.Font IsNot c.Parent.Font, c.Font, Nothing)
            c.Dispose()
            ' The font is disposed after the control, so the control never holds a disposed font
            ' while it is being torn down.
            If fontti IsNot Nothing Then fontti.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Builds the overview tab: a lead paragraph and eight feature cards in a two-column grid.
    ''' </summary>
    Private Sub NaytaYleiskatsaus()
        Dim y As Integer = 20

        ' Lead-teksti
        Dim lblLead As New Label With {
            .Text = "RavintolaSimulaatio 2026 mallintaa yksinkertaistetusti suomalaisen ravintolan" &
                    " perustamista ja pyörittämistä. Teet samantyyppisiä päätöksiä kuin yrittäjä — ilman taloudellista riskiä." &
                    " Opetuskäyttöön, ei neuvontaa.",
            .Location = New Point(24, y), .Size = New Size(618, 52),
            .Font = New Font("Segoe UI", 9.5F),
            .ForeColor = Color.FromArgb(50, 60, 70)
        }
        pnlSisalto.Controls.Add(lblLead)
        ' The cards start 68 px below the lead label, so the first row is at y = 88.
        y += 68

        ' Ominaisuuskortit 2 sarakkeessa
        Dim ominaisuudet = {
            ("Sijaintianalyysi", "Jan Gehlin oleskelupotentiaali-metodiikka. Ankkurit, häiriötekijät ja kausikertoimet — sijainti asettaa kaiken ylärajan.", Color.FromArgb(40, 160, 90)),
            ("Taloudenhallinta", "Kassapuskurilaskelma, YEL 2026 aloittajan 22 % alennuksella, ALV 13,5 % / 25,5 % — vuoden 2026 verot ja maksut.", Color.FromArgb(80, 130, 220)),
            ("Omavalvonta ja hygieniataso", "Hygieniaindeksi kytkeytyy henkilöstön viihtyvyyteen. Heikko hygieniataso näkyy maineessa ja asiakasmäärässä viiveellä.", Color.FromArgb(200, 140, 30)),
            ("Some-kriisit", "Negatiiviset arvostelut, viranomaishuomautukset, kilpailijan avaus. Reaktio ratkaisee — ei tapahtuma itse.", Color.FromArgb(190, 70, 70)),
            ("Satunnaiset tapahtumat", "Laiterikot, avainhenkilön lähtö, mediahuomio, tilausravintolasopimus. Todennäköisyys vaihtelee pelitilan mukaan.", Color.FromArgb(120, 80, 180)),
            ("Loppuanalyysi", "Pisteet 100:sta, 6-osainen päätösanalyysi ja konkreettiset opit — myös konkurssi opettaa enemmän kuin voitto.", Color.FromArgb(40, 140, 160)),
            ("Oma pääoma && kriisimekaniikka", "Negatiivinen oma pääoma laukaisee varoituksen, kriisi- ja konkurssiuhan — kolmitasoinen järjestelmä oikean lainsäädännön mukaan.", Color.FromArgb(160, 40, 40)),
            ("Balanced Scorecard", "Vuosiyhteenvedossa nelikenttätuloskortti: Talous, Asiakas, Prosessit ja Henkilöstö — liikennevaloilla ja suosituksilla.", Color.FromArgb(60, 130, 80))
        }
        ' Each tuple is (title, description, accent colour). The loop assumes exactly eight
        ' entries, indexes 0–7.
        Dim koordX As Integer = 24
        Dim koordY As Integer = y
        For i As Integer = 0 To 7
            Dim paneeli As New Panel With {
                .Location = New Point(koordX, koordY), .Size = New Size(292, 106),
                .BackColor = Color.White
            }
            ' The border is drawn one pixel smaller than the panel (291×105 for a 292×106 panel),
            ' because DrawRectangle covers width+1 and height+1 pixels and would otherwise lose
            ' its right and bottom edges.
            AddHandler paneeli.Paint, Sub(s2, e2)
                                          Using kyna As New Pen(Color.FromArgb(225, 225, 220))
                                              e2.Graphics.DrawRectangle(kyna, 0, 0, 291, 105)
                                          End Using
                                      End Sub
            ' Värillinen vasen marginaali
            Dim pnlVari As New Panel With {
                .Location = New Point(0, 0), .Size = New Size(4, 106),
                .BackColor = ominaisuudet(i).Item3
            }
            ' "&&" in the card titles shows as a single ampersand, because labels treat a single
            ' "&" as a mnemonic marker.
            Dim lblOtsikko As New Label With {
                .Text = ominaisuudet(i).Item1,
                .Location = New Point(14, 14), .Size = New Size(270, 18),
                .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(28, 34, 46)
            }
            Dim lblKuvaus As New Label With {
                .Text = ominaisuudet(i).Item2,
                .Location = New Point(14, 36), .Size = New Size(270, 62),
                .Font = New Font("Segoe UI", 8.5F),
                .ForeColor = Color.FromArgb(80, 90, 100)
            }
            paneeli.Controls.AddRange({pnlVari, lblOtsikko, lblKuvaus})
            pnlSisalto.Controls.Add(paneeli)

            ' Even-indexed cards go to the left column and move the next card to x = 330 on the
            ' same row. Odd-indexed cards return to x = 24 and move down by 118 px. For example,
            ' cards 0 and 1 sit at y = 88, cards 2 and 3 at y = 206, and cards 6 and 7 at y = 442.
            If i Mod 2 = 0 Then
                koordX = 330
            Else
                koordX = 24
                koordY += 118
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the game-flow tab as seven numbered step rows followed by an estimate of play time.
    ''' </summary>
    Private Sub NaytaPelinKulku()
        Dim y As Integer = 20

        Dim lblLead As New Label With {
            .Text = "Peli etenee vaiheesta toiseen — jokainen päätös vaikuttaa seuraavaan.",
            .Location = New Point(24, y), .Size = New Size(618, 20),
            .Font = New Font("Segoe UI", 9.5F),
            .ForeColor = Color.FromArgb(50, 60, 70)
        }
        pnlSisalto.Controls.Add(lblLead)
        ' The rows start at y = 56 and step by 80 px, so the seventh row is at 536. The closing
        ' note lands at 622, past the 570 px view, and the content area scrolls to reach it.
        y += 36

        ' Each tuple is (step number text, name, description, time estimate, colour). The colour
        ' is used both for the number block and for the time label.
        Dim vaiheet = {
            ("1", "Sijaintianalyysi", "Valitset sijaintityypin, oleskelupotentiaalin, ankkurit ja ympäristöriskit. Tämä asettaa koko simulaation asiakasmääräpohjan — sitä ei voi myöhemmin muuttaa.", "~10 min", Color.FromArgb(40, 160, 90)),
            ("2", "Perustamistiedot", "Syötät pääomat, lainat, vuokran, palkat ja YEL-maksun. Kassapuskurilaskelma näyttää tarvittavan aloituspääoman reaaliajassa.", "~10 min", Color.FromArgb(80, 130, 220)),
            ("3", "Myyntirakenne", "Määrität tuoteryhmäjaon (ruoka, alkoholi, kahvi...) ja kateprosentit. Kausiprofiilikaavio päivittyy heti — näet jo ennen avausta millaiset kuukaudet odottavat.", "~8 min", Color.FromArgb(200, 140, 30)),
            ("4", "Kotiinkuljetus (valinnainen)", "Valitset toimitusmallin ja syötät sopimusehdot: komissio, pakkaus, oma kuljetus. Laskelma näyttää, paljonko tilauksesta jää verrattuna saliin ja syökö kuljetus salimyyntiä.", "~5 min", Color.FromArgb(150, 90, 20)),
            ("5", "Kuukausikierros ×60", "Teet päätökset joka kuukausi: hinnoittelu, henkilöstö, markkinointi, tapahtumat ja omavalvonta. Satunnaiset tapahtumat tuovat yllätyksiä — reagointisi ratkaisee enemmän kuin tapahtuma itse.", "~2 min/kk", Color.FromArgb(190, 70, 70)),
            ("6", "Vuosiyhteenveto ×5", "Viiden vuoden jälkeen näet P&&L-tuloslaskelman, kausianalyysin ja trendiviivan. Vertailu edelliseen vuoteen paljastaa onko kehitys oikeaan vai väärään suuntaan.", "~5 min", Color.FromArgb(120, 80, 180)),
            ("7", "Loppuanalyysi", "Pisteet 100:sta kuudelta osa-alueelta: selviytyminen, kannattavuus, maine, hygieniataso, oma pääoma ja anniskelun hyödyntäminen. 6-osainen päätösanalyysi kertoo mitä teit oikein, mitä olisi pitänyt tehdä toisin — ja miksi.", "~5 min", Color.FromArgb(40, 140, 160))
        }

        For Each vaihe In vaiheet
            Dim paneeli As New Panel With {
                .Location = New Point(24, y), .Size = New Size(618, 72),
                .BackColor = Color.White
            }
            ' As in the other tabs, the rectangle is one pixel smaller than the 618×72 panel so
            ' that all four edges show.
            AddHandler paneeli.Paint, Sub(s2, e2)
                                          Using kyna As New Pen(Color.FromArgb(225, 225, 220))
                                              e2.Graphics.DrawRectangle(kyna, 0, 0, 617, 71)
                                          End Using
                                      End Sub

            ' Numeroruutu
            Dim pnlNumero As New Panel With {
                .Location = New Point(0, 0), .Size = New Size(52, 72),
                .BackColor = vaihe.Item5
            }
            ' The number label fills the whole 52×72 coloured block and is centred in it, with a
            ' transparent background so the block colour shows through.
            Dim lblNro As New Label With {
                .Text = vaihe.Item1,
                .Location = New Point(0, 0), .Size = New Size(52, 72),
                .Font = New Font("Segoe UI", 22.0F, FontStyle.Bold),
                .ForeColor = Color.White,
                .TextAlign = ContentAlignment.MiddleCenter,
                .BackColor = Color.Transparent
            }
            pnlNumero.Controls.Add(lblNro)

            Dim lblNimi As New Label With {
                .Text = vaihe.Item2,
                .Location = New Point(62, 12), .Size = New Size(460, 16),
                .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(28, 34, 46)
            }
            Dim lblKuvaus As New Label With {
                .Text = vaihe.Item3,
                .Location = New Point(62, 32), .Size = New Size(460, 32),
                .Font = New Font("Segoe UI", 8.0F),
                .ForeColor = Color.FromArgb(90, 100, 110)
            }
            ' The time label is right-aligned at x = 535, so estimates of different lengths end at
            ' the same edge.
            Dim lblAika As New Label With {
                .Text = vaihe.Item4,
                .Location = New Point(535, 27), .Size = New Size(74, 20),
                .Font = New Font("Segoe UI", 8.0F),
                .ForeColor = vaihe.Item5,
                .TextAlign = ContentAlignment.MiddleRight
            }
            paneeli.Controls.AddRange({pnlNumero, lblNimi, lblKuvaus, lblAika})
            pnlSisalto.Controls.Add(paneeli)
            y += 80
        Next

        ' Placed 6 px below the position after the last row, using y as the loop left it.
        Dim lblLisatiedot As New Label With {
            .Text = "Ensimmäinen läpipeluukerta: noin 60–90 minuuttia. Uusintaläpipeluukerta nopeammin.",
            .Location = New Point(24, y + 6), .Size = New Size(618, 20),
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Italic),
            .ForeColor = Color.FromArgb(120, 130, 140)
        }
        pnlSisalto.Controls.Add(lblLisatiedot)
    End Sub

    ''' <summary>
    ''' Builds the audience tab: four cards, each with a title, a one-line persona and four bullet
    ''' points in two columns.
    ''' </summary>
    Private Sub NaytaKenelle()
        Dim y As Integer = 20

        ' Each tuple is (title, persona line, array of four bullets, colour). The inner loop reads
        ' bullets 0–3, so each array needs at least four entries.
        Dim kohderyhmat = {
            ("Aloittava yrittäjä",
             "Olet miettinyt oman ravintolan perustamista",
             {"Testaa liikeideasi riskeittä ennen oikeaa päätöstä",
              "Opi ALV, YEL ja kassapuskuri käytännössä",
              "Koe kausivaihtelu oikeilla luvuilla ennen avausta",
              "Harjoittele reagoimista yllättäviin tilanteisiin"},
             Color.FromArgb(40, 160, 90)),
            ("Kokenut alan ammattilainen",
             "Sinulla on jo kokemusta ravintolasta tai keittiöstä",
             {"Kokeile eri sijainteja ja konsepteja vertaillen",
              "Näe hygienian laiminlyönti euroissa — ei vain riskinä",
              "Ymmärrä omistajan näkökulma keittiönäkökulman rinnalla",
              "Testaa miten henkilöstöpäätökset heijastuvat tulokseen"},
             Color.FromArgb(80, 130, 220)),
            ("Opiskelija tai opettaja",
             "Opiskelet liiketaloutta, ravintola-alaa tai yrittäjyyttä",
             {"Tuloslaskelma ja kassavirta konkretisoituvat pelissä",
              "Luvut pohjautuvat julkisiin lähteisiin ja esimerkkeihin",
              "Hyvä pohja yritystalouden opetukseen tai oppimiseen",
              "Loppuanalyysi toimii oppimiskeskustelun pohjana"},
             Color.FromArgb(180, 120, 30)),
            ("Utelias kokeilija",
             "Olet katsonut ravintola-ohjelmia ja ihmetellyt",
             {"Ymmärrät miksi hygienia kaataa ravintolan sisältäpäin",
              "Näet miten väärä avainhenkilö vaikuttaa koko ilmapiiriin",
              "Koet mitä kassapuskuri tarkoittaa käytännössä",
              "Kokeile konkurssia tarkoituksella — se opettaa eniten"},
             Color.FromArgb(150, 70, 170))
        }

        For Each kr In kohderyhmat
            Dim paneeli As New Panel With {
                .Location = New Point(24, y), .Size = New Size(618, 108),
                .BackColor = Color.White
            }
            ' As in the other tabs, the rectangle is one pixel smaller than the 618×108 card so
            ' that all four edges show.
            AddHandler paneeli.Paint, Sub(s2, e2)
                                          Using kyna As New Pen(Color.FromArgb(225, 225, 220))
                                              e2.Graphics.DrawRectangle(kyna, 0, 0, 617, 107)
                                          End Using
                                      End Sub

            ' Vasen väripalkki
            Dim pnlVari As New Panel With {
                .Location = New Point(0, 0), .Size = New Size(5, 108),
                .BackColor = kr.Item4
            }
            Dim lblOtsikko As New Label With {
                .Text = kr.Item1,
                .Location = New Point(16, 10), .Size = New Size(300, 18),
                .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(28, 34, 46)
            }
            Dim lblPersoona As New Label With {
                .Text = kr.Item2,
                .Location = New Point(16, 30), .Size = New Size(300, 14),
                .Font = New Font("Segoe UI", 8.0F),
                .ForeColor = Color.FromArgb(120, 130, 140)
            }
            ' Luettelokohdat kahteen sarakkeeseen
            Dim xL As Integer = 16
            ' The bullet grid fills column by column. Bullet 0 goes at (16, 52) and bullet 1 at
            ' (16, 70). After bullet 1, x jumps to 310 and y resets to 52, so bullets 2 and 3 land
            ' at (310, 52) and (310, 70).
            Dim yL As Integer = 52
            For j As Integer = 0 To 3
                Dim lblP As New Label With {
                    .Text = "– " & kr.Item3(j),
                    .Location = New Point(xL, yL), .Size = New Size(286, 14),
                    .Font = New Font("Segoe UI", 7.5F),
                    .ForeColor = Color.FromArgb(70, 80, 90)
                }
                paneeli.Controls.Add(lblP)
                If j = 1 Then
                    xL = 310 : yL = 52
                Else
                    yL += 18
                End If
            Next

            ' Bullets are added to the card before the colour bar and headings, so in the card's
            ' control order they come first.
            paneeli.Controls.AddRange({pnlVari, lblOtsikko, lblPersoona})
            pnlSisalto.Controls.Add(paneeli)
            ' The cards step by 118 px from y = 20, giving tops at 20, 138, 256 and 374.
            y += 118
        Next
    End Sub

    ''' <summary>
    ''' Builds the "why play" tab: a dark highlight banner followed by five argument cards, each
    ''' with a check mark.
    ''' </summary>
    Private Sub NaytaMiksiPelata()
        Dim y As Integer = 20

        ' Pääargumentti isolla korostuslaatikolla
        Dim pnlIso As New Panel With {
            .Location = New Point(24, y), .Size = New Size(618, 72),
            .BackColor = Color.FromArgb(22, 27, 38)
        }
        Dim lblIso1 As New Label With {
            .Text = "Konkurssi simulaatiossa maksaa nolla euroa.",
            .Location = New Point(20, 12), .Size = New Size(578, 22),
            .Font = New Font("Segoe UI", 12.0F, FontStyle.Bold),
            .ForeColor = Color.White,
            .BackColor = Color.Transparent
        }
        Dim lblIso2 As New Label With {
            .Text = "Oikeassa elämässä se maksaa kaiken — säästöt, lainat, vuodet. Tässä se maksaa yhden läpipeluukerran.",
            .Location = New Point(20, 38), .Size = New Size(578, 24),
            .Font = New Font("Segoe UI", 8.5F),
            .ForeColor = Color.FromArgb(140, 160, 180),
            .BackColor = Color.Transparent
        }
        pnlIso.Controls.AddRange({lblIso1, lblIso2})
        pnlSisalto.Controls.Add(pnlIso)
        ' The 72 px banner plus a 16 px gap puts the first card at y = 108.
        y += 88

        ' Each tuple is (heading, explanation). Cards are 64 px high with a 72 px step, so five
        ' cards end at y = 460.
        Dim argumentit = {
            ("Teet virheet ennen kuin ne maksavat",
             "Jokainen konkurssianalyysi kertoo tarkalleen mikä meni pieleen ja milloin. Oikeassa yrityksessä tämä tieto tulee liian myöhään."),
            ("Luvut pohjautuvat julkisiin lähteisiin",
             "ALV-prosentit ja YEL-alarajat ovat vuoden 2026 lukuja. Kateprosentit, kausikertoimet ja kuljetuksen oletukset ovat esimerkkejä, joita voit muuttaa omiin lukuihisi."),
            ("Opit reagoimisen tärkeämmäksi kuin suunnittelun",
             "Paras suunnitelma kaatuu ensimmäisessä laiterikossa tai some-kriisissä. Peli opettaa että reaktionopeus ratkaisee enemmän kuin ennakko."),
            ("Kokenutkin oppii jotain uutta",
             "Moni ravintola-alan ammattilainen ei tiedä aloittajan YEL-alennuksesta, omavalvonnan euroissa mitattavasta merkityksestä tai vuokrasuhdelaskurista."),
            ("Voit aloittaa uudelleen heti",
             "Epäonnistuit? Yritä uudelleen eri sijaintiprofiililla tai konseptilla. Jokainen uusinta opettaa jotain mitä edellinen ei opettanut.")
        }

        For Each arg In argumentit
            Dim paneeli As New Panel With {
                .Location = New Point(24, y), .Size = New Size(618, 64),
                .BackColor = Color.White
            }
            ' As in the other tabs, the rectangle is one pixel smaller than the 618×64 card so
            ' that all four edges show.
            AddHandler paneeli.Paint, Sub(s2, e2)
                                          Using kyna As New Pen(Color.FromArgb(225, 225, 220))
                                              e2.Graphics.DrawRectangle(kyna, 0, 0, 617, 63)
                                          End Using
                                      End Sub

            ' Check-merkki
            Dim pnlCheck As New Panel With {
                .Location = New Point(16, 22), .Size = New Size(20, 20),
                .BackColor = Color.FromArgb(40, 160, 90)
            }
            ' The check mark is a centred label over a 20×20 green panel, placed at y = 22 so it
            ' is vertically centred in the 64 px card.
            Dim lblCheck As New Label With {
                .Text = "✓",
                .Location = New Point(0, 0), .Size = New Size(20, 20),
                .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
                .ForeColor = Color.White,
                .TextAlign = ContentAlignment.MiddleCenter,
                .BackColor = Color.Transparent
            }
            pnlCheck.Controls.Add(lblCheck)

            Dim lblOtsikko As New Label With {
                .Text = arg.Item1,
                .Location = New Point(46, 10), .Size = New Size(560, 16),
                .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(28, 34, 46)
            }
            Dim lblKuvaus As New Label With {
                .Text = arg.Item2,
                .Location = New Point(46, 30), .Size = New Size(560, 28),
                .Font = New Font("Segoe UI", 8.0F),
                .ForeColor = Color.FromArgb(90, 100, 110)
            }
            paneeli.Controls.AddRange({pnlCheck, lblOtsikko, lblKuvaus})
            pnlSisalto.Controls.Add(paneeli)
            y += 72
        Next
    End Sub

    ''' <summary>
    ''' Builds the release-notes tab: a heading, a note on how the calculations were checked, a card
    ''' for each entry in the inline list, and a closing line. Entries appear in array order.
    ''' </summary>
    Private Sub NaytaUudetOminaisuudet()
        Dim y As Integer = 16

        ' Otsikko
        Dim lblOts As New Label With {
            .Text = "Uutta versioissa 1.2–1.16.4",
            .Location = New Point(24, y), .Size = New Size(618, 26),
            .Font = New Font("Segoe UI", 13.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(28, 34, 46)
        }
        pnlSisalto.Controls.Add(lblOts)
        ' After the heading and the 36 px note, with 14 px spacing, the cards start at y = 102.
        y += 36

        ' Merkintä laskennan tarkastuksesta
        Dim lblL As New Label With {
            .Text = "Laskenta on tarkistettu lähdekoodista ja testattu läpipeluilla." & vbLf &
                    "Taustalla opinnäytetyö: Virtanen && Korhonen 2022, Savonia AMK",
            .Location = New Point(24, y), .Size = New Size(618, 36),
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Italic),
            .ForeColor = Color.FromArgb(80, 100, 120)
        }
        pnlSisalto.Controls.Add(lblL)
        ' The note label is 36 px high, so advancing y by 50 leaves a 14 px gap before the first
        ' card.
        y += 50

        ' Uusien ominaisuuksien kortit
        Dim ominaisuudet = {
            ("Ensimmäinen jaettava versio (v1.16.4)",
             "Ohjelma jaetaan verkkosivulta www.kotisivu.example, josta löytyvät" &
             " aina uusin versio, käyttöehdot ja asennusohjelman tarkistussumma." &
             " Ikkunat sopivat myös pieniin näyttöihin (1366 × 768, skaalaus 125–150 %)." &
             " Kesken pelin sulkeminen kysyy vahvistuksen ja kertoo automaattitallennuksesta." &
             " Oppilaitos saa asentaa ohjelman keskitetysti ja jakaa asennusohjelman muuttamattomana omille opiskelijoilleen.",
             Color.FromArgb(25, 35, 55)),
            ("Lähtöasetelma: valmiit perustamistiedot (v1.16.3)",
             "Perustamisvaiheiden 1–4 tiedot voi tallentaa lähtöasetelmaksi" &
             " (Tallenna lähtöasetelma…) ja avata seuraavalla kerralla" &
             " (vaihe 1 tai Jatka tallennettua peliä -valikko). Tietoja voi yhä" &
             " muuttaa ennen simulaation alkua. Opettaja voi jakaa ryhmälle saman" &
             " lähtöasetelman: sen nimi ja tunniste tulostuvat tulosraporttiin ja" &
             " tuloskortteihin, ja merkintä kertoo, jos tietoja muutettiin.",
             Color.FromArgb(70, 50, 120)),
            ("Tuloskortit talteen ja tulostettaviksi (v1.16.3)",
             "Balanced Scorecard -tuloskortti tallentuu vuoden lopussa peliin, ja sen" &
             " voi avata myöhemmin kuukausisivulta, vuosiyhteenvedosta ja loppuanalyysista." &
             " Tulosta / PDF tekee vuoden kortin myös kesken pelin. Pelin lopussa tuloskortit" &
             " (yhteenveto ja vuosikortit) saa tulosraportin rinnalle omana PDF-tiedostonaan." &
             " Kortti tehdään täysistä vuosista.",
             Color.FromArgb(40, 60, 110)),
            ("Palkkataso ja henkilöstön jaksaminen (v1.16)",
             "Vuorolistassa voi maksaa TES-palkkaa tai jopa 30 % enemmän. Pieni korotus" &
             " pitää henkilöstön tyytyväisenä ja tehokkaana, suuri maksaa enemmän kuin tuo." &
             " TES-tasolla ja kiireessä viihtyvyys hiipuu, ja alle 70:n viihtyvyys lisää" &
             " poissaoloja ja hidastaa työtä. Ilman vuorolistaa palvelutaso lasketaan nyt" &
             " samoin tunneista, kotiinkuljetuksen tilaukset vaativat keittiötyötä ja omavalvonnan" &
             " riittävyys lasketaan liikevaihdosta.",
             Color.FromArgb(20, 95, 110)),
            ("Maine hakeutuu tasapainotasoon (v1.15)",
             "Maine ei enää kasva pysyvästi sataan. Se hakeutuu tasolle, jonka" &
             " palvelutaso, hygienia, henkilöstön viihtyvyys ja hinta–laatusuhde" &
             " määräävät, ja satunnaiset tapahtumat siirtävät sitä vain hetkeksi. Kuukausisivun" &
             " maine-indeksin nuoli ja vihje kertovat, mihin maine on menossa ja miksi." &
             " Ylihinta näkyy arvosteluissa. Täydet pisteet vaativat nyt tavallista parempia päätöksiä.",
             Color.FromArgb(30, 110, 90)),
            ("Konsepti ohjaa laskentaa (v1.14)",
             "Konsepti antaa oletuskeskiostoksen, aukioloajan, myyntirakenteen ja" &
             " henkilöstötarpeen: fine dining saa vähemmän asiakkaita" &
             " suuremmalla keskiostoksella, lounasravintola on auki lyhyesti ja palvelee monta kierrosta." &
             " Aukioloaikaa voi muuttaa vaiheessa 2. Keskiostosta verrataan sijainnin" &
             " hintatasoon: kalliimpi kuin sijainti kantaa tarkoittaa vähemmän" &
             " asiakkaita. Kannattavuuden täydet pisteet saa nyt 10 %:n liikevoitolla.",
             Color.FromArgb(110, 70, 20)),
            ("Kannattavuuden ennakkovaroitus (v1.13)",
             "Kulurakenne näyttää, mihin liikevaihto menee: raaka-aineet, henkilöstö, vuokra" &
             " ja muut kulut prosentteina alan tyypilliseen tasoon verrattuna. Se näkyy" &
             " vaiheessa 2 ennen avausta, kuukausisivun tilalaatikossa, vuorolistassa" &
             " ja raportissa, ja aikajanalla on kuukausitulosrivi. Arvio ei estä" &
             " mitään: kassaennuste kertoo, että raha loppuu, ja kulurakenne kertoo" &
             " miksi.",
             Color.FromArgb(160, 100, 0)),
            ("Anniskelulupa alkoholilain mukaan (v1.12)",
             "Yli 2,8 %:n juomat — myös olut ja siideri — saa myydä vain" &
             " anniskeluluvalla. Tuoteryhmän voi valita ilman lupaa, mutta sen myyntiä" &
             " ei synny ennen kuin anniskeluoikeudet ovat voimassa. Lupaa tarjotaan" &
             " jo ennen ensimmäistä kuukautta. 8 000 € jakautuu lupamaksuun 1 230 € (kulu)" &
             " ja varusteluun (poisto 60 kk). Joka huhtikuu tulee valvontamaksu 105–790 €," &
             " ja tuottolisä riippuu valikoimasta: pelkällä oluella ja siiderillä puolet.",
             Color.FromArgb(120, 40, 70)),
            ("Vuorolista ja lomat (v1.11)",
             "Henkilöstö suunnitellaan vuoroina: vakituiset keittiöön, saliin ja" &
             " baariin, lomat kalenteriin ja tuntityö tunteina" &
             " kuukausisivulla. Pullonkaularooli ratkaisee palvelutason ja sen, montako" &
             " asiakasta ehditään palvella. Palkat ja lomat ovat esimerkkejä, jotka" &
             " pohjautuvat alan työehtosopimukseen. Euromääräinen henkilöstö on edelleen" &
             " valittavissa helpompana tapana (vaihe 2).",
             Color.FromArgb(20, 95, 110)),
            ("Investoinnit ja poistot (v1.10)",
             "Kuukausisivun Investoinnit-painikkeesta voi hankkia keittiölaitteen," &
             " terassikalusteet, sisustusremontin tai anniskeluoikeudet ja tehdä some-kampanjan." &
             " Valitse maksukuukausi ja näe heti kassaennuste investoinnin kanssa ja" &
             " ilman. Hankinta maksetaan kassasta kerralla, mutta sen kulu jaetaan poistoina" &
             " käyttöajalle: vuosiyhteenvedossa näkyvät poistot ja liikevoitto." &
             " Investoinnit näkyvät myös aikajanalla.",
             Color.FromArgb(80, 60, 120)),
            ("Kassaennuste (v1.9)",
             "Ohjelma pelaa 24 kuukautta etukäteen samalla laskennalla kuin peli ja" &
             " näyttää, riittääkö kassa. Perustamisvaiheessa suositeltava aloituskassa" &
             " ja kaavio tulevat ennusteesta, ja vaihe 3 tarkentaa ne omilla luvuillasi." &
             " Kuukausisivu varoittaa etukäteen, jos kassa uhkaa alittaa minimin, ja aikajanalla" &
             " on kassarivi. Täydessä salissa hinnan nosto ei enää vie asiakkaita," &
             " kun ovella on jonoa.",
             Color.FromArgb(30, 80, 150)),
            ("Suunnittelun aikajana (v1.8)",
             "Sijaintianalyysi näyttää kysynnän ja ympäristöhäiriöt aikajanana:" &
             " milloin remontti tai katutyöt päättyvät, mikä muutos on pysyvä ja mitkä" &
             " kuukaudet ovat hiljaisia. Klikkaamalla aukeaa koko viiden" &
             " vuoden aikajana, ja kuukausisivulla sen saa Aikajana-painikkeella." &
             " Kesken lopetetun pelin tulosraportti kertoo nyt todellisen keston." &
             " Perustamisvaiheiden tiedot säilyvät, vaikka kävisit korjaamassa aiempaa vaihetta (v1.8.1)." &
             " Kuukausisivulla näkyy edellisen kuukauden kassa, ja vuosiyhteenvedon käyttökate piirretään pylväinä (v1.8.2)." &
             " Joulumarkkinat ja urheiluareena vaikuttavat nyt kausivaihteluun (v1.8.3).",
             Color.FromArgb(40, 60, 95)),
            ("Tulosraportti ja pelin tallennus (v1.7)",
             "Loppuanalyysista saa kahden sivun A4-tulosraportin: tulos, kaaviot ja" &
             " analyysi. Tallenna se PDF:ksi Windowsin omalla PDF-tulostimella ja" &
             " palauta opettajalle. Peli tallentuu automaattisesti joka kuukauden jälkeen," &
             " ja Tallenna peli -painikkeella sen voi viedä esimerkiksi OneDriveen tai muistitikulle." &
             " Jatka tallennettua peliä -painike löytyy tämän ikkunan vasemmasta laidasta.",
             Color.FromArgb(25, 80, 40)),
            ("Maine ja hygienia ratkaisevat (v1.6)",
             "Huono maine vie asiakkaat: maineella 0 asiakkaita on alle neljännes" &
             " normaalista. Heikko sijainti leikkaa kysyntää. Jos hygieniaindeksi on alle 30" &
             " kolme kuukautta, viranomainen sulkee ravintolan kuukaudeksi. Henkilöstölle näytetään" &
             " vähimmäissuositus asiakaspaikkojen mukaan — alimitoitus uuvuttaa työntekijät" &
             " ja näkyy viihtyvyydessä, hygieniassa ja palvelussa.",
             Color.FromArgb(160, 40, 40)),
            ("Kotiinkuljetus (v1.5)",
             "Uusi vaihe 4: valitse toimitusmalli (alusta kuljettaa, oma kuljetus" &
             " alustan kautta tai oma verkkokauppa) ja sopimusehdot. Laskelma näyttää, paljonko" &
             " tilauksesta jää verrattuna saliin, paljonko salimyyntiä siirtyy kuljetukseen" &
             " ja milloin keittiö ruuhkautuu. Kuukausittain voit kytkeä kuljetuksen" &
             " päälle tai pois ja rajata toimituspäivät.",
             Color.FromArgb(150, 90, 20)),
            ("Laskennan korjaukset (v1.2)",
             "Lainan korko lasketaan jäljellä olevasta saldosta ja lyhennys loppuu," &
             " kun laina on maksettu. Liikevaihto ja kate lasketaan arvonlisäverottomina," &
             " asiakaspaikoille on kapasiteettiraja, terassi on käytössä vain touko–elokuussa ja hinnan muutos" &
             " vaikuttaa asiakasmäärään hintajouston kautta.",
             Color.FromArgb(40, 100, 160)),
            ("Rahoitus on rajallista (v1.3)",
             "Pankki myöntää enintään kaksi 15 000 euron lisälainaa koko pelin aikana," &
             " eikä lainaa saa lainkaan, jos oma pääoma on ollut negatiivinen kolme" &
             " kuukautta tai kauemmin. Osakkaan pääomalainan (20 000 €) saa vain kerran." &
             " Konkurssin jälkeen simulaatio pysähtyy.",
             Color.FromArgb(160, 40, 40)),
            ("Palvelutaso ratkaisee kapasiteetin (v1.4)",
             "Asiakaspaikkojen katto ei enää piilota heikkoa palvelua: alimitoitettu" &
             " henkilöstö hidastaa kiertoa ja huono maine jättää pöytiä tyhjiksi. Kuukausisivulla" &
             " näkyy suositeltu tuntityöbudjetti, ja tuntityön sivukulut (34 %) lasketaan" &
             " mukaan kuluihin.",
             Color.FromArgb(60, 130, 80)),
            ("Sijainti ja häiriöt näkyvät selvemmin (v1.4)",
             "Sijaintianalyysi näyttää kysynnän ja kapasiteetin erikseen, joten eri" &
             " sijainnit eroavat toisistaan. Remontti, katutyöt ja ankkurikohteen sulkeminen" &
             " ovat määräaikaisia häiriöitä, eivät koko viisivuotiskauden mittaisia. Anniskelun" &
             " markkinointi maksaa tasoilla 2–3.",
             Color.FromArgb(180, 120, 0))
        }

        ' Each tuple is (title, description, colour). With 19 entries at a 104 px step, y grows
        ' from 102 to 2078, far past the 570 px view, so this tab relies on scrolling.
        For Each obs In ominaisuudet
            ' These cards get their border from BorderStyle.FixedSingle instead of a Paint
            ' handler, so no pixel offset calculation is needed here.
            Dim paneeli As New Panel With {
                .Location = New Point(24, y), .Size = New Size(618, 96),
                .BackColor = Color.White,
                .BorderStyle = BorderStyle.FixedSingle
            }
            Dim pnlVari As New Panel With {
                .Location = New Point(0, 0), .Size = New Size(5, 96),
                .BackColor = obs.Item3
            }
            Dim lblOtsikko As New Label With {
                .Text = obs.Item1,
                .Location = New Point(16, 10), .Size = New Size(590, 18),
                .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(28, 34, 46)
            }
            ' The description label is 58 px high, enough for about four lines at this font.
            ' Longer text is cut off at the label edge.
            Dim lblKuvaus As New Label With {
                .Text = obs.Item2,
                .Location = New Point(16, 32), .Size = New Size(590, 58),
                .Font = New Font("Segoe UI", 8.0F),
                .ForeColor = Color.FromArgb(60, 70, 80)
            }
            paneeli.Controls.AddRange({pnlVari, lblOtsikko, lblKuvaus})
            pnlSisalto.Controls.Add(paneeli)
            y += 104
        Next

        ' Aiemman laajennuksen lyhyt muistutus
        Dim lblLisa As New Label With {
            .Text = "Aiemmat laajennukset (v1.1): oma pääoma ja kriisimekaniikka, hävikin dynamiikka, anniskeluinvestointi ja Balanced Scorecard -tuloskortti.",
            .Location = New Point(24, y + 8), .Size = New Size(618, 32),
            .Font = New Font("Segoe UI", 7.5F, FontStyle.Italic),
            .ForeColor = Color.FromArgb(100, 110, 120)
        }
        ' The closing line sits 8 px below the last card, using y as the loop left it.
        pnlSisalto.Controls.Add(lblLisa)

    End Sub

    ' =====================================================================
    '  Animaatiot (latauspalkki + lukujen kasvu)
    ' =====================================================================
    Private Sub KaynnistyAnimaatio()
        ' The progress timer ticks every 30 ms and gains 2 points per tick. It reaches 100 after
        ' 50 ticks, about 1.5 seconds.
        tmrAnimaatio = New Timer With {.Interval = 30}
        AddHandler tmrAnimaatio.Tick, AddressOf AnimaatioTick
        tmrAnimaatio.Start()

        ' Lukujen kasvuanimaatio (nopeampi)
        tmrLuvut = New Timer With {.Interval = 20}
        ' The counter timer runs independently of the progress timer. The two can finish in either
        ' order.
        AddHandler tmrLuvut.Tick, AddressOf LukujenAnimaatioTick
        tmrLuvut.Start()
    End Sub

    ''' <summary>
    ''' Advances the progress bar and the stage text. At 100 it marks loading as complete,
    ''' re-evaluates the buttons and stops its own timer. Later ticks cannot happen because the
    ''' timer is stopped in the same pass.
    ''' </summary>
    Private Sub AnimaatioTick(sender As Object, e As EventArgs)
        ' Latauspalkki "etenee" hitaasti
        _latausArvo += 2
        ' The cap keeps the value within the progress bar's 0–100 range. Assigning a larger value
        ' to ProgressBar.Value throws.
        If _latausArvo > 100 Then _latausArvo = 100

        If prgLataus IsNot Nothing Then prgLataus.Value = _latausArvo

        If lblLatausTeksti IsNot Nothing Then
            ' The cases are checked in order, so each band covers 20 points. At 38 the text is the
            ' sijaintilaskenta stage, and 98 is still in the "< 100" band. Only exactly 100
            ' reaches Case Else.
            Select Case _latausArvo
                Case Is < 20 : lblLatausTeksti.Text = "Ladataan CalcEngine..."
                Case Is < 40 : lblLatausTeksti.Text = "Valmistellaan sijaintilaskentaa..."
                Case Is < 60 : lblLatausTeksti.Text = "Rakennetaan kausikertoimet..."
                Case Is < 80 : lblLatausTeksti.Text = "Alustetaan omavalvonnan seuranta..."
                Case Is < 100 : lblLatausTeksti.Text = "Valmis — peli voi alkaa!"
                Case Else
                    lblLatausTeksti.Text = "Valmis — kuittaa ehdot ja klikkaa 'Aloita simulaatio'"
                    lblLatausTeksti.ForeColor = Color.FromArgb(40, 160, 90)
                    ' The flag is set before PaivitaAloitaNappi runs, so that call already sees
                    ' loading as finished.
                    _latausValmis = True
                    ' If the box was ticked while loading was still running, the buttons become
                    ' enabled here, on the final tick.
                    PaivitaAloitaNappi()
                    tmrAnimaatio.Stop()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Each tick raises every unfinished counter by its own step, capped at its target, and writes
    ''' either the formatted number or the final text. A counter already at its target, or one
    ''' without a label, counts as finished. The timer stops on the first tick where all four start
    ''' out finished.
    ''' </summary>
    Private Sub LukujenAnimaatioTick(sender As Object, e As EventArgs)
        _lukuVaihe += 1

        ' Jokainen luku kasvaa omalla nopeudellaan kohti tavoitettaan
        ' (~10 milj. kasvaa 170 000 kerrallaan)
        Dim nopeudet = {2, 170000, 1, 4}
        ' Number of counters that were already complete when this tick began. A counter that
        ' completes during this tick is counted only on the next tick.
        Dim valmiina As Integer = 0

        For i As Integer = 0 To 3
            If _lukuLabelit(i) IsNot Nothing Then
                Dim tav As Integer = _lukuTavoitteet(i)
                If _lukuNykyiset(i) < tav Then
                    ' Math.Min clamps the last step. For example, the large counter reaches 9 860
                    ' 000 after 58 ticks, and its next step would give 10 030 000, so it becomes
                    ' exactly 10 000 000 on tick 59.
                    Dim uusiArvo As Integer = Math.Min(tav, _lukuNykyiset(i) + nopeudet(i))
                    _lukuNykyiset(i) = uusiArvo

                    ' Reaching the target swaps the number for the tuple's display text, such as
                    ' "60" or the short form for the large counter.
                    If uusiArvo >= tav Then
                        _lukuLabelit(i).Text = _lukuLoppuTekstit(i)
                    Else
                        ' Invariant grouping gives commas, for example "1,360,000", and the
                        ' Replace turns them into spaces, giving "1 360 000".
                        _lukuLabelit(i).Text = uusiArvo.ToString("#,##0", Globalization.CultureInfo.InvariantCulture).Replace(",", " ")
                    End If
                Else
                    valmiina += 1
                End If
            Else
                valmiina += 1
            End If
        Next

        ' Lopetetaan kun kaikki valmiina
        If valmiina = 4 Then
            ' With steps {2, 170000, 1, 4} and targets {60, 10000000, 7, 100}, the counters finish
            ' on ticks 30, 59, 7 and 25. The stop therefore happens on tick 60, about 1.2 seconds
            ' after start.
            tmrLuvut.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Computes the state of both action buttons from the two conditions, loading finished and box
    ''' ticked. It is called from the checkbox handler and from the final progress tick, and neither
    ''' alone unlocks the buttons.
    ''' </summary>
    Private Sub PaivitaAloitaNappi()
        ' The Nothing checks let the method run safely even if it is called before the bottom bar
        ' controls exist.
        If btnAloita IsNot Nothing AndAlso chkEhdot IsNot Nothing Then
            btnAloita.Enabled = _latausValmis AndAlso chkEhdot.Checked
            ' Colour follows state: green when enabled, and the dark passive tone otherwise.
            btnAloita.BackColor = If(btnAloita.Enabled,
                Color.FromArgb(40, 130, 80),    ' tummanvihreä (käytössä)
                Color.FromArgb(28, 34, 46))     ' tummansininen (passiivi)
            If btnJatka IsNot Nothing Then
                ' The continue button copies the start button's Enabled value, so both require the
                ' same two conditions.
                btnJatka.Enabled = btnAloita.Enabled
                btnJatka.ForeColor = If(btnJatka.Enabled, Color.White, Color.FromArgb(120, 130, 145))
                btnJatka.BackColor = If(btnJatka.Enabled, Color.FromArgb(45, 70, 110), Color.FromArgb(34, 42, 58))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts a new game from scratch: stops both timers, clears the loaded-and-modified flag and
    ''' the saved draft, opens the location form, and hides this form without closing it.
    ''' </summary>
    Private Sub BtnAloita_Click(sender As Object, e As EventArgs)
        ' The box is checked again here, even though the button is only enabled when it is ticked.
        If chkEhdot.Checked Then
            ' Both timers are stopped because Hide keeps the form and its timers alive.
            tmrAnimaatio.Stop()
            tmrLuvut.Stop()
            PeliTallennus.LadattuMuokatusta = False
            PerustamisLuonnos.Tyhjenna() ' uusi peli alkaa aina puhtaasta oletuslomakkeesta
            ' The location form receives Nothing and False, the same arguments used when starting
            ' from a start setup.
            Dim sijaintiNakyma As New SijaintiForm(Nothing, False)
            sijaintiNakyma.Show()
            ' The form is hidden rather than closed, so OnFormClosed and its shutdown check do not
            ' run at this point.
            Me.Hide()
        End If
    End Sub

    ' Alasvetovalikko kaikista tallennetun pelin lähteistä: viimeisin
    ' automaattitallennus, edellinen peli, tiedosto ja lähtöasetelma.
    Private Sub BtnJatka_Click(sender As Object, e As EventArgs)
        ' Builds a new dropdown on every click, so the entries reflect which save files exist at
        ' that moment. The previous menu and its explicitly created font are disposed first.
        If chkEhdot.Checked Then
            If _jatkaValikko IsNot Nothing Then
                Dim vanhaFontti As Font = _jatkaValikko.Font
                _jatkaValikko.Dispose()
                ' The font is captured before Dispose and released afterwards, because the menu
                ' was given its own Font instance.
                vanhaFontti.Dispose()
            End If
            Dim valikko As New ContextMenuStrip With {.Font = New Font("Segoe UI", 9.0F)}
            _jatkaValikko = valikko
            Dim auto As String = PeliTallennus.AutomaattiKuvaus()
            ' The latest-autosave entry appears only when AutomaattiKuvaus returns a description.
            ' Its handler reads AutomaattiTiedosto when the entry is clicked.
            If auto IsNot Nothing Then
                valikko.Items.Add("Jatka viimeisintä:  " & auto, Nothing,
                    Sub(s2, ev2) JatkaTiedostosta(PeliTallennus.AutomaattiTiedosto))
            End If
            ' The previous-game entry depends only on whether that file exists on disk.
            If IO.File.Exists(PeliTallennus.EdellinenAutomaattiTiedosto) Then
                valikko.Items.Add("Edellinen peli (ennen viimeisintä uutta peliä)…", Nothing,
                    Sub(s2, ev2) JatkaTiedostosta(PeliTallennus.EdellinenAutomaattiTiedosto))
            End If
            ' The first separator is added only if at least one autosave entry exists. With no
            ' saves, the menu starts directly with the open-file entry, followed by a separator
            ' and the start-setup entry.
            If valikko.Items.Count > 0 Then valikko.Items.Add(New ToolStripSeparator())
            valikko.Items.Add("Avaa tallennettu peli tiedostosta (.rsim)…", Nothing,
                Sub(s2, ev2) JatkaTiedostosta(Nothing))
            valikko.Items.Add(New ToolStripSeparator())
            valikko.Items.Add("Aloita uusi peli lähtöasetelmasta (.rsla)…", Nothing,
                Sub(s2, ev2) AloitaLahtoasetelmasta())
            ' The menu opens with its top-left corner at the button's bottom-left corner.
            valikko.Show(btnJatka, New Point(0, btnJatka.Height))
        End If
    End Sub

    ' Uusi peli valmiista perustamistiedoista (lähtöasetelma).
    Private Sub AloitaLahtoasetelmasta()
        ' Proceeds only when the box is ticked and Lahtoasetelma.Avaa returns True. The form
        ' switch is the same as in BtnAloita_Click, except that PerustamisLuonnos.Tyhjenna is not
        ' called.
        If chkEhdot.Checked AndAlso Lahtoasetelma.Avaa(Me) Then
            tmrAnimaatio.Stop()
            tmrLuvut.Stop()
            ' The loaded-and-modified flag is reset here, as in the new-game path.
            PeliTallennus.LadattuMuokatusta = False
            Dim sijaintiNakyma As New SijaintiForm(Nothing, False)
            sijaintiNakyma.Show()
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Dispatches a menu choice: Nothing goes to AvaaTiedostosta, and a path goes to Jatka with
    ''' that path. In both cases this form is passed as the argument.
    ''' </summary>
    Private Sub JatkaTiedostosta(polku As String)
        If polku Is Nothing Then
            PeliTallennus.AvaaTiedostosta(Me)
        Else
            PeliTallennus.Jatka(Me, polku)
        End If
    End Sub

    ''' <summary>
    ''' Stops both timers so that no tick runs after the form is gone, then lets the base class
    ''' raise FormClosed before the shutdown check.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        If tmrAnimaatio IsNot Nothing Then tmrAnimaatio.Stop()
        If tmrLuvut IsNot Nothing Then tmrLuvut.Stop()
        ' The base call comes before the check, so FormClosed subscribers run first.
        MyBase.OnFormClosed(e)
        ' Pelin sulkeminen: kun viimeinen lomake menee kiinni, lopeta sovellus.
        If e.CloseReason <> CloseReason.ApplicationExitCall Then Sovellus.SuljeJosEiNakyviaLomakkeita(Me)
    End Sub

    Private Sub TervetuloForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub
End Class
