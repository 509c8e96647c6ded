Namespace DAL_Loans
    ''' <summary>
    ''' What the DALs of the master screens share: the row, its history and its maker-checker
    ''' status, read by key, and the writes their screens make (see MstTable).
    ''' </summary>
    Public MustInherit Class MstDal
        Public Property ScrXmlSchema As String

        Private ReadOnly tbl As MstTable
        Private ReadOnly strTbl As String

        Friend Sub New(ByVal table As MstTable, ByVal strTable As String)
            tbl = table
            strTbl = strTable
        End Sub

        ''' <summary>"1" with the row's SendToEdit, LstModBy and LstModDt; "0" when there is no row.</summary>
        Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strKey As String) As String()
            Return MstTable.FnReply(tbl.FnStatus(strUnqID, strKey), "1", "0")
        End Function

        ''' <summary>The row of the key: "-1" with it, "1" when there is none.</summary>
        Public Function Fngetdata(ByVal strScrID As String, ByVal strUnqID As String, ByVal strKey As String) As String()
            Return MstTable.FnReply(tbl.FnRow(strUnqID, strKey), "-1", "1")
        End Function

        ''' <summary>A copy from the history by its HistID: "-1" with it, "1" when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return MstTable.FnReply(tbl.FnHistRow(strUnqID, strHistID), "-1", "1")
        End Function

        ''' <summary>Inserts the row of strXML with the approval flags given; "0" with message E002 when the key exists.</summary>
        Protected Function FnIns(ByVal strUnqID As String, ByVal strXML As String, ByVal strApp As String, ByVal strSendToEdit As String, ByVal strUsrID As String,
                                 ByVal strDtTime As String, ByVal intHist As Integer, ByVal strLang As String) As String()
            If Not tbl.FnInsert(strUnqID, FnFirstRow(strXML, strTbl), strApp, strSendToEdit, strUsrID, strDtTime, intHist) Then Return FnMsgReply("0", "E002", strLang, "")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Writes a change by its SendToEdit (see MstTable.FnChange); "0" with V023 when the key does not exist.</summary>
        Protected Function FnUpd(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strSendToEdit As String, ByVal strUsrID As String,
                                 ByVal strDtTime As String, ByVal intHist As Integer, ByVal strLang As String) As String()
            If Not tbl.FnChange(strUnqID, strMnuID, FnFirstRow(strXML, strTbl), strSendToEdit, strUsrID, strDtTime, intHist) Then Return FnMsgReply("0", "V023", strLang, "Record")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Deletes the row of the key; "-1", or "0" with V023 when there is none.</summary>
        Protected Function FnDel(ByVal strUnqID As String, ByVal strKey As String) As String()
            If Not tbl.FnDelete(strUnqID, strKey) Then Return FnMsgReply("0", "V023", "", "Record")
            Return New String() {"-1", ""}
        End Function
    End Class
End Namespace
