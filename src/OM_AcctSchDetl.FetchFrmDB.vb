' Builds the data for an account schedule revision screen and returns a two-element string array:
' a status in element 0 and screen XML in element 1. FnFetchFrmDB parses the request into the
' class datasets, reads the account keys once, opens a connection keyed by strUnqID and branches
' on strOPRTN. The N, M and V paths validate the request, copy the fetched loan values, look up
' rate and interest parameters and, in M and V, recompute repayment amounts. U, H and G reload a
' stored record instead. Results are serialized through FuncSetXMLString with StrErrMsg, and
' Finally closes the connection on every exit.
#Region "Imports Directives"
Imports System.Math
Imports System.Xml
Imports System.Data.SqlClient

Imports WELNONOFRW.WELNONOGEN
Imports WELNONOFRW.UNAUTHXML
Imports WELNONOFRW.DRAFT
Imports BL_LOANS.BL_Loans
Imports DAL_LOANS.DAL_Loans
Imports System.Collections.ObjectModel
Imports DAL_LOANS
Imports DAL_BRS

#End Region

Partial Public Class OM_AcctSchDetl

    ''' <summary>
    ''' Returns StrRet or strLclRet, whichever the path taken filled. Element 0 can be "-1" for
    ''' success, "1" or "0" with an error message, whatever FnRecValdtn returned, or, in M, the
    ''' status passed through from FnFetchFrmUnAuth. Both arrays are class fields, so they hold
    ''' their contents between calls and are reused across branches. XMLStr is overwritten inside
    ''' the N and M paths, so later steps do not see the caller's string.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        ' Catch only rethrows, so callers see the original exception. Finally closes the
        ' connection keyed by strUnqID on every exit: after the early Returns inside the branches,
        ' after normal completion and after an exception.
        Try

            'ADDED AND CHANGED FOR BRANCH MODEL LEVEL2 SCRIPTS STARTS
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            'ADDED AND CHANGED FOR BRANCH MODEL LEVEL2 SCRIPTS ENDS

            '---- Added to Fetch value of 'PK_ID' of I/P and control definition table at individual LEVEL1 scripts starts

            objXMLMsg.FuncGetXMLString(XMLStr, dscoln, dsOM, StrErrMsg)
            ' strhispkid is taken from the request's control-definition row before any branch
            ' runs. Only the H branch reads it, as the key for FnGetHist. TBLCONTROLDEF needs at
            ' least one row, otherwise Rows(0) throws and Catch rethrows.
            strhispkid = CStr(dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))

            '---- Added to Fetch value of 'PK_ID' of I/P and control definition table at individual LEVEL1 scripts ENDS

            Dim strPrdID As String
            Dim strRevID As String
            Dim strBrID As String
            Dim strAcctID As String
            Dim dtopendate As String

            Dim ds_Prtygen As New System.Data.DataSet
            Dim strevMnuId As String

            Dim strtnr As String = ""

            ' The four keys are read from row 0 of strTblName only once, so they keep the
            ' request's values even after the N branch overwrites RevID in dsobj or the U branch
            ' replaces dsobj. Example: a request carrying RevID R1 still passes R1 to
            ' FnFetchAcctSchDetl in N, although the row by then holds the newly generated ID. CStr
            ' throws on DBNull, so each key cell must hold a value.
            strRevID = CStr(dsobj.Tables(strTblName).Rows(0)("RevID"))
            strBrID = CStr(dsobj.Tables(strTblName).Rows(0)("BrID"))
            strPrdID = CStr(dsobj.Tables(strTblName).Rows(0)("PrdID"))
            strAcctID = CStr(dsobj.Tables(strTblName).Rows(0)("AcctID"))
            ' BusnsDate from the control row is the date argument for the two account checks in
            ' the N branch. No other branch reads it.
            dtopendate = CStr(dsobj.Tables("TBLCONTROL").Rows(0)("BusnsDate"))
            ds_Prtygen = New DataSet
            ' evMnuId comes from the first row of the first table of dscoln, which
            ' FuncGetXMLString filled from the request just above. Only the N branch uses it: it
            ' is passed to FnFetchAcctSchDetl and decides whether CurTenure is overridden.
            strevMnuId = CStr(dscoln.Tables(0).Rows(0)("evMnuId"))
            ' Presets the status element of strLclRet to "-1", the value every check below treats
            ' as success. The validator and record-status calls later replace the whole array.
            strLclRet(0) = "-1"
            ' Opens the connection that the data-access calls below share through strUnqID. It
            ' stays open until Finally closes it with the same key.
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            ' Each Case handles one operation letter. A value other than N, M, U, V, H or G
            ' matches no Case and falls through to the Return after End Select, which returns
            ' StrRet as it already stood.
            Select Case strOPRTN
                'if the operation is "Into the DB"
                Case "N"
                    ' ds is rebuilt from the StringXml field rather than from XMLStr. It is then
                    ' serialized with ColnEntVar into XMLStr, so the validator receives the screen
                    ' dataset in the framework's message format.
                    ds = objthedll.FnXMLToDS(StringXml)
                    ' Schema and caption are handed to objBL before FnRecValdtn so that the
                    ' validator works against this screen's definitions. The M and V branches
                    ' repeat the same two assignments before their own validation.
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    'calling the function for validation
                    strLclRet = objBL.FnRecValdtn(XMLStr)
                    'if the return result is equal to -1
                    'then there is no error message related to the validations
                    If Not strLclRet(0) = "-1" Then
                        'there is error message. so appending error message with the other errors
                        StrErrMsg = strLclRet(1)
                        'send the return result with error message set
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        ' Early exit that keeps the validator's own status in element 0. Element 1
                        ' is rebuilt from ds, so the screen comes back with its entered values
                        ' plus the validator's message.
                        Return strLclRet
                    End If
                    'invokes FnChkAcctColl() from DAL_Loans which is used to check given account is valid or not
                    'procedure returns errcode and dtclosed as dataset present in strrev(1) array
                    strrev = objDAL.FnChkAcctColl(strUnqID, strMnuID, strBrID, strPrdID, strAcctID, dtopendate)

                    ' The collection check's reply is parsed into dsrev. The first column of its
                    ' first row holds a code that is compared with "NV" and then with "Y". Rows(0)
                    ' is read without a row-count check, so this step needs the call to return at
                    ' least one row whenever it returns a table.
                    dsrev = objthedll.FnXMLToDS(strrev(1))
                    'checks whether returned dataset contains at least one table or not
                    'which in turn is used to check whether account is valid or not
                    If dsrev.Tables.Count > 0 Then
                        'checks for account validation
                        'if the datatable contains NV then the given account is not valid
                        If dsrev.Tables(0).Rows(0)(0) = "NV" Then
                            'appending with the error message with other error messages
                            StrErrMsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Enter Valid AcctID </MSGVALUE></Process></ERRMSG>"
                            'if NV set strlcRet(0) eulal to 1
                            'this is used to show that there is error message
                            strLclRet(0) = "1"
                            'send the return result with error message set
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                            ' Returns strLclRet with status "1" so the caller shows the P020
                            ' message. No later check runs for an account rejected here.
                            Return strLclRet
                            'Checks the collections are present in open month month or not
                        ElseIf dsrev.Tables(0).Rows(0)(0) = "Y" Then

                            ' The invalid-account case and this case both return status "1" with
                            ' message ID P020. Only MSGVALUE differs, so that text is what
                            ' separates the two cases.
                            StrErrMsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Can Not Modify This Month</MSGVALUE></Process></ERRMSG>"
                            strLclRet(0) = "1"
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                            Return strLclRet
                        End If
                        ' The existence check runs only after the collection check has passed, and
                        ' it uses the same keys and business date. Its reply replaces dsrev, so
                        ' the codes tested below come from this second call.
                        strrev = objDAL.FnChkAcctExst(strUnqID, strMnuID, strBrID, strPrdID, strAcctID, dtopendate)
                        dsrev = objthedll.FnXMLToDS(strrev(1))
                        ' If the existence check returns no table, the Else at the end of this
                        ' block returns status "0" with message V017 and stops there.
                        If dsrev.Tables.Count > 0 Then
                            'checks for account validation
                            'if the datatable contains AN then the given account is not approved
                            If dsrev.Tables(0).Rows(0)(0) = "AN" Then

                                'appending with the error message with other error messages
                                StrErrMsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Approval Pending</MSGVALUE></Process></ERRMSG>"
                                'if AN set strlcRet(0) eulal to 1
                                'this is used to show that there is error message
                                strLclRet(0) = "1"
                                'send the return result with error message set
                                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                                ' Returns status "1" with the pending-approval text. Like every
                                ' P020 exit in this branch, it serializes ds, not dsobj.
                                Return strLclRet
                                'Checks whether the account is already exists for the condition where record is not marked for delete
                            ElseIf dsrev.Tables(0).Rows(0)(0) = "AY" Then

                                ' Second P020 exit of the existence check. An account whose code
                                ' is neither "AN" nor "AY" falls through to loading its
                                ' descriptions and details.
                                StrErrMsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Already Exist</MSGVALUE></Process></ERRMSG>"
                                strLclRet(0) = "1"
                                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                                Return strLclRet
                            End If

                            ' Descriptions are written only when the call reports "-1". Otherwise
                            ' DBrID, DPrdID and AcctName keep the request's values. In this branch
                            ' they go into dsobj, the dataset returned at the end.
                            strrev = objDAL.FnGetDescFld(strUnqID, strBrID, strPrdID, strAcctID)

                            If strrev(0) = "-1" Then

                                ds_Prtygen = objthedll.FnXMLToDS(strrev(1))
                                ' The reply's first table is renamed to strTblName because the
                                ' next three lines look it up by that name. Without the rename,
                                ' Tables(strTblName) would return Nothing and the reads would
                                ' fail.
                                ds_Prtygen.Tables(0).TableName = strTblName

                                dsobj.Tables(strTblName).Rows(0)("DBrID") = ds_Prtygen.Tables(strTblName).Rows(0)("BrName")
                                dsobj.Tables(strTblName).Rows(0)("DPrdID") = ds_Prtygen.Tables(strTblName).Rows(0)("PrdDesc")
                                dsobj.Tables("TBLCONTROL").Rows(0)("AcctName") = ds_Prtygen.Tables(strTblName).Rows(0)("AccountName")

                            End If

                            ' FnGenerateRevID, called with "REV", supplies a fresh revision ID
                            ' that replaces RevID in the row. strRevID still holds the request's
                            ' value, and that earlier value is what the detail fetch below
                            ' receives.
                            dsobj.Tables(strTblName).Rows(0)("RevID") = FnGenerateRevID(strUnqID, "REV")

                            'function to fetch the account details

                            strrev = objDAL.FnFetchAcctSchDetl(strUnqID, strevMnuId, dsobj.Tables(strTblName).Rows(0)("BrID"), dsobj.Tables(strTblName).Rows(0)("PrdID"), dsobj.Tables(strTblName).Rows(0)("AcctID"), strOPRTN, strRevID)
                            ' dsrev now holds the account detail reply, and the earlier check
                            ' results are gone. If no table or no row comes back, LON_tInstEnt and
                            ' the control row keep the request's values, and the rate lookup below
                            ' works from those.
                            dsrev = objthedll.FnXMLToDS(strrev(1))

                            'checks whether the returned dataset contains at least one table or not
                            If dsrev.Tables.Count > 0 Then
                                'if the datatable contains atleast one row, then fillup the control with text box
                                If dsrev.Tables(0).Rows.Count > 0 Then

                                    ' Loan amount, tenure, dates and interest variance go into
                                    ' LON_tInstEnt first because the later steps of this branch
                                    ' read them from there: the Rev* defaults and the expiry date
                                    ' both do.
                                    dsobj.Tables("LON_tInstEnt").Rows(0)("LnAmt") = dsrev.Tables(0).Rows(0)("LnAmt")
                                    dsobj.Tables("LON_tInstEnt").Rows(0)("TenureDays") = dsrev.Tables(0).Rows(0)("TenureDays")
                                    dsobj.Tables("LON_tInstEnt").Rows(0)("TenureMonths") = dsrev.Tables(0).Rows(0)("TenureMonths")
                                    dsobj.Tables("LON_tInstEnt").Rows(0)("OpeningDt") = dsrev.Tables(0).Rows(0)("OpeningDt")
                                    dsobj.Tables("LON_tInstEnt").Rows(0)("ExpiryDt") = dsrev.Tables(0).Rows(0)("ExpiryDt")

                                    dsobj.Tables("LON_tInstEnt").Rows(0)("IntVariance") = dsrev.Tables(0).Rows(0)("IntVariance")
                                    dsobj.Tables("LON_tInstEnt").Rows(0)("IntVarRate") = dsrev.Tables(0).Rows(0)("IntVarRate")
                                    dsobj.Tables("TBLCONTROL").Rows(0)("AcctName") = dsrev.Tables(0).Rows(0)("AcctName")
                                    dsobj.Tables("TBLCONTROL").Rows(0)("PreviousRevisedDate") = dsrev.Tables(0).Rows(0)("PreviousRevisedDate")
                                    dsobj.Tables("TBLCONTROL").Rows(0)("SplRate") = dsrev.Tables(0).Rows(0)("SplRateID")
                                    ' Both RevDate and EffDate of the key table start at the
                                    ' account's previous revision date. The reply's own RevDate is
                                    ' copied separately into LON_tAcctSchDetl further down.
                                    dsobj.Tables(strTblName).Rows(0)("RevDate") = dsrev.Tables(0).Rows(0)("PreviousRevisedDate")
                                    dsobj.Tables(strTblName).Rows(0)("EffDate") = dsrev.Tables(0).Rows(0)("PreviousRevisedDate")
                                    ' TotOs is converted with CDbl here, so a DBNull or
                                    ' non-numeric outstanding amount throws. The other copied
                                    ' values go in as the reply gives them.
                                    dsobj.Tables("LON_tAcctBaln").Rows(0)("TotOs") = CDbl(dsrev.Tables(0).Rows(0)("TotOs"))
                                    dsobj.Tables("LON_tAcctBaln").Rows(0)("LstDmdDt") = dsrev.Tables(0).Rows(0)("LstDmdDt")
                                    dsobj.Tables("LON_tAcctBaln").Rows(0)("NxtDmdDt") = dsrev.Tables(0).Rows(0)("NxtDmdDt")
                                    dsobj.Tables("TBLCONTROL").Rows(0)("AdvColln") = dsrev.Tables(0).Rows(0)("AdvColln")
                                    dsobj.Tables("LON_tAcctBaln").Rows(0)("TotPrinDueFrm") = dsrev.Tables(0).Rows(0)("TotPrinDueFrm")

                                    dsobj.Tables("TBLCONTROL").Rows(0)("Emidt") = dsrev.Tables(0).Rows(0)("EMIStDt")
                                    ' RevIntVariance and RevIntVarRate start equal to the current
                                    ' IntVariance and IntVarRate, so a revision left unchanged
                                    ' carries the current interest settings.
                                    dsobj.Tables("LON_tAcctSchDetl").Rows(0)("RevIntVariance") = dsrev.Tables(0).Rows(0)("IntVariance")
                                    dsobj.Tables("LON_tAcctSchDetl").Rows(0)("RevIntVarRate") = dsrev.Tables(0).Rows(0)("IntVarRate")
                                    dsobj.Tables("TBLCONTROL").Rows(0)("PrdName") = dsrev.Tables(0).Rows(0)("PrdName")
                                    dsobj.Tables("TBLCONTROL").Rows(0)("Scheme") = dsrev.Tables(0).Rows(0)("Scheme")
                                    dsobj.Tables("LON_tAcctSchDetl").Rows(0)("RevType") = dsrev.Tables(0).Rows(0)("DmdStarted") 'to set from tacctschedetl table

                                    dsobj.Tables("TBLCONTROL").Rows(0)("CurrEMI") = dsrev.Tables(0).Rows(0)("CurrEMI")
                                    dsobj.Tables("TBLCONTROL").Rows(0)("CurROI") = dsrev.Tables(0).Rows(0)("CurROI")
                                    dsobj.Tables("TBLCONTROL").Rows(0)("CurTenure") = dsrev.Tables(0).Rows(0)("CurTenure")
                                    ' If strTblName names LON_tAcctSchDetl, this assignment
                                    ' replaces the RevDate set above from PreviousRevisedDate,
                                    ' because it runs later on the same row.
                                    dsobj.Tables("LON_tAcctSchDetl").Rows(0)("RevDate") = dsrev.Tables(0).Rows(0)("RevDate") 'ADDED AND CHANGED FOR IN EFFECT DATE FOR SILP LOANS STARTS AND ENDS

                                    ' For these two evMnuId values, CurTenure is replaced with
                                    ' TenureMonths. Order matters, because CurTenure was set from
                                    ' the reply's CurTenure just above. Example: with CurTenure 36
                                    ' and TenureMonths 48 on LM35, the row ends with 48. Any other
                                    ' menu keeps 36.
                                    If strevMnuId = "LM902" Or strevMnuId = "LM35" Then
                                        dsobj.Tables("TBLCONTROL").Rows(0)("CurTenure") = dsrev.Tables(0).Rows(0)("TenureMonths") 'addeed and changed as remarks added for curretn tenure
                                    End If

                                End If
                            End If

                            Dim newdsrev As New DataSet

                            ' The rate lookup uses the loan values copied into LON_tInstEnt
                            ' just above, so it must stay after those copies. The special
                            ' rate is read from the control row, which the fetched SplRateID
                            ' fills when the fetch returns a row.
                            strrev = ObjIntParam.FnGetROI(strUnqID, strPrdID, dsobj.Tables("LON_tInstEnt").Rows(0)("OpeningDt"), "0", dsobj.Tables("LON_tInstEnt").Rows(0)("TenureMonths"), dsobj.Tables("LON_tInstEnt").Rows(0)("TenureDays"), dsobj.Tables("LON_tInstEnt").Rows(0)("LnAmt"), dsobj.Tables("LON_tInstEnt").Rows(0)("IntVariance"), dsobj.Tables("LON_tInstEnt").Rows(0)("IntVarRate"), dsobj.Tables("TBLCONTROL").Rows(0)("SplRate"))
                            ' CDbl converts the status before the comparison, so any numeric text
                            ' equal to -1 counts as success. A non-numeric status makes CDbl
                            ' throw, and Catch rethrows it.
                            If CDbl(strrev(0)) = -1 Then
                                newdsrev = objthedll.FnXMLToDS(strrev(1))
                                Dim newstrrev1 As String

                                ' The ROI reply is stored in TBLCONTROL as an attribute-format XML
                                ' string. It is parsed back further down to read GROSSROI.
                                newstrrev1 = objthedll.FnXMLInAttrFrmt(newdsrev)
                                If newdsrev.Tables.Count > 0 Then
                                    dsobj.Tables("TBLCONTROL").Rows(0)("ROI") = newstrrev1
                                Else
                                    ' When the reply has no tables, ROI gets the literal
                                    ' empty-dataset XML. The same text is written when the lookup
                                    ' fails, so in this branch the column holds XML on every path.
                                    dsobj.Tables("TBLCONTROL").Rows(0)("ROI") = "<NewDataSet/>" 'code added to return empty dataset when the roi is not defined 26-12-2012
                                End If
                            Else
                                dsobj.Tables("TBLCONTROL").Rows(0)("ROI") = "<NewDataSet/>"
                            End If

                            ' FnGetPrdIntParam returns the interest parameters for strPrdID and
                            ' strAcctID. Sixteen AllowOverride flags are rewritten in place before
                            ' the row is stored in IntParam. The same block appears in the N, M, V
                            ' and H branches, so keep the four copies in step when the flag set
                            ' changes.
                            Dim db_ChkOvrd As New System.Data.DataSet
                            strrev = ObjIntParam.FnGetPrdIntParam(strUnqID, strPrdID, strAcctID)
                            db_ChkOvrd = objthedll.FnXMLToDS(strrev(1))

                            ' IRTAllowOverride is the only flag compared with the string "True"
                            ' and written back as the string "1" or "0". Example: "True" becomes
                            ' "1", and "False" or any other text becomes "0".
                            If db_ChkOvrd.Tables(0).Rows(0)("IRTAllowOverride") = "True" Then
                                db_ChkOvrd.Tables(0).Rows(0)("IRTAllowOverride") = "1"
                            Else
                                db_ChkOvrd.Tables(0).Rows(0)("IRTAllowOverride") = "0"
                            End If

                            ' The other fifteen flags are compared with Boolean True through
                            ' Visual Basic's Object comparison and written back as the integer 1
                            ' or 0. The column's type decides how each value is stored.
                            If db_ChkOvrd.Tables(0).Rows(0)("ICTAllowOverride") = True Then
                                db_ChkOvrd.Tables(0).Rows(0)("ICTAllowOverride") = 1
                            Else
                                db_ChkOvrd.Tables(0).Rows(0)("ICTAllowOverride") = 0
                            End If

                            If db_ChkOvrd.Tables(0).Rows(0)("ICmpFAllowOverride") = True Then
                                db_ChkOvrd.Tables(0).Rows(0)("ICmpFAllowOverride") = 1
                            Else
                                db_ChkOvrd.Tables(0).Rows(0)("ICmpFAllowOverride") = 0
                            End If

                            If db_ChkOvrd.Tables(0).Rows(0)("ICmpFTAllowOverride") = True Then
                                db_ChkOvrd.Tables(0).Rows(0)("ICmpFTAllowOverride") = 1
                            Else
                                db_ChkOvrd.Tables(0).Rows(0)("ICmpFTAllowOverride") = 0
                            End If

                            If db_ChkOvrd.Tables(0).Rows(0)("ICFAllowOverride") = True Then
                                db_ChkOvrd.Tables(0).Rows(0)("ICFAllowOverride") = 1
                            Else
                                db_ChkOvrd.Tables(0).Rows(0)("ICFAllowOverride") = 0
                            End If

                            If db_ChkOvrd.Tables(0).Rows(0)("ICFTAllowOverride") = True Then
                                db_ChkOvrd.Tables(0).Rows(0)("ICFTAllowOverride") = 1
                            Else
                                db_ChkOvrd.Tables(0).Rows(0)("ICFTAllowOverride") = 0
                            End If

                            If db_ChkOvrd.Tables(0).Rows(0)("PDCTAllowOverride") = True Then
                                db_ChkOvrd.Tables(0).Rows(0)("PDCTAllowOverride") = 1
                            Else
                                db_ChkOvrd.Tables(0).Rows(0)("PDCTAllowOverride") = 0
                            End If

                            If db_ChkOvrd.Tables(0).Rows(0)("IRFAllowOverride") = True Then
                                db_ChkOvrd.Tables(0).Rows(0)("IRFAllowOverride") = 1
                            Else
                                db_ChkOvrd.Tables(0).Rows(0)("IRFAllowOverride") = 0
                            End If

                            If db_ChkOvrd.Tables(0).Rows(0)("IRFTAllowOverride") = True Then
                                db_ChkOvrd.Tables(0).Rows(0)("IRFTAllowOverride") = 1
                            Else
                                db_ChkOvrd.Tables(0).Rows(0)("IRFTAllowOverride") = 0
                            End If

                            If db_ChkOvrd.Tables(0).Rows(0)("IRepTAllowOverride") = True Then
                                db_ChkOvrd.Tables(0).Rows(0)("IRepTAllowOverride") = 1
                            Else
                                db_ChkOvrd.Tables(0).Rows(0)("IRepTAllowOverride") = 0
                            End If

                            If db_ChkOvrd.Tables(0).Rows(0)("ICapFAllowOverride") = True Then
                                db_ChkOvrd.Tables(0).Rows(0)("ICapFAllowOverride") = 1
                            Else
                                db_ChkOvrd.Tables(0).Rows(0)("ICapFAllowOverride") = 0
                            End If

                            If db_ChkOvrd.Tables(0).Rows(0)("ICapFTAllowOverride") = True Then
                                db_ChkOvrd.Tables(0).Rows(0)("ICapFTAllowOverride") = 1
                            Else
                                db_ChkOvrd.Tables(0).Rows(0)("ICapFTAllowOverride") = 0
                            End If

                            If db_ChkOvrd.Tables(0).Rows(0)("IAFAllowOverride") = True Then
                                db_ChkOvrd.Tables(0).Rows(0)("IAFAllowOverride") = 1
                            Else
                                db_ChkOvrd.Tables(0).Rows(0)("IAFAllowOverride") = 0
                            End If

                            If db_ChkOvrd.Tables(0).Rows(0)("IAFTAllowOverride") = True Then
                                db_ChkOvrd.Tables(0).Rows(0)("IAFTAllowOverride") = 1
                            Else
                                db_ChkOvrd.Tables(0).Rows(0)("IAFTAllowOverride") = 0
                            End If

                            If db_ChkOvrd.Tables(0).Rows(0)("IDFAllowOverride") = True Then
                                db_ChkOvrd.Tables(0).Rows(0)("IDFAllowOverride") = 1
                            Else
                                db_ChkOvrd.Tables(0).Rows(0)("IDFAllowOverride") = 0
                            End If

                            If db_ChkOvrd.Tables(0).Rows(0)("IDFTAllowOverride") = True Then
                                db_ChkOvrd.Tables(0).Rows(0)("IDFTAllowOverride") = 1
                            Else
                                db_ChkOvrd.Tables(0).Rows(0)("IDFTAllowOverride") = 0
                            End If

                            Dim strintparam As String
                            ' Unlike ROI, IntParam is serialized in element format. The M, V and H
                            ' branches later read IntRepayFreq and IntRepayType out of this string
                            ' with FnGetFldValue.
                            strintparam = objthedll.FnXMLInEltFrmt(db_ChkOvrd)
                            dsobj.Tables("TBLCONTROL").Rows(0)("IntParam") = strintparam

                            ' The four Rev* fields default the revision to the current tenure days
                            ' and months, the outstanding balance TotOs and the current expiry
                            ' date. Example: TenureMonths 24 and TotOs 50000 give RevMonths 24 and
                            ' RevLnAmt 50000. The M and V branches start RevLnAmt from LnAmt
                            ' instead.
                            dsobj.Tables("LON_tAcctSchDetl").Rows(0)("RevDays") = dsobj.Tables("LON_tInstEnt").Rows(0)("TenureDays")
                            dsobj.Tables("LON_tAcctSchDetl").Rows(0)("RevMonths") = dsobj.Tables("LON_tInstEnt").Rows(0)("TenureMonths")
                            dsobj.Tables("LON_tAcctSchDetl").Rows(0)("RevLnAmt") = dsobj.Tables("LON_tAcctBaln").Rows(0)("TotOs")
                            dsobj.Tables("LON_tAcctSchDetl").Rows(0)("RevExpDate") = dsobj.Tables("LON_tInstEnt").Rows(0)("ExpiryDt")

                            ' The EMI lookup fills TBLCONTROL.EMI only when it reports "-1". On
                            ' any other status, EMI keeps the request's value. The declared size
                            ' of drftstr does not matter, because the array FnFetchEMI returns
                            ' replaces it.
                            Dim drftstr(2) As String
                            Dim dsdrft As New System.Data.DataSet
                            drftstr = objDAL.FnFetchEMI(strUnqID, dsobj.Tables(strTblName).Rows(0)("BrID"), dsobj.Tables(strTblName).Rows(0)("PrdID"), dsobj.Tables(strTblName).Rows(0)("AcctID"))
                            If drftstr(0) = "-1" Then
                                dsdrft = objthedll.FnXMLToDS(drftstr(1))
                                dsobj.Tables("TBLCONTROL").Rows(0)("EMI") = dsdrft.Tables(0).Rows(0)("EMIAmt")
                            End If

                            ' roi is taken from GROSSROI in the first row of the stored ROI XML.
                            ' If there is no table or no row, roi is zero, and that zero triggers
                            ' the account-level rate lookup below.
                            Dim roi As Double
                            Dim IrfReverseDT As System.Data.DataSet = New System.Data.DataSet
                            IrfReverseDT = objthedll.FnXMLToDS(CStr(dsobj.Tables("TBLCONTROL").Rows(0)("ROI")))


                            If IrfReverseDT.Tables.Count > 0 Then
                                If IrfReverseDT.Tables(0).Rows.Count > 0 Then
                                    roi = CDbl(IrfReverseDT.Tables(0).Rows(0)("GROSSROI"))
                                Else
                                    roi = CDbl("0.00")
                                End If

                            Else
                                roi = CDbl("0.00")

                            End If
                            ' A zero rate sends Rate to the account's NETROI from FnGetAcctROI.
                            ' This covers both the fallback and a GROSSROI that really is 0. Any
                            ' other value is written as roi.ToString, which formats with the
                            ' current culture. Example: GROSSROI 10.5 gives Rate "10.5", or "10,5"
                            ' under a comma-decimal culture.
                            If roi = CDbl("0.00") Then


                                Dim irfstr As String()


                                ' The account-level lookup uses the keys in LON_tAcctSchDetl and
                                ' the opening date copied into LON_tInstEnt. Its reply must hold
                                ' at least one row, because row 0 is read without a check.
                                irfstr = ObjIntParam.FnGetAcctROI(strUnqID, dsobj.Tables("LON_tAcctSchDetl").Rows(0)("BrID"), dsobj.Tables("LON_tAcctSchDetl").Rows(0)("PrdID"), dsobj.Tables("LON_tAcctSchDetl").Rows(0)("AcctID"), dsobj.Tables("LON_tInstEnt").Rows(0)("OpeningDt"))
                                Dim dsirf As New Data.DataSet
                                dsirf = objthedll.FnXMLToDS(irfstr(1))

                                dsobj.Tables("TBLCONTROL").Rows(0)("Rate") = dsirf.Tables(0).Rows(0)("NETROI")

                            Else
                                dsobj.Tables("TBLCONTROL").Rows(0)("Rate") = roi.ToString
                            End If

                            ' The N branch returns dsobj, the request dataset updated above, not
                            ' ds, which only served the validation step. Status "-1" marks
                            ' success.
                            XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = "-1"
                            StrRet(1) = XMLStr

                        Else
                            'the account details are not returned, so send the validation message
                            strLclRet(0) = "0"
                            ' Reached when the existence check returns no table. V017 is appended
                            ' to StrErrMsg, and status "0" is returned with dsobj's XML.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017"), "")
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            Return strLclRet
                        End If

                    End If


                    'if operation is "Modify"
                    'and not the validation part
                Case "M"
                    'to fix a bug #361 
                    ds = objthedll.FnXMLToDS(StringXml)
                    ' Same validation preamble as the N branch: ds from StringXml, schema and
                    ' caption on objBL, then FnRecValdtn on the serialized XML. A result other
                    ' than "-1" returns at once with ds and the validator's message.
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)               'Now set the changed dataset to XMLstring()
                    strLclRet = objBL.FnRecValdtn(XMLStr)
                    If Not strLclRet(0) = "-1" Then
                        StrErrMsg = strLclRet(1)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        Return strLclRet
                    End If

                    'call the FnFetchFrmUnAuth of WELNONOFRW along with the paramters
                    'the function will return data in string format
                    'framed as ("Returnstatus, Number of Records, ODS tables + Column Values)
                    StrRet = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                    'if the returnstatus is equal to 6, then fetch the record for modify else show
                    'the message as record is being processed.

                    If StrRet(0) = "6" Then
                        'appending with the error message with other error messages
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010"), "")
                        'send the return result with error message set
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    Else
                        'check the returnstatus equal to 0
                        'this means that error message is prepared from FrameworkGeneral class and is appended
                        If Not StrRet(0) = "0" Then
                            'convert the result into dataset which is in the first index of strret(1) array
                            dsun = objthedll.FnXMLToDS(StrRet(1))
                            'retrieve the dataset from the ODS table which is in the first index of dataset
                            ds = objthedll.FnXMLToDS(CStr(dsun.Tables(0).Rows(0)(0)))
                            'then check for the record count from the first table of dataset
                            'if it greater than zero then fetch the record / field values
                            If ds.Tables(0).Rows.Count > 0 Then
                                'This function call will set the Enterprise Values to their corresponding Status
                                objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID)
                                'function call for getting descriptions from their ID's used in the account number section
                                strrev = objDAL.FnGetDescFld(strUnqID, strBrID, strPrdID, strAcctID)

                                ' Descriptions go into ds, the unauthorized record just parsed
                                ' from the nested XML, rather than into dsobj, because ds is what
                                ' this path serializes.
                                If strrev(0) = "-1" Then

                                    ds_Prtygen = objthedll.FnXMLToDS(strrev(1))
                                    ds_Prtygen.Tables(0).TableName = strTblName

                                    ds.Tables(strTblName).Rows(0)("DBrID") = ds_Prtygen.Tables(strTblName).Rows(0)("BrName")
                                    ds.Tables(strTblName).Rows(0)("DPrdID") = ds_Prtygen.Tables(strTblName).Rows(0)("PrdDesc")
                                    ds.Tables("TBLCONTROL").Rows(0)("AcctName") = ds_Prtygen.Tables(strTblName).Rows(0)("AccountName")

                                End If

                                ' The record-status lookup uses the keys stored in the
                                ' unauthorized record's LON_tAcctSchDetl row, including its RevID,
                                ' not the request keys. Its reply replaces strLclRet, which this
                                ' path does not return.
                                Dim dsCommStatus As New DataSet
                                'calling the function for fetching the status of the common record
                                strLclRet = objDAL.FnFetchRecStatus(strUnqID, ds.Tables("LON_tAcctSchDetl").Rows(0)("BrID"), ds.Tables("LON_tAcctSchDetl").Rows(0)("PrdID"), ds.Tables("LON_tAcctSchDetl").Rows(0)("AcctID"), ds.Tables("LON_tAcctSchDetl").Rows(0)("RevID"))
                                'checking the return result from database server is equal to -1 or not
                                If strLclRet(0) = "-1" Then
                                    'if the return result is equal to -1
                                    'then convert the string XML to dataset
                                    dsCommStatus = objthedll.FnXMLToDS(strLclRet(1))
                                    'This function call is for setting the record status values into the dataset
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsCommStatus.Tables(0).Rows(0)("SendToEdit"))
                                    ' The three enterprise values are written only when the lookup
                                    ' reports "-1". Otherwise ColnEntVar keeps the values it held
                                    ' after FnReturnRecStatusEnt.
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsCommStatus.Tables(0).Rows(0)("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsCommStatus.Tables(0).Rows(0)("LstModDt"))
                                End If

                                'INT REPAY  TYPE CHANGES
                                'get the paramenters from the the "IntParam" column from the dataset
                                Dim strInt As String
                                ' The stored record's IntParam must hold parseable XML whose first
                                ' table's first row has IntRepayType. CStr of a DBNull cell, or a
                                ' missing table, would throw.
                                strInt = CStr(ds.Tables("TBLCONTROL").Rows(0)("IntParam"))
                                'convert that parameter value to dataset
                                Dim dsrev1 As DataSet
                                dsrev1 = New DataSet
                                dsrev1 = objthedll.FnXMLToDS(strInt)
                                'retrieving the interest repayment type value into scalar variable
                                Dim StrRepayType As Object
                                ' StrRepayType is an Object, so Select Case compares it with the
                                ' case strings through Visual Basic's Object comparison. A value
                                ' other than EMIFR, EFI or DBM makes no FnTaskGroup call.
                                StrRepayType = dsrev1.Tables(0).Rows(0)("IntRepayType")
                                'if the interest repayment type is EMIFR or EFI or DBM
                                'the do some stuff
                                Select Case StrRepayType
                                    ' In every FnTaskGroup call in this method the third flag is
                                    ' "y" and the fifth is "n". Only the first, second and fourth
                                    ' flags vary. These three blocks match those in the U branch
                                    ' and in the M recalculation path, so keep them in step when
                                    ' editing.
                                    Case "EMIFR"
                                        'must enter/ repayment is calculated
                                        FnTaskGroup(ds, "LBLPrinRepayamt", "n", "n", "y", "y", "n")
                                        FnTaskGroup(ds, "LBLEFI", "n", "n", "y", "y", "n")
                                        FnTaskGroup(ds, "LBLFirstmonInstAmt", "y", "y", "y", "n", "n")
                                        FnTaskGroup(ds, "LBLRestMonInstAmt", "y", "y", "y", "n", "n")
                                    Case "EFI"

                                        FnTaskGroup(ds, "LBLPrinRepayamt", "y", "y", "y", "y", "n")
                                        FnTaskGroup(ds, "LBLFirstmonInstAmt", "n", "n", "y", "y", "n")
                                        FnTaskGroup(ds, "LBLRestMonInstAmt", "n", "n", "y", "y", "n")
                                    Case "DBM"
                                        'Second Tenure is enable and entered/calculated
                                        FnTaskGroup(ds, "LBLEFI", "y", "y", "y", "y", "n")
                                        FnTaskGroup(ds, "LBLFirstmonInstAmt", "y", "n", "y", "y", "n")
                                        FnTaskGroup(ds, "LBLRestMonInstAmt", "y", "n", "y", "y", "n")
                                End Select

                                ' StrRet(1) is replaced with the serialized record, while
                                ' StrRet(0) keeps the status FnFetchFrmUnAuth returned. If the
                                ' parsed table has no rows, StrRet comes back exactly as
                                ' FnFetchFrmUnAuth returned it.
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                            End If
                        Else
                            'FOR VALIDATION FOR 'is a new revision?'  #order
                            Dim Strformdel As String
                            ' A status of "0" from the unauthorized fetch leads here. Fn_ForModify
                            ' is asked about the request's AcctID and strRevID, and only "-1" lets
                            ' the modify load continue. Any other answer returns V038 with status
                            ' "0".
                            Strformdel = objDAL.Fn_ForModify(strUnqID, dsobj.Tables(strTblName).Rows(0)("AcctID"), strRevID)
                            If Strformdel = "-1" Then

                                'function to fetch the account details

                                strrev = objDAL.FnFetchAcctSchDetl(strUnqID, dsobj.Tables(strTblName).Rows(0)("BrID"), dsobj.Tables(strTblName).Rows(0)("PrdID"), dsobj.Tables(strTblName).Rows(0)("AcctID"), strOPRTN, strRevID)
                                ' In this path ds is still the dataset parsed from the request, so
                                ' the account values below overwrite the request's entries before
                                ' serialization.
                                dsrev = objthedll.FnXMLToDS(strrev(1))

                                'checks whether the returned dataset contains at least one table or not
                                If dsrev.Tables.Count > 0 Then
                                    'if the datatable contains atleast one row, then fillup the control with text box
                                    If dsrev.Tables(0).Rows.Count > 0 Then

                                        ' The copies cover loan figures, Purpose, account name,
                                        ' special rate and revision dates. RevDate of the key
                                        ' table comes from the reply's RevDate here, while EffDate
                                        ' still takes PreviousRevisedDate.
                                        ds.Tables("LON_tInstEnt").Rows(0)("LnAmt") = dsrev.Tables(0).Rows(0)("LnAmt")
                                        ds.Tables("LON_tInstEnt").Rows(0)("TenureDays") = dsrev.Tables(0).Rows(0)("TenureDays")
                                        ds.Tables("LON_tInstEnt").Rows(0)("TenureMonths") = dsrev.Tables(0).Rows(0)("TenureMonths")
                                        ds.Tables("LON_tInstEnt").Rows(0)("OpeningDt") = dsrev.Tables(0).Rows(0)("OpeningDt")
                                        ds.Tables("LON_tInstEnt").Rows(0)("ExpiryDt") = dsrev.Tables(0).Rows(0)("ExpiryDt")
                                        ds.Tables("LON_tInstEnt").Rows(0)("IntVariance") = dsrev.Tables(0).Rows(0)("IntVariance")
                                        ds.Tables("LON_tInstEnt").Rows(0)("IntVarRate") = dsrev.Tables(0).Rows(0)("IntVarRate")
                                        ds.Tables("LON_tAcctSchDetl").Rows(0)("Purpose") = dsrev.Tables(0).Rows(0)("Purpose")
                                        ds.Tables("TBLCONTROL").Rows(0)("AcctName") = dsrev.Tables(0).Rows(0)("AcctName")
                                        ds.Tables("TBLCONTROL").Rows(0)("PreviousRevisedDate") = dsrev.Tables(0).Rows(0)("PreviousRevisedDate")
                                        ds.Tables("TBLCONTROL").Rows(0)("SplRate") = dsrev.Tables(0).Rows(0)("SplRateID")
                                        ds.Tables(strTblName).Rows(0)("RevDate") = dsrev.Tables(0).Rows(0)("RevDate") 'ADDED AND CHANGED FOR IN EFFECT DATE FOR SILP LOANS STARTS AND ENDS

                                        ds.Tables(strTblName).Rows(0)("EffDate") = dsrev.Tables(0).Rows(0)("PreviousRevisedDate")
                                        ' TotOs is copied without CDbl in this path, so the
                                        ' column's type decides how the reply's value is
                                        ' converted.
                                        ds.Tables("LON_tAcctBaln").Rows(0)("TotOs") = dsrev.Tables(0).Rows(0)("TotOs")

                                        'ADDED AND CHANGED FOR IN EMISDT AND ADVCOLLN STARTS AND ENDS IN SILP
                                        ds.Tables("TBLCONTROL").Rows(0)("AdvColln") = dsrev.Tables(0).Rows(0)("AdvColln")
                                        ds.Tables("LON_tAcctBaln").Rows(0)("TotPrinDueFrm") = dsrev.Tables(0).Rows(0)("TotPrinDueFrm")

                                        ds.Tables("TBLCONTROL").Rows(0)("Emidt") = dsrev.Tables(0).Rows(0)("EMIStDt")
                                        'ADDED AND CHANGED FOR IN EMISDT AND ADVCOLLN ENDS IN SILP

                                        Dim dsroi As New Data.DataSet
                                        ' The special-rate argument comes straight from the
                                        ' reply's SplRateID, the same value copied into
                                        ' TBLCONTROL.SplRate above.
                                        strrev = ObjIntParam.FnGetROI(strUnqID, strPrdID, ds.Tables("LON_tInstEnt").Rows(0)("OpeningDt"), "0", ds.Tables("LON_tInstEnt").Rows(0)("TenureMonths"), ds.Tables("LON_tInstEnt").Rows(0)("TenureDays"), ds.Tables("LON_tInstEnt").Rows(0)("LnAmt"), ds.Tables("LON_tInstEnt").Rows(0)("IntVariance"), ds.Tables("LON_tInstEnt").Rows(0)("IntVarRate"), dsrev.Tables(0).Rows(0)("SplRateID"))
                                        ' Same ROI handling as the N branch: attribute-format XML
                                        ' on success, and the empty-dataset text when there is no
                                        ' table or the status is not -1.
                                        If CDbl(strrev(0)) = -1 Then
                                            dsroi = objthedll.FnXMLToDS(strrev(1))
                                            Dim roi As String

                                            roi = objthedll.FnXMLInAttrFrmt(dsroi)
                                            If dsroi.Tables.Count > 0 Then
                                                ds.Tables("TBLCONTROL").Rows(0)("ROI") = roi
                                            Else
                                                ds.Tables("TBLCONTROL").Rows(0)("ROI") = "<NewDataSet/>" 'code added to return empty dataset when the roi is not defined 26-12-2012
                                            End If
                                        Else
                                            ds.Tables("TBLCONTROL").Rows(0)("ROI") = "<NewDataSet/>"
                                        End If

                                        ' Same sixteen-flag normalization as the N branch, applied
                                        ' to this path's own copy of the interest parameters
                                        ' before it is stored in IntParam.
                                        Dim dsChkOvrd As New System.Data.DataSet
                                        strrev = ObjIntParam.FnGetPrdIntParam(strUnqID, strPrdID, strAcctID)
                                        dsChkOvrd = objthedll.FnXMLToDS(strrev(1))

                                        If dsChkOvrd.Tables(0).Rows(0)("IRTAllowOverride") = "True" Then
                                            dsChkOvrd.Tables(0).Rows(0)("IRTAllowOverride") = "1"
                                        Else
                                            dsChkOvrd.Tables(0).Rows(0)("IRTAllowOverride") = "0"
                                        End If

                                        If dsChkOvrd.Tables(0).Rows(0)("ICTAllowOverride") = True Then
                                            dsChkOvrd.Tables(0).Rows(0)("ICTAllowOverride") = 1
                                        Else
                                            dsChkOvrd.Tables(0).Rows(0)("ICTAllowOverride") = 0
                                        End If

                                        If dsChkOvrd.Tables(0).Rows(0)("ICmpFAllowOverride") = True Then
                                            dsChkOvrd.Tables(0).Rows(0)("ICmpFAllowOverride") = 1
                                        Else
                                            dsChkOvrd.Tables(0).Rows(0)("ICmpFAllowOverride") = 0
                                        End If

                                        If dsChkOvrd.Tables(0).Rows(0)("ICmpFTAllowOverride") = True Then
                                            dsChkOvrd.Tables(0).Rows(0)("ICmpFTAllowOverride") = 1
                                        Else
                                            dsChkOvrd.Tables(0).Rows(0)("ICmpFTAllowOverride") = 0
                                        End If

                                        If dsChkOvrd.Tables(0).Rows(0)("ICFAllowOverride") = True Then
                                            dsChkOvrd.Tables(0).Rows(0)("ICFAllowOverride") = 1
                                        Else
                                            dsChkOvrd.Tables(0).Rows(0)("ICFAllowOverride") = 0
                                        End If

                                        If dsChkOvrd.Tables(0).Rows(0)("ICFTAllowOverride") = True Then
                                            dsChkOvrd.Tables(0).Rows(0)("ICFTAllowOverride") = 1
                                        Else
                                            dsChkOvrd.Tables(0).Rows(0)("ICFTAllowOverride") = 0
                                        End If

                                        If dsChkOvrd.Tables(0).Rows(0)("PDCTAllowOverride") = True Then
                                            dsChkOvrd.Tables(0).Rows(0)("PDCTAllowOverride") = 1
                                        Else
                                            dsChkOvrd.Tables(0).Rows(0)("PDCTAllowOverride") = 0
                                        End If

                                        If dsChkOvrd.Tables(0).Rows(0)("IRFAllowOverride") = True Then
                                            dsChkOvrd.Tables(0).Rows(0)("IRFAllowOverride") = 1
                                        Else
                                            dsChkOvrd.Tables(0).Rows(0)("IRFAllowOverride") = 0
                                        End If

                                        If dsChkOvrd.Tables(0).Rows(0)("IRFTAllowOverride") = True Then
                                            dsChkOvrd.Tables(0).Rows(0)("IRFTAllowOverride") = 1
                                        Else
                                            dsChkOvrd.Tables(0).Rows(0)("IRFTAllowOverride") = 0
                                        End If

                                        If dsChkOvrd.Tables(0).Rows(0)("IRepTAllowOverride") = True Then
                                            dsChkOvrd.Tables(0).Rows(0)("IRepTAllowOverride") = 1
                                        Else
                                            dsChkOvrd.Tables(0).Rows(0)("IRepTAllowOverride") = 0
                                        End If

                                        If dsChkOvrd.Tables(0).Rows(0)("ICapFAllowOverride") = True Then
                                            dsChkOvrd.Tables(0).Rows(0)("ICapFAllowOverride") = 1
                                        Else
                                            dsChkOvrd.Tables(0).Rows(0)("ICapFAllowOverride") = 0
                                        End If

                                        If dsChkOvrd.Tables(0).Rows(0)("ICapFTAllowOverride") = True Then
                                            dsChkOvrd.Tables(0).Rows(0)("ICapFTAllowOverride") = 1
                                        Else
                                            dsChkOvrd.Tables(0).Rows(0)("ICapFTAllowOverride") = 0
                                        End If

                                        If dsChkOvrd.Tables(0).Rows(0)("IAFAllowOverride") = True Then
                                            dsChkOvrd.Tables(0).Rows(0)("IAFAllowOverride") = 1
                                        Else
                                            dsChkOvrd.Tables(0).Rows(0)("IAFAllowOverride") = 0
                                        End If

                                        If dsChkOvrd.Tables(0).Rows(0)("IAFTAllowOverride") = True Then
                                            dsChkOvrd.Tables(0).Rows(0)("IAFTAllowOverride") = 1
                                        Else
                                            dsChkOvrd.Tables(0).Rows(0)("IAFTAllowOverride") = 0
                                        End If

                                        If dsChkOvrd.Tables(0).Rows(0)("IDFAllowOverride") = True Then
                                            dsChkOvrd.Tables(0).Rows(0)("IDFAllowOverride") = 1
                                        Else
                                            dsChkOvrd.Tables(0).Rows(0)("IDFAllowOverride") = 0
                                        End If

                                        If dsChkOvrd.Tables(0).Rows(0)("IDFTAllowOverride") = True Then
                                            dsChkOvrd.Tables(0).Rows(0)("IDFTAllowOverride") = 1
                                        Else
                                            dsChkOvrd.Tables(0).Rows(0)("IDFTAllowOverride") = 0
                                        End If

                                        Dim strintparam As String
                                        strintparam = objthedll.FnXMLInEltFrmt(dsChkOvrd)
                                        ds.Tables("TBLCONTROL").Rows(0)("IntParam") = strintparam


                                        Dim strTaskID(2) As String
                                        Dim strLoanAmt As String
                                        Dim Strtenuredays As String
                                        Dim strtenuremonths As String
                                        Dim strswtypeval As String
                                        Dim strtlroirt As String
                                        ' Loan amount and tenure are moved into String variables
                                        ' by implicit conversion, and FnCalcRepayments receives
                                        ' them as text in this path. The V branch passes the
                                        ' amount and rate through CDbl instead.
                                        strLoanAmt = ds.Tables("LON_tInstEnt").Rows(0)("LnAmt")
                                        strtenuremonths = ds.Tables("LON_tInstEnt").Rows(0)("TenureMonths")
                                        Strtenuredays = ds.Tables("LON_tInstEnt").Rows(0)("TenureDays")
                                        ' strswtypeval holds the detail row's RevDate and serves
                                        ' only as a gate. An empty RevDate skips the repayment
                                        ' recalculation and leaves the installment fields as the
                                        ' request sent them.
                                        strswtypeval = ds.Tables("LON_tAcctSchDetl").Rows(0)("RevDate")
                                        Dim dsirf As System.Data.DataSet = New System.Data.DataSet
                                        dsirf = objthedll.FnXMLToDS(CStr(ds.Tables("TBLCONTROL").Rows(0)("ROI")))


                                        ' The rate for the recalculation is NETROI from the first
                                        ' row of the stored ROI XML, or "0.00" when there is no
                                        ' table or no row. The N branch reads GROSSROI instead.
                                        If dsirf.Tables.Count > 0 Then
                                            If dsirf.Tables(0).Rows.Count > 0 Then
                                                strtlroirt = CStr(dsirf.Tables(0).Rows(0)("NETROI"))
                                            Else
                                                strtlroirt = "0.00"
                                            End If

                                        Else
                                            strtlroirt = "0.00"

                                        End If

                                        Dim tmpdsrev1 As DataSet = New DataSet
                                        Dim strird As String
                                        Dim stript As String

                                        ' IntRepayFreq and IntRepayType are read back from the
                                        ' IntParam XML stored a few lines above, so these reads
                                        ' must come after that assignment.
                                        stript = ObjIntParam.FnGetFldValue(CStr(ds.Tables("TBLCONTROL").Rows(0)("IntParam")), "IntRepayFreq")


                                        strird = ObjIntParam.FnGetFldValue(CStr(ds.Tables("TBLCONTROL").Rows(0)("IntParam")), "IntRepayType")
                                        If Not strswtypeval = "" Then  ' CODE ADDED AND CHANGED FOR TO COVER THE SITUATION FOR COLLECTION IN REVERSAL

                                            tmpdsrev1 = New DataSet
                                            ' Each case calls FnCalcRepayments with the repay
                                            ' type, the loan amount, 0, tenure months and days,
                                            ' the NETROI text and the frequency. It then parses
                                            ' element 1 and reads table TBLRPYDET. A type other
                                            ' than these three skips the recalculation entirely.
                                            Select Case strird
                                                Case "EMIFR"
                                                    strTaskID = objDalComm.FnCalcRepayments(strird, strLoanAmt, 0, strtenuremonths, Strtenuredays, strtlroirt, stript) 'first row installment amount is come
                                                    tmpdsrev1 = objthedll.FnXMLToDS(strTaskID(1))
                                                    FnTaskGroup(ds, "LBLPrinRepayamt", "n", "n", "y", "y", "n")
                                                    FnTaskGroup(ds, "LBLEFI", "n", "n", "y", "y", "n")
                                                    FnTaskGroup(ds, "LBLFirstmonInstAmt", "y", "y", "y", "n", "n")
                                                    FnTaskGroup(ds, "LBLRestMonInstAmt", "y", "y", "y", "n", "n")
                                                    ' The first column of the first TBLRPYDET row is
                                                    ' checked for the texts "NaN" and "INF" before any
                                                    ' CDbl. If either appears, both installment fields
                                                    ' get "0.00". And evaluates both comparisons.
                                                    ' Math.Round to two places rounds a midpoint to the
                                                    ' even digit by default. Example: 1520.4567 is
                                                    ' stored as 1520.46.
                                                    If tmpdsrev1.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" And tmpdsrev1.Tables("TBLRPYDET").Rows(0)(0) <> "INF" Then
                                                        ds.Tables("TBLCONTROL").Rows(0)("FirstmonInstAmt") = Math.Round(CDbl(tmpdsrev1.Tables("TBLRPYDET").Rows(0)("IstRpyMntAmt")), 2) 'entire EMI
                                                        ds.Tables("TBLCONTROL").Rows(0)("RestMonInstAmt") = Math.Round(CDbl(tmpdsrev1.Tables("TBLRPYDET").Rows(0)("RestRpyMntAmt")), 2) 'entire EMI

                                                    Else
                                                        ds.Tables("TBLCONTROL").Rows(0)("FirstmonInstAmt") = "0.00"
                                                        ds.Tables("TBLCONTROL").Rows(0)("RestMonInstAmt") = "0.00"
                                                    End If
                                                    StrRet(0) = "-1"
                                                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                                                Case "EFI"
                                                    strTaskID = objDalComm.FnCalcRepayments(strird, strLoanAmt, 0, strtenuremonths, Strtenuredays, strtlroirt, stript)
                                                    tmpdsrev1 = objthedll.FnXMLToDS(strTaskID(1))
                                                    FnTaskGroup(ds, "LBLPrinRepayamt", "y", "y", "y", "y", "n")
                                                    FnTaskGroup(ds, "LBLFirstmonInstAmt", "n", "n", "y", "y", "n")
                                                    FnTaskGroup(ds, "LBLRestMonInstAmt", "n", "n", "y", "y", "n")
                                                    If tmpdsrev1.Tables("TBLRPYDET").Rows(0)(0) <> "INF" And tmpdsrev1.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" Then

                                                        ' EFI takes the rounded first repayment amount
                                                        ' IstRpyMntAmt. The installment fields are not
                                                        ' written in this case.
                                                        ds.Tables("TBLCONTROL").Rows(0)("EFI") = Math.Round(CDbl(tmpdsrev1.Tables("TBLRPYDET").Rows(0)("IstRpyMntAmt")), 2)
                                                    Else
                                                        ds.Tables("TBLCONTROL").Rows(0)("EFI") = "0.00"
                                                    End If
                                                    StrRet(0) = "-1"
                                                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                                                Case "DBM"
                                                    strTaskID = objDalComm.FnCalcRepayments(strird, strLoanAmt, 0, strtenuremonths, Strtenuredays, strtlroirt, stript)
                                                    tmpdsrev1 = objthedll.FnXMLToDS(strTaskID(1))
                                                    FnTaskGroup(ds, "LBLEFI", "y", "y", "y", "y", "n")
                                                    FnTaskGroup(ds, "LBLFirstmonInstAmt", "y", "n", "y", "y", "n")
                                                    FnTaskGroup(ds, "LBLRestMonInstAmt", "y", "n", "y", "y", "n")
                                                    If tmpdsrev1.Tables("TBLRPYDET").Rows(0)(0) <> "INF" And tmpdsrev1.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" Then
                                                        ' For DBM, the rounded IstRpyMntAmt goes into
                                                        ' PrinRepayamt instead.
                                                        ds.Tables("TBLCONTROL").Rows(0)("PrinRepayamt") = Math.Round(CDbl(tmpdsrev1.Tables("TBLRPYDET").Rows(0)("IstRpyMntAmt")), 2)
                                                    Else
                                                        ds.Tables("TBLCONTROL").Rows(0)("PrinRepayamt") = "0.00"
                                                    End If
                                                    StrRet(0) = "-1"
                                                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                                            End Select
                                        End If

                                        ' The Rev* defaults in this path start from LnAmt, the
                                        ' loan amount, together with the current tenure and expiry
                                        ' date.
                                        ds.Tables("LON_tAcctSchDetl").Rows(0)("RevDays") = ds.Tables("LON_tInstEnt").Rows(0)("TenureDays")
                                        ds.Tables("LON_tAcctSchDetl").Rows(0)("RevMonths") = ds.Tables("LON_tInstEnt").Rows(0)("TenureMonths")
                                        ds.Tables("LON_tAcctSchDetl").Rows(0)("RevLnAmt") = ds.Tables("LON_tInstEnt").Rows(0)("LnAmt")
                                        ds.Tables("LON_tAcctSchDetl").Rows(0)("RevExpDate") = ds.Tables("LON_tInstEnt").Rows(0)("ExpiryDt")

                                        ' Final serialization for the modify load, made after the
                                        ' Rev* fields are set. It supersedes the StrRet assigned
                                        ' inside the repayment Select, so the returned XML
                                        ' includes the Rev* values.
                                        XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                                        StrRet(0) = "-1"

                                        StrRet(1) = XMLStr

                                    End If
                                End If

                            Else
                                ' Fn_ForModify answered something other than "-1". V038 is
                                ' appended, the request dataset ds is serialized with it, and the
                                ' method returns status "0".
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATION", objthedll.FNReadResource("V038"), "")
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                                StrRet(0) = "0"
                                Return StrRet

                            End If

                        End If

                    End If

                ' Loads a pending unauthorized record by the request's HDU_PK_ID. dsobj is
                ' replaced with the fetch reply, and the record itself is parsed into dstest from
                ' the first cell of that reply's first table.
                Case "U"

                    'for fetching from unauth table for authorization and updation

                    strpkid = CStr(dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
                    strauth = objuna.FnGETUnAuth(strUnqID, strpkid)
                    ' From here on dsobj no longer holds the request. The key strings read at the
                    ' top still do.
                    dsobj = objthedll.FnXMLToDS(strauth(1))
                    dstest = objthedll.FnXMLToDS(CStr(dsobj.Tables(0).Rows(0)(0)))

                    ' FnReturnRecStatusEnt runs before the record-status lookup, so the three
                    ' status values written from that lookup are the last to reach ColnEntVar.
                    objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID)

                    Dim ds_com As New Data.DataSet
                    'calling the function for fetching the status of the common record
                    strLclRet = objDAL.FnFetchRecStatus(strUnqID, dstest.Tables("LON_tAcctSchDetl").Rows(0)("BrID"), dstest.Tables("LON_tAcctSchDetl").Rows(0)("PrdID"), dstest.Tables("LON_tAcctSchDetl").Rows(0)("AcctID"), dstest.Tables("LON_tAcctSchDetl").Rows(0)("RevID"))
                    'checking the return result from database server is equal to -1 or not
                    If strLclRet(0) = "-1" Then
                        'if the return result is equal to -1
                        'then convert the string XML to dataset
                        ds_com = objthedll.FnXMLToDS(strLclRet(1))
                        'This function call is for setting the record status values into the dataset
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", ds_com.Tables(0).Rows(0)("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", ds_com.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", ds_com.Tables(0).Rows(0)("LstModDt"))
                    End If

                    'INT REPAY  TYPE CHANGES
                    'get the paramenters from the the "IntParam" column from the dataset
                    Dim tmpstr As String
                    ' The repay type comes from the IntParam stored with the record, not from a
                    ' fresh parameter lookup. The U branch therefore shows the settings saved with
                    ' the record.
                    tmpstr = CStr(dstest.Tables("TBLCONTROL").Rows(0)("IntParam"))
                    'convert that parameter value to dataset
                    Dim dsrev2 As DataSet
                    dsrev2 = New DataSet
                    dsrev2 = objthedll.FnXMLToDS(tmpstr)
                    'retrieving the interest repayment type value into scalar variable
                    Dim StrDRepayType As Object
                    StrDRepayType = dsrev2.Tables(0).Rows(0)("IntRepayType")
                    'if the interest repayment type is EMIFR or EFI or DBM
                    'the do some stuff
                    Select Case StrDRepayType
                        ' Same three repay-type settings as the M branch. Any other type leaves
                        ' the screen flags unchanged.
                        Case "EMIFR"
                            'must enter/ repayment is calculated
                            FnTaskGroup(dstest, "LBLPrinRepayamt", "n", "n", "y", "y", "n")
                            FnTaskGroup(dstest, "LBLEFI", "n", "n", "y", "y", "n")
                            FnTaskGroup(dstest, "LBLFirstmonInstAmt", "y", "y", "y", "n", "n")
                            FnTaskGroup(dstest, "LBLRestMonInstAmt", "y", "y", "y", "n", "n")
                        Case "EFI"

                            FnTaskGroup(dstest, "LBLPrinRepayamt", "y", "y", "y", "y", "n")
                            FnTaskGroup(dstest, "LBLFirstmonInstAmt", "n", "n", "y", "y", "n")
                            FnTaskGroup(dstest, "LBLRestMonInstAmt", "n", "n", "y", "y", "n")
                        Case "DBM"
                            'Second Tenure is enable and entered/calculated
                            FnTaskGroup(dstest, "LBLEFI", "y", "y", "y", "y", "n")
                            FnTaskGroup(dstest, "LBLFirstmonInstAmt", "y", "n", "y", "y", "n")
                            FnTaskGroup(dstest, "LBLRestMonInstAmt", "y", "n", "y", "y", "n")
                    End Select

                    ' retstr is a class field. The record is returned with status "-1", and no
                    ' installment amounts are recalculated.
                    retstr = objXMLMsg.FuncSetXMLString(ColnEntVar, dstest, StrErrMsg)

                    StrRet(0) = "-1"
                    StrRet(1) = retstr

                Case "V"

                    ' ds is parsed from the StringXml field, but validation and its error reply
                    ' serialize dsobj. The account values further down are written into ds.
                    ds = objthedll.FnXMLToDS(StringXml)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    strLclRet = objBL.FnRecValdtn(objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))
                    If Not strLclRet(0) = "-1" Then
                        StrErrMsg = strLclRet(1)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return strLclRet
                    End If
                    'for view records

                    Dim strevMdl As String = CStr(objDAL.Fn_ForView(strUnqID, dsobj.Tables(strTblName).Rows(0)("AcctID"), strRevID))

                    ' Fn_ForView gates viewing on the request's AcctID and strRevID. "0" lets the
                    ' view load continue, and any other answer returns P019 with status "0".
                    If strevMdl = "0" Then

                        'function to fetch the account details

                        strrev = objDAL.FnFetchAcctSchDetl(strUnqID, dsobj.Tables(strTblName).Rows(0)("BrID"), dsobj.Tables(strTblName).Rows(0)("PrdID"), dsobj.Tables(strTblName).Rows(0)("AcctID"), strOPRTN, strRevID)
                        ' From here the V path mirrors the M modify load: copy the account reply
                        ' into ds, look up ROI and interest parameters, and recompute repayments
                        ' when RevDate is set.
                        dsrev = objthedll.FnXMLToDS(strrev(1))

                        'checks whether the returned dataset contains at least one table or not
                        If dsrev.Tables.Count > 0 Then
                            'if the datatable contains atleast one row, then fillup the control with text box
                            If dsrev.Tables(0).Rows.Count > 0 Then

                                ds.Tables("LON_tInstEnt").Rows(0)("LnAmt") = dsrev.Tables(0).Rows(0)("LnAmt")
                                ds.Tables("LON_tInstEnt").Rows(0)("TenureDays") = dsrev.Tables(0).Rows(0)("TenureDays")
                                ds.Tables("LON_tInstEnt").Rows(0)("TenureMonths") = dsrev.Tables(0).Rows(0)("TenureMonths")
                                ds.Tables("LON_tInstEnt").Rows(0)("OpeningDt") = dsrev.Tables(0).Rows(0)("OpeningDt")
                                ds.Tables("LON_tInstEnt").Rows(0)("ExpiryDt") = dsrev.Tables(0).Rows(0)("ExpiryDt")
                                ds.Tables("LON_tInstEnt").Rows(0)("IntVariance") = dsrev.Tables(0).Rows(0)("IntVariance")
                                ds.Tables("LON_tInstEnt").Rows(0)("IntVarRate") = dsrev.Tables(0).Rows(0)("IntVarRate")
                                ds.Tables("LON_tAcctSchDetl").Rows(0)("Purpose") = dsrev.Tables(0).Rows(0)("Purpose")
                                ds.Tables("TBLCONTROL").Rows(0)("AcctName") = dsrev.Tables(0).Rows(0)("AcctName")
                                ds.Tables("TBLCONTROL").Rows(0)("PreviousRevisedDate") = dsrev.Tables(0).Rows(0)("PreviousRevisedDate")
                                ds.Tables("TBLCONTROL").Rows(0)("SplRate") = dsrev.Tables(0).Rows(0)("SplRateID")
                                ds.Tables(strTblName).Rows(0)("RevDate") = dsrev.Tables(0).Rows(0)("RevDate") 'ADDED AND CHANGED FOR IN EFFECT DATE FOR SILP LOANS STARTS AND ENDS

                                ds.Tables(strTblName).Rows(0)("EffDate") = dsrev.Tables(0).Rows(0)("PreviousRevisedDate")
                                ds.Tables("LON_tAcctBaln").Rows(0)("TotOs") = dsrev.Tables(0).Rows(0)("TotOs")

                                'ADDED AND CHANGED FOR IN EMIDT AND ADVCOLLN STARTS AND ENDS IN SILP
                                ds.Tables("TBLCONTROL").Rows(0)("AdvColln") = dsrev.Tables(0).Rows(0)("AdvColln")
                                ds.Tables("LON_tAcctBaln").Rows(0)("TotPrinDueFrm") = dsrev.Tables(0).Rows(0)("TotPrinDueFrm")

                                ds.Tables("TBLCONTROL").Rows(0)("Emidt") = dsrev.Tables(0).Rows(0)("EMIStDt")
                                'ADDED AND CHANGED FOR IN EMIDT AND ADVCOLLN ENDS IN SILP


                                Dim dsroi As New Data.DataSet

                                ' As in the M path, the special-rate argument is the reply's
                                ' SplRateID, and the loan figures come from LON_tInstEnt as just
                                ' copied.
                                strrev = ObjIntParam.FnGetROI(strUnqID, strPrdID, ds.Tables("LON_tInstEnt").Rows(0)("OpeningDt"), "0", ds.Tables("LON_tInstEnt").Rows(0)("TenureMonths"), ds.Tables("LON_tInstEnt").Rows(0)("TenureDays"), ds.Tables("LON_tInstEnt").Rows(0)("LnAmt"), ds.Tables("LON_tInstEnt").Rows(0)("IntVariance"), ds.Tables("LON_tInstEnt").Rows(0)("IntVarRate"), dsrev.Tables(0).Rows(0)("SplRateID"))


                                If CDbl(strrev(0)) = -1 Then
                                    dsroi = objthedll.FnXMLToDS(strrev(1))
                                    Dim roi As String

                                    roi = objthedll.FnXMLInAttrFrmt(dsroi)
                                    If dsroi.Tables.Count > 0 Then
                                        ds.Tables("TBLCONTROL").Rows(0)("ROI") = roi
                                    Else
                                        ds.Tables("TBLCONTROL").Rows(0)("ROI") = "<NewDataSet/>"
                                    End If
                                Else
                                    ds.Tables("TBLCONTROL").Rows(0)("ROI") = "<NewDataSet/>"
                                End If

                                ' Same sixteen-flag normalization, this time for the view path.
                                Dim dsChkOvrd As New System.Data.DataSet
                                strrev = ObjIntParam.FnGetPrdIntParam(strUnqID, strPrdID, strAcctID)
                                dsChkOvrd = objthedll.FnXMLToDS(strrev(1))

                                If dsChkOvrd.Tables(0).Rows(0)("IRTAllowOverride") = "True" Then
                                    dsChkOvrd.Tables(0).Rows(0)("IRTAllowOverride") = "1"
                                Else
                                    dsChkOvrd.Tables(0).Rows(0)("IRTAllowOverride") = "0"
                                End If

                                If dsChkOvrd.Tables(0).Rows(0)("ICTAllowOverride") = True Then
                                    dsChkOvrd.Tables(0).Rows(0)("ICTAllowOverride") = 1
                                Else
                                    dsChkOvrd.Tables(0).Rows(0)("ICTAllowOverride") = 0
                                End If

                                If dsChkOvrd.Tables(0).Rows(0)("ICmpFAllowOverride") = True Then
                                    dsChkOvrd.Tables(0).Rows(0)("ICmpFAllowOverride") = 1
                                Else
                                    dsChkOvrd.Tables(0).Rows(0)("ICmpFAllowOverride") = 0
                                End If

                                If dsChkOvrd.Tables(0).Rows(0)("ICmpFTAllowOverride") = True Then
                                    dsChkOvrd.Tables(0).Rows(0)("ICmpFTAllowOverride") = 1
                                Else
                                    dsChkOvrd.Tables(0).Rows(0)("ICmpFTAllowOverride") = 0
                                End If

                                If dsChkOvrd.Tables(0).Rows(0)("ICFAllowOverride") = True Then
                                    dsChkOvrd.Tables(0).Rows(0)("ICFAllowOverride") = 1
                                Else
                                    dsChkOvrd.Tables(0).Rows(0)("ICFAllowOverride") = 0
                                End If

                                If dsChkOvrd.Tables(0).Rows(0)("ICFTAllowOverride") = True Then
                                    dsChkOvrd.Tables(0).Rows(0)("ICFTAllowOverride") = 1
                                Else
                                    dsChkOvrd.Tables(0).Rows(0)("ICFTAllowOverride") = 0
                                End If

                                If dsChkOvrd.Tables(0).Rows(0)("PDCTAllowOverride") = True Then
                                    dsChkOvrd.Tables(0).Rows(0)("PDCTAllowOverride") = 1
                                Else
                                    dsChkOvrd.Tables(0).Rows(0)("PDCTAllowOverride") = 0
                                End If

                                If dsChkOvrd.Tables(0).Rows(0)("IRFAllowOverride") = True Then
                                    dsChkOvrd.Tables(0).Rows(0)("IRFAllowOverride") = 1
                                Else
                                    dsChkOvrd.Tables(0).Rows(0)("IRFAllowOverride") = 0
                                End If

                                If dsChkOvrd.Tables(0).Rows(0)("IRFTAllowOverride") = True Then
                                    dsChkOvrd.Tables(0).Rows(0)("IRFTAllowOverride") = 1
                                Else
                                    dsChkOvrd.Tables(0).Rows(0)("IRFTAllowOverride") = 0
                                End If

                                If dsChkOvrd.Tables(0).Rows(0)("IRepTAllowOverride") = True Then
                                    dsChkOvrd.Tables(0).Rows(0)("IRepTAllowOverride") = 1
                                Else
                                    dsChkOvrd.Tables(0).Rows(0)("IRepTAllowOverride") = 0
                                End If

                                If dsChkOvrd.Tables(0).Rows(0)("ICapFAllowOverride") = True Then
                                    dsChkOvrd.Tables(0).Rows(0)("ICapFAllowOverride") = 1
                                Else
                                    dsChkOvrd.Tables(0).Rows(0)("ICapFAllowOverride") = 0
                                End If

                                If dsChkOvrd.Tables(0).Rows(0)("ICapFTAllowOverride") = True Then
                                    dsChkOvrd.Tables(0).Rows(0)("ICapFTAllowOverride") = 1
                                Else
                                    dsChkOvrd.Tables(0).Rows(0)("ICapFTAllowOverride") = 0
                                End If

                                If dsChkOvrd.Tables(0).Rows(0)("IAFAllowOverride") = True Then
                                    dsChkOvrd.Tables(0).Rows(0)("IAFAllowOverride") = 1
                                Else
                                    dsChkOvrd.Tables(0).Rows(0)("IAFAllowOverride") = 0
                                End If

                                If dsChkOvrd.Tables(0).Rows(0)("IAFTAllowOverride") = True Then
                                    dsChkOvrd.Tables(0).Rows(0)("IAFTAllowOverride") = 1
                                Else
                                    dsChkOvrd.Tables(0).Rows(0)("IAFTAllowOverride") = 0
                                End If

                                If dsChkOvrd.Tables(0).Rows(0)("IDFAllowOverride") = True Then
                                    dsChkOvrd.Tables(0).Rows(0)("IDFAllowOverride") = 1
                                Else
                                    dsChkOvrd.Tables(0).Rows(0)("IDFAllowOverride") = 0
                                End If

                                If dsChkOvrd.Tables(0).Rows(0)("IDFTAllowOverride") = True Then
                                    dsChkOvrd.Tables(0).Rows(0)("IDFTAllowOverride") = 1
                                Else
                                    dsChkOvrd.Tables(0).Rows(0)("IDFTAllowOverride") = 0
                                End If

                                Dim strintparam As String
                                strintparam = objthedll.FnXMLInEltFrmt(dsChkOvrd)
                                ds.Tables("TBLCONTROL").Rows(0)("IntParam") = strintparam
                                Dim srtaskid_view(2) As String

                                Dim strloamt_view As String
                                Dim tenuremonthsviw As String
                                Dim tenuredayview As String
                                Dim roidate As String


                                strloamt_view = ds.Tables("LON_tInstEnt").Rows(0)("LnAmt")
                                tenuremonthsviw = ds.Tables("LON_tInstEnt").Rows(0)("TenureMonths")
                                tenuredayview = ds.Tables("LON_tInstEnt").Rows(0)("TenureDays")

                                ' roidate is the detail row's RevDate and only gates the
                                ' recalculation, as strswtypeval does in the M path. CStr throws
                                ' if the cell is DBNull.
                                roidate = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0)("RevDate"))

                                Dim dsir As System.Data.DataSet = New System.Data.DataSet
                                dsir = objthedll.FnXMLToDS(CStr(ds.Tables("TBLCONTROL").Rows(0)("ROI")))

                                ' strtnr, initialized to an empty string at the top, receives
                                ' NETROI or "0.00" here. The view path is the only one that reads
                                ' it.
                                If dsir.Tables.Count > 0 Then
                                    If dsir.Tables(0).Rows.Count > 0 Then
                                        strtnr = CStr(dsir.Tables(0).Rows(0)("NETROI"))
                                    Else
                                        strtnr = "0.00"
                                    End If

                                Else
                                    strtnr = "0.00"

                                End If

                                Dim strviewird As String

                                Dim stripviv As String


                                stripviv = ObjIntParam.FnGetFldValue(CStr(ds.Tables("TBLCONTROL").Rows(0)("IntParam")), "IntRepayFreq")


                                ' Both parameters are read from the IntParam XML stored just
                                ' above, so these reads must stay after that assignment.
                                strviewird = ObjIntParam.FnGetFldValue(CStr(ds.Tables("TBLCONTROL").Rows(0)("IntParam")), "IntRepayType")


                                If Not roidate = "" Then  ' CODE ADDED AND CHANGED FOR TO COVER THE SITUATION FOR COLLECTION IN REVERSAL

                                    Dim tmpdsrev1view As New DataSet
                                    Select Case strviewird
                                        Case "EMIFR"
                                            ' Unlike the M path, the loan amount and rate are
                                            ' converted with CDbl before the call, so non-numeric
                                            ' text throws here rather than inside
                                            ' FnCalcRepayments.
                                            srtaskid_view = objDalComm.FnCalcRepayments(strviewird, CDbl(strloamt_view), 0, tenuremonthsviw, tenuredayview, CDbl(strtnr), stripviv)
                                            tmpdsrev1view = objthedll.FnXMLToDS(srtaskid_view(1))
                                            FnTaskGroup(ds, "LBLPrinRepayamt", "n", "n", "y", "y", "n")
                                            FnTaskGroup(ds, "LBLEFI", "n", "n", "y", "y", "n")
                                            FnTaskGroup(ds, "LBLFirstmonInstAmt", "y", "y", "y", "n", "n")
                                            FnTaskGroup(ds, "LBLRestMonInstAmt", "y", "y", "y", "n", "n")
                                            ' Same NaN and INF check and two-place rounding as the
                                            ' M path. When either text appears, both installment
                                            ' fields get "0.00".
                                            If tmpdsrev1view.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" And tmpdsrev1view.Tables("TBLRPYDET").Rows(0)(0) <> "INF" Then
                                                ds.Tables("TBLCONTROL").Rows(0)("FirstmonInstAmt") = Math.Round(CDbl(tmpdsrev1view.Tables("TBLRPYDET").Rows(0)("IstRpyMntAmt")), 2) 'entire EMI
                                                ds.Tables("TBLCONTROL").Rows(0)("RestMonInstAmt") = Math.Round(CDbl(tmpdsrev1view.Tables("TBLRPYDET").Rows(0)("RestRpyMntAmt")), 2)
                                            Else
                                                ds.Tables("TBLCONTROL").Rows(0)("FirstmonInstAmt") = "0.00"
                                                ds.Tables("TBLCONTROL").Rows(0)("RestMonInstAmt") = "0.00"
                                            End If

                                            StrRet(0) = "-1"
                                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                                        Case "EFI"
                                            srtaskid_view = objDalComm.FnCalcRepayments(strviewird, CDbl(strloamt_view), 0, tenuremonthsviw, tenuredayview, CDbl(strtnr), stripviv)
                                            tmpdsrev1view = objthedll.FnXMLToDS(srtaskid_view(1))
                                            FnTaskGroup(ds, "LBLPrinRepayamt", "y", "y", "y", "y", "n")
                                            FnTaskGroup(ds, "LBLFirstmonInstAmt", "n", "n", "y", "y", "n")
                                            FnTaskGroup(ds, "LBLRestMonInstAmt", "n", "n", "y", "y", "n")
                                            If tmpdsrev1view.Tables("TBLRPYDET").Rows(0)(0) <> "INF" And tmpdsrev1view.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" Then
                                                ds.Tables("TBLCONTROL").Rows(0)("EFI") = Math.Round(CDbl(tmpdsrev1view.Tables("TBLRPYDET").Rows(0)("IstRpyMntAmt")), 2)
                                            Else
                                                ds.Tables("TBLCONTROL").Rows(0)("EFI") = "0.00"
                                            End If
                                            StrRet(0) = "-1"
                                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                                        Case "DBM"
                                            srtaskid_view = objDalComm.FnCalcRepayments(strviewird, CDbl(strloamt_view), 0, tenuremonthsviw, tenuredayview, CDbl(strtnr), stripviv)
                                            tmpdsrev1view = objthedll.FnXMLToDS(srtaskid_view(1))
                                            FnTaskGroup(ds, "LBLEFI", "y", "y", "y", "y", "n")
                                            FnTaskGroup(ds, "LBLFirstmonInstAmt", "y", "n", "y", "y", "n")
                                            FnTaskGroup(ds, "LBLRestMonInstAmt", "y", "n", "y", "y", "n")
                                            If tmpdsrev1view.Tables("TBLRPYDET").Rows(0)(0) <> "INF" And tmpdsrev1view.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" Then
                                                ds.Tables("TBLCONTROL").Rows(0)("PrinRepayamt") = Math.Round(CDbl(tmpdsrev1view.Tables("TBLRPYDET").Rows(0)("IstRpyMntAmt")), 2)
                                            Else

                                                ds.Tables("TBLCONTROL").Rows(0)("PrinRepayamt") = "0.00"
                                            End If
                                            StrRet(0) = "-1"
                                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                                    End Select
                                End If


                                ' Rev* defaults come from LnAmt and the current tenure and expiry.
                                ' The final serialization then supersedes the StrRet set inside
                                ' the Select, and this path returns directly with status "-1".
                                ds.Tables("LON_tAcctSchDetl").Rows(0)("RevDays") = ds.Tables("LON_tInstEnt").Rows(0)("TenureDays")
                                ds.Tables("LON_tAcctSchDetl").Rows(0)("RevMonths") = ds.Tables("LON_tInstEnt").Rows(0)("TenureMonths")
                                ds.Tables("LON_tAcctSchDetl").Rows(0)("RevLnAmt") = ds.Tables("LON_tInstEnt").Rows(0)("LnAmt")
                                ds.Tables("LON_tAcctSchDetl").Rows(0)("RevExpDate") = ds.Tables("LON_tInstEnt").Rows(0)("ExpiryDt")

                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                                StrRet(0) = "-1"

                                Return StrRet

                            End If

                        End If

                    Else
                        ' This FNReadResource call passes strlang, unlike the other message
                        ' lookups in this method. The reply serializes dsobj.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objthedll.FNReadResource("P019", strlang), "")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        'return result 0 means there is no error and no error message
                        StrRet(0) = "0"
                        'control will return to the aspx page with error message
                        Return StrRet
                    End If
                    'for view history

                Case "H"

                    ' History is fetched by strhispkid, captured from the request before the
                    ' Select, and parsed into dshis.
                    strhis = objDAL.FnGetHist(strUnqID, strhispkid)
                    dshis = objthedll.FnXMLToDS(strhis(1))

                    ' Copy is needed because a DataTable can belong to only one DataSet, so adding
                    ' dsobj's own tables would throw. The control-definition, control and task
                    ' tables from the request are added so that dshis carries them alongside the
                    ' history tables. The field dt is reused for each copy.
                    dt = dsobj.Tables("TBLCONTROLDEF").Copy()
                    dshis.Tables.Add(dt)
                    dt = dsobj.Tables("TBLCONTROL").Copy()
                    dshis.Tables.Add(dt)
                    dt = dsobj.Tables("TBLOMTASK").Copy()
                    dshis.Tables.Add(dt)

                    ' The four installment amounts stored with the historical revision are moved
                    ' into the control row. This branch does not recalculate them.
                    dshis.Tables("TBLCONTROL").Rows(0)("PrinRepayamt") = dshis.Tables("LON_tAcctSchDetl").Rows(0)("PrinRepayamt")
                    dshis.Tables("TBLCONTROL").Rows(0)("EFI") = dshis.Tables("LON_tAcctSchDetl").Rows(0)("EFI")
                    dshis.Tables("TBLCONTROL").Rows(0)("RestMonInstAmt") = dshis.Tables("LON_tAcctSchDetl").Rows(0)("RestMonInstAmt")
                    dshis.Tables("TBLCONTROL").Rows(0)("FirstmonInstAmt") = dshis.Tables("LON_tAcctSchDetl").Rows(0)("FirstmonInstAmt")

                    Dim dsirfforhis As New System.Data.DataSet

                    ' The history rate lookup uses RevDate instead of OpeningDt as its date and
                    ' reads SplRateID from LON_tInstEnt. Every argument goes through CStr, so a
                    ' DBNull in any of them throws.
                    strhis = ObjIntParam.FnGetROI(strUnqID, CStr(dshis.Tables("LON_tAcctSchDetl").Rows(0)("PrdID")), CStr(dshis.Tables("LON_tAcctSchDetl").Rows(0)("RevDate")), "0", CStr(dshis.Tables("LON_tInstEnt").Rows(0)("TenureMonths")), CStr(dshis.Tables("LON_tInstEnt").Rows(0)("TenureDays")), CStr(dshis.Tables("LON_tInstEnt").Rows(0)("LnAmt")), CStr(dshis.Tables("LON_tInstEnt").Rows(0)("IntVariance")), CStr(dshis.Tables("LON_tInstEnt").Rows(0)("IntVarRate")), CStr(dshis.Tables("LON_tInstEnt").Rows(0)("SplRateID")))

                    ' Same ROI handling as the other branches, written into dshis's control row.
                    If CDbl(strhis(0)) = -1 Then
                        dsirfforhis = objthedll.FnXMLToDS(strhis(1))

                        Dim irf As String
                        irf = objthedll.FnXMLInAttrFrmt(dsirfforhis)

                        If dsirfforhis.Tables.Count > 0 Then
                            dshis.Tables("TBLCONTROL").Rows(0)("ROI") = irf
                        Else
                            dshis.Tables("TBLCONTROL").Rows(0)("ROI") = "<NewDataSet/>"
                        End If
                    Else
                        dshis.Tables("TBLCONTROL").Rows(0)("ROI") = "<NewDataSet/>"
                    End If


                    Dim strTaskID3(2) As String
                    Dim strLoanAmt3 As String
                    Dim strtenuremonths3 As String
                    Dim Strtenuredays3 As String
                    Dim strremdate As String
                    Dim strirf As String
                    Dim dstemp3 As DataSet


                    strLoanAmt3 = CStr(dshis.Tables("LON_tInstEnt").Rows(0)("LnAmt"))
                    strtenuremonths3 = CStr(dshis.Tables("LON_tInstEnt").Rows(0)("TenureMonths"))
                    Strtenuredays3 = CStr(dshis.Tables("LON_tInstEnt").Rows(0)("TenureDays"))

                    strremdate = CStr(dshis.Tables("LON_tAcctSchDetl").Rows(0)("RevDate"))
                    dstemp3 = New DataSet
                    dstemp3 = objthedll.FnXMLToDS(CStr(dshis.Tables("TBLCONTROL").Rows(0)("ROI")))

                    If dstemp3.Tables.Count > 0 Then
                        If dstemp3.Tables(0).Rows.Count > 0 Then
                            strirf = CStr(dstemp3.Tables(0).Rows(0)("NETROI"))
                        Else
                            strirf = "0.00"
                        End If
                    Else
                        strirf = "0.00"
                    End If

                    Dim dsChkOvrd As New System.Data.DataSet
                    ' Interest parameters here use the request's strPrdID and strAcctID, not the
                    ' keys stored in the history row.
                    strhis = ObjIntParam.FnGetPrdIntParam(strUnqID, strPrdID, strAcctID)
                    dsChkOvrd = objthedll.FnXMLToDS(strhis(1))

                    ' Same sixteen-flag normalization as the N, M and V branches.
                    If dsChkOvrd.Tables(0).Rows(0)("IRTAllowOverride") = "True" Then
                        dsChkOvrd.Tables(0).Rows(0)("IRTAllowOverride") = "1"
                    Else
                        dsChkOvrd.Tables(0).Rows(0)("IRTAllowOverride") = "0"
                    End If

                    If dsChkOvrd.Tables(0).Rows(0)("ICTAllowOverride") = True Then
                        dsChkOvrd.Tables(0).Rows(0)("ICTAllowOverride") = 1
                    Else
                        dsChkOvrd.Tables(0).Rows(0)("ICTAllowOverride") = 0
                    End If

                    If dsChkOvrd.Tables(0).Rows(0)("ICmpFAllowOverride") = True Then
                        dsChkOvrd.Tables(0).Rows(0)("ICmpFAllowOverride") = 1
                    Else
                        dsChkOvrd.Tables(0).Rows(0)("ICmpFAllowOverride") = 0
                    End If

                    If dsChkOvrd.Tables(0).Rows(0)("ICmpFTAllowOverride") = True Then
                        dsChkOvrd.Tables(0).Rows(0)("ICmpFTAllowOverride") = 1
                    Else
                        dsChkOvrd.Tables(0).Rows(0)("ICmpFTAllowOverride") = 0
                    End If

                    If dsChkOvrd.Tables(0).Rows(0)("ICFAllowOverride") = True Then
                        dsChkOvrd.Tables(0).Rows(0)("ICFAllowOverride") = 1
                    Else
                        dsChkOvrd.Tables(0).Rows(0)("ICFAllowOverride") = 0
                    End If

                    If dsChkOvrd.Tables(0).Rows(0)("ICFTAllowOverride") = True Then
                        dsChkOvrd.Tables(0).Rows(0)("ICFTAllowOverride") = 1
                    Else
                        dsChkOvrd.Tables(0).Rows(0)("ICFTAllowOverride") = 0
                    End If

                    If dsChkOvrd.Tables(0).Rows(0)("PDCTAllowOverride") = True Then
                        dsChkOvrd.Tables(0).Rows(0)("PDCTAllowOverride") = 1
                    Else
                        dsChkOvrd.Tables(0).Rows(0)("PDCTAllowOverride") = 0
                    End If

                    If dsChkOvrd.Tables(0).Rows(0)("IRFAllowOverride") = True Then
                        dsChkOvrd.Tables(0).Rows(0)("IRFAllowOverride") = 1
                    Else
                        dsChkOvrd.Tables(0).Rows(0)("IRFAllowOverride") = 0
                    End If

                    If dsChkOvrd.Tables(0).Rows(0)("IRFTAllowOverride") = True Then
                        dsChkOvrd.Tables(0).Rows(0)("IRFTAllowOverride") = 1
                    Else
                        dsChkOvrd.Tables(0).Rows(0)("IRFTAllowOverride") = 0
                    End If

                    If dsChkOvrd.Tables(0).Rows(0)("IRepTAllowOverride") = True Then
                        dsChkOvrd.Tables(0).Rows(0)("IRepTAllowOverride") = 1
                    Else
                        dsChkOvrd.Tables(0).Rows(0)("IRepTAllowOverride") = 0
                    End If

                    If dsChkOvrd.Tables(0).Rows(0)("ICapFAllowOverride") = True Then
                        dsChkOvrd.Tables(0).Rows(0)("ICapFAllowOverride") = 1
                    Else
                        dsChkOvrd.Tables(0).Rows(0)("ICapFAllowOverride") = 0
                    End If

                    If dsChkOvrd.Tables(0).Rows(0)("ICapFTAllowOverride") = True Then
                        dsChkOvrd.Tables(0).Rows(0)("ICapFTAllowOverride") = 1
                    Else
                        dsChkOvrd.Tables(0).Rows(0)("ICapFTAllowOverride") = 0
                    End If

                    If dsChkOvrd.Tables(0).Rows(0)("IAFAllowOverride") = True Then
                        dsChkOvrd.Tables(0).Rows(0)("IAFAllowOverride") = 1
                    Else
                        dsChkOvrd.Tables(0).Rows(0)("IAFAllowOverride") = 0
                    End If

                    If dsChkOvrd.Tables(0).Rows(0)("IAFTAllowOverride") = True Then
                        dsChkOvrd.Tables(0).Rows(0)("IAFTAllowOverride") = 1
                    Else
                        dsChkOvrd.Tables(0).Rows(0)("IAFTAllowOverride") = 0
                    End If

                    If dsChkOvrd.Tables(0).Rows(0)("IDFAllowOverride") = True Then
                        dsChkOvrd.Tables(0).Rows(0)("IDFAllowOverride") = 1
                    Else
                        dsChkOvrd.Tables(0).Rows(0)("IDFAllowOverride") = 0
                    End If

                    If dsChkOvrd.Tables(0).Rows(0)("IDFTAllowOverride") = True Then
                        dsChkOvrd.Tables(0).Rows(0)("IDFTAllowOverride") = 1
                    Else
                        dsChkOvrd.Tables(0).Rows(0)("IDFTAllowOverride") = 0
                    End If

                    Dim strintparam As String
                    strintparam = objthedll.FnXMLInEltFrmt(dsChkOvrd)
                    dshis.Tables("TBLCONTROL").Rows(0)("IntParam") = strintparam
                    Dim ird As String
                    Dim mrd As String


                    ird = ObjIntParam.FnGetFldValue(CStr(dshis.Tables("TBLCONTROL").Rows(0)("IntParam")), "IntRepayFreq")


                    ' mrd holds IntRepayType and drives the Select below.
                    mrd = ObjIntParam.FnGetFldValue(CStr(dshis.Tables("TBLCONTROL").Rows(0)("IntParam")), "IntRepayType")


                    ' strremdate is the history row's RevDate, and the repay-type flags are
                    ' applied only when it is set. The flag sets differ from the other branches:
                    ' EMIFR gives the installment fields "y","n","y","n","n", EFI also sets
                    ' LBLEFI, and DBM also sets LBLPrinRepayamt.
                    If Not strremdate = "" Then  ' CODE ADDED AND CHANGED TO COVER THE SITUATION FOR COLLECTION IN REVERSAL

                        Dim tmpdsrev3 As New DataSet
                        Select Case mrd
                            Case "EMIFR"
                                FnTaskGroup(dshis, "LBLPrinRepayamt", "n", "n", "y", "y", "n")
                                FnTaskGroup(dshis, "LBLEFI", "n", "n", "y", "y", "n")
                                FnTaskGroup(dshis, "LBLFirstmonInstAmt", "y", "n", "y", "n", "n")
                                FnTaskGroup(dshis, "LBLRestMonInstAmt", "y", "n", "y", "n", "n")
                            Case "EFI"
                                FnTaskGroup(dshis, "LBLPrinRepayamt", "y", "y", "y", "y", "n")
                                FnTaskGroup(dshis, "LBLEFI", "y", "y", "y", "n", "n")
                                FnTaskGroup(dshis, "LBLFirstmonInstAmt", "n", "n", "y", "y", "n")
                                FnTaskGroup(dshis, "LBLRestMonInstAmt", "n", "n", "y", "y", "n")
                            Case "DBM"
                                FnTaskGroup(dshis, "LBLEFI", "y", "y", "y", "y", "n")
                                FnTaskGroup(dshis, "LBLPrinRepayamt", "y", "n", "y", "n", "n")
                                FnTaskGroup(dshis, "LBLFirstmonInstAmt", "y", "n", "y", "y", "n")
                                FnTaskGroup(dshis, "LBLRestMonInstAmt", "y", "n", "y", "y", "n")
                        End Select

                    End If


                    Dim ds_Prtygen_his As New System.Data.DataSet
                    'to set the enable value of the Enterprise column to true
                    objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y")
                    ' Descriptions use the request keys. DBrID and DPrdID are added as columns
                    ' before being filled. Columns.Add throws DuplicateNameException if the
                    ' history table already has a column of either name.
                    strrev = objDAL.FnGetDescFld(strUnqID, strBrID, strPrdID, strAcctID)
                    If strrev(0) = "-1" Then

                        ds_Prtygen_his = objthedll.FnXMLToDS(strrev(1))
                        ds_Prtygen_his.Tables(0).TableName = strTblName
                        dshis.Tables(strTblName).Columns.Add("DBrID")
                        dshis.Tables(strTblName).Columns.Add("DPrdID")
                        dshis.Tables(strTblName).Rows(0)("DBrID") = ds_Prtygen_his.Tables(strTblName).Rows(0)("BrName")
                        dshis.Tables(strTblName).Rows(0)("DPrdID") = ds_Prtygen_his.Tables(strTblName).Rows(0)("PrdDesc")
                        dshis.Tables("TBLCONTROL").Rows(0)("AcctName") = ds_Prtygen_his.Tables(strTblName).Rows(0)("AccountName")

                    End If


                    'ADDED AND CHANGED FOR BUG NO 3240 STARTS
                    Dim dsCommStatus_his As New DataSet
                    'calling the function for fetching the status of the common record
                    strLclRet = objDAL.FnFetchRecStatus(strUnqID, dshis.Tables("LON_tAcctSchDetl").Rows(0)("BrID"), dshis.Tables("LON_tAcctSchDetl").Rows(0)("PrdID"), dshis.Tables("LON_tAcctSchDetl").Rows(0)("AcctID"), dshis.Tables("LON_tAcctSchDetl").Rows(0)("RevID"))
                    'checking the return result from database server is equal to -1 or not
                    If strLclRet(0) = "-1" Then
                        'if the return result is equal to -1
                        'then convert the string XML to dataset
                        dsCommStatus_his = objthedll.FnXMLToDS(strLclRet(1))
                        'This function call is for setting the record status values into the dataset
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsCommStatus_his.Tables(0).Rows(0)("SendToEdit"))
                        ' Same three record-status values as the M and U paths, keyed by the
                        ' history row's own keys.
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsCommStatus_his.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsCommStatus_his.Tables(0).Rows(0)("LstModDt"))
                    End If
                    'ADDED AND CHANGED FOR BUG NO 3240 ENDS

                    FnTaskGroup(dshis, "LBLRevLnAmt", "y", "y", "y", "y", "n")
                    ' Nine revision controls get the flags "y","y","y","y","n" in the history
                    ' view. No other branch calls FnTaskGroup on them.
                    FnTaskGroup(dshis, "TTNExtendAmt", "y", "y", "y", "y", "n")
                    FnTaskGroup(dshis, "TTNExtendedDays", "y", "y", "y", "y", "n")
                    FnTaskGroup(dshis, "TTNExtendedMonths", "y", "y", "y", "y", "n")
                    FnTaskGroup(dshis, "LBLTmpRevDays", "y", "y", "y", "y", "n")
                    FnTaskGroup(dshis, "LBLTmpRevMon", "y", "y", "y", "y", "n")
                    FnTaskGroup(dshis, "LBLRevExpDate", "y", "y", "y", "y", "n")
                    FnTaskGroup(dshis, "CBORevIntVariance", "y", "y", "y", "y", "n")
                    FnTaskGroup(dshis, "TTNRevIntVarRate", "y", "y", "y", "y", "n")

                    ' History returns directly with status "-1" and serializes dshis with its
                    ' added tables.
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dshis, StrErrMsg)
                    StrRet(0) = CStr(-1)
                    Return StrRet
                ' Loads a saved draft by HDU_PK_ID. The first cell of the reply's first table
                ' holds the draft's XML, which is parsed into dsdrft.
                Case "G"

                    strpkid = CStr(dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
                    strdrft = objDraft.FnGetDraft(strUnqID, strpkid)
                    ds = objthedll.FnXMLToDS(strdrft(1))
                    dsdrft = objthedll.FnXMLToDS(CStr(ds.Tables(0).Rows(0)(0)))
                    ' The key the draft was loaded by is written back into its control-definition
                    ' row, so the returned XML carries that key.
                    dsdrft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strpkid

                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdrft, StrErrMsg)

                    ' CStr(-1) yields "-1", the same success text the other branches use.
                    StrRet(0) = CStr(-1)

            End Select
            ' Reached after End Select by the N, M, U and G paths, by an unmatched operation
            ' letter, and by V when the view fetch returns no table or no row. H returns on every
            ' path inside its Case.
            Return StrRet
        Catch ex As Exception
            ' Throw without an argument rethrows the same exception with its original stack trace.
            Throw
        Finally
            ' Closes the connection opened before the Select, keyed by strUnqID, however the
            ' method exits.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
End Class
