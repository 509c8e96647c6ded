Namespace BL_Loans
    ''' <summary>The rules of a special settlement: the account must be given and exist (LON_tInstEnt).</summary>
    Public Class BL_AcctSplSett
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"-1" when the account is given and exists, else "0" with message V017 or V023.</summary>
        Public Function FnRecValdtn(ByVal strXML As String) As String()
            Return FnChkAcct("", strXML, ScrXmlCaption)
        End Function
    End Class
End Namespace
