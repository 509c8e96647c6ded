Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace DAL_Loans
    ''' <summary>
    ''' Loan accounts (LON_tInstEnt, history LON_tInstEnt_H) with their charges (LON_tAcctCharges),
    ''' gold-loan items (LON_tJLDetl), deposit liens (SAM_tLienRefDet) and rate history
    ''' (LON_tIntRateDetl), and the product data the account screen reads (LON_tPrdParam, LON_tPrdCharge). The screen
    ''' routes on the loan group of its screen ID (LON_tScrGroup); a menu opens one product (LON_tMnuPrd).
    ''' An account is Approved "Y" once a checker passed it; SendToEdit is "Y" while a change waits
    ''' for approval and "R" after one was rejected.
    ''' </summary>
    Public Class DAL_AcctCreation
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        Private Const AcctKey As String = "BrID = @b AND PrdID = @p AND AcctID = @a"

        ''' <summary>The loan group (DL, JL, LOD, CCR) of a screen, as column GroupID.</summary>
        Public Function FnFetchGroupID(ByVal strUnqID As String, ByVal strScrID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT GroupID FROM LON_tScrGroup WHERE ScrID = @s", "@s", strScrID), "")
        End Function

        ''' <summary>The product that a menu opens, as column PrdID.</summary>
        Public Function FnGetPrdID(ByVal strUnqID As String, ByVal strMnuID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT PrdID FROM LON_tMnuPrd WHERE MnuID = @m", "@m", strMnuID), "")
        End Function

        ''' <summary>One or more columns of the product master row.</summary>
        Private Function FnPrd(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strCols As String, Optional ByVal strTable As String = "Table") As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, strTable, "SELECT " & strCols & " FROM LON_tPrdParam WHERE PrdID = @p", "@p", strPrdID), "")
        End Function

        ''' <summary>The sequence purpose that numbers the product's accounts (AutoGenPurp).</summary>
        Public Function FunGetAutoGenPurp(ByVal strUnqID As String, ByVal strPrdID As String) As String()
            Return FnPrd(strUnqID, strPrdID, "AutoGenPurp")
        End Function

        ''' <summary>The product's loan period and whether the screen may override it.</summary>
        Public Function FnTenure(ByVal strUnqID As String, ByVal strPrdID As String) As String()
            Return FnPrd(strUnqID, strPrdID, "PerdAllowOverride, LnPeriodYrs, LnPeriodMns, LnPeriodDays")
        End Function

        ''' <summary>Whether the product allows an interest deviation (IsIntDev Y/N).</summary>
        Public Function FnIntDiv(ByVal strUnqID As String, ByVal strPrdID As String) As String()
            Return FnPrd(strUnqID, strPrdID, "IsIntDev")
        End Function

        ''' <summary>The rate a loan against deposit adds to the deposit's rate (LODIntDev).</summary>
        Public Function FnGetLODIntDev(ByVal strUnqID As String, ByVal strPrdID As String) As String()
            Return FnPrd(strUnqID, strPrdID, "LODIntDev")
        End Function

        ''' <summary>The share of a deposit that a loan against it may reach (LODEligPerc), in table "Table".</summary>
        Public Function FnFetchLODEligPerc(ByVal strUnqID As String, ByVal strPrdID As String) As String()
            Return FnPrd(strUnqID, strPrdID, "LODEligPerc")
        End Function

        ''' <summary>Flag "Y" when the product's nature allows a moratorium and repayment schedules.</summary>
        Public Function FnGetPrdNatstus(ByVal strUnqID As String, ByVal strPrdID As String) As String()
            Return FnPrd(strUnqID, strPrdID, "MoratoriumFlag AS Flag")
        End Function

        ''' <summary>The number of renewals the product allows (Renewal).</summary>
        Public Function FnChkPrdRenewal(ByVal strUnqID As String, ByVal strPrdID As String) As String()
            Return FnPrd(strUnqID, strPrdID, "COALESCE(Renewal, 0) AS Renewal")
        End Function

        ''' <summary>The number of times the account was renewed (Renewal); 0 for an account that is not on file.</summary>
        Public Function FnChkRenewal(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT COALESCE(MAX(Renewal), 0) AS Renewal FROM LON_tInstEnt WHERE " & AcctKey,
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
        End Function

        ''' <summary>The charges the product levies (ChargeID).</summary>
        Public Function FnFetchChrgeID(ByVal strUnqID As String, ByVal strPrdID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT ChargeID FROM LON_tPrdCharge WHERE PrdID = @p ORDER BY ChargeID", "@p", strPrdID), "")
        End Function

        ''' <summary>A charge of the product on the sanctioned amount (ChrgAmt): its percentage of the amount, at least its minimum.</summary>
        Public Function FnFetchAppraiserFee(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strChrgID As String, ByVal dblSanctionAmt As Double) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT printf('%.2f', MAX(COALESCE(MinAmt, 0), @s * COALESCE(ChrgPerc, 0) / 100.0)) AS ChrgAmt " &
                "FROM LON_tPrdCharge WHERE PrdID = @p AND ChargeID = @c", "@p", strPrdID, "@c", strChrgID, "@s", dblSanctionAmt), "")
        End Function

        ''' <summary>The approved gold market rate and the weight share ignored (JLMrktRate, IgnorePer) in force for the product on the business date (LON_tJLRate).</summary>
        Public Function FnGetJLRate(ByVal strBusnDt As String, ByVal strUnqID As String, ByVal strPrdID As String) As String()
            Const Ymd As String = "substr(BusnsDt, 7, 4) || substr(BusnsDt, 4, 2) || substr(BusnsDt, 1, 2)"
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT JLMrktRate, IgnoreRate AS IgnorePer FROM LON_tJLRate WHERE PrdID = @p AND Approved = 'Y' AND " & Ymd & " <= @d " &
                "ORDER BY " & Ymd & " DESC LIMIT 1", "@p", strPrdID, "@d", FnDateIso(strBusnDt).Replace("-", "")), "")
        End Function

        ''' <summary>
        ''' The rate of a loan against deposit from the rate given (deposit rate plus deviation):
        ''' EffDate, GrossROI and NETROI (after the variance and the special rate).
        ''' </summary>
        Public Function FnGetNETROI(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strDate As String, ByVal dblROI As Double, ByVal strIntVariance As String,
                                    ByVal dblIntVarRate As Double, ByVal strSplRateID As String) As String()
            Return FnDSReply(clsintparam.FnRateDS(strUnqID, strDate, dblROI, strIntVariance, dblIntVarRate, strSplRateID))
        End Function

        ''' <summary>Names of the account's branch, product and holder (BrName, PrdDesc, AccountName).</summary>
        Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT b.BrName, p.PrdDesc, i.MemLName AS AccountName FROM LON_tInstEnt i " &
                "LEFT JOIN SAM_tBrMst b ON b.BrID = i.BrID LEFT JOIN LON_tPrdMst p ON p.PrdID = i.PrdID WHERE i.BrID = @b AND i.PrdID = @p AND i.AcctID = @a",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
        End Function

        ''' <summary>"1" with the account's SendToEdit, LstModBy and LstModDt; "0" when the account is not on file.</summary>
        Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT SendToEdit, LstModBy, LstModDt FROM LON_tInstEnt WHERE " & AcctKey,
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Return New String() {If(ds.Tables(0).Rows.Count > 0, "1", "0"), New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>The account that this one renewed (OldAcctID), or the account itself where it renewed none.</summary>
        Public Function FnGetOldAcctID(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Dim v As String = DataAccess.FnScalar(strUnqID, "SELECT OldAcctID FROM LON_tInstEnt WHERE " & AcctKey, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Return If(String.IsNullOrEmpty(v), strAcctID, v)
        End Function

        ''' <summary>The account's stored cycle (CyID), kept through a change.</summary>
        Public Function FnGetOldCyID(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT CyID FROM LON_tInstEnt WHERE " & AcctKey, "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
        End Function

        ''' <summary>"1" with the customer's row and, in slot 2, the message text when the customer is not active; else "-1".</summary>
        Public Function FnCheckCusStat(ByVal strUnqID As String, ByVal strCusID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "CUS_tCusMst", "SELECT CusID, Status FROM CUS_tCusDetl WHERE CusID = @c", "@c", strCusID)
            If ds.Tables(0).Rows.Count > 0 AndAlso FnVal(ds.Tables(0).Rows(0), "Status") <> "" AndAlso FnVal(ds.Tables(0).Rows(0), "Status") <> "A" Then
                Return New String() {"1", New StrManip().FnDSToXML(ds), clsXMLMessage.FnAssgnMsgParam(strCusID, New StrManip().FNReadResource("LN003", "", "MSG"))}
            End If
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>
        ''' The customer's details (CusID, MemLName, SurType, MemFatHusLName, MemId, DOB,
        ''' WhetherRepatriate) in slot 1; slot 2 holds an ERRMSG block with V002 when the customer
        ''' is not on file in that branch, else "".
        ''' </summary>
        Public Function FnFetchCusDetl(ByVal strXML As String, ByVal strUnqID As String, ByVal strScrID As String, ByVal strCusID As String, ByVal strCusBrID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "CUS_tCusMst", "SELECT CusID, MemLName, SurType, MemFatHusLName, MemId, DOB, WhetherRepatriate FROM CUS_tCusDetl " &
                "WHERE CusID = @c AND (COALESCE(@b, '') = '' OR COALESCE(BrID, '') IN ('', @b))", "@c", strCusID, "@b", strCusBrID)
            If ds.Tables(0).Rows.Count = 0 Then
                Dim reply() As String = FnMsgReply("0", "V002", "", clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tInstEnt", "CusID"))
                Return New String() {"0", "", reply(1)}
            End If
            Return New String() {"-1", New StrManip().FnDSToXML(ds), ""}
        End Function

        ''' <summary>
        ''' The deposit a loan is to be secured on (AccountName, DepAmt, DepDt, MatDt, AccType, CusID);
        ''' slot 1 is "1" when there is no such deposit, "2" when it is closed, "3" when a lien on it
        ''' is marked for another loan.
        ''' </summary>
        Public Function FnFetchDepDetl(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "DEP_tDepAcctMst", "SELECT AccountName, DepAmt, DepDt, MatDt, AccType, CusID, Status FROM DEP_tDepAcctMst WHERE " & AcctKey,
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"-1", "1"}
            If FnVal(ds.Tables(0).Rows(0), "Status") = "C" Then Return New String() {"-1", "2"}
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM SAM_tLienRefDet WHERE DepBrID = @b AND DepPrdID = @p AND DepAcctID = @a AND COALESCE(Status, 'A') = 'A'",
                                   "@b", strBrID, "@p", strPrdID, "@a", strAcctID) IsNot Nothing Then Return New String() {"-1", "3"}
            Return New String() {"-1", New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>The deposit's rate of interest (ROI).</summary>
        Public Function FnFetchROI(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT ROI FROM DEP_tDepAcctMst WHERE " & AcctKey, "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
        End Function

        ''' <summary>The deposit product a loan product lends against (PrdID, PrdDesc): the one given where it is linked, else the linked ones.</summary>
        Public Function FnDepPrdIdFetch(ByVal strUnqID As String, ByVal strLnPrdID As String, ByVal strDepPrdID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT d.DepPrdID AS PrdID, d.DepPrdDesc AS PrdDesc FROM LON_tLODDepPrd d WHERE d.LnPrdID = @l " &
                "AND (COALESCE(@d, '') = '' OR d.DepPrdID = @d) ORDER BY d.DepPrdID", "@l", strLnPrdID, "@d", strDepPrdID), "")
        End Function

        ''' <summary>Records the rate an account gets from a date on (LON_tIntRateDetl).</summary>
        Public Function FnInsIntRateDetl(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strEffDate As String,
                                         ByVal dblGrossROI As Double, ByVal dblNetROI As Double, ByVal strBusnDt As String, ByVal strUsrID As String) As String()
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tIntRateDetl (BrID, PrdID, AcctID, EffDate, GrossROI, NetROI, BusnsDt, CrtdBy) VALUES (@b, @p, @a, @e, @g, @n, @d, @u)",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@e", strEffDate, "@g", dblGrossROI, "@n", dblNetROI, "@d", strBusnDt, "@u", strUsrID)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' An account with what belongs to it: LON_tInstEnt (with OldAcctID, AcctLevelAdd, ...),
        ''' Table1 (its charges, where it has any), CUS_tCusMst (its holder) and, for a gold loan,
        ''' LON_tJLDetl (its items), for a loan against deposit Table3 (the deposit its lien is on).
        ''' With strHistID the copy of that history row is read instead. dsAcct receives the tables.
        ''' "0" with message V002 when there is none.
        ''' </summary>
        Public Function FnLONSelAcctMst(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strScrID As String, ByVal strBrID As String, ByVal strPrdID As String,
                                        ByVal strAcctID As String, ByVal strHistID As String, ByRef dsAcct As DataSet) As String()
            Dim ds As DataSet
            If strHistID <> "" Then
                ds = DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", "SELECT * FROM LON_tInstEnt_H WHERE HistID = @h", "@h", strHistID)
            Else
                ds = DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", "SELECT * FROM LON_tInstEnt WHERE " & AcctKey, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            End If
            If ds.Tables(0).Rows.Count = 0 Then Return FnMsgReply("0", "V002", "", clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tInstEnt", "AcctID"))
            Dim row As DataRow = ds.Tables(0).Rows(0)
            If ds.Tables(0).Columns.Contains("HistID") Then ds.Tables(0).Columns.Remove("HistID")
            Dim b As String = FnVal(row, "BrID"), p As String = FnVal(row, "PrdID"), a As String = FnVal(row, "AcctID")
            Dim chg As DataSet = DataAccess.FnGetDataSet(strUnqID, "Table1", "SELECT ChargeID FROM LON_tAcctCharges WHERE " & AcctKey & " ORDER BY ChargeID", "@b", b, "@p", p, "@a", a)
            If chg.Tables(0).Rows.Count > 0 Then FnAddTable(ds, chg)
            FnAddTable(ds, DataAccess.FnGetDataSet(strUnqID, "CUS_tCusMst", "SELECT CusID, SurType, MemFatHusLName, MemId, DOB, WhetherRepatriate FROM CUS_tCusDetl WHERE CusID = @c",
                "@c", FnVal(row, "CusID")))
            Dim jl As DataSet = DataAccess.FnGetDataSet(strUnqID, "LON_tJLDetl", "SELECT * FROM LON_tJLDetl WHERE " & AcctKey & " ORDER BY CAST(SeqNo AS INTEGER)", "@b", b, "@p", p, "@a", a)
            If jl.Tables(0).Rows.Count > 0 Then FnAddTable(ds, jl)
            Dim lien As DataSet = DataAccess.FnGetDataSet(strUnqID, "Table3", "SELECT l.DepBrID AS BrID_SAM_tLienRefDet, l.DepPrdID AS PrdID_SAM_tLienRefDet, l.DepAcctID AS AcctID_SAM_tLienRefDet, " &
                "d.DepAmt, d.DepDt, l.EligibleAmt FROM SAM_tLienRefDet l LEFT JOIN DEP_tDepAcctMst d ON d.BrID = l.DepBrID AND d.PrdID = l.DepPrdID AND d.AcctID = l.DepAcctID " &
                "WHERE l.BrID = @b AND l.PrdID = @p AND l.AcctID = @a", "@b", b, "@p", p, "@a", a)
            If lien.Tables(0).Rows.Count > 0 Then FnAddTable(ds, lien)
            dsAcct = ds
            Return FnDSReply(ds)
        End Function

        ''' <summary>The link of a history copy of an account to the copies of its interest parameters (LnkID).</summary>
        Public Function FnGetLnkID(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT HistID AS LnkID FROM LON_tInstEnt_H WHERE HistID = @h", "@h", strHistID), "")
        End Function

        ''' <summary>
        ''' Writes a new account from the screen XML: LON_tInstEnt (the account number from
        ''' TBLCONTROL.NewAccountID where the screen gives one), its charges, gold-loan items
        ''' (TBLCONTROL.JLDetlGrid_GrdXml) and deposit lien (SAM_tLienRefDet). Returns the code,
        ''' the messages and the account number; "0" with E002 when the account exists.
        ''' </summary>
        Public Function FnLONInsAcctMst(ByVal strUnqID As String, ByVal strXML As String, ByVal AllowOverride As Object, Optional ByVal strLienKey As String = "") As String()
            Dim objMsg As New clsXMLMessage
            Dim env() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = ""
            objMsg.FuncGetXMLString(strXML, env, ds, strErr)
            Dim row As DataRow = ds.Tables("LON_tInstEnt").Rows(0)
            Dim acct As String = FnScrAcct(ds, FnVal(row, "AcctID"))
            Dim b As String = FnVal(row, "BrID"), p As String = FnVal(row, "PrdID")
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tInstEnt WHERE " & AcctKey, "@b", b, "@p", p, "@a", acct) IsNot Nothing Then
                Return New String() {"0", FnMsgReply("0", "E002", "", acct)(1), acct}
            End If
            Dim extra As New Dictionary(Of String, String) From {{"AcctID", acct}, {"Approved", FnVal(row, "APPROVE")}, {"LstModBy", FnVal(row, "CRTDBY")}, {"LstModDt", FnVal(row, "CRTDDT")}}
            FnInsRow(strUnqID, "LON_tInstEnt", row, extra)
            FnChildren(strUnqID, env, ds, b, p, acct)
            FnHistCopy(strUnqID, "LON_tInstEnt", AcctKey, "@b", b, "@p", p, "@a", acct)
            Return New String() {"-1", strErr, acct}
        End Function

        ''' <summary>The account the screen data is about: TBLCONTROL.NewAccountID where it carries one (the new account of a renewal), else strAcctID.</summary>
        Private Shared Function FnScrAcct(ByVal ds As DataSet, ByVal strAcctID As String) As String
            Dim ctl As DataRow = If(ds.Tables.Contains("TBLCONTROL") AndAlso ds.Tables("TBLCONTROL").Rows.Count > 0, ds.Tables("TBLCONTROL").Rows(0), Nothing)
            Return If(FnVal(ctl, "NewAccountID") <> "", FnVal(ctl, "NewAccountID"), strAcctID)
        End Function

        ''' <summary>Writes the account's charges, gold-loan items (on a gold-loan screen) and deposit lien (on a loan against deposit screen) from the screen data, replacing what was on file.</summary>
        Private Sub FnChildren(ByVal strUnqID As String, ByVal env() As Collection, ByVal ds As DataSet, ByVal b As String, ByVal p As String, ByVal a As String)
            Dim keys As New Dictionary(Of String, String) From {{"BrID", b}, {"PrdID", p}, {"AcctID", a}}
            If ds.Tables.Contains("LON_tAcctCharges") AndAlso ds.Tables("LON_tAcctCharges").Columns.Contains("ChargeID") Then
                DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tAcctCharges WHERE " & AcctKey, "@b", b, "@p", p, "@a", a)
                For Each r As DataRow In ds.Tables("LON_tAcctCharges").Rows
                    For Each id As String In FnVal(r, "ChargeID").Split("|"c).Where(Function(x) x <> "")
                        FnInsRow(strUnqID, "LON_tAcctCharges", r, New Dictionary(Of String, String)(keys) From {{"ChargeID", id}})
                    Next
                Next
            End If
            Dim ctl As DataRow = If(ds.Tables.Contains("TBLCONTROL") AndAlso ds.Tables("TBLCONTROL").Rows.Count > 0, ds.Tables("TBLCONTROL").Rows(0), Nothing)
            Dim group As String = DataAccess.FnScalar(strUnqID, "SELECT GroupID FROM LON_tScrGroup WHERE ScrID = @s", "@s", New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(env, "evScrId"))
            If group = "JL" AndAlso FnVal(ctl, "JLDetlGrid_GrdXml") <> "" Then
                Dim items As DataSet = New StrManip().FnXMLToDS(FnVal(ctl, "JLDetlGrid_GrdXml"))
                If items.Tables.Contains("ITEMDET") Then
                    DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tJLDetl WHERE " & AcctKey, "@b", b, "@p", p, "@a", a)
                    Dim acct As DataRow = DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT Approved AS APPROVE, SendToEdit AS SENDTOEDIT FROM LON_tInstEnt WHERE " & AcctKey, "@b", b, "@p", p, "@a", a).Tables(0).Rows(0)
                    For Each r As DataRow In items.Tables("ITEMDET").Rows
                        FnInsRow(strUnqID, "LON_tJLDetl", r, New Dictionary(Of String, String)(keys) From {{"APPROVE", FnVal(acct, "APPROVE")}, {"SENDTOEDIT", FnVal(acct, "SENDTOEDIT")}})
                    Next
                End If
            End If
            If group = "LOD" AndAlso ds.Tables.Contains("SAM_tLienRefDet") AndAlso ds.Tables("SAM_tLienRefDet").Rows.Count > 0 Then
                Dim lien As DataRow = ds.Tables("SAM_tLienRefDet").Rows(0)
                If FnVal(lien, "AcctID_SAM_tLienRefDet") <> "" Then
                    DataAccess.FnExecute(strUnqID, "DELETE FROM SAM_tLienRefDet WHERE " & AcctKey, "@b", b, "@p", p, "@a", a)
                    DataAccess.FnExecute(strUnqID, "INSERT INTO SAM_tLienRefDet (BrID, PrdID, AcctID, DepBrID, DepPrdID, DepAcctID, EligibleAmt, Status) VALUES (@b, @p, @a, @db, @dp, @da, @e, 'A')",
                        "@b", b, "@p", p, "@a", a, "@db", FnVal(lien, "BrID_SAM_tLienRefDet"), "@dp", FnVal(lien, "PrdID_SAM_tLienRefDet"), "@da", FnVal(lien, "AcctID_SAM_tLienRefDet"),
                        "@e", FnVal(lien, "EligibleAmt"))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Writes a change to an account from the screen XML. An approval (evOprtnTag A), or a
        ''' change through a menu that writes at once, writes the values and approves the account;
        ''' a change through a menu that needs approval or a rejection (R) writes only the flag
        ''' ("Y" or "R") and the stamp (a change its own modifier, else the approval's maker, the
        ''' creator or modifier). The account is TBLCONTROL.NewAccountID where the screen carries
        ''' one. "0" with V023 when the account is not on file.
        ''' </summary>
        Public Function FnLONUpdAcctMst(ByVal strUnqID As String, ByVal strXML As String, ByVal AllowOverride As Object, Optional ByVal strLienKey As String = "") As String()
            Dim objMsg As New clsXMLMessage
            Dim env() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = ""
            objMsg.FuncGetXMLString(strXML, env, ds, strErr)
            Dim row As DataRow = ds.Tables("LON_tInstEnt").Rows(0)
            Dim b As String = FnVal(row, "BrID"), p As String = FnVal(row, "PrdID"), a As String = FnScrAcct(ds, FnVal(row, "AcctID"))
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tInstEnt WHERE " & AcctKey, "@b", b, "@p", p, "@a", a) Is Nothing Then
                Return New String() {"0", FnMsgReply("0", "V023", "", "Record")(1), a}
            End If
            Dim oprtn As String = New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(env, "evOprtnTag")
            Dim flag As String = If(oprtn = "A", "N", If(oprtn = "R", "R", If(New TTUnAuthorized().FnChkApprv(strUnqID, New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(env, "evMnuId"))(0) = "0", "N", "Y")))
            Dim by As String = If(oprtn = "MC", {"LSTMODBY", "MkrID", "LSTAPPRVDBY", "CRTDBY"}, {"MkrID", "LSTAPPRVDBY", "CRTDBY", "LSTMODBY"}).Select(Function(c) FnVal(row, c)).FirstOrDefault(Function(v) v <> "", "")
            Dim dt As String = If(oprtn = "MC", {"LSTMODDT", "MkrDt", "LSTAPPRVDDT", "CRTDDT"}, {"MkrDt", "LSTAPPRVDDT", "CRTDDT", "LSTMODDT"}).Select(Function(c) FnVal(row, c)).FirstOrDefault(Function(v) v <> "", "")
            If flag = "Y" OrElse flag = "R" Then
                DataAccess.FnExecute(strUnqID, "UPDATE LON_tInstEnt SET SendToEdit = @s, LstModBy = @u, LstModDt = @t WHERE " & AcctKey, "@s", flag, "@u", by, "@t", dt, "@b", b, "@p", p, "@a", a)
            Else
                ' A renewal keeps the account it renewed where the screen data does not carry it.
                Dim old As String = If(FnVal(row, "OldAcctID") <> "", FnVal(row, "OldAcctID"),
                    If(DataAccess.FnScalar(strUnqID, "SELECT OldAcctID FROM LON_tInstEnt WHERE " & AcctKey, "@b", b, "@p", p, "@a", a), ""))
                FnUpdRow(strUnqID, "LON_tInstEnt", row, New Dictionary(Of String, String) From {{"Approved", "Y"}, {"SendToEdit", "N"}, {"LstModBy", by}, {"LstModDt", dt}, {"OldAcctID", old}, {"AcctID", a}},
                    "BrID", "PrdID", "AcctID")
                FnChildren(strUnqID, env, ds, b, p, a)
            End If
            FnHistCopy(strUnqID, "LON_tInstEnt", AcctKey, "@b", b, "@p", p, "@a", a)
            Return New String() {"-1", strErr, a}
        End Function

        ''' <summary>Approves an account as the attribute-format XML gives it (strApp "A"): the values are written and it is approved; the account is TBLCONTROL.NewAccountID where the XML carries one.</summary>
        Public Function FuncSetToDBLoan(ByVal strUnqID As String, ByVal strXML As String, ByVal strSendToEdit As String, ByVal strScrMVal As String, ByVal strApp As String) As String()
            Dim ds As DataSet = New StrManip().FnXMLToDS(strXML)
            If Not ds.Tables.Contains("LON_tInstEnt") OrElse ds.Tables("LON_tInstEnt").Rows.Count = 0 Then Return FnMsgReply("0", "V023", "", "Record")
            Dim row As DataRow = ds.Tables("LON_tInstEnt").Rows(0)
            Dim n As Integer = FnUpdRow(strUnqID, "LON_tInstEnt", row, New Dictionary(Of String, String) From {{"Approved", If(strApp = "A", "Y", "N")}, {"SendToEdit", strSendToEdit},
                {"AcctID", FnScrAcct(ds, FnVal(row, "AcctID"))}},
                "BrID", "PrdID", "AcctID")
            If n = 0 Then Return FnMsgReply("0", "V023", "", "Record")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Deletes an account and what belongs to it (charges, items, lien, interest parameters): TBLCONTROL.NewAccountID where the screen XML carries one, else strAcctID.</summary>
        Private Function FnDelAcct(ByVal strUnqID As String, ByVal strXML As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLang As String) As String()
            strAcctID = FnScrAcct(New StrManip().FnXMLToDS(strXML), strAcctID)
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tInstEnt WHERE " & AcctKey, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            If n = 0 Then Return FnMsgReply("0", "V023", strLang, "Record")
            For Each t As String In {"LON_tAcctCharges", "LON_tJLDetl", "SAM_tLienRefDet", "LON_tActIntParam"}
                DataAccess.FnExecute(strUnqID, "DELETE FROM " & t & " WHERE " & AcctKey, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Next
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Deletes a gold-loan account.</summary>
        Public Function FnLnJLDelAcctMst(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String,
                                         ByVal strPrdID As String, ByVal strAcctID As String, ByVal strPurpose As String, ByVal strLang As String) As String()
            Return FnDelAcct(strUnqID, strXML, strBrID, strPrdID, strAcctID, strLang)
        End Function

        ''' <summary>Deletes a demand or secured loan account.</summary>
        Public Function FnLnDLDelAcctMst(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String,
                                         ByVal strPrdID As String, ByVal strAcctID As String, ByVal strPurpose As String, ByVal strScrMVal As String, ByVal strLang As String) As String()
            Return FnDelAcct(strUnqID, strXML, strBrID, strPrdID, strAcctID, strLang)
        End Function

        ''' <summary>Deletes a loan against deposit account.</summary>
        Public Function FnLCCDelAcctMst(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String,
                                        ByVal strPrdID As String, ByVal strAcctID As String, ByVal strPurpose As String, ByVal strScrMVal As String, ByVal strLang As String) As String()
            Return FnDelAcct(strUnqID, strXML, strBrID, strPrdID, strAcctID, strLang)
        End Function

        ''' <summary>"-1" when the account was never approved (a pending new account may be deleted), else "0".</summary>
        Public Function FnSendToEditChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tInstEnt WHERE " & AcctKey & " AND COALESCE(Approved, 'N') <> 'Y'", "@b", strBrID, "@p", strPrdID, "@a", strAcctID) Is Nothing, "0", "-1")
        End Function

        ''' <summary>"-1" when the account is approved (its children must be checked before a delete), else "0".</summary>
        Public Function FnLnDLAcctMstAppChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tInstEnt WHERE " & AcctKey & " AND Approved = 'Y'", "@b", strBrID, "@p", strPrdID, "@a", strAcctID) Is Nothing, "0", "-1")
        End Function

        ''' <summary>"-1" when no transaction was posted to the account; else "0" with a row (ERRORNO LN001, VALUE the account) that forbids the delete.</summary>
        Public Function FnLnDLChkChildexist(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT DISTINCT 'LN001' AS ERRORNO, AcctID AS VALUE FROM LON_tTxn WHERE " & AcctKey,
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Return New String() {If(ds.Tables(0).Rows.Count = 0, "-1", "0"), New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' Before a gold loan is approved: "0" with a row (ERRORNO LN002, VALUE the item) for each of
        ''' its items that waits for its own approval, else "-1".
        ''' </summary>
        Public Function FnLnChkBOChildApproval(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT 'LN002' AS ERRORNO, SeqNo AS VALUE FROM LON_tJLDetl WHERE " & AcctKey & " AND SENDTOEDIT = 'R'",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Return New String() {If(ds.Tables(0).Rows.Count = 0, "-1", "0"), New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>On a renewal's approval the old account is closed and renewed once more (Renewal + 1).</summary>
        Public Function FnLON_sUpdOldAcctOnRenul(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As String()
            Dim old As String = FnGetOldAcctID(strUnqID, strBrID, strPrdID, strAcctID)
            If old = strAcctID Then Return New String() {"-1", ""}
            DataAccess.FnExecute(strUnqID, "UPDATE LON_tInstEnt SET AccStatus = 'C', ClosedDt = @d WHERE " & AcctKey, "@d", strBusnDt, "@b", strBrID, "@p", strPrdID, "@a", old)
            DataAccess.FnExecute(strUnqID, "UPDATE LON_tInstEnt SET Renewal = COALESCE((SELECT Renewal FROM LON_tInstEnt WHERE BrID = @b AND PrdID = @p AND AcctID = @o), 0) + 1 WHERE " & AcctKey,
                "@o", old, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Raises the demand that closes the renewed gold loan (the OldAcctID of the account given, as FnGetOldAcctID finds it): its sanctioned amount, due on the business date (LON_tDemand).</summary>
        Public Function FnLON_sDemandJLRenewal(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strOldAcctID As String, ByVal strBusnDt As String, ByVal dblSancAmt As Double) As String()
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tDemand (BrID, PrdID, AcctID, DemandDt, DemandAmt, Purpose) VALUES (@b, @p, @a, @d, @s, 'RENEWAL')",
                "@b", strBrID, "@p", strPrdID, "@a", FnGetOldAcctID(strUnqID, strBrID, strPrdID, strOldAcctID), "@d", FnDateIso(strBusnDt), "@s", dblSancAmt)
            Return New String() {"-1", ""}
        End Function
    End Class
End Namespace
