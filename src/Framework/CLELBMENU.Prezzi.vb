' Lines and pricing: commercial conditions, unit conversions, article look-ups, lots and
' promotions.
Partial Public Class CLELBMENU

    ''' <summary>True when the price must come from the older CercaPrezzo instead of CercaCondCommerciali.</summary>
    Public bUsaVecchiaCercaPrezzo As Boolean
    ''' <summary>True when the discounts must come from the older CercaSconti.</summary>
    Public bUsaVecchiaCercaSconti As Boolean
    ''' <summary>True when the commissions must come from the older CercaProvv.</summary>
    Public bUsaVecchiaCercaProvvigioni As Boolean

    ''' <summary>Dates as the database keeps them, for comparisons in SQL.</summary>
    Private Shared Function DataDb(ByVal dtData As Date) As String
        Return dtData.Date.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The article row (ARTICO), or Nothing when the code is unknown.</summary>
    Protected Overridable Function LeggiArtico(ByVal strDitta As String, ByVal strCodart As String) As DataRow
        Dim dtt As DataTable = Nothing
        If Not ocldBase.ValCodiceDb(strCodart, strDitta, "ARTICO", "S", "", dtt) Then Return Nothing
        Return dtt.Rows(0)
    End Function

#Region "Commercial conditions"

    ''' <summary>
    ''' The price row of the article for the customer lConto alone (a special price) when lConto is
    ''' not 0, else for the list nListino: for the unit (blank or the primary one: the primary
    ''' unit), the phase, the promotion type (-1: the lowest price of any), the quantity band and
    ''' the date. Nothing when none applies.
    ''' </summary>
    Protected Overridable Function CercaRigaPrezzo(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal nListino As Integer, _
                                                   ByVal strUnmis As String, ByVal strUmp As String, ByVal nFase As Integer, ByVal nCodpromo As Integer, _
                                                   ByVal dtData As Date, ByVal dQuant As Decimal) As DataRow
        Dim strSQL As String = "SELECT * FROM LISTINI WHERE codditt = @p0 AND lc_codart = @p1 AND lc_fase IN (0, @p2) AND lc_daquant <= @p3" & _
                               " AND lc_aquant >= @p3 AND lc_datagg <= @p4 AND lc_datscad >= @p4"
        strSQL &= If(strUnmis = "" OrElse strUnmis = strUmp, " AND lc_unmis IN ('', @p5)", " AND lc_unmis = @p5")
        If nCodpromo > 0 Then strSQL &= " AND lc_codtpro IN (0, @p6)"
        If nCodpromo = 0 Then strSQL &= " AND lc_codtpro = 0"
        strSQL &= If(lConto <> 0, " AND lc_conto = @p7", " AND lc_conto = 0 AND lc_listino = @p8")
        strSQL &= If(nCodpromo = -1, " ORDER BY lc_prezzo, lc_fase DESC", " ORDER BY lc_codtpro DESC, lc_fase DESC, lc_daquant DESC, lc_datagg DESC")
        Dim dtt As DataTable = ocldBase.OpenRecordset(strSQL, strDitta, strCodart, nFase, Math.Abs(dQuant), DataDb(dtData), _
                                                      If(strUnmis = "", strUmp, strUnmis), nCodpromo, lConto, nListino)
        If dtt.Rows.Count = 0 Then Return Nothing
        Return dtt.Rows(0)
    End Function

    ''' <summary>
    ''' The price of the article: the customer's special price when there is one, else the list
    ''' price (dPrelist: the list price, 0 without one). nPerqta is 2 when the prices of the article
    ''' change with the quantity, else 1. False when no price applies.
    ''' </summary>
    Protected Overridable Function CercaPrezzoInterno(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal nListino As Integer, _
                                                      ByVal strUnmis As String, ByVal nFase As Integer, ByVal nCodpromo As Integer, ByVal dtData As Date, _
                                                      ByVal dQuant As Decimal, ByVal oOut As NTSCondCommerciali.OutPrezzo, ByRef nFasePrezzo As Integer) As Boolean
        Dim dtrArt As DataRow = LeggiArtico(strDitta, strCodart)
        Dim strUmp As String = If(dtrArt Is Nothing, "", NTSCStr(dtrArt("ar_unmis")))
        Dim dtrList As DataRow = CercaRigaPrezzo(strDitta, strCodart, 0, nListino, strUnmis, strUmp, nFase, nCodpromo, dtData, dQuant)
        Dim dtrSpec As DataRow = Nothing
        If lConto <> 0 Then dtrSpec = CercaRigaPrezzo(strDitta, strCodart, lConto, 0, strUnmis, strUmp, nFase, nCodpromo, dtData, dQuant)
        Dim dtr As DataRow = If(dtrSpec, dtrList)
        oOut.dPrelist = If(dtrList Is Nothing, 0D, NTSCDec(dtrList("lc_prezzo")))
        oOut.nPerqta = If(NTSCInt(ocldBase.OpenRecordset("SELECT COUNT(*) FROM LISTINI WHERE codditt = @p0 AND lc_codart = @p1 AND ((lc_conto = 0 AND lc_listino = @p2) OR (lc_conto = @p3 AND @p3 <> 0))" & _
                                                         " AND (lc_daquant > 0 OR lc_aquant < 999999999)", strDitta, strCodart, nListino, lConto).Rows(0)(0)) > 0, 2, 1)
        If dtr Is Nothing Then
            oOut.dPrezzo = 0
            oOut.lProgr = 0
            oOut.strPrzNet = "N"
            oOut.strTipoval = ""
            Return False
        End If
        oOut.dPrezzo = NTSCDec(dtr("lc_prezzo"))
        oOut.strPrzNet = NTSCStr(dtr("lc_netto"))
        oOut.strTipoval = If(dtrSpec Is Nothing, "P", "S")
        oOut.lProgr = NTSCInt(dtr("lc_progr"))
        nFasePrezzo = NTSCInt(dtr("lc_fase"))
        Return True
    End Function

    ''' <summary>
    ''' The discounts of the article for the customer, as the first kind of discount row that
    ''' applies: "A" customer and article, "B" customer class and article, "C" customer and article
    ''' class, "D" the two classes, "E" the article, "F" the customer. A net price (strPrzNet "S")
    ''' has none.
    ''' </summary>
    Protected Overridable Function CercaScontiInterno(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal nClscar As Integer, _
                                                      ByVal nClscan As Integer, ByVal nCodpromo As Integer, ByVal dtData As Date, ByVal dQuant As Decimal, _
                                                      ByVal strPrzNet As String, ByVal oOut As NTSCondCommerciali.OutSconti) As Boolean
        oOut.dSconto1 = 0 : oOut.dSconto2 = 0 : oOut.dSconto3 = 0 : oOut.dSconto4 = 0 : oOut.dSconto5 = 0 : oOut.dSconto6 = 0
        oOut.strTipoval = ""
        oOut.nPerqta = 1
        If strPrzNet = "S" Then Return False
        Dim strSQL As String = "SELECT * FROM (SELECT *, CASE" & _
            " WHEN @p2 <> 0 AND so_conto = @p2 AND so_codart = @p1 AND so_clscan = 0 AND so_clscar = 0 THEN 'A'" & _
            " WHEN so_conto = 0 AND so_codart = @p1 AND @p3 <> 0 AND so_clscan = @p3 AND so_clscar = 0 THEN 'B'" & _
            " WHEN @p2 <> 0 AND so_conto = @p2 AND so_codart = ' ' AND so_clscan = 0 AND @p4 <> 0 AND so_clscar = @p4 THEN 'C'" & _
            " WHEN so_conto = 0 AND so_codart = ' ' AND @p3 <> 0 AND so_clscan = @p3 AND @p4 <> 0 AND so_clscar = @p4 THEN 'D'" & _
            " WHEN so_conto = 0 AND so_codart = @p1 AND so_clscan = 0 AND so_clscar = 0 THEN 'E'" & _
            " WHEN @p2 <> 0 AND so_conto = @p2 AND so_codart = ' ' AND so_clscan = 0 AND so_clscar = 0 THEN 'F' END AS xx_tipoval" & _
            " FROM SCONTI WHERE codditt = @p0 AND so_datagg <= @p5 AND so_datscad >= @p5"
        If nCodpromo > 0 Then strSQL &= " AND so_codtpro IN (0, @p6)"
        If nCodpromo = 0 Then strSQL &= " AND so_codtpro = 0"
        strSQL &= ") WHERE xx_tipoval IS NOT NULL ORDER BY xx_tipoval, so_codtpro DESC, so_daquant DESC"
        Dim dtt As DataTable = ocldBase.OpenRecordset(strSQL, strDitta, strCodart, lConto, nClscan, nClscar, DataDb(dtData), nCodpromo)
        If dtt.Select("so_daquant > 0 OR so_aquant < 999999999").Length > 0 Then oOut.nPerqta = 2
        For Each dtr As DataRow In dtt.Rows
            If NTSCDec(dtr("so_daquant")) <= Math.Abs(dQuant) AndAlso NTSCDec(dtr("so_aquant")) >= Math.Abs(dQuant) Then
                oOut.dSconto1 = NTSCDec(dtr("so_sconto1"))
                oOut.dSconto2 = NTSCDec(dtr("so_sconto2"))
                oOut.dSconto3 = NTSCDec(dtr("so_sconto3"))
                oOut.dSconto4 = NTSCDec(dtr("so_sconto4"))
                oOut.dSconto5 = NTSCDec(dtr("so_sconto5"))
                oOut.dSconto6 = NTSCDec(dtr("so_sconto6"))
                oOut.dDaQuant = NTSCDec(dtr("so_daquant"))
                oOut.dAquant = NTSCDec(dtr("so_aquant"))
                oOut.dtDaData = NTSCDate(dtr("so_datagg"))
                oOut.dtAData = NTSCDate(dtr("so_datscad"))
                oOut.strTipoval = NTSCStr(dtr("xx_tipoval"))
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The commission of agent nCodage on the article: the most specific row of PROVVIG for the
    ''' article, the customer and the commission classes (percentage dProvv, value per unit dVprovv).
    ''' </summary>
    Protected Overridable Function CercaProvvInterno(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal nClprar As Integer, _
                                                     ByVal nClpran As Integer, ByVal nCodage As Integer, ByVal dtData As Date, _
                                                     ByVal oOut As NTSCondCommerciali.OutProvv) As Boolean
        oOut.dProvv = 0
        oOut.dVprovv = 0
        oOut.strError = ""
        If nCodage = 0 Then Return False
        Dim dtt As DataTable = ocldBase.OpenRecordset("SELECT pv_provv, pv_vprovv FROM PROVVIG WHERE codditt = @p0 AND pv_codage = @p1 AND pv_codart IN (' ', @p2)" & _
                                                      " AND pv_conto IN (0, @p3) AND pv_clprar IN (0, @p4) AND pv_clpran IN (0, @p5) AND pv_datagg <= @p6 AND pv_datscad >= @p6" & _
                                                      " ORDER BY (pv_codart <> ' ') + (pv_conto <> 0) + (pv_clprar <> 0) + (pv_clpran <> 0) DESC", _
                                                      strDitta, nCodage, strCodart, lConto, nClprar, nClpran, DataDb(dtData))
        If dtt.Rows.Count = 0 Then Return False
        oOut.dProvv = NTSCDec(dtt.Rows(0)("pv_provv"))
        oOut.dVprovv = NTSCDec(dtt.Rows(0)("pv_vprovv"))
        Return True
    End Function

    ''' <summary>
    ''' Looks up the conditions described by oCond.Input and fills OutputPrezzo, OutputSconti and
    ''' the agent outputs for each bCalcola* flag set. Prices per unit (bPrezziPerUnmis) are looked
    ''' up for the packs in that unit, else converted from the price per primary unit.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali(ByRef oCond As NTSCondCommerciali) As Boolean
        Dim nFase As Integer
        Try
            With oCond.Input
                If oCond.bCalcolaPrezzo Then
                    If .bPrezziPerUnmis Then
                        If Not CercaPrezzoInterno(.strDitta, .strCodart, .lConto, .nListino, .strUnmis, .nFase, .nCodpromo, .dtDatdoc, .dColli, oCond.OutputPrezzo, nFase) _
                           AndAlso .bConsideraPrezziUnmis _
                           AndAlso CercaPrezzoInterno(.strDitta, .strCodart, .lConto, .nListino, "", .nFase, .nCodpromo, .dtDatdoc, .dQuant, oCond.OutputPrezzo, nFase) Then
                            ConvertiPrezzoperUM(.strDitta, .strCodart, .strUnmis, oCond.OutputPrezzo.dPrezzo, 0)
                            ConvertiPrezzoperUM(.strDitta, .strCodart, .strUnmis, oCond.OutputPrezzo.dPrelist, 0)
                        End If
                    Else
                        CercaPrezzoInterno(.strDitta, .strCodart, .lConto, .nListino, "", .nFase, .nCodpromo, .dtDatdoc, .dQuant, oCond.OutputPrezzo, nFase)
                    End If
                End If
                If oCond.bCalcolaSconti Then
                    CercaScontiInterno(.strDitta, .strCodart, .lConto, .nClscar, .nClscan, .nCodpromo, .dtDatdoc, .dQuant, _
                                       If(oCond.bCalcolaPrezzo, oCond.OutputPrezzo.strPrzNet, .strPrzNet), oCond.OutputSconti)
                End If
                If oCond.bCalcolaProvvigioni Then
                    CercaProvvInterno(.strDitta, .strCodart, .lConto, .nClprar, .nClpran, .nCodage1, .dtDatdoc, oCond.OutputProvvAgente1)
                    CercaProvvInterno(.strDitta, .strCodart, .lConto, .nClprar, .nClpran, .nCodage2, .dtDatdoc, oCond.OutputProvvAgente2)
                End If
            End With
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Older price look-up: net price (dPrezzo) and list price (dPrelist) of an article for a
    ''' customer, list, unit and quantity, with the net-price flags and the quantity rule nPerqta.
    ''' strPrzNetList is "S" for the customer's special price. lDestdiv and nCodvalu are 0 at every
    ''' call; dttArtico and dttAnagra are passed as Nothing.
    ''' </summary>
    Public Overridable Function CercaPrezzo(ByVal strDitta As String, ByVal strCodart As String, ByVal nTipoPrezzo As Integer, ByVal lConto As Integer, _
                                            ByVal nListino As Integer, ByVal strUnmis As String, ByVal nFase As Integer, ByVal strTipoval As String, _
                                            ByVal bConspromo As Boolean, ByVal nCodtpro As Integer, ByVal lDestdiv As Integer, ByVal dtDatdoc As Date, _
                                            ByVal nCodvalu As Integer, ByVal dQuant As Decimal, ByRef dPrezzo As Decimal, ByRef dPrelist As Decimal, _
                                            ByRef nFasePrezzo As Integer, ByRef strPrzNet As String, ByRef nPerqta As Integer, _
                                            ByRef dPreziva As Decimal, ByRef dPrelistiva As Decimal, ByRef dPrezzoUnita As Decimal, _
                                            ByRef strOperaz As String, ByRef strPrzNetList As String, ByVal strTipork As String, _
                                            ByVal dttArtico As DataTable, ByVal dttAnagra As DataTable) As Boolean
        Dim oOut As New NTSCondCommerciali.OutPrezzo
        Try
            Dim bTrovato As Boolean = CercaPrezzoInterno(strDitta, strCodart, lConto, nListino, strUnmis, nFase, nCodtpro, dtDatdoc, dQuant, oOut, nFasePrezzo)
            dPrezzo = oOut.dPrezzo
            dPrelist = oOut.dPrelist
            nPerqta = oOut.nPerqta
            dPrezzoUnita = oOut.dPrezzo
            strOperaz = ""
            If Not bTrovato Then Return False
            strPrzNet = oOut.strPrzNet
            strPrzNetList = If(oOut.strTipoval = "S", "S", "N")
            Dim dtrArt As DataRow = LeggiArtico(strDitta, strCodart)
            Dim dtrList As DataRow = Nothing
            Dim dtt As DataTable = Nothing
            If ocldBase.ValCodiceDb(nListino.ToString, strDitta, "TABLIST", "N", "", dtt) Then dtrList = dtt.Rows(0)
            Dim dAliq As Decimal = 0
            If dtrArt IsNot Nothing AndAlso ocldBase.ValCodiceDb(NTSCStr(dtrArt("ar_codiva")), strDitta, "TABCIVA", "N", "", dtt) Then dAliq = NTSCDec(dtt.Rows(0)("tb_aliq"))
            If dtrList IsNot Nothing AndAlso NTSCStr(dtrList("tb_ivato")) = "S" Then dAliq = 0
            dPreziva = ArrDbl(dPrezzo * (100 + dAliq) / 100, oApp.NDecPrzUn)
            dPrelistiva = ArrDbl(dPrelist * (100 + dAliq) / 100, oApp.NDecPrzUn)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Older discount look-up: the six discounts of an article for a customer and quantity; True
    ''' when a discount row applies. The optional outputs describe the row found (validity,
    ''' quantity band, value type, quantity rule nPerqta).
    ''' </summary>
    Public Overridable Function CercaSconti(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal nClscar As Integer, _
                                            ByVal nClscan As Integer, ByVal strTipoval As String, ByVal bConspromo As Boolean, ByVal nCodtpro As Integer, _
                                            ByVal dtDatdoc As Date, ByVal dQuant As Decimal, ByRef dSconto1 As Decimal, ByRef dSconto2 As Decimal, _
                                            ByRef dSconto3 As Decimal, ByRef dSconto4 As Decimal, ByRef dSconto5 As Decimal, ByRef dSconto6 As Decimal, _
                                            ByVal lNumord As Integer, ByVal strPrzNet As String, Optional ByRef dDaQuant As Decimal = 0, _
                                            Optional ByRef dAQuant As Decimal = 0, Optional ByRef nPerqta As Integer = 0, _
                                            Optional ByRef dtDaData As Date = Nothing, Optional ByRef dtAData As Date = Nothing, _
                                            Optional ByRef strTipovalSconto As String = "", Optional ByVal strTipork As String = " ", _
                                            Optional ByVal nListino As Integer = 0) As Boolean
        Dim oOut As New NTSCondCommerciali.OutSconti
        Try
            Dim bTrovato As Boolean = CercaScontiInterno(strDitta, strCodart, lConto, nClscar, nClscan, nCodtpro, dtDatdoc, dQuant, strPrzNet, oOut)
            dSconto1 = oOut.dSconto1 : dSconto2 = oOut.dSconto2 : dSconto3 = oOut.dSconto3
            dSconto4 = oOut.dSconto4 : dSconto5 = oOut.dSconto5 : dSconto6 = oOut.dSconto6
            dDaQuant = oOut.dDaQuant : dAQuant = oOut.dAquant : nPerqta = oOut.nPerqta
            dtDaData = oOut.dtDaData : dtAData = oOut.dtAData : strTipovalSconto = oOut.strTipoval
            Return bTrovato
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Older commission look-up for agent nCodage on a line: percentage dProvv, value dVprovv
    ''' (nTipoProvv 2 when the commission is a value, else 1), and a message in strError. True
    ''' when a commission row applies.
    ''' </summary>
    Public Overridable Function CercaProvv(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal nClprar As Integer, _
                                           ByVal nClpran As Integer, ByVal strTipoval As String, ByVal bConspromo As Boolean, ByVal nCodtpro As Integer, _
                                           ByVal dtDatdoc As Date, ByVal nCodage As Integer, ByVal dSconto1 As Decimal, ByVal dSconto2 As Decimal, _
                                           ByVal dSconto3 As Decimal, ByVal dSconto4 As Decimal, ByVal dSconto5 As Decimal, ByVal dSconto6 As Decimal, _
                                           ByVal dScontT1 As Decimal, ByVal dScontT2 As Decimal, ByVal dPrezzo As Decimal, ByVal strPrzNet As String, _
                                           ByVal dQuant As Decimal, ByRef dProvv As Decimal, ByRef strError As String, ByRef nTipoProvv As Integer, _
                                           ByRef dVprovv As Decimal, ByVal strTipork As String) As Boolean
        Dim oOut As New NTSCondCommerciali.OutProvv
        Try
            Dim bTrovato As Boolean = CercaProvvInterno(strDitta, strCodart, lConto, nClprar, nClpran, nCodage, dtDatdoc, oOut)
            dProvv = oOut.dProvv
            dVprovv = oOut.dVprovv
            strError = oOut.strError
            nTipoProvv = If(dVprovv <> 0, 2, 1)
            Return bTrovato
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>Converts dPrezzo, a price per primary unit, into a price per unit strUnmis, rounded to nDecimali decimals (0: those of unit prices).</summary>
    Public Overridable Function ConvertiPrezzoperUM(ByVal strDitta As String, ByVal strCodart As String, ByVal strUnmis As String, _
                                                    ByRef dPrezzo As Decimal, ByVal nDecimali As Integer) As Boolean
        Try
            Dim strErr As String = ""
            Dim dtrArt As DataRow = LeggiArtico(strDitta, strCodart)
            If dtrArt Is Nothing Then Return False
            Dim dFattore As Decimal = FattoreUM(dtrArt, strUnmis, 0, 0, 0, strErr)
            If dFattore = 0 Then Return False
            dPrezzo = ArrDbl(dPrezzo * dFattore, If(nDecimali = 0, oApp.NDecPrzUn, nDecimali))
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>True when agent nCodage has commissions from the commission tables.</summary>
    Public Overridable Function AgenteGestitoSCPR(ByVal strDitta As String, ByVal nCodage As Integer) As Boolean
        Try
            Return NTSCInt(ocldBase.OpenRecordset("SELECT COUNT(*) FROM PROVVIG WHERE codditt = @p0 AND pv_codage = @p1", strDitta, nCodage).Rows(0)(0)) > 0
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the price of the article is kept per unit strUnmis rather than per primary unit:
    ''' with prices per unit enabled, strUnmis is the unit the article keeps its prices in (ar_umpdapr
    ''' "S" second unit, "C" pack, "Q" unit by measures).
    ''' </summary>
    Public Overridable Function GestioneUMPrezzo(ByVal bGestionePrezzi As Boolean, ByVal strNomProg As String, ByVal strTipo As String, _
                                                 ByVal bAcquisti As Boolean, ByVal strCodart As String, ByVal strUnmis As String, _
                                                 ByVal strDitta As String) As Boolean
        Try
            If Not bGestionePrezzi OrElse strUnmis.Trim = "" Then Return False
            Dim dtrArt As DataRow = LeggiArtico(strDitta, strCodart)
            If dtrArt Is Nothing OrElse strUnmis = NTSCStr(dtrArt("ar_unmis")) Then Return False
            Select Case NTSCStr(dtrArt("ar_umpdapr"))
                Case "S" : Return strUnmis = NTSCStr(dtrArt("ar_unmis2"))
                Case "C" : Return strUnmis = NTSCStr(dtrArt("ar_confez2"))
                Case "Q" : Return strUnmis = NTSCStr(dtrArt("ar_um4"))
            End Select
            Return False
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>The price list of the customer, or of its destination lDestdiv when that has one.</summary>
    Public Overridable Function RitornaListinoDaAnagraDestdiv(ByVal strDitta As String, ByVal lConto As Integer, ByVal lDestdiv As Integer) As Integer
        Dim dtt As DataTable = Nothing
        If lDestdiv <> 0 AndAlso ocldBase.ValCodiceDb(lDestdiv.ToString, strDitta, "DESTDIV", "N", "", dtt, lConto.ToString) _
           AndAlso NTSCInt(dtt.Rows(0)("dd_listino")) <> 0 Then Return NTSCInt(dtt.Rows(0)("dd_listino"))
        If Not ocldBase.ValCodiceDb(lConto.ToString, strDitta, "ANAGRA", "N", "", dtt) Then Return 0
        Return NTSCInt(dtt.Rows(0)("an_listino"))
    End Function

#End Region

#Region "Unit conversions"

    ''' <summary>
    ''' How many primary units one strUnmis is for the article: 1 for the primary unit (or blank),
    ''' 1 / ar_conver for the second unit, ar_qtacon2 for the pack, the product of the measures for
    ''' the unit by measures (the line's, else the article's). 0, with strErr, for a unit the article
    ''' does not have or a factor missing.
    ''' </summary>
    Protected Overridable Function FattoreUM(ByVal dtrArt As DataRow, ByVal strUnmis As String, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, _
                                             ByVal dMisura3 As Decimal, ByRef strErr As String) As Decimal
        Dim dFattore As Decimal = 0
        If strUnmis.Trim = "" OrElse strUnmis = NTSCStr(dtrArt("ar_unmis")) Then Return 1
        If strUnmis = NTSCStr(dtrArt("ar_unmis2")) AndAlso NTSCDec(dtrArt("ar_conver")) <> 0 Then Return 1 / NTSCDec(dtrArt("ar_conver"))
        If strUnmis = NTSCStr(dtrArt("ar_confez2")) AndAlso NTSCDec(dtrArt("ar_qtacon2")) <> 0 Then Return NTSCDec(dtrArt("ar_qtacon2"))
        If strUnmis = NTSCStr(dtrArt("ar_um4")) Then
            If dMisura1 = 0 AndAlso dMisura2 = 0 AndAlso dMisura3 = 0 Then
                dMisura1 = NTSCDec(dtrArt("ar_misura1")) : dMisura2 = NTSCDec(dtrArt("ar_misura2")) : dMisura3 = NTSCDec(dtrArt("ar_misura3"))
            End If
            For Each dMisura As Decimal In New Decimal() {dMisura1, dMisura2, dMisura3}
                If dMisura <> 0 Then dFattore = If(dFattore = 0, dMisura, dFattore * dMisura)
            Next
            If dFattore <> 0 Then Return dFattore
        End If
        strErr = oApp.Tr(Me, 0, "Conversione nell'unità di misura |" & strUnmis & "| non prevista per l'articolo |" & NTSCStr(dtrArt("ar_codart")) & "|")
        Return 0
    End Function

    ''' <summary>The article row for a conversion, with the unit data the caller gives in place of the article's ("." and -1: the article's).</summary>
    Protected Overridable Function ArticoloPerConversione(ByVal strDitta As String, ByVal strCodart As String, ByVal strUnmisArt As String, ByVal strUnmis2Art As String, _
                                                          ByVal dConverArt As Decimal, ByVal strConfez2Art As String, ByVal dQtacon2Art As Decimal, _
                                                          ByVal strUm4Art As String) As DataRow
        Dim dtrArt As DataRow = LeggiArtico(strDitta, strCodart)
        If dtrArt Is Nothing Then Return Nothing
        If strUnmisArt <> "." Then dtrArt("ar_unmis") = strUnmisArt
        If strUnmis2Art <> "." Then dtrArt("ar_unmis2") = strUnmis2Art
        If dConverArt <> -1 Then dtrArt("ar_conver") = dConverArt
        If strConfez2Art <> "." Then dtrArt("ar_confez2") = strConfez2Art
        If dQtacon2Art <> -1 Then dtrArt("ar_qtacon2") = dQtacon2Art
        If strUm4Art <> "." Then dtrArt("ar_um4") = strUm4Art
        Return dtrArt
    End Function

    ''' <summary>
    ''' Converts dQuant in the primary unit strUmp into dColli in unit strUnmis (with the line's
    ''' measures), rounded to nDecimali; strErr receives a warning. The last seven arguments give
    ''' the article's unit data instead of reading it: "." for a text and -1 for a number mean
    ''' "read it from the article".
    ''' </summary>
    Public Overridable Function ConvQuantUM(ByVal strDitta As String, ByVal strCodart As String, ByVal strUmp As String, ByVal dQuant As Decimal, _
                                            ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal strUnmis As String, _
                                            ByRef dColli As Decimal, ByRef strErr As String, ByVal nDecimali As Integer, _
                                            ByVal strUnmisArt As String, ByVal strUnmis2Art As String, ByVal dConverArt As Decimal, _
                                            ByVal strConfez2Art As String, ByVal dQtacon2Art As Decimal, ByVal strUm4Art As String, _
                                            ByVal strMisuraArt As String) As Boolean
        Try
            strErr = ""
            Dim dtrArt As DataRow = ArticoloPerConversione(strDitta, strCodart, strUnmisArt, strUnmis2Art, dConverArt, strConfez2Art, dQtacon2Art, strUm4Art)
            If dtrArt Is Nothing Then Return False
            Dim dFattore As Decimal = FattoreUM(dtrArt, strUnmis, dMisura1, dMisura2, dMisura3, strErr)
            If dFattore = 0 Then Return False
            dColli = ArrDbl(dQuant / dFattore, nDecimali)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts dColli in unit strUnmis (with the line's measures) into dQuant in the primary
    ''' unit, rounded to nDecimali; bConvertita tells whether a conversion took place (a unit
    ''' other than the primary one) and strErr receives a warning. The last seven arguments are as
    ''' in ConvQuantUM.
    ''' </summary>
    Public Overridable Function ConvQuantUMP(ByVal strDitta As String, ByVal strCodart As String, ByVal strUnmis As String, ByVal dColli As Decimal, _
                                             ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, _
                                             ByRef dQuant As Decimal, ByRef bConvertita As Boolean, ByRef strErr As String, ByVal nDecimali As Integer, _
                                             ByVal strUnmisArt As String, ByVal strUnmis2Art As String, ByVal dConverArt As Decimal, _
                                             ByVal strConfez2Art As String, ByVal dQtacon2Art As Decimal, ByVal strUm4Art As String, _
                                             ByVal strMisuraArt As String) As Boolean
        Try
            strErr = ""
            bConvertita = False
            Dim dtrArt As DataRow = ArticoloPerConversione(strDitta, strCodart, strUnmisArt, strUnmis2Art, dConverArt, strConfez2Art, dQtacon2Art, strUm4Art)
            If dtrArt Is Nothing Then Return False
            Dim dFattore As Decimal = FattoreUM(dtrArt, strUnmis, dMisura1, dMisura2, dMisura3, strErr)
            If dFattore = 0 Then Return False
            dQuant = ArrDbl(dColli * dFattore, nDecimali)
            bConvertita = strUnmis.Trim <> "" AndAlso strUnmis <> NTSCStr(dtrArt("ar_unmis"))
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts dQuant in the primary unit into dMassaUm2, the quantity in the supplementary unit
    ''' of the article's Intrastat nomenclature (TARIC ta_um2); 0 when it has none or the article
    ''' cannot be converted into it.
    ''' </summary>
    Public Overridable Function ConvQuantUMIntra2(ByVal strDitta As String, ByVal strCodart As String, ByVal strUmp As String, ByVal dQuant As Decimal, _
                                                  ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, _
                                                  ByRef dMassaUm2 As Decimal, ByVal nDecimali As Integer) As Boolean
        Try
            dMassaUm2 = 0
            Dim dtrArt As DataRow = LeggiArtico(strDitta, strCodart)
            Dim dtt As DataTable = Nothing
            If dtrArt Is Nothing OrElse Not ocldBase.ValCodiceDb(NTSCStr(dtrArt("ar_codnomc")), strDitta, "TARIC", "S", "", dtt) Then Return True
            If NTSCStr(dtt.Rows(0)("ta_um2")).Trim = "" Then Return True
            Dim strErr As String = ""
            Dim dFattore As Decimal = FattoreUM(dtrArt, NTSCStr(dtt.Rows(0)("ta_um2")), dMisura1, dMisura2, dMisura3, strErr)
            If dFattore <> 0 Then dMassaUm2 = ArrDbl(dQuant / dFattore, nDecimali)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

#End Region

#Region "Article look-ups and lots"

    ''' <summary>
    ''' Decodes an EAN128 (GS1-128) barcode into dttDatiBarcode, one row (tipo, valore) per element
    ''' found: Articolo and UnitaMisura (from the barcode of the GTIN, AI 01/02), Lotto (10),
    ''' DataProduzione (11), DataScadenza (15/17), Matricola (21), Quantita (30, 310n) and Colli
    ''' (37). The raw scan strBarcode (with its GS separators) is read when given, else strIn; the
    ''' human-readable form with the AIs in brackets is read too. False when the code is not EAN128.
    ''' </summary>
    Public Overridable Function TrascodificaBarcodeEan128(ByVal strDitta As String, ByVal strNomProg As String, ByVal strIn As String, _
                                                          ByVal strBarcode As String, ByRef dttDatiBarcode As DataTable) As Boolean
        Dim chrGS As Char = ChrW(29)
        Try
            dttDatiBarcode = New DataTable
            dttDatiBarcode.Columns.Add("tipo", GetType(String))
            dttDatiBarcode.Columns.Add("valore", GetType(String))
            Dim strCod As String = If(NTSCStr(strBarcode).Trim <> "", strBarcode, NTSCStr(strIn)).Trim
            If strCod.StartsWith("]C1") Then strCod = strCod.Substring(3)
            If strCod.StartsWith("(") Then strCod = strCod.Replace("("c, chrGS).Replace(")", "")
            strCod = strCod.TrimStart(chrGS)
            If Not (strCod.StartsWith("01") OrElse strCod.StartsWith("02")) Then Return False
            Dim nPos As Integer = 0
            Do While nPos < strCod.Length
                If strCod(nPos) = chrGS Then
                    nPos += 1
                    Continue Do
                End If
                If nPos + 2 > strCod.Length Then Return False
                Dim strAI As String = strCod.Substring(nPos, 2)
                Dim nLung As Integer = 0
                Dim strTipo As String
                Select Case strAI
                    Case "01", "02" : strTipo = "Articolo" : nLung = 14
                    Case "11" : strTipo = "DataProduzione" : nLung = 6
                    Case "15", "17" : strTipo = "DataScadenza" : nLung = 6
                    Case "10" : strTipo = "Lotto"
                    Case "21" : strTipo = "Matricola"
                    Case "30" : strTipo = "Quantita"
                    Case "37" : strTipo = "Colli"
                    Case "31"
                        If nPos + 4 > strCod.Length OrElse strCod.Substring(nPos, 3) <> "310" Then Return False
                        strAI = strCod.Substring(nPos, 4)
                        strTipo = "Quantita" : nLung = 6
                    Case Else
                        Return False
                End Select
                nPos += strAI.Length
                Dim strValore As String
                If nLung > 0 Then
                    If nPos + nLung > strCod.Length Then Return False
                    strValore = strCod.Substring(nPos, nLung)
                Else
                    Dim nFine As Integer = strCod.IndexOf(chrGS, nPos)
                    strValore = If(nFine < 0, strCod.Substring(nPos), strCod.Substring(nPos, nFine - nPos))
                End If
                nPos += strValore.Length
                Select Case strTipo
                    Case "Articolo"
                        Dim dtt As DataTable = ocldBase.OpenRecordset("SELECT bc_codart, bc_unmis FROM BARCODE WHERE codditt = @p0 AND bc_code IN (@p1, @p2)", _
                                                                      strDitta, strValore, strValore.Substring(1))
                        If dtt.Rows.Count = 0 Then
                            strValore = ""
                        Else
                            strValore = NTSCStr(dtt.Rows(0)("bc_codart"))
                            If NTSCStr(dtt.Rows(0)("bc_unmis")).Trim <> "" Then dttDatiBarcode.Rows.Add("UnitaMisura", NTSCStr(dtt.Rows(0)("bc_unmis")))
                        End If
                    Case "DataProduzione", "DataScadenza"
                        strValore = New Date(2000 + CInt(strValore.Substring(0, 2)), CInt(strValore.Substring(2, 2)), _
                                             Math.Max(1, CInt(strValore.Substring(4, 2)))).ToString("yyyy-MM-dd")
                    Case "Quantita"
                        If strAI.Length = 4 Then strValore = (CDec(strValore) / CDec(Math.Pow(10, CInt(strAI.Substring(3))))).ToString(Globalization.CultureInfo.InvariantCulture)
                End Select
                dttDatiBarcode.Rows.Add(strTipo, strValore)
            Loop
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>The article code linked to the customer/supplier article code strCodarfo of account lConto, or of any account ("" when none).</summary>
    Public Overridable Function TrovaCodartDaCodarfo(ByVal strCodarfo As String, ByVal lConto As Integer, ByVal strDitta As String, _
                                                     ByVal strTctaglia As String) As String
        Try
            Dim dtt As DataTable = ocldBase.OpenRecordset("SELECT caf_codart FROM CODARFO WHERE codditt = @p0 AND caf_codarfo = @p1 AND caf_conto IN (0, @p2)" & _
                                                          " ORDER BY caf_conto DESC", strDitta, strCodarfo, lConto)
            If dtt.Rows.Count = 0 Then Return ""
            Return NTSCStr(dtt.Rows(0)(0))
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return ""
        End Try
    End Function

    ''' <summary>Description, internal description and notes of the article in language nLingua; True when found.</summary>
    Public Overridable Function TrovaCodartDescrLingua(ByVal strDitta As String, ByVal strCodart As String, ByVal nLingua As Integer, _
                                                       ByRef strDescr As String, ByRef strDesint As String, ByRef strNote As String) As Boolean
        Try
            Dim dtt As DataTable = ocldBase.OpenRecordset("SELECT al_descr, al_desint, al_note FROM ARTLING WHERE codditt = @p0 AND al_codart = @p1 AND al_codling = @p2", _
                                                          strDitta, strCodart, nLingua)
            If dtt.Rows.Count = 0 Then Return False
            strDescr = NTSCStr(dtt.Rows(0)("al_descr"))
            strDesint = NTSCStr(dtt.Rows(0)("al_desint"))
            strNote = NTSCStr(dtt.Rows(0)("al_note"))
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>The location of the article in warehouse nMagaz ("" when none).</summary>
    Public Overridable Function TrovaUbicazionePerMagazzino(ByVal strDitta As String, ByVal strCodart As String, ByVal nMagaz As Integer) As String
        Try
            Dim dtt As DataTable = ocldBase.OpenRecordset("SELECT am_ubicaz FROM ARTMAGA WHERE codditt = @p0 AND am_codart = @p1 AND am_magaz = @p2" & _
                                                          " AND TRIM(am_ubicaz) <> '' ORDER BY am_fase", strDitta, strCodart, nMagaz)
            If dtt.Rows.Count = 0 Then Return ""
            Return NTSCStr(dtt.Rows(0)(0))
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Creates, when missing, the lot strLottox of the article with its dates and the country of
    ''' the customer; strMsg tells of the lot created. A numeric lot keeps its number and is written
    ''' as 9 digits (strLottox comes back so); any other gets the number after the article's last.
    ''' </summary>
    Public Overridable Function CreaAnalottiDaLottox(ByVal strDitta As String, ByVal strCodart As String, ByVal strDatdoc As String, _
                                                     ByRef strLottox As String, ByVal strStato As String, ByVal lConto As Integer, _
                                                     ByRef strMsg As String, ByVal strDatprod As String, ByVal strDatscad As String) As Boolean
        Try
            strMsg = ""
            Dim lLotto As Integer = 0
            If strLottox.Trim.Length <= 9 AndAlso strLottox.Trim <> "" AndAlso strLottox.Trim.All(AddressOf Char.IsDigit) Then
                lLotto = CInt(strLottox.Trim)
                strLottox = lLotto.ToString("000000000")
            End If
            Dim dtt As DataTable = Nothing
            If ocldBase.ValCodiceDb(strLottox, strDitta, "ANALOTTIX", "S", "", dtt, strCodart) Then Return True
            If lLotto = 0 Then lLotto = NTSCInt(ocldBase.OpenRecordset("SELECT MAX(alo_lotto) FROM ANALOTTI WHERE codditt = @p0 AND alo_codart = @p1", _
                                                                       strDitta, strCodart).Rows(0)(0)) + 1
            ocldBase.Execute("INSERT INTO ANALOTTI (codditt, alo_codart, alo_lotto, alo_lottox, alo_stato, alo_dtprod, alo_dtscad) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", _
                             strDitta, strCodart, lLotto, strLottox, strStato, DataDb(If(strDatprod.Trim = "", NTSCDate(strDatdoc), NTSCDate(strDatprod))), _
                             If(strDatscad.Trim = "", "2099-12-31 00:00:00", DataDb(NTSCDate(strDatscad))))
            strMsg = oApp.Tr(Me, 0, "Creato il lotto |" & strLottox & "| dell'articolo |" & strCodart & "|")
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The lots to take the line's quantity from, in dttLotti (alo_lotto, lp_esist): those with
    ''' stock in the warehouse, less what the lines of dttCorpo already take from them, by
    ''' production date ("F", the default), expiry ("S") or latest first ("L").
    ''' </summary>
    Public Overridable Function ScaricaLottox_CercaLotti(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, _
                                                         ByVal lConto As Integer, ByVal strTipscarlotx As String, ByVal strDatdoc As String, _
                                                         ByVal nMagaz As Integer, ByVal dQuant As Decimal, ByVal strTipork As String, _
                                                         ByVal nTipobf As Integer, ByVal nCausale As Integer, ByVal dttCorpo As DataTable, _
                                                         ByRef dttLotti As DataTable) As Boolean
        Try
            Dim strOrdine As String = "a.alo_dtprod, a.alo_lotto"
            If strTipscarlotx = "S" Then strOrdine = "a.alo_dtscad, a.alo_lotto"
            If strTipscarlotx = "L" Then strOrdine = "a.alo_dtprod DESC, a.alo_lotto DESC"
            dttLotti = ocldBase.OpenRecordset("SELECT a.alo_lotto, p.lp_esist FROM LOTTIPRO p INNER JOIN ANALOTTI a ON a.codditt = p.codditt AND a.alo_codart = p.lp_codart" & _
                                              " AND a.alo_lotto = p.lp_lotto WHERE p.codditt = @p0 AND p.lp_codart = @p1 AND p.lp_magaz = @p2 AND p.lp_fase = @p3" & _
                                              " AND p.lp_esist > 0 ORDER BY " & strOrdine, strDitta, strCodart, nMagaz, nFase)
            For Each dtr As DataRow In dttLotti.Rows
                If dttCorpo Is Nothing Then Exit For
                Dim oImpegnato As Object = dttCorpo.Compute("SUM(ec_quant)", "ec_codart = " & CStrSQL(strCodart) & " AND ec_lotto = " & NTSCInt(dtr("alo_lotto")))
                dtr("lp_esist") = NTSCDec(dtr("lp_esist")) - NTSCDec(oImpegnato)
            Next
            For Each dtr As DataRow In dttLotti.Select("lp_esist <= 0")
                dtr.Delete()
            Next
            dttLotti.AcceptChanges()
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

#End Region

#Region "Promotions"

    ''' <summary>
    ''' Loads the promotions valid for the customer, store and date/time into dttPromo, and their
    ''' gifts into dsPromoOmaggi (table OMAGGI: pm_codrepr, pm_codart, pm_quant).
    ''' </summary>
    Public Overridable Function CaricaPromozioni(ByVal strDitta As String, ByVal strNomProg As String, ByVal lConto As Integer, _
                                                 ByVal lCoddest As Integer, ByVal dtDatpromo As Date, ByVal dOrpromo As Decimal, _
                                                 ByVal lBlocchi() As Integer, ByVal nCodrere As Integer, ByVal nCodstab As Integer, _
                                                 ByVal lCausaleScontiPiede As Integer, ByRef dttPromo As DataTable, _
                                                 ByRef dsPromoOmaggi As DataSet) As Boolean
        Try
            Const strFiltro As String = " WHERE codditt = @p0 AND tb_dtinizio <= @p1 AND tb_dtfine >= @p1 AND tb_codstab IN (0, @p2) AND tb_conto IN (0, @p3)"
            dttPromo = ocldBase.OpenRecordset("SELECT * FROM TABREPR" & strFiltro & " ORDER BY tb_codrepr", strDitta, DataDb(dtDatpromo), nCodstab, lConto)
            dsPromoOmaggi = New DataSet
            Dim dttOmaggi As DataTable = ocldBase.OpenRecordset("SELECT * FROM PROMOMAG WHERE codditt = @p0 AND pm_codrepr IN (SELECT tb_codrepr FROM TABREPR" & _
                                                                strFiltro & ")", strDitta, DataDb(dtDatpromo), nCodstab, lConto)
            dttOmaggi.TableName = "OMAGGI"
            dsPromoOmaggi.Tables.Add(dttOmaggi)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>True when the line is a sale the promotion applies to (its article, group, subgroup and family).</summary>
    Protected Overridable Function RigaInPromozione(ByVal dtrPromo As DataRow, ByVal dtrEc As DataRow) As Boolean
        If dtrEc.RowState = DataRowState.Deleted OrElse NTSCStr(dtrEc("ec_tiporiga")) = "S" OrElse NTSCStr(dtrEc("ec_stasino")) <> "S" _
           OrElse NTSCStr(dtrEc("xxo_gift")) <> "N" OrElse NTSCStr(dtrEc("xxo_reso")) = "R" OrElse NTSCStr(dtrEc("xxo_reso")) = "D" Then Return False
        If NTSCStr(dtrPromo("tb_fltutti")) <> "S" AndAlso NTSCStr(dtrPromo("tb_codart")) <> NTSCStr(dtrEc("ec_codart")) Then Return False
        If NTSCInt(dtrPromo("tb_gruppo")) <> 0 AndAlso NTSCInt(dtrPromo("tb_gruppo")) <> NTSCInt(dtrEc("xxo_gruppo")) Then Return False
        If NTSCInt(dtrPromo("tb_sotgru")) <> 0 AndAlso NTSCInt(dtrPromo("tb_sotgru")) <> NTSCInt(dtrEc("xxo_sotgru")) Then Return False
        Return NTSCStr(dtrPromo("tb_codcfam")).Trim = "" OrElse NTSCStr(dtrPromo("tb_codcfam")) = NTSCStr(dtrEc("ec_codcfam"))
    End Function

    ''' <summary>Removes from the lines of oPromo what the promotions applied earlier: their gift lines, discounts and links.</summary>
    Public Overridable Function AnnullaPromozioni(ByVal oPromo As NTSPromozioni) As Boolean
        Try
            For Each dtrEc As DataRow In oPromo.dttEc.Select("")
                If NTSCStr(dtrEc("ec_tiporiga")) = "S" Then
                    dtrEc.Delete()
                ElseIf NTSCInt(dtrEc("ec_codrepr1")) <> 0 Then
                    dtrEc("ec_scontp") = 0
                    For i As Integer = 1 To 6
                        dtrEc("ec_codrepr" & i) = 0
                    Next
                End If
            Next
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>Applies the loaded percentage promotions (tb_tipopr "P") to the lines of oPromo: discount ec_scontp and link ec_codrepr1.</summary>
    Public Overridable Function CalcolaPromozioni(ByVal oPromo As NTSPromozioni) As Boolean
        Try
            For Each dtrPromo As DataRow In oPromo.dttPromo.Select("tb_tipopr = 'P'", "tb_codrepr")
                For Each dtrEc As DataRow In oPromo.dttEc.Select("")
                    If NTSCInt(dtrEc("ec_codrepr1")) = 0 AndAlso RigaInPromozione(dtrPromo, dtrEc) Then
                        dtrEc("ec_scontp") = NTSCDec(dtrPromo("tb_perc"))
                        dtrEc("ec_codrepr1") = NTSCInt(dtrPromo("tb_codrepr"))
                    End If
                Next
            Next
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works out the gifts the lines of oPromo are entitled to, into its dttOmaggi (om_codrepr,
    ''' om_codart, om_quant, om_sel): for each gift promotion (tb_tipopr "O"), the gifts of
    ''' OMAGGI for every tb_qtamin units bought, less those already on the lines. They are
    ''' proposed selected unless Parametri.strOmaggiDesel is "S".
    ''' </summary>
    Public Overridable Function CalcolaOmaggiDaPromozioni(ByVal oPromo As NTSPromozioni) As Boolean
        Try
            With oPromo.dttOmaggi
                .Clear()
                If Not .Columns.Contains("om_codrepr") Then
                    .Columns.Add("om_codrepr", GetType(Integer))
                    .Columns.Add("om_codart", GetType(String))
                    .Columns.Add("om_quant", GetType(Decimal))
                    .Columns.Add("om_sel", GetType(String))
                End If
            End With
            If oPromo.dttPromo Is Nothing OrElse oPromo.dsPromoOmaggi Is Nothing OrElse Not oPromo.dsPromoOmaggi.Tables.Contains("OMAGGI") Then Return True
            For Each dtrPromo As DataRow In oPromo.dttPromo.Select("tb_tipopr = 'O'", "tb_codrepr")
                Dim dQuant As Decimal = 0
                For Each dtrEc As DataRow In oPromo.dttEc.Select("")
                    If RigaInPromozione(dtrPromo, dtrEc) Then dQuant += NTSCDec(dtrEc("ec_quant"))
                Next
                Dim nVolte As Integer = CInt(Decimal.Truncate(dQuant / Math.Max(NTSCDec(dtrPromo("tb_qtamin")), 1D)))
                If nVolte <= 0 Then Continue For
                For Each dtrOmaggio As DataRow In oPromo.dsPromoOmaggi.Tables("OMAGGI").Select("pm_codrepr = " & NTSCInt(dtrPromo("tb_codrepr")))
                    Dim dDato As Decimal = NTSCDec(oPromo.dttEc.Compute("SUM(ec_quant)", "ec_tiporiga = 'S' AND ec_codrepr1 = " & NTSCInt(dtrPromo("tb_codrepr")) & _
                                                                        " AND ec_codart = " & CStrSQL(dtrOmaggio("pm_codart"))))
                    Dim dDovuto As Decimal = NTSCDec(dtrOmaggio("pm_quant")) * nVolte - dDato
                    If dDovuto > 0 Then oPromo.dttOmaggi.Rows.Add(NTSCInt(dtrPromo("tb_codrepr")), NTSCStr(dtrOmaggio("pm_codart")), dDovuto, _
                                                                  If(oPromo.Parametri.strOmaggiDesel = "S", "N", "S"))
                Next
            Next
            oPromo.dttOmaggi.AcceptChanges()
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds the selected gift articles of oPromo's dttOmaggi to its lines, as promotion lines
    ''' (ec_tiporiga "S") with the gift print state Parametri.strStampaRigaOmaggi and, when set, the
    ''' VAT code Parametri.lCodivaOmaggi; the gifts added leave dttOmaggi.
    ''' </summary>
    Public Overridable Function AggiungiArticoliOmaggio(ByVal oPromo As NTSPromozioni) As Boolean
        Try
            If oPromo.dttOmaggi Is Nothing OrElse Not oPromo.dttOmaggi.Columns.Contains("om_sel") Then Return True
            For Each dtrOmaggio As DataRow In oPromo.dttOmaggi.Select("om_sel = 'S' AND om_quant > 0")
                Dim dtrEc As DataRow = oPromo.dttEc.NewRow
                oPromo.dttEc.Rows.Add(dtrEc)
                dtrEc("codditt") = "."
                dtrEc("codditt") = oPromo.Parametri.strDitta
                dtrEc("ec_codart") = NTSCStr(dtrOmaggio("om_codart"))
                If dtrEc.RowState = DataRowState.Detached OrElse NTSCStr(dtrEc("ec_codart")) = "" Then Continue For
                dtrEc("ec_quant") = NTSCDec(dtrOmaggio("om_quant"))
                dtrEc("ec_tiporiga") = "S"
                dtrEc("ec_codrepr1") = NTSCInt(dtrOmaggio("om_codrepr"))
                dtrEc("ec_stasino") = oPromo.Parametri.strStampaRigaOmaggi
                If oPromo.Parametri.lCodivaOmaggi <> 0 Then dtrEc("ec_codiva") = oPromo.Parametri.lCodivaOmaggi
                dtrOmaggio.Delete()
            Next
            oPromo.dttOmaggi.AcceptChanges()
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

#End Region

End Class
