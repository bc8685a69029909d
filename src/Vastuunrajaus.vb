''' <summary>
''' Provides the program's terms-of-use and disclaimer text: a title constant, a one-sentence short
''' notice, and the full text. The full text is a property that rebuilds the string on every read,
''' separating bullet paragraphs with two line breaks. Nayta shows that full text in an information
''' message box with only an OK button, owned by the given window. The text says results are
''' computed estimates, not forecasts or professional advice. It covers free educational use,
''' institutional installation and distribution terms, and states that starting the simulation
''' confirms the reader has read the terms.
''' </summary>
Public Module Vastuunrajaus
    Public Const OTSIKKO As String = "Käyttöehdot ja vastuunrajaus"
    Public Const LYHYT As String = "Opetussimulaatio — tulokset ovat laskennallisia arvioita omista oletuksistasi, eivät ennusteita eivätkä liike-, talous-, vero- tai oikeudellista neuvontaa."

    Public ReadOnly Property Teksti As String
        Get
            Return "RavintolaSimulaatio 2026 on opetus- ja harjoituskäyttöön tarkoitettu simulaatio. " &
                   "Se havainnollistaa ravintolan talouden syy-seuraussuhteita yksinkertaistetulla mallilla." & vbCrLf & vbCrLf &
                   "• Tulokset ovat laskennallisia arvioita, jotka perustuvat käyttäjän syöttämiin oletuksiin ja " &
                   "ohjelman yksinkertaistettuihin kaavoihin. Ne eivät ennusta minkään todellisen ravintolan tai " &
                   "kahvilan tulosta." & vbCrLf & vbCrLf &
                   "• Ohjelma ei anna liike-, talous-, vero-, rahoitus- tai oikeudellista neuvontaa. Ohjelman vinkit " &
                   "ja huomiot ovat opetuksellisia esimerkkejä, eivät suosituksia." & vbCrLf & vbCrLf &
                   "• Oletusarvot (esim. kateprosentit, kausikertoimet sekä kotiinkuljetuksen komissiot ja muut " &
                   "oletukset) ovat esimerkkejä. Ne eivät ole minkään yrityksen, kuljetusalustan tai viranomaisen " &
                   "virallisia lukuja tai sopimusehtoja." & vbCrLf & vbCrLf &
                   "• Ennen todellisia liiketoimintapäätöksiä (esim. vuokra-, laina- tai kuljetussopimus) tarkista " &
                   "luvut omista tarjouksistasi ja käänny tarvittaessa kirjanpitäjän, pankin tai lakimiehen puoleen." & vbCrLf & vbCrLf &
                   "• Ohjelman tekijä ei vastaa päätöksistä, jotka tehdään simulaation tulosten perusteella, eikä " &
                   "niistä mahdollisesti aiheutuvista vahingoista, siltä osin kuin sovellettava laki sen sallii." & vbCrLf & vbCrLf &
                   "• Omavalvonnan seuranta on simuloitu, eikä se ole virallinen Oiva-raportti. Ohjelma ei ole " &
                   "yhteydessä Ruokavirastoon eivätkä viranomaiset ole mukana sen kehityksessä." & vbCrLf & vbCrLf &
                   "• Käyttöoikeus: Ohjelmaa saa käyttää maksutta opetus-, harjoitus-, opiskelu- ja henkilökohtaisessa " &
                   "käytössä. Oppilaitokset saavat käyttää ohjelmaa omassa opetuksessaan, myös silloin, kun opetus on " &
                   "opiskelijalle maksullista (esim. avoin korkeakouluopetus tai täydennyskoulutus). Ohjelman käyttö " &
                   "osana muuta maksullista koulutus-, konsultointi- tai valmennuspalvelua, sen myynti tai levittäminen " &
                   "kaupallisesti edellyttää oikeudenhaltijan kirjallista lupaa (info@opetuspeli.example). Lupa ei " &
                   "koske Ruokaviraston tai muiden tahojen materiaaleja; niiden käyttöön tarvitaan kyseisen tahon oma lupa." & vbCrLf & vbCrLf &
                   "• Oppilaitokset ja organisaatiot: Oppilaitos tai muu organisaatio saa asentaa ohjelman omille " &
                   "tietokoneilleen, myös keskitetysti ja hiljaisella asennuksella, ja testata sen ennen käyttöönottoa. " &
                   "Asennusohjelman saa jakaa muuttamattomana omille opiskelijoille ja henkilöstölle, esimerkiksi " &
                   "oppimisympäristössä tai sisäverkossa. Asennusohjelmaa ei saa muuttaa, eikä sitä saa julkaista avoimesti " &
                   "muilla sivustoilla tai latauspalveluissa. Kun ohjelma asennetaan organisaation puolesta, asentaja " &
                   "hyväksyy nämä ehdot organisaation puolesta. Uusin versio, käyttöehdot ja asennusohjelman " &
                   "tarkistussumma ovat aina osoitteessa www.opetuspeli.example." & vbCrLf & vbCrLf &
                   "• Tekijänoikeus: © 2026 Matti Meikäläinen (Tmi Matti Meikäläinen). Kaikki oikeudet pidätetään. " &
                   "Julkaisija: Tmi Matti Meikäläinen, www.opetuspeli.example, info@opetuspeli.example." & vbCrLf & vbCrLf &
                   "Aloittamalla simulaation vahvistat lukeneesi ja ymmärtäneesi nämä ehdot."
        End Get
    End Property

    Public Sub Nayta(omistaja As System.Windows.Forms.IWin32Window)
        System.Windows.Forms.MessageBox.Show(omistaja, Teksti, OTSIKKO, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
    End Sub
End Module
