Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL_Loans
    ''' <summary>
    ''' An employer's cheque (as DAL_PDCScreen_EMP) for loan accounts chosen one by one: the grid
    ''' (ITEMDET rows with CMPID, AcctID, PRDID) lists the company's linked accounts, and each
    ''' gets cheque Instrno of the screen's branch for its instalment.
    ''' </summary>
    Public Class DAL_PDCScreen_NEW
        Inherits DAL_PDCScreen_EMP

        ''' <summary>The loan accounts linked to company strCMPID in branch strBrID, as grid rows; "0" when none.</summary>
        Public Overloads Function FnGetBatch(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCMPID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT BRID_BRS_tInstrAcctLink AS CMPID, AcctID, AcctName, PRDID, CmpName AS CMPNAME FROM BRS_tInstrAcctLink " &
                "WHERE BRID_BRS_tInstrAcctLink = @c AND BrID = @b ORDER BY AcctID", "@c", strCMPID, "@b", strBrID)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' For each account of the grid of strXML: "Y" gives it the screen's cheque (Instrno of
        ''' BrID, dated ProcessDt, for the account's linked instalment) waiting for approval, "R"
        ''' marks that waiting cheque rejected, else it is approved and, with intHist 1, copied
        ''' into the history. "0" when no account's cheque is.
        ''' </summary>
        Public Overrides Function FnUpdPDC(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As Object,
                                           ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            Dim ctl As DataRow = FnFirstRow(strXML, "TBLCONTROL")
            Dim grid As DataTable = New StrManip().FnXMLToDS(FnVal(ctl, "DataGrid1")).Tables("ITEMDET")
            Dim n As Integer = 0
            If grid Is Nothing Then Return New String() {"0", ""}
            Const ChqIn As String = " WHERE BrID = @b AND PrdID = @p AND AcctID = @a AND ChequeNo = @c"
            For Each r As DataRow In grid.Rows
                Dim prms() As Object = {"@b", FnVal(ctl, "BrID"), "@p", FnVal(r, "PRDID"), "@a", FnVal(r, "AcctID"), "@c", FnVal(ctl, "Instrno"), "@cmp", FnVal(r, "CMPID"),
                    "@d", FnVal(ctl, "ProcessDt"), "@bank", FnVal(ctl, "DraweeBank"), "@ty", FnVal(ctl, "ChequeType"), "@u", strUsrID, "@t", strDtTime}
                Select Case strSendToEdit
                    Case "Y"
                        n += DataAccess.FnExecute(strUnqID, "INSERT INTO SAM_tPDC (BrID, PrdID, AcctID, ChequeNo, ChequeDt, ChequeAmt, BankName, ChqType, ChqTransDt, Status, Approved, SendToEdit, LSTMODBY, LSTMODDT) " &
                            "SELECT @b, @p, @a, @c, @d, (SELECT InstAmt FROM BRS_tInstrAcctLink WHERE BRID_BRS_tInstrAcctLink = @cmp AND BrID = @b AND PRDID = @p AND AcctID = @a), @bank, @ty, @d, " &
                            "'O', 'N', 'Y', @u, @t WHERE 1 ON CONFLICT (BrID, PrdID, AcctID, ChequeNo) DO UPDATE SET SendToEdit = 'Y', LSTMODBY = @u, LSTMODDT = @t WHERE Status = 'O'", prms)
                    Case "R"
                        n += DataAccess.FnExecute(strUnqID, "UPDATE SAM_tPDC SET SendToEdit = 'R'" & ChqIn & " AND SendToEdit = 'Y'", prms)
                    Case Else
                        Dim m As Integer = DataAccess.FnExecute(strUnqID, "UPDATE SAM_tPDC SET Approved = 'Y', SendToEdit = 'N', LSTAPPRVDBY = @u, LSTAPPRVDDT = @t" & ChqIn & " AND SendToEdit = 'Y'", prms)
                        If m > 0 AndAlso intHist = 1 Then FnPdcHist(strUnqID, FnVal(ctl, "BrID"), FnVal(r, "PRDID"), FnVal(r, "AcctID"), "ChequeNo = @c", "@c", FnVal(ctl, "Instrno"))
                        n += m
                End Select
            Next
            Return New String() {If(n > 0, "-1", "0"), ""}
        End Function
    End Class
End Namespace
