Namespace DAL_Loans
    ''' <summary>The interest masters (LON_tInterestMst): a description under a code that the user gives.</summary>
    Public Class DAL_InterestMaster
        Public Property ScrXmlSchema As String

        Private ReadOnly tbl As New MstTable("LON_tInterestMst", "CODE", "DESCR")

        ''' <summary>"-1" with the row's SendToEdit, LstModBy and LstModDt; "0" when there is no row.</summary>
        Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strScrID As String, ByVal strCode As String) As String()
            Return MstTable.FnReply(tbl.FnStatus(strUnqID, strCode), "-1", "0")
        End Function

        ''' <summary>The row to modify: "-1" with it, "0" with V023 when there is none.</summary>
        Public Function Fngetdata(ByVal strScrID As String, ByVal strUnqID As String, ByVal strCode As String, ByVal strLang As String) As String()
            Return MstTable.FnReply(tbl.FnRow(strUnqID, strCode), "-1", "0", strLang)
        End Function

        ''' <summary>The row to view: "-1" with it, "0" with V023 when there is none.</summary>
        Public Function Fnviewdata(ByVal strScrID As String, ByVal strUnqID As String, ByVal strCode As String, ByVal strLang As String) As String()
            Return Fngetdata(strScrID, strUnqID, strCode, strLang)
        End Function

        ''' <summary>A copy from the history by its HistID: "-1" with it, "0" with V023 when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strScrID As String, ByVal strHistID As String) As String()
            Return MstTable.FnReply(tbl.FnHistRow(strUnqID, strHistID), "-1", "0")
        End Function

        ''' <summary>Inserts the interest master of the screen XML with the approval flags given; "0" with message E002 when the code exists.</summary>
        Public Function FnInsIntMst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String, ByVal strApp As String,
                                    ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strUnqID2 As String, ByVal AllowOverride As String, ByVal strMnuID As String,
                                    ByVal strOprtn As String, ByVal strLang As String, ByVal strChkApp As String) As String()
            If Not tbl.FnInsert(strUnqID, MstTable.FnScreenRow(strXML, "LON_tInterestMst"), strApp, strSendToEdit, strUsrID, strLogDt, intHist) Then Return FnMsgReply("0", "E002", strLang, "")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Writes a change by its SendToEdit (see MstTable.FnChange); "0" with V023 when the code does not exist.</summary>
        Public Function FnUPDIntMst(ByVal strScrID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String, ByVal AllowOverride As String,
                                    ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMnuID As String, ByVal strOprtn As String, ByVal strLang As String, ByVal strChkApp As String) As String()
            If Not tbl.FnChange(strUnqID, strMnuID, MstTable.FnScreenRow(strXML, "LON_tInterestMst"), strSendToEdit, strUsrID, strLogDt, intHist) Then Return FnMsgReply("0", "V023", strLang, "Record")
            Return New String() {"-1", ""}
        End Function
    End Class
End Namespace
