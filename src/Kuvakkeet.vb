' Maps a level string to a star image, star text and display name, and sets a form's window icon
' from .ico files in the startup folder. TahtiKuvake picks the file with TiedostoNimi and loads it
' through LataaKuvana and LataaIkonina. Successful images are cached, while a failed load returns
' Nothing and is tried again on the next call.
Imports System.IO

Public Module Kuvakkeet
    Public Const LOGO_TIEDOSTO As String = "RS_OmaValvonta_Logo.ico"

    ' Ladattujen tähtikuvakkeiden välimuisti
    Private ReadOnly _valimuisti As New Dictionary(Of String, Image)

    Public Function TahtiKuvake(taso As String, koko As Integer) As Image
        Dim tiedosto = TiedostoNimi(taso)
        ' The key joins file name and pixel size, e.g. "RS_OmaValvonta_Icon_3star.ico|16", so each
        ' size is cached separately and a hit returns the same Image object to every caller.
        Dim avain = tiedosto & "|" & koko.ToString()
        If _valimuisti.ContainsKey(avain) Then Return _valimuisti(avain)

        Dim kuva = LataaKuvana(tiedosto, koko)
        If kuva IsNot Nothing Then _valimuisti(avain) = kuva
        Return kuva
    End Function

    Public Function TahtiTeksti(taso As String) As String
        ' TahtiTeksti, TasoNimi and TiedostoNimi know the same three level strings, and any other
        ' value, Nothing included, falls to the one-star case, so a new level must be added to all
        ' three.
        Select Case taso
            Case "priima" : Return "★★★★"
            Case "kunnossa" : Return "★★★"
            Case "puutteita" : Return "★★"
            Case Else : Return "★"
        End Select
    End Function

    Public Function TasoNimi(taso As String) As String
        Select Case taso
            Case "priima" : Return "Priima"
            Case "kunnossa" : Return "Kunnossa"
            Case "puutteita" : Return "Puutteita"
            Case Else : Return "Heikko"
        End Select
    End Function

    Public Sub AsetaIkoni(lomake As Form)
        If lomake Is Nothing Then Return
        Dim ikoni = LataaIkonina(LOGO_TIEDOSTO, 32)
        If ikoni IsNot Nothing Then lomake.Icon = ikoni
    End Sub

    Private Function TiedostoNimi(taso As String) As String
        Select Case taso
            Case "priima" : Return "RS_OmaValvonta_Icon_4star.ico"
            Case "kunnossa" : Return "RS_OmaValvonta_Icon_3star.ico"
            Case "puutteita" : Return "RS_OmaValvonta_Icon_2star.ico"
            Case Else : Return "RS_OmaValvonta_Icon_1star.ico"
        End Select
    End Function

    Private Function Polku(nimi As String) As String
        Return Path.Combine(Application.StartupPath, nimi)
    End Function

    Private Function LataaIkonina(nimi As String, koko As Integer) As Icon
        Try
            Dim tiedostoPolku = Polku(nimi)
            ' A missing or unreadable file gives Nothing, and AsetaIkoni then leaves the form's
            ' icon as it was.
            If Not File.Exists(tiedostoPolku) Then Return Nothing
            Return New Icon(tiedostoPolku, New Size(koko, koko))
        Catch
            Return Nothing
        End Try
    End Function

    Private Function LataaKuvana(nimi As String, koko As Integer) As Image
        Dim ikoni = LataaIkonina(nimi, koko)
        If ikoni Is Nothing Then Return Nothing
        Try
            Using ikoni
                Return ikoni.ToBitmap()
            End Using
        Catch
            Return Nothing
        End Try
    End Function
End Module
