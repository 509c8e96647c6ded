Namespace BL_Loans
    ''' <summary>The rules of a loan revision: the account must be given and exist.</summary>
    Public Class BL_LON_ERT
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"0" with the messages when the account is not given or does not exist; else "1" when it has a revision (SAM_tERT) and "-1" when it has none.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnEntryState(strUnqID, strXML, ScrXmlCaption, "SAM_tERT")
        End Function
    End Class
End Namespace
