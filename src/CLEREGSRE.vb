' Configures a retail sales document entity on top of CLERECORE, keeping many public option flags,
' lookup tables and barcode data that other parts of the class read. Init must run first: it picks
' the data layer name, casts and initialises oCldGsre, then loads the workstation, department and
' store records in a chain. InitExtBoll depends on oCldGsre. On its first call it builds the
' document entity oCleBoll, and on later calls it reopens and resets the same instance; in both
' cases it copies this entity's check flags into oCleBoll. Events raised by oCleBoll reach
' GestisciEventiEntityBoll, which keeps the transport sheet tables and passes every event on to
' this entity's listeners. VerificaUsoSettaCondCommerciali uses reflection to find derived types
' that still declare the older pricing, discount or commission methods.
Imports System.Reflection

Partial Public Class CLEREGSRE
    Inherits CLERECORE

    'Ogg.d'appoggio Base Dati
    Public oCldGsre As CLDREGSRE = Nothing
    'Entity per il caricamento dei documenti Xch
    Public oCleBoll As CLEVEBOLL = Nothing
    ''' <summary>
    ''' Declared as Nothing like oCleBoll, but nothing in this class body creates or assigns these
    ''' three entities.
    ''' </summary>
    Public oCleGsor As CLEORGSOR = Nothing
    Public oCleMoca As CLEREMOCA = Nothing
    Public oCleGpos As CLE__GPOS = Nothing

    Public bModTCO As Boolean
    Public bModLEX As Boolean
    Public bModExtMGE As Boolean
    Public bModRME As Boolean
    Public bModCRM As Boolean
    Public bModGPE As Boolean
    Public bModCAE As Boolean
    Public bModOR As Boolean
    Public bModCI As Boolean

    ''' <summary>
    ''' Shadows hides the base members of the same name, so code that reaches this object through a
    ''' CLERECORE reference reads and writes the base field, not this one.
    ''' </summary>
    Public Shadows bNew As Boolean = True
    Public Shadows strTipo As String = "C"

    Public bNonValidare As Boolean
    Public bInUnload As Boolean

    Public bInValidazArtico As Boolean
    Public bInValidazQuant As Boolean
    Public bInCalcoloPromo As Boolean
    Public bNoCaricaPromo As Boolean

    Public bNoSalvaRiga As Boolean

    Public bInApertura As Boolean
    Public bKitDaOrdini As Boolean
    Public bInImportRigheOrd As Boolean

    Public bModifCastScad As Boolean
    Public bInEvasioneDaFattFigurativa As Boolean

    Public bReqAuth As Boolean
    Public bInVenditaGiftCard As Boolean = False

    ''' <summary>
    ''' Created empty here so it can be filled directly without a Nothing check.
    ''' </summary>
    Public dttTabucamTesta As Data.DataTable = New Data.DataTable
    Public strNomePc As String = ""
    Public bPCFittizio As Boolean
    Public bNoAperturaCassa As Boolean = False

    Public lClienteGenerico As Integer
    Public bNoModifQuantSuColli As Boolean
    Public bModifColliSuQuant As Boolean
    Public bNonCalcolaColli As Boolean
    Public bAttivaRecentTCO As Boolean
    Public lNoModifQuantSuColli As Integer = 0
    Public bCalcolaColliPesiSuDocAperti As Boolean
    Public bUsaVettore1perCalcoloSpeseTrasp As Boolean
    Public bIncassoTotalePagContanti As Boolean
    Public bAbilitaPromozioni As Boolean
    Public bSalvaCondizioniFinali As Boolean
    Public nTipoVettore0Coddest As Integer = 0

    Public strTestEsist As String
    Public strTestEsistCome As String
    Public strTestEsistArtTc As String
    Public bTestEsistPerComm As Boolean
    Public bProteggiDocContab As Boolean
    Public bProteggiDocFatt As Boolean
    Public strCalcPesi As String
    Public strCalcolaSpeseTrasp As String
    Public bNoPesiSuRigheKitFittizie As Boolean

    Public strContrFidoInsolin As String = "N"
    Public bBloccoVisPrezzi As Boolean
    Public bEraBloccato As Boolean = False

    Public bAbilBarcodeVariabili As Boolean
    Public bAvvisatoCambioPromo As Boolean
    Public bNoMsgTpbf As Boolean = False

    Public bDocNonModificabile As Boolean
    Public bInDettaglioArticolo As Boolean = False
    Public bNoCalcolaPromoSuApri As Boolean = False

    Public bCorpoModificato As Boolean = False

    Public nHlbcTipoOperaz As Integer = 1 'tipo di evasione
    Public bHlbcBarcodeEvadiPerDataCons As Boolean

    Public bBarcodeConQta As Boolean
    Public bBarcodeDerogaQta As Boolean
    Public bBarcodeDerogaQtaComeRetail As Boolean

    Public bAccorpaRighePerArticolo As Boolean
    Public bAccorpaDeleteRow As Boolean = False
    Public bAnnullaResoDifetto As Boolean
    Public bQtaResoDifetto As Boolean
    Public strDescrLinguaRifAcc As String = ""
    Public bDataPromoDocu As Boolean
    Public bPropUbicazNonUsareSoloArtico As Boolean
    Public bStornaProvvAcconti As Boolean
    Public bBlocchiAcconto As Boolean
    Public bBlocchiEvasioneImp As Boolean
    Public bFatturaAcconto As Boolean
    Public bRifDocStoricoInNote As Boolean
    Public bInImportaOrdini As Boolean

    Public bNoModifica As Boolean = False
    Public nProponiArtSostitutivo As Integer
    Public lAgControp As Integer
    Public dQtaProposta As Decimal = 1
    Public bNoPropoScontoPag As Boolean = False


    Public bConsMultiEvasRigheOrdNote As Boolean = False
    Public bInImportaDaFile As Boolean = False
    Public strTipoRkStampaScontrino As String
    Public strBloccoDocumentiInChiusura As String
    Public bBloccoDocumentoInChiusura As Boolean = False
    Public strStampaRigaOmaggi As String = ""
    Public lCodivaOmaggi As Integer
    Public lCausaleScontiPiede As Integer = 0
    Public bVisTotQtaResi As Boolean = False
    Public dMaxContanti As Decimal = 0
    Public bDopoArticoloNuovaRiga As Boolean = False
    Public bVisProgr As Boolean = False
    Public bBarcodeValoreIvati As Boolean = False
    Public bCalcolaColli As Boolean = True
    Public bCalcolaPesoLordo As Boolean = True
    Public bCalcolaPesoNetto As Boolean = True
    Public strOmaggiDesel As String = ""
    Public strBlocchiOmaggio As String = ""
    Public bNoPagamentiProposti As Boolean = False
    Public bListiniSpecialiIvati As Boolean = False
    Public bCambioOperatoreAncheSuRighe As Boolean = False
    Public bLogPromo As Boolean = False
    ''' <summary>
    ''' Unlike most tables in this class it starts as Nothing, so readers must test it before use.
    ''' </summary>
    Public dttArticoliInMemoria As Data.DataTable = Nothing
    Public bRigaAggiuntaSarema As Boolean = False
    Public bAskCancelSarema As Boolean = False
    Public strBloccoDataDocumenti As String
    Public strBloccoDataDocumentiPwd As String
    Public strColonnaArt62 As String
    Public bForzaLetturaScontiQta As Boolean
    Public bForzaLetturaPrezziQta As Boolean
    Public bDisabilitaMsgPrezzoZero As Boolean
    Public bDisabilitaMsgQuantZero As Boolean
    Public bRicaricaAlMimimo As Boolean = False
    Public bNoStampantePredefinita As Boolean = False
    Public bNoAutocompletaArticoSeNumerico As Boolean = False
    Public bIgnoraMagTestata1Ordine As Boolean = False
    Public bVenditaGiftCardSarema As Boolean = False
    Public nRicalcPrezziOrd As Integer = 0
    Public strTestAperturaGiornoPrecedente As String = "A"
    Public strPromoNoStornoResi As String = ""
    Public strTipiPagamentoRicaricaTessera As String
    Public bDefaultFlagRicericaTessera As Boolean
    Public lMillisecondiAttesaScontrino As Integer = 0
    Public dMoltiplicatoreScontiTestata As Decimal = 0
    Public bNonConsiderareSpeincSuDDTEmessi As Boolean = False
    Public bLogStampaScontrino As Boolean = False
    Public bSoloPromoDestinazione As Boolean = False
    Public bConsentiScontiSuOmaggi As Boolean = False
    ''' <summary>
    ''' GestisciEventiEntityBoll assigns both when oCleBoll raises a SCHEDATRAS: event. They hold
    ''' references to oCleBoll's own tables, so later edits inside oCleBoll show through here.
    ''' </summary>
    Public dttSchedaTraspTmp As System.Data.DataTable
    Public dttEtSchedaTrasp As System.Data.DataTable
    Public strMarcatoreBarcodeComande As String
    Public lRiportaMisura1DaArtico As Integer
    Public lRiportaMisura2DaArtico As Integer
    Public lRiportaMisura3DaArtico As Integer

    Public strBuoniASaldo As String
    Public bGenerazioneDocumentoAccontoAutomatica As Boolean
    Public bAggiornaQtaFigliKitDaPadre As Boolean

    Public bDisabilitaCheckLotti As Boolean
    Public bDisabilitaCheckUbicaz As Boolean
    Public bDisabilitaCheckCommesse As Boolean
    Public bDisabilitaCheckFasi As Boolean
    Public bDisabilitaCheckMatricole As Boolean

    Public bNoCercaPrezzoCambioDestinazione As Boolean
    Public bNoCercaPrezzoCambioCliente As Boolean

    Public bAbbuoniSuOrdini As Boolean = False
    Public bGiftCardNoIvata As Boolean = False

    Public dsSharedArti As Data.DataSet
    Public strVisMemList1 As String = "N"
    Public nVisMemNumList As Integer = 1
    Public bReso As Boolean = False
    Public bDifetto As Boolean = False
    Public strOmaggio As String = ""
    Public bPaga1Riba As Boolean = False

    ''' <summary>
    ''' These tables start as empty instances because ValCodiceDb fills a table passed in. Init
    ''' fills dttPC, dttReparto and dttNegozio this way. dttRegistratore starts as Nothing and needs
    ''' a check before use.
    ''' </summary>
    Public dttEtc As Data.DataTable = New Data.DataTable
    Public dttCiva As Data.DataTable = New Data.DataTable
    Public dttCove As Data.DataTable = New Data.DataTable
    Public dttCena As Data.DataTable = New Data.DataTable
    Public dttMaga As Data.DataTable = New Data.DataTable
    Public dttPromo As Data.DataTable = New Data.DataTable
    Public dttPC As Data.DataTable = New Data.DataTable
    Public dttOmaggi As Data.DataTable = New Data.DataTable
    Public dttList As Data.DataTable = New Data.DataTable
    Public dttPaga1 As Data.DataTable = New Data.DataTable
    Public dttPaga2 As Data.DataTable = New Data.DataTable
    Public dttRegistratore As Data.DataTable = Nothing
    Public dttNegozio As Data.DataTable = New Data.DataTable
    Public dttReparto As Data.DataTable = New Data.DataTable
    Public dttConfPulsanti As Data.DataTable = New Data.DataTable
    Public dsPromoOmaggi As Data.DataSet = New Data.DataSet

    Public nPeveIva15 As Integer
    Public nPeveIvaInc As Integer

    Public nPeveTipobf As Integer
    Public lPeveContro As Integer
    Public nPeveMagazz As Integer
    Public nPeveCaumag As Integer
    Public nPeveListin As Integer
    Public nPeveCautra As Integer
    Public lConclpriv As Integer
    Public nPeveIvaInc2 As Integer
    Public nPeveIvaInc3 As Integer
    Public strPeveScorpo As String
    Public strPeveAcurad As String
    Public strPeveDatora As String
    Public strPeveIvaInc3Fine As String
    Public strPeveIvaInc2Fine As String

    Public nPeacIva15 As Integer
    Public nPeacIvainc As Integer
    Public nPeacTipobf As Integer
    Public lPeacContro As Integer
    Public nPeacMagazz As Integer
    Public nPeacCaumag As Integer
    Public nPeacListin As Integer
    Public nPeacListinCStd As Integer
    Public nPeacScapro As Integer
    Public strPeacScorpo As String

    Public strPagamentoWPosC As String
    Public strPagamentoWPosA As String
    Public strPagamentoWPosV As String
    Public strPagamentoWPosB As String
    Public strPagamentoWPosF As String
    Public strPagamentoWPosP As String
    Public strPagamentoWPosT As String
    Public strPagamentoWPosZ As String
    Public bDaEdCodart As Boolean = False
    Public bAggiornaInterfacciaDaCalcolaTotali As Boolean = True
    Public bNonEventiResto As Boolean = False


    Public bTastierinoComeRegistratore As Boolean = False
    Public strComandiTestierino As String = ""

    Public bLottoNew As Boolean = False

    Public lTesseraTmp As Integer = 0
    Public dttTessera As Data.DataTable = New Data.DataTable
    Public bBloccoTagliaSuBarcode As Boolean = False

    Public dttRigheDaEvadere As Data.DataTable
    Public bAcquisisciDaFile As Boolean = False

    ''' <summary>
    ''' VerificaUsoSettaCondCommerciali sets each flag to True when the runtime type declares the
    ''' matching method itself. That code only ever sets them to True and never clears them.
    ''' </summary>
    Public bUsaVecchiaSettaPrezzo As Boolean = False
    Public bUsaVecchiaSettaSconti As Boolean = False
    Public bUsaVecchiaSettaProvvigioni As Boolean = False
    Public nListinoCalcoloRicaricoMargine As Integer = 0
    Public bMargineValoreUnitario As Boolean = False

    Public bCaricamentoDocumento As Boolean = False

    ''' <summary>
    ''' Card code stored in the first header row (et_codtes). Reading returns 0 when dttEt has no
    ''' rows, and writing does nothing in that case, so a value set before a header row exists is
    ''' lost.
    ''' </summary>
    Public Property lTessera As Integer
        Get
            If dttEt.Rows.Count = 0 Then
                Return 0
            Else
                ' NTSCInt turns the column value into an Integer before it is returned.
                Return CLN__STD.NTSCInt(dttEt.Rows(0).Item("et_codtes"))
            End If
        End Get
        Set(ByVal value As Integer)
            If dttEt.Rows.Count > 0 Then
                dttEt.Rows(0).Item("et_codtes") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The module counters are read-only to outside callers and change only through their private
    ''' backing fields. Each starts at 0 except ModuliSup, which starts at 4096.
    ''' </summary>
    Private Moduli_P As Integer = 0
    Public ReadOnly Property Moduli As Integer
        Get
            Return Moduli_P
        End Get
    End Property

    Private ModuliExt_P As Integer = 0
    Public ReadOnly Property ModuliExt As Integer
        Get
            Return ModuliExt_P
        End Get
    End Property

    Private ModuliSup_P As Integer = 4096
    Public ReadOnly Property ModuliSup As Integer
        Get
            Return ModuliSup_P
        End Get
    End Property

    Private ModuliSupExt_P As Integer = 0
    Public ReadOnly Property ModuliSupExt As Integer
        Get
            Return ModuliSupExt_P
        End Get
    End Property

    Private ModuliPtn_P As Integer = 0
    Public ReadOnly Property ModuliPtn As Integer
        Get
            Return ModuliPtn_P
        End Get
    End Property
    Private ModuliPtnExt_P As Integer = 0
    Public ReadOnly Property ModuliPtnExt As Integer
        Get
            Return ModuliPtnExt_P
        End Get
    End Property

    Public bRispostaPOSRicevuta As Boolean = False
    Public strRispostaPOSErrore As String = ""
    Public strRispostaPOSOk As String = ""
    ''' <summary>
    ''' Barcode parsing results such as unit, EAN-128 lot, dates, serial and quantities. They are
    ''' kept as fields so that later steps of row entry can read them.
    ''' </summary>
    Public nFaseArticoloDaBarcode As Integer = 0
    Public strUnMisDaBarcode As String
    Public strEAN128Lotto As String
    Public strEAN128DtProd As String
    Public strEAN128DtScad As String
    Public strEAN128Matric As String
    Public strEAN128Barcode As String
    Public dColliDaBarcode As Decimal
    Public dQuantDaBarcode As Decimal

    ''' <summary>
    ''' Initialisation entry point, overriding the base one. It prepares the data object and looks
    ''' up the workstation, department and store before the entity is used.
    ''' </summary>
    Public Overrides Function Init(ByRef App As CLE__APP, _
                                   ByRef oScriptEngine As INT__SCRIPT, _
                                   ByRef oCleLbgsre As Object, _
                                   ByVal strTabella As String, _
                                   ByVal bRemoting As Boolean, _
                                   ByVal strRemoteServer As String, _
                                   ByVal strRemotePort As String) As Boolean


        ' The name is replaced only when it still holds the base default, so a name that a derived
        ' class set earlier is kept. The swap happens before MyBase.Init so the name is already in
        ' place when the base initialisation runs.
        If strNomeDal = "BD__BASE" Then
            strNomeDal = "BDREGSRE"
        End If

        MyBase.Init(App, oScriptEngine, oCleLbgsre, strTabella, bRemoting, strRemoteServer, strRemotePort)

        ' DirectCast throws InvalidCastException if the base created a data object of another
        ' type. Everything below needs the CLDREGSRE members.
        oCldGsre = DirectCast(ocldBase, CLDREGSRE)

        oCldGsre.Init(oApp)

        Me.ocldBase.SetDbVersionNeeded(21, 8)

        ' The machine name is the key for the TABREPC lookup that follows.
        Me.strNomePc = GetPcName(False)

        ' The lookups form a chain. The PC row found by machine name gives tb_codrere, that
        ' department row gives tb_codstab, and that code gives the store row in dttNegozio. For
        ' example, if PC "CASSA1" maps to department "R1", which maps to store "S1", all three
        ' tables end up with one row each. If the PC is unknown, the later lookups are skipped and
        ' no message is raised.
        oCldGsre.ValCodiceDb(Me.strNomePc, Me.strDittaCorrente, "TABREPC", "S", "", Me.dttPC)
        If Me.dttPC.Rows.Count > 0 Then
            oCldGsre.ValCodiceDb(CLN__STD.NTSCStr(Me.dttPC.Rows(0)("tb_codrere")), Me.strDittaCorrente, "TABRERE", "N", "", Me.dttReparto)

            If Me.dttReparto.Rows.Count > 0 Then
                oCldGsre.ValCodiceDb(CLN__STD.NTSCStr(Me.dttReparto.Rows(0)("tb_codstab")), Me.strDittaCorrente, "TABSTAB", "N", "", Me.dttNegozio)
            Else
                ' Raised as an event, not thrown, so Init goes on and still returns True with
                ' dttNegozio left empty.
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129955477934357357, "Reparto non valido o non riconosciuto. Ricontrollare la configurazione")))
            End If
        End If

        Return True
    End Function


    ''' <summary>
    ''' Loads the commercial conditions class by name from the BEREGSRE library through
    ''' NTSIstanziaDll, using the server and network folders. When loading fails, the error is
    ''' thrown and then handled by the Catch. If GestErrorCallThrow is False, the error becomes a
    ''' remote event and the function returns Nothing, so callers must handle a Nothing result.
    ''' </summary>
    Public Overridable Function IstanziaNTSCondCommerciali() As NTSCondCommerciali

        Try
            Dim strErr As String
            Dim oRet As Object
            strErr = ""
            oRet = Nothing
            ' The single-line If throws an NTSException that carries the loader's error text. The
            ' Catch below handles it like any other error.
            If CLN__STD.NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BEREGSRE", "BN__STD.NTSCondCommerciali", oRet, strErr) = False Then : Throw New NTSException(oApp.Tr(Me, 130566282636300956, "ERRORE in fase di creazione Entity:" & ControlChars.CrLf & "|" & strErr & "|")) : End If
            Return DirectCast(oRet, NTSCondCommerciali)

        Catch Err As Exception
            If CLN__STD.GestErrorCallThrow Then Throw New NTSException(CLN__STD.GestError(Err, Me, , oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Err, Me, , oApp.InfoError)))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Checks whether the runtime type overrides the older SettaPrezzo, SettaSconti or
    ''' SettaProvvigioni methods by name, ignoring case. DeclaredOnly limits the search to the
    ''' most-derived type, so a method declared only in an intermediate class is not detected. For
    ''' example, a subclass whose full name does not start with SytaVan.CLE and that declares
    ''' SettaSconti sets only bUsaVecchiaSettaSconti.
    ''' </summary>
    Public Overridable Sub VerificaUsoSettaCondCommerciali()
        Dim M As MethodInfo
        Dim strNomeMetodo As String

        Try
            ' GetType.ToString gives the full name, including the namespace. So this class and any
            ' SytaVan.CLE* class are skipped, and only other derived types are inspected.
            If Not Me.GetType.ToString.StartsWith("SytaVan.CLE") Then
                Dim Ms() As MethodInfo
                ' Only public instance methods declared on this exact runtime type are listed.
                ' Inherited and static members are left out.
                Ms = Me.GetType.GetMethods(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.DeclaredOnly)
                For Each M In Ms
                    ' Names are lowercased before comparison, so "SettaPrezzo" and "SETTAPREZZO"
                    ' both match.
                    strNomeMetodo = M.Name.ToLower
                    If strNomeMetodo = "settaprezzo" Then
                        bUsaVecchiaSettaPrezzo = True
                    ElseIf strNomeMetodo = "settasconti" Then
                        bUsaVecchiaSettaSconti = True
                    ElseIf strNomeMetodo = "settaprovvigioni" Then
                        bUsaVecchiaSettaProvvigioni = True
                    End If
                Next
            End If
        Catch Err As Exception
            ' The error is logged and not rethrown. Flags set before the failure keep their values
            ' and the caller carries on.
            Dim strErr As String = CLN__STD.GestError(Err, Me, , oApp.InfoError, oApp.ErrorLogFile, True)
        End Try

    End Sub

    ''' <summary>
    ''' Builds or reuses oCleBoll. Both personalisation tables must have row "1" for the current
    ''' company. If either is missing, a message event is raised and the function returns False
    ''' before any entity is created. A later call takes the Else branch and reuses the existing
    ''' instance.
    ''' </summary>
    Public Overridable Function InitExtBoll() As Boolean
        Try
            If oCleBoll Is Nothing Then
                ' This overload only tests that the row exists and gives back a Boolean, without
                ' filling a table.
                If oCldGsre.ValCodiceDb("1", Me.strDittaCorrente, "TABPEVE", "N") = False Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129413068958778168, "Tabella 'Personalizzazione Vendite' non compilata. Impostarla prima di proseguire")))
                    Return False
                End If

                If oCldGsre.ValCodiceDb("1", Me.strDittaCorrente, "TABPEAC", "N") = False Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129413068970496243, "Tabella 'Personalizzazione Acquisti' non compilata. Impostarla prima di proseguire")))
                    Return False
                End If

                Dim strErr As String
                Dim oRet As Object
                strErr = ""
                oRet = Nothing
                ' The entity class is loaded by name at run time. A loading failure is thrown and
                ' ends up in the Catch below.
                If CLN__STD.NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BEREGSRE", "BEVEBOLL", oRet, strErr) = False Then : Throw New NTSException(oApp.Tr(Me, 129413126807028159, "ERRORE in fase di creazione Entity:" & ControlChars.CrLf & "|" & strErr & "|")) : End If
                oCleBoll = DirectCast(oRet, CLEVEBOLL)

                ' The handler is attached before Init and InitExt, so events raised during their
                ' setup are already passed on.
                AddHandler oCleBoll.RemoteEvent, AddressOf Me.GestisciEventiEntityBoll

                ' When either setup step fails, the handler is removed and the reference set to
                ' Nothing. The next call then starts again from a fresh instance instead of
                ' reusing a half-initialised one.
                If oCleBoll.Init(oApp, oScript, oCleComm) = False Then
                    RemoveHandler oCleBoll.RemoteEvent, AddressOf Me.GestisciEventiEntityBoll
                    oCleBoll = Nothing
                    Return False
                End If

                If oCleBoll.InitExt() = False Then   'questo init carica anche le interfacce... mi sà''
                    RemoveHandler oCleBoll.RemoteEvent, AddressOf Me.GestisciEventiEntityBoll
                    oCleBoll = Nothing
                    Return False
                End If

                ' Evitiamo che le entity documentali aprano i Crm non legati ai documenti
                oCleBoll.bModuloCRM = False
                oCleBoll.bIsCRMUser = False
                ' Marks the document as coming from retail and turns off oCleBoll's own total
                ' calculation.
                oCleBoll.bDocDaRetail = True
                oCleBoll.bNoCalcolaTotali = True

                oCleBoll.strContrFidoInsolinInsDoc = "N"   ''20080520 per retail non faccio controlli'

                ' The check flags are copied in both branches, so changes made to this entity's
                ' flags between calls reach oCleBoll on each call.
                oCleBoll.bDisabilitaCheckLotti = Me.bDisabilitaCheckLotti
                oCleBoll.bDisabilitaCheckUbicaz = Me.bDisabilitaCheckUbicaz
                oCleBoll.bDisabilitaCheckCommesse = Me.bDisabilitaCheckCommesse
                oCleBoll.bDisabilitaCheckFasi = Me.bDisabilitaCheckFasi
                oCleBoll.bDisabilitaCheckMatricole = Me.bDisabilitaCheckMatricole

                'le voci di spesa devono essere disabilitate per tutti i moduli in offline
                If oApp.bGPVDisconnesso Then
                    oCleBoll.bCallPnfa = False
                    oCleBoll.strCallPnfa = "N"
                End If
            Else
                ' Rendo editabile il Documento
                oCleBoll.RipristinaDocumento()

                ' Cosi poi posso stornare gli accconti che ho appena confermato prima della riapertura
                AnnullaAccconf(oCleBoll.dttAccconf)
                ' ResetVar runs only after AnnullaAccconf has read oCleBoll.dttAccconf, so the
                ' confirmed deposits are handled before the entity's variables are reset.
                oCleBoll.ResetVar()
                ' The retail flags are set again after the reset. The CRM flags and the
                ' credit-check setting are assigned only when the entity is created, not in this
                ' branch.
                oCleBoll.bDocDaRetail = True
                oCleBoll.bNoCalcolaTotali = True

                oCleBoll.bDisabilitaCheckLotti = Me.bDisabilitaCheckLotti
                oCleBoll.bDisabilitaCheckUbicaz = Me.bDisabilitaCheckUbicaz
                oCleBoll.bDisabilitaCheckCommesse = Me.bDisabilitaCheckCommesse
                oCleBoll.bDisabilitaCheckFasi = Me.bDisabilitaCheckFasi
                oCleBoll.bDisabilitaCheckMatricole = Me.bDisabilitaCheckMatricole

                'le voci di spesa devono essere disabilitate per tutti i moduli in offline
                If oApp.bGPVDisconnesso Then
                    oCleBoll.bCallPnfa = False
                    oCleBoll.strCallPnfa = "N"
                End If
            End If

            Return True

        Catch Err As Exception
            ' If the error is not rethrown, execution reaches End Function without a Return. The
            ' function then returns the Boolean default, False, so callers see a failure.
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(Err, Me, , oApp.InfoError))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Err, Me, , oApp.InfoError)))
            End If
        End Try

    End Function

    ' Function che gestisce gli eventi lanciati dalle entity (CLEVE, CLEMV, ...)
    Public Overridable Sub GestisciEventiEntityBoll(ByVal sender As Object, ByRef e As NTSEventArgs)
        ' Every event from oCleBoll is passed on to this entity's listeners. For the SCHEDATRAS:
        ' event, the transport sheet and header tables are saved first, so listeners can read them
        ' while handling it.
        Try
            ' La buttonentry scheda trasporto
            If e.TipoEvento = "SCHEDATRAS:" Then
                dttSchedaTraspTmp = oCleBoll.dttSCHETRASP
                dttEtSchedaTrasp = oCleBoll.dttET
            End If

            Me.ThrowRemoteEvent(e)

        Catch Err As Exception
            ' Errors are either rethrown or turned into a message event, depending on
            ' GestErrorCallThrow. In the second case the original event is not passed on.
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(Err, Me, , oApp.InfoError))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Err, Me, , oApp.InfoError)))
            End If

        End Try
    End Sub

End Class
