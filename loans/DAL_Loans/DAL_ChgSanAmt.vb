Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Loans
    ''' <summary>
    ''' The sanction amount of a loan account (LON_tInstEnt.SanctionAmt, with Remarks), and the
    ''' account's details the screen shows beside it (opening and expiry dates, last approval, the
    ''' amounts and references of the deposit it is lent against). Whether a screen keeps history is
    ''' data: LON_tHistReq.
    ''' </summary>
    Public Class DAL_ChgSanAmt
        Private ReadOnly objAcct As New DAL_ChgAccStatus

        ''' <summary>"-1" with the account's sanction details; "0" with V023 when there is no such account.</summary>
        Public Function FnGetData(ByVal strUnqID As String, ByVal strBrID As String, ByVal strAcctID As String, ByVal strPrdID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", "SELECT OpeningDt, ExpiryDt, SanctionAmt, LstApprvdDt, MatAmt AS TXTmatamt, ClsAmt AS TXTCLSAMT, " &
                "IntAmt AS TXTINTAMT, TDSAmt AS TXTTDSAMT, DocID AS LBLDOCID, ReqID AS LBLREQID, Remarks FROM LON_tInstEnt WHERE BrID = @b AND PrdID = @p AND AcctID = @a",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
        End Function

        ''' <summary>"-1" with SendToEdit, LstModBy and LstModDt of the account; "0" when there is no such account.</summary>
        Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim r() As String = objAcct.FnFetchRecStat(strUnqID, strBrID, strPrdID, strAcctID)
            Return New String() {If(r(0) = "1", "-1", r(0)), r(1)}
        End Function

        ''' <summary>"-1" with the names of the branch, the product and the account's customer.</summary>
        Public Function FnGetDesc(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return objAcct.FnGetDesc(strUnqID, strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>"-1" with a copy of the account's sanction from the history by its key.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", "SELECT BrID, PrdID, AcctID, OpeningDt, ExpiryDt, SanctionAmt, LstApprvdDt, Remarks " &
                "FROM LON_tInstEnt_H WHERE HistID = @h", "@h", strHistID), "")
        End Function

        ''' <summary>"Y" when the screen (or menu) keeps history of its changes, by the most particular row of LON_tHistReq ("*" any); "N" when no row says so.</summary>
        Public Function FnIsHistoryReq(ByVal strUnqID As String, ByVal strScrID As String, ByVal strMnuID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT HistReq FROM LON_tHistReq WHERE ScrID IN (@s, '*') AND MnuID IN (@m, '*') " &
                "ORDER BY ScrID = '*', MnuID = '*' LIMIT 1", "@s", strScrID, "@m", strMnuID), "N")
        End Function

        ''' <summary>
        ''' Writes a change of sanction (SanctionAmt and Remarks of the LON_tInstEnt row of strXML) as
        ''' DAL_ChgAccStatus writes a change of status; strHistStatus "Y" keeps a copy of the values
        ''' written in the history.
        ''' </summary>
        Public Function FnupdInstEnt(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strStatus As String,
                                     ByVal strHistStatus As String, ByVal strOprtn As String, ByVal strLang As String, ByVal AllowOverride As Boolean, ByVal strCaption As String,
                                     ByVal strDtTime2 As String, ByVal strUsrID2 As String, ByVal strScrID As String, ByVal strOpBrID As String) As String()
            Dim row As DataRow = FnFirstRow(strXML, "LON_tInstEnt")
            Return DAL_ChgAccStatus.FnUpdAcct(strUnqID, strMnuID, row, strStatus, strHistStatus = "Y", strUsrID, strDtTime, strLang,
                {"SanctionAmt", FnVal(row, "SanctionAmt"), "Remarks", FnVal(row, "Remarks")})
        End Function
    End Class
End Namespace
