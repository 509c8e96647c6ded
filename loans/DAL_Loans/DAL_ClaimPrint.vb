Namespace DAL_Loans
    ''' <summary>
    ''' What the data layers of the claim screens share (see ClaimCommon): the cheque-print check,
    ''' the claim details and undoing a branch's exports. Each screen's class adds the fetch and the
    ''' export with the parameters its screen passes.
    ''' </summary>
    Public MustInherit Class DAL_ClaimPrint
        Public Property ScrXmlSchema As String

        ''' <summary>"1" with the reason when claims of the filter were exported already, else "-1".</summary>
        Public Function FnValidChqprint(ByVal strUnqID As String, ByVal strBrID As String, ByVal strFromDate As String, ByVal strToDate As String, ByVal strTxnType As String,
                                        ByVal strTot As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnValidNotExported(strUnqID, strBrID, strFromDate, strToDate, strTxnType, strPrdID, strAcctID)
        End Function

        ''' <summary>Every claim of the screen's filter with whether it was exported.</summary>
        Public Function FnFetchClaimDetl_new(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnClaimDetl(strUnqID, strXML)
        End Function

        Public Function FnFetchClaimDetl(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnFetchClaimDetl_new(strUnqID, strXML)
        End Function

        ''' <summary>Undoes the exports of the record branch, so its claims can be exported again.</summary>
        Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strScrMVal As String, ByVal strValidate As String, ByVal blnDraft As Boolean) As String()
            Return FnDeleteExports(strUnqID, strScrMVal)
        End Function
    End Class
End Namespace
