Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL_Loans
    ''' <summary>
    ''' The cancellation of a loan account's post-dated cheques (SAM_tPDC). The screen's grid
    ''' (TBLCONTROL.Details_GrdXml, ITEMDET rows) lists the open cheques; those with CancelFlg "Y"
    ''' wait for approval (SendToEdit "Y") and are cancelled (Status "C") once approved.
    ''' </summary>
    Public Class DAL_PDCCancel
        Public Property ScrXmlSchema As String

        Private Const AcctWhere As String = " WHERE BrID = @b AND PrdID = @p AND AcctID = @a"
        Private Const GridCols As String = "SELECT ChequeNo, ChequeDt, ChequeAmt, BankName, Status, CancelDt, 'N' AS CancelFlg FROM SAM_tPDC"

        ''' <summary>The account's open approved cheques, to choose those to cancel; "0" when it has none.</summary>
        Public Function FnGetPDCCancel(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnGrid(strUnqID, GridCols & AcctWhere & " AND Status = 'O' AND Approved = 'Y' ORDER BY ChequeNo", strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>All the account's cheques, open and cancelled; "0" when it has none.</summary>
        Public Function FnGetPDCView(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnGrid(strUnqID, GridCols & AcctWhere & " ORDER BY ChequeNo", strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>A history copy of a cheque by its key; "1" when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return FnPdcHistRow(strUnqID, strHistID)
        End Function

        ''' <summary>Marks the open cheques that the grid of strXML chooses as waiting for cancellation; "0" when it chooses none.</summary>
        Public Function FnUpdate(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strXML As String, ByVal strLang As String) As String()
            Dim n As Integer = 0
            For Each chq As String In FnChosen(strXML)
                n += DataAccess.FnExecute(strUnqID, "UPDATE SAM_tPDC SET SendToEdit = 'Y'" & AcctWhere & " AND ChequeNo = @c AND Status = 'O' AND Approved = 'Y'",
                    "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@c", chq)
            Next
            Return New String() {If(n > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' "R" (rejected) marks the account's waiting cheques rejected. Else the cheques that the
        ''' grid chooses and that wait for cancellation are cancelled on the screen's ChqTransDt,
        ''' stamped with the approver, and with intHist 1 copied into the history; "0" when none is.
        ''' </summary>
        Public Function FnUpdPDC(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As Object,
                                 ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            Dim row As DataRow = FnFirstRow(strXML, "SAM_tPDC")
            Dim b As String = FnVal(row, "BrID"), p As String = FnVal(row, "PrdID"), a As String = FnVal(row, "AcctID")
            If strSendToEdit = "R" Then
                DataAccess.FnExecute(strUnqID, "UPDATE SAM_tPDC SET SendToEdit = 'R'" & AcctWhere & " AND SendToEdit = 'Y'", "@b", b, "@p", p, "@a", a)
                Return New String() {"-1", ""}
            End If
            Dim chqs As String = "," & String.Join(",", FnChosen(strXML)) & ","
            Const Chosen As String = " AND SendToEdit = 'Y' AND instr(@c, ',' || ChequeNo || ',') > 0"
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "UPDATE SAM_tPDC SET Status = 'C', CancelDt = @d, ChqTransDt = @d, SendToEdit = 'N', LSTAPPRVDBY = @u, LSTAPPRVDDT = @t" & AcctWhere & Chosen,
                "@b", b, "@p", p, "@a", a, "@c", chqs, "@d", FnVal(row, "ChqTransDt"), "@u", strUsrID, "@t", strDtTime)
            If intHist = 1 Then FnPdcHist(strUnqID, b, p, a, "Status = 'C' AND LSTAPPRVDDT = @t AND instr(@c, ',' || ChequeNo || ',') > 0", "@t", strDtTime, "@c", chqs)
            Return New String() {If(n > 0, "-1", "0"), ""}
        End Function

        ''' <summary>Removes the cancelled cheques of the account strScrMVal ("BrID|PrdID|AcctID"); "0" when it has none.</summary>
        Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strScrMVal As String, ByVal strStatus As String, ByVal blnSaveStatus As Boolean) As String()
            Dim k() As String = FnAcctKey(strScrMVal)
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "DELETE FROM SAM_tPDC" & AcctWhere & " AND Status = 'C'", "@b", k(0), "@p", k(1), "@a", k(2))
            Return New String() {If(n > 0, "-1", "0"), ""}
        End Function

        Private Function FnGrid(ByVal strUnqID As String, ByVal strSql As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "ITEMDET", strSql, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>The cheque numbers of the grid rows (TBLCONTROL.Details_GrdXml) with CancelFlg "Y".</summary>
        Private Function FnChosen(ByVal strXML As String) As String()
            Dim grid As String = FnVal(FnFirstRow(strXML, "TBLCONTROL"), "Details_GrdXml")
            Dim dt As DataTable = New StrManip().FnXMLToDS(grid).Tables("ITEMDET")
            If dt Is Nothing Then Return New String() {}
            Return dt.Rows.Cast(Of DataRow).Where(Function(r) FnVal(r, "CancelFlg") = "Y").Select(Function(r) FnVal(r, "ChequeNo")).ToArray()
        End Function
    End Class
End Namespace
