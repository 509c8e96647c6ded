Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL_Loans
    ''' <summary>
    ''' An entry kept per loan account (branch, product, account) in one table, with a copy of the
    ''' row in the table's history (_H, keyed by rowid) at each write. A row is SendToEdit "Y"
    ''' while a change waits for approval. The screens show it as their table SAM_tERT.
    ''' </summary>
    Public MustInherit Class DAL_AcctEntry
        Public Property ScrXmlSchema As String
        Protected ReadOnly strTable As String
        Private Const KeyWhr As String = " WHERE BrID = @BrID AND PrdID = @PrdID AND AcctID = @AcctID"

        Protected Sub New(ByVal strTableName As String)
            strTable = strTableName
        End Sub

        ''' <summary>The account's entry as the screen's table SAM_tERT; "1" when it has none.</summary>
        Public Overridable Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnFound(DataAccess.FnGetDataSet(strUnqID, "SAM_tERT", "SELECT * FROM " & strTable & KeyWhr, "@BrID", strBrID, "@PrdID", strPrdID, "@AcctID", strAcctID))
        End Function

        ''' <summary>A copy from the history by its key; "1" when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return FnFound(DataAccess.FnGetDataSet(strUnqID, strTable & "_H", "SELECT rowid AS HistID, * FROM " & strTable & "_H WHERE rowid = @h", "@h", strHistID))
        End Function

        ''' <summary>Deletes the entry of the account strScrMVal ("branch|product|account"); "0" with message V023 when it has none.</summary>
        Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strScrMVal As String, ByVal strCurStat As String, ByVal blnAllowAdd As Boolean) As String()
            Dim k() As String = (strScrMVal & "||").Split("|"c)
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "DELETE FROM " & strTable & KeyWhr, "@BrID", k(0), "@PrdID", k(1), "@AcctID", k(2))
            Return If(n = 0, FnMsgReply("0", "V023", "", "Record"), New String() {"-1", ""})
        End Function

        ''' <summary>Writes the approved entry of the screen's first table (with its maker, MkrID) and marks it no longer waiting.</summary>
        Public Overridable Function FnUpdLONAct(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As Object,
                                                ByVal strNxtStg As String, ByVal intLevel As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            FnWrite(strUnqID, New StrManip().FnXMLToDS(strXML).Tables(0).Rows(0), strUsrID, strDtTime)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Inserts or updates the account's entry from the columns of row that the table has, with
        ''' SendToEdit "N" and the stamp, then copies it to the history.
        ''' </summary>
        Protected Sub FnWrite(ByVal strUnqID As String, ByVal row As DataRow, ByVal strUsrID As String, ByVal strDtTime As String)
            Dim own As New HashSet(Of String)({"SendToEdit", "LstModBy", "LstModDt"}, StringComparer.OrdinalIgnoreCase)
            Dim cols As List(Of String) = FnColumns(strUnqID).Where(Function(c) Not own.Contains(c) AndAlso row.Table.Columns.Contains(c)).ToList()
            Dim prms As New List(Of Object) From {"@u", strUsrID, "@t", strDtTime}
            For Each c As String In cols
                prms.Add("@" & c)
                prms.Add(FnVal(row, c))
            Next
            DataAccess.FnExecute(strUnqID, "INSERT INTO " & strTable & " (" & String.Join(", ", cols) & ", SendToEdit, LstModBy, LstModDt) VALUES (" &
                String.Join(", ", cols.Select(Function(c) "@" & c)) & ", 'N', @u, @t) ON CONFLICT (BrID, PrdID, AcctID) DO UPDATE SET " &
                String.Join(", ", cols.Select(Function(c) c & " = excluded." & c)) & ", SendToEdit = 'N', LstModBy = @u, LstModDt = @t", prms.ToArray())
            DataAccess.FnExecute(strUnqID, "INSERT INTO " & strTable & "_H SELECT * FROM " & strTable & KeyWhr, prms.ToArray())
        End Sub

        ''' <summary>Sets SendToEdit of the account's entry; False when it has none.</summary>
        Protected Function FnMark(ByVal strUnqID As String, ByVal row As DataRow, ByVal strSendToEdit As String) As Boolean
            Return DataAccess.FnExecute(strUnqID, "UPDATE " & strTable & " SET SendToEdit = @s" & KeyWhr, "@s", strSendToEdit,
                "@BrID", FnVal(row, "BrID"), "@PrdID", FnVal(row, "PrdID"), "@AcctID", FnVal(row, "AcctID")) > 0
        End Function

        Private Function FnColumns(ByVal strUnqID As String) As IEnumerable(Of String)
            Return DataAccess.FnGetDataSet(strUnqID, "Col", "SELECT name FROM pragma_table_info(@t)", "@t", strTable).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)))
        End Function

        ''' <summary>"-1" and the DataSet's XML when its first table has rows, else "1".</summary>
        Friend Shared Function FnFound(ByVal ds As DataSet) As String()
            Return New String() {If(ds.Tables(0).Rows.Count = 0, "1", "-1"), New StrManip().FnDSToXML(ds)}
        End Function
    End Class
End Namespace
