Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

''' <summary>
''' The rules of a receipt number change: the branch, product and receipt number named must be
''' those of deposit accounts' receipts (DEP_tDepReceipt), and a receipt may have one recorded change.
''' </summary>
Public Class BL_ReceiptNoModification
    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String

    Public Function FnChk_BrdPrdAcct(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strValue As String, ByVal strErrMsg As String, ByVal strLang As String, ByVal intMode As Integer) As String()
        Return FnChk_BrdPrdAcct_View(strUnqID, strBrID, strPrdID, strValue, strErrMsg, strLang, intMode)
    End Function

    ''' <summary>
    ''' "-1" when deposit accounts hold the value: with mode 1 or 11 the branch strValue, with 22
    ''' the product strValue in the branch, with 33 the receipt number strValue in the branch and
    ''' product; else "0" with message V023 on the field's caption.
    ''' </summary>
    Public Function FnChk_BrdPrdAcct_View(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strValue As String, ByVal strErrMsg As String, ByVal strLang As String, ByVal intMode As Integer) As String()
        Dim strCol As String, strSql As String
        Select Case intMode
            Case 22
                strCol = "PrdID"
                strSql = "SELECT 1 FROM DEP_tDepReceipt WHERE BrID = @b AND PrdID = @v"
            Case 33
                strCol = "ReceiptNo"
                strSql = "SELECT 1 FROM DEP_tDepReceipt WHERE BrID = @b AND PrdID = @p AND ReceiptNo = @v"
            Case Else
                strCol = "BrID"
                strSql = "SELECT 1 FROM DEP_tDepReceipt WHERE BrID = @v"
        End Select
        If DataAccess.FnScalar(strUnqID, strSql, "@b", strBrID, "@p", strPrdID, "@v", strValue) IsNot Nothing Then Return New String() {"-1", ""}
        Return FnMsgReply("0", "V023", strLang, clsXMLMessage.FnReadCaption(ScrXmlCaption, "DEP_tDupCertDetl", strCol))
    End Function

    ''' <summary>"-1" with message E002 when the receipt number of the branch and product has a recorded change already, else "0".</summary>
    Public Function FnChkARCAcctID(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strReceiptNo As String, ByVal strErrMsg As String, ByVal strLang As String, ByVal strOprtn As String) As String()
        If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM DEP_tDupCertDetl WHERE BrID = @b AND PrdID = @p AND ReceiptNo = @r", "@b", strBrID, "@p", strPrdID, "@r", strReceiptNo) Is Nothing Then
            Return New String() {"0", ""}
        End If
        Return FnMsgReply("-1", "E002", strLang, "")
    End Function
End Class
