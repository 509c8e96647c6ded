Imports WELNONO.OM_LOANS

''' <summary>OM_Nparegular is the mandate status screen under another menu: the jobs of MandateStatusTests.</summary>
Public Class NparegularTests
    Inherits MandateStatusTests

    Protected Overrides Function Screen() As Object
        Return New OM_Nparegular With {.ScrXmlSchema = "NachAccStatus.xml", .ScrXmlCaption = "NachAccStatus_Caption.xml"}
    End Function
End Class
