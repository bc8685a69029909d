Partial Class VuorolistaForm

    Private cmbVuosi As ComboBox
    Private dgvLomat As DataGridView
    Private kaavio As VuoroKaavio
    Private lblYhteenveto As Label
    Private lblLomaInfo As Label
    Private nudPalkkataso As NumericUpDown
    Private lblPalkkatasoInfo As Label

End Class
