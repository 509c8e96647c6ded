' Serves a screen that batches cheques for a branch and cheque-date range: it loads matching
' cheques, saves selected ones for approval, approves and posts them, rejects them, or keeps
' drafts. Each public call first runs FnAssgnEvToStr, which parses the request XML into dsobj and
' the environment collection and sets the mode, user, key and connection fields the rest reads.
' FnFetchFrmDB, FnSetToDB and FnDeleteFrmDB then branch on the mode, open a connection keyed by
' strunqid, and close it in Finally, rolling back any open transaction. Replies are arrays holding
' a status, "-1" on the normal path, and the screen XML with messages.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Data.Common
Imports WELNONO.DAL_Loans.DAL_PDCBatch_CCC
Imports WELNONO.DAL_WELNONO
Imports WELNONO.BL_Loans.BL_PDCScreen_CCC
Imports System.Text


''' <summary>
''' Per-request state lives in the fields below. FnAssgnEvToStr fills them from the incoming XML at
''' the start of a public call, and later steps read them from here instead of taking parameters, so
''' each method works on whatever the last such call left on this instance.
''' </summary>
Public Class OM_PDCBatch_CCC

    'DTD AND XML
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Screen schema used by FuncGetXMLString when parsing requests and copied onto the business
    ''' and data layers before they run; it is set through the ScrXmlSchema property.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Screen XML rebuilt from the parsed dataset by FnAssgnEvToStr. Modes reparse it into ds, and
    ''' it is the payload written to the unauthorised and draft stores.
    ''' </summary>
    Private strscreenxml As String
    Private strconn As String 'To hold the DB connectionstring
    ''' <summary>
    ''' Also the key under which objDATxn keeps this call's connection and transaction, so create,
    ''' begin, commit, rollback and close must all use the same value.
    ''' </summary>
    Private strunqid As String                                                  'To hold the unique transaction ID
    ''' <summary>
    ''' Three slots (0 to 2), of which only 0 (status) and 1 (XML) are used. FnSetToDB returns this
    ''' array from its common tail, and some modes replace it with the array a callee returns.
    ''' </summary>
    Private StrRet(2) As String                                               'To hold the return string
    Private strdraft As String
    Private strstatus As String                                         'To hold the status of application approval
    ''' <summary>
    ''' Reused for the results of validation, data-layer and unauthorised-store calls in turn; in
    ''' several branches it is also the very array returned to the caller.
    ''' </summary>
    Private StrLclRet(2) As String      'To hold the returned string from the dataaccess layer
    Private StrLclBR(2) As String       'To hold the returned string from the BR dataaccess layer
    ''' <summary>
    ''' Operation tag read from evOprtnTag; it picks the Select Case branch in FnFetchFrmDB and
    ''' FnSetToDB and gates FnDeleteFrmDB.
    ''' </summary>
    Private strmode As String                                                   'To hold the Screen Mode
    Private strCrtdBy As String                 'To hold the User ID of the Creator of the record
    Private strDtTime As String                         'To hold the Date&Time of Creation of the record
    Private strScrChangXML As String     'String for holding the Field level changes as XML
    ''' <summary>
    ''' Record key joined with "|". FnAssgnEvToStr builds it from BrID, FromChqDt and ToChqDt, so
    ''' values "B1", "F" and "T" give "B1|F|T"; FnSetToDB extends it with product, account and total
    ''' amount.
    ''' </summary>
    Private strScrMVal As String                                    'To hold the Value of the Maker ID or Primary Key
    Private strScrID As String                                                                      'To hold the Screen ID
    Private strUsrID As String                                                                      'To hold the User ID
    Private strKyFlds As String                                      'To hold the Value of the secondary key fields
    ''' <summary>
    ''' Taken from HDU_PK_ID in TBLCONTROLDEF; it selects the unauthorised, history or draft record
    ''' to load, and the draft to update or delete.
    ''' </summary>
    Private strPKID As String                                          'To hold the Primary Key field of the table, to be used as Label for comments
    Private strTblName As String                                                'Holds the name of the table used
    Private strid As String
    Private strMsgID As String
    Private strlinkid As String
    ''' <summary>
    ''' Branch from evBrId, passed with strScrMVal to the unauthorised-store calls and to
    ''' FnInsertDraft.
    ''' </summary>
    Private stropbrid As String
    Private strdispfld As String = ""
    Private strtxnflag As String
    Private strMnuID As String  'To hold the Menu GUID
    Private strxml As String 'To hold the xml 
    Private strxml2 As String 'To hold the xml 
    Private strlogtime As String 'To hold the login time
    'Getting Ent var. info
    Private colnEntVar() As Collection
    ''' <summary>
    ''' Copy of ds without TBLCONTROLDEF and TBLOMTASK, serialised as the payload for branch-rule
    ''' checks and the data layer.
    ''' </summary>
    Private dsnew As New DataSet 'To hold the Dataset contains latest changes
    ''' <summary>
    ''' Parsed request. FnAssgnEvToStr replaces it on each call through its ByRef parameter, and
    ''' most replies are built from it.
    ''' </summary>
    Private dsobj As New DataSet 'To hold The DOM object which holds DTD And XML
    ' Datasets for unauthorized and draft records
    Dim dsapp, dsby, dsdraft As New DataSet
    ''' <summary>
    ''' Screen dataset reparsed from strscreenxml inside the modes; FnCallFrmUIEvent and
    ''' FnRtnListItem also reuse it.
    ''' </summary>
    Private ds As New DataSet 'Dataset used for loading the screen From the DB.
    Private dsHis As New DataSet
    Private dssel As New DataSet
    Private dsun As New DataSet 'To hold the FnGetunauthorised data
    Private dt As New DataTable
    Private dsBr As New DataSet
    ''' <summary>
    ''' True from FuncBeginTransaction until the code commits or rolls back. Each Finally block
    ''' rolls back while it is still True, which covers every Exit Function, Return or exception
    ''' that leaves a transaction open.
    ''' </summary>
    Private TxnFlag As Boolean
    Private StrMsgParam As String

    Dim strerrmsg1 As String
    Dim strBrID As String

    Dim strPrdID As String
    Dim strAcctID As String
    Dim strmsgparam1 As String
    Dim strmsgparam2 As String
    Dim strerrmsgBR As String

    Dim objdal As New WELNONO.DAL_Loans.DAL_PDCBatch_CCC   'Data Acess Layer handles all deb ops
    Private objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage 'Component  that handles tthe XML msgs
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO 'System Component for Audit Tracking 
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN 'General component
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO 'General data access
    Private objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Connection and transaction manager; every call on it is keyed by strunqid.
    ''' </summary>
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config


    ''' <summary>
    ''' Business-layer validator; each mode copies ScrXmlSchema and ScrXmlCaption onto it before
    ''' FnRecValdtn runs.
    ''' </summary>
    Dim objbl As New WELNONO.BL_Loans.BL_PDCScreen_CCC
    ''' <summary>
    ''' Sequence generator behind FuncGenCode and FuncGenCodeChk.
    ''' </summary>
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private strLang As String
    ''' <summary>
    ''' Branch business-rule check; a "0" result stops NC, GC and A with the V007 message before any
    ''' transaction begins.
    ''' </summary>
    Dim objbr As New WELNONO.BRValidation.ClsBRValidation 'Branch Validation
    'for parentwise do access
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    '** Function to Fetch the record from the Ent based on the Primary Key XML
    'Input as string 
    'Returns array of values with first being status cd, 
    '2nd being error message in case of error or the requested data in case of successful retrieval
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        ' Modes: N validates a new record, M fetches eligible cheques, U, H and G load the
        ' pending, history or draft copy, and V lists processed bills; any other mode returns the
        ' array with both slots unset.
        Try
            Dim strFnRetvAry(2) As String
            Dim strMsgPrm As String

            ' Must run first: it parses XMLStr into dsobj and sets strmode, strunqid, strconn and
            ' the key fields used below.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' Opens the connection under strunqid; the Finally block closes it on every exit,
            ' including the early Returns.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' Empties the grid XML in the request copy, so replies built from dsobj carry no grid
            ' unless mode V refills it.
            dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
            strScrMVal = dsobj.Tables(strTblName).Rows(0).Item("BrID") + "|" + dsobj.Tables(strTblName).Rows(0).Item("FromChqDt") + "|" + dsobj.Tables(strTblName).Rows(0).Item("ToChqDt")

            Select Case strmode
                Case "N"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Status "-1" echoes the request with no new message, "1" adds V023 with
                    ' "Record" as its parameter, and any other status keeps the XML built below
                    ' from the validator's own message in StrLclRet(1).
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    strFnRetvAry = StrLclRet
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strFnRetvAry(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                    If StrLclRet(0) = "-1" Then
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        strFnRetvAry(0) = "-1"
                        strFnRetvAry(1) = XMLStr
                    ElseIf StrLclRet(0) = "1" Then
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        strMsgPrm = objxmlmsg.FnAssgnMsgParam("Record", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strMsgPrm, "")
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        strFnRetvAry(0) = "1"
                        strFnRetvAry(1) = XMLStr
                    End If
                Case "M"
                    ' Mode M reads the header from the first table of the screen XML, asks the
                    ' data layer for cheques matching branch, from and to branch, cheque-date
                    ' range and TBLCONTROL's Type, and on "-1" rebuilds TBLCONTROL with the cheque
                    ' list as grid XML.
                    Dim strbrcode, strFrmBrID, strToBrID, strFromChqDt, strToChqDt, strProcessDt, strType, strDetDesc As String
                    Dim dtblmst, dttable As DataTable
                    Dim dsreq, dsMst As DataSet
                    Dim intmst As Integer
                    Dim strInstrBrID, strBrDID As String

                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    strbrcode = ds.Tables(0).Rows(0).Item("BrID")
                    strFrmBrID = ds.Tables(0).Rows(0).Item("FrmBrID")
                    strToBrID = ds.Tables(0).Rows(0).Item("ToBrID")
                    strFromChqDt = ds.Tables(0).Rows(0).Item("FromChqDt")
                    strToChqDt = ds.Tables(0).Rows(0).Item("ToChqDt")
                    strProcessDt = ds.Tables(0).Rows(0).Item("ProcessDt")
                    strType = dsobj.Tables("TBLCONTROL").Rows(0).Item("Type")
                    StrLclRet = objdal.FnGetBatch(strunqid, strbrcode, strFrmBrID,
                    strToBrID, strFromChqDt, strToChqDt, strType)
                    If StrLclRet(0) = "-1" Then
                        dsreq = New DataSet
                        dsreq = objthedll.FnXMLToDS(StrLclRet(1), "")
                        ' Each cheque gets a new BRDID from the sequence for its own instrument
                        ' branch; FuncGenCodeChk then reconciles the sequence with that value,
                        ' while the row keeps the code FuncGenCode produced.
                        For intmst = 0 To dsreq.Tables("Table").Rows.Count - 1
                            strInstrBrID = dsreq.Tables(0).Rows(intmst).Item("BRID_BRS_tInstrAcctLink")
                            dsreq.Tables("Table").Rows(intmst).Item("BRDID") = FuncGenCode(strunqid, "BRDID", strInstrBrID)
                            strBrDID = FuncGenCodeChk(strunqid, dsreq.Tables("Table").Rows(intmst).Item("BRDID"), "BRDID", strInstrBrID)
                        Next intmst
                        dtblmst = New DataTable
                        dtblmst = New DataTable
                        ' DataGrid1 is added and filled before the header columns; columns added
                        ' after the row exists still appear on it, starting as DBNull until set.
                        dtblmst.Columns.Add("DataGrid1", Type.GetType("System.String"))
                        Dim dr As DataRow = dtblmst.NewRow
                        dtblmst.Rows.Add(dr)
                        dttable = New DataTable
                        dsMst = New DataSet
                        ' A DataTable can belong to only one DataSet, so dsreq's table is copied
                        ' rather than moved into dsMst.
                        dttable = dsreq.Tables(0).Copy()
                        dsMst.Tables.Add(dttable)
                        dsMst.Tables(0).TableName = "ITEMDET"
                        dsMst.DataSetName = "NewDataSet"
                        ' The grid holds the cheques as an ITEMDET table under a NewDataSet root,
                        ' stored as one string in DataGrid1.
                        dtblmst.Rows(0).Item("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsMst)
                        dtblmst.Columns.Add("BrID", Type.GetType("System.String"))
                        dtblmst.Columns.Add("FrmBrID", Type.GetType("System.String"))
                        dtblmst.Columns.Add("ToBrID", Type.GetType("System.String"))
                        dtblmst.Columns.Add("ProcessDt", Type.GetType("System.String"))
                        dtblmst.Columns.Add("FromChqDt", Type.GetType("System.String"))
                        dtblmst.Columns.Add("ToChqDt", Type.GetType("System.String"))
                        dtblmst.Columns.Add("BankName", Type.GetType("System.String"))
                        dtblmst.Rows(0).Item("BrID") = strbrcode
                        dtblmst.Rows(0).Item("FrmBrID") = strFrmBrID
                        dtblmst.Rows(0).Item("ToBrID") = strToBrID
                        dtblmst.Rows(0).Item("ProcessDt") = strProcessDt
                        dtblmst.Rows(0).Item("FromChqDt") = strFromChqDt
                        dtblmst.Rows(0).Item("ToChqDt") = strToChqDt
                        dtblmst.Rows(0).Item("BankName") = strDetDesc
                        dtblmst.TableName = "TBLCONTROL"
                        ' Swaps the control table so the reply carries the new grid and header
                        ' values.
                        ds.Tables.Remove("TBLCONTROL")
                        ds.Tables.Add(dtblmst)
                        ' Total comes from the first row of the second result table, and the
                        ' cheque count fills ToChequeNo, so three rows in Table give 3.
                        ds.Tables("BRS_tBillsReceivDet").Rows(0).Item("TotalChequeAmount") = dsreq.Tables("Table1").Rows(0).Item("Amount")
                        ds.Tables("BRS_tBillsReceivDet").Rows(0).Item("ToChequeNo") = dsreq.Tables("Table").Rows.Count
                    End If
                    ' Status "0" means no cheques matched; the reply carries V017 with status "1".
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' On "-1" the rebuilt ds is returned here, so the pending-record and entity
                    ' lookups below run only when FnGetBatch returns a status other than "-1" and
                    ' "0".
                    If StrLclRet(0) = "-1" Then
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' Looks up a pending record by menu, key and branch. "6" adds P009; any other
                    ' status except "0" means a stored copy exists; "0" goes on to the entity
                    ' tables.
                    strFnRetvAry = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                    If strFnRetvAry(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
                        strFnRetvAry(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ElseIf strFnRetvAry(0) <> "0" Then
                        'Record is present is UnAuth table
                        dsun = objthedll.FnXMLToDS(strFnRetvAry(1), "")
                        ' The pending record keeps the whole screen XML in its first cell, so it
                        ' is parsed a second time; if that yields no rows the method falls through
                        ' and returns the raw lookup result.
                        ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0), "")
                        If ds.Tables(0).Rows.Count > 0 Then
                            '1.Return the status
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                            '2.Convert the row data into strXML
                            strFnRetvAry(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return strFnRetvAry
                        End If

                    Else
                        'Record is not there in the unauth table, get it from the ent tables
                        Dim FnvRetAry() As String
                        ' Fngetdata receives the branch and then strPrdID and strAcctID, which
                        ' FnAssgnEvToStr filled from FromChqDt and ToChqDt. Status "1" means
                        ' nothing was found and gives V017.
                        FnvRetAry = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
                        dsreq = New DataSet
                        dttable = New DataTable
                        If FnvRetAry(0) <> "1" Then
                            dsreq = objthedll.FnXMLToDS(FnvRetAry(1), "")
                            ' The control-definition table is copied in so the reply keeps
                            ' HDU_PK_ID; the copy respects the one-DataSet-per-table rule.
                            dttable = dsobj.Tables("TBLCONTROLDEF").Copy()
                            dsreq.Tables.Add(dttable)
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                            strFnRetvAry(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsreq, StrErrMsg)
                            strFnRetvAry(0) = "-1"
                            Return strFnRetvAry
                        Else
                            strFnRetvAry(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                            strFnRetvAry(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return strFnRetvAry
                        End If
                    End If
                Case "U"
                    Dim strUnAuthAry() As String
                    ' U loads the pending copy by primary key. dsobj is replaced by the lookup
                    ' result, and its first cell holds the stored screen XML that becomes the
                    ' reply.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strUnAuthAry = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(strUnAuthAry(1), "")
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    strFnRetvAry(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    strFnRetvAry(0) = "-1"
                Case "V"
                    ' V lists bills for the branch, ToChqDt, product and account; status "0" means
                    ' none and gives P019 with status "1".
                    Dim arydata() As String
                    Dim strBrCode, strPrdCode, strAccCode, fm, strFrmDt, tm As String
                    Dim dta As New DataTable
                    ' This ds is local to the case and hides the class field ds, which keeps its
                    ' earlier contents.
                    Dim ds As New DataSet
                    Dim dsv1 As New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    Dim dsDel1 As New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema

                    strBrCode = dsobj.Tables("TBLCONTROL").Rows(0).Item("BrID")
                    fm = dsobj.Tables("TBLCONTROL").Rows(0).Item("ProcessDt")
                    strFrmDt = dsobj.Tables("TBLCONTROL").Rows(0).Item("FromChqDt")
                    tm = dsobj.Tables("TBLCONTROL").Rows(0).Item("ToChqDt")
                    strPrdCode = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId")
                    strAccCode = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctId")
                    arydata = objdal.FnBRS_sSelBillsView(strunqid, strBrCode, tm, strPrdCode, strAccCode)
                    If arydata(0) = "0" Then
                        strFnRetvAry(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        strFnRetvAry(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return strFnRetvAry
                    End If
                    dsHis = objthedll.FnXMLToDS(arydata(1), "")
                    ' Copied for the one-DataSet-per-table rule and renamed ITEMDET, the table
                    ' name the grid uses.
                    dta = dsHis.Tables(0).Copy()
                    ds.Tables.Add(dta)
                    ds.Tables(0).TableName = "ITEMDET"
                    ' The grid is filled only when the list has rows; otherwise DataGrid1 stays as
                    ' emptied at the start.
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ds.GetXml()
                        End If
                    End If
                    ' Total from the first row of Table1 and count from the listed rows, so four
                    ' bills give ToChequeNo 4.
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("TotalChequeAmount") = dsHis.Tables("Table1").Rows(0).Item("Amount")
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("ToChequeNo") = ds.Tables(0).Rows.Count
                    strFnRetvAry(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' The integer -1 is converted to the string "-1" on assignment into the String
                    ' array.
                    strFnRetvAry(0) = -1
                    Return strFnRetvAry
                Case "H"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' H loads history by primary key. Any status but "1" counts as found: the
                    ' first table is renamed SAM_tPDC and TBLCONTROLDEF is copied in so the reply
                    ' keeps the key; "1" gives P019.
                    Dim arydata() As String

                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    arydata = objdal.FnGetHist(strunqid, strPKID)
                    If arydata(0) <> "1" Then
                        dsHis = objthedll.FnXMLToDS(arydata(1), "")
                        dsHis.Tables(0).TableName = "SAM_tPDC"
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        strFnRetvAry(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        strFnRetvAry(0) = -1
                        Return strFnRetvAry
                    Else
                        strFnRetvAry(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        strFnRetvAry(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return strFnRetvAry
                    End If
                Case "G"
                    ' G restores a draft: the stored screen XML sits in the first cell of the
                    ' draft record, and HDU_PK_ID is written back so a later GF or GC acts on the
                    ' same draft.
                    Dim dsDraftData As DataSet
                    dsDraftData = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim ary() As String
                    ary = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(ary(1), "")
                    dsDraftData = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    dsDraftData.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    strFnRetvAry(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDraftData, StrErrMsg)
                    strFnRetvAry(0) = -1
            End Select
            ' Reached by N, U, G and the M paths that did not return early; the value is whatever
            ' the chosen case left in strFnRetvAry.
            Return strFnRetvAry
        Catch ex As Exception
            ' Rethrown unchanged; the Finally block still closes the connection.
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function


    '*** Fn_to inserts or updates the record into the table
    'returns -1 : In case of data access failure
    'returns 0 : In case of successful insertion or deletion
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Writes the batch according to strmode. NC and GC submit a new or drafted batch, MC saves
        ' the selected cheques, and A approves and posts. NF and GF save or update a draft, and R
        ' rejects. Any exception is rethrown to the caller.
        Try
            Dim strChkReqArr() As String
            Dim strFnRetvAry() As String
            Dim strDelArr() As String
            Dim DsChkReq As New DataSet
            Dim strBrCode, strprocessdt, strUpdXml As String
            Dim strReturnFlag As String = "-1"
            Dim strReadmsg As String
            Dim strMsgCd As String
            StrRet(0) = "-1"
            'Set Ent variables
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            'DB connection
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' Six-part key for this method, so values B1, F, T, P1, A1 and 500 give
            ' "B1|F|T|P1|A1|500"; the pending and draft records written below use it.
            strScrMVal = dsobj.Tables(strTblName).Rows(0).Item("BrID") + "|" + dsobj.Tables(strTblName).Rows(0).Item("FromChqDt") + "|" + dsobj.Tables(strTblName).Rows(0).Item("ToChqDt") + "|" + dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId") + "|" + dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctId") + "|" + dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("TotalChequeAmount")

            Select Case strmode
                Case "NC", "GC"
                    Dim strAllowOverride, strEnableOverride As String
                    strAllowOverride = "N"
                    strEnableOverride = "Y"
                    ' NC and GC validate the screen first, then check branch rules on the dataset
                    ' without TBLCONTROLDEF and TBLOMTASK; both checks run before any transaction
                    ' starts.
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)


                    dsnew = ds.Copy()
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    ' Branch-rule status "0" stops here with V007, whose parameters are the
                    ' ChequeDt caption and the six-month text; the reply status is that "0".
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang, False, "", "", "", "", "")
                    If StrLclBR(0) = "0" Then
                        strmsgparam1 = objxmlmsg.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = objxmlmsg.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        FnSetToDB = StrLclRet
                        Exit Function
                    End If
                    ' Validation status "-1" lets the save go ahead inside a ReadCommitted
                    ' transaction.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        ' FnChkApprv "0" saves the whole ds, marked last approved by "Auto", with
                        ' "Y", "N" and 1 and no pending record; otherwise dsnew is saved with "N",
                        ' "Y" and 0 and the screen is also queued in the unauthorised store.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        If StrRet(0) = "0" Then
                            dsnew = ds.Copy()
                            dsnew.Tables.Remove("TBLCONTROLDEF")
                            dsnew.Tables.Remove("TBLOMTASK")
                            strxml = objthedll.FnDSToXML(dsnew)
                            ' FnAssignToDS adds these as new columns, so the screen XML must not
                            ' already contain them or the add throws.
                            FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                            FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                            strUpdXml = objthedll.FnDSToXML(ds)
                            StrLclRet = objdal.FnInsertPDC(strunqid, strMnuID, strUpdXml, strDtTime, strUsrID, "Y", "N", 1, strmode, strLang, AllowOverride)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"), "")
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strReturnFlag = "0"
                            End If

                        Else
                            dsnew = ds.Copy()
                            dsnew.Tables.Remove("TBLCONTROLDEF")
                            dsnew.Tables.Remove("TBLOMTASK")
                            strxml = objthedll.FnDSToXML(dsnew)

                            strUpdXml = objthedll.FnDSToXML(dsnew)
                            StrLclRet = objdal.FnInsertPDC(strunqid, strMnuID, strUpdXml, strDtTime, strUsrID, strAllowOverride, strEnableOverride, 0, strmode, strLang, AllowOverride)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strReturnFlag = "0"
                            End If
                            ' With a parent menu: if the parent has no pending record ("0") one is
                            ' inserted with ParentXML, and when that insert returns "-1" this
                            ' screen's record is queued as well; if the parent already has one,
                            ' only this screen's record is queued.
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            strReturnFlag = "0"
                                        End If
                                    Else
                                        strReturnFlag = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        strReturnFlag = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    strReturnFlag = "0"
                                End If
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strReturnFlag = "0"
                            End If
                        End If

                        ' GC ends by deleting the draft it was opened from, found by HDU_PK_ID.
                        If strmode = "GC" Then
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                strReturnFlag = "0"
                            End If
                        End If

                        If strReturnFlag = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                    ElseIf StrLclRet(0) = "1" Then
                        StrMsgParam = "Record"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        strReadmsg = objxmlmsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strReadmsg, "")
                        StrLclRet(0) = "1"
                    Else
                        StrErrMsg = StrLclRet(1)
                    End If
                    ' NC and GC return StrLclRet, not StrRet, so the reply status is the last
                    ' validation or store result; Finally rolls back if a transaction is still
                    ' open.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    FnSetToDB = StrLclRet
                    Exit Function
                Case "MC"
                    Dim inti As Integer = 0
                    Dim exestrscreenxml As String
                    Dim strAllowOverride As String = "Y"
                    Dim ints, intmst As Integer
                    ' MC stores the selected cheques. The grid is unescaped for the data layer,
                    ' and the audit columns are added to ds only after strxml2 is taken, so
                    ' strxml2 does not carry them.
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    dsnew = ds.Copy()
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    ' The grid XML inside DataGrid1 was escaped when the dataset was serialised.
                    ' Turning "&lt;ITEMDET" back into "<ITEMDET" gives the data layer real markup.
                    ' Other entities such as &amp; are left as they are.
                    strxml2 = Replace(strxml2, "&gt;", ">")
                    strxml2 = Replace(strxml2, "&lt;", "<")
                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CRTDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                    exestrscreenxml = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    strprocessdt = ds.Tables(0).Rows(0).Item("BrID")
                    strscreenxml = objthedll.FnDSToXML(ds)

                    ' PDC_sChequedistinct checks the full grid before any transaction; "0" returns
                    ' its text from StrLclRet(1) as a process message with status "0".
                    StrLclRet = objdal.PDC_sChequedistinct(strunqid, strxml2)
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "", "Process", StrLclRet(1), "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        FnSetToDB = StrLclRet
                        Exit Function
                    End If
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    Dim dsmain, dspdc As DataSet
                    dsmain = New DataSet
                    dspdc = New DataSet
                    Dim dvew As DataView
                    dsmain = objthedll.FnXMLToDS(strscreenxml, "")
                    ' The grid string in DataGrid1 is parsed on its own to reach the cheque rows.
                    dspdc = objthedll.FnXMLToDS(dsmain.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"), "")
                    dvew = New DataView(dspdc.Tables(0))
                    ' The filter is set on the table's DefaultView and the loop reads that view,
                    ' so only rows with Chequesubmission 'Yes' are copied.
                    dvew.Table.DefaultView.RowFilter = "Chequesubmission='Yes'"
                    Dim dsdd As DataSet
                    dsdd = New DataSet
                    Dim dr As DataRow
                    ' dsdd grows by one cheque per pass, and each pass rewrites DataGrid1 with all
                    ' rows copied so far and writes the whole screen to the unauthorised store;
                    ' three ticked cheques give three writes, the last holding all three.
                    dsdd.Tables.Add("ITEMDET")
                    For ints = 0 To dvew.Table.DefaultView.Count - 1
                        dr = dsdd.Tables("ITEMDET").NewRow()
                        ' "ItemDet" finds the "ITEMDET" table because DataSet table lookup falls
                        ' back to a case-insensitive match.
                        dsdd.Tables("ItemDet").Rows.Add(dr)
                        For intmst = 0 To dvew.Table.Columns.Count - 1
                            FnAssignToDS1(dsdd, dvew.Table.Columns(intmst).ColumnName, dvew.Table.DefaultView(ints).Item(intmst), ints)
                        Next intmst
                        dsmain.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
                        dsmain.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsdd)
                        strscreenxml = objthedll.FnDSToXML(dsmain)

                        ' A lookup status other than "-1" leads to an insert, and "-1" to an
                        ' update of the pending record.
                        strChkReqArr = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If strChkReqArr(0) <> "-1" Then
                            'Unauth insert
                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        Else
                            StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, "", strscreenxml, strUsrID, strDtTime)
                        End If
                        ' Any write status other than "-1" ends with E001 and status "0"; the open
                        ' transaction is then rolled back by Finally.
                        If StrLclRet(0) <> "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                            StrLclRet(0) = "0"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            FnSetToDB = StrLclRet
                            Exit Function
                        End If
                    Next ints

                    ' FnUpdPDC gets strxml2, built from the whole grid before filtering, with "Y"
                    ' and 0; "0" rolls back and reports V007.
                    StrLclRet = objdal.FnUpdPDC(strMnuID, strunqid, strxml2, strDtTime, strUsrID, AllowOverride, strAllowOverride, inti, strmode, strLang)
                    If StrLclRet(0) = "0" Then
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        strmsgparam1 = objxmlmsg.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = objxmlmsg.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        FnSetToDB = StrLclRet
                        Exit Function

                    End If
                    ' After the commit P001 is added, and the common tail returns StrRet with the
                    ' "-1" set at the top.
                    objDATxn.FuncCommitTransaction(strunqid)
                    TxnFlag = False

                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                    StrLclRet(1) = StrErrMsg

                Case "A" 'Approve function
                    ' A approves the pending batch: audit columns name this user as creator and
                    ' approver, branch rules are checked on the unescaped dataset, then FnApprove
                    ' runs inside a transaction.
                    Dim dsupd As New DataSet
                    Dim dsnud As New DataSet
                    Dim strPayAcctId As String = "N"
                    Dim intAccept As Integer = 1
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CRTDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                    strBrCode = ds.Tables(0).Rows(0).Item("BrID")
                    dsnew = ds.Copy()
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    strxml2 = Replace(strxml2, "&gt;", ">")
                    strxml2 = Replace(strxml2, "&lt;", "<")

                    'Checks the Business Rules for Branch
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang, False, "", "", "", "", "")
                    If StrLclBR(0) = "0" Then
                        strmsgparam1 = objxmlmsg.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = objxmlmsg.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        FnSetToDB = StrLclRet
                        Exit Function
                    End If
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    ' Only FnApprove "1" can reach a commit. "2" to "5" map to P003, P009, P010
                    ' and P007 and other values to E014 with status "0"; none of these commits, so
                    ' Finally rolls back.
                    strFnRetvAry = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If strFnRetvAry(0) = "1" Then
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strUpdXml = objthedll.FnDSToXML(ds)
                        strUpdXml = Replace(strUpdXml, "&gt;", ">")
                        strUpdXml = Replace(strUpdXml, "&lt;", "<")
                        ' FnUpdate gets the whole unescaped dataset; "-1" goes on to FnUpdPDC with
                        ' "N" and 1 and to removal of the pending record.
                        StrLclRet = objdal.FnUpdate(strunqid, strBrCode, strUpdXml, strLang)

                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnUpdPDC(strMnuID, strunqid, strxml2, strDtTime, strUsrID, AllowOverride, strPayAcctId, intAccept, strmode, strLang)
                            strDelArr = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            ' Posting runs only when both the PDC update and the removal of the
                            ' unauthorised record return "-1". A posting that does not return "-1"
                            ' ends with P037, and the Finally block rolls back.
                            If StrLclRet(0) = "-1" And strDelArr(0) = "-1" Then
                                Dim objBRSEnty As New WELNONO.BRS_DAL.DAL_BillsEnty
                                Dim objSamEnty As New WELNONO.BRS_DAL.DAL_BillsEnty
                                Dim strBrID, strPrd, stracc, strFrmChqDt, strFdate, strtdate As String
                                ' Posting uses the logged-in branch from evBrId, ProcessDt,
                                ' ToChqDt and the request's own grid XML from dsobj.
                                strBrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                                strFdate = dsobj.Tables("TBLCONTROL").Rows(0).Item("ProcessDt")
                                strFrmChqDt = dsobj.Tables("TBLCONTROL").Rows(0).Item("FromChqDt")
                                strtdate = dsobj.Tables("TBLCONTROL").Rows(0).Item("ToChqDt")
                                strPrd = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId")
                                stracc = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctId")
                                XMLStr = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                                StrLclRet = objBRSEnty.FnPDC_sPosting(strunqid, strBrID, strFdate, strUsrID, strtdate, strMnuID, "", "", XMLStr)
                                If StrLclRet(0) <> "-1" Then
                                    StrLclRet(0) = "0"
                                    strerrmsg1 = objthedll.FNReadResource("P037", strLang, "MSG")
                                    strReadmsg = objxmlmsg.FnAssgnMsgParam((StrLclRet(1)).ToString(), strerrmsg1)
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strReadmsg, "")
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    FnSetToDB = StrLclRet
                                    Exit Function
                                End If
                                objDATxn.FuncCommitTransaction(strunqid)
                                TxnFlag = False

                            Else
                                objDATxn.FuncRollbackTransaction(strunqid)
                                TxnFlag = False
                                StrRet(0) = "0"
                            End If
                            ' P003 after a committed post; E014 when the update, PDC update or
                            ' removal did not return "-1".
                            If StrLclRet(0) = "-1" And strDelArr(0) = "-1" Then
                                strMsgCd = "P003"
                            Else
                                strMsgCd = "E014"
                            End If
                        ElseIf strFnRetvAry(0) = "2" Then
                            strMsgCd = "P003"
                        ElseIf strFnRetvAry(0) = "3" Then
                            strMsgCd = "P009"
                        ElseIf strFnRetvAry(0) = "4" Then
                            strMsgCd = "P010"
                        ElseIf strFnRetvAry(0) = "5" Then
                            strMsgCd = "P007"
                        Else
                            strMsgCd = "E014"
                            StrRet(0) = "0"
                        End If
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgCd, "PROCESS", objthedll.FNReadResource(strMsgCd, strLang, "MSG"), "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Else
                        ' FnApprove status not "1": E001 is read in en-US whatever strLang is, the
                        ' status is "0", and Finally rolls back.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", "en-US", "MSG"), "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If
                Case "NF"
                    ' NF stores the screen XML as a new draft under the six-part key. The draft
                    ' call's array becomes StrRet, so its status is what the tail returns; "-1"
                    ' commits with P005, otherwise Err001 and rollback.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "Err001", "validation", objthedll.FNReadResource("Err001", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                Case "GF"
                    ds = New DataSet
                    ' GF overwrites the draft found by HDU_PK_ID with the current screen XML; "-1"
                    ' commits with P005, otherwise E001 and rollback. StrRet takes the draft
                    ' call's array as in NF.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False

                    End If
                Case "R" 'Reject function
                    ' R rejects the pending record and sends the screen to FnUpdPDC with "R" and
                    ' 1. Whether it commits depends only on FnReject's status in StrLclRet.
                    Dim strAccept As String = "R"
                    Dim inti As Integer = 1
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strUpdXml = objthedll.FnDSToXML(ds)
                    strUpdXml = Replace(strUpdXml, "&gt;", ">")
                    strUpdXml = Replace(strUpdXml, "&lt;", "<")
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    objdal.FnUpdPDC(strMnuID, strunqid, strUpdXml, strDtTime, strUsrID, AllowOverride, strAccept, inti, strmode, strLang)
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrLclRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False

                        End If
                    Else
                        ' Rejection not done: status "0", and Finally rolls back the open
                        ' transaction.
                        StrRet(0) = "0"
                    End If
            End Select
            ' This is the common tail for MC, A, NF, GF and R. StrRet(1) gets the message XML.
            ' StrRet(0) keeps the "-1" set at the top unless the case reassigned StrRet, or A or
            ' R set it to "0" on failure.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            FnSetToDB = StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back any transaction an early exit or exception left open, then always closes
            ' the connection.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function


    ''' <summary>
    ''' Only mode D touches the database: it deletes by screen ID and the three-part key with "Y"
    ''' inside a transaction. The reply pairs StrLclRet's status with the message XML.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim strFnRetvAry(2) As String
            Dim strcloseflg As Boolean = False
            Dim strEnableOverride, strAstCd As String
            Dim strDelXml As String
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            ' The first table must have an AssetCode column; without one the read throws before
            ' any connection opens.
            strAstCd = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")
            'Checks Delete Function
            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml, "")
                strDelXml = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema
                strEnableOverride = "Y"
                ' FndeleteAst "-1" commits with P004; any other status leaves the transaction for
                ' the Finally rollback.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strEnableOverride, strcloseflg)
                If StrLclRet(0) = "-1" Then
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                End If
            End If
            ' For modes other than D no work is done and the reply reuses StrLclRet's status as it
            ' stands.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            strFnRetvAry(1) = StrLclRet(1)
            strFnRetvAry(0) = StrLclRet(0)
            FnDeleteFrmDB = strFnRetvAry
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column to the first table and sets it on the first row. Columns.Add throws
    ''' DuplicateNameException when the name already exists, so each name can be added only once per
    ''' dataset; FnAssignToDS1 checks first.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets a column on the row at RowID, adding the column only when no column of that name exists
    ''' yet; the row must already be in the table.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Dim blnColExists As Boolean = False
        Dim dCol As New DataColumn
        Dim i As Integer
        Try
            For i = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                    blnColExists = True
                    Exit For
                End If
            Next i
            If blnColExists = False Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Must be set before public calls: FnAssgnEvToStr, FnInitPage and FnCallFrmUIEvent parse with
    ''' it, and the modes copy it onto the business and data layers.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    Public Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    '** Parent Main Menu Id
    Public Property ParentMnuId() As String
        Get
            ParentMnuId = _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    '** Parent XML String
    Public Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Parses strXML twice: the first call fills DS (dsobj, ByRef) and colnEntVar against the
    ''' schema, the second fills Ds1, whose first table supplies the ev values. The first table must
    ''' hold BrID, FromChqDt and ToChqDt, and TBLCONTROLDEF must exist, or the exception is
    ''' rethrown.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim Ds1 As DataSet
            DS = New DataSet
            Ds1 = New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, Ds1, DS, StrErrMsg)
            strScrID = Ds1.Tables(0).Rows(0).Item("evScrId")
            strUsrID = Ds1.Tables(0).Rows(0).Item("evUsrId")
            strmode = Ds1.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = Ds1.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = Ds1.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = Ds1.Tables(0).Rows(0).Item("evDateTime")
            strLang = Ds1.Tables(0).Rows(0).Item("evUsrBrwLang")
            strTblName = DS.Tables(0).TableName()
            ' Concatenation with no separator, so user "U1", screen "S1" and timestamp "T9" give
            ' "U1S1T9".
            strunqid = strUsrID + strScrID + strDtTime
            strconn = objconfig.GetCnStr
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("FromChqDt") + "|" + DS.Tables(strTblName).Rows(0).Item("ToChqDt")

            ' strPrdID and strAcctID take the from and to cheque dates, and mode M passes them to
            ' Fngetdata in that order.
            strBrID = DS.Tables(strTblName).Rows(0).Item("BrID")
            strPrdID = DS.Tables(strTblName).Rows(0).Item("FromChqDt")

            strAcctID = DS.Tables(strTblName).Rows(0).Item("ToChqDt")

            ' Taken after parsing, so it reflects dsobj as loaded, before any mode changes ds.
            strscreenxml = objthedll.FnDSToXML(DS)
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            stropbrid = Ds1.Tables(0).Rows(0).Item("evBrId")

        Catch ex As Exception
            Throw
        End Try
    End Function
    '***** Function to generate unique code 
    'First parameter as Unique key, second parameter as Purpose of the code
    'Returns String
    'Returns Nothing on failure to create code.
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsGenDtls, dsGenRes As DataSet
            dsGenDtls = New DataSet
            dsGenRes = New DataSet
            Dim strGenCode As String
            ' GetNextValue returns XML, and the code is the Value column of its first row. The
            ' strunqid parameter hides the field of the same name.
            dsGenDtls = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID), "")
            If dsGenDtls.Tables.Count > 0 Then
                If dsGenDtls.Tables(0).Rows.Count > 0 Then
                    strGenCode = dsGenDtls.Tables(0).Rows(0).Item("Value")
                    Return strGenCode
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the list for strPurpose as XML, keyed by the strunqid the last FnAssgnEvToStr left;
    ''' it replaces the ds field.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            ds = New DataSet
            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' SetNextValue is given the current code; when its Changed column is not "0" the returned
    ''' Value is used, otherwise the current code is kept, so Changed "0" with current "C7" returns
    ''' "C7".
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsGenDtls, dsGenRes As DataSet
            dsGenDtls = New DataSet
            dsGenRes = New DataSet
            Dim strGenCode As String
            dsGenRes = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If dsGenRes.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strGenCode = dsGenRes.Tables(0).Rows(0).Item("Value")
            Else
                strGenCode = strCurVal
            End If
            Return strGenCode
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Initialises the screen with the business date and the branch
    ''' </summary>
    ''' <remarks></remarks>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim strLclFnRetvAry(2) As String
            Dim tmptempDS As New DataSet
            tmptempDS.DataSetName = "DETAIL"
            ' Fills colnEntVar and the DETAIL dataset from strxml; the environment values read
            ' below come from that collection.
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, tmptempDS, StrErrMsg, _ScrXmlSchema)
            ' Defaults the process date to the business date and the branch to the user's branch;
            ' the status is always "-1".
            tmptempDS.Tables("TBLCONTROL").Rows(0).Item("ProcessDt") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            tmptempDS.Tables("TBLCONTROL").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strLclFnRetvAry(0) = "-1"
            strLclFnRetvAry(1) = objxmlmsg.FuncSetXMLString(colnEntVar, tmptempDS, StrErrMsg)
            Return strLclFnRetvAry
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' SecAmtChk "Y" sets task TSK_ENB; any other value sets TSK_DSB and zeroes both percent
    ''' bounds. It parses into the existing ds field and reuses StrRet for the reply.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try

            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            If ds.Tables(0).Rows(0).Item("SecAmtChk") = "Y" Then
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_ENB")
            Else
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_DSB")
                ds.Tables(0).Rows(0).Item("SecPercentLBound") = 0
                ds.Tables(0).Rows(0).Item("SecPercentUBound") = 0
            End If
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Caption source; copied to objbl before validation and read by FnReadCaption for the ChequeDt
    ''' caption in V007.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
End Class
