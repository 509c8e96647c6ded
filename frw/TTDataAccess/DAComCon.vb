Namespace TTDataAccess.FRW.TTDataAccess
    ''' <summary>
    ''' Opens one connection per unique key and at most one transaction on it; every DAL, BL and
    ''' framework call that takes the key runs on them (see DataAccess).
    ''' </summary>
    Public Class DAComCon
        ''' <summary>The isolation levels, with the values of Data.IsolationLevel, under every name the callers write.</summary>
        Public Enum UdtTransactionLevel
            ReadUnCommitted = Data.IsolationLevel.ReadUncommitted
            TxnReadUncommitted = ReadUnCommitted
            mConReadUnCommitted = ReadUnCommitted
            Txn_ReadUnCommitted = ReadUnCommitted
            dtReadUnCommitted = ReadUnCommitted
            ReadCommitted = Data.IsolationLevel.ReadCommitted
            ReadCommited = ReadCommitted
            READ_COMMITTED = ReadCommitted
            UTLReadCommitted = ReadCommitted
            CmtRead = ReadCommitted
            AC_TXN_READ_COMMITTED = ReadCommitted
            dtReadCommitted = ReadCommitted
            TTDConTranLevReadCommitted = ReadCommitted
            RepeatableRead = Data.IsolationLevel.RepeatableRead
            conRepRead = RepeatableRead
            RepeadableRead = RepeatableRead
            Serializable = Data.IsolationLevel.Serializable
            trnSerializable = Serializable
        End Enum

        ''' <summary>Opens the key's connection unless it is open already to that database.</summary>
        Public Function FuncCreateConnection(ByVal strUnqID As String, ByVal strConn As String) As Boolean
            Dim cn = DataAccess.FnConnection(strUnqID)
            If cn IsNot Nothing AndAlso (String.IsNullOrEmpty(strConn) OrElse cn.ConnectionString = strConn) Then Return True
            If cn IsNot Nothing Then FuncCloseConnection(strUnqID)
            DataAccess.FnSetConnection(strUnqID, DataAccess.FnOpen(If(String.IsNullOrEmpty(strConn), WELNONOFRW.FRW.CBS_Config.CBS_Config.GetCnStr(), strConn)))
            Return True
        End Function

        ''' <summary>Begins the key's transaction; a transaction already open goes on.</summary>
        Public Function FuncBeginTransaction(ByVal strUnqID As String, Optional ByVal TxnLevel As UdtTransactionLevel = UdtTransactionLevel.ReadCommitted) As Boolean
            Dim cn = DataAccess.FnConnection(strUnqID)
            If cn Is Nothing Then Return False
            If DataAccess.FnTransaction(strUnqID) Is Nothing Then
                DataAccess.FnSetTransaction(strUnqID, cn.BeginTransaction(CType(TxnLevel, Data.IsolationLevel)))
            End If
            Return True
        End Function

        Public Function FuncCommitTransaction(ByVal strUnqID As String) As Boolean
            Return FnEndTransaction(strUnqID, True)
        End Function

        ''' <summary>Rolls back the key's transaction; False when none is open.</summary>
        Public Function FuncRollbackTransaction(ByVal strUnqID As String) As Boolean
            Return FnEndTransaction(strUnqID, False)
        End Function

        Private Function FnEndTransaction(ByVal strUnqID As String, ByVal blnCommit As Boolean) As Boolean
            Dim tx = DataAccess.FnTransaction(strUnqID)
            If tx Is Nothing Then Return False
            If blnCommit Then tx.Commit() Else tx.Rollback()
            tx.Dispose()
            DataAccess.FnSetTransaction(strUnqID, Nothing)
            Return True
        End Function

        ''' <summary>Ends the key's transaction, rolling back what was not committed, and its connection.</summary>
        Public Function FuncCloseConnection(ByVal strUnqID As String) As Boolean
            FuncRollbackTransaction(strUnqID)
            Dim cn = DataAccess.FnConnection(strUnqID)
            If cn Is Nothing Then Return False
            cn.Dispose()
            DataAccess.FnSetConnection(strUnqID, Nothing)
            Return True
        End Function
    End Class
End Namespace
