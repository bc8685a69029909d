''' <summary>Jobs 7–10: the month screen and what it opens.</summary>
Public Class KuukausiTestit

    <Fact>
    Public Sub KuukausiAjetaanMoottorillaJaKassaSeuraaTulosta()
        Dim peli = SuunniteltuPeli()
        Dim tila = AjaKuukausiKierros(peli, 1, 1, 1.0, 500, 0, "ei_tapahtumaa", "ei_vastausta", -1, False)
        Assert.Equal(1, tila.Vuosi)
        Assert.Equal(1, tila.Kuukausi)
        Assert.True(tila.AsiakasMaaraKk > 10)
        Dim myynti = LaskeMyyntiJaLiikevaihto(tila.AsiakasMaaraKk, tila.KeskiostosEur, peli.Myyntirakenne, 1)
        ' Without a licence the alcohol shares are not sold: turnover is the food, coffee and other
        ' share of sales net of VAT.
        Assert.Equal(LaskeMyyntiJaLiikevaihto(tila.AsiakasMaaraKk, tila.KeskiostosEur, RakenneIlmanAnniskelua(peli.Myyntirakenne), 1)("LVYhteensa"), tila.LiikevaihtoBrutto, 6)
        Assert.True(tila.AnniskeluMenetettyMyyntiEur > 0)
        Assert.Equal(tila.MyyntiKateEur - tila.KiinteätKulutEur, tila.KuukausiTulosEur, 6)
        Assert.Equal(peli.KassaYhteensa, tila.KassaAlussa)
        Assert.Equal(tila.KassaAlussa + tila.KuukausiTulosEur, tila.KassaLopussa, 6)
        Assert.Equal(tila.LainanLyhennysEur, peli.VierasPaaoma - tila.VierasPaaomaLopussa, 6)
        Assert.Equal(peli.OmaPaaoma + tila.KuukausiTulosEur + tila.LainanLyhennysEur, tila.OmaPaaomaKk, 6)
        Assert.Contains(tila.HygieniaTulos, {"priima", "kunnossa", "puutteita", "heikko"})
    End Sub

    <Fact>
    Public Sub KuukausiAjetaanNaytollaJaSeuraavaanPaastaanSenOmallaNapilla()
        Aja(Sub()
                Dim kuukausi = Kuukausinakyma()
                Dim kassaAlussa = Peli(kuukausi).KassaYhteensa
                Klikkaa(kuukausi, "▶  Aja kuukausi")
                Dim tila = Peli(kuukausi).KuukausiHistoria(0)
                Assert.Equal(1, tila.Vuosi)
                Assert.Equal(kassaAlussa, tila.KassaAlussa)
                Assert.Equal(Peli(kuukausi).KassaYhteensa, tila.KassaLopussa)
                Assert.Equal(tila.AsiakasMaaraKk.ToString("N0") & " hlö", Kentta(Of Label)(kuukausi, "lblAsiakasMaaraArvo").Text)
                ' A mouse click lands on the topmost control: the next-month button covers the run
                ' button.
                Dim ajo = Etsi(Of Button)(kuukausi, "✓ Kuukausi ajettu")
                Dim kohta = ajo.Parent.GetChildAtPoint(New Point(ajo.Left + 5, ajo.Top + 5))
                Assert.StartsWith("Seuraava kuukausi", kohta.Text)
                DirectCast(kohta, Button).PerformClick()
                Assert.Equal(2, Peli(kuukausi).AktiivinenKuukausi)
                Assert.True(Etsi(Of Button)(kuukausi, "▶  Aja kuukausi").Enabled)
            End Sub)
    End Sub

End Class
