' Saves the PerustamisLuonnos draft to an .rsla XML file and loads such a file back into the
' draft. Tallenna snapshots the draft with Luonnoksesta and wraps it in LahtoasetelmaTiedosto, and
' Kirjoita appends a salted SHA-256 checksum comment. Avaa reads the file through Lue, refuses it
' if the checksum does not match, and asks before opening a newer format version. It then copies
' the content back with Luonnokseen. Avaa sets LadattuNimi, LadattuTunniste and _ladattuVertailu
' together, and Unohda clears them. MerkitsePeliin copies this state into a PeliTila, and
' AlatunnisteOsat and Teksti format it for display.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Root element of the saved file. Only Sisalto feeds the identifier, while Nimi and Tallennettu
''' are stored beside it. Kirjoita always replaces OhjelmaVersio with MUOTOVERSIO before writing.
''' </summary>
Public Class LahtoasetelmaTiedosto
    Public OhjelmaVersio As String = MUOTOVERSIO
    Public Tallennettu As Date
    Public Nimi As String = ""
    Public Sisalto As New LahtoasetelmaSisalto
End Class

''' <summary>
''' Holds one field per saved draft field, copied one by one in Luonnoksesta and Luonnokseen, so a
''' new field must be added in both. The On* flags record which of steps 1 to 4 were filled in. The
''' identifier is a hash of this class's serialized form, so adding, renaming or reordering fields
''' changes the identifier shown for an otherwise identical setup.
''' </summary>
Public Class LahtoasetelmaSisalto
    Public OnSijainti As Boolean
    Public Sijainti As CalcEngine.SijaintiProfiili
    Public OnPerustiedot As Boolean
    Public Perustiedot As CalcEngine.RavintolaPerustiedot
    Public YELSyotetty As Double
    Public YELAloittaja As Boolean
    ''' <summary>
    ''' XmlSerializer leaves the initializer's value when the element is absent, so such files open
    ''' with -1 rather than 0.
    ''' </summary>
    Public KonseptiIndeksi As Integer = -1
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
End Class

