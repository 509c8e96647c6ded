' Loads the details behind a saved key (HDU_PK_ID) for a loan-against-deposit account screen and
' returns them as a two-element reply: a status code and an XML message. The request XML is first
' parsed into the shared dataset `ds`. The key, the branch, product and account IDs, and the
' operation code `strOPRTN` then choose the path. "G" reads a draft, "U" reads an unauthorised
' entry, and "H" rebuilds the whole screen dataset from the account master, lien deposit, charges,
' address and rate lookups. Any result whose status is not "-1" is sent back with the V017
' validation message.
Imports System.Data.SqlClient
Imports System.Math
Imports WELNONOFRW
Imports BL_LOANS.BL_FrwCtrls.BL_Loans
Imports WELNONO.DAL_Loans
Imports DAL_Reports
Imports WELNONO
Imports OM_Reports
Imports DAL_BRS
Imports CUS_DAL = WELNONO.DAL_CusMaint.CUS_DAL
Partial Public Class OM_AcctCreation


    Private Function FnFetchLODHDU(ByVal strUnqID As String, ByVal strXml As String) As String()
        ' strOutput(1) gives two slots: index 0 holds the status ("-1" means success on every path
        ' below) and index 1 holds the XML reply.
        Dim strOutput(1), strTmp(2), StrArrLodDet(2), StrArrLnkID(2) As String
        Dim lngcount As Integer
        Dim dsHDUChk As DataSet
        Dim dsRoi As DataSet
        Dim strErrRoi(2) As String
        Dim dsAccount As New DataSet
        Dim dsEntry As New DataSet
        Dim dDepAmt As Double
        Dim dAcctIntparam As Double
        Dim dLnkIntParam As Double
        Dim dLodTotal As Double
        Dim dstmp As New DataSet
        Dim dstmp1 As New DataSet
        Dim StrardsLnkID(2) As String
        Dim StrArrIntdvDs(2) As String
        Dim dsItemDet As DataSet
        Dim dtInstEnt As DataTable
        Dim dtSysCtrl As DataTable
        Dim dtSysCtrlDef As DataTable
        Dim dtAddDetlDep As DataTable
        Dim dtCusMst As DataTable
        Dim dtAcctCharges As DataTable
        Dim dtSysCtrl1 As DataTable
        Dim dtAcctReff As DataTable
        Dim drow As DataRow
        Dim dtAcctDep As DataTable
        Dim dtAcctDep1 As DataTable
        Dim BrId As String
        Dim PrdId As String
        Dim AcctId As String
        Dim DepDt As String


        Try

            ' Empty named tables act as defaults; the "H" path replaces them with copies of the
            ' request's tables before changing any of them.
            dtInstEnt = New DataTable("LON_tInstEnt")

            dtSysCtrl = New DataTable("TBLCONTROL")
            dtSysCtrlDef = New DataTable("TBLCONTROLDEF")

            dtAddDetlDep = New DataTable("SAM_tAddDetl")
            dtCusMst = New DataTable("CUS_tCusMst")
            dtAcctCharges = New DataTable("LON_tAcctCharges")
            dtAcctReff = New DataTable("SAM_tLienRefDet")
            dtAcctDep = New DataTable("DEP_tDepAcctMst")
            dtSysCtrl1 = New DataTable()
            dtAcctDep1 = New DataTable()


            ' Call utility function on each entity and Set data into respective data tables
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
            ' The browser language read here is used later to look up the localised text of the
            ' V017 message.
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            'strScrMVal will be used for Getting Add Details ----Using in Search procedure
            strScrMVal = ds.Tables("LON_tInstEnt").Rows(0)("BrID") + "|"
            ' strScrMVal ends up as "BrID|PrdID|AcctID", for example "01|LAD|12345", and is later
            ' passed to the account-level address lookup.
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("PrdID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("AcctID")

            strBrID = ds.Tables("LON_tInstEnt").Rows(0)("BrID")
            strAcctID = ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
            strPrdID = ds.Tables("LON_tInstEnt").Rows(0)("PrdID")
            ' An empty key skips every lookup and goes straight to the final block with status
            ' "0".
            strKeyID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            'If HDU_PK_Id is present fetch the Instance detail.

            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    strOutput = objDraft.FnGetDraft(strUnqID, strKeyID)
                    ' A successful draft read is passed through FnChkRtnDS together with the
                    ' original request XML, and that call produces the final reply.
                    If (strOutput(0) = "-1") Then strOutput = FnChkRtnDS(objTDll.FnXMLToDS(strOutput(1), ""), strXml, strOPRTN)

                ElseIf strOPRTN = "U" Then
                    strOutput = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    ' Same pattern as the draft path, but the data comes from the unauthorised
                    ' store.
                    If (strOutput(0) = "-1") Then strOutput = FnChkRtnDS(objTDll.FnXMLToDS(strOutput(1), ""), strXml, strOPRTN)
                ElseIf strOPRTN = "H" Then

                    'Make a copy of dataset for later use

                    dtInstEnt = ds.Tables("LON_tInstEnt").Copy()
                    ' The request's tables are copied so they can be edited and renamed without
                    ' changing `ds`. `ds` is still read later for the interest figures.
                    dtSysCtrl = ds.Tables("TBLCONTROL").Copy()
                    dtSysCtrlDef = ds.Tables("TBLCONTROLDEF").Copy()
                    dtAddDetlDep = ds.Tables("SAM_tAddDetl").Copy()
                    dtCusMst = ds.Tables("CUS_tCusMst").Copy()
                    dtAcctCharges = ds.Tables("LON_tAcctCharges").Copy()
                    dtAcctReff = ds.Tables("SAM_tLienRefDet").Copy()
                    dtAcctDep = ds.Tables("DEP_tDepAcctMst").Copy()
                    'Retrieve account description based on HDU_PK_ID
                    strOutput = objDAL.FnLONSelAcctMst(strUnqID, strOPRTN, strScrID, "", "", "", strKeyID, Nothing)
                    ' The link-ID result gives the LnkID needed by the historical
                    ' interest-parameter lookup further down.
                    StrArrLodDet = objDAL.FnGetLnkID(strUnqID, strKeyID)
                    dsItemDet = objTDll.FnXMLToDS(StrArrLodDet(1), "")
                    dsAccount = objTDll.FnXMLToDS(strOutput(1), "")

                    ' Only a successful account-master read builds a reply. Otherwise strOutput
                    ' keeps the failure status and the final block appends V017.
                    If (strOutput(0) = "-1") Then
                        dsEntry = objTDll.FnXMLToDS(strOutput(1), "")

                        ' The first returned table becomes the instance entity. A blank DBrID
                        ' column is added so the reply carries that field.
                        dtInstEnt = dsEntry.Tables(0).Copy()
                        dtInstEnt.Columns.Add("DBrID", Type.GetType("System.String"))
                        dtInstEnt.Rows(0)("DBrID") = ""
                        dtInstEnt.TableName = "LON_tInstEnt"

                        'If Condition added for checking booking charge table exists or not

                        'Table3 is the lien table so index will be 3 if booking charge exists else 2.

                        If dsEntry.Tables.Contains("Table1") Then
                            ' When charges come back as Table1, the customer table moves to index
                            ' 2 and the lien-deposit table to index 3. Without charges, the lien
                            ' data is at index 2.
                            If dsEntry.Tables.Contains("Table3") Then
                                BrId = dsEntry.Tables(3).Rows(0)("BrID_SAM_tLienRefDet")
                                PrdId = dsEntry.Tables(3).Rows(0)("PrdID_SAM_tLienRefDet")
                                AcctId = dsEntry.Tables(3).Rows(0)("AcctID_SAM_tLienRefDet")
                                dDepAmt = dsEntry.Tables(3).Rows(0)("DepAmt")
                                DepDt = dsEntry.Tables(3).Rows(0)("DepDt")
                            Else
                                BrId = dsEntry.Tables(2).Rows(0)("BrID_SAM_tLienRefDet")
                                PrdId = dsEntry.Tables(2).Rows(0)("PrdID_SAM_tLienRefDet")
                                AcctId = dsEntry.Tables(2).Rows(0)("AcctID_SAM_tLienRefDet")
                                dDepAmt = dsEntry.Tables(2).Rows(0)("DepAmt")
                                DepDt = dsEntry.Tables(2).Rows(0)("DepDt")
                            End If
                        Else
                            ' No charge table here, so index 2 holds the lien-deposit row.
                            BrId = dsEntry.Tables(2).Rows(0)("BrID_SAM_tLienRefDet")
                            PrdId = dsEntry.Tables(2).Rows(0)("PrdID_SAM_tLienRefDet")
                            AcctId = dsEntry.Tables(2).Rows(0)("AcctID_SAM_tLienRefDet")
                            dDepAmt = dsEntry.Tables(2).Rows(0)("DepAmt")
                            DepDt = dsEntry.Tables(2).Rows(0)("DepDt")
                        End If


                        ' The deposit's rate of interest is looked up on the lien account, not on
                        ' the loan account.
                        StrArrLnkID = objDAL.FnFetchROI(strUnqID, BrId, PrdId, AcctId)

                        ' Any failed or empty lookup leaves the deposit rate at "0.00" rather than
                        ' blank, so later steps always read a value.
                        If (StrArrLnkID(0) = -1) Then

                            dsRoi = objTDll.FnXMLToDS(StrArrLnkID(1), "")
                            If dsRoi.Tables.Count > 0 Then
                                dtSysCtrl.Rows(0).Item("DepInterestRate") = dsRoi.Tables(0).Rows(0).Item("ROI")
                            Else
                                dtSysCtrl.Rows(0).Item("DepInterestRate") = "0.00"
                            End If
                        Else
                            dtSysCtrl.Rows(0).Item("DepInterestRate") = "0.00"
                        End If

                        If dsEntry.Tables.Contains("Table1") Then
                            ' The charge IDs are joined with "|" and appended to the ChargeId
                            ' value already in the copied row. For example, rows C1, C2, C3 append
                            ' "C1|C2|C3": no separator after the last row or after a single row.
                            For lngcount = 0 To dsEntry.Tables(1).Rows.Count - 1

                                If dsEntry.Tables(1).Rows.Count - 1 = lngcount Or dsEntry.Tables(1).Rows.Count = 1 Then

                                    dtAcctCharges.Rows(0)("ChargeId") += dsEntry.Tables(1).Rows(lngcount)(0)


                                Else

                                    dtAcctCharges.Rows(0)("ChargeId") += dsEntry.Tables(1).Rows(lngcount)(0) + "|"

                                End If


                            Next
                            dtAcctCharges.TableName = "LON_tAcctCharges"
                            dtCusMst = New DataTable
                            ' With charges present, the customer master is at index 2, matching
                            ' the layout tested above.
                            dtCusMst = dsEntry.Tables(2).Copy()
                            dtCusMst.TableName = "CUS_tCusMst"

                            'Get the lodgrid xml

                            dtSysCtrl1.Columns.Add("LODGrid_GrdXml", Type.GetType("System.String"))
                            ' dtSysCtrl1 is a fresh one-row control table. Its columns are added
                            ' step by step: grid XML here, IntParam and ROI later, and AddressHdn
                            ' only when the address lookup succeeds.
                            drow = dtSysCtrl1.NewRow()
                            dtSysCtrl1.Rows.Add(drow)

                            ' The index choice mirrors the lien-table selection at the start of
                            ' this branch.
                            dtAcctDep1 = dsEntry.Tables(If(dsEntry.Tables.Contains("Table3"), 3, 2)).Copy()


                            ' The rate found above is added to the lien row so the grid shows it
                            ' next to the deposit.
                            dtAcctDep1.Columns.Add("DepInterestRate", Type.GetType("System.String"))

                            dtAcctDep1.Rows(0)("DepInterestRate") = dtSysCtrl.Rows(0)("DepInterestRate")

                            dstmp.Tables.Add(dtAcctDep1)

                            dstmp.Tables(0).TableName = "ITEMDET"
                            dstmp.DataSetName = "NewDataSet"
                            ' The lien row is serialised as an ITEMDET table inside NewDataSet,
                            ' and that attribute-format XML becomes the grid's content.
                            dtSysCtrl1.Rows(0).Item("LODGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dstmp)


                            dtSysCtrl1.TableName = "TBLCONTROL"

                            ' The key is blanked here, but it is written back just before the
                            ' reply is built.
                            dtSysCtrlDef.Rows(0).Item("HDU_PK_ID") = ""
                            dtSysCtrlDef.TableName = "TBLCONTROLDEF"
                        Else
                            dtAcctCharges.TableName = "LON_tAcctCharges"
                            dtCusMst = New DataTable
                            ' Without a charge table, the customer master is at index 1 and the
                            ' charges table keeps the request's values.
                            dtCusMst = dsEntry.Tables(1).Copy()
                            dtCusMst.TableName = "CUS_tCusMst"

                            'Get the lodgrid xml

                            dtSysCtrl1.Columns.Add("LODGrid_GrdXml", Type.GetType("System.String"))
                            drow = dtSysCtrl1.NewRow()
                            dtSysCtrl1.Rows.Add(drow)

                            dtAcctDep1 = dsEntry.Tables(2).Copy()


                            dtAcctDep1.Columns.Add("DepInterestRate", Type.GetType("System.String"))

                            dtAcctDep1.Rows(0)("DepInterestRate") = dtSysCtrl.Rows(0)("DepInterestRate")

                            dstmp.Tables.Add(dtAcctDep1)

                            dstmp.Tables(0).TableName = "ITEMDET"
                            dstmp.DataSetName = "NewDataSet"
                            dtSysCtrl1.Rows(0).Item("LODGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dstmp)


                            dtSysCtrl1.TableName = "TBLCONTROL"

                            dtSysCtrlDef.Rows(0).Item("HDU_PK_ID") = ""
                            dtSysCtrlDef.TableName = "TBLCONTROLDEF"
                        End If

                        'Check Address Level
                        '=============================================================================================
                        If dsAccount.Tables(0).Rows(0).Item("AcctLevelAdd") = "N" Then
                            ' When the account has no address of its own ("N"), the customer's
                            ' address is fetched by CusID. Otherwise the account-level address is
                            ' fetched with the BrID|PrdID|AcctID string.
                            StrardsLnkID = objAdds.FuncFetchAddDetail_H(strUnqID, dsEntry.Tables(0).Rows(0).Item("CusID"), "CUS", "")
                        Else
                            StrardsLnkID = objAdds.FuncFetchAddDetail(strUnqID, strScrMVal, "LON", "")
                        End If

                        'Get and Add intparam

                        strAccparam = objparam.FnGetHisAcctIntParam(strUnqID, strBrID, strPrdID, dsItemDet.Tables(0).Rows(0).Item("LnkID"), strAcctID)

                        ' These columns must exist before the assignments below, because
                        ' dtSysCtrl1 was created with only the grid column.
                        dtSysCtrl1.Columns.Add("IntParam", Type.GetType("System.String"))
                        dtSysCtrl1.Columns.Add("ROI", Type.GetType("System.String"))

                        dtSysCtrl1.TableName = "TBLCONTROL"
                        ' Only the XML part of the interest-parameter result is stored; its status
                        ' slot is not checked.
                        dtSysCtrl1.Rows(0).Item("IntParam") = strAccparam(1)
                        StrArrIntdvDs = objDAL.FnGetLODIntDev(strUnqID, strPrdID)

                        If (StrArrIntdvDs(0) = -1) Then
                            dsRoi = objTDll.FnXMLToDS(StrArrIntdvDs(1), "")
                            If dsRoi.Tables.Count > 0 Then
                                dLnkIntParam = dsRoi.Tables(0).Rows(0).Item("LODIntDev")
                                ' `ds` is still the parsed request at this point, so the account's
                                ' deposit rate is read from the grid XML the caller sent, not from
                                ' the grid built above.
                                If ds.Tables("TBLCONTROL").Rows(0).Item("LODGrid_GrdXml") <> "" Then
                                    dsHDUChk = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("LODGrid_GrdXml"), "")
                                    If dsHDUChk.Tables.Count > 0 Then
                                        dAcctIntparam = dsHDUChk.Tables(0).Rows(0).Item("DepInterestRate")
                                    Else
                                        dAcctIntparam = "0.00"
                                    End If
                                Else
                                    dAcctIntparam = "0.00"
                                End If
                                ' The net-rate lookup is called only for a positive total. For
                                ' example, a deviation of 1.50 plus a deposit rate of 7.25 gives
                                ' 8.75, while 0 plus 0 falls through to "0.00".
                                dLodTotal = dLnkIntParam + dAcctIntparam

                                If (dLodTotal > 0) Then
                                    ' The sanction date, variance flag, variance rate and
                                    ' special-rate ID all come from the request's instance row,
                                    ' not from the reloaded one.
                                    strErrRoi = objDAL.FnGetNETROI(strUnqID, strPrdID, ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionDt"), dLodTotal, ds.Tables("LON_tInstEnt").Rows(0).Item("IntVariance"), ds.Tables("LON_tInstEnt").Rows(0).Item("IntVarRate"), ds.Tables("LON_tInstEnt").Rows(0).Item("SplRateID"))
                                    If (strErrRoi(0) = -1) Then
                                        dstmp1 = objTDll.FnXMLToDS(strErrRoi(1), "")
                                        If dstmp1.Tables.Count > 0 Then
                                            ' The whole net-rate dataset is stored as XML in ROI,
                                            ' not as a single number.
                                            dtSysCtrl1.Rows(0).Item("ROI") = objTDll.FnXMLInAttrFrmt(dstmp1)
                                        Else
                                            dtSysCtrl1.Rows(0).Item("ROI") = "0.00"
                                        End If
                                    Else
                                        dtSysCtrl1.Rows(0).Item("ROI") = "0.00"
                                    End If
                                Else
                                    dtSysCtrl1.Rows(0).Item("ROI") = "0.00"
                                End If
                            Else
                                dtSysCtrl1.Rows(0).Item("ROI") = "0.00"
                            End If
                        Else
                            dtSysCtrl1.Rows(0).Item("ROI") = "0.00"
                        End If
                        ' The address is written twice: as the SAM_tAddDetl table and as the
                        ' hidden AddressHdn control field. If the lookup fails, the request's
                        ' copied address table is kept.
                        If StrardsLnkID(0) = "-1" Then

                            dsEntry = New DataSet
                            dsEntry = objTDll.FnXMLToDS(StrardsLnkID(1), "")

                            dtAddDetlDep = New DataTable()
                            dtAddDetlDep.Columns.Add("ADDRESS", Type.GetType("System.String"))
                            drow = dtAddDetlDep.NewRow()
                            dtAddDetlDep.Rows.Add(drow)
                            dtAddDetlDep.Rows(0).Item("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsEntry)
                            dtAddDetlDep.TableName = "SAM_tAddDetl"

                            dtSysCtrl1.Columns.Add("AddressHdn", Type.GetType("System.String"))
                            dtSysCtrl1.Rows(0).Item("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsEntry)


                        End If

                        'clearing of dataset existing.
                        '============================================================================================

                        ds = New DataSet()


                        'Filling of dataset
                        '============================================================================================

                        ds.Tables.Add(dtInstEnt)
                        ' The control table in the reply is the freshly built dtSysCtrl1; the
                        ' request's copied dtSysCtrl only served as a holder for the deposit rate.
                        ds.Tables.Add(dtSysCtrl1)
                        ds.Tables.Add(dtSysCtrlDef)

                        ' Restoring the key that was blanked above makes the reply still point at
                        ' the loaded record.
                        ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID

                        ds.Tables.Add(dtAddDetlDep)
                        ds.Tables.Add(dtCusMst)
                        ds.Tables.Add(dtAcctCharges)
                        ds.Tables.Add(dtAcctReff)
                        ds.Tables.Add(dtAcctDep)
                        ds.DataSetName = "DETAIL"
                        ' strOutput(0) is still "-1" from the account-master read, so the reply
                        ' skips the message block below.
                        strOutput(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                    End If

                End If
            Else
                ' With no key, the request XML is kept and a non-success status is set so the
                ' message block below runs.
                strOutput(0) = "0"
                strOutput(1) = strXml
            End If

            ' For an operation code other than G, U or H, strOutput(0) was never set, so this
            ' block still rebuilds the reply from `ds`, but without a message.
            If (strOutput(0) <> "-1") Then
                If strOPRTN = "G" Then
                    strErrMsg = (objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), ""))
                ElseIf strOPRTN = "H" Then
                    strErrMsg = (objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), ""))
                ElseIf strOPRTN = "U" Then
                    strErrMsg = (objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), ""))
                End If
                ' The reply is rebuilt from whatever `ds` holds, which on these paths is the
                ' parsed request, so any earlier strOutput(1) is replaced.
                strOutput(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            End If
            Return strOutput

        Catch ex As Exception
            ' Exceptions reach the caller unchanged; the Finally block only drops the local
            ' dataset references.
            Throw

        Finally
            dsEntry = Nothing
            dsAccount = Nothing
            dstmp = Nothing
            dsRoi = Nothing
            dsItemDet = Nothing
            dstmp1 = Nothing
            dsHDUChk = Nothing
        End Try

    End Function


End Class
