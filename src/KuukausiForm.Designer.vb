<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class KuukausiForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' KuukausiForm
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Name = "KuukausiForm"
        Text = "KuukausiForm"
        ResumeLayout(False)
    End Sub

    ' Yläpalkki
    Private pnlYla As Panel
    Private lblRavintolanNimi As Label
    Private lblVuosiKk As Label
    Private lblKassaTilanne As Label
    Private lblMaineTilanne As Label
    Private prgVuosiEdistys As ProgressBar
    Private lblOmaPaaomaTilanne As Label

    ' Päätös-ryhmäpaneelit
    Private grpPaatokset As GroupBox
    Private grpHinta As GroupBox
    Private trkHintaKerroin As TrackBar
    Private lblHintaKerroinArvo As Label
    Private lblHintaVaikutus As Label

    Private grpHenkilosto As GroupBox
    Private nudTuntityontekijat As NumericUpDown
    Private lblTuntiSuositus As Label
    Private lblPalvelutasoArvio As Label
    Private prgPalvelutaso As ProgressBar

    Private grpMarkkinointi As GroupBox
    Private nudMarkkinointiKulu As NumericUpDown
    Private lblMarkkinointiVaikutus As Label

    Private grpTapahtumat As GroupBox
    Private chkTilausravintola As CheckBox
    Private nudTilausTulo As NumericUpDown
    Private chkTeemaviikko As CheckBox
    Private nudTeemaKulu As NumericUpDown
    Private chkLounastarjous As CheckBox

    ' Omavalvonta ja hygienia (vaihe 3)
    Private grpOmavalvonta As GroupBox
    Private chkHygieniaKierros As CheckBox
    Private chkHenkilostokoulutus As CheckBox
    Private lblOmavalvontaEnnakointi As Label
    Private nudOmavalvontaKk As NumericUpDown

    ' Kuljetus (vaihe 4): päälle/pois + säädöt (päivät, hinnankorotus)
    Private grpKuljetus As GroupBox
    Private chkKuljetus As CheckBox
    Private cmbKuljetusPaivat As ComboBox
    Private nudKuljetusKorotus As NumericUpDown
    Private lblKuljetusArvio As Label
    Private lblKuljetusTulos As Label

    ' Tulospaneeli
    Private pnlTulos As Panel
    Private lblAsiakasMaaraArvo As Label
    Private lblMyyntiArvo As Label
    Private lblLVArvo As Label
    Private lblKateArvo As Label
    Private lblKuluArvo As Label
    Private lblTulosArvo As Label
    Private lblKassaArvo As Label
    Private lblKassaEdArvo As Label
    Private lblEnnuste As Label
    Private lblHavikkiArvo As Label
    Private lblOstovelkiKiertoArvo As Label
    Private pnlKassaHistoria As Panel
    Private pnlHygienia As Panel
    Private picHygieniaKuvake As PictureBox  ' tähtikuvio (jos kuvat käytössä)
    Private lblHygieniaKuvake As Label       ' Unicode-tähdet kuvien tilalla
    Private lblHygieniaSelite As Label
    Private prgMaine As ProgressBar
    Private lblMaineArvo As Label
    Private pnlViesti As Panel
    Private lblViestiOtsikko As Label
    Private lblViestiTeksti As Label

    ' Alapalkin painikkeet
    Private btnAjaKierros As Button
    Private btnYhteenveto As Button
    Private btnTuloskortit As Button
    Private lblOhje As Label
End Class
