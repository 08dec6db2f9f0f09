''' <summary>Grouping of a DataTable's rows, as a GROUP BY over an in-memory table.</summary>
Public Class CLEGROUPBY

    ''' <summary>
    ''' Fills dttOut with the rows of dttIn that match strWhere (a DataTable filter), grouped by
    ''' strGroupBy, with the columns of strCampi (fields and Sum/Min/Max with "as" aliases).
    ''' </summary>
    Public Overridable Function NTSGroupBy(ByVal dttIn As DataTable, ByRef dttOut As DataTable, ByVal strCampi As String, _
                                           ByVal strWhere As String, ByVal strGroupBy As String) As Boolean
        Throw New NotImplementedException("NTSGroupBy")
    End Function

End Class
