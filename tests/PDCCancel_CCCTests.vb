Imports WELNONO.OM_LOANS

''' <summary>The CCC cancel screen runs the jobs of the cancel screen (PDCCancelJobs).</summary>
Public Class PDCCancel_CCCTests
    Inherits PDCCancelJobs

    Protected Overrides Function Screen() As Object
        Return New OM_PDCCancel_CCC With {.ScrXmlSchema = "SAM_tPDCCancel.xml", .ScrXmlCaption = "SAM_tPDC_Caption.xml"}
    End Function
End Class
