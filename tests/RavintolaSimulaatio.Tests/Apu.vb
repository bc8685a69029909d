Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs each form test on a UI thread, as the program runs, and answers the modal windows that
''' would wait for a person: message boxes, TapahtumaDialog, the file dialogs and the program's own
''' dialogs.
''' </summary>
Public Module Apu

    Private ReadOnly _kasitellyt As New HashSet(Of Form)
    Private _dialoginVirhe As Exception

    ''' <summary>
    ''' Answers in order. A message box takes a DialogResult from the head (else its first button),
    ''' TapahtumaDialog an Integer or an action (else option 0), a file dialog a String path
    ''' (Nothing cancels), and any other modal form an Action(Of Form) (else it is closed).
    ''' </summary>
    Public ReadOnly Vastaukset As New Queue(Of Object)
    ''' <summary>The texts of the message boxes shown since the test began.</summary>
    Public ReadOnly Viestit As New List(Of String)
    ''' <summary>The types of the program's own modal windows shown since the test began.</summary>
    Public ReadOnly Dialogit As New List(Of Type)

    ''' <summary>
    ''' Runs the test body on a UI thread of its own, from a clean start. After Application.Exit a
    ''' thread's message loop is over, so each test gets a new thread. A run that goes on from the
    ''' previous one keeps the saves.
    ''' </summary>
    Public Sub Aja(testi As Action, Optional jatkaa As Boolean = False)
        Dim virhe As Exception = Nothing
        Dim saie As New Thread(
            Sub()
                Viestit.Clear()
                Dialogit.Clear()
                _kasitellyt.Clear()
                _dialoginVirhe = Nothing
                ' Only the tests' own home folder (testit.runsettings) is emptied.
                If Not jatkaa AndAlso PeliTallennus.Kansio.StartsWith(IO.Path.GetTempPath()) AndAlso IO.Directory.Exists(PeliTallennus.Kansio) Then
                    IO.Directory.Delete(PeliTallennus.Kansio, True)
                End If
                PerustamisLuonnos.Tyhjenna()
                PeliTallennus.LadattuMuokatusta = False
                GetType(PeliTallennus).Assembly.GetType("RavintolaSimulaatio.Sovellus").
                    GetField("_suljetaan", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, False)
                ' The thread's message queue is made first: under Mono a timer started on a thread
                ' without one does not tick once another thread has called Application.Exit.
                Application.DoEvents()
                Dim ajastin As New System.Windows.Forms.Timer With {.Interval = 25}
                AddHandler ajastin.Tick, AddressOf Vastaa
                ajastin.Start()
                Try
                    testi()
                    If _dialoginVirhe IsNot Nothing Then Throw _dialoginVirhe
                Catch ex As Exception
                    ' A failure inside a dialog comes first: it is what left the test short.
                    virhe = If(_dialoginVirhe, ex)
                Finally
                    ajastin.Stop()
                    ajastin.Dispose()
                    For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                        f.Hide()
                        f.Dispose()
                    Next
                    Vastaukset.Clear()
                End Try
            End Sub) With {.IsBackground = True}
        saie.SetApartmentState(ApartmentState.STA)
        saie.Start()
        If Not saie.Join(TimeSpan.FromMinutes(3)) Then Throw New TimeoutException("Testi jäi odottamaan.")
        If virhe IsNot Nothing Then Throw New Exception(virhe.ToString(), virhe)
    End Sub

    Private Sub Vastaa(sender As Object, e As EventArgs)
        Dim f = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) x.Visible AndAlso x.Modal)
        If f Is Nothing OrElse _kasitellyt.Contains(f) Then Return
        _kasitellyt.Add(f)
        ' Answered from the dialog's own message loop, not inside the tick: under Mono a timer
        ' does not tick again while its handler runs, and the answer may open another dialog.
        f.BeginInvoke(New MethodInvoker(
            Sub()
                Try
                    Vastaa(f)
                Catch ex As Exception
                    ' A failure inside a dialog fails the test instead of leaving it waiting.
                    If _dialoginVirhe Is Nothing Then _dialoginVirhe = ex
                    If Not f.IsDisposed AndAlso f.Visible Then f.Close()
                End Try
            End Sub))
    End Sub

    Private Sub Vastaa(f As Form)
        Select Case f.GetType().Name
            Case "MessageBoxForm"
                Viestit.Add(Kentta(Of String)(f, "msgbox_text"))
                If Vastaukset.Count > 0 AndAlso TypeOf Vastaukset.Peek() Is DialogResult Then
                    f.DialogResult = DirectCast(Vastaukset.Dequeue(), DialogResult)
                Else
                    Kentta(Of Button())(f, "buttons")(0).PerformClick()
                End If
            Case "DialogForm"
                Dim yleinen = Kentta(Of CommonDialog)(f, "owner", GetType(CommonDialog).GetNestedType("DialogForm", BindingFlags.NonPublic))
                Dim dlg = TryCast(yleinen, FileDialog)
                If dlg Is Nothing Then
                    ' Another common dialog, such as the print dialog.
                    Muu(f, yleinen.GetType())
                    Return
                End If
                Dim polku As String = Nothing
                If Vastaukset.Count > 0 AndAlso (Vastaukset.Peek() Is Nothing OrElse TypeOf Vastaukset.Peek() Is String) Then polku = CStr(Vastaukset.Dequeue())
                If polku Is Nothing Then
                    Kentta(Of Button)(dlg, "cancelButton", GetType(FileDialog)).PerformClick()
                Else
                    Kentta(Of ComboBox)(dlg, "fileNameComboBox", GetType(FileDialog)).Text = polku
                    Kentta(Of Button)(dlg, "openSaveButton", GetType(FileDialog)).PerformClick()
                End If
            Case Else
                If TypeOf f Is TapahtumaDialog AndAlso Not (Vastaukset.Count > 0 AndAlso TypeOf Vastaukset.Peek() Is Action(Of Form)) Then
                    Dialogit.Add(f.GetType())
                    Dim n As Integer = 0
                    If Vastaukset.Count > 0 AndAlso TypeOf Vastaukset.Peek() Is Integer Then n = CInt(Vastaukset.Dequeue())
                    Kaikki(Of Button)(f)(n).PerformClick()
                Else
                    Muu(f, f.GetType())
                End If
        End Select
    End Sub

    ''' <summary>Any other modal window: the queued action runs in it, then it is closed.</summary>
    Private Sub Muu(f As Form, tyyppi As Type)
        Dialogit.Add(tyyppi)
        Dim toimi As Action(Of Form) = Nothing
        If Vastaukset.Count > 0 AndAlso TypeOf Vastaukset.Peek() Is Action(Of Form) Then toimi = DirectCast(Vastaukset.Dequeue(), Action(Of Form))
        If toimi IsNot Nothing Then toimi(f)
        If f.Visible Then f.Close()
    End Sub

    ''' <summary>Queues work to do inside the next modal form of the program.</summary>
    Public Sub Dialogissa(toimi As Action(Of Form))
        Vastaukset.Enqueue(toimi)
    End Sub

    ''' <summary>Processes pending window messages, timers included, for a while.</summary>
    Public Sub Odota(ms As Integer)
        Dim kello = Diagnostics.Stopwatch.StartNew()
        Do
            Application.DoEvents()
            Thread.Sleep(5)
        Loop While kello.ElapsedMilliseconds < ms
    End Sub

    ''' <summary>All controls of the type under the root, in tree order.</summary>
    Public Function Kaikki(Of T As Control)(juuri As Control) As List(Of T)
        Dim tulos As New List(Of T)
        For Each c As Control In juuri.Controls
            If TypeOf c Is T Then tulos.Add(DirectCast(c, T))
            tulos.AddRange(Kaikki(Of T)(c))
        Next
        Return tulos
    End Function

    ''' <summary>The control of the type whose text starts with the given text.</summary>
    Public Function Etsi(Of T As Control)(juuri As Control, alku As String) As T
        Return Kaikki(Of T)(juuri).First(Function(c) c.Text.StartsWith(alku))
    End Function

    ''' <summary>Clicks the button whose text starts with the given text, as a person would.</summary>
    Public Sub Klikkaa(juuri As Control, alku As String)
        Dim b = Etsi(Of Button)(juuri, alku)
        Assert.True(b.Enabled AndAlso b.Visible, "'" & alku & "' ei ole käytettävissä")
        b.PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>Clicks the entry of the open context menu whose text starts with the given text.</summary>
    Public Sub Valikosta(alku As String)
        Dim kaikki = DirectCast(GetType(ToolStripManager).GetField("toolstrips", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing), IEnumerable)
        Dim valikko = kaikki.Cast(Of Object)().
            Select(Function(o) If(TypeOf o Is WeakReference, DirectCast(o, WeakReference).Target, o)).
            OfType(Of ContextMenuStrip)().Last(Function(m) m.Visible)
        valikko.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text.StartsWith(alku)).PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Renders the pages of a print preview's document through the document's own handlers, as a
    ''' previewing printer would (this machine has no printer for the preview to use), and returns
    ''' how many pages had something drawn on them.
    ''' </summary>
    Public Function Esikatselusivut(esikatselu As Form) As Integer
        Dim doc = DirectCast(esikatselu, PrintPreviewDialog).Document
        doc.PrintController = New Drawing.Printing.PreviewPrintController()
        Dim tyyppi = GetType(Drawing.Printing.PrintDocument)
        tyyppi.GetMethod("OnBeginPrint", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(doc, {New Drawing.Printing.PrintEventArgs()})
        Dim sivuja = 0
        Do
            Using kuva As New Bitmap(827, 1169), g = Graphics.FromImage(kuva)
                g.Clear(Color.White)
                Dim a As New Drawing.Printing.PrintPageEventArgs(g, New Rectangle(50, 50, 727, 1069), New Rectangle(0, 0, 827, 1169), New Drawing.Printing.PageSettings())
                tyyppi.GetMethod("OnPrintPage", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(doc, {a})
                If Kuvassa(kuva) Then sivuja += 1
                If Not a.HasMorePages OrElse sivuja > 20 Then Return sivuja
            End Using
        Loop
    End Function

    ''' <summary>Whether anything but white was drawn on the image.</summary>
    Public Function Kuvassa(kuva As Bitmap) As Boolean
        For x = 0 To kuva.Width - 1 Step 7
            For y = 0 To kuva.Height - 1 Step 7
                If kuva.GetPixel(x, y).ToArgb() <> Color.White.ToArgb() Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>A path for a file the test writes, in a folder of the tests' own, with no earlier file there.</summary>
    Public Function TestiTiedosto(nimi As String) As String
        Dim kansio = IO.Path.Combine(IO.Path.GetTempPath(), "ravintolasimulaatio-tiedostot")
        For Each vanha In If(IO.Directory.Exists(kansio), IO.Directory.GetFiles(kansio, IO.Path.GetFileNameWithoutExtension(nimi) & "*"), {})
            IO.File.Delete(vanha)
        Next
        Return IO.Path.Combine(IO.Directory.CreateDirectory(kansio).FullName, nimi)
    End Function

    ''' <summary>A private field of the program's object, for the test to read.</summary>
    Public Function Kentta(Of T)(olio As Object, nimi As String, Optional tyyppi As Type = Nothing) As T
        Return DirectCast(If(tyyppi, olio.GetType()).GetField(nimi, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(olio), T)
    End Function

    ''' <summary>The single visible form of the type.</summary>
    Public Function Nakyva(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().Single(Function(f) f.Visible)
    End Function

End Module
