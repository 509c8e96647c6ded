Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTSeqCreator

Namespace DAL_Loans
    ''' <summary>
    ''' Requests to move a loan account to another product (LON_tPrdChange: the account, NewPrdID,
    ''' Reason, Attachment; Status P waiting, A approved, R rejected; TxnID from the sequence
    ''' PRDCHANGE of the branch). An approved request moves the account (LON_tInstEnt.PrdID). Every
    ''' approval or rejection keeps a copy in LON_tPrdChange_H.
    ''' </summary>
    Public Class DAL_LON_Prdchange
        Public Property ScrXmlSchema As String

        Private Const Key As String = " WHERE BrID = @b AND PrdID = @p AND AcctID = @a"
        Private Const Cols As String = "TxnID, BrID, PrdID, AcctID, NewPrdID, Reason, Attachment, Status, LstModBy, LstModDt"

        ''' <summary>"-1" with the account's product, its name and sanction; "1" with V023 when there is no such account.</summary>
        Public Function FnLngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnReply(DataAccess.FnGetDataSet(strUnqID, "Lon_tprdchange", "SELECT i.BrID, i.PrdID, p.PrdDesc, i.AcctID, i.SanctionAmt FROM LON_tInstEnt i LEFT JOIN LON_tPrdMst p ON p.PrdID = i.PrdID " &
                "WHERE i.BrID = @b AND i.PrdID = @p AND i.AcctID = @a", "@b", strBrID, "@p", strPrdID, "@a", strAcctID))
        End Function

        ''' <summary>"-1" with the account's request (the last one), or its product details where it has none.</summary>
        Public Function FnLngetCanceldata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim r() As String = Fngetdata(strUnqID, strBrID, strPrdID, strAcctID)
            Return If(r(0) = "-1", r, FnLngetdata(strUnqID, strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>"-1" with the account's last request; "1" with V023 when it has none.</summary>
        Public Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnReply(DataAccess.FnGetDataSet(strUnqID, "Lon_tprdchange", "SELECT " & Cols & " FROM LON_tPrdChange" & Key & " ORDER BY rowid DESC LIMIT 1",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID))
        End Function

        ''' <summary>"-1" with a copy from the history by its key; "1" with V023 when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return FnReply(DataAccess.FnGetDataSet(strUnqID, "Lon_tprdchange", "SELECT " & Cols & " FROM LON_tPrdChange_H WHERE HistID = @h", "@h", strHistID))
        End Function

        ''' <summary>Files the request of strXML, waiting for approval, under the number that the sequence PRDCHANGE of the branch issues for strTxnID (the branch and the number shown); "-1" with that TxnID.</summary>
        Public Function FnInsertprdcha(ByVal strUnqID As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String, ByVal strTxnID As String) As String()
            Dim row As DataRow = FnFirstRow(strXML, "Lon_tprdchange")
            Dim br As String = FnVal(row, "BrID")
            Dim prefix As String = If(strTxnID.StartsWith(br), br, "")
            Dim seq As String = New DAComCon_SeqCreator().SetNextValue(strUnqID, strTxnID.Substring(prefix.Length), "PRDCHANGE", "", br)
            Dim txn As String = prefix & CStr(New StrManip().FnXMLToDS(seq).Tables(0).Rows(0)("Value"))
            FnWrite(strUnqID, row, txn, "P", strUsrID, strDtTime)
            Return New String() {"-1", txn}
        End Function

        ''' <summary>
        ''' Approves (strAction "N") or rejects ("R") the request of strXML, filing it where it was not
        ''' filed yet, and keeps a copy in the history; an approval moves the account to NewPrdID. "0"
        ''' with V023 when there is no such account.
        ''' </summary>
        Public Function FnInsertprdapprove(ByVal strUnqID As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String, ByVal strAction As String) As String()
            Dim row As DataRow = FnFirstRow(strXML, "Lon_tprdchange")
            Dim prms() As Object = {"@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID"), "@n", FnVal(row, "NewPrdID")}
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tInstEnt" & Key, prms) Is Nothing Then Return FnMsgReply("0", "V023", "", "Account")
            FnWrite(strUnqID, row, Nothing, If(strAction = "N", "A", "R"), strUsrID, strDtTime)
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tPrdChange_H (" & Cols & ") SELECT " & Cols & " FROM LON_tPrdChange" & Key & " ORDER BY rowid DESC LIMIT 1", prms)
            If strAction = "N" AndAlso FnVal(row, "NewPrdID") <> "" Then DataAccess.FnExecute(strUnqID, "UPDATE LON_tInstEnt SET PrdID = @n" & Key, prms)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Removes the requests of the account strScrMVal ("BrID|PrdID|AcctID"); "0" with V023 when it has none.</summary>
        Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strScrMVal As String, ByVal strAuth As String, ByVal blnDone As Boolean) As String()
            Dim k() As String = (strScrMVal & "||").Split("|"c)
            If DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tPrdChange" & Key, "@b", k(0), "@p", k(1), "@a", k(2)) = 0 Then Return FnMsgReply("0", "V023", "", "Record")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Updates the account's request waiting for approval with the row's values and strStatus, or files a new one.</summary>
        Private Sub FnWrite(ByVal strUnqID As String, ByVal row As DataRow, ByVal strTxnID As String, ByVal strStatus As String, ByVal strUsrID As String, ByVal strDtTime As String)
            Dim prms() As Object = {"@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID"), "@n", FnVal(row, "NewPrdID"), "@r", FnVal(row, "Reason"),
                "@f", FnVal(row, "Attachment"), "@s", strStatus, "@u", strUsrID, "@t", strDtTime, "@x", If(strTxnID, FnVal(row, "TxnID"))}
            If DataAccess.FnExecute(strUnqID, "UPDATE LON_tPrdChange SET NewPrdID = @n, Reason = @r, Attachment = @f, Status = @s, LstModBy = @u, LstModDt = @t" & Key & " AND Status = 'P'", prms) = 0 Then
                DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tPrdChange (" & Cols & ") VALUES (@x, @b, @p, @a, @n, @r, @f, @s, @u, @t)", prms)
            End If
        End Sub

        ''' <summary>"-1" with the rows, "1" with V023 when there are none.</summary>
        Private Shared Function FnReply(ByVal ds As DataSet) As String()
            Dim r() As String = FnRowsReply(ds, "")
            Return New String() {If(r(0) = "-1", "-1", "1"), r(1)}
        End Function
    End Class
End Namespace
