Namespace BL_Loans
    ''' <summary>
    ''' The jewel-loan market rate screen's business layer: its screen calls no rule here (its
    ''' rules are data for BRValidation), only hands over its schema and caption files.
    ''' </summary>
    Public Class BL_LONJlMktRt
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String
    End Class
End Namespace
