''' <summary>The BRS receipt number screen: the tests of ReceiptNoModificationTests on its class.</summary>
Public Class ReceiptNoModification_BRSTests
    Inherits ReceiptNoModificationTests

    Protected Overrides Function Screen() As Object
        Return New WELNONO.OM_ReceiptNoModification_BRS With {.ScrXmlSchema = "DEP_tDupCertDetl.xml", .ScrXmlCaption = "DEP_tDupCertDetl_Caption.xml"}
    End Function
End Class
