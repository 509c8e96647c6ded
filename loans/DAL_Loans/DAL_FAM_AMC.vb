Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Loans
    ''' <summary>
    ''' The annual maintenance contract of a fixed asset (LON_tFAMAMC, one row per asset of the
    ''' register LON_tFAMAsset, keyed by branch and account: the screen's key value is "branch|account").
    ''' </summary>
    Public Class DAL_FAM_AMC
        Inherits DAL_AcctEntry

        Public Sub New()
            MyBase.New("LON_tFAMAMC", "BrID", "AcctID")
        End Sub

        ''' <summary>The asset's contract with the asset's name, purchase date and cost (OCP); "1" when it has none.</summary>
        Public Function FnLngetSecValdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnFound(DataAccess.FnGetDataSet(strUnqID, "LON_tFAMAMC", "SELECT a.Assetname, a.Dateofpurchase, a.OCP, m.warranenddate AS warrantenddate, m.Amcstdate AS AMCstdate, " &
                "m.Amcendate AS AMCenddate, m.Amcamount AS AMCamt, m.Percent AS percentage FROM LON_tFAMAMC m JOIN LON_tFAMAsset a ON a.BrID = m.BrID " &
                "AND a.AcctID = m.AcctID WHERE m.BrID = @b AND m.AcctID = @a", "@b", strBrID, "@a", strAcctID))
        End Function
    End Class
End Namespace
