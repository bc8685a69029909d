''' <summary>
''' Builds a fixed dialog with a heading, a wrapped description and one full-width button per option
''' stacked below, tinted green or red by onPositiivinen. Clicking a button stores its index in
''' ValittuVaihtoehto and closes the form, so the caller reads that field after the dialog returns.
''' </summary>
Public Class TapahtumaDialog
    ''' <summary>
    ''' Closing without a button, for example with the title-bar close box, leaves 0, which reads
    ''' the same as choosing the first option.
    ''' </summary>
    Public ValittuVaihtoehto As Integer = 0
    Private _painikkeet() As Button

    Public Sub New(otsikko As String, kuvaus As String, vaihtoehdot() As String, onPositiivinen As Boolean)
        Me.Text = If(onPositiivinen, "Yllättävä mahdollisuus!", "Yllättävä tapahtuma!")
        Me.Size = New Size(540, 320)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = If(onPositiivinen, Color.FromArgb(235, 255, 240), Color.FromArgb(255, 235, 230))
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False

        Dim lblOtsikko As New Label With {
            .Text = otsikko,
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .ForeColor = If(onPositiivinen, Color.FromArgb(20, 100, 50), Color.FromArgb(140, 30, 30)),
            .Location = New Point(16, 16),
            .Size = New Size(500, 26),
            .AutoSize = False
        }

        Dim lblKuvaus As New Label With {
            .Text = kuvaus,
            .Font = New Font("Segoe UI", 9),
            .Location = New Point(16, 50),
            .Size = New Size(500, 80),
            .AutoSize = False
        }
        ' The label grows to fit the text wrapped at 500 pixels, but never goes below 80.
        lblKuvaus.Height = Math.Max(80, lblKuvaus.GetPreferredSize(New Size(500, 0)).Height + 4)

        Me.Controls.AddRange(New Control() {lblOtsikko, lblKuvaus})

        ReDim _painikkeet(vaihtoehdot.Length - 1)
        ' Buttons start 15 pixels under the description, and never above 145.
        Dim yPos As Integer = Math.Max(145, lblKuvaus.Bottom + 15)

        For i = 0 To vaihtoehdot.Length - 1
            ' Each handler captures its own copy of the index, because capturing i directly would
            ' share one loop variable across all buttons.
            Dim idx = i
            Dim btn As New Button With {
                .Text = vaihtoehdot(i),
                .Location = New Point(16, yPos),
                .Size = New Size(496, 32),
                .BackColor = Color.FromArgb(240, 240, 240),
                .FlatStyle = FlatStyle.Flat,
                .Font = New Font("Segoe UI", 9),
                .TextAlign = ContentAlignment.MiddleLeft
            }
            AddHandler btn.Click, Sub(s, e)
                                      ValittuVaihtoehto = idx
                                      Me.Close()
                                  End Sub
            Me.Controls.Add(btn)
            _painikkeet(i) = btn
            yPos += 38
        Next

        ' The width set earlier stays and only the height follows the buttons. For example, two
        ' options under an 80-pixel description sit at 145 and 183, so yPos ends at 221 and the
        ' height becomes 271.
        Me.Height = yPos + 50
    End Sub

End Class
