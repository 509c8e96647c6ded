Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTUnAuthorized

Namespace DAL_Loans
    ''' <summary>
    ''' The post-dated cheques of a loan account (SAM_tPDC): the screen's SAM_tPDC rows are the
    ''' account's cheques. A cheque is Approved "Y" once a checker passed it; SendToEdit is "Y"
    ''' while a change waits for approval and "R" after one was rejected.
    ''' </summary>
    Public Class DAL_PDC
        Public Property ScrXmlSchema As String

        Private Shared ReadOnly ChqKey() As String = {"BrID", "PrdID", "AcctID", "ChequeNo"}

        ''' <summary>The account's cheques; "1" when it has none.</summary>
        Public Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnPdcRows(strUnqID, strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>A history copy of a cheque by its key; "1" when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return FnPdcHistRow(strUnqID, strHistID)
        End Function

        ''' <summary>
        ''' Inserts the cheques of strXML as open cheques with the approval flags given, and with
        ''' intHist 1 copies them into the history; "0" with message E002 when the account has
        ''' cheques already.
        ''' </summary>
        Public Function FnInsertPDC(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String,
                                    ByVal strApp As String, ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMode As String, ByVal strLang As String, ByVal AllowOverride As Object) As String()
            Dim dt As DataTable = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(strXML).Tables("SAM_tPDC")
            Dim row As DataRow = dt.Rows(0)
            If FnCount(strUnqID, row) > 0 Then Return FnMsgReply("0", "E002", strLang, "")
            FnUpsertRows(strUnqID, "SAM_tPDC", dt, ChqKey, New Dictionary(Of String, String) From {{"Status", "O"}, {"Approved", strApp}, {"SendToEdit", strSendToEdit}})
            If intHist = 1 Then FnPdcHist(strUnqID, FnVal(row, "BrID"), FnVal(row, "PrdID"), FnVal(row, "AcctID"), "1 = 1")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Writes a change to the account's cheques. "R" (rejected) writes only the flag; "Y" on a
        ''' menu that needs approval writes the flag and the stamp, the values waiting in the
        ''' queue. Else the cheques of strXML are written and approved (the approver stamped on
        ''' an approval), cheques not in strXML are removed, and with intHist 1 the cheques are
        ''' copied into the history. "0" when the account has no cheques.
        ''' </summary>
        Public Function FnUpdPDC(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As Object,
                                 ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            Dim dt As DataTable = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(strXML).Tables("SAM_tPDC")
            Dim row As DataRow = dt.Rows(0)
            Dim b As String = FnVal(row, "BrID"), p As String = FnVal(row, "PrdID"), a As String = FnVal(row, "AcctID")
            If FnCount(strUnqID, row) = 0 Then Return New String() {"0", ""}
            Const AcctWhere As String = " WHERE BrID = @b AND PrdID = @p AND AcctID = @a"
            If strSendToEdit = "R" Then
                DataAccess.FnExecute(strUnqID, "UPDATE SAM_tPDC SET SendToEdit = 'R'" & AcctWhere, "@b", b, "@p", p, "@a", a)
            ElseIf strSendToEdit = "Y" AndAlso New TTUnAuthorized().FnChkApprv(strUnqID, strMnuID)(0) <> "0" Then
                DataAccess.FnExecute(strUnqID, "UPDATE SAM_tPDC SET SendToEdit = 'Y', LSTMODBY = @u, LSTMODDT = @t" & AcctWhere, "@b", b, "@p", p, "@a", a, "@u", strUsrID, "@t", strDtTime)
            Else
                Dim fixedVals As New Dictionary(Of String, String) From {{"Approved", "Y"}, {"SendToEdit", "N"}}
                If strMode = "A" Then
                    fixedVals("LSTAPPRVDBY") = strUsrID
                    fixedVals("LSTAPPRVDDT") = strDtTime
                End If
                FnUpsertRows(strUnqID, "SAM_tPDC", dt, ChqKey, fixedVals)
                Dim chqs As String = String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) FnVal(r, "ChequeNo")))
                DataAccess.FnExecute(strUnqID, "DELETE FROM SAM_tPDC" & AcctWhere & " AND instr(',' || @c || ',', ',' || ChequeNo || ',') = 0", "@b", b, "@p", p, "@a", a, "@c", chqs)
                DataAccess.FnExecute(strUnqID, "UPDATE SAM_tPDC SET Status = 'O'" & AcctWhere & " AND Status IS NULL", "@b", b, "@p", p, "@a", a)
                If intHist = 1 Then FnPdcHist(strUnqID, b, p, a, "1 = 1")
            End If
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Removes the cheques of the account strScrMVal ("BrID|PrdID|AcctID"); "0" when it has none.</summary>
        Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strScrMVal As String, ByVal strStatus As String, ByVal blnNoRec As Boolean) As String()
            Dim k() As String = FnAcctKey(strScrMVal)
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "DELETE FROM SAM_tPDC WHERE BrID = @b AND PrdID = @p AND AcctID = @a", "@b", k(0), "@p", k(1), "@a", k(2))
            Return New String() {If(n > 0, "-1", "0"), ""}
        End Function

        Private Function FnCount(ByVal strUnqID As String, ByVal row As DataRow) As Integer
            Return CInt(DataAccess.FnScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tPDC WHERE BrID = @b AND PrdID = @p AND AcctID = @a",
                "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID")))
        End Function
    End Class
End Namespace
