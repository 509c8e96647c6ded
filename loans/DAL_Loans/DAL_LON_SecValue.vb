Namespace DAL_Loans
    ''' <summary>The security valuation of a loan account (LON_tSecValue), shown in the screen table SAM_tERT.</summary>
    Public Class DAL_LON_SecValue
        Inherits DAL_AcctDetail

        Public Sub New()
            MyBase.New("LON_tSecValue", "SAM_tERT")
        End Sub

        ''' <summary>The account's stored valuation (SecID, PropID, RezVal, ...): "-1" with the row, "0" when it has none.</summary>
        Public Function FnLngetSecValdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnStored(strUnqID, strBrID, strPrdID, strAcctID)
        End Function
    End Class
End Namespace