''' <summary>
''' Lähtöasetelman tallentaminen, avaaminen ja "luonnoksen" käsittely.
''' Tiedoston loppuun lisättävä tiiviste tunnistaa, jos tiedostoa on muokattu
''' ohjelman ulkopuolella: silloin avaaminen hylätään, ja asetelma täytyy tallentaa
''' uudelleen ohjelmassa (vaiheet 1–4, Tallenna lähtöasetelma -painikkeella).
''' </summary>
Public Module Lahtoasetelma

    ''' <summary>XML-muodon versio; tallennetaan tiedostoon ja tarkistetaan latauksessa.</summary>
    Public Const MUOTOVERSIO As String = "1.16.3"
    ''' <summary>
    ''' Saving offers only .rsla, while Avaa appends an all-files entry to this same filter.
    ''' </summary>
    Private Const SUODATIN As String = "RavintolaSimulaatio-lähtöasetelma (*.rsla)|*.rsla"

    ''' <summary>Tarkisteen suola.</summary>
    Private Const SUOLA As String = "RavintolaSimulaatio2026|lahtoasetelma|v1|"
    ''' <summary>
    ''' Kirjoita writes the checksum after this marker and closes it with --&gt;, which leaves an
    ''' XML comment after the root element for Lue to find.
    ''' </summary>
    Private Const TARKISTE_ALKU As String = "<!--tarkiste:"

    ''' <summary>Viimeksi avatun asetelman nimi.</summary>
    Public LadattuNimi As String
    ''' <summary>Ladatun asetelman tunniste (SHA-256-tiivisteen 8 ensimmäistä merkkiä).</summary>
    Public LadattuTunniste As String

    ' Avatun asetelman vertailuteksti (ilman ravintolan nimeä).
    Private _ladattuVertailu As String

    ''' <summary>
    ''' The file serializer includes Nimi and Tallennettu. The content serializer covers only
    ''' LahtoasetelmaSisalto and is the one used by Xml, Kloonaa and Vertailu, so the save time and
    ''' file name never reach the identifier.
    ''' </summary>
    Private ReadOnly _serializer As New XmlSerializer(GetType(LahtoasetelmaTiedosto))
    Private ReadOnly _sisaltoSerializer As New XmlSerializer(GetType(LahtoasetelmaSisalto))

    ' ========== Latauksen unohtaminen ==========

    Public Sub Unohda()
        ' MerkitsePeliin treats an empty LadattuNimi as no setup loaded, so clearing the name is
        ' what detaches later games from the setup.
        LadattuNimi = Nothing
        LadattuTunniste = Nothing
        _ladattuVertailu = Nothing
    End Sub

    ' ========== Luonnos ja sisällöt ==========

    Private Function Luonnoksesta() As LahtoasetelmaSisalto
        ' Only Vuorolista goes through CalcEngine.KopioiVuorolista, and only when its Kokoaikaiset
        ' is set. Every other field is assigned as it stands.
        Return New LahtoasetelmaSisalto With {
            .OnSijainti = PerustamisLuonnos.OnSijainti,
            .Sijainti = PerustamisLuonnos.Sijainti,
            .OnPerustiedot = PerustamisLuonnos.OnPerustiedot,
            .Perustiedot = PerustamisLuonnos.Perustiedot,
            .YELSyotetty = PerustamisLuonnos.YELSyotetty,
            .YELAloittaja = PerustamisLuonnos.YELAloittaja,
            .KonseptiIndeksi = PerustamisLuonnos.KonseptiIndeksi,
            .PerustiedotSijaintiTyyppi = PerustamisLuonnos.PerustiedotSijaintiTyyppi,
            .PerustiedotTerassiAnkkuri = PerustamisLuonnos.PerustiedotTerassiAnkkuri,
            .OnMyyntirakenne = PerustamisLuonnos.OnMyyntirakenne,
            .Myyntirakenne = PerustamisLuonnos.Myyntirakenne,
            .Keskiostos = PerustamisLuonnos.Keskiostos,
            .OnKuljetus = PerustamisLuonnos.OnKuljetus,
            .Kuljetus = PerustamisLuonnos.Kuljetus,
            .KuljetusPaivat = PerustamisLuonnos.KuljetusPaivat,
            .OnVuorolistaValinta = PerustamisLuonnos.OnVuorolistaValinta,
            .VuorolistaKaytossa = PerustamisLuonnos.VuorolistaKaytossa,
            .Vuorolista = If(PerustamisLuonnos.Vuorolista.Kokoaikaiset IsNot Nothing,
                CalcEngine.KopioiVuorolista(PerustamisLuonnos.Vuorolista), PerustamisLuonnos.Vuorolista),
            .VuorolistaMuokattu = PerustamisLuonnos.VuorolistaMuokattu,
            .OmavalvontaMuokattu = PerustamisLuonnos.OmavalvontaMuokattu
        }
    End Function

    Private Sub Luonnokseen(s As LahtoasetelmaSisalto)
        ' The draft is reset with Tyhjenna, and then every field from s is written over it.
        PerustamisLuonnos.Tyhjenna()
        PerustamisLuonnos.OnSijainti = s.OnSijainti
        PerustamisLuonnos.Sijainti = s.Sijainti
        PerustamisLuonnos.OnPerustiedot = s.OnPerustiedot
        PerustamisLuonnos.Perustiedot = s.Perustiedot
        PerustamisLuonnos.YELSyotetty = s.YELSyotetty
        PerustamisLuonnos.YELAloittaja = s.YELAloittaja
        PerustamisLuonnos.KonseptiIndeksi = s.KonseptiIndeksi
        PerustamisLuonnos.PerustiedotSijaintiTyyppi = s.PerustiedotSijaintiTyyppi
        PerustamisLuonnos.PerustiedotTerassiAnkkuri = s.PerustiedotTerassiAnkkuri
        PerustamisLuonnos.OnMyyntirakenne = s.OnMyyntirakenne
        PerustamisLuonnos.Myyntirakenne = s.Myyntirakenne
        PerustamisLuonnos.Keskiostos = s.Keskiostos
        PerustamisLuonnos.OnKuljetus = s.OnKuljetus
        PerustamisLuonnos.Kuljetus = s.Kuljetus
        PerustamisLuonnos.KuljetusPaivat = s.KuljetusPaivat
        PerustamisLuonnos.OnVuorolistaValinta = s.OnVuorolistaValinta
        PerustamisLuonnos.VuorolistaKaytossa = s.VuorolistaKaytossa
        PerustamisLuonnos.Vuorolista = s.Vuorolista
        PerustamisLuonnos.VuorolistaMuokattu = s.VuorolistaMuokattu
        PerustamisLuonnos.OmavalvontaMuokattu = s.OmavalvontaMuokattu
    End Sub

    ' ========== Uniikki tunniste ==========

    ''' <summary>
    ''' Asetelman sisällön vertailuteksti: ravintolan nimi jätetään pois,
    ''' jotta nimen muuttaminen ei muuta tunnistetta.
    ''' </summary>
    Private Function Vertailu(s As LahtoasetelmaSisalto) As String
        ' Works on a serialized clone because the name is blanked here, so the s passed in and the
        ' draft it came from stay unchanged. Two setups that differ only in Perustiedot.Nimi give
        ' identical text and the same identifier.
        Dim kloon = Kloonaa(s)
        Dim pd = kloon.Perustiedot
        ' The name is read into pd, changed and assigned back, which also works when Perustiedot
        ' is a value type.
        pd.Nimi = ""
        kloon.Perustiedot = pd
        Return Xml(kloon)
    End Function

    Private Function Xml(s As LahtoasetelmaSisalto) As String
        Using sw As New Utf8StringWriter
            ' Unindented output keeps the text compact. It is used only in memory, for comparison,
            ' cloning and the identifier.
            Using xw = XmlWriter.Create(sw, New XmlWriterSettings With {.Indent = False})
                _sisaltoSerializer.Serialize(xw, s)
            End Using
            ' The XmlWriter is disposed, and so flushed, before the text is read. Reading inside
            ' the inner Using could give incomplete XML.
            Return sw.ToString()
        End Using
    End Function

    Private Function Kloonaa(s As LahtoasetelmaSisalto) As LahtoasetelmaSisalto
        ' Makes a deep copy by a serialize-deserialize round trip, so only what XmlSerializer
        ' writes survives.
        Using sr As New StringReader(Xml(s))
            Return CType(_sisaltoSerializer.Deserialize(sr), LahtoasetelmaSisalto)
        End Using
    End Function

    Private Function Tiiviste(teksti As String, suola As String) As String
        Using sha As SHA256 = SHA256.Create()
            ' The salt is put before the text and the UTF-8 bytes are hashed. Each of the 32
            ' result bytes becomes two lower-case hex characters, e.g. byte 10 becomes "0a",
            ' giving 64 characters.
            Dim tavut = sha.ComputeHash(Encoding.UTF8.GetBytes(suola & teksti))
            Dim ps As New StringBuilder(tavut.Length * 2)
            For Each t In tavut
                ps.Append(t.ToString("x2"))
            Next
            Return ps.ToString()
        End Using
    End Function

    Private Function Tunniste(vertailu As String) As String
        ' Has its own salt, so the identifier is unrelated to the file checksum. It keeps the
        ' first 8 hex characters upper-cased, e.g. "3fa9c01b…" gives "3FA9C01B".
        Return Tiiviste(vertailu, "tunniste|").Substring(0, 8).ToUpperInvariant()
    End Function

    ''' <summary>Merkitsee ladatun asetelman tiedot peliin.</summary>
    Public Sub MerkitsePeliin(ByRef peli As CalcEngine.PeliTila)
        ' peli is ByRef so these assignments reach the caller's variable. The changed flag
        ' compares the current draft's name-free text ordinally with the text stored by Avaa, so
        ' renaming the restaurant alone does not mark the setup as changed.
        If String.IsNullOrEmpty(LadattuNimi) Then
            peli.LahtoasetelmaNimi = Nothing
            peli.LahtoasetelmaTunniste = Nothing
            peli.LahtoasetelmaMuutettu = False
        Else
            peli.LahtoasetelmaNimi = LadattuNimi
            peli.LahtoasetelmaTunniste = LadattuTunniste
            peli.LahtoasetelmaMuutettu = Not String.Equals(
                Vertailu(Luonnoksesta()),
                _ladattuVertailu, StringComparison.Ordinal)
        End If
    End Sub

    ' ========== Alatunnisteen teksti ==========

    Public Sub AlatunnisteOsat(peli As CalcEngine.PeliTila, ByRef nimi As String, ByRef loppu As String)
        ' Returns the name and the bracketed tail separately. For example, name Kahvila,
        ' identifier 3FA9C01B and a changed draft give nimi "Kahvila" and loppu " (3FA9C01B,
        ' muutettu)". Both are empty when no setup is recorded.
        If String.IsNullOrEmpty(peli.LahtoasetelmaNimi) Then
            nimi = ""
            loppu = ""
        Else
            nimi = peli.LahtoasetelmaNimi
            loppu = $" ({peli.LahtoasetelmaTunniste}{If(peli.LahtoasetelmaMuutettu, ", muutettu", "")})"
        End If
    End Sub

    Public Function Teksti(peli As CalcEngine.PeliTila) As String
        ' Gives the same content as AlatunnisteOsat as one string with the "lähtöasetelma "
        ' prefix, or an empty string when no setup is recorded.
        If String.IsNullOrEmpty(peli.LahtoasetelmaNimi) Then Return ""
        Return $"lähtöasetelma {peli.LahtoasetelmaNimi} ({peli.LahtoasetelmaTunniste}{If(peli.LahtoasetelmaMuutettu, ", muutettu", "")})"
    End Function

    ' ========== Tallentaminen ja avaaminen ==========

    ''' <returns>True jos tiedosto onnistui tallentamaan.</returns>
    Public Function Tallenna(omistaja As IWin32Window) As Boolean
        ' The draft is captured once, so the written file, the step list and the identifier in the
        ' message all describe the same snapshot.
        Dim s = Luonnoksesta()

        ' The suggested name is the loaded name if there is one. Otherwise it is the restaurant
        ' name plus _lahtoasetelma when step 2 is present and the name is not blank, and
        ' Lahtoasetelma in all other cases.
        Dim ehdotus As String = If(
            String.IsNullOrWhiteSpace(LadattuNimi),
            If(s.OnPerustiedot AndAlso Not String.IsNullOrWhiteSpace(s.Perustiedot.Nimi),
               s.Perustiedot.Nimi & "_lahtoasetelma",
               "Lahtoasetelma"),
            LadattuNimi)
        ' Characters not allowed in file names become underscores, e.g. a name A/B suggests
        ' A_B.rsla.
        For Each c In Path.GetInvalidFileNameChars()
            ehdotus = ehdotus.Replace(c, "_"c)
        Next

        Using dlg As New SaveFileDialog With {
            .Title = "Tallenna lähtöasetelma",
            .Filter = SUODATIN,
            .FileName = ehdotus & ".rsla",
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments),
            .DefaultExt = "rsla",
            .AddExtension = True,
            .OverwritePrompt = True
        }
            ' Cancelling writes nothing and returns False.
            If dlg.ShowDialog(omistaja) <> DialogResult.OK Then
                Return False
            End If

            ' The stored Nimi comes from the file name actually chosen, not from the suggestion.
            ' Saving does not change LadattuNimi, LadattuTunniste or the comparison text.
            Dim tiedosto As New LahtoasetelmaTiedosto With {
                .Tallennettu = Date.Now,
                .Nimi = Path.GetFileNameWithoutExtension(dlg.FileName),
                .Sisalto = s
            }
            ' Any write error is shown to the user and reported as False instead of propagating.
            Try
                Kirjoita(dlg.FileName, tiedosto)
            Catch ex As Exception
                MessageBox.Show(omistaja, "Tallennus epäonnistui:" & vbCrLf & ex.Message,
                                "Tallenna lähtöasetelma", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End Try

            ' The step list comes from the snapshot's On* flags. The identifier in the message is
            ' computed the same way Avaa computes it when the file is opened.
            Dim vaiheet As New List(Of String)
            If s.OnSijainti Then vaiheet.Add("1 sijainti")
            If s.OnPerustiedot Then vaiheet.Add("2 perustamistiedot")
            If s.OnMyyntirakenne Then vaiheet.Add("3 myyntirakenne")
            If s.OnKuljetus Then vaiheet.Add("4 kotiinkuljetus")
            MessageBox.Show(omistaja,
                "Lähtöasetelma tallennettiin:" & vbCrLf & dlg.FileName &
                vbCrLf & vbCrLf & "Mukana vaiheet: " & If(vaiheet.Count = 0, "ei yhtään", String.Join(", ", vaiheet)) & "." &
                vbCrLf & $"Tunniste: {Tunniste(Vertailu(s))}" &
                vbCrLf & vbCrLf & "Avaa se myöhemmin aloitusikkunan Jatka tallennettua peliä -valikosta tai vaiheen 1 Avaa lähtöasetelma… -painikkeella. Tiedoston voi jakaa myös muille (esim. opettaja ryhmälle).",
                "Tallenna lähtöasetelma", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return True
        End Using
    End Function

    Private Sub Kirjoita(polku As String, t As LahtoasetelmaTiedosto)
        ' The version is stamped here whatever the caller set.
        t.OhjelmaVersio = MUOTOVERSIO
        Dim xmlTeksti As String
        Using sw As New Utf8StringWriter
            ' The file is indented, unlike the in-memory text from Xml, and the checksum covers
            ' this exact indented text.
            Using xw = XmlWriter.Create(sw, New XmlWriterSettings With {.Indent = True})
                _serializer.Serialize(xw, t)
            End Using
            xmlTeksti = sw.ToString()
        End Using
        ' BOM-vapaa UTF-8; tiiviste heti sisällön perään.
        Dim sisalto = xmlTeksti & vbNewLine & TARKISTE_ALKU & Tiiviste(xmlTeksti, SUOLA) & "-->" & vbNewLine
        ' The full text goes to a .tmp file beside the target first, and the old file is deleted
        ' only after that write succeeds. The delete is needed because File.Move fails if the
        ' target still exists.
        Dim tmp = polku & ".tmp"
        ' No byte order mark is written.
        File.WriteAllText(tmp, sisalto, New UTF8Encoding(False))
        If File.Exists(polku) Then File.Delete(polku)
        File.Move(tmp, polku)
    End Sub

    Private Function Lue(polku As String, ByRef muokattu As Boolean) As LahtoasetelmaTiedosto
        Dim xmlTeksti = File.ReadAllText(polku, Encoding.UTF8)
        ' Starts as modified, so a missing marker, a missing closing -->, or a marker at position
        ' 0 all count as modified.
        muokattu = True
        ' The last occurrence is taken, so marker text appearing inside the content itself does
        ' not count.
        Dim tarkisteKohdassa = xmlTeksti.LastIndexOf(TARKISTE_ALKU, StringComparison.Ordinal)
        If tarkisteKohdassa > 0 Then
            Dim loppuKohdassa = xmlTeksti.IndexOf("-->", tarkisteKohdassa, StringComparison.Ordinal)
            If loppuKohdassa > tarkisteKohdassa Then
                ' TrimEnd removes the newline that Kirjoita put before the marker, so sisalto
                ' equals the text hashed at save time. Any change to the content or its line
                ' endings alters the hash.
                Dim sisalto = xmlTeksti.Substring(0, tarkisteKohdassa).TrimEnd(New Char() {ControlChars.Cr, ControlChars.Lf})
                Dim tarkiste = xmlTeksti.Substring(tarkisteKohdassa + TARKISTE_ALKU.Length,
                        loppuKohdassa - tarkisteKohdassa - TARKISTE_ALKU.Length).Trim()
                ' The comparison ignores hex letter case.
                muokattu = Not String.Equals(tarkiste, Tiiviste(sisalto, SUOLA),
                                              StringComparison.OrdinalIgnoreCase)
            End If
        End If

        ' The whole text, trailing comment included, is deserialized even when muokattu is True.
        ' The decision is left to Avaa, and parse errors propagate to its Catch.
        Using sr As New StringReader(xmlTeksti)
            Return CType(_serializer.Deserialize(sr), LahtoasetelmaTiedosto)
        End Using
    End Function

    ''' <returns>True jos asetelma otettiin luonnokseen.</returns>
    Public Function Avaa(omistaja As IWin32Window) As Boolean
        Dim muokattu As Boolean
        Using dlg As New OpenFileDialog With {
            .Title = "Avaa lähtöasetelma",
            .Filter = SUODATIN & "|Kaikki tiedostot (*.*)|*.*",
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        }
            If dlg.ShowDialog(omistaja) <> DialogResult.OK Then
                Return False
            End If
            Dim tiedosto As LahtoasetelmaTiedosto
            Try
                tiedosto = Lue(dlg.FileName, muokattu)
            Catch ex As Exception
                MessageBox.Show(omistaja, "Tiedostoa ei voitu avata lähtöasetelmana." &
                                vbCrLf & vbCrLf & ex.Message,
                                "Avaa lähtöasetelma", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End Try
            ' A checksum mismatch and a file without Sisalto get the same rejection message.
            If muokattu OrElse tiedosto.Sisalto Is Nothing Then
                MessageBox.Show(omistaja,
                    "Lähtöasetelmaa on muokattu ohjelman ulkopuolella, joten sitä ei avata." &
                    vbCrLf & vbCrLf & "Tallenna lähtöasetelma uudelleen ohjelmassa (vaiheet 1–4, Tallenna lähtöasetelma…).",
                    "Avaa lähtöasetelma", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            Dim tiedostoVer As Version = Nothing
            Dim ohjelmaVer As Version = Nothing
            ' The prompt appears only when both versions parse and the file's is higher, e.g.
            ' 1.17.0 against 1.16.3. A missing or unparsable file version opens without asking.
            If Version.TryParse(tiedosto.OhjelmaVersio, tiedostoVer) AndAlso
               Version.TryParse(MUOTOVERSIO, ohjelmaVer) AndAlso tiedostoVer > ohjelmaVer Then
                If MessageBox.Show(omistaja,
                       $"Lähtöasetelma on tehty uudemmalla ohjelmaversiolla ({tiedosto.OhjelmaVersio}). " &
                       "Kaikki tiedot eivät välttämättä siirry. Avataanko?",
                       "Avaa lähtöasetelma", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                    Return False
                End If
            End If

            ' The draft is overwritten before the loaded state is recorded. A blank stored name
            ' falls back to the file name.
            Luonnokseen(tiedosto.Sisalto)
            LadattuNimi = If(String.IsNullOrWhiteSpace(tiedosto.Nimi),
                Path.GetFileNameWithoutExtension(dlg.FileName), tiedosto.Nimi)
            ' The comparison text comes from the file's content, and MerkitsePeliin compares later
            ' drafts against it. The identifier is derived from this same text.
            _ladattuVertailu = Vertailu(tiedosto.Sisalto)
            LadattuTunniste = Tunniste(_ladattuVertailu)
            Return True
        End Using
    End Function

End Module
