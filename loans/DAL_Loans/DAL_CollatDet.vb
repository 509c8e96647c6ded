Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace DAL_Loans
    ''' <summary>
    ''' The collaterals of a loan account: a link per account and collateral (LON_tCollatAcctLink),
    ''' the collateral with its values (LON_tCollatDetl, by Coll_ID) and its documents
    ''' (LON_tCollatDocuments). The screen carries the collaterals as ITEMDET rows of TBLCONTROL's
    ''' ColtDetGrd_GrdXml, each with its documents in HdnColtDocuments, and all documents in
    ''' CollatDoc_GrdXml. Approved is "Y" once a checker passed them; SendToEdit is "Y" while a
    ''' change waits, "R" after a rejection. An approval keeps a copy under a new HistNo.
    ''' </summary>
    Public Class DAL_CollatDet
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>The names of the account's branch (BrName), product (PrdDesc) and holder (AccountName).</summary>
        Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRowsReply(FnAcctDesc(strUnqID, "LON_tCollatAcctLink", strBrID, strPrdID, strAcctID), "")
        End Function

        ''' <summary>The change flag and stamp of the account's collaterals; "0" with V023 when it has none.</summary>
        Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tCollatAcctLink", "SELECT SendToEdit, LstModBy, LstModDt FROM LON_tCollatAcctLink " &
                "WHERE BrID = @b AND PrdID = @p AND AcctID = @a ORDER BY LstModDt DESC LIMIT 1", "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
        End Function

        ''' <summary>The account's collaterals as the screen shows them (LON_tCollatAcctLink, TBLCONTROL), an empty grid when it has none.</summary>
        Public Function FnFetchColldetl(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strBrID As String, ByVal strPrdID As String) As String()
            Return FnScreen(strUnqID, FnStored(strUnqID, strBrID, strPrdID, strAcctID), strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>The account's collaterals to view; "0" with V023 when it has none.</summary>
        Public Function FnViewColldetl(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strLang As String) As String()
            Dim grid As DataSet = FnStored(strUnqID, strBrID, strPrdID, strAcctID)
            If grid.Tables(0).Rows.Count = 0 Then Return FnMsgReply("0", "V023", strLang, "Record")
            Return FnScreen(strUnqID, grid, strBrID, strPrdID, strAcctID)
        End Function

        Private Function FnStored(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As DataSet
            Return DataAccess.FnGetDataSet(strUnqID, "ITEMDET", "SELECT d.* FROM LON_tCollatAcctLink l JOIN LON_tCollatDetl d ON d.Coll_ID = l.Coll_ID " &
                "WHERE l.BrID = @b AND l.PrdID = @p AND l.AcctID = @a ORDER BY d.Coll_ID", "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
        End Function

        ''' <summary>The account's collaterals as an approval's copy (HistNo strHistNo) kept them; "0" with V023 when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistNo As String, ByVal strBrID As String, ByVal strAcctID As String, ByVal strPrdID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "ITEMDET", "SELECT * FROM LON_tCollatDetl_H WHERE HistNo = @h AND Coll_ID IN " &
                "(SELECT Coll_ID FROM LON_tCollatAcctLink_H WHERE HistNo = @h AND BrID = @b AND PrdID = @p AND AcctID = @a) ORDER BY Coll_ID",
                "@h", strHistNo, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            ds.Tables(0).Columns.Remove("HistNo")
            If ds.Tables(0).Rows.Count = 0 Then Return FnMsgReply("0", "V023", "", "Record")
            Return FnScreen(strUnqID, ds, strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>A collateral to attach (LON_tCollatDetl) with its documents (table CollatDoc); "0" with V023 when it does not exist.</summary>
        Public Function FnFetchSECdetl(ByVal strUnqID As String, ByVal strCollID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "LON_tCollatDetl", "SELECT * FROM LON_tCollatDetl WHERE Coll_ID = @c", "@c", strCollID)
            If ds.Tables(0).Rows.Count = 0 Then Return FnMsgReply("0", "V023", "", clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tCollatDetl", "Coll_ID"))
            Dim doc As DataTable = ds.Tables.Add("CollatDoc")
            For Each c As String In {"CollatDoc_GrdXml", "CollExt", "BusnsDate"}
                doc.Columns.Add(c, GetType(String))
            Next
            doc.Rows.Add(FnDocsXML(strUnqID, strCollID), "Y", "")
            Return New String() {"-1", New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>"-1" when the account's collaterals are all approved and none waits for approval (they may be removed), else "0".</summary>
        Public Function FncollatseditChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tCollatAcctLink WHERE BrID = @b AND PrdID = @p AND AcctID = @a HAVING MIN(Approved = 'Y' AND SendToEdit = 'N') = 1",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID) Is Nothing, "0", "-1")
        End Function

        ''' <summary>Removes the account's collaterals from it; "0" with V023 when it had none.</summary>
        Public Function FnDelcollatdetl(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strPrdID As String,
                                        ByVal strAcctID As String, ByVal strLang As String) As String()
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tCollatAcctLink WHERE BrID = @b AND PrdID = @p AND AcctID = @a", "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Return If(n > 0, New String() {"-1", ""}, FnMsgReply("0", "V023", strLang, "Record"))
        End Function

        ''' <summary>
        ''' Writes the collaterals of the screen XML to the account with Approved strApp and
        ''' SendToEdit strEdit: each collateral and its links and documents (those of
        ''' CollatDoc_GrdXml replace the collateral's documents). With strEdit "R" only the links are
        ''' marked rejected. With intHist 1 the account's collaterals are copied to the history.
        ''' </summary>
        Public Function FnUPDCollatDetl(ByVal strUnqID As String, ByVal strScrID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String, ByVal strApp As String,
                                        ByVal strEdit As String, ByVal intHist As Integer, ByVal AllowOverride As String, ByVal strMnuID As String, ByVal strOprtn As String, ByVal strLang As String) As String()
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing, strErr As String = ""
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, strErr)
            Dim acct As DataRow = ds.Tables("LON_tCollatAcctLink").Rows(0)
            Dim key() As Object = {"@b", FnVal(acct, "BrID"), "@p", FnVal(acct, "PrdID"), "@a", FnVal(acct, "AcctID"), "@u", strUsrID, "@t", strLogDt}
            If strEdit = "R" Then
                DataAccess.FnExecute(strUnqID, "UPDATE LON_tCollatAcctLink SET SendToEdit = 'R', LstModBy = @u, LstModDt = @t WHERE BrID = @b AND PrdID = @p AND AcctID = @a", key)
                Return New String() {"-1", ""}
            End If
            Dim ctl As DataRow = ds.Tables("TBLCONTROL").Rows(0)
            Dim flags As New Dictionary(Of String, String) From {{"Approved", strApp}, {"SendToEdit", strEdit}, {"LstModBy", strUsrID}, {"LstModDt", strLogDt}}
            Dim grid As DataSet = New StrManip().FnXMLToDS(FnVal(ctl, "ColtDetGrd_GrdXml"))
            If grid.Tables.Count > 0 Then
                For Each coll As DataRow In grid.Tables(0).Rows
                    FnInsRow(strUnqID, "LON_tCollatDetl", coll, flags, True)
                    DataAccess.FnExecute(strUnqID, "INSERT OR REPLACE INTO LON_tCollatAcctLink (BrID, PrdID, AcctID, Coll_ID, Approved, SendToEdit, LstModBy, LstModDt) " &
                        "VALUES (@b, @p, @a, @c, @ap, @e, @u, @t)", key.Concat({"@c", FnVal(coll, "Coll_ID"), "@ap", strApp, "@e", strEdit}).ToArray())
                Next
            End If
            Dim docs As DataSet = New StrManip().FnXMLToDS(FnVal(ctl, "CollatDoc_GrdXml"))
            If docs.Tables.Count > 0 Then
                For Each c As String In docs.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) FnVal(r, "Coll_ID_LON_tCollatDocuments")).Distinct()
                    DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tCollatDocuments WHERE Coll_ID = @c", "@c", c)
                Next
                For Each d As DataRow In docs.Tables(0).Rows
                    DataAccess.FnExecute(strUnqID, "INSERT OR REPLACE INTO LON_tCollatDocuments (Coll_ID, SeqNo, DocName) VALUES (@c, @s, @n)",
                        "@c", FnVal(d, "Coll_ID_LON_tCollatDocuments"), "@s", FnVal(d, "SeqNo"), "@n", FnVal(d, "DocName"))
                Next
            End If
            If intHist = 1 Then
                Dim h As String = CStr(CLng(DataAccess.FnScalar(strUnqID, "SELECT COALESCE(MAX(HistNo), 0) + 1 FROM LON_tCollatAcctLink_H")))
                Dim owned As String = " FROM LON_tCollatAcctLink WHERE BrID = @b AND PrdID = @p AND AcctID = @a"
                DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tCollatAcctLink_H SELECT @h, *" & owned, key.Concat({"@h", h}).ToArray())
                DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tCollatDetl_H SELECT @h, * FROM LON_tCollatDetl WHERE Coll_ID IN (SELECT Coll_ID" & owned & ")", key.Concat({"@h", h}).ToArray())
            End If
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' The screen of an account's collaterals: its key (LON_tCollatAcctLink) and TBLCONTROL with
        ''' the collaterals (each with its documents) and all their documents.
        ''' </summary>
        Private Function FnScreen(ByVal strUnqID As String, ByVal grid As DataSet, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim dt As DataTable = grid.Tables(0)
            For Each c As String In {"CollExt", "GrdRecStatus", "HdnColtDocuments"}
                dt.Columns.Add(c, GetType(String))
            Next
            Dim all As String = ""
            For Each r As DataRow In dt.Rows
                r("CollExt") = "Y"
                r("GrdRecStatus") = "U"
                r("HdnColtDocuments") = FnDocsXML(strUnqID, FnVal(r, "Coll_ID"))
                all &= Replace(Replace(CStr(r("HdnColtDocuments")), "<NewDataSet>", ""), "</NewDataSet>", "")
            Next
            Dim ds As New DataSet("DATA")
            ds.Tables.Add("LON_tCollatAcctLink")
            For Each c As String In {"BrID", "PrdID", "AcctID"}
                ds.Tables(0).Columns.Add(c, GetType(String))
            Next
            ds.Tables(0).Rows.Add(strBrID, strPrdID, strAcctID)
            Dim ctl As DataTable = ds.Tables.Add("TBLCONTROL")
            For Each c As String In {"ColtDetGrd_GrdXml", "CollatDoc_GrdXml", "BusnsDate", "CollExt"}
                ctl.Columns.Add(c, GetType(String))
            Next
            ctl.Rows.Add(New StrManip().FnXMLInAttrFrmt(grid), "<NewDataSet>" & all.Replace("<NewDataSet />", "") & "</NewDataSet>", "", "Y")
            Return New String() {"-1", New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>A collateral's documents as ITEMDET rows in attribute form.</summary>
        Private Function FnDocsXML(ByVal strUnqID As String, ByVal strCollID As String) As String
            Return New StrManip().FnXMLInAttrFrmt(DataAccess.FnGetDataSet(strUnqID, "ITEMDET", "SELECT Coll_ID AS Coll_ID_LON_tCollatDocuments, SeqNo, DocName, 'U' AS GrdRecStatus " &
                "FROM LON_tCollatDocuments WHERE Coll_ID = @c ORDER BY CAST(SeqNo AS INTEGER)", "@c", strCollID))
        End Function
    End Class
End Namespace
