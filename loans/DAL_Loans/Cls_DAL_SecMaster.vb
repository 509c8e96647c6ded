Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Loans.Cls_DAL_SecMaster
    ''' <summary>The securities (LON_tSecMaster): a low-level security sits under a top-level one (TopLevel), whose name a read adds as DTopLevel.</summary>
    Public Class Cls_DAL_SecMaster
        Public Property ScrXmlSchema As String

        Private ReadOnly tbl As New MstTable("LON_tSecMaster", "SecCode", "SecName", "TopLevel") With {
            .ExtraCols = ", (SELECT h.SecName FROM LON_tSecMaster h WHERE h.SecCode = t.TopLevel) AS DTopLevel"}

        ''' <summary>The top of the hierarchy, offered as a new security's top level: the first approved one without one.</summary>
        Public Function FnFetchTopLevel(ByVal strUnqID As String, ByVal strLang As String) As String()
            Return MstTable.FnReply(DataAccess.FnGetDataSet(strUnqID, "LON_tSecMaster", "SELECT SecCode AS TopLevel, SecName AS DTopLevel FROM LON_tSecMaster " &
                "WHERE Approved = 'Y' AND COALESCE(TopLevel, '') = '' ORDER BY SecCode LIMIT 1"), "-1", "0", strLang)
        End Function

        ''' <summary>"-1" with the row's SendToEdit, LstModBy and LstModDt; "0" when there is no row.</summary>
        Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strSecCode As String) As String()
            Return MstTable.FnReply(tbl.FnStatus(strUnqID, strSecCode), "-1", "0")
        End Function

        ''' <summary>The row to modify: "-1" with it, "0" with V023 when there is none.</summary>
        Public Function Fngetdata(ByVal strScrID As String, ByVal strUnqID As String, ByVal strSecCode As String) As String()
            Return MstTable.FnReply(tbl.FnRow(strUnqID, strSecCode), "-1", "0")
        End Function

        ''' <summary>The row to view: "-1" with it, "0" with V023 when there is none.</summary>
        Public Function FnViewSecMaster(ByVal strScrID As String, ByVal strUnqID As String, ByVal strSecCode As String, ByVal strLang As String) As String()
            Return MstTable.FnReply(tbl.FnRow(strUnqID, strSecCode), "-1", "0", strLang)
        End Function

        ''' <summary>A copy from the history by its HistID: "-1" with it, "0" with V023 when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String, ByVal strLang As String) As String()
            Return MstTable.FnReply(tbl.FnHistRow(strUnqID, strHistID), "-1", "0", strLang)
        End Function

        ''' <summary>Inserts the security of strXML with the approval flags given; "0" with message E002 when the code exists.</summary>
        Public Function FnInsSecMst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String, ByVal strApp As String,
                                    ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMnuID As String, ByVal strOprtn As String, ByVal strLang As String,
                                    ByVal AllowOverride As String, ByVal strChkApp As String) As String()
            If Not tbl.FnInsert(strUnqID, FnFirstRow(strXML, "LON_tSecMaster"), strApp, strSendToEdit, strUsrID, strLogDt, intHist) Then Return FnMsgReply("0", "E002", strLang, "")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Writes a change by its SendToEdit (see MstTable.FnChange); "0" with V023 when the code does not exist.</summary>
        Public Function FnUPDSecMaster(ByVal strScrID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String, ByVal AllowOverride As String,
                                       ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMnuID As String, ByVal strOprtn As String, ByVal strLang As String, ByVal strChkApp As String) As String()
            If Not tbl.FnChange(strUnqID, strMnuID, FnFirstRow(strXML, "LON_tSecMaster"), strSendToEdit, strUsrID, strLogDt, intHist) Then Return FnMsgReply("0", "V023", strLang, "Record")
            Return New String() {"-1", ""}
        End Function
    End Class
End Namespace
