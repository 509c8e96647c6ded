Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace DAL_Loans
    ''' <summary>
    ''' The payouts of a loan account (SAM_tAcctPayOuts, a row per PayOutID): where its money goes,
    ''' by payout type (SAM_tPayOutType), to which account and at which percentage. A row is
    ''' Approved "Y" once a checker passed it, SendToEdit "Y" while a change waits and "R" after a
    ''' rejection. The screen carries the payouts as a grid (TBLCONTROL.GrdAcctPayOut_GrdXml, ITEMDET
    ''' rows in attribute form, GrdRecStatus NI new, U stored, D removed). Approved writes keep a
    ''' copy of the account's payouts in SAM_tAcctPayOuts_H.
    ''' </summary>
    Public Class DAL_AcctPayOuts
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        Private Const KeyWhr As String = " WHERE BrID = @b AND PrdID = @p AND AcctID = @a"
        Private Const GridCols As String = "PayOutID, PayOutType, PayOutBrID, PayOutPrdID, PayOutAcctID, CreditPercentage"

        ''' <summary>The names of the account's branch, product and holder (see DAL_AcctSplSet.FnGetDescFld).</summary>
        Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return New DAL_AcctSplSet().FnGetDescFld(strUnqID, strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>The account's payouts for the screen (SAM_tAcctPayOuts header and TBLCONTROL grid); "-1" with no tables when it has none.</summary>
        Public Function FnFetchAcctPayouts(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return New String() {"-1", New StrManip().FnDSToXML(FnScreen(strUnqID, strBrID, strPrdID, strAcctID))}
        End Function

        ''' <summary>The account's payouts to view; "0" with message V023 when it has none.</summary>
        Public Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLang As String) As String()
            Dim ds As DataSet = FnScreen(strUnqID, strBrID, strPrdID, strAcctID)
            If ds.Tables.Count = 0 Then Return FnMsgReply("0", "V023", strLang, "Record")
            Return New String() {"-1", New StrManip().FnDSToXML(ds)}
        End Function

        Private Function FnScreen(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As DataSet
            Dim rows As DataTable = DataAccess.FnGetDataSet(strUnqID, "ITEMDET", "SELECT " & GridCols & ", 'U' AS GrdRecStatus FROM SAM_tAcctPayOuts" & KeyWhr & " ORDER BY PayOutID",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID).Tables(0)
            Dim ds As New DataSet("DETAIL")
            If rows.Rows.Count = 0 Then Return ds
            ds.Tables.Add(DataAccess.FnGetDataSet(strUnqID, "SAM_tAcctPayOuts", "SELECT BrID, PrdID, AcctID, 'Y' AS IsOwnBank, Remove FROM SAM_tAcctPayOuts" & KeyWhr & " LIMIT 1",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID).Tables(0).Copy())
            ds.Tables.Add(FnControl(rows, DataAccess.FnScalar(strUnqID, "SELECT MemLName FROM LON_tInstEnt" & KeyWhr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)))
            Return ds
        End Function

        ''' <summary>TBLCONTROL with the rows as the grid, an empty list of removed rows and the account's name.</summary>
        Private Shared Function FnControl(ByVal rows As DataTable, ByVal strAcctName As String) As DataTable
            Dim grid As New DataSet("ROOT")
            grid.Tables.Add(rows.Copy())
            Dim ctl As New DataTable("TBLCONTROL")
            ctl.Columns.Add("GrdAcctPayOut_GrdXml")
            ctl.Columns.Add("GrdAcctPayOut_DelRows")
            ctl.Columns.Add("AcctName")
            ctl.Rows.Add(New StrManip().FnXMLInAttrFrmt(grid), "", strAcctName)
            Return ctl
        End Function

        ''' <summary>A payout from the history by its key (SAM_tAcctPayOuts, and its grid in TBLCONTROL); "1" when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "SAM_tAcctPayOuts", "SELECT rowid AS HistID, * FROM SAM_tAcctPayOuts_H WHERE rowid = @h", "@h", strHistID)
            If ds.Tables(0).Rows.Count = 0 Then Return FnMsgReply("1", "V023", "", "Record")
            ds.Tables.Add(FnControl(DataAccess.FnGetDataSet(strUnqID, "ITEMDET", "SELECT " & GridCols & ", 'U' AS GrdRecStatus FROM SAM_tAcctPayOuts_H WHERE rowid = @h", "@h", strHistID).Tables(0), ""))
            Return New String() {"-1", New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>SendToEdit and the last change's maker and time of the account's payouts; "0" when it has none.</summary>
        Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "SAM_tAcctPayOuts", "SELECT SendToEdit, LstModBy, LstModDt FROM SAM_tAcctPayOuts" & KeyWhr & " ORDER BY LstModDt DESC LIMIT 1",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
        End Function

        ''' <summary>
        ''' Writes the grid of the screen XML: a row of GrdRecStatus "D" is removed, any other is
        ''' written by its PayOutID with Approved strApp and SendToEdit strSendToEdit, stamped with
        ''' the user and strLogDt; an approval (A) of an empty grid removes the account's payouts.
        ''' A reject (R), and a change (MC) that waits for approval (strSendToEdit "Y"), write only
        ''' SendToEdit (and the change's stamp): the values wait in the queue. intHist 1 keeps a
        ''' copy of the account's payouts in the history.
        ''' </summary>
        Public Function FnInsAcctPayOuts(ByVal strUnqID As String, ByVal strScrID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String, ByVal strApp As String,
                                         ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal AllowOverride As Object, ByVal strMnuID As String, ByVal strLang As String, ByVal strOprtn As String) As String()
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, "")
            Dim acct As DataRow = ds.Tables("SAM_tAcctPayOuts").Rows(0)
            Dim k() As Object = {"@b", FnVal(acct, "BrID"), "@p", FnVal(acct, "PrdID"), "@a", FnVal(acct, "AcctID")}
            Dim grid As DataSet = New StrManip().FnXMLToDS(FnVal(ds.Tables("TBLCONTROL").Rows(0), "GrdAcctPayOut_GrdXml"))
            If strOprtn = "R" OrElse (strOprtn = "MC" AndAlso strSendToEdit = "Y") Then
                DataAccess.FnExecute(strUnqID, "UPDATE SAM_tAcctPayOuts SET SendToEdit = @s" & If(strOprtn = "R", "", ", LstModBy = @u, LstModDt = @t") & KeyWhr,
                    k.Concat({"@s", strSendToEdit, "@u", strUsrID, "@t", strLogDt}).ToArray())
                Return New String() {"-1", ""}
            End If
            If strOprtn = "A" AndAlso grid.Tables.Count = 0 Then DataAccess.FnExecute(strUnqID, "DELETE FROM SAM_tAcctPayOuts" & KeyWhr, k)
            For Each row As DataRow In If(grid.Tables.Count = 0, New DataRow() {}, grid.Tables(0).Select())
                Dim prms() As Object = k.Concat({"@id", FnVal(row, "PayOutID"), "@ty", FnVal(row, "PayOutType"), "@pb", FnVal(row, "PayOutBrID"), "@pp", FnVal(row, "PayOutPrdID"),
                    "@pa", FnVal(row, "PayOutAcctID"), "@cp", FnVal(row, "CreditPercentage"), "@rm", FnVal(row, "Remove"), "@ap", strApp, "@s", strSendToEdit, "@u", strUsrID, "@t", strLogDt}).ToArray()
                If FnVal(row, "GrdRecStatus") = "D" Then
                    DataAccess.FnExecute(strUnqID, "DELETE FROM SAM_tAcctPayOuts" & KeyWhr & " AND PayOutID = @id", prms)
                Else
                    DataAccess.FnExecute(strUnqID, "INSERT INTO SAM_tAcctPayOuts (BrID, PrdID, AcctID, " & GridCols & ", Remove, Approved, SendToEdit, LstModBy, LstModDt) " &
                        "VALUES (@b, @p, @a, @id, @ty, @pb, @pp, @pa, @cp, @rm, @ap, @s, @u, @t) ON CONFLICT (BrID, PrdID, AcctID, PayOutID) DO UPDATE SET PayOutType = @ty, " &
                        "PayOutBrID = @pb, PayOutPrdID = @pp, PayOutAcctID = @pa, CreditPercentage = @cp, Remove = @rm, Approved = @ap, SendToEdit = @s, LstModBy = @u, LstModDt = @t", prms)
                End If
            Next
            If intHist = 1 Then DataAccess.FnExecute(strUnqID, "INSERT INTO SAM_tAcctPayOuts_H SELECT * FROM SAM_tAcctPayOuts" & KeyWhr, k)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>"-1" when the account's payouts do not wait for approval (may be deleted), else "0".</summary>
        Public Function FnPayoutseditChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM SAM_tAcctPayOuts" & KeyWhr & " AND SendToEdit = 'Y'", "@b", strBrID, "@p", strPrdID, "@a", strAcctID) Is Nothing, "-1", "0")
        End Function

        ''' <summary>Deletes the account's payouts; "0" with message V023 when it has none.</summary>
        Public Function FnDelAcctPayOuts(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strPrdID As String,
                                         ByVal strAcctID As String, ByVal strLang As String) As String()
            If DataAccess.FnExecute(strUnqID, "DELETE FROM SAM_tAcctPayOuts" & KeyWhr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID) = 0 Then Return FnMsgReply("0", "V023", strLang, "Record")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>"-1" with the name of the account paid out to, "0" when it does not exist.</summary>
        Public Function FnFetchAcctName(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim name As String = DataAccess.FnScalar(strUnqID, "SELECT COALESCE(MemLName, '') FROM LON_tInstEnt" & KeyWhr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Return New String() {If(name Is Nothing, "0", "-1"), name}
        End Function

        ''' <summary>The payout type's name, credit product (CrPrdID, named DPayoutPrdID) and ledger (AmtLdgr C or D); "0" with message V023 when it does not exist.</summary>
        Public Function FnGetPayoutType(ByVal strUnqID As String, ByVal PayOutType As Object) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "SAM_tPayOutType", "SELECT t.PayOutTypeName, t.CrPrdID, COALESCE(p.PrdDesc, '') AS DPayoutPrdID, t.AmtLdgr FROM SAM_tPayOutType t " &
                "LEFT JOIN LON_tPrdMst p ON p.PrdID = t.CrPrdID WHERE t.PayOutType = @t", "@t", PayOutType), "")
        End Function
    End Class
End Namespace
