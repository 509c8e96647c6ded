Namespace BL_Loans
    ''' <summary>The rules of a charge: the id is required, and a create or change needs the name.</summary>
    Public Class BL_ChrgsEntity
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"1" when the charge exists, "-1" when it does not, "0" when a required value is blank; each with its message.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnMstValdtn(strUnqID, strXML, "LON_tCharge", "ChargeId", ScrXmlCaption, "ChargeName")
        End Function
    End Class
End Namespace
