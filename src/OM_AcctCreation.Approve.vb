' Approval, draft saving and rejection for the loan account entries of OM_AcctCreation. FnApprove
' dispatches on the group code. For JL it first asks the data layer whether child approvals block
' the account and, only if they do not, runs FnJLApprove; DL and CCR go to FnSECApprove and LOD to
' FnLODApprove. FnJLApprove reads the pending copy from objUnAuth and writes the account master
' with its charges, then interest parameters, rate details and, when flagged, addresses, each step
' gated on the one before returning -1. It then deletes the pending record and, on the renewal
' screens, posts the renewal. FnSetDraft stores the entry as a draft inside its own transaction,
' FnReject drops the pending record and rewrites the master and addresses, and the methods share
' state declared outside them, such as ds, strErrMsg, strScrMVal and strScrID.
Imports WELNONOFRW.FRW.TTXMLMessage
Imports TTDataAccess.FRW

Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_LOANS

Partial Public Class OM_AcctCreation

    'UnAuth Var Decl Begin

    'UnAuth Var Decl End

    Private Function FnApprove(ByVal StrGroup As String, ByVal strUnqID As String, ByVal strXml As String, ByRef strLclRet0 As String, ByVal AllowOverride As Boolean) As String()
        '14/11/2008
        Try
            ' StrGroup picks the approval routine. A group not listed here leaves strLclRet as it
            ' was before this call, and that is the value returned.
            Select Case StrGroup
                Case "JL"
                    strBusnDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                    strBrID = ds.Tables("LON_tInstEnt").Rows(0).Item("BrID")
                    strPrdID = ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID")
                    strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                    ' On the renewal screens LS11, LS14 and LS15, the child check uses
                    ' TBLCONTROL.NewAccountID instead of the AcctID in the entry. FnJLApprove
                    ' repeats the same swap after it reparses the XML.
                    If strScrID = "LS11" Or strScrID = "LS14" Or strScrID = "LS15" Then
                        ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID") = ds.Tables("TBLCONTROL").Rows(0).Item("NewAccountID")
                    End If
                    strAcctID = ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")
                    Dim dsChildAmt As New DataSet
                    Dim i As Integer
                    strLclRet = objDAL.FnLnChkBOChildApproval(strUnqID, strBrID, strPrdID, strAcctID, strBusnDt)
                    ' A 0 means the data layer returned rows that block approval. Each row's
                    ' ERRORNO is read from the resource file in the user's language, its VALUE is
                    ' substituted into that text, and the result is appended to strErrMsg as a
                    ' VALIDATION message.
                    If strLclRet(0) = "0" Then
                        dsChildAmt = objTDll.FnXMLToDS(strLclRet(1))
                        For i = 0 To dsChildAmt.Tables(0).Rows.Count - 1
                            strLclRet0 = strLclRet(0)
                            strerrmsg1 = objTDll.FNReadResource(dsChildAmt.Tables(0).Rows(i).Item("ERRORNO"), strlang, "MSG")
                            strret1 = clsXMLMessage.FnAssgnMsgParam(dsChildAmt.Tables(0).Rows(i).Item("VALUE"), strerrmsg1)
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, dsChildAmt.Tables(0).Rows(i).Item("ERRORNO"), "VALIDATION", strret1)

                        Next
                    Else
                        ' The JL approval runs only when the child check returns something other
                        ' than 0.
                        strLclRet = FnJLApprove(strUnqID, strXml, AllowOverride)
                    End If
                Case "DL", "CCR"
                    strLclRet = FnSECApprove(strUnqID, strXml, AllowOverride)
                Case "LOD"
                    strLclRet = FnLODApprove(strUnqID, strXml, AllowOverride)
            End Select
            ' strLclRet0 is ByRef, so the caller sees the first code. On a blocked JL approval
            ' this is 0, and the array returned is the child check's own result.
            strLclRet0 = strLclRet(0)
            Return strLclRet
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Approves a pending JL entry and returns -1 or 0 in the first element, with the client XML
    ''' and all appended messages in the second. The outcome also shows in a message: E002 after a
    ''' failed step, P003 after a full success, and P014, P007, V040 or P008 when the pending lookup
    ''' returns 2 to 5.
    ''' </summary>
    Private Function FnJLApprove(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
        'UnAuth Var Decl
        Dim intSancAmt As Double
        Dim strERRNO As String
        Dim strApproveFlg, strLnDesc As String
        Dim dsUnAuth As New DataSet
        Dim dsXml, dsGrid, dsClientXMl, dsStr, DsNew, DsIntParam, dsConst, dsCharge, dsIntdt, dsDraftAdd As New DataSet
        Dim dtStr As New DataTable
        Dim j, k, l, i, a, chargecount As Integer
        Dim strErrorCode, strBranch As String
        Dim strLcNo, strAvlAmt, strTotAmt, strCandidate As String
        Dim strOP, RetStr, Strval, strCharge As String
        Dim chargedetail() As String
        Dim StrIntDetail As String
        Dim strAddressHdn As String
        Dim dsModified As New DataSet
        Dim strLclRet(2) As String
        Dim strApprove(2) As String
        Dim strRetVal(2) As String
        Dim strPrdID As String
        Dim strOldAcctID As String
        Dim strSanctionDt As String
        Dim strSplRateID, strRateType As String
        Dim StrUIRights As String
        Dim strProcess As String = "Process"
        Dim strENWDRate As String
        Dim strIRReasonCode As String
        Dim dblOutStanding As Double
        Dim dblAcctCurBal As Double
        Dim dblAdjAmt As Double
        Dim dsRenewal As New DataSet
        Dim ValueDt, InstDueDt As String
        Dim dtRenew As New DataTable
        Dim dtApprove As New DataTable
        Dim dtChangeIntRate As New DataTable
        Dim strARCallFlg As String
        Dim strLcCls As String
        Dim ITEMDET As DataSet
        Dim strIRType As String
        Dim strVoucherNo As String
        Dim strARStatDesc As String
        Dim strARInstDueDay As String
        Dim strARCLimitID As String
        Dim strARCLimitAmt As Double
        Dim strJLLcCls As String
        Dim strOldAvailableAmt As String
        Dim strBackDated As String

        Try
            ' Every field read below comes from row 0 of the parsed LON_tInstEnt and TBLCONTROL
            ' tables. A missing table or row raises an exception, which is rethrown.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)

            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            ' A null SanctionAmt is set to 0 so that assigning it to the Double dblAdjAmt further
            ' down does not fail on DBNull.
            If ds.Tables("LON_tInstEnt").Rows(0).IsNull("SanctionAmt") Then
                ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionAmt") = "0"
            End If
            strOprBrID = ds.Tables("LON_tInstEnt").Rows(0).Item("OprBrID")
            strBackDated = ds.Tables("LON_tInstEnt").Rows(0).Item("ValueDt")
            strBrID = ds.Tables("LON_tInstEnt").Rows(0).Item("BrID")
            strPrdID = ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' The account ID is kept before the renewal swap below, because FnLON_sDemandJLRenewal
            ' needs the old account while the other calls use the new one.
            strOldAcctID = ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")

            If strScrID = "LS11" Or strScrID = "LS14" Or strScrID = "LS15" Then
                ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID") = ds.Tables("TBLCONTROL").Rows(0).Item("NewAccountID")
            End If

            ' LnAmt, not SanctionAmt, becomes intSancAmt, which goes to the renewal demand and JL
            ' posting. SanctionAmt goes to FnINSRateDetl as dblAdjAmt.
            intSancAmt = ds.Tables("LON_tInstEnt").Rows(0).Item("LnAmt")
            strAcctID = ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")

            dblAdjAmt = ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionAmt")

            ' Tenure days and months are held in a and i for the FnINSRateDetl call. a is reused
            ' as a loop counter only after that call, so moving the address loop ahead of it would
            ' change the tenure passed.
            a = ds.Tables("LON_tInstEnt").Rows(0).Item("TenureDays")
            i = ds.Tables("LON_tInstEnt").Rows(0).Item("TenureMonths")
            chargecount = ds.Tables("LON_tInstEnt").Rows(0).Item("TenureYears")

            strSanctionDt = ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionDt")
            strCandidate = ds.Tables("LON_tInstEnt").Rows(0).Item("CyID")
            strSplRateID = ds.Tables("LON_tInstEnt").Rows(0).Item("IntVariance")
            strENWDRate = ds.Tables("LON_tInstEnt").Rows(0).Item("IntVarRate")
            strIRReasonCode = ds.Tables("LON_tInstEnt").Rows(0).Item("SplRateID")
            'Below is for UnAuth Purpose only start
            strScrMVal = ds.Tables("LON_tInstEnt").Rows(0).Item("BrID") + "|"
            ' The key is BrID|PrdID|AcctID, built after the swap, for example 001|JL01|12345. The
            ' same key serves the pending approval, the deletion and the address save.
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")
            strAddressHdn = ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn")


            ' Fetches the pending copy for this menu and key. Only a result of 1 leads to any
            ' write.
            With objUnAuth
                strLclRet = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUID, strLogDt)
            End With
            If strLclRet(0) = "1" Then
                dsUnAuth = objTDll.FnXMLToDS(strLclRet(1))
                ' Column 0 of the pending row holds the stored client XML, which replaces ds, so
                ' the reply echoes the stored entry rather than the submitted one. Columns 1
                ' onward are copied by name into each dataset written below.
                dsClientXMl = objTDll.FnXMLToDS(dsUnAuth.Tables(0).Rows(0).Item(0))
                ds = dsClientXMl.Copy
                dsModified = dsClientXMl.Copy
                ' These three tables are dropped from the copy sent to the account master. The
                ' charges table is rebuilt below from the pipe list.
                dsModified.Tables.Remove("TBLOMTASK")
                dsModified.Tables.Remove("SAM_tAddDetl")
                dsModified.Tables.Remove("LON_tAcctCharges")
                Strds = dsModified.Tables("TBLCONTROL").Rows(0).Item("JLDetlGrid_GrdXml")

                dsGrid = objTDll.FnXMLToDS(Strds)
                ' The grid XML gets the pending-row values and is written back in attribute format
                ' to TBLCONTROL.JLDetlGrid_GrdXml before the master update.
                For j = 1 To dsUnAuth.Tables(0).Columns.Count - 1
                    FnAssignToDS(dsModified, dsUnAuth.Tables(0).Columns(j).ToString, dsUnAuth.Tables(0).Rows(0).Item(j))
                    FnAssignToDS(dsGrid, dsUnAuth.Tables(0).Columns(j).ToString, dsUnAuth.Tables(0).Rows(0).Item(j))
                Next
                dsModified.Tables("TBLCONTROL").Rows(0).Item("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsGrid)

                'code for adding additional charges to the account
                strCharge = ds.Tables("LON_tAcctCharges").Rows(0).Item("ChargeID")
                ' ChargeID in the stored copy is a pipe-separated list, with one row per entry;
                ' for example, C01|C07 gives two rows.
                chargedetail = Split(strCharge, "|")

                With dtStr.Columns
                    .Add("ChargeID", Type.GetType("System.String"))
                    .Add("LSTAPPRVDDT", Type.GetType("System.String"))
                    .Add("LSTAPPRVDBY", Type.GetType("System.String"))
                End With

                ' Each charge row is stamped with the approval date and user. The row is added
                ' before it is filled, so Rows(k) refers to it.
                For k = 0 To chargedetail.Length - 1
                    Dim dr As DataRow

                    dr = dtStr.NewRow()

                    dtStr.Rows.Add(dr)

                    With dtStr.Rows(k)
                        .Item("ChargeID") = chargedetail(k)
                        .Item("LSTAPPRVDDT") = strLogDt
                        .Item("LSTAPPRVDBY") = strUID
                    End With
                Next
                dtStr.TableName = "LON_tAcctCharges"
                dsModified.Tables.Add(dtStr)

                ' The account master write sends the modified copy. Its second element replaces
                ' strErrMsg outright, so any text gathered before this point is not carried on.
                strLclRet = objDAL.FnLONUpdAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsModified, strErrMsg), AllowOverride)
                strErrMsg = strLclRet(1)
                If strLclRet(0) = "-1" Then

                    ' TBLCONTROL is copied into dsGrid only to read IntParam. dsGrid is then
                    ' replaced by the parse of that XML, given the pending-row values and
                    ' serialized in element format for FnUpdActIntParam.
                    dtRenew = ds.Tables("TBLCONTROL").Copy
                    dsGrid.Tables.Add(dtRenew)
                    Strval = dsGrid.Tables("TBLCONTROL").Rows(0).Item("IntParam")
                    dsGrid = objTDll.FnXMLToDS(Strval)


                    For j = 1 To dsUnAuth.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsGrid, dsUnAuth.Tables(0).Columns(j).ToString, dsUnAuth.Tables(0).Rows(0).Item(j))
                    Next
                    Strval = objTDll.FnXMLInEltFrmt(dsGrid)

                    ' The product's interest parameters pass through CallIntParam before
                    ' ITEMDET.IntRateType is read. The same dataset is then sent on as the detail
                    ' XML.
                    strLclRet = objparam.FnGetPrdIntParam(strUnqID, strPrdID, strAcctID)
                    dsConst = objTDll.FnXMLToDS(strLclRet(1))
                    CallIntParam(dsConst)

                    strRateType = dsConst.Tables("ITEMDET").Rows(0).Item("IntRateType")

                    StrIntDetail = objTDll.FnDSToXML(dsConst)

                    ' The account interest parameters are written with flag Y. Only a -1 result
                    ' leads to the rate steps; any other code stays in strLclRet and ends in E002.
                    strLclRet = objparam.FnUpdActIntParam(strUnqID, strBrID, strPrdID, Strval, StrIntDetail, strAcctID, strOPRTN, "Y")
                    If strLclRet(0) = "-1" Then
                        ' Interest detail for the product, currency and DBT as of the sanction
                        ' date comes back as two tables, which are renamed IRHDR and IRDET by
                        ' position.
                        strLclRet = objparam.FnFetchIntDetl(strUnqID, strPrdID, strCandidate, "DBT", strSanctionDt)
                        dsNew = objTDll.FnXMLToDS(strLclRet(1))
                        dsNew.Tables(0).TableName = "IRHDR"
                        dsNew.Tables(1).TableName = "IRDET"
                        dt = dsNew.Tables(0).Copy
                        dsNew.Tables.Remove("IRHDR")

                        ' The header moves into dsIntdt and is marked with the pending-row values,
                        ' Approve=Y, Reject=N, SendToEdit=N and the creator. It is then copied
                        ' back, so dsNew ends with IRDET followed by the marked IRHDR.
                        dsIntdt.Tables.Add(dt)

                        For l = 1 To dsUnAuth.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsIntdt, dsUnAuth.Tables(0).Columns(l).ToString, dsUnAuth.Tables(0).Rows(0).Item(l))
                        Next
                        FnAssignToDS(dsIntdt, "Approve", "Y")
                        FnAssignToDS(dsIntdt, "Reject", "N")
                        FnAssignToDS(dsIntdt, "SendToEdit", "N")

                        FnAssignToDS(dsIntdt, "CrtdBy", strUID)
                        FnAssignToDS(dsIntdt, "CrtdDt", strLogDt)

                        dt = dsIntdt.Tables(0).Copy
                        dsNew.Tables.Add(dt)
                        XMLstr = objTDll.FnDSToXML(dsNew)

                        ' On the LSJL, LSJLS and LSJLB screens the rate comes from the ROI XML in
                        ' TBLCONTROL, which is parsed once for each field. Its EffDate overwrites
                        ' strENWDRate, and XMLstr is not passed on this branch.
                        If strScrID = "LSJL" Or strScrID = "LSJLS" Or strScrID = "LSJLB" Then
                            strENWDRate = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("ROI")).Tables(0).Rows(0).Item("EffDate")
                            Dim dblGrossRate, dblnetRate As Double
                            dblGrossRate = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("ROI")).Tables(0).Rows(0).Item("GrossROI")
                            dblnetRate = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("ROI")).Tables(0).Rows(0).Item("NETROI")
                            strLclRet = objDAL.FnInsIntRateDetl(strUnqID, strBrID, strPrdID, strAcctID, strENWDRate, dblGrossRate, dblnetRate, strLogDt, strUID)
                            ' Cash posting runs only when FnInsIntRateDetl returns -1, and its
                            ' result then carries forward.
                            If strLclRet(0) = "-1" Then
                                strLclRet = ObjAutoRen.FnJLCashPosting(strUnqID, strUID, strBackDated, strBrID, strXml, AllowOverride)
                            End If

                        Else
                            ' Other screens record the rate from XMLstr together with the
                            ' special-rate fields, tenure months and days, and the adjusted
                            ' sanction amount.
                            strLclRet = objparam.FnINSRateDetl(strUnqID, XMLstr, strBrID, strPrdID, strAcctID, strCandidate, strSplRateID, strENWDRate, strIRReasonCode, strRateType, strSanctionDt, "0", i, a, dblAdjAmt, strLogDt, strUID)
                        End If
                    End If


                    ' The address set is built from TBLCONTROL.AddressHdn and the pending-row
                    ' values, then saved with N and A.
                    If strLclRet(0) = "-1" AndAlso dsModified.Tables("LON_tInstEnt").Rows(0).Item("AcctLevelAdd") = "Y" Then
                        FnAssignAddsToDS(dsDraftAdd, "LON", strScrMVal, 1, strAddressHdn, strLogDt, strUID, strOPRTN)
                        For a = 1 To dsUnAuth.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsDraftAdd, dsUnAuth.Tables(0).Columns(a).ToString, dsUnAuth.Tables(0).Rows(0).Item(a))
                        Next
                        strLclRet = objAdds.FuncSetToDB(strUnqID, objTDll.FnXMLInAttrFrmt(dsDraftAdd), "N", "A")
                    End If


                    ' Only the last result written to strLclRet is tested here: the address save
                    ' when AcctLevelAdd is Y and the earlier steps returned -1, otherwise the
                    ' latest interest or posting step.
                    If strLclRet(0) = "-1" Then

                        ' The pending record is removed only after the writes above succeed. A
                        ' failed delete gives E002, and no renewal runs.
                        strLclRet = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strLclRet(0) = "-1" Then
                            ' On renewal screens the new account is updated first, the renewal
                            ' demand is raised on strOldAcctID for LnAmt, and JL posting follows.
                            ' The posting's second element fills the parameter of message P023.
                            If strScrID = "LS11" Or strScrID = "LS14" Or strScrID = "LS15" Then
                                objDAL.FnLON_sUpdOldAcctOnRenul(strUnqID, strBrID, strPrdID, strAcctID, strBusnDt)
                                objDAL.FnLON_sDemandJLRenewal(strUnqID, strBrID, strPrdID, strOldAcctID, strBusnDt, intSancAmt)
                                strApprove = ObjAutoRen.FnJLPosting(strUnqID, strUID, strBusnDt, strBrID, strXml, AllowOverride, intSancAmt)
                                Dim resMsg As String = clsXMLMessage.FnAssgnMsgParam(strApprove(1),
                                                                        objTDll.FNReadResource("P023", strlang, "MSG"))
                                strErrMsg = objXMLMsg.FuncAppendMessage(
                                                            strErrMsg, "P023", "Process",
                                                            resMsg,
                                                            "")
                            Else
                                ' Other screens have no posting, so strApprove is set to -1 to
                                ' reach P003.
                                strApprove(0) = "-1"
                            End If
                            If strApprove(0) = "-1" Then
                                strERRNO = "P003"
                            Else
                                strERRNO = "E002"
                            End If
                        Else
                            strERRNO = "E002"
                        End If
                    Else
                        strERRNO = "E002"
                    End If
                End If
            Else
                ' When the pending lookup does not return 1, codes 2 to 5 each map to a message
                ' and are then reported as -1. Any other code leaves strERRNO unset and returns 0
                ' with no added message.
                If strLclRet(0) = "2" Then
                    strERRNO = "P014"
                    strLclRet(0) = "-1"
                ElseIf strLclRet(0) = "3" Then
                    strERRNO = "P007"
                    strLclRet(0) = "-1"
                ElseIf strLclRet(0) = "4" Then
                    strERRNO = "V040"
                    strLclRet(0) = "-1"
                ElseIf strLclRet(0) = "5" Then
                    strERRNO = "P008"
                    strLclRet(0) = "-1"
                End If
            End If
            ' strERRNO is Nothing when no branch set it. VB compares Nothing as equal to an empty
            ' string, so that case adds no message.
            If strERRNO <> "" Then
                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, strERRNO, strProcess, objTDll.FNReadResource(strERRNO, strlang, "MSG"))
            End If
            If strLclRet(0) = "-1" Then
                'Txn completed successfully
                strRetVal(0) = "-1"
            Else
                strRetVal(0) = "0"
            End If
            ' The reply is ds serialized with the accumulated messages. This is the stored copy
            ' when the pending record was found, otherwise the submitted entry.
            strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            Return strRetVal
        Catch ex As Exception
            Throw
        Finally
            dsModified = Nothing
            dsXml = Nothing
            dsDraftAdd = Nothing
            dsClientXMl = Nothing
            dsGrid = Nothing
            DsNew = Nothing
            dsIntdt = Nothing
            dtStr = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves the submitted entry as a draft under BrID|PrdID|AcctID. An empty
    ''' TBLCONTROLDEF.HDU_PK_ID inserts a new draft; any other value updates that draft.
    ''' </summary>
    Private Function FnSetDraft(ByVal strUnqID As String, _
                                ByVal strXml As String) As String()

        Dim strScreenMVal, HdnID As String
        Dim strLclRet(2) As String
        Dim strClientXml As String
        ' ds is reset before parsing, so the parse starts from a new dataset.
        ds = New DataSet

        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)

            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            ' The client XML is taken right after parsing, before any field is read, so the draft
            ' holds the entry as submitted.
            strClientXml = objTDll.FnDSToXML(ds)
            strScrMVal = ds.Tables("LON_tInstEnt").Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")
            strOprBrID = ds.Tables("LON_tInstEnt").Rows(0).Item("OprBrID")
            HdnID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            If ds.Tables("LON_tInstEnt").Rows(0).Item("MemLName") <> "" Then
                strdisplayFlds = ds.Tables("LON_tInstEnt").Rows(0).Item("MemLName")
            Else
                strdisplayFlds = ""
            End If


            ' The connection and a read-committed transaction are keyed by strUnqID. strTxnFlg Y
            ' marks the transaction as open, so the Finally block rolls back if anything throws
            ' before commit or rollback.
            strConn = objBbkConfig.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            With objDraft
                If HdnID = "" Then
                    strLclRet = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strClientXml, strUID, strLogDt)
                Else
                    strLclRet = .FnUpdateDraft(strUnqID, HdnID, strdisplayFlds, strClientXml, strUID, strLogDt)
                End If
            End With
            ' A result of -1 commits and appends P005; any other result rolls back and appends
            ' P026. Either way, the reply XML replaces the second element.
            If strLclRet(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P005", "Process", objTDll.FNReadResource("P005", strlang, "MSG"))
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P026", "Error", objTDll.FNReadResource("P026", strlang, "MSG"))
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            End If
            Return strLclRet
        Catch ex As Exception
            Throw
        Finally
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            ' The connection is closed on every path, after any pending rollback.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Rejects a pending entry. The pending record is rejected first, then the account master is
    ''' rewritten from the submitted XML and the addresses are saved with Y and strOPRTN.
    ''' </summary>
    Private Function FnReject(ByVal strUnqID As String, _
                              ByVal strXml As String, ByVal AllowOverride As String) As String()

        Dim strScreenMVal As String
        Dim strLclRet(2) As String
        Dim dsAdds As New DataSet

        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)

            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            strOprBrID = ds.Tables("LON_tInstEnt").Rows(0).Item("OprBrID")
            ' The renewal screens queue the new account (TBLCONTROL.NewAccountID), as FnApprove reads it.
            If strScrID = "LS11" Or strScrID = "LS14" Or strScrID = "LS15" Then
                ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID") = ds.Tables("TBLCONTROL").Rows(0).Item("NewAccountID")
            End If
            strScrMVal = ds.Tables("LON_tInstEnt").Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")

            ' A 0 from the pending reject skips both writes and ends in E002. Any other code goes
            ' on to the master update.
            strLclRet = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)

            If strLclRet(0) <> "0" Then
                ' The submitted XML goes to the master as it came, unlike approval, which sends
                ' the modified stored copy.
                strLclRet = objDAL.FnLONUpdAcctMst(strUnqID, strXml, AllowOverride)
                strErrMsg = strLclRet(1)
                If strLclRet(0) = "-1" Then
                    FnAssignAddsToDS(dsAdds, "LON", strScrMVal, 1, ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn"), strLogDt, strUID, strOPRTN)
                    strLclRet = objAdds.FuncSetToDB(strUnqID, objTDll.FnXMLInAttrFrmt(dsAdds), "Y", strOPRTN)
                End If
            End If
            ' On success, the second element is whatever the last write returned. Only a failure
            ' rebuilds it from ds with E002.
            If strLclRet(0) = "-1" Then
                strLclRet(0) = "-1"
            Else
                strLclRet(0) = "0"
                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "E002", "Error", objTDll.FNReadResource("E002", strlang, "MSG"))
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            End If
            Return strLclRet
        Catch ex As Exception
            Throw
        Finally
            dsAdds = Nothing
        End Try
    End Function

End Class
