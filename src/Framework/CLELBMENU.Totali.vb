' Document totals and payment instalments.
Partial Public Class CLELBMENU

    ''' <summary>What CalcolaDoc is asked to compute, and the sales/purchase settings it uses.</summary>
    Public Class Parametri
        ''' <summary>The calling program (for example "BSREGSRE").</summary>
        Public strNomProg As String = ""
        Public bNew As Boolean
        Public bDocEmesso As Boolean
        Public bCalcolaBolli As Boolean
        Public bCalcolaColli As Boolean
        Public bCalcolaColliPesiSuDocAperti As Boolean
        Public bCalcolaPesoLordo As Boolean
        Public bCalcolaPesoNetto As Boolean
        Public bCalcPesi As Boolean
        Public bNoPesiSuRigheKitFittizie As Boolean
        Public bNonCalcolaProvvig As Boolean
        Public bSbloccaIva As Boolean
        Public bSegueFatt As Boolean
        Public strCalcolaSpeseTrasp As String = ""
        Public bUsaVettore1perCalcoloSpeseTrasp As Boolean
        Public nGestScostAcconti As Integer
        Public dImpoScostAcconti As Decimal
        Public nCodese As Integer
        Public nPeacIva15 As Integer
        Public nPeacIvainc As Integer
        Public nPeveIva15 As Integer
        Public nPeveIvaInc As Integer
        Public bDeterminaBolliSuOperazEsenti As Boolean
        Public bIncassoTotalePagContanti As Boolean
    End Class

    ''' <summary>
    ''' Header results of CalcolaDoc. The VAT breakdown has 8 slots (index 0 to 7 for
    ''' et_codiva_1..8) and the counterpart breakdown 20 (index 0 to 19 for tm_ccontr_1..20).
    ''' </summary>
    Public Class OutTestata
        Public dTotSpese As Decimal
        Public dTotIva As Decimal
        Public dTotImpon As Decimal
        Public dTotMerce As Decimal
        Public dTotomag As Decimal
        Public dTotcoll As Decimal
        Public dPeso As Decimal
        Public dPesonetto As Decimal
        Public dImpprov As Decimal
        Public dTotprov As Decimal
        Public dTotprov2 As Decimal
        Public dTotlordo As Decimal
        Public dTotdoc As Decimal
        Public dAbbuono As Decimal
        Public dPagato As Decimal
        Public dSpeinc As Decimal
        Public dSpeacc As Decimal
        Public dBolli As Decimal
        ''' <summary>What is left to pay; negative when change is due.</summary>
        Public dRimanenza As Decimal
        Public dTotquant As Decimal
        Public nCodiva(7) As Integer
        Public dImponib(7) As Decimal
        Public dImposta(7) As Decimal
        Public nCcontr(19) As Integer
        Public dImpocont(19) As Decimal
    End Class

    ''' <summary>Line results of CalcolaDoc: one element per line of the document.</summary>
    Public Class OutCorpo
    End Class

    ''' <summary>
    ''' Input and output of CalcolaScad. The instalment arrays are indexed from 1 (slot 0 unused),
    ''' like the instalment-type array passed with them.
    ''' </summary>
    Public Class ParamCalcScad
        Public nCodpaga As Integer
        ''' <summary>Reference date as a short date string.</summary>
        Public strDatrif As String = ""
        Public dTotfat As Decimal
        Public dTotfatval As Decimal
        Public dIva As Decimal
        Public dIvaval As Decimal
        Public dSpese As Decimal
        Public dSpeseval As Decimal
        Public strDatsca(60) As String
        Public dImpsca(60) As Decimal
        Public dImpscaval(60) As Decimal
    End Class

    ''' <summary>
    ''' Computes the totals of a document (header row and lines) into oTestata and one OutCorpo
    ''' per line; strErr receives a message to show, also on success.
    ''' </summary>
    Public Overridable Function CalcolaDoc(ByVal strDitta As String, ByVal oclPar As Parametri, ByVal dtrEt As DataRow, ByVal dttEtc As DataTable, _
                                           ByVal dttEc As DataTable, ByRef oTestata As OutTestata, ByRef oCorpo() As OutCorpo, _
                                           ByRef strErr As String) As Boolean
        Throw New NotImplementedException("CalcolaDoc")
    End Function

    ''' <summary>
    ''' Splits the amount due by payment nCodpaga into instalments: dates, amounts and instalment
    ''' types go into the arrays from index 1; returns the number of instalments.
    ''' </summary>
    Public Overridable Function CalcolaScad(ByVal strDitta As String, ByVal nCodpaga As Integer, ByVal strDatrif As String, ByVal dTotfat As Decimal, _
                                            ByVal dTotfatval As Decimal, ByVal dIva As Decimal, ByVal dIvaval As Decimal, ByVal dSpese As Decimal, _
                                            ByVal dSpeseval As Decimal, ByRef strDatsca() As String, ByRef dImpsca() As Decimal, _
                                            ByRef dImpscaval() As Decimal, ByRef nTippaga() As Integer, ByRef strMsg As String, _
                                            ByVal nCodvalu As Integer, ByVal lConto As Integer) As Integer
        Throw New NotImplementedException("CalcolaScad")
    End Function

    ''' <summary>The payment code of the customer for the given bill/invoice type (0 when none).</summary>
    Public Overridable Function LeggiCodpagaCltipb(ByVal strDitta As String, ByVal lConto As Integer, ByVal nTipobf As Integer) As Integer
        Throw New NotImplementedException("LeggiCodpagaCltipb")
    End Function

End Class
