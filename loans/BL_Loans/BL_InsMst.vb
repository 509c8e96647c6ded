Namespace BL_Loans
    ''' <summary>The rules of an inspection head: the code is required, and a create or change needs the category.</summary>
    Public Class BL_InsMst
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"1" when the head exists, "-1" when it does not, "0" when a required value is blank; each with its message.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnMstValdtn(strUnqID, strXML, "LON_tInsHead", "InsCode", ScrXmlCaption, "InsCatg")
        End Function
    End Class
End Namespace
