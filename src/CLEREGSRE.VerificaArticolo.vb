' Partial class that derives from CLERECORE and adds retail-document helpers. It computes
' commission values on a body row and fills defaults for a new body row from the header row at
' dttEt.Rows(0). It loads sales and purchase personalization parameters into member fields, tells
' whether the header causal uses a second warehouse, and resolves a scanned code to an article
' through a chain of lookups. The header row must be loaded before the row methods run, and the
' bReso, bDifetto and bInCalcoloPromo flags choose which defaults a new row gets. In every method
' an exception is rethrown as NTSException when GestErrorCallThrow is true; otherwise it is raised
' as a remote event, and functions then return False.
Imports System
Imports System.Reflection
Imports System.Data.SqlClient
Imports System.Collections
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Resources


Imports SytaVan.CLN__STD
Imports SytaVan.CLU_STRINGSTOOLS
Imports SytaVan.CLNORMTABLE
Imports SytaVan.COSTANTI_QUANTITA
Imports SytaVan.CLDBUFFERMANAGER

Partial Public Class CLEREGSRE
  Inherits CLERECORE

#Region "Variabili membro per SRC"

  ' Parametri Retail Vendite

  ' Parametri Retail Acquisti

  ' Intercettazione codici a barre

#End Region

#Region "Metodi per SRC"

  ''' <summary>
  ''' Fills both commission values of the row, each rounded to the decimals that TrovaNdec(0) gives.
  ''' </summary>
  Public Overridable Function CalcolaValoreProvvRiga(ByRef dtrEC As DataRow) As Boolean
    Try

      ' With ec_flstat "S", commission is quantity times the per-unit amount: 3 pieces at 1.50
      ' give 4.50.
      If dtrEC.Item("ec_flstat").ToString = "S" Then ' Per valorizzare le provvigioni il segno della riga e' positivo!
        dtrEC.Item("ec_vprovv") = ArrDbl((NTSCDec(dtrEC.Item("ec_quant")) * NTSCDec(dtrEC.Item("ec_provv"))), oCldGsre.TrovaNdec(0))
        dtrEC.Item("ec_vprovv2") = ArrDbl((NTSCDec(dtrEC.Item("ec_quant")) * NTSCDec(dtrEC.Item("ec_provv2"))), oCldGsre.TrovaNdec(0))
      Else
        ' Provvigioni validate con scontrino incassato
        dtrEC.Item("ec_vprovv") = ArrDbl(((NTSCDec(dtrEC.Item("ec_valore")) * 100) / (100 - NTSCDec(dttEt.Rows(0).Item("et_scopag")))) * NTSCDec(dtrEC.Item("ec_provv")) / 100, oCldGsre.TrovaNdec(0))
        ' Otherwise ec_provv is a percentage of the row value grossed up by the header payment
        ' discount. For example, value 90 with et_scopag 10 gives 90*100/90 = 100, and a
        ' commission of 5 then yields 5. When et_scopag is 100 the divisor is zero, the Decimal
        ' division throws, and control goes to the catch.
        dtrEC.Item("ec_vprovv2") = ArrDbl(((NTSCDec(dtrEC.Item("ec_valore")) * 100) / (100 - NTSCDec(dttEt.Rows(0).Item("et_scopag")))) * NTSCDec(dtrEC.Item("ec_provv2")) / 100, oCldGsre.TrovaNdec(0))
      End If
      Return True

    Catch Err As Exception

      ' Common error pattern: rethrow when the caller asked for it, otherwise notify through a
      ' remote event.
      If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))

      ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
    End Try
  End Function

  ''' <summary>
  ''' Handler for a new body row. It resets the per-row quantity state and the article buffer so
  ''' that data from the previous row is not reused. It numbers the row one above the highest
  ''' ec_riga in dttEc and copies keys, dates, cost centre, order and division from the header.
  ''' </summary>
  Public Overridable Sub CorpoOnAddNewRow(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
    Dim dttDefault As New DataTable
    Dim bOk As Boolean
    Try

      bQtaResoDifetto = False
      nPrperqta = 0
      nScperqta = 0

      ' pulisco il buffer articoli
      dttArti.Clear()


      ' Carica automaticamente certi campi
      e.Row("ec_riga") = NTSCInt(dttEc.Compute("MAX(ec_riga)", "")) + 1
      e.Row("codditt") = strDittaCorrente
      e.Row("ec_numcom") = dttEt.Rows(0).Item("et_numcom")
      e.Row("ec_tipork") = dttEt.Rows(0).Item("et_tipork")
      e.Row("ec_anno") = dttEt.Rows(0).Item("et_anno")
      e.Row("ec_serie") = dttEt.Rows(0).Item("et_serie")
      e.Row("ec_numcom") = dttEt.Rows(0).Item("et_numcom")
      e.Row("ec_codiva") = dttEt.Rows(0).Item("et_codese")

      ' Rows generated during promotion calculation skip the return, defect and gift defaults.
      If Not bInCalcoloPromo Then

        If bReso Then
          ' For a return, the causal comes from the RetailDefResoCaum personalization, the
          ' warehouse from the department row, and the marker is "R". If the read fails, the
          ' causal is left for the fallback below.
          bOk = LeggiPers("RetailDefResoCaum", dttDefault) ' LEGGI CAUSALE DI DEFAULT RESO
          If bOk Then e.Row("ec_causale") = dttDefault.Rows(0).Item("val")
          e.Row("ec_magaz") = dttReparto.Rows(0).Item("tb_codmagr")
          e.Row("xxo_reso") = "R"

        ElseIf bDifetto Then
          bOk = LeggiPers("RetailDefDifeCaum", dttDefault) ' LEGGI CAUSALE DI DEFAULT DIFETTO
          If bOk Then e.Row("ec_causale") = dttDefault.Rows(0).Item("val")
          e.Row("ec_magaz") = dttReparto.Rows(0).Item("tb_codmagd")
          e.Row("xxo_reso") = "D"

        Else ' BUONO OMAGGIO
          ' Gift voucher: only a non-empty strOmaggio is written into ec_stasino.
          If strOmaggio <> "" Then e.Row("ec_stasino") = strOmaggio
        End If

      End If

      ' Must follow the branches above. A causal or warehouse that is still zero, either because
      ' no branch set it or because a branch set zero, falls back to the header value.
      If NTSCInt(e.Row("ec_causale")) = 0 Then e.Row("ec_causale") = dttEt.Rows(0).Item("et_causale")
      If NTSCInt(e.Row("ec_magaz")) = 0 Then e.Row("ec_magaz") = dttEt.Rows(0).Item("et_magaz")

      ' ec_datcons is filled only when dttEc carries that column.
      If dttEc.Columns.Contains("ec_datcons") Then e.Row("ec_datcons") = dttEt.Rows(0).Item("et_datcons")

      e.Row("ec_magaz2") = dttEt.Rows(0).Item("et_magaz2")
      e.Row("ec_controp") = dttEt.Rows(0).Item("et_controp")

      e.Row("ec_codcena") = dttEt.Rows(0).Item("et_codcena")
      e.Row("xxo_codcena") = dttEt.Rows(0).Item("xx_codcena")

      e.Row("ec_commeca") = dttEt.Rows(0).Item("et_commeca")
      e.Row("xxo_commeca") = dttEt.Rows(0).Item("xx_commeca")

      e.Row("ec_subcommeca") = dttEt.Rows(0).Item("et_subcommeca")

      ' Start and end date both take the header document date.
      e.Row("ec_datini") = NTSCDate(dttEt.Rows(0).Item("et_datcom"))
      e.Row("ec_datfin") = NTSCDate(dttEt.Rows(0).Item("et_datcom"))

      e.Row("ec_coddivi") = dttEt.Rows(0).Item("et_coddivi")
      e.Row("xxo_coddivi") = dttEt.Rows(0).Item("xx_coddivi")


    Catch Err As Exception

      If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))

      ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
    End Try
  End Sub

