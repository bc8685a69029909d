''' <summary>
''' Builds the printable scorecard content for a game state and turns it into a print job.
''' LuoSisalto passes the state to CalcEngine.PaivitaTuloskortit, takes the author and group from
''' RaporttiTulostus, and calls AsetaVuodet to choose the pages. Tyo lists the pages, with 0
''' standing for the summary page, and draws each one with a new TuloskorttiPiirtaja. TilaMerkinta
''' and EiKorttejaSyy build Finnish status texts from the months played out of 60.
''' </summary>
Public Class TuloskorttiSisalto
    Public Peli As CalcEngine.PeliTila
    Public Paattynyt As Boolean
    ''' <summary>
    ''' Defaults to True, so content built without a result counts as a successful run.
    ''' </summary>
    Public Onnistui As Boolean = True
    Public Yhteenveto As Boolean = True
    ''' <summary>
    ''' Holds one year number per year page. The list reference is fixed, and AsetaVuodet clears and
    ''' refills its contents.
    ''' </summary>
    Public ReadOnly Vuodet As New List(Of Integer)
    Public Tekija As String = ""
    Public Ryhma As String = ""
    Public ReadOnly Property PelatutKk() As Integer
        Get
            Return CalcEngine.PelatutKuukaudet(Peli.KuukausiHistoria)
        End Get
    End Property
    Public ReadOnly Property Kortit() As CalcEngine.Tuloskortti()
        Get
            ' A Nothing card array becomes an empty one, so Length and For Each still work.
            Return If(Peli.Tuloskortit, Array.Empty(Of CalcEngine.Tuloskortti)())
        End Get
    End Property
    Public ReadOnly Property Sivuja() As Integer
        Get
            ' With the summary and years 1–3, this gives 1 + 3 = 4.
            Return If(Yhteenveto, 1, 0) + Vuodet.Count
        End Get
    End Property
End Class

