Namespace BL_Loans
    ''' <summary>
    ''' The rules of a loan account's suit entry: the branch, product and account are required and
    ''' the account must exist (LON_tInstEnt).
    ''' </summary>
    Public Class BL_LoanSuite
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' "0" with the messages when the account is not given or does not exist. Else, for a view
        ''' (V), "1" when the account has a suit entry and "-1" when it has none; for the other
        ''' operations "-1".
        ''' </summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim env As DataRow = Nothing, row As DataRow = Nothing
            FnParse(strXML, env, row)
            If FnVal(env, "evOprtnTag") = "V" Then Return FnEntryState(strUnqID, strXML, ScrXmlCaption, "LON_tSuitDetl")
            Return FnRecValdtn1(strUnqID, strXML)
        End Function

        ''' <summary>"-1" when the branch, product and account are given and the account exists, else "0" with message V017 or V023.</summary>
        Public Function FnRecValdtn1(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnChkAcct(strUnqID, strXML, ScrXmlCaption)
        End Function
    End Class
End Namespace
