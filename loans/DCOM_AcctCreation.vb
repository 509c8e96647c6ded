''' <summary>The base of the account creation screen's OM class, itself a loan screen (LPBase_PartialClass); the screen uses no member of it.</summary>
Public MustInherit Class DCOM_AcctCreation
    Inherits LPBase.LPBase_PartialClass
End Class
