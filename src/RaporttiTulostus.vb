Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO
Imports System.Threading

''' <summary>
''' Raportin tulostus, esikatselu sekä PDF- ja kuvatallennus (versio 1.16.4).
'''
''' Esikatselu, Tallenna PDF, Tallenna kuvina ja Tulosta käyttävät samaa
''' <see cref="TulostusTyo"/>-kuvausta: sen <c>Piirra</c>-toiminto kertoo miten yksi sivu piirtyy,
''' <c>Sivuja</c> kertoo montako sivua dokumentissa on. Kuvat syntyvät
''' <see cref="RenderoiSivu"/>-funktiolla, PDF syntyy tulostamalla työ
''' PDF-tulostimelle suoraan tiedostoon.
''' </summary>
Public Module RaporttiTulostus

    ''' <summary>Windowsin sisäänrakennettu tulostin, joka tallentaa PDF-tiedoston.</summary>
    Public Const PDF_TULOSTIN As String = "Microsoft Print to PDF"

    ''' <summary>Raportin sivujen määrä.</summary>
    Public Const SIVUJA As Integer = 2

    ''' <summary>A4-sivun koko sadasosatuumina (1/100 tuumaa), pysty.</summary>
    Public Const A4_LEVEYS As Single = 827
    Public Const A4_KORKEUS As Single = 1169

    ''' <summary>Raportin versio otsikkotunnisteessa.</summary>
    Public ReadOnly VERSIO As String = PeliTallennus.OHJELMAVERSIO

    ' Viimeksi annetut tekijän tiedot (pysyvät oletuksina; profiilia ei ole).
    Public ViimeTekija As String = ""
    Public ViimeRyhma As String = ""


    ''' <summary>
    ''' Onko järjestelmässä PDF-tulostin? "Microsoft Print to PDF" lisätään
    ''' automaattisesti, mutta sen voi poistaa käyttäjäkohtaisesti.
    ''' </summary>
    Public Function PdfTulostinLoytyy() As Boolean
        Try
            For Each t As String In PrinterSettings.InstalledPrinters
                ' The name comparison ignores case. Any failure while listing printers counts as
                ' no PDF printer.
                If String.Equals(t, PDF_TULOSTIN, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
        Catch
            ' Tulostinten luettelointi voi epäonnistua (esim. ei tulostinjonoa).
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Piirtää raportin yhden sivun (1 tai 2) annettuun grafiikka-olioon.
    ''' Transform päättää mittakaavan: toimii kuvaan renderöidessä, esikatselussa,
    ''' PDF:ään vientinä ja tulostuksessa. Geometrian ainoa lähde
    ''' (<see cref="RaporttiPiirtaja"/>) pitää kaikki tiet yhtenäisinä.
    ''' </summary>
    Public Sub PiirraSivu(g As Graphics, s As RaporttiSisalto, sivu As Integer)
        Using p As New RaporttiPiirtaja(g, s)
            ' Any page number other than 1 draws page 2. The painter is disposed after each page.
            If sivu = 1 Then p.Sivu1() Else p.Sivu2()
        End Using
    End Sub

    ''' <summary>Renderöi raportin yhden sivun bitmapiksi (esikatseluun ja
    ''' kuvatallennukseen). 150 dpi tuottaa A4-tasoisen kuvan.</summary>
    Public Function RenderoiSivu(s As RaporttiSisalto, sivu As Integer, Optional dpi As Integer = 150) As Bitmap
        Return RenderoiSivu(RaporttiTyo(s), sivu, dpi)
    End Function

    ''' <summary>Renderöi työn yhden sivun bitmapiksi.</summary>
    Public Function RenderoiSivu(tyo As TulostusTyo, sivu As Integer, Optional dpi As Integer = 150) As Bitmap
        ' Page units become pixels scaled by dpi/100. At 150 dpi the factor is 1.5 and the bitmap
        ' is 1240 x 1754 px, since CInt rounds 1240.5 to even. At 200 dpi it is 1654 x 2338.
        Dim mitta = dpi / 100.0F
        Dim kuva As New Bitmap(CInt(A4_LEVEYS * mitta), CInt(A4_KORKEUS * mitta))
        kuva.SetResolution(dpi, dpi)
        Using kg = Graphics.FromImage(kuva)
            ' A new bitmap is transparent, so the white fill gives the PNG a paper background.
            kg.Clear(Color.White)
            kg.PageUnit = GraphicsUnit.Pixel
            kg.ScaleTransform(mitta, mitta)
            tyo.Piirra(kg, sivu)
        End Using
        Return kuva
    End Function

    ''' <summary>Tulosraportin työ, jota kaikki vientitiet käyttävät.</summary>
    Public Function RaporttiTyo(s As RaporttiSisalto) As TulostusTyo
        Return New TulostusTyo With {
                .Nimi = "Tulosraportti",
                .DokumenttiNimi = "RavintolaSimulaatio - tulosraportti",
                .EsikatseluOtsikko = "Tulosraportin esikatselu",
                .Sivuja = SIVUJA,
                .Piirra = Sub(g, sivu) PiirraSivu(g, s, sivu),
                .OletusTiedostonimi = OletusTiedostonimi(s)}
    End Function

    ' PrintDocument, joka renderöi työn yhden sivun kerrallaan.
    Private Function LuoDokumentti(tyo As TulostusTyo) As PrintDocument
        Dim doc As New PrintDocument With {.DocumentName = tyo.DokumenttiNimi}
        Dim sivunumero As Integer = 0
        ' The preview dialog can print the same document again, so the counter must restart from
        ' page 1 for each run.
        AddHandler doc.BeginPrint, Sub(s, e) sivunumero = 0
        AddHandler doc.PrintPage, Sub(s, e)
                                      sivunumero += 1
                                      Dim g = e.Graphics
                                      Dim os = g.Save()
                                      ' Sivun kuva esikatselussa (0, 0); tulostuksessa marginaali pois.
                                      If Not doc.PrintController.IsPreview Then
                                          ' The printer's graphics origin sits at the corner of
                                          ' the printable area, so shifting back by the hard
                                          ' margin puts the A4 origin at the paper corner. The
                                          ' preview origin is already at the paper corner.
                                          g.TranslateTransform(-e.PageSettings.HardMarginX, -e.PageSettings.HardMarginY)
                                      End If
                                      ' Itse piirrettävä sivu on A4-kokoa; mittaa se käytössä olevan
                                      ' paperin mukaan, jotta mikä tahansa paperikoko täyttyy.
                                      Dim lm = Math.Min(e.PageBounds.Width / A4_LEVEYS, e.PageBounds.Height / A4_KORKEUS)
                                      If lm > 0 AndAlso Math.Abs(lm - 1.0F) > 0.01F Then
                                          g.ScaleTransform(lm, lm)
                                      End If
                                      tyo.Piirra(g, sivunumero)
                                      g.Restore(os)
                                      ' The job ends after page tyo.Sivuja. A count of 0 or 1
                                      ' still prints one page.
                                      e.HasMorePages = sivunumero < tyo.Sivuja
                                  End Sub
        AsetaA4(doc)
        Return doc
    End Function

    ' Valitsee A4-paperikoon ja pystyasennon.
    Private Sub AsetaA4(doc As PrintDocument)
        Try
            For Each ps As PaperSize In doc.PrinterSettings.PaperSizes
                If ps.Kind = PaperKind.A4 Then
                    doc.DefaultPageSettings.PaperSize = ps
                    Exit For
                End If
            Next
            doc.DefaultPageSettings.Landscape = False
        Catch
            ' Tulostimen ominaisuuksien haku voi epäonnistua (esim. ei tulostinjonoa).
        End Try
    End Sub

    ' Ehdotettu tiedostonimi: lajin, ravintolan ja tekijän mukaan, ilman välilyöntejä.
    Private Function OletusTiedostonimi(s As RaporttiSisalto) As String
        Return TiedostoNimi("Tulosraportti", s.Peli.Perustiedot.Nimi, s.Tekija)
    End Function

    ''' <summary>Ehdotettu tiedostonimi ilman tiedostopäätettä: LAJI_RAVINTOLA_TEKIJÄ_YYYY-MM-DD.</summary>
    Public Function TiedostoNimi(laji As String, ravintola As String, tekija As String) As String
        ' Blank or Nothing parts are dropped before joining, so no doubled underscores appear. For
        ' example, ("Tulosraportti", "Kala ja Kuori", "") gives
        ' Tulosraportti_Kala_ja_Kuori_YYYY-MM-DD.
        Dim osat As New List(Of String) From {laji, ravintola}
        If tekija <> "" Then osat.Add(tekija)
        osat.Add(DateTime.Now.ToString("yyyy-MM-dd"))
        Dim nimi = String.Join("_", osat.Where(Function(x) Not String.IsNullOrWhiteSpace(x)))
        ' Invalid file-name characters become underscores first, and spaces become underscores
        ' last.
        For Each c In Path.GetInvalidFileNameChars()
            nimi = nimi.Replace(c, "_"c)
        Next
        Return nimi.Replace(" "c, "_"c)
    End Function

    Private Function OmatTiedostot() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
    End Function

    ''' <summary>Raportin PDF-tallennus suoraan PDF-tulostimen kautta (LAJI_RAVINTOLA_TEKIJÄ_YYYY-MM-DD.pdf).</summary>
    Public Function TallennaPdf(omistaja As IWin32Window, s As RaporttiSisalto) As Boolean
        Return TallennaPdf(omistaja, RaporttiTyo(s))
    End Function

    ''' <summary>Työn PDF-tallennus suoraan PDF-tulostimen kautta.</summary>
    Public Function TallennaPdf(omistaja As IWin32Window, tyo As TulostusTyo) As Boolean
        Dim tiedosto As String
        Using sfd As New SaveFileDialog With {
                .Title = $"Tallenna {tyo.Nimi.ToLower()} PDF-tiedostona",
                .Filter = "PDF-tiedosto (*.pdf)|*.pdf",
                .FileName = tyo.OletusTiedostonimi & ".pdf",
                .InitialDirectory = OmatTiedostot(),
                .OverwritePrompt = True,
                .AddExtension = True,
                .DefaultExt = "pdf"}
            If sfd.ShowDialog(omistaja) <> DialogResult.OK Then Return False

            tiedosto = sfd.FileName
        End Using

        ' Poistetaan mahdollinen vanha tiedosto; se voi olla auki toisessa ohjelmassa.
        Try
            ' The wait loop below takes the file's existence as the sign of new output. An old
            ' file left in place would end the wait at once.
            If File.Exists(tiedosto) Then File.Delete(tiedosto)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            MessageBox.Show(omistaja, "Tiedostoa ei voi korvata — se on ehkä auki toisessa ohjelmassa." & vbCrLf & vbCrLf & tiedosto, tyo.Nimi, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try

        ' Tallennuksen ajan koko sovellus näyttää työn kesken olevan.
        Dim kursori = Cursor.Current
        Try
            Cursor.Current = Cursors.WaitCursor
            Using doc = LuoDokumentti(tyo)
                doc.PrinterSettings.PrinterName = PDF_TULOSTIN
                doc.PrinterSettings.PrintToFile = True
                doc.PrinterSettings.PrintFileName = tiedosto
                ' Prints without the default page-progress dialog.
                doc.PrintController = New StandardPrintController()
                ' The paper-size list belongs to the selected printer, so A4 is picked again after
                ' PrinterName changes.
                AsetaA4(doc)
                doc.Print()
            End Using
        Catch ex As Exception
            ' Restores the cursor before the message box so the warning is not shown with the wait
            ' cursor. Finally covers the other paths.
            Cursor.Current = kursori
            MessageBox.Show(omistaja, "PDF-tallennus epäonnistui:" & vbCrLf & ex.Message & vbCrLf & vbCrLf &
                            "Voit kokeilla Esikatselu-painiketta tai tallentaa sivut kuvina.",
                            tyo.Nimi, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        Finally
            Cursor.Current = kursori
        End Try

        ' Odotetaan että tulostusjono on ensin kirjoittanut tiedoston levylle.
        Dim aika = Stopwatch.StartNew()
        ' Polls every 150 ms for up to 6000 ms. DoEvents keeps the window painting meanwhile. The
        ' loop stops early once the file appears.
        Do While Not File.Exists(tiedosto) AndAlso aika.ElapsedMilliseconds < 6000
            Application.DoEvents()
            Thread.Sleep(150)
        Loop

        If MessageBox.Show(omistaja, $"{tyo.Nimi} tallennettiin:" & vbCrLf & tiedosto & vbCrLf & vbCrLf & "Avataanko PDF nyt?",
                           tyo.Nimi, MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
            Try
                ' .NET needs UseShellExecute to open a document with its associated application.
                Process.Start(New ProcessStartInfo(tiedosto) With {.UseShellExecute = True})
            Catch ex As Exception
                MessageBox.Show(omistaja, "PDF-tiedostoa ei voitu avata: " & ex.Message, tyo.Nimi, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try
        End If
        Return True
    End Function

    ''' <summary>Raportin PNG-kuvatallennus: yksi kuva per sivu.</summary>
    Public Function TallennaKuvina(omistaja As IWin32Window, s As RaporttiSisalto) As Boolean
        Return TallennaKuvina(omistaja, RaporttiTyo(s))
    End Function

    ''' <summary>Työn PNG-kuvatallennus: yksi kuva per sivu.</summary>
    Public Function TallennaKuvina(omistaja As IWin32Window, tyo As TulostusTyo) As Boolean
        Using sfd As New SaveFileDialog With {
                .Title = $"Tallenna {tyo.Nimi.ToLower()} kuvina",
                .Filter = "PNG-kuva (*.png)|*.png",
                .FileName = tyo.OletusTiedostonimi & ".png",
                .InitialDirectory = OmatTiedostot(),
                .AddExtension = True,
                .DefaultExt = "png"}
            If sfd.ShowDialog(omistaja) <> DialogResult.OK Then Return False

            ' The chosen name is only a base. "raportti.png" yields raportti_sivu1.png and
            ' raportti_sivu2.png in the same folder.
            Dim pohja = Path.Combine(Path.GetDirectoryName(sfd.FileName), Path.GetFileNameWithoutExtension(sfd.FileName))
            Dim tallennetut As New List(Of String)
            Try
                For sivu As Integer = 1 To tyo.Sivuja
                    Dim kuva = $"{pohja}_sivu{sivu}.png"
                    Using bmp = RenderoiSivu(tyo, sivu, 200)
                        bmp.Save(kuva, System.Drawing.Imaging.ImageFormat.Png)
                    End Using
                    tallennetut.Add(kuva)
                Next
            Catch ex As Exception
                MessageBox.Show(omistaja, "Kuvien tallennus epäonnistui: " & ex.Message, tyo.Nimi, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End Try
            MessageBox.Show(omistaja, "Sivut tallennettiin:" & vbCrLf & String.Join(vbCrLf, tallennetut), tyo.Nimi, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
        Return True
    End Function

    ''' <summary>Raportin suora tulostus järjestelmän tulostimelle.</summary>
    Public Sub Tulosta(omistaja As IWin32Window, s As RaporttiSisalto)
        Tulosta(omistaja, RaporttiTyo(s))
    End Sub

    ''' <summary>Työn suora tulostus järjestelmän tulostimelle.</summary>
    Public Sub Tulosta(omistaja As IWin32Window, tyo As TulostusTyo)
        Try
            Using doc = LuoDokumentti(tyo)
                ' The PrintPage handler always starts at page 1, so page-range and selection
                ' choices are disabled.
                Using dlg As New PrintDialog With {.Document = doc, .UseEXDialog = True, .AllowSomePages = False, .AllowSelection = False}
                    If dlg.ShowDialog(omistaja) = DialogResult.OK Then
                        ' Reapplied because the dialog can switch printer. This also resets
                        ' orientation to portrait.
                        AsetaA4(doc)
                        doc.Print()
                    End If
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show(omistaja, "Tulostus epäonnistui: " & ex.Message, tyo.Nimi, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>Raportin esikatselu omassa lomakkeessa.</summary>
    Public Sub Esikatsele(omistaja As IWin32Window, s As RaporttiSisalto)
        Esikatsele(omistaja, RaporttiTyo(s))
    End Sub

    ''' <summary>Työn esikatselu omassa lomakkeessa.</summary>
    Public Sub Esikatsele(omistaja As IWin32Window, tyo As TulostusTyo)
        Try
            Using doc = LuoDokumentti(tyo)
                ' When EsikatseluOtsikko is Nothing, the title is built from Nimi.
                Using preview As New PrintPreviewDialog With {.Document = doc, .Text = If(tyo.EsikatseluOtsikko, $"Esikatselu — {tyo.Nimi.ToLower()}"), .UseAntiAlias = True, .ClientSize = New Size(1100, 820), .StartPosition = FormStartPosition.CenterScreen}
                    ' Keeps 1 to 2 columns even when Sivuja is 0 or more than 2.
                    preview.PrintPreviewControl.Columns = Math.Max(1, Math.Min(2, tyo.Sivuja))
                    Sovellus.SovitaNaytolle(preview, True)
                    preview.ShowDialog(omistaja)
                End Using
            End Using
        Catch ex As Exception
            ' The preview needs an installed printer, so image saving is offered instead.
            MessageBox.Show(omistaja, "Esikatselu ei onnistunut: " & ex.Message & vbCrLf & vbCrLf & "Esikatselu vaatii vähintään yhden asennetun tulostimen. Voit tallentaa sivut myös kuvina.", tyo.Nimi, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

End Module
