''' <summary>
''' The state CLELBMENU's promotion methods work on: the loaded promotions and gifts, the sale's
''' header and lines, and the register settings in Parametri.
''' </summary>
Public Class NTSPromozioni

    ''' <summary>Register settings the promotions depend on.</summary>
    Public Class ParamPromo
        Public strDitta As String = ""
        ''' <summary>True when called from the point of sale.</summary>
        Public bDaGPV As Boolean
        Public strCodRepc As String = ""
        Public strPromoNoStornoResi As String = ""
        Public nPeacIvainc As Integer
        Public strStampaRigaOmaggi As String = ""
        Public lCodivaOmaggi As Integer
        Public strOmaggiDesel As String = ""
        ''' <summary>Causale of the footer-discount rows; 0 until set.</summary>
        Public lCausaleScontiPiede As Integer = 0
    End Class

    Public dttPromo As DataTable
    Public dsPromoOmaggi As DataSet
    Public dttEc As DataTable
    Public dttEt As DataTable
    Public dttOmaggi As DataTable
    Public Parametri As New ParamPromo

End Class
