' Tests of the welcome form, each run through Aja on a form from Polut.Tervetulo. The start and
' continue buttons must stay disabled until loading ends and must then follow the terms checkbox.
' Each tab must fill the content panel, and the terms link must show the disclaimer. Closing
' through Sulje, or closing the last visible form, must dispose the welcome form.
Imports System.Reflection

''' <summary>Job 1: the welcome screen.</summary>
Public Class AloitusTestit

    <Fact>
    Public Sub AloitaJaJatkaAukeavatVastaLatauksenJaEhtojenJalkeen()
        Aja(Sub()
                Dim tervetulo = Polut.Tervetulo(kuittaa:=False)
                Dim aloita = Etsi(Of Button)(tervetulo, "Aloita simulaatio")
                Dim jatka = Etsi(Of Button)(tervetulo, "↻")
                Dim ehdot = Etsi(Of CheckBox)(tervetulo, "Ymmärrän")
                ' Ticked before loading has ended: still closed.
                ehdot.Checked = True
                Assert.False(aloita.Enabled)
                ' After the wait, loading has ended, so both buttons open and close with the
                ' checkbox alone.
                Odota(2500)
                Assert.True(aloita.Enabled AndAlso jatka.Enabled)
                ehdot.Checked = False
                Assert.False(aloita.Enabled OrElse jatka.Enabled)
                ehdot.Checked = True
                Klikkaa(tervetulo, "Aloita simulaatio")
                Assert.False(tervetulo.Visible)
                Assert.True(Nakyva(Of SijaintiForm)().Visible)
            End Sub)
    End Sub

    <Fact>
    Public Sub ValilehdetJaKayttoehdotNakyvat()
        Aja(Sub()
                Dim tervetulo = Polut.Tervetulo(kuittaa:=False)
                Dim valilehdet = {"Yleiskatsaus", "Pelin kulku", "Kenelle?", "Miksi pelata?", "Uutta v1.16.4"}
                For Each nimi In valilehdet
                    ' The panel is fetched before each click, and the assertion needs that same
                    ' panel to hold controls afterwards.
                    Dim sisalto = Kentta(Of Panel)(tervetulo, "pnlSisalto")
                    Klikkaa(tervetulo, nimi)
                    Assert.NotEmpty(sisalto.Controls)
                Next
                Dim linkki = Etsi(Of LinkLabel)(tervetulo, "Lue käyttöehdot")
                ' OnLinkClicked is not public, so reflection raises the click with the first link
                ' area. Single then demands exactly one message, equal to the disclaimer text.
                GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.Instance Or BindingFlags.NonPublic).
                    Invoke(linkki, {New LinkLabelLinkClickedEventArgs(linkki.Links(0))})
                Assert.Equal(Vastuunrajaus.Teksti, Viestit.Single())
            End Sub)
    End Sub

    <Fact>
    Public Sub SuljeLopettaaOhjelman()
        Aja(Sub()
                Dim tervetulo = Polut.Tervetulo()
                Klikkaa(tervetulo, "Sulje")
                Assert.True(tervetulo.IsDisposed)
            End Sub)
    End Sub

    <Fact>
    Public Sub ViimeisenNakyvanLomakkeenSulkeminenLopettaaOhjelman()
        Aja(Sub()
                Dim tervetulo = Polut.Tervetulo()
                Klikkaa(tervetulo, "Aloita simulaatio")
                Dim sijainti = Nakyva(Of SijaintiForm)()
                ' The welcome screen is only hidden; closing the one visible form ends the program.
                sijainti.Close()
                ' DoEvents runs the queued messages so the close takes effect before the
                ' assertion.
                Application.DoEvents()
                Assert.True(tervetulo.IsDisposed)
            End Sub)
    End Sub

End Class
