' Lines and pricing: commercial conditions, unit conversions, article look-ups, lots and
' promotions.
Partial Public Class CLELBMENU

    ''' <summary>True when the price must come from the older CercaPrezzo instead of CercaCondCommerciali.</summary>
    Public bUsaVecchiaCercaPrezzo As Boolean
    ''' <summary>True when the discounts must come from the older CercaSconti.</summary>
    Public bUsaVecchiaCercaSconti As Boolean
    ''' <summary>True when the commissions must come from the older CercaProvv.</summary>
    Public bUsaVecchiaCercaProvvigioni As Boolean

#Region "Commercial conditions"

    ''' <summary>
    ''' Looks up the conditions described by oCond.Input and fills OutputPrezzo, OutputSconti and
    ''' the agent outputs for each bCalcola* flag set.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali(ByRef oCond As NTSCondCommerciali) As Boolean
        Throw New NotImplementedException("CercaCondCommerciali")
    End Function

    ''' <summary>
    ''' Older price look-up: net price (dPrezzo) and list price (dPrelist) of an article for a
    ''' customer, list, unit and quantity, with the net-price flags and the quantity rule nPerqta.
    ''' lDestdiv and nCodvalu are 0 at every call; dttArtico and dttAnagra are passed as Nothing.
    ''' </summary>
    Public Overridable Function CercaPrezzo(ByVal strDitta As String, ByVal strCodart As String, ByVal nTipoPrezzo As Integer, ByVal lConto As Integer, _
                                            ByVal nListino As Integer, ByVal strUnmis As String, ByVal nFase As Integer, ByVal strTipoval As String, _
                                            ByVal bConspromo As Boolean, ByVal nCodtpro As Integer, ByVal lDestdiv As Integer, ByVal dtDatdoc As Date, _
                                            ByVal nCodvalu As Integer, ByVal dQuant As Decimal, ByRef dPrezzo As Decimal, ByRef dPrelist As Decimal, _
                                            ByRef nFasePrezzo As Integer, ByRef strPrzNet As String, ByRef nPerqta As Integer, _
                                            ByRef dPreziva As Decimal, ByRef dPrelistiva As Decimal, ByRef dPrezzoUnita As Decimal, _
                                            ByRef strOperaz As String, ByRef strPrzNetList As String, ByVal strTipork As String, _
                                            ByVal dttArtico As DataTable, ByVal dttAnagra As DataTable) As Boolean
        Throw New NotImplementedException("CercaPrezzo")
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
        Throw New NotImplementedException("CercaSconti")
    End Function

    ''' <summary>
    ''' Older commission look-up for agent nCodage on a line: percentage dProvv, value dVprovv, and
    ''' a message in strError. True when a commission row applies.
    ''' </summary>
    Public Overridable Function CercaProvv(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal nClprar As Integer, _
                                           ByVal nClpran As Integer, ByVal strTipoval As String, ByVal bConspromo As Boolean, ByVal nCodtpro As Integer, _
                                           ByVal dtDatdoc As Date, ByVal nCodage As Integer, ByVal dSconto1 As Decimal, ByVal dSconto2 As Decimal, _
                                           ByVal dSconto3 As Decimal, ByVal dSconto4 As Decimal, ByVal dSconto5 As Decimal, ByVal dSconto6 As Decimal, _
                                           ByVal dScontT1 As Decimal, ByVal dScontT2 As Decimal, ByVal dPrezzo As Decimal, ByVal strPrzNet As String, _
                                           ByVal dQuant As Decimal, ByRef dProvv As Decimal, ByRef strError As String, ByRef nTipoProvv As Integer, _
                                           ByRef dVprovv As Decimal, ByVal strTipork As String) As Boolean
        Throw New NotImplementedException("CercaProvv")
    End Function

    ''' <summary>Converts dPrezzo, a price per primary unit, into a price per unit strUnmis.</summary>
    Public Overridable Function ConvertiPrezzoperUM(ByVal strDitta As String, ByVal strCodart As String, ByVal strUnmis As String, _
                                                    ByRef dPrezzo As Decimal, ByVal nDecimali As Integer) As Boolean
        Throw New NotImplementedException("ConvertiPrezzoperUM")
    End Function

    ''' <summary>True when agent nCodage has commissions from the commission tables.</summary>
    Public Overridable Function AgenteGestitoSCPR(ByVal strDitta As String, ByVal nCodage As Integer) As Boolean
        Throw New NotImplementedException("AgenteGestitoSCPR")
    End Function

    ''' <summary>True when the price of the article is kept per unit strUnmis rather than per primary unit.</summary>
    Public Overridable Function GestioneUMPrezzo(ByVal bGestionePrezzi As Boolean, ByVal strNomProg As String, ByVal strTipo As String, _
                                                 ByVal bAcquisti As Boolean, ByVal strCodart As String, ByVal strUnmis As String, _
                                                 ByVal strDitta As String) As Boolean
        Throw New NotImplementedException("GestioneUMPrezzo")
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
        Throw New NotImplementedException("ConvQuantUM")
    End Function

    ''' <summary>
    ''' Converts dColli in unit strUnmis (with the line's measures) into dQuant in the primary
    ''' unit, rounded to nDecimali; bConvertita tells whether a conversion took place and strErr
    ''' receives a warning. The last seven arguments are as in ConvQuantUM.
    ''' </summary>
    Public Overridable Function ConvQuantUMP(ByVal strDitta As String, ByVal strCodart As String, ByVal strUnmis As String, ByVal dColli As Decimal, _
                                             ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, _
                                             ByRef dQuant As Decimal, ByRef bConvertita As Boolean, ByRef strErr As String, ByVal nDecimali As Integer, _
                                             ByVal strUnmisArt As String, ByVal strUnmis2Art As String, ByVal dConverArt As Decimal, _
                                             ByVal strConfez2Art As String, ByVal dQtacon2Art As Decimal, ByVal strUm4Art As String, _
                                             ByVal strMisuraArt As String) As Boolean
        Throw New NotImplementedException("ConvQuantUMP")
    End Function

    ''' <summary>Converts dQuant in the primary unit into dMassaUm2, the quantity in the article's Intrastat second unit.</summary>
    Public Overridable Function ConvQuantUMIntra2(ByVal strDitta As String, ByVal strCodart As String, ByVal strUmp As String, ByVal dQuant As Decimal, _
                                                  ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, _
                                                  ByRef dMassaUm2 As Decimal, ByVal nDecimali As Integer) As Boolean
        Throw New NotImplementedException("ConvQuantUMIntra2")
    End Function

#End Region

#Region "Article look-ups and lots"

    ''' <summary>
    ''' Decodes an EAN128 barcode into dttDatiBarcode, one row per element found (article, phase,
    ''' unit, packs, quantity, lot, dates, serial number).
    ''' </summary>
    Public Overridable Function TrascodificaBarcodeEan128(ByVal strDitta As String, ByVal strNomProg As String, ByVal strIn As String, _
                                                          ByVal strBarcode As String, ByRef dttDatiBarcode As DataTable) As Boolean
        Throw New NotImplementedException("TrascodificaBarcodeEan128")
    End Function

    ''' <summary>The article code linked to the customer/supplier article code strCodarfo of account lConto ("" when none).</summary>
    Public Overridable Function TrovaCodartDaCodarfo(ByVal strCodarfo As String, ByVal lConto As Integer, ByVal strDitta As String, _
                                                     ByVal strTctaglia As String) As String
        Throw New NotImplementedException("TrovaCodartDaCodarfo")
    End Function

    ''' <summary>Description, internal description and notes of the article in language nLingua; True when found.</summary>
    Public Overridable Function TrovaCodartDescrLingua(ByVal strDitta As String, ByVal strCodart As String, ByVal nLingua As Integer, _
                                                       ByRef strDescr As String, ByRef strDesint As String, ByRef strNote As String) As Boolean
        Throw New NotImplementedException("TrovaCodartDescrLingua")
    End Function

    ''' <summary>The location of the article in warehouse nMagaz ("" when none).</summary>
    Public Overridable Function TrovaUbicazionePerMagazzino(ByVal strDitta As String, ByVal strCodart As String, ByVal nMagaz As Integer) As String
        Throw New NotImplementedException("TrovaUbicazionePerMagazzino")
    End Function

    ''' <summary>Creates, when missing, the lot strLottox of the article with its dates; strMsg receives a warning.</summary>
    Public Overridable Function CreaAnalottiDaLottox(ByVal strDitta As String, ByVal strCodart As String, ByVal strDatdoc As String, _
                                                     ByRef strLottox As String, ByVal strStato As String, ByVal lConto As Integer, _
                                                     ByRef strMsg As String, ByVal strDatprod As String, ByVal strDatscad As String) As Boolean
        Throw New NotImplementedException("CreaAnalottiDaLottox")
    End Function

    ''' <summary>The lots to take the line's quantity from, in dttLotti (alo_lotto, lp_esist), in the order of strTipscarlotx.</summary>
    Public Overridable Function ScaricaLottox_CercaLotti(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, _
                                                         ByVal lConto As Integer, ByVal strTipscarlotx As String, ByVal strDatdoc As String, _
                                                         ByVal nMagaz As Integer, ByVal dQuant As Decimal, ByVal strTipork As String, _
                                                         ByVal nTipobf As Integer, ByVal nCausale As Integer, ByVal dttCorpo As DataTable, _
                                                         ByRef dttLotti As DataTable) As Boolean
        Throw New NotImplementedException("ScaricaLottox_CercaLotti")
    End Function

#End Region

#Region "Promotions"

    ''' <summary>
    ''' Loads the promotions valid for the customer, store and date/time into dttPromo, and their
    ''' gifts into dsPromoOmaggi.
    ''' </summary>
    Public Overridable Function CaricaPromozioni(ByVal strDitta As String, ByVal strNomProg As String, ByVal lConto As Integer, _
                                                 ByVal lCoddest As Integer, ByVal dtDatpromo As Date, ByVal dOrpromo As Decimal, _
                                                 ByVal lBlocchi() As Integer, ByVal nCodrere As Integer, ByVal nCodstab As Integer, _
                                                 ByVal lCausaleScontiPiede As Integer, ByRef dttPromo As DataTable, _
                                                 ByRef dsPromoOmaggi As DataSet) As Boolean
        Throw New NotImplementedException("CaricaPromozioni")
    End Function

    ''' <summary>Removes from the lines of oPromo what the promotions applied earlier.</summary>
    Public Overridable Function AnnullaPromozioni(ByVal oPromo As NTSPromozioni) As Boolean
        Throw New NotImplementedException("AnnullaPromozioni")
    End Function

    ''' <summary>Applies the loaded promotions to the lines of oPromo.</summary>
    Public Overridable Function CalcolaPromozioni(ByVal oPromo As NTSPromozioni) As Boolean
        Throw New NotImplementedException("CalcolaPromozioni")
    End Function

    ''' <summary>Works out the gifts the lines of oPromo are entitled to, into its dttOmaggi.</summary>
    Public Overridable Function CalcolaOmaggiDaPromozioni(ByVal oPromo As NTSPromozioni) As Boolean
        Throw New NotImplementedException("CalcolaOmaggiDaPromozioni")
    End Function

    ''' <summary>Adds the chosen gift articles of oPromo to its lines.</summary>
    Public Overridable Function AggiungiArticoliOmaggio(ByVal oPromo As NTSPromozioni) As Boolean
        Throw New NotImplementedException("AggiungiArticoliOmaggio")
    End Function

#End Region

End Class
