''' <summary>Jobs 7–10: the month screen and what it opens.</summary>
Public Class KuukausiTestit

    <Fact>
    Public Sub KuukausiAjetaanMoottorillaJaKassaSeuraaTulosta()
        ' The round is run straight through the engine with no form, so only the returned state
        ' and the unchanged game object are compared below.
        Dim peli = SuunniteltuPeli()
        Dim tila = AjaKuukausiKierros(peli, 1, 1, 1.0, 500, 0, "ei_tapahtumaa", "ei_vastausta", -1, False)
        Assert.Equal(1, tila.Vuosi)
        Assert.Equal(1, tila.Kuukausi)
        Assert.True(tila.AsiakasMaaraKk > 10)
        Dim myynti = LaskeMyyntiJaLiikevaihto(tila.AsiakasMaaraKk, tila.KeskiostosEur, peli.Myyntirakenne, 1)
        ' Without a licence the alcohol shares are not sold: turnover is the food, coffee and other
        ' share of sales net of VAT.
        Assert.Equal(LaskeMyyntiJaLiikevaihto(tila.AsiakasMaaraKk, tila.KeskiostosEur, RakenneIlmanAnniskelua(peli.Myyntirakenne), 1)("LVYhteensa"), tila.LiikevaihtoBrutto, 6)
        ' A positive lost-sales figure shows the alcohol shares were in the structure and were
        ' dropped, rather than being zero to begin with.
        Assert.True(tila.AnniskeluMenetettyMyyntiEur > 0)
        ' The month's result is the sales margin less the fixed costs, checked to six decimal
        ' places.
        Assert.Equal(tila.MyyntiKateEur - tila.KiinteätKulutEur, tila.KuukausiTulosEur, 6)
        Assert.Equal(peli.KassaYhteensa, tila.KassaAlussa)
        ' No investment term appears here, so closing cash is simply the opening cash plus the
        ' result.
        Assert.Equal(tila.KassaAlussa + tila.KuukausiTulosEur, tila.KassaLopussa, 6)
        ' The repayment must equal the drop in debt from the game's starting VierasPaaoma to the
        ' month's closing figure.
        Assert.Equal(tila.LainanLyhennysEur, peli.VierasPaaoma - tila.VierasPaaomaLopussa, 6)
        ' Equity grows by the result plus the repayment: for example, 10 000 of equity, a 1 200
        ' result and a 500 repayment give 11 700.
        Assert.Equal(peli.OmaPaaoma + tila.KuukausiTulosEur + tila.LainanLyhennysEur, tila.OmaPaaomaKk, 6)
        Assert.Contains(tila.HygieniaTulos, {"priima", "kunnossa", "puutteita", "heikko"})
    End Sub

    <Fact>
    Public Sub KuukausiAjetaanNaytollaJaSeuraavaanPaastaanSenOmallaNapilla()
        ' Aja runs the body on a fresh STA thread whose timer answers modal windows, and a failure
        ' there comes back as an exception on the test thread.
        Aja(Sub()
                Dim kuukausi = Kuukausinakyma()
                ' The cash is read before the run so that it can be compared with the month's
                ' opening cash.
                Dim kassaAlussa = Peli(kuukausi).KassaYhteensa
                ' Klikkaa matches on the start of the text, so the two spaces after the arrow must
                ' be kept, and it fails if the button is disabled or hidden.
                Klikkaa(kuukausi, "▶  Aja kuukausi")
                Dim tila = Peli(kuukausi).KuukausiHistoria(0)
                Assert.Equal(1, tila.Vuosi)
                Assert.Equal(kassaAlussa, tila.KassaAlussa)
                Assert.Equal(Peli(kuukausi).KassaYhteensa, tila.KassaLopussa)
                ' The customer label shows the month's count in N0 format followed by " hlö".
                Assert.Equal(tila.AsiakasMaaraKk.ToString("N0") & " hlö", Kentta(Of Label)(kuukausi, "lblAsiakasMaaraArvo").Text)
                ' A mouse click lands on the topmost control: the next-month button covers the run
                ' button.
                Dim ajo = Etsi(Of Button)(kuukausi, "✓ Kuukausi ajettu")
                ' Hit-testing the parent five pixels inside the run button's corner finds
                ' whichever sibling is on top there, as a real mouse click would.
                Dim kohta = ajo.Parent.GetChildAtPoint(New Point(ajo.Left + 5, ajo.Top + 5))
                Assert.StartsWith("Seuraava kuukausi", kohta.Text)
                ' Clicking the control that was found moves the game on, so AktiivinenKuukausi
                ' goes from 1 to 2.
                DirectCast(kohta, Button).PerformClick()
                Assert.Equal(2, Peli(kuukausi).AktiivinenKuukausi)
                ' In the new month the run button is enabled again.
                Assert.True(Etsi(Of Button)(kuukausi, "▶  Aja kuukausi").Enabled)
            End Sub)
    End Sub

    <Fact>
    Public Sub VuorolistaMuutetaanKuukausinakymasta()
        Aja(Sub()
                Dim kuukausi = Kuukausinakyma()
                ' The full-time hall count is read before the dialog changes it.
                Dim sali = Peli(kuukausi).Vuorolista.Kokoaikaiset(ROOLI_SALI)
                Assert.Equal("Tuntityö (h/kk):", Etsi(Of Label)(kuukausi, "Tuntityö (h").Text)
                ' Dialogissa queues the action, and the answering timer runs it inside the next
                ' modal form and then closes that form if it is still visible.
                Dialogissa(Sub(f)
                               ' The roster dialog is expected to open at round 1.
                               Assert.Equal(1, Kentta(Of Integer)(f, "_alkuKierros"))
                               Kentta(Of NumericUpDown())(f, "_nudHenk")(ROOLI_SALI).Value = sali + 2
                               Klikkaa(f, "Valmis")
                           End Sub)
                ' The click shows the dialog modally, so this line returns only after the queued
                ' action has pressed Valmis.
                Klikkaa(kuukausi, "Vuorolista…")
                ' Dialogit was cleared at the start of Aja, so exactly one program dialog must
                ' have been shown.
                Assert.Equal({GetType(VuorolistaForm)}, Dialogit)
                Dim ennen = Peli(kuukausi)
                Assert.Equal(sali + 2, ennen.Vuorolista.Kokoaikaiset(ROOLI_SALI))
                Dim vanha = ennen
                ' The roster is copied before the hall count is set back, so the edit goes to a
                ' separate roster object.
                vanha.Vuorolista = KopioiVuorolista(ennen.Vuorolista)
                vanha.Vuorolista.Kokoaikaiset(ROOLI_SALI) = sali
                Klikkaa(kuukausi, "▶  Aja kuukausi")
                ' The month is paid by the new roster.
                Dim palkat = LaskeVuorot(ennen, 1, 1, 0, 0).KokoaikaisetBrutto
                ' With two more hall workers, the new roster's full-time gross must exceed the old
                ' one's.
                Assert.True(palkat > LaskeVuorot(vanha, 1, 1, 0, 0).KokoaikaisetBrutto)
                Dim tila = Peli(kuukausi).KuukausiHistoria(0)
                ' The month's shift wages are the full-time gross plus holiday pay.
                Assert.Equal(palkat + tila.LomarahaEur, tila.VuoroPalkatEur, 6)
            End Sub)
    End Sub

    <Fact>
    Public Sub InvestointiSuunnitellaanVerrataanJaPerutaan()
        Aja(Sub()
                Dim kuukausi = Kuukausinakyma()
                Dialogissa(Sub(f)
                               Etsi(Of RadioButton)(f, "Keittiölaite").Checked = True
                               ' Index 2 of the month list becomes round 3, as the Kierros check
                               ' after the dialog shows.
                               Kentta(Of ComboBox)(f, "cmbKuukausi").SelectedIndex = 2
                               Assert.StartsWith("Keittiölaite, maksu", Kentta(Of Label)(f, "lblVertailu").Text)
                               ' Once a purchase is chosen, the chart gets a comparison series.
                               Assert.NotNull(Kentta(Of KassaEnnusteKaavio)(f, "kaavio").Vertailu)
                               Klikkaa(f, "3. Lisää suunnitelmaan")
                               ' Added once only: the same purchase is now refused.
                               Assert.False(Etsi(Of Button)(f, "3. Lisää suunnitelmaan").Enabled)
                               ' A second purchase is added so that cancelling can be shown to
                               ' remove only that one.
                               Etsi(Of RadioButton)(f, "Some-kampanja").Checked = True
                               Klikkaa(f, "3. Lisää suunnitelmaan")
                               Dim lista = Kentta(Of ListView)(f, "lvSuunnitelma")
                               lista.Items.Cast(Of ListViewItem)().First(Function(i) i.Text = "Some-kampanja").Selected = True
                               Klikkaa(f, "Peru valittu")
                               Assert.DoesNotContain(lista.Items.Cast(Of ListViewItem)(), Function(i) i.Text = "Some-kampanja")
                               Klikkaa(f, "Valmis")
                           End Sub)
                Klikkaa(kuukausi, "Investoinnit…")
                ' Single also proves the appliance was stored once.
                Dim laite = Peli(kuukausi).Investoinnit.Single(Function(i) i.Kind = INV_KEITTIOLAITE)
                Assert.Equal(3, laite.Kierros)
                ' The cancelled campaign never reaches the game's investments.
                Assert.DoesNotContain(Peli(kuukausi).Investoinnit, Function(i) i.Kind = INV_SOMEKAMPANJA)
            End Sub)
    End Sub

    <Fact>
    Public Sub AikajanaAvautuuKuukausinakymasta()
        Aja(Sub()
                Dim kuukausi = Kuukausinakyma()
                ' These are filled inside the dialog and read after the click returns, when the
                ' dialog is already closed.
                Dim teksti As String = Nothing
                Dim jana As AikajanaKontrolli = Nothing
                Dialogissa(Sub(f)
                               ' Single requires the dialog to hold exactly one text box.
                               teksti = Kaikki(Of TextBox)(f).Single().Text
                               jana = Kaikki(Of AikajanaKontrolli)(f).Single()
                           End Sub)
                Klikkaa(kuukausi, "Aikajana…")
                Assert.Equal({GetType(AikajanaDialogi)}, Dialogit)
                ' The timeline spans 60 months and carries 24 forecast points.
                Assert.Equal(60, jana.Kuukausia)
                Assert.Equal(24, jana.Ennuste.Count)
                Assert.Contains("KANNATTAVUUS", teksti)
                Assert.Contains("Nyt menossa: ", teksti)
            End Sub)
    End Sub

    ''' <summary>A die that gives the given draws in turn, for the month screen's events.</summary>
    Private Class Noppa
        Inherits Random
        ''' <summary>
        ''' The draws are handed out in the order they were given.
        ''' </summary>
        Private ReadOnly _luvut As Queue(Of Double)
        Public Sub New(ParamArray luvut As Double())
            _luvut = New Queue(Of Double)(luvut)
        End Sub
        ''' <summary>
        ''' Once the queue is empty, every draw is 0.99.
        ''' </summary>
        Public Overrides Function NextDouble() As Double
            Return If(_luvut.Count > 0, _luvut.Dequeue(), 0.99)
        End Function
        ''' <summary>
        ''' Any index drawn is always 0, so the first entry of a list is taken.
        ''' </summary>
        Public Overrides Function [Next](maksimi As Integer) As Integer
            Return 0
        End Function
    End Class

    <Fact>
    Public Sub SatunnainenTapahtumaJaPelaajanValintaKirjataanKuukauteen()
        Aja(Sub()
                ' Capital enough that no cash crisis follows the event.
                Dim kuukausi = Kuukausinakyma(vaihe2:=Sub(p) Kentta(Of NumericUpDown)(p, "nudOmaPaaoma").Value = 200000)
                ' An event is drawn, it is negative, and the first negative one: equipment failure.
                kuukausi.GetType().GetField("_satunnaisGeneroija", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(kuukausi, New Noppa(0.0, 0.99))
                Dim otsikko As String = Nothing
                Dialogissa(Sub(f)
                               ' The first label in the dialog carries the event's title.
                               otsikko = Kaikki(Of Label)(f).First().Text
                               ' With an action at the head of the queue, even an event dialog is
                               ' handed to that action, so this choice replaces the default first
                               ' option.
                               Klikkaa(f, "Korjaa heti")
                           End Sub)
                Klikkaa(kuukausi, "▶  Aja kuukausi")
                Assert.Equal("Keittiölaite hajosi!", otsikko)
                Dim tila = Peli(kuukausi).KuukausiHistoria(0)
                ' A quick repair costs 2 500 € of this month's result and cash.
                Assert.Equal(tila.MyyntiKateEur - tila.KiinteätKulutEur - 2500, tila.KuukausiTulosEur, 6)
                ' Here the investments are taken out of cash as well as the result.
                Assert.Equal(tila.KassaAlussa + tila.KuukausiTulosEur - tila.InvestoinnitEur, tila.KassaLopussa, 6)
                Assert.Equal(tila.KassaLopussa, Peli(kuukausi).KassaYhteensa)
            End Sub)
    End Sub

    <Fact>
    Public Sub KassakriisissaPankkiMyontaaLainan()
        Aja(Sub()
                ' Zero equity and a 40 000 loan are set during setup so that the first month runs
                ' into a cash crisis.
                Dim kuukausi = Kuukausinakyma(vaihe2:=Sub(p)
                                                          Kentta(Of NumericUpDown)(p, "nudOmaPaaoma").Value = 0
                                                          Kentta(Of NumericUpDown)(p, "nudLaina").Value = 40000
                                                      End Sub)
                ' The queue is empty, so the crisis message box is answered with its first button.
                Klikkaa(kuukausi, "▶  Aja kuukausi")
                Assert.Contains(Viestit, Function(v) v.StartsWith("KRIISI! Kassa on"))
                Dim tila = Peli(kuukausi).KuukausiHistoria(0)
                ' Exactly one extra loan is granted.
                Assert.Equal(1, Peli(kuukausi).LisalainojaMyonnetty)
                ' The loan grows from 40 000 to 55 000, adding 15 000.
                Assert.Equal(55000.0, Peli(kuukausi).Perustiedot.LainanMaara)
                ' The extra 15 000 lands in the month's closing cash.
                Assert.Equal(tila.KassaAlussa + tila.KuukausiTulosEur - tila.InvestoinnitEur + 15000, tila.KassaLopussa, 6)
                Assert.Equal(tila.KassaLopussa, Peli(kuukausi).KassaYhteensa)
                Assert.StartsWith("Lisärahoitus haettu", Kentta(Of Label)(kuukausi, "lblViestiOtsikko").Text)
                ' The top bar and the cash card show the cash after the loan.
                Assert.Equal($"Kassa: {tila.KassaLopussa:N0} €", Kentta(Of Label)(kuukausi, "lblKassaTilanne").Text)
                ' The cash card uses the same closing figure as the top bar.
                Assert.Equal(tila.KassaLopussa.ToString("N0") & " €", Kentta(Of Label)(kuukausi, "lblKassaArvo").Text)
            End Sub)
    End Sub

End Class
