''' <summary>
''' Data layer of the retail entities: personalisations, decimals, VAT.
''' </summary>
Partial Public Class CLDRECORE
    Inherits CLD__BASE

    ''' <summary>A personalisation of the company: True when set, with its values in column val.</summary>
    Public Overridable Function LeggiPers(ByVal strDitta As String, ByVal strNome As String, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT val FROM PERSONAL WHERE codditt = @p0 AND pe_nome = @p1 ORDER BY pe_riga", strDitta, strNome)
        Return dtt.Rows.Count > 0
    End Function

    ''' <summary>Decimals of amounts in a currency (0 = the company's).</summary>
    Public Overridable Function TrovaNdec(ByVal nValuta As Integer) As Integer
        If nValuta = 0 Then Return oApp.NDecImporti
        Return CLN__STD.NTSCInt(OpenRecordset("SELECT tb_decimp FROM TABVALU WHERE codditt = @p0 AND tb_codvalu = @p1", oApp.Ditta, nValuta).Rows(0)(0))
    End Function

    ''' <summary>Decimals of unit prices in a currency (0 = the company's).</summary>
    Public Overridable Function TrovaNdecSuPrzUn(ByVal nValuta As Integer) As Integer
        If nValuta = 0 Then Return oApp.NDecPrzUn
        Return CLN__STD.NTSCInt(OpenRecordset("SELECT tb_decpru FROM TABVALU WHERE codditt = @p0 AND tb_codvalu = @p1", oApp.Ditta, nValuta).Rows(0)(0))
    End Function

End Class
