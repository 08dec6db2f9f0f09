''' <summary>
''' One request to CLELBMENU.CercaCondCommerciali: what to look up (the bCalcola* flags and
''' Input) and what was found (OutputPrezzo, OutputSconti, OutputProvvAgente1/2).
''' </summary>
Public Class NTSCondCommerciali

    ''' <summary>The data of the line and document the conditions are looked up for.</summary>
    Public Class InputCond
        Public strDitta As String = ""
        Public strCodart As String = ""
        Public lConto As Integer
        Public lDestdiv As Integer
        Public nListino As Integer
        Public bGestionePrezzi As Boolean
        Public strUnmis As String = ""
        Public strUmp As String = ""
        Public nFase As Integer
        ''' <summary>"P": valued at price.</summary>
        Public strTipoval As String = ""
        Public bConspromo As Boolean
        ''' <summary>The promotion/price type of the line; -1 looks for the lowest price over all of them.</summary>
        Public nCodpromo As Integer
        Public bRetail As Boolean
        Public dtDatdoc As Date
        Public bPrezziPerUnmis As Boolean
        Public bConsideraPrezziUnmis As Boolean
        Public dQuant As Decimal
        Public dColli As Decimal
        ''' <summary>Discount class of the article.</summary>
        Public nClscar As Integer
        ''' <summary>Discount class of the customer.</summary>
        Public nClscan As Integer
        Public strPrzNet As String = ""
        ''' <summary>Commission class of the article.</summary>
        Public nClprar As Integer
        ''' <summary>Commission class of the customer.</summary>
        Public nClpran As Integer
        Public nCodage1 As Integer
        Public nCodage2 As Integer
        Public dSconto1 As Decimal
        Public dSconto2 As Decimal
        Public dSconto3 As Decimal
        Public dSconto4 As Decimal
        Public dSconto5 As Decimal
        Public dSconto6 As Decimal
        Public dScontT1 As Decimal
        Public dScontT2 As Decimal
        Public dPrezzo As Decimal
    End Class

    ''' <summary>The price found.</summary>
    Public Class OutPrezzo
        Public dPrezzo As Decimal
        Public dPrelist As Decimal
        ''' <summary>Progressive of the price row applied (lc_progr).</summary>
        Public lProgr As Integer
        ''' <summary>How the price depends on the quantity.</summary>
        Public nPerqta As Integer
        Public strPrzNet As String = ""
        ''' <summary>"S" for a special price.</summary>
        Public strTipoval As String = ""
    End Class

    ''' <summary>The discounts found, with the validity and quantity band of the row applied.</summary>
    Public Class OutSconti
        Public dSconto1 As Decimal
        Public dSconto2 As Decimal
        Public dSconto3 As Decimal
        Public dSconto4 As Decimal
        Public dSconto5 As Decimal
        Public dSconto6 As Decimal
        Public nPerqta As Integer
        Public dtDaData As Date
        Public dtAData As Date
        Public dDaQuant As Decimal
        Public dAquant As Decimal
        ''' <summary>Kind of discount row applied ("A" to "F"); "" when none.</summary>
        Public strTipoval As String = ""
    End Class

    ''' <summary>The commission found for one agent: percentage, value and a message.</summary>
    Public Class OutProvv
        Public dProvv As Decimal
        Public dVprovv As Decimal
        Public strError As String = ""
    End Class

    Public bCalcolaPrezzo As Boolean
    Public bCalcolaSconti As Boolean
    Public bCalcolaProvvigioni As Boolean

    Public Input As New InputCond
    Public OutputPrezzo As New OutPrezzo
    Public OutputSconti As New OutSconti
    Public OutputProvvAgente1 As New OutProvv
    Public OutputProvvAgente2 As New OutProvv

End Class
