Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL_Loans
    ''' <summary>
    ''' The special settlement of a loan account: a header per account (LON_tAcctSplSett; Approved
    ''' "Y" once a checker passed it, SendToEdit "Y" while a change waits, "R" after a rejection)
    ''' and the amounts waived per balance type (LON_tAcctSplDetl). The screen shows the waivers
    ''' as a grid (TBLCONTROL.GrdAcctSplDetl_GrdXml, ITEMDET rows in attribute form) beside the
    ''' account's balances (LON_tLnAcctBaln). Each approved write keeps the header with its grid
    ''' in LON_tAcctSplSett_H.
    ''' </summary>
    Public Class DAL_AcctSplSet
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        Private Const KeyWhr As String = " WHERE BrID = @b AND PrdID = @p AND AcctID = @a"

        ''' <summary>The names of the account's branch, product and holder; "0" with message V023 when the account does not exist.</summary>
        Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tInstEnt" & KeyWhr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID) Is Nothing Then Return FnMsgReply("0", "V023", "", "Record")
            Return New String() {"-1", New StrManip().FnDSToXML(FnAcctDesc(strUnqID, "LON_tInstEnt", strBrID, strPrdID, strAcctID))}
        End Function

        ''' <summary>The account (LON_tInstEnt), its balances (LON_tLnAcctBaln) and its waivers (TBLCONTROL), to enter or change a settlement; "0" with message V023 when the account does not exist.</summary>
        Public Function Fngetdata(ByVal strScrID As String, ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLang As String) As String()
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tInstEnt" & KeyWhr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID) Is Nothing Then Return FnMsgReply("0", "V023", strLang, "Record")
            Return New String() {"-1", New StrManip().FnDSToXML(FnScreen(strUnqID, strBrID, strPrdID, strAcctID))}
        End Function

        ''' <summary>As Fngetdata, for an account that has a settlement; else "0" with message V023.</summary>
        Public Function Fnviewdata(ByVal strScrID As String, ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tAcctSplSett" & KeyWhr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID) Is Nothing Then Return FnMsgReply("0", "V023", "", "Record")
            Return New String() {"-1", New StrManip().FnDSToXML(FnScreen(strUnqID, strBrID, strPrdID, strAcctID))}
        End Function

        Private Function FnScreen(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As DataSet
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", "SELECT BrID, PrdID, AcctID FROM LON_tInstEnt" & KeyWhr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            ds.DataSetName = "DATA"
            ds.Tables.Add(DataAccess.FnGetDataSet(strUnqID, "LON_tLnAcctBaln", "SELECT BalnType, BalnAmt FROM LON_tLnAcctBaln" & KeyWhr & " ORDER BY BalnType",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID).Tables(0).Copy())
            Dim ctl As DataTable = ds.Tables.Add("TBLCONTROL")
            ctl.Columns.Add("GrdAcctSplDetl_GrdXml")
            ctl.Columns.Add("AcctName")
            ctl.Rows.Add(FnGrid(strUnqID, strBrID, strPrdID, strAcctID), DataAccess.FnScalar(strUnqID, "SELECT MemLName FROM LON_tInstEnt" & KeyWhr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID))
            Return ds
        End Function

        ''' <summary>The account's waivers as the screen's grid: ITEMDET rows in attribute form.</summary>
        Private Function FnGrid(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "ITEMDET", "SELECT BalnType, WaiverAmt, 'U' AS GrdRecStatus FROM LON_tAcctSplDetl" & KeyWhr & " ORDER BY BalnType",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            ds.DataSetName = "ROOT"
            Return New StrManip().FnXMLInAttrFrmt(ds)
        End Function

        ''' <summary>A settlement from the history by its key: the account (LON_tInstEnt) and its waivers then (TBLCONTROL); "1" when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", "SELECT BrID, PrdID, AcctID, Approved, LstModBy, LstModDt FROM LON_tAcctSplSett_H WHERE rowid = @h", "@h", strHistID)
            ds.Tables.Add(DataAccess.FnGetDataSet(strUnqID, "TBLCONTROL", "SELECT GrdXml AS GrdAcctSplDetl_GrdXml FROM LON_tAcctSplSett_H WHERE rowid = @h", "@h", strHistID).Tables(0).Copy())
            Return FnReply(ds, "1")
        End Function

        ''' <summary>
        ''' Writes the settlement of the screen XML's account. SendToEdit "N": its waivers (the grid's
        ''' BalnType, WaiverAmt and BusnDt) replace the account's and the header is approved, stamped
        ''' with LSTMODBY/LSTMODDT and LSTAPPRVDBY/LSTAPPRVDDT where the XML has them, else with the
        ''' user and strLogDt. "Y": a change waits; an account without a settlement gets an unapproved
        ''' header. "R": the change was rejected. intHist 1 keeps a copy in the history. "0" with
        ''' message V023 when a rejected settlement does not exist.
        ''' </summary>
        Public Function FnUPDAcctSplDetl(ByVal strScrID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String, ByVal AllowOverride As Object,
                                         ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMnuID As String, ByVal strOprtn As String, ByVal strLang As String) As String()
            Dim ds As DataSet = New StrManip().FnXMLToDS(strXML)
            Dim acct As DataRow = ds.Tables("LON_tInstEnt").Rows(0)
            Dim k() As Object = {"@b", FnVal(acct, "BrID"), "@p", FnVal(acct, "PrdID"), "@a", FnVal(acct, "AcctID")}
            Dim exists As Boolean = DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tAcctSplSett" & KeyWhr, k) IsNot Nothing
            Select Case strSendToEdit
                Case "N"
                    Dim modBy As String = If(FnVal(acct, "LSTMODBY") = "", strUsrID, FnVal(acct, "LSTMODBY")), modDt As String = If(FnVal(acct, "LSTMODDT") = "", strLogDt, FnVal(acct, "LSTMODDT"))
                    Dim apprBy As String = If(FnVal(acct, "LSTAPPRVDBY") = "", strUsrID, FnVal(acct, "LSTAPPRVDBY")), apprDt As String = If(FnVal(acct, "LSTAPPRVDDT") = "", strLogDt, FnVal(acct, "LSTAPPRVDDT"))
                    DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tAcctSplDetl" & KeyWhr, k)
                    Dim grid As DataSet = New StrManip().FnXMLToDS(FnVal(ds.Tables("TBLCONTROL").Rows(0), "GrdAcctSplDetl_GrdXml"))
                    For Each row As DataRow In If(grid.Tables.Count = 0, New DataRow() {}, grid.Tables(0).Select())
                        DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tAcctSplDetl (BrID, PrdID, AcctID, BalnType, WaiverAmt, BusnDt) VALUES (@b, @p, @a, @t, @w, @d)",
                            k.Concat({"@t", FnVal(row, "BalnType"), "@w", FnVal(row, "WaiverAmt"), "@d", FnVal(row, "BusnDt")}).ToArray())
                    Next
                    DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tAcctSplSett (BrID, PrdID, AcctID, Approved, SendToEdit, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt) " &
                        "VALUES (@b, @p, @a, 'Y', 'N', @mb, @md, @ab, @ad) ON CONFLICT (BrID, PrdID, AcctID) DO UPDATE SET Approved = 'Y', SendToEdit = 'N', LstModBy = @mb, " &
                        "LstModDt = @md, LstApprvdBy = @ab, LstApprvdDt = @ad", k.Concat({"@mb", modBy, "@md", modDt, "@ab", apprBy, "@ad", apprDt}).ToArray())
                Case Else
                    If Not exists AndAlso strSendToEdit = "R" Then Return FnMsgReply("0", "V023", strLang, "Record")
                    DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tAcctSplSett (BrID, PrdID, AcctID, Approved, SendToEdit, LstModBy, LstModDt) VALUES (@b, @p, @a, 'N', @s, @u, @t) " &
                        "ON CONFLICT (BrID, PrdID, AcctID) DO UPDATE SET SendToEdit = @s, LstModBy = @u, LstModDt = @t", k.Concat({"@s", strSendToEdit, "@u", strUsrID, "@t", strLogDt}).ToArray())
            End Select
            If intHist = 1 Then
                DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tAcctSplSett_H (BrID, PrdID, AcctID, GrdXml, Approved, SendToEdit, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt) " &
                    "SELECT BrID, PrdID, AcctID, @g, Approved, SendToEdit, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt FROM LON_tAcctSplSett" & KeyWhr,
                    k.Concat({"@g", FnGrid(strUnqID, FnVal(acct, "BrID"), FnVal(acct, "PrdID"), FnVal(acct, "AcctID"))}).ToArray())
            End If
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Sets the account's flag of a transaction waiting for approval (LON_tInstEnt.PendTxn).</summary>
        Public Function FnUPDPendTxn(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strFlag As String) As String()
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "UPDATE LON_tInstEnt SET PendTxn = @f" & KeyWhr, "@f", strFlag, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Return New String() {If(n = 0, "0", "-1"), ""}
        End Function

        ''' <summary>"-1" when the account's settlement does not wait for approval (may be deleted), else "0".</summary>
        Public Function FnAcctseditChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tAcctSplSett" & KeyWhr & " AND SendToEdit = 'Y'", "@b", strBrID, "@p", strPrdID, "@a", strAcctID) Is Nothing, "-1", "0")
        End Function

        ''' <summary>Deletes the account's settlement and waivers; "0" with message V023 when it has none.</summary>
        Public Function FnDelAcctSpldetl(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strPrdID As String,
                                         ByVal strAcctID As String, ByVal strLang As String) As String()
            DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tAcctSplDetl" & KeyWhr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            If DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tAcctSplSett" & KeyWhr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID) = 0 Then Return FnMsgReply("0", "V023", strLang, "Record")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>"-1" and the DataSet's XML when its first table has rows, else strNone with message V023.</summary>
        Private Shared Function FnReply(ByVal ds As DataSet, ByVal strNone As String) As String()
            If ds.Tables(0).Rows.Count = 0 Then Return FnMsgReply(If(strNone = "", "0", strNone), "V023", "", "Record")
            Return New String() {"-1", New StrManip().FnDSToXML(ds)}
        End Function
    End Class
End Namespace