#End Region

#Region "PEVE/PEAC"

  ''' <summary>
  ''' Reads the sales and purchase personalization tables and copies their first row into member
  ''' fields. If the sales table is empty, it shows a message and returns False before any purchase
  ''' field is set. If only the purchase table is empty, the sales fields are already loaded but the
  ''' result is still False.
  ''' </summary>
  Public Overridable Function LeggePevePeac() As Boolean
    Dim dttPeve As New DataTable, dttPeac As New DataTable
    Try

      If Not oCldGsre.GetPevePeac(dttPeve, dttPeac) Then Return False

      If dttPeve.Rows.Count = 0 Then
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129413126735950334, _
                                          "Tabella 'Personalizzazione Vendite' non compilata. Impostarla prima di proseguire")))
        Return False
      End If

      ' Parametri Retail Vendite
      nPeveIva15 = NTSCInt(dttPeve.Rows(0).Item("tb_iva15"))
      nPeveIvaInc = NTSCInt(dttPeve.Rows(0).Item("tb_ivainc"))
      nPeveIvaInc2 = NTSCInt(dttPeve.Rows(0).Item("tb_ivainc2"))
      nPeveIvaInc3 = NTSCInt(dttPeve.Rows(0).Item("tb_ivainc3"))

      ' Dates are stored as short-date strings in the current culture.
      strPeveIvaInc3Fine = NTSCDate(dttPeve.Rows(0).Item("tb_datfinivainc3")).ToShortDateString
      strPeveIvaInc2Fine = NTSCDate(dttPeve.Rows(0).Item("tb_datfinivainc2")).ToShortDateString

      nPeveTipobf = NTSCInt(dttPeve.Rows(0).Item("tb_vtipobf"))
      lPeveContro = NTSCInt(dttPeve.Rows(0).Item("tb_vcontro"))
      nPeveMagazz = NTSCInt(dttPeve.Rows(0).Item("tb_vmagazz"))
      nPeveCaumag = NTSCInt(dttPeve.Rows(0).Item("tb_vcaumag"))
      nPeveListin = NTSCInt(dttPeve.Rows(0).Item("tb_vlistin"))
      strPeveScorpo = dttPeve.Rows(0).Item("tb_vscorpo").ToString
      nPeveCautra = NTSCInt(dttPeve.Rows(0).Item("tb_vcautra"))
      strPeveAcurad = dttPeve.Rows(0).Item("tb_vacurad").ToString
      strPeveDatora = dttPeve.Rows(0).Item("tb_vdatora").ToString
      lConclpriv = NTSCInt(dttPeve.Rows(0).Item("tb_conclpriv"))

      If dttPeac.Rows.Count = 0 Then
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222101250000, _
                                          "Tabella 'Personalizzazione Acquisti' non compilata. Impostarla prima di proseguire")))
        Return False
      End If

      ' Parametri Retail Acquisti
      nPeacIva15 = NTSCInt(dttPeac.Rows(0).Item("tb_aiva15"))
      nPeacIvainc = NTSCInt(dttPeac.Rows(0).Item("tb_aivainc"))
      nPeacTipobf = NTSCInt(dttPeac.Rows(0).Item("tb_atipobf"))
      lPeacContro = NTSCInt(dttPeac.Rows(0).Item("tb_acontro"))
      nPeacMagazz = NTSCInt(dttPeac.Rows(0).Item("tb_amagazz"))
      nPeacCaumag = NTSCInt(dttPeac.Rows(0).Item("tb_acaumag"))
      nPeacListin = NTSCInt(dttPeac.Rows(0).Item("tb_alistin"))
      nPeacListinCStd = NTSCInt(dttPeac.Rows(0).Item("tb_listcstd"))
      nPeacScapro = NTSCInt(dttPeac.Rows(0).Item("tb_causcapro"))
      strPeacScorpo = dttPeac.Rows(0).Item("tb_ascorpo").ToString

      Return True

    Catch Err As Exception

      If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))

      ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
      Return False
    End Try
  End Function

