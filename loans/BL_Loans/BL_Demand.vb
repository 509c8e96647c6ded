Imports TTDataAccess.FRW.TTDataAccess

Namespace BL_Loans
    ''' <summary>The rules of OM_DemandCharges: those of the demand header, and a charge must be active for the product.</summary>
    Public Class BL_Demand
        Inherits BL_DemandHdr

        ''' <summary>True when the product has the charge and it is active.</summary>
        Public Function FnChargeValidation(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strChargeID As String) As Boolean
            Return DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tPrdChrg WHERE PrdID = @p AND ChargeID = @c AND IsActive = 'Y'", "@p", strPrdID, "@c", strChargeID) IsNot Nothing
        End Function
    End Class
End Namespace
