Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace BRS_DAL
    ''' <summary>Bills sent for collection (BRS_tBillsReceivDet): one row a post-dated cheque that a batch presented.</summary>
    Public Class DAL_BillsEnty
        ''' <summary>
        ''' Posts the cheques of a batch grid (strXML: ITEMDET rows, those with Chequesubmission
        ''' "Yes") as bills of the branch strBrID on strBusnsDate, under the collection account
        ''' given, or else under that of the approved batch of the branch ending on strToChqDt.
        ''' "-1" with the number of bills posted, "0" when none is.
        ''' </summary>
        Public Function FnPDC_sPosting(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBusnsDate As String, ByVal strUsrID As String, ByVal strToChqDt As String,
                                       ByVal strMnuID As String, ByVal strBRSPrdID As String, ByVal strBRSAcctID As String, ByVal strXML As String) As String()
            Dim batch As DataSet = DataAccess.FnGetDataSet(strUnqID, "Batch", "SELECT FromChqDt, BRSPrdId, BRSAcctId FROM SAM_tPDCBatch WHERE BrID = @b AND ToChqDt = @t " &
                "AND Approved = 'Y' ORDER BY LSTAPPRVDDT DESC LIMIT 1", "@b", strBrID, "@t", strToChqDt)
            Dim b As DataRow = If(batch.Tables(0).Rows.Count > 0, batch.Tables(0).Rows(0), Nothing)
            Dim grid As DataTable = New StrManip().FnXMLToDS(strXML).Tables("ITEMDET")
            Dim n As Integer = 0
            If grid IsNot Nothing Then
                For Each r As DataRow In grid.Rows
                    If FnVal(r, "Chequesubmission") <> "Yes" Then Continue For
                    n += DataAccess.FnExecute(strUnqID, "INSERT INTO BRS_tBillsReceivDet (BRDID, BrID, ChqBrID, PrdID, AcctID, ChequeNo, ChequeDt, ChequeAmt, BankName, ProcessDt, " &
                        "FromChqDt, ToChqDt, BRSPrdId, BRSAcctId, PostedBy, MnuID) VALUES (@id, @b, @cb, @p, @a, @c, @d, @amt, @bank, @pd, @f, @t, @bp, @ba, @u, @m)",
                        "@id", FnVal(r, "BRDID"), "@b", strBrID, "@cb", FnVal(r, "BrID"), "@p", FnVal(r, "PrdID"), "@a", FnVal(r, "AcctID"), "@c", FnVal(r, "ChequeNo"),
                        "@d", FnVal(r, "ChequeDt"), "@amt", FnVal(r, "ChequeAmt"), "@bank", FnVal(r, "BankName"), "@pd", strBusnsDate, "@f", FnVal(b, "FromChqDt"), "@t", strToChqDt,
                        "@bp", If(strBRSPrdID <> "", strBRSPrdID, FnVal(b, "BRSPrdId")), "@ba", If(strBRSAcctID <> "", strBRSAcctID, FnVal(b, "BRSAcctId")), "@u", strUsrID, "@m", strMnuID)
                Next
            End If
            Return New String() {If(n > 0, "-1", "0"), CStr(n)}
        End Function
    End Class
End Namespace
