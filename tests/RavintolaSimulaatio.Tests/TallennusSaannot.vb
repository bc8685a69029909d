''' <summary>The save file's rules: the game state survives, and edits are noticed.</summary>
Public Class TallennusSaannot

    ''' <summary>
    ''' Tests that a saved game reads back equal, and that an edited value or a removed checksum
    ''' sets the edited flag.
    ''' </summary>
    <Fact>
    Public Sub PelitilaSailyyTallennuksessaJaMuokkausHuomataan()
        Dim peli = SuunniteltuPeli()
        ' A roster, an investment and one played month are added so that nested parts also go
        ' through the file.
        peli.Vuorolista = LuoOletusVuorolista(peli.Perustiedot, peli.Sijainti)
        peli.VuorolistaKaytossa = True
        peli.Investoinnit = {LuoInvestointi(INV_ANNISKELU, 2)}
        peli.KuukausiHistoria(0) = AjaKuukausiKierros(peli, 1, 1, 1.0, 0, 0, "ei_tapahtumaa", "ei_vastausta", -1, False)
        Dim polku = TestiTiedosto("saanto.rsim")
        PeliTallennus.Kirjoita(polku, New PeliTallennusTiedosto With {.Peli = peli, .MarkkinointiPutki = {100, 200}})
        Dim muokattu As Boolean
        ' Lue writes the edited flag into muokattu, which is passed by reference.
        Dim luettu = PeliTallennus.Lue(polku, muokattu)
        Assert.False(muokattu)
        Assert.Equal(peli.KuukausiHistoria(0).KassaLopussa, luettu.Peli.KuukausiHistoria(0).KassaLopussa)
        Assert.Equal(peli.KuukausiHistoria(0).KiinteätKulutEur, luettu.Peli.KuukausiHistoria(0).KiinteätKulutEur)
        Assert.Equal(peli.Vuorolista.LomaPaivat, luettu.Peli.Vuorolista.LomaPaivat)
        Assert.Equal(peli.Vuorolista.Kokoaikaiset, luettu.Peli.Vuorolista.Kokoaikaiset)
        Assert.Equal(ANNISKELU_LUPAMAKSU, luettu.Peli.Investoinnit.Single().ExpensePart)
        Assert.Equal({100.0, 200.0}, luettu.MarkkinointiPutki)
        Assert.Equal(PeliTallennus.TIEDOSTOVERSIO, luettu.OhjelmaVersio)
        ' A changed number or a missing checksum marks the file as edited.
        Dim teksti = IO.File.ReadAllText(polku)
        ' The save is plain XML text, so one value can be swapped; the new value 25 is still read
        ' in, and the flag is raised.
        IO.File.WriteAllText(polku, teksti.Replace("<Keskiostos>24</Keskiostos>", "<Keskiostos>25</Keskiostos>"))
        Assert.Equal(25.0, PeliTallennus.Lue(polku, muokattu).Peli.Keskiostos)
        Assert.True(muokattu)
        ' Everything from the last "<!--tarkiste:" onward is cut off, removing the checksum.
        IO.File.WriteAllText(polku, teksti.Substring(0, teksti.LastIndexOf("<!--tarkiste:")))
        PeliTallennus.Lue(polku, muokattu)
        Assert.True(muokattu)
    End Sub

    ''' <summary>
    ''' Tests that missing or out-of-range values are filled in when a save is read.
    ''' </summary>
    <Fact>
    Public Sub VajaaTallennusTaydennetaanLuettaessa()
        Dim polku = TestiTiedosto("vajaa.rsim")
        Dim peli = SuunniteltuPeli()
        ' The save holds 12 history slots, month 14, factor 0, a three-slot pipeline and an empty
        ' stage; the read gives 60 slots, month 12, factor 1.0, {0, 0} and the month stage.
        peli.KuukausiHistoria = New KuukausiTila(11) {}
        peli.AktiivinenKuukausi = 14
        peli.KantaAsiakasKerroin = 0
        PeliTallennus.Kirjoita(polku, New PeliTallennusTiedosto With {.Peli = peli, .MarkkinointiPutki = {1, 2, 3}, .Vaihe = ""})
        ' A literal False passed by reference makes Lue write the flag to a temporary, so it is
        ' discarded.
        Dim luettu = PeliTallennus.Lue(polku, False)
        Assert.Equal(60, luettu.Peli.KuukausiHistoria.Length)
        Assert.Equal(12, luettu.Peli.AktiivinenKuukausi)
        Assert.Equal(1.0, luettu.Peli.KantaAsiakasKerroin)
        Assert.Equal({0.0, 0.0}, luettu.MarkkinointiPutki)
        Assert.Equal(PeliTallennus.VAIHE_KUUKAUSI, luettu.Vaihe)
        ' Month 12 appears as joulukuu in the description.
        Assert.StartsWith("Testibistro — vuosi 1, joulukuu", PeliTallennus.Kuvaus(luettu))
    End Sub

End Class
