<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SijaintiForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' SijaintiForm
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Name = "SijaintiForm"
        Text = "SijaintiForm"
        ResumeLayout(False)
    End Sub

    ' UI-kontrollit
    Private lblOtsikko, lblVaiheInfo As Label
    Private btnEdellinen, btnSeuraava As Button
    Private pnlOtsikko As Panel
    Private grpSijaintityyppi As GroupBox
    Private rbKantakaupunki, rbKauppakeskusIso, rbKauppakeskusLahio,
            rbToimisto, rbLahio As RadioButton
    Private lblSijaintiSelite As Label
    Private grpOlesk As GroupBox
    Private trkOlesk As TrackBar
    Private lblOleskArvo, lblOleskSelite, lblOleskGehl As Label
    Private grpAnkkurit As GroupBox
    Private chkTeatteri, chkKeikkapaikka, chkYliopisto, chkTyonantaja As CheckBox
    Private chkTuristi, chkTerassi, chkJoulumarkkinat, chkUrheiluareena As CheckBox
    Private grpRiskit As GroupBox
    Private chkRemontti, chkKatutyot, chkAnkkuriSuljettu, chkKilpailija, chkRaitiotie As CheckBox
    Private lblRiskiVaroitus As Label
    Private grpAsuminen As GroupBox
    Private chkOmistusKerros, chkOmistuspientalo, chkVuokra, chkOpiskelijat, chkSekakayto As CheckBox
    Private pnlTulos As Panel
    Private lblTulosOtsikko, lblAsiakasMaaraArvo, lblAsMaaraOtsikko, lblLVArvo As Label
    Private lblKonseptiSuositus, lblSijaintiLuokka As Label
    Private prgOleskeluPotentiaali, prgOhikulku, prgOstovoima As ProgressBar
    Private lblAikajanaOtsikko As Label
    Private janaSijainti As AikajanaKontrolli
End Class
