' Handles saving, confirming and printing for the loan account creation screen, and reloads
' earlier saved versions of a record. FnSetToDB parses the request XML into the shared ds and
' ColnEntVar fields and reads the user, screen, operation tag and timestamp. It then branches on
' the operation tag: confirm-type tags check the customer status and call FnConfirm, draft tags
' call FnSetDraft, and "P" validates business rules, builds report parameters and returns a report
' file name. FnFetchHDU reloads a record from draft, unauthorised or history storage according to
' the class field strOPRTN, which FnSetToDB sets from evOprtnTag. FnChkRtnDS rewrites a reloaded
' record so that it carries the current request's HDU_PK_ID. Each method returns a string array in
' which element 0 is the status ("-1" on success) and element 1 is the XML.
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper
Imports DAL_Address
Imports DAL_Config.DAL.DAL_Bank
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.OM_Reports


Partial Public Class OM_AcctCreation

#Region "Variable Declaration"

#End Region

#Region "Helper Functions"

    ''' <summary>
    ''' Returns ("-1", xml) when the saved record parses into rows, and ("0", xml) when it parses
    ''' into nothing. If dsOM has no tables or no rows, both elements of the three-slot array come
    ''' back as Nothing.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal dsOM As DataSet, ByVal strXML As String, Optional ByVal strOprtn As String = "") As String()
        'Purpose: To reassign key value to newly retrieved dataset
        Dim RtnDS() As String = New String(2) {}
        Dim dsAddress As New DataSet
        Try
            ' Parsing the current request overwrites the shared ds first, so the key captured on
            ' the next line belongs to the caller's request and not to the saved record.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, ds, strErrMsg, XMLSchema)
            Dim strnewHDUPKID As String = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            If dsOM.Tables.Count > 0 Then
                If dsOM.Tables(0).Rows.Count > 0 Then
                    ' The saved record is held as one XML string in the first cell of the first
                    ' row; dsOM is replaced by the dataset parsed from that string.
                    Dim strDSXML As String = dsOM.Tables(0).Rows(0)(0)
                    dsOM = New DataSet
                    dsOM = objTDll.FnXMLToDS(strDSXML, "")
                    'retrieve Address in CxD XML DB format
                    If dsOM.Tables("TBLCONTROL").Rows(0)("AddressHdn") <> "" And strOprtn <> "G" Then
                        dsAddress = objTDll.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("AddressHdn"), "")
                        dsOM.Tables("TBLCONTROL").Rows(0)("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsAddress)
                    End If
                    If dsOM.Tables.Count > 0 Then
                        If dsOM.Tables(0).Rows.Count > 0 Then
                            ds = New DataSet
                            ' ds becomes a copy of the saved record and then takes back the
                            ' request's key. For example, a request key K2 and a saved key K1 give
                            ' returned XML carrying K2.
                            ds = dsOM.Copy
                            ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strnewHDUPKID
                            RtnDS(0) = "-1"
                            RtnDS(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        Else
                            RtnDS(0) = "0"
                            RtnDS(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        End If
                    Else
                        RtnDS(0) = "0"
                        RtnDS(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If

                End If
            End If
            Return RtnDS
        Catch ex As Exception
            ' Rethrows with the original stack; the Finally block still releases dsAddress.
            Throw
        Finally
            dsAddress = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the previous version of the record for strKeyID. "G" reads it from the draft store and
    ''' "U" from the unauthorised store, and both pass it through FnChkRtnDS. "H" rebuilds a full
    ''' DETAIL dataset from the account master, the link ID, address, interest parameter and ROI
    ''' lookups.
    ''' </summary>
    Private Function FnFetchHDU(strUnqID As String, strXml As String) As String()
        'Purpose: To retrieve Previous DataSet 
        Dim RtnDS() As String = New String(1) {} ' Function to retrieve Data from Draft/Unauth table
        Dim AddDetl() As String = New String(2) {}
        Dim RtnKeyID() As String = New String(2) {}
        Dim RtnlnkID() As String = New String(2) {}

        Dim dsSelAcct As New DataSet
        Dim dsDAL As New DataSet
        Dim dsAddr As New DataSet
        Dim dsAdd As New DataSet
        Dim dsROI As New DataSet
        Try
            Dim dtLoan As New DataTable("LON_tInstEnt")
            Dim Tnure As Integer
            Dim snction As Double
            Const dtTable1 As String = "Table1"
            Dim dtControlDetl As New DataTable("TBLCONTROL")
            Dim dtHDUCntrlDetl As New DataTable("TBLCONTROLDEF")
            Dim dtAddDetl As New DataTable("SAM_tAddDetl")
            Dim dtCusMst As New DataTable("CUS_tCusMst")
            Dim dtJL As New DataTable("LON_tJLDetl")
            Dim dtCharges As New DataTable("LON_tAcctCharges")
            Dim dRw As DataRow
            Dim ROI() As String

            ' Fills the shared ds from the request; every branch below reads it.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            ' A null SanctionAmt becomes "0" before the request data is used further.
            If ds.Tables("LON_tInstEnt").Rows(0).IsNull("SanctionAmt") = True Then
                ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt") = "0"
            End If
            strScrMVal = ds.Tables("LON_tInstEnt").Rows(0)("BrID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("PrdID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
            strBrID = ds.Tables("LON_tInstEnt").Rows(0)("BrID")
            strAcctID = ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
            strPrdID = ds.Tables("LON_tInstEnt").Rows(0)("PrdID")

            strKeyID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' An empty key means there is nothing to reload. The status stays "0", and for G, H or
            ' U the V017 step below reserialises ds with the message. Any other tag with a
            ' non-empty key leaves RtnDS(0) as Nothing, so that step still reserialises ds but
            ' adds no message.
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    RtnDS = objDraft.FnGetDraft(strUnqID, strKeyID)
                    If RtnDS(0) = "-1" Then
                        RtnDS = FnChkRtnDS(objTDll.FnXMLToDS(RtnDS(1), ""), strXml, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    RtnDS = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If RtnDS(0) = "-1" Then
                        RtnDS = FnChkRtnDS(objTDll.FnXMLToDS(RtnDS(1), ""), strXml, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                    ' Copies of the request's tables act as templates. The loan, customer, control
                    ' and address tables may be replaced below, while dtJL and dtCharges keep the
                    ' request's rows.
                    dtLoan = ds.Tables("LON_tInstEnt").Copy
                    dtControlDetl = ds.Tables("TBLCONTROL").Copy
                    dtHDUCntrlDetl = ds.Tables("TBLCONTROLDEF").Copy
                    dtAddDetl = ds.Tables("SAM_tAddDetl").Copy
                    dtCusMst = ds.Tables("CUS_tCusMst").Copy
                    dtJL = ds.Tables("LON_tJLDetl").Copy
                    dtCharges = ds.Tables("LON_tAcctCharges").Copy

                    RtnDS = objDAL.FnLONSelAcctMst(strUnqID, strOPRTN, strScrID, "", "", "", strKeyID, Nothing)
                    RtnlnkID = objDAL.FnGetLnkID(strUnqID, strKeyID)


                    dsAddr = objTDll.FnXMLToDS(RtnlnkID(1), "")

                    dsDAL = objTDll.FnXMLToDS(RtnDS(1), "")
                    ' dsSelAcct and dsDAL are parsed from the same master result; a status other
                    ' than "-1" falls through to the V017 message step.
                    If RtnDS(0) = "-1" Then
                        dsSelAcct = objTDll.FnXMLToDS(RtnDS(1), "")
                        dtLoan = dsSelAcct.Tables(0).Copy
                        ' The master result has no DBrID column, so an empty one is added to match
                        ' the request's layout.
                        dtLoan.Columns.Add("DBrID", Type.GetType("System.String"))
                        dtLoan.Rows(0)("DBrID") = ""
                        dtLoan.TableName = "LON_tInstEnt"
                        Tnure = dsSelAcct.Tables(0).Rows(0)("TenureMonths")
                        snction = dsSelAcct.Tables(0).Rows(0)("SanctionAmt")

                        ' The presence of "Table1" shifts the table positions. With it, charges
                        ' are Tables(1), the customer is Tables(2) and the item details are
                        ' Tables(3); without it, the customer is Tables(1) and the items are
                        ' Tables(2).
                        If dsSelAcct.Tables.Contains(dtTable1) Then
                            For i As Integer = 0 To dsSelAcct.Tables(1).Rows.Count - 1
                                ' Charge IDs are joined with pipes and appended to the existing
                                ' ChargeId of the request's first charges row. Rows C1, C2 and C3
                                ' append "C1|C2|C3", with no trailing pipe after the last row.
                                If dsSelAcct.Tables(1).Rows.Count() - 1 = i Or dsSelAcct.Tables(1).Rows.Count = 1 Then
                                    dtCharges.Rows(0)("ChargeId") += dsSelAcct.Tables(1).Rows(i)(0)
                                Else
                                    dtCharges.Rows(0)("ChargeId") += dsSelAcct.Tables(1).Rows(i)(0) + "|"
                                End If
                            Next

                            dtCharges.TableName = "LON_tAcctCharges"
                            dtCusMst = New DataTable
                            dtCusMst = dsSelAcct.Tables(2).Copy
                            dtCusMst.TableName = "CUS_tCusMst"

                            ' TBLCONTROL is rebuilt as a one-row table whose grid column holds the
                            ' item details as an ITEMDET dataset in attribute format.
                            dtControlDetl = New DataTable
                            dtControlDetl.Columns.Add("JLDetlGrid_GrdXml", Type.GetType("System.String"))
                            dRw = dtControlDetl.NewRow()
                            dtControlDetl.Rows.Add(dRw)

                            Dim dtAcctStLvl As New DataTable
                            dtAcctStLvl = dsSelAcct.Tables(3).Copy
                            dsAdd.Tables.Add(dtAcctStLvl)
                            dsAdd.Tables(0).TableName = "ITEMDET"
                            dsAdd.DataSetName = "NewDataSet"
                            dtControlDetl.Rows(0)("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAdd)
                            dtControlDetl.TableName = "TBLCONTROL"

                            dtHDUCntrlDetl.Rows(0)("HDU_PK_ID") = ""
                            dtHDUCntrlDetl.TableName = "TBLCONTROLDEF"

                        Else
                            dtCharges.TableName = "LON_tAcctCharges"
                            dtCusMst = New DataTable
                            dtCusMst = dsSelAcct.Tables(1).Copy
                            dtCusMst.TableName = "CUS_tCusMst"

                            dtControlDetl = New DataTable
                            dtControlDetl.Columns.Add("JLDetlGrid_GrdXml", Type.GetType("System.String"))
                            dRw = dtControlDetl.NewRow()
                            dtControlDetl.Rows.Add(dRw)

                            Dim dtAcctStLvl As New DataTable
                            dtAcctStLvl = dsSelAcct.Tables(2).Copy
                            dsAdd.Tables.Add(dtAcctStLvl)
                            dsAdd.Tables(0).TableName = "ITEMDET"
                            dsAdd.DataSetName = "NewDataSet"
                            dtControlDetl.Rows(0)("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAdd)
                            dtControlDetl.TableName = "TBLCONTROL"

                            dtHDUCntrlDetl.Rows(0)("HDU_PK_ID") = ""
                            dtHDUCntrlDetl.TableName = "TBLCONTROLDEF"

                        End If
                        ' The master's AcctLevelAdd flag picks the address source. "N" fetches the
                        ' customer-level address by CusID; any other value fetches the
                        ' account-level address by strScrMVal.
                        If dsDAL.Tables(0).Rows(0)("AcctLevelAdd") = "N" Then
                            AddDetl = objAdds.FuncFetchAddDetail_H(strUnqID, dsSelAcct.Tables(0).Rows(0)("CusID"), "CUS", "")
                        Else
                            AddDetl = objAdds.FuncFetchAddDetail(strUnqID, strScrMVal, "LON", "")
                        End If
                        ' Uses the LnkID from the first row of the link lookup; element 1 of the
                        ' result becomes IntParam.
                        strAccparam = objparam.FnGetHisAcctIntParam(strUnqID, strBrID, strPrdID, dsAddr.Tables(0).Rows(0)("LnkID"), strAcctID)

                        'Acct Int Paramet
                        dtControlDetl.Columns.Add("IntParam", Type.GetType("System.String"))
                        dtControlDetl.Columns.Add("ROI", Type.GetType("System.String"))

                        dtControlDetl.TableName = "TBLCONTROL"

                        dtControlDetl.Rows(0)("IntParam") = strAccparam(1)

                        'ROI Calculation
                        ROI = ObjIntParam.FnGetROI(strUnqID, strPrdID, ds.Tables("LON_tInstEnt").Rows(0)("SanctionDt"), "0", Tnure, dsSelAcct.Tables(0).Rows(0)("TenureDays"), snction, dsSelAcct.Tables(0).Rows(0)("IntVariance"), dsSelAcct.Tables(0).Rows(0)("IntVarRate"), dsSelAcct.Tables(0).Rows(0)("SplRateID"))

                        ' The ROI inputs combine the request's SanctionDt with tenure, sanction
                        ' amount, variance and special rate from the master. A successful result
                        ' that has tables is stored as attribute-format XML; anything else stores
                        ' "0.00".
                        If ROI(0) = -1 Then
                            dsROI = objTDll.FnXMLToDS(ROI(1), "")
                            If dsROI.Tables.Count > 0 Then
                                dtControlDetl.Rows(0)("ROI") = objTDll.FnXMLInAttrFrmt(dsROI)
                            Else
                                dtControlDetl.Rows(0)("ROI") = "0.00"
                            End If
                        Else
                            dtControlDetl.Rows(0)("ROI") = "0.00"
                        End If

                        ' The address is added only when the fetch succeeds. Otherwise dtAddDetl
                        ' stays the request's copy and TBLCONTROL gets no AddressHdn column.
                        If AddDetl(0) = "-1" Then
                            dsAdd = New DataSet
                            dsAdd = objTDll.FnXMLToDS(AddDetl(1), "")
                            dtAddDetl = New DataTable
                            dtAddDetl.Columns.Add("Address", Type.GetType("System.String"))
                            dRw = dtAddDetl.NewRow()
                            dtAddDetl.Rows.Add(dRw)
                            dtAddDetl.Rows(0)("Address") = objTDll.FnXMLInAttrFrmt(dsAdd)
                            dtAddDetl.TableName = "SAM_tAddDetl"
                            dtControlDetl.Columns.Add("AddressHdn", Type.GetType("System.String"))
                            dtControlDetl.Rows(0)("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsAdd)

                        End If

                        ' Builds the DETAIL dataset from seven tables in a fixed order; element 0
                        ' keeps the "-1" status from the master lookup.
                        ds = New DataSet
                        ds.Tables.Add(dtLoan)
                        ds.Tables.Add(dtControlDetl)
                        ds.Tables.Add(dtHDUCntrlDetl)
                        ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
                        ds.Tables.Add(dtAddDetl)
                        ds.Tables.Add(dtCusMst)
                        ds.Tables.Add(dtJL)
                        ds.Tables.Add(dtCharges)
                        ds.DataSetName = "DETAIL"
                        RtnDS(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If
                End If
            Else
                RtnDS(0) = "0"
                RtnDS(1) = strXml
            End If
            ' A failed or skipped reload appends the same V017 message for each of G, H and U,
            ' then returns the current ds with that message.
            If RtnDS(0) <> "-1" Then
                If strOPRTN = "G" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                End If
                RtnDS(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            End If
            Return RtnDS
        Catch ex As Exception
            Throw
        Finally
            dsSelAcct = Nothing
            dsDAL = Nothing
            dsAdd = Nothing
            dsAddr = Nothing
            dsROI = Nothing

        End Try
    End Function


#End Region

    ''' <summary>
    ''' Entry point for the screen's save actions. A tag outside the three Case groups matches
    ''' nothing, and the function then returns Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        ' Tracks whether the print branch's connection is still open, so that the Finally block
        ' closes it if an exception occurs before the explicit close.
        Dim blnPrtConnOpen As Boolean = False
        Try
            Dim ConfirmRtnAry(2) As String
            Dim arrBrValidation(3) As String
            Dim strCusID As String
            Dim strMsgCode As String
            Dim RtnFetchHDU(2) As String
            Dim strErrTag As String
            Dim rptFileName As String
            Dim DSView As DataSet
            Dim ConRtnAry(2) As String
            rptFileName = ""

            DSView = New DataSet

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' The unique ID is user, screen and timestamp concatenated; for example, U1, S9 and T
            ' give "U1S9T". It keys the transaction connection and every downstream call.
            strUnqID = strUID & strScrID & strLogDt
            ' Cusid is read before dispatch, so every operation, print included, needs a
            ' LON_tInstEnt row in the request.
            strCusID = ds.Tables("LON_tInstEnt").Rows(0)("Cusid")

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    Dim ConfirmRtnDS(2) As String
                    Dim AryControlDef() As String = New String(3) {}

                    'Call to Create Txn Connection
                    strConn = objBbkConfig.GetCnStr
                    ' Opens the transaction connection under strUnqID; the connection is closed
                    ' here only on the inactive-customer return.
                    objTxn.FuncCreateConnection(strUnqID, strConn)

                    'Check if the Cust ID is Active
                    AryControlDef = objDAL.FnCheckCusStat(strUnqID, strCusID)


                    ' Status "1" from the customer check stops the confirm. Its message code is
                    ' appended as P023, element 1 becomes the request XML with that message, and
                    ' element 0 stays "1".
                    If AryControlDef(0) = "1" Then 'The Data is retrieved and set accordingly
                        ConfirmRtnDS(1) = AryControlDef(1)
                        strMsgCode = AryControlDef(2)
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P023", "PROCESS", strMsgCode, "")
                        AryControlDef(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        strErrTag = "P003"
                        objTxn.FuncCloseConnection(strUnqID)
                        Return AryControlDef
                    End If

                    ConfirmRtnDS = FnConfirm(strUnqID, strXml, AllowOverride)
                    ' Reparses the confirm result so that the shared ds reflects what FnConfirm
                    ' returned.
                    objXMLMsg.FuncGetXMLString(ConfirmRtnDS(1), ColnEntVar, ds, strErrMsg, XMLSchema)
                    Return ConfirmRtnDS
                Case "NF", "GF"
                    Dim SetDraftRtnDS(2) As String
                    ' Both draft tags save through FnSetDraft, and the shared ds is then refreshed
                    ' from its result.
                    SetDraftRtnDS = FnSetDraft(strUnqID, strXml)
                    objXMLMsg.FuncGetXMLString(SetDraftRtnDS(1), ColnEntVar, ds, strErrMsg, XMLSchema)
                    Return SetDraftRtnDS

                Case "P" 'Print Report
                    ' Print reparses the request with HeaderCol, which later supplies the "H"
                    ' section parameter values.
                    objXMLMsg.FuncGetXMLString(strXml, HeaderCol, ds, strErrMsg, "")
                    'Assign Report Name Based on ProdID
                    If ds.Tables(0).Rows(0)("PrdId") = "73" Then
                        StrRptCode = "JFinLnAppln"
                    Else
                        StrRptCode = "JwlLnApp"
                    End If
                    ConStr = objBbkConfig.GetCnStr
                    'Call to Create Txn Connection
                    objTxn.FuncCreateConnection(strUnqID, ConStr)
                    blnPrtConnOpen = True

                    'Validation of ReportName
                    Dim FnValRtnDS(2) As String
                    Dim RtnDS(2) As String
                    ConRtnAry(0) = "-1"

                    'BR Validation Variables
                    Dim strParamName() As String
                    Dim strParamTableName() As String
                    Dim strParamField() As String
                    Dim strParamSection As String
                    Dim dsGenParam As DataSet

                    ' Business-rule validation runs on the dataset as XML. "-1" means the rules
                    ' passed; otherwise the rule message in element 1 is returned with status "0".
                    arrBrValidation = objbr.FnBrValidation(StrRptCode, objTDll.FnDSToXML(ds), "E", strUnqID, strlang, False, "", "", "", "", "")
                    If arrBrValidation(0) = "-1" Then
                        'Purpose: Add Rule Validation

                        'Retrieve Generic Param
                        FnValRtnDS = objReports.FnGetParamByOrder(strUnqID, StrRptCode)
                        If FnValRtnDS(0) = "-1" Then

                            dsGenParam = objTDll.FnXMLToDS(FnValRtnDS(1), "")

                            ' The arrays are sized to the parameter row count, and each name
                            ' becomes "Name=value". Section "D" takes its value from the dataset
                            ' table and field, section "H" from the header collection, and any
                            ' other section keeps the bare name. For example, AcctNo in section
                            ' "D" with value 5 gives "AcctNo=5".
                            ReDim strParamName(dsGenParam.Tables(0).Rows.Count - 1)
                            ReDim strParamField(dsGenParam.Tables(0).Rows.Count - 1)
                            ReDim strParamTableName(dsGenParam.Tables(0).Rows.Count - 1)

                            For rowno As Integer = 0 To dsGenParam.Tables(0).Rows.Count - 1
                                strParamName(rowno) = dsGenParam.Tables(0).Rows(rowno)("ParameterName")
                                strParamTableName(rowno) = dsGenParam.Tables(0).Rows(rowno)("ParamTblName")
                                strParamField(rowno) = dsGenParam.Tables(0).Rows(rowno)("ParameterField")
                                strParamSection = dsGenParam.Tables(0).Rows(rowno)("ParamSection")

                                If strParamSection = "D" Then
                                    strParamName(rowno) = strParamName(rowno) & "=" & FnGetFldValues(ds, strParamTableName(rowno), strParamField(rowno))
                                ElseIf strParamSection = "H" Then
                                    strParamName(rowno) = strParamName(rowno) & "=" & objWELNONOGEN.FnRtnEntColValue(HeaderCol, strParamField(rowno))
                                End If
                            Next

                            'Call Close Connection
                            objTxn.FuncCloseConnection(strUnqID)
                            ' The connection is closed before the report is produced, and the flag
                            ' is cleared so the Finally block does not close it a second time.
                            blnPrtConnOpen = False

                            rptFileName = objViewReport.ViewReport(strUnqID, StrRptCode, strUID, strParamName, Nothing, Nothing)
                            RtnDS(0) = "-1"
                            ' The report file name is returned to the screen through the URL
                            ' column of TBLCONTROLDEF.
                            ds.Tables("TBLCONTROLDEF").Rows(0)("URL") = rptFileName
                            RtnDS(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, strErrMsg)
                        Else
                            ' When no report parameters are found, V002 is returned with status
                            ' "0".
                            RtnDS(0) = "0"
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V002", "Validation", objTDll.FNReadResource("V002", strlang, "MSG"), "")
                            RtnDS(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, strErrMsg)
                        End If
                    Else
                        RtnDS(0) = "0"
                        strErrMsg = arrBrValidation(1)
                        RtnDS(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, strErrMsg)
                    End If
                    Return RtnDS

            End Select
        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection only when the print branch left it open, such as after an
            ' exception.
            If blnPrtConnOpen Then
                objTxn.FuncCloseConnection(strUnqID)
            End If
        End Try
    End Function

End Class
