<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class PerustamisForm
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
        'PerustamisForm
        '
        AutoScaleDimensions = New SizeF(7.0F, 15.0F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Name = "PerustamisForm"
        Text = "PerustamisForm"
        ResumeLayout(False)
    End Sub

    Private pnlOtsikko As Panel
    Private lblOtsikko As Label
    Private lblVaiheInfo As Label
    Private btnEdellinen As Button
    Private btnSeuraava As Button
    Private grpRavintola As GroupBox
    Private txtNimi As TextBox
    Private cmbKonsepti As ComboBox
    Private nudAukioloTunnit As NumericUpDown
    Private nudAukioloPaivat As NumericUpDown
    Private _aukioloVihje As ToolTip
    Private nudAsiakaspaikatSisalla As NumericUpDown
    Private nudAsiakaspaikatTerassi As NumericUpDown
    Private grpRahoitus As GroupBox
    Private nudOmaPaaoma As NumericUpDown
    Private nudLaina As NumericUpDown
    Private nudLainaKorko As NumericUpDown
    Private nudLainaTakaisinmaksuKk As NumericUpDown
    Private lblLainaKuukausiEra As Label
    Private grpKulut As GroupBox
    Private nudVuokra As NumericUpDown
    Private nudPalkat As NumericUpDown
    Private nudTuntityontekijat As NumericUpDown
    Private chkVuorolista As CheckBox
    Private btnVuorolista As Button
    Private lblHenkilostoSuositus As Label
    Private lblSivukuluTeksti As Label
    Private nudYEL As NumericUpDown
    Private lblYELVaroitus As Label
    Private chkAloittajaYEL As CheckBox
    Private lblYELAlennus As Label
    Private lblYELLaskuri As Label
    Private nudEnergia As NumericUpDown
    Private nudOmavalvonta As NumericUpDown
    Private lblOmavalvontaVinkki As Label
    Private pnlPuskuri As Panel
    Private lblPuskuriOtsikko As Label
    Private lblPuskuriSuositus As Label
    Private lblPuskuriTilanne As Label
    Private prgPuskuri As ProgressBar
    Private lblPuskuriSelite As Label
    Private kaavioEnnuste As KassaEnnusteKaavio
    Private kuluPalkki As KulurakennePalkki
    Private lblKiinteätYhteensa As Label
    Private lblYhteenvetoRivit As Label
End Class
