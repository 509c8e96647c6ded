Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Loans
    ''' <summary>The mortgage details of a loan account (LON_tLoanMort, history LON_tLoanMort_H), written when a checker approves.</summary>
    Public Class DAL_LoanMort
        Public Property ScrXmlSchema As String

        Private Const Tbl As String = "LON_tLoanMort"

        ''' <summary>The account's mortgage details: "-1" with the row, "0" when it has none.</summary>
        Public Function FnLngetMortdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim r() As String = FnFoundReply(FnAcctRow(strUnqID, Tbl, "TBLCONTROL", strBrID, strPrdID, strAcctID))
            Return If(r(0) = "-1", r, New String() {"0", ""})
        End Function

        ''' <summary>The account (LON_tInstEnt) and its mortgage details (TBLCONTROL) to view; "1" when it has none.</summary>
        Public Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim ds As DataSet = FnAcctRow(strUnqID, Tbl, "TBLCONTROL", strBrID, strPrdID, strAcctID)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"1", ""}
            Dim acct As DataSet = DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", "SELECT BrID, PrdID, AcctID FROM LON_tInstEnt WHERE BrID = @b AND PrdID = @p AND AcctID = @a",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Dim mort As DataTable = ds.Tables(0)
            ds.Tables.Remove(mort)
            acct.Tables.Add(mort)
            ds = acct
            Return FnFoundReply(ds)
        End Function

        ''' <summary>A copy from the history by its key; "1" when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return FnHistRow(strUnqID, Tbl, strHistID)
        End Function

        ''' <summary>Writes the approved mortgage details (TBLCONTROL) of the account; with intVer 1 a copy goes to the history.</summary>
        Public Function FnUpdLONAct(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As Boolean,
                                    ByVal strTransWFTag As String, ByVal intVer As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            Return FnSaveAcct(strUnqID, Tbl, strXML, strUsrID, strDtTime, intVer)
        End Function

        ''' <summary>Deletes the mortgage details of the account strScrMVal (BrID|PrdID|AcctID); "0" when it has none.</summary>
        Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strScrMVal As String, ByVal strDel As String, ByVal blnNewRec As Boolean) As String()
            Return FnDeleteAcct(strUnqID, Tbl, strScrMVal)
        End Function
    End Class
End Namespace
