Namespace DAL_Loans
    ''' <summary>The security details kept for TDS of a loan account (LON_tSecTDS), shown in the screen table SAM_tERT.</summary>
    Public Class DAL_LON_SecTDS
        Inherits DAL_AcctDetail

        Public Sub New()
            MyBase.New("LON_tSecTDS", "SAM_tERT")
        End Sub

        ''' <summary>The account's stored security (SecId, PropId, RezVal): "-1" with the row, "0" when it has none.</summary>
        Public Function FnLngetSecValdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnStored(strUnqID, strBrID, strPrdID, strAcctID)
        End Function
    End Class
End Namespace