#End Region

#Region "Magazzino Secondario"

  ''' <summary>
  ''' Sets f2Mag to True when the header causal has tb_causec greater than zero. With causal zero or
  ''' not found, f2Mag is left as the caller passed it, and the function still returns True.
  ''' </summary>
  Public Overridable Function MagazSecondario(ByRef dtrT As DataRow, ByRef f2Mag As Boolean) As Boolean
    Dim dttC As New DataTable
    Try

      If NTSCInt(dtrT.Item("et_causale")) <> 0 Then
        If oCldGsre.ValCodiceDb(NTSCStr(dtrT.Item("et_causale")), strDittaCorrente, "TABCAUM", "N", "", dttC, "", "", "") Then
          f2Mag = NTSCInt(dttC.Rows(0).Item("tb_causec")) > 0
        End If
      End If

      Return True

    Catch Err As Exception

      If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))

      ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
    End Try
  End Function


#End Region

#Region "Verifica Codice Articolo"

  Public Overridable Function VerificaArticolo(ByVal strArt As String, ByRef dttArtOut As DataTable, ByRef dttOutBarcode As DataTable, ByRef dttOutUdC As DataTable) As Boolean
    Try
      ' Passes Nothing for the peso/valore table, so that lookup still runs but its parameters and
      ' added columns are not returned.
      Return VerificaArticolo(strArt, dttArtOut, dttOutBarcode, Nothing, dttOutUdC)

    Catch Err As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))

      ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
    End Try
  End Function

  ''' <summary>
  ''' Validazione codice articolo tramite codici a barre, barcode peso/valore, UdC,
  ''' codici articolo fornitore e codici EAN128
  ''' </summary>
  Public Overridable Function VerificaArticolo(ByVal strArt As String, ByRef dttArtOut As DataTable, _
                                               ByRef dttOutBarcode As DataTable, ByRef dttOutBCPesoVal As DataTable, ByRef dttOutUdC As DataTable) As Boolean
    ' Lookup order: barcode, then peso/valore barcode, then UdC only when bModRME is set. Whatever
    ' code is found, or the raw input if none, is validated. If validation fails, supplier article
    ' codes and then EAN128 are tried.
    Dim dPeso As Decimal, dValore As Decimal

    Try

      Dim oRetCustom As Object = Nothing
      Dim ArrCdm As New ArrayList(New Object() {strArt, dttArtOut, dttOutBarcode, dttOutBCPesoVal, dttOutUdC})
      ' When a custom class handles this method, its by-ref tables are copied back from the
      ' argument list and its result is returned; none of the standard lookup runs.
      If CheckInvokeCustomFunction(Me.CustomClass, Me, MethodInfo.GetCurrentMethod, ArrCdm, oRetCustom) Then
        dttArtOut = ArrCdm.Item(1)
        dttOutBarcode = ArrCdm.Item(2)
        dttOutBCPesoVal = ArrCdm.Item(3)
        dttOutUdC = ArrCdm.Item(4)
        Return CBool(oRetCustom)
      End If

      ' Barcode-derived fields are reset before any early return, so values from a previous scan
      ' never remain.
      nFaseArticoloDaBarcode = -1
      strUnMisDaBarcode = ""
      dQuantDaBarcode = -1
      dColliDaBarcode = -1
      strEAN128Lotto = ""
      strEAN128Matric = ""
      strEAN128DtProd = ""
      strEAN128DtScad = ""

      ' A blank input returns False without clearing the output tables.
      If strArt.Trim = "" Then Return False

      Dim strArticoloLetto As String = strArt

      dttArtOut.Clear()
      dttOutBarcode.Clear()
      ' The peso/valore table is optional and may be Nothing.
      If dttOutBCPesoVal IsNot Nothing Then dttOutBCPesoVal.Clear()
      dttOutUdC.Clear()

      '1° Ricerca articolo nella anagrafica  ADESSO NEL PROGRAMMA PRINCIPALE 

      '2° Ricerca nei codici a barre
      If Not oCldGsre.VerificaBarcode(strDittaCorrente, strArt, dttOutBarcode) Then Return False

      If dttOutBarcode.Rows.Count > 0 Then
        ' Only the first barcode match is used.
        strArticoloLetto = NTSCStr(dttOutBarcode.Rows(0).Item("bc_codart"))

      Else
        '3° Ricerca nella tabella dei barcode pesovalore
        Dim nType As Integer

        ' strArt is passed both as the read code and as the by-ref article code. On success it is
        ' replaced by the article decoded from the barcode, and that value is used by the later
        ' supplier and EAN128 lookups.
        If LeggiBarcodePesoValore(strArt, strArt, nType, dPeso, dValore, dttOutBCPesoVal) Then
          ' Trovato!
          If Not ValidaCodiceArticolo(strArt, "", dttArtOut) Then Return False
          strArticoloLetto = strArt

          ' Aggiungere colonne con dati letti dal barcode
          If dttOutBCPesoVal IsNot Nothing Then
            ' Type, weight and value are added as new columns of the returned table and written to
            ' its first row.
            dttOutBCPesoVal.Columns.Add("tipo", GetType(Integer))
            dttOutBCPesoVal.Columns.Add("peso", GetType(Decimal))
            dttOutBCPesoVal.Columns.Add("valore", GetType(Decimal))

            dttOutBCPesoVal.Rows(0).Item("tipo") = nType
            dttOutBCPesoVal.Rows(0).Item("peso") = dPeso
            dttOutBCPesoVal.Rows(0).Item("valore") = dValore
          End If

        ElseIf bModRME Then
          '4° Ricerca nella tabella delle UdC
          If Not oCldGsre.VerificaUdC(strDittaCorrente, strArt, dttOutUdC) Then Return False

          If dttOutUdC.Rows.Count > 0 Then
            strArticoloLetto = NTSCStr(dttOutUdC.Rows(0).Item("mp_codart"))

          End If

        End If
      End If

      ' Success here skips the supplier and EAN128 lookups.
      If Me.ValidaCodiceArticolo(strArticoloLetto, "", dttArtOut) Then Return True
      '5° Ricerca nella tabella dei codici articolo fornitore
      If Not oCldGsre.VerificaCodarfo(strDittaCorrente, strArt, dttArtOut) Then Return False

      ' On success strArt is overwritten with the code extracted from the EAN128 read, then
      ' uppercased and validated.
      If Me.BeforeColUpdateCodart_TrovaArticoloEAN128(strArt, strArt) Then
        '6° Ricerca tramite codice EAN128
        If strArt <> "" Then
          strArt = strArt.ToUpper
          If Me.ValidaCodiceArticolo(strArt, "", dttArtOut) Then Return True
        End If
      End If

      ' The supplier lookup may have filled dttArtOut even when EAN128 found nothing, so the
      ' result depends on whether any row is present.
      If dttArtOut.Rows.Count = 0 Then Return False
      Return True

    Catch Err As Exception

      If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))

      ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
    End Try
  End Function

  ''' <summary>
  ''' Lettura barcode peso/valore senza restituire la tabella dei parametri peso/valore
  ''' </summary>
  Public Overridable Function LeggiBarcodePesoValore(ByVal strCodiceLetto As String, ByRef strBCCodart As String, _
                                                     ByRef nBCTipo As Integer, ByRef dBCPeso As Decimal, ByRef dBCValore As Decimal) As Boolean
    Try
      ' Same lookup as the full overload, with Nothing in place of the peso/valore parameters
      ' table.
      Return LeggiBarcodePesoValore(strCodiceLetto, strBCCodart, nBCTipo, dBCPeso, dBCValore, Nothing)

    Catch Err As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))

      ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
    End Try
  End Function

#End Region
End Class
