Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL_Loans
    ''' <summary>
    ''' What the post-dated cheque DALs share: the cheques of a loan account (SAM_tPDC, one row a
    ''' cheque, keyed by BrID, PrdID, AcctID and ChequeNo) and their history copies (SAM_tPDC_H).
    ''' </summary>
    Friend Module PdcRows
        Friend Const PdcCols As String = "BrID, PrdID, AcctID, ChequeNo, ChequeDt, ChequeAmt, BankName, Status, ChqTransDt, CancelDt, Approved, SendToEdit, " &
            "LSTMODBY, LSTMODDT, LSTAPPRVDBY, LSTAPPRVDDT"

        ''' <summary>The cheques of a loan account by cheque number: "-1" with their XML, "1" when it has none.</summary>
        Friend Function FnPdcRows(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRowsOr1(DataAccess.FnGetDataSet(strUnqID, "SAM_tPDC", "SELECT " & PdcCols & " FROM SAM_tPDC WHERE BrID = @b AND PrdID = @p AND AcctID = @a ORDER BY ChequeNo",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID))
        End Function

        ''' <summary>"-1" with the DataSet's XML when it has rows, else "1" (nothing found).</summary>
        Friend Function FnRowsOr1(ByVal ds As DataSet) As String()
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"1", ""}
            Return New String() {"-1", New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' Writes each row of dt into strTable: a new key is inserted, an existing one has the
        ''' columns that dt carries (and the fixed values) replaced. Only the table's own columns
        ''' are written, their names matched without case. Returns the number of rows written.
        ''' </summary>
        Friend Function FnUpsertRows(ByVal strUnqID As String, ByVal strTable As String, ByVal dt As DataTable, ByVal keys() As String, ByVal fixedVals As Dictionary(Of String, String)) As Integer
            Dim tblCols As List(Of String) = FnColumns(strUnqID, strTable)
            Dim cols As List(Of String) = dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).
                Where(Function(c) tblCols.Contains(c, StringComparer.OrdinalIgnoreCase) AndAlso Not fixedVals.Keys.Contains(c, StringComparer.OrdinalIgnoreCase)).ToList()
            cols.AddRange(fixedVals.Keys)
            Dim upd As String = String.Join(", ", cols.Where(Function(c) Not keys.Contains(c)).Select(Function(c) c & " = excluded." & c))
            Dim sql As String = "INSERT INTO " & strTable & " (" & String.Join(", ", cols) & ") VALUES (" & String.Join(", ", cols.Select(Function(c) "@" & c)) & ") " &
                "ON CONFLICT (" & String.Join(", ", keys) & ") DO " & If(upd = "", "NOTHING", "UPDATE SET " & upd)
            Dim n As Integer = 0
            For Each row As DataRow In dt.Rows
                Dim prms As New List(Of Object)
                For Each c As String In cols
                    prms.Add("@" & c)
                    prms.Add(If(fixedVals.ContainsKey(c), fixedVals(c), FnVal(row, c)))
                Next
                n += DataAccess.FnExecute(strUnqID, sql, prms.ToArray())
            Next
            Return n
        End Function

        ''' <summary>Copies the account's cheques that strWhere picks (with its parameters prms) into the history.</summary>
        Friend Sub FnPdcHist(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strWhere As String, ByVal ParamArray prms() As Object)
            DataAccess.FnExecute(strUnqID, "INSERT INTO SAM_tPDC_H (" & PdcCols & ") SELECT " & PdcCols & " FROM SAM_tPDC " &
                "WHERE BrID = @b AND PrdID = @p AND AcctID = @a AND " & strWhere, New Object() {"@b", strBrID, "@p", strPrdID, "@a", strAcctID}.Concat(prms).ToArray())
        End Sub

        ''' <summary>A history copy by its key, under the table name SAM_tPDC; "1" when there is none.</summary>
        Friend Function FnPdcHistRow(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return FnRowsOr1(DataAccess.FnGetDataSet(strUnqID, "SAM_tPDC", "SELECT HistID, " & PdcCols & " FROM SAM_tPDC_H WHERE HistID = @h", "@h", strHistID))
        End Function

        ''' <summary>The three parts of a record key "BrID|PrdID|AcctID".</summary>
        Friend Function FnAcctKey(ByVal strScrMVal As String) As String()
            Dim parts() As String = (If(strScrMVal, "") & "||").Split("|"c)
            Return New String() {parts(0), parts(1), parts(2)}
        End Function

        ''' <summary>SQL that turns a dd/mm/yyyy date (a column or a parameter) into yyyymmdd, which sorts as the date does.</summary>
        Friend Function FnIsoDt(ByVal strExpr As String) As String
            Return "(substr(" & strExpr & ", 7, 4) || substr(" & strExpr & ", 4, 2) || substr(" & strExpr & ", 1, 2))"
        End Function

        ''' <summary>The grid rows (ITEMDET in TBLCONTROL.DataGrid1) of a screen XML that are presented (Chequesubmission "Yes").</summary>
        Friend Function FnGridRows(ByVal strXML As String) As DataRow()
            Dim grid As String = FnVal(FnFirstRow(strXML, "TBLCONTROL"), "DataGrid1")
            Dim dt As DataTable = New StrManip().FnXMLToDS(grid).Tables("ITEMDET")
            If dt Is Nothing OrElse Not dt.Columns.Contains("Chequesubmission") Then Return New DataRow() {}
            Return dt.Rows.Cast(Of DataRow).Where(Function(r) FnVal(r, "Chequesubmission") = "Yes").ToArray()
        End Function
    End Module
End Namespace
