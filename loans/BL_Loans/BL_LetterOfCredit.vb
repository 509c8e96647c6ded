Namespace BL_Loans
    ''' <summary>The rules of a letter of credit: its branch and product are required.</summary>
    Public Class BL_LetterOfCredit
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' The screen XML back with "-1" when the branch and product are given; else "0" with the
        ''' screen XML holding message V017 on the first that is missing.
        ''' </summary>
        Public Function FnKeyFieldValdtion(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnRequiredKeys(strXML, ScrXmlSchema, ScrXmlCaption, "LON_tLCCreation", "BrID", "PrdID")
        End Function
    End Class
End Namespace
