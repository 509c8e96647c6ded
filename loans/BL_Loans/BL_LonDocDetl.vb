Namespace BL_Loans
    ''' <summary>The rules of an account's documents: the account (LON_tDocDetails' BrID, PrdID, AcctID) must be given and exist.</summary>
    Public Class BL_LonDocDetl
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"-1" when the account is given and exists, else "0" with message V017 or V023.</summary>
        Public Function FnKeyFiledValdtion(ByVal strXML As String, ByVal strUnqID As String) As String()
            Return FnChkAcct(strUnqID, strXML, ScrXmlCaption)
        End Function
    End Class
End Namespace
