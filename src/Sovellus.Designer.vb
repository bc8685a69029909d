Module Sovellus

    ''' <summary>
    ''' Kun viimeinen näkyvä lomake suljetaan, lopetetaan sovelluksen suoritus.
    ''' Huom! Käyttää nimenomaan [Application.OpenForms] kun haluamme tietää estääkö vielä suorituksen loppumisen jokin näkyvä form.
    ''' </summary>
    Public Sub SuljeJosEiNakyviaLomakkeita(suljettava As Form)
        If _suljetaan Then
            Exit Sub

        End If
        For Each lomake As Form In Application.OpenForms
            If lomake IsNot suljettava AndAlso lomake.Visible Then
                Exit Sub

            End If

        Next
        _suljetaan = True
        Application.Exit()
    End Sub

    Private _suljetaan As Boolean = False

    ''' <summary>
    ''' Rajoittaa lomakkeen koon ja sijainnin näytön työalueeseen, ettei se
    ''' pääse pois näytöltä matalalla näytön resoluutiolla.
    ''' </summary>
    ''' <param name="lomake">Lomake, jonka koon ja sijainnin haluamme rajoittaa.</param>
    ''' <param name="vieritys">Mahdollistetaanko vieritys jos komponentit eivät mahdu alueelle.</param>
    Public Sub SovitaNaytolle(lomake As Form, Optional vieritys As Boolean = True)
        Try
            Dim alue As Rectangle = Screen.FromPoint(Cursor.Position).WorkingArea
            If alue.Width <= 0 OrElse alue.Height <= 0 Then Return

            Dim leveys As Integer = Math.Min(lomake.Width, alue.Width)
            Dim korkeus As Integer = Math.Min(lomake.Height, alue.Height)
            If leveys = lomake.Width AndAlso korkeus = lomake.Height Then Return

            lomake.MinimumSize = New Size(
                Math.Min(lomake.MinimumSize.Width, leveys),
                Math.Min(lomake.MinimumSize.Height, korkeus))
            lomake.Size = New Size(leveys, korkeus)
            If vieritys Then lomake.AutoScroll = True

            If lomake.StartPosition = FormStartPosition.CenterScreen OrElse lomake.StartPosition = FormStartPosition.CenterParent Then
                lomake.StartPosition = FormStartPosition.Manual
                lomake.Location = New Point(alue.Left + (alue.Width - leveys) \ 2, alue.Top + (alue.Height - korkeus) \ 2)
            End If
        Catch
            ' Sovitus ei saa estää lomakkeen avaamista.
        End Try
    End Sub

End Module
