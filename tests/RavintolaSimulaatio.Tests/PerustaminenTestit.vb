' These tests walk the four founding steps (location, founding details, sales structure and
' delivery model) through the program's own welcome screen and buttons, then read the forms'
' private fields and the game state that each step hands on. Each step's form is looked up with
' Nakyva right after the click that moves to it, because going back or forward can dispose the old
' form. PerustamisLuonnos holds a draft that survives moving back and forth between steps, and it
' is cleared once the simulation starts. Dialogit and Viestit record the dialogs and messages
' shown during a run.
Imports System.Reflection

''' <summary>Jobs 2–5: the four steps that found a new restaurant.</summary>
Public Class PerustaminenTestit

    ''' <summary>
    ''' Raises Click on a control that has no PerformClick, such as a Label, by calling the
    ''' protected Control.OnClick through reflection.
    ''' </summary>
    Private Shared Sub Napsauta(c As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Tests that picking a location updates the shown demand at once, and that both navigation
    ''' directions carry or drop the location.
    ''' </summary>
    <Fact>
    Public Sub SijaintiPaivittaaKysynnanJaVieEteenTaiTakaisin()
        Aja(Sub()
                Dim tervetulo = Polut.Tervetulo()
                Klikkaa(tervetulo, "Aloita simulaatio")
                Dim sijainti = Nakyva(Of SijaintiForm)()
                Dim asiakkaat = Kentta(Of Label)(sijainti, "lblAsiakasMaaraArvo")
                Dim alussa = asiakkaat.Text
                ' The office radio button must change the customer count text on its own, before
                ' any other input.
                Etsi(Of RadioButton)(sijainti, "Toimistokeskittymä").Checked = True
                Assert.NotEqual(alussa, asiakkaat.Text)
                Dim toimistossa = asiakkaat.Text
                ' A new dwell slider value must change the count again, so the slider also feeds
                ' the demand.
                Kentta(Of TrackBar)(sijainti, "trkOlesk").Value = 30
                Assert.NotEqual(toimistossa, asiakkaat.Text)
                Etsi(Of CheckBox)(sijainti, "Suuri työnantaja").Checked = True
                Etsi(Of CheckBox)(sijainti, "Oman rakennuksen").Checked = True
                Dim jana = Kentta(Of AikajanaKontrolli)(sijainti, "janaSijainti")
                ' Both ticked boxes reach the timeline's location profile as flags, and the type
                ' stays the one the office radio button set.
                Assert.True(jana.Sijainti.AnkkuriTyonantaja AndAlso jana.Sijainti.HairioRemontti)
                Assert.Equal("toimisto", jana.Sijainti.Tyyppi)
                Napsauta(Kentta(Of Label)(sijainti, "lblAikajanaOtsikko"))
                ' The array equality holds only if the title click opened exactly one dialog, of
                ' this type.
                Assert.Equal({GetType(AikajanaDialogi)}, Dialogit)
                Klikkaa(sijainti, "Edellinen")
                Assert.True(tervetulo.Visible)
                ' Going back disposes the location form, so the next start needs a new lookup.
                Assert.True(sijainti.IsDisposed)
                Klikkaa(tervetulo, "Aloita simulaatio")
                sijainti = Nakyva(Of SijaintiForm)()
                Etsi(Of RadioButton)(sijainti, "Esikaupunki").Checked = True
                Klikkaa(sijainti, "Seuraava")
                ' The suburb option is stored as the type "lahio", and the founding form receives
                ' it in _sijainti.
                Assert.Equal("lahio", Kentta(Of SijaintiProfiili)(Nakyva(Of PerustamisForm)(), "_sijainti").Tyyppi)
            End Sub)
    End Sub

    ''' <summary>
    ''' Tests that an empty name blocks moving on, that the roster dialog changes wages, and that
    ''' the draft keeps step 2 values across a round trip.
    ''' </summary>
    <Fact>
    Public Sub PerustamistiedotTarkistetaanJaLuonnosSailyy()
        Aja(Sub()
                Klikkaa(Polut.Tervetulo(), "Aloita simulaatio")
                Klikkaa(Nakyva(Of SijaintiForm)(), "Seuraava")
                Dim perustaminen = Nakyva(Of PerustamisForm)()
                ' The cash forecast chart holds 24 entries as soon as the form opens.
                Assert.Equal(24, Kentta(Of KassaEnnusteKaavio)(perustaminen, "kaavioEnnuste").Ennuste.Count)
                Assert.NotNull(Kentta(Of KulurakennePalkki)(perustaminen, "kuluPalkki").Arvio.Title)
                Dim suositus = Kentta(Of Label)(perustaminen, "lblPuskuriSuositus")
                ' The buffer label shows the form's own suggestion in N0 format with a euro
                ' suffix, so both follow the same culture.
                Assert.Equal(perustaminen.KassaPuskuriSuositus.ToString("N0") & " €", suositus.Text)
                Dim nimi = Kentta(Of TextBox)(perustaminen, "txtNimi")
                nimi.Text = ""
                Klikkaa(perustaminen, "Seuraava")
                ' Exactly one message and a still visible form show that validation stopped the
                ' step change.
                Assert.Equal("Anna ravintolalle nimi.", Viestit.Single())
                Assert.True(perustaminen.Visible)
                ' The roster dialog sets the staff: five cooks give higher wages.
                Dim palkat = Kentta(Of NumericUpDown)(perustaminen, "nudPalkat").Value
                ' The handler is registered before the click that opens the roster, so it runs
                ' inside the dialog.
                Dialogissa(Sub(f)
                               ' The first staff count is set to 5, which later appears as
                               ' Kokoaikaiset(0) in the draft's roster.
                               Kentta(Of NumericUpDown())(f, "_nudHenk")(0).Value = 5
                               Klikkaa(f, "Valmis")
                           End Sub)
                Klikkaa(perustaminen, "Vuorolista…")
                Assert.Equal({GetType(VuorolistaForm)}, Dialogit)
                Assert.True(Kentta(Of NumericUpDown)(perustaminen, "nudPalkat").Value > palkat)
                nimi.Text = "Kulmabistro"
                Kentta(Of NumericUpDown)(perustaminen, "nudVuokra").Value = 4321
                ' Back to step 1 and forward again: the draft keeps the step 2 values.
                Klikkaa(perustaminen, "← Sijaintianalyysi")
                Klikkaa(Nakyva(Of SijaintiForm)(), "Seuraava")
                ' The step 2 form is looked up again after the round trip, so the asserted values
                ' must come from the draft.
                perustaminen = Nakyva(Of PerustamisForm)()
                Assert.Equal("Kulmabistro", Kentta(Of TextBox)(perustaminen, "txtNimi").Text)
                Assert.Equal(4321D, Kentta(Of NumericUpDown)(perustaminen, "nudVuokra").Value)
                Assert.Equal(5, PerustamisLuonnos.Vuorolista.Kokoaikaiset(0))
                Klikkaa(perustaminen, "Seuraava")
                ' The name reaches the sales structure step through its _perustiedot.
                Assert.Equal("Kulmabistro", Kentta(Of RavintolaPerustiedot)(Nakyva(Of MyyntiRakenneForm)(), "_perustiedot").Nimi)
            End Sub)
    End Sub

    ''' <summary>
    ''' Tests that the product group shares must add up to 100 % before the delivery step opens.
    ''' </summary>
    <Fact>
    Public Sub MyyntirakenteenOsuuksienOnOltava100()
        Aja(Sub()
                Klikkaa(Polut.Tervetulo(), "Aloita simulaatio")
                Klikkaa(Nakyva(Of SijaintiForm)(), "Seuraava")
                Klikkaa(Nakyva(Of PerustamisForm)(), "Seuraava")
                ' Messages from earlier steps are dropped, so Single below sees only the
                ' validation message.
                Viestit.Clear()
                Dim myynti = Nakyva(Of MyyntiRakenneForm)()
                Assert.Equal(24, Kentta(Of KassaEnnusteKaavio)(myynti, "kaavioEnnuste").Ennuste.Count)
                Assert.EndsWith(" €", Kentta(Of Label)(myynti, "lblLVNormaaliArvo").Text)
                Dim palkit = Kentta(Of Panel())(myynti, "_kausiPalkit")
                ' The tallest seasonal bar is 120 pixels high.
                Assert.Equal(120, palkit.Max(Function(p) p.Height))
                Dim osuudet = Kentta(Of NumericUpDown(,))(myynti, "_tuoteryhmaNudit")
                Dim ruoka = osuudet(0, 0).Value
                ' Lowering the first group by 10 makes the total 90,0 %, which shows the default
                ' shares sum to 100.
                osuudet(0, 0).Value = ruoka - 10
                Klikkaa(myynti, "Seuraava")
                ' The decimal comma in the expected text follows the culture the message is
                ' formatted in.
                Assert.StartsWith("Tuoteryhmien osuudet yhteensä 90,0 %", Viestit.Single())
                Assert.True(myynti.Visible)
                ' Adding the 10 to group 5 restores 100 % while the first group keeps its lowered
                ' share.
                osuudet(5, 0).Value += 10
                Klikkaa(myynti, "Seuraava")
                Dim kuljetus = Nakyva(Of KuljetusForm)()
                ' The lowered first share arrives in the game state as RuokaOsuus.
                Assert.Equal(ruoka - 10, CDec(Peli(kuljetus).Myyntirakenne.RuokaOsuus))
            End Sub)
    End Sub

    <Fact>
    Public Sub KuljetusmalliVertaillaanJaSimulaatioAlkaaVaiheidenTiedoilla()
        Aja(Sub()
                ' Every step's action runs before that step's Seuraava click.
                Dim kuukausi = Kuukausinakyma(
                    vaihe1:=Sub(s)
                                ' Demand above the seats' capacity.
                                Kentta(Of TrackBar)(s, "trkOlesk").Value = 100
                                ' All six demand sources are ticked on top of the maximum dwell
                                ' value.
                                For Each nimi In {"chkTeatteri", "chkKeikkapaikka", "chkYliopisto", "chkUrheiluareena", "chkTyonantaja", "chkTuristi"}
                                    Kentta(Of CheckBox)(s, nimi).Checked = True
                                Next
                            End Sub,
                    vaihe2:=Sub(p) Kentta(Of TextBox)(p, "txtNimi").Text = "Kotikeittiö",
                    vaihe4:=Sub(k)
                                ' Before a model is chosen, the monthly orders label shows a dash
                                ' instead of a number.
                                Assert.Equal("—", Kentta(Of Label)(k, "lblKkTilaukset").Text)
                                Etsi(Of RadioButton)(k, "Kuljetusalusta kuljettaa").Checked = True
                                ' Entry 7 of the delivery table shows a euro amount once the
                                ' platform model is picked.
                                Assert.EndsWith(" €", Kentta(Of Label())(k, "_tauluKuljetus")(7).Text)
                                Assert.True(CInt(Kentta(Of Label)(k, "lblKkTilaukset").Text) > 0)
                                ' Deliveries on quiet days only: the full dining room fills the seats of those who move.
                                Kentta(Of ComboBox)(k, "cmbPaivat").SelectedIndex = 1
                                ' With deliveries on quiet days only, the monthly loss is 0 € and
                                ' a positive count moves.
                                Assert.Equal("0 €", Kentta(Of Label)(k, "lblKkMenetys").Text)
                                Assert.True(CInt(Kentta(Of Label)(k, "lblKkSiirtyy").Text) > 0)
                            End Sub)
                Dim peli = Polut.Peli(kuukausi)
                Assert.Equal("Kotikeittiö", peli.Perustiedot.Nimi)
                ' Step 1 did not change the type, so the game keeps "kantakaupunki".
                Assert.Equal("kantakaupunki", peli.Sijainti.Tyyppi)
                Assert.Equal(KULJETUS_ALUSTA, peli.Kuljetus.Malli)
                Assert.True(peli.KuljetusKaytossa)
                ' Starting cash is equity plus loan.
                Assert.Equal(peli.Perustiedot.AlkupaaomaMaara + peli.Perustiedot.LainanMaara, peli.KassaYhteensa)
                Assert.True(peli.PuskuriSuositusAlussa > 0)
                ' The founding draft is cleared when the simulation starts.
                Assert.False(PerustamisLuonnos.OnPerustiedot)
            End Sub)
    End Sub

End Class
