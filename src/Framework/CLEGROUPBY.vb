Imports System.Text.RegularExpressions

''' <summary>Grouping of a DataTable's rows, as a GROUP BY over an in-memory table.</summary>
Public Class CLEGROUPBY

    ''' <summary>
    ''' Fills dttOut with the rows of dttIn that match strWhere (a DataTable filter), grouped by
    ''' strGroupBy, with the columns of strCampi (fields and Sum/Min/Max/Count/Avg with "as" aliases).
    ''' </summary>
    Public Overridable Function NTSGroupBy(ByVal dttIn As DataTable, ByRef dttOut As DataTable, ByVal strCampi As String, _
                                           ByVal strWhere As String, ByVal strGroupBy As String) As Boolean
        ' Matches a whole field such as "sum(qta) as tot": group 1 is the function, group 2 the
        ' source column, group 3 the optional alias; a field with operators or nested calls fails
        ' here and is tried against rxCol.
        Dim rxAgg As New Regex("^(\w+)\s*\(\s*(\w+)\s*\)(?:\s+as\s+(\w+))?$", RegexOptions.IgnoreCase)
        ' Matches a plain column with an optional alias; a field that fails both patterns throws.
        Dim rxCol As New Regex("^(\w+)(?:\s+as\s+(\w+))?$", RegexOptions.IgnoreCase)
        ' Per output column: the aggregate ("" for a plain field) and the source column.
        Dim arFunz As New List(Of String)
        Dim arSorg As New List(Of String)
        dttOut = New DataTable
        For Each strCampo As String In strCampi.Split(","c)
            strCampo = strCampo.Trim
            If strCampo = "" Then Continue For
            Dim m As Match = rxAgg.Match(strCampo)
            Dim strFunz As String = ""
            Dim strSorg As String
            Dim strNome As String
            If m.Success Then
                strFunz = m.Groups(1).Value.ToLower
                strSorg = m.Groups(2).Value
                ' Without an alias, the column is named function_source, so "sum(qta)" becomes
                ' "sum_qta".
                strNome = If(m.Groups(3).Success, m.Groups(3).Value, strFunz & "_" & strSorg)
            Else
                m = rxCol.Match(strCampo)
                If Not m.Success Then Throw New NTSException("NTSGroupBy: campo '" & strCampo & "' non valido")
                strSorg = m.Groups(1).Value
                strNome = If(m.Groups(2).Success, m.Groups(2).Value, strSorg)
            End If
            ' The source column must exist in dttIn. Plain fields, min and max keep its type;
            ' count becomes Integer, and sum and avg become Decimal.
            Dim tipo As Type = dttIn.Columns(strSorg).DataType
            If strFunz = "count" Then tipo = GetType(Integer)
            If strFunz = "sum" OrElse strFunz = "avg" Then tipo = GetType(Decimal)
            dttOut.Columns.Add(strNome, tipo)
            arFunz.Add(strFunz)
            arSorg.Add(strSorg)
        Next

        ' An empty strGroupBy leaves arGruppo empty, so every row gets the key "" and all matching
        ' rows fold into one output row.
        Dim arGruppo() As String = strGroupBy.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim).ToArray
        Dim dicGruppi As New Dictionary(Of String, List(Of DataRow))
        Dim lisOrdine As New List(Of String)
        For Each dtr As DataRow In dttIn.Select(strWhere)
            ' The key compares values as text. The ChrW(1) separator keeps ("ab","c") apart from
            ' ("a","bc").
            Dim strChiave As String = String.Join(ChrW(1), arGruppo.Select(Function(c) CLN__STD.NTSCStr(dtr(c))))
            If Not dicGruppi.ContainsKey(strChiave) Then
                dicGruppi(strChiave) = New List(Of DataRow)
                ' lisOrdine keeps the groups in the order each key first appears among the
                ' selected rows, so output order does not depend on dictionary enumeration.
                lisOrdine.Add(strChiave)
            End If
            dicGruppi(strChiave).Add(dtr)
        Next

        For Each strChiave As String In lisOrdine
            Dim lisRighe As List(Of DataRow) = dicGruppi(strChiave)
            Dim dtrOut As DataRow = dttOut.NewRow
            For i As Integer = 0 To arFunz.Count - 1
                Dim strSorg As String = arSorg(i)
                ' Nulls are dropped first, so count counts only non-null values. A group of only
                ' nulls gives 0 for sum and avg and leaves min and max null.
                Dim valori = lisRighe.Select(Function(r) r(strSorg)).Where(Function(v) Not IsDBNull(v)).ToList
                Select Case arFunz(i)
                    ' A plain field takes the value of the group's first row, which matters for
                    ' fields not listed in strGroupBy.
                    Case "" : dtrOut(i) = lisRighe(0)(strSorg)
                    Case "sum" : dtrOut(i) = valori.Sum(Function(v) CLN__STD.NTSCDec(v))
                    Case "avg" : dtrOut(i) = If(valori.Count = 0, 0D, valori.Average(Function(v) CLN__STD.NTSCDec(v)))
                    Case "count" : dtrOut(i) = valori.Count
                    Case "min" : If valori.Count > 0 Then dtrOut(i) = valori.Min(Function(v) CType(v, IComparable))
                    Case "max" : If valori.Count > 0 Then dtrOut(i) = valori.Max(Function(v) CType(v, IComparable))
                    Case Else : Throw New NTSException("NTSGroupBy: funzione '" & arFunz(i) & "' non gestita")
                End Select
            Next
            dttOut.Rows.Add(dtrOut)
        Next
        ' Marks the built rows Unchanged instead of Added.
        dttOut.AcceptChanges()
        Return True
    End Function

End Class
