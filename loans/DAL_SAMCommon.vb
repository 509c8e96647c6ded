Imports TTDataAccess.FRW.TTDataAccess

''' <summary>What the security and lien screens ask of a loan account.</summary>
Public Class DAL_SAMCommon
    ''' <summary>True when the account is on file and approved.</summary>
    Public Function FnIsApprovedAcct(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As Boolean
        Return DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tInstEnt WHERE BrID = @b AND PrdID = @p AND AcctID = @a AND Approved = 'Y'",
            "@b", strBrID, "@p", strPrdID, "@a", strAcctID) IsNot Nothing
    End Function
End Class
