Namespace BL_Loans
    ''' <summary>The change of sanction amount: its rules are business rules kept as data (LON_tBRRule, table LON_tInstEnt), so this class holds only the screen's files.</summary>
    Public Class BL_ChgSanAmt
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String
    End Class
End Namespace
