' Prepares the in-memory DataSet for a document of type "C", "D" or "O", and sorts document lines
' that carry a serial number into gift card, voucher or neither. ImpostaDataset fills TESTA and
' CORPO from database defaults and renames their column prefixes to et_ and ec_. It then adds
' auxiliary xx_/xxo_ columns, stores the tables in the shared fields dsShared, dttEt, dttEc and
' dttEtc, and hooks the column-change handlers. ApriVerificaGiftCard depends on that setup because
' it writes the xxo_gift, xxo_giftasaldo, xxo_giftres and xxo_giftresiva columns created there. It
' reads the class-level strTipo, not a parameter. Both methods pass errors to GestError and then
' either throw or raise a remote event.
Imports System.Data.Common
Imports System.Drawing
Imports SytaVan.CLN__STD

Partial Public Class CLEREGSRE
    Inherits CLERECORE

    '======================================================================================
    '   ROUTINES DEL DOCUMENTO
    '======================================================================================



#Region " Methods "

    '---------------------------------------------------------------------------------------
    Public Overridable Function ApriVerificaGiftCard(ByVal dtrEc As DataRow) As Boolean

        ' Sets xxo_gift on the line dtrEc to "S" when ec_codart is found by the ARTICOGIFT lookup,
        ' to "B" when the voucher check succeeds, and to "N" otherwise. dtsMG stays Nothing until
        ' VerificaBuono or ValidaGiftCard fills it. The method returns False when gift card
        ' validation fails or when an error is reported without throwing.
        Dim dtsMG As DataTable = Nothing
        Dim dttMG As DataTable = New DataTable
        ' Despite its prefix this is a local; it only decides whether the voucher check below
        ' runs.
        Dim mblnOkFlRevis As Boolean
        Dim decTotGift As Decimal
        Dim decTotGiftIva As Decimal
        Dim decValoreiva As Decimal
        Dim intPos As Integer
        Dim decTotGiftResidua As Decimal
        Dim decTotGiftResiduaIva As Decimal
        Dim intPos1 As Integer

        Try

            ' Sets "N" early and stops: the ARTICOGIFT lookup below is not run for these
            ' lines.
            If strTipo = "O" Or NTSCStr(dtrEc("ec_matric")).Trim = "" Then
                dtrEc("xxo_gift") = "N"
                bInVenditaGiftCard = False
                Return True
            End If

            ' carica matricola come seriale
            oCldGsre.ValCodiceDb(NTSCStr(dtrEc("ec_codart")), strDittaCorrente, "ARTICOGIFT", "S", , dttMG)
            ' An empty result means ec_codart was not found by the ARTICOGIFT lookup, but the line
            ' can still be a voucher.
            If dttMG.Rows.Count = 0 Then
                ' The voucher path is taken only when the serial is non-blank and ec_codart equals
                ' "D". The blank test repeats the early-return guard, so the article code is what
                ' decides here.
                If NTSCStr(dtrEc("ec_matric")).Trim = "" OrElse NTSCStr(dtrEc("ec_codart")) <> "D" Then
                    mblnOkFlRevis = False
                Else
                    mblnOkFlRevis = True
                End If
                If mblnOkFlRevis Then
                    ' AndAlso keeps dtsMG.Rows from being read when VerificaBuono returns False,
                    ' since dtsMG may still be Nothing. On success the line keeps the class-level
                    ' strBuoniASaldo value.
                    If oCldGsre.VerificaBuono(strDittaCorrente, NTSCStr(dtrEc("ec_matric")).Trim, dtsMG) AndAlso dtsMG.Rows.Count > 0 Then
                        dtrEc("xxo_gift") = "B"
                        dtrEc("xxo_giftasaldo") = strBuoniASaldo
                    Else
                        dtrEc("xxo_gift") = "N"
                        bInVenditaGiftCard = False
                        Return True
                    End If
                Else
                    dtrEc("xxo_gift") = "N"
                    bInVenditaGiftCard = False
                    Return True
                End If
            Else
                ' The xxo_giftasaldo value comes from the first row of the ARTICOGIFT lookup.
                dtrEc("xxo_gift") = "S"
                dtrEc("xxo_giftasaldo") = dttMG.Rows(0)("ag_asaldo")
                ' If validation fails, xxo_gift stays "S" and bInVenditaGiftCard keeps its
                ' previous value.
                If Not oCldGsre.ValidaGiftCard(strDittaCorrente, NTSCStr(dtrEc("ec_matric")).Trim, dtsMG) Then
                    Return False
                End If
            End If

            ' From here dtsMG holds the movement rows of the card or voucher. "O" has already
            ' returned, so only "D" and "C" set bInVenditaGiftCard below; any other type leaves
            ' the flag unchanged and still returns True.
            If strTipo = "D" Then ' Reso
                ' Only the first movement row is compared with the line: tipork, year, series, and
                ' mg_numdoc against ec_numcom. And evaluates all four tests. A full match sets the
                ' flag and writes no residual columns.
                If NTSCStr(dtsMG.Rows(0)("mg_tipork")) = NTSCStr(dtrEc("ec_tipork")) And _
                    NTSCInt(dtsMG.Rows(0)("mg_anno")) = NTSCInt(dtrEc("ec_anno")) And _
                    NTSCStr(dtsMG.Rows(0)("mg_serie")) = NTSCStr(dtrEc("ec_serie")) And _
                    NTSCInt(dtsMG.Rows(0)("mg_numdoc")) = NTSCInt(dtrEc("ec_numcom")) Then

                    bInVenditaGiftCard = True
                Else

                    ' Cerca il documento di origine nella gift_card 
                    bInVenditaGiftCard = False

                    ' The accumulators are reset here because they are shared with nothing else;
                    ' they total net and gross values over every movement row.
                    decTotGift = 0 : decTotGiftIva = 0
                    For intPos = 0 To dtsMG.Rows.Count - 1
                        decTotGift += NTSCDec(dtsMG.Rows(intPos)("mg_valore"))
                        decValoreiva = NTSCDec(dtsMG.Rows(intPos)("mg_valoreivato"))
                        ' A zero mg_valoreivato counts as missing. The gross amount is then
                        ' recomputed by AggiungiIva from mg_valore and the line's own ec_codiva,
                        ' not from a rate stored on the movement.
                        If decValoreiva = 0 Then
                            decValoreiva = AggiungiIva(NTSCDec(dtsMG.Rows(intPos)("mg_valore")), NTSCInt(dtrEc("ec_codiva")))
                        End If
                        decTotGiftIva += decValoreiva
                    Next
                    ' The residual is the movement total minus this line's price. For rows with
                    ' mg_valore 50 and 30 and ec_prezzo 20, xxo_giftres becomes 60; with ec_prezzo
                    ' 100 it becomes -20, since nothing here clamps it. The gross column is worked
                    ' out the same way against ec_preziva.
                    dtrEc("xxo_giftres") = decTotGift - NTSCDec(dtrEc("ec_prezzo"))
                    dtrEc("xxo_giftresiva") = decTotGiftIva - NTSCDec(dtrEc("ec_preziva"))
                End If

            ElseIf strTipo = "C" Then
                'Vendita
                If dtsMG.Rows.Count = 0 Then
                    ' With no movement rows the flag is set True and the residual columns keep
                    ' their current values.
                    bInVenditaGiftCard = True
                Else

                    bInVenditaGiftCard = False

                    decTotGiftResidua = 0 : decTotGiftResiduaIva = 0
                    For intPos1 = 0 To dtsMG.Rows.Count - 1
                        decTotGiftResidua += NTSCDec(dtsMG.Rows(intPos1)("mg_valore"))
                        decValoreiva = NTSCDec(dtsMG.Rows(intPos1)("mg_valoreivato"))
                        If decValoreiva = 0 Then
                            decValoreiva = AggiungiIva(NTSCDec(dtsMG.Rows(intPos1)("mg_valore")), NTSCInt(dtrEc("ec_codiva")))
                        End If
                        decTotGiftResiduaIva += decValoreiva
                    Next
                    ' Unlike the "D" branch, the line price is not subtracted. Rows of 50 and 30
                    ' give xxo_giftres 80 whatever ec_prezzo is.
                    dtrEc("xxo_giftres") = decTotGiftResidua
                    dtrEc("xxo_giftresiva") = decTotGiftResiduaIva
                End If
            End If

            Return True

        Catch ex As Exception
            ' When GestErrorCallThrow is False the event is raised and execution falls off the end
            ' of the Function. Visual Basic then returns the Boolean default, False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

    End Function

    '---------------------------------------------------------------------------------------
    Public Overridable Function ImpostaDataset(ByRef ds As DataSet, ByVal strTipo As String) As Boolean

        'tabella di appoggio per popolare i dataset
        Dim dttAppoggio As New DataTable

        Try
            ' strTipo here is the parameter and shadows the class-level field that
            ' ApriVerificaGiftCard reads, so this method does not set that field. Any code other
            ' than C, D or O loads nothing, and the lines after the Select then need TESTA and
            ' CORPO to exist in ds already.
            Select Case strTipo

                Case "C"
                    'in questo caso si tratta di un documento generico che diventerà un carico
                    'preimposto il datatale della testata
                    oCldGsre.SetTableDefaultValueFromDB("TESTCOM", "TESTA", ds)
                    oCldGsre.SetTableDefaultValueFromDB("MOVCOM", "CORPO", ds)
                    ' Renames the tc_ prefix to et_, so a column tc_xxx becomes et_xxx. This lets
                    ' the rest of the class address et_/ec_ names whatever the source table. The
                    ' other two branches do the same from tm_/mm_ and td_/mo_.
                    CambiaPrefissoCampiDatatable(ds.Tables("TESTA"), "TESTA", "TESTA", "tc_", "et_")

                    CambiaPrefissoCampiDatatable(ds.Tables("CORPO"), "CORPO", "CORPO", "mc_", "ec_")

                Case "D"
                    'in questo caso si tratta di un documento generico che diventerà un scarico
                    'preimposto il datatale della testata
                    oCldGsre.SetTableDefaultValueFromDB("TESTMAG", "TESTA", ds)
                    oCldGsre.SetTableDefaultValueFromDB("MOVMAG", "CORPO", ds)
                    CambiaPrefissoCampiDatatable(ds.Tables("TESTA"), "TESTA", "TESTA", "tm_", "et_")

                    CambiaPrefissoCampiDatatable(ds.Tables("CORPO"), "CORPO", "CORPO", "mm_", "ec_")

                Case "O"
                    'in questo caso si tratta di un ordine
                    'preimposto il datatale della testata
                    oCldGsre.SetTableDefaultValueFromDB("TESTORD", "TESTA", ds)
                    oCldGsre.SetTableDefaultValueFromDB("MOVORD", "CORPO", ds)
                    CambiaPrefissoCampiDatatable(ds.Tables("TESTA"), "TESTA", "TESTA", "td_", "et_")

                    CambiaPrefissoCampiDatatable(ds.Tables("CORPO"), "CORPO", "CORPO", "mo_", "ec_")

            End Select

            ' New TESTA, CORPO and REPRATRESI rows get the current company code in codditt without
            ' callers setting it. REPRATRESI is loaded for every type.
            ds.Tables("TESTA").Columns("codditt").DefaultValue = strDittaCorrente
            ds.Tables("CORPO").Columns("codditt").DefaultValue = strDittaCorrente
            oCldGsre.SetTableDefaultValueFromDB("REPRATRESI", ds)
            ds.Tables("REPRATRESI").Columns("codditt").DefaultValue = strDittaCorrente

            If strTipo = "C" Then
                'preparo i campi temporanei contenenti dei default
                If Not ds.Tables("TESTA").Columns.Contains("xx_codese") Then
                    ds.Tables("TESTA").Columns.Add("xx_codese")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_codpaga") Then
                    ds.Tables("TESTA").Columns.Add("xx_codpaga")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_codagen") Then
                    ds.Tables("TESTA").Columns.Add("xx_codagen")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_coddest") Then
                    ds.Tables("TESTA").Columns.Add("xx_coddest")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_coddest2") Then
                    ds.Tables("TESTA").Columns.Add("xx_coddest2")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_tipobf") Then
                    ds.Tables("TESTA").Columns.Add("xx_tipobf")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_przbol") Then
                    ds.Tables("TESTA").Columns.Add("xx_przbol")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_codagen2") Then
                    ds.Tables("TESTA").Columns.Add("xx_codagen2")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_controp") Then
                    ds.Tables("TESTA").Columns.Add("xx_controp")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_magaz2") Then
                    ds.Tables("TESTA").Columns.Add("xx_magaz")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_magaz2") Then
                    ds.Tables("TESTA").Columns.Add("xx_magaz2")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_magimp") Then
                    ds.Tables("TESTA").Columns.Add("xx_magimp")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_vettor") Then
                    ds.Tables("TESTA").Columns.Add("xx_vettor")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_vettor2") Then
                    ds.Tables("TESTA").Columns.Add("xx_vettor2")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_caustra") Then
                    ds.Tables("TESTA").Columns.Add("xx_caustra")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_porto") Then
                    ds.Tables("TESTA").Columns.Add("xx_porto")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_codcfam") Then
                    ds.Tables("TESTA").Columns.Add("xx_codcfam")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_codstag") Then
                    ds.Tables("TESTA").Columns.Add("xx_codstag")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_codbanc") Then
                    ds.Tables("TESTA").Columns.Add("xx_codbanc")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_contfatt") Then
                    ds.Tables("TESTA").Columns.Add("xx_contfatt")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_commeca") Then
                    ds.Tables("TESTA").Columns.Add("xx_commeca")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_coddivi") Then
                    ds.Tables("TESTA").Columns.Add("xx_coddivi")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_codcena") Then
                    ds.Tables("TESTA").Columns.Add("xx_codcena")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_codcli") Then
                    ds.Tables("TESTA").Columns.Add("xx_codcli")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_totquant") Then
                    ds.Tables("TESTA").Columns.Add("xx_totquant")
                End If
                If Not ds.Tables("TESTA").Columns.Contains("xx_causale") Then
                    ds.Tables("TESTA").Columns.Add("xx_causale")
                End If
                'costruisco la tabella contenente i dettagli Carichi/scarichi
                oCldGsre.GetTableStructure("TESTMAGC", False, dttAppoggio)
                'rinomino 
                dttAppoggio.TableName = "TESTAC"

                ' Clone copies only the schema of the TESTMAGC structure renamed to TESTAC. The
                ' temporary table is then disposed because ds keeps the copy, not the original.
                ds.Tables.Add(dttAppoggio.Clone)

                dttAppoggio.Dispose()
                dttAppoggio = Nothing
                ' One empty row is added so TESTAC always has a row to read and write.
                ds.Tables("TESTAC").Rows.Add()

            ElseIf strTipo = "O" Then
                'inserisco i campi per la gestione delle listine in EVASIONE 
                ds.Tables("TESTA").Columns.Add("et_codntra")
                ' These Adds for type "O" are unguarded, so the TESTORD defaults must not already
                ' contain these names, or Add throws.
                ds.Tables("TESTA").Columns.Add("et_ancap")
                ds.Tables("TESTA").Columns.Add("et_ancitta")
                ds.Tables("TESTA").Columns.Add("et_ancodfis")
                ds.Tables("TESTA").Columns.Add("et_andescr1")
                ds.Tables("TESTA").Columns.Add("et_andescr2")
                ds.Tables("TESTA").Columns.Add("et_anindir")
                ds.Tables("TESTA").Columns.Add("et_vistato")
                ds.Tables("TESTA").Columns.Add("et_causale")
                ds.Tables("TESTA").Columns.Add("et_codport")
                ds.Tables("TESTA").Columns.Add("et_codrsta")
                ds.Tables("TESTA").Columns.Add("xx_causale")
                ds.Tables("TESTA").Columns.Add("xx_przbol")

            ElseIf strTipo = "D" Then
                ' Extra TESTA columns for type "D", also added without guards.
                ds.Tables("TESTA").Columns.Add("et_datcons")
                ds.Tables("TESTA").Columns.Add("et_codrepc")
                ds.Tables("TESTA").Columns.Add("et_codstab")
                ds.Tables("TESTA").Columns.Add("et_datpromo")
                ds.Tables("TESTA").Columns.Add("et_orpromo")
                ds.Tables("TESTA").Columns.Add("et_codtes")
                'PAGAMENTO 2
                ds.Tables("TESTA").Columns.Add("et_pagato2v")
                ds.Tables("TESTA").Columns.Add("et_pagato2cambio")
                ds.Tables("TESTA").Columns.Add("et_pagato2valu")

            End If
            ' Guarded for every type, because the type-specific blocks above may already have
            ' added some of these names.
            If Not ds.Tables("TESTA").Columns.Contains("xx_codntra") Then
                ds.Tables("TESTA").Columns.Add("xx_codntra")
            End If
            If Not ds.Tables("TESTA").Columns.Contains("xx_codrsta") Then
                ds.Tables("TESTA").Columns.Add("xx_codrsta")
            End If
            If Not ds.Tables("TESTA").Columns.Contains("xx_codport") Then
                ds.Tables("TESTA").Columns.Add("xx_codport")
            End If
            ' Unguarded for every type, so ImpostaDataset can run only once on a given DataSet; a
            ' second call throws at the first duplicate name.
            ds.Tables("TESTA").Columns.Add("xx_codpaga2")
            ds.Tables("TESTA").Columns.Add("xx_pagato2valu")

            ' Totals are typed Decimal so arithmetic on them needs no conversion. Untyped columns
            ' would hold strings.
            ds.Tables("TESTA").Columns.Add("xx_totspese", GetType(Decimal))
            ds.Tables("TESTA").Columns.Add("xx_totimpon", GetType(Decimal))
            ds.Tables("TESTA").Columns.Add("xx_totiva", GetType(Decimal))
            ds.Tables("TESTA").Columns.Add("xx_totale", GetType(Decimal))
            ds.Tables("TESTA").Columns.Add("xx_dapagare", GetType(Decimal))
            If Not ds.Tables("TESTA").Columns.Contains("xx_totpunti") Then
                ds.Tables("TESTA").Columns.Add("xx_totpunti")
            End If

            'colonne x la gestione della trasformazione di qta/resi da parte del referente di punto vendita
            ds.Tables("TESTA").Columns.Add("xx_calcqtatot", GetType(Decimal))
            ' Like xx_calcqtatot, these are typed explicitly because values are computed into them
            ' instead of being copied from defaults.
            ds.Tables("TESTA").Columns.Add("xx_calcresitot", GetType(Decimal))
            ds.Tables("TESTA").Columns.Add("xx_scostp", GetType(String))

            'tabella corpo
            ds.Tables("CORPO").Columns.Add("xxo_reso")
            If Not ds.Tables("CORPO").Columns.Contains("xxo_gruppo") Then
                ds.Tables("CORPO").Columns.Add("xxo_gruppo")
            End If
            If Not ds.Tables("CORPO").Columns.Contains("xxo_sotgru") Then
                ds.Tables("CORPO").Columns.Add("xxo_sotgru")
            End If
            If Not ds.Tables("CORPO").Columns.Contains("xxo_listpromo") Then
                ds.Tables("CORPO").Columns.Add("xxo_listpromo")
            End If
            If Not ds.Tables("CORPO").Columns.Contains("xxo_valoreiva") Then
                ds.Tables("CORPO").Columns.Add("xxo_valoreiva", GetType(Decimal))
            End If
            ' xxo_reso and xxo_bnew are unguarded, so the MOVCOM, MOVMAG or MOVORD defaults must
            ' not contain them.
            ds.Tables("CORPO").Columns.Add("xxo_bnew")
            If Not ds.Tables("CORPO").Columns.Contains("xxo_prznet") Then
                ds.Tables("CORPO").Columns.Add("xxo_prznet", GetType(Decimal))
            End If
            ' Typed to match what ApriVerificaGiftCard writes: a one-letter code in xxo_gift and
            ' Decimal residuals in xxo_giftres and xxo_giftresiva.
            ds.Tables("CORPO").Columns.Add("xxo_gift", GetType(String))
            ds.Tables("CORPO").Columns.Add("xxo_giftres", GetType(Decimal))
            ds.Tables("CORPO").Columns.Add("xxo_giftresiva", GetType(Decimal))

            ds.Tables("CORPO").Columns.Add("xxo_giftasaldo", GetType(String))
            ds.Tables("CORPO").Columns.Add("xxo_comanda", GetType(Integer))
            If Not ds.Tables("CORPO").Columns.Contains("xxo_art62") Then
                ds.Tables("CORPO").Columns.Add("xxo_art62", GetType(String))
            End If
            ' Every new CORPO row starts with xxo_bnew "S" and xxo_gift "N" until
            ' ApriVerificaGiftCard classifies it.
            ds.Tables("CORPO").Columns("xxo_bnew").DefaultValue = "S"
            ds.Tables("CORPO").Columns("xxo_gift").DefaultValue = "N"

            If strTipo = "C" Then

                ' The many CORPO columns for type "C" are all guarded, so they tolerate being
                ' present in the MOVCOM defaults.
                If Not ds.Tables("CORPO").Columns.Contains("xxo_tipoopz") Then
                    ds.Tables("CORPO").Columns.Add("xxo_tipoopz")
                End If
                If Not ds.Tables("CORPO").Columns.Contains("xxo_geslotti") Then
                    ds.Tables("CORPO").Columns.Add("xxo_geslotti")
                End If
                If Not ds.Tables("CORPO").Columns.Contains("xxo_gesubic") Then
                    ds.Tables("CORPO").Columns.Add("xxo_gesubic")
                End If
                If Not ds.Tables("CORPO").Columns.Contains("xxo_gescomm") Then
                    ds.Tables("CORPO").Columns.Add("xxo_gescomm")
                End If
                If Not ds.Tables("CORPO").Columns.Contains("xxo_gestmatr") Then
                    ds.Tables("CORPO").Columns.Add("xxo_gestmatr")
                End If
                If Not ds.Tables("CORPO").Columns.Contains("xxo_gesfasi") Then
                    ds.Tables("CORPO").Columns.Add("xxo_gesfasi")
                End If
                'CODTAGLIA NEL CORPO DOCUMENTO IMPORTANTE PER I CICLI FATTURABILI
                If Not ds.Tables("CORPO").Columns.Contains("xxo_codtagl") Then
                    ds.Tables("CORPO").Columns.Add("xxo_codtagl")
                End If
                If Not ds.Tables("CORPO").Columns.Contains("xxo_codcfam") Then
                    ds.Tables("CORPO").Columns.Add("xxo_codcfam")
                End If
                If Not ds.Tables("CORPO").Columns.Contains("xxo_codiva") Then
                    ds.Tables("CORPO").Columns.Add("xxo_codiva")
                End If
                'fase 
                If Not ds.Tables("CORPO").Columns.Contains("xxo_fase") Then
                    ds.Tables("CORPO").Columns.Add("xxo_fase")
                End If
                'Contropartita 
                If Not ds.Tables("CORPO").Columns.Contains("xxo_controp") Then
                    ds.Tables("CORPO").Columns.Add("xxo_controp")
                End If
                'Contropartita 2 
                If Not ds.Tables("CORPO").Columns.Contains("xxo_contocon") Then
                    ds.Tables("CORPO").Columns.Add("xxo_contocon")
                End If
                If Not ds.Tables("CORPO").Columns.Contains("xxo_codcena") Then
                    ds.Tables("CORPO").Columns.Add("xxo_codcena")
                End If
                If Not ds.Tables("CORPO").Columns.Contains("xxo_codclie") Then
                    ds.Tables("CORPO").Columns.Add("xxo_codclie")
                End If

                If Not ds.Tables("CORPO").Columns.Contains("xxo_magaz") Then
                    ds.Tables("CORPO").Columns.Add("xxo_magaz")
                End If
                If Not ds.Tables("CORPO").Columns.Contains("xxo_magaz2") Then
                    ds.Tables("CORPO").Columns.Add("xxo_magaz2")
                End If

                If Not ds.Tables("CORPO").Columns.Contains("xxo_commeca") Then
                    ds.Tables("CORPO").Columns.Add("xxo_commeca")
                End If

                If Not ds.Tables("CORPO").Columns.Contains("xxo_coddivi") Then
                    ds.Tables("CORPO").Columns.Add("xxo_coddivi")
                End If

                If Not ds.Tables("CORPO").Columns.Contains("xxo_orultagg") Then
                    ds.Tables("CORPO").Columns.Add("xxo_orultagg")
                End If

                If Not ds.Tables("CORPO").Columns.Contains("xxo_lottox") Then
                    ds.Tables("CORPO").Columns.Add("xxo_lottox")
                End If
                If Not ds.Tables("CORPO").Columns.Contains("xxo_codtpro") Then
                    ds.Tables("CORPO").Columns.Add("xxo_codtpro")
                End If
                If Not ds.Tables("CORPO").Columns.Contains("xxo_causale") Then
                    ds.Tables("CORPO").Columns.Add("xxo_causale")
                End If
                If Not ds.Tables("CORPO").Columns.Contains("xxo_causale2") Then
                    ds.Tables("CORPO").Columns.Add("xxo_causale2")
                End If

                ' Giacenze di magazzino
                If Not ds.Tables("CORPO").Columns.Contains("xxo_esist") Then
                    ds.Tables("CORPO").Columns.Add("xxo_esist")
                End If
                If Not ds.Tables("CORPO").Columns.Contains("xxo_esist2") Then
                    ds.Tables("CORPO").Columns.Add("xxo_esist2")
                End If

            ElseIf strTipo = "O" Then

                'colonne CORPO
                ds.Tables("CORPO").Columns.Add("ec_causale")
                ' Type "O" adds these ec_ columns without guards, so the MOVORD defaults must not
                ' already supply them.
                ds.Tables("CORPO").Columns.Add("ec_causale2")
                'RIFERIMENTI PER ANNULLAMENTO DEL DOCUMENTO
                ds.Tables("CORPO").Columns.Add("ec_orriga")
                ds.Tables("CORPO").Columns.Add("ec_ornum")
                ds.Tables("CORPO").Columns.Add("ec_orserie")
                ds.Tables("CORPO").Columns.Add("ec_ortipo")
                ds.Tables("CORPO").Columns.Add("ec_oranno")
                ds.Tables("CORPO").Columns.Add("ec_flstat")
                ds.Tables("CORPO").Columns.Add("ec_codnomc")
                ds.Tables("CORPO").Columns.Add("ec_massakg")
                ds.Tables("CORPO").Columns.Add("ec_massaum2")

                ds.Tables("CORPO").Columns.Add("ec_nmatric")
                ds.Tables("CORPO").Columns.Add("ec_actipo")
                ds.Tables("CORPO").Columns.Add("ec_acanno")
                ds.Tables("CORPO").Columns.Add("ec_acserie")
                ds.Tables("CORPO").Columns.Add("ec_acnum")
                ds.Tables("CORPO").Columns.Add("ec_percvst")
                ds.Tables("CORPO").Columns.Add("ec_valstat")
                ds.Tables("CORPO").Columns.Add("ec_proorig")


                ' In the "O" branch xxo_causale, xxo_causale2 and xxo_orultagg are unguarded,
                ' whereas the "C" branch guards them.
                ds.Tables("CORPO").Columns.Add("xxo_causale")
                ds.Tables("CORPO").Columns.Add("xxo_causale2")
                ds.Tables("CORPO").Columns.Add("xxo_orultagg")

                ' Giacenze di magazzino
                If Not ds.Tables("CORPO").Columns.Contains("xxo_esist") Then
                    ds.Tables("CORPO").Columns.Add("xxo_esist")
                End If
                If Not ds.Tables("CORPO").Columns.Contains("xxo_esist2") Then
                    ds.Tables("CORPO").Columns.Add("xxo_esist2")
                End If

            End If

            ' These shared fields are how the rest of the class reaches the tables; they are
            ' assigned only after every column exists.
            dsShared = ds
            dttEt = dsShared.Tables("TESTA")
            dttEc = dsShared.Tables("CORPO")
            If strTipo <> "O" Then
                ' DataTableCollection returns Nothing for a missing name. For type "D", which does
                ' not create TESTAC here, dttEtc holds whatever TESTAC ds already had, or Nothing.
                dttEtc = dsShared.Tables("TESTAC")
            End If


            ' Handlers are attached last, so edits to TESTA and CORPO rows from now on go through
            ' the Before/After routines. Each call adds another subscription.
            AddHandler dttEt.ColumnChanging, AddressOf BeforeColUpdate_TESTA
            AddHandler dttEt.ColumnChanged, AddressOf AfterColUpdate_TESTA
            AddHandler dttEc.ColumnChanging, AddressOf BeforeColUpdate_CORPO
            AddHandler dttEc.ColumnChanged, AddressOf AfterColUpdate_CORPO


            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try


    End Function

#End Region 	' Methods 

End Class
