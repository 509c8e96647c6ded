' Builds the XML detail for a loan account screen from the posted request. The code reads the
' linked lien deposit's interest rate, the charges, the customer rows, the deposit grid, the
' interest parameters, a net rate and an address. FnFetchLODDetl parses the request into the
' shared dataset ds. The shared operation code strOPRTN then picks the path: M and N try the
' unauthorised store before reloading the account through objDAL, V reloads authorised data, and
' any other code returns nothing. A reload replaces ds with eight freshly assembled tables named
' DETAIL and serializes them. Callers read element 0 of the result ("-1" success, "0" otherwise)
' and the XML in element 1.
Imports System.Xml
Imports System.Data.OleDb
Imports WELNONO.DAL_Loans
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports BL_Loans
Imports OM_Reports
Imports DAL_BRS
Partial Public Class OM_AcctCreation

#Region "Comments"
    'Decl: 1. Global Object/Variable for File 
#Region "GlobalObjectVariable"

    'Decl: 2. Variables and Array Variables required

#End Region 'GlobalObjectVariable

#Region "FnFetchLODDetl"

    'Fn: FnFetchLODDetl
    'Objective:Fetching LOD Details
    'Arguments: 1. ByVal strUnqId As String
    '           2. ByVal strXml As String
    'Return: String Array   
    Private Function FnFetchLODDetl(ByVal strUnqID As String, ByVal strXml As String) As String()

        Dim intCount As Integer                         'Counter Variable
        Dim row As DataRow                           'DataRow Object to add rows to a datatable
        Dim strArray(2) As String                      'Array to store the error description and function value
        Dim strMthd(2) As String
        Dim strMehod() As String = New String(2) {}     'String Array Variable
        Dim strBrIDDA As String                        'Branch ID
        Dim strPrdIDDA As String                       'Product ID
        Dim strDepDt As String                         'Deposit Date 
        Dim DblLienAmt As Double                       'Lien Amount
        Dim strAcctIDDA As String                      'Account ID
        Dim dblDepRate As Double                       'Deposit Rate
        Dim dblActIntDev As Double                     'Account Int Dev 
        Dim dblLODIntDev As Double                     'LOD IntDev
        Dim dblNetROI As Double                        'Net ROI 
        Dim intRowCount As Integer                      'row Count for for loop 
        Dim objTmpRateDS As DataSet                     'For Rate 
        Dim strDepCurrID As String                      'CurrencyID For the DepAccount 
        Dim objTmpDS As DataSet                         'Temp Dataset Purpose
        Dim objTmpDS1 As DataSet                           'Temp Dataset Purpose ROI
        Dim objTmpDS2 As DataSet                           'Temp DATASET FOR LODVALUE
        Dim strSancDt As String                           'A Variable for Temporary StringValue Maniplilating

        ' Holds the result of the deposit rate call and the interest deviation call. Element 0
        ' equal to -1 marks success and element 1 carries the XML payload, the same convention as
        ' the other data-layer calls here.
        Dim strMthdLcl(2) As String
        ' Holds the FnGetNETROI result, read the same way: element 0 of -1 means element 1 holds
        ' the net rate XML.
        Dim strTmpNETROI(2) As String
        ' Passed to FnLONSelAcctMst in the M/N path. Its XML schema is read right after that call
        ' to parse the result, so the call is expected to leave it populated.
        Dim objTLODDS As DataSet
        ' The account fetch result parsed without a schema. Later it supplies only AcctLevelAdd
        ' and CusID, which choose where the address comes from.
        Dim objTDSLcl As New DataSet
        ' A second parse of the same fetch result. It supplies the account header, the charge
        ' rows, the customer rows, the lien details and the deposit grid.
        Dim objTDSAct As New DataSet
        ' Wrapper for the deposit grid, so that it serializes as a single table named ITEMDET
        ' inside a dataset named NewDataSet.
        Dim objTDSGrd As New DataSet
        ' Holds the net rate rows from FnGetNETROI until they are serialized into the outgoing ROI
        ' column.
        Dim objTDSROI As New DataSet

        Try
            ' Filled only on the M/N path, from the shared strPurpose(1). The AutoGenPurp value in
            ' its first row drives FuncGenCode when N creates a new account number.
            Dim objDSun As New DataSet
            ' Each of these tables is overwritten by a copy of the request table of the same name
            ' before it is used, so the request's own table name and columns are what reach the
            ' output.
            Dim LONtInstEnt As New DataTable("LON_tInstEnt")
            Dim tblMST As New DataTable("TBLCONTROL")
            Dim tblGRD As New DataTable("TBLCONTROLDEF")
            Dim SAMtAddDetl As New DataTable("SAM_tAddDetl")
            Dim CUStCusMst As New DataTable("CUS_tCusMst")
            Dim LONtAcctCharges As New DataTable("LON_tAcctCharges")
            Dim SAMtLienRefDet As New DataTable("SAM_tLienRefDet")
            Dim DEPtDepAcctMst As New DataTable("DEP_tDepAcctMst")
            ' Becomes the outgoing TBLCONTROL. It has one row that carries the grid XML, IntParam,
            ' ROI and, when an address is found, AddressHdn, and it replaces the request's control
            ' table in the rebuilt ds.
            Dim LONaddlDt As New DataTable
            ' Copy of the account's deposit grid table. It gets an added DepInterestRate column
            ' before it is serialized.
            Dim LONaddlGrd As New DataTable

            With objDAL
                'object initialization
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
                ' Language code from the session entity collection. It selects the localized text
                ' of messages P009 and P019.
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                ' Sanction date as posted. It is later passed to FnGetNETROI, taken from the
                ' request and not from the reloaded account.
                strSancDt = ds.Tables("LON_tInstEnt").Rows(0)("SanctionDt")
                ' Screen key "BrID|PrdID|AcctID"; for example, branch 001, product 20 and account
                ' 55 give "001|20|55". The key identifies the record to the unauthorised store and
                ' to the account-level address lookup.
                strScrMVal = ds.Tables("LON_tInstEnt").Rows(0)("BrID") + "|"
                strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("PrdID") + "|"
                strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
                ' A null posted sanction amount is set to "0" in the request row, so the copy made
                ' below carries the default into LONtInstEnt.
                If ds.Tables("LON_tInstEnt").Rows(0).IsNull("SanctionAmt") Then
                    ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt") = "0"
                End If

                ' Copying detaches the tables from ds. A DataTable can belong to only one DataSet,
                ' so these copies can be added to the new ds built later, after the old one is
                ' discarded.
                LONtInstEnt = ds.Tables("LON_tInstEnt").Copy
                SAMtAddDetl = ds.Tables("SAM_tAddDetl").Copy
                tblMST = ds.Tables("TBLCONTROL").Copy
                tblGRD = ds.Tables("TBLCONTROLDEF").Copy
                CUStCusMst = ds.Tables("CUS_tCusMst").Copy
                LONtAcctCharges = ds.Tables("LON_tAcctCharges").Copy
                SAMtLienRefDet = ds.Tables("SAM_tLienRefDet").Copy
                DEPtDepAcctMst = ds.Tables("DEP_tDepAcctMst").Copy

                ' These shared fields key every later lookup for the loan account and stay set
                ' after the function returns.
                strBrID = ds.Tables("LON_tInstEnt").Rows(0)("BrID")
                strPrdID = ds.Tables("LON_tInstEnt").Rows(0)("PrdID")
                strAcctID = ds.Tables("LON_tInstEnt").Rows(0)("AcctID")


                ' M and N share one path; N additionally turns the loaded record into a new
                ' account just before serializing. V has its own path. Any other operation leaves
                ' strMehod unset, which ends in status "0" with no payload.
                If strOPRTN = "M" Or strOPRTN = "N" Then
                    strScrMVal = strBrID & "|" & strPrdID & "|" & strAcctID
                    ' Looks up pending unauthorised data for this screen key. "-1" sends that data
                    ' through FnChkRtnDS, "6" echoes the request with message P009, and any other
                    ' code falls through to loading the authorised account.
                    strMehod = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    ' Parsed before the branch so that the N handling at the end can read
                    ' AutoGenPurp from it.
                    objDSun = objTDll.FnXMLToDS(strPurpose(1), "")
                    'if the datatable is already afileduhorised dataset will be generated from thgat table
                    If strMehod(0) = "-1" Then
                        ' The FnChkRtnDS result replaces strMehod outright, so its element 0
                        ' decides the final status of this call.
                        strMehod = FnChkRtnDS(objTDll.FnXMLToDS(strMehod(1), ""), strXml, "")
                        'Arguments: 1. Returned DS 2 Current Xml as DS

                    ElseIf strMehod(0) = "6" Then
                        'if the UnAuthorised Dataset is Empty then it will fetch actual table based on the condition
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, _
                            "P009", "Process", _
                             objTDll.FNReadResource("P009", strlang, "MSG"), "")
                        ' Element 0 stays "6" here, so the final status is "0" even though the
                        ' request XML comes back with the P009 message attached.
                        strMehod(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    Else

                        ' Reloads the authorised account. The result is expected to hold the
                        ' header as table 0, optional charge rows as Table1, then the customer
                        ' rows and the deposit grid.
                        strMehod = .FnLONSelAcctMst(strUnqID, strOPRTN, strScrID, strBrID, strPrdID, strAcctID, "", objTLODDS)
                        If strMehod(0) = "-1" Then
                            ' First parse of the fetch result, without a schema; it is used only
                            ' for the address decision further down.
                            objTDSLcl = objTDll.FnXMLToDS(strMehod(1), "")
                        End If
                        If strMehod(0) = "-1" Then
                            ' Second parse of the same XML, this time using the schema from
                            ' objTLODDS, so column types follow that schema.
                            objTDSAct = objTDll.FnXMLToDS(strMehod(1), objTLODDS.GetXmlSchema)
                            LONtInstEnt = New DataTable
                            ' The reloaded header row replaces the posted one. DBrID is added
                            ' blank, presumably so the output row has that column.
                            LONtInstEnt = objTDSAct.Tables(0).Copy
                            LONtInstEnt.Columns.Add("DBrID", Type.GetType("System.String"))
                            LONtInstEnt.Rows(0).Item("DBrID") = ""
                            LONtInstEnt.TableName = "LON_tInstEnt"
                            ' Holds the sanction amount here. On this path the deviation used for
                            ' the net rate is kept in dblActIntDev instead.
                            dblLODIntDev = objTDSAct.Tables(0).Rows(0).Item("SanctionAmt")
                            ' Lien reference details, read from the table named Table3. The
                            ' deposit's branch, product and account select the deposit rate below.
                            strBrIDDA = objTDSAct.Tables("Table3").Rows(0)("BrID_SAM_tLienRefDet")
                            strPrdIDDA = objTDSAct.Tables("Table3").Rows(0)("PrdID_SAM_tLienRefDet")
                            strAcctIDDA = objTDSAct.Tables("Table3").Rows(0)("AcctID_SAM_tLienRefDet")
                            DblLienAmt = objTDSAct.Tables("Table3").Rows(0)("DepAmt")
                            strDepDt = objTDSAct.Tables("Table3").Rows(0)("DepDt")
                            'For Fetching DepInterest Rates and DepCurrencyID
                            strMthdLcl = .FnFetchROI(strUnqID, strBrIDDA, strPrdIDDA, strAcctIDDA)
                            ' Element 0 is compared as a number with -1. When the call fails or
                            ' returns no tables, the deposit rate defaults to "0.00". tblMST, the
                            ' copy of the request control table, only carries this rate over to
                            ' the grid.
                            If strMthdLcl(0) = -1 Then
                                objTmpRateDS = objTDll.FnXMLToDS(strMthdLcl(1), "")
                                If objTmpRateDS.Tables.Count > 0 Then
                                    tblMST.Rows(0)("DepInterestRate") = objTmpRateDS.Tables(0).Rows(0)("ROI")
                                Else
                                    tblMST.Rows(0)("DepInterestRate") = "0.00"
                                End If
                            Else
                                tblMST.Rows(0)("DepInterestRate") = "0.00"
                            End If

                            ' Table positions shift with the charge rows. When Table1 exists, the
                            ' customers are table 2 and the grid is table 3. Without it they move
                            ' down to tables 1 and 2, and the posted charges are kept unchanged.
                            If objTDSAct.Tables.Contains("Table1") Then

                                For intCount = 0 To objTDSAct.Tables(1).Rows.Count - 1
                                    ' Appends each charge ID to the posted first charge row, with
                                    ' "|" between IDs and none after the last. For example, rows
                                    ' A, B and C append "A|B|C". The single-row test always
                                    ' matches the last index as well.
                                    If objTDSAct.Tables(1).Rows.Count - 1 = intCount Or objTDSAct.Tables(1).Rows.Count() = 1 Then
                                        LONtAcctCharges.Rows(0)("ChargeId") += objTDSAct.Tables(1).Rows(intCount).Item(0)
                                    Else
                                        LONtAcctCharges.Rows(0)("ChargeId") += objTDSAct.Tables(1).Rows(intCount).Item(0) + "|"
                                    End If
                                Next
                                'Repeater Table
                                LONtAcctCharges.TableName = "LON_tAcctCharges"
                                CUStCusMst = New DataTable
                                CUStCusMst = objTDSAct.Tables(2).Copy
                                CUStCusMst.TableName = "CUS_tCusMst"
                                ' LONaddlDt gets exactly one row, and every later column
                                ' assignment targets that row.
                                LONaddlDt.Columns.Add("LODGrid_GrdXml", Type.GetType("System.String"))
                                row = LONaddlDt.NewRow()
                                LONaddlDt.Rows.Add(row)
                                LONaddlGrd = objTDSAct.Tables(3).Copy
                                ' Only the first grid row receives the deposit rate; any further
                                ' rows keep a null DepInterestRate.
                                LONaddlGrd.Columns.Add("DepInterestRate", Type.GetType("System.String"))
                                LONaddlGrd.Rows(0)("DepInterestRate") = tblMST.Rows(0)("DepInterestRate")
                                objTDSGrd.Tables.Add(LONaddlGrd)
                                objTDSGrd.Tables(0).TableName = "ITEMDET"
                                objTDSGrd.DataSetName = "NewDataSet"
                                ' The grid is stored as attribute-style XML text inside a single
                                ' control cell, not as a nested table.
                                LONaddlDt.Rows(0)("LODGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(objTDSGrd)
                                LONaddlDt.TableName = "TBLCONTROL"
                                ' The control definition's primary key cell is cleared in the copy
                                ' that goes back out.
                                tblGRD.Rows(0)("HDU_PK_ID") = ""
                                tblGRD.TableName = "TBLCONTROLDEF"
                            Else
                                LONtAcctCharges.TableName = "LON_tAcctCharges"
                                CUStCusMst = New DataTable
                                CUStCusMst = objTDSAct.Tables(1).Copy
                                CUStCusMst.TableName = "CUS_tCusMst"
                                LONaddlDt.Columns.Add("LODGrid_GrdXml", Type.GetType("System.String"))
                                row = LONaddlDt.NewRow()
                                LONaddlDt.Rows.Add(row)
                                LONaddlGrd = objTDSAct.Tables(2).Copy
                                LONaddlGrd.Columns.Add("DepInterestRate", Type.GetType("System.String"))
                                LONaddlGrd.Rows(0)("DepInterestRate") = tblMST.Rows(0)("DepInterestRate")
                                objTDSGrd.Tables.Add(LONaddlGrd)
                                objTDSGrd.Tables(0).TableName = "ITEMDET"
                                objTDSGrd.DataSetName = "NewDataSet"
                                LONaddlDt.Rows(0)("LODGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(objTDSGrd)
                                LONaddlDt.TableName = "TBLCONTROL"
                                tblGRD.Rows(0)("HDU_PK_ID") = ""
                                tblGRD.TableName = "TBLCONTROLDEF"
                            End If
                            ' Account interest parameters. Only element 1 is stored in IntParam;
                            ' element 0 is not checked.
                            strAccparam = objparam.FnGetActIntParam(strUnqID, strBrID, _
                                                           strPrdID, strAcctID)
                            LONaddlDt.Columns.Add("IntParam", Type.GetType("System.String"))
                            LONaddlDt.Columns.Add("ROI", Type.GetType("System.String"))
                            LONaddlDt.TableName = "TBLCONTROL"
                            '' finding the netROI
                            LONaddlDt.Rows(0)("IntParam") = strAccparam(1)
                            ' Interest deviation configured for the product. It is added to the
                            ' deposit rate to form the net rate.
                            strMthdLcl = .FnGetLODIntDev(strUnqID, strPrdID)

                            If strMthdLcl(0) = -1 Then
                                objTmpDS1 = objTDll.FnXMLToDS(strMthdLcl(1), "")
                                If objTmpDS1.Tables.Count > 0 Then
                                    dblActIntDev = objTmpDS1.Tables(0).Rows(0)("LODIntDev")
                                    ' The deposit rate here is read from the grid XML posted in
                                    ' the request's TBLCONTROL, not from the grid just built. An
                                    ' empty posted grid gives a rate of 0.00.
                                    If ds.Tables("TBLCONTROL").Rows(0)("LODGrid_GrdXml") <> "" Then
                                        objTmpDS2 = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("LODGrid_GrdXml"), "")
                                        If objTmpDS2.Tables.Count > 0 Then
                                            dblDepRate = objTmpDS2.Tables(0).Rows(0)("DepInterestRate")
                                        Else
                                            dblDepRate = "0.00"
                                        End If
                                    Else
                                        dblDepRate = "0.00"
                                    End If

                                    ' For example, a deviation of 1.5 and a deposit rate of 7.25
                                    ' give 8.75. That is above zero, so the net rate is fetched; a
                                    ' total of zero or less skips the call.
                                    dblNetROI = dblActIntDev + dblDepRate
                                    If dblNetROI > 0 Then

                                        ' The sanction date, the variance, the variance rate and
                                        ' the special rate ID all come from the posted
                                        ' LON_tInstEnt row.
                                        strTmpNETROI = .FnGetNETROI(strUnqID, strPrdID, strSancDt, dblNetROI, ds.Tables("LON_tInstEnt").Rows(0)("IntVariance"), ds.Tables("LON_tInstEnt").Rows(0)("IntVarRate"), ds.Tables("LON_tInstEnt").Rows(0)("SplRateID"))

                                        If strTmpNETROI(0) = -1 Then

                                            objTDSROI = objTDll.FnXMLToDS(strTmpNETROI(1), "")
                                            If objTDSROI.Tables.Count > 0 Then
                                                ' On success, the net rate rows are serialized as
                                                ' attribute XML into the outgoing ROI cell.
                                                LONaddlDt.Rows(0)("ROI") = objTDll.FnXMLInAttrFrmt(objTDSROI)
                                            Else
                                                ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                                            End If
                                        Else
                                            ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                                        End If
                                    Else
                                        ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                                    End If
                                Else
                                    ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                                End If
                            Else
                                ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                            End If

                            ' AcctLevelAdd "N" fetches the customer-level address by CusID. Any
                            ' other value fetches the account-level address keyed by the screen
                            ' key.
                            If objTDSLcl.Tables(0).Rows(0)("AcctLevelAdd") = "N" Then
                                strMehod = objAdds.FuncFetchAddDetail(strUnqID, objTDSLcl.Tables(0).Rows(0)("CusID"), "CUS", "")
                            Else
                                'To fetch the Account Level Adds coz AddLevel = 'A'
                                strMehod = objAdds.FuncFetchAddDetail(strUnqID, strScrMVal, "LON", "")
                            End If
                            ' The same address XML is stored twice: as the single ADDRESS cell of
                            ' a new SAM_tAddDetl, and as AddressHdn on the control row. On
                            ' failure, the posted SAM_tAddDetl copy is kept and AddressHdn is
                            ' never added.
                            If strMehod(0) = "-1" Then
                                objTmpDS = New DataSet
                                objTmpDS = objTDll.FnXMLToDS(strMehod(1), "")
                                SAMtAddDetl = New DataTable
                                SAMtAddDetl.Columns.Add("ADDRESS", Type.GetType("System.String"))
                                row = SAMtAddDetl.NewRow()
                                SAMtAddDetl.Rows.Add(row)
                                SAMtAddDetl.Rows(0)("ADDRESS") = objTDll.FnXMLInAttrFrmt(objTmpDS)
                                SAMtAddDetl.TableName = "SAM_tAddDetl"
                                LONaddlDt.Columns.Add("AddressHdn", Type.GetType("System.String"))
                                LONaddlDt.Rows(0)("AddressHdn") = objTDll.FnXMLInAttrFrmt(objTmpDS)
                            End If

                            ' Assembles the reply in this fixed table order under the name DETAIL.
                            ' Request tables not listed here are dropped. The lien and deposit
                            ' tables pass through exactly as posted.
                            ds = New DataSet
                            ds.Tables.Add(LONtInstEnt)
                            ds.Tables.Add(LONaddlDt)
                            ds.Tables.Add(tblGRD)
                            ds.Tables.Add(SAMtAddDetl)
                            ds.Tables.Add(CUStCusMst)
                            ds.Tables.Add(LONtAcctCharges)
                            ds.Tables.Add(SAMtLienRefDet)
                            ds.Tables.Add(DEPtDepAcctMst)
                            ds.DataSetName = "DETAIL"


                            If strOPRTN = "N" Then
                                ' N turns the loaded account into a new one. It gets a generated
                                ' account number from FuncGenCode, using the first AutoGenPurp and
                                ' the branch. Sanction and value dates are reset to the business
                                ' date, opening and expiry dates are blanked, and the loan amount
                                ' is zeroed.
                                ds.Tables("LON_tInstEnt").Rows(0)("AcctID") = FuncGenCode(strUnqID, objDSun.Tables(0).Rows(0)("AutoGenPurp"), strBrID)
                                ds.Tables("LON_tInstEnt").Rows(0)("AlterAcctID") = ""
                                ds.Tables("LON_tInstEnt").Rows(0)("SanctionDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                                ds.Tables("LON_tInstEnt").Rows(0)("ValueDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                                ds.Tables("LON_tInstEnt").Rows(0)("OpeningDt") = ""
                                ds.Tables("LON_tInstEnt").Rows(0)("ExpiryDt") = ""
                                ds.Tables("LON_tInstEnt").Rows(0)("LnAmt") = 0

                            End If


                            'Convert the data to XML String
                            strMehod(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        End If

                    End If
                Else
                    If strOPRTN = "V" Then

                        ' The view path passes no schema dataset, and both parses of its result
                        ' run without a schema.
                        strMehod = .FnLONSelAcctMst(strUnqID, strOPRTN, strScrID, strBrID, strPrdID, strAcctID, "", Nothing)


                        If strMehod(0) = "-1" Then
                            objTDSLcl = objTDll.FnXMLToDS(strMehod(1), "")
                        End If
                        If strMehod(0) = "-1" Then
                            ' Same XML as the parse above. This copy supplies the header, charges,
                            ' customers, lien details and grid.
                            objTDSAct = objTDll.FnXMLToDS(strMehod(1), "")
                            LONtInstEnt = New DataTable
                            LONtInstEnt = objTDSAct.Tables(0).Copy
                            LONtInstEnt.Columns.Add("DBrID", Type.GetType("System.String"))
                            LONtInstEnt.Rows(0).Item("DBrID") = ""
                            LONtInstEnt.TableName = "LON_tInstEnt"
                            dblLODIntDev = objTDSAct.Tables(0).Rows(0).Item("SanctionAmt")
                            ''For SAMLienRefDet
                            If objTDSAct.Tables.Contains("Table1") Then
                                ' The lien row is taken from table 3 when both Table1 and Table3
                                ' exist, and from table 2 otherwise.
                                If objTDSAct.Tables.Contains("Table3") Then
                                    strBrIDDA = objTDSAct.Tables(3).Rows(0)("BrID_SAM_tLienRefDet")
                                    strPrdIDDA = objTDSAct.Tables(3).Rows(0)("PrdID_SAM_tLienRefDet")
                                    strAcctIDDA = objTDSAct.Tables(3).Rows(0)("AcctID_SAM_tLienRefDet")
                                    DblLienAmt = objTDSAct.Tables(3).Rows(0)("DepAmt")
                                    strDepDt = objTDSAct.Tables(3).Rows(0)("DepDt")

                                Else
                                    strBrIDDA = objTDSAct.Tables(2).Rows(0)("BrID_SAM_tLienRefDet")
                                    strPrdIDDA = objTDSAct.Tables(2).Rows(0)("PrdID_SAM_tLienRefDet")
                                    strAcctIDDA = objTDSAct.Tables(2).Rows(0)("AcctID_SAM_tLienRefDet")
                                    DblLienAmt = objTDSAct.Tables(2).Rows(0)("DepAmt")
                                    strDepDt = objTDSAct.Tables(2).Rows(0)("DepDt")
                                End If
                            Else
                                strBrIDDA = objTDSAct.Tables(2).Rows(0)("BrID_SAM_tLienRefDet")
                                strPrdIDDA = objTDSAct.Tables(2).Rows(0)("PrdID_SAM_tLienRefDet")
                                strAcctIDDA = objTDSAct.Tables(2).Rows(0)("AcctID_SAM_tLienRefDet")
                                DblLienAmt = objTDSAct.Tables(2).Rows(0)("DepAmt")
                                strDepDt = objTDSAct.Tables(2).Rows(0)("DepDt")
                            End If
                            'For Fetching DepInterest Rates and DepCurrencyID
                            strMthdLcl = .FnFetchROI(strUnqID, strBrIDDA, strPrdIDDA, strAcctIDDA)
                            ' Same rule as in the modify path: a failed call or no rows leaves the
                            ' deposit rate at "0.00".
                            If strMthdLcl(0) = -1 Then
                                objTmpRateDS = objTDll.FnXMLToDS(strMthdLcl(1), "")
                                If objTmpRateDS.Tables.Count > 0 Then
                                    tblMST.Rows(0)("DepInterestRate") = objTmpRateDS.Tables(0).Rows(0)("ROI")
                                Else
                                    tblMST.Rows(0)("DepInterestRate") = "0.00"
                                End If
                            Else
                                tblMST.Rows(0)("DepInterestRate") = "0.00"
                            End If

                            If objTDSAct.Tables.Contains("Table1") Then
                                ' Builds the same "|"-joined charge list on top of the posted
                                ' ChargeId value.
                                For intCount = 0 To objTDSAct.Tables(1).Rows.Count - 1
                                    If objTDSAct.Tables(1).Rows.Count - 1 = intCount Or objTDSAct.Tables(1).Rows.Count() = 1 Then
                                        LONtAcctCharges.Rows(0)("ChargeId") += objTDSAct.Tables(1).Rows(intCount).Item(0)
                                    Else
                                        LONtAcctCharges.Rows(0)("ChargeId") += objTDSAct.Tables(1).Rows(intCount).Item(0) + "|"
                                    End If
                                Next
                                'Repeater Table
                                LONtAcctCharges.TableName = "LON_tAcctCharges"
                                CUStCusMst = New DataTable
                                CUStCusMst = objTDSAct.Tables(2).Copy
                                CUStCusMst.TableName = "CUS_tCusMst"
                                LONaddlDt.Columns.Add("LODGrid_GrdXml", Type.GetType("System.String"))
                                row = LONaddlDt.NewRow()
                                LONaddlDt.Rows.Add(row)
                                LONaddlGrd = objTDSAct.Tables(3).Copy
                                LONaddlGrd.Columns.Add("DepInterestRate", Type.GetType("System.String"))
                                LONaddlGrd.Rows(0)("DepInterestRate") = tblMST.Rows(0)("DepInterestRate")
                                objTDSGrd.Tables.Add(LONaddlGrd)
                                objTDSGrd.Tables(0).TableName = "ITEMDET"
                                objTDSGrd.DataSetName = "NewDataSet"
                                LONaddlDt.Rows(0)("LODGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(objTDSGrd)
                                LONaddlDt.TableName = "TBLCONTROL"
                                tblGRD.Rows(0)("HDU_PK_ID") = ""
                                tblGRD.TableName = "TBLCONTROLDEF"
                            Else
                                LONtAcctCharges.TableName = "LON_tAcctCharges"
                                CUStCusMst = New DataTable
                                CUStCusMst = objTDSAct.Tables(1).Copy
                                CUStCusMst.TableName = "CUS_tCusMst"
                                LONaddlDt.Columns.Add("LODGrid_GrdXml", Type.GetType("System.String"))
                                row = LONaddlDt.NewRow()
                                LONaddlDt.Rows.Add(row)
                                LONaddlGrd = objTDSAct.Tables(2).Copy
                                LONaddlGrd.Columns.Add("DepInterestRate", Type.GetType("System.String"))
                                LONaddlGrd.Rows(0)("DepInterestRate") = tblMST.Rows(0)("DepInterestRate")
                                objTDSGrd.Tables.Add(LONaddlGrd)
                                objTDSGrd.Tables(0).TableName = "ITEMDET"
                                objTDSGrd.DataSetName = "NewDataSet"
                                LONaddlDt.Rows(0)("LODGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(objTDSGrd)
                                LONaddlDt.TableName = "TBLCONTROL"
                                tblGRD.Rows(0)("HDU_PK_ID") = ""
                                tblGRD.TableName = "TBLCONTROLDEF"
                            End If
                            strAccparam = objparam.FnGetActIntParam(strUnqID, strBrID, _
                                                            strPrdID, strAcctID)
                            LONaddlDt.Columns.Add("IntParam", Type.GetType("System.String"))
                            LONaddlDt.Columns.Add("ROI", Type.GetType("System.String"))
                            LONaddlDt.TableName = "TBLCONTROL"
                            '' finding the netROI
                            LONaddlDt.Rows(0)("IntParam") = strAccparam(1)
                            strMthdLcl = .FnGetLODIntDev(strUnqID, strPrdID)

                            If strMthdLcl(0) = -1 Then
                                objTmpDS1 = objTDll.FnXMLToDS(strMthdLcl(1), "")
                                If objTmpDS1.Tables.Count > 0 Then
                                    ' On this path the deviation overwrites dblLODIntDev,
                                    ' replacing the sanction amount stored earlier.
                                    dblLODIntDev = objTmpDS1.Tables(0).Rows(0)("LODIntDev")
                                    If ds.Tables("TBLCONTROL").Rows(0)("LODGrid_GrdXml") <> "" Then
                                        objTmpDS2 = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("LODGrid_GrdXml"), "")
                                        If objTmpDS2.Tables.Count > 0 Then
                                            dblDepRate = objTmpDS2.Tables(0).Rows(0)("DepInterestRate")
                                        Else
                                            dblDepRate = "0.00"
                                        End If
                                    Else
                                        dblDepRate = "0.00"
                                    End If

                                    ' For example, a deviation of 0.5 and a deposit rate of 6.0
                                    ' give 6.5, which triggers the net rate lookup.
                                    dblNetROI = dblLODIntDev + dblDepRate
                                    If dblNetROI > 0 Then

                                        strTmpNETROI = .FnGetNETROI(strUnqID, strPrdID, strSancDt, dblNetROI, ds.Tables("LON_tInstEnt").Rows(0)("IntVariance"), ds.Tables("LON_tInstEnt").Rows(0)("IntVarRate"), ds.Tables("LON_tInstEnt").Rows(0)("SplRateID"))

                                        If strTmpNETROI(0) = -1 Then
                                            objTDSROI = objTDll.FnXMLToDS(strTmpNETROI(1), "")
                                            If objTDSROI.Tables.Count > 0 Then
                                                LONaddlDt.Rows(0)("ROI") = objTDll.FnXMLInAttrFrmt(objTDSROI)
                                            Else
                                                ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                                            End If
                                        Else
                                            ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                                        End If
                                    Else
                                        ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                                    End If
                                Else
                                    ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                                End If
                            Else
                                ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                            End If


                            ' The view path uses FuncViewAddDetail, with the same
                            ' customer-or-account choice as the modify path.
                            If objTDSLcl.Tables(0).Rows(0)("AcctLevelAdd") = "N" Then
                                strMehod = objAdds.FuncViewAddDetail(strUnqID, objTDSLcl.Tables(0).Rows(0)("CusID"), "CUS", "")
                            Else
                                'To fetch the Account Level Adds coz AddLevel = 'A'
                                strMehod = objAdds.FuncViewAddDetail(strUnqID, strScrMVal, "LON", "")
                            End If
                            If strMehod(0) = "-1" Then
                                objTmpDS = New DataSet
                                objTmpDS = objTDll.FnXMLToDS(strMehod(1), "")
                                SAMtAddDetl = New DataTable
                                SAMtAddDetl.Columns.Add("ADDRESS", Type.GetType("System.String"))
                                row = SAMtAddDetl.NewRow()
                                SAMtAddDetl.Rows.Add(row)
                                SAMtAddDetl.Rows(0)("ADDRESS") = objTDll.FnXMLInAttrFrmt(objTmpDS)
                                SAMtAddDetl.TableName = "SAM_tAddDetl"
                                LONaddlDt.Columns.Add("AddressHdn", Type.GetType("System.String"))
                                LONaddlDt.Rows(0)("AddressHdn") = objTDll.FnXMLInAttrFrmt(objTmpDS)
                            End If

                            ' Same eight-table reply as the modify path. No new account number is
                            ' generated in view mode.
                            ds = New DataSet
                            ds.Tables.Add(LONtInstEnt)
                            ds.Tables.Add(LONaddlDt)
                            ds.Tables.Add(tblGRD)
                            ds.Tables.Add(SAMtAddDetl)
                            ds.Tables.Add(CUStCusMst)
                            ds.Tables.Add(LONtAcctCharges)
                            ds.Tables.Add(SAMtLienRefDet)
                            ds.Tables.Add(DEPtDepAcctMst)
                            ds.DataSetName = "DETAIL"

                            'Convert the data to XML String
                            strMehod(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                        Else
                            ' The account fetch failed. Message P019 is appended, the status is
                            ' forced to "0", and the still-unreplaced request ds is echoed back.
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, _
                                                           "P019", "Process", _
                                                             objTDll.FNReadResource("P019", strlang, "MSG"), "")
                            'Return error
                            strMehod(0) = "0"
                            strMehod(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        End If
                    End If
                End If

                ' Only "-1" maps to success. "6", "0", any other code, and the unset status left
                ' by other operations all yield "0".
                If strMehod(0) = "-1" Then
                    strArray(0) = "-1"
                Else
                    strArray(0) = "0"
                End If
                ' The payload passes through unchanged. It is Nothing when the operation code
                ' matched no branch.
                strArray(1) = strMehod(1)

            End With
            ' Only the first two elements of the three-element array are ever set.
            Return strArray

        Catch exp As Exception
            ' A bare Throw rethrows the exception with its original stack trace; the Finally block
            ' still runs first.
            Throw
        Finally

            'Dispose the variables
            objTmpDS = Nothing
            ' These lines only drop the references. No Dispose is called on the datasets.
            objTmpRateDS = Nothing
            objTmpDS2 = Nothing
            objTmpDS1 = Nothing
            objTLODDS = Nothing
            objTDSROI = Nothing
            objTDSLcl = Nothing
            objTDSAct = Nothing
            objTDSGrd = Nothing
        End Try

    End Function
#End Region 'FnFetchLODDetl 

#End Region

End Class
