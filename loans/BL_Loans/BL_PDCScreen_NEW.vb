Namespace BL_Loans
    ''' <summary>The BL of the new employer cheque screen: the screen hands it its schema and caption files and asks it no rules.</summary>
    Public Class BL_PDCScreen_NEW
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String
    End Class
End Namespace
