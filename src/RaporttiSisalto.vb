''' <summary>Tulosraportin sisältö: pelin tila, tunnusluvut ja analyysiosat.</summary>
Public Class RaporttiSisalto
    Public Peli As CalcEngine.PeliTila
    Public Onnistui As Boolean
    Public Keskeytetty As Boolean
    ''' <summary>
    ''' The text fields start as empty strings rather than Nothing, so they can be joined or
    ''' compared without a null check unless a caller assigns Nothing.
    ''' </summary>
    Public Otsikko As String = ""
    Public Pisteet As Integer
    Public PisteTeksti As String = ""
    Public KriittisetHetket As String = ""
    Public Tekija As String = ""
    Public Ryhma As String = ""
    ''' <summary>
    ''' ReadOnly fixes only the list reference. Callers fill these lists with Add, and Osa searches
    ''' Analyysit in insertion order.
    ''' </summary>
    Public ReadOnly Tunnusluvut As New List(Of RaporttiRivi)
    Public ReadOnly Analyysit As New List(Of RaporttiOsa)

    ''' <summary>Analyysiosa tunnisteen mukaan, tai Nothing.</summary>
    Public Function Osa(tunniste As String) As RaporttiOsa
        ' FirstOrDefault returns the first section whose Tunniste matches, so when identifiers are
        ' duplicated the later sections are never found. If nothing matches, the result is
        ' Nothing.
        Return Analyysit.FirstOrDefault(Function(o) o.Tunniste = tunniste)
    End Function
End Class

''' <summary>Raportin tunnuslukurivi.</summary>
Public Class RaporttiRivi
    Public Nimi As String
    Public Arvo As String
    Public Vari As Color

    Public Sub New(nimi As String, arvo As String, vari As Color)
        Me.Nimi = nimi
        Me.Arvo = arvo
        Me.Vari = vari
    End Sub
End Class

''' <summary>Raportin analyysiosa.</summary>
Public Class RaporttiOsa
    Public Tunniste As String
    Public Otsikko As String
    Public Teksti As String
    Public Tausta As Color
    Public OtsikkoVari As Color

    ''' <summary>
    ''' The constructor stores each argument unchanged and checks none of them.
    ''' </summary>
    Public Sub New(tunniste As String, otsikko As String, teksti As String, tausta As Color, otsikkoVari As Color)
        Me.Tunniste = tunniste
        Me.Otsikko = otsikko
        Me.Teksti = teksti
        Me.Tausta = tausta
        Me.OtsikkoVari = otsikkoVari
    End Sub
End Class
