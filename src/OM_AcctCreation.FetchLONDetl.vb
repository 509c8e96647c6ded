' Builds the screen data for a loan account fetch and returns a two-element result: index 0 is
' "-1" on success or "0" otherwise, and index 1 is the screen XML. The request XML is parsed into
' ds and its tables are copied as defaults. Control then branches first on the screen ID (LS11,
' LS14 and LS15 against all others) and then on the operation code N, M or V. For N and M,
' objUnAuth.FnFetchFrmUnAuth is tried first, and its XML is returned when it yields a record.
' Otherwise the account is read through FnLONSelAcctMst and enriched with interest parameters,
' rate, appraiser fee, item-detail grid XML and address XML. Each successful branch rebuilds ds as
' a DETAIL set from the working tables and serializes it together with the accumulated strErrMsg.
Imports System.IO.StringWriter
Imports System.Xml

Imports System
Imports System.Configuration
Imports System.Web

Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDataAccess
Imports WELNONOFRW.CryptoGrapher
Imports WELNONOFRW.TTLog
Imports WELNONOGEN

Imports BS_OD
Imports WELNONO.OM_Common
Imports WELNONO.DAL_Common
Imports WELNONO.DAL_Loans
Imports DAL_DML
Imports System.Web.HttpContext


Partial Public Class OM_AcctCreation

    ''' <summary>
    ''' strUnqID is handed on to the account, code-generation, rate, fee and address calls. strXml
    ''' is parsed into ds and is also given to FnChkRtnDS when objUnAuth returns a record. The
    ''' outcome also depends on values read from the object rather than declared here, among them
    ''' strScrID, strOPRTN, strMnuID, strPurpose, ds and strErrMsg.
    ''' </summary>
    Private Function FnFetchLONDetl(ByVal strUnqID As String, ByVal strXml As String) As String()

        ' Holds the status and XML pair of whichever call ran last: index 0 is the status text
        ' tested against "-1" and index 1 is the XML. Each call's returned array replaces this one
        ' when it is assigned.
        Dim strOPRMSG() As String = New String(2) {}
        ' Returned pair; only elements 0 and 1 are filled.
        Dim strRet() As String = New String(2) {}
       
        ' Holds the rate lookup's reply in the same shape: index 0 is the status and index 1 is
        ' XML that may hold rate rows.
        Dim strLibror() As String = New String(2) {}

        ' Holds the account XML from FnLONSelAcctMst as a separate set. dsDtl is later overwritten
        ' with address data, but the address choice still needs AcctLevelAdd and CusID from this
        ' set's first table.
        Dim ds_Filtr As DataSet = New DataSet

        Dim dsDtl As DataSet = New DataSet
        Dim dsAppr As DataSet
        ' Wraps the item-detail table. One table is added per call and renamed ITEMDET before it
        ' is turned into grid XML.
        Dim dsret1 As DataSet = New DataSet

        Dim drNew As DataRow

        ' The sanctioned amount and the tenure in months both come from the fetched account row,
        ' and both the fee and the rate calls reuse them.
        Dim dblSanctionedAmt As Double

        Dim intTenureMonths, i As Integer
        

        Try
            '  -------------------- Declarations --------------------
            Dim dt_Risk As DataTable = New DataTable("LON_tInstEnt")
            Dim dt_Control As DataTable = New DataTable("TBLCONTROL")
            Dim dt_ControlDEF As DataTable = New DataTable("TBLCONTROLDEF")
            Dim dt_tSamAddDetl As DataTable = New DataTable("SAM_tAddDetl")
            Dim dt_tCusMst As DataTable = New DataTable("CUS_tCusMst")
            Dim dt_tJLDetl As DataTable = New DataTable("LON_tJLDetl")
            Dim dt_tJlRate As DataTable = New DataTable("LON_tJLRate")
            Dim dt_tAcctCharges As DataTable = New DataTable("LON_tAcctCharges")

            ' Parsed from strPurpose(1). Its first row's AutoGenPurp is what FuncGenCode receives
            ' when a new account ID is generated.
            Dim ds_PurposeCode As DataSet = New DataSet
            ' --------------------- Create Data Access Object ------------------
            Dim DAL_AcctCreation As DAL_AcctCreation = objDAL
            ' ------------------- Copy schema from Entity xml get strSanctionDate -------------------
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
            ' The language is read before any branch because the P009, V002 and P019 messages are
            ' all looked up in it.
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' The screen key joins branch, product and account with "|". For example, BrID 001,
            ' PrdID GL1 and AcctID 42 give "001|GL1|42". The N and M paths rebuild it the same
            ' way, and the "LON" address lookup uses it as its key.
            strScrMVal = ds.Tables("LON_tInstEnt").Rows(0)("BrID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("PrdID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
            Dim strSancDate As String
            Dim dr As DataRow

            ' A missing SanctionAmt is set to "0" in the request row before the copies below. That
            ' way the copied LON_tInstEnt, and any error reply built from ds, both carry a value.
            If ds.Tables("LON_tInstEnt").Rows(0).IsNull("SanctionAmt") = True Then

                ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt") = "0"
            End If
            ' Each request table is copied so it is detached from ds and can later be added to a
            ' new DataSet. These copies stand in for any table the fetched data does not replace,
            ' such as LON_tJLDetl, LON_tJLRate and TBLCONTROLDEF. All eight tables must exist in
            ' the request for the copies to succeed.
            dt_Risk = ds.Tables("LON_tInstEnt").Copy
            dt_tSamAddDetl = ds.Tables("SAM_tAddDetl").Copy
            dt_Control = ds.Tables("TBLCONTROL").Copy
            dt_ControlDEF = ds.Tables("TBLCONTROLDEF").Copy
            dt_tCusMst = ds.Tables("CUS_tCusMst").Copy
            dt_tJLDetl = ds.Tables("LON_tJLDetl").Copy
            dt_tJlRate = ds.Tables("LON_tJLRate").Copy
            dt_tAcctCharges = ds.Tables("LON_tAcctCharges").Copy
            ' The sanction date and the keys come from the request, not from the fetched account.
            ' The rate and interest-parameter calls below keep using these values even after the
            ' fetched row replaces dt_Risk.
            strSancDate = ds.Tables("LON_tInstEnt").Rows(0)("SanctionDt")
            strBrID = ds.Tables("LON_tInstEnt").Rows(0)("BrID")
            strPrdID = ds.Tables("LON_tInstEnt").Rows(0)("PrdID")
            strAcctID = ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
            strOprBrID = ds.Tables("LON_tInstEnt").Rows(0)("OprBrID")

            ' Screens LS11, LS14 and LS15 have their own N, M and V handling, which adds a
            ' NewAccountID column to TBLCONTROL for N and M. Every other screen falls through to
            ' the combined M/N path or the V path further down.
            If strScrID = "LS11" Or strScrID = "LS14" Or strScrID = "LS15" Then
                
                ' For a new account, a record returned by objUnAuth.FnFetchFrmUnAuth for this key
                ' takes precedence over the master record.
                If strOPRTN = "N" Then
                    Me.strScrMVal = strBrID + "|" + strPrdID + "|" + strAcctID
                    ' The lookup key is the same BrID|PrdID|AcctID string, and OprBrID from the
                    ' request is passed along with it.
                    strOPRMSG = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    ' Status "-1" means a record came back: FnChkRtnDS checks it against the
                    ' request XML before it is reparsed.
                    If strOPRMSG(0) = "-1" Then
                        Dim ds_Fetch As DataSet = New DataSet
                        ' FnChkRtnDS replaces strOPRMSG, so from here on the status and XML are
                        ' its result. That XML is then parsed into ds_Fetch using XMLSchema.
                        strOPRMSG = FnChkRtnDS(objTDll.FnXMLToDS(strOPRMSG(1), ""), strXml, "")
                        objXMLMsg.FuncGetXMLString(strOPRMSG(1), ColnEntVar, ds_Fetch, strErrMsg, XMLSchema)
                        ' LON_tJLRate must be removed before the request's copy is added, because
                        ' a DataSet rejects a second table with the same name. As a result, the
                        ' reply carries the request's rate table rather than the returned one.
                        ds_Fetch.Tables.Remove("LON_tJLRate")
                        ds_Fetch.Tables.Add(dt_tJlRate)
                        ' ds_Fetch is serialized as the reply. None of the fee, rate or address
                        ' steps run on this path.
                        strOPRMSG(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds_Fetch, strErrMsg)
                    ElseIf strOPRMSG(0) = "6" Then
                        ' Status "6" produces only the P009 process message, with the unchanged
                        ' request ds as the screen data.
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P009", "Process", objTDll.FNReadResource("P009", strlang, "MSG"), "")
                        strOPRMSG(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    Else
                        ' Otherwise the account is read from the master with this operation and
                        ' screen. If that read fails here, no message is added and the call's own
                        ' status and XML are returned.
                        strOPRMSG = DAL_AcctCreation.FnLONSelAcctMst(strUnqID, strOPRTN, strScrID, strBrID, strPrdID, strAcctID, "", Nothing)
                        If strOPRMSG(0) = "-1" Then
                            ' ds_Filtr and dsDtl are parsed from the same XML; ds_Filtr survives
                            ' the later reuse of dsDtl.
                            ds_Filtr = objTDll.FnXMLToDS(strOPRMSG(1), "")
                        End If
                        '---------- Valid Operation ---------'
                        If strOPRMSG(0) = "-1" Then
                            ' The fetched first table becomes the new LON_tInstEnt with an added
                            ' empty DBrID column, so it needs at least one row.
                            dsDtl = objTDll.FnXMLToDS(strOPRMSG(1), "")
                            dt_Risk = New DataTable
                            dt_Risk = dsDtl.Tables(0).Copy()
                            dt_Risk.Columns.Add("DBrID", Type.GetType("System.String"))
                            dt_Risk.Rows(0).Item("DBrID") = ""
                            dt_Risk.TableName = "LON_tInstEnt"

                            ' For a new account the dates are reset: value, processing and
                            ' sanction dates take the business date evBusnsDt, and opening and
                            ' expiry are blanked. The rate lookup still uses strSancDate from the
                            ' request.
                            dt_Risk.Rows(0).Item("ValueDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                            dt_Risk.Rows(0).Item("ProcessingDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                            dt_Risk.Rows(0).Item("SanctionDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                            dt_Risk.Rows(0).Item("OpeningDt") = ""
                            dt_Risk.Rows(0).Item("ExpiryDt") = ""

                            ' Tenure and amount are read here, before dsDtl is replaced with
                            ' address data further down.
                            intTenureMonths = dsDtl.Tables(0).Rows(0).Item("TenureMonths")
                            dblSanctionedAmt = dsDtl.Tables(0).Rows(0).Item("SanctionAmt")

                            ' If a table named Table1 is present, the account XML came with
                            ' unnamed tables, so charges, customer and item details are read by
                            ' position: 1, 2 and 3. Otherwise they are looked up by name, and the
                            ' charges stay as copied from the request.
                            If dsDtl.Tables.Contains("Table1") Then

                                ' Appends the first column of each row to ChargeId in the
                                ' request's first charges row, with "|" after every row but the
                                ' last. For example, rows C1, C2 and C3 append "C1|C2|C3". The
                                ' text is added to whatever ChargeId already held, and a table
                                ' with no rows adds nothing.
                                For i = 0 To dsDtl.Tables(1).Rows.Count - 1

                                    If dsDtl.Tables(1).Rows.Count - 1 = i Or dsDtl.Tables(1).Rows.Count = 1 Then

                                        dr = dt_tAcctCharges.Rows(0)
                                        dr("ChargeId") += dsDtl.Tables(1).Rows(i)(0)


                                    Else
                                        dr = dt_tAcctCharges.Rows(0)
                                        dr("ChargeId") += dsDtl.Tables(1).Rows(i)(0) + "|"

                                    End If

                                Next i
                                dt_tAcctCharges.TableName = "LON_tAcctCharges"

                                dt_tCusMst = New DataTable
                                ' The customer table at position 2 replaces the request's
                                ' CUS_tCusMst.
                                dt_tCusMst = dsDtl.Tables(2).Copy()
                                dt_tCusMst.TableName = "CUS_tCusMst"

                                dt_Control = New DataTable

                                ' TBLCONTROL is rebuilt with a single row instead of reusing the
                                ' request's copy, so only the columns added in this method reach
                                ' the reply.
                                dt_Control.Columns.Add("JLDetlGrid_GrdXml", Type.GetType("System.String"))
                                dt_Control.Columns.Add("NewAccountID", Type.GetType("System.String"))
                                drNew = dt_Control.NewRow()
                                dt_Control.Rows.Add(drNew)
                                ' A new account ID is generated from the AutoGenPurp of
                                ' strPurpose(1), which is parsed inline here.
                                dt_Control.Rows(0)("NewAccountID") = FuncGenCode(strUnqID, objTDll.FnXMLToDS(strPurpose(1), "").Tables(0).Rows(0)("AutoGenPurp"), strBrID)

                                Dim dt As New DataTable
                                ' A collateral ID from FuncGenCode with "COLT" is written into the
                                ' first item row before that table is copied, so the grid XML
                                ' carries it. The item table needs at least one row.
                                dsDtl.Tables(3).Rows(0)("Coll_ID") = FuncGenCode(strUnqID, "COLT", strBrID)
                                dt = dsDtl.Tables(3).Copy()
                                dsret1.Tables.Add(dt)
                                dsret1.Tables(0).TableName = "ITEMDET"
                                dsret1.DataSetName = "NewDataSet"
                                ' The item rows, renamed ITEMDET, are stored as attribute-format
                                ' XML in JLDetlGrid_GrdXml.
                                dt_Control.Rows(0)("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsret1)

                                dt_Control.TableName = "TBLCONTROL"

                                ' Only this positional new-account path adds BusnsDate to
                                ' TBLCONTROL.
                                dt_Control.Columns.Add("BusnsDate", Type.GetType("System.String"))
                                dt_Control.Rows(0)("BusnsDate") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                                ' HDU_PK_ID is cleared on the request's copy of TBLCONTROLDEF,
                                ' which must have a row 0.
                                dt_ControlDEF.Rows(0)("HDU_PK_ID") = ""
                                dt_ControlDEF.TableName = "TBLCONTROLDEF"

                            Else

                                dt_tAcctCharges.TableName = "LON_tAcctCharges"

                                dt_tCusMst = New DataTable
                                ' In the named shape, the customer table is found by name, and the
                                ' account ID is generated from ds_PurposeCode rather than inline.
                                dt_tCusMst = dsDtl.Tables("CUS_tCusMst").Copy()
                                ds_PurposeCode = objTDll.FnXMLToDS(strPurpose(1), "")
                                dt_Control = New DataTable
                                dt_Control.Columns.Add("JLDetlGrid_GrdXml", Type.GetType("System.String"))
                                dt_Control.Columns.Add("NewAccountID", Type.GetType("System.String"))
                                drNew = dt_Control.NewRow()
                                dt_Control.Rows.Add(drNew)
                                dt_Control.Rows(0)("NewAccountID") = FuncGenCode(strUnqID, ds_PurposeCode.Tables(0).Rows(0)("AutoGenPurp"), strBrID)
                                Dim dtnew1 As New DataTable
                                ' If the account XML has no LON_tJLDetl table, JLDetlGrid_GrdXml
                                ' stays null and no collateral ID is generated. When the table is
                                ' present, strcollid keeps the generated ID.
                                If dsDtl.Tables.Contains("LON_tJLDetl") Then
                                    strcollid = FuncGenCode(strUnqID, "COLT", strBrID)
                                    dsDtl.Tables("LON_tJLDetl").Rows(0)("Coll_ID") = strcollid
                                    dtnew1 = dsDtl.Tables("LON_tJLDetl").Copy()
                                    dsret1.Tables.Add(dtnew1)
                                    dsret1.Tables(0).TableName = "ITEMDET"
                                    dsret1.DataSetName = "NewDataSet"

                                    dt_Control.Rows(0)("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsret1)
                                End If
                                dt_Control.TableName = "TBLCONTROL"

                                dt_ControlDEF.Rows(0)("HDU_PK_ID") = ""
                                dt_ControlDEF.TableName = "TBLCONTROLDEF"
                            End If

                            ' Interest parameters are fetched with the request's branch, product
                            ' and account.
                            strAccparam = objparam.FnGetActIntParam(strUnqID, strBrID, strPrdID, strAcctID)

                            ' These columns are added after either table shape has been built, so
                            ' IntParam, ROI and AppraiserFee exist in both shapes.
                            dt_Control.Columns.Add("IntParam", Type.GetType("System.String"))
                            dt_Control.Columns.Add("ROI", Type.GetType("System.String"))
                            dt_Control.Columns.Add("AppraiserFee", Type.GetType("System.String"))

                            dt_Control.TableName = "TBLCONTROL"

                            ' IntParam takes strAccparam(1) whatever status FnGetActIntParam
                            ' returned.
                            dt_Control.Rows(0)("IntParam") = strAccparam(1)
                            ' The appraiser fee comes from FnAppraiserFeeCalc, using the product
                            ' and the fetched sanctioned amount.
                            dt_Control.Rows(0)("AppraiserFee") = FnAppraiserFeeCalc(strUnqID, strPrdID, "1", dblSanctionedAmt)

                            ' The rate comes from FnGetROI using the request's sanction date and
                            ' the fetched tenure in months and days, amount, IntVariance,
                            ' IntVarRate and SplRateID. dsDtl must still hold the account data at
                            ' this point.
                            strLibror = ObjIntParam.FnGetROI(strUnqID, strPrdID, strSancDate, "0", intTenureMonths, dsDtl.Tables(0).Rows(0).Item("TenureDays"), dblSanctionedAmt, dsDtl.Tables(0).Rows(0).Item("IntVariance"), dsDtl.Tables(0).Rows(0).Item("IntVarRate"), dsDtl.Tables(0).Rows(0).Item("SplRateID"))

                            ' ROI holds the rate XML only when the status equals -1 and the XML
                            ' parses to at least one table. In every other case it is "0.00".
                            If strLibror(0) = -1 Then
                                dsAppr = objTDll.FnXMLToDS(strLibror(1), "")
                                If dsAppr.Tables.Count > 0 Then
                                    dt_Control.Rows(0)("ROI") = objTDll.FnXMLInAttrFrmt(dsAppr)
                                Else
                                    dt_Control.Rows(0)("ROI") = "0.00"
                                End If
                            Else
                                dt_Control.Rows(0)("ROI") = "0.00"

                            End If

                            ' An AcctLevelAdd of "N" reads the address by the customer's CusID
                            ' under "CUS". Any other value reads it by the screen key under "LON".
                            If ds_Filtr.Tables(0).Rows(0)("AcctLevelAdd") = "N" Then
                                strOPRMSG = objAdds.FuncFetchAddDetail(strUnqID, ds_Filtr.Tables(0).Rows(0)("CusID"), "CUS", "")
                            Else
                                strOPRMSG = objAdds.FuncFetchAddDetail(strUnqID, strScrMVal, "LON", "")

                            End If

                            ' On success, the address XML goes into both SAM_tAddDetl.Address and
                            ' a new AddressHdn column. On failure, the request's SAM_tAddDetl copy
                            ' is kept and TBLCONTROL has no AddressHdn column. dsDtl is reused
                            ' here, which is why the account values were read earlier.
                            If strOPRMSG(0) = "-1" Then

                                dsDtl = New DataSet
                                dsDtl = objTDll.FnXMLToDS(strOPRMSG(1), "")
                                dt_tSamAddDetl = New DataTable()

                                dt_tSamAddDetl.Columns.Add("Address", Type.GetType("System.String"))
                                drNew = dt_tSamAddDetl.NewRow()
                                dt_tSamAddDetl.Rows.Add(drNew)
                                dt_tSamAddDetl.Rows(0)("Address") = objTDll.FnXMLInAttrFrmt(dsDtl)

                                dt_Control.Columns.Add("AddressHdn", Type.GetType("System.String"))
                                dt_Control.Rows(0)("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsDtl)

                                dt_tSamAddDetl.TableName = "SAM_tAddDetl"
                            End If

                            '----------- Setting result string ------------------'

                            ds = New DataSet
                            ' The reply is rebuilt from the working tables in this order under the
                            ' name DETAIL. Each table is either a copy or newly built, so none
                            ' still belongs to another DataSet when it is added.
                            ds.Tables.Add(dt_Risk)
                            ds.Tables.Add(dt_Control)
                            ds.Tables.Add(dt_ControlDEF)
                            ds.Tables.Add(dt_tSamAddDetl)
                            ds.Tables.Add(dt_tCusMst)
                            ds.Tables.Add(dt_tJLDetl)
                            ds.Tables.Add(dt_tJlRate)
                            ds.Tables.Add(dt_tAcctCharges)
                            ds.DataSetName = "DETAIL"

                            ' strErrMsg, holding any messages appended so far, is serialized
                            ' together with the data.
                            strOPRMSG(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                        End If
                    End If
                ElseIf strOPRTN = "M" Then
                    ' The modify operation follows the same objUnAuth, P009 and master-fetch steps
                    ' as N.
                    Me.strScrMVal = strBrID + "|" + strPrdID + "|" + strAcctID
                    strOPRMSG = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                    If strOPRMSG(0) = "-1" Then
                        Dim ds_Fetch As DataSet = New DataSet
                        strOPRMSG = FnChkRtnDS(objTDll.FnXMLToDS(strOPRMSG(1), ""), strXml, "")
                        objXMLMsg.FuncGetXMLString(strOPRMSG(1), ColnEntVar, ds_Fetch, strErrMsg, XMLSchema)
                        ds_Fetch.Tables.Remove("LON_tJLRate")
                        ds_Fetch.Tables.Add(dt_tJlRate)
                        strOPRMSG(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds_Fetch, strErrMsg)

                    ElseIf strOPRMSG(0) = "6" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P009", "Process", objTDll.FNReadResource("P009", strlang, "MSG"), "")
                        strOPRMSG(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                    Else
                        strOPRMSG = DAL_AcctCreation.FnLONSelAcctMst(strUnqID, strOPRTN, strScrID, strBrID, strPrdID, strAcctID, "", Nothing)
                        If strOPRMSG(0) = "-1" Then
                            ds_Filtr = objTDll.FnXMLToDS(strOPRMSG(1), "")

                        Else
                            ' On a failed fetch, the V002 validation message is built from the
                            ' AcctID caption in _ScrXmlCaption and returned with the request ds.
                            ' The status stays as FnLONSelAcctMst gave it, so the final result is
                            ' "0".
                            Me.StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, "LON_tInstEnt", "AcctID")
                            Me.strret1 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, objTDll.FNReadResource("V002", strlang, "MSG"))
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V002", "Validation", strret1, "")
                            strOPRMSG(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                        End If

                        '---------- Valid Operation ---------'
                        If strOPRMSG(0) = "-1" Then

                            ' Unlike N, the dates keep their stored values here.
                            dsDtl = objTDll.FnXMLToDS(strOPRMSG(1), "")
                            dt_Risk = New DataTable
                            dt_Risk = dsDtl.Tables(0).Copy()
                            dt_Risk.Columns.Add("DBrID", Type.GetType("System.String"))
                            dt_Risk.Rows(0).Item("DBrID") = ""
                            dt_Risk.TableName = "LON_tInstEnt"
                            Dim stracctId As String
                            stracctId = dt_Risk.Rows(0).Item("AcctID")
                            ' The modify screen shows OldAcctID in the account field. The loaded
                            ' AcctID is kept in stracctId and goes out as NewAccountID.
                            dt_Risk.Rows(0).Item("AcctID") = dt_Risk.Rows(0).Item("OldAcctID")
                            intTenureMonths = dsDtl.Tables(0).Rows(0).Item("TenureMonths")
                            dblSanctionedAmt = dsDtl.Tables(0).Rows(0).Item("SanctionAmt")

                            ' This uses the same positional or named split as the N path, but no
                            ' new account ID or collateral ID is generated.
                            If dsDtl.Tables.Contains("Table1") Then

                                For i = 0 To dsDtl.Tables(1).Rows.Count - 1

                                    If dsDtl.Tables(1).Rows.Count - 1 = i Or dsDtl.Tables(1).Rows.Count = 1 Then

                                        dr = dt_tAcctCharges.Rows(0)
                                        dr("ChargeId") += dsDtl.Tables(1).Rows(i)(0)


                                    Else
                                        dr = dt_tAcctCharges.Rows(0)
                                        dr("ChargeId") += dsDtl.Tables(1).Rows(i)(0) + "|"

                                    End If

                                Next i
                                dt_tAcctCharges.TableName = "LON_tAcctCharges"

                                dt_tCusMst = New DataTable
                                dt_tCusMst = dsDtl.Tables(2).Copy()
                                dt_tCusMst.TableName = "CUS_tCusMst"

                                ' TBLCONTROL is again rebuilt from scratch; the item rows go out
                                ' with their stored Coll_ID.
                                dt_Control = New DataTable

                                dt_Control.Columns.Add("JLDetlGrid_GrdXml", Type.GetType("System.String"))
                                drNew = dt_Control.NewRow()
                                dt_Control.Rows.Add(drNew)
                                Dim dt1 As New DataTable
                                dt1 = dsDtl.Tables(3).Copy
                                dsret1.Tables.Add(dt1)
                                dsret1.Tables(0).TableName = "ITEMDET"
                                dsret1.DataSetName = "NewDataSet"
                                dt_Control.Rows(0)("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsret1)
                                ' In the positional path, NewAccountID is added after the row
                                ' exists, and takes the account ID as in the named path.
                                dt_Control.Columns.Add("NewAccountID", Type.GetType("System.String"))
                                dt_Control.Rows(0)("NewAccountID") = stracctId

                                dt_Control.TableName = "TBLCONTROL"
                                dt_ControlDEF.Rows(0)("HDU_PK_ID") = ""
                                dt_ControlDEF.TableName = "TBLCONTROLDEF"
                            Else

                                dt_tAcctCharges.TableName = "LON_tAcctCharges"

                                dt_tCusMst = New DataTable
                                dt_tCusMst = dsDtl.Tables("CUS_tCusMst").Copy()

                                dt_Control = New DataTable
                                dt_Control.Columns.Add("JLDetlGrid_GrdXml", Type.GetType("System.String"))
                                dt_Control.Columns.Add("NewAccountID", Type.GetType("System.String"))
                                drNew = dt_Control.NewRow()
                                dt_Control.Rows.Add(drNew)
                                dt_Control.Rows(0)("NewAccountID") = stracctId
                                Dim dtnew2 As New DataTable
                                ' If LON_tJLDetl is absent, JLDetlGrid_GrdXml stays null while
                                ' NewAccountID is still set.
                                If dsDtl.Tables.Contains("LON_tJLDetl") Then
                                    dtnew2 = dsDtl.Tables("LON_tJLDetl").Copy
                                    dsret1.Tables.Add(dtnew2)
                                    dsret1.Tables(0).TableName = "ITEMDET"
                                    dsret1.DataSetName = "NewDataSet"

                                    dt_Control.Rows(0)("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsret1)
                                End If
                                dt_Control.TableName = "TBLCONTROL"
                                dt_ControlDEF.Rows(0)("HDU_PK_ID") = ""
                                dt_ControlDEF.TableName = "TBLCONTROLDEF"
                                

                            End If

                            ' Interest parameters, fee and rate are computed as in the N path,
                            ' with the same FnGetROI inputs drawn from the fetched row.
                            strAccparam = objparam.FnGetActIntParam(strUnqID, strBrID, strPrdID, strAcctID)
                            dt_Control.Columns.Add("IntParam", Type.GetType("System.String"))
                            dt_Control.Columns.Add("ROI", Type.GetType("System.String"))
                            dt_Control.Columns.Add("AppraiserFee", Type.GetType("System.String"))

                            dt_Control.TableName = "TBLCONTROL"

                            dt_Control.Rows(0)("IntParam") = strAccparam(1)
                            dt_Control.Rows(0)("AppraiserFee") = FnAppraiserFeeCalc(strUnqID, strPrdID, "1", dblSanctionedAmt)
                            strLibror = ObjIntParam.FnGetROI(strUnqID, strPrdID, strSancDate, "0", intTenureMonths, dsDtl.Tables(0).Rows(0).Item("TenureDays"), dblSanctionedAmt, dsDtl.Tables(0).Rows(0).Item("IntVariance"), dsDtl.Tables(0).Rows(0).Item("IntVarRate"), dsDtl.Tables(0).Rows(0).Item("SplRateID"))

                            If strLibror(0) = -1 Then
                                dsAppr = objTDll.FnXMLToDS(strLibror(1), "")

                                If dsAppr.Tables.Count > 0 Then
                                    dt_Control.Rows(0)("ROI") = objTDll.FnXMLInAttrFrmt(dsAppr)

                                Else
                                    dt_Control.Rows(0)("ROI") = "0.00"
                                End If
                            Else
                                dt_Control.Rows(0)("ROI") = "0.00"

                            End If

                            ' The address source is chosen as in N, again from ds_Filtr, because
                            ' dsDtl is overwritten just below.
                            If ds_Filtr.Tables(0).Rows(0)("AcctLevelAdd") = "N" Then
                                strOPRMSG = objAdds.FuncFetchAddDetail(strUnqID, ds_Filtr.Tables(0).Rows(0)("CusID"), "CUS", "")
                                
                            Else
                                strOPRMSG = objAdds.FuncFetchAddDetail(strUnqID, strScrMVal, "LON", "")

                            End If

                            If strOPRMSG(0) = "-1" Then
                                dsDtl = New DataSet
                                dsDtl = objTDll.FnXMLToDS(strOPRMSG(1), "")

                                dt_tSamAddDetl = New DataTable()
                                dt_tSamAddDetl.Columns.Add("Address", Type.GetType("System.String"))
                                drNew = dt_tSamAddDetl.NewRow()
                                dt_tSamAddDetl.Rows.Add(drNew)
                                dt_tSamAddDetl.Rows(0)("Address") = objTDll.FnXMLInAttrFrmt(dsDtl)

                                dt_Control.Columns.Add("AddressHdn", Type.GetType("System.String"))
                                dt_Control.Rows(0)("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsDtl)


                                dt_tSamAddDetl.TableName = "SAM_tAddDetl"
                            End If

                            '----------- Setting result string------------------'
                            ds = New DataSet
                            ' The reply carries the same eight tables, in the same order, as the N
                            ' path.
                            ds.Tables.Add(dt_Risk)
                            ds.Tables.Add(dt_Control)
                            ds.Tables.Add(dt_ControlDEF)
                            ds.Tables.Add(dt_tSamAddDetl)
                            ds.Tables.Add(dt_tCusMst)
                            ds.Tables.Add(dt_tJLDetl)
                            ds.Tables.Add(dt_tJlRate)
                            ds.Tables.Add(dt_tAcctCharges)
                            ds.DataSetName = "DETAIL"

                            strOPRMSG(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        End If
                    End If

                ElseIf strOPRTN = "V" Then
                
                    ' View reads straight from the master without the objUnAuth check, so a record
                    ' that only objUnAuth holds is not shown.
                    strOPRMSG = DAL_AcctCreation.FnLONSelAcctMst(strUnqID, strOPRTN, strScrID, strBrID, strPrdID, strAcctID, "", Nothing)
                    If strOPRMSG(0) = "-1" Then
                        ds_Filtr = objTDll.FnXMLToDS(strOPRMSG(1), "")
                    End If

                    '---------- Valid Operation ---------'
                    If strOPRMSG(0) = "-1" Then
                        ' In view, no dates are reset and TBLCONTROL gets no NewAccountID column.
                        dsDtl = objTDll.FnXMLToDS(strOPRMSG(1), "")
                        dt_Risk = New DataTable
                        dt_Risk = dsDtl.Tables(0).Copy()
                        dt_Risk.Columns.Add("DBrID", Type.GetType("System.String"))
                        dt_Risk.Rows(0).Item("DBrID") = ""
                        dt_Risk.TableName = "LON_tInstEnt"

                        intTenureMonths = dsDtl.Tables(0).Rows(0).Item("TenureMonths")
                        dblSanctionedAmt = dsDtl.Tables(0).Rows(0).Item("SanctionAmt")

                        ' The positional and named shapes are handled as above, without generating
                        ' any IDs.
                        If dsDtl.Tables.Contains("Table1") Then

                            For i = 0 To dsDtl.Tables(1).Rows.Count - 1

                                If dsDtl.Tables(1).Rows.Count - 1 = i Or dsDtl.Tables(1).Rows.Count = 1 Then

                                    dr = dt_tAcctCharges.Rows(0)
                                    dr("ChargeId") += dsDtl.Tables(1).Rows(i)(0)


                                Else
                                    dr = dt_tAcctCharges.Rows(0)
                                    dr("ChargeId") += dsDtl.Tables(1).Rows(i)(0) + "|"

                                End If

                            Next i
                            dt_tAcctCharges.TableName = "LON_tAcctCharges"

                            dt_tCusMst = New DataTable
                            dt_tCusMst = dsDtl.Tables(2).Copy()
                            dt_tCusMst.TableName = "CUS_tCusMst"

                            dt_Control = New DataTable

                            dt_Control.Columns.Add("JLDetlGrid_GrdXml", Type.GetType("System.String"))
                            drNew = dt_Control.NewRow()
                            dt_Control.Rows.Add(drNew)

                            Dim dt_AssetDetails As New DataTable
                            dt_AssetDetails = dsDtl.Tables(3).Copy()
                            dsret1.Tables.Add(dt_AssetDetails)
                            dsret1.Tables(0).TableName = "ITEMDET"
                            dsret1.DataSetName = "NewDataSet"
                            dt_Control.Rows(0)("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsret1)
                            dt_Control.TableName = "TBLCONTROL"
                            dt_ControlDEF.Rows(0)("HDU_PK_ID") = ""
                            dt_ControlDEF.TableName = "TBLCONTROLDEF"
                        Else
                            dt_tAcctCharges.TableName = "LON_tAcctCharges"

                            dt_tCusMst = New DataTable
                            dt_tCusMst = dsDtl.Tables("CUS_tCusMst").Copy()

                            dt_Control = New DataTable
                            dt_Control.Columns.Add("JLDetlGrid_GrdXml", Type.GetType("System.String"))
                            drNew = dt_Control.NewRow()
                            dt_Control.Rows.Add(drNew)

                            Dim dt_JLDetails As New DataTable
                            If dsDtl.Tables.Contains("LON_tJLDetl") Then
                                dt_JLDetails = dsDtl.Tables("LON_tJLDetl").Copy()
                                dsret1.Tables.Add(dt_JLDetails)
                                dsret1.Tables(0).TableName = "ITEMDET"
                                dsret1.DataSetName = "NewDataSet"
                                dt_Control.Rows(0)("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsret1)
                            End If
                            dt_Control.TableName = "TBLCONTROL"
                            dt_ControlDEF.Rows(0)("HDU_PK_ID") = ""
                            dt_ControlDEF.TableName = "TBLCONTROLDEF"

                        End If

                        strAccparam = objparam.FnGetActIntParam(strUnqID, strBrID, strPrdID, strAcctID)
                        dt_Control.Columns.Add("IntParam", Type.GetType("System.String"))
                        dt_Control.Columns.Add("ROI", Type.GetType("System.String"))
                        dt_Control.Columns.Add("AppraiserFee", Type.GetType("System.String"))

                        dt_Control.TableName = "TBLCONTROL"

                        dt_Control.Rows(0)("IntParam") = strAccparam(1)
                        dt_Control.Rows(0)("AppraiserFee") = FnAppraiserFeeCalc(strUnqID, strPrdID, "1", dblSanctionedAmt)
                        ' View takes the account's rate from FnGetAcctROI by account key and
                        ' sanction date, instead of computing one from tenure and amount.
                        strLibror = ObjIntParam.FnGetAcctROI(strUnqID, strBrID, strPrdID, strAcctID, strSancDate)

                        If strLibror(0) = -1 Then

                            dsAppr = objTDll.FnXMLToDS(strLibror(1), "")

                            If dsAppr.Tables.Count > 0 Then
                                dt_Control.Rows(0)("ROI") = objTDll.FnXMLInAttrFrmt(dsAppr)
                            Else
                                dt_Control.Rows(0)("ROI") = "0.00"
                            End If
                        Else
                            dt_Control.Rows(0)("ROI") = "0.00"
                        End If

                        If ds_Filtr.Tables(0).Rows(0)("AcctLevelAdd") = "N" Then

                            ' View reads the address with FuncViewAddDetail rather than
                            ' FuncFetchAddDetail; the CUS or LON choice is the same.
                            strOPRMSG = objAdds.FuncViewAddDetail(strUnqID, ds_Filtr.Tables(0).Rows(0)("CusID"), "CUS", "")

                        Else
                            strOPRMSG = objAdds.FuncViewAddDetail(strUnqID, strScrMVal, "LON", "")
                        End If

                        If strOPRMSG(0) = "-1" Then
                            dsDtl = New DataSet
                            dsDtl = objTDll.FnXMLToDS(strOPRMSG(1), "")

                            dt_tSamAddDetl = New DataTable()
                            dt_tSamAddDetl.Columns.Add("Address", Type.GetType("System.String"))
                            drNew = dt_tSamAddDetl.NewRow()
                            dt_tSamAddDetl.Rows.Add(drNew)
                            dt_tSamAddDetl.Rows(0)("Address") = objTDll.FnXMLInAttrFrmt(dsDtl)

                            dt_Control.Columns.Add("AddressHdn", Type.GetType("System.String"))
                            dt_Control.Rows(0)("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsDtl)

                            dt_tSamAddDetl.TableName = "SAM_tAddDetl"
                        End If

                        '----------- Setting result string ------------------'
                        ds = New DataSet
                        ' View replies leave out LON_tJLRate, so DETAIL holds seven tables.
                        ds.Tables.Add(dt_Risk)
                        ds.Tables.Add(dt_Control)
                        ds.Tables.Add(dt_ControlDEF)
                        ds.Tables.Add(dt_tSamAddDetl)
                        ds.Tables.Add(dt_tCusMst)
                        ds.Tables.Add(dt_tJLDetl)
                        ds.Tables.Add(dt_tAcctCharges)
                        ds.DataSetName = "DETAIL"

                        strOPRMSG(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                    Else
                        ' A failed view fetch returns P019 with the request ds.
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P019", "Process", objTDll.FNReadResource("P019", strlang, "MSG"), "") ' Invalid Account Number
                        ' Setting the status to 0 makes the final check map it to "0", whatever
                        ' FnLONSelAcctMst returned.
                        strOPRMSG(0) = 0
                        strOPRMSG(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                    End If
                End If
            
            ElseIf strOPRTN = "M" Or strOPRTN = "N" Then
                ' On other screens M and N share one path. strPurpose(1) is parsed for both
                ' operations before any fetch, although only N uses it.
                Me.strScrMVal = strBrID + "|" + strPrdID + "|" + strAcctID
                strOPRMSG = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                ds_PurposeCode = objTDll.FnXMLToDS(strPurpose(1), "")
                ' objUnAuth results are handled as on the LS11 screens: a returned record gets its
                ' rate table swapped, and "6" gives P009.
                If strOPRMSG(0) = "-1" Then
                    Dim ds_Fetch As DataSet = New DataSet
                    strOPRMSG = FnChkRtnDS(objTDll.FnXMLToDS(strOPRMSG(1), ""), strXml, "")
                    objXMLMsg.FuncGetXMLString(strOPRMSG(1), ColnEntVar, ds_Fetch, strErrMsg, XMLSchema)
                    ds_Fetch.Tables.Remove("LON_tJLRate")
                    ds_Fetch.Tables.Add(dt_tJlRate)
                    strOPRMSG(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds_Fetch, strErrMsg)
                ElseIf strOPRMSG(0) = "6" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P009", "Process", objTDll.FNReadResource("P009", strlang, "MSG"), "")
                    strOPRMSG(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                Else
                    ' FnLONSelAcctMst receives the actual operation, M or N.
                    strOPRMSG = DAL_AcctCreation.FnLONSelAcctMst(strUnqID, strOPRTN, strScrID, strBrID, strPrdID, strAcctID, "", Nothing)
                    If strOPRMSG(0) = "-1" Then
                        ds_Filtr = objTDll.FnXMLToDS(strOPRMSG(1), "")

                    Else
                        Me.StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, "LON_tInstEnt", "AcctID")
                        Me.strret1 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, objTDll.FNReadResource("V002", strlang, "MSG"))
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V002", "Validation", strret1, "")
                        strOPRMSG(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                    End If

                    '---------- Valid Operation ---------'
                    If strOPRMSG(0) = "-1" Then
                        ' On this path TBLCONTROL never gets a NewAccountID column, and the dates
                        ' are left alone until the N block below.
                        dsDtl = objTDll.FnXMLToDS(strOPRMSG(1), "")
                        dt_Risk = New DataTable
                        dt_Risk = dsDtl.Tables(0).Copy()
                        dt_Risk.Columns.Add("DBrID", Type.GetType("System.String"))
                        dt_Risk.Rows(0).Item("DBrID") = ""
                        dt_Risk.TableName = "LON_tInstEnt"

                        intTenureMonths = dsDtl.Tables(0).Rows(0).Item("TenureMonths")
                        dblSanctionedAmt = dsDtl.Tables(0).Rows(0).Item("SanctionAmt")

                        ' The positional and named shapes are handled as in view, with no
                        ' collateral ID generated.
                        If dsDtl.Tables.Contains("Table1") Then

                            For i = 0 To dsDtl.Tables(1).Rows.Count - 1

                                If dsDtl.Tables(1).Rows.Count - 1 = i Or dsDtl.Tables(1).Rows.Count = 1 Then

                                    dr = dt_tAcctCharges.Rows(0)
                                    dr("ChargeId") += dsDtl.Tables(1).Rows(i)(0)


                                Else
                                    dr = dt_tAcctCharges.Rows(0)
                                    dr("ChargeId") += dsDtl.Tables(1).Rows(i)(0) + "|"

                                End If

                            Next i
                            dt_tAcctCharges.TableName = "LON_tAcctCharges"

                            dt_tCusMst = New DataTable
                            ' In the positional shape, the customer table is again taken from
                            ' position 2.
                            dt_tCusMst = dsDtl.Tables(2).Copy()
                            dt_tCusMst.TableName = "CUS_tCusMst"

                            dt_Control = New DataTable

                            dt_Control.Columns.Add("JLDetlGrid_GrdXml", Type.GetType("System.String"))
                            drNew = dt_Control.NewRow()
                            dt_Control.Rows.Add(drNew)

                            Dim dt_AssetDetails As New DataTable
                            dt_AssetDetails = dsDtl.Tables(3).Copy()
                            dsret1.Tables.Add(dt_AssetDetails)
                            dsret1.Tables(0).TableName = "ITEMDET"
                            dsret1.DataSetName = "NewDataSet"
                            dt_Control.Rows(0)("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsret1)
                            dt_Control.TableName = "TBLCONTROL"
                            dt_ControlDEF.Rows(0)("HDU_PK_ID") = ""
                            dt_ControlDEF.TableName = "TBLCONTROLDEF"

                        Else
                            dt_tAcctCharges.TableName = "LON_tAcctCharges"

                            dt_tCusMst = New DataTable
                            dt_tCusMst = dsDtl.Tables("CUS_tCusMst").Copy()

                            dt_Control = New DataTable
                            dt_Control.Columns.Add("JLDetlGrid_GrdXml", Type.GetType("System.String"))
                            drNew = dt_Control.NewRow()
                            dt_Control.Rows.Add(drNew)

                            Dim dt_JLDetails As New DataTable
                            If dsDtl.Tables.Contains("LON_tJLDetl") Then
                                dt_JLDetails = dsDtl.Tables("LON_tJLDetl").Copy()
                                dsret1.Tables.Add(dt_JLDetails)
                                dsret1.Tables(0).TableName = "ITEMDET"
                                dsret1.DataSetName = "NewDataSet"
                                dt_Control.Rows(0)("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsret1)
                            End If
                            dt_Control.TableName = "TBLCONTROL"
                            dt_ControlDEF.Rows(0)("HDU_PK_ID") = ""
                            dt_ControlDEF.TableName = "TBLCONTROLDEF"

                        End If

                        ' Interest parameters, fee and FnGetROI rate are computed as in the LS11
                        ' paths, from the request's sanction date and the fetched tenure and
                        ' amount.
                        strAccparam = objparam.FnGetActIntParam(strUnqID, strBrID, strPrdID, strAcctID)
                        dt_Control.Columns.Add("IntParam", Type.GetType("System.String"))
                        dt_Control.Columns.Add("ROI", Type.GetType("System.String"))
                        dt_Control.Columns.Add("AppraiserFee", Type.GetType("System.String"))

                        dt_Control.TableName = "TBLCONTROL"

                        dt_Control.Rows(0)("IntParam") = strAccparam(1)
                        dt_Control.Rows(0)("AppraiserFee") = FnAppraiserFeeCalc(strUnqID, strPrdID, "1", dblSanctionedAmt)
                        strLibror = ObjIntParam.FnGetROI(strUnqID, strPrdID, strSancDate, "0", intTenureMonths, dsDtl.Tables(0).Rows(0).Item("TenureDays"), dblSanctionedAmt, dsDtl.Tables(0).Rows(0).Item("IntVariance"), dsDtl.Tables(0).Rows(0).Item("IntVarRate"), dsDtl.Tables(0).Rows(0).Item("SplRateID"))

                        If strLibror(0) = -1 Then
                            dsAppr = objTDll.FnXMLToDS(strLibror(1), "")
                            If dsAppr.Tables.Count > 0 Then
                                dt_Control.Rows(0)("ROI") = objTDll.FnXMLInAttrFrmt(dsAppr)
                            Else
                                dt_Control.Rows(0)("ROI") = "0.00"
                            End If
                        Else
                            dt_Control.Rows(0)("ROI") = "0.00"

                        End If

                        ' The address comes from FuncFetchAddDetail, by CusID or by screen key
                        ' depending on AcctLevelAdd.
                        If ds_Filtr.Tables(0).Rows(0)("AcctLevelAdd") = "N" Then
                            strOPRMSG = objAdds.FuncFetchAddDetail(strUnqID, ds_Filtr.Tables(0).Rows(0)("CusID"), "CUS", "")
                        Else
                            strOPRMSG = objAdds.FuncFetchAddDetail(strUnqID, strScrMVal, "LON", "")
                        End If

                        If strOPRMSG(0) = "-1" Then

                            dsDtl = New DataSet
                            dsDtl = objTDll.FnXMLToDS(strOPRMSG(1), "")
                            dt_tSamAddDetl = New DataTable()

                            dt_tSamAddDetl.Columns.Add("Address", Type.GetType("System.String"))
                            drNew = dt_tSamAddDetl.NewRow()
                            dt_tSamAddDetl.Rows.Add(drNew)
                            dt_tSamAddDetl.Rows(0)("Address") = objTDll.FnXMLInAttrFrmt(dsDtl)

                            dt_Control.Columns.Add("AddressHdn", Type.GetType("System.String"))
                            dt_Control.Rows(0)("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsDtl)

                            dt_tSamAddDetl.TableName = "SAM_tAddDetl"
                        End If

                        '----------- Setting result string ------------------'

                        ds = New DataSet
                        ' The reply holds eight tables, including the request's LON_tJLRate.
                        ds.Tables.Add(dt_Risk)
                        ds.Tables.Add(dt_Control)
                        ds.Tables.Add(dt_ControlDEF)
                        ds.Tables.Add(dt_tSamAddDetl)
                        ds.Tables.Add(dt_tCusMst)
                        ds.Tables.Add(dt_tJLDetl)
                        ds.Tables.Add(dt_tJlRate)
                        ds.Tables.Add(dt_tAcctCharges)
                        ds.DataSetName = "DETAIL"
                        ' For N, the account row in the assembled set becomes a new account.
                        ' AcctID is replaced by a FuncGenCode result from AutoGenPurp,
                        ' AlterAcctID, OpeningDt and ExpiryDt are blanked, SanctionDt takes the
                        ' business date and LnAmt is zeroed. This runs after the rate and fee
                        ' calls, which used the request's sanction date and the fetched amount.
                        ' The fetched row must have these columns.
                        If strOPRTN = "N" Then
                            ds.Tables("LON_tInstEnt").Rows(0)("AcctID") = FuncGenCode(strUnqID, ds_PurposeCode.Tables(0).Rows(0)("AutoGenPurp"), strBrID)
                            ds.Tables("LON_tInstEnt").Rows(0)("AlterAcctID") = ""
                            ds.Tables("LON_tInstEnt").Rows(0)("SanctionDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                            ds.Tables("LON_tInstEnt").Rows(0)("OpeningDt") = ""
                            ds.Tables("LON_tInstEnt").Rows(0)("ExpiryDt") = ""
                            ds.Tables("LON_tInstEnt").Rows(0)("LnAmt") = 0

                        End If
                        ' Serializing after the N block puts the new-account values into the
                        ' reply; for M the stored values go out unchanged.
                        strOPRMSG(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                        
                    End If
                End If
            ElseIf strOPRTN = "V" Then
                ' View on other screens matches the LS11 view path: a master read with no
                ' objUnAuth check, the stored rate, and FuncViewAddDetail.
                strOPRMSG = DAL_AcctCreation.FnLONSelAcctMst(strUnqID, strOPRTN, strScrID, strBrID, strPrdID, strAcctID, "", Nothing)
                If strOPRMSG(0) = "-1" Then
                    ds_Filtr = objTDll.FnXMLToDS(strOPRMSG(1), "")
                End If

                '---------- Valid Operation ---------'
                If strOPRMSG(0) = "-1" Then
                    dsDtl = objTDll.FnXMLToDS(strOPRMSG(1), "")
                    dt_Risk = New DataTable
                    dt_Risk = dsDtl.Tables(0).Copy()
                    dt_Risk.Columns.Add("DBrID", Type.GetType("System.String"))
                    dt_Risk.Rows(0).Item("DBrID") = ""
                    dt_Risk.TableName = "LON_tInstEnt"

                    intTenureMonths = dsDtl.Tables(0).Rows(0).Item("TenureMonths")
                    dblSanctionedAmt = dsDtl.Tables(0).Rows(0).Item("SanctionAmt")

                    ' Charges, customer and item details are read by position when Table1 exists,
                    ' and by name otherwise.
                    If dsDtl.Tables.Contains("Table1") Then

                        For i = 0 To dsDtl.Tables(1).Rows.Count - 1

                            If dsDtl.Tables(1).Rows.Count - 1 = i Or dsDtl.Tables(1).Rows.Count = 1 Then

                                dr = dt_tAcctCharges.Rows(0)
                                dr("ChargeId") += dsDtl.Tables(1).Rows(i)(0)


                            Else
                                dr = dt_tAcctCharges.Rows(0)
                                dr("ChargeId") += dsDtl.Tables(1).Rows(i)(0) + "|"

                            End If

                        Next i
                        dt_tAcctCharges.TableName = "LON_tAcctCharges"

                        dt_tCusMst = New DataTable
                        dt_tCusMst = dsDtl.Tables(2).Copy()
                        dt_tCusMst.TableName = "CUS_tCusMst"

                        dt_Control = New DataTable

                        dt_Control.Columns.Add("JLDetlGrid_GrdXml", Type.GetType("System.String"))
                        drNew = dt_Control.NewRow()
                        dt_Control.Rows.Add(drNew)

                        Dim dt_AssetDetails As New DataTable
                        dt_AssetDetails = dsDtl.Tables(3).Copy()
                        dsret1.Tables.Add(dt_AssetDetails)
                        dsret1.Tables(0).TableName = "ITEMDET"
                        dsret1.DataSetName = "NewDataSet"
                        dt_Control.Rows(0)("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsret1)
                        dt_Control.TableName = "TBLCONTROL"
                        dt_ControlDEF.Rows(0)("HDU_PK_ID") = ""
                        dt_ControlDEF.TableName = "TBLCONTROLDEF"
                    Else
                        dt_tAcctCharges.TableName = "LON_tAcctCharges"

                        dt_tCusMst = New DataTable
                        dt_tCusMst = dsDtl.Tables("CUS_tCusMst").Copy()

                        dt_Control = New DataTable
                        dt_Control.Columns.Add("JLDetlGrid_GrdXml", Type.GetType("System.String"))
                        drNew = dt_Control.NewRow()
                        dt_Control.Rows.Add(drNew)

                        Dim dt_JLDetails As New DataTable
                        ' If LON_tJLDetl is absent, the grid XML column stays null.
                        If dsDtl.Tables.Contains("LON_tJLDetl") Then
                            dt_JLDetails = dsDtl.Tables("LON_tJLDetl").Copy()
                            dsret1.Tables.Add(dt_JLDetails)
                            dsret1.Tables(0).TableName = "ITEMDET"
                            dsret1.DataSetName = "NewDataSet"
                            dt_Control.Rows(0)("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsret1)
                        End If
                        dt_Control.TableName = "TBLCONTROL"
                        dt_ControlDEF.Rows(0)("HDU_PK_ID") = ""
                        dt_ControlDEF.TableName = "TBLCONTROLDEF"

                    End If

                    strAccparam = objparam.FnGetActIntParam(strUnqID, strBrID, strPrdID, strAcctID)
                    dt_Control.Columns.Add("IntParam", Type.GetType("System.String"))
                    dt_Control.Columns.Add("ROI", Type.GetType("System.String"))
                    dt_Control.Columns.Add("AppraiserFee", Type.GetType("System.String"))

                    dt_Control.TableName = "TBLCONTROL"

                    dt_Control.Rows(0)("IntParam") = strAccparam(1)
                    dt_Control.Rows(0)("AppraiserFee") = FnAppraiserFeeCalc(strUnqID, strPrdID, "1", dblSanctionedAmt)
                    ' The rate comes from FnGetAcctROI by account key and the request's sanction
                    ' date.
                    strLibror = ObjIntParam.FnGetAcctROI(strUnqID, strBrID, strPrdID, strAcctID, strSancDate)

                    If strLibror(0) = -1 Then

                        dsAppr = objTDll.FnXMLToDS(strLibror(1), "")

                        If dsAppr.Tables.Count > 0 Then
                            dt_Control.Rows(0)("ROI") = objTDll.FnXMLInAttrFrmt(dsAppr)
                        Else
                            dt_Control.Rows(0)("ROI") = "0.00"
                        End If
                    Else
                        dt_Control.Rows(0)("ROI") = "0.00"
                    End If

                    If ds_Filtr.Tables(0).Rows(0)("AcctLevelAdd") = "N" Then

                        ' AcctLevelAdd "N" again selects the customer address, and any other value
                        ' selects the account address.
                        strOPRMSG = objAdds.FuncViewAddDetail(strUnqID, ds_Filtr.Tables(0).Rows(0)("CusID"), "CUS", "")

                    Else
                        strOPRMSG = objAdds.FuncViewAddDetail(strUnqID, strScrMVal, "LON", "")
                    End If

                    If strOPRMSG(0) = "-1" Then
                        dsDtl = New DataSet
                        dsDtl = objTDll.FnXMLToDS(strOPRMSG(1), "")

                        dt_tSamAddDetl = New DataTable()
                        dt_tSamAddDetl.Columns.Add("Address", Type.GetType("System.String"))
                        drNew = dt_tSamAddDetl.NewRow()
                        dt_tSamAddDetl.Rows.Add(drNew)
                        dt_tSamAddDetl.Rows(0)("Address") = objTDll.FnXMLInAttrFrmt(dsDtl)

                        dt_Control.Columns.Add("AddressHdn", Type.GetType("System.String"))
                        dt_Control.Rows(0)("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsDtl)

                        dt_tSamAddDetl.TableName = "SAM_tAddDetl"
                    End If

                    '----------- Setting result string ------------------'
                    ds = New DataSet
                    ds.Tables.Add(dt_Risk)
                    ds.Tables.Add(dt_Control)
                    ds.Tables.Add(dt_ControlDEF)
                    ds.Tables.Add(dt_tSamAddDetl)
                    ds.Tables.Add(dt_tCusMst)
                    ds.Tables.Add(dt_tJLDetl)
                    ' DETAIL holds seven tables here, without LON_tJLRate.
                    ds.Tables.Add(dt_tAcctCharges)
                    ds.DataSetName = "DETAIL"

                    strOPRMSG(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                Else
                    ' An unknown account returns P019 together with the request ds and status 0.
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P019", "Process", objTDll.FNReadResource("P019", strlang, "MSG"), "") ' Invalid Account Number
                    strOPRMSG(0) = 0
                    strOPRMSG(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                End If
            End If

            ' Only "-1" from the last status counts as success. For example, "6" from objUnAuth
            ' yields "0" with the P009 reply, and on the objUnAuth record path the status is the
            ' one FnChkRtnDS returned.
            If strOPRMSG(0) = "-1" Then
                strRet(0) = "-1"
            Else
                strRet(0) = "0"
            End If

            ' Index 1 holds whatever XML the branch produced: either the DETAIL data or the
            ' request ds with the appended messages.
            strRet(1) = strOPRMSG(1)


            Return strRet
        Catch ex As Exception
            ' Throw rethrows the same exception with its original stack trace.
            Throw
        Finally
            ' Finally also runs after the Return and drops the references to the working data
            ' sets. ds is not cleared and keeps the last set built.
            dsDtl = Nothing
            ds_Filtr = Nothing
            dsret1 = Nothing
            dsAppr = Nothing
        End Try
    End Function
End Class
