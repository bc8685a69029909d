Imports System.ComponentModel
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class VuosiYhteenvetoForm
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    Private pnlOtsikko As Panel
    Private lblOtsikko As Label
    Private lblVuosiInfo As Label

    ' PL-kortti
    Private pnlPL As Panel
    Private lblLVVuosi As Label
    Private lblKateVuosi As Label
    Private lblTulosVuosi As Label
    Private lblLiikevoittoPros As Label

    ' Tuloslaskelma-rivit
    Private pnlPLRivit As Panel

    ' Kausikaavio
    Private pnlKausi As Panel
    Private _kausiPalkit(11) As Panel
    Private _kausiArvoLabelit(11) As Label
    Private _kausiKkLabelit(11) As Label

    ' Trendiviiva
    Private pnlTrendi As Panel
    Private _trendiPisteet(4) As Panel
    Private _trendiNollaViiva As Label
    Private _trendiNollaLbl As Label

    ' Huomiot
    Private pnlHuomiot As Panel
    Private lblHuomiotTeksti As TextBox

    ' Indeksit
    Private prgMaine As ProgressBar
    Private prgHygienia As ProgressBar
    Private prgViihtyisyys As ProgressBar
    Private lblMaineArvo As Label
    Private lblHygieniaArvo As Label
    Private lblViihtyisyysArvo As Label

    ' Näppäimet
    Private btnJatka As Button
    Private btnLopeta As Button

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <DebuggerStepThrough()>
    Private Sub InitializeComponent()
        SuspendLayout()
        '
        ' VuosiYhteenvetoForm
        '
        AutoScaleDimensions = New System.Drawing.SizeF(7.0F, 15.0F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New System.Drawing.Size(800, 450)
        Name = "VuosiYhteenvetoForm"
        Text = "VuosiYhteenvetoForm"
        ResumeLayout(False)
    End Sub
End Class
