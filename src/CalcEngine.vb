' Holds the simulation's shared tuning constants and the lookups that turn a location profile and
' a restaurant's basic settings into seasonal, opening-time and turnover figures.
' LaskeKausiKerroin takes a base monthly factor from the location type and adds month-specific
' adjustments for each anchor flag set. It then adds the KausiVaikutus of every event that
' LuoAikajana builds from the disturbance flags and that reports itself active, and clamps the
' total to 0.3–1.6. Konseptit builds six concept profiles once and caches them, and
' KonseptiIndeksi maps a free-text concept name to an index into that array. The opening-hours,
' turnover and average-purchase helpers use a value from RavintolaPerustiedot or PeliTila when it
' is positive and fall back to the matching profile otherwise. Several index constants and
' parallel arrays here must keep the same order and length.
Public Partial Module CalcEngine

    ''' <summary>
    ''' Rates in this block are fractions, so 0.135 means 13.5 %. ALV_RUOKA and ALV_KAHVI hold the
    ''' same value.
    ''' </summary>
    Public Const [ALV_RUOKA] As Double = 0.135
    Public Const [ALV_ALKOHOLI] As Double = 0.255
    Public Const ALV_KAHVI As Double = 0.135
    Public Const YEL_MAKSUPROSENTTI As Double = 0.244
    Public Const YEL_ALARAJA_VUOSI As Double = 9423.09
    Public Const YEL_ALOITTAJA_ALENNUS As Double = 0.22
    Public Const SIVUKULU_KERROIN As Double = 1.34
    Public Const PALVELUTASO_KANTA_RAJA As Double = 85
    Public Const PALVELUTASO_VAROITUS_RAJA As Double = 60
    ''' <summary>
    ''' MAINE_MIN and MAINE_MAX span 0 to 100. MAINE_POHJA, MAINE_HYGIENIA_HEIKKO_RAJA and the other
    ''' MAINE_ thresholds further down lie inside that span.
    ''' </summary>
    Public Const [MAINE_MAX] As Double = 100
    Public Const [MAINE_MIN] As Double = 0
    Public Const KASSA_VAROITUS_KERROIN As Double = 2
    Public Const KASSA_KRIISI_KERROIN As Double = 1
    Public Const OMA_PAAOMA_VAROITUS_KK As Integer = 1
    Public Const OMA_PAAOMA_KRIISI_KK As Integer = 6
    Public Const OMA_PAAOMA_KONKURSSI_KK As Integer = 12


    ''' <summary>
    ''' Both are fractions: 4 % as the base and 14 % as the ceiling.
    ''' </summary>
    Public Const [HAVIKKI_PERUS] As Double = 0.04
    Public Const [HAVIKKI_MAKSIMI] As Double = 0.14


    Public Const ANNISKELU_TUOTTO_HYVA As Double = 0.08
    Public Const ANNISKELU_TUOTTO_HEIKKO As Double = 0.02
    ''' <summary>
    ''' Unlike the fraction-valued constants around it, this one is written as a percent figure
    ''' (2.8, not 0.028).
    ''' </summary>
    Public Const ANNISKELU_LUPARAJA_PROSENTTI As Double = 2.8
    ''' <summary>
    ''' The three ANNISKELU_KERROIN_ weights add up to exactly 1 (0.5 + 0.3 + 0.2).
    ''' </summary>
    Public Const ANNISKELU_KERROIN_OLUT As Double = 0.5
    Public Const ANNISKELU_KERROIN_VIINI As Double = 0.3
    Public Const ANNISKELU_KERROIN_ALKOHOLI As Double = 0.2
    Public Const ANNISKELU_VALVONTA_KUUKAUSI As Integer = 4

    ''' <summary>
    ''' ANNISKELU_VALVONTA_MAKSUT has one more entry than ANNISKELU_VALVONTA_RAJAT_L (four against
    ''' three), so edit the two together to keep that count relationship. ReadOnly fixes only the
    ''' array references, and the elements can still be reassigned at run time.
    ''' </summary>
    Public ReadOnly ANNISKELU_VALVONTA_RAJAT_L() As Double = {100, 2000, 10000}
    Public ReadOnly ANNISKELU_VALVONTA_MAKSUT() As Double = {105, 210, 420, 790}


    Public Const ALKOHOLI_LV_PER_LITRA_OLUT As Double = 290
    Public Const ALKOHOLI_LV_PER_LITRA_VIINI As Double = 480
    Public Const ALKOHOLI_LV_PER_LITRA_ALKOHOLI As Double = 550

    Public Const KESKIOSTOS_OLETUS As Double = 14
    Public Const KAPASITEETTI_AUKIOLOPAIVAT As Integer = 26
    Public Const KAPASITEETTI_MAX_KIERROT As Double = 4


    Public Const HENKILOSTOKULU_TAVOITE_OSUUS As Double = 0.3

    ''' <summary>
    ''' HINTAJOUSTO_MUU is also the Jousto of the kahvila profile in Konseptit, so retuning it
    ''' changes that profile too.
    ''' </summary>
    Public Const HINTAJOUSTO_KANTAKAUPUNKI As Double = 0.8
    Public Const HINTAJOUSTO_MUU As Double = 1.2

    Public Const OSTOVELKA_MAKSUAIKA_VRK As Double = 14
    Public Const OSTOVELKA_MAKSUAIKA_KRIISI_VRK As Double = 45

    Public Const LISALAINA_MAARA As Double = 15000
    Public Const LISALAINA_MAKSIMI_KPL As Integer = 2
    Public Const LISALAINA_ESTO_NEG_OP_KK As Integer = 3

    Public Const PAAOMALAINA_MAARA As Double = 20000
    Public Const PAAOMALAINA_MAKSIMI_KPL As Integer = 1


    ''' <summary>
    ''' Each POHJA/LISA pair in this block sums to 1 (0.55 + 0.45 and 0.8 + 0.2).
    ''' </summary>
    Public Const PALVELUKAPASITEETTI_POHJA As Double = 0.55
    Public Const PALVELUKAPASITEETTI_LISA As Double = 0.45
    Public Const MAINEKAPASITEETTI_POHJA As Double = 0.8
    Public Const MAINEKAPASITEETTI_LISA As Double = 0.2
    Public Const TUNTITYO_MAKSIMI As Double = 60000
    ''' <summary>
    ''' Equal to PALVELUTASO_KANTA_RAJA (85).
    ''' </summary>
    Public Const PALVELUTASO_TAVOITE As Double = 85


    ''' <summary>
    ''' LuoAikajana uses these month counts as KestoKk for the three fixed-term disturbance events.
    ''' </summary>
    Public Const HAIRIO_REMONTTI_KESTO_KK As Integer = 18
    Public Const HAIRIO_KATUTYOT_KESTO_KK As Integer = 12
    Public Const HAIRIO_ANKKURI_KESTO_KK As Integer = 24


    Public Const MUUT_KULUT_OSUUS_LV As Double = 0.08

    ''' <summary>
    ''' Three tiers, at 0, 500 and 1000.
    ''' </summary>
    Public Const ANNISKELU_MARKKINOINTI_KULU_TASO1 As Double = 0
    Public Const ANNISKELU_MARKKINOINTI_KULU_TASO2 As Double = 500
    Public Const ANNISKELU_MARKKINOINTI_KULU_TASO3 As Double = 1000


    ''' <summary>
    ''' Integer mode codes 0 to 3. They are separate from the three-element arrays below, which each
    ''' begin with 1.0.
    ''' </summary>
    Public Const KULJETUS_EI As Integer = 0
    Public Const KULJETUS_ALUSTA As Integer = 1
    Public Const KULJETUS_OMA_ALUSTALLA As Integer = 2
    Public Const KULJETUS_OMA_KANAVA As Integer = 3
    Public Const KULJETUS_HINTAJOUSTO As Double = 0.9
    Public Const KULJETUS_MUUT_KULUT_OSUUS As Double = 0.03
    Public Const KULJETUS_PALVELUTASO_PAINO As Double = 0.5

    ''' <summary>
    ''' Each of these three arrays has three entries and starts with 1.0.
    ''' </summary>
    Public ReadOnly KULJETUS_PAIVAOSUUS() As Double = {1.0, 0.45, 0.55}
    Public ReadOnly KULJETUS_KANNIBALISAATIO_PAIVA() As Double = {1.0, 0.6, 1.2}
    Public ReadOnly KULJETUS_HUIPPUPAINO() As Double = {1.0, 0.4, 1.3}

    Public Const KEITTIO_KUORMITUS_RAJA As Double = 0.9
    Public Const KEITTIO_KAPASITEETTI_KERROIN As Double = 1.25

    Public Const KANAVA_ALUSTA As Double = 1
    Public Const KANAVA_OMA_ALUSTALLA As Double = 0.85
    Public Const KANAVA_OMA_ALKU As Double = 0.35
    Public Const KANAVA_OMA_MAKSIMI As Double = 0.8
    Public Const KANAVA_OMA_KASVU_KK As Integer = 24


    ''' <summary>
    ''' The two _TN values are fractions (1 % and 1.5 %). ALUSTA_KOMISSIO_NOUSU and
    ''' ALUSTA_KOMISSIO_MAKSIMI are on a different scale (3 and 40).
    ''' </summary>
    Public Const ALUSTA_LOPETTAA_TN As Double = 0.01
    Public Const ALUSTA_KOMISSIO_NOUSEE_TN As Double = 0.015
    Public Const ALUSTA_KOMISSIO_NOUSU As Double = 3
    Public Const ALUSTA_KOMISSIO_MAKSIMI As Double = 40
    Public Const ALUSTA_TAUKO_KK As Integer = 3

    ''' <summary>
    ''' Twelve entries, the same count as each row of the month table in LaskeKausiKerroin.
    ''' </summary>
    Public ReadOnly KULJETUS_KAUSI() As Double = {1.15, 1.10, 1.05, 1.0, 0.9, 0.8, 0.75, 0.85, 1.0, 1.05, 1.15, 1.1}


    ''' <summary>
    ''' Unlike the capacity pairs above, these POHJA/LISA pairs do not sum to 1 (0.25 + 1.15 = 1.4
    ''' and 0.6 + 0.7 = 1.3).
    ''' </summary>
    Public Const MAINE_KYSYNTA_POHJA As Double = 0.25
    Public Const MAINE_KYSYNTA_LISA As Double = 1.15
    Public Const OLESKELU_POHJA As Double = 0.6
    Public Const OLESKELU_LISA As Double = 0.7

    Public Const HENKILOSTO_MIN_PER_PAIKKA As Double = 200
    Public Const TOIMINTAKIELTO_HYGIENIA_RAJA As Double = 30
    Public Const TOIMINTAKIELTO_KK_RAJA As Integer = 3
    Public Const TOIMINTAKIELTO_KESTO_KK As Integer = 1
    Public Const TOIMINTAKIELTO_KORJAUSKULU As Double = 4000
    Public Const TOIMINTAKIELTO_MAINE_ISKU As Double = 15
    Public Const TOIMINTAKIELTO_HYGIENIA_KORJAUKSEN_JALKEEN As Double = 60

    ''' <summary>
    ''' LaskeKausiKerroin adds JOULUMARKKINAT_MARRAS in month 11 and JOULUMARKKINAT_JOULU in month
    ''' 12. It adds URHEILUAREENA_KAUSI in months 9 through 4.
    ''' </summary>
    Public Const JOULUMARKKINAT_MARRAS As Double = 0.1
    Public Const JOULUMARKKINAT_JOULU As Double = 0.2
    Public Const URHEILUAREENA_KAUSI As Double = 0.06


    ''' <summary>
    ''' LuoAikajana gives MAARAAIKAINEN events a non-zero KestoKk from the HAIRIO_ constants. PYSYVA
    ''' and TOISTUVA events get KestoKk 0.
    ''' </summary>
    Public Const AIKAJANA_MAARAAIKAINEN As Integer = 1
    Public Const AIKAJANA_PYSYVA As Integer = 2
    Public Const AIKAJANA_TOISTUVA As Integer = 3
    ''' <summary>
    ''' Passed unchanged as KuukausiMaski of the recurring raitiotie event, the only event in
    ''' LuoAikajana that sets a mask.
    ''' </summary>
    Public Const MASKI_TALVI As Integer = 3075


    ''' <summary>
    ''' These are indexes into the array returned by Konseptit, in the same order. KONSEPTEJA
    ''' matches its six entries, and KonseptiIndeksi returns only values in this range.
    ''' </summary>
    Public Const KONSEPTI_FINE As Integer = 0
    Public Const KONSEPTI_LOUNAS As Integer = 1
    Public Const KONSEPTI_KAHVILA As Integer = 2
    Public Const KONSEPTI_PERHE As Integer = 3
    Public Const KONSEPTI_PIKA As Integer = 4
    Public Const KONSEPTI_TAPAS As Integer = 5
    Public Const KONSEPTEJA As Integer = 6

    ''' <summary>
    ''' 52 weeks divided by 12 months, which is 4.333….
    ''' </summary>
    Public Const VIIKKOJA_KK As Double = 4.333333333333333

    Public Const HINTASOPIVUUS_MIN As Double = 0.35
    Public Const HINTASOPIVUUS_MAX As Double = 1.25
    Public Const HINTASOPIVUUS_ALLE_OSUUS As Double = 0.4
    Public Const HINTATASO_HERKKYYS As Double = 0.6


    ''' <summary>
    ''' The OMAVALVONTA_ shares are fractions (3 % and 1.2 %). The HYGIENIA_BUDJETTI_ and
    ''' HYGIENIAKIERROS_ triples both step down from RIITTAVA through KOHTALAINEN to LIIAN_VAHAN.
    ''' </summary>
    Public Const OMAVALVONTA_RIITTAVA_OSUUS As Double = 0.03
    Public Const OMAVALVONTA_KOHTALAINEN_OSUUS As Double = 0.012
    Public Const HYGIENIA_BUDJETTI_RIITTAVA As Double = 0
    Public Const HYGIENIA_BUDJETTI_KOHTALAINEN As Double = -0.5
    Public Const HYGIENIA_BUDJETTI_LIIAN_VAHAN As Double = -3
    Public Const HYGIENIAKIERROS_RIITTAVA As Double = 3
    Public Const HYGIENIAKIERROS_KOHTALAINEN As Double = 2
    Public Const HYGIENIAKIERROS_LIIAN_VAHAN As Double = 1


    ''' <summary>
    ''' The three MAINE_ weights here add up to 0.85 (0.5 + 0.25 + 0.1), not to 1.
    ''' </summary>
    Public Const MAINE_SOPEUTUMINEN As Double = 0.1
    Public Const MAINE_POHJA As Double = 15
    Public Const MAINE_PALVELU_PAINO As Double = 0.5
    Public Const MAINE_HYGIENIA_PAINO As Double = 0.25
    Public Const MAINE_VIIHTYVYYS_PAINO As Double = 0.1
    Public Const MAINE_HINTA_RANGAISTUS As Double = 40
    Public Const MAINE_HINTA_ETU_MAX As Double = 5
    Public Const MAINE_HYGIENIA_HEIKKO_RAJA As Double = 50
    Public Const MAINE_HYGIENIA_HEIKKO_HAITTA As Double = 3
    Public Const MAINE_SUUNTA_RAJA As Double = 0.1


    ''' <summary>
    ''' Investment codes start at 1, unlike the zero-based KONSEPTI_, ROOLI_ and KULU_ indexes.
    ''' </summary>
    Public Const INV_KEITTIOLAITE As Integer = 1
    Public Const INV_TERASSIKALUSTEET As Integer = 2
    Public Const INV_SOMEKAMPANJA As Integer = 3
    Public Const INV_SISUSTUS As Integer = 4
    Public Const INV_ANNISKELU As Integer = 5

    Public Const KEITTIOLAITE_HINTA As Double = 6000
    Public Const KEITTIOLAITE_POISTO_KK As Integer = 60
    Public Const KEITTIOLAITE_ENERGIASAASTO As Double = 150
    Public Const KEITTIOLAITE_RIKKO_KERROIN As Double = 0.5
    Public Const TERASSIKALUSTEET_HINTA As Double = 7000
    Public Const TERASSIKALUSTEET_POISTO_KK As Integer = 60
    Public Const TERASSIKALUSTEET_PAIKAT As Integer = 30
    Public Const SOMEKAMPANJA_HINTA As Double = 3000
    Public Const SOMEKAMPANJA_KK1 As Double = 0.1
    Public Const SOMEKAMPANJA_KK2 As Double = 0.05
    Public Const SISUSTUS_HINTA As Double = 15000
    Public Const SISUSTUS_POISTO_KK As Integer = 120
    Public Const SISUSTUS_KAPASITEETTI As Double = 0.5
    Public Const SISUSTUS_MAINE As Double = 8
    Public Const SISUSTUS_VIIHTYVYYS As Double = 10
    Public Const ANNISKELU_HINTA As Double = 8000
    Public Const ANNISKELU_POISTO_KK As Integer = 60
    ''' <summary>
    ''' ANNISKELU_LUPAMAKSU plus ANNISKELU_VARUSTELU is 1230 + 6770 = 8000, which equals
    ''' ANNISKELU_HINTA. Keep the three consistent if one changes.
    ''' </summary>
    Public Const ANNISKELU_LUPAMAKSU As Double = 1230
    Public Const ANNISKELU_VARUSTELU As Double = 6770


    ''' <summary>
    ''' Index into ROOLI_NIMET. ROOLEJA equals its four names.
    ''' </summary>
    Public Const ROOLI_KEITTIO As Integer = 0
    Public Const ROOLI_SALI As Integer = 1
    Public Const ROOLI_BAARI As Integer = 2
    Public Const ROOLI_ESIMIES As Integer = 3
    Public Const ROOLEJA As Integer = 4

    Public Const TUNTIPALKKA_ANNISKELU As Double = 13.32
    Public Const TUNTIPALKKA_EI_ANNISKELUA As Double = 11.87
    Public Const TUNTIPALKKA_ESIMIES As Double = 16.5
    Public Const TYOAIKALISAT_KERROIN As Double = 1.1
    ''' <summary>
    ''' KOKOAIKA_TUNNIT_KK equals LOMAPAIVA_TUNNIT × LOMA_KK_MAX_PV (6.25 × 26 = 162.5).
    ''' </summary>
    Public Const KOKOAIKA_TUNNIT_KK As Double = 162.5
    Public Const LOMAPAIVA_TUNNIT As Double = 6.25
    Public Const LOMAKERTYMA_V1 As Double = 2
    Public Const LOMAKERTYMA As Double = 2.5
    Public Const KESALOMA_MAX_PV As Double = 24
    Public Const LOMA_KK_MAX_PV As Double = 26
    Public Const LOMARAHA_OSUUS As Double = 0.5
    Public Const SAIRAUSPOISSAOLOT As Double = 0.04
    Public Const AUKIOLO_TUNNIT_PAIVA As Double = 11
    Public Const SALI_NORMI As Double = 6.5
    Public Const KEITTIO_NORMI As Double = 7.5
    Public Const SALI_MAX_NORMI As Double = 14
    Public Const KEITTIO_MAX_NORMI As Double = 15
    Public Const SALI_PAIKKAA_PER_HLO As Double = 50
    Public Const KEITTIO_PAIKKAA_PER_HLO As Double = 60
    Public Const BAARI_ASIAKASOSUUS As Double = 0.3
    Public Const BAARI_NORMI As Double = 12
    Public Const ESIMIES_KATTAVUUS As Double = 0.5
    Public Const ESIMIES_PALVELUHAITTA As Double = 8
    Public Const YRITTAJA_TUNNIT_KK As Double = 100
    Public Const SALI_MAX_KERROIN As Double = 1.3
    Public Const KEITTIO_MAX_KERROIN As Double = 1.3
    Public Const PALKKATASO_MAX As Double = 30
    Public Const PALKKATASO_TUOTTAVUUS As Double = 0.5
    Public Const PALKKATASO_VIIHTYVYYS As Double = 0.1
    Public Const PALKKATASO_NEUTRAALI As Double = 5
    Public Const VIIHTYVYYS_HAITTA_RAJA As Double = 70
    Public Const VIIHTYVYYS_TUOTTAVUUS_HAITTA As Double = 0.15
    Public Const VIIHTYVYYS_SAIRAUS_LISA As Double = 0.08
    Public Const PIKATILA_LOMA_KERROIN As Double = 0.87
    Public Const KULJETUS_TYO_OSUUS As Double = 0.5


    Public Const ENNUSTE_KK As Integer = 24
    Public Const ENNUSTE_MARKKINOINTI_OLETUS As Double = 250
    Public Const HENKILOSTOKULU_VAROITUS_OSUUS As Double = 0.4
    Public Const HENKILOSTOKULU_HALYTYS_OSUUS As Double = 0.4

    ''' <summary>
    ''' KULU_VIITE_ALA and KULU_VIITE_YLA repeat these four lower and upper values in KULU_ order,
    ''' so a change here must be copied there.
    ''' </summary>
    Public Const VIITE_RAAKAAINE_ALA As Double = 0.3
    Public Const VIITE_RAAKAAINE_YLA As Double = 0.4
    Public Const VIITE_HENKILOSTO_ALA As Double = 0.3
    Public Const VIITE_HENKILOSTO_YLA As Double = 0.4
    Public Const VIITE_VUOKRA_ALA As Double = 0.05
    Public Const VIITE_VUOKRA_YLA As Double = 0.1
    Public Const VIITE_MUUT_ALA As Double = 0.1
    Public Const VIITE_MUUT_YLA As Double = 0.2
    Public Const VIITE_KATE_POIKKEUKSELLINEN As Double = 0.12

    ''' <summary>
    ''' Index into KULU_NIMET, KULU_VIITE_ALA and KULU_VIITE_YLA. KULURIVEJA equals their length of
    ''' four.
    ''' </summary>
    Public Const KULU_RAAKAAINE As Integer = 0
    Public Const KULU_HENKILOSTO As Integer = 1
    Public Const KULU_VUOKRA As Integer = 2
    Public Const KULU_MUUT As Integer = 3
    Public Const KULURIVEJA As Integer = 4

    ''' <summary>
    ''' Two separate index sets that share the values 0–2 and 0–3. The BSC_TALOUS–BSC_OPPIMINEN set
    ''' indexes the four BSC_ string arrays at the end of the module.
    ''' </summary>
    Public Const BSC_PUNAINEN As Integer = 0
    Public Const BSC_KELTAINEN As Integer = 1
    Public Const BSC_VIHREA As Integer = 2
    Public Const BSC_TALOUS As Integer = 0
    Public Const BSC_ASIAKAS As Integer = 1
    Public Const BSC_PROSESSIT As Integer = 2
    Public Const BSC_OPPIMINEN As Integer = 3


    ''' <summary>
    ''' Builds a new list on every call, with one event per disturbance flag that is set, in the
    ''' fixed order remontti, katutyot, ankkuri, kilpailija, raitiotie. It returns an empty list
    ''' when no flag is set. Every event starts at month 1, and KausiVaikutus is the amount
    ''' LaskeKausiKerroin adds to the month factor whenever the event reports itself active.
    ''' </summary>
    Public Function LuoAikajana(sijainti As SijaintiProfiili) As List(Of AikajanaTapahtuma)
        Dim ajat As New List(Of AikajanaTapahtuma)()

        If sijainti.HairioRemontti Then
            ajat.Add(New AikajanaTapahtuma() With {
                .Tunniste = "remontti",
                .Nimi = "Oman rakennuksen remontti",
                .Kind = AIKAJANA_MAARAAIKAINEN,
                .StartMonth = 1,
                .KestoKk = HAIRIO_REMONTTI_KESTO_KK,
                .KausiVaikutus = -0.25
            })
        End If

        If sijainti.HairioKatutyot Then
            ajat.Add(New AikajanaTapahtuma() With {
                .Tunniste = "katutyot",
                .Nimi = "Naapurin remontti / katutyöt",
                .Kind = AIKAJANA_MAARAAIKAINEN,
                .StartMonth = 1,
                .KestoKk = HAIRIO_KATUTYOT_KESTO_KK,
                .KausiVaikutus = -0.15
            })
        End If

        If sijainti.HairioAnkkuriSuljettu Then
            ajat.Add(New AikajanaTapahtuma() With {
                .Tunniste = "ankkuri",
                .Nimi = "Ankkurikohde suljettu",
                .Kind = AIKAJANA_MAARAAIKAINEN,
                .StartMonth = 1,
                .KestoKk = HAIRIO_ANKKURI_KESTO_KK,
                .KausiVaikutus = -0.2
            })
        End If

        ' Permanent event with KestoKk 0 and no month mask.
        If sijainti.HairioKilpailija Then
            ajat.Add(New AikajanaTapahtuma() With {
                .Tunniste = "kilpailija",
                .Nimi = "Iso kilpailija",
                .Kind = AIKAJANA_PYSYVA,
                .StartMonth = 1,
                .KestoKk = 0,
                .KausiVaikutus = -0.1
            })
        End If

        ' The only event with a month mask. Aktiivinen receives both the running month number and
        ' the calendar month, so either can affect it.
        If sijainti.HairioRaitiotie Then
            ajat.Add(New AikajanaTapahtuma() With {
                .Tunniste = "raitiotie",
                .Nimi = "Raitiotie-/metrotyömaa",
                .Kind = AIKAJANA_TOISTUVA,
                .StartMonth = 1,
                .KestoKk = 0,
                .KuukausiMaski = MASKI_TALVI,
                .KausiVaikutus = -0.1
            })
        End If

        Return ajat
    End Function


    ''' <summary>
    ''' Clears all five disturbance flags before delegating, so LuoAikajana yields no events. The
    ''' result is the location row plus the anchor adjustments, clamped as usual.
    ''' </summary>
    Public Function LaskeKausiKerroinIlmanHairioita(sijainti As SijaintiProfiili, vuosi As Integer, kuukausi As Integer) As Double
        Dim perus As SijaintiProfiili = sijainti
        perus.HairioRemontti = False
        perus.HairioKatutyot = False
        perus.HairioAnkkuriSuljettu = False
        perus.HairioKilpailija = False
        perus.HairioRaitiotie = False
        Return LaskeKausiKerroin(perus, vuosi, kuukausi)
    End Function


    ''' <summary>
    ''' Expects kuukausi to be 1–12 and vuosi to count from 1. Example: toimisto in July with only
    ''' AnkkuriTyonantaja gives 0.45 − 0.3 = 0.15, which the final clamp raises to 0.3.
    ''' </summary>
    Public Function LaskeKausiKerroin(sijainti As SijaintiProfiili, vuosi As Integer, kuukausi As Integer) As Double
        ' A Tyyppi that matches none of the cases, Nothing included, leaves idx at 0 and so uses
        ' the kantakaupunki row.
        Dim idx As Integer = 0
        Select Case sijainti.Tyyppi
            Case "kantakaupunki" : idx = 0
            Case "kauppakeskus_iso" : idx = 1
            Case "kauppakeskus_lahio" : idx = 2
            Case "toimisto" : idx = 3
            Case "lahio" : idx = 4
        End Select

        ' Rows follow the idx order above, and the kauppakeskus_lahio row and the lahio row hold
        ' identical values. Example: toimisto in July reads perus(3, 6) = 0.45.
        Dim perus(,) As Double = {
            {0.82, 0.80, 0.88, 0.90, 0.92, 0.85, 0.78, 0.80, 0.90, 0.95, 1.00, 1.15},
            {0.88, 0.85, 0.88, 0.90, 0.90, 0.82, 0.78, 0.82, 0.88, 0.95, 0.98, 1.2},
            {0.85, 0.82, 0.85, 0.88, 0.88, 0.80, 0.75, 0.78, 0.85, 0.88, 0.90, 1},
            {0.95, 0.90, 0.95, 0.92, 0.90, 0.55, 0.45, 0.50, 0.92, 0.95, 0.92, 0.7},
            {0.85, 0.82, 0.85, 0.88, 0.88, 0.80, 0.75, 0.78, 0.85, 0.88, 0.90, 1}
        }
        ' A kuukausi outside 1–12 gives an index outside 0–11 here and throws
        ' IndexOutOfRangeException.
        Dim kerroin As Double = perus(idx, kuukausi - 1)


        ' Anchor adjustments are additive and independent, so several flags stack. Each block
        ' builds its own twelve-entry table indexed by kuukausi − 1.
        If sijainti.AnkkuriTeatteri Then
            Dim mod_(11) As Double
            mod_(0) = 0.0 : mod_(1) = 0.0
            mod_(2) = 0.05 : mod_(3) = 0.05 : mod_(4) = 0.05
            mod_(5) = -0.1 : mod_(6) = -0.15 : mod_(7) = -0.1
            mod_(8) = 0.1 : mod_(9) = 0.12 : mod_(10) = 0.15 : mod_(11) = 0.18
            kerroin += mod_(kuukausi - 1)
        End If

        If sijainti.AnkkuriKeikkapaikka Then
            Dim mod_(11) As Double
            mod_(0) = 0.05 : mod_(1) = 0.05
            mod_(2) = 0.05 : mod_(3) = 0.05 : mod_(4) = 0.05
            mod_(5) = -0.15 : mod_(6) = -0.2 : mod_(7) = -0.1
            mod_(8) = 0.08 : mod_(9) = 0.1 : mod_(10) = 0.12 : mod_(11) = 0.15
            kerroin += mod_(kuukausi - 1)
        End If

        If sijainti.AnkkuriYliopisto Then
            Dim mod_(11) As Double
            mod_(0) = 0.08 : mod_(1) = 0.08 : mod_(2) = 0.1
            mod_(3) = 0.08 : mod_(4) = 0.05
            mod_(5) = -0.2 : mod_(6) = -0.25 : mod_(7) = -0.15
            mod_(8) = 0.1 : mod_(9) = 0.1 : mod_(10) = 0.08 : mod_(11) = 0.05
            kerroin += mod_(kuukausi - 1)
        End If

        If sijainti.AnkkuriTyonantaja Then
            Dim mod_(11) As Double
            mod_(0) = 0.08 : mod_(1) = 0.08 : mod_(2) = 0.08
            mod_(3) = 0.08 : mod_(4) = 0.05
            mod_(5) = -0.25 : mod_(6) = -0.3 : mod_(7) = -0.2
            mod_(8) = 0.08 : mod_(9) = 0.08 : mod_(10) = 0.08 : mod_(11) = 0.05
            kerroin += mod_(kuukausi - 1)
        End If

        If sijainti.AnkkuriTuristi Then
            Dim mod_(11) As Double
            mod_(0) = -0.1 : mod_(1) = -0.1 : mod_(2) = 0.0 : mod_(3) = 0.05 : mod_(4) = 0.15
            mod_(5) = 0.25 : mod_(6) = 0.3 : mod_(7) = 0.25
            mod_(8) = 0.1 : mod_(9) = 0.0 : mod_(10) = -0.05 : mod_(11) = 0.05
            kerroin += mod_(kuukausi - 1)
        End If

        ' The terrace bonus applies in months 5 to 8 inclusive and nowhere else.
        If sijainti.AnkkuriTerassi AndAlso kuukausi >= 5 AndAlso kuukausi <= 8 Then
            kerroin += 0.15
        End If

        ' A month is either 11 or 12, so at most one of these two bonuses applies.
        If sijainti.AnkkuriJoulumarkkinat AndAlso kuukausi = 11 Then
            kerroin += JOULUMARKKINAT_MARRAS
        ElseIf sijainti.AnkkuriJoulumarkkinat AndAlso kuukausi = 12 Then
            kerroin += JOULUMARKKINAT_JOULU
        End If

        ' This season wraps the year end: months 9–12 and 1–4 qualify, and only 5–8 do not.
        If sijainti.AnkkuriUrheiluareena AndAlso (kuukausi >= 9 OrElse kuukausi <= 4) Then
            kerroin += URHEILUAREENA_KAUSI
        End If

        ' Running month number counted from month 1 of year 1. For example, year 2, month 3 gives
        ' (2 − 1) × 12 + 3 = 15.
        Dim kuunJarjestysnumero As Integer = (vuosi - 1) * 12 + kuukausi
        For Each tapahtuma As AikajanaTapahtuma In LuoAikajana(sijainti)
            If tapahtuma.Aktiivinen(kuunJarjestysnumero, kuukausi) Then
                kerroin += tapahtuma.KausiVaikutus
            End If
        Next

        ' Clamps the total to 0.3–1.6. Example: kantakaupunki in December with teatteri,
        ' joulumarkkinat, urheiluareena and turisti gives 1.15 + 0.18 + 0.2 + 0.06 + 0.05 = 1.64,
        ' which is cut to 1.6.
        Return Math.Max(0.3, Math.Min(1.6, kerroin))
    End Function


    ''' <summary>
    ''' Arguments map in order onto RuokaOsuus, AlkoholiOsuus, OlutSiideriOsuus, ViiniOsuus,
    ''' KahviVesiOsuus and MuuOsuus. Every call in Konseptit passes six shares that add to 100 (fine
    ''' dining: 60 + 8 + 4 + 22 + 4 + 2) plus an explicit RuokaKate, so none of them uses the
    ''' default of 64.
    ''' </summary>
    Private Function OletusRakenne(ruoka As Double, alko As Double, olut As Double, viini As Double,
                                   kahvi As Double, muu As Double,
                                   Optional ruokaKate As Double = 64) As MyyntiRakenne
        Dim r As MyyntiRakenne = AlustaMyyntiRakenne()
        r.RuokaOsuus = ruoka
        r.AlkoholiOsuus = alko
        r.OlutSiideriOsuus = olut
        r.ViiniOsuus = viini
        r.KahviVesiOsuus = kahvi
        r.MuuOsuus = muu
        r.RuokaKate = ruokaKate
        Return r
    End Function


    ''' <summary>
    ''' Cache behind Konseptit. It is Nothing until the first call fills it.
    ''' </summary>
    Private _konseptit As KonseptiProfiili()

    ''' <summary>
    ''' Builds the profiles on the first call, then returns the same array instance every time. A
    ''' caller that writes into an element of the returned array therefore changes it for every
    ''' later caller.
    ''' </summary>
    Public Function Konseptit() As KonseptiProfiili()
        If _konseptit IsNot Nothing Then Return _konseptit
        ' Element order must match KONSEPTI_FINE through KONSEPTI_TAPAS (0–5). Moving or inserting
        ' a profile would send KonseptiIndeksi results to the wrong entry.
        _konseptit = New KonseptiProfiili() {
            New KonseptiProfiili() With {
                .Nimi = "Fine dining / à la carte",
                .Keskiostos = 75, .KeskiostosMin = 50, .KeskiostosMax = 120,
                .AukioloTunnit = 6, .AukioloPaivatVk = 5, .ValmisteluTunnit = 3.0, .Kierrot = 0.85, .MaxKierrot = 1.6,
                .SaliNormi = 1.8, .KeittioNormi = 2.2,
                .SaliPaikkaaHlo = 12, .KeittioPaikkaaHlo = 15,
                .BaariOsuus = 0.2, .BaariMinimi = 0.5, .Jousto = 0.6,
                .OstovoimaViite = 80,
                .Rakenne = OletusRakenne(60, 8, 4, 22, 4, 2, 66)
            },
            New KonseptiProfiili() With {
                .Nimi = "Lounasravintola",
                .Keskiostos = 14.5, .KeskiostosMin = 12, .KeskiostosMax = 17,
                .AukioloTunnit = 4.5, .AukioloPaivatVk = 5, .ValmisteluTunnit = 3.5, .Kierrot = 2.3, .MaxKierrot = 4.5,
                .SaliNormi = 16, .KeittioNormi = 7.6,
                .SaliPaikkaaHlo = 70, .KeittioPaikkaaHlo = 50,
                .BaariOsuus = 0, .BaariMinimi = 0, .Jousto = 1.5,
                .OstovoimaViite = 65,
                .Rakenne = OletusRakenne(90, 0, 0, 0, 8, 2, 67)
            },
            New KonseptiProfiili() With {
                .Nimi = "Kahvila-ravintola",
                .Keskiostos = 11, .KeskiostosMin = 7, .KeskiostosMax = 16,
                .AukioloTunnit = 10, .AukioloPaivatVk = 7, .ValmisteluTunnit = 1, .Kierrot = 3.5, .MaxKierrot = 6,
                .SaliNormi = 10, .KeittioNormi = 11,
                .SaliPaikkaaHlo = 60, .KeittioPaikkaaHlo = 80,
                .BaariOsuus = 0.05, .BaariMinimi = 0.25, .Jousto = HINTAJOUSTO_MUU,
                .OstovoimaViite = 60,
                .Rakenne = OletusRakenne(48, 0, 0, 0, 45, 7, 66)
            },
            New KonseptiProfiili() With {
                .Nimi = "Perheravintola",
                .Keskiostos = 24, .KeskiostosMin = 18, .KeskiostosMax = 32,
                .AukioloTunnit = 10, .AukioloPaivatVk = 7, .ValmisteluTunnit = 1.5, .Kierrot = 1.8, .MaxKierrot = 3,
                .SaliNormi = 6, .KeittioNormi = 6.5,
                .SaliPaikkaaHlo = 40, .KeittioPaikkaaHlo = 50,
                .BaariOsuus = 0.15, .BaariMinimi = 0.5, .Jousto = 1.1,
                .OstovoimaViite = 55,
                .Rakenne = OletusRakenne(75, 3, 7, 5, 6, 4, 64)
            },
            New KonseptiProfiili() With {
                .Nimi = "Pikaruoka / take away",
                .Keskiostos = 12, .KeskiostosMin = 9, .KeskiostosMax = 15,
                .AukioloTunnit = 12, .AukioloPaivatVk = 7, .ValmisteluTunnit = 1, .Kierrot = 3.5, .MaxKierrot = 6,
                .SaliNormi = 12, .KeittioNormi = 8.5,
                .SaliPaikkaaHlo = 80, .KeittioPaikkaaHlo = 60,
                .BaariOsuus = 0, .BaariMinimi = 0, .Jousto = 1.3,
                .OstovoimaViite = 50,
                .Rakenne = OletusRakenne(80, 0, 0, 0, 15, 5, 68)
            },
            New KonseptiProfiili() With {
                .Nimi = "Tapas / bar-konsepti",
                .Keskiostos = 34, .KeskiostosMin = 25, .KeskiostosMax = 50,
                .AukioloTunnit = 7, .AukioloPaivatVk = 5, .ValmisteluTunnit = 2, .Kierrot = 1.8, .MaxKierrot = 3,
                .SaliNormi = 4.2, .KeittioNormi = 5,
                .SaliPaikkaaHlo = 30, .KeittioPaikkaaHlo = 40,
                .BaariOsuus = 0.5, .BaariMinimi = 1.0, .Jousto = 0.9,
                .OstovoimaViite = 70,
                .Rakenne = OletusRakenne(40, 20, 18, 18, 2, 2, 64)
            }
        }
        Return _konseptit
    End Function

    ''' <summary>
    ''' Matches substrings of the lower-cased name and returns on the first hit, so check order
    ''' settles names that contain several keywords; a name with both "lounas" and "tapas" maps to
    ''' KONSEPTI_LOUNAS. Nothing becomes "" and, like any name without a keyword, falls through to
    ''' KONSEPTI_PERHE. That fall-through is how the "Perheravintola" profile name itself resolves,
    ''' while each other Nimi in Konseptit contains one of its own keywords.
    ''' </summary>
    Public Function KonseptiIndeksi(konsepti As String) As Integer
        Dim s As String = If(konsepti, "").ToLowerInvariant()
        If s.Contains("fine") OrElse s.Contains("la carte") Then Return KONSEPTI_FINE
        If s.Contains("lounas") Then Return KONSEPTI_LOUNAS
        If s.Contains("kahvila") Then Return KONSEPTI_KAHVILA
        If s.Contains("pika") OrElse s.Contains("take away") Then Return KONSEPTI_PIKA
        If s.Contains("tapas") OrElse s.Contains("bar") Then Return KONSEPTI_TAPAS
        Return KONSEPTI_PERHE
    End Function


    ''' <summary>
    ''' KonseptiIndeksi returns only 0–5, so the lookup always lands inside the six-element array.
    ''' </summary>
    Public Function Konsepti(perustiedot As RavintolaPerustiedot) As KonseptiProfiili
        Return Konseptit()(KonseptiIndeksi(perustiedot.Konsepti))
    End Function


    ''' <summary>
    ''' A positive AukioloTunnitPv overrides the profile, with no upper cap. Zero or a negative
    ''' value falls back to the profile's AukioloTunnit.
    ''' </summary>
    Public Function AukioloTunnitPaiva(perustiedot As RavintolaPerustiedot) As Double
        If perustiedot.AukioloTunnitPv > 0 Then Return perustiedot.AukioloTunnitPv
        Return Konsepti(perustiedot).AukioloTunnit
    End Function

    ''' <summary>
    ''' A positive override is capped at 7, so 9 becomes 7. Zero or less uses the profile's day
    ''' count.
    ''' </summary>
    Public Function AukioloPaivatViikossa(perustiedot As RavintolaPerustiedot) As Integer
        If perustiedot.AukioloPaivatVk > 0 Then Return Math.Min(7, perustiedot.AukioloPaivatVk)
        Return Konsepti(perustiedot).AukioloPaivatVk
    End Function

    ''' <summary>
    ''' The result is fractional: 5 days a week gives 5 × 4.333… ≈ 21.67 days.
    ''' </summary>
    Public Function AukioloPaivatKk(perustiedot As RavintolaPerustiedot) As Double
        Return AukioloPaivatViikossa(perustiedot) * VIIKKOJA_KK
    End Function


    ''' <summary>
    ''' Scales the profile's Kierrot by actual opening hours divided by the profile's hours, and
    ''' hours beyond the profile count half. For lounas (4.5 h, 2.3 rounds), 9 h gives a ratio of 2,
    ''' a factor of 1 + 1 × 0.5 = 1.5 and 3.45 rounds; 3 h gives a ratio of 0.667 and about 1.53
    ''' rounds. Every profile has positive AukioloTunnit, so the division is defined.
    ''' </summary>
    Public Function KierrotPaivassa(perustiedot As RavintolaPerustiedot) As Double
        Dim profiili As KonseptiProfiili = Konsepti(perustiedot)
        Dim kerroin As Double = AukioloTunnitPaiva(perustiedot) / profiili.AukioloTunnit
        Dim aukioloKerroin As Double = If(kerroin <= 1, kerroin, 1 + (kerroin - 1) * 0.5)
        Return profiili.Kierrot * aukioloKerroin
    End Function


    Public Function OletusKeskiostos(perustiedot As RavintolaPerustiedot) As Double
        Return Konsepti(perustiedot).Keskiostos
    End Function

    ''' <summary>
    ''' Not (x &gt; 0) is also true for NaN, as well as for zero and negatives, so any of these
    ''' falls back to the concept default.
    ''' </summary>
    Public Function PelinKeskiostos(peli As PeliTila) As Double
        If Not (peli.Keskiostos > 0) Then Return OletusKeskiostos(peli.Perustiedot)
        Return peli.Keskiostos
    End Function


    ''' <summary>
    ''' A single generator shared by the whole module.
    ''' </summary>
    Private ReadOnly _satunnais As New System.Random()

    Public ReadOnly ROOLI_NIMET() As String = {"Keittiö", "Sali", "Baari", "Vuoropäällikkö"}
    ''' <summary>
    ''' Both arrays follow KULU_ index order. KULU_VIITE_ALA and KULU_VIITE_YLA repeat the
    ''' VIITE_*_ALA and VIITE_*_YLA constants as literals, so a retune must change both places.
    ''' </summary>
    Public ReadOnly KULU_NIMET() As String = {"Raaka-aineet", "Henkilöstö", "Vuokra", "Muut kulut"}
    Public ReadOnly KULU_VIITE_ALA() As Double = {0.3, 0.3, 0.05, 0.1}
    Public ReadOnly KULU_VIITE_YLA() As Double = {0.4, 0.4, 0.1, 0.2}

    ''' <summary>
    ''' The four BSC_ string arrays run in parallel, each with four entries indexed by BSC_TALOUS
    ''' through BSC_OPPIMINEN.
    ''' </summary>
    Public ReadOnly BSC_OTSIKOT() As String = {
        "TALOUDELLINEN NÄKÖKULMA",
        "ASIAKASNÄKÖKULMA",
        "SISÄISTEN PROSESSIEN NÄKÖKULMA",
        "OPPIMINEN, UUDISTUMINEN & HENKILÖSTÖ"}
    Public ReadOnly BSC_LYHYET() As String = {
        "Talous", "Asiakas", "Prosessit", "Oppiminen ja henkilöstö"}
    Public ReadOnly BSC_KYSYMYKSET() As String = {
        "Miten omistajat näkevät meidät?",
        "Miltä näytämme asiakkaiden silmissä?",
        "Missä prosesseissa on onnistuttava?",
        "Kuinka pidämme yllä kykyä muuttua?"}
    Public ReadOnly BSC_TAVOITTEET() As String = {
        "Saada toiminta kannattavaksi ja kasvattaa liikevaihtoa",
        "Olla asiakkaiden ensisijainen valinta — hinta, laatu, tunnelma",
        "Tehokas tuotantoprosessi — vähän hävikkiä, nopea toimitus",
        "Osaava ja motivoitunut henkilöstö — alan houkuttavin työnantaja"}


End Module
