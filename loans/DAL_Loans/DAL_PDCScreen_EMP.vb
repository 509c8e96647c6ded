Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL_Loans
    ''' <summary>
    ''' An employer's cheque (instrument Instrno of company CMPID, SAM_tPDCInstr) that pays the
    ''' instalments of its staff's loan accounts (BRS_tInstrAcctLink): each account chosen in the
    ''' grid gets a post-dated cheque of that number, approved with the instrument.
    ''' </summary>
    Public Class DAL_PDCScreen_EMP
        Inherits DAL_PDCBatch

        Protected Friend Overrides ReadOnly Property HeaderTable As String = "SAM_tPDCInstr"
        Protected Friend Overrides ReadOnly Property HeaderKeys As String() = {"BrID", "Instrno", "ProcessDt", "CMPID"}

        Private Const ChqIn As String = " WHERE BrID = @b AND PrdID = @p AND AcctID = @a AND ChequeNo = @c"

        ''' <summary>
        ''' The loan accounts of company strCMPID's staff in branch strBrID (only account
        ''' strAcctNo, or staff number strStaffNo, when given), each with its instalment as the
        ''' amount of cheque strInstrno dated strProcessDt, and their count TotalChequeNo; "0" when none.
        ''' </summary>
        Public Overloads Function FnGetBatch(ByVal strUnqID As String, ByVal strBrID As String, ByVal strInstrno As String, ByVal strDraweeBank As String, ByVal strBranchName As String,
                                             ByVal strBRSAcctID As String, ByVal strCMPID As String, ByVal strProcessDt As String, ByVal strAcctNo As String, ByVal strStaffNo As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT l.BRID_BRS_tInstrAcctLink AS CMPID, l.BrID, l.PRDID AS PrdID, l.AcctID, l.AcctName, l.StaffNo, " &
                "@i AS ChequeNo, @pd AS ChequeDt, l.InstAmt AS ChequeAmt, @bank || CASE WHEN @bbr = '' THEN '' ELSE ', ' || @bbr END AS BankName, 'Yes' AS Chequesubmission, " &
                "COUNT(*) OVER () AS TotalChequeNo FROM BRS_tInstrAcctLink l WHERE l.BRID_BRS_tInstrAcctLink = @cmp AND l.BrID = @b " &
                "AND (@acct = '' OR l.AcctID = @acct) AND (@staff = '' OR l.StaffNo = @staff) ORDER BY l.StaffNo, l.AcctID",
                "@i", strInstrno, "@pd", strProcessDt, "@bank", If(strDraweeBank, ""), "@bbr", If(strBranchName, ""), "@cmp", strCMPID, "@b", strBrID,
                "@acct", If(strAcctNo, ""), "@staff", If(strStaffNo, ""))
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' Adds the cheques that the grid of strXML chooses to their accounts, waiting for
        ''' approval; "0" with the message when an account has that cheque number already.
        ''' </summary>
        Public Function PDC_sChequeInsertEMP(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnInsertWork(strUnqID, "", strXML, "", "", "N", "Y", 0, "", "", Nothing)
        End Function

        ''' <summary>
        ''' Adds the cheques that the grid of strXML chooses to their accounts with the flags given
        ''' (with intHist 1 copied into the history); "0" with the message when an account has that
        ''' cheque number already.
        ''' </summary>
        Protected Overrides Function FnInsertWork(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String,
                                                  ByVal strApp As String, ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMode As String, ByVal strLang As String, ByVal AllowOverride As Object) As String()
            Dim rows() As DataRow = FnGridRows(strXML)
            For Each r As DataRow In rows
                If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM SAM_tPDC" & ChqIn, FnChqPrms(r)) IsNot Nothing Then
                    Return New String() {"0", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(FnVal(r, "ChequeNo") & "|" & FnVal(r, "AcctID"), New StrManip().FNReadResource("PDC002", "", "MSG"))}
                End If
            Next
            Dim ctl As DataRow = FnFirstRow(strXML, "TBLCONTROL")
            For Each r As DataRow In rows
                DataAccess.FnExecute(strUnqID, "INSERT INTO SAM_tPDC (BrID, PrdID, AcctID, ChequeNo, ChequeDt, ChequeAmt, BankName, ChqType, ChqTransDt, Status, Approved, SendToEdit) " &
                    "VALUES (@b, @p, @a, @c, @d, @amt, @bank, @ty, @pd, 'O', @ap, @se)", FnChqPrms(r).Concat(New Object() {"@d", FnVal(r, "ChequeDt"), "@amt", FnVal(r, "ChequeAmt"),
                    "@bank", FnVal(r, "BankName"), "@ty", FnVal(ctl, "ChequeType"), "@pd", FnVal(ctl, "ProcessDt"), "@ap", strApp, "@se", strSendToEdit}).ToArray())
                If intHist = 1 Then FnPdcHist(strUnqID, FnVal(r, "BrID"), FnVal(r, "PrdID"), FnVal(r, "AcctID"), "ChequeNo = @c", "@c", FnVal(r, "ChequeNo"))
            Next
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' "R" marks the grid's waiting cheques rejected; else they are approved, stamped with the
        ''' approver and, with intHist 1, copied into the history. "0" when none is.
        ''' </summary>
        Public Overrides Function FnUpdPDC(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As Object,
                                           ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            Dim n As Integer = 0
            For Each r As DataRow In FnGridRows(strXML)
                Dim prms() As Object = FnChqPrms(r).Concat(New Object() {"@u", strUsrID, "@t", strDtTime}).ToArray()
                If strSendToEdit = "R" Then
                    n += DataAccess.FnExecute(strUnqID, "UPDATE SAM_tPDC SET SendToEdit = 'R'" & ChqIn & " AND SendToEdit = 'Y'", prms)
                    Continue For
                End If
                Dim m As Integer = DataAccess.FnExecute(strUnqID, "UPDATE SAM_tPDC SET Approved = 'Y', SendToEdit = 'N', LSTAPPRVDBY = @u, LSTAPPRVDDT = @t" & ChqIn & " AND SendToEdit = 'Y'", prms)
                If m > 0 AndAlso intHist = 1 Then FnPdcHist(strUnqID, FnVal(r, "BrID"), FnVal(r, "PrdID"), FnVal(r, "AcctID"), "ChequeNo = @c", "@c", FnVal(r, "ChequeNo"))
                n += m
            Next
            Return New String() {If(n > 0, "-1", "0"), ""}
        End Function

        ''' <summary>Removes the instrument's cheques that were not presented (k: BrID, Instrno, ProcessDt, CMPID).</summary>
        Protected Overrides Sub FnDeleteWork(ByVal strUnqID As String, ByVal k() As String)
            DataAccess.FnExecute(strUnqID, "DELETE FROM SAM_tPDC WHERE ChequeNo = @i AND ChqTransDt = @pd AND Status = 'O' AND EXISTS (SELECT 1 FROM BRS_tInstrAcctLink l " &
                "WHERE l.BRID_BRS_tInstrAcctLink = @cmp AND l.BrID = SAM_tPDC.BrID AND l.PRDID = SAM_tPDC.PrdID AND l.AcctID = SAM_tPDC.AcctID)", "@i", k(1), "@pd", k(2), "@cmp", k(3))
        End Sub

        Private Shared Function FnChqPrms(ByVal r As DataRow) As Object()
            Return {"@b", FnVal(r, "BrID"), "@p", FnVal(r, "PrdID"), "@a", FnVal(r, "AcctID"), "@c", FnVal(r, "ChequeNo")}
        End Function
    End Class
End Namespace
