Partial Public Class KuljetusForm
    Inherits Form

    Private grpSopimus, grpToiminta, grpOmaKuljetus As GroupBox
    Private nudKomissio, nudNakyvyys, nudKkMaksu, nudKayttoonotto,
            nudTilitysviive, nudMaksuliikenne As NumericUpDown
    Private nudTilauksiaPv, nudTilausKeskiostos, nudPakkaus,
            nudKannibalisaatio, nudKorotus As NumericUpDown
    Private cmbPaivat As ComboBox
    Private nudKuljetusKulu, nudToimitusmaksu, nudKiinteaKk As NumericUpDown

    Private pnlTulos As Panel
    Private lblTarvittavaKorotus As Label
    Private lblKkTilaukset, lblKkTulos, lblKkSiirtyy, lblKkMenetys,
            lblKkNetto, lblKkKuormitus As Label
    Private lblVinkit As Label
End Class
