''' <summary>
''' Data layer of the sale (CLEREGSRE).
''' </summary>
Partial Public Class CLDREGSRE
    Inherits CLDRECORE

    ''' <summary>The sales (TABPEVE) and purchase (TABPEAC) settings, row "1" of each.</summary>
    Public Overridable Function GetPevePeac(ByRef dttPeve As DataTable, ByRef dttPeac As DataTable) As Boolean
        dttPeve = OpenRecordset("SELECT * FROM TABPEVE WHERE codditt = @p0 AND tb_codpeve = 1", oApp.Ditta)
        dttPeac = OpenRecordset("SELECT * FROM TABPEAC WHERE codditt = @p0 AND tb_codpeac = 1", oApp.Ditta)
        Return True
    End Function

    ''' <summary>The cash payment: the first payment collected in cash (tb_tipincecr "C").</summary>
    Public Overridable Sub GetPagamentoContanti(ByRef lPaga As Integer, ByVal strTipo As String, ByVal strDitta As String, ByVal strCodrepc As String)
        Dim dtt As DataTable = OpenRecordset("SELECT tb_codpaga FROM TABPAGA WHERE codditt = @p0 AND tb_tipincecr = 'C' ORDER BY tb_codpaga", strDitta)
        lPaga = If(dtt.Rows.Count > 0, CLN__STD.NTSCInt(dtt.Rows(0)(0)), 0)
    End Sub

End Class
