Namespace LPBase
    ''' <summary>The base of the loan screens' OM classes; the screens use no member of it.</summary>
    Public MustInherit Class LPBase_PartialClass
    End Class
End Namespace
