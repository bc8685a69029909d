' Saves a game snapshot as an indented XML document with a salted SHA-256 checksum appended as a
' trailing XML comment, and loads it back, flagging it as modified if the checksum is missing or
' does not match. Kirjoita serializes and writes through a temporary file, and Lue verifies,
' deserializes and repairs the data via Normalisoi. The save dialog, the open dialog and the
' autosave all go through these two methods. Jatka then opens the form matching the saved phase.
' The module-level flag LadattuMuokatusta links the two directions: once a modified save has been
' continued, every later save made by Kirjoita is marked modified too.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Pelin tilannekuva, joka tallennetaan .rsim-tiedostoon (XML). Tiedoston loppuun liitetään
''' tarkistussumma, jonka puuttuminen tai eroaminen merkitsee tallennuksen muokatuksi.
''' </summary>
Public Class PeliTallennusTiedosto
    ''' <summary>
    ''' Kirjoita overwrites this with TIEDOSTOVERSIO on every save, and Jatka compares the stored
    ''' value against the running version.
    ''' </summary>
    Public OhjelmaVersio As String = "1.16.3"
    Public Tallennettu As DateTime
    Public Vaihe As String = PeliTallennus.VAIHE_KUUKAUSI
    Public Onnistui As Boolean
    ''' <summary>
    ''' Stored in the file so the modified mark survives a re-save, even though the re-saved file
    ''' gets a fresh valid checksum.
    ''' </summary>
    Public Muokattu As Boolean
    ''' <summary>
    ''' Normalisoi replaces this with a fresh two-element array whenever the loaded array is missing
    ''' or has a different length.
    ''' </summary>
    Public MarkkinointiPutki As Double() = New Double(1) {}
    Public Peli As CalcEngine.PeliTila
End Class

