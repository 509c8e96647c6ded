Namespace BL_Loans
    ''' <summary>The rules of a special rate: the id is required, and a create or change needs the name.</summary>
    Public Class BL_SplRateEnt
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"1" when the rate exists, "-1" when it does not, "0" when a required value is blank; each with its message.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnMstValdtn(strUnqID, strXML, "SAM_tSplRateMst", "SplRateID", ScrXmlCaption, "SplRateName")
        End Function
    End Class
End Namespace
