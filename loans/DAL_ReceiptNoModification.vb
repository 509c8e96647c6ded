Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

''' <summary>
''' Receipt number changes of deposit accounts (DEP_tDupCertDetl): for an account of a branch and
''' product, its receipt number (ReceiptNo) and the number that replaces it (NewReceiptNo). A row
''' is Approved "Y" once a checker passed it; SendToEdit is "Y" while a change waits for approval
''' and "R" after one was rejected. The accounts' receipts are in DEP_tDepReceipt.
''' </summary>
Public Class DAL_ReceiptNoModification
    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String

    Private Const Cols As String = "BrID, PrdID, AcctID, ReceiptNo, NewReceiptNo, Remarks, Approved, SendToEdit, LstModBy, LstModDt"

    ''' <summary>The deposit account of the branch, product and account that holds the receipt; "0" when there is none.</summary>
    Public Function FnGetARCAmt(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strReceiptNo As String) As String()
        Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "DEP_tDepReceipt", "SELECT BrID, PrdID, AcctID, ReceiptNo FROM DEP_tDepReceipt " &
            "WHERE BrID = @b AND PrdID = @p AND AcctID = @a AND ReceiptNo = @r", "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@r", strReceiptNo), "")
    End Function

    ''' <summary>The account's recorded change: its receipt number (ReceiptNo) and the new one (NoOfChk); "0" when there is none.</summary>
    Public Function FnGetARCAmtchkk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strReceiptNo As String) As String()
        Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "DEP_tDupCertDetl", "SELECT ReceiptNo, NewReceiptNo AS NoOfChk FROM DEP_tDupCertDetl " &
            "WHERE BrID = @b AND PrdID = @p AND AcctID = @a", "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
    End Function

    Public Function FnGetARCAmtchk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strReceiptNo As String) As String()
        Return FnGetARCAmtchkk(strUnqID, strBrID, strPrdID, strAcctID, strReceiptNo)
    End Function

    ''' <summary>A copy from the history by its key.</summary>
    Public Function FnSelect_H(ByVal strUnqID As String, ByVal strHistID As String) As String()
        Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "DEP_tDupCertDetl", "SELECT " & Cols & " FROM DEP_tDupCertDetl_H WHERE HistID = @h", "@h", strHistID), "")
    End Function

    ''' <summary>"-1" when the new receipt number is free in the branch and product, "0" when an account or another change holds it.</summary>
    Public Function Fn_checkrecptID(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strNewReceiptNo As String) As String()
        Dim taken As Object = DataAccess.FnScalar(strUnqID, "SELECT 1 FROM DEP_tDepReceipt WHERE BrID = @b AND PrdID = @p AND ReceiptNo = @r " &
            "UNION SELECT 1 FROM DEP_tDupCertDetl WHERE BrID = @b AND PrdID = @p AND NewReceiptNo = @r", "@b", strBrID, "@p", strPrdID, "@r", strNewReceiptNo)
        Return New String() {If(taken Is Nothing, "-1", "0"), ""}
    End Function

    ''' <summary>
    ''' Inserts the change of strXML, not yet approved and waiting for approval, with a history copy
    ''' when strHist is "Y"; "0" with message E002 when the account has a change already.
    ''' </summary>
    Public Function FnInsert(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strXML As String, ByVal strScrID As String,
                             ByVal strHist As String, ByVal strUsrID As String, ByVal strLogDt As String) As String()
        Dim row As DataRow = FnFirstRow(strXML, "DEP_tDupCertDetl")
        If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM DEP_tDupCertDetl WHERE BrID = @b AND PrdID = @p AND AcctID = @a", "@b", strBrID, "@p", strPrdID, "@a", strAcctID) IsNot Nothing Then
            Return FnMsgReply("0", "E002", "", "")
        End If
        DataAccess.FnExecute(strUnqID, "INSERT INTO DEP_tDupCertDetl (" & Cols & ") VALUES (@b, @p, @a, @r, @n, @m, 'N', 'Y', @u, @t)",
            "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@r", FnVal(row, "ReceiptNo"), "@n", FnVal(row, "NewReceiptNo"), "@m", FnVal(row, "Remarks"), "@u", strUsrID, "@t", strLogDt)
        FnHist(strUnqID, strBrID, strPrdID, strAcctID, strHist)
        Return New String() {"-1", ""}
    End Function

    ''' <summary>
    ''' Writes a change. With strSendToEdit "N" the values of strXML are written, the row is approved
    ''' and the deposit's receipt takes the new number; with "Y" (queued for approval) or "R"
    ''' (rejected) only the flag and the stamp. A history copy follows when strHist is "Y"; "0" with
    ''' message V023 when there is no row.
    ''' </summary>
    Public Function FnUpdate(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strXML As String, ByVal strScrID As String,
                             ByVal strHist As String, ByVal strUsrID As String, ByVal strLogDt As String, ByVal strOprtn As String, ByVal strSendToEdit As String) As String()
        Dim row As DataRow = FnFirstRow(strXML, "DEP_tDupCertDetl")
        Dim n As Integer
        If strSendToEdit = "N" Then
            n = DataAccess.FnExecute(strUnqID, "UPDATE DEP_tDupCertDetl SET ReceiptNo = @r, NewReceiptNo = @n, Remarks = @m, Approved = 'Y', SendToEdit = 'N', LstModBy = @u, LstModDt = @t " &
                "WHERE BrID = @b AND PrdID = @p AND AcctID = @a", "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@r", FnVal(row, "ReceiptNo"), "@n", FnVal(row, "NewReceiptNo"),
                "@m", FnVal(row, "Remarks"), "@u", strUsrID, "@t", strLogDt)
            If n > 0 Then DataAccess.FnExecute(strUnqID, "UPDATE DEP_tDepReceipt SET ReceiptNo = @n WHERE BrID = @b AND PrdID = @p AND AcctID = @a AND ReceiptNo = @r",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@r", FnVal(row, "ReceiptNo"), "@n", FnVal(row, "NewReceiptNo"))
        Else
            n = DataAccess.FnExecute(strUnqID, "UPDATE DEP_tDupCertDetl SET SendToEdit = @s, LstModBy = @u, LstModDt = @t WHERE BrID = @b AND PrdID = @p AND AcctID = @a",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@s", strSendToEdit, "@u", strUsrID, "@t", strLogDt)
        End If
        If n = 0 Then Return FnMsgReply("0", "V023", "", "Record")
        FnHist(strUnqID, strBrID, strPrdID, strAcctID, strHist)
        Return New String() {"-1", ""}
    End Function

    ''' <summary>Deletes the change of the branch and product that holds the receipt number.</summary>
    Public Function FnDelete(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strReceiptNo As String) As String()
        Dim n As Integer = DataAccess.FnExecute(strUnqID, "DELETE FROM DEP_tDupCertDetl WHERE BrID = @b AND PrdID = @p AND ReceiptNo = @r", "@b", strBrID, "@p", strPrdID, "@r", strReceiptNo)
        Return If(n = 0, FnMsgReply("0", "V023", "", "Record"), New String() {"-1", ""})
    End Function

    ''' <summary>The general ledger head of the code; "0" with message V023 when there is none.</summary>
    Public Function FnGetHeadDetails(ByVal strUnqID As String, ByVal strGLHeadID As String, ByVal strErrMsg As String, ByVal strLang As String) As String()
        Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "GL_tHeadMst", "SELECT GLHeadID, GLHeadName FROM GL_tHeadMst WHERE GLHeadID = @g", "@g", strGLHeadID)
        If ds.Tables(0).Rows.Count = 0 Then Return FnMsgReply("0", "V023", strLang, clsXMLMessage.FnReadCaption(ScrXmlCaption, "TBLCONTROL", "GLHeadID"))
        Return FnRowsReply(ds, strLang)
    End Function

    Private Sub FnHist(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strHist As String)
        If strHist <> "Y" Then Return
        DataAccess.FnExecute(strUnqID, "INSERT INTO DEP_tDupCertDetl_H (" & Cols & ") SELECT " & Cols & " FROM DEP_tDupCertDetl WHERE BrID = @b AND PrdID = @p AND AcctID = @a",
            "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
    End Sub
End Class
