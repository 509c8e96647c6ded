' Handles server-side events raised by controls on the account creation screen. It parses the
' posted screen XML into the class-level DataSet ds and reads session values from ColnEntVar. It
' opens a connection keyed by strUnqID and branches first on the user's group id ("JL", "DL" or
' "CCR", "LOD"), then on the control and event name pair. Each branch fetches data through objDAL,
' objAdds, ObjIntParam or objDalComm and writes the results into ds rows, mostly LON_tInstEnt and
' TBLCONTROL. It may also queue a client script in the evOMSplValue entry. The returned
' three-element array carries a status in element 0, the re-serialized screen XML in element 1
' and, where set, error text in element 2. The connection is closed in Finally on every exit.
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTAppCache
Imports WELNONOFRW.FRW.TTMiscFun
Imports TTDllCommon
Imports TTDataAccess.PR_DataAccess
Imports TTDataAccess.LOANACCOUNT_DataAccess
Imports BL_LOANS.BL_Loans
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports WELNONO.OM_Reports.OM_Loan
Partial Public Class OM_AcctCreation

#Region "FRAMEWORK CODE"

#Region "FUNCTION CALL FROM UI EVENT"

    ''' <summary>
    ''' Each recognised control and event pair leaves "-1" in element 0 of the result on success, or
    ''' "0" when a validation message has been appended to strErrMsg. Element 1 is always rebuilt
    ''' from ds by FuncSetXMLString, so the caller gets the whole screen state back, not only the
    ''' changed fields. A pair that no branch recognises still passes through the final
    ''' serialization, with element 0 left as Nothing.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXml As String, ByVal strCtrl As String, ByVal strEventName As String, Optional ByVal AllowOverRide As Boolean = False) As String()

        ' Variable Declaration
        Dim strRightMsg(2), strAddMsg(2), strROIMsg(2), strRtnMsgXml(2), strRtnMsgID(2) As String
        ' In VB each name in this list gets its own new DataSet instance. Most of them are later
        ' replaced by the DataSet returned from FnXMLToDS, so the initial empty instances only
        ' matter if a branch reads them before assigning.
        Dim dsSecId, dsTmp, dsSetUpPrd, dsTmp1, dsInt, dsROI, dsAdd, dsPrdType, dsNewTbl, dsDepGLMap As New DataSet
        ' These are declared without New and stay Nothing until a branch assigns them. The Finally
        ' block clears them together with the others.
        Dim dsPdtDtls, dsData, dsDep, dsLodGrid As DataSet
        ' drTemp is reused for the single row added to each rebuilt address table.
        Dim drTemp As DataRow
        ' strAllowClsApp holds the client script text for the modal dialog that a button branch
        ' asks the page to open. It is handed back through the evOMSplValue entry of ColnEntVar.
        Dim strAllowClsApp As String
        ' strRightMsgArray receives the three-element result of the LOD eligibility percentage
        ' fetch. Only its element 1 (the XML) is read.
        Dim strRightMsgArray(2) As String
        ' strREF carries the AcctCharge value from TBLCONTROL into LON_tAcctCharges.ChargeId in
        ' the V, H and U operation modes. That step is repeated in nearly every button branch.
        Dim strREF As String

        ' The Catch block only rethrows. The real purpose of the Try is the Finally block, which
        ' closes the connection opened below even when a branch returns early or throws.
        Try

            'Get and Set Neccessary Values to Class Variables from Format XML
            objXMLMsg.FuncGetXMLString((strXml), ColnEntVar, ds, strErrMsg, XMLSchema)
            'Fetch neccessary fields

            ' Get whether repatriate flag in Customer master
            Dim strIsJLRepatriate As String = CStr(ds.Tables("CUS_tCusMst").Rows(0).Item("WhetherRepatriate"))

            ' Session values come from the entity collection filled by FuncGetXMLString above, so
            ' that call must run first. strOPRTN is the operation tag ("V", "H", "U" or others)
            ' that later decides between fetching new-account and existing-account data.
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strBusnDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' The unique id joins user id, screen id and log time. For example, "U1", "S5" and
            ' "T9" give "U1S5T9". The same key must be used to open the connection, for every DAL
            ' call and to close the connection in Finally.
            strUnqID = strUID & strScrID & strLogDt

            ' A null SanctionAmt is replaced by "0" up front. This lets the sanction-amount, ROI
            ' and repayment branches run CDbl on it without meeting DBNull.
            If ds.Tables("LON_tInstEnt").Rows(0).IsNull("SanctionAmt") Then ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt") = "0"
            ' The connection string is read and the connection is created before any data access
            ' call, because every later DAL call passes strUnqID to reach this connection.
            strConn = objBbkConfig.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            Dim strPrdIDLOD As String
            ' Only a positive PrdID is copied into strPrdIDLOD. Otherwise the variable keeps its
            ' unassigned value when passed to the eligibility fetch.
            If ds.Tables("LON_tInstEnt").Rows(0)("PrdID") > 0 Then
                strPrdIDLOD = CStr(ds.Tables("LON_tInstEnt").Rows(0)("PrdID"))
            End If
            ' The LOD eligibility percentage is fetched on every event and for every group, not
            ' only LOD. Element 1 of the result is XML that is turned into a DataSet.
            strRightMsgArray = objDAL.FnFetchLODEligPerc(strUnqID, strPrdIDLOD)
            dsPrdType = objTDll.FnXMLToDS(strRightMsgArray(1), "")
            ' LODEligPerc is read from the first row of the result table named "Table". It is used
            ' only in the LOD deposit-account branch, where it scales deposit amount plus accrued
            ' interest into the eligible amount.
            Dim LODConstitutionPerc As Double = CDbl(dsPrdType.Tables("Table").Rows(0)("LODEligPerc"))

            ' 'Get the Group id of the current user.It is used to disable the fields based on the Customer Level Previliged Access(MPR)
            strGroupID = objDAL.FnFetchGroupID(strUnqID, strScrID)
            ' The group id result is XML. The first cell of its first table selects which of the
            ' three processing blocks below runs. Any other value skips them all and only
            ' re-serializes ds.
            dsSecId = objTDll.FnXMLToDS(strGroupID(1), "")
            ' The "JL" block handles customer id entry, sanction amount checks, the JL option
            ' radio, the account-level address flag and the interest, address and ROI dialogs.
            If dsSecId.Tables(0).Rows(0)(0) = "JL" Then

                ' These tables are placeholders. The customer branch replaces dtJLDetls, dtAdds
                ' and dtCUS with copies of the current ds tables before editing them.
                Dim dtJLDetls As New DataTable("LON_tInstEnt")
                Dim dtTBLCONTROL As New DataTable("TBLCONTROL")
                Dim dtControlDef As New DataTable("TBLCONTROLDEF")
                Dim dtAdds As New DataTable("SAM_tAddDetl")
                Dim dtCUS As New DataTable("CUS_tCusMst")
                Dim dtJL As New DataTable("LON_tJLDetl")
                Dim dtANX As New DataTable("LON_tAcctCharges")

                With objDAL

                    ' Changing the customer id reloads the customer and address details into ds
                    ' and re-applies task assignment for the selected JL option.
                    If strCtrl = "TXTCusID" And strEventName = "TextChanged" Then

                        '========JL PROCESSING=============================='
                        ' Variable assignments 
                        dtJLDetls = ds.Tables("LON_tInstEnt").Copy()
                        ' Copies are taken so that the customer table can be edited separately and
                        ' then swapped into ds in place of the original.
                        dtAdds = ds.Tables("SAM_tAddDetl").Copy()
                        dtCUS = ds.Tables("CUS_tCusMst").Copy()

                        ' Bind the customer details based on Primary Holder's CustomerID
                        strCusID = CStr(ds.Tables("LON_tInstEnt").Rows(0)("CusID"))
                        Dim strCusBrID As String = CStr(ds.Tables("LON_tInstEnt").Rows(0)("CusBrID"))
                        ' The customer detail fetch also receives the full posted XML. Element 2
                        ' of its result holds any error text, element 1 the customer XML.
                        strRightMsg = objDAL.FnFetchCusDetl(strXml, strUnqID, strScrID, strCusID, strCusBrID)
                        ' On an error from the customer fetch, the method serializes ds with that
                        ' error and returns at once. The WhetherRepatriate write-back at the end
                        ' is skipped, but the Finally block still closes the connection.
                        If strRightMsg(2) <> "" Then
                            strErrMsg = strRightMsg(2)
                            strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            Return strRightMsg
                        End If


                        ' An empty customer XML leaves ds as posted. The code then goes straight
                        ' on to task assignment and serialization.
                        If strRightMsg(1) <> "" Then
                            dsTmp = objTDll.FnXMLToDS(strRightMsg(1), "")
                            ' CusID and MemLName are written straight into ds. The customer master
                            ' fields go into the dtCUS copy, which only reaches ds when it
                            ' replaces CUS_tCusMst further down.
                            ds.Tables("LON_tInstEnt").Rows(0)("CusID") = dsTmp.Tables(0).Rows(0)("CusID")
                            ds.Tables("LON_tInstEnt").Rows(0)("MemLName") = dsTmp.Tables(0).Rows(0)("MemLName")
                            dtCUS.Rows(0)("SurType") = dsTmp.Tables(0).Rows(0)("SurType")
                            dtCUS.Rows(0)("MemFatHusLName") = dsTmp.Tables(0).Rows(0)("MemFatHusLName")
                            dtCUS.Rows(0)("MemId") = dsTmp.Tables(0).Rows(0)("MemId")
                            dtCUS.Rows(0)("WhetherRepatriate") = dsTmp.Tables(0).Rows(0)("WhetherRepatriate")

                            ' The local repatriate flag is refreshed so that the write-back before
                            ' returning stores the fetched customer's value rather than the posted
                            ' one.
                            strIsJLRepatriate = CStr(dsTmp.Tables(0).Rows(0)("WhetherRepatriate"))

                            ' The address fetch reuses strRightMsg, so the customer fetch result
                            ' is overwritten from here on. A status of "-1" means the address XML
                            ' is in element 1.
                            strRightMsg = objAdds.FuncFetchAddDetail(strUnqID, strCusID, "CUS", "")
                            If strRightMsg(0) = "-1" Then
                                ' bind address xml to COA address control
                                dsTmp = New DataSet
                                dsTmp = objTDll.FnXMLToDS(strRightMsg(1), "")

                                ' The old SAM_tAddDetl table is replaced by a one-row, one-column
                                ' table holding the address in attribute-format XML. The same text
                                ' goes into TBLCONTROL.AddressHdn, which the address dialog script
                                ' reads through HDNAddressHdn.
                                dtAdds = New DataTable
                                dtAdds.Columns.Add("Address", Type.GetType("System.String"))
                                drTemp = dtAdds.NewRow
                                dtAdds.Rows.Add(drTemp)
                                dtAdds.Rows(0)("Address") = objTDll.FnXMLInAttrFrmt(dsTmp)
                                dtAdds.TableName = "SAM_tAddDetl"
                                ' The existing table must be removed before the new one with the
                                ' same name is added. A DataSet cannot hold two tables named
                                ' SAM_tAddDetl.
                                ds.Tables.Remove("SAM_tAddDetl")
                                ds.Tables.Add(dtAdds)
                                ds.Tables("TBLCONTROL").Rows(0)("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsTmp)
                            Else
                                ' A failed address fetch is still treated as success. Customer id
                                ' entry is not blocked just because the customer has no address.
                                strRightMsg(0) = "-1"
                            End If
                            '===========================================

                            ds.Tables.Remove("CUS_tCusMst")
                            ' CUS_tCusMst is removed first for the same name-clash reason. The
                            ' edited copy is then added back, and the DataSet is renamed "DETAIL"
                            ' before serialization.
                            ds.Tables.Add(dtCUS)
                            ds.DataSetName = "DETAIL"
                        End If

                        '**** when user enters a customer id, row removal event is fired due to postback,which sets jointlednames to empty string.
                        'Hence need to call function for task assignment based on radio btn selected
                        'Task asignment can’t be done from page load, it should be called from CBOJLOptionChg_SelectedIndexChanged event
                        If ds.Tables("LON_tInstEnt").Rows(0)("JLOptionChg") = "Indi" Then
                            ' Task assignment depends on the JLOptionChg value. "Indi" and "Cons"
                            ' each call FnAssignTask with that option, and any other value assigns
                            ' nothing.
                            FnAssignTask(ds, "Indi")
                        ElseIf ds.Tables("LON_tInstEnt").Rows(0)("JLOptionChg") = "Cons" Then
                            FnAssignTask(ds, "Cons")
                        End If

                        ' The result XML is built from the updated ds. Element 0 has been set only
                        ' by the address fetch step, or stays as returned by the customer fetch
                        ' when no customer XML came back.
                        strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                    ElseIf strCtrl = "TTCSanctionAmt" And strEventName = "TextChanged" Then

                        ' The product id and sanction amount are read here. The sanction amount
                        ' cannot be DBNull, because of the default applied at the top of the
                        ' method.
                        Dim sProdID As String = CStr(ds.Tables("LON_tInstEnt").Rows(0)("PrdID"))
                        Dim dSancAmt As Double = CDbl(ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt"))
                        Dim dEligibleAmt As Double
                        ' When TotEligibleAmt is blank, dEligibleAmt stays 0, so any non-zero
                        ' sanction amount is over the limit.
                        If ds.Tables("LON_tInstEnt").Rows(0)("TotEligibleAmt") <> "" Then
                            dEligibleAmt = CDbl(ds.Tables("LON_tInstEnt").Rows(0)("TotEligibleAmt"))
                        End If

                        ' The status defaults to success and is changed to "0" only when the
                        ' sanction amount exceeds the eligible amount.
                        strRightMsg(0) = "-1"
                        ' A zero sanction amount skips both the limit check and the appraiser fee.
                        ' For example, a sanction of 5000 against an eligible 4000 sets status "0"
                        ' and appends V007. The appraiser fee is still recalculated through
                        ' FnAppraiserFeeCalc with the "1" argument, so the fee follows whatever
                        ' amount was typed.
                        If dSancAmt <> 0 Then
                            If dSancAmt > dEligibleAmt Then
                                strRightMsg(0) = "0"
                                ' The two field captions are joined with "|" and passed as the
                                ' parameter list that FnAssgnMsgParam places into the V007
                                ' resource text in the user's language.
                                Dim strParam1 As String = TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, "LON_tInstEnt", "SanctionAmt")
                                strParam1 = strParam1 & "|" & TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, "LON_tInstEnt", "TotEligibleAmt")
                                Dim strValidationMsg As String = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strParam1, objTDll.FNReadResource("V007", strlang, "MSG"))
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V007", "Validation", strValidationMsg, "")
                            End If

                            ' To assign the appraiser value based on the sanction Amt entered for all mode of operation
                            ds.Tables("TBLCONTROL").Rows(0)("AppraiserFee") = FnAppraiserFeeCalc(strUnqID, sProdID, "1", dSancAmt)
                        End If

                        strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    ElseIf strCtrl = "CBOJLOptionChg" And strEventName = "SelectedIndexChanged" Then
                        If ds.Tables("LON_tInstEnt").Rows(0)("JLOptionChg") = "Indi" Then

                            FnAssignTask(ds, "Indi")
                        ElseIf ds.Tables("LON_tInstEnt").Rows(0)("JLOptionChg") = "Cons" Then

                            FnAssignTask(ds, "Cons")
                        End If

                        strRightMsg(0) = "-1"
                        strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                    ElseIf strCtrl = "CHKAcctLevelAdd" And strEventName = "CheckedChanged" Then
                        ' An AcctLevelAdd value of "Y" makes the address editable by setting
                        ' AddressRdOnly to "N". Any other value, including blank, makes it
                        ' read-only.
                        If ds.Tables("LON_tInstEnt").Rows(0)("AcctLevelAdd") = "Y" Then
                            ds.Tables("TBLCONTROL").Rows(0)("AddressRdOnly") = "N"
                            strRightMsg(0) = "-1"
                        Else
                            ds.Tables("TBLCONTROL").Rows(0)("AddressRdOnly") = "Y"
                            strRightMsg(0) = "-1"
                        End If

                        strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                    ElseIf strCtrl = "BTNInterestParameter" And strEventName = "ServerClick" Then
                        ' In the V, H and U modes the stored charge id is copied from TBLCONTROL
                        ' into LON_tAcctCharges. This keeps the charge reference on the screen
                        ' after the postback. A blank AcctCharge leaves ChargeId untouched.
                        If strOPRTN = "V" Or strOPRTN = "H" Or strOPRTN = "U" Then
                            ' Load the charge id in the Hidden 
                            strREF = CStr(ds.Tables("TBLCONTROL").Rows(0)("AcctCharge"))
                            If strREF <> "" Then
                                ds.Tables("LON_tAcctCharges").Rows(0)("ChargeId") = strREF
                            End If
                        End If
                        ' The script opens the interest parameter dialog and passes it the
                        ' operation tag and the current HDNIntParam value. When the dialog
                        ' returns, the callback stores the dialog's str back into HDNIntParam.
                        strAllowClsApp = "<script language='javascript'>var objAdd=new Object(); var argobject=new Object();argobject.stroprtntag='" & strOPRTN & "'; argobject.str=" & _
                        "document.getElementById('HDNIntParam').value; argobject.param='A'; objAdd=window.showModalDialog('/Includes/IntParam.aspx',argobject, 'dialogHeight:500px; " & _
                        "dialogWidth:405px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;" & _
                                                            "titlebar=no;',function(objAdd) {document.getElementById('HDNIntParam').value=objAdd.str;})</script>"
                        ' The script goes back to the page through the evOMSplValue entry of the
                        ' entity collection, not through ds.
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evOMSplValue", strAllowClsApp)
                        ' Outside view mode, task assignment is re-run after the interest
                        ' parameter dialog is requested, as in the customer and option branches.
                        If strOPRTN <> "V" Then
                            ' The Interest Rule is disabled based on the Oprtn is a Interest Rate field
                            If ds.Tables("LON_tInstEnt").Rows(0)("JLOptionChg") = "Indi" Then

                                FnAssignTask(ds, "Indi")
                            ElseIf ds.Tables("LON_tInstEnt").Rows(0)("JLOptionChg") = "Cons" Then

                                FnAssignTask(ds, "Cons")
                            End If
                        End If

                        strRightMsg(0) = "-1"
                        strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                    ElseIf strCtrl = "BTNADDRESS" And strEventName = "ServerClick" Then

                        If strOPRTN = "V" Or strOPRTN = "H" Or strOPRTN = "U" Then
                            ' Load the charge id in the Hidden 
                            strREF = CStr(ds.Tables("TBLCONTROL").Rows(0)("AcctCharge"))
                            If strREF <> "" Then
                                ds.Tables("LON_tAcctCharges").Rows(0)("ChargeId") = strREF
                            End If
                            ' 1.Set HdnAddressRdOnly val as "Y" and store it as a value in ds 
                            ds.Tables("TBLCONTROL").Rows(0)("AddressRdOnly") = "Y"
                        End If

                        ' Open the address screen

                        strAllowClsApp = "<script language='javascript'>var objAdd=new Object(); var argobject=new Object();argobject.strtag=document.getElementById('" & _
                                        "HDNAddressRdOnly').value; argobject.str=document.getElementById('HDNAddressHdn').value; objAdd=window.showModalDialog('/Includes/UL_Address.aspx',argobject, " & _
                                        "'dialogHeight: 270px; dialogWidth: 600px;edge: Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;" & _
                                        "menubar=no;location=no; modal=yes;titlebar=no;',function(objAdd) {document.getElementById('HDNAddressHdn').value=objAdd.str;if (document.getElementById('" & _
                                        "BTNADDRESS').disabled == false)document.getElementById('BTNADDRESS').focus();})</script>"

                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evOMSplValue", strAllowClsApp)

                        strRightMsg(0) = "-1"
                        strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                    ElseIf strCtrl = "BTNInterestRate" And strEventName = "ServerClick" Then

                        ' The ROI button first restores the charge id in the V, H and U modes,
                        ' then loads the rate of interest for the dialog.
                        If strOPRTN = "V" Or strOPRTN = "H" Or strOPRTN = "U" Then
                            ' Load the charge id in the Hidden 
                            strREF = CStr(ds.Tables("TBLCONTROL").Rows(0)("AcctCharge"))
                            If strREF <> "" Then
                                ds.Tables("LON_tAcctCharges").Rows(0)("ChargeId") = strREF
                            End If
                        End If

                        If strOPRTN <> "V" Then
                            ' A new or edited account gets its rate from product, sanction date,
                            ' tenure, amount, variance and special rate id, with a fixed "0" as
                            ' the fourth argument. View mode asks for the rate already stored
                            ' against the branch, product and account instead.
                            strROIMsg = ObjIntParam.FnGetROI(strUnqID, ds.Tables("LON_tInstEnt").Rows(0)("PrdID"), ds.Tables("LON_tInstEnt").Rows(0)("SanctionDt"), "0", ds.Tables("LON_tInstEnt").Rows(0)("TenureMonths"), _
                                                        ds.Tables("LON_tInstEnt").Rows(0)("TenureDays"), ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt"), ds.Tables("LON_tInstEnt").Rows(0)("IntVariance"), ds.Tables("LON_tInstEnt").Rows(0)("IntVarRate"), ds.Tables("LON_tInstEnt").Rows(0)("SplRateID"))
                        Else
                            strROIMsg = ObjIntParam.FnGetAcctROI(strUnqID, ds.Tables("LON_tInstEnt").Rows(0)("BrID"), ds.Tables("LON_tInstEnt").Rows(0)("PrdID"), ds.Tables("LON_tInstEnt").Rows(0)("AcctID"), ds.Tables("LON_tInstEnt").Rows(0)("SanctionDt"))

                        End If
                        ' A status of -1 with at least one table stores the ROI result in
                        ' TBLCONTROL.ROI as attribute-format XML. Any failure or empty result
                        ' stores "0.00". The repayment branches treat that text as a sentinel
                        ' meaning "no ROI XML to parse".
                        If CDbl(strROIMsg(0)) = -1 Then
                            dsROI = objTDll.FnXMLToDS(strROIMsg(1), "")
                            If dsROI.Tables.Count > 0 Then
                                ds.Tables("TBLCONTROL").Rows(0)("ROI") = objTDll.FnXMLInAttrFrmt(dsROI)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                            End If
                        Else
                            ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                        End If

                        ' The ROI dialog only displays HDNROI and has no callback, so nothing
                        ' chosen in it comes back through this script.
                        strAllowClsApp = "<script language='javascript'>var objAdd=new Object(); var argobject=new Object();argobject.str=document.getElementById('HDNROI').value;objAdd=window.showModalDialog('/Includes/UL_ROI.aspx',argobject, " & _
                                            "'dialogHeight:325px; dialogWidth:700px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');</script>"
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evOMSplValue", strAllowClsApp)

                        ' Outside view mode, tasks are re-assigned for the current JL option after
                        ' the ROI is loaded.
                        If strOPRTN <> "V" Then
                            ' The Interest Rule is disabled based on the Oprtn is a Interest Rate field
                            If ds.Tables("LON_tInstEnt").Rows(0)("JLOptionChg") = "Indi" Then

                                FnAssignTask(ds, "Indi")
                            ElseIf ds.Tables("LON_tInstEnt").Rows(0)("JLOptionChg") = "Cons" Then

                                FnAssignTask(ds, "Cons")
                            End If
                        End If

                        strRightMsg(0) = "-1"
                        strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                    End If

                    'Task Refresh in Hidden button click,to avoid decision error since no of tasks is more
                    If (UCase(strCtrl) = "BTNHIDDEN" And strEventName = "ServerClick") Then
                        ' This check sits after the If chain rather than inside it, and compares
                        ' the control name in upper case. A hidden-button click only re-serializes
                        ' ds, which refreshes task state without changing data.
                        strRightMsg(0) = "-1"

                        strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                    End If
                End With
            ElseIf dsSecId.Tables(0).Rows(0)(0) = "DL" Or dsSecId.Tables(0).Rows(0)(0) = "CCR" Then

                '=======DL PROCESSING==================================================================================================================
                Dim dtDLDetls As New DataTable("LON_tInstEnt")
                ' The "DL" and "CCR" groups share this block. It has no sanction-amount or JL
                ' option handling, but adds the repayment schedule and repayment calculation
                ' buttons.
                Dim dtTBLCONTROL As New DataTable("TBLCONTROL")
                Dim dtAdds As New DataTable("SAM_tAddDetl")
                Dim dtCUS As New DataTable("CUS_tCusMst")

                With objDAL

                    ' The DL customer branch differs from the JL one in two ways. It also copies
                    ' DOB, and it does not return early on a customer fetch error: the error text
                    ' is applied only after the details are bound.
                    If strCtrl = "TXTCusID" And strEventName = "TextChanged" Then

                        ' Variable assignments 
                        dtDLDetls = ds.Tables("LON_tInstEnt").Copy()
                        dtAdds = ds.Tables("SAM_tAddDetl").Copy()
                        dtCUS = ds.Tables("CUS_tCusMst").Copy()

                        ' Bind the customer details based on Primary Holder's CustomerID
                        strCusID = CStr(ds.Tables("LON_tInstEnt").Rows(0)("CusID"))
                        Dim sCusBrID As String = CStr(ds.Tables("LON_tInstEnt").Rows(0)("CusBrID"))
                        ' Element 2 of this result is checked further down, after the details and
                        ' address are bound. By then strRightMsg may already hold the address
                        ' fetch result instead.
                        strRightMsg = objDAL.FnFetchCusDetl(strXml, strUnqID, strScrID, strCusID, sCusBrID)


                        If strRightMsg(1) <> "" Then
                            ' The customer fields are copied from the first row of the fetched
                            ' customer table. CUS_tCusMst values go to the dtCUS copy and
                            ' LON_tInstEnt values straight into ds.
                            dsTmp = objTDll.FnXMLToDS(strRightMsg(1), "")
                            ds.Tables("LON_tInstEnt").Rows(0)("CusID") = dsTmp.Tables(0).Rows(0)("CusID")
                            ds.Tables("LON_tInstEnt").Rows(0)("MemLName") = dsTmp.Tables(0).Rows(0)("MemLName")
                            dtCUS.Rows(0)("SurType") = dsTmp.Tables(0).Rows(0)("SurType")
                            dtCUS.Rows(0)("MemId") = dsTmp.Tables(0).Rows(0)("MemId")
                            dtCUS.Rows(0)("MemFatHusLName") = dsTmp.Tables(0).Rows(0)("MemFatHusLName")
                            dtCUS.Rows(0)("DOB") = dsTmp.Tables(0).Rows(0)("DOB")
                            dtCUS.Rows(0)("WhetherRepatriate") = dsTmp.Tables(0).Rows(0)("WhetherRepatriate")
                            strIsJLRepatriate = CStr(dsTmp.Tables(0).Rows(0)("WhetherRepatriate"))


                            ' Unlike the JL branch, the address result goes into its own array,
                            ' strAddMsg, so strRightMsg still holds the customer result when
                            ' element 2 is checked afterwards.
                            strAddMsg = objAdds.FuncFetchAddDetail(strUnqID, strCusID, "CUS", "")
                            If strAddMsg(0) = "-1" Then
                                ' bind address xml to COA address control
                                dsTmp = New DataSet
                                dsTmp = objTDll.FnXMLToDS(strAddMsg(1), "")

                                dtAdds = New DataTable
                                ' In this block the address column is named "ADDRESS" in upper
                                ' case, whereas the JL block uses "Address".
                                dtAdds.Columns.Add("ADDRESS", Type.GetType("System.String"))
                                drTemp = dtAdds.NewRow
                                dtAdds.Rows.Add(drTemp)
                                dtAdds.Rows(0)("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsTmp)
                                dtAdds.TableName = "SAM_tAddDetl"
                                ds.Tables.Remove("SAM_tAddDetl")
                                ds.Tables.Add(dtAdds)
                                ds.Tables("TBLCONTROL").Rows(0)("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsTmp)
                            Else
                                ' A failed address fetch still marks the event as successful.
                                strRightMsg(0) = "-1"
                            End If
                            ds.Tables.Remove("CUS_tCusMst")
                            ds.Tables.Add(dtCUS)
                            ds.DataSetName = "DETAIL"
                        End If


                        ' Any error text is carried into strErrMsg before serialization. The
                        ' screen shows both the bound details and the message.
                        If strRightMsg(2) <> "" Then strErrMsg = strRightMsg(2)
                        strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                    ElseIf strCtrl = "CHKAcctLevelAdd" And strEventName = "CheckedChanged" Then
                        ' The account-level address checkbox works the same way as in the JL
                        ' block. "Y" unlocks the address and anything else locks it.
                        If ds.Tables("LON_tInstEnt").Rows(0)("AcctLevelAdd") = "Y" Then
                            ds.Tables("TBLCONTROL").Rows(0)("AddressRdOnly") = "N"
                            strRightMsg(0) = "-1"
                        Else
                            ds.Tables("TBLCONTROL").Rows(0)("AddressRdOnly") = "Y"
                            strRightMsg(0) = "-1"
                        End If
                        strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                    ElseIf strCtrl = "BTNADDRESS" And strEventName = "ServerClick" Then

                        ' In the V, H and U modes the charge id is restored and the address is
                        ' forced read-only before the address dialog opens.
                        If strOPRTN = "V" Or strOPRTN = "H" Or strOPRTN = "U" Then
                            ' Load the charge id in the Hidden 
                            strREF = CStr(ds.Tables("TBLCONTROL").Rows(0)("AcctCharge"))
                            If strREF <> "" Then
                                ds.Tables("LON_tAcctCharges").Rows(0)("ChargeId") = strREF
                            End If
                            ' 1.Set HdnAddressRdOnly val as "Y" and store it as a value in ds 
                            ds.Tables("TBLCONTROL").Rows(0)("AddressRdOnly") = "Y"

                        End If

                        ' Open the address screen

                        strAllowClsApp = "<script language='javascript'>var objAdd=new Object(); var argobject=new Object();argobject.strtag=document.getElementById('" & _
                                        "HDNAddressRdOnly').value; argobject.str=document.getElementById('HDNAddressHdn').value; objAdd=window.showModalDialog('/Includes/UL_Address.aspx',argobject, " & _
                                        "'dialogHeight: 270px; dialogWidth: 600px;edge: Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;" & _
                                        "menubar=no;location=no; modal=yes;titlebar=no;',function(objAdd) {document.getElementById('HDNAddressHdn').value=objAdd.str;if (document.getElementById('" & _
                                        "BTNADDRESS').disabled == false)document.getElementById('BTNADDRESS').focus();})</script>"

                        ' The address dialog reads HDNAddressRdOnly and HDNAddressHdn. Its
                        ' callback writes the edited address back into HDNAddressHdn and refocuses
                        ' BTNADDRESS if it is enabled.
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evOMSplValue", strAllowClsApp)

                        strRightMsg(0) = "-1"
                        strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                    ElseIf strCtrl = "BTNInterestRate" And strEventName = "ServerClick" Then

                        ' The ROI lookup matches the JL version, except that tasks are not
                        ' re-assigned afterwards.
                        If strOPRTN = "V" Or strOPRTN = "H" Or strOPRTN = "U" Then
                            ' Load the charge id in the Hidden 
                            strREF = CStr(ds.Tables("TBLCONTROL").Rows(0)("AcctCharge"))
                            If strREF <> "" Then
                                ds.Tables("LON_tAcctCharges").Rows(0)("ChargeId") = strREF
                            End If
                        End If


                        ' Outside view mode the rate is computed from the entered loan terms. In
                        ' view mode it is read for the existing account.
                        If strOPRTN <> "V" Then
                            strROIMsg = ObjIntParam.FnGetROI(strUnqID, ds.Tables("LON_tInstEnt").Rows(0)("PrdID"), ds.Tables("LON_tInstEnt").Rows(0)("SanctionDt"), "0", ds.Tables("LON_tInstEnt").Rows(0)("TenureMonths"), _
                                                        ds.Tables("LON_tInstEnt").Rows(0)("TenureDays"), ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt"), ds.Tables("LON_tInstEnt").Rows(0)("IntVariance"), ds.Tables("LON_tInstEnt").Rows(0)("IntVarRate"), ds.Tables("LON_tInstEnt").Rows(0)("SplRateID"))
                        Else
                            strROIMsg = ObjIntParam.FnGetAcctROI(strUnqID, ds.Tables("LON_tInstEnt").Rows(0)("BrID"), ds.Tables("LON_tInstEnt").Rows(0)("PrdID"), ds.Tables("LON_tInstEnt").Rows(0)("AcctID"), ds.Tables("LON_tInstEnt").Rows(0)("SanctionDt"))

                        End If
                        ' A failed or empty ROI result leaves "0.00" in TBLCONTROL.ROI.
                        If CDbl(strROIMsg(0)) = -1 Then
                            dsROI = objTDll.FnXMLToDS(strROIMsg(1), "")
                            If dsROI.Tables.Count > 0 Then
                                ds.Tables("TBLCONTROL").Rows(0)("ROI") = objTDll.FnXMLInAttrFrmt(dsROI)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                            End If
                        Else
                            ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                        End If

                        strAllowClsApp = "<script language='javascript'>var objAdd=new Object(); var argobject=new Object();argobject.str=document.getElementById('HDNROI').value;objAdd=window.showModalDialog('/Includes/UL_ROI.aspx',argobject, " & _
                                           "'dialogHeight:325px; dialogWidth:700px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');</script>"

                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evOMSplValue", strAllowClsApp)
                        strRightMsg(0) = "-1"
                        strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                    ElseIf strCtrl = "BTNInterestParameter" And strEventName = "ServerClick" Then

                        ' The interest parameter button only restores the charge id and queues the
                        ' dialog script, with no task re-assignment.
                        If strOPRTN = "V" Or strOPRTN = "H" Or strOPRTN = "U" Then
                            strREF = CStr(ds.Tables("TBLCONTROL").Rows(0)("AcctCharge"))
                            If strREF <> "" Then
                                'assign the value 
                                ds.Tables("LON_tAcctCharges").Rows(0)("ChargeId") = strREF
                            End If
                        End If
                        strAllowClsApp = "<script language='javascript'>var objAdd=new Object(); var argobject=new Object();argobject.stroprtntag='" & strOPRTN & "'; argobject.str=" & _
                        "document.getElementById('HDNIntParam').value; argobject.param='A'; objAdd=window.showModalDialog('/Includes/IntParam.aspx',argobject, 'dialogHeight:500px; " & _
                        "dialogWidth:405px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;" & _
                                        "titlebar=no;',function(objAdd) {document.getElementById('HDNIntParam').value=objAdd.str;})</script>"

                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evOMSplValue", strAllowClsApp)


                        strRightMsg(0) = "-1"
                        strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    ElseIf strCtrl = "BTNRepaymentSch" And strEventName = "ServerClick" Then

                        ' The repayment schedule always passes 0 years, and takes months and days
                        ' from the tenure fields.
                        Dim SanAmount As Double = CDbl(ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt"))
                        Dim shNoOfYears As Integer = 0
                        Dim shNoOfMonths As Integer = CInt(ds.Tables("LON_tInstEnt").Rows(0)("TenureMonths"))
                        Dim shNoOfDays As Integer = CInt(ds.Tables("LON_tInstEnt").Rows(0)("TenureDays"))
                        Dim strIntRepayFreq, strIntRepayType, strGridValue As String
                        Dim dblROI As Double
                        Dim strDate As String
                        Dim strROI, strIntParam As String

                        ' If interest param exists,calc int repayment freq and type for passing params to Repay list
                        strROI = CStr(ds.Tables("TBLCONTROL").Rows(0)("ROI"))
                        ' Any of the listed zero-like strings, or blank, means no ROI XML is
                        ' stored, and the rate becomes 0. Any other text is parsed as XML and
                        ' NETROI is read from its first row. A value such as "0.00" gives dblROI =
                        ' 0.
                        If strROI <> "" And strROI <> "0.00" And strROI <> "0.0" And strROI <> "0" And strROI <> "0." Then
                            dblROI = CDbl(objTDll.FnXMLToDS(CStr(ds.Tables("TBLCONTROL").Rows(0)("ROI")), "").Tables(0).Rows(0)("NETROI"))
                        Else
                            dblROI = CDbl("0.00")
                        End If
                        strIntParam = CStr(ds.Tables("TBLCONTROL").Rows(0)("IntParam"))
                        ' The repayment frequency and type come from the IntParam XML returned by
                        ' the interest parameter dialog. When IntParam is blank, both stay Nothing
                        ' when passed to the schedule.
                        If strIntParam <> "" Then
                            strIntRepayFreq = ObjIntParam.FnGetFldValue(strIntParam, "IntRepayFreq")
                            strIntRepayType = ObjIntParam.FnGetFldValue(strIntParam, "IntRepayType")
                        End If

                        strDate = CStr(ds.Tables("LON_tInstEnt").Rows(0)("RepayStDt"))

                        If strOPRTN = "V" Or strOPRTN = "H" Or strOPRTN = "U" Then
                            ' Load the charge id in the Hidden 
                            strREF = CStr(ds.Tables("TBLCONTROL").Rows(0)("AcctCharge"))
                            If strREF <> "" Then
                                ds.Tables("LON_tAcctCharges").Rows(0)("ChargeId") = strREF
                            End If
                        End If

                        ' If user has not entered any date in repayment screen, then throw error
                        If strDate <> "" Then

                            ' A blank RepayStDt gives V001 and an unparseable one gives V002. Only
                            ' a valid date reaches the schedule, and its year and month become the
                            ' schedule's start.
                            If IsDate(ds.Tables("LON_tInstEnt").Rows(0)("RepayStDt")) Then
                                Dim nYear As Integer = Year(CDate(ds.Tables("LON_tInstEnt").Rows(0)("RepayStDt")))
                                Dim nMonth As Integer = Month(CDate(ds.Tables("LON_tInstEnt").Rows(0)("RepayStDt")))
                                ' The screen schema is set on the calculator before
                                ' FnRepaymentList is called.
                                ObjRepayCalc.ScrXmlSchema = XMLSchema
                                StrRepayTmp = ObjRepayCalc.FnRepaymentList(strIntRepayType, SanAmount, shNoOfYears, shNoOfMonths, shNoOfDays, dblROI, strIntRepayFreq, nYear, nMonth)
                                ' On success, element 1 holds the grid XML that goes into
                                ' HdnRepaySch and element 2 holds the repayment details stored in
                                ' element format in RepayTemp. The dialog script then reads both
                                ' through their hidden fields.
                                If CDbl(StrRepayTmp(0)) = -1 Then
                                    dsObj = objTDll.FnXMLToDS(StrRepayTmp(1), "")
                                    dsTmp1 = objTDll.FnXMLToDS(StrRepayTmp(2), "")
                                    ds.Tables("TBLCONTROL").Rows(0)("HdnRepaySch") = dsObj.Tables(0).Rows(0)("ShowResult_GrdXml")
                                    StrGridVal = CStr(dsObj.Tables(0).Rows(0)("ShowResult_GrdXml"))
                                    ds.Tables("TBLCONTROL").Rows(0)("RepayTemp") = objTDll.FnXMLInEltFrmt(dsTmp1)
                                    strAllowClsApp = "<script language='javascript'>var objAdd=new Object(); var argobject=new Object();argobject.strval=document.getElementById('HDNRepayTemp').value; argobject.str=" & _
                                                    "document.getElementById('HDNHdnRepaySch').value;  objAdd=window.showModalDialog('/Loans/UL_EMICalculator_MW_Add.aspx',argobject, 'dialogHeight:470px; " & _
                                                    "dialogWidth:750px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');</script>"
                                End If

                                ' The script is handed to the page whether or not the schedule
                                ' call succeeded. The script text is built only inside the success
                                ' branch above.
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evOMSplValue", strAllowClsApp)

                                strRightMsg(0) = "-1"
                                strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            Else
                                ' The field caption is placed into the V002 message text. Status
                                ' "0" marks the event as failed while still returning the current
                                ' screen.
                                Dim strParam As String = TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, "LON_tInstEnt", "RepayStDt")
                                Dim strValidationMsg As String = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strParam, objTDll.FNReadResource("V002", strlang, "MSG"))
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V002", "Validation", strValidationMsg, "")
                                strRightMsg(0) = "0"
                                strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            End If
                        Else
                            ' V001 is raised for a blank repayment start date, with the same
                            ' caption parameter as V002.
                            Dim strParam As String = TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, "LON_tInstEnt", "RepayStDt")
                            Dim strValidationMsg As String = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strParam, objTDll.FNReadResource("V001", strlang, "MSG"))
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V001", "Validation", strValidationMsg, "")
                            strRightMsg(0) = "0"
                            strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        End If

                    ElseIf strCtrl = "BTNRepaymentCalc" And strEventName = "ServerClick" Then
                        Dim strRepayCalc(2) As String
                        ' The repayment calculation reads TenureYears from the row, whereas the
                        ' schedule branch above always passes 0 years.
                        Dim sanAmt As Double = CDbl(ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt"))
                        Dim no_ofyear As Integer = CInt(ds.Tables("LON_tInstEnt").Rows(0)("TenureYears"))
                        Dim no_ofMonths As Integer = CInt(ds.Tables("LON_tInstEnt").Rows(0)("TenureMonths"))
                        Dim no_ofDays As Integer = CInt(ds.Tables("LON_tInstEnt").Rows(0)("TenureDays"))
                        Dim masterRoi As Double
                        Dim strRepayType As String
                        Dim str_Repayfreq As String
                        Dim strROI, strParam As String

                        ' The ROI is re-fetched here rather than taken from an earlier ROI button
                        ' click. The calculation always uses a rate that matches the current
                        ' terms.
                        If strOPRTN <> "V" Then
                            strROIMsg = ObjIntParam.FnGetROI(strUnqID, ds.Tables("LON_tInstEnt").Rows(0)("PrdID"), ds.Tables("LON_tInstEnt").Rows(0)("SanctionDt"), "0", ds.Tables("LON_tInstEnt").Rows(0)("TenureMonths"), _
                                                        ds.Tables("LON_tInstEnt").Rows(0)("TenureDays"), ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt"), ds.Tables("LON_tInstEnt").Rows(0)("IntVariance"), ds.Tables("LON_tInstEnt").Rows(0)("IntVarRate"), ds.Tables("LON_tInstEnt").Rows(0)("SplRateID"))
                        Else
                            strROIMsg = ObjIntParam.FnGetAcctROI(strUnqID, ds.Tables("LON_tInstEnt").Rows(0)("BrID"), ds.Tables("LON_tInstEnt").Rows(0)("PrdID"), ds.Tables("LON_tInstEnt").Rows(0)("AcctID"), ds.Tables("LON_tInstEnt").Rows(0)("SanctionDt"))

                        End If
                        If CDbl(strROIMsg(0)) = -1 Then
                            dsROI = objTDll.FnXMLToDS(strROIMsg(1), "")
                            If dsROI.Tables.Count > 0 Then
                                ds.Tables("TBLCONTROL").Rows(0)("ROI") = objTDll.FnXMLInAttrFrmt(dsROI)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                            End If
                        Else
                            ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                        End If

                        'Set ROI based on the selected ROI values in Int Parameter screen
                        strROI = CStr(ds.Tables("TBLCONTROL").Rows(0)("ROI"))
                        ' The same zero-like sentinel test as in the schedule branch turns the
                        ' stored ROI into a numeric rate. Any non-sentinel value must be XML with
                        ' a NETROI column.
                        If strROI <> "" And strROI <> "0.00" And strROI <> "0.0" And strROI <> "0" And strROI <> "0." Then
                            masterRoi = CDbl(objTDll.FnXMLToDS(CStr(ds.Tables("TBLCONTROL").Rows(0)("ROI")), "").Tables(0).Rows(0)("NETROI"))
                        Else
                            masterRoi = CDbl("0.00")
                        End If
                        ' End of set ROI

                        ' If interest param exists,calc int repayment freq and type for passing params to Repay calc-Start
                        strParam = CStr(ds.Tables("TBLCONTROL").Rows(0)("IntParam"))
                        ' A blank IntParam leaves the repayment type as Nothing. That falls
                        ' through every type check below to the V017 message.
                        If strParam <> "" Then
                            str_Repayfreq = ObjIntParam.FnGetFldValue(strParam, "IntRepayFreq")
                            'Getting the Int Repayment Type from the Int Param xml
                            strRepayType = ObjIntParam.FnGetFldValue(strParam, "IntRepayType")
                        End If
                        ' If interest param exists,calc int repayment freq and type for passing params to Repay calc-End

                        If strOPRTN = "V" Or strOPRTN = "H" Or strOPRTN = "U" Then
                            strREF = CStr(ds.Tables("TBLCONTROL").Rows(0)("AcctCharge"))
                            If strREF <> "" Then
                                'assign the value 
                                ds.Tables("LON_tAcctCharges").Rows(0)("ChargeId") = strREF
                            End If
                        End If

                        ' Only the repayment types "EFIFR", "EFI" and "DBM" are calculated. Each
                        ' calls FnCalcRepayments with the same arguments and reads table TBLRPYDET
                        ' from element 1 of its result.
                        If strRepayType = "EFIFR" Then 'given installment fixed for first repayment
                            strRepayCalc = objDalComm.FnCalcRepayments(strRepayType, sanAmt, no_ofyear, no_ofMonths, no_ofDays, masterRoi, str_Repayfreq)
                            dsTmp1 = objTDll.FnXMLToDS(strRepayCalc(1), "")
                            If strOPRTN <> "V" Then
                                'Show union label and disable textbox
                                FnTaskGroup(ds, "LBLInstallmentAmount", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                FnTaskGroup(ds, "LBLFirstMonInst", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                FnTaskGroup(ds, "LBLRestMonthInst", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                            Else
                                'Show union value label 
                                FnTaskGroup(ds, "VLBInstallmentAmount", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                FnTaskGroup(ds, "VLBFirstMonInst", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                FnTaskGroup(ds, "VLBRestMonthInst", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                            End If
                            ' The first cell of TBLRPYDET is compared with "NaN" and "INF" before
                            ' converting, so an undefined result shows as "0.00" instead of
                            ' failing in CDbl. Valid amounts are rounded to two places, for
                            ' example 1234.567 gives 1234.57.
                            If dsTmp1.Tables("TBLRPYDET").Rows(0).Item(0) <> "NaN" And dsTmp1.Tables("TBLRPYDET").Rows(0).Item(0) <> "INF" Then
                                ds.Tables("TBLCONTROL").Rows(0)("FirstMonInst") = Math.Round(CDbl(dsTmp1.Tables("TBLRPYDET").Rows(0)("IstRpyMntAmt")), 2)
                                ds.Tables("TBLCONTROL").Rows(0)("RestMonthInst") = Math.Round(CDbl(dsTmp1.Tables("TBLRPYDET").Rows(0)("RestRpyMntAmt")), 2)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0)("FirstMonInst") = "0.00"
                                ds.Tables("TBLCONTROL").Rows(0)("RestMonthInst") = "0.00"
                            End If
                            strRightMsg(0) = "-1"
                            strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        ElseIf strRepayType = "EFI" Then  'given installment fixed for full tenure
                            ' EFI fills only InstallmentAmount, taken from IstRpyMntAmt. The first
                            ' and rest installment fields are left as they were.
                            strRepayCalc = objDalComm.FnCalcRepayments(strRepayType, sanAmt, no_ofyear, no_ofMonths, no_ofDays, masterRoi, str_Repayfreq)
                            dsTmp1 = objTDll.FnXMLToDS(strRepayCalc(1), "")
                            If strOPRTN <> "V" Then
                                'Show union label and disable textbox
                                FnTaskGroup(ds, "LBLInstallmentAmount", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                FnTaskGroup(ds, "LBLFirstMonInst", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                FnTaskGroup(ds, "LBLRestMonthInst", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                            Else
                                'Show union value label 
                                FnTaskGroup(ds, "VLBInstallmentAmount", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                FnTaskGroup(ds, "VLBFirstMonInst", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                FnTaskGroup(ds, "VLBRestMonthInst", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                            End If
                            ' The same NaN and INF check protects the single installment amount.
                            If dsTmp1.Tables("TBLRPYDET").Rows(0).Item(0) <> "INF" And dsTmp1.Tables("TBLRPYDET").Rows(0).Item(0) <> "NaN" Then
                                ds.Tables("TBLCONTROL").Rows(0)("InstallmentAmount") = Math.Round(CDbl(dsTmp1.Tables("TBLRPYDET").Rows(0)("IstRpyMntAmt")), 2)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0)("InstallmentAmount") = "0.00"
                            End If
                            strRightMsg(0) = "-1"
                            strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        ElseIf strRepayType = "DBM" Then 'doesnot given installment fixed for first repayment
                            ' DBM uses the same flag pattern and fills the same single
                            ' InstallmentAmount field as EFI.
                            strRepayCalc = objDalComm.FnCalcRepayments(strRepayType, sanAmt, no_ofyear, no_ofMonths, no_ofDays, masterRoi, str_Repayfreq)
                            dsTmp1 = objTDll.FnXMLToDS(strRepayCalc(1), "")
                            If strOPRTN <> "V" Then
                                'Show union label and disable textbox
                                FnTaskGroup(ds, "LBLInstallmentAmount", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                FnTaskGroup(ds, "LBLFirstMonInst", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                FnTaskGroup(ds, "LBLRestMonthInst", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                            Else
                                'Show union value label 
                                FnTaskGroup(ds, "VLBInstallmentAmount", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                FnTaskGroup(ds, "VLBFirstMonInst", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                FnTaskGroup(ds, "VLBRestMonthInst", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                            End If
                            If dsTmp1.Tables("TBLRPYDET").Rows(0).Item(0) <> "INF" And dsTmp1.Tables("TBLRPYDET").Rows(0).Item(0) <> "NaN" Then
                                ds.Tables("TBLCONTROL").Rows(0)("InstallmentAmount") = Math.Round(CDbl(dsTmp1.Tables("TBLRPYDET").Rows(0)("IstRpyMntAmt")), 2)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0)("InstallmentAmount") = "0.00"
                            End If
                            strRightMsg(0) = "-1"
                            strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        Else
                            ' An unrecognised or missing repayment type appends V017 and sets
                            ' status "0".
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", _
                                                                    objTDll.FNReadResource("V017", strlang, "MSG"), "")
                            strRightMsg(0) = "0"
                            strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        End If
                    End If

                    'Task Refresh in Hidden button click,to avoid decision error since no of tasks is more
                    If (UCase(strCtrl) = "BTNHIDDEN" And strEventName = "ServerClick") Then
                        ' As in the JL block, a hidden-button click only re-serializes ds.
                        strRightMsg(0) = "-1"

                        strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                    End If

                End With

            ElseIf dsSecId.Tables(0).Rows(0)(0) = "LOD" Then

                ' The "LOD" block works on a lien against a deposit account. Its branches set only
                ' the status. The screen XML is built once, by the serialization just before the
                ' method returns.
                Dim dtLODDtls As New DataTable("LON_tInstEnt")
                Dim dtTBLCONTROL As New DataTable("TBLCONTROL")
                Dim dtControlDef As New DataTable("TBLCONTROLDEF")
                Dim dtAdds As New DataTable("SAM_tAddDetl")
                Dim dtCUS As New DataTable("CUS_tCusMst")
                Dim dtANX As New DataTable("LON_tAcctCharges")
                Dim dtDep As New DataTable("SAM_tLienRefDet")
                Dim dtDepDtl As New DataTable("DEP_tDepAcctMst")

                With objDAL

                    ' FnDepPrdIDFetch runs on every LOD event before the control dispatch, using
                    ' the product id columns of the lien row.
                    FnDepPrdIDFetch(ds, ds.Tables("SAM_tLienRefDet").Rows(0)("PrdID_SAM_tLienRefDet"), ds.Tables("SAM_tLienRefDet").Rows(0)("DPrdID_SAM_tLienRefDet"))

                    ' The address checkbox sets only AddressRdOnly and the status. The
                    ' serialization happens after the block.
                    If strCtrl = "CHKAcctLevelAdd" And strEventName = "CheckedChanged" Then
                        If ds.Tables("LON_tInstEnt").Rows(0)("AcctLevelAdd") = "Y" Then
                            ds.Tables("TBLCONTROL").Rows(0)("AddressRdOnly") = "N"
                            strRightMsg(0) = "-1"
                        Else
                            ds.Tables("TBLCONTROL").Rows(0)("AddressRdOnly") = "Y"
                            strRightMsg(0) = "-1"
                        End If

                    ElseIf strCtrl = "BTNInterestRate" And strEventName = "ServerClick" Then

                        ' The whole DataSet is replaced by the one returned from FnROIForLOD, so
                        ' everything after this line works on that instance.
                        ds = FnROIForLOD(strUnqID, strOPRTN, ds)

                        strAllowClsApp = "<script language='javascript'>var objAdd=new Object(); var argobject=new Object();argobject.str=document.getElementById('HDNROI').value;objAdd=window.showModalDialog('/Includes/UL_ROI.aspx',argobject, " & _
                                            "'dialogHeight:325px; dialogWidth:700px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');</script>"
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evOMSplValue", strAllowClsApp)
                        strRightMsg(0) = "-1"

                    ElseIf strCtrl = "BTNInterestParameter" And strEventName = "ServerClick" Then

                        ' The charge id restore and the interest parameter dialog match the other
                        ' blocks, with no task re-assignment.
                        If strOPRTN = "V" Or strOPRTN = "H" Or strOPRTN = "U" Then
                            ' Load the charge id in the Hidden 
                            strREF = CStr(ds.Tables("TBLCONTROL").Rows(0)("AcctCharge"))
                            If strREF <> "" Then
                                ds.Tables("LON_tAcctCharges").Rows(0)("ChargeId") = strREF
                            End If
                        End If
                        strAllowClsApp = "<script language='javascript'>var objAdd=new Object(); var argobject=new Object();argobject.stroprtntag='" & strOPRTN & "'; argobject.str=" & _
                            "document.getElementById('HDNIntParam').value; argobject.param='A'; objAdd=window.showModalDialog('/Includes/IntParam.aspx',argobject, 'dialogHeight:500px; " & _
                            "dialogWidth:405px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;" & _
                                                                "titlebar=no;',function(objAdd) {document.getElementById('HDNIntParam').value=objAdd.str;})</script>"
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evOMSplValue", strAllowClsApp)
                        strRightMsg(0) = "-1"

                    ElseIf strCtrl = "BTNADDRESS" And strEventName = "ServerClick" Then

                        ' The address dialog handling here is the same as in the JL and DL blocks.
                        If strOPRTN = "V" Or strOPRTN = "H" Or strOPRTN = "U" Then
                            ' Load the charge id in the Hidden 
                            strREF = CStr(ds.Tables("TBLCONTROL").Rows(0)("AcctCharge"))
                            If strREF <> "" Then
                                ds.Tables("LON_tAcctCharges").Rows(0)("ChargeId") = strREF
                            End If
                            ' 1.Set HdnAddressRdOnly val as "Y" and store it as a value in ds 
                            ds.Tables("TBLCONTROL").Rows(0)("AddressRdOnly") = "Y"

                        End If
                        ' Open the address screen
                        strAllowClsApp = "<script language='javascript'>var objAdd=new Object(); var argobject=new Object();argobject.strtag=document.getElementById('" & _
                                        "HDNAddressRdOnly').value; argobject.str=document.getElementById('HDNAddressHdn').value; objAdd=window.showModalDialog('/Includes/UL_Address.aspx',argobject, " & _
                                        "'dialogHeight: 270px; dialogWidth: 600px;edge: Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;" & _
                                        "menubar=no;location=no; modal=yes;titlebar=no;',function(objAdd) {document.getElementById('HDNAddressHdn').value=objAdd.str;if (document.getElementById('" & _
                                        "BTNADDRESS').disabled == false)document.getElementById('BTNADDRESS').focus();})</script>"

                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evOMSplValue", strAllowClsApp)

                        strRightMsg(0) = "-1"

                    ElseIf strCtrl = "TXTAcctID_SAM_tLienRefDet" And strEventName = "TextChanged" Then
                        'In CHKAPPR function if strChkAPPR = "1" means stock check must do
                        Dim strChkAPPR As String = FnChkApprl(ds, strUnqID, strOPRTN)

                        ' For the listed menu ids, AcctPBChk is cleared first, so the "Y" test
                        ' below cannot block the deposit lookup on those menus.
                        If strMnuID = "LM100" Or strMnuID = "LM101" Or strMnuID = "LM102" Or strMnuID = "LM103" Or strMnuID = "LM104" Or strMnuID = "LM108" Or strMnuID = "LM116" _
                        Or strMnuID = "LM99" Or strMnuID = "LM177" Or strMnuID = "LM210" Or strMnuID = "LM213" Or strMnuID = "LM240" Or strMnuID = "LM242" Then
                            ds.Tables("TBLCONTROL").Rows(0)("AcctPBChk") = ""
                        End If
                        'In CHKAPPR function if strChkAPPR = "2" menas PB access will not get

                        If ds.Tables("SAM_tLienRefDet").Rows(0)("AcctID_SAM_tLienRefDet") <> "" _
                        And Not strChkAPPR = "2" And ds.Tables("TBLCONTROL").Rows(0)("AcctPBChk") <> "Y" Then
                            ' The deposit lookup runs only when a deposit account id is entered,
                            ' the approval check did not return "2", and AcctPBChk is not "Y".
                            ' Otherwise the event succeeds with an empty error element.
                            Dim strDepBrID, strDepDPrd, strDepProd, strDepAcct As String

                            strDepBrID = CStr(ds.Tables("SAM_tLienRefDet").Rows(0)("BrID_SAM_tLienRefDet"))
                            strDepDPrd = CStr(ds.Tables("SAM_tLienRefDet").Rows(0)("PrdID_SAM_tLienRefDet"))
                            strDepAcct = CStr(ds.Tables("SAM_tLienRefDet").Rows(0)("AcctID_SAM_tLienRefDet"))

                            ' Element 1 of the deposit detail result is either one of the codes
                            ' "1", "2" or "3", or the deposit XML. A blank element 1 gives V017.
                            strRightMsg = objDAL.FnFetchDepDetl(strUnqID, strDepBrID, strDepDPrd, strDepAcct)
                            If strRightMsg(0) = "-1" Then
                                ' to display message if account is under delete mode
                                If strRightMsg(1) <> "1" And strRightMsg(1) <> "2" And strRightMsg(1) <> "3" Then
                                    If strRightMsg(1) <> "" Then
                                        dsDep = New DataSet
                                        dsDep = objTDll.FnXMLToDS(strRightMsg(1), "")
                                        'To show the first cusid based on deplien CusiD

                                        ds.Tables("DEP_tDepAcctMst").Rows(0)("ApplntLName") = dsDep.Tables(0).Rows(0)("AccountName")
                                        ' The deposit's amount, dates and type are copied into
                                        ' DEP_tDepAcctMst from the first row of the result. The
                                        ' account name goes into ApplntLName.
                                        ds.Tables("DEP_tDepAcctMst").Rows(0)("DepAmt") = dsDep.Tables(0).Rows(0)("DepAmt")
                                        ds.Tables("DEP_tDepAcctMst").Rows(0)("DepDt") = dsDep.Tables(0).Rows(0)("DepDt")
                                        ds.Tables("DEP_tDepAcctMst").Rows(0)("MatDt") = dsDep.Tables(0).Rows(0)("MatDt")
                                        ds.Tables("DEP_tDepAcctMst").Rows(0)("AccType") = dsDep.Tables(0).Rows(0)("AccType")
                                        'To disable the mat date from user when ever grid is having a value
                                        If ds.Tables("TBLCONTROL").Rows(0)("LODGrid_GridRecCnt") = 0 Then
                                            If ds.Tables("LON_tInstEnt").Rows(0)("ExpiryDt") = "" Then
                                                ds.Tables("LON_tInstEnt").Rows(0)("ExpiryDt") = dsDep.Tables(0).Rows(0)("MatDt")
                                            End If
                                        Else
                                            If ds.Tables("LON_tInstEnt").Rows(0)("PrdId") = "35" Then
                                                Dim strPresentDate As String = CStr(ds.Tables("LON_tInstEnt").Rows(0)("ExpiryDt"))
                                                Dim strNewDate As String = CStr(dsDep.Tables(0).Rows(0)("MatDt"))
                                                ds.Tables("LON_tInstEnt").Rows(0)("ExpiryDt") = FnDateCheck(strPresentDate, strNewDate)
                                            End If
                                        End If
                                        ' The deposit's customer becomes the loan customer. The
                                        ' customer and address reload below is keyed on this
                                        ' CusID.
                                        ds.Tables("LON_tInstEnt").Rows(0)("CusID") = dsDep.Tables(0).Rows(0)("CusID")
                                        dtLODDtls = ds.Tables("LON_tInstEnt").Copy()
                                        dtAdds = ds.Tables("SAM_tAddDetl").Copy()
                                        dtCUS = ds.Tables("CUS_tCusMst").Copy()

                                        ' Bind the customer details based on Primary Holder's CustomerID
                                        strCusID = CStr(ds.Tables("LON_tInstEnt").Rows(0)("CusID"))
                                        Dim strCusBrID As String = CStr(ds.Tables("LON_tInstEnt").Rows(0)("CusBrID"))
                                        strRightMsg = objDAL.FnFetchCusDetl(strXml, strUnqID, strScrID, strCusID, strCusBrID)

                                        If strRightMsg(1) <> "" Then
                                            dsTmp = objTDll.FnXMLToDS(strRightMsg(1), "")
                                            ds.Tables("LON_tInstEnt").Rows(0)("CusID") = dsTmp.Tables(0).Rows(0)("CusID")
                                            ds.Tables("LON_tInstEnt").Rows(0)("MemLName") = dsTmp.Tables(0).Rows(0)("MemLName")
                                            ' These fields are written into the existing
                                            ' CUS_tCusMst table. That table is then replaced by a
                                            ' copy of the whole fetched customer table, but only
                                            ' if the address fetch succeeds.
                                            ds.Tables("CUS_tCusMst").Rows(0)("SurType") = dsTmp.Tables(0).Rows(0)("SurType")
                                            ds.Tables("CUS_tCusMst").Rows(0)("MemFatHusLName") = dsTmp.Tables(0).Rows(0)("MemFatHusLName")

                                            ds.Tables("CUS_tCusMst").Rows(0)("DOB") = dsTmp.Tables(0).Rows(0)("DOB")
                                            ds.Tables("CUS_tCusMst").Rows(0)("MemId") = dsTmp.Tables(0).Rows(0)("MemId")
                                            ds.Tables("CUS_tCusMst").Rows(0)("WhetherRepatriate") = dsTmp.Tables(0).Rows(0)("WhetherRepatriate")
                                            strIsJLRepatriate = CStr(dsTmp.Tables(0).Rows(0)("WhetherRepatriate"))

                                            dtCUS = New DataTable
                                            ' The fetched customer table is copied and renamed so
                                            ' it can stand in place of CUS_tCusMst.
                                            dtCUS = dsTmp.Tables(0).Copy()
                                            dtCUS.TableName = "CUS_tCusMst" ' This is to set the datatable name appropriately

                                            strRightMsg = objAdds.FuncFetchAddDetail(strUnqID, strCusID, "CUS", "")

                                            If strRightMsg(0) = "-1" Then
                                                dsNewTbl = New DataSet
                                                dsNewTbl = objTDll.FnXMLToDS(strRightMsg(1), "")
                                                dtAdds = New DataTable
                                                dtAdds.Columns.Add("ADDRESS", Type.GetType("System.String"))
                                                drTemp = dtAdds.NewRow
                                                dtAdds.Rows.Add(drTemp)
                                                dtAdds.Rows(0)("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsNewTbl)
                                                dtAdds.TableName = "SAM_tAddDetl"
                                                ds.Tables("TBLCONTROL").Rows(0)("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsNewTbl)
                                                ' SAM_tAddDetl and CUS_tCusMst are swapped together,
                                                ' each removed before its replacement is added to
                                                ' avoid a duplicate table name.
                                                ds.Tables.Remove("SAM_tAddDetl")
                                                ds.Tables.Add(dtAdds)
                                                ds.Tables.Remove("CUS_tCusMst")
                                                ds.Tables.Add(dtCUS)
                                                ds.DataSetName = "DETAIL"
                                            End If
                                        End If

                                        ' The deposit's own rate of interest goes into
                                        ' TBLCONTROL.DepInterestRate. A failed or empty lookup
                                        ' stores "0.00".
                                        strROIMsg = objDAL.FnFetchROI(strUnqID, strDepBrID, strDepDPrd, strDepAcct)
                                        If CDbl(strROIMsg(0)) = -1 Then
                                            dsROI = objTDll.FnXMLToDS(strROIMsg(1), "")
                                            If dsROI.Tables.Count > 0 Then
                                                ds.Tables("TBLCONTROL").Rows(0)("DepInterestRate") = dsROI.Tables(0).Rows(0)("ROI")
                                            Else
                                                ds.Tables("TBLCONTROL").Rows(0)("DepInterestRate") = "0.00"
                                            End If
                                        Else
                                            ds.Tables("TBLCONTROL").Rows(0)("DepInterestRate") = "0.00"
                                        End If
                                        '------------------Seperate routine to acc int from datelocal to dtlocal+1
                                        dsInt = ObjDepAccInt.FnIntRoutineOnSCR(strUnqID, "ONACCRUAL", strDepBrID, strDepDPrd, strDepAcct, strBusnDt, strBusnDt, strBusnDt, strUID)

                                        ' The INTEREST column marks a successful accrual run.
                                        ' Without it, the first cell of the first table is taken
                                        ' as a message code, used both as the message id and as
                                        ' the resource key.
                                        If dsInt.Tables(0).Columns.Contains("INTEREST") Then
                                            ds.Tables("SAM_tLienRefDet").Rows(0)("DepAccruInt") = dsInt.Tables(0).Rows(0)("INTEREST")

                                            Dim dblAccruint, dblSancDt As Double
                                            Dim dblAccruIntRound As Double
                                            Dim dblDepamt As Double
                                            Dim dblEligAmt As Double
                                            ' A DBNull accrual counts as 0. The accrual is rounded
                                            ' to whole units with Math.Round, which rounds
                                            ' midpoints to the even neighbour, so 248.5 gives 248
                                            ' and 249.5 gives 250.
                                            dblAccruint = CDbl(IIf(IsDBNull(ds.Tables("SAM_tLienRefDet").Rows(0)("DepAccruInt")), 0, ds.Tables("SAM_tLienRefDet").Rows(0)("DepAccruInt")))
                                            dblAccruIntRound = Math.Round(dblAccruint, 0)
                                            dblDepamt = CDbl(ds.Tables("DEP_tDepAcctMst").Rows(0)("DepAmt"))
                                            ' The eligible amount is (deposit amount + rounded
                                            ' accrual) times the eligibility percentage over 100.
                                            ' For example, a deposit of 10000, an accrual of 249.6
                                            ' (rounded to 250) and a percentage of 90 give 10250 ×
                                            ' 90 / 100 = 9225. That figure fills EligibleAmt,
                                            ' SanctionAmt and TotEligibleAmt.
                                            dblEligAmt = ((dblDepamt + (dblAccruIntRound)) * LODConstitutionPerc) / 100
                                            ds.Tables("SAM_tLienRefDet").Rows(0)("EligibleAmt") = Math.Round(dblEligAmt, 0)
                                            ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt") = Math.Round(dblEligAmt, 0)
                                            ds.Tables("LON_tInstEnt").Rows(0)("TotEligibleAmt") = CStr(Math.Round(dblEligAmt, 0))
                                            ds.Tables("SAM_tLienRefDet").Rows(0)("DepAccruInt") = dblAccruIntRound
                                        Else
                                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, CStr(dsInt.Tables(0).Rows(0)(0)), "Validation", objTDll.FNReadResource(CStr(dsInt.Tables(0).Rows(0)(0)), strlang, "MSG"), "")
                                            strRightMsg(0) = "0"
                                        End If
                                    Else
                                        ' Deposit detail XML that came back blank appends V017 and
                                        ' fails the event.
                                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", _
                                       objTDll.FNReadResource("V017", strlang, "MSG"), "")
                                        strRightMsg(0) = "0"
                                    End If
                                Else
                                    ' Codes "1", "2" and "3" from the deposit lookup map to V149,
                                    ' V173 and V174, each failing the event. When DisableAll is
                                    ' "Y", no message is added and the event succeeds.
                                    If ds.Tables("TBLCONTROLDEF").Rows(0)("DisableAll") <> "Y" Then
                                        If strRightMsg(1) = "1" Then
                                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V149", "Validation", objTDll.FNReadResource("V149", strlang, "MSG"), "")
                                            strRightMsg(0) = "0"
                                        ElseIf strRightMsg(1) = "2" Then
                                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V173", "Validation", objTDll.FNReadResource("V173", strlang, "MSG"), "")
                                            strRightMsg(0) = "0"
                                        Else
                                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V174", "Validation", objTDll.FNReadResource("V174", strlang, "MSG"), "")
                                            strRightMsg(0) = "0"
                                        End If
                                    Else
                                        strRightMsg(0) = "-1"

                                    End If
                                End If
                            Else
                                ' A deposit lookup status other than "-1" appends V017.
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", _
                                objTDll.FNReadResource("V017", strlang, "MSG"), "")
                                strRightMsg(0) = "0"
                            End If
                        Else
                            ' Skipping the deposit lookup counts as success, and any error text
                            ' from an earlier result is cleared.
                            strRightMsg(0) = "-1"
                            strRightMsg(2) = ""

                        End If
                    End If

                    'Task Refresh in Hidden button click,to avoid decision error since no of tasks is more
                    If (UCase(strCtrl) = "BTNHIDDEN" And strEventName = "ServerClick") Then
                        ' In the LOD block a hidden-button click only sets the status. The
                        ' serialization after the block returns the refreshed screen.
                        strRightMsg(0) = "-1"
                    End If
                End With
            End If

            'To get the original value back to use for passing the value correctly in the iDOM call
            ds.Tables("CUS_tCusMst").Rows(0)("WhetherRepatriate") = strIsJLRepatriate

            ' Sets the data object for return.
            strRightMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            ' Before returning, WhetherRepatriate in CUS_tCusMst is written back from
            ' strIsJLRepatriate. This holds either the posted value or the value from the latest
            ' customer fetch. ds is then serialized once more, which produces the only result XML
            ' for the LOD branches and replaces the one built by the JL and DL branches.
            Return strRightMsg
        Catch
            ' A bare Throw rethrows the original exception with its stack trace unchanged.
            Throw
        Finally
            ''Close connection
            objTxn.FuncCloseConnection(strUnqID)
            'Completion Code
            dsSecId = Nothing
            ' The connection is closed in Finally with the same strUnqID it was opened with. This
            ' runs after the early return from the JL customer branch as well as after normal
            ' completion or an exception.
            dsLodGrid = Nothing
            dsPdtDtls = Nothing
            dsDep = Nothing
            dsSetUpPrd = Nothing
            dsTmp1 = Nothing
            dsInt = Nothing
            dsTmp = Nothing
            dsROI = Nothing
            dsAdd = Nothing
            dsNewTbl = Nothing
            dsData = Nothing
        End Try
    End Function

#End Region


#End Region
End Class
