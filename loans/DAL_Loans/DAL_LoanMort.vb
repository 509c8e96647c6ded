Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Loans
    ''' <summary>The mortgage details of a loan account (LON_tLoanMort), shown in the screen table TBLCONTROL.</summary>
    Public Class DAL_LoanMort
        Inherits DAL_AcctDetail

        Public Sub New()
            MyBase.New("LON_tLoanMort", "TBLCONTROL")
        End Sub

        ''' <summary>The account's mortgage details: "-1" with the row, "0" when it has none.</summary>
        Public Function FnLngetMortdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnStored(strUnqID, strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>The account (LON_tInstEnt) and its mortgage details (TBLCONTROL) to view; "1" when it has none.</summary>
        Public Overrides Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim ds As DataSet = FnAcctRow(strUnqID, Tbl, ScrTbl, strBrID, strPrdID, strAcctID)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"1", ""}
            Dim acct As DataSet = DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", "SELECT BrID, PrdID, AcctID FROM LON_tInstEnt WHERE BrID = @b AND PrdID = @p AND AcctID = @a",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Dim mort As DataTable = ds.Tables(0)
            ds.Tables.Remove(mort)
            acct.Tables.Add(mort)
            Return FnFoundReply(acct)
        End Function
    End Class
End Namespace
