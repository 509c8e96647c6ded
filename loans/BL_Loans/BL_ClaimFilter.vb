Namespace BL_Loans
    ''' <summary>The rules of the claim filter that the claim screens share.</summary>
    Public MustInherit Class BL_ClaimFilter
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"-1" when branch and period are given and the period does not end before it starts, else "0" with the message.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnClaimFilterValdtn(strXML, ScrXmlCaption)
        End Function
    End Class
End Namespace
