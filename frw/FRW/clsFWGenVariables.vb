Imports TTDataAccess.FRW.TTDataAccess

Namespace WELNONOFRW.FRW
    ''' <summary>The framework's general settings that screens name: the transaction level they begin their writes with.</summary>
    Public Class clsFWGenVariables
        Public Const cnTXNREPEATABLEREAD As DAComCon.UdtTransactionLevel = DAComCon.UdtTransactionLevel.RepeatableRead
    End Class
End Namespace
