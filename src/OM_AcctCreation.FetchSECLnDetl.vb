' Loads a loan account's details for the account creation screen and returns them as XML. The
' request XML is parsed into the shared ds, and its first LON_tInstEnt row supplies the branch,
' product and account keys. Operation codes M and N first look for a pending unauthorised copy and
' then read the account master, while V reads the master directly. A successful read rebuilds ds
' from seven tables, fills the interest rate, address and installment amounts through the
' interest, address and repayment helpers, and serializes the set with the accumulated messages.
' The result is a flag/XML pair where "-1" marks success and "0" failure.
Imports System.Data
Imports System.Math
Imports Microsoft.VisualBasic
Imports TBWComponents

Partial Public Class OM_AcctCreation
#Region "Private Functions"


    ''' <summary>
    ''' strUnqID is passed through to every data helper, and strXml is the screen request. The
    ''' method relies on class state set beforehand (strOPRTN, strMnuID, strScrID, strPurpose,
    ''' strlang, strKeyID and the helper objects). It overwrites ds, strScrMVal, strBrID, strPrdID,
    ''' strAcctID, strOprBrID and strErrMsg.
    ''' </summary>
    Private Function FnFetchSECLnDetl(ByVal strUnqID As String, ByVal strXml As String) As String()
        Dim AcctDateTime As String
        Dim ldblROI As Double
        Dim ldblSancAmt As Double
        Dim dsIntParam As DataSet
        Dim strValue As String
        Dim intMonths As Integer
        Dim intYears As Integer
        Dim intDays As Integer
        Dim dsRepayment As DataSet
        Dim Pos As Integer
        Dim StrParamValue As String
        Dim strRepayType As String
        Dim drNew As DataRow
        Dim dsDataSetTemp As DataSet
        Dim strrepayfrq As String
        ' Returned pair: slot 0 is "-1" on success or "0" otherwise, and slot 1 is the XML. Slot 2
        ' is never set.
        Dim strArrForAccParam(2) As String
        Dim arrRepayParam(2) As String
        Dim arrInstallAmt(2) As String
        ' Reused for the result of each helper call in turn (unauthorised fetch, account master,
        ' address). Its slots 0 and 1 decide the final return.
        Dim strArrFDAcctNo(2) As String
        Dim dsScrInfo As DataSet
        Dim tblLON_tInstEnt As DataTable
        Dim tblCONTROL As DataTable
        Dim tblControlDef As DataTable
        Dim tblADDRESS As DataTable
        Dim tblCUS_tCusMst As DataTable
        Dim tblACCOUNTCHARGES As DataTable
        Dim tblTaskMst As DataTable

        Dim dsTemp As DataSet
        Dim dsTemp1 As DataSet
        Dim dsTemp2 As DataSet
        Try

            dsTemp = New DataSet 'DSTEMP VARAIABLE IS USED FOR REUSABILITY.
            dsRepayment = New DataSet
            dsScrInfo = New DataSet
            dsDataSetTemp = New DataSet

            'Variable Declarations of all the tables used
            tblLON_tInstEnt = New DataTable("LON_tInstEnt")
            tblCONTROL = New DataTable("TBLCONTROL")
            tblControlDef = New DataTable("TBLCONTROLDEF")
            tblADDRESS = New DataTable("SAM_tAddDetl")
            tblCUS_tCusMst = New DataTable("CUS_tCusMst")
            tblACCOUNTCHARGES = New DataTable("LON_tAcctCharges")
            tblTaskMst = New DataTable("TBLOMTASK")

            ' Fills the shared ds and strErrMsg from the request XML against XMLSchema. Every read
            ' below assumes each named table exists and has a row 0.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
            ' The input sanction date is kept apart because it is the rate date for both ROI
            ' lookups. For N, the dataset's SanctionDt is later replaced by the business date, but
            ' the rate has already used this one.
            AcctDateTime = ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionDt")
            ' Screen key in the form BrID|PrdID|AcctID; branch 001, product P1 and account 45 give
            ' "001|P1|45". It keys the unauthorised lookup and the account-level address fetches.
            strScrMVal = ds.Tables("LON_tInstEnt").Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")
            ' These copies serve as defaults, so tables not replaced from the database are
            ' returned as the screen sent them. A copied table belongs to no DataSet, which lets
            ' it be added to the rebuilt set later.
            tblLON_tInstEnt = ds.Tables("LON_tInstEnt").Copy()
            tblADDRESS = ds.Tables("SAM_tAddDetl").Copy()
            tblCONTROL = ds.Tables("TBLCONTROL").Copy()
            tblControlDef = ds.Tables("TBLCONTROLDEF").Copy()
            tblCUS_tCusMst = ds.Tables("CUS_tCusMst").Copy()
            tblACCOUNTCHARGES = ds.Tables("LON_tAcctCharges").Copy()
            tblTaskMst = ds.Tables("TBLOMTASK").Copy()
            strBrID = ds.Tables("LON_tInstEnt").Rows(0).Item("BrID")
            strPrdID = ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID")
            strAcctID = ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")
            strOprBrID = ds.Tables("LON_tInstEnt").Rows(0).Item("OprBrID")

            ' Applied to the parsed input set, which is the set serialized on paths that do not
            ' rebuild ds, such as the pending-copy and not-found cases.
            If ds.Tables("LON_tInstEnt").Rows(0).IsNull("SanctionAmt") Then
                ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionAmt") = "0"
            End If

            If strOPRTN = "M" Or strOPRTN = "N" Then

                ' Rebuilt from the same three keys, so it holds the same value as above.
                strScrMVal = strBrID + "|" + strPrdID + "|" + strAcctID

                ' Looks for a pending unauthorised copy first. "-1" means one exists and is
                ' returned as is, "6" stops with message P009, and anything else falls through to
                ' the account master.
                strArrFDAcctNo = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                ' Parsed here but read only by the N branch, which passes its AutoGenPurp to code
                ' generation.
                dsDataSetTemp = objTDll.FnXMLToDS(strPurpose(1).ToString, "")
                If strArrFDAcctNo(0) = "-1" Then
                    ' The pending copy's XML becomes a DataSet and is passed with the request to
                    ' FnChkRtnDS, whose pair becomes the result.
                    strArrFDAcctNo = FnChkRtnDS(objTDll.FnXMLToDS(strArrFDAcctNo(1), ""), strXml, "")
                ElseIf strArrFDAcctNo(0) = "6" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P009", "Process", objTDll.FNReadResource("P009", strlang, "MSG"), "")
                    ' Returns the input ds with the message. Slot 0 stays "6", so the final flag
                    ' becomes "0".
                    strArrFDAcctNo(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                Else
                    ' Reads the saved account. On "-1", slot 1 holds XML whose first table is the
                    ' account row, followed by optional charge and customer tables.
                    strArrFDAcctNo = objDAL.FnLONSelAcctMst(strUnqID, strOPRTN, strScrID, strBrID, strPrdID, strAcctID, "", dsTemp1)
                    If strArrFDAcctNo(0) = "-1" Then
                        ' The same XML is parsed twice: dsScrInfo is read only for AcctLevelAdd
                        ' and CusID, while dsRepayment supplies the tables.
                        dsScrInfo = objTDll.FnXMLToDS(strArrFDAcctNo(1), "")
                    End If
                    If strArrFDAcctNo(0) = "-1" Then
                        dsRepayment = objTDll.FnXMLToDS(strArrFDAcctNo(1), "")
                        tblLON_tInstEnt = New DataTable()
                        tblLON_tInstEnt = dsRepayment.Tables(0).Copy()
                        ' Adds a DBrID column to the loaded account table and leaves it blank.
                        tblLON_tInstEnt.Columns.Add("DBrID", Type.GetType("System.String"))
                        tblLON_tInstEnt.Rows(0).Item("DBrID") = ""
                        tblLON_tInstEnt.TableName = "LON_tInstEnt"
                        ' Tenure and amount read here feed FnGetROI. They are read again after the
                        ' set is rebuilt, for the repayment calculation.
                        intMonths = dsRepayment.Tables(0).Rows(0).Item("TenureMonths")
                        intYears = dsRepayment.Tables(0).Rows(0).Item("TenureYears")
                        ldblSancAmt = dsRepayment.Tables(0).Rows(0).Item("SanctionAmt")

                        'Added for New charges tab
                        'Comma concatination for charge ID column
                        If dsRepayment.Tables.Contains("Table1") = True Then
                            ' When Table1 is present, Tables(1) holds charge IDs and Tables(2) the
                            ' customer. Each first-column value is appended to the input's row-0
                            ' ChargeId, separated by pipes with none after the last. With rows C1,
                            ' C2, C3 and an empty start, the value becomes "C1|", then "C1|C2|",
                            ' then "C1|C2|C3".
                            For Pos = 0 To dsRepayment.Tables(1).Rows.Count - 1
                                ' Rows.Count = 1 already makes Pos 0 the last row, so for a single
                                ' row both parts choose the no-separator case.
                                If dsRepayment.Tables(1).Rows.Count - 1 = Pos Or dsRepayment.Tables(1).Rows.Count = 1 Then
                                    tblACCOUNTCHARGES.Rows(0)("ChargeId") += dsRepayment.Tables(1).Rows(Pos).Item(0)
                                Else
                                    tblACCOUNTCHARGES.Rows(0)("ChargeId") += dsRepayment.Tables(1).Rows(Pos).Item(0) + "|"
                                End If
                            Next
                            tblACCOUNTCHARGES.TableName = "LON_tAcctCharges"
                            tblCUS_tCusMst = New DataTable()
                            tblCUS_tCusMst = dsRepayment.Tables(2).Copy()
                        Else
                            ' Without charges, a second table is taken as the customer. With only
                            ' one table, the customer table stays the copy from the request.
                            If dsRepayment.Tables.Count > 1 Then
                                tblACCOUNTCHARGES.TableName = "LON_tAcctCharges"
                                tblCUS_tCusMst = New DataTable()
                                tblCUS_tCusMst = dsRepayment.Tables(1).Copy()
                            End If
                        End If

                        tblCUS_tCusMst.TableName = "CUS_tCusMst"

                        ' HDU_PK_ID is cleared here and set to strKeyID just before serializing.
                        tblControlDef.Rows(0).Item("HDU_PK_ID") = ""
                        tblControlDef.TableName = "TBLCONTROLDEF"

                        ' Slot 1 of the account's interest parameters is stored as IntParam. The
                        ' repayment frequency and type are read from it later.
                        strAccparam = objparam.FnGetActIntParam(strUnqID, strBrID, strPrdID, strAcctID)
                        tblControl.TableName = "TBLCONTROL"
                        tblControl.Rows(0).Item("IntParam") = strAccparam(1)

                        ' Rate for a product: the lookup uses the input sanction date, tenure
                        ' months and days, sanction amount, variance, variance rate and special
                        ' rate ID. The "0" argument is passed as is, and intYears is not passed.
                        arrRepayParam = ObjIntParam.FnGetROI(strUnqID, strPrdID, AcctDateTime, "0", intMonths, dsRepayment.Tables(0).Rows(0).Item("TenureDays"), ldblSancAmt, dsRepayment.Tables(0).Rows(0).Item("IntVariance"), dsRepayment.Tables(0).Rows(0).Item("IntVarRate"), dsRepayment.Tables(0).Rows(0).Item("SplRateID"))
                        ' The string flag is compared with the number -1 through VB's string
                        ' conversion. A "-1" flag with at least one table stores the rate set as
                        ' attribute-format XML in ROI; any other outcome stores "0.00".
                        If arrRepayParam(0) = -1 Then
                            dsIntParam = objTDll.FnXMLToDS(arrRepayParam(1), "")
                            If dsIntParam.Tables.Count > 0 Then
                                tblcontrol.Rows(0).Item("ROI") = objTDll.FnXMLInAttrFrmt(dsIntParam)
                            Else
                                tblcontrol.Rows(0).Item("ROI") = "0.00"
                            End If

                        Else
                            tblcontrol.Rows(0).Item("ROI") = "0.00"
                        End If

                        ' AcctLevelAdd "N" takes the customer's address by CusID with type CUS.
                        ' Any other value takes the account's own address by screen key with type
                        ' LON.
                        If dsScrInfo.Tables(0).Rows(0).Item("AcctLevelAdd") = "N" Then
                            strArrFDAcctNo = objAdds.FuncFetchAddDetail(strUnqID, dsScrInfo.Tables(0).Rows(0).Item("CusID"), "CUS", "")

                        Else
                            strArrFDAcctNo = objAdds.FuncFetchAddDetail(strUnqID, strScrMVal, "LON", "")
                        End If

                        ' On success, the address table is replaced by one row whose ADDRESS
                        ' column holds the address XML in attribute form, and the same text goes
                        ' to AddressHdn. On failure, the request's address table is kept.
                        If strArrFDAcctNo(0) = "-1" Then
                            dsTemp2 = New DataSet
                            dsTemp2 = objTDll.FnXMLToDS(strArrFDAcctNo(1), "")
                            tblADDRESS = New DataTable()
                            tblADDRESS.Columns.Add("ADDRESS", Type.GetType("System.String"))
                            drNew = tblADDRESS.NewRow()
                            tblADDRESS.Rows.Add(drNew)
                            tblADDRESS.Rows(0).Item("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsTemp2)
                            tblADDRESS.TableName = "SAM_tAddDetl"
                            tblcontrol.Rows(0).Item("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsTemp2)
                        End If
                        ' Forced to "-1" so an address failure does not fail the load. Slot 1 is
                        ' overwritten with the serialized set below.
                        strArrFDAcctNo(0) = "-1"


                        ' The replaced table objects go into a fresh set; the DETAIL name and
                        ' these seven tables form the returned XML.
                        ds = New DataSet
                        ds.Tables.Add(tblLON_tInstEnt)
                        ds.Tables.Add(tblCONTROL)
                        ds.Tables.Add(tblControlDef)
                        ds.Tables.Add(tblADDRESS)
                        ds.Tables.Add(tblCUS_tCusMst)
                        ds.Tables.Add(tblACCOUNTCHARGES)
                        ds.Tables.Add(tblTaskMst)
                        ds.DataSetName = "DETAIL"
                        ' N opens a new account from the loaded one. It sets a generated AcctID
                        ' from AutoGenPurp and branch, the business date as sanction and value
                        ' dates, a blank alternate ID and blank opening and expiry dates, and a
                        ' loan amount of 0.
                        If strOPRTN = "N" Then

                            ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID") = FuncGenCode(strUnqID, dsDataSetTemp.Tables(0).Rows(0).Item("AutoGenPurp"), strBrID)
                            ds.Tables("LON_tInstEnt").Rows(0).Item("AlterAcctID") = ""
                            ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                            ds.Tables("LON_tInstEnt").Rows(0).Item("ValueDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                            ds.Tables("LON_tInstEnt").Rows(0).Item("OpeningDt") = ""
                            ds.Tables("LON_tInstEnt").Rows(0).Item("ExpiryDt") = ""
                            ds.Tables("LON_tInstEnt").Rows(0).Item("LnAmt") = 0

                        End If
                        ' Read back from the rebuilt set.
                        ldblSancAmt = ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionAmt")
                        intYears = ds.Tables("LON_tInstEnt").Rows(0).Item("TenureYears")
                        intMonths = ds.Tables("LON_tInstEnt").Rows(0).Item("TenureMonths")
                        intDays = ds.Tables("LON_tInstEnt").Rows(0).Item("TenureDays")
                        ' ROI holds either attribute-format XML or a zero string. The five zero
                        ' forms listed skip parsing and give a rate of 0; otherwise NETROI is read
                        ' from the first row of the parsed XML. Assigning "0.00" to the Double
                        ' converts it to 0.
                        strValue = ds.Tables("TBLCONTROL").Rows(0).Item("ROI")

                        If strValue <> "" And strValue <> "0.00" And strValue <> "0.0" And strValue <> "0" And strValue <> "0." Then
                            ldblROI = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("ROI"), "").Tables(0).Rows(0).Item("NETROI")

                        Else
                            ldblROI = "0.00"
                        End If

                        'GET THE INTEREST PARAM VALUES TO BIND MONTHLY INSTALLMENT FROM REPAY FORM.

                        StrParamValue = ds.Tables("TBLCONTROL").Rows(0).Item("IntParam")
                        ' With an empty IntParam, the type stays Nothing, which VB compares as an
                        ' empty string. No repayment branch then matches, and V017 is raised.
                        If StrParamValue <> "" Then
                            strrepayfrq = ObjIntParam.FnGetFldValue(StrParamValue, "IntRepayFreq")
                            strRepayType = ObjIntParam.FnGetFldValue(StrParamValue, "IntRepayType")
                        End If


                        ' Each type calls the same repayment calculation; the types differ in how
                        ' FnTaskGroup marks the controls and in which amounts are stored. EFIFR
                        ' sets the second flag to "y" for the first-month and rest-month pairs and
                        ' "n" for the installment amount pair, while EFI and DBM do the reverse.
                        If strRepayType = "EFIFR" Then
                            arrInstallAmt = objDalComm.FnCalcRepayments(strRepayType, ldblSancAmt, intYears, intMonths, intDays, ldblROI, strrepayfrq)
                            dsTemp = objTDll.FnXMLToDS(arrInstallAmt(1), "")
                            '''''create  newtab into EFIFR 
                            FnTaskGroup(ds, "LBLInstallmentAmount", "n"c, "n"c, "y"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LLBLInstallmentAmount", "y"c, "n"c, "y"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LBLFirstMonInst", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LLBLFirstMonInst", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LBLRestMonthInst", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LLBLRestMonthInst", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                            ' The first column of TBLRPYDET signals an unusable result with "NaN"
                            ' or "INF", in which case both amounts are stored as "0.00".
                            If dsTemp.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" And dsTemp.Tables("TBLRPYDET").Rows(0)(0) <> "INF" Then
                                ' Rounded to two places by Math.Round, which rounds exact
                                ' midpoints to even; 8333.3367 becomes 8333.34.
                                ds.Tables("TBLCONTROL").Rows(0).Item("FirstMonInst") = System.Math.Round(CDbl(dsTemp.Tables("TBLRPYDET").Rows(0).Item("IstRpyMntAmt")), 2)
                                ds.Tables("TBLCONTROL").Rows(0).Item("RestMonthInst") = System.Math.Round(CDbl(dsTemp.Tables("TBLRPYDET").Rows(0).Item("RestRpyMntAmt")), 2)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0).Item("FirstMonInst") = "0.00"
                                ds.Tables("TBLCONTROL").Rows(0).Item("RestMonthInst") = "0.00"
                            End If
                        ElseIf strRepayType = "EFI" Then
                            ' EFI and DBM store only the first repayment amount, IstRpyMntAmt, as
                            ' InstallmentAmount.
                            arrInstallAmt = objDalComm.FnCalcRepayments(strRepayType, ldblSancAmt, intYears, intMonths, intDays, ldblROI, strrepayfrq)

                            dsTemp = objTDll.FnXMLToDS(arrInstallAmt(1), "")
                            FnTaskGroup(ds, "LBLInstallmentAmount", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LLBLInstallmentAmount", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LBLFirstMonInst", "n"c, "n"c, "y"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LLBLFirstMonInst", "y"c, "n"c, "y"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LBLRestMonthInst", "n"c, "n"c, "y"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LLBLRestMonthInst", "y"c, "n"c, "y"c, "n"c, "n"c, Nothing, True)
                            If dsTemp.Tables("TBLRPYDET").Rows(0)(0) <> "INF" And dsTemp.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" Then


                                ds.Tables("TBLCONTROL").Rows(0).Item("InstallmentAmount") = System.Math.Round(CDbl(dsTemp.Tables("TBLRPYDET").Rows(0).Item("IstRpyMntAmt")), 2)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0).Item("InstallmentAmount") = "0.00"
                            End If
                        ElseIf strRepayType = "DBM" Then
                            arrInstallAmt = objDalComm.FnCalcRepayments(strRepayType, ldblSancAmt, intYears, intMonths, intDays, ldblROI, strrepayfrq)
                            dsTemp = objTDll.FnXMLToDS(arrInstallAmt(1), "")

                            FnTaskGroup(ds, "LBLInstallmentAmount", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LLBLInstallmentAmount", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LBLFirstMonInst", "n"c, "n"c, "y"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LLBLFirstMonInst", "y"c, "n"c, "y"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LBLRestMonthInst", "n"c, "n"c, "y"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "LLBLRestMonthInst", "y"c, "n"c, "y"c, "n"c, "n"c, Nothing, True)
                            If dsTemp.Tables("TBLRPYDET").Rows(0)(0) <> "INF" And dsTemp.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" Then
                                ds.Tables("TBLCONTROL").Rows(0).Item("InstallmentAmount") = System.Math.Round(CDbl(dsTemp.Tables("TBLRPYDET").Rows(0).Item("IstRpyMntAmt")), 2)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0).Item("InstallmentAmount") = "0.00"
                            End If
                        Else
                            ' V017 is appended to the messages, which are serialized with the set
                            ' below.
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                            strArrForAccParam(0) = "0"
                            strArrForAccParam(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        End If
                        ' Restores the key cleared earlier. The rebuilt set is then serialized
                        ' with all accumulated messages as the result XML.
                        ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                        strArrFDAcctNo(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                    End If
                End If

            ElseIf strOPRTN = "V" Then

                ' View reads the account master without checking for a pending copy.
                strArrFDAcctNo = objDAL.FnLONSelAcctMst(strUnqID, strOPRTN, strScrID, strBrID, strPrdID, strAcctID, "", dsTemp1)
                If strArrFDAcctNo(0) = "-1" Then
                    dsScrInfo = objTDll.FnXMLToDS(strArrFDAcctNo(1), "")
                End If
                If strArrFDAcctNo(0) = "-1" Then
                    dsRepayment = objTDll.FnXMLToDS(strArrFDAcctNo(1), "")
                    tblLON_tInstEnt = New DataTable()
                    tblLON_tInstEnt = dsRepayment.Tables(0).Copy()
                    tblLON_tInstEnt.Columns.Add("DBrID", Type.GetType("System.String"))
                    tblLON_tInstEnt.Rows(0).Item("DBrID") = ""
                    tblLON_tInstEnt.TableName = "LON_tInstEnt"
                    intMonths = dsRepayment.Tables(0).Rows(0).Item("TenureMonths")
                    intYears = dsRepayment.Tables(0).Rows(0).Item("TenureYears")
                    ldblSancAmt = dsRepayment.Tables(0).Rows(0).Item("SanctionAmt")

                    'Added for New charges tab
                    'Comma concatination for charge ID column
                    If dsRepayment.Tables.Contains("Table1") = True Then
                        For Pos = 0 To dsRepayment.Tables(1).Rows.Count - 1
                            If dsRepayment.Tables(1).Rows.Count - 1 = Pos Or dsRepayment.Tables(1).Rows.Count = 1 Then
                                tblACCOUNTCHARGES.Rows(0)("ChargeId") += dsRepayment.Tables(1).Rows(Pos).Item(0)
                            Else
                                tblACCOUNTCHARGES.Rows(0)("ChargeId") += dsRepayment.Tables(1).Rows(Pos).Item(0) + "|"
                            End If
                        Next
                        tblACCOUNTCHARGES.TableName = "LON_tAcctCharges"
                        tblCUS_tCusMst = New DataTable()
                        tblCUS_tCusMst = dsRepayment.Tables(2).Copy()
                    Else
                        ' Unlike M and N, a missing Table1 here takes Tables(1) as the customer
                        ' without checking the table count.
                        tblACCOUNTCHARGES.TableName = "LON_tAcctCharges"
                        tblCUS_tCusMst = New DataTable()
                        tblCUS_tCusMst = dsRepayment.Tables(1).Copy()
                    End If

                    tblCUS_tCusMst.TableName = "CUS_tCusMst"

                    tblControlDef.Rows(0).Item("HDU_PK_ID") = ""
                    tblControlDef.TableName = "TBLCONTROLDEF"

                    strAccparam = objparam.FnGetActIntParam(strUnqID, strBrID, strPrdID, strAcctID)
                    tblControl.TableName = "TBLCONTROL"
                    tblControl.Rows(0).Item("IntParam") = strAccparam(1)

                    ' View takes the rate already set on the account, by branch, product, account
                    ' and the input sanction date, rather than computing it from product terms.
                    arrRepayParam = ObjIntParam.FnGetAcctROI(strUnqID, strBrID, strPrdID, strAcctID, AcctDateTime)
                    If arrRepayParam(0) = -1 Then
                        dsIntParam = objTDll.FnXMLToDS(arrRepayParam(1), "")
                        If dsIntParam.Tables.Count > 0 Then
                            tblcontrol.Rows(0).Item("ROI") = objTDll.FnXMLInAttrFrmt(dsIntParam)
                        Else
                            tblcontrol.Rows(0).Item("ROI") = "0.00"
                        End If

                    Else
                        tblcontrol.Rows(0).Item("ROI") = "0.00"
                    End If
                    If dsScrInfo.Tables(0).Rows(0).Item("AcctLevelAdd") = "N" Then
                        ' Same CUS/LON choice as above, made through the view form of the address
                        ' fetch.
                        strArrFDAcctNo = objAdds.FuncViewAddDetail(strUnqID, dsScrInfo.Tables(0).Rows(0).Item("CusID"), "CUS", "")
                    Else
                        strArrFDAcctNo = objAdds.FuncViewAddDetail(strUnqID, strScrMVal, "LON", "")

                    End If
                    If strArrFDAcctNo(0) = "-1" Then
                        dsTemp2 = New DataSet
                        dsTemp2 = objTDll.FnXMLToDS(strArrFDAcctNo(1), "")
                        tblADDRESS = New DataTable()
                        tblADDRESS.Columns.Add("ADDRESS", Type.GetType("System.String"))
                        drNew = tblADDRESS.NewRow()
                        tblADDRESS.Rows.Add(drNew)
                        tblADDRESS.Rows(0).Item("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsTemp2)
                        tblADDRESS.TableName = "SAM_tAddDetl"
                        tblcontrol.Rows(0).Item("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsTemp2)
                    End If
                    strArrFDAcctNo(0) = "-1"


                    ds = New DataSet
                    ds.Tables.Add(tblLON_tInstEnt)
                    ds.Tables.Add(tblCONTROL)
                    ds.Tables.Add(tblControlDef)
                    ds.Tables.Add(tblADDRESS)
                    ds.Tables.Add(tblCUS_tCusMst)
                    ds.Tables.Add(tblACCOUNTCHARGES)
                    ds.Tables.Add(tblTaskMst)
                    ds.DataSetName = "DETAIL"

                    ldblSancAmt = ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionAmt")
                    intYears = ds.Tables("LON_tInstEnt").Rows(0).Item("TenureYears")
                    intMonths = ds.Tables("LON_tInstEnt").Rows(0).Item("TenureMonths")
                    intDays = ds.Tables("LON_tInstEnt").Rows(0).Item("TenureDays")
                    strValue = ds.Tables("TBLCONTROL").Rows(0).Item("ROI")
                    If strValue <> "" And strValue <> "0.00" And strValue <> "0.0" And strValue <> "0" And strValue <> "0." Then
                        ldblROI = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("ROI"), "").Tables(0).Rows(0).Item("NETROI")
                    Else
                        ldblROI = "0.00"
                    End If
                    'GET THE INTEREST PARAM VALUES TO BIND MONTHLY INSTALLMENT FROM REPAY FORM.
                    StrParamValue = ds.Tables("TBLCONTROL").Rows(0).Item("IntParam")
                    If StrParamValue <> "" Then
                        strrepayfrq = ObjIntParam.FnGetFldValue(StrParamValue, "IntRepayFreq")
                        strRepayType = ObjIntParam.FnGetFldValue(StrParamValue, "IntRepayType")
                    End If

                    If strRepayType = "EFIFR" Then
                        arrInstallAmt = objDalComm.FnCalcRepayments(strRepayType, ldblSancAmt, intYears, intMonths, intDays, ldblROI, strrepayfrq)
                        dsTemp = objTDll.FnXMLToDS(arrInstallAmt(1), "")
                        '''''create  newtab into EFIFR 
                        FnAssignTask(ds, "EFIFRView")
                        If dsTemp.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" And dsTemp.Tables("TBLRPYDET").Rows(0)(0) <> "INF" Then
                            ds.Tables("TBLCONTROL").Rows(0).Item("FirstMonInst") = System.Math.Round(CDbl(dsTemp.Tables("TBLRPYDET").Rows(0).Item("IstRpyMntAmt")), 2)
                            ds.Tables("TBLCONTROL").Rows(0).Item("RestMonthInst") = System.Math.Round(CDbl(dsTemp.Tables("TBLRPYDET").Rows(0).Item("RestRpyMntAmt")), 2)
                        Else
                            ds.Tables("TBLCONTROL").Rows(0).Item("FirstMonInst") = "0.00"
                            ds.Tables("TBLCONTROL").Rows(0).Item("RestMonthInst") = "0.00"
                        End If
                    ElseIf strRepayType = "EFI" Then
                        arrInstallAmt = objDalComm.FnCalcRepayments(strRepayType, ldblSancAmt, intYears, intMonths, intDays, ldblROI, strrepayfrq)
                        dsTemp = objTDll.FnXMLToDS(arrInstallAmt(1), "")
                        FnAssignTask(ds, "EFIView")
                        If dsTemp.Tables("TBLRPYDET").Rows(0)(0) <> "INF" And dsTemp.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" Then
                            ds.Tables("TBLCONTROL").Rows(0).Item("InstallmentAmount") = System.Math.Round(CDbl(dsTemp.Tables("TBLRPYDET").Rows(0).Item("IstRpyMntAmt")), 2)
                        Else
                            ds.Tables("TBLCONTROL").Rows(0).Item("InstallmentAmount") = "0.00"
                        End If

                    ElseIf strRepayType = "DBM" Then
                        arrInstallAmt = objDalComm.FnCalcRepayments(strRepayType, ldblSancAmt, intYears, intMonths, intDays, ldblROI, strrepayfrq)
                        dsTemp = objTDll.FnXMLToDS(arrInstallAmt(1), "")
                        FnAssignTask(ds, "DBMView")
                        If dsTemp.Tables("TBLRPYDET").Rows(0)(0) <> "INF" And dsTemp.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" Then
                            ds.Tables("TBLCONTROL").Rows(0).Item("InstallmentAmount") = System.Math.Round(CDbl(dsTemp.Tables("TBLRPYDET").Rows(0).Item("IstRpyMntAmt")), 2)
                        Else
                            ds.Tables("TBLCONTROL").Rows(0).Item("InstallmentAmount") = "0.00"
                        End If
                    Else
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        strArrForAccParam(0) = "0"
                        strArrForAccParam(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If


                Else
                    ' Account not found: P019 is appended and slot 0 becomes "0". The input ds is
                    ' serialized below.
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P019", "Process", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                    strArrFDAcctNo(0) = "0"
                End If 'If strArrFDAcctNo(0) = "-1" Then


                ' Serializes whichever ds is current: the rebuilt DETAIL set on success, or the
                ' parsed request otherwise.
                strArrFDAcctNo(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

            End If
            ' By this point a successful load has overwritten strArrFDAcctNo with the address
            ' fetch result, then reset its flag to "-1", so the returned flag follows the
            ' account read.
            If strArrFDAcctNo(0) = "-1" Then
                strArrForAccParam(0) = "-1"
            Else
                strArrForAccParam(0) = "0"
            End If
            ' Slot 1 is the XML from whichever step last set it. An operation code other than M, N
            ' or V sets neither slot, so the flag is "0" and slot 1 is Nothing.
            strArrForAccParam(1) = strArrFDAcctNo(1)
            Return strArrForAccParam
        Catch ex As Exception
            ' Rethrows with the original stack trace, so callers get no flag pair on exceptions
            ' such as a missing table or row.
            Throw
        Finally
            ' Only local references are dropped; ds keeps the returned set.
            dsRepayment = Nothing
            dsScrInfo = Nothing
            dsTemp = Nothing
            dsIntParam = Nothing
        End Try
    End Function
#End Region

End Class
