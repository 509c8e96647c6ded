Namespace DAL_Loans
    ''' <summary>The asset classes (LON_tAssetClass): a description and, when SecAmtChk is "Y", the bounds of the security percentage.</summary>
    Public Class Dal_AstClsEnt
        Public Property ScrXmlSchema As String

        Private ReadOnly tbl As New MstTable("LON_tAssetClass", "AssetCode", "AssetDesc", "SecAmtChk", "SecPercentLBound", "SecPercentUBound")

        ''' <summary>"1" with the row's SendToEdit, LstModBy and LstModDt; "0" when there is no row.</summary>
        Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strAssetCode As String) As String()
            Return MstTable.FnReply(tbl.FnStatus(strUnqID, strAssetCode), "1", "0")
        End Function

        ''' <summary>The row of the code: "-1" with it, "1" when there is none.</summary>
        Public Function Fngetdata(ByVal strScrID As String, ByVal strUnqID As String, ByVal strAssetCode As String) As String()
            Return MstTable.FnReply(tbl.FnRow(strUnqID, strAssetCode), "-1", "1")
        End Function

        ''' <summary>A copy from the history by its HistID: "-1" with it, "1" when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return MstTable.FnReply(tbl.FnHistRow(strUnqID, strHistID), "-1", "1")
        End Function

        ''' <summary>Inserts the asset class of strXML with the approval flags given; "0" with message E002 when the code exists.</summary>
        Public Function FnInsertAstMst(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strApp As String,
                                       ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strOprtn As String, ByVal strLang As String, ByVal AllowOverride As String) As String()
            If Not tbl.FnInsert(strUnqID, FnFirstRow(strXML, "LON_tAssetClass"), strApp, strSendToEdit, strUsrID, strDtTime, intHist) Then Return FnMsgReply("0", "E002", strLang, "")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Writes a change. SendToEdit "N" (an approval) writes the values of strXML; "Y" (a modify)
        ''' writes them on a menu that writes at once and else only marks the row as waiting; "R"
        ''' only marks the row rejected. "0" with V023 when the code does not exist.
        ''' </summary>
        Public Function FnUpdAstMSt(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As String,
                                    ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strOprtn As String, ByVal strLang As String) As String()
            If Not tbl.FnChange(strUnqID, strMnuID, FnFirstRow(strXML, "LON_tAssetClass"), strSendToEdit, strUsrID, strDtTime, intHist) Then Return FnMsgReply("0", "V023", strLang, "Record")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Deletes the asset class; "-1", or "0" with V023 when there is none.</summary>
        Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strAssetCode As String, ByVal strDel As String, ByVal blnDelete As Boolean) As String()
            If Not tbl.FnDelete(strUnqID, strAssetCode) Then Return FnMsgReply("0", "V023", "", "Record")
            Return New String() {"-1", ""}
        End Function
    End Class
End Namespace
