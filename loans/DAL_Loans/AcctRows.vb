Imports System.Globalization
Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Loans
    ''' <summary>What the loan account classes share: writing a screen row into the table of its name.</summary>
    Friend Module AcctRows
        ''' <summary>
        ''' Inserts a row into strTable: the values of the row's columns that the table has (matched
        ''' in any case), then the extra values, which win over the row's. With blnReplace a row of
        ''' the same key is replaced, and the row's empty values are written blank.
        ''' </summary>
        Friend Function FnInsRow(ByVal strUnqID As String, ByVal strTable As String, ByVal row As DataRow, ByVal extra As Dictionary(Of String, String),
                                 Optional ByVal blnReplace As Boolean = False) As Integer
            Dim vals As Dictionary(Of String, String) = FnValues(strUnqID, strTable, row, extra, blnReplace)
            If vals.Count = 0 AndAlso Not blnReplace Then Return 0
            Dim prms As New List(Of Object)
            Dim i As Integer = 0
            For Each kv In vals
                prms.Add("@p" & i) : prms.Add(kv.Value) : i += 1
            Next
            Return DataAccess.FnExecute(strUnqID, If(blnReplace, "INSERT OR REPLACE INTO ", "INSERT INTO ") & strTable & " (" & String.Join(", ", vals.Keys) & ") VALUES (" &
                String.Join(", ", Enumerable.Range(0, vals.Count).Select(Function(n) "@p" & n)) & ")", prms.ToArray())
        End Function

        ''' <summary>Updates the row of strTable with the key columns' values: the row's other columns that the table has, then the extra values.</summary>
        Friend Function FnUpdRow(ByVal strUnqID As String, ByVal strTable As String, ByVal row As DataRow, ByVal extra As Dictionary(Of String, String), ByVal ParamArray keys() As String) As Integer
            Dim vals As Dictionary(Of String, String) = FnValues(strUnqID, strTable, row, extra)
            Dim prms As New List(Of Object)
            Dim sets As New List(Of String), wh As New List(Of String)
            Dim i As Integer = 0
            For Each kv In vals
                prms.Add("@p" & i) : prms.Add(kv.Value)
                If keys.Contains(kv.Key, StringComparer.OrdinalIgnoreCase) Then wh.Add(kv.Key & " = @p" & i) Else sets.Add(kv.Key & " = @p" & i)
                i += 1
            Next
            If sets.Count = 0 OrElse wh.Count <> keys.Length Then Return 0
            Return DataAccess.FnExecute(strUnqID, "UPDATE " & strTable & " SET " & String.Join(", ", sets) & " WHERE " & String.Join(" AND ", wh), prms.ToArray())
        End Function

        Private Function FnValues(ByVal strUnqID As String, ByVal strTable As String, ByVal row As DataRow, ByVal extra As Dictionary(Of String, String),
                                  Optional ByVal blnNullBlank As Boolean = False) As Dictionary(Of String, String)
            Dim vals As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each col As String In FnColumns(strUnqID, strTable)
                If row IsNot Nothing AndAlso row.Table.Columns.Contains(col) AndAlso (blnNullBlank OrElse Not row.IsNull(col)) Then vals(col) = FnVal(row, col)
                If extra IsNot Nothing AndAlso extra.ContainsKey(col) Then vals(col) = extra(col)
            Next
            Return vals
        End Function

        ''' <summary>Copies the rows of strTable that match the where clause into its history table strTable_H (the columns both have).</summary>
        Friend Sub FnHistCopy(ByVal strUnqID As String, ByVal strTable As String, ByVal strWhere As String, ByVal ParamArray prms() As Object)
            Dim hist As List(Of String) = FnColumns(strUnqID, strTable & "_H")
            Dim cols As String = String.Join(", ", FnColumns(strUnqID, strTable).Where(Function(c) hist.Contains(c, StringComparer.OrdinalIgnoreCase)))
            DataAccess.FnExecute(strUnqID, "INSERT INTO " & strTable & "_H (" & cols & ") SELECT " & cols & " FROM " & strTable & " WHERE " & strWhere, prms)
        End Sub

        ''' <summary>Deletes the rows of strTable whose key columns have the values of strScrMVal (joined by "|", in the keys' order; a missing one is blank): the rows deleted.</summary>
        Friend Function FnDelKey(ByVal strUnqID As String, ByVal strTable As String, ByVal strScrMVal As String, ByVal ParamArray keys() As String) As Integer
            Dim v() As String = If(strScrMVal, "").Split("|"c)
            Return DataAccess.FnExecute(strUnqID, "DELETE FROM " & strTable & " WHERE " & String.Join(" AND ", keys.Select(Function(k) k & " = @" & k)),
                keys.SelectMany(Function(k, i) New Object() {"@" & k, If(i < v.Length, v(i), "")}).ToArray())
        End Function

        ''' <summary>A number of the screen; 0 when it is blank or no number.</summary>
        Friend Function FnNum(ByVal value As Object) As Double
            Dim d As Double
            Return If(Double.TryParse(Convert.ToString(value), NumberStyles.Any, CultureInfo.InvariantCulture, d), d, 0)
        End Function

        ''' <summary>A reply with "-1" and the tables' XML.</summary>
        Friend Function FnDSReply(ByVal ds As DataSet) As String()
            Return New String() {"-1", New WELNONOFRW.FRW.TTDeveloper.StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>Adds the first table of src to ds.</summary>
        Friend Sub FnAddTable(ByVal ds As DataSet, ByVal src As DataSet)
            Dim dt As DataTable = src.Tables(0)
            src.Tables.Remove(dt)
            ds.Tables.Add(dt)
        End Sub
    End Module
End Namespace
