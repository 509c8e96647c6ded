Namespace DAL_Loans
    ''' <summary>
    ''' What the data layers of the demand screens share (see DemandCommon): the loan amount check,
    ''' a demand's lines and its history. Each screen's class adds the writes with the parameters its
    ''' screen passes.
    ''' </summary>
    Public MustInherit Class DAL_DemandBase
        Public Property ScrXmlSchema As String

        ''' <summary>"Y" when the loan account has a loan amount above 0, so a demand may be raised on it, else "N".</summary>
        Public Function Fn_LON_sgetLnAmt_Dmd(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return FnLoanAmtChk(strUnqID, strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>The demand's lines with its business date: "1", or "-1" when the demand does not exist.</summary>
        Public Function Fngetdata(ByVal strUnqID As String, ByVal strScrID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strHdrID As String) As String()
            Return FnDemandLines(strUnqID, strBrID, strPrdID, strAcctID, strHdrID)
        End Function

        ''' <summary>A copy from the history by its key: "1" with the header (table "Table") and its lines, or "-1".</summary>
        Public Function FnFetchHis(ByVal strUnqID As String, ByVal strScrID As String, ByVal strHistID As String) As String()
            Return FnDemandHist(strUnqID, strHistID)
        End Function
    End Class
End Namespace
