Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

''' <summary>
''' The postings of a gold loan (LON_tTxn): its disbursement when it is approved, and the cash
''' paid out on a renewal.
''' </summary>
Public Class clsAutoRenewal
    ''' <summary>Posts the loan of the screen XML as disbursed on the date: dblAmt, or its sanctioned amount where none is given. Slot 1 holds the posting's number.</summary>
    Public Function FnJLPosting(ByVal strUnqID As String, ByVal strUsrID As String, ByVal strBusnDt As String, ByVal strBrID As String, ByVal strXML As String,
                                ByVal AllowOverride As Object, ByVal dblAmt As Object) As String()
        Return FnPost(strUnqID, strUsrID, strBusnDt, strXML, dblAmt, "DISB")
    End Function

    ''' <summary>Posts the cash paid out of the loan of the screen XML on the date (its sanctioned amount). Slot 1 holds the posting's number.</summary>
    Public Function FnJLCashPosting(ByVal strUnqID As String, ByVal strUsrID As String, ByVal strDate As String, ByVal strBrID As String, ByVal strXML As String, ByVal AllowOverride As Object) As String()
        Return FnPost(strUnqID, strUsrID, strDate, strXML, Nothing, "CASH")
    End Function

    Private Function FnPost(ByVal strUnqID As String, ByVal strUsrID As String, ByVal strDate As String, ByVal strXML As String, ByVal dblAmt As Object, ByVal strKind As String) As String()
        Dim env() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = ""
        Call New clsXMLMessage().FuncGetXMLString(strXML, env, ds, strErr)
        Dim row As DataRow = ds.Tables("LON_tInstEnt").Rows(0)
        Dim ctl As DataRow = If(ds.Tables.Contains("TBLCONTROL") AndAlso ds.Tables("TBLCONTROL").Rows.Count > 0, ds.Tables("TBLCONTROL").Rows(0), Nothing)
        Dim acct As String = If(FnVal(ctl, "NewAccountID") <> "", FnVal(ctl, "NewAccountID"), FnVal(row, "AcctID"))
        Dim amt As Double = If(dblAmt Is Nothing OrElse WELNONO.DAL_Loans.FnNum(dblAmt) = 0, WELNONO.DAL_Loans.FnNum(FnVal(row, "SanctionAmt")), WELNONO.DAL_Loans.FnNum(dblAmt))
        DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tTxn (BrID, PrdID, AcctID, TxnDt, Kind, Amount, CrtdBy) VALUES (@b, @p, @a, @d, @k, @m, @u)",
            "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", acct, "@d", FnDateIso(strDate), "@k", strKind, "@m", amt, "@u", strUsrID)
        Dim id As String = DataAccess.FnScalar(strUnqID, "SELECT last_insert_rowid()")
        Return New String() {"-1", id}
    End Function
End Class
