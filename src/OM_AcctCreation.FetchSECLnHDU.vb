' Loads one loan-account record for display, choosing the source by the class-level operation code
' strOPRTN: "G" reads a draft, "U" reads an unauthorised entry, and "H" rebuilds the screen
' dataset from the stored account. The request XML is first parsed into the class-level DataSet
' ds, and strKeyID, strAcctID, strPrdID, strScrMVal, strlang and strErrMsg are shared class fields
' that this method both reads and overwrites. The "U" and "H" paths recompute ROI through
' FnGetROI. The "H" path also refetches charges, customer, address and interest parameters, then
' derives instalment amounts by repayment type. The result is a two-element array: a status, where
' "-1" is the only value treated as success, and an XML payload.
Imports TP = WELNONOFRW.FRW
Imports TD = WELNONOFRW.FRW.TTDeveloper

Partial Public Class OM_AcctCreation

    Private Function FnFetchSECLnHDU(ByVal strUnqID As String, ByVal strXml As String) As String()
        ' Dim x(1) gives indices 0 and 1: element 0 holds the status and element 1 holds the XML,
        ' matching what every collaborator here returns.
        Dim strMsgArr(1) As String
        Dim strROI As String
        Dim strFnChkRtnDS(2) As String
        Dim strGetAddDtl(2) As String
        Dim strGetLnk(2) As String
        Dim strROIParam(2) As String
        Dim strRet(2) As String
        Dim strIntParam As String

        Dim dsScheme As DataSet

        Dim dsdet As New DataSet
        Dim dsRepay As New DataSet

        Dim drInst As DataRow
        Dim dsGetLink As New DataSet
        Dim dsGetAcct As New DataSet
        Dim dsXml As New DataSet
        Dim dsAddDetl As New DataSet

        Dim intSanAmt, ROIAmt As Double
        Dim intTenYrs, intTenMo, intTenDays As Integer
        Dim strSanDt As String
        Dim strpayfrq, strIntRepaytype As String

        Try

            Dim dtInstEnt As New DataTable("LON_tInstEnt")
            Dim DTTBLCONTROL As New DataTable("TBLCONTROL")
            Dim DTTBLCONTROLDEF As New DataTable("TBLCONTROLDEF")
            Dim dtSAM_tAddDetl As New DataTable("SAM_tAddDetl")
            Dim dtCON_tCusMst As New DataTable("CUS_tCusMst")
            Dim dtLON_tAcctCharges As New DataTable("LON_tAcctCharges")
            Dim dtDetail As New DataTable("TBLOMTASK")
            ' Fills the class-level ds from the request XML, and every later read of ds depends on
            ' this. ds is replaced wholesale on the "U" and "H" paths.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)

            ' Writes the class-level strKeyID into the incoming control row, so the key read back
            ' a few lines below is that same value rather than whatever the request XML carried.
            ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            ' Builds the pipe-joined key used later for the account-level address lookup. For
            ' example, BrID "01", PrdID "HL" and AcctID "123" give "01|HL|123".
            strScrMVal = ds.Tables("LON_tInstEnt").Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")

            strAcctID = CType(ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID"), String)
            strPrdID = CType(ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID"), String)
            strKeyID = CType(ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), String)

            ' Defaults a null sanction amount to "0" in the request data, so later reads of this
            ' column do not meet DBNull.
            If ds.Tables("LON_tInstEnt").Rows(0).IsNull("SanctionAmt") = True Then
                ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionAmt") = "0"
            End If

            ' With an empty key nothing is fetched. The status becomes "0" and the request XML is
            ' echoed, but the status check at the end then appends V017 and replaces the payload
            ' with the serialised ds.
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    ' Collaborators return "-1" in element 0 when the fetch succeeded. Only then
                    ' is the payload parsed and passed to FnChkRtnDS.
                    strMsgArr = objDraft.FnGetDraft(strUnqID, strKeyID)
                    If strMsgArr(0) = "-1" Then
                        strMsgArr = FnChkRtnDS(objTDll.FnXMLToDS(strMsgArr(1), ""), strXml, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    strMsgArr = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strMsgArr(0) = "-1" Then
                        ' The unauthorised record arrives wrapped: the first cell of the wrapper's
                        ' first table holds the XML of the saved screen dataset. That inner XML
                        ' becomes the new ds.
                        dsXml = objTDll.FnXMLToDS(strMsgArr(1), "")
                        ds = New DataSet
                        ds = objTDll.FnXMLToDS(dsXml.Tables(0).Rows(0).Item(0), "")
                        ' ROI is recomputed from the saved sanction date, tenure, amount and
                        ' variance fields rather than trusted from the stored row. The "0"
                        ' argument is passed as is.
                        strROIParam = ObjIntParam.FnGetROI(strUnqID, strPrdID, ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionDt"), "0", ds.Tables("LON_tInstEnt").Rows(0).Item("TenureMonths"), ds.Tables("LON_tInstEnt").Rows(0).Item("TenureDays"), ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionAmt"), ds.Tables("LON_tInstEnt").Rows(0).Item("IntVariance"), ds.Tables("LON_tInstEnt").Rows(0).Item("IntVarRate"), ds.Tables("LON_tInstEnt").Rows(0).Item("SplRateID"))
                        ' Element 0 is compared numerically, so a status such as "-1.0" would also
                        ' match. Any other status, or an empty scheme result, leaves ROI as
                        ' "0.00".
                        If CType(strROIParam(0), Double) = -1 Then
                            dsScheme = objTDll.FnXMLToDS(strROIParam(1), "")

                            If dsScheme.Tables.Count > 0 Then
                                ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = objTDll.FnXMLInAttrFrmt(dsScheme)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                            End If

                        Else
                            ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                        End If


                        ' Restores the key, then writes the updated ds back into the wrapper cell
                        ' in element format. This keeps the wrapper shape that FnChkRtnDS receives
                        ' for the draft path.
                        ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                        dsXml.Tables(0).Rows(0).Item(0) = objTDll.FnXMLInEltFrmt(ds)
                        strMsgArr = FnChkRtnDS(dsXml, strXml, strOPRTN)
                    End If

                ElseIf strOPRTN = "H" Then
                    ' Copies of the request tables act as defaults. The fetched data later
                    ' replaces the instalment, customer and, on success, address tables, while
                    ' control, charges and task tables keep the request's values.
                    dtInstEnt = ds.Tables("LON_tInstEnt").Copy
                    DTTBLCONTROL = ds.Tables("TBLCONTROL").Copy
                    DTTBLCONTROLDEF = ds.Tables("TBLCONTROLDEF").Copy
                    dtSAM_tAddDetl = ds.Tables("SAM_tAddDetl").Copy
                    dtCON_tCusMst = ds.Tables("CUS_tCusMst").Copy
                    dtLON_tAcctCharges = ds.Tables("LON_tAcctCharges").Copy
                    dtDetail = ds.Tables("TBLOMTASK").Copy
                    strMsgArr = objDAL.FnLONSelAcctMst(strUnqID, strOPRTN, strScrID, "", "", "", strKeyID, Nothing)
                    strGetLnk = objDAL.FnGetLnkID(strUnqID, strKeyID)
                    ' Both results are parsed before the status check. The link and account
                    ' datasets are used only inside the success branch.
                    dsGetLink = objTDll.FnXMLToDS(strGetLnk(1), "")
                    dsGetAcct = objTDll.FnXMLToDS(strMsgArr(1), "")

                    If strMsgArr(0) = "-1" Then
                        dsdet = objTDll.FnXMLToDS(strMsgArr(1), "")

                        ' The first fetched table becomes the instalment row. A blank DBrID column
                        ' is added and the table is renamed so it matches the screen's table
                        ' names.
                        dtInstEnt = dsdet.Tables(0).Copy
                        dtInstEnt.Columns.Add("DBrID", Type.GetType("System.String"))
                        dtInstEnt.Rows(0).Item("DBrID") = ""
                        dtInstEnt.TableName = "LON_tInstEnt"


                        strSanDt = dsdet.Tables(0).Rows(0).Item("SanctionDt")
                        intTenMo = dsdet.Tables(0).Rows(0).Item("TenureMonths")
                        intTenYrs = dsdet.Tables(0).Rows(0).Item("TenureYears")
                        intSanAmt = dsdet.Tables(0).Rows(0).Item("SanctionAmt")

                        Dim intchargecount As Integer
                        ' The fetched result has two layouts. When a second table named "Table1"
                        ' exists, it lists charges and the customer is in table 2; otherwise the
                        ' customer is in table 1.
                        If dsdet.Tables.Contains("Table1") = True Then
                            For intchargecount = 0 To dsdet.Tables(1).Rows.Count - 1
                                ' Pipe-joins charge ids onto the existing ChargeId cell, with no
                                ' pipe after the last one. For example, rows C1, C2 and C3 append
                                ' "C1|C2|C3".
                                If dsdet.Tables(1).Rows.Count - 1 = intchargecount Or dsdet.Tables(1).Rows.Count = 1 Then
                                    dtLON_tAcctCharges.Rows(0).Item("ChargeId") += dsdet.Tables(1).Rows(intchargecount).Item(0)
                                Else
                                    dtLON_tAcctCharges.Rows(0).Item("ChargeId") += dsdet.Tables(1).Rows(intchargecount).Item(0) + "|"
                                End If
                            Next
                            dtLON_tAcctCharges.TableName = "LON_tAcctCharges"
                            dtCON_tCusMst = New DataTable
                            dtCON_tCusMst = dsdet.Tables(2).Copy
                        Else
                            dtLON_tAcctCharges.TableName = "LON_tAcctCharges"
                            dtCON_tCusMst = New DataTable
                            dtCON_tCusMst = dsdet.Tables(1).Copy
                        End If
                        dtCON_tCusMst.TableName = "CUS_tCusMst"

                        ' The key is blanked here and set again only after the table is attached
                        ' to the new dataset below.
                        DTTBLCONTROLDEF.Rows(0).Item("HDU_PK_ID") = ""
                        DTTBLCONTROLDEF.TableName = "TBLCONTROLDEF"

                        ' Reads AcctLevelAdd from the first row of the account result. "N" fetches
                        ' the customer's address by CusID; any other value fetches the account
                        ' address using the pipe-joined screen key.
                        If dsGetAcct.Tables(0).Rows(0).Item("AcctLevelAdd") = "N" Then
                            strGetAddDtl = objAdds.FuncFetchAddDetail_H(strUnqID, dsdet.Tables(0).Rows(0).Item("CusID"), "CUS", "")
                        Else
                            strGetAddDtl = objAdds.FuncFetchAddDetail(strUnqID, strScrMVal, "LON", "")
                        End If


                        ' Historical interest parameters are looked up with the LnkID from the
                        ' first link row. An empty link result would fail on Rows(0).
                        strAccparam = objparam.FnGetHisAcctIntParam(strUnqID, strBrID, strPrdID, dsGetLink.Tables(0).Rows(0).Item("LnkID"), strAcctID)
                        DTTBLCONTROL.TableName = "TBLCONTROL"
                        DTTBLCONTROL.Rows(0).Item("IntParam") = strAccparam(1)
                        strROIParam = ObjIntParam.FnGetROI(strUnqID, strPrdID, strSanDt, "0", intTenMo, dsdet.Tables(0).Rows(0).Item("TenureDays"), intSanAmt, dsdet.Tables(0).Rows(0).Item("IntVariance"), dsdet.Tables(0).Rows(0).Item("IntVarRate"), dsdet.Tables(0).Rows(0).Item("SplRateID"))
                        If CType(strROIParam(0), Double) = -1 Then
                            dsScheme = objTDll.FnXMLToDS(strROIParam(1), "")
                            If dsScheme.Tables.Count > 0 Then
                                DTTBLCONTROL.Rows(0).Item("ROI") = objTDll.FnXMLInAttrFrmt(dsScheme)
                            Else
                                DTTBLCONTROL.Rows(0).Item("ROI") = "0.00"
                            End If
                        Else
                            DTTBLCONTROL.Rows(0).Item("ROI") = "0.00"
                        End If

                        ' Only on a successful address fetch is the request's address table
                        ' replaced by a one-row table with a single ADDRESS cell. The same
                        ' attribute-format XML is mirrored into AddressHdn.
                        If strGetAddDtl(0) = "-1" Then
                            dsdet = New DataSet
                            dsdet = objTDll.FnXMLToDS(strGetAddDtl(1), "")

                            dtSAM_tAddDetl = New DataTable
                            dtSAM_tAddDetl.Columns.Add("ADDRESS", Type.GetType("System.String"))
                            drInst = dtSAM_tAddDetl.NewRow
                            dtSAM_tAddDetl.Rows.Add(drInst)
                            dtSAM_tAddDetl.Rows(0).Item("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsdet)
                            dtSAM_tAddDetl.TableName = "SAM_tAddDetl"
                            DTTBLCONTROL.Rows(0).Item("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsdet)
                        End If

                        ' Every table added here is a fresh copy or a newly built table. A
                        ' DataTable still owned by another DataSet cannot be added, and the names
                        ' must stay distinct.
                        ds = New DataSet
                        ds.Tables.Add(dtInstEnt)
                        ds.Tables.Add(DTTBLCONTROL)
                        ds.Tables.Add(DTTBLCONTROLDEF)
                        ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                        ds.Tables.Add(dtSAM_tAddDetl)
                        ds.Tables.Add(dtCON_tCusMst)
                        ds.Tables.Add(dtLON_tAcctCharges)
                        ds.Tables.Add(dtDetail)
                        ds.DataSetName = "DETAIL"

                        ' Tenure, amount and date are re-read from the rebuilt instalment table
                        ' with explicit conversions, because these are the values passed to the
                        ' repayment calculation.
                        intSanAmt = CType(ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionAmt"), Double)
                        intTenYrs = CType(ds.Tables("LON_tInstEnt").Rows(0).Item("TenureYears"), Integer)
                        intTenMo = CType(ds.Tables("LON_tInstEnt").Rows(0).Item("TenureMonths"), Integer)
                        intTenDays = CType(ds.Tables("LON_tInstEnt").Rows(0).Item("TenureDays"), Integer)
                        strSanDt = ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionDt")

                        strROI = ds.Tables("TBLCONTROL").Rows(0).Item("ROI")

                        ' ROI null check
                        If (strROI <> "") And (strROI <> "0.00") And (strROI <> "0.0") And (strROI <> "0") And (strROI <> "0.") Then
                            ROIAmt = CType(objTDll.FnXMLToDS(CType(ds.Tables("TBLCONTROL").Rows(0).Item("ROI"), String), "").Tables(0).Rows(0).Item("NETROI"), Double)
                        Else
                            ROIAmt = CType("0.00", Double)
                        End If

                        strIntParam = ds.Tables("TBLCONTROL").Rows(0).Item("IntParam")

                        ' When IntParam is empty, the frequency and repayment type stay Nothing.
                        ' None of the three type names then matches, so the final branch sets
                        ' status "0".
                        If strIntParam <> "" Then
                            strpayfrq = ObjIntParam.FnGetFldValue(strIntParam, "IntRepayFreq")
                            strIntRepaytype = ObjIntParam.FnGetFldValue(strIntParam, "IntRepayType")
                        End If

                        If strIntRepaytype = "EFIFR" Then

                            ' The calculation returns XML whose TBLRPYDET first row holds the
                            ' amounts. A first column of "NaN" or "INF" is taken as a failed
                            ' calculation and yields "0.00".
                            strRet = objDalComm.FnCalcRepayments(strIntRepaytype, intSanAmt, intTenYrs, intTenMo, intTenDays, ROIAmt, strpayfrq)
                            dsRepay = objTDll.FnXMLToDS(strRet(1), "")

                            ' EFIFR gives the instalment label the opposite flag pattern to the
                            ' first- and rest-month labels. The EFI and DBM branches swap these
                            ' two patterns.
                            FnTaskGroup(ds, "LBLInstallmentAmount", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LBLFirstMonInst", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LBLRestMonthInst", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                            If dsRepay.Tables("TBLRPYDET").Rows(0).Item(0) <> "NaN" And dsRepay.Tables("TBLRPYDET").Rows(0).Item(0) <> "INF" Then
                                ' Amounts are rounded to two places. For example, 1234.567 becomes
                                ' 1234.57.
                                ds.Tables("TBLCONTROL").Rows(0).Item("FirstMonInst") = System.Math.Round(CType(dsRepay.Tables("TBLRPYDET").Rows(0).Item("IstRpyMntAmt"), Double), 2)
                                ds.Tables("TBLCONTROL").Rows(0).Item("RestMonthInst") = System.Math.Round(CType(dsRepay.Tables("TBLRPYDET").Rows(0).Item("RestRpyMntAmt"), Double), 2)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0).Item("FirstMonInst") = "0.00"
                                ds.Tables("TBLCONTROL").Rows(0).Item("RestMonthInst") = "0.00"
                            End If

                        ElseIf strIntRepaytype = "EFI" Then

                            strRet = objDalComm.FnCalcRepayments(strIntRepaytype, intSanAmt, intTenYrs, intTenMo, intTenDays, ROIAmt, strpayfrq)
                            dsRepay = objTDll.FnXMLToDS(strRet(1), "")

                            FnTaskGroup(ds, "LBLInstallmentAmount", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LBLFirstMonInst", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LBLRestMonthInst", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                            If dsRepay.Tables("TBLRPYDET").Rows(0).Item(0) <> "INF" And dsRepay.Tables("TBLRPYDET").Rows(0).Item(0) <> "NaN" Then
                                ds.Tables("TBLCONTROL").Rows(0).Item("InstallmentAmount") = System.Math.Round(CType(dsRepay.Tables("TBLRPYDET").Rows(0).Item("IstRpyMntAmt"), Double), 2)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0).Item("InstallmentAmount") = "0.00"
                            End If

                        ElseIf strIntRepaytype = "DBM" Then

                            strRet = objDalComm.FnCalcRepayments(strIntRepaytype, intSanAmt, intTenYrs, intTenMo, intTenDays, ROIAmt, strpayfrq)
                            dsRepay = objTDll.FnXMLToDS(strRet(1), "")

                            FnTaskGroup(ds, "LBLInstallmentAmount", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LBLFirstMonInst", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LBLRestMonthInst", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                            If dsRepay.Tables("TBLRPYDET").Rows(0).Item(0) <> "INF" And dsRepay.Tables("TBLRPYDET").Rows(0).Item(0) <> "NaN" Then
                                ds.Tables("TBLCONTROL").Rows(0).Item("InstallmentAmount") = System.Math.Round(CType(dsRepay.Tables("TBLRPYDET").Rows(0).Item("IstRpyMntAmt"), Double), 2)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0).Item("InstallmentAmount") = "0.00"
                            End If
                        Else
                            ' An unrecognised repayment type sets status "0". The payload set here
                            ' is rebuilt by the next serialisation anyway, and the status check
                            ' below appends V017.
                            strMsgArr(0) = "0"
                            strMsgArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        End If

                        ' Serialises the rebuilt ds as the payload. The status stays "-1" from the
                        ' account fetch unless the preceding branch set it to "0".
                        strMsgArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If

                End If
            Else
                strMsgArr(0) = "0"
                strMsgArr(1) = strXml
            End If

            ' All three operations append the same V017 validation message in the session
            ' language. The payload then becomes the current ds serialised with that message.
            If strMsgArr(0) <> "-1" Then
                If strOPRTN = "G" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                End If
                strMsgArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            End If

            Return strMsgArr
        Catch
            ' Rethrows the original exception unchanged. The Finally block only drops local
            ' dataset references, and neither block touches the class-level ds.
            Throw
        Finally
            dsdet = Nothing
            dsGetAcct = Nothing
            dsRepay = Nothing
            dsAddDetl = Nothing
            dsGetLink = Nothing
            dsScheme = Nothing
            dsXml = Nothing
        End Try
    End Function

End Class
