''' <summary>Uuden ravintolan perustamisen keskeneräiset valinnat.</summary>
Public Module PerustamisLuonnos
    ''' <summary>
    ''' Each On-flag pairs with the value declared after it. Tyhjenna resets both together, and
    ''' ValittuVuorolista checks OnVuorolistaValinta before it reads Vuorolista.
    ''' </summary>
    Public OnSijainti As Boolean
    Public Sijainti As CalcEngine.SijaintiProfiili
    Public OnPerustiedot As Boolean
    Public Perustiedot As CalcEngine.RavintolaPerustiedot
    Public YELSyotetty As Double
    Public YELAloittaja As Boolean
    Public PerustiedotSijaintiTyyppi As String
    Public PerustiedotTerassiAnkkuri As Boolean
    Public OnMyyntirakenne As Boolean
    Public Myyntirakenne As CalcEngine.MyyntiRakenne
    Public Keskiostos As Double
    Public OnKuljetus As Boolean
    Public Kuljetus As CalcEngine.KuljetusSopimus
    Public KuljetusPaivat As Integer
    Public OnVuorolistaValinta As Boolean
    Public VuorolistaKaytossa As Boolean
    Public Vuorolista As CalcEngine.VuorolistaTiedot
    Public VuorolistaMuokattu As Boolean
    Public OmavalvontaMuokattu As Boolean
    ''' <summary>
    ''' -1 is the unset index. Both this initializer and Tyhjenna use it instead of the Integer
    ''' default of 0.
    ''' </summary>
    Public KonseptiIndeksi As Integer = -1

    ''' <summary>Valittu vuorolista kopiona, tai Nothing jos vuorolistaa ei käytetä.</summary>
    Public Function ValittuVuorolista() As CalcEngine.VuorolistaTiedot?
        ' All three conditions must hold. Tyhjenna resets Vuorolista to Nothing, which leaves its
        ' Kokoaikaiset as Nothing, so the function returns Nothing even if the flags are later set
        ' without a roster being assigned.
        If OnVuorolistaValinta AndAlso VuorolistaKaytossa AndAlso Vuorolista.Kokoaikaiset IsNot Nothing Then
            Return CalcEngine.KopioiVuorolista(Vuorolista)
        End If
        Return Nothing
    End Function

    ''' <summary>Tyhjentää kaikki valinnat.</summary>
    Public Sub Tyhjenna()
        OnSijainti = False
        Sijainti = Nothing
        OnPerustiedot = False
        Perustiedot = Nothing
        YELSyotetty = 0
        YELAloittaja = False
        KonseptiIndeksi = -1
        PerustiedotSijaintiTyyppi = Nothing
        PerustiedotTerassiAnkkuri = False
        OnMyyntirakenne = False
        Myyntirakenne = Nothing
        Keskiostos = 0
        OnKuljetus = False
        Kuljetus = Nothing
        KuljetusPaivat = 0
        OnVuorolistaValinta = False
        VuorolistaKaytossa = False
        Vuorolista = Nothing
        VuorolistaMuokattu = False
        OmavalvontaMuokattu = False
        ' Tyhjenna ends by calling Lahtoasetelma.Unohda, so every reset of the draft also reaches
        ' Lahtoasetelma.
        Lahtoasetelma.Unohda()
    End Sub
End Module
