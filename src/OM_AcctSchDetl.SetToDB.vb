' Writes an account schedule revision to the database, choosing the work from the operation code
' in strOPRTN. The branches insert, modify, approve or reject a revision, or save or update a
' draft. FnSetToDB first runs three server-side UI events in sequence on the posted XML and hands
' the result to the shared class state. It then opens a connection keyed by strUnqID and validates
' and writes inside a read-committed transaction. Across the callees, "-1" in slot 0 of a returned
' array means success and "0" means failure; strretval starts at "-1", any failed step sets it to
' "0", and that value decides commit or rollback. Messages collect in StrErrMsg and are returned
' with dsobj as XML in StrRet(1).
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports WELNONOFRW.FRW
Partial Public Class OM_AcctSchDetl

#Region "SetToDB"
    ''' <summary>
    ''' Returns a two-slot array. StrRet(0) is the status: "-1" for success, otherwise "0" or a
    ''' callee's code. StrRet(1) is the response XML built from dsobj and the collected messages.
    ''' AllowOverride is passed unchanged to the data-layer insert and update calls.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Try
            ' The status fields start at success, and each branch overwrites them only when a step
            ' fails, so a branch that does no work reports "-1".
            strretval = "-1"
            StrRet(0) = "-1"
            StrLclRet(0) = "-1"
            ' bookintamt starts as an empty string so that the approval branch has a defined value
            ' to compare with IRNetROI when the booked-rate lookup fails.
            Dim bookintamt As String = ""
            Dim IRNetROI, IRSrc, IRId, spl_purpose As String
            ' Each event call returns the updated XML in StrRet(1), and that XML is the input of
            ' the next call, so the three events must run in this order. The status slot of each
            ' call is discarded because the next call reassigns StrRet.
            StrRet = FnCallFrmUIEvent(XMLStr, "BTNRateofInterest", "ServerClick", False)
            XMLStr = StrRet(1)
            StrRet = FnCallFrmUIEvent(XMLStr, "BTNRepSch", "ServerClick", False)
            XMLStr = StrRet(1)
            StrRet = FnCallFrmUIEvent(XMLStr, "BTNRepayCalc", "ServerClick", False)
            XMLStr = StrRet(1)

            ' FnAssgnEvToStr receives the final XML together with ColnEntVar and dsobj. The rest
            ' of the method works from class fields such as strOPRTN, StringXml and strScrMVal,
            ' and it builds the returned XML from dsobj.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)


            ' The connection is identified by strUnqID, and every transaction call below and the
            ' Finally block use the same key.
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            objXMLMsg.FuncGetXMLString(XMLStr, dscoln, dsOM, StrErrMsg)
            Dim recid, revrecid As String
            recid = ""
            revrecid = ""
            Dim str As String
            ' revrecid is evMnuId from the first row of the first parsed table. It is the record
            ' key passed to FnUPDAcctSchDetl in the modify, approve and reject branches.
            revrecid = dscoln.Tables(0).Rows(0)("evMnuId")

            ' A code that matches no Case does no database work, and the method returns the "-1"
            ' status with the response XML from dsobj.
            Select Case strOPRTN

                Case "NC", "GC"

                    ' The insert branch works from StringXml, not from the XMLStr parameter. The
                    ' record validator receives the XML rebuilt from that dataset plus ColnEntVar.
                    ds = objthedll.FnXMLToDS(StringXml, "")
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnRecValdtn(XMLStr)

                    ' Two checks run before anything is written. TBLCONTROL RevTenure must not be
                    ' the text "NaN", or V330 is added. The posted RevMonths must be at most 300,
                    ' or V331 is added.
                    If (ds.Tables("TBLCONTROL").Rows(0)("RevTenure") <> "NaN") Then
                        If (ds.Tables(strTblName).Rows(0)("RevMonths") <= 300) Then
                            If StrLclRet(0) = "-1" Then
                                If ds.Tables("LON_tAcctSchDetl").Rows(0)("PurPose") = "Rephase" Then
                                    recid = StrLclRet(1)
                                End If
                                ' Approval flow
                                strchkapp = objuna.FnChkApprv(strUnqID, strMnuID)

                                ' The transaction starts only after validation has passed. TxnFlag
                                ' records that it is open, so the Finally block rolls it back if
                                ' an exception leaves before the commit or rollback.
                                objDATxn.FuncBeginTransaction(strUnqID, UdtTransactionLevel.ReadCommited)
                                TxnFlag = True

                                ' FnSetRevID may return a different revision id from the posted
                                ' one. In that case StringXml and the queue key strScrMVal are
                                ' rebuilt with the new id, and P010 reports it. If the id is
                                ' unchanged, the key keeps its earlier value.
                                revid = FnSetRevID(strUnqID, "REV")
                                If (ds.Tables(0).Rows(0)("RevID") <> revid) Then
                                    ds.Tables(0).Rows(0)("RevID") = revid
                                    StringXml = objthedll.FnDSToXML(ds)
                                    strScrMVal = (ds.Tables(strTblName).Rows(0)("BrID") + "|" + ds.Tables(strTblName).Rows(0)("PrdID") + "|" + ds.Tables(strTblName).Rows(0)("AcctID") + "|" + ds.Tables(strTblName).Rows(0)("RevID"))
                                    str = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "RevID")
                                    str = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(str + "|" + str, objthedll.FNReadResource("P010", "en-US", "MSG"))
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", str + " " + revid, "")
                                End If

                                ' A blank effective date is filled from the revision date before
                                ' the dataset is serialised.
                                If ds.Tables(strTblName).Rows(0)("EffDate") = "" Then
                                    ds.Tables(strTblName).Rows(0)("EffDate") = ds.Tables(strTblName).Rows(0)("RevDate")
                                End If

                                ' RevMonths is replaced with the TBLCONTROL RevTenure value after
                                ' the 300-month check, which tested the posted RevMonths.
                                ' StringXml is then serialised again so the queued XML carries the
                                ' new value.
                                ds.Tables("LON_tAcctSchDetl").Rows(0)("RevMonths") = ds.Tables("TBLCONTROL").Rows(0)("RevTenure")
                                StringXml = objthedll.FnDSToXML(ds)

                                dsnew = ds.Copy
                                dsnew.Tables.Remove("TBLCONTROLDEF")
                                strXML = objthedll.FnDSToXML(dsnew)
                                objDAL.ScrXmlSchema = _ScrXmlSchema
                                objDAL.ScrXmlSchema = _ScrXmlSchema
                                ' strXML, the payload for FnInsAcctSchDetl, is the
                                ' FuncSetXMLString output of ds with ColnEntVar and the current
                                ' messages.
                                strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                                ' When FnChkApprv returns "0", the record is inserted with app
                                ' "Y", sedit "N" and inthist 1. Any other value inserts it with
                                ' app "N", sedit "Y" and inthist 0 and also creates an
                                ' unauthorised-queue entry.
                                If (strchkapp(0) = "0") Then
                                    app = "Y"
                                    sedit = "N"
                                    inthist = 1
                                    StrLclRet = objDAL.FnInsAcctSchDetl(strUnqID, strXML, strLogDt, strUsrID, app, sedit, inthist, AllowOverride, strMnuID, strOPRTN, strlang, strchkapp(0), "", "", strpurpose)

                                    If StrLclRet(0) <> "-1" Then
                                        strretval = "0"
                                    Else
                                        ' This path runs when the insert succeeded. It adds P020,
                                        ' and for GC it deletes the source draft keyed by strpkid;
                                        ' a failed delete sets strretval to "0", so the whole
                                        ' insert is rolled back.
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", "en-US", "MSG"), "")
                                        If strOPRTN = "GC" Then
                                            StrLclRet = objDraft.FnDeleteDraft(strUnqID, strpkid)
                                            If StrLclRet(0) <> "-1" Then
                                                strretval = "0"
                                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "ERROR", objthedll.FNReadResource("P027", strlang, "MSG"), "")
                                            End If
                                        End If
                                    End If
                                Else
                                    app = "N"
                                    sedit = "Y"
                                    inthist = 0
                                    objDAL.ScrXmlSchema = _ScrXmlSchema
                                    objDAL.ScrXmlCaption = _ScrXmlCaption
                                    StrLclRet = objDAL.FnInsAcctSchDetl(strUnqID, strXML, strLogDt, strUsrID, app, sedit, inthist, AllowOverride, strMnuID, strOPRTN, strlang, strchkapp(0), "", "", strpurpose)
                                    If StrLclRet(0) <> "-1" Then
                                        strretval = "0"
                                    Else
                                        ' This path runs when the unapproved insert succeeded. It
                                        ' adds P006 and creates an unauthorised-queue entry keyed
                                        ' by strScrMVal.
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", "en-US", "MSG"), "")

                                        ' With a parent menu set, the parent's queue entry is
                                        ' looked up first. If FnFetchFrmUnAuth returns "0", a
                                        ' parent entry holding _ParentXML is inserted, and only if
                                        ' that succeeds is this menu's entry inserted too. A
                                        ' failed parent insert sets strretval to "0", and any
                                        ' other fetch result skips the parent and inserts only
                                        ' this menu's entry.
                                        If _ParentMnuId <> "" Then
                                            StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID)
                                            If StrLclRet(0) = "0" Then
                                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, _ParentXML)
                                                If StrLclRet(0) = "-1" Then
                                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                                    If StrLclRet(0) <> "-1" Then
                                                        strretval = "0"
                                                    End If
                                                Else
                                                    strretval = "0"
                                                End If

                                            Else
                                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                                If StrLclRet(0) <> "-1" Then
                                                    strretval = "0"
                                                End If
                                            End If
                                        Else
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                            If StrLclRet(0) <> "-1" Then
                                                strretval = "0"
                                            End If
                                        End If

                                        ' The draft that a GC save came from is deleted on both
                                        ' paths, inside the same transaction.
                                        If strOPRTN = "GC" Then
                                            StrLclRet = objDraft.FnDeleteDraft(strUnqID, strpkid)
                                            If StrLclRet(0) <> "-1" Then
                                                strretval = "0"
                                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "ERROR", objthedll.FNReadResource("P027", strlang, "MSG"), "")
                                            End If
                                        End If
                                    End If
                                End If

                                ' The commit happens only if no step changed strretval. For
                                ' example, a successful insert followed by a failed draft delete
                                ' leaves "0", and the insert is rolled back.
                                If strretval = "-1" Then
                                    objDATxn.FuncCommitTransaction(strUnqID)
                                    TxnFlag = False
                                    StrRet(0) = "-1"
                                Else
                                    objDATxn.FuncRollbackTransaction(strUnqID)
                                    TxnFlag = False
                                    StrRet(0) = "0"
                                    If StrLclRet(1) <> "" Then ' show the error message also for a deadlocked transaction
                                        StrErrMsg = StrLclRet(1)
                                    End If
                                End If
                            Else
                                ' Validation failed, so the validator's own status and message are
                                ' returned and no transaction was begun.
                                StrErrMsg = StrLclRet(1)
                                StrRet(0) = StrLclRet(0)
                            End If

                        Else
                            ' For example, a posted RevMonths of 360 reaches this branch, which
                            ' adds V331 and writes nothing.
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V331", "VALIDATION", objthedll.FNReadResource("V331", "en-US", "MSG"), "")


                        End If
                    Else
                        ' The tenure is reset to "0" in dsobj, the dataset the final response XML
                        ' is built from, so the caller receives 0 instead of "NaN".
                        dsobj.Tables("TBLCONTROL").Rows(0)("RevTenure") = "0"
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V330", "VALIDATION", objthedll.FNReadResource("V330", "en-US", "MSG"), "")

                    End If


                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)


                Case "MC"
                    ' The modify branch validates the StringXml dataset the same way as the insert
                    ' branch before it writes anything.
                    ds = objthedll.FnXMLToDS(StringXml, "")
                    strsdxml = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    resbol = objBL.FnRecValdtn(strsdxml)
                    If resbol(0) = "-1" Then
                        strConn = objBConfg.GetCnStr
                        ' The dataset is reloaded from StringXml and TBLCONTROLDEF is removed, so
                        ' the XML passed to the update does not contain that table.
                        ds = objthedll.FnXMLToDS(StringXml, "")
                        ds.Tables.Remove("TBLCONTROLDEF")
                        ' The four amount columns are added to the revision table when absent, so
                        ' the copies from TBLCONTROL below have a target.
                        If Not ds.Tables("LON_tAcctSchDetl").Columns.Contains("EFI") Then
                            ds.Tables("LON_tAcctSchDetl").Columns.Add("EFI")
                        End If
                        If Not ds.Tables("LON_tAcctSchDetl").Columns.Contains("PrinRepayamt") Then
                            ds.Tables("LON_tAcctSchDetl").Columns.Add("PrinRepayamt")
                        End If
                        If Not ds.Tables("LON_tAcctSchDetl").Columns.Contains("FirstmonInstAmt") Then
                            ds.Tables("LON_tAcctSchDetl").Columns.Add("FirstmonInstAmt")
                        End If
                        If Not ds.Tables("LON_tAcctSchDetl").Columns.Contains("RestMonInstAmt") Then
                            ds.Tables("LON_tAcctSchDetl").Columns.Add("RestMonInstAmt")
                        End If
                        ' Each amount is copied from TBLCONTROL. DBNull or blank becomes "0.00";
                        ' otherwise the text is converted with CDbl, so "1500.5" is stored as
                        ' 1500.5. Non-numeric text makes CDbl throw InvalidCastException, which
                        ' the Catch rethrows.
                        If IsDBNull(ds.Tables("TBLCONTROL").Rows(0)("EFI")) OrElse ds.Tables("TBLCONTROL").Rows(0)("EFI") = "" Then
                            ds.Tables("LON_tAcctSchDetl").Rows(0)("EFI") = "0.00"
                        Else
                            ds.Tables("LON_tAcctSchDetl").Rows(0)("EFI") = CDbl(ds.Tables("TBLCONTROL").Rows(0)("EFI"))
                        End If
                        If IsDBNull(ds.Tables("TBLCONTROL").Rows(0)("PrinRepayamt")) OrElse ds.Tables("TBLCONTROL").Rows(0)("PrinRepayamt") = "" Then
                            ds.Tables("LON_tAcctSchDetl").Rows(0)("PrinRepayamt") = "0.00"
                        Else
                            ds.Tables("LON_tAcctSchDetl").Rows(0)("PrinRepayamt") = CDbl(ds.Tables("TBLCONTROL").Rows(0)("PrinRepayamt"))
                        End If
                        If IsDBNull(ds.Tables("TBLCONTROL").Rows(0)("FirstmonInstAmt")) OrElse ds.Tables("TBLCONTROL").Rows(0)("FirstmonInstAmt") = "" Then
                            ds.Tables("LON_tAcctSchDetl").Rows(0)("FirstmonInstAmt") = "0.00"
                        Else
                            ds.Tables("LON_tAcctSchDetl").Rows(0)("FirstmonInstAmt") = CDbl(ds.Tables("TBLCONTROL").Rows(0)("FirstmonInstAmt"))
                        End If
                        If IsDBNull(ds.Tables("TBLCONTROL").Rows(0)("RestMonInstAmt")) OrElse ds.Tables("TBLCONTROL").Rows(0)("RestMonInstAmt") = "" Then
                            ds.Tables("LON_tAcctSchDetl").Rows(0)("RestMonInstAmt") = "0.00"
                        Else
                            ds.Tables("LON_tAcctSchDetl").Rows(0)("RestMonInstAmt") = CDbl(ds.Tables("TBLCONTROL").Rows(0)("RestMonInstAmt"))
                        End If

                        If ds.Tables(strTblName).Rows(0)("EffDate") = "" Then
                            ds.Tables(strTblName).Rows(0)("EffDate") = ds.Tables(strTblName).Rows(0)("RevDate")
                        End If

                        StringXml = objthedll.FnDSToXML(ds)


                        ' Approval flow
                        strchkapp = objuna.FnChkApprv(strUnqID, strMnuID)

                        objDATxn.FuncBeginTransaction(strUnqID, UdtTransactionLevel.ReadCommited)
                        TxnFlag = True
                        ' When no approval is needed, the revision is updated directly with sedit
                        ' "N".
                        If (strchkapp(0) = "0") Then
                            sedit = "N"
                            inthist = 0
                            objDAL.ScrXmlCaption = _ScrXmlCaption
                            objDAL.ScrXmlSchema = _ScrXmlSchema
                            StrLclRet = objDAL.FnUPDAcctSchDetl(strUnqID, revrecid, StringXml, strLogDt, strUsrID, AllowOverride, sedit, inthist, strMnuID, strOPRTN, strlang, strchkapp(0), "", "", strpurpose)

                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                            End If

                        Else

                            ' With approval required, the queue lookup for strScrMVal decides the
                            ' path. A result of "0" updates the revision with sedit "Y" and then
                            ' creates queue entries as in the insert branch. Any other result only
                            ' refreshes the existing queue entry with the new XML.
                            retval = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)

                            If retval(0) = "0" Then
                                sedit = "Y"
                                inthist = 0
                                objDAL.ScrXmlCaption = _ScrXmlCaption
                                objDAL.ScrXmlSchema = _ScrXmlSchema

                                StrLclRet = objDAL.FnUPDAcctSchDetl(strUnqID, revrecid, StringXml, strLogDt, strUsrID, AllowOverride, sedit, inthist, strMnuID, strOPRTN, strlang, strchkapp(0), "", "", strpurpose)

                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                Else

                                    ' This applies the same parent-first queue logic as the insert
                                    ' branch, after a successful update.
                                    If _ParentMnuId <> "" Then
                                        StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID)
                                        If StrLclRet(0) = "0" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, _ParentXML)
                                            If StrLclRet(0) = "-1" Then
                                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                                If StrLclRet(0) <> "-1" Then
                                                    strretval = "0"
                                                End If
                                            Else
                                                strretval = "0"
                                            End If
                                        Else
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                            If StrLclRet(0) <> "-1" Then
                                                strretval = "0"
                                            End If
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)

                                        If StrLclRet(0) <> "-1" Then
                                            strretval = "0"
                                        End If
                                    End If

                                End If
                            Else
                                StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, StringXml, strUsrID, strLogDate)
                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                End If

                            End If
                        End If

                        ' On success, P001 is added. On failure, the callee's status and message
                        ' replace the returned status and messages when a message is present;
                        ' otherwise the status is "0".
                        If strretval = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", "en-US", "MSG"), "")
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "0"
                            If StrLclRet(1) <> "" Then ' show the error message also for a deadlocked transaction
                                StrRet(0) = StrLclRet(0)
                                StrErrMsg = StrLclRet(1)
                            End If
                        End If
                        StrLclRet(1) = StrErrMsg
                    Else
                        ' The validator's status and message are returned without opening a
                        ' transaction.
                        StrErrMsg = resbol(1)
                        StrRet(0) = resbol(0)
                    End If

                Case "A"
                    ' Approval writes the revision as approved with history (sedit "N", inthist
                    ' 1). retvalun starts at "-1" so the final commit test can pass when no queue
                    ' deletion runs.
                    app = "Y"
                    sedit = "N"
                    inthist = 1
                    retvalun(0) = "-1"
                    Dim dsIntEnt, dsval As New DataSet
                    Dim spcIntRate As String = "INR"
                    Dim dsIntParam As New DataSet
                    Dim stPrdID, vari, varRate, months, days, Amt, openingdt, strIntParam, slab() As String
                    Dim i As Integer

                    Dim dstabels, dsPrdParam As DataSet
                    Dim strPrdParamXml As String

                    objDATxn.FuncBeginTransaction(strUnqID, UdtTransactionLevel.ReadCommited)
                    TxnFlag = True
                    ' FnApprove runs inside the transaction, so anything it records is rolled back
                    ' if the revision update or the queue deletion fails.
                    strchkapp = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrID, strUsrID, strLogDate)
                    If strchkapp(0) = "1" Then ' approval flow check
                        dsOM = objthedll.FnXMLToDS(strchkapp(1), "")

                        ' Column 0 of the first row holds the stored screen XML. The loop starts
                        ' at index 1 to skip it and copies each remaining column into ds by name.
                        ds1 = objthedll.FnXMLToDS(dsOM.Tables(0).Rows(0)(0), "")
                        ds = ds1.Copy
                        For intcnt = 1 To dsOM.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsOM.Tables(0).Columns(intcnt).ToString, dsOM.Tables(0).Rows(0)(intcnt))
                        Next
                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        objDAL.ScrXmlCaption = _ScrXmlCaption
                        StringXml = objthedll.FnDSToXML(ds)
                        ' For Foreclosure, the rate inputs come from the original loan row in
                        ' LON_tInstEnt; other purposes use the revised values in LON_tAcctSchDetl.
                        ' These values feed FnGetROI below.
                        If (ds.Tables("LON_tAcctSchDetl").Rows(0)("PurPose") = "Foreclosure") Then
                            vari = ds.Tables("LON_tInstEnt").Rows(0)("IntVariance")
                            varRate = ds.Tables("LON_tInstEnt").Rows(0)("IntVarRate")
                            months = ds.Tables("LON_tInstEnt").Rows(0)("TenureMonths")
                            days = ds.Tables("LON_tInstEnt").Rows(0)("TenureDays")
                            spl_purpose = ds.Tables("TBLCONTROL").Rows(0)("SplRate")
                            Amt = ds.Tables("LON_tInstEnt").Rows(0)("LnAmt")
                            openingdt = ds.Tables("LON_tInstEnt").Rows(0)("OpeningDt")
                        Else
                            vari = ds.Tables("LON_tAcctSchDetl").Rows(0)("RevIntVariance")
                            varRate = ds.Tables("LON_tAcctSchDetl").Rows(0)("RevIntVarRate")
                            months = ds.Tables("LON_tAcctSchDetl").Rows(0)("RevMonths")
                            days = ds.Tables("LON_tAcctSchDetl").Rows(0)("RevDays")
                            spl_purpose = ds.Tables("TBLCONTROL").Rows(0)("SplRate")
                            Amt = ds.Tables("LON_tAcctSchDetl").Rows(0)("RevLnAmt")
                            openingdt = ds.Tables("LON_tAcctSchDetl").Rows(0)("RevDate")
                        End If
                        StrLclRet1 = objparam.FnGetPrdIntParam(strUnqID, strprdid, "", "")
                        ' The first row of dsIntParam supplies IntRepayType for the Rephase check
                        ' below.
                        dsIntParam = objthedll.FnXMLToDS(StrLclRet1(1), "")

                        strIntParam = objthedll.FnDSToXML(dsIntParam)

                        If Not ds.Tables("LON_tAcctSchDetl").Columns.Contains("EFI") Then
                            ds.Tables("LON_tAcctSchDetl").Columns.Add("EFI")
                        End If
                        If Not ds.Tables("LON_tAcctSchDetl").Columns.Contains("PrinRepayamt") Then
                            ds.Tables("LON_tAcctSchDetl").Columns.Add("PrinRepayamt")
                        End If
                        If Not ds.Tables("LON_tAcctSchDetl").Columns.Contains("FirstmonInstAmt") Then
                            ds.Tables("LON_tAcctSchDetl").Columns.Add("FirstmonInstAmt")
                        End If
                        If Not ds.Tables("LON_tAcctSchDetl").Columns.Contains("RestMonInstAmt") Then
                            ds.Tables("LON_tAcctSchDetl").Columns.Add("RestMonInstAmt")
                        End If
                        ' The IntRepayType column is added so that the ROIChange case below can
                        ' store the product's repayment type.
                        If Not ds.Tables("LON_tAcctSchDetl").Columns.Contains("IntRepayType") Then
                            ds.Tables("LON_tAcctSchDetl").Columns.Add("IntRepayType")
                        End If
                        ' For a DBM product with purpose Rephase, a blank EFI takes the principal
                        ' repayment amount instead of "0.00". In all other cases, blank amounts
                        ' default to "0.00".
                        If dsIntParam.Tables(0).Rows(0)("IntRepayType") = "DBM" And ds.Tables("LON_tAcctSchDetl").Rows(0)("PurPose") = "Rephase" Then
                            If ds.Tables("TBLCONTROL").Rows(0)("EFI") = "" Then
                                ds.Tables("LON_tAcctSchDetl").Rows(0)("EFI") = CDbl(ds.Tables("TBLCONTROL").Rows(0)("PrinRepayamt"))
                            Else
                                ds.Tables("LON_tAcctSchDetl").Rows(0)("EFI") = CDbl(ds.Tables("TBLCONTROL").Rows(0)("EFI"))
                            End If
                            If ds.Tables("TBLCONTROL").Rows(0)("PrinRepayamt") = "" Then
                                ds.Tables("LON_tAcctSchDetl").Rows(0)("PrinRepayamt") = "0.00"
                            Else
                                ds.Tables("LON_tAcctSchDetl").Rows(0)("PrinRepayamt") = CDbl(ds.Tables("TBLCONTROL").Rows(0)("PrinRepayamt"))
                            End If

                        Else
                            If ds.Tables("TBLCONTROL").Rows(0)("EFI") = "" Then
                                ds.Tables("LON_tAcctSchDetl").Rows(0)("EFI") = "0.00"
                            Else
                                ds.Tables("LON_tAcctSchDetl").Rows(0)("EFI") = CDbl(ds.Tables("TBLCONTROL").Rows(0)("EFI"))
                            End If
                            If ds.Tables("TBLCONTROL").Rows(0)("PrinRepayamt") = "" Then
                                ds.Tables("LON_tAcctSchDetl").Rows(0)("PrinRepayamt") = "0.00"
                            Else
                                ds.Tables("LON_tAcctSchDetl").Rows(0)("PrinRepayamt") = CDbl(ds.Tables("TBLCONTROL").Rows(0)("PrinRepayamt"))
                            End If
                        End If
                        StrLclRet1 = objparam.FnGetPrdIntParam(strUnqID, strprdid, "", "")
                        Dim dsprd As New DataSet

                        dsprd = objthedll.FnXMLToDS(StrLclRet1(1), "")
                        Dim strprdStr As String = objthedll.FnDSToXML(dsprd)


                        ' For a DBM product with purpose ROIChange, EFI and PrinRepayamt are
                        ' recomputed from LON_tInstEnt, read by position: column 0 is the loan
                        ' amount and column 2 the tenure. This runs only if that table sits at
                        ' index 2 and has a row.
                        If dsprd.Tables(0).Rows(0)("IntRepayType") = "DBM" And ds.Tables("LON_tAcctSchDetl").Rows(0)("PurPose") = "ROIChange" Then

                            If dsprd.Tables(0).Rows.Count >= 0 Then

                                ds.Tables("LON_tAcctSchDetl").Rows(0)("IntRepayType") = (dsprd.Tables(0).Rows(0)("IntRepayType"))

                                If ds.Tables(2).TableName = "LON_tInstEnt" Then
                                    If ds.Tables(2).Rows.Count > 0 Then
                                        Dim LnAmt As Double
                                        LnAmt = CDbl(ds.Tables(2).Rows(0)(0))
                                        Dim Tenure As Integer
                                        Tenure = CInt(ds.Tables(2).Rows(0)(2))

                                        ' The rounded loan amount is divided by the tenure and
                                        ' the result is rounded to the nearest unit. For example,
                                        ' 120000 over 36 months gives 3333. A tenure of 0 throws
                                        ' DivideByZeroException, and Finally then rolls the
                                        ' approval back.
                                        ds.Tables("LON_tAcctSchDetl").Rows(0)("EFI") = System.Math.Round((CLng(LnAmt) / CDec(Tenure)), 0)
                                        ' PrinRepayamt receives the same rounded value as EFI.
                                        ds.Tables("LON_tAcctSchDetl").Rows(0)("PrinRepayamt") = System.Math.Round((CLng(LnAmt) / CDec(Tenure)), 0)
                                    End If

                                End If
                            End If
                        End If


                        ' Blank instalment amounts default to "0.00"; other text is converted with
                        ' CDbl.
                        If (ds.Tables("TBLCONTROL").Rows(0)("FirstmonInstAmt") = "") Then
                            ds.Tables("LON_tAcctSchDetl").Rows(0)("FirstmonInstAmt") = "0.00"
                        Else
                            ds.Tables("LON_tAcctSchDetl").Rows(0)("FirstmonInstAmt") = CDbl(ds.Tables("TBLCONTROL").Rows(0)("FirstmonInstAmt"))
                        End If
                        If (ds.Tables("TBLCONTROL").Rows(0)("RestMonInstAmt") = "") Then
                            ds.Tables("LON_tAcctSchDetl").Rows(0)("RestMonInstAmt") = "0.00"
                        Else
                            ds.Tables("LON_tAcctSchDetl").Rows(0)("RestMonInstAmt") = CDbl(ds.Tables("TBLCONTROL").Rows(0)("RestMonInstAmt"))
                        End If
                        If ds.Tables(strTblName).Rows(0)("EffDate") = "" Then
                            ds.Tables(strTblName).Rows(0)("EffDate") = ds.Tables(strTblName).Rows(0)("RevDate")
                        End If
                        StringXml = objthedll.FnDSToXML(ds)

                        dstabels = New DataSet()
                        ' FnGetROI returns -1 in slot 0 when it yields a rate, with XML in slot 1,
                        ' and Netroi from the first row of that XML becomes IRNetROI. CDbl throws
                        ' if slot 0 is not numeric.
                        slab = ObjIntParam.FnGetROI(strUnqID, ds.Tables("LON_tAcctSchDetl").Rows(0)("PrdID"), openingdt, "0", months, days, Amt, vari, varRate, spl_purpose)

                        If CDbl(slab(0)) = -1 Then
                            dstabels = objthedll.FnXMLToDS(slab(1), "")
                            IRNetROI = dstabels.Tables(0).Rows(0)("Netroi")

                        End If
                        '================================================
                        ' Slab change for same account number
                        '================================================


                        Dim SlabROI() As String
                        ' FnGetAcctROI supplies the account's booked rate in bookintamt, and
                        ' FNGetAcctREVSlabROI supplies IRId and IRSrc for the revision update.
                        ' When a lookup does not return -1, the related variables keep their
                        ' earlier values, which for IRId and IRSrc is Nothing.
                        SlabROI = ObjIntParam.FnGetAcctROI(strUnqID, strbrid, strprdid, stracctid, openingdt)
                        If CDbl(SlabROI(0)) = -1 Then
                            dstabels = New DataSet()
                            dstabels = objthedll.FnXMLToDS(SlabROI(1), "")
                            bookintamt = dstabels.Tables(0).Rows(0)("Netroi")
                        End If

                        slab = ObjIntParam.FNGetAcctREVSlabROI(strUnqID, strbrid, strprdid, stracctid, openingdt)
                        If CDbl(slab(0)) = -1 Then
                            dstabels = objthedll.FnXMLToDS(slab(1), "")
                            IRId = dstabels.Tables(0).Rows(0)("Irid")
                            IRSrc = dstabels.Tables(0).Rows(0)("Irsrc")
                        End If

                        ' VB string comparison treats Nothing and "" as equal, so if both rate
                        ' lookups fail the rates compare equal and this block is skipped. When the
                        ' rates differ, the interest-entry XML is assembled and IRId and IRSrc are
                        ' fetched again.
                        If IRNetROI <> bookintamt Then

                            StrLclRet = objparam.FnGetPrdIntParam(strUnqID, strprdid, "", "")
                            dsPrdParam = New DataSet()
                            dsPrdParam = objthedll.FnXMLToDS(StrLclRet(1), "")
                            strPrdParamXml = objthedll.FnDSToXML(dsPrdParam)
                            stPrdID = dsPrdParam.Tables(0).Rows(0)("IntRateType")

                            StrLclRet = objparam.FnFetchIntDetl(strUnqID, strprdid, spcIntRate, "DBT", openingdt)

                            dsIntEnt = objthedll.FnXMLToDS(StrLclRet(1), "")


                            ' The header table is copied before each move because a DataTable
                            ' already in one DataSet cannot be added to another. dsval receives
                            ' one copy and the queue columns; a second copy goes back into
                            ' dsIntEnt.
                            dsIntEnt.Tables(0).TableName = "IRHDR"
                            dsIntEnt.Tables(1).TableName = "IRDET"
                            dt = dsIntEnt.Tables(0).Copy
                            dsIntEnt.Tables.Remove("IRHDR")
                            dsval.Tables.Add(dt)
                            For i = 1 To dsOM.Tables(0).Columns.Count - 1
                                FnAssignToDS(dsval, dsOM.Tables(0).Columns(i).ToString, dsOM.Tables(0).Rows(0)(i))
                            Next i

                            ' The approval flags are set after the queue columns are merged into
                            ' dsval.
                            FnAssignToDS(dsval, "Approve", "Y")
                            FnAssignToDS(dsval, "Reject", "N")
                            FnAssignToDS(dsval, "SendToEdit", "N")


                            dt = dsval.Tables(0).Copy
                            dsIntEnt.Tables.Add(dt)
                            XMLStr = objthedll.FnDSToXML(dsIntEnt)

                            vari = ds.Tables("LON_tAcctSchDetl").Rows(0)("RevIntVariance")
                            varRate = ds.Tables("LON_tAcctSchDetl").Rows(0)("RevIntVarRate")
                            months = ds.Tables("LON_tAcctSchDetl").Rows(0)("RevMonths")
                            days = ds.Tables("LON_tAcctSchDetl").Rows(0)("RevDays")
                            spl_purpose = ds.Tables("TBLCONTROL").Rows(0)("SplRate")
                            Amt = ds.Tables("LON_tAcctSchDetl").Rows(0)("RevLnAmt")

                            slab = ObjIntParam.FNGetAcctREVSlabROI(strUnqID, strbrid, strprdid, stracctid, openingdt)
                            If CDbl(slab(0)) = -1 Then
                                dstabels = objthedll.FnXMLToDS(slab(1), "")
                                IRId = dstabels.Tables(0).Rows(0)("Irid")
                                IRSrc = dstabels.Tables(0).Rows(0)("Irsrc")
                            End If
                        End If

                        ' The revision update runs with approval code "1" and the slab ids. On
                        ' success, the queue entry for strScrMVal is deleted, and msgid becomes
                        ' P003 if the delete succeeds or E001 if it fails.
                        StrLclRet = objDAL.FnUPDAcctSchDetl(strUnqID, revrecid, StringXml, strLogDt, strUsrID, AllowOverride, sedit, inthist, strMnuID, strOPRTN, strlang, "1", IRId, IRSrc, strpurpose)
                        If StrLclRet(0) = "-1" Then
                            retvalun = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                            If retvalun(0) = "-1" Then
                                msgid = "P003"
                            Else
                                msgid = "E001"
                            End If
                        End If

                    Else
                        ' Results "2" to "5" map to P014, P007, V040 and P008, and any other value
                        ' leaves msgid as it was.
                        If strchkapp(0) = "2" Then
                            msgid = "P014"
                        ElseIf strchkapp(0) = "3" Then
                            msgid = "P007"
                        ElseIf strchkapp(0) = "4" Then
                            msgid = "V040"
                        ElseIf strchkapp(0) = "5" Then
                            msgid = "P008"
                        End If
                        StrRet(0) = "0"
                    End If

                    ' StrLclRet(0) and retvalun(0) both start at "-1". When FnApprove returns "2"
                    ' to "5", nothing else runs, so the transaction commits, only the mapped
                    ' message is added and the status is "0".
                    If StrLclRet(0) = "-1" And retvalun(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, msgid, "PROCESS", objthedll.FNReadResource(msgid, "en-US", "MSG"), "")
                    Else
                        ' The rollback happens when the update or the queue delete failed, and
                        ' StrErrMsg is then replaced with the update's StrLclRet(1).
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                        StrRet(0) = "0"
                        StrErrMsg = StrLclRet(1)
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)


                Case "NF"

                    objDATxn.FuncBeginTransaction(strUnqID, UdtTransactionLevel.ReadCommited)
                    TxnFlag = True
                    ' The whole StringXml is stored as a draft under strScrMVal. A "-1" result
                    ' adds P005 and commits; any other result adds P026 and rolls back, and
                    ' StrRet(0) keeps the draft call's status.
                    StrRet = objDraft.FnInsertDraft(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, StringXml, strUsrID, strLogDate)

                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "ERROR", objthedll.FNReadResource("P026", strlang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    End If

                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If

                Case "GF"
                    objDATxn.FuncBeginTransaction(strUnqID, UdtTransactionLevel.ReadCommited)
                    TxnFlag = True

                    ' The existing draft keyed by strpkid is replaced with StringXml, and the
                    ' messages and the commit follow the same rules as for a new draft.
                    StrRet = objDraft.FnUpdateDraft(strUnqID, strpkid, strDispFlds, StringXml, strUsrID, strLogDate)

                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "ERROR", objthedll.FNReadResource("P026", strlang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If


                Case "R"
                    inthist = 0
                    sedit = "R"
                    objDATxn.FuncBeginTransaction(strUnqID, UdtTransactionLevel.ReadCommited)
                    TxnFlag = True
                    strConn = objBConfg.GetCnStr

                    ' Reject marks the unauthorised queue entry for strScrMVal and then the
                    ' revision with sedit "R". On failure it adds E001 and rolls back.
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                    ' A failed FnReject sets strretval to "0" and skips the revision update.
                    If (StrLclRet(0) <> "-1") Then
                        strretval = "0"
                    Else
                        StrLclRet = objDAL.FnUPDAcctSchDetl(strUnqID, revrecid, StringXml, strLogDt, strUsrID, AllowOverride, sedit, inthist, strMnuID, strOPRTN, strlang, "1", "", "", strpurpose)
                        If StrLclRet(0) <> "-1" Then
                            strretval = "0"
                        End If
                    End If

                    ' P004 is reported and the transaction committed only when both the queue
                    ' reject and the revision update succeeded.
                    If (strretval = "-1") Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(0) = "0"
                        StrRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False

                    End If


            End Select
            ' The response XML is rebuilt here from dsobj and all the collected messages,
            ' replacing whatever a branch stored in StrLclRet(1). On a normal return, StrRet(1)
            ' therefore carries this XML, while StrRet(0) keeps the branch's status.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

            StrRet(1) = StrLclRet(1)

            Return (StrRet)

        Catch ex As Exception
            ' Throw rethrows the exception with its original stack trace, and the Finally block
            ' still runs.
            Throw

        Finally
            ' TxnFlag is still True only when an exception left a branch between the begin and the
            ' commit or rollback. The connection for strUnqID is closed in every case.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region

End Class
