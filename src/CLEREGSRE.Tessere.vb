' Holds helpers for a retail document. They convert line prices by VAT, build a price-unit filter,
' cache article lookups, recheck gift card lines, read the cash register setup, compute a prepaid
' card's residual and record card top-ups. The methods share the header row dttEt.Rows(0) and the
' loaded tables dttArti, dttBarcode, dttEc, dttPC and dttTessera. They also share the cached
' dttArticoliInMemoria and dttRegistratore and the lazily created oCleMoca. A top-up builds a
' table schema, fills one row, makes sure the BEREMOCA entity exists, saves through SalvaMov and,
' for RicaricaTessera, then links the movement to the document. Each method handles exceptions the
' same way: it either rethrows them wrapped in NTSException or raises a remote event, as
' GestErrorCallThrow decides.
Imports System
Imports System.Data
Imports System.data.oledb
Imports System.data.sqlclient
Imports System.Math
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.DateAndTime
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL
Imports SytaVan.CLN_STR
Imports SytaVan.CLU_STR

Partial Public Class CLEREGSRE
  Inherits CLERECORE

#Region " Variabili "
    'Variabili generiche delle classi figlie Documento regsre
	'Dati caricati in memoria per velocizzare la creazione delle righe
  
#End Region

#Region " Funzioni "

  '----------------------------------------------------------
  ' Calcola il prezzo della riga a seconda se il documento 
  '  è iva esclusa o compresa
  ' Parametri
  '  lListino      : Listino passato se l'entity dipende da un campo listino,
  '                  altrimenti viene passato -1 e il listino viene recuperato dall'entity
  '  strIvato     : indica se il documento è iva compresa 
  '                 se iva compresa la funzione sfila l'iva dal prezzo
  '----------------------------------------------------------
  Public Overridable Function CalcolaPrezzoIva(ByVal lListino As Integer, ByVal strIvato As String, ByVal dtrEc As DataRow, ByRef dPrezzo As Decimal) As Boolean
    Try

      ' A positive lListino means the price comes from a list whose VAT setting is strIvato, and
      ' conversion happens only when that differs from the document's et_scorpo. Example: strIvato
      ' "S" and et_scorpo "N" sends the price through ScorporaIva with the line's ec_codiva, while
      ' strIvato "N" and et_scorpo "S" uses AggiungiIva.
      If CLN__STD.NTSCInt(lListino) > 0 Then

        If strIvato <> CLN__STD.NTSCStr(dttEt.Rows(0).Item("et_scorpo")) Then
          If strIvato = "S" Then
            dPrezzo = ScorporaIva(dPrezzo, CLN__STD.NTSCInt(dtrEc("ec_codiva")))
          Else
            dPrezzo = AggiungiIva(dPrezzo, CLN__STD.NTSCInt(dtrEc("ec_codiva")))
          End If
        End If

      Else

				' With lListino zero or negative, strIvato is ignored and the price changes only
				' for a document flagged et_scorpo = "S", via AggiungiIva.
				If CLN__STD.NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "S" Then
          dPrezzo = AggiungiIva(dPrezzo, CLN__STD.NTSCInt(dtrEc("ec_codiva")))
        End If

      End If

      ' dPrezzo is ByRef, so the caller's variable already holds the converted price when True
      ' comes back.
      Return True

    Catch Ex As Exception

      ' On the remote-event path the function ends without a Return, so the caller gets False and
      ' dPrezzo keeps whatever value it had.
      If CLN__STD.GestErrorCallThrow() Then
        Throw New NTSException(CLN__STD.GestError(Ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Ex, Me, , oApp.InfoError)))
      End If

    Finally

    End Try

  End Function

  '-------------------------------------------------------------------------------------------------------------------
  'Funzione che imposta il filtro per il prezzo per la riga aggiunta
  '-------------------------------------------------------------------------------------------------------------------
  Public Overridable Function RitornaFiltroPerPrezzoSuUnmis() As String
    Dim strFiltroUnmis As String = ""
    Try
      'Verifico se si usa la gestione prezzi
      If bGestionePrezzi = False Then
        ' An empty result lets callers append the return value to a WHERE clause unchanged when
        ' price management is off.
        Return ""
      End If

      'Imposto il campo um prezzo
      If dttBarcode.Rows.Count = 0 Then
        ' Without a barcode row, the price unit matches only when ar_umpdapr equals ar_umdapr and
        ' is not "P"; for example both "S" gives ec_umprz = 'S', both "P" gives 'N'.
        If CLN__STD.NTSCStr(dttArti.Rows(0).Item("ar_umpdapr")) = CLN__STD.NTSCStr(dttArti.Rows(0).Item("ar_umdapr")) AndAlso (CLN__STD.NTSCStr(dttArti.Rows(0).Item("ar_umdapr")) <> "P") Then
          strFiltroUnmis = " AND ec_umprz = 'S'"
        Else
          strFiltroUnmis = " AND ec_umprz = 'N'"
        End If
      Else
        ' With a barcode, bc_unmis is compared to the article unit picked by ar_umpdapr: "C" uses
        ' ar_confez2, "S" ar_unmis2, "Q" ar_um4, "P" always gives 'N', and any other code leaves
        ' the filter empty.
        Select Case dttArti.Rows(0).Item("ar_umpdapr").ToString
          Case "P"
            strFiltroUnmis = " AND ec_umprz = 'N'"
          Case "C"
            If CLN__STD.NTSCStr(dttBarcode.Rows(0).Item("bc_unmis")) = CLN__STD.NTSCStr(dttArti.Rows(0).Item("ar_confez2")) Then
              strFiltroUnmis = " AND ec_umprz = 'S'"
            Else
              strFiltroUnmis = " AND ec_umprz = 'N'"
            End If
          Case "S"
            If CLN__STD.NTSCStr(dttBarcode.Rows(0).Item("bc_unmis")) = CLN__STD.NTSCStr(dttArti.Rows(0).Item("ar_unmis2")) Then
              strFiltroUnmis = " AND ec_umprz = 'S'"
            Else
              strFiltroUnmis = " AND ec_umprz = 'N'"
            End If
          Case "Q"
            If CLN__STD.NTSCStr(dttBarcode.Rows(0).Item("bc_unmis")) = CLN__STD.NTSCStr(dttArti.Rows(0).Item("ar_um4")) Then
              strFiltroUnmis = " AND ec_umprz = 'S'"
            Else
              strFiltroUnmis = " AND ec_umprz = 'N'"
            End If
        End Select
      End If

      Return strFiltroUnmis

    Catch Ex As Exception
      If CLN__STD.GestErrorCallThrow() Then
        Throw New NTSException(CLN__STD.GestError(Ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Ex, Me, , oApp.InfoError)))
      End If
    End Try
    ' Reached only after an error was reported as a remote event, so the caller gets no filter.
    Return ""
  End Function

  '----------------------------------------------------------
  ' La funzione cerca in memoria se il codice articolo è già
  ' presente, altrimenti va a prelevarlo su database.
  ' Parametri:
  '  strCodArt    : codice articolo da cercare
  '  strDescr     : descrizione
  '  dttOut       : tabella in uscita
  '  Ritorno della funzione: True/False
  '----------------------------------------------------------
  Public Overridable Function ValidaCodiceArticolo(ByVal strCodArt As String, ByRef strDescr As String, ByRef dttOut As DataTable) As Boolean
    Dim dtrArticolo As DataRow
    Try

			'Verifica se l'articolo è già caricato in memoria
			If Not dttArticoliInMemoria Is Nothing Then
        ' Rows.Find works because the cache is keyed on ar_codart when it is first built below.
        dtrArticolo = dttArticoliInMemoria.Rows.Find(strCodArt)
        If Not dtrArticolo Is Nothing Then
          ' The caller receives a one-row table with the cache's schema holding a copy of the
          ' values, not the cached row itself.
          dttOut = dttArticoliInMemoria.Clone
          dttOut.Rows.Add(dtrArticolo.ItemArray)
          'se lo trova devo comunque mettere la descrizione
					strDescr = CLN__STD.NTSCStr(dtrArticolo.Item("ar_descr"))
          Return True
				End If
			End If

			' ValCodiceDb fills the table it is given, so a Nothing output is replaced first.
			If dttOut Is Nothing Then
				dttOut = New DataTable
			End If

			'Se rimane troppo in memoria impiega troppo tempo
			If Not dttArticoliInMemoria Is Nothing AndAlso dttArticoliInMemoria.Rows.Count > 10 Then
        dttArticoliInMemoria.Dispose()
        dttArticoliInMemoria = Nothing
      End If

			' A failed database lookup returns False at once and nothing is cached.
			If Not oCldGsre.ValCodiceDb(strCodArt, strDittaCorrente, "ARTICO", "S", strDescr, dttOut) Then
        Return False
      End If

			' The first load copies the whole result and sets its key; later loads add only the
			' first result row to the existing cache.
			If dttOut.Rows.Count > 0 Then
        'Attenzione: se valcodice va a prendere dentro alla tabella ar (articoli) ha creato delle colonne rinominate
        If dttArticoliInMemoria Is Nothing Then
          dttArticoliInMemoria = dttOut.Copy
          dttArticoliInMemoria.PrimaryKey = New DataColumn() {dttArticoliInMemoria.Columns("ar_codart")}
        Else
          dttArticoliInMemoria.Rows.Add(dttOut.Rows(0).ItemArray)
        End If
      End If

      Return True

    Catch Ex As Exception
      If CLN__STD.GestErrorCallThrow() Then
        Throw New NTSException(CLN__STD.GestError(Ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Ex, Me, , oApp.InfoError)))
      End If
    End Try
  End Function

  ''' <summary>
  ''' Reads the VAT row through GetTabcivaRow and returns its tb_aliq; an unknown code, or an error
  ''' reported as a remote event, yields 0.
  ''' </summary>
  Public Overridable Function AliquotaIva(ByVal lCodIva As Integer) As Decimal
    Dim dtrTabciva As DataRow
    Try
      dtrTabciva = Me.GetTabcivaRow(lCodIva)
      If Not (dtrTabciva Is Nothing) Then
        Return CLN__STD.NTSCDec(dtrTabciva("tb_aliq"))
      End If
    Catch Ex As Exception
      If CLN__STD.GestErrorCallThrow() Then
        Throw New NTSException(CLN__STD.GestError(Ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Ex, Me, , oApp.InfoError)))
      End If
    End Try
    Return 0
	End Function

	''' <summary>
	''' Returns True only when no gift card line was deleted and no stored residual changed, so
	''' False tells the caller the document's lines were altered.
	''' </summary>
	Public Overridable Function ReCheckGiftCard() As Boolean
		Dim bCancellato As Boolean = False
		Dim dTotGift As Decimal, dTotGiftIva As Decimal

		Try

			'Ricerco tutte le gift card
			Dim dtrECGift() As DataRow = dttEc.Select("xxo_gift <> 'N'")

			' Each line with xxo_gift other than "N" is revalidated by its ec_matric;
			' ValidaGiftCard fills dTotGift and dTotGiftIva by reference for the comparison below.
			For i As Integer = dtrECGift.Length - 1 To 0 Step -1
				'Verifico se la gift card è ancora valida
				If Not ValidaGiftCard(CLN__STD.NTSCStr(dtrECGift(i).Item("ec_matric")), dTotGift, dTotGiftIva, True) Then
					'Se non è più valida va cancellata
					dtrECGift(i).Delete()
					' Delete only marks the row in dttEc; the matching entry stays in the selected
					' array, so the loop is unaffected.
					bCancellato = True
				Else 'Se è sempre attiva verifico che il totale sia uguale a quello precedente
					'A questo livello posso assumere che la gift card sia stata già validata
					If CLN__STD.NTSCDec(dtrECGift(i).Item("xxo_giftres")) <> dTotGift Then
						' A valid card whose residual moved, for example stored 50 against a
						' current 30, gets 30 written to xxo_giftres and counts as a change.
						dtrECGift(i).Item("xxo_giftres") = dTotGift
						bCancellato = True
					End If
					If CLN__STD.NTSCDec(dtrECGift(i).Item("xxo_giftresiva")) <> dTotGiftIva Then
						dtrECGift(i).Item("xxo_giftresiva") = dTotGiftIva
						bCancellato = True
					End If
				End If
			Next

			'Risetto i prezzi
			RisettaPrezziGiftCard()

			' RisettaPrezziGiftCard above runs whether or not anything changed, before this result
			' is returned.
			Return (Not bCancellato)

		Catch Ex As Exception
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(Ex, Me, , oApp.InfoError))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Ex, Me, , oApp.InfoError)))
			End If
		End Try

	End Function

  Public Overridable Sub GetRegistratoreCassa()
    Try
      ' The register table is loaded only once and only when a workstation row exists; after
      ' creation it is reused even if the TABREEC lookup left it empty.
      If dttRegistratore Is Nothing AndAlso dttPC.Rows.Count > 0 Then
        dttRegistratore = New DataTable
        oCldGsre.ValCodiceDb(CLN__STD.NTSCStr(dttPC.Rows(0).Item("tb_codreec")), strDittaCorrente, "TABREEC", "N", "", dttRegistratore)
      End If
    Catch Ex As Exception
      If CLN__STD.GestErrorCallThrow() Then
        Throw New NTSException(CLN__STD.GestError(Ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Ex, Me, , oApp.InfoError)))
      End If
    End Try
  End Sub

  'Verifica se sul registratore di cassa prescelto ci sono accrediti abilitati
  Public Overridable Function RegistratoreAccreditiAbilitati() As Boolean
    Try
      Call GetRegistratoreCassa()
      ' A missing workstation row, an empty register lookup or any tb_cfgchk3 other than "S" all
      ' give False.
      If dttRegistratore IsNot Nothing AndAlso dttRegistratore.Rows.Count > 0 AndAlso CLN__STD.NTSCStr(dttRegistratore.Rows(0).Item("tb_cfgchk3")) = "S" Then
        Return True
      Else
        Return False
      End If
    Catch Ex As Exception
      If CLN__STD.GestErrorCallThrow() Then
        Throw New NTSException(CLN__STD.GestError(Ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Ex, Me, , oApp.InfoError)))
      End If
    End Try
  End Function

  '----------------------------------------------------------
  ' Calcola il valore della tessera prepagata
  ' Parametri:
  '  strTessera   : codice tessera
  '  dttTessera   : tabella in uscita con i valori caricati
  '  Ritorno della funzione: True/False
  '----------------------------------------------------------
	Public Overridable Function ValoreTesseraPrepagata(ByVal strTessera As String, ByRef dttTessera As DataTable) As Boolean
    Dim dttMov As DataTable = Nothing
    Dim dtrTessera As DataRow
    Try

			' Blank or whitespace-only codes are rejected before any lookup.
			If strTessera.Trim = "" Then
				Return False
			End If

			' ValidaTessera fills dttTessera by reference; its row 0 is what the residual
			' adjustment below works on.
			If Not ValidaTessera(strTessera, dttTessera) Then
        Return False
      End If

      ' For an existing document (bNew False), the value this same document already moved on the
      ' card is added back to xx_residuo. The movement is matched by et_tipork, et_anno, et_serie
      ' and et_numcom. Example: residual 20 with mg_valoreivato -15 gives 35, since Abs drops the
      ' sign. Only the first movement row is used.
      If Not bNew AndAlso dttTessera.Rows.Count > 0 Then
        dtrTessera = dttTessera.Rows(0)
        oCldGsre.ValoreTessereNelDocumento(strDittaCorrente, CLN__STD.NTSCInt(dtrTessera.Item("ret_codtes")), CLN__STD.NTSCStr(dttEt.Rows(0).Item("et_tipork")), CLN__STD.NTSCInt(dttEt.Rows(0).Item("et_anno")), CLN__STD.NTSCStr(dttEt.Rows(0).Item("et_serie")), CLN__STD.NTSCInt(dttEt.Rows(0).Item("et_numcom")), dttMov)
        If dttMov.Rows.Count > 0 Then
          dtrTessera.Item("xx_residuo") = CLN__STD.NTSCDec(dtrTessera.Item("xx_residuo")) + Abs(CLN__STD.NTSCDec(dttMov.Rows(0).Item("mg_valoreivato")))
        End If
        dtrTessera = Nothing
      End If

		Return True

    Catch Ex As Exception
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(Ex, Me, , oApp.InfoError))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Ex, Me, , oApp.InfoError)))
			End If
		End Try
	End Function

  '-------------------------------------------------------------------------------------------
  'Funzione che creando la struttura di un movimento di mov_gift per la ricarica da documenti
  '-------------------------------------------------------------------------------------------
  Public Overridable Function RicaricaTessera(ByVal dImporto As Decimal) As Boolean

    'Preparo la struttura x gift card
    Dim dttData As New DataTable
    Dim dtrTessera As DataRow

    Try

      'Creo le colonne
      RicaricaTessera_CreaDatatable(dttData)

      'Aggiungo i dati necessari
      RicaricaTessera_AggiungiDati(dttData, dImporto)

      'Istanzio il movimento della tessera
      IstanziaBEREMOCA()

      'Aggiorno il movimento della tessera
      If Not oCleMoca.SalvaMov(dttData) Then
        ' A failed save returns False before any document reference is written to the movement.
        Return False
      End If

      'Se tutto è andato bene allora vado ad aggiornare a che tessera è stata collegata
      dtrTessera = dttEt.Rows(0)
      ' mc_progr is never set when the row is filled, so the number linked here is whatever
      ' SalvaMov left in that row; the link uses the header's type, year, series and number.
      oCldGsre.AggiornaRiferimentiDocSuMovgift(strDittaCorrente, CLN__STD.NTSCInt(dttData.Rows(0).Item("mc_progr")), CLN__STD.NTSCStr(dtrTessera.Item("et_tipork")), CLN__STD.NTSCInt(dtrTessera.Item("et_anno")), CLN__STD.NTSCStr(dtrTessera.Item("et_serie")), CLN__STD.NTSCInt(dtrTessera.Item("et_numcom")))
      dtrTessera = Nothing

      Return True

    Catch Ex As Exception
      If CLN__STD.GestErrorCallThrow() Then
        Throw New NTSException(CLN__STD.GestError(Ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Ex, Me, , oApp.InfoError)))
      End If
    End Try
  End Function
  ''' <summary>
  ''' The columns created here are the only ones RicaricaTessera_AggiungiDati writes, so a new field
  ''' has to be added in both methods.
  ''' </summary>
  Public Overridable Sub RicaricaTessera_CreaDatatable(ByVal dttData As DataTable)
    Try
      'Creo lo schema dei dati
      dttData.Columns.Add("mc_progr", GetType(Integer))
      dttData.Columns.Add("mc_progrcoll", GetType(Integer))
      dttData.Columns.Add("mc_causale", GetType(String))
      dttData.Columns.Add("mc_codreto", GetType(Integer))
      dttData.Columns.Add("mc_conto", GetType(Integer))
      dttData.Columns.Add("mc_note", GetType(String))
      dttData.Columns.Add("mc_codtes", GetType(Integer))
      dttData.Columns.Add("xx_codtes", GetType(Integer))
      dttData.Columns.Add("mc_codpaga", GetType(Integer))
      dttData.Columns.Add("xx_codpaga", GetType(Integer))
      dttData.Columns.Add("mc_importo", GetType(Decimal))
      dttData.Columns.Add("mc_valuta", GetType(Integer))
      dttData.Columns.Add("xx_valuta", GetType(Integer))
      dttData.Columns.Add("mc_cambio", GetType(Decimal))
      dttData.Columns.Add("xx_cambio", GetType(Decimal))
      dttData.Columns.Add("xx_newcred", GetType(String))
      dttData.Columns.Add("mc_datreg", GetType(Date))
      dttData.Columns.Add("mc_numreg", GetType(Integer))
      dttData.Columns.Add("mc_numrata", GetType(Integer))
      dttData.Columns.Add("mc_opnome", GetType(String))
      dttData.Columns.Add("mc_datmov", GetType(Date))
      dttData.Columns.Add("mc_oramovi", GetType(Decimal))
			dttData.Columns.Add("mc_codrepc", GetType(String))
		Catch Ex As Exception
      If CLN__STD.GestErrorCallThrow() Then
        Throw New NTSException(CLN__STD.GestError(Ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Ex, Me, , oApp.InfoError)))
      End If
    End Try
  End Sub
  Public Overridable Sub RicaricaTessera_AggiungiDati(ByVal dttData As DataTable, ByVal dImporto As Decimal)
    Dim lPagamentoContanti As Integer = 0
    Dim dtrData As DataRow
    Try
      ' The table is expected to be empty: a row is added but Rows(0) is written, so any row
      ' already present would be filled instead of the new one.
      dttData.Rows.Add()
      dtrData = dttData.Rows(0)
      ' Every top-up uses causale "C" and the operation type returned by
      ' CercaTipoOperazioneRicaricaTessera.
      dtrData("mc_causale") = "C"
      dtrData("mc_codreto") = oCldGsre.CercaTipoOperazioneRicaricaTessera(strDittaCorrente)
			dtrData("mc_conto") = 0
			dtrData("mc_note") = oApp.Tr(Me, 130283992674278740, "Ricarica da documento")
      dtrData("mc_codtes") = 0
      ' The card code comes from dttTessera row 0 into xx_codtes while mc_codtes stays 0, so
      ' dttTessera must already be loaded, for example by ValoreTesseraPrepagata.
      dtrData("xx_codtes") = dttTessera.Rows(0).Item("ret_codtes")
      ' The payment code is filled by reference for the workstation's tb_codrepc;
      ' lPagamentoContanti stays 0 if nothing is set.
      oCldGsre.GetPagamentoContanti(lPagamentoContanti, "", strDittaCorrente, CLN__STD.NTSCStr(dttPC.Rows(0).Item("tb_codrepc")))
      dtrData("mc_codpaga") = lPagamentoContanti
      dtrData("xx_codpaga") = 0
			dtrData("mc_importo") = dImporto
			dtrData("mc_valuta") = 0
      dtrData("xx_valuta") = 0
      dtrData("mc_cambio") = 0
      dtrData("xx_cambio") = 0
      dtrData("mc_opnome") = oApp.User.Nome
      ' The date is written as a short-date string and converted back to Date by the column using
      ' the current culture.
      dtrData("mc_datmov") = Now.ToShortDateString
      ' The time is built as the hour, a comma and the minute text from strSuffisso00, then parsed
      ' into a Decimal column, so the result depends on the current culture's decimal separator.
      dtrData("mc_oramovi") = Now.Hour & "," & strSuffisso00(Now.Minute)
			dtrData("mc_codrepc") = strNomePc
			dtrData("xx_newcred") = "N"
			' Registration date 1900-01-01 with number and installment 0 mark the movement as not
			' tied to a registration.
			dtrData("mc_datreg") = New Date(1900, 1, 1)
			dtrData("mc_numreg") = 0
      dtrData("mc_numrata") = 0
      dtrData = Nothing
    Catch Ex As Exception
      If CLN__STD.GestErrorCallThrow() Then
        Throw New NTSException(CLN__STD.GestError(Ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Ex, Me, , oApp.InfoError)))
      End If
    End Try
  End Sub

  'Eventuale ricarica del resto inserito nel documento
	Public Overridable Function RicaricaTesseraConResto(ByVal dttData As DataTable) As Boolean
    ' Same flow as RicaricaTessera, but the amount is the header's et_resto, the caller supplies
    ' the table and no document link is written. The result is SalvaMov's, or False after an error
    ' reported as a remote event.
    Dim bRet As Boolean
    Try
      RicaricaTesseraConResto_CreaDatatable(dttData)
      RicaricaTesseraConResto_AggiungiDati(dttData)
      IstanziaBEREMOCA()
      bRet = oCleMoca.SalvaMov(dttData)
    Catch Ex As Exception
      If CLN__STD.GestErrorCallThrow() Then
        Throw New NTSException(CLN__STD.GestError(Ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Ex, Me, , oApp.InfoError)))
      End If
    End Try
    Return bRet
  End Function
  Public Overridable Sub RicaricaTesseraConResto_CreaDatatable(ByVal dttData As DataTable)
    Try
      ' Overridable hook that delegates to the shared schema builder, so a derived class can
      ' change the change top-up schema on its own.
      Call RicaricaTessera_CreaDatatable(dttData)
    Catch Ex As Exception
      If CLN__STD.GestErrorCallThrow() Then
        Throw New NTSException(CLN__STD.GestError(Ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Ex, Me, , oApp.InfoError)))
      End If
    End Try
  End Sub
  Public Overridable Sub RicaricaTesseraConResto_AggiungiDati(ByVal dttData As DataTable)
    Try
      ' The top-up amount is the change et_resto stored on the document header.
      Call RicaricaTessera_AggiungiDati(dttData, CLN__STD.NTSCDec(dttEt.Rows(0).Item("et_resto")))
    Catch Ex As Exception
      If CLN__STD.GestErrorCallThrow() Then
        Throw New NTSException(CLN__STD.GestError(Ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Ex, Me, , oApp.InfoError)))
      End If
    End Try
  End Sub


	Public Overridable Sub IstanziaBEREMOCA()
	Dim strErr As String
	Dim oEnt As Object

		Try

			' The entity is created once, so the event handler is attached only once. If Init
			' fails, oCleMoca is cleared, so a later call creates and initialises it again.
			If oCleMoca Is Nothing Then
				strErr = ""
				oEnt = Nothing
				' The entity is loaded from the BEREGSRE library; a load failure raises an
				' NTSException carrying strErr, which the Catch below rewraps or reports.
				If Not CLN__STD.NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BEREGSRE", "BEREMOCA", oEnt, strErr) Then
					Throw New NTSException(oApp.Tr(Me, 130284002908369244, "ERRORE in fase di creazione Entity:" & ControlChars.CrLf & "|" & strErr & "|"))
				End If
				' DirectCast raises InvalidCastException if the loaded object is not a CLEREMOCA.
				oCleMoca = DirectCast(oEnt, CLEREMOCA)
				AddHandler oCleMoca.RemoteEvent, AddressOf GestisciEventiEntityMoca
				' The new entity is initialised with the same oApp, oScript and oCleComm as this
				' one.
				If Not oCleMoca.Init(oApp, oScript, oCleComm) Then
					RemoveHandler oCleMoca.RemoteEvent, AddressOf GestisciEventiEntityMoca
					oCleMoca = Nothing
					' The caller is not told of the failure; oCleMoca stays Nothing after this
					' return.
					Return
				End If
			End If

		Catch Ex As Exception
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(Ex, Me, , oApp.InfoError))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Ex, Me, , oApp.InfoError)))
			End If
		End Try

	End Sub

#End Region

End Class
