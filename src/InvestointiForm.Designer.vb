Partial Class InvestointiForm
    Inherits Form

    Private lblKuvaus As Label
    Private cmbKuukausi As ComboBox
    Private lblAnniskelu As Label
    Private cmbAnniskelu As ComboBox
    Private lblEste As Label
    Private btnLisaa As Button
    Private kaavio As KassaEnnusteKaavio
    Private lblVertailu As Label
    Private lvSuunnitelma As ListView
    Private btnPeru As Button
End Class
