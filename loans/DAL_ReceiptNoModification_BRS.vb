''' <summary>The receipt number changes as the BRS screen makes them: the same records and work as DAL_ReceiptNoModification.</summary>
Public Class DAL_ReceiptNoModification_BRS
    Inherits DAL_ReceiptNoModification
End Class
