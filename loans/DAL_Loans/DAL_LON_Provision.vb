Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Loans
    ''' <summary>
    ''' The post-sanction inspection of a loan account's property (LON_tProvision, one row per
    ''' account): date of inspection (Asondate), stage of construction (MarBui), category of the
    ''' property, valuer and legal adviser, the attached photo and report, and the security,
    ''' property and realisable value (SecId, PropId, RezVal).
    ''' </summary>
    Public Class DAL_LON_Provision
        Inherits DAL_AcctEntry

        Public Sub New()
            MyBase.New("LON_tProvision")
        End Sub

        ''' <summary>The inspection's security, property and realisable value; "1" when the account has none.</summary>
        Public Function FnLngetSecValdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnAcctRow(strUnqID, "LON_tProvision", "SecId, PropId, RezVal", strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>"1" when the date of inspection (yyyy-mm-dd) is no date or lies after today, else "-1".</summary>
        Public Function FnDateValidation(ByVal strUnqID As String, ByVal strAsOnDate As String, ByVal strAcctID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT date(@d) IS NOT NULL AND date(@d) <= date('now')", "@d", strAsOnDate) = "1", "-1", "1")
        End Function

        ''' <summary>"0" when the account of the branch already has an inspection of that date, else "-1".</summary>
        Public Function FnDateVerification(ByVal strUnqID As String, ByVal strAsOnDate As String, ByVal strAcctID As String, ByVal strBrID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tProvision WHERE BrID = @b AND AcctID = @a AND Asondate = @d", "@b", strBrID, "@a", strAcctID, "@d", strAsOnDate) Is Nothing, "-1", "0")
        End Function
    End Class
End Namespace
