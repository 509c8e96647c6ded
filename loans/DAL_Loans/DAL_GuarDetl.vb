Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace DAL_Loans
    ''' <summary>
    ''' The guarantors of a loan account: a link per account and guarantor (LON_tGuarAcctLink) and
    ''' the guarantor, a customer, with his worth (LON_tGuarDetl, by GuarID). The screen carries the
    ''' guarantors as the ITEMDET rows of TBLCONTROL's GrdGuarDetl_GrdXml. Approved is "Y" once a
    ''' checker passed them; SendToEdit is "Y" while a change waits, "R" after a rejection. Each
    ''' approval keeps a copy of the account's guarantors in LON_tGuarAcctLink_H under a new HistNo.
    ''' The fetches answer "1" when they find rows, as the screen reads them.
    ''' </summary>
    Public Class DAL_GuarDetl
        Public Property ScrXmlSchema As String

        Private Const Grid As String = "SELECT g.GuarID, g.CusID, c.AccountName AS MemLName, e.Occupation, e.YrsinService, g.Dateofvalue, g.CurrentWorth, g.SurityType, " &
            "'Y' AS GuaridExists, 'U' AS GrdRecStatus FROM {0} l JOIN LON_tGuarDetl g ON g.GuarID = l.GuarID LEFT JOIN CUS_tCusMst c ON c.CusID = g.CusID LEFT JOIN CUS_tCusEmpDetl e ON e.CusID = g.CusID WHERE {1} ORDER BY l.GuarID"

        ''' <summary>The names of the branch (BrName), the product (PrdDesc) and the account's holder (AccountName).</summary>
        Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRowsReply(FnAcctDesc(strUnqID, "Lon_tguaracctlink", strBrID, strPrdID, strAcctID), "")
        End Function

        ''' <summary>"1" with the change flag and stamp of the account's guarantors, "0" when it has none.</summary>
        Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnFound(DataAccess.FnGetDataSet(strUnqID, "Lon_tguaracctlink", "SELECT SendToEdit, LstModBy, LstModDt FROM LON_tGuarAcctLink " &
                "WHERE BrID = @b AND PrdID = @p AND AcctID = @a ORDER BY LstModDt DESC LIMIT 1", "@b", strBrID, "@p", strPrdID, "@a", strAcctID))
        End Function

        ''' <summary>"1" with the account's guarantors as grid rows, else "0" and Nothing.</summary>
        Public Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strAcctID As String, ByVal strPrdID As String) As String()
            Return FnFound(DataAccess.FnGetDataSet(strUnqID, "ITEMDET", String.Format(Grid, "LON_tGuarAcctLink", "l.BrID = @b AND l.PrdID = @p AND l.AcctID = @a"),
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID))
        End Function

        ''' <summary>"1" with the guarantors of a copy in the history (its HistNo), else "0".</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistNo As String) As String()
            Return FnFound(DataAccess.FnGetDataSet(strUnqID, "ITEMDET", String.Format(Grid, "LON_tGuarAcctLink_H", "l.HistNo = @h"), "@h", strHistNo))
        End Function

        ''' <summary>"-1" with the customer of the account (its borrower), "0" when the account is unknown.</summary>
        Public Function FnFetchParentCus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", "SELECT CusID FROM LON_tInstEnt WHERE BrID = @b AND PrdID = @p AND AcctID = @a",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
        End Function

        ''' <summary>
        ''' The customer offered as guarantor, with msg "-1" when he is a customer of the branch
        ''' strCusBr, "1" when of another branch, "0" when there is no such customer.
        ''' </summary>
        Public Function FnFetchCusdet(ByVal strUnqID As String, ByVal strCusID As String, ByVal strCusBr As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "CUS_tCusMst", "SELECT CASE WHEN c.CusID IS NULL THEN '0' WHEN e.BrID = @b THEN '-1' ELSE '1' END AS msg, " &
                "c.AccountName AS MemLName, e.Occupation, e.YrsinService FROM (SELECT 1) LEFT JOIN CUS_tCusMst c ON c.CusID = @c LEFT JOIN CUS_tCusEmpDetl e ON e.CusID = @c", "@c", strCusID, "@b", strCusBr), "")
        End Function

        ''' <summary>The guarantor and his customer's details, with msg "1" when he exists, else a row with msg "0".</summary>
        Public Function FnfetchGurDetl(ByVal strUnqID As String, ByVal strGuarID As String, ByVal strCusBr As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tGuarDetl", "SELECT CASE WHEN g.GuarID IS NULL THEN '0' ELSE '1' END AS msg, g.Dateofvalue, g.CurrentWorth, g.SurityType, " &
                "g.CusID, c.AccountName AS MemLName, e.Occupation, e.YrsinService FROM (SELECT 1) LEFT JOIN LON_tGuarDetl g ON g.GuarID = @g " &
                "LEFT JOIN CUS_tCusMst c ON c.CusID = g.CusID LEFT JOIN CUS_tCusEmpDetl e ON e.CusID = g.CusID", "@g", strGuarID), "")
        End Function

        ''' <summary>"-1" when the guarantor is linked to the account and approved (so he may be removed), else "0".</summary>
        Public Function FnGuaSEChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strGuarID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tGuarAcctLink WHERE BrID = @b AND PrdID = @p AND AcctID = @a AND GuarID = @g AND Approved = 'Y'",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@g", strGuarID) Is Nothing, "0", "-1")
        End Function

        ''' <summary>Removes the guarantor from the account; "0" with V023 when he was not linked to it.</summary>
        Public Function FnDelGuarantor(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strPrdID As String,
                                       ByVal strAcctID As String, ByVal strGuarID As String, ByVal strLang As String) As String()
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tGuarAcctLink WHERE BrID = @b AND PrdID = @p AND AcctID = @a AND GuarID = @g",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@g", strGuarID)
            Return If(n > 0, New String() {"-1", ""}, FnMsgReply("0", "V023", strLang, "Record"))
        End Function

        ''' <summary>Links each guarantor of the grid to the account, with the approval flags given (written again where linked).</summary>
        Public Function FnInsGurLnk(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strApproved As String,
                                    ByVal strSendToEdit As String, ByVal intSrlNo As Integer, ByVal AllowOverride As String, ByVal strOprtn As String, ByVal strLang As String) As String()
            Dim acct As DataRow = Nothing
            For Each g As DataRow In FnGrid(strXML, acct)
                DataAccess.FnExecute(strUnqID, "INSERT OR REPLACE INTO LON_tGuarAcctLink (BrID, PrdID, AcctID, GuarID, Approved, SendToEdit, LstModBy, LstModDt) VALUES (@b, @p, @a, @g, @ap, @s, @u, @t)",
                    "@b", FnVal(acct, "BrID"), "@p", FnVal(acct, "PrdID"), "@a", FnVal(acct, "AcctID"), "@g", FnVal(g, "GuarID"), "@ap", strApproved, "@s", strSendToEdit, "@u", strUsrID, "@t", strDtTime)
            Next
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Writes each guarantor of the grid with the approval flags given; "-1" with message P006 (or P020 when approved).</summary>
        Public Function FnInsertGurDet(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strApproved As String,
                                       ByVal strSendToEdit As String, ByVal intSrlNo As Integer, ByVal AllowOverride As String, ByVal strOprtn As String, ByVal strLang As String) As String()
            For Each g As DataRow In FnGrid(strXML, Nothing)
                FnWriteGuar(strUnqID, g, strApproved, strSendToEdit, strUsrID, strDtTime)
            Next
            Return FnMsgReply("-1", If(strApproved = "Y", "P020", "P006"), strLang, "")
        End Function

        ''' <summary>
        ''' Writes the account's links as strChr says: "N" approves them (links of the grid, others
        ''' removed) and with intHist 1 keeps a copy in the history, "R" marks them rejected.
        ''' </summary>
        Public Function FnUpdGurLnk(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strChr As String,
                                    ByVal intHist As Integer, ByVal strOprtn As String, ByVal strLang As String) As String()
            Dim acct As DataRow = Nothing
            Dim rows As List(Of DataRow) = FnGrid(strXML, acct)
            Dim key() As Object = {"@b", FnVal(acct, "BrID"), "@p", FnVal(acct, "PrdID"), "@a", FnVal(acct, "AcctID"), "@u", strUsrID, "@t", strDtTime}
            If strChr = "R" Then
                DataAccess.FnExecute(strUnqID, "UPDATE LON_tGuarAcctLink SET SendToEdit = 'R', LstModBy = @u, LstModDt = @t WHERE BrID = @b AND PrdID = @p AND AcctID = @a", key)
                Return New String() {"-1", ""}
            End If
            DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tGuarAcctLink WHERE BrID = @b AND PrdID = @p AND AcctID = @a", key)
            FnInsGurLnk(strUnqID, strMnuID, strXML, strDtTime, strUsrID, "Y", "N", 0, "", strOprtn, strLang)
            If intHist = 1 Then
                DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tGuarAcctLink_H (HistNo, BrID, PrdID, AcctID, GuarID, Approved, SendToEdit, LstModBy, LstModDt) " &
                    "SELECT (SELECT COALESCE(MAX(HistNo), 0) + 1 FROM LON_tGuarAcctLink_H), BrID, PrdID, AcctID, GuarID, Approved, SendToEdit, LstModBy, LstModDt " &
                    "FROM LON_tGuarAcctLink WHERE BrID = @b AND PrdID = @p AND AcctID = @a", key)
            End If
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Writes the guarantors of the grid: "N" approved with their values, "R" marked rejected.</summary>
        Public Function FnUpdGurDetl(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strChr As String,
                                     ByVal intHist As Integer, ByVal strOprtn As String, ByVal strLang As String) As String()
            For Each g As DataRow In FnGrid(strXML, Nothing)
                If strChr = "R" Then
                    DataAccess.FnExecute(strUnqID, "UPDATE LON_tGuarDetl SET SendToEdit = 'R', LstModBy = @u, LstModDt = @t WHERE GuarID = @g", "@g", FnVal(g, "GuarID"), "@u", strUsrID, "@t", strDtTime)
                Else
                    FnWriteGuar(strUnqID, g, "Y", "N", strUsrID, strDtTime)
                End If
            Next
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Writes one guarantor (by GuarID; his customer is CusID, else GuarID).</summary>
        Private Sub FnWriteGuar(ByVal strUnqID As String, ByVal g As DataRow, ByVal strApproved As String, ByVal strSendToEdit As String, ByVal strUsrID As String, ByVal strDtTime As String)
            DataAccess.FnExecute(strUnqID, "INSERT OR REPLACE INTO LON_tGuarDetl (GuarID, CusID, Dateofvalue, CurrentWorth, SurityType, Approved, SendToEdit, LstModBy, LstModDt) " &
                "VALUES (@g, @c, @d, @w, @s, @ap, @e, @u, @t)", "@g", FnVal(g, "GuarID"), "@c", If(FnVal(g, "CusID") = "", FnVal(g, "GuarID"), FnVal(g, "CusID")),
                "@d", FnVal(g, "Dateofvalue"), "@w", FnVal(g, "CurrentWorth"), "@s", FnVal(g, "SurityType"), "@ap", strApproved, "@e", strSendToEdit, "@u", strUsrID, "@t", strDtTime)
        End Sub

        ''' <summary>The guarantor rows of a screen or data XML (its grid), and its account row.</summary>
        Private Function FnGrid(ByVal strXML As String, ByRef acct As DataRow) As List(Of DataRow)
            Dim ds As DataSet = Nothing
            If strXML.TrimStart().StartsWith("<SCREEN") Then
                Dim dsEnv As DataSet = Nothing, strErr As String = ""
                Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, strErr)
            Else
                ds = New StrManip().FnXMLToDS(strXML)
            End If
            acct = ds.Tables("Lon_tguaracctlink").Rows(0)
            Dim grid As DataSet = New StrManip().FnXMLToDS(FnVal(ds.Tables("TBLCONTROL").Rows(0), "GrdGuarDetl_GrdXml"))
            Return If(grid.Tables.Count = 0, New List(Of DataRow), grid.Tables(0).Rows.Cast(Of DataRow)().Where(Function(r) FnVal(r, "GuarID") <> "").ToList())
        End Function

        ''' <summary>"1" with the DataSet's XML when it has rows, else "0" and Nothing.</summary>
        Private Function FnFound(ByVal ds As DataSet) As String()
            Return If(ds.Tables(0).Rows.Count = 0, New String() {"0", Nothing}, New String() {"1", New StrManip().FnDSToXML(ds)})
        End Function
    End Class
End Namespace
