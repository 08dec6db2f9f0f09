Imports System.Data.SqlClient
Imports System.Threading
Imports Microsoft.VisualBasic

Imports SytaVan.CLN__STD
Imports SytaVan.CLS__CPL
Imports SytaVan.CLS__STR
Imports SytaVan.CLS_ERR
Imports SytaVan.CLA__DATA
Imports SytaVan.CLA_MSG
Imports SytaVan.CLSUnicode
Imports System.Runtime.InteropServices

Partial Public Class CLEREGSRE
    Inherits CLERECORE

#Region "Caricamento opzioni registro"
    ''' <summary>
    ''' Returns True only when every option has been read. On an exception it either rethrows or
    ''' raises an event and returns False. Members assigned before the failing read keep their new
    ''' values; the rest keep what they had.
    ''' </summary>
    Public Overridable Function LeggiOpzioniRegistro() As Boolean
        Try

            ' tipo di vettore da associare a 0 - Azienda 
            nTipoVettore0Coddest = NTSCInt(oCldGsre.GetSettingBus("OPZIONI", ".", ".", "TipoVettore0Coddest", "0", " ", "0"))

            ' CType from String accepts "True", "False" or a number, where 0 is False and any
            ' other number is True. Text such as "N" throws, and the Catch below then stops all
            ' further reads. The Val(...) <> 0 reads below never throw on text. Val takes only the
            ' leading number, so "abc" gives 0 and "1x" gives 1.
            bGestionePrezzi = CType(oCldGsre.GetSettingBus("OPZIONI", ".", ".", "AbilitaPrezzoUM", "0", " ", "0"), Boolean)

            'se NTrue, prezzi da LSP ivati
            bPrelistIvato = CType(oCldGsre.GetSettingBus("Bsveboll", "OPZIONI", ".", "PrelistIvato", "0", " ", "0"), Boolean)

            'se NTrue, NON calcola i colli
            bNonCalcolaColli = CType(oCldGsre.GetSettingBus("Bsveboll", "OPZIONI", ".", "NonCalcolaColli", "0", " ", "0"), Boolean)

            bCalcolaColliPesiSuDocAperti = CType(oCldGsre.GetSettingBus("Bsveboll", "OPZIONI", ".", "CalcolaColliPesiSuDocAperti", "0", " ", "0"), Boolean)

            ' Kept as text. The default is "N".
            strCalcPesi = oCldGsre.GetSettingBus("Bsveboll", "Opzioni", ".", "Calc_pesi_in_doc", "N", " ", "N")

            bNoPesiSuRigheKitFittizie = CBool(oCldGsre.GetSettingBus("Bsveboll", "Opzioni", ".", "NoPesiSuRigheKitFittizie", "0", " ", "0"))

            ' valore opzione di registro 'calcola speseTrasprto'
            strCalcolaSpeseTrasp = oCldGsre.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "CalcolaSpeseTrasp", "N", " ", "N")

            ' Only "S" enables this option. "1" or "0" both leave it off.
            bUsaVettore1perCalcoloSpeseTrasp = oCldGsre.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "UsaVettore1perCalcoloSpeseTrasp", "N", " ", "N") = "S"

            ' Se NTrue: non consente di modificare documenti contabilizzati e di cancellarli
            bProteggiDocContab = Val(oCldGsre.GetSettingBus("Bsveboll", "OPZIONI", ".", "ProteggiDocContab", "0", " ", "0")) <> 0

            ' Se NTrue: non consente di modificare documenti fatturati e di cancellarli
            bProteggiDocFatt = Val(oCldGsre.GetSettingBus("Bsveboll", "OPZIONI", ".", "ProteggiDocFatt", "0", " ", "0")) <> 0

            'Memorizza la data consegna nelle righe evase del documento generato
            bHlbcBarcodeEvadiPerDataCons = Val(oCldGsre.GetSettingBus("Bsvebolx", "OPZIONI", ".", "BarcodeEvadiPerDataCons", "0", " ", "0")) <> 0

            'Se NTrue: quando effettua il carico/scarico del barcode (Rapido/ da ordine/reso da cliente/trasferimento/inventario) con variante 
            'che prevede la gestione della quantita', visualizza il dialogo di scelta della quantita' se questa e' <> 1
            bBarcodeConQta = Val(oCldGsre.GetSettingBus("Bsveboll", "OPZIONI", ".", "BarcodeConQta", "0", " ", "0")) <> 0

            ' Se NTrue: se la quantita' letta dal barcode e' un sottomultiplo intero la trasforma in UM principale e la inserisce senza altre richieste
            bBarcodeDerogaQta = Val(oCldGsre.GetSettingBus("Bsveboll", "OPZIONI", ".", "BarcodeDerogaQta", "0", " ", "0")) <> 0

            ' When bModGPE is set, promotions stay off whatever the option says.
            bAbilitaPromozioni = Val(oCldGsre.GetSettingBus("OPZIONI", ".", ".", "Abilita_Promozioni", "0", " ", "0")) <> 0 And Not bModGPE

            ' An empty default means no language description is set.
            strDescrLinguaRifAcc = oCldGsre.GetSettingBus("Bsveboll", "OPZIONI", ".", "DescrLinguaRifAcc", "", " ", "")

            bStornaProvvAcconti = Val(oCldGsre.GetSettingBus("Bsveboll", "OPZIONI", ".", "StornaProvvAcconti", "0", " ", "0")) <> 0

            bPropUbicazNonUsareSoloArtico = CType(oCldGsre.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "PropUbicazNonUsareSoloArtico", "0", " ", "0"), Boolean)

            'Consente di evadere piu righe ordine/note
            bConsMultiEvasRigheOrdNote = Val(oCldGsre.GetSettingBus("Bsveboll", "OPZIONI", ".", "ConsMultiEvasRigheOrdNote", "0", " ", "0")) <> 0


            ' Holds a field name, not a value. The default is ar_tipo.
            strColonnaArt62 = oCldGsre.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "NomeCampoArtico", "ar_tipo", " ", "ar_tipo")

            ' se 1 non considera le spese incasso sui documenti totalmente evasi
            bNonConsiderareSpeincSuDDTEmessi = CType(oCldGsre.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "NonConsiderareSpeincSuDDTEmessi", "0", ".", "0"), Boolean)

            bAggiornaQtaFigliKitDaPadre = CBool(oCldGsre.GetSettingBus("BSVEBOLL", "Opzioni", ".", "AggiornaQtaFigliKitDaPadre", "0", " ", "0"))

            'Se NTrue disabilita il controllo coerenza dei lotti
            bDisabilitaCheckLotti = Val(oCldGsre.GetSettingBus("Bsveboll", "Opzioni", ".", "DisabilitaCheckLotti", "0", " ", "0")) <> 0

            'Se NTrue disabilita il controllo coerenza delle ubicazioni
            bDisabilitaCheckUbicaz = Val(oCldGsre.GetSettingBus("Bsveboll", "Opzioni", ".", "DisabilitaCheckUbicaz", "0", " ", "0")) <> 0

            'Se NTrue disabilita il controllo coerenza dei commesse
            bDisabilitaCheckCommesse = Val(oCldGsre.GetSettingBus("Bsveboll", "Opzioni", ".", "DisabilitaCheckCommesse", "0", " ", "0")) <> 0

            'Se NTrue disabilita il controllo coerenza delle fasi
            bDisabilitaCheckFasi = Val(oCldGsre.GetSettingBus("Bsveboll", "Opzioni", ".", "DisabilitaCheckFasi", "0", " ", "0")) <> 0

            'Se NTrue disabilita il controllo coerenza delle matricole
            bDisabilitaCheckMatricole = Val(oCldGsre.GetSettingBus("Bsveboll", "Opzioni", ".", "DisabilitaCheckMatricole", "0", " ", "0")) <> 0

            ' The default is -1, so this option is on unless it is explicitly set to 0.
            bAttivaRecentTCO = Val(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "AttivaRecentTCO", "-1", " ", "-1")) <> 0

            'se NTrue le condizioni selezionate dal cambio cliente si applicano successivamente alle righe che vengono poi inserite
            bSalvaCondizioniFinali = Val(oCldGsre.GetSettingBus("Bsregsre", "OPZIONI", ".", "SalvaCondizioniFinali", "0", " ", "0")) <> 0

            nProponiArtSostitutivo = NTSCInt(oCldGsre.GetSettingBus("Bsregsre", "OPZIONI", ".", "ProponiArtSostitutivo", "0", " ", "0"))

            ' Se 1: utilizza data promo sintetico in riga
            bDataPromoDocu = CType(oCldGsre.GetSettingBus("Bsregsre", "Opzioni", ".", "UsaDataPromoDocuInEvasione", "0", " ", "0"), Boolean)

            'Se NTrue salva il riferimento al documento storico [progressivo riga storico] nelle note di riga
            bRifDocStoricoInNote = CType(oCldGsre.GetSettingBus("Bsregsre", "OPZIONI", ".", "RifDocStoricoInNote", "0", " ", "0"), Boolean)

            ' Kept as text. The default is "N".
            strContrFidoInsolin = oCldGsre.GetSettingBus("Bsregsre", "OPZIONI", ".", "Contr_fido_insol", "N", " ", "N")


            ' Quantity proposed on a new row. The default is 1, and decimals are allowed.
            dQtaProposta = NTSCDec(oCldGsre.GetSettingBus("Bsregsre", "OPZIONI", ".", "QtaPropostaSuNuovo", "1", " ", "1"))

            bAccorpaRighePerArticolo = Val(oCldGsre.GetSettingBus("Bsregsre", "OPZIONI", ".", "AccorpaRighePerArticolo", "0", " ", "0")) <> 0

            ' The default is -1, so the reso difetto is cancelled after insertion unless the
            ' option is 0.
            bAnnullaResoDifetto = Val(oCldGsre.GetSettingBus("Bsregsre", "OPZIONI", ".", "AnnullaResoDifettoDopoInserimento", "-1", " ", "-1")) <> 0

            ' The numeric value is kept alongside the flag derived from it, so code can tell
            ' values other than 0 apart.
            lNoModifQuantSuColli = NTSCInt(oCldGsre.GetSettingBus("Bsregsre", "OPZIONI", ".", "NoModifQuantSuColli", "0", " ", "0"))
            bNoModifQuantSuColli = (lNoModifQuantSuColli <> 0)

            bModifColliSuQuant = Val(oCldGsre.GetSettingBus("Bsregsre", "OPZIONI", ".", "ModifColliSuQuant", "0", " ", "0")) <> 0

            ' Kept as text. The default is "N". TestEsistCome, read next, defaults to "E".
            strTestEsist = oCldGsre.GetSettingBus("Bsregsre", "OPZIONI", ".", "Test_esistenza", "N", " ", "N")

            'Modalita' di controllo esistenza giacenza
            strTestEsistCome = oCldGsre.GetSettingBus("Bsregsre", "OPZIONI", ".", "TestEsistCome", "E", " ", "E")

            ' The default is "C".
            strTestEsistArtTc = oCldGsre.GetSettingBus("Bsregsre", "OPZIONI", ".", "TestEsistArticoliTC", "C", " ", "C")

            'se VERO tiene conto della giacenza del singolo commessa di riga, altrimenti della commessa di testa oppure di tutte la commesse di magazzino 
            bTestEsistPerComm = Val(oCldGsre.GetSettingBus("Bsregsre", "OPZIONI", ".", "TestEsistPerComm", "0", " ", "0")) <> 0

            'se VERO non propone lo sconto del modo pagamento
            bNoPropoScontoPag = Val(oCldGsre.GetSettingBus("Bsregsre", "OPZIONI", ".", "NoPropostaScontoPagamento", "0", " ", "0")) <> 0

            ' The default "C;F" is a list of codes separated by semicolons.
            strTipoRkStampaScontrino = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "TipoRkStampaScontrino", "C;F", " ", "C;F")

            ' The default is "I".
            strBloccoDocumentiInChiusura = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "BloccoDocumentiInChiusura", "I", " ", "I")

            'Permette di specificare come e quando, la riga omaggio va stampata su rk
            strStampaRigaOmaggi = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "StampaRigaOmaggi", "M", " ", "M")

            'Codice iva da associare alle righe omaggio
            lCodivaOmaggi = NTSCInt(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "CodiceIvaOmaggi", "0", " ", "0"))

            'Visualizza il totale delle quantita' sulle righe.
            bVisTotQtaResi = Val(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "MostraTotaleQuantEResi", "0", " ", "0")) <> 0

            'Soglia massima incassabile in contanti, over la quale va indicata la ragione sociale
            'sul documento fiscale
            dMaxContanti = NTSCDec(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "SogliaMaxContanti", "0", ".", "0"))

            'Impone la conferma della riga inserita quando il focus di scelta passa alla griglia
            bDopoArticoloNuovaRiga = Val(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "ConfermaRigaInGriglia", "0", ".", "0")) <> 0

            'Visualizza tutti i progressivi riferiti all'articolo della riga in inserimento
            bVisProgr = Val(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "VisualizzaProgressiviDiRiga", "0", ".", "0")) <> 0

            bBarcodeValoreIvati = Val(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "BarcodeValoreIvati", "0", ".", "0")) <> 0

            'Stringa separatore fra un utente / password
            strSeparatoreUserPwd = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "SeparatoreUtentePassword", "", ".", "")

            'Evidenzia nella maschera dei listini che quello individuato è in promozione o è uno speciale ivato
            bListiniSpecialiIvati = Val(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "ListiniSpecialiIvati", "0", ".", "0")) <> 0

            ' non propone in automatico il codice del pagamento compatibile con il tipo documento
            bNoPagamentiProposti = Val(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "NoPropostaCodPagamento", "0", ".", "0")) <> 0

            bGiftCardNoIvata = Val(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "GiftCardNoIvata", "0", ".", "0")) <> 0

            'Aggiornare anche tutte le righe presenti nel doc, col nuovo operatore che viene indicato nel cambio operatore
            bCambioOperatoreAncheSuRighe = Val(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "CambioOperatoreAncheSuRighe", "0", ".", "0")) <> 0

            ' Attivazione tabella log promo utilizzate
            bLogPromo = Val(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "AttivaLogPromozioni", "0", ".", "0")) <> 0

            '' Omaggi
            strOmaggiDesel = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "OmaggiProponiDeselezionati", "A", ".", "A")

            ' Together with OmaggiProponiDeselezionati, the value "P" triggers the warning further
            ' down.
            strBlocchiOmaggio = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "BloccoArticoliOmaggio", "N", ".", "N")

            '' Per l'annullamento dello scontrino
            bAskCancelSarema = CType(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "ConsentiAnnullareScontrinoSeRigaSaltata", "0", ".", "0"), Boolean)

            '' Blocco modifica data documenti
            strBloccoDataDocumenti = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "LimitaModificaDataDocumento", "N", ".", "N")
            strBloccoDataDocumentiPwd = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "LimitaModificaDataDocumentoPwd", "nts", ".", "nts")

            ' The value goes through NTSCInt, unlike the Val reads around it. Any nonzero integer
            ' turns the flag on.
            bForzaLetturaScontiQta = NTSCInt(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "ForzaLetturaScontiQta", "0", " ", "0")) <> 0

            bForzaLetturaPrezziQta = NTSCInt(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "ForzaLetturaPrezziQta", "0", " ", "0")) <> 0

            ' Disabilita messaggio derivante dal controllo del prezzo ( = 0 )
            bDisabilitaMsgPrezzoZero = Val(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "DisabilitaMsgPrezzoZero", "0", ".", "0")) <> 0

            ' Disabilita messaggio derivante dal controllo della quantita' a zero ( = 0 )
            bDisabilitaMsgQuantZero = Val(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "DisabilitaMsgQuantZero", "0", ".", "0")) <> 0

            bRicaricaAlMimimo = Val(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "TestSottoCostoRicaricaAlMinimo", "0", ".", "0")) <> 0

            '' Non deve cercare in automatico la stampante predefinita sul Pc
            bNoStampantePredefinita = Val(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "NonUsareInAutoStampantePred", "0", ".", "0")) <> 0

            bNoAutocompletaArticoSeNumerico = Val(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "NoAutocompletaArticoSeNumerico", "0", ".", "0")) <> 0

            bIgnoraMagTestata1Ordine = Val(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "IgnoraMagTestata1Ordine", "0", " ", "0")) <> 0

            ' Abilita il ricalcolo dei prezzi di riga degli ordini del cliente selezionato
            nRicalcPrezziOrd = NTSCInt(Val(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "RicalcolaPrezziOrdini", "0", " ", "0")))

            ' Verifica se l'ultima apertura e' del giorno corrente: A = Avviso bloccante / E= errore e blocco app
            strTestAperturaGiornoPrecedente = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "TestAperturaGiornoPrecedente", "A", ".", "A")

            ' An empty default means no payment type is listed.
            strTipiPagamentoRicaricaTessera = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "TipiIncassoRicaricaTessera", "", ".", "")

            ' The string is converted to Boolean implicitly, with the same rules as CType. A
            ' non-numeric value aborts the load.
            bDefaultFlagRicericaTessera = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "DefaultFlagRicericaTessera", "0", ".", "0")

            '' Timeout per scontrino
            lMillisecondiAttesaScontrino = NTSCInt(NTSCInt(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "MillisecondiAttesaScontrino", "5000", ".", "5000")) / 10)

            'Tipi promo scontistica su piede che si vogliono far escludere, nel caso di reso
            strPromoNoStornoResi = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "TipiPromozioniSuiResi", "", ".", "")

            bAcquisisciDaFile = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "EvadiOrdiniAcquisisciDaFile", "0", ".", "0")

            ' Each member keeps the option text as read. When the option is missing, the inline
            ' default applies.
            strPagamentoWPosC = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "PagamentoWPosC", "CASH", ".", "CASH")
            strPagamentoWPosA = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "PagamentoWPosA", "CHEQ", ".", "CHEQ")
            strPagamentoWPosV = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "PagamentoWPosV", "CARD", ".", "CARD")
            strPagamentoWPosB = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "PagamentoWPosB", "TEND,N4", ".", "TEND,N4")
            strPagamentoWPosF = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "PagamentoWPosF", "TEND,N5", ".", "TEND,N5")
            strPagamentoWPosP = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "PagamentoWPosP", "TEND,N7", ".", "TEND,N7")
            strPagamentoWPosT = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "PagamentoWPosT", "TEND,N8", ".", "TEND,N8")
            strPagamentoWPosZ = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "PagamentoWPosZ", "TEND,N6", ".", "TEND,N6")

            '' Log per la stampa scontrino
            bLogStampaScontrino = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "LogStampaScontrino", "0", ".", "0")

            ' Causale documento omaggio di default quando si attiva "Sconti a piede"
            lCausaleScontiPiede = NTSCInt(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "CausaleScontiPiede", "0", " ", "0"))

            bTastierinoComeRegistratore = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "TastierinoComeRegistratore", "0", ".", "0")

            ' Visualizzazione prima lista opzionale nei documenti
            strVisMemList1 = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "Vis_mem_list1_doc", "N", " ", "N")

            'Visualizzazione lista nei documenti
            nVisMemNumList = NTSCInt(Val(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "VisMemNumList", "1", " ", "1")))

            ' Stored in upper case whatever case the option was typed in.
            strMarcatoreBarcodeComande = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "MarcatoreBarcodeComande", "GPVC", ".", "GPVC").ToUpper()

            'riporta nella misura1 della riga di documento il valore della misura1 riportato nella schede articoli
            lRiportaMisura1DaArtico = NTSCInt(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "RiportaMisura1DaArticolo", "0", ".", "0"))
            ' Read like misura 1. Each value is independent.
            lRiportaMisura2DaArtico = NTSCInt(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "RiportaMisura2DaArticolo", "0", ".", "0"))
            lRiportaMisura3DaArtico = NTSCInt(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "RiportaMisura3DaArticolo", "0", ".", "0"))

            ' The meaning is inverted. The default "0" gives "S", and any other text, including
            ' "1", gives "N".
            strBuoniASaldo = If(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "BuoniAScalare", "0", " ", "0") = "0", "S", "N")

            ' The string is converted to Boolean implicitly. Text other than a number or
            ' True/False throws.
            bNoCercaPrezzoCambioCliente = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "NoCercaPrezzoCambioClienteDestinazione", "0", " ", "0")
            ' A disabled price search on customer change forces it off on destination change too.
            ' The If operator reads the destination option only when the first flag is False.
            bNoCercaPrezzoCambioDestinazione = If(bNoCercaPrezzoCambioCliente, True, oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "NoCercaPrezzoCambioDestinazione", "0", " ", "0"))

            'Se VERO indica la selezione solo sulle Promo Destinazione
            bSoloPromoDestinazione = oCldGsre.GetSettingBus("BSREPROM", "OPZIONI", ".", "SoloPromozioniDestinazione", "0", ".", "0")


            bAbilBarcodeVariabili = Val(oCldGsre.GetSettingBus("BSREGDOC", "OPZIONI", ".", "AbilBarcodeVariabili", "0", " ", "0")) <> 0

            'Se VERO si abilita l'applicazione degli sconti su righe omaggio
            bConsentiScontiSuOmaggi = oCldGsre.GetSettingBus("OPZIONI", ".", ".", "ConsentiScontiSuOmaggi", "0", " ", "0")
            bAbbuoniSuOrdini = Val(oCldGsre.GetSettingBus("Bsregsre", "OPZIONI", ".", "AbbuoniSuOrdini", "0", " ", "0")) <> 0

            bBloccoTagliaSuBarcode = oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "BloccoTagliaSuBarcode", "0", ".", "0")

            '' Gestione messaggio di warning di omaggio per promozioni, se necessario
            If (strOmaggiDesel = "N") And strBlocchiOmaggio = "P" Then
                ' This is only a warning. Both options stay as read and loading continues.
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130003097138175687, "Attenzione!" & vbCrLf & "" &
                                                           "Con l'attuale configurazione delle opzioni di registro 'OmaggiProponiDeselezionati' e 'BloccoArticoliOmaggio' non sarà possibile distribuire omaggi da promozioni")))
            End If

            ' Listino da considerare se ricavato da prezzo attuale sia per margine o ricarico, impostabili da anagrafica ditta
            nListinoCalcoloRicaricoMargine = NTSCInt(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "ListinoCalcoloRicaricoMargine", "0", ".", "0"))
            ' The range -2 to 9999 is inclusive. Out-of-range values are reported and then treated
            ' as 0, so loading continues.
            If Not (nListinoCalcoloRicaricoMargine >= -2 AndAlso nListinoCalcoloRicaricoMargine <= 9999) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130803931953826276, "Attenzione!" & vbCrLf & "" &
                                                           "L'opzione di registro:" & vbCrLf &
                                                           " . 'BSREGSRE/OPZIONI/ListinoCalcoloRicaricoMargine'" & vbCrLf &
                                                           "è stata impostata con un valore NON valido (|" & nListinoCalcoloRicaricoMargine.ToString() & "|)." & vbCrLf &
                                                           "Valore consentito compreso fra '-2' e '9999'." & vbCrLf &
                                                           "L'opzione sarà considerata a '0'.")))
                ' Reset after the warning, which shows the rejected value.
                nListinoCalcoloRicaricoMargine = 0
            End If

            'Default='0'(no)
            bMargineValoreUnitario = CType(oCldGsre.GetSettingBusDitt(strDittaCorrente, "BSREGSRE", "OPZIONI", ".", "MargineValoreUnitario", "0", ".", "0"), Boolean)

            ' Alphanumeric lots override DisabilitaCheckLotti. The flag is reset before the
            ' message, so the check stays active even if the event handler ignores the notice.
            ' bLottoNew must already hold the company setting when this runs.
            If (bDisabilitaCheckLotti AndAlso bLottoNew) Then
                bDisabilitaCheckLotti = False
                ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 130304635262801630, "ATTENZIONE: in anagrafica ditta è stato impostato di gestire i lotti Alfanumerici. Con questa modalità l'opzione di registro BSVEBOLL/OPZIONI/DisabilitaCheckLotti verrà ignorata")))
            End If

            ' Reached only when no read threw.
            Return True

        Catch ex As Exception
            ' Either the error is rethrown as NTSException, or it is only reported and the
            ' function returns False. The caller must handle both outcomes.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ' Reported without rethrowing, so the caller receives False.
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

#End Region

End Class
