Imports BL_COMMON
Imports DAL_COMMON


Partial Public Class OM_AcctCreation
    Inherits DCOM_AcctCreation
#Region "FUNCTIONS & PROCEDURES"
#Region "INSERT & UPDATE"
    ''' <summary>
    ''' Saves a loan account for the operation in strOPRTN. NC and GC create an account, MC modifies
    ''' one, and any other value skips all saves. Returns ArrChk, where (0) is "-1" when every step
    ''' succeeded and "0" otherwise. (1) holds the response XML built from ds with the appended
    ''' messages, or only the message text when a renewal or overdue check stops the create. Relies
    ''' on strOPRTN, strMnuID, strLogDt and strGroupID being set on the instance before the call.
    ''' </summary>
    Private Function FnLONInsUpdAcctMst(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        ' Starts as the entered LON_tInstEnt.AcctID and, on create, becomes the generated number.
        ' It keys the product interest lookup, the interest parameter save and the rate detail
        ' row, while the address save is keyed by stroldAcctID instead.
        Dim StrAcctID As String
        Dim dtrOMFin As DataRow
        ' Shared loop index for building the charge rows and for the overdue scan; the two loops
        ' run one after the other, so neither sees the other's value.
        Dim intCount As Integer
        ' On the jewel-loan screens it first holds the entered AcctID for the renewal lookup.
        ' After the master insert or update it is replaced by the account ID that call returns.
        Dim stroldAcctID As String
        Dim strIntParam, strINSTJLDetl As String
        Dim dsINSTJLDetl As DataSet
        ' Each String(2) holds three elements, indexes 0 to 2. The called routines use (0) as
        ' status ("-1" success, "0" failure), (1) as message or XML, and (2) as the account ID
        ' they saved.
        Dim ArrRetVal() As String = New String(2) {}
        Dim ArrChk() As String = New String(2) {}
        Dim ArrApprvRetVal() As String = New String(2) {}
        Dim ArrAutoPostRetvalue() As String = New String(2) {}
        ' Renewal count of this account and of its product, each parsed from element (1) of its
        ' lookup and compared first row to first row.
        Dim dsRenewal As DataSet
        Dim dsPrdWiseRenewal As DataSet
        ' Filled from element (1) of FunGetAutoGenPurp; only the AutoGenPurp value of its first
        ' row is read.
        Dim dsPurpose As New DataSet
        ' Copy of ds that keeps only the tables left after the removals below.
        Dim dstmpaddr As New DataSet
        Dim dsTemp As New DataSet
        ' Filled by FnAssignAddsToDS from the AddressHdn text; its ITEMDET rows are what reach the
        ' address store.
        Dim dsMain As New DataSet
        ' Holds the full address rows for ds and the response, copied before dsMain is pruned on
        ' modification.
        Dim dsScrMtr As New DataSet
        Dim DsJLColln As New DataSet
        ' Rebuilt charges table. Exactly one of the create or modify branches runs per call, so
        ' its columns are added once and it is attached to dsTemp once.
        Dim dtNewAcctCharges As New DataTable
        ' Result of FnGetODAmt. Its ApprRec table must exist, because a missing table name gives
        ' Nothing and reading its row count then throws.
        Dim dsODAMT As New DataSet
        Try
            ' Screens LS11, LS14 and LS15 take the account number from TBLCONTROL.NewAccountID. On
            ' create they also enforce the renewal limit, block accounts with overdue or pending
            ' amounts, and run jewel-loan posting. Every other screen keys on LON_tInstEnt.AcctID
            ' and skips those checks.
            If strScrID = "LS11" Or strScrID = "LS14" Or strScrID = "LS15" Then
                ' ds and ColnEntVar are read straight after this call, so it is what fills them
                ' from strXml. Parse messages land in strErrMsg, which later steps keep appending
                ' to.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
                ' The browser language selects the text of every FNReadResource message below,
                ' such as P010, V017, V071 and V297.
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strUID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                ' Only the first row of LON_tInstEnt is used. Rows(0) on an empty table throws
                ' IndexOutOfRangeException, and a DBNull value cannot be converted to String, so
                ' branch, product and account must be present as text.
                strBrID = ds.Tables("LON_tInstEnt").Rows(0)("BrID")
                strPrdID = ds.Tables("LON_tInstEnt").Rows(0)("PrdID")
                StrAcctID = ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
                ' Address key in the form BrID|PrdID|AccountID, e.g. "101|2001|500012". It is
                ' passed to FnAssignAddsToDS, so it has to be rebuilt whenever the account number
                ' changes.
                strScrMVal = ds.Tables("LON_tInstEnt").Rows(0)("BrID") + "|"
                strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("PrdID") + "|"
                ' On these screens the third part of the key comes from TBLCONTROL.NewAccountID;
                ' the other screens take it from LON_tInstEnt.AcctID.
                strScrMVal = strScrMVal + ds.Tables("TBLCONTROL").Rows(0)("NewAccountID")
                ' Key of the saved draft, used only by the GC draft delete.
                strKeyID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' The business date serves as both ends of the overdue range and is also passed to
                ' JL posting and the rate detail row.
                strBusnDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ' The screen test above used the value already held on the instance. The refreshed
                ' value here is what FnFetchGroupID receives later.
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    ' Returns an array whose element (1) is XML; the product's AutoGenPurp is read
                    ' from the first row of that XML.
                    strPurpose = objDAL.FunGetAutoGenPurp(strUnqID, strPrdID)
                    dsPurpose = objTDll.FnXMLToDS(strPurpose(1), "")
                    ' The number is generated from the requested NewAccountID and the product's
                    ' AutoGenPurp, so the saved account can differ from what the user entered.
                    StrAcctID = FuncGenCodeChk(strUnqID, ds.Tables("TBLCONTROL").Rows(0)("NewAccountID"), dsPurpose.Tables(0).Rows(0)("AutoGenPurp"), strBrID)
                    ' Uses the group already held in strGroupID; "JL" turns on the jewel-loan item
                    ' handling below.
                    dsGroupID = objTDll.FnXMLToDS(strGroupID(1), "")
                    ' strGroupID must already hold group XML with at least one row. On this path
                    ' it is not fetched again until after the number has been generated.
                    If (dsGroupID.Tables(0).Rows(0)("GroupID") = "JL") Then
                        ' The item grid travels as XML inside one TBLCONTROL column, so it is
                        ' parsed, changed and written back as a whole.
                        strINSTJLDetl = ds.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_GrdXml")
                        dsINSTJLDetl = New DataSet
                        dsINSTJLDetl = objTDll.FnXMLToDS(strINSTJLDetl, "")

                        ' ITEMDET must have at least one row; the first row's Coll_ID is copied to
                        ' every item.
                        strcollid = dsINSTJLDetl.Tables("ITEMDET").Rows(0)("Coll_ID")

                        Dim strcollidAsset As String
                        strcollidAsset = FuncGenCodeChk(strUnqID, strcollid, "COLT", strBrID)
                        If strOPRTN = "NC" Or strOPRTN = "GC" Then
                            ' New accounts renumber items from 1, e.g. three items get SeqNo 1, 2
                            ' and 3 whatever the grid sent.
                            For i = 0 To dsINSTJLDetl.Tables("ITEMDET").Rows.Count - 1
                                ' SeqNo and Coll_ID are overwritten in place, so the values the
                                ' grid sent for these two columns are replaced on every item.
                                dsINSTJLDetl.Tables("ITEMDET").Rows(i).Item("SeqNo") = i + 1
                                dsINSTJLDetl.Tables("ITEMDET").Rows(i).Item("Coll_ID") = strcollid
                            Next
                        End If

                        ' Writing back into ds before dsTemp is copied from it means the master
                        ' insert and the unauthorised record both carry the renumbered items.
                        strINSTJLDetl = objTDll.FnDSToXML(dsINSTJLDetl)
                        ds.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_GrdXml") = strINSTJLDetl
                    End If
                    ' When generation changed the number, TBLCONTROL and the address key take the
                    ' new value, and a P010 message tells the user which number was actually used.
                    If ds.Tables("TBLCONTROL").Rows(0)("NewAccountID") <> StrAcctID Then
                        ds.Tables("TBLCONTROL").Rows(0)("NewAccountID") = StrAcctID
                        strScrMVal = ds.Tables("LON_tInstEnt").Rows(0)("BrID") + "|"
                        strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("PrdID") + "|"
                        strScrMVal = strScrMVal + ds.Tables("TBLCONTROL").Rows(0)("NewAccountID")
                        ' The caption of TBLCONTROL.NewAccountID is read from the screen's caption
                        ' XML, so the message names the field as the screen labels it.
                        _ScrXmlCaption = ScrXmlCaption
                        StrtblNm = "TBLCONTROL"
                        StrFldNm = "NewAccountID"
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        ' The caption is passed twice, joined by a pipe, as the parameters of the
                        ' P010 resource text.
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam + "|" + StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                        ' Appended as a "Process" message rather than a "Validation" one, with the
                        ' caption followed by the number actually used, e.g. "<caption> : 500013".
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P010", "Process", (StrMsgParam + " : " + StrAcctID), "")

                        ' ArrChk(0) set here only marks that the number changed. When the save
                        ' path reaches the final status step, that step overwrites this value.
                        ArrRetVal(1) = strErrMsg
                        ArrChk(0) = "0"
                    End If
                End If

                ' dsTemp is the copy sent to the account master, while ds stays whole for the
                ' unauthorised record and the response. Charges are dropped here because they are
                ' rebuilt below as one row per charge ID.
                dsTemp = ds.Copy
                dstmpaddr = ds.Copy
                ' DataTableCollection.Remove by name throws ArgumentException when the table is
                ' absent, so ds must carry TBLOMTASK, SAM_tAddDetl and LON_tAcctCharges.
                dsTemp.Tables.Remove("TBLOMTASK")
                dsTemp.Tables.Remove("SAM_tAddDetl")
                dsTemp.Tables.Remove("LON_tAcctCharges")

                ' For the same reason ds must also hold LON_tJLDetl and TBLCONTROLDEF.
                dstmpaddr.Tables.Remove("LON_tInstEnt")
                dstmpaddr.Tables.Remove("LON_tJLDetl")
                dstmpaddr.Tables.Remove("TBLCONTROL")
                dstmpaddr.Tables.Remove("TBLCONTROLDEF")
                dstmpaddr.Tables.Remove("LON_tAcctCharges")


                If strOPRTN = "NC" Or strOPRTN = "GC" Then

                    ' "0" means the menu needs no approval, so master, JL grid, charges and
                    ' interest parameters are stamped approved by "Auto". Otherwise they are left
                    ' pending with SENDTOEDIT "Y", and an unauthorised record is written later.
                    ArrApprvRetVal = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    If ArrApprvRetVal(0) = "0" Then
                        ' The stamps go onto dsTemp only. ds keeps the values as entered, and ds
                        ' is what the unauthorised record and the response are built from.
                        FnAssignToDS(dsTemp, "LSTAPPRVDBY", "Auto")
                        FnAssignToDS(dsTemp, "LSTAPPRVDDT", strLogDt)
                        FnAssignToDS(dsTemp, "APPROVE", "Y")
                        FnAssignToDS(dsTemp, "REJECT", "N")
                        FnAssignToDS(dsTemp, "SENDTOEDIT", "N")
                    Else
                        FnAssignToDS(dsTemp, "LSTAPPRVDBY", "")
                        FnAssignToDS(dsTemp, "LSTAPPRVDDT", "")
                        FnAssignToDS(dsTemp, "APPROVE", "N")
                        FnAssignToDS(dsTemp, "REJECT", "")
                        FnAssignToDS(dsTemp, "SENDTOEDIT", "Y")
                    End If
                    ' Creator and creation time are set on both approval paths.
                    FnAssignToDS(dsTemp, "CRTDBY", strUID)
                    FnAssignToDS(dsTemp, "CRTDDT", strLogDt)

                    ' The JL grid is read and stamped on every create, whatever the account's
                    ' group.
                    Strds = dsTemp.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_GrdXml")
                    dsObj = New DataSet
                    dsObj = objTDll.FnXMLToDS(Strds, "")

                    ' The grid receives the same approval stamps as the master, plus the creator
                    ' fields, chosen by the same FnChkApprv result.
                    If ArrApprvRetVal(0) = "0" Then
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
                    ' The stamped grid goes back into dsTemp only, serialised with
                    ' FnXMLInAttrFrmt; ds keeps the unstamped grid text.
                    dsTemp.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsObj)


                    '-------->>Added For Grid
                    Dim strchrgID As String
                    ' ChargeID holds all charges of the account as one pipe-separated string in
                    ' the first row, e.g. "C01|C07" becomes two rows. An empty value still yields
                    ' one row with an empty ChargeID, because Split on an empty string returns a
                    ' single empty element.
                    strchrgID = ds.Tables("LON_tAcctCharges").Rows(0)("ChargeID")
                    Dim strcharge() As String
                    ' A trailing pipe adds an empty element, e.g. "C01|C07|" gives three charge
                    ' rows, the last with an empty ChargeID.
                    strcharge = Split(strchrgID, "|")
                    ' The rebuilt table holds only the charge ID and the stamp columns, so no
                    ' other column of the incoming charges reaches the master insert.
                    dtNewAcctCharges.Columns.Add("ChargeID", Type.GetType("System.String"))
                    dtNewAcctCharges.Columns.Add("LSTAPPRVDBY", Type.GetType("System.String"))
                    dtNewAcctCharges.Columns.Add("LSTAPPRVDDT", Type.GetType("System.String"))
                    dtNewAcctCharges.Columns.Add("APPROVE", Type.GetType("System.String"))
                    dtNewAcctCharges.Columns.Add("REJECT", Type.GetType("System.String"))
                    dtNewAcctCharges.Columns.Add("SENDTOEDIT", Type.GetType("System.String"))
                    dtNewAcctCharges.Columns.Add("CRTDBY", Type.GetType("System.String"))
                    dtNewAcctCharges.Columns.Add("CRTDDT", Type.GetType("System.String"))

                    ' The table starts empty, so after each Add the new row sits at index
                    ' intCount.
                    For intCount = 0 To strcharge.Length - 1
                        dtrOMFin = dtNewAcctCharges.NewRow
                        ' The row has to be added before Rows(intCount) can reach it.
                        dtNewAcctCharges.Rows.Add(dtrOMFin)
                        With dtNewAcctCharges.Rows(intCount)
                            .Item("ChargeID") = strcharge(intCount)
                            ' Uses the same approval result as the master stamps, so every charge
                            ' row shares the master's approval state.
                            If ArrApprvRetVal(0) = "0" Then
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
                    ' Given the removed table's name, so the master insert finds LON_tAcctCharges
                    ' under the name it had in ds.
                    dtNewAcctCharges.TableName = "LON_tAcctCharges"
                    dsTemp.Tables.Add(dtNewAcctCharges)
                    ' strXml is rebuilt so the master insert gets the stamped dsTemp with the
                    ' rebuilt charges, not the caller's XML.
                    strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, strErrMsg)
                    '-------<<Added For Grid
                    Dim sFLAG As Boolean = False
                    ' Sized for four elements, but each array is replaced by the one its lookup
                    ' returns.
                    Dim ArrayCheckODRenewal() As String = New String(3) {}
                    Dim ArrayCheckPrdWiseODRenewal() As String = New String(3) {}

                    ' On this path the generated number went into TBLCONTROL only, so
                    ' LON_tInstEnt.AcctID is still the entered account, and that is the account
                    ' whose renewal count is checked.
                    stroldAcctID = ds.Tables("LON_tInstEnt").Rows(0)("AcctID")


                    ' Account-level lookup keyed by branch, product and that account. Its element
                    ' (1) is XML with a Renewal column.
                    ArrayCheckODRenewal = objDAL.FnChkRenewal(strUnqID, strBrID, strPrdID, stroldAcctID)

                    ' Product-level renewal limit, keyed by product only.
                    ArrayCheckPrdWiseODRenewal = objDAL.FnChkPrdRenewal(strUnqID, strPrdID)

                    ' Both parsed tables need a first row with a Renewal column for the comparison
                    ' below.
                    dsRenewal = objTDll.FnXMLToDS(ArrayCheckODRenewal(1), "")
                    dsPrdWiseRenewal = objTDll.FnXMLToDS(ArrayCheckPrdWiseODRenewal(1), "")

                    ' Renewal is refused only when the account's renewal count equals the
                    ' product's; any other value passes. Both lookups must return a row, since
                    ' Rows(0) on an empty table throws.
                    If dsRenewal.Tables(0).Rows(0)("Renewal") = dsPrdWiseRenewal.Tables(0).Rows(0)("Renewal") Then
                        ' On this stop path only ArrChk(1) is written. ArrRetVal(0) has not been
                        ' assigned, so the GC draft delete after this block does not run either.
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "This Account Can't Renewal Again", "Validation", objTDll.FNReadResource("V071", strlang, "MSG"), "")
                        ArrChk(1) = strErrMsg
                    Else


                        ' strGroupID is fetched again by screen here, after the JL grid work above
                        ' has already used the value held before the call.
                        strGroupID = objDAL.FnFetchGroupID(strUnqID, strScrID)

                        dsGroupID = objTDll.FnXMLToDS(strGroupID(1), "")

                        ' Overdue lookup for this account, with the business date as both the
                        ' start and the end of the range.
                        dsODAMT = objTDll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUnqID, dsTemp.Tables("LON_tInstEnt").Rows(0)("AcctID"), dsTemp.Tables("LON_tInstEnt").Rows(0)("PrdID"), dsTemp.Tables("LON_tInstEnt").Rows(0)("BrID"), "0", "65", strBusnDt, strBusnDt, "Collection", ""), "")
                        Dim iCount As Integer
                        ' iCount is the last row index, so rows are scanned whenever ApprRec has
                        ' at least one.
                        iCount = dsODAMT.Tables("ApprRec").Rows.Count - 1
                        If iCount >= 0 Then


                            ' The scan stops at the first qualifying row. For example, rows with
                            ' OptnTypeID "1" and "2", where the second has PendAmt "150", set the
                            ' flag and end the loop.
                            For intCount = 0 To iCount
                                ' Rows with OptnTypeID "1" are ignored. Any other row with a
                                ' nonzero OverDueAmt or PendAmt stops the create with V297.
                                If dsODAMT.Tables("ApprRec").Rows(intCount)("OptnTypeID") <> "1" Then
                                    If dsODAMT.Tables("ApprRec").Rows(intCount)("OverDueAmt") <> "0" Or dsODAMT.Tables("ApprRec").Rows(intCount)("PendAmt") <> "0" Then
                                        sFLAG = True 'Renewal happened skip with validation msg
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                        ' With no open amounts, the master insert runs on strXml built from
                        ' dsTemp.
                        If sFLAG = False Then
                            ' AllowOverride is passed through unchanged to both the insert and JL
                            ' posting.
                            ArrRetVal = objDAL.FnLONInsAcctMst(strUnqID, strXml, AllowOverride, "")
                            ' Jewel-loan posting runs only for auto-approved accounts. For pending
                            ' ones the posting status is set to "-1", so only the master insert
                            ' decides the check below.
                            If ArrApprvRetVal(0) = "0" Then
                                ' Posting receives the same strXml as the master insert, together
                                ' with the user, the business date and the branch from
                                ' LON_tInstEnt.
                                ArrAutoPostRetvalue = ObjAutoRen.FnJLPosting(strUnqID, strUID, strBusnDt, strBrID, strXml, AllowOverride, Nothing)
                            Else
                                ArrAutoPostRetvalue(0) = "-1"
                            End If
                            ' From here strErrMsg continues from the messages the insert returned,
                            ' and later steps append to it.
                            strErrMsg = ArrRetVal(1)
                            ' The ID returned by the insert, not StrAcctID, keys the address save
                            ' further down.
                            stroldAcctID = ArrRetVal(2)
                            ' A posting failure after a successful master insert skips the
                            ' interest parameters, the address and the unauthorised record.
                            If ArrRetVal(0) = "-1" And ArrAutoPostRetvalue(0) = "-1" Then
                                ' A copy is added because a DataTable can belong to only one
                                ' DataSet; adding ds's own TBLCONTROL would throw
                                ' ArgumentException.
                                dt = ds.Tables("TBLCONTROL").Copy
                                dsparam.Tables.Add(dt)
                                strparam = dsparam.Tables("TBLCONTROL").Rows(0)("IntParam")
                                ' With no IntParam XML the interest parameter steps are skipped
                                ' and the insert status carries on to the address save.
                                If strparam <> "" Then
                                    ' dsparam is replaced by the parsed IntParam XML, so the
                                    ' TBLCONTROL copy is not what gets stamped.
                                    dsparam = objTDll.FnXMLToDS(strparam, "")
                                    If ArrApprvRetVal(0) = "0" Then
                                        ' The stamp names here are mixed case, e.g. LstApprvdBy,
                                        ' unlike the upper-case names used on dsTemp.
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
                                    ' Entered parameters go as element-format XML and product
                                    ' parameters as plain DataSet XML; FnInsActIntParam receives
                                    ' both.
                                    strparam = objTDll.FnXMLInEltFrmt(dsparam)

                                    ' From here each call overwrites ArrRetVal, and each later
                                    ' step runs only while the latest call returned "-1".
                                    ArrRetVal = objparam.FnGetPrdIntParam(strUnqID, strPrdID, StrAcctID, "")
                                    ' DSINT holds the product's own interest parameters, read from
                                    ' element (1) of the lookup.
                                    DSINT = objTDll.FnXMLToDS(ArrRetVal(1), "")

                                    CallIntParam(DSINT)
                                    strIntParam = objTDll.FnDSToXML(DSINT)

                                    If ArrApprvRetVal(0) = "0" Then
                                        ' Only auto-approved accounts get a rate detail row. It is
                                        ' read from the first row of the ROI XML in TBLCONTROL
                                        ' (EffDate, GrossROI, NETROI).
                                        ArrRetVal = objparam.FnInsActIntParam(strUnqID, strBrID, strPrdID, strparam, strIntParam, StrAcctID, "Y")
                                        If ArrRetVal(0) = "-1" Then
                                            Dim strEffDate As String
                                            Dim decGrossROI As Double
                                            Dim decNetROI As Double
                                            ' The ROI XML is parsed again for each of the three
                                            ' values. GrossROI and NETROI are converted to Double
                                            ' on assignment, so they must be numeric text.
                                            strEffDate = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("ROI"), "").Tables(0).Rows(0)("EffDate")
                                            decGrossROI = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("ROI"), "").Tables(0).Rows(0)("GrossROI")
                                            decNetROI = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("ROI"), "").Tables(0).Rows(0)("NETROI")
                                            ' The rate row is stamped with the business date and
                                            ' the user. Its status becomes ArrRetVal(0) for the
                                            ' address and approval steps.
                                            ArrRetVal = objDAL.FnInsIntRateDetl(strUnqID, strBrID, strPrdID, StrAcctID, strEffDate, decGrossROI, decNetROI, strBusnDt, strUID)
                                        End If
                                    Else
                                        ' Pending accounts get no rate detail row; this insert's
                                        ' status is what the following steps test.
                                        ArrRetVal = objparam.FnInsActIntParam(strUnqID, strBrID, strPrdID, strparam, strIntParam, StrAcctID, "N")
                                    End If
                                End If

                                    ' Reached after the interest steps when IntParam was present,
                                    ' or straight after a successful insert and posting when it
                                    ' was empty.
                                    If ArrRetVal(0) = "-1" Then
                                        ' The address save needs both an account-level address
                                        ' flag of "Y" and a non-empty AddressHdn. Otherwise
                                        ' ArrRetVal carries on unchanged to the approval check.
                                        If dsTemp.Tables("LON_tInstEnt").Rows(0)("AcctLevelAdd") = "Y" Then
                                            If dsTemp.Tables("TBLCONTROL").Rows(0)("AddressHdn") <> "" Then
                                                ' dsMain is filled from AddressHdn under the
                                                ' BrID|PrdID|AccountID key in strScrMVal, with the
                                                ' operation code passed through.
                                                FnAssignAddsToDS(dsMain, "LON", strScrMVal, 1, dsTemp.Tables("TBLCONTROL").Rows(0)("AddressHdn"), strLogDt, strUID, strOPRTN, "")
                                                ' dsScrMtr keeps every address row for the response,
                                                ' while dsMain may lose rows with Status "U" before
                                                ' the save.
                                                dsScrMtr = dsMain.Copy
                                                '' removes records with opertn flg 'u'
                                                If strOPRTN = "MC" Then
                                                    ' Runs backwards so RemoveAt does not shift rows
                                                    ' still to be checked.
                                                    For IntCnt As Integer = dsMain.Tables("ITEMDET").Rows.Count - 1 To 0 Step -1
                                                        If dsMain.Tables("ITEMDET").Rows(IntCnt).Item("Status") = "U" Then
                                                            dsMain.Tables("ITEMDET").Rows.RemoveAt(IntCnt)
                                                        End If
                                                    Next
                                                End If
                                                ' Keyed by the ID the master insert returned, not by
                                                ' StrAcctID.
                                                ArrRetVal = objAdds.FuncSetToDB(strUnqID, objTDll.FnXMLInAttrFrmt(dsMain), stroldAcctID, "")
                                                ' ds is updated after the save whatever its result,
                                                ' so the response and the unauthorised record show
                                                ' the full address set.
                                                ds.Tables("SAM_tAddDetl").Rows(0).Item("Address") = objTDll.FnXMLInAttrFrmt(dsScrMtr)
                                                ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsScrMtr)
                                                ' A failed address save leaves ArrRetVal(0) at "0",
                                                ' so no unauthorised record is written and the call
                                                ' reports failure.
                                                If ArrRetVal(0) = "0" Then
                                                    'Insert Failed
                                                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                                                End If
                                            End If
                                        End If
                                    End If
                                    If ArrRetVal(0) = "-1" Then
                                        ' "-1" means approval is required, so the full ds,
                                        ' including addresses and charges, is stored as an
                                        ' unauthorised record. Otherwise the save already stands.
                                        ArrRetVal = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                                        If ArrRetVal(0) = "-1" Then
                                            ' The whole ds goes into the unauthorised record, not
                                            ' the stamped dsTemp.
                                            ArrRetVal = FnSetUnAuthorize(objTDll.FnDSToXML(ds), strUnqID, strOPRTN, strLogDt, strUID)
                                            ' A failed unauthorised write appends V017 and leaves
                                            ' "0", so the call reports failure even though the
                                            ' master insert has already been saved.
                                            If ArrRetVal(0) = "0" Then
                                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                                            End If
                                        Else
                                            ArrRetVal(0) = "-1" 'Commiting the Insert
                                        End If
                                    End If
                                    ' This is the only place on the create path that sets the
                                    ' status after a save. Each stop above leaves ArrChk(0) as it
                                    ' was.
                                    If ArrRetVal(0) = "-1" Then
                                        ArrChk(0) = "-1"
                                    Else
                                        ArrChk(0) = "0"
                                    End If
                                    ' The response is built from ds, so it carries the generated
                                    ' number, the renumbered JL grid and the address set, but not
                                    ' the stamps placed on dsTemp.
                                    ArrChk(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            Else
                                ' Reached when the master insert or JL posting did not return
                                ' "-1". ArrChk(1) gets the plain message text instead of response
                                ' XML.
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V071", "Validation", objTDll.FNReadResource("V071", strlang, "MSG"), "")
                                ArrChk(1) = strErrMsg
                            End If
                        Else
                            ' Open overdue or pending amounts stop the create before anything is
                            ' saved.
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V297", "Validation", objTDll.FNReadResource("V297", strlang, "MSG"), "")
                            ArrChk(1) = strErrMsg
                        End If
                    End If

                    ' Only GC removes the saved draft, keyed by HDU_PK_ID from TBLCONTROLDEF.
                    ' ArrChk is already filled at this point, so this result and any V017 added
                    ' here do not change the returned array.
                    If strOPRTN = "GC" And ArrRetVal(0) = "-1" Then
                        ArrRetVal = objDraft.FnDeleteDraft(strUnqID, strKeyID)
                        If ArrRetVal(0) = "0" Then
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        Else
                            ArrRetVal(1) = strErrMsg
                        End If
                    End If
                ElseIf strOPRTN = "MC" Then
                    ' Modification keeps the entered account number; no number is generated.
                    StrAcctID = ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
                    ' On modification strGroupID is not fetched again, so the group XML must
                    ' already be on the instance.
                    dsGroupID = objTDll.FnXMLToDS(strGroupID(1), "")

                    If (dsGroupID.Tables(0).Rows(0)("GroupID") = "JL") Then
                        ' Read from dsTemp, which was copied from ds just before.
                        strINSTJLDetl = dsTemp.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_GrdXml")

                        dsINSTJLDetl = New DataSet
                        dsINSTJLDetl = objTDll.FnXMLToDS(strINSTJLDetl, "")

                        ' As on create, ITEMDET needs at least one row, and its first Coll_ID is
                        ' applied to every item.
                        strcollid = dsINSTJLDetl.Tables("ITEMDET").Rows(0).Item("Coll_ID")

                        ' Starts at 1, so new items never get a number below 2; e.g. if every item
                        ' arrives blank, they become 2, 3 and 4.
                        Dim iMaxSeq As Integer = 1
                        For i = 0 To dsINSTJLDetl.Tables("ITEMDET").Rows.Count - 1
                            ' A blank SeqNo (a single space) marks an item added during
                            ' modification and is treated as 0.
                            If dsINSTJLDetl.Tables("ITEMDET").Rows(i).Item("SeqNo") = " " Then
                                dsINSTJLDetl.Tables("ITEMDET").Rows(i).Item("SeqNo") = "0"
                            End If

                            ' CDbl needs numeric text. Only a single space is turned into 0, so an
                            ' empty string or other text in SeqNo throws InvalidCastException.
                            If iMaxSeq < CDbl(dsINSTJLDetl.Tables("ITEMDET").Rows(i).Item("SeqNo")) Then
                                iMaxSeq = dsINSTJLDetl.Tables("ITEMDET").Rows(i).Item("SeqNo")
                            End If
                        Next
                        For i = 0 To dsINSTJLDetl.Tables("ITEMDET").Rows.Count - 1
                            ' New items are numbered after the highest existing one, e.g. 1, 2,
                            ' blank, blank becomes 1, 2, 3, 4. With a single existing item they
                            ' start at 2.
                            If iMaxSeq >= 1 And dsINSTJLDetl.Tables("ITEMDET").Rows(i).Item("SeqNo") = "0" Then
                                ' For example, SeqNo "1", "3" and " " give iMaxSeq 3, so the blank
                                ' item becomes 4.
                                dsINSTJLDetl.Tables("ITEMDET").Rows(i).Item("SeqNo") = iMaxSeq + 1
                                iMaxSeq = iMaxSeq + 1
                            End If
                            ' Coll_ID is overwritten on every item, the existing ones included.
                            dsINSTJLDetl.Tables("ITEMDET").Rows(i).Item("Coll_ID") = strcollid
                        Next

                        ' Written to both dsTemp and ds, so the master update, the unauthorised
                        ' record and the response all see the same numbering.
                        strINSTJLDetl = objTDll.FnDSToXML(dsINSTJLDetl)
                        dsTemp.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_GrdXml") = strINSTJLDetl
                        ds.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_GrdXml") = strINSTJLDetl
                    End If
                    ' The master always records strUID as modifier. Every modification sends the
                    ' JL grid back with SENDTOEDIT "Y".
                    FnAssignToDS(dsTemp, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsTemp, "LSTMODBY", strUID)
                    ' The grid stamped here is the renumbered one just written into dsTemp, or the
                    ' grid as received for other groups.
                    Strds = dsTemp.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_GrdXml")
                    dsObj = New DataSet
                    dsObj = objTDll.FnXMLToDS(Strds, "")
                    FnAssignToDS(dsObj, "SENDTOEDIT", "Y")
                    FnAssignToDS(dsObj, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsObj, "LSTMODBY", strUID)
                    ' As on create, only dsTemp carries the stamped grid.
                    dsTemp.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsObj)

                    '-------->>Added For Grid
                    Dim strchrgID As String
                    ' Same rules as on create: only the first row's ChargeID is read, split on
                    ' "|".
                    strchrgID = ds.Tables("LON_tAcctCharges").Rows(0)("ChargeID")
                    Dim strcharge() As String
                    strcharge = Split(strchrgID, "|")

                    ' On modification the rebuilt charge rows carry the charge ID and the
                    ' modification stamps, one row per pipe-separated charge ID.
                    dtNewAcctCharges.Columns.Add("ChargeID", Type.GetType("System.String"))
                    dtNewAcctCharges.Columns.Add("LSTMODDT", Type.GetType("System.String"))
                    dtNewAcctCharges.Columns.Add("LSTMODBY", Type.GetType("System.String"))

                    For intCount = 0 To strcharge.Length - 1
                        dtrOMFin = dtNewAcctCharges.NewRow
                        dtNewAcctCharges.Rows.Add(dtrOMFin)
                        With dtNewAcctCharges.Rows(intCount)
                            .Item("ChargeID") = strcharge(intCount)
                            If ArrApprvRetVal(0) = "0" Then
                                .Item("LSTMODDT") = strLogDt
                                .Item("LSTMODBY") = "Auto"
                            Else
                                .Item("LSTMODDT") = strLogDt
                                .Item("LSTMODBY") = strUID
                            End If
                        End With
                    Next
                    dtNewAcctCharges.TableName = "LON_tAcctCharges"
                    ' dsTemp lost its original LON_tAcctCharges at the copy step, so this is the
                    ' only charges table the update receives.
                    dsTemp.Tables.Add(dtNewAcctCharges)
                    '-------<<Added For Grid
                    dsTemp.Tables("LON_tInstEnt").Rows(0)("AcctID") = dsTemp.Tables("TBLCONTROL").Rows(0)("NewAccountID")
                    ' The line above copies NewAccountID into LON_tInstEnt.AcctID, so the update
                    ' is keyed on the TBLCONTROL value.
                    ArrRetVal = objDAL.FnLONUpdAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, strErrMsg), AllowOverride, "")
                    ' strErrMsg continues from the update's messages.
                    strErrMsg = ArrRetVal(1)
                    ' The ID returned by the update keys the address save.
                    stroldAcctID = ArrRetVal(2)
                    If ArrRetVal(0) = "-1" Then
                        dt = ds.Tables("TBLCONTROL").Copy
                        dsparam.Tables.Add(dt)
                        strparam = dsparam.Tables("TBLCONTROL").Rows(0)("IntParam")
                        ' The IntParam XML from the TBLCONTROL copy becomes dsparam and receives
                        ' only modification stamps.
                        dsparam = objTDll.FnXMLToDS(strparam, "")
                        ' LSTMODBY is "Auto" or strUID, decided by the same test used for the
                        ' charge rows.
                        If ArrApprvRetVal(0) = "0" Then
                            FnAssignToDS(dsparam, "LSTMODDT", strLogDt)
                            FnAssignToDS(dsparam, "LSTMODBY", "Auto")
                        Else
                            FnAssignToDS(dsparam, "LSTMODDT", strLogDt)
                            FnAssignToDS(dsparam, "LSTMODBY", strUID)
                        End If
                        CallIntParam(dsparam)
                        strparam = objTDll.FnXMLInEltFrmt(dsparam)
                        ' Same product interest lookup as on create, keyed by the entered account
                        ' number.
                        ArrRetVal = objparam.FnGetPrdIntParam(strUnqID, strPrdID, StrAcctID, "")
                        DSINT = objTDll.FnXMLToDS(ArrRetVal(1), "")
                        CallIntParam(DSINT)
                        strIntParam = objTDll.FnDSToXML(DSINT)
                        ' On success the interest step's message is replaced with the master
                        ' update's messages.
                        ArrRetVal = objparam.FnUpdActIntParam(strUnqID, strBrID, strPrdID, strparam, strIntParam, StrAcctID, "M", "N")
                        If ArrRetVal(0) = "-1" Then
                            ArrRetVal(1) = strErrMsg
                        End If
                    End If

                    ' The address save on modification follows the same rules as on create, keyed
                    ' by the ID the update returned.
                    If ArrRetVal(0) = "-1" Then
                        If dsTemp.Tables("LON_tInstEnt").Rows(0)("AcctLevelAdd") = "Y" Then
                            If dsTemp.Tables("TBLCONTROL").Rows(0)("AddressHdn") <> "" Then
                                FnAssignAddsToDS(dsMain, "LON", strScrMVal, 1, dsTemp.Tables("TBLCONTROL").Rows(0)("AddressHdn"), strLogDt, strUID, strOPRTN, "")
                                dsScrMtr = dsMain.Copy
                                If strOPRTN = "MC" Then
                                    '' removes records with opertn flg 'u'
                                    For IntCnt As Integer = dsMain.Tables("ITEMDET").Rows.Count - 1 To 0 Step -1
                                        If dsMain.Tables("ITEMDET").Rows(IntCnt).Item("Status") = "U" Then
                                            dsMain.Tables("ITEMDET").Rows.RemoveAt(IntCnt)
                                        End If
                                    Next
                                End If
                                ' The pruned rows go to FuncSetToDB keyed by stroldAcctID; ds then
                                ' receives the unpruned set.
                                ArrRetVal = objAdds.FuncSetToDB(strUnqID, objTDll.FnXMLInAttrFrmt(dsMain), stroldAcctID, "")
                                ds.Tables("SAM_tAddDetl").Rows(0).Item("Address") = objTDll.FnXMLInAttrFrmt(dsScrMtr)
                                ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsScrMtr)
                                If ArrRetVal(0) = "0" Then
                                    'Insert Failed
                                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                                End If
                            End If
                        End If
                    End If

                    If ArrRetVal(0) = "-1" Then
                        ' After a successful update and address save, approval decides whether the
                        ' modification is also held as an unauthorised record.
                        ArrRetVal = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                        If ArrRetVal(0) = "-1" Then
                            ' The operation code is passed along, so the record is stored as a
                            ' modification.
                            ArrRetVal = FnSetUnAuthorize(objTDll.FnDSToXML(ds), strUnqID, strOPRTN, strLogDt, strUID)
                            If ArrRetVal(0) = "0" Then
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                            End If
                        Else
                            ArrRetVal(0) = "-1" 'Commiting the Modify
                        End If
                    End If
                    If ArrRetVal(0) = "-1" Then
                        ArrChk(0) = "-1"
                    Else
                        ArrChk(0) = "0"
                    End If
                    ' As on create, the response comes from ds with all accumulated messages.
                    ArrChk(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                End If
                ' Every NC, GC or MC call on these screens returns here.
                Return ArrChk
            Else
                ' Other screens follow the same create and modify flow, without the renewal check,
                ' the overdue check or JL posting.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
                ' Unlike the jewel-loan screens, strUID and strScrID are not read from the
                ' environment here. The stamps use the values already held on the instance.
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

                ' Same first-row and text rules as on the jewel-loan screens.
                strBrID = ds.Tables("LON_tInstEnt").Rows(0)("BrID")
                strPrdID = ds.Tables("LON_tInstEnt").Rows(0)("PrdID")
                StrAcctID = ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
                strScrMVal = ds.Tables("LON_tInstEnt").Rows(0)("BrID") + "|"
                strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("PrdID") + "|"
                ' On these screens the address key ends with LON_tInstEnt.AcctID.
                strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
                strKeyID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strBusnDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    ' Same number generation, except that the requested number is
                    ' LON_tInstEnt.AcctID.
                    strPurpose = objDAL.FunGetAutoGenPurp(strUnqID, strPrdID)
                    dsPurpose = objTDll.FnXMLToDS(strPurpose(1), "")
                    ' The generated number replaces LON_tInstEnt.AcctID itself, and the P010 block
                    ' below reports the change.
                    StrAcctID = FuncGenCodeChk(strUnqID, ds.Tables("LON_tInstEnt").Rows(0)("AcctID"), dsPurpose.Tables(0).Rows(0)("AutoGenPurp"), strBrID)
                    ' strGroupID is used as held; this method never fetches it on these screens.
                    dsGroupID = objTDll.FnXMLToDS(strGroupID(1), "")
                    If (dsGroupID.Tables(0).Rows(0)("GroupID") = "JL") Then
                        ' Same JL grid handling as on the jewel-loan screens: the first Coll_ID is
                        ' copied to all items, and items are renumbered from 1.
                        strINSTJLDetl = ds.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_GrdXml")
                        dsINSTJLDetl = New DataSet
                        dsINSTJLDetl = objTDll.FnXMLToDS(strINSTJLDetl, "")
                        strcollid = dsINSTJLDetl.Tables("ITEMDET").Rows(0).Item("Coll_ID")

                        Dim strcollidAsset As String
                        strcollidAsset = FuncGenCodeChk(strUnqID, strcollid, "COLT", strBrID)
                        If strOPRTN = "NC" Or strOPRTN = "GC" Then
                            For i = 0 To dsINSTJLDetl.Tables("ITEMDET").Rows.Count - 1
                                dsINSTJLDetl.Tables("ITEMDET").Rows(i).Item("SeqNo") = i + 1
                                dsINSTJLDetl.Tables("ITEMDET").Rows(i).Item("Coll_ID") = strcollid
                            Next
                        End If
                        strINSTJLDetl = objTDll.FnDSToXML(dsINSTJLDetl)
                        ds.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_GrdXml") = strINSTJLDetl
                    End If
                    ' When the generated number differs, LON_tInstEnt.AcctID itself takes it, so
                    ' the dsTemp copied next carries it to the master insert.
                    If ds.Tables("LON_tInstEnt").Rows(0)("AcctID") <> StrAcctID Then
                        ds.Tables("LON_tInstEnt").Rows(0)("AcctID") = StrAcctID
                        strScrMVal = ds.Tables("LON_tInstEnt").Rows(0)("BrID") + "|"
                        strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("PrdID") + "|"
                        strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
                        _ScrXmlCaption = ScrXmlCaption
                        ' The caption is taken from LON_tInstEnt.AcctID, the field these screens
                        ' number from.
                        StrtblNm = "LON_tInstEnt"
                        StrFldNm = "AcctID"
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam + "|" + StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P010", "Process", (StrMsgParam + " : " + StrAcctID), "")

                        ArrRetVal(1) = strErrMsg
                        ' As on the other screens, the final status step overwrites this when it
                        ' is reached.
                        ArrChk(0) = "0"
                    End If
                End If

                ' Same copy and remove steps, with the same need for every named table to exist in
                ' ds.
                dsTemp = ds.Copy
                dstmpaddr = ds.Copy
                dsTemp.Tables.Remove("TBLOMTASK")
                dsTemp.Tables.Remove("SAM_tAddDetl")
                dsTemp.Tables.Remove("LON_tAcctCharges")

                dstmpaddr.Tables.Remove("LON_tInstEnt")
                dstmpaddr.Tables.Remove("LON_tJLDetl")
                dstmpaddr.Tables.Remove("TBLCONTROL")
                dstmpaddr.Tables.Remove("TBLCONTROLDEF")
                dstmpaddr.Tables.Remove("LON_tAcctCharges")

                If strOPRTN = "NC" Or strOPRTN = "GC" Then

                    ' This result drives every stamp on this path. A second FnChkApprv call later
                    ' decides the unauthorised record.
                    ArrApprvRetVal = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    If ArrApprvRetVal(0) = "0" Then
                        FnAssignToDS(dsTemp, "LSTAPPRVDBY", "Auto")
                        FnAssignToDS(dsTemp, "LSTAPPRVDDT", strLogDt)
                        FnAssignToDS(dsTemp, "APPROVE", "Y")
                        FnAssignToDS(dsTemp, "REJECT", "N")
                        FnAssignToDS(dsTemp, "SENDTOEDIT", "N")
                    Else
                        FnAssignToDS(dsTemp, "LSTAPPRVDBY", "")
                        FnAssignToDS(dsTemp, "LSTAPPRVDDT", "")
                        FnAssignToDS(dsTemp, "APPROVE", "N")
                        FnAssignToDS(dsTemp, "REJECT", "")
                        FnAssignToDS(dsTemp, "SENDTOEDIT", "Y")
                    End If
                    FnAssignToDS(dsTemp, "CRTDBY", strUID)
                    FnAssignToDS(dsTemp, "CRTDDT", strLogDt)

                    ' Here too the JL grid is stamped on every create, whatever the account's
                    ' group.
                    Strds = dsTemp.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_GrdXml")
                    dsObj = New DataSet
                    dsObj = objTDll.FnXMLToDS(Strds, "")

                    If ArrApprvRetVal(0) = "0" Then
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
                    dsTemp.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsObj)


                    '-------->>Added For Grid
                    Dim strchrgID As String
                    ' Same split rules as before, so an empty ChargeID still yields one empty
                    ' charge row.
                    strchrgID = ds.Tables("LON_tAcctCharges").Rows(0)("ChargeID")
                    Dim strcharge() As String
                    strcharge = Split(strchrgID, "|")
                    dtNewAcctCharges.Columns.Add("ChargeID", Type.GetType("System.String"))
                    dtNewAcctCharges.Columns.Add("LSTAPPRVDBY", Type.GetType("System.String"))
                    dtNewAcctCharges.Columns.Add("LSTAPPRVDDT", Type.GetType("System.String"))
                    dtNewAcctCharges.Columns.Add("APPROVE", Type.GetType("System.String"))
                    dtNewAcctCharges.Columns.Add("REJECT", Type.GetType("System.String"))
                    dtNewAcctCharges.Columns.Add("SENDTOEDIT", Type.GetType("System.String"))
                    dtNewAcctCharges.Columns.Add("CRTDBY", Type.GetType("System.String"))
                    dtNewAcctCharges.Columns.Add("CRTDDT", Type.GetType("System.String"))

                    For intCount = 0 To strcharge.Length - 1
                        dtrOMFin = dtNewAcctCharges.NewRow
                        dtNewAcctCharges.Rows.Add(dtrOMFin)
                        With dtNewAcctCharges.Rows(intCount)
                            .Item("ChargeID") = strcharge(intCount)
                            If ArrApprvRetVal(0) = "0" Then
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
                    dtNewAcctCharges.TableName = "LON_tAcctCharges"
                    dsTemp.Tables.Add(dtNewAcctCharges)
                    ' As before, strXml is rebuilt from the stamped dsTemp so the insert sees the
                    ' rebuilt charges.
                    strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, strErrMsg)
                    '-------<<Added For Grid
                    ArrRetVal = objDAL.FnLONInsAcctMst(strUnqID, strXml, AllowOverride, "")
                    strErrMsg = ArrRetVal(1)
                    ' This returned ID keys the address save further down.
                    stroldAcctID = ArrRetVal(2)
                    ' Here an empty IntParam leaves ArrRetVal at the insert's "-1", so the address
                    ' and unauthorised steps still run.
                    If ArrRetVal(0) = "-1" Then
                        dt = ds.Tables("TBLCONTROL").Copy
                        dsparam.Tables.Add(dt)
                        ' Same TBLCONTROL copy step, followed by the empty-IntParam test.
                        strparam = dsparam.Tables("TBLCONTROL").Rows(0)("IntParam")
                        If strparam <> "" Then
                            dsparam = objTDll.FnXMLToDS(strparam, "")
                            If ArrApprvRetVal(0) = "0" Then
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

                            ' Keyed by StrAcctID, which on create is the generated number.
                            ArrRetVal = objparam.FnGetPrdIntParam(strUnqID, strPrdID, StrAcctID, "")
                            DSINT = objTDll.FnXMLToDS(ArrRetVal(1), "")

                            CallIntParam(DSINT)
                            strIntParam = objTDll.FnDSToXML(DSINT)

                            If ArrApprvRetVal(0) = "0" Then
                                ' Auto-approved accounts get "Y" plus a rate detail row from the
                                ' first ROI row. Pending accounts get "N" and no rate row.
                                ArrRetVal = objparam.FnInsActIntParam(strUnqID, strBrID, strPrdID, strparam, strIntParam, StrAcctID, "Y")
                                If ArrRetVal(0) = "-1" Then
                                    Dim strEffDate As String
                                    Dim decGrossROI As Double
                                    Dim decNetROI As Double
                                    strEffDate = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("ROI"), "").Tables(0).Rows(0)("EffDate")
                                    decGrossROI = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("ROI"), "").Tables(0).Rows(0)("GrossROI")
                                    decNetROI = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("ROI"), "").Tables(0).Rows(0)("NETROI")
                                    ArrRetVal = objDAL.FnInsIntRateDetl(strUnqID, strBrID, strPrdID, StrAcctID, strEffDate, decGrossROI, decNetROI, strBusnDt, strUID)
                                End If
                            Else
                                ArrRetVal = objparam.FnInsActIntParam(strUnqID, strBrID, strPrdID, strparam, strIntParam, StrAcctID, "N")
                            End If
                        End If
                    End If

                    ' The delete result becomes ArrRetVal, so a failed draft delete also stops the
                    ' address save and the unauthorised record.
                    If strOPRTN = "GC" And ArrRetVal(0) = "-1" Then
                        ' The draft is deleted by the HDU_PK_ID read from TBLCONTROLDEF.
                        ArrRetVal = objDraft.FnDeleteDraft(strUnqID, strKeyID)
                        ' A failed delete appends V017 and leaves "0", so the address save and the
                        ' unauthorised step are skipped.
                        If ArrRetVal(0) = "0" Then
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        Else
                            ' On a successful delete, ArrRetVal(1) takes the accumulated messages.
                            ArrRetVal(1) = strErrMsg
                        End If
                    End If
                ElseIf strOPRTN = "MC" Then
                    ' Modification keeps LON_tInstEnt.AcctID as entered.
                    StrAcctID = ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
                    dsGroupID = objTDll.FnXMLToDS(strGroupID(1), "")

                    If (dsGroupID.Tables(0).Rows(0)("GroupID") = "JL") Then
                        ' Same renumbering as on the jewel-loan screens: blanks get numbers after
                        ' the highest existing SeqNo, starting no lower than 2.
                        strINSTJLDetl = dsTemp.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_GrdXml")

                        dsINSTJLDetl = New DataSet
                        dsINSTJLDetl = objTDll.FnXMLToDS(strINSTJLDetl, "")

                        strcollid = dsINSTJLDetl.Tables("ITEMDET").Rows(0).Item("Coll_ID")

                        Dim iMaxSeq As Integer = 1
                        For i = 0 To dsINSTJLDetl.Tables("ITEMDET").Rows.Count - 1
                            If dsINSTJLDetl.Tables("ITEMDET").Rows(i).Item("SeqNo") = " " Then
                                dsINSTJLDetl.Tables("ITEMDET").Rows(i).Item("SeqNo") = "0"
                            End If

                            If iMaxSeq < CDbl(dsINSTJLDetl.Tables("ITEMDET").Rows(i).Item("SeqNo")) Then
                                iMaxSeq = dsINSTJLDetl.Tables("ITEMDET").Rows(i).Item("SeqNo")
                            End If
                        Next
                        For i = 0 To dsINSTJLDetl.Tables("ITEMDET").Rows.Count - 1
                            If iMaxSeq >= 1 And dsINSTJLDetl.Tables("ITEMDET").Rows(i).Item("SeqNo") = "0" Then
                                dsINSTJLDetl.Tables("ITEMDET").Rows(i).Item("SeqNo") = iMaxSeq + 1
                                iMaxSeq = iMaxSeq + 1
                            End If
                            dsINSTJLDetl.Tables("ITEMDET").Rows(i).Item("Coll_ID") = strcollid
                        Next

                        strINSTJLDetl = objTDll.FnDSToXML(dsINSTJLDetl)
                        dsTemp.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_GrdXml") = strINSTJLDetl
                        ' Both copies are updated, as on the jewel-loan screens.
                        ds.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_GrdXml") = strINSTJLDetl
                    End If

                    ' Modification stamps use strUID, as held on the instance.
                    FnAssignToDS(dsTemp, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsTemp, "LSTMODBY", strUID)
                    Strds = dsTemp.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_GrdXml")
                    dsObj = New DataSet
                    dsObj = objTDll.FnXMLToDS(Strds, "")
                    FnAssignToDS(dsObj, "SENDTOEDIT", "Y")
                    FnAssignToDS(dsObj, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsObj, "LSTMODBY", strUID)
                    dsTemp.Tables("TBLCONTROL").Rows(0)("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsObj)

                    '-------->>Added For Grid
                    Dim strchrgID As String
                    strchrgID = ds.Tables("LON_tAcctCharges").Rows(0)("ChargeID")
                    Dim strcharge() As String
                    strcharge = Split(strchrgID, "|")

                    ' Modification charge rows carry only ChargeID, LSTMODDT and LSTMODBY.
                    dtNewAcctCharges.Columns.Add("ChargeID", Type.GetType("System.String"))
                    dtNewAcctCharges.Columns.Add("LSTMODDT", Type.GetType("System.String"))
                    dtNewAcctCharges.Columns.Add("LSTMODBY", Type.GetType("System.String"))

                    For intCount = 0 To strcharge.Length - 1
                        dtrOMFin = dtNewAcctCharges.NewRow
                        dtNewAcctCharges.Rows.Add(dtrOMFin)
                        With dtNewAcctCharges.Rows(intCount)
                            .Item("ChargeID") = strcharge(intCount)
                            If ArrApprvRetVal(0) = "0" Then
                                .Item("LSTMODDT") = strLogDt
                                .Item("LSTMODBY") = "Auto"
                            Else
                                .Item("LSTMODDT") = strLogDt
                                .Item("LSTMODBY") = strUID
                            End If
                        End With
                    Next
                    dtNewAcctCharges.TableName = "LON_tAcctCharges"
                    dsTemp.Tables.Add(dtNewAcctCharges)
                    '-------<<Added For Grid
                    ArrRetVal = objDAL.FnLONUpdAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, strErrMsg), AllowOverride, "")
                    strErrMsg = ArrRetVal(1)
                    ' This returned ID keys the FuncSetToDB address save below.
                    stroldAcctID = ArrRetVal(2)
                    If ArrRetVal(0) = "-1" Then
                        dt = ds.Tables("TBLCONTROL").Copy
                        dsparam.Tables.Add(dt)
                        ' The IntParam XML is parsed directly into dsparam for the modification
                        ' stamps.
                        strparam = dsparam.Tables("TBLCONTROL").Rows(0)("IntParam")
                        dsparam = objTDll.FnXMLToDS(strparam, "")
                        If ArrApprvRetVal(0) = "0" Then
                            FnAssignToDS(dsparam, "LSTMODDT", strLogDt)
                            FnAssignToDS(dsparam, "LSTMODBY", "Auto")
                        Else
                            FnAssignToDS(dsparam, "LSTMODDT", strLogDt)
                            FnAssignToDS(dsparam, "LSTMODBY", strUID)
                        End If
                        CallIntParam(dsparam)
                        strparam = objTDll.FnXMLInEltFrmt(dsparam)
                        ArrRetVal = objparam.FnGetPrdIntParam(strUnqID, strPrdID, StrAcctID, "")
                        DSINT = objTDll.FnXMLToDS(ArrRetVal(1), "")
                        CallIntParam(DSINT)
                        strIntParam = objTDll.FnDSToXML(DSINT)
                        ' The "M" and "N" flags are passed as given.
                        ArrRetVal = objparam.FnUpdActIntParam(strUnqID, strBrID, strPrdID, strparam, strIntParam, StrAcctID, "M", "N")
                        If ArrRetVal(0) = "-1" Then
                            ' On success, the update's messages replace the interest step's
                            ' message.
                            ArrRetVal(1) = strErrMsg
                        End If
                    End If
                End If

                ' The address save runs after both create and modify. ArrRetVal here is the status
                ' of the last step of whichever branch ran.
                If ArrRetVal(0) = "-1" Then
                    ' Same conditions as before: AcctLevelAdd "Y" and a non-empty AddressHdn.
                    If dsTemp.Tables("LON_tInstEnt").Rows(0)("AcctLevelAdd") = "Y" Then
                        If dsTemp.Tables("TBLCONTROL").Rows(0)("AddressHdn") <> "" Then
                            ' On create, strScrMVal holds the generated number when it changed,
                            ' because the key was rebuilt in the P010 block.
                            FnAssignAddsToDS(dsMain, "LON", strScrMVal, 1, dsTemp.Tables("TBLCONTROL").Rows(0)("AddressHdn"), strLogDt, strUID, strOPRTN, "")
                            ' dsScrMtr keeps the unpruned rows for ds and the response.
                            dsScrMtr = dsMain.Copy
                            If strOPRTN = "MC" Then
                                ' The loop runs backwards, as in the other branches, so RemoveAt
                                ' does not skip rows.
                                For IntCnt As Integer = dsMain.Tables("ITEMDET").Rows.Count - 1 To 0 Step -1
                                    If dsMain.Tables("ITEMDET").Rows(IntCnt).Item("Status") = "U" Then
                                        dsMain.Tables("ITEMDET").Rows.RemoveAt(IntCnt)
                                    End If
                                Next
                                ' For modifications the pruned rows also go to FuncSetToDBLoan,
                                ' but only the FuncSetToDB result is checked below.
                                ArrRetVal = objDAL.FuncSetToDBLoan(strUnqID, objTDll.FnXMLInAttrFrmt(dsMain), "N", strScrMVal, "A")
                            End If
                            ' Both create and modify reach this call, keyed by the ID the insert
                            ' or update returned.
                            ArrRetVal = objAdds.FuncSetToDB(strUnqID, objTDll.FnXMLInAttrFrmt(dsMain), stroldAcctID, "")
                            ' ds takes the unpruned address set after the save, as in the other
                            ' branches.
                            ds.Tables("SAM_tAddDetl").Rows(0).Item("Address") = objTDll.FnXMLInAttrFrmt(dsScrMtr)
                            ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsScrMtr)
                            ' A failed address save leaves "0", which skips the unauthorised step
                            ' and marks the call failed.
                            If ArrRetVal(0) = "0" Then
                                'Insert Failed
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                            End If
                        End If
                    End If
                End If

                ' Modifications on these screens write no unauthorised record; their status comes
                ' straight from the steps above.
                If strOPRTN <> "MC" Then
                    If ArrRetVal(0) = "-1" Then
                        ' On this path "-1" means the menu requires approval, so ds is stored as
                        ' an unauthorised record.
                        ArrRetVal = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                        If ArrRetVal(0) = "-1" Then
                            ' The full ds, with addresses and charges as entered, is what gets
                            ' stored.
                            ArrRetVal = FnSetUnAuthorize(objTDll.FnDSToXML(ds), strUnqID, strOPRTN, strLogDt, strUID)
                            If ArrRetVal(0) = "0" Then
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                            End If
                        Else
                            ' Jewel-loan accounts get an unauthorised record even when
                            ' auto-approved. A failure here only adds V017, because the status is
                            ' forced to "-1" next.
                            If (dsGroupID.Tables(0).Rows(0)("GroupID") = "JL") Then
                                ' The same full ds is stored for JL accounts.
                                ArrRetVal = FnSetUnAuthorize(objTDll.FnDSToXML(ds), strUnqID, strOPRTN, strLogDt, strUID)
                                If ArrRetVal(0) = "0" Then
                                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                                End If
                            End If
                            ArrRetVal(0) = "-1" 'Commiting the Insert
                        End If
                    End If
                End If

                ' The returned status follows ArrRetVal(0) from the last step reached.
                If ArrRetVal(0) = "-1" Then
                    ArrChk(0) = "-1"
                Else
                    ArrChk(0) = "0"
                End If
                ' The response XML is built from ds with all appended messages.
                ArrChk(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                Return ArrChk
            End If
        Catch ex As Exception
            ' Rethrows with the original stack trace. Nothing is rolled back here, so earlier
            ' saves stay.
            Throw
        Finally
            ' Only drops local references; the instance fields ds, dsparam and DSINT keep this
            ' call's data.
            dstmpaddr = Nothing
            dsTemp = Nothing
            DsJLColln = Nothing
            dsMain = Nothing
            dsScrMtr = Nothing
            dsPurpose = Nothing
        End Try
    End Function
#End Region
#End Region
End Class
