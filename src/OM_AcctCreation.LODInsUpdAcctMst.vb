' Saves a loan-against-deposit account from screen XML, either creating it (operations NC and GC)
' or modifying it (MC), and returns the updated screen XML with any messages. FnLODInsUpdAcctMst
' parses the request into the shared ds field and stamps audit and approval columns on a trimmed
' copy of it. It rebuilds the per-charge rows and calls the DAL insert or update. On success it
' goes on to write interest parameters, the account-level address and the unauthorized-data
' record. Each step runs only while the status slot arrStr(0) is "-1". FuncGenLienID draws an ID
' from the sequence service, and FnClearTask builds an empty control-state table.
#Region "Imports"

Imports WELNONOFRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_Loans

#End Region

Partial Public Class OM_AcctCreation

#Region "Insert/Update Account Master"
    ''' <summary>
    ''' Returns a three-slot array: slot 0 is "-1" when every step succeeded and "0" otherwise, and
    ''' slot 1 is the serialized ds with the accumulated strErrMsg messages. ds, strBrID, strPrdID,
    ''' strOPRTN, strLogDt, strUID and the other str fields are not declared here, so they are class
    ''' state that the parsing step fills and later steps read.
    ''' </summary>
    Private Function FnLODInsUpdAcctMst(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As Boolean) As String()

        Dim strDate As String
        Dim flGrossROI, flNETROI As Double
        Dim drRow As DataRow
        Dim dsdraftappr As New DataSet
        Dim dsdraftmod As New DataSet
        Dim dsadd As New DataSet
        Dim ds_add As New DataSet
        Dim ds_Check As New DataSet
        Dim dsparam1 As New DataSet
        Dim dtROIdetl As New DataTable
        Dim rowcount As Integer
        Dim strAdd As String
        Dim strChargeID As String
        Dim arrstrChargeID() As String
        Dim arrStr(2) As String
        Dim strAppr(2) As String
        Dim strRtn(2) As String
        Dim strIntParamapply As String
        Dim strRes As String
        Dim strPrmID As String

        Try
            ' Parses the incoming XML into the ds field; parse messages go into strErrMsg and
            ' carry through to the returned XML.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
            strBrID = ds.Tables("LON_tInstEnt").Rows(0)("BrID")
            strPrdID = ds.Tables("LON_tInstEnt").Rows(0)("PrdID")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBusnDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' Builds the screen key as BrID|PrdID|AcctID, e.g. branch 01, product LN and account
            ' 123 give "01|LN|123"; it is later used as the address owner key.
            strScrMVal = ds.Tables("LON_tInstEnt").Rows(0)("BrID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("PrdID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
            'Get Screen Key Field
            strKeyID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Requested before branching on the operation, so a modify call also draws a new
            ' sequence value and passes it to the DAL.
            strPrmID = FuncGenLienID(strUnqID, "LienID")
            Select Case strOPRTN
                Case "NC", "GC"

                    ''Auto Creation of Account
                    strPurpose = objDAL.FunGetAutoGenPurp(strUnqID, strPrdID)
                    ds_add = objTDll.FnXMLToDS(strPurpose(1), "")
                    ' Despite its name, strDate holds the account ID that FuncGenCodeChk returns
                    ' for the product's auto-generation purpose; from here on it is used as the
                    ' account key for interest parameter calls.
                    strDate = (FuncGenCodeChk(strUnqID, ds.Tables("LON_tInstEnt").Rows(0)("AcctID"), _
                                              ds_add.Tables(0).Rows(0)("AutoGenPurp"), strBrID))

                    ' When the generated ID differs from the screen's, the row is overwritten, the
                    ' screen key is rebuilt with the new ID and a P010 process message naming the
                    ' AcctID caption and the new value is appended.
                    If ds.Tables("LON_tInstEnt").Rows(0)("AcctID") <> strDate Then
                        ds.Tables("LON_tInstEnt").Rows(0)("AcctID") = strDate
                        strScrMVal = ds.Tables("LON_tInstEnt").Rows(0)("BrID") + "|"
                        strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("PrdID") + "|"
                        strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
                        _ScrXmlCaption = ScrXmlCaption
                        StrtblNm = "LON_tInstEnt"
                        StrFldNm = "AcctID"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        StrMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P010", "Process", StrMsgParam & " : " & strDate, "")
                        arrStr(1) = strErrMsg
                        strRtn(0) = "0"

                    End If

            End Select
            'Copy the Dataset to save the screen Data
            dsdraftappr = ds.Copy()
            dsdraftappr.Tables.Remove("TBLOMTASK")
            dsdraftappr.Tables.Remove("SAM_tAddDetl")
            ' The original charges table is removed so that a rebuilt one with the same name can
            ' be added later; adding a second table named LON_tAcctCharges would throw.
            dsdraftappr.Tables.Remove("LON_tAcctCharges")
            'do not pass Ctrl Dataset as this is no required in the Dalayer,it only hold Dralt Data,Master Data
            dsdraftmod = ds.Copy()
            dsdraftmod.Tables.Remove("LON_tInstEnt")
            dsdraftmod.Tables.Remove("TBLCONTROL")
            dsdraftmod.Tables.Remove("TBLCONTROLDEF")
            dsdraftmod.Tables.Remove("LON_tAcctCharges")
            dsdraftmod.Tables.Remove("SAM_tLienRefDet")
            dsdraftmod.Tables.Remove("DEP_tDepAcctMst")
            Select Case strOPRTN
                Case "NC", "GC"
                    ' A first slot of "0" is treated as no approval being needed, so the record is
                    ' stamped as auto-approved; otherwise it is marked as awaiting approval and
                    ' sent to edit.
                    strAppr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    If strAppr(0) = "0" Then
                        FnAssignToDS(dsdraftappr, "LSTAPPRVDBY", "Auto")
                        FnAssignToDS(dsdraftappr, "LSTAPPRVDDT", strLogDt)
                        FnAssignToDS(dsdraftappr, "APPROVE", "Y")
                        FnAssignToDS(dsdraftappr, "REJECT", "N")
                        FnAssignToDS(dsdraftappr, "SENDTOEDIT", "N")
                    Else
                        FnAssignToDS(dsdraftappr, "LSTAPPRVDBY", "")
                        FnAssignToDS(dsdraftappr, "LSTAPPRVDDT", "")
                        FnAssignToDS(dsdraftappr, "APPROVE", "N")
                        FnAssignToDS(dsdraftappr, "REJECT", "")
                        FnAssignToDS(dsdraftappr, "SENDTOEDIT", "Y")
                    End If
                    FnAssignToDS(dsdraftappr, "CRTDBY", strUID)
                    FnAssignToDS(dsdraftappr, "CRTDDT", strLogDt)
                    'Table Control Dataset Assignment 
                    Strds = dsdraftappr.Tables("TBLCONTROL").Rows(0)("LODGrid_GrdXml")
                    'Create Dataset Object
                    dsObj = New DataSet
                    dsObj = objTDll.FnXMLToDS(Strds, "")

                    If strAppr(0) = "0" Then
                        FnAssignToDS(dsObj, "LSTAPPRVDBY", "Auto")
                        FnAssignToDS(dsObj, "LSTAPPRVDDT", strLogDt)
                        FnAssignToDS(dsObj, "APPROVE", "Y")
                        FnAssignToDS(dsObj, "REJECT", "N")
                        FnAssignToDS(dsObj, "SENDTOEDIT", "N")
                        FnAssignToDS(dsObj, "CRTDBY", strUID)
                        FnAssignToDS(dsObj, "CRTDDT", strLogDt)
                    Else
                        FnAssignToDS(dsObj, "LSTAPPRVDBY", "")
                        FnAssignToDS(dsObj, "LSTAPPRVDDT", "")
                        FnAssignToDS(dsObj, "APPROVE", "N")
                        FnAssignToDS(dsObj, "REJECT", "")
                        FnAssignToDS(dsObj, "SENDTOEDIT", "Y")
                        FnAssignToDS(dsObj, "CRTDBY", strUID)
                        FnAssignToDS(dsObj, "CRTDDT", strLogDt)
                    End If
                    FnAssignToDS(dsObj, "LienMrkDt", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt"))
                    dsdraftappr.Tables("TBLCONTROL").Rows(0)("LODGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsObj)
                    ' ChargeID arrives as one pipe-joined string in the first row, e.g. "C1|C2"
                    ' splits into two IDs and produces two rows in the rebuilt table.
                    strChargeID = ds.Tables("LON_tAcctCharges").Rows(0)("ChargeID")
                    arrstrChargeID = Split(strChargeID, "|")
                    With dtROIdetl.Columns
                        .Add("ChargeID", Type.GetType("System.String"))
                        .Add("LSTAPPRVDBY", Type.GetType("System.String"))
                        .Add("LSTAPPRVDDT", Type.GetType("System.String"))
                        .Add("APPROVE", Type.GetType("System.String"))
                        .Add("REJECT", Type.GetType("System.String"))
                        .Add("SENDTOEDIT", Type.GetType("System.String"))
                        .Add("CRTDBY", Type.GetType("System.String"))
                        .Add("CRTDDT", Type.GetType("System.String"))
                    End With
                    For rowcount = 0 To arrstrChargeID.Length - 1
                        drRow = dtROIdetl.NewRow()
                        dtROIdetl.Rows.Add(drRow)
                        ' Rows are addressed by rowcount, which matches the index of the row just
                        ' added because the table starts empty.
                        With dtROIdetl.Rows(rowcount)
                            .Item("ChargeID") = arrstrChargeID(rowcount)
                            If strAppr(0) = "0" Then
                                .Item("LSTAPPRVDBY") = "Auto"
                                .Item("LSTAPPRVDDT") = strLogDt
                                .Item("APPROVE") = "Y"
                                .Item("REJECT") = "N"
                                .Item("SENDTOEDIT") = "N"
                                .Item("CRTDBY") = strUID
                                .Item("CRTDDT") = strLogDt

                            Else
                                .Item("LSTAPPRVDBY") = ""
                                .Item("LSTAPPRVDDT") = ""
                                .Item("APPROVE") = "N"
                                .Item("REJECT") = ""
                                .Item("SENDTOEDIT") = "Y"
                                .Item("CRTDBY") = strUID
                                .Item("CRTDDT") = strLogDt
                            End If
                        End With
                    Next
                    dtROIdetl.TableName = "LON_tAcctCharges"
                    dsdraftappr.Tables.Add(dtROIdetl)
                    'Call Insert Account Master Method
                    arrStr = objDAL.FnLONInsAcctMst(strUnqID, _
                    objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraftappr, strErrMsg), AllowOverride, strPrmID)
                    ' The DAL returns status in slot 0, its messages in slot 1 and, in slot 2, a
                    ' value that is passed to the address save further down.
                    strErrMsg = arrStr(1)
                    strAdd = arrStr(2)
                    If arrStr(0) = "-1" Then
                        'Copy Ctrl DataTable from Actual Dataset for Interest Parameter
                        dt = ds.Tables("TBLCONTROL").Copy()
                        dsparam.Tables.Add(dt)
                        strparam = dsparam.Tables("TBLCONTROL").Rows(0)("IntParam")
                        If strparam <> "" Then
                            ' dsparam is replaced by the dataset parsed from the IntParam XML, so
                            ' the TBLCONTROL table added above is only used to read that string.
                            dsparam = objTDll.FnXMLToDS(strparam, "")
                            If strAppr(0) = "0" Then
                                FnAssignToDS(dsparam, "LstApprvdBy", "Auto")
                                FnAssignToDS(dsparam, "LstApprvdDt", strLogDt)
                                FnAssignToDS(dsparam, "Approve", "Y")
                                FnAssignToDS(dsparam, "Reject", "N")
                                FnAssignToDS(dsparam, "SendToEdit", "N")
                                FnAssignToDS(dsparam, "CrtdBy", strUID)
                                FnAssignToDS(dsparam, "CrtdDt", strLogDt)
                            Else
                                FnAssignToDS(dsparam, "LstApprvdBy", "")
                                FnAssignToDS(dsparam, "LstApprvdDt", "")
                                FnAssignToDS(dsparam, "Approve", "N")
                                FnAssignToDS(dsparam, "Reject", "")
                                FnAssignToDS(dsparam, "SendToEdit", "Y")
                                FnAssignToDS(dsparam, "CrtdBy", strUID)
                                FnAssignToDS(dsparam, "CrtdDt", strLogDt)
                            End If
                            CallIntParam(dsparam)
                            strparam = objTDll.FnXMLInEltFrmt(dsparam)
                            'Getting the Parameter XMl into Dataset
                            arrStr = objparam.FnGetPrdIntParam(strUnqID, strPrdID, strDate, "")
                            'Copy the XML string into Dataset
                            ds_Check = objTDll.FnXMLToDS(arrStr(1), "")
                            'Assign Schema to Dataset
                            CallIntParam(ds_Check)
                            strIntParamapply = objTDll.FnDSToXML(ds_Check)
                            'In New Condition or copy condition
                            If strAppr(0) = "0" Then
                                ' Only the auto-approved path records the account's rate detail;
                                ' the rate is read from the ROI XML that FnROIForLOD places in
                                ' TBLCONTROL of the refreshed ds.
                                arrStr = objparam.FnInsActIntParam(strUnqID, strBrID, strPrdID, _
                                                                   strparam, strIntParamapply, strDate, "Y")
                                If arrStr(0) = "-1" Then
                                    ds = FnROIForLOD(strUnqID, strOPRTN, ds)
                                    strRes = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("ROI"), "").Tables(0).Rows(0)("EffDate")
                                    flGrossROI = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("ROI"), "").Tables(0).Rows(0)("GrossROI")
                                    flNETROI = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("ROI"), "").Tables(0).Rows(0)("NETROI")
                                    arrStr = objDAL.FnInsIntRateDetl(strUnqID, strBrID, strPrdID, strDate, strRes, flGrossROI, flNETROI, strBusnDt, strUID)
                                End If
                            Else
                                arrStr = objparam.FnInsActIntParam(strUnqID, strBrID, strPrdID, _
                                                            strparam, strIntParamapply, strDate, "N")
                            End If

                            ' On success, slot 1 is set back to the accumulated messages; on
                            ' failure, the returned message replaces them.
                            If arrStr(0) = "-1" Then arrStr(1) = strErrMsg Else strErrMsg = arrStr(1)
                        End If
                    End If
                    'Delete Temporary Draft
                    If strOPRTN = "GC" And arrStr(0) = "-1" Then
                        arrStr = objDraft.FnDeleteDraft(strUnqID, strKeyID)
                        If arrStr(0) = "0" Then
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        Else
                            arrStr(1) = strErrMsg
                        End If
                    End If
                Case "MC"
                    'For Modify Condition,Get Accout ID from the Screen xml
                    strDate = ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
                    FnAssignToDS(dsdraftappr, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsdraftappr, "LSTMODBY", strUID)
                    Strds = dsdraftappr.Tables("TBLCONTROL").Rows(0)("LODGrid_GrdXml")
                    'Create Dataset Object
                    dsObj = New DataSet
                    dsObj = objTDll.FnXMLToDS(Strds, "")
                    ' Modified grid data is always flagged SENDTOEDIT "Y", whatever the approval
                    ' setting.
                    FnAssignToDS(dsObj, "SENDTOEDIT", "Y")
                    FnAssignToDS(dsObj, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsObj, "LSTMODBY", strUID)
                    dsdraftappr.Tables("TBLCONTROL").Rows(0)("LODGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsObj)
                    strChargeID = ds.Tables("LON_tAcctCharges").Rows(0)("ChargeID")
                    arrstrChargeID = Split(strChargeID, "|")

                    ' In modify mode the charge rows carry the charge ID and the
                    ' modification audit columns, one row per charge ID.
                    With dtROIdetl.Columns
                        .Add("ChargeID", Type.GetType("System.String"))
                        .Add("LSTMODDT", Type.GetType("System.String"))
                        .Add("LSTMODBY", Type.GetType("System.String"))
                    End With

                    For rowcount = 0 To arrstrChargeID.Length - 1
                        drRow = dtROIdetl.NewRow()
                        dtROIdetl.Rows.Add(drRow)
                        With dtROIdetl.Rows(rowcount)
                            .Item("ChargeID") = arrstrChargeID(rowcount)
                            If strAppr(0) = "0" Then
                                .Item("LSTMODDT") = strLogDt
                                .Item("LSTMODBY") = "Auto"
                            Else
                                .Item("LSTMODDT") = strLogDt
                                .Item("LSTMODBY") = strUID
                            End If
                        End With
                    Next
                    dtROIdetl.TableName = "LON_tAcctCharges"
                    dsdraftappr.Tables.Add(dtROIdetl)
                    'Modify for Account Modify
                    arrStr = objDAL.FnLONUpdAcctMst(strUnqID, _
                                               objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraftappr, strErrMsg), AllowOverride, strPrmID)
                    strErrMsg = arrStr(1)
                    strAdd = arrStr(2)

                    If arrStr(0) = "-1" Then
                        'Copy Ctrl DataTable from Actual Dataset for Interest Parameter
                        dt = ds.Tables("TBLCONTROL").Copy()
                        dsparam.Tables.Add(dt)
                        ' Unlike the insert path, IntParam is parsed without checking for an empty
                        ' string first.
                        strparam = dsparam.Tables("TBLCONTROL").Rows(0)("IntParam")
                        dsparam = objTDll.FnXMLToDS(strparam, "")
                        If strAppr(0) = "0" Then
                            FnAssignToDS(dsparam, "LSTMODDT", strLogDt)
                            FnAssignToDS(dsparam, "LSTMODBY", "Auto")
                        Else
                            FnAssignToDS(dsparam, "LSTMODDT", strLogDt)
                            FnAssignToDS(dsparam, "LSTMODBY", strUID)
                        End If
                        CallIntParam(dsparam)
                        strparam = objTDll.FnXMLInEltFrmt(dsparam)
                        'Getting the Parameter XMl into Dataset
                        arrStr = objparam.FnGetPrdIntParam(strUnqID, strPrdID, strDate, "")
                        'Copy the XML string into Dataset
                        ds_Check = objTDll.FnXMLToDS(arrStr(1), "")
                        'Assign Schema to Dt
                        CallIntParam(ds_Check)
                        strIntParamapply = objTDll.FnDSToXML(ds_Check)
                        ' Calls the update with fixed flags "M" and "N" instead of an
                        ' approval-dependent flag.
                        arrStr = objparam.FnUpdActIntParam(strUnqID, strBrID, strPrdID, _
                                                           strparam, strIntParamapply, strDate, "M", "N")
                        If arrStr(0) = "-1" Then arrStr(1) = strErrMsg Else strErrMsg = arrStr(1)
                    End If 'Modify for param
            End Select
            If arrStr(0) = "-1" Then
                'Insert Address In case AcctLevelAdd=Y 
                If dsdraftappr.Tables("LON_tInstEnt").Rows(0)("AcctLevelAdd") = "Y" Then
                    If dsdraftappr.Tables("TBLCONTROL").Rows(0)("AddressHdn") <> "" Then
                        FnAssignAddsToDS(dsadd, "LON", strScrMVal, 1, dsdraftappr.Tables("TBLCONTROL").Rows(0)("AddressHdn"), strLogDt, strUID, strOPRTN, "")
                        ' The full address set is copied before modify-mode pruning, so the screen
                        ' gets every row back while the database call gets only the rows kept.
                        ds_Check = dsadd.Copy()
                        If strOPRTN = "MC" Then
                            Dim rwcnt As Integer
                            ' Rows are removed from the end backwards so that RemoveAt does not
                            ' shift rows not yet visited; with rows 0 to 3 and row 2 marked "U",
                            ' removing it leaves indexes 1 and 0 unchanged for the next passes.
                            For rwcnt = dsadd.Tables("ITEMDET").Rows.Count - 1 To 0 Step -1
                                If dsadd.Tables("ITEMDET").Rows(rwcnt)("Status") = "U" Then
                                    dsadd.Tables("ITEMDET").Rows.RemoveAt(rwcnt)
                                End If
                            Next
                        End If
                        ' strAdd is the third slot returned by the account insert or update call
                        ' and is passed to the address save.
                        arrStr = objAdds.FuncSetToDB(strUnqID, objTDll.FnXMLInAttrFrmt(dsadd), strAdd, "")
                        ds.Tables("SAM_tAddDetl").Rows(0)("Address") = objTDll.FnXMLInAttrFrmt(ds_Check)
                        ds.Tables("TBLCONTROL").Rows(0)("AddressHdn") = objTDll.FnXMLInAttrFrmt(ds_Check)
                        If arrStr(0) = "0" Then
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "E002", "Error", objTDll.FNReadResource("E002", strlang, "MSG"), "")
                        End If
                    End If
                End If
            End If
            ' A "-1" from FnChkApprv means approval is required, so the full ds is stored as
            ' unauthorized data; any other answer is turned into "-1" so that no-approval cases
            ' still report success.
            If arrStr(0) = "-1" Then
                'Call The UnAuthorized Data 
                arrStr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If arrStr(0) = "-1" Then
                    arrStr = FnSetUnAuthorize(objTDll.FnDSToXML(ds), strUnqID, strOPRTN, strLogDt, strUID)
                    If arrStr(0) = "0" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "E002", "Error", objTDll.FNReadResource("E002", strlang, "MSG"), "")
                    End If
                Else
                    arrStr(0) = "-1"
                End If
            End If
            ' Maps the final step status to the caller: every earlier failure leaves arrStr(0)
            ' other than "-1" and later blocks are skipped, so slot 0 becomes "0".
            If arrStr(0) = "-1" Then
                strRtn(0) = "-1"
            Else
                strRtn(0) = "0"

            End If
            ' ds is serialized after the address and any generated account ID have been written
            ' back, so the caller sees those changes.
            strRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            Return strRtn

        Catch Ex As Exception
            ' Rethrows without wrapping, keeping the original stack trace; the Finally block still
            ' clears the local dataset references.
            Throw

        Finally
            ds_add = Nothing
            dsdraftappr = Nothing
            dsadd = Nothing
            dsdraftmod = Nothing
            ds_Check = Nothing
            dsparam1 = Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Draws the next sequence value for the given purpose, passes it back through SetNextValue and
    ''' returns the Value field from that reply. If the first reply has no table or no rows, nothing
    ''' is assigned and the function returns Nothing, the default for String.
    ''' </summary>
    Public Function FuncGenLienID(ByVal strunqid As String, ByVal strPurpose As String) As String
        Try
            Dim strCode As String
            Dim ds_CYCDTLS As New DataSet
            Dim ds_CYCDTLsget As New DataSet
            With objseq
                ds_CYCDTLS = objTDll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, ""), "")
                If ds_CYCDTLS.Tables.Count > 0 Then
                    If ds_CYCDTLS.Tables(0).Rows.Count > 0 Then
                        strCode = ds_CYCDTLS.Tables(0).Rows(0)("Value")
                        ds_CYCDTLsget = objTDll.FnXMLToDS(.SetNextValue(strunqid, strCode, strPurpose, "", ""), "")
                        FuncGenLienID = ds_CYCDTLsget.Tables(0).Rows(0)("Value")
                        ' Exits right after the result is assigned; a missing table in the
                        ' SetNextValue reply throws instead of returning.
                        Exit Function
                    End If
                End If
            End With
        Catch Ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty TBLOMTASK table with columns for per-control state (enable, visibility,
    ''' read-only, row hiding, clearing and focus), to be filled with one row per control ID.
    ''' </summary>
    Private Function FnClearTask() As DataTable
        Try
            Dim dt As New DataTable
            With dt.Columns
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With
            dt.TableName = "TBLOMTASK"
            Return dt
        Catch
            Throw
        End Try
    End Function

End Class
