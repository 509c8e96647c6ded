Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL_Loans
    ''' <summary>
    ''' An entry kept per loan account (by default branch, product and account) in one table, with a copy of the
    ''' row in the table's history (_H, keyed by rowid) at each write. A row is SendToEdit "Y"
    ''' while a change waits for approval. The screens show it as their table SAM_tERT.
    ''' </summary>
    Public MustInherit Class DAL_AcctEntry
        Public Property ScrXmlSchema As String
        Protected ReadOnly strTable As String
        ''' <summary>The key columns, in the order of the screen's key value ("branch|product|account").</summary>
        Private ReadOnly strKeys() As String
        Private ReadOnly KeyCond As String

        Protected Sub New(ByVal strTableName As String, ByVal ParamArray keys() As String)
            strTable = strTableName
            strKeys = If(keys.Length = 0, {"BrID", "PrdID", "AcctID"}, keys)
            KeyCond = String.Join(" AND ", strKeys.Select(Function(k) k & " = @" & k))
        End Sub

        ''' <summary>The key columns as parameters, valued from values in their order.</summary>
        Private Function FnKeyPrms(ByVal values As IList(Of String)) As Object()
            Return strKeys.SelectMany(Function(k, i) New Object() {"@" & k, If(i < values.Count, values(i), "")}).ToArray()
        End Function

        ''' <summary>The key columns as parameters, valued from the row.</summary>
        Private Function FnKeyPrms(ByVal row As DataRow) As Object()
            Return FnKeyPrms(strKeys.Select(Function(k) FnVal(row, k)).ToList())
        End Function

        ''' <summary>The account's entry as the screen's table SAM_tERT; "1" when it has none.</summary>
        Public Overridable Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim byName As New Dictionary(Of String, String) From {{"BrID", strBrID}, {"PrdID", strPrdID}, {"AcctID", strAcctID}}
            Return FnFound(DataAccess.FnGetDataSet(strUnqID, "SAM_tERT", "SELECT * FROM " & strTable & " WHERE " & KeyCond, FnKeyPrms(strKeys.Select(Function(k) byName(k)).ToList())))
        End Function

        ''' <summary>A copy from the history by its key; "1" when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return FnFound(FnHistDS(strUnqID, strTable, strTable & "_H", strHistID, True))
        End Function

        ''' <summary>The copy of strTableName's history (_H) with rowid strHistID, as table strName: with its rowid as HistID first where blnWithID, else without the column HistID.</summary>
        Friend Shared Function FnHistDS(ByVal strUnqID As String, ByVal strTableName As String, ByVal strName As String, ByVal strHistID As String, ByVal blnWithID As Boolean) As DataSet
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, strName, "SELECT " & If(blnWithID, "rowid AS HistID, ", "") & "* FROM " & strTableName & "_H WHERE rowid = @h", "@h", strHistID)
            If Not blnWithID Then ds.Tables(0).Columns.Remove("HistID")
            Return ds
        End Function

        ''' <summary>Deletes the entry of the key value strScrMVal (e.g. "branch|product|account"); "0" with message V023 when there is none.</summary>
        Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strScrMVal As String, ByVal strCurStat As String, ByVal blnAllowAdd As Boolean) As String()
            Dim n As Integer = FnDelKey(strUnqID, strTable, strScrMVal, strKeys)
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
            Dim cols As List(Of String) = FnColumns(strUnqID, strTable).Where(Function(c) Not own.Contains(c) AndAlso row.Table.Columns.Contains(c)).ToList()
            Dim prms As New List(Of Object) From {"@u", strUsrID, "@t", strDtTime}
            prms.AddRange(FnKeyPrms(row))
            For Each c As String In cols.Except(strKeys, StringComparer.OrdinalIgnoreCase)
                prms.Add("@" & c)
                prms.Add(FnVal(row, c))
            Next
            DataAccess.FnExecute(strUnqID, "INSERT INTO " & strTable & " (" & String.Join(", ", cols) & ", SendToEdit, LstModBy, LstModDt) VALUES (" &
                String.Join(", ", cols.Select(Function(c) "@" & c)) & ", 'N', @u, @t) ON CONFLICT (" & String.Join(", ", strKeys) & ") DO UPDATE SET " &
                String.Join(", ", cols.Select(Function(c) c & " = excluded." & c)) & ", SendToEdit = 'N', LstModBy = @u, LstModDt = @t", prms.ToArray())
            FnHistCopy(strUnqID, strTable, KeyCond, prms.ToArray())
        End Sub

        ''' <summary>Sets SendToEdit of the account's entry; False when it has none.</summary>
        Protected Function FnMark(ByVal strUnqID As String, ByVal row As DataRow, ByVal strSendToEdit As String) As Boolean
            Return DataAccess.FnExecute(strUnqID, "UPDATE " & strTable & " SET SendToEdit = @s WHERE " & KeyCond, New Object() {"@s", strSendToEdit}.Concat(FnKeyPrms(row)).ToArray()) > 0
        End Function

        ''' <summary>The columns strCols of an account's row (branch, product, account) of strTableName; "1" when it has none.</summary>
        Protected Function FnAcctRow(ByVal strUnqID As String, ByVal strTableName As String, ByVal strCols As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnFound(AcctScreen.FnAcctRow(strUnqID, strTableName, strTableName, strBrID, strPrdID, strAcctID, strCols))
        End Function

        ''' <summary>"-1" and the DataSet's XML when its first table has rows, else "1" (with the XML too unless blnXmlIfNone is False).</summary>
        Friend Shared Function FnFound(ByVal ds As DataSet, Optional ByVal blnXmlIfNone As Boolean = True) As String()
            Dim blnNone As Boolean = ds.Tables(0).Rows.Count = 0
            Return New String() {If(blnNone, "1", "-1"), If(blnNone AndAlso Not blnXmlIfNone, "", New StrManip().FnDSToXML(ds))}
        End Function
    End Class
End Namespace