Public Module TuloskorttiTulostus

    Public Function LuoSisalto(peli As CalcEngine.PeliTila, paattynyt As Boolean,
            onnistui As Boolean, Optional vuosi As Integer = 0) As TuloskorttiSisalto
        Dim laskettu As CalcEngine.PeliTila = peli
        CalcEngine.PaivitaTuloskortit(laskettu, PeliTallennus.OHJELMAVERSIO, False)
        Dim sisalto As New TuloskorttiSisalto With {
            .Peli = laskettu, .Paattynyt = paattynyt, .Onnistui = onnistui,
            .Tekija = RaporttiTulostus.ViimeTekija, .Ryhma = RaporttiTulostus.ViimeRyhma}
        ' The default vuosi of 0 selects every year plus the summary.
        AsetaVuodet(sisalto, vuosi)
        Return sisalto
    End Function

    Public Sub AsetaVuodet(s As TuloskorttiSisalto, vuosi As Integer)
        s.Vuodet.Clear()
        Dim kortti As CalcEngine.Tuloskortti = Nothing
        ' Only a positive year that HaeTuloskortti finds gives a single-year job. Any other value
        ' falls back to all cards.
        If vuosi > 0 AndAlso CalcEngine.HaeTuloskortti(s.Peli, vuosi, kortti) Then
            s.Yhteenveto = False
            s.Vuodet.Add(vuosi)
        Else
            ' The summary page appears only when at least one card exists, so with no cards there
            ' are 0 pages.
            s.Yhteenveto = (s.Kortit.Length > 0)
            For Each kx In s.Kortit
                s.Vuodet.Add(kx.Year)
            Next
        End If
    End Sub

    Public Function Tyo(s As TuloskorttiSisalto) As TulostusTyo
        Dim sivut As New List(Of Integer)
        ' Page code 0 marks the summary, which lets Piirra tell it apart from the year pages.
        If s.Yhteenveto Then sivut.Add(0)
        sivut.AddRange(s.Vuodet)
        ' For example, year 3 alone with no summary gives "Tuloskortti_V3".
        Dim pohja As String = If(Not s.Yhteenveto AndAlso s.Vuodet.Count = 1,
            $"Tuloskortti_V{s.Vuodet(0)}", "Tuloskortit")
        Return New TulostusTyo With {
            .Nimi = If(sivut.Count = 1 AndAlso sivut(0) > 0, "Tuloskortti", "Tuloskortit"),
            .DokumenttiNimi = "RavintolaSimulaatio - tuloskortit",
            .EsikatseluOtsikko = "Tuloskorttien esikatselu",
            .Sivuja = sivut.Count,
            .Piirra = Sub(g, sivu)
                          ' Each page gets its own drawer, and the drawer is disposed after that
                          ' page.
                          Using tp As New TuloskorttiPiirtaja(g, s)
                              ' Pages arrive 1-based. For the summary plus years 1 and 2, page 1
                              ' is the summary and page 2 is year 1.
                              If sivut(sivu - 1) = 0 Then
                                  tp.Yhteenvetosivu(sivu, sivut.Count)
                              Else
                                  tp.YearPage(sivut(sivu - 1), sivu, sivut.Count)
                              End If
                          End Using
                      End Sub,
            .OletusTiedostonimi = RaporttiTulostus.TiedostoNimi(pohja, s.Peli.Perustiedot.Nimi, s.Tekija)}
    End Function

    Public Function TilaMerkinta(s As TuloskorttiSisalto, vuosi As Integer) As (Teksti As String, Keskeytetty As Boolean)
        Dim kk As Integer = s.PelatutKk
        Dim kortteja As Integer = s.Kortit.Length
        ' One card gives "V1", three give "V1–V3", and none gives an empty string.
        Dim jakso As String = If(kortteja = 1, "V1",
                                 If(kortteja > 0, $"V1–V{kortteja}", ""))
        If Not s.Paattynyt Then
            If vuosi > 0 Then
                ' For example, vuosi 2 reports month 24 / 60.
                Return ($"Simulaatio kesken – tilanne vuoden {vuosi} lopussa " &
                    $"(kuukausi {vuosi * 12} / 60). Lopullinen tulos selviää loppuanalyysissa.", True)
            End If
            Return ($"Simulaatio kesken – pelattu {kk} / 60 kk. " &
                $"Tuloskortit täysistä vuosista {jakso}. " &
                "Lopullinen tulos selviää loppuanalyysissa.", True)
        End If
        ' Only a finished, successful game with at least 60 months returns False for the
        ' interrupted flag.
        If kk >= 60 AndAlso s.Onnistui Then
            Return ("Simulaatio pelattu loppuun (60 / 60 kk). " &
                "Tuloskortit kaikista viidestä vuodesta.", False)
        End If
        Dim tila As String = If(s.Onnistui, "lopetettu kesken", "konkurssi")
        Dim teksti As String = $"Peli päättyi kuukauteen {kk} / 60 ({tila}). "
        If kortteja = 0 Then
            teksti &= "Yhtään vuotta ei pelattu kokonaan, joten tuloskortteja ei ole; " &
                      "tiedot ovat tulosraportissa."
        ElseIf kk Mod 12 = 0 Then
            teksti &= $"Tuloskortit vuosista {jakso}."
        Else
            teksti &= $"Tuloskortit vain täysistä vuosista {jakso}; " &
                      $"vuoden {kortteja + 1} tiedot ovat tulosraportissa."
        End If
        If s.Onnistui Then
            teksti &= " Kesken lopetettua peliä ei luokitella; " &
                      "täysien vuosien kortit näyttävät oman kokonaistilansa."
        End If
        Return (teksti, True)
    End Function

    Public Function EiKorttejaSyy(s As TuloskorttiSisalto) As String
        ' An empty string means cards exist, so there is no reason to show.
        If s.Kortit.Length > 0 Then Return ""
        Dim kk As Integer = s.PelatutKk
        ' An ended game with no cards stopped before month 12. A running game simply hasn't
        ' reached a year end yet.
        If s.Paattynyt Then
            Return $"Peli päättyi kuukauteen {kk} / 60 ennen ensimmäisen vuoden loppua, " &
                   "joten tuloskortteja ei ole. " &
                   "Tuloskortti tehdään vain täysistä vuosista (12 kk); " &
                   "pelin tiedot ovat tulosraportissa."
        End If
        Return "Tuloskortti tehdään vuoden lopussa, kun vuoden kaikki 12 kuukautta on pelattu."
    End Function

End Module
