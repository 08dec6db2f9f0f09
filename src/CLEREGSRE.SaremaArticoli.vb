' Builds the text command lines that a cash register reads, one kind of record per method, each
' appended to a StreamWriter the caller supplies. Article, loyalty card, tax code, payment, return
' practice and fee lines are all built from shared state: the document header row in dttEt, the
' customer row in dttClie, the register configuration in dttRegistratore and the REPRATRESI table
' in dsShared. Commands are comma-separated fields ending in ";", and money amounts are written in
' cents. Every method handles errors the same way: it rethrows them as NTSException when
' GestErrorCallThrow allows, and otherwise raises them as a remote event.
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports System.Math
Imports SytaVan.CLE__STD
Imports SytaVan.CLD__STD
Imports System.IO

Partial Public Class CLEREGSRE
  Inherits CLERECORE


#Region " Dichiarazione Variabili"

#Region " Sarema - Custom"
#End Region

#End Region


  ''' <summary>
  ''' Writes one document line as a PLUD command, possibly preceded by PRNT detail lines. It returns
  ''' True on success, or when the line is skipped. If an error is reported as an event instead of
  ''' being thrown, the function ends without Return and so yields False.
  ''' </summary>
  Public Overridable Function GeneraFileSarema_ScriviArticolo(ByVal dtrT As DataRow, ByVal nMaxCharDesArt As Integer, ByVal bEsponiValoreNetto As Boolean, ByVal dQuant As Decimal, ByVal bNoFisc As Boolean, ByRef w1 As StreamWriter) As Boolean
    Try
      Dim dttTemp As New DataTable
      Dim dImportoArticolo As Decimal
      Dim strCodArticolo As String
      Dim strDescrArticolo As String = ""
      Dim strReparto As String = ""
      Dim dtrTabciva As DataRow
      Dim nCodReparto As Integer
      ' The department set on the VAT code takes precedence over the one set on the article.
      dtrTabciva = GetTabcivaRow(NTSCInt(dtrT("ec_codiva")))

      ' This branch expects ValidaCodiceArticolo to fill dttTemp with at least one row, and an
      ' article department of zero falls back to department 1.
      If NTSCInt(dtrTabciva("tb_reparto")) = 0 Then
        Call ValidaCodiceArticolo(dtrT("ec_codart").ToString, "", dttTemp)
        nCodReparto = NTSCInt(IIf(NTSCInt(dttTemp.Rows(0)("ar_reparto")) = 0, 1, NTSCInt(dttTemp.Rows(0)("ar_reparto"))))
        ' The department is always written with two digits, so 3 becomes "03".
        strReparto = nCodReparto.ToString("00")
      Else
        nCodReparto = NTSCInt(dtrTabciva("tb_reparto"))
        strReparto = nCodReparto.ToString("00")
      End If

      ' The serial is padded or cut to exactly 13 characters, so "ABC" becomes "ABC" followed by
      ' ten spaces.
      strCodArticolo = "PLUD,CODE[" & NTSCStr(dtrT("ec_matric")).PadRight(13).Substring(0, 13) & "]," & "n" & strReparto
      dttTemp.Clear()

      ' Nothing is written for lines with a non-zero ec_acnum, or for gift card lines unless gift
      ' card sales are enabled.
      If NTSCInt(dtrT("ec_acnum")) = 0 AndAlso (NTSCStr(dtrT("xxo_gift")) = "N" OrElse bVenditaGiftCardSarema) Then

        ' Non-fiscal lines carry a zero price and only the quantity.
        If bNoFisc Then
          strCodArticolo = strCodArticolo & ",P" & 0 & _
                     ",q" & CDblSQL(dQuant)
        Else
          ' The net line total is sent in any of these cases: the caller asks for it, the quantity
          ' is negative and tb_cfgchk1 is set, the status is X, O, M or P, or any return-practice
          ' row exists.
          If bEsponiValoreNetto OrElse (NTSCDec(dtrT("ec_quant")) < 0 AndAlso NTSCStr(dttRegistratore.Rows(0)("tb_cfgchk1")) = "S") _
             OrElse NTSCStr(dtrT("ec_stasino")) = "X" OrElse NTSCStr(dtrT("ec_stasino")) = "O" OrElse NTSCStr(dtrT("ec_stasino")) = "M" OrElse NTSCStr(dtrT("ec_stasino")) = "P" OrElse dsShared.Tables("REPRATRESI").Rows.Count > 0 Then          'va esposto il valore netto
            ' The unit price is scaled by quantity over ec_perqta, which must be non-zero. The
            ' seven percentage discounts are applied one after another, the absolute value
            ' discount is subtracted, and the result is rounded and then multiplied by the header
            ' discount factor. Example: price 10, quantity 2, ec_perqta 1, ec_scont1 10, all else
            ' zero, factor 1: 20 × 0.9 = 18.00.
            dImportoArticolo = ArrDbl(ArrDbl(NTSCDec(dtrT("ec_preziva")) * dQuant / NTSCDec(dtrT("ec_perqta")) _
                       * (100 - NTSCDec(dtrT("ec_scont1"))) / 100 * (100 - NTSCDec(dtrT("ec_scont2"))) / 100 * (100 - NTSCDec(dtrT("ec_scont3"))) / 100 * (100 - NTSCDec(dtrT("ec_scont4"))) / 100 _
                       * (100 - NTSCDec(dtrT("ec_scont5"))) / 100 * (100 - NTSCDec(dtrT("ec_scont6"))) / 100 * (100 - NTSCDec(dtrT("ec_scontp"))) / 100 _
                       - Math.Abs(NTSCDec(dtrT("ec_scontv"))), 2) * dMoltiplicatoreScontiTestata, 2)
            ' The amount becomes cents (18.00 gives 1800) without a sign, because a refund is
            ' marked by ",R" further down.
            dImportoArticolo = ArrDbl(dImportoArticolo * 100, 0)
            dImportoArticolo = Math.Abs(dImportoArticolo)
            ' No ",q" quantity is added here, so the register takes P as the whole line amount.
            strCodArticolo = strCodArticolo & ",P" & dImportoArticolo
            ' These PRNT lines are written at once, so they come before the PLUD line, which is
            ' written at the end of the method.
            If NTSCStr(dttRegistratore.Rows(0)("tb_saqtaprzdescr")) = "S" Then
              w1.WriteLine("PRNT,: " & CDblSQL(NTSCDec(dtrT("ec_quant"))) & " X " & CDblSQL(ArrDbl(NTSCDec(dtrT("ec_preziva")), 2)) & ";")
              ' The price-per-quantity line appears only when ec_perqta, rounded to three
              ' decimals, differs from 1.
              If Not ArrDbl(NTSCDec(dtrT("ec_perqta")), 3) = 1 Then w1.WriteLine("PRNT,: Moltipl. prezzo/q.ta " & CDblSQL(NTSCDec(dtrT("ec_perqta"))) & ";")
            Else
              ' Without the detail lines, a quantity other than one is shown as a prefix to the
              ' description instead.
              If NTSCDec(dtrT("ec_quant")) <> 1 Then
                strDescrArticolo = CDblSQL(ArrDbl(NTSCDec(dtrT("ec_quant")), 2)) & "x "
              End If
            End If
          Else
            ' Gross case: the unit price in cents is sent with the quantity. nCodReparto only
            ' holds the price here, because strReparto was already built.
            nCodReparto = NTSCInt(ArrDbl(NTSCDec(dtrT("ec_preziva")) * 100, 0))
            nCodReparto = Math.Abs(nCodReparto)
            strCodArticolo = strCodArticolo & ",P" & nCodReparto & _
                         ",q" & CDblSQL(dQuant)
          End If
        End If

        strDescrArticolo = strDescrArticolo & NTSCStr(dtrT("ec_descr"))
        ' These characters are replaced by spaces because commas separate fields and ":" starts
        ' the text field in the command syntax.
        strDescrArticolo = strDescrArticolo.Replace("'", " ").Replace(",", " ").Replace("""", " ").Replace(":", " ")
        ' The description is padded or cut to exactly nMaxCharDesArt characters.
        strCodArticolo = strCodArticolo & ",:" & strDescrArticolo.PadRight(nMaxCharDesArt).Substring(0, nMaxCharDesArt)

        ' A negative quantity, or a header of type N, marks the line as a refund.
        If NTSCDec(dtrT("ec_quant")) < 0 OrElse NTSCStr(dttEt.Rows(0)("et_tipork")) = "N" Then strCodArticolo = strCodArticolo & ",R"
        Select Case NTSCStr(dtrT("ec_tipork"))
          ' The VAT rate is appended, with two decimals, only for line types A and S.
          Case "A", "S"
            strCodArticolo = strCodArticolo & ",I" & AliquotaIva(NTSCInt(dtrT("ec_codiva"))).ToString("0.00")
        End Select
        strCodArticolo = strCodArticolo & ";"
        w1.WriteLine(strCodArticolo)
      End If

      Return True

    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try
  End Function

  ''' <summary>
  ''' Writes the loyalty card block only when tb_cfgchk2 is set and the header has a card number.
  ''' The EXTL lines are numbered in order, so the closing stars take N6 when the points lines are
  ''' present and N4 when they are not.
  ''' </summary>
  Public Overridable Sub GeneraFileSarema_EsponiTessera(ByVal dttRegistratore As DataTable, ByVal w1 As StreamWriter, ByVal nMaxCharDesArt As Integer)
    Try
      If NTSCStr(dttRegistratore.Rows(0)("tb_cfgchk2")) = "S" And NTSCInt(dttEt.Rows(0)("et_codtes")) <> 0 Then
        w1.WriteLine("EXTL,N1,:***************")
        w1.WriteLine("EXTL,N2,:" & NTSCStr(dttClie.Rows(0)("an_descr1")).PadRight(nMaxCharDesArt).Substring(0, nMaxCharDesArt))
        w1.WriteLine("EXTL,N3,:Tess. n. " & NTSCInt(dttEt.Rows(0)("et_codtes")))
        If NTSCInt(dttEt.Rows(0)("xx_totpunti")) <> 0 Or NTSCInt(dttClie.Rows(0)("xx_punti")) <> 0 Then
          w1.WriteLine("EXTL,N4,: Punti " & NTSCInt(dttEt.Rows(0)("xx_totpunti")))
          ' The balance is the customer's stored points plus this document's points, for example
          ' 120 + 15 = 135.
          w1.WriteLine("EXTL,N5,: Saldo " & NTSCInt(dttClie.Rows(0)("xx_punti")) + NTSCInt(dttEt.Rows(0)("xx_totpunti")))

          w1.WriteLine("EXTL,N6,:***************")
        Else
          w1.WriteLine("EXTL,N4,:***************")
        End If
      End If
    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try
  End Sub

  ''' <summary>
  ''' Prints the customer's tax code or VAT number when tb_cfgchk5 is set.
  ''' </summary>
  Public Overridable Sub GeneraFileSarema_EsponiCFPIva(ByVal dttRegistratore As DataTable, ByVal w1 As StreamWriter)
    Dim strCFPIva As String
    Try
      If NTSCStr(dttRegistratore.Rows(0)("tb_cfgchk5")) = "S" Then
        ' For the generic customer, the code typed on the document header is used.
        If lClienteGenerico = NTSCInt(dttEt.Rows(0)("et_conto")) Then
          strCFPIva = NTSCStr(dttEt.Rows(0)("et_ancodfis"))
        Else
          ' Private customers use the tax code first and the VAT number as fallback. Other
          ' customers use the reverse order.
          If NTSCStr(dttClie.Rows(0)("an_privato")) = "S" Then
            strCFPIva = NTSCStr(dttClie.Rows(0)("an_codfis"))
            If strCFPIva.Trim = "" Then strCFPIva = NTSCStr(dttClie.Rows(0)("an_pariva"))
          Else
            strCFPIva = NTSCStr(dttClie.Rows(0)("an_pariva"))
            If strCFPIva.Trim = "" Then strCFPIva = NTSCStr(dttClie.Rows(0)("an_codfis"))
          End If
        End If
        ' If both codes are blank, nothing at all is printed, including the FUNC line.
        If strCFPIva.Trim <> "" Then
          w1.WriteLine("PRNT,:C.F.\P.IVA CLIENTE;")
          w1.WriteLine("PRNT,:" & strCFPIva & ";")
          w1.WriteLine("FUNC,N39;")
        End If
      End If
    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try
  End Sub

  ''' <summary>
  ''' Writes one payment command. Zero or negative amounts, and codes not found in TABPAGA, write
  ''' nothing.
  ''' </summary>
  Public Overridable Sub GeneraFileSarema_EsponiPagamento(ByVal w1 As StreamWriter, ByVal dttRegistratore As DataTable, ByVal lCodPaga As Integer, ByVal dPagato As Decimal)
    Dim dttPagamento As New DataTable
    Dim strPaga As String = ""
    Dim dTotDaPagare As Decimal
    Try
      If dPagato > 0 Then
        Call oCldGsre.ValCodiceDb(lCodPaga.ToString, strDittaCorrente, "TABPAGA", "N", "", dttPagamento, "", "", "")
        If dttPagamento.Rows.Count > 0 Then

          ' Unless the payment type is 4, the tb_cfgchk4 flag replaces dPagato with the remaining
          ' total. Example: document total 100, rounding discount 2, other payment 30 gives
          ' "CRED,V6800;".
          If NTSCInt(dttPagamento.Rows(0)("tb_tippaga")) <> 4 AndAlso NTSCStr(dttRegistratore.Rows(0)("tb_cfgchk4")) = "S" Then
            'se non è tipo credito e il flag è attivo...forzo il totale
            dTotDaPagare = NTSCDec(dttEt.Rows(0)("et_totdoc")) - NTSCDec(dttEt.Rows(0)("et_abbuono")) - NTSCDec(dttEt.Rows(0)("et_pagato2"))

            dttPagamento.Clear()
            w1.WriteLine("CRED,V" & NTSCStr(ArrDbl(dTotDaPagare * 100, 0)) & ";")
          Else
            ' The letter is compared in upper case, and any letter not listed uses the prefix in
            ' strPagamentoWPosC.
            Select Case NTSCStr(dttPagamento.Rows(0)("tb_tipincecr")).ToUpper
              Case "A" : strPaga = strPagamentoWPosA
              Case "V" : strPaga = strPagamentoWPosV
              Case "B" : strPaga = strPagamentoWPosB
              Case "F" : strPaga = strPagamentoWPosF
              Case "Z" : strPaga = strPagamentoWPosZ
              Case "P" : strPaga = strPagamentoWPosP
              Case "T" : strPaga = strPagamentoWPosT
              Case Else : strPaga = strPagamentoWPosC
            End Select
            dttPagamento.Clear()
            ' The amount is sent in cents, so 12.50 gives "V1250".
            w1.WriteLine(strPaga & ",V" & NTSCStr(ArrDbl(dPagato * 100, 0)) & ";")
          End If

        End If
      End If
    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try
  End Sub

  ''' <summary>
  ''' Prints the number from the first return-practice row. The same table forces net amounts in
  ''' GeneraFileSarema_ScriviArticolo.
  ''' </summary>
  Public Overridable Sub GeneraFileSarema_EsponiPraticaReso(ByVal w1 As StreamWriter)
    Try
      If dsShared.Tables("REPRATRESI").Rows.Count > 0 Then
        w1.WriteLine("PRNT,:PRATICA " & NTSCStr(dsShared.Tables("REPRATRESI").Rows(0)("pr_progr")) & ";")
      End If
    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try
  End Sub

  Public Overridable Sub GeneraFileSarema_AggiungiSpeseTrasporto(ByVal w1 As StreamWriter)
    Dim nIvaRif As Integer
    Dim dCoeffMoltipl As Decimal
    Try
      'simulo Iva Inclusa nei Reparti per i diversi tipi di spesa
      nIvaRif = nPeveIvaInc
      ' A positive code on the header replaces the default VAT code used for the fees.
      If NTSCInt(dttEt.Rows(0)("et_codese")) > 0 Then nIvaRif = NTSCInt(dttEt.Rows(0)("et_codese"))
      ' Multiplying by 100 plus the rate gives cents with VAT included in one step. For example,
      ' 10.00 at 22% gives 10 × 122 = 1220, which is 12.20.
      dCoeffMoltipl = 100 + AliquotaIva(nIvaRif)
      If Not NTSCDec(dttEt.Rows(0)("et_speacc")) = 0 Then
        ' Each fee becomes its own PLUD line with a blank 13-character code, department 01 and
        ' quantity 1.
        w1.WriteLine("PLUD,CODE[             ],n01" & _
                       ",P" & ArrDbl(NTSCDec(dttEt.Rows(0)("et_speacc")) * dCoeffMoltipl, 0) & _
                       ",q1,:" & oApp.Tr(Me, 129942621730849776, "Trasporto") & ";")
      End If
      If Not NTSCDec(dttEt.Rows(0)("et_speimb")) = 0 Then
        w1.WriteLine("PLUD,CODE[             ],n01" & _
                       ",P" & ArrDbl(NTSCDec(dttEt.Rows(0)("et_speimb")) * dCoeffMoltipl, 0) & _
                       ",q1,:" & oApp.Tr(Me, 129942622950724754, "Imballo") & ";")
      End If
      ' Collection fees and stamp duty are added only when their flags on the header are "S";
      ' transport and packing need only a non-zero amount.
      If Not NTSCDec(dttEt.Rows(0)("et_speinc")) = 0 AndAlso NTSCStr(dttEt.Rows(0)("et_flspinc")) = "S" Then
        w1.WriteLine("PLUD,CODE[             ],n01" & _
                       ",P" & ArrDbl(NTSCDec(dttEt.Rows(0)("et_speinc")) * dCoeffMoltipl, 0) & _
                       ",q1,:" & oApp.Tr(Me, 129942622942287038, "Incasso") & ";")
      End If
      If Not NTSCDec(dttEt.Rows(0)("et_bolli")) = 0 AndAlso NTSCStr(dttEt.Rows(0)("et_flboll")) = "S" Then
        w1.WriteLine("PLUD,CODE[             ],n01" & _
                       ",P" & ArrDbl(NTSCDec(dttEt.Rows(0)("et_bolli")) * dCoeffMoltipl, 0) & _
                       ",q1,:" & oApp.Tr(Me, 129942622934474338, "Bolli") & ";")
      End If
    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try
  End Sub


End Class
