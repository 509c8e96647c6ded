''' <summary>The rules of the BRS receipt number screen: the same as BL_ReceiptNoModification.</summary>
Public Class BL_ReceiptNoModification_BRS
    Inherits BL_ReceiptNoModification
End Class
