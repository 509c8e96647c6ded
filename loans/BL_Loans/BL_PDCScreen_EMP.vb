Imports WELNONO.DAL_Loans

Namespace BL_Loans
    ''' <summary>The rules of the employer cheque screen: the key fields of the instrument (BrID, Instrno, ProcessDt, CMPID) are required.</summary>
    Public Class BL_PDCScreen_EMP
        Inherits BL_PDCScreen

        Protected Overrides Function FnBatchDal() As DAL_PDCBatch
            Return New DAL_PDCScreen_EMP
        End Function
    End Class
End Namespace
