Namespace BL_Loans
    ''' <summary>The rules of a demand header that the demand screens share.</summary>
    Public MustInherit Class BL_DemandHdr
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"0" with the message when branch, product or account is missing; "1" when the demand exists; "-1" when it is new.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnDemandValdtn(strUnqID, strXML, ScrXmlCaption)
        End Function
    End Class
End Namespace
