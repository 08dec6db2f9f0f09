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

    ''' <summary>The last opening of a workstation's till (MOVCASSA, causale "A"): mc_datmov, mc_oramovi.</summary>
    Public Overridable Sub UltimaApertura(ByVal strDitta As String, ByVal strCodrepc As String, ByRef dtt As DataTable)
        dtt = OpenRecordset("SELECT mc_datmov, mc_oramovi FROM MOVCASSA WHERE codditt = @p0 AND mc_codrepc = @p1 AND mc_causale = 'A'" & _
                            " ORDER BY mc_datmov DESC, mc_oramovi DESC LIMIT 1", strDitta, strCodrepc)
    End Sub

    ''' <summary>A customer's card (RETESSERE) with its credit, the sum of its movements, in xx_residuo.</summary>
    Public Overridable Function GetTessera(ByVal strDitta As String, ByVal lTessera As Integer, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT * FROM RETESSERE WHERE codditt = @p0 AND ret_codtes = @p1", strDitta, lTessera)
        If dtt.Rows.Count = 0 Then Return False
        dtt.Columns.Add("xx_residuo", GetType(Decimal))
        dtt.Rows(0)("xx_residuo") = CLN__STD.NTSCDec(OpenRecordset("SELECT SUM(mg_valoreivato) FROM MOVGIFT WHERE codditt = @p0 AND mg_codtes = @p1", strDitta, lTessera).Rows(0)(0))
        Return True
    End Function

    ''' <summary>The points a loyalty card holds over all its documents.</summary>
    Public Overridable Function PuntiTessera(ByVal strDitta As String, ByVal lTessera As Integer) As Integer
        Return CLN__STD.NTSCInt(OpenRecordset("SELECT SUM(tp_punti) FROM TESPUNTI WHERE codditt = @p0 AND tp_codtes = @p1", strDitta, lTessera).Rows(0)(0))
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
