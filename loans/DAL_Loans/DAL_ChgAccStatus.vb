Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTUnAuthorized

Namespace DAL_Loans
    ''' <summary>
    ''' The status of a loan account (LON_tInstEnt): frozen (Freezed "Y") since FreezedDt, or not.
    ''' A change waiting for approval sets SendToEdit "Y"; an approved change is copied to LON_tInstEnt_H.
    ''' </summary>
    Public Class DAL_ChgAccStatus
        Private Const Key As String = " WHERE BrID = @b AND PrdID = @p AND AcctID = @a"

        ''' <summary>"1" with the account's status (BrID, PrdID, AcctID, MemLName, Freezed, FreezedDt); "0" with V023 when there is no such account.</summary>
        Public Overridable Function FnGetData(ByVal strUnqID As String, ByVal strBrID As String, ByVal strAcctID As String, ByVal strPrdID As String) As String()
            Return FnFound(DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", "SELECT BrID, PrdID, AcctID, MemLName, Freezed, FreezedDt FROM LON_tInstEnt" & Key,
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID))
        End Function

        ''' <summary>"1" with SendToEdit, LstModBy and LstModDt of the account; "0" when there is no such account.</summary>
        Public Overridable Function FnFetchRecStat(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnFound(DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", "SELECT SendToEdit, LstModBy, LstModDt FROM LON_tInstEnt" & Key,
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID))
        End Function

        ''' <summary>"-1" with the names of the branch (BrName), the product (Prddesc) and the account's customer (AccountName).</summary>
        Public Overridable Function FnGetDesc(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", "SELECT b.BrName, p.PrdDesc AS Prddesc, c.AccountName FROM LON_tInstEnt i " &
                "LEFT JOIN SAM_tBrMst b ON b.BrID = i.BrID LEFT JOIN LON_tPrdMst p ON p.PrdID = i.PrdID LEFT JOIN CUS_tCusMst c ON c.CusID = i.CusID " &
                "WHERE i.BrID = @b AND i.PrdID = @p AND i.AcctID = @a", "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
        End Function

        ''' <summary>"1" with a copy from the history by its key.</summary>
        Public Overridable Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return FnFound(DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", "SELECT BrID, PrdID, AcctID, MemLName, Freezed, FreezedDt FROM LON_tInstEnt_H WHERE HistID = @h", "@h", strHistID))
        End Function

        ''' <summary>
        ''' Writes a change of status of the account of the LON_tInstEnt row of strXML (see FnUpdAcct):
        ''' its Freezed and FreezedDt, or the FreezedDt of the screen's first table where the screen
        ''' keeps it there. intCntrl 1 keeps a copy in the history.
        ''' </summary>
        Public Function FnupdInstEnt(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strStatus As String,
                                     ByVal intCntrl As Integer, ByVal strOprtn As String, ByVal strLang As String, ByVal AllowOverride As Object, ByVal strCaption As String,
                                     ByVal strDtTime2 As String, ByVal strUsrID2 As String, ByVal strScrID As String, ByVal strOpBrID As String) As String()
            Dim ds As DataSet = New StrManip().FnXMLToDS(strXML)
            Dim row As DataRow = FnFirstRow(strXML, "LON_tInstEnt")
            Dim strDt As String = If(FnVal(row, "FreezedDt") <> "", FnVal(row, "FreezedDt"), FnVal(ds.Tables(0).Rows(0), "FreezedDt"))
            Return FnUpdAcct(strUnqID, strMnuID, row, strStatus, intCntrl = 1, strUsrID, strDtTime, strLang, {"Freezed", FnVal(row, "Freezed"), "FreezedDt", strDt})
        End Function

        ''' <summary>
        ''' Writes a change to the account of row (BrID, PrdID, AcctID). strStatus "N" (approved), or
        ''' "Y" through a menu that writes at once, writes the values (column, value, ...), clears
        ''' SendToEdit and stamps LstApprvdDt; otherwise only SendToEdit becomes strStatus. blnHist
        ''' keeps a copy of the values written in LON_tInstEnt_H. "0" with V023 when there is no such account.
        ''' </summary>
        Friend Shared Function FnUpdAcct(ByVal strUnqID As String, ByVal strMnuID As String, ByVal row As DataRow, ByVal strStatus As String, ByVal blnHist As Boolean,
                                         ByVal strUsrID As String, ByVal strDtTime As String, ByVal strLang As String, ByVal values() As String) As String()
            Dim prms As New List(Of Object) From {"@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID"), "@s", strStatus, "@u", strUsrID, "@t", strDtTime}
            Dim sets As String = "SendToEdit = @s"
            Dim apply As Boolean = strStatus = "N" OrElse (strStatus = "Y" AndAlso New TTUnAuthorized().FnChkApprv(strUnqID, strMnuID)(0) = "0")
            If apply Then
                sets = "SendToEdit = 'N', LstApprvdDt = @t"
                For i As Integer = 0 To values.Length - 2 Step 2
                    sets &= ", " & values(i) & " = @v" & i
                    prms.AddRange({"@v" & i, values(i + 1)})
                Next
            End If
            If DataAccess.FnExecute(strUnqID, "UPDATE LON_tInstEnt SET " & sets & ", LstModBy = @u, LstModDt = @t" & Key, prms.ToArray()) = 0 Then Return FnMsgReply("0", "V023", strLang, "Account")
            If blnHist AndAlso apply Then
                Dim own As List(Of String) = FnColumns(strUnqID, "LON_tInstEnt")
                Dim cols As String = String.Join(", ", FnColumns(strUnqID, "LON_tInstEnt_H").Where(Function(c) c <> "HistID" AndAlso own.Contains(c)))
                DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tInstEnt_H (" & cols & ") SELECT " & cols & " FROM LON_tInstEnt" & Key, prms.ToArray())
            End If
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Drops the account's change waiting for approval: SendToEdit back to "N". "0" with V023 when there is no such account.</summary>
        Public Function FnDelchgAccStat(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String,
                                        ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLang As String) As String()
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "UPDATE LON_tInstEnt SET SendToEdit = 'N'" & Key, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Return If(n = 0, FnMsgReply("0", "V023", strLang, "Account"), New String() {"-1", ""})
        End Function

        ''' <summary>"1" with the DataSet's XML when it has rows, else "0" with V023.</summary>
        Protected Shared Function FnFound(ByVal ds As DataSet) As String()
            Dim r() As String = FnRowsReply(ds, "")
            If r(0) = "-1" Then r(0) = "1"
            Return r
        End Function
    End Class
End Namespace
