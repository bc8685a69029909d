Imports System.Reflection
Imports Microsoft.VisualBasic.ApplicationServices

''' <summary>The program's own paths from its start, as a player takes them.</summary>
Public Module Polut

    ''' <summary>
    ''' The welcome screen as the start creates it, once loading has ended and the terms box is
    ''' ticked.
    ''' </summary>
    Public Function Tervetulo(Optional kuittaa As Boolean = True) As TervetuloForm
        Dim sovellus As New Global.RavintolaSimulaatio.My.MyApplication()
        Dim tyyppi = GetType(WindowsFormsApplicationBase)
        tyyppi.GetMethod("OnCreateMainForm", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(sovellus, Nothing)
        Dim lomake = DirectCast(tyyppi.GetProperty("MainForm", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(sovellus), TervetuloForm)
        lomake.Show()
        If kuittaa Then
            Etsi(Of CheckBox)(lomake, "Ymmärrän").Checked = True
            Dim kello = Diagnostics.Stopwatch.StartNew()
            While Not Etsi(Of Button)(lomake, "Aloita simulaatio").Enabled AndAlso kello.ElapsedMilliseconds < 10000
                Odota(20)
            End While
        End If
        Return lomake
    End Function

    ''' <summary>
    ''' A new game from the welcome screen through steps 1–4 with their own buttons. The actions
    ''' change a step before moving on.
    ''' </summary>
    Public Function Kuukausinakyma(Optional vaihe1 As Action(Of SijaintiForm) = Nothing,
                                   Optional vaihe2 As Action(Of PerustamisForm) = Nothing,
                                   Optional vaihe4 As Action(Of KuljetusForm) = Nothing) As KuukausiForm
        Klikkaa(Tervetulo(), "Aloita simulaatio")
        Dim sijainti = Nakyva(Of SijaintiForm)()
        vaihe1?.Invoke(sijainti)
        Klikkaa(sijainti, "Seuraava")
        Dim perustaminen = Nakyva(Of PerustamisForm)()
        vaihe2?.Invoke(perustaminen)
        Klikkaa(perustaminen, "Seuraava")
        Klikkaa(Nakyva(Of MyyntiRakenneForm)(), "Seuraava")
        Dim kuljetus = Nakyva(Of KuljetusForm)()
        vaihe4?.Invoke(kuljetus)
        Klikkaa(kuljetus, "Aloita simulaatio")
        Dim kuukausi = Nakyva(Of KuukausiForm)()
        ' The month screen asks about the serving licence when it is first shown (answered with
        ' its first option). What was shown on the way is forgotten.
        Odota(100)
        Viestit.Clear()
        Dialogit.Clear()
        Return kuukausi
    End Function

    ''' <summary>Runs the month on the month screen and moves on to the next one.</summary>
    Public Sub AjaKuukausi(kuukausi As KuukausiForm, Optional seuraavaan As Boolean = True)
        Klikkaa(kuukausi, "▶  Aja kuukausi")
        If seuraavaan AndAlso kuukausi.Visible AndAlso Peli(kuukausi).AktiivinenKuukausi < 12 Then Klikkaa(kuukausi, "Seuraava kuukausi")
    End Sub

    ''' <summary>A restaurant with capital enough to play a year without a crisis.</summary>
    Public Function VakavaraisenVuosi() As KuukausiForm
        Dim kuukausi = Kuukausinakyma(vaihe2:=Sub(p) Kentta(Of NumericUpDown)(p, "nudOmaPaaoma").Value = 500000)
        For k = 1 To 12
            AjaKuukausi(kuukausi)
        Next
        Viestit.Clear()
        Dialogit.Clear()
        Return kuukausi
    End Function

    ''' <summary>A restaurant whose cash runs out in its first month.</summary>
    Public Function Konkurssi() As LoppuAnalyysiForm
        Dim kuukausi = Kuukausinakyma(vaihe2:=Sub(p)
                                                  Kentta(Of NumericUpDown)(p, "nudOmaPaaoma").Value = 0
                                                  Kentta(Of NumericUpDown)(p, "nudLaina").Value = 1000
                                                  Kentta(Of NumericUpDown)(p, "nudVuokra").Value = 30000
                                              End Sub)
        Klikkaa(kuukausi, "▶  Aja kuukausi")
        Assert.StartsWith("KONKURSSI — Kassa on tyhjentynyt.", Viestit.Last())
        Assert.False(kuukausi.Visible)
        ' A random event of the month may have come before.
        Viestit.Clear()
        Dialogit.Clear()
        Return Nakyva(Of LoppuAnalyysiForm)()
    End Function

    ''' <summary>The game state that the screen holds.</summary>
    Public Function Peli(lomake As Form) As PeliTila
        Return Kentta(Of PeliTila)(lomake, "_peli")
    End Function

    ''' <summary>A game built the way MyyntiRakenneForm hands it on to the delivery step.</summary>
    Public Function SuunniteltuPeli(Optional kassa As Double = 70000) As PeliTila
        Dim perustiedot As New RavintolaPerustiedot With {
            .Nimi = "Testibistro", .Konsepti = "Perheravintola",
            .AsiakaspaikatSisalla = 60, .Vuokra = 3000, .AlkupaaomaMaara = kassa - 50000, .LainanMaara = 50000,
            .LainanKorko = 4.5, .LainanTakaisinmaksuKk = 84, .PalkkaYhteensa = 8000, .TuntityontekijatKk = 2000,
            .YEL = 312, .EnergiaJaMuut = 1200, .OmavalvontaBudjetti = 600}
        Return New PeliTila With {
            .Perustiedot = perustiedot, .Sijainti = New SijaintiProfiili With {.Tyyppi = "kantakaupunki", .OleskeluPotentiaali = 65},
            .Myyntirakenne = AlustaMyyntiRakenne(), .KassaYhteensa = perustiedot.AlkupaaomaMaara + perustiedot.LainanMaara,
            .MaineIndeksi = 70, .Palvelutaso = 75, .HygieniaIndeksi = 80, .HenkilostoViihtyisyys = 75,
            .KantaAsiakasKerroin = 1.0, .Keskiostos = 24, .AktiivinenVuosi = 1, .AktiivinenKuukausi = 1,
            .OmaPaaoma = perustiedot.AlkupaaomaMaara, .VierasPaaoma = perustiedot.LainanMaara,
            .KuukausiHistoria = New KuukausiTila(59) {}}
    End Function

End Module
