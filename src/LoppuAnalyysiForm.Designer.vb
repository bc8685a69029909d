<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class LoppuAnalyysiForm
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

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' LoppuAnalyysiForm
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Name = "LoppuAnalyysiForm"
        Text = "LoppuAnalyysiForm"
        ResumeLayout(False)
    End Sub

    Private pnlOtsikko As System.Windows.Forms.Panel
    Private lblOtsikko As System.Windows.Forms.Label
    Private lblAlateksti As System.Windows.Forms.Label
    Private pnlTuloskortti As System.Windows.Forms.Panel
    Private pnlVasen As System.Windows.Forms.Panel
    Private lblKassaLoppu As System.Windows.Forms.Label
    Private lblLVYhteensa As System.Windows.Forms.Label
    Private lblTulosYhteensa As System.Windows.Forms.Label
    Private lblLiikevoittoKeskiarvo As System.Windows.Forms.Label
    Private lblParasVuosi As System.Windows.Forms.Label
    Private lblHeikoinVuosi As System.Windows.Forms.Label
    Private lblSelviytyiKk As System.Windows.Forms.Label
    Private lblHygieniaKeskiarvo As System.Windows.Forms.Label
    Private pnlTrendiViiva As System.Windows.Forms.Panel
    Private pnlOikea As System.Windows.Forms.Panel
    Private lblAnalyysiOtsikko As System.Windows.Forms.Label
    Private lblAnalyysiTeksti As System.Windows.Forms.Label
    Private lblPaatosAnalyysiTeksti As System.Windows.Forms.Label
    Private lblOpetuksetTeksti As System.Windows.Forms.Label
    Private btnUusiPeli As System.Windows.Forms.Button
    Private btnSulje As System.Windows.Forms.Button
    Private btnRaportti As System.Windows.Forms.Button

End Class