''' <summary>
''' Pelin tallennus .rsim-tiedostoiksi, tallennetun pelin jatkaminen sekä automaattinen
''' välitallennus Omat tiedostot -kansioon.
''' </summary>
Public Module PeliTallennus

    ''' <summary>
    ''' Written into every save file. Normalisoi and Jatka compare the file's value against fixed
    ''' versions to decide on migration and notices.
    ''' </summary>
    Public Const TIEDOSTOVERSIO As String = "1.16.3"

    ''' <summary>Pelivaihe tallennushetkellä: kuukausi, vuoden yhteenveto vai pelin päätös.</summary>
    Public Const VAIHE_KUUKAUSI As String = "kuukausi"
    Public Const VAIHE_VUOSI As String = "vuosi"
    Public Const VAIHE_LOPPU As String = "loppu"

    Private Const SUODATIN As String = "RavintolaSimulaatio-peli (*.rsim)|*.rsim"

    ' Vakioitu suola tarkistussummaa varten.
    Private Const SUOLA As String = "RavintolaSimulaatio2026|tarkiste|v1|"
    ''' <summary>
    ''' Marks the start of the trailing comment that holds the checksum. Lue finds the last
    ''' occurrence, so text appended later cannot shadow the real checksum.
    ''' </summary>
    Private Const TARKISTE_ALKU As String = "<!--tarkiste:"

    ''' <summary>Ohjelman versio ilman mahdollista +-liitettä.</summary>
    Public ReadOnly OHJELMAVERSIO As String = Application.ProductVersion.Split("+"c)(0)

    ''' <summary>True, jos jatkettu peli on muokattu ohjelman ulkopuolella.</summary>
    Public LadattuMuokatusta As Boolean = False

    ''' <summary>
    ''' Built once and reused, because constructing an XmlSerializer for a type is costly.
    ''' </summary>
    Private ReadOnly _serializer As New XmlSerializer(GetType(PeliTallennusTiedosto))

    ''' <summary>
    ''' Ensures the autosave failure message is shown at most once per run. It is only set when a
    ''' message was actually displayed.
    ''' </summary>
    Private _autoVirheIlmoitettu As Boolean = False

    Public ReadOnly Property Kansio As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments),
                                "RavintolaSimulaatio")
        End Get
    End Property

    ''' <summary>Tiedosto, johon automaattinen välitallennus kirjoitetaan.</summary>
    Public ReadOnly Property AutomaattiTiedosto As String
        Get
            Return Path.Combine(Kansio, "automaattitallennus.rsim")
        End Get
    End Property

    ''' <summary>Varmuuskopio edellisestä automaattisesta välitallennuksesta.</summary>
    Public ReadOnly Property EdellinenAutomaattiTiedosto As String
        Get
            Return Path.Combine(Kansio, "automaattitallennus_edellinen.rsim")
        End Get
    End Property

    ''' <summary>
    ''' Kirjoittaa pelin tilannekuvan XML-tiedostoon ja liittää loppuun tarkistussumman.
    ''' </summary>
    Public Sub Kirjoita(polku As String, t As PeliTallennusTiedosto)
        t.OhjelmaVersio = TIEDOSTOVERSIO
        t.Tallennettu = DateTime.Now
        ' The mark only ever accumulates: a snapshot that is already marked, or a session that
        ' continued a modified file, stays marked.
        t.Muokattu = t.Muokattu OrElse LadattuMuokatusta

        Dim runko As String
        Using writer As New Utf8StringWriter()
            ' The Utf8StringWriter makes the XML declaration say utf-8, which matches the encoding
            ' used to write the file.
            Using xml As XmlWriter = XmlWriter.Create(writer, New XmlWriterSettings With {.Indent = True})
                _serializer.Serialize(xml, t)
            End Using
            runko = writer.ToString()
        End Using

        ' The hash covers only the serialized body. It is placed after the root element as a
        ' comment, so the file is still well-formed XML that the serializer can read.
        Dim data As String = runko & vbCrLf & TARKISTE_ALKU & Tarkiste(runko) & "-->" & vbCrLf

        ' GetFullPath lets a bare file name resolve to the current directory, and CreateDirectory
        ' does nothing when the folder already exists.
        Dim kansio As String = Path.GetDirectoryName(Path.GetFullPath(polku))
        If Not String.IsNullOrEmpty(kansio) Then
            Directory.CreateDirectory(kansio)
        End If

        ' Writing to a .tmp file first means a failure during the write leaves any existing save
        ' at the target path untouched.
        Dim tmp As String = polku & ".tmp"
        File.WriteAllText(tmp, data, New UTF8Encoding(False))
        If File.Exists(polku) Then File.Delete(polku)
        File.Move(tmp, polku)
    End Sub

    ''' <summary>
    ''' Lukee pelin tiedostosta ja normalisoi sen. Muokatuksi katsotaan tallennus, jonka
    ''' tarkistussumma puuttuu tai ei täsmää tai joka on jo merkitty muokatuksi.
    ''' </summary>
    Public Function Lue(polku As String, ByRef muokattu As Boolean) As PeliTallennusTiedosto
        Dim runko As String = File.ReadAllText(polku, Encoding.UTF8)

        ' Starts as True, so a file without a checksum comment, or with an unterminated one,
        ' counts as modified.
        muokattu = True
        Dim alku As Integer = runko.LastIndexOf(TARKISTE_ALKU, StringComparison.Ordinal)
        ' Requires alku > 0 because a marker at position 0 would leave no XML body before it.
        If alku > 0 Then
            Dim loppu As Integer = runko.IndexOf("-->", alku, StringComparison.Ordinal)
            If loppu > alku Then
                ' Removes the CR/LF that Kirjoita placed before the marker, so the hashed text is
                ' the same body string that was hashed when saving.
                Dim baseXml As String = runko.Substring(0, alku).TrimEnd(vbCrLf.ToCharArray())
                Dim talteen As String =
                runko.Substring(alku + TARKISTE_ALKU.Length, loppu - alku - TARKISTE_ALKU.Length).Trim()
                ' The comparison ignores case, so upper-case hex digits are also accepted,
                ' although Tarkiste always produces lower case.
                muokattu = Not String.Equals(talteen, Tarkiste(baseXml), StringComparison.OrdinalIgnoreCase)
            End If
        End If

        Dim tall As PeliTallennusTiedosto
        Using reader As New StringReader(runko)
            ' The whole text, including the trailing checksum comment, is deserialized; the
            ' serializer skips comments after the root element.
            tall = CType(_serializer.Deserialize(reader), PeliTallennusTiedosto)
        End Using

        ' A file with a valid checksum is still treated as modified if its own Muokattu field was
        ' already set.
        muokattu = muokattu OrElse tall.Muokattu

        Normalisoi(tall)
        Return tall
    End Function

    ''' <summary>
    ''' Korjaa luetun tallennuksen puuttuvat tai vanhanmuotoiset kentät ja päivittää tuloskortit.
    ''' </summary>
    Private Sub Normalisoi(t As PeliTallennusTiedosto)
        Dim p As CalcEngine.PeliTila = t.Peli
        If p.KuukausiHistoria Is Nothing Then
            p.KuukausiHistoria = New CalcEngine.KuukausiTila(59) {}
        ElseIf p.KuukausiHistoria.Length <> 60 Then
            ' Shorter histories are padded with default entries, and longer ones are cut down to
            ' 60 entries (5 years × 12 months).
            ReDim Preserve p.KuukausiHistoria(59)
        End If
        ' Clamps the values into range. Example: year 0 becomes 1 and year 7 becomes 5. The month
        ' is clamped to 1–12, which keeps the array index in Kuvaus valid.
        p.AktiivinenVuosi = Math.Max(1, Math.Min(5, p.AktiivinenVuosi))
        p.AktiivinenKuukausi = Math.Max(1, Math.Min(12, p.AktiivinenKuukausi))
        If p.KantaAsiakasKerroin <= 0 Then p.KantaAsiakasKerroin = 1
        If p.Investoinnit IsNot Nothing Then
            ' Investments of Kind 5 with a zero ExpensePart are only updated when their Kierros
            ' lies beyond the months already played; earlier entries are left as they are.
            Dim pelatut As Integer = CalcEngine.PelatutKuukaudet(p.KuukausiHistoria)
            For i = 0 To p.Investoinnit.Length - 1
                If p.Investoinnit(i).Kind = 5 AndAlso p.Investoinnit(i).ExpensePart = 0 AndAlso
               p.Investoinnit(i).Kierros > pelatut Then
                    p.Investoinnit(i).ExpensePart = 1230
                End If
            Next
        End If
        Dim tallennusVersio As Version = Nothing
        ' A version string that cannot be parsed counts as old. Example: "1.16" parses with Build
        ' -1, which is below 1.16.3, so it is old; "1.16.3" is not.
        Dim vanhaVersio As Boolean = Not Version.TryParse(t.OhjelmaVersio, tallennusVersio) OrElse
            tallennusVersio < New Version(1, 16, 3)
        CalcEngine.PaivitaTuloskortit(p, OHJELMAVERSIO, vanhaVersio)
        ' Reassigns Peli after the update, so the snapshot refers to the same object that
        ' PaivitaTuloskortit received.
        t.Peli = p
        If t.MarkkinointiPutki Is Nothing OrElse t.MarkkinointiPutki.Length <> 2 Then
            t.MarkkinointiPutki = New Double(1) {}
        End If
        If String.IsNullOrEmpty(t.Vaihe) Then
            t.Vaihe = VAIHE_KUUKAUSI
        End If
    End Sub

    ''' <summary>
    ''' Hashes the salt followed by the body as UTF-8 with SHA-256 and returns 64 lower-case hex
    ''' characters, two for each of the 32 bytes.
    ''' </summary>
    Private Function Tarkiste(runko As String) As String
        Using sha As SHA256 = SHA256.Create()
            Dim hash = sha.ComputeHash(Encoding.UTF8.GetBytes(SUOLA & runko))
            Dim sb As New StringBuilder(hash.Length * 2)
            For Each b In hash
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

    Public Function Kuvaus(t As PeliTallennusTiedosto) As String
        Dim kuukaudet() As String = {"tammikuu", "helmikuu", "maaliskuu", "huhtikuu", "toukokuu",
                                     "kesäkuu", "heinäkuu", "elokuu", "syyskuu", "lokakuu",
                                     "marraskuu", "joulukuu"}
        Dim ravintola As String = If(String.IsNullOrWhiteSpace(t.Peli.Perustiedot.Nimi),
                                     "Nimetön ravintola", t.Peli.Perustiedot.Nimi)
        Dim tila As String
        Select Case t.Vaihe
            Case VAIHE_LOPPU
                Dim kuukausia As Integer = CalcEngine.PelatutKuukaudet(t.Peli.KuukausiHistoria)
                If Not t.Onnistui Then
                    tila = "päättynyt peli (konkurssi)"
                ElseIf kuukausia < 60 Then
                    tila = $"lopetettu kesken ({kuukausia} / 60 kk)"
                Else
                    tila = "päättynyt peli (5 vuotta)"
                End If
            Case VAIHE_VUOSI
                tila = $"vuoden {t.Peli.AktiivinenVuosi} yhteenveto"
            Case Else
                ' Example: year 2 with AktiivinenKuukausi 3 gives "vuosi 2, maaliskuu". The index
                ' is the month minus one.
                tila = $"vuosi {t.Peli.AktiivinenVuosi}, {kuukaudet(t.Peli.AktiivinenKuukausi - 1)}"
        End Select
        ' The time format prints day and month without padding and a literal "klo". Example: 14:05
        ' on the 3rd of July gives "3.7. klo 14.05".
        Return $"{ravintola} — {tila} (tallennettu {t.Tallennettu:d.M. 'klo' H.mm})"
    End Function

    ''' <summary>Automaattisen välitallennuksen kuvaus tai Nothing, jos sitä ei ole tai sitä ei voi lukea.</summary>
    Public Function AutomaattiKuvaus() As String
        Try
            If Not File.Exists(AutomaattiTiedosto) Then Return Nothing
            ' Nothing is passed as the ByRef argument, so the modified result is discarded. Any
            ' read or parse error makes the description Nothing.
            Return Kuvaus(Lue(AutomaattiTiedosto, Nothing))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Kirjoittaa pelin automaattiseen välitallennukseen. Jos peliä ei ole vielä pelattu
    ''' yhtään kuukautta, aiempi pelattu välitallennus kopioidaan ensin varmuuskopioksi.
    ''' Epäonnistuminen ei kaada peliä; siitä ilmoitetaan kerran.</summary>
    Public Sub AutomaattiTallenna(t As PeliTallennusTiedosto,
                                  Optional omistaja As IWin32Window = Nothing)
        Try
            ' True when no month in the history has a year above zero, meaning the game has not
            ' progressed yet.
            Dim pelaajallaEiVielaMitaan As Boolean = t.Peli.KuukausiHistoria Is Nothing OrElse
                Not t.Peli.KuukausiHistoria.Any(Function(k) k.Vuosi > 0)
            If pelaajallaEiVielaMitaan AndAlso File.Exists(AutomaattiTiedosto) Then
                Dim edellinen As PeliTallennusTiedosto = Nothing
                Try
                    edellinen = Lue(AutomaattiTiedosto, Nothing)
                Catch
                End Try
                ' The current autosave is backed up only if it is unreadable or has progress. This
                ' way a new, empty game cannot overwrite a progressed autosave without a copy, and
                ' an empty autosave never replaces an older backup.
                If edellinen Is Nothing OrElse
                   edellinen.Peli.KuukausiHistoria.Any(Function(k) k.Vuosi > 0) Then
                    File.Copy(AutomaattiTiedosto, EdellinenAutomaattiTiedosto, True)
                End If
            End If
            Kirjoita(AutomaattiTiedosto, t)
        Catch v As Exception
            ' Without an owner window the failure is ignored silently, and the flag stays unset so
            ' a later call with an owner can still report it.
            If Not _autoVirheIlmoitettu AndAlso omistaja IsNot Nothing Then
                _autoVirheIlmoitettu = True
                MessageBox.Show(omistaja,
                    "Automaattinen välitallennus ei onnistunut:" & vbCrLf & v.Message & vbCrLf & vbCrLf &
                    "Peli jatkuu normaalisti. Voit tallentaa pelin itse Tallenna peli -painikkeella esimerkiksi muistitikulle.",
                    "Välitallennus", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Try
    End Sub

    Public Function TallennaNimella(omistaja As IWin32Window, t As PeliTallennusTiedosto) As Boolean
        Using dlg As New SaveFileDialog With {
            .Title = "Tallenna peli",
            .Filter = SUODATIN,
            .FileName = OletusNimi(t),
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments),
            .DefaultExt = "rsim",
            .AddExtension = True,
            .OverwritePrompt = True}
            ' Returns False when the dialog is cancelled and also when writing fails. True means
            ' the file was written and confirmed to the user.
            If dlg.ShowDialog(omistaja) <> DialogResult.OK Then Return False
            Try
                Kirjoita(dlg.FileName, t)
            Catch ex As Exception
                MessageBox.Show(omistaja, "Tallennus epäonnistui:" & vbCrLf & ex.Message, "Tallenna peli",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End Try
            MessageBox.Show(omistaja, "Peli tallennettiin:" & vbCrLf & dlg.FileName & vbCrLf & vbCrLf &
                            "Jatka myöhemmin aloitusikkunan Jatka tallennettua peliä -painikkeella. Jos tallennat OneDriveen tai muistitikulle, voit jatkaa myös toisella koneella.",
                            "Tallenna peli", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return True
        End Using
    End Function

    Public Function AvaaTiedostosta(omistaja As Form) As Boolean
        Using dlg As New OpenFileDialog With {
            .Title = "Jatka tallennettua peliä",
            .Filter = "RavintolaSimulaatio-peli (*.rsim)|*.rsim|Kaikki tiedostot (*.*)|*.*",
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)}
            If dlg.ShowDialog(omistaja) <> DialogResult.OK Then Return False
            Return Jatka(omistaja, dlg.FileName)
        End Using
    End Function

    Public Function Jatka(omistaja As Form, polku As String) As Boolean
        Dim muokattu As Boolean
        Dim tall As PeliTallennusTiedosto
        Try
            tall = Lue(polku, muokattu)
        Catch ex As Exception
            MessageBox.Show(omistaja, "Tiedostoa ei voitu avata RavintolaSimulaatio-pelinä." & vbCrLf & vbCrLf & ex.Message,
                            "Jatka peliä", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try

        Dim tiedostonVersio As Version = Nothing
        Dim ohjelmanVersio As Version = Nothing
        ' TryParse runs before the prompt in the AndAlso chain, so tiedostonVersio is set whenever
        ' the file's version parses. It stays Nothing only if parsing fails. The user can decline
        ' to open a file from a newer version.
        If Version.TryParse(tall.OhjelmaVersio, tiedostonVersio) AndAlso
           Version.TryParse(TIEDOSTOVERSIO, ohjelmanVersio) AndAlso
           tiedostonVersio > ohjelmanVersio AndAlso
           MessageBox.Show(omistaja, $"Tallennus on tehty uudemmalla ohjelmaversiolla ({tall.OhjelmaVersio}). " &
                           "Kaikki tiedot eivät välttämättä siirry. Jatketaanko?",
                           "Jatka peliä", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return False
        End If

        Dim konseptimallinVersio As New Version(1, 14)
        ' Only the first matching notice is shown, and none for a finished game. Example: "1.13"
        ' gives the 1.14 notice, "1.15.0" gives the 1.16 notice, and "1.16.3" gives neither.
        If tiedostonVersio IsNot Nothing AndAlso tiedostonVersio < konseptimallinVersio AndAlso tall.Vaihe <> VAIHE_LOPPU Then
            MessageBox.Show(omistaja, $"Tallennus on tehty ennen versiota 1.14 (tiedostomuoto {tall.OhjelmaVersio})." &
                            vbCrLf & vbCrLf & "Peli jatkuu uudella konseptimallilla: konsepti vaikuttaa nyt asiakasmäärään, aukioloon ja henkilöstötarpeeseen, ja keskiostosta verrataan sijainnin hintatasoon. Aukioloajaksi tulee konseptin oletus. Tulokset voivat siksi poiketa tallennushetken ennusteesta.",
                            "Jatka peliä", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ElseIf tiedostonVersio IsNot Nothing AndAlso tiedostonVersio < New Version(1, 16) AndAlso tall.Vaihe <> VAIHE_LOPPU Then
            MessageBox.Show(omistaja, $"Tallennus on tehty ennen versiota 1.16 (tiedostomuoto {tall.OhjelmaVersio})." &
                            vbCrLf & vbCrLf & "Peli jatkuu uudella henkilöstömallilla: palkkataso on TES (muutettavissa vuorolistassa), heikko viihtyvyys lisää poissaoloja ja hidastaa työtä, kotiinkuljetuksen tilaukset vaativat keittiötyötä ja omavalvonnan riittävyys lasketaan liikevaihdosta.",
                            "Jatka peliä", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        ' A modified file opens only after the user explicitly accepts it.
        If muokattu AndAlso
           MessageBox.Show(omistaja, "Tätä tallennusta on muokattu ohjelman ulkopuolella, joten luvut eivät välttämättä ole simulaation tuottamia." &
                           vbCrLf & vbCrLf & "Jatketaanko silti? Tulosraporttiin tulee tästä maininta.",
                           "Jatka peliä", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
            Return False
        End If

        ' Set only after all prompts are accepted, so a cancelled open leaves the previous
        ' session's value in place.
        LadattuMuokatusta = muokattu
        Dim seuraava As Form
        ' Any phase value other than the final or yearly phase, including an unknown one,
        ' continues in the monthly view.
        Select Case tall.Vaihe
            Case VAIHE_LOPPU
                seuraava = New LoppuAnalyysiForm(tall.Peli, tall.Onnistui)
            Case VAIHE_VUOSI
                seuraava = New VuosiYhteenvetoForm(tall.Peli)
            Case Else
                seuraava = New KuukausiForm(tall.Peli, tall.MarkkinointiPutki)
        End Select
        seuraava.Show()
        ' The starting window is hidden, not closed.
        omistaja.Hide()
        Return True
    End Function

    Private Function OletusNimi(t As PeliTallennusTiedosto) As String
        Dim nimi As String = If(String.IsNullOrWhiteSpace(t.Peli.Perustiedot.Nimi), "Ravintola", t.Peli.Perustiedot.Nimi)
        Dim vaihe As String = If(t.Vaihe = VAIHE_LOPPU, "paattynyt",
                                 $"V{t.Peli.AktiivinenVuosi}_kk{t.Peli.AktiivinenKuukausi}")
        ' Example: a restaurant called "Pizza Roma" in year 2, month 3 gives "Pizza_Roma_V2_kk3_"
        ' followed by today's date and ".rsim". For a finished game the phase part becomes
        ' "paattynyt".
        Dim tiedosto As String = $"{nimi}_{vaihe}_{DateTime.Now:yyyy-MM-dd}.rsim"
        ' Replaces characters that are not allowed in file names with underscores. Spaces are then
        ' replaced as well.
        For Each merkki In Path.GetInvalidFileNameChars()
            tiedosto = tiedosto.Replace(merkki, "_"c)
        Next
        Return tiedosto.Replace(" "c, "_"c)
    End Function

End Module

''' <summary>StringWriter, joka ilmoittaa koodaukseksi UTF-8:n ilman BOM:ia.</summary>
Friend Class Utf8StringWriter
    Inherits StringWriter

    Public Overrides ReadOnly Property Encoding As Encoding
        Get
            ' XmlWriter takes the encoding for its declaration from this property. A plain
            ' StringWriter would report UTF-16 here, which would not match the UTF-8 file.
            Return New UTF8Encoding(False)
        End Get
    End Property

End Class
