' Saves a loan account record from an XML screen payload, creating it when strOPRTN is NC or GC
' and modifying it when it is MC. The payload is parsed into the shared ds, split into a dataset
' for the account-master call, stamped with approval or modification fields, and sent through
' objDAL. When that call returns "-1", the flow goes on to interest parameters, account-level
' addresses, draft deletion for GC, and the unauthorized-record step. Each later step runs only
' while rParams(0) is still "-1", so that value acts as the success flag. Fields such as strOPRTN,
' strUID, strLogDt and strMnuID must be set before the call, and ds, strErrMsg and dsparam are
' overwritten as shared state.
Imports System.Xml
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTSQLExceptionHandler
Imports WELNONOFRW.FRW.TTSysException
Imports DAL_Reports
Imports DAL_BRS


Partial Public Class OM_AcctCreation

    ''' <summary>
    ''' Returns a two-part result. Element 0 is "-1" when the whole chain succeeded and "0"
    ''' otherwise. Element 1 is ds re-serialized together with the accumulated messages.
    ''' AllowOverride is passed unchanged to the insert or update call.
    ''' </summary>
    Private Function FnSECLnInsUpdAcctMst(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As Boolean) As String()

        Dim rValue(2) As String
        Dim rParam(2) As String
        Dim rParams(3) As String
        Dim strAcctID As String
        Dim strRetAcctID As String
        Dim dsTemp As New DataSet
        Dim dsinstEnt As New DataSet
        Dim dsAcctChrgs As New DataSet
        Dim dsTblOMTask As New DataSet
        Dim dsIntDetl As New DataSet
        Dim dsChargeDef As New DataSet
        Dim dsAddDetl As New DataSet
        Dim dtAcctCharges As New DataTable
        Dim dr As DataRow
        Dim j As Integer
        Dim strValue As String
        Dim strArrValue() As String
        Try
            ' Fills the shared ds from strXml. Later reads assume that LON_tInstEnt, TBLCONTROL,
            ' TBLCONTROLDEF and LON_tAcctCharges exist with at least one row, and that TBLOMTASK
            ' and SAM_tAddDetl exist for the removals below.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
            '***** Getting values for sending to the function calls
            strBrID = ds.Tables("LON_tInstEnt").Rows(0).Item("BrID")
            strPrdID = ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' strScrMVal joins branch, product and account ID with pipes, e.g. "01|LN|1234". It
            ' keys the address rows written later, so it must be rebuilt whenever AcctID changes.
            strScrMVal = ds.Tables("LON_tInstEnt").Rows(0).Item("BrID") & "|"
            strScrMVal = strScrMVal & ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID") & "|"
            strScrMVal = strScrMVal & ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")
            ' strKeyID is the draft key that the GC path passes to FnDeleteDraft.
            strKeyID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            '***** Code to auto genenrate the AcctID

            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                ' strPurpose(1) holds XML whose first row supplies AutoGenPurp. FuncGenCodeChk
                ' uses that value, the entered AcctID and the branch to produce the account ID.
                strPurpose = objDAL.FunGetAutoGenPurp(strUnqID, strPrdID)
                dsChargeDef = objTDll.FnXMLToDS(strPurpose(1), "")

                strAcctID = FuncGenCodeChk(strUnqID, ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID"), dsChargeDef.Tables(0).Rows(0).Item("AutoGenPurp"), strBrID)

                ' When the generated ID differs from the entered one, it replaces the entered ID
                ' in ds. Both the saved record and the returned XML then carry the new ID, and a
                ' P010 message reports it.
                If ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID") <> strAcctID Then
                    ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID") = strAcctID
                    strScrMVal = ds.Tables("LON_tInstEnt").Rows(0).Item("BrID") & "|"
                    strScrMVal = strScrMVal & ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID") & "|"
                    strScrMVal = strScrMVal & ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")

                    _ScrXmlCaption = ScrXmlCaption
                    StrtblNm = "LON_tInstEnt"
                    StrFldNm = "AcctID"
                    ' The message parameter is the AcctID field caption read from the screen
                    ' caption XML, merged into the P010 resource text for the user's language.
                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P010", "Process", StrMsgParam & " : " & strAcctID, "")

                    rParams(1) = strErrMsg
                    rValue(0) = "0"
                End If
            End If
            '***** Copying the original dataset to two different dataset to speed up the insert operation
            dsinstEnt = ds.Copy
            dsinstEnt.Tables.Remove("TBLOMTASK")
            dsinstEnt.Tables.Remove("SAM_tAddDetl")
            dsinstEnt.Tables.Remove("LON_tAcctCharges")

            dsAcctChrgs = ds.Copy
            dsAcctChrgs.Tables.Remove("LON_tInstEnt")
            dsAcctChrgs.Tables.Remove("TBLCONTROL")
            dsAcctChrgs.Tables.Remove("TBLCONTROLDEF")
            dsAcctChrgs.Tables.Remove("LON_tAcctCharges")

            '*****  Writing the code to insert or update the data into the table LON_tInstEnt    
            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                ' A rParam(0) of "0" from the approval check means the record is auto-approved, so
                ' approval stamps are filled at once. Otherwise the record is flagged for editing
                ' and left unapproved. The same rParam also decides the charge rows and interest
                ' stamps below.
                rParam = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If rParam(0) = "0" Then
                    FnAssignToDS(dsinstEnt, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsinstEnt, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(dsinstEnt, "APPROVE", "Y")
                    FnAssignToDS(dsinstEnt, "REJECT", "N")
                    FnAssignToDS(dsinstEnt, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(dsinstEnt, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsinstEnt, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsinstEnt, "APPROVE", "N")
                    FnAssignToDS(dsinstEnt, "REJECT", "")
                    FnAssignToDS(dsinstEnt, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsinstEnt, "CRTDBY", strUID)
                FnAssignToDS(dsinstEnt, "CRTDDT", strLogDt)

                ' ChargeID arrives as one pipe-separated string in the first charges row. For
                ' example, "C1|C2|C3" becomes three rows in dtAcctCharges, each stamped like the
                ' header.
                strValue = ds.Tables("LON_tAcctCharges").Rows(0).Item("ChargeID")
                strArrValue = Split(strValue, "|")

                With dtAcctCharges.Columns
                    .Add("ChargeID", System.Type.GetType("System.String"))
                    .Add("LSTAPPRVDBY", System.Type.GetType("System.String"))
                    .Add("LSTAPPRVDDT", System.Type.GetType("System.String"))
                    .Add("APPROVE", System.Type.GetType("System.String"))
                    .Add("REJECT", System.Type.GetType("System.String"))
                    .Add("SENDTOEDIT", System.Type.GetType("System.String"))
                    .Add("CRTDBY", System.Type.GetType("System.String"))
                    .Add("CRTDDT", System.Type.GetType("System.String"))

                End With

                For j = 0 To strArrValue.Length - 1
                    dr = dtAcctCharges.NewRow
                    dtAcctCharges.Rows.Add(dr)
                    ' Row j is the one just added, because the table starts empty and gains one
                    ' row per pass.
                    With dtAcctCharges.Rows(j)
                        .Item("ChargeID") = strArrValue(j)
                        If rParam(0) = "0" Then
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
                dtAcctCharges.TableName = "LON_tAcctCharges"

                dsinstEnt.Tables.Add(dtAcctCharges)

                ' The dataset is serialized with the entity variables and sent for insert. rParams
                ' returns the status, the message XML and the account ID that was stored, and that
                ' ID is used later for the address rows.
                rParams = objDAL.FnLONInsAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsinstEnt, strErrMsg), AllowOverride, "")
                strErrMsg = rParams(1)
                strRetAcctID = rParams(2)
                If rParams(0) = "-1" Then
                    dt = ds.Tables("TBLCONTROL").Copy
                    dsparam.Tables.Add(dt)
                    ' TBLCONTROL.IntParam holds the account's interest parameters as XML. Parsing
                    ' it replaces dsparam, so the stamps below land on the interest rows, not on
                    ' the control table.
                    strparam = dsparam.Tables("TBLCONTROL").Rows(0).Item("IntParam")
                    dsparam = objTDll.FnXMLToDS(strparam, "")

                    If rParam(0) = "0" Then
                        FnAssignToDS(dsparam, "LstApprvdBy", "Auto")
                        FnAssignToDS(dsparam, "LstApprvdDt", strLogDt)
                        FnAssignToDS(dsparam, "Approve", "Y")
                        FnAssignToDS(dsparam, "Reject", "N")
                        FnAssignToDS(dsparam, "SendToEdit", "N")

                        ''---added on 17/08/2006 for crtdby and crtddt
                        FnAssignToDS(dsparam, "CrtdBy", strUID)
                        FnAssignToDS(dsparam, "CrtdDt", strLogDt)
                        ''---upto here
                    Else
                        FnAssignToDS(dsparam, "LstApprvdBy", "")
                        FnAssignToDS(dsparam, "LstApprvdDt", "")
                        FnAssignToDS(dsparam, "Approve", "N")
                        FnAssignToDS(dsparam, "Reject", "")
                        FnAssignToDS(dsparam, "SendToEdit", "Y")

                        ''---added on 17/08/2006 for crtdby and crtddt
                        FnAssignToDS(dsparam, "CrtdBy", strUID)
                        FnAssignToDS(dsparam, "CrtdDt", strLogDt)
                        ''---upto here
                    End If

                    '***** Inserting or Updating data into the INT table

                    'Adding the code to insert the data into the INT tables

                    CallIntParam(dsparam)

                    ' The stamped account-level parameters are serialized and sent together with
                    ' the product's default interest parameters. Both sets pass through
                    ' CallIntParam first.
                    strparam = objTDll.FnXMLInEltFrmt(dsparam)
                    rParams = objparam.FnGetPrdIntParam(strUnqID, strPrdID, strAcctID, "")

                    ''Now build an XML string

                    DSINT = objTDll.FnXMLToDS(rParams(1), "")

                    ''Adding the code to insert the data into the INT tables

                    CallIntParam(DSINT)
                    '******************************************

                    strXml = objTDll.FnDSToXML(DSINT)
                    ' The last argument tells the interest insert whether the rows are already
                    ' approved, mirroring the earlier approval check.
                    If rParam(0) = "0" Then
                        rParams = objparam.FnInsActIntParam(strUnqID, strBrID, strPrdID, strparam, strXml, strAcctID, "Y")
                    Else
                        rParams = objparam.FnInsActIntParam(strUnqID, strBrID, strPrdID, strparam, strXml, strAcctID, "N")
                    End If
                    ' On failure the interest message becomes the user message; on success the
                    ' insert message is kept.
                    If rParams(0) <> "-1" Then strErrMsg = rParams(1)

                End If
                ' GC saves from a draft, so after a successful save the draft keyed by strKeyID is
                ' deleted. The delete result replaces rParams, so a "0" from it appends V017 and
                ' stops the address and authorization steps.
                If strOPRTN = "GC" And rParams(0) = "-1" Then
                    rParams = objDraft.FnDeleteDraft(strUnqID, strKeyID)
                    If rParams(0) = "0" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                    Else
                        rParams(1) = strErrMsg
                    End If
                End If
            ElseIf strOPRTN = "MC" Then
                ' Modify keeps the entered AcctID and runs no ID generation. Only modification
                ' stamps are set on the header and the charge rows.
                strAcctID = ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")

                FnAssignToDS(dsinstEnt, "LSTMODDT", strLogDt)
                FnAssignToDS(dsinstEnt, "LSTMODBY", strUID)

                strValue = ds.Tables("LON_tAcctCharges").Rows(0).Item("ChargeID")
                strArrValue = Split(strValue, "|")
                With dtAcctCharges.Columns
                    ' In modify mode the charge rows carry the ChargeID and the modification
                    ' stamps.
                    .Add("ChargeID", System.Type.GetType("System.String"))
                    .Add("LSTMODDT", System.Type.GetType("System.String"))
                    .Add("LSTMODBY", System.Type.GetType("System.String"))
                End With

                For j = 0 To strArrValue.Length - 1
                    dr = dtAcctCharges.NewRow
                    dtAcctCharges.Rows.Add(dr)
                    With dtAcctCharges.Rows(j)
                        .Item("ChargeID") = strArrValue(j)
                        If rParam(0) = "0" Then
                            .Item("LSTMODDT") = strLogDt
                            .Item("LSTMODBY") = "Auto"
                        Else
                            .Item("LSTMODDT") = strLogDt
                            .Item("LSTMODBY") = strUID
                        End If

                    End With
                Next
                dtAcctCharges.TableName = "LON_tAcctCharges"

                dsinstEnt.Tables.Add(dtAcctCharges)

                ' Uses the same serialization as the insert path, sent to the update call, and
                ' strRetAcctID again comes from its result.
                rParams = objDAL.FnLONUpdAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsinstEnt, strErrMsg), AllowOverride, "")
                strErrMsg = rParams(1)
                strRetAcctID = rParams(2)
                If rParams(0) = "-1" Then
                    dt = ds.Tables("TBLCONTROL").Copy
                    dsparam.Tables.Add(dt)
                    strparam = dsparam.Tables("TBLCONTROL").Rows(0).Item("IntParam")
                    dsparam = objTDll.FnXMLToDS(strparam, "")

                    If rParam(0) = "0" Then
                        FnAssignToDS(dsparam, "LSTMODDT", strLogDt)
                        FnAssignToDS(dsparam, "LSTMODBY", "Auto")
                    Else
                        FnAssignToDS(dsparam, "LSTMODDT", strLogDt)
                        FnAssignToDS(dsparam, "LSTMODBY", strUID)
                    End If

                    CallIntParam(dsparam)

                    strparam = objTDll.FnXMLInEltFrmt(dsparam)
                    rParams = objparam.FnGetPrdIntParam(strUnqID, strPrdID, strAcctID, "")

                    ''Now build an XML string

                    DSINT = objTDll.FnXMLToDS(rParams(1), "")

                    ''Adding the code to insert the data into the INT tables

                    CallIntParam(DSINT)

                    '******************************************

                    strXml = objTDll.FnDSToXML(DSINT)

                    ' Account interest parameters are updated with mode "M" and approval flag "N".
                    rParams = objparam.FnUpdActIntParam(strUnqID, strBrID, strPrdID, strparam, strXml, strAcctID, "M", "N")
                    ' On success the update message is put back into rParams(1); on failure the
                    ' interest message becomes the user message.
                    If rParams(0) = "-1" Then
                        rParams(1) = strErrMsg
                    Else
                        strErrMsg = rParams(1)
                    End If

                End If

            End If

            If rParams(0) = "-1" Then
                ' Address rows are saved only when the account carries its own address and the
                ' hidden address field is non-empty.
                If dsinstEnt.Tables("LON_tInstEnt").Rows(0).Item("AcctLevelAdd") = "Y" Then
                    If dsinstEnt.Tables("TBLCONTROL").Rows(0).Item("AddressHdn") <> "" Then
                        'Adding the bit here to update the sam_tAddDetl table
                        FnAssignAddsToDS(dsTemp, "LON", strScrMVal, 1, dsinstEnt.Tables("TBLCONTROL").Rows(0).Item("AddressHdn"), strLogDt, strUID, strOPRTN, "")
                        ' dsAddDetl copies the full address set before filtering, so the XML
                        ' written back into ds below still holds every row.
                        dsAddDetl = dsTemp.Copy
                        If strOPRTN = "MC" Then
                            ' In modify mode, rows with Status "U" are left out of what is saved.
                            ' The loop runs backwards so that RemoveAt does not shift rows that
                            ' have not been checked yet.
                            For i As Integer = dsTemp.Tables("ITEMDET").Rows.Count - 1 To 0 Step -1
                                If dsTemp.Tables("ITEMDET").Rows(i).Item("Status") = "U" Then
                                    dsTemp.Tables("ITEMDET").Rows.RemoveAt(i)
                                End If
                            Next
                        End If


                        ' Addresses are saved against the account ID returned by the insert or
                        ' update call.
                        rParams = objAdds.FuncSetToDB(strUnqID, objTDll.FnXMLInAttrFrmt(dsTemp), strRetAcctID, "")
                        ' The address table and the hidden field in ds are both refreshed with the
                        ' full address XML, so the returned payload matches the screen's address
                        ' set.
                        ds.Tables("SAM_tAddDetl").Rows(0).Item("Address") = objTDll.FnXMLInAttrFrmt(dsAddDetl)
                        ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsAddDetl)
                        'Code end for updating the sam_tADddetl table
                        If rParams(0) = "0" Then
                            ' A "0" from the address save appends E002. Since rParams(0) is then
                            ' no longer "-1", authorization is skipped and the call reports
                            ' failure.
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "E002", "Error", objTDll.FNReadResource("E002", strlang, "MSG"), "")
                        End If

                    End If
                End If
            End If
            'Adding the unauthorizartion code
            If rParams(0) = "-1" Then

                ' A second approval check decides whether an unauthorized copy is stored. "-1"
                ' stores the whole ds as XML for later authorization. Any other result is turned
                ' back into "-1", so an auto-approved save still counts as success.
                rParams = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If rParams(0) = "-1" Then
                    rParams = FnSetUnAuthorize(objTDll.FnDSToXML(ds), strUnqID, strOPRTN, strLogDt, strUID)
                    ' A "0" from storing the unauthorized copy appends E002 and makes the result
                    ' fail.
                    If rParams(0) = "0" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "E002", "Error", objTDll.FNReadResource("E002", strlang, "MSG"), "")
                    End If
                Else
                    rParams(0) = "-1"
                End If
            End If
            ' The final status depends only on rParams(0) at this point, whatever was set earlier.
            If rParams(0) = "-1" Then
                rValue(0) = "-1"
            Else
                rValue(0) = "0"
            End If
            ' ds is returned rather than dsinstEnt, so the caller sees any generated AcctID, the
            ' refreshed address XML and every accumulated message.
            rValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            Return rValue
        Catch ex As Exception
            ' Exceptions reach the caller unchanged.
            Throw
        Finally
            ' Only local references are cleared here; shared fields such as ds, dsparam and DSINT
            ' keep their values after the call.
            dsTemp = Nothing
            dsinstEnt = Nothing
            dsAcctChrgs = Nothing
            dsTblOMTask = Nothing
            dsIntDetl = Nothing
            dsChargeDef = Nothing
            dsAddDetl = Nothing

        End Try

    End Function

End Class
