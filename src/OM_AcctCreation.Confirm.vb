' Confirms an account-creation screen submission and returns a status plus the response XML. The
' request XML is parsed into the class-level dataset ds and the entity collection ColnEntVar.
' Totals are filled in from grid XML according to the group code, the record is validated, and
' work is then sent to create/modify, approve or reject routines by operation tag and group code
' inside a read-committed transaction. On status "-1" it commits, adds process messages and, for
' create/modify, works out ROI and instalment figures for display; otherwise it rolls back and
' returns "0". The connection, the transaction and strTxnFlg are all keyed by strUnqID and shared
' through class fields, and the Finally block closes the connection on every path.
Imports System
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports System.Data.OleDb
Imports TTDataAccess.FRW
Imports WELNONO.DAL.Loans
Imports System.Data.Common
Imports TTDataAccess.FRW.TTDataAccess


Partial Public Class OM_AcctCreation

#Region "Private Functions"

    ''' <summary>
    ''' Element 0 of the result is the status, where "-1" means success and "0" means failure, and
    ''' element 1 is the serialised ds with the accumulated messages. strRet is often replaced
    ''' wholesale by the arrays that the called routines return.
    ''' </summary>
    Private Function FnConfirm(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As Boolean) As String()

        ' A bound of 2 gives indices 0 to 2, but only 0 and 1 are read or written here.
        Dim strRet(2) As String
        Dim DsQueryList As New DataSet
        Dim DsTxn_ChrgDetls As New DataSet

        Dim strRtnVal(2) As String
        Dim arrGrp() As String
        Dim strTotRev As String
        Dim TotRev As Double
        Dim TotPayOutAmt As Double
        Dim DsROI As DataSet
        Dim DsRPYDET As DataSet
        Dim YrTnr As Integer
        Dim MntTnr As Integer
        Dim DayTnr As Integer
        Dim AcctChrg As String
        Dim IntParam As String
        Dim IntRepayFreq As String
        Dim IntRepayType As String
        Dim StrFldNode As String
        Dim arrCal() As String
        Dim ROI As String
        Dim strNetROI As Double

        Dim InstAmt As Double
        Dim FirstMonthInst As Double
        Dim RestMonthInst As Double

        Try


            ' Fills the class-level ds and ColnEntVar from the request; every environment value
            ' read below comes from ColnEntVar.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            ' A null SanctionAmt becomes "0" so that validation and the later numeric read into
            ' TotRev do not meet DBNull.
            If ds.Tables("LON_tInstEnt").Rows(0).IsNull("SanctionAmt") = True Then
                ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt") = "0"
            End If

            ' The connection is registered under strUnqID, and every later objTxn call, including
            ' the close in Finally, uses that same key.
            strConn = objBbkConfig.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ' The first cell of the first table parsed from strGroupID(1) is the group code ("JL",
            ' "LOD", "DL" or "CCR"), and it decides every branch below.
            strGroupID = objDAL.FnFetchGroupID(strUnqID, strScrID)
            DsQueryList = objTDll.FnXMLToDS(strGroupID(1), "")

            ' The TBLCONTROL grid total is an XML fragment, so it is wrapped in NewDataSet/ITEMDET
            ' to get a single table whose row 0 holds the totals. "Indi" copies six totals and
            ' "Cons" copies only the item count; each then passes its option to FnAssignTask.
            If (DsQueryList.Tables(0).Rows(0)(0) = "JL") Then
                If (ds.Tables("LON_tInstEnt").Rows(0)("JLOptionChg")) = "Indi" Then
                    strTotRev = ds.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_TotXml")
                    strTotRev = "<NewDataSet><ITEMDET>" & strTotRev & "</ITEMDET></NewDataSet>"
                    DsTxn_ChrgDetls = objTDll.FnXMLToDS(strTotRev, "")
                    ds.Tables("LON_tInstEnt").Rows(0)("TotNoOfJLItems") = DsTxn_ChrgDetls.Tables(0).Rows(0)("NoOfItems")
                    ds.Tables("LON_tInstEnt").Rows(0)("TotGrWt") = DsTxn_ChrgDetls.Tables(0).Rows(0)("GrWt")
                    ds.Tables("LON_tInstEnt").Rows(0)("TotIgnoreWt") = DsTxn_ChrgDetls.Tables(0).Rows(0)("IgnoreWt")
                    ds.Tables("LON_tInstEnt").Rows(0)("TotNetWt") = DsTxn_ChrgDetls.Tables(0).Rows(0)("NetWt")
                    ds.Tables("LON_tInstEnt").Rows(0)("TotJLValue") = DsTxn_ChrgDetls.Tables(0).Rows(0)("JLValue")
                    ds.Tables("LON_tInstEnt").Rows(0)("TotEligibleAmt") = DsTxn_ChrgDetls.Tables(0).Rows(0)("EligibleAmt")
                    FnAssignTask(ds, "Indi")

                    ' For these three screens the account ID in the instance row is replaced by
                    ' NewAccountID from the control table.
                    If strScrID = "LS11" Or strScrID = "LS14" Or strScrID = "LS15" Then
                        ds.Tables("LON_tInstEnt").Rows(0)("AcctID") = ds.Tables("TBLCONTROL").Rows(0)("NewAccountID")
                    End If
                ElseIf (ds.Tables("LON_tInstEnt").Rows(0)("JLOptionChg")) = "Cons" Then
                    strTotRev = ds.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_TotXml")
                    strTotRev = "<NewDataSet><ITEMDET>" & strTotRev & "</ITEMDET></NewDataSet>"
                    DsTxn_ChrgDetls = objTDll.FnXMLToDS(strTotRev, "")
                    ds.Tables("LON_tInstEnt").Rows(0)("TotNoOfJLItems") = DsTxn_ChrgDetls.Tables(0).Rows(0)("NoOfItems")
                    FnAssignTask(ds, "Cons")
                End If
            End If
            ' For LOD only the eligible amount is copied from its own grid total.
            If (DsQueryList.Tables(0).Rows(0)(0) = "LOD") Then
                strTotRev = ds.Tables("TBLCONTROL").Rows(0)("LODGrid_TotXml")
                strTotRev = "<NewDataSet><ITEMDET>" & strTotRev & "</ITEMDET></NewDataSet>"
                DsTxn_ChrgDetls = objTDll.FnXMLToDS(strTotRev, "")
                ds.Tables("LON_tInstEnt").Rows(0)("TotEligibleAmt") = DsTxn_ChrgDetls.Tables(0).Rows(0)("EligibleAmt")
            End If

            ' strXml is rebuilt so that the insert, approve and reject routines below see the
            ' totals written above. They receive this string, not the XML that validation returns.
            strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

            objBL.ScrXmlCaption = _ScrXmlCaption
            ' Validation gets its own fresh serialisation, and its returned XML is parsed back
            ' into ds on the next line, so later reads of ds see any values it changed.
            strRet = objBL.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg))
            objXMLMsg.FuncGetXMLString(strRet(1), ColnEntVar, ds, strErrMsg, XMLSchema)

            ' Any validation status other than "0" opens the transaction, and strTxnFlg "Y" marks
            ' it open so that the failure branch or Finally can roll it back.
            If strRet(0) <> "0" Then
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommited)
                strTxnFlg = "Y"
                ' A group code or operation tag not listed here leaves strRet exactly as
                ' validation returned it.
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                    If (DsQueryList.Tables(0).Rows(0)(0) = "JL") Then
                        strRet = FnLONInsUpdAcctMst(strUnqID, strXml, AllowOverride)
                    ElseIf (DsQueryList.Tables(0).Rows(0)(0) = "DL" Or DsQueryList.Tables(0).Rows(0)(0) = "CCR") Then
                        strRet = FnSECLnInsUpdAcctMst(strUnqID, strXml, AllowOverride)
                    ElseIf (DsQueryList.Tables(0).Rows(0)(0) = "LOD") Then
                        strRet = FnLODInsUpdAcctMst(strUnqID, strXml, AllowOverride)
                    End If
                ElseIf strOPRTN = "A" Then

                    ' Only these screens send work through the group-specific approve routines.
                    ' Other screens call FnApprove with the group code and the current status, and
                    ' strRet is not reassigned by that call.
                    If strScrID = "LSJL" Or strScrID = "LSJLS" Or strScrID = "LSJLB" Then
                        If (DsQueryList.Tables(0).Rows(0)(0) = "JL") Then
                            strRet = FnJLApprove(strUnqID, strXml, AllowOverride)
                        ElseIf (DsQueryList.Tables(0).Rows(0)(0) = "DL" Or DsQueryList.Tables(0).Rows(0)(0) = "CCR") Then
                            strRet = FnSECApprove(strUnqID, strXml, AllowOverride)
                        ElseIf (DsQueryList.Tables(0).Rows(0)(0) = "LOD") Then
                            strRet = FnLODApprove(strUnqID, strXml, AllowOverride)
                        End If
                    Else
                        FnApprove((DsQueryList.Tables(0).Rows(0)(0)), strUnqID, strXml, strRet(0), AllowOverride)
                    End If
                ElseIf strOPRTN = "R" Then
                    strRet = FnReject(strUnqID, strXml, AllowOverride)
                End If
            End If

            ' Committing and then clearing the flag stops Finally from rolling back work that is
            ' already committed.
            If strRet(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
                strRet(0) = "-1"

                ' FnChkApprv decides the create message: a first element of "0" picks P020 for
                ' NC/GC, and anything else picks P006. Message texts come from resources in the
                ' user's browser language.
                strRtnVal = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    If strRtnVal(0) = "0" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                    Else
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    End If
                ElseIf strOPRTN = "MC" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                ElseIf strOPRTN = "R" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                End If

                ' Everything in this block runs after the commit, so it only changes ds for the
                ' response and writes nothing inside the transaction.
                If (strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC") Then
                    If (DsQueryList.Tables(0).Rows(0)(0) = "DL" Or DsQueryList.Tables(0).Rows(0)(0) = "CCR") Then
                        ReDim arrCal(2)
                        ReDim arrGrp(2)
                        ' Sanction amount and tenure parts are converted implicitly from the row
                        ' values; SanctionAmt was defaulted to "0" at the start if it was null.
                        TotRev = ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt")
                        YrTnr = ds.Tables("LON_tInstEnt").Rows(0)("TenureYears")
                        MntTnr = ds.Tables("LON_tInstEnt").Rows(0)("TenureMonths")
                        DayTnr = ds.Tables("LON_tInstEnt").Rows(0)("TenureDays")

                        If strOPRTN <> "V" Then
                            arrGrp = ObjIntParam.FnGetROI(strUnqID, ds.Tables("LON_tInstEnt").Rows(0)("PrdID"), ds.Tables("LON_tInstEnt").Rows(0)("SanctionDt"), 0, ds.Tables("LON_tInstEnt").Rows(0)("TenureMonths"), ds.Tables("LON_tInstEnt").Rows(0)("TenureDays"), ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt"), ds.Tables("LON_tInstEnt").Rows(0)("IntVariance"), ds.Tables("LON_tInstEnt").Rows(0)("IntVarRate"), ds.Tables("LON_tInstEnt").Rows(0)("SplRateID"))
                        Else
                            arrGrp = ObjIntParam.FnGetAcctROI(strUnqID, ds.Tables("LON_tInstEnt").Rows(0)("BrID"), ds.Tables("LON_tInstEnt").Rows(0)("PrdID"), ds.Tables("LON_tInstEnt").Rows(0)("AcctID"), ds.Tables("LON_tInstEnt").Rows(0)("SanctionDt"))
                        End If
                        ' A first element of -1 means arrGrp(1) holds the ROI XML, which is stored
                        ' in attribute format in TBLCONTROL.ROI. Any other status, or XML with no
                        ' tables, stores "0.00".
                        If CDbl(arrGrp(0)) = -1 Then
                            DsROI = objTDll.FnXMLToDS(arrGrp(1), "")
                            If DsROI.Tables.Count > 0 Then
                                ds.Tables("TBLCONTROL").Rows(0)("ROI") = objTDll.FnXMLInAttrFrmt(DsROI)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                            End If
                        Else
                            ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                        End If
                        ROI = ds.Tables("TBLCONTROL").Rows(0)("ROI")
                        ' "", "0.00", "0.0", "0" and "0." all count as no rate and give a net rate
                        ' of 0. Any other value is parsed again and its NETROI becomes the rate
                        ' passed to the repayment calculation.
                        If ROI <> "" And ROI <> "0.00" And ROI <> "0.0" And ROI <> "0" And ROI <> "0." Then
                            strNetROI = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("ROI"), "").Tables(0).Rows(0)("NETROI")
                        Else
                            strNetROI = "0.00"
                        End If

                        ' IntParam holds the field node that carries the repayment frequency and
                        ' type. If it is empty, IntRepayType stays Nothing and none of the three
                        ' calculation branches below matches.
                        StrFldNode = ds.Tables("TBLCONTROL").Rows(0)("IntParam")
                        If StrFldNode <> "" Then
                            IntRepayFreq = ObjIntParam.FnGetFldValue(StrFldNode, "IntRepayFreq")
                            IntRepayType = ObjIntParam.FnGetFldValue(StrFldNode, "IntRepayType")
                        End If
                        If strOPRTN = "V" Or strOPRTN = "H" Or strOPRTN = "U" Then
                            AcctChrg = ds.Tables("TBLCONTROL").Rows(0)("AcctCharge")
                            If AcctChrg <> "" Then
                                ds.Tables("LON_tAcctCharges").Rows(0)("ChargeId") = AcctChrg
                            End If
                        End If
                        ' Each repayment type calls FnCalcRepayments with the same inputs and
                        ' reads table TBLRPYDET from arrCal(1). For EFIFR the installment label
                        ' gets the flag pattern that EFI and DBM give to the first/rest-month
                        ' labels, and the reverse.
                        If IntRepayType = "EFIFR" Then
                            arrCal = objDalComm.FnCalcRepayments(IntRepayType, TotRev, YrTnr, MntTnr, DayTnr, strNetROI, IntRepayFreq)
                            DsRPYDET = objTDll.FnXMLToDS(arrCal(1), "")
                            If strOPRTN <> "V" Then
                                FnTaskGroup(ds, "LBLInstallmentAmount", "y", "n", "y", "y", "n", Nothing, True)
                                FnTaskGroup(ds, "LBLFirstMonInst", "y", "y", "y", "n", "n", Nothing, True)
                                FnTaskGroup(ds, "LBLRestMonthInst", "y", "y", "y", "n", "n", Nothing, True)
                            Else
                                FnTaskGroup(ds, "VLBInstallmentAmount", "y", "n", "y", "y", "n", Nothing, True)
                                FnTaskGroup(ds, "VLBFirstMonInst", "y", "y", "y", "n", "n", Nothing, True)
                                FnTaskGroup(ds, "VLBRestMonthInst", "y", "y", "y", "n", "n", Nothing, True)
                            End If

                            ' A first column of "NaN" or "INF" zeroes both amounts. Otherwise they
                            ' are rounded to two decimals, so an IstRpyMntAmt of 1234.567 is
                            ' stored as 1234.57.
                            If DsRPYDET.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" And DsRPYDET.Tables("TBLRPYDET").Rows(0)(0) <> "INF" Then

                                ds.Tables("TBLCONTROL").Rows(0)("FirstMonInst") = Math.Round(CDbl(DsRPYDET.Tables("TBLRPYDET").Rows(0)("IstRpyMntAmt")), 2)
                                ds.Tables("TBLCONTROL").Rows(0)("RestMonthInst") = Math.Round(CDbl(DsRPYDET.Tables("TBLRPYDET").Rows(0)("RestRpyMntAmt")), 2)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0)("FirstMonInst") = "0.00"
                                ds.Tables("TBLCONTROL").Rows(0)("RestMonthInst") = "0.00"
                            End If
                            ' strRet(1) is serialised again at the end of the success path, after
                            ' the messages below have been added.
                            strRet(0) = "-1"
                            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        ElseIf IntRepayType = "EFI" Then
                            arrCal = objDalComm.FnCalcRepayments(IntRepayType, TotRev, YrTnr, MntTnr, DayTnr, strNetROI, IntRepayFreq)
                            DsRPYDET = objTDll.FnXMLToDS(arrCal(1), "")
                            If strOPRTN <> "V" Then
                                FnTaskGroup(ds, "LBLInstallmentAmount", "y", "y", "y", "n", "n", Nothing, True)
                                FnTaskGroup(ds, "LBLFirstMonInst", "y", "n", "y", "y", "n", Nothing, True)
                                FnTaskGroup(ds, "LBLRestMonthInst", "y", "n", "y", "y", "n", Nothing, True)
                            Else
                                FnTaskGroup(ds, "VLBInstallmentAmount", "y", "y", "y", "n", "n", Nothing, True)
                                FnTaskGroup(ds, "VLBFirstMonInst", "y", "n", "y", "y", "n", Nothing, True)
                                FnTaskGroup(ds, "VLBRestMonthInst", "y", "n", "y", "y", "n", Nothing, True)
                            End If

                            If DsRPYDET.Tables("TBLRPYDET").Rows(0)(0) <> "INF" And DsRPYDET.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" Then
                                ds.Tables("TBLCONTROL").Rows(0)("InstallmentAmount") = Math.Round(CDbl(DsRPYDET.Tables("TBLRPYDET").Rows(0)("IstRpyMntAmt")), 2)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0)("InstallmentAmount") = "0.00"
                            End If
                            strRet(0) = "-1"
                            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        ElseIf IntRepayType = "DBM" Then
                            arrCal = objDalComm.FnCalcRepayments(IntRepayType, TotRev, YrTnr, MntTnr, DayTnr, strNetROI, IntRepayFreq)
                            DsRPYDET = objTDll.FnXMLToDS(arrCal(1), "")
                            If strOPRTN <> "V" Then
                                FnTaskGroup(ds, "LBLInstallmentAmount", "y", "y", "y", "n", "n", Nothing, True)
                                FnTaskGroup(ds, "LBLFirstMonInst", "y", "n", "y", "y", "n", Nothing, True)
                                FnTaskGroup(ds, "LBLRestMonthInst", "y", "n", "y", "y", "n", Nothing, True)
                            Else
                                FnTaskGroup(ds, "VLBInstallmentAmount", "y", "y", "y", "n", "n", Nothing, True)
                                FnTaskGroup(ds, "VLBFirstMonInst", "y", "n", "y", "y", "n", Nothing, True)
                                FnTaskGroup(ds, "VLBRestMonthInst", "y", "n", "y", "y", "n", Nothing, True)
                            End If
                            If DsRPYDET.Tables("TBLRPYDET").Rows(0)(0) <> "INF" And DsRPYDET.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" Then
                                ds.Tables("TBLCONTROL").Rows(0)("InstallmentAmount") = Math.Round(CDbl(DsRPYDET.Tables("TBLRPYDET").Rows(0)("IstRpyMntAmt")), 2)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0)("InstallmentAmount") = "0.00"
                            End If
                            strRet(0) = "-1"
                            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        End If

                        ' IntParam is read again to decide which figures go into the response
                        ' messages. EFI is skipped for MC, while DBM and EFIFR are reported for
                        ' all three create/modify tags.
                        IntParam = ds.Tables("TBLCONTROL").Rows(0)("IntParam")
                        If IntParam <> "" Then
                            IntRepayFreq = ObjIntParam.FnGetFldValue(IntParam, "IntRepayFreq")
                            IntRepayType = ObjIntParam.FnGetFldValue(IntParam, "IntRepayType")
                            If IntRepayType = "EFI" And strOPRTN <> "MC" Then
                                ' IIf evaluates both arms, and an empty InstallmentAmount yields
                                ' 0, so the message reads "caption:0".
                                InstAmt = IIf(ds.Tables("TBLCONTROL").Rows(0)("InstallmentAmount") = "", 0, ds.Tables("TBLCONTROL").Rows(0)("InstallmentAmount"))
                                ' The EFI caption is looked up with an empty table name and the
                                ' key "EFI", while DBM uses the InstallmentAmount caption of
                                ' TBLCONTROL.
                                StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, "", "EFI")
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "", "Process", StrMsgParam & ":" & CStr(InstAmt), "")
                            ElseIf IntRepayType = "DBM" Then
                                InstAmt = IIf(ds.Tables("TBLCONTROL").Rows(0)("InstallmentAmount") = "", 0, ds.Tables("TBLCONTROL").Rows(0)("InstallmentAmount"))
                                StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, "TBLCONTROL", "InstallmentAmount")
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "", "Process", StrMsgParam & ":" & CStr(InstAmt), "")
                            ElseIf IntRepayType = "EFIFR" Then
                                ' EFIFR reports two messages, first-month and then rest-month,
                                ' each defaulting to 0 when its cell is empty.
                                FirstMonthInst = IIf(ds.Tables("TBLCONTROL").Rows(0)("FirstMonInst") = "", 0, ds.Tables("TBLCONTROL").Rows(0)("FirstMonInst"))
                                RestMonthInst = IIf(ds.Tables("TBLCONTROL").Rows(0)("RestMonthInst") = "", 0, ds.Tables("TBLCONTROL").Rows(0)("RestMonthInst"))
                                StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, "TBLCONTROL", "FirstMonInst")
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "", "Process", StrMsgParam & ":" & CStr(FirstMonthInst), "")
                                StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, "TBLCONTROL", "RestMonthInst")
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "", "Process", StrMsgParam & ":" & CStr(RestMonthInst), "")

                            End If
                        End If
                    ElseIf (DsQueryList.Tables(0).Rows(0)(0) = "LOD") Then

                        ' For LOD the ROI work is done by FnROIForLOD, whose returned dataset
                        ' replaces ds, so the ROI read just below comes from that result.
                        ds = FnROIForLOD(strUnqID, strOPRTN, ds)
                    End If
                    ' This applies to every create/modify group. A real ROI on any operation
                    ' except MC adds the net rate as a percentage; for example, NETROI 9.5 gives
                    ' "caption: 9.5 %".
                    ROI = ds.Tables("TBLCONTROL").Rows(0)("ROI")
                    If ROI <> "" And ROI <> "0.00" And ROI <> "0.0" And ROI <> "0" And ROI <> "0." And strOPRTN <> "MC" Then
                        TotPayOutAmt = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("ROI"), "").Tables(0).Rows(0)("NETROI")
                        StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, "TBLCONTROL", "ROI")
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "", "Process", StrMsgParam & ": " & CStr(TotPayOutAmt) & " %", "")
                    End If

                    ' LOD responses always add the P041 resource message after the ROI message.
                    If (DsQueryList.Tables(0).Rows(0)(0) = "LOD") Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P041", "Process", objTDll.FNReadResource("P041", strlang, "MSG"), "")
                    End If
                End If
                ' The response carries ds together with every message appended on the success
                ' path.
                strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            Else
                ' A rollback is needed only if validation passed and a transaction was opened but
                ' the routine did not return "-1". The status is forced to "0" in either case.
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strTxnFlg = "N"
                End If
                strRet(0) = "0"
                strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            End If

            Return strRet
        Catch ex As Exception
            ' Rethrowing keeps the original exception and stack, and Finally still runs before the
            ' exception leaves the method.
            Throw
        Finally
            ' A flag that is still "Y" here means an exception came after the transaction began
            ' and before commit or rollback. The connection is closed on every path whether or not
            ' a transaction was used.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            DsQueryList = Nothing
            DsTxn_ChrgDetls = Nothing
        End Try
    End Function


#End Region

End Class
