' Serves one loan screen's back end. Each public database entry point first runs FnAssgnEvToStr to
' unpack the incoming XML into the dsobj dataset, the colnEntVar event collection and a set of
' string fields. It then opens a connection keyed by strunqid and dispatches on the operation tag
' held in strmode. FnFetchFrmDB serves the read modes, FnSetToDB the write modes inside a
' ReadCommitted transaction, and FnDeleteFrmDB the delete mode. Each Finally block rolls back when
' TxnFlag is still True, then closes the connection. Every call overwrites the shared fields, so
' two calls running at once on one instance would mix their state.
Imports System.IO
Imports WELNONO.DAL_Loans
Imports WELNONO.BL_Loans
Imports WELNONOFRW
Imports WELNONOFRW.FRW.TTXMLMessage

Public Class OM_PDCCancel

#Region "Variable Declarations"

#Region "DS & DT Declaration"
    ''' <summary>
    ''' These are shared datasets. FnAssgnEvToStr replaces dsobj on every public call, and ds is
    ''' rebuilt by most modes before it is used, so neither carries meaning from one call to the
    ''' next.
    ''' </summary>
    Dim dsnew, dsobj, dsapp, dsby, dsdraft, ds As New DataSet
    Dim dsHis, dssel, dsun As New DataSet
    Dim dt As New DataTable
#End Region

#Region "Object Declaration"
    Dim objdal As New DAL_PDCCancel                                    'DAL GENERATION(FrameWork) - Data Manipulation
    Dim objxmlmsg As New FRW.TTXMLMessage.clsXMLMessage               'FRAME WORK PROPERTY
    Dim objsys As New DAL_WELNONO.clsWELNONO                   'Session Maintained Class
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN      'WELNONOGEN Class
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO           'WELNONO Class
    Dim objtheysdll As New FRW.TTDeveloper.StrManip                    'STRING MANIPULATION CONTROLLER
    Dim objdraft As New FRW.TTDraft.DAL_Draft                          'DRAFT DAL
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized                'UNAUTHORIZE DAL
    ''' <summary>
    ''' Owns the connection and transaction, both addressed by strunqid. Each database method opens,
    ''' commits, rolls back and closes through this object using that same key.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New FRW.TTDeveloper.StrManip
    Dim objconfig As New FRW.CBS_Config.CBS_Config
    Dim objbl As New BL_Loans.BL_PDCCancel
    Dim objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objbr As New BRValidation.ClsBRValidation                      'BUSINESS RULE VALIDATION
#End Region

#Region "VAR DECLARATION"
    ''' <summary>
    ''' Messages are only appended to this field, never cleared. No shown code resets it, so on a
    ''' reused instance text from earlier calls stays in the reply.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"                                   'FW Error Msg
    Dim _ScrXmlSchema As String                                                     'Screen Schema Path
    Dim _ScrXmlCaption As String                                                    'Screen Caption Path
    ''' <summary>
    ''' StrRet is the array that FnSetToDB returns. It is a field, so every call hands back the same
    ''' array object, and elements set by an earlier call persist until overwritten.
    ''' </summary>
    Dim strscreenxml, strconn, strunqid, StrRet(2) As String                        'Generic Variable Related
    Dim strdraft, strstatus As String
    ''' <summary>
    ''' StrLclRet is usually replaced wholesale by the array a DAL, BL or unauthorized-data call
    ''' returns, rather than being written element by element.
    ''' </summary>
    Dim StrLclRet(2), StrFetchRet(2), StrDelRet(2), StrLclBR(2) As String           'Local String Variables
    Dim strmode As String
    Dim strCrtdBy As String
    Dim strDtTime As String
    Dim strScrChangXML As String
    Dim strScrMVal, strScrID, strUsrID, strKyFlds, strPKID, strTblName As String    'Screen/Form/Menu ID
    Dim strid, strMsgID, strlinkid, stropbrid As String                             'StrID stores Control Key Value   
    Dim strdispfld As String = ""
    Dim strtxnflag As String
    Dim strMnuID As String
    Dim strxml, strxml2, strlogtime As String
    Dim colnEntVar() As Collection                                                  'Collection Instance for Event Variables            
    ''' <summary>
    ''' Set to True right after each BeginTransaction, and to False after each explicit commit or
    ''' rollback. A branch that leaves it True hands the rollback to the Finally block.
    ''' </summary>
    Dim TxnFlag As Boolean
#End Region

#End Region

#Region "Focus Functions"
    ''' <summary>
    ''' Filled from evUsrBrwLang by FnAssgnEvToStr. It selects the language for every FNReadResource
    ''' message lookup.
    ''' </summary>
    Private strLang As String
    ''' <summary>
    ''' Read-side dispatcher. Status "-1" in element 0 goes with a normal reply, while "1" goes with
    ''' a reply carrying a validation or process message. Element 1 always holds the reply XML built
    ''' by FuncSetXMLString.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim strOut(2) As String
            ' This must run first, because it sets strmode, strunqid, strconn, strscreenxml and
            ' dsobj, all of which the Select below depends on.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' Opens the connection before the Select so every mode shares it. Finally closes it on
            ' each exit path, including when an exception is rethrown.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "N"
                    objbl.ScrXmlSchema = _ScrXmlSchema                                   'Set Schema Path to BL
                    objbl.ScrXmlCaption = _ScrXmlCaption                                         'Set Caption Path to BL
                    ' BL validation of a new record. When the BL returns "-1", the reply is dsobj
                    ' with no new message. When it returns "1", message V023 with the parameter
                    ' "Record" is added. Any other status is passed back exactly as the BL
                    ' returned it.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)                      'Call Validation Function
                    ' Arrays are reference types, so strOut and StrLclRet now point to the same
                    ' array. The writes to strOut below also change StrLclRet.
                    strOut = StrLclRet
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    If StrLclRet(0) = "-1" Then
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        strOut(0) = "-1"
                        strOut(1) = XMLStr
                    ElseIf StrLclRet(0) = "1" Then
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        Dim strmsgparam1 As String = clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgparam1, "")
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        strOut(0) = "1"
                        strOut(1) = XMLStr
                    End If
                Case "M" 'MODIFY
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    Dim pass1, pass2, pass3 As String
                    ' The three keys are taken by position: columns 1, 3 and 5 of the first row of
                    ' the screen's first table. Reordering the schema's columns would change which
                    ' values reach the DAL.
                    pass1 = ds.Tables(0).Rows(0).Item(1)
                    pass2 = ds.Tables(0).Rows(0).Item(3)
                    pass3 = ds.Tables(0).Rows(0).Item(5)

                    objbl.ScrXmlSchema = _ScrXmlSchema                                   'Set ScreenSchema Path '
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objdal.FnGetPDCCancel(strunqid, pass1, pass2, pass3)          'Modify Fetch 

                    ' On "-1", element 1 holds the matching rows as XML. Those rows replace the
                    ' screen's TBLCONTROL table with a one-row table whose Details_GrdXml field
                    ' holds them.
                    If StrLclRet(0) = "-1" Then
                        Dim dsMod As DataSet = New DataSet
                        dsMod = objthedll.FnXMLToDS(StrLclRet(1), "")
                        ' The name given in this constructor is lost when dtTemp is reassigned on
                        ' the next line. The name TBLCONTROL is set again before the table is
                        ' added.
                        Dim dtTemp As DataTable = New Data.DataTable("TBLCONTROL")
                        dtTemp = New Data.DataTable
                        dtTemp.Columns.Add("Details_GrdXml", Type.GetType("System.String"))
                        Dim drTemp As DataRow = dtTemp.NewRow()
                        dtTemp.Rows.Add(drTemp)

                        Dim dtInner As New Data.DataTable
                        Dim dsInner As New Data.DataSet
                        ' Copy is needed because a DataTable can belong to only one DataSet. The
                        ' copy is wrapped as ITEMDET inside NewDataSet and serialized in attribute
                        ' form for the grid field.
                        dtInner = dsMod.Tables(0).Copy
                        dsInner.Tables.Add(dtInner)
                        dsInner.Tables(0).TableName = "ITEMDET"
                        dsInner.DataSetName = "NewDataSet"
                        dtTemp.Rows(0).Item("Details_GrdXml") = objthedll.FnXMLInAttrFrmt(dsInner)

                        dtTemp.TableName = "TBLCONTROL"
                        ' DataTableCollection.Remove(name) throws when the table is absent, so the
                        ' screen XML must contain a TBLCONTROL table for this branch to work.
                        ds.Tables.Remove("TBLCONTROL")
                        ds.Tables.Add(dtTemp)
                    End If
                    ' Maps the DAL status to the reply status. "0" becomes "1" and adds message
                    ' V017. Every other value, "-1" included, becomes "-1", and the reply is built
                    ' from ds with any rebuilt grid in it.
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    Else
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If

                Case "U"                     ' Un Authorize fetch data

                    ' The key comes from TBLCONTROLDEF in the request. The unauthorized row's
                    ' first cell holds the stored screen XML, which is parsed again into dsun and
                    ' returned as the screen.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim StrTranRet(2) As String
                    StrTranRet = objuna.FnGETUnAuth(strunqid, strPKID)        'Fetch Un Auth Data

                    dsobj = objthedll.FnXMLToDS(StrTranRet(1), "")
                    Dim strt(2) As String

                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                    ' Called before the reply is built, so anything it sets in the event
                    ' collection goes out with dsun. History mode passes "Y" in this eighth
                    ' argument where this mode passes "N".
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    strt(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    strOut(0) = "-1"
                    strOut(1) = strt(1)

                    Return strOut

                Case "V"

                    ' Same positional key extraction and grid rebuild as modify mode, but the rows
                    ' come from FnGetPDCView.
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    Dim pass1, pass2, pass3 As String
                    pass1 = ds.Tables(0).Rows(0).Item(1)
                    pass2 = ds.Tables(0).Rows(0).Item(3)
                    pass3 = ds.Tables(0).Rows(0).Item(5)

                    objbl.ScrXmlSchema = _ScrXmlSchema                                   'Set ScreenSchema Path '
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objdal.FnGetPDCView(strunqid, pass1, pass2, pass3)          'View Fetch 

                    If StrLclRet(0) = "-1" Then
                        Dim dsMod As DataSet = New DataSet
                        dsMod = objthedll.FnXMLToDS(StrLclRet(1), "")
                        Dim dtTemp As DataTable = New Data.DataTable("TBLCONTROL")
                        dtTemp = New Data.DataTable
                        dtTemp.Columns.Add("Details_GrdXml", Type.GetType("System.String"))
                        Dim drTemp As DataRow = dtTemp.NewRow()
                        dtTemp.Rows.Add(drTemp)

                        Dim dtInner As New Data.DataTable
                        Dim dsInner As New Data.DataSet
                        dtInner = dsMod.Tables(0).Copy
                        dsInner.Tables.Add(dtInner)
                        dsInner.Tables(0).TableName = "ITEMDET"
                        dsInner.DataSetName = "NewDataSet"
                        dtTemp.Rows(0).Item("Details_GrdXml") = objthedll.FnXMLInAttrFrmt(dsInner)

                        dtTemp.TableName = "TBLCONTROL"
                        ds.Tables.Remove("TBLCONTROL")
                        ds.Tables.Add(dtTemp)
                    End If
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    Else
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If

                Case "H"                     ' History fetch data
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim History(2) As String
                    History = objdal.FnGetHist(strunqid, strPKID)        'Fetch History Data

                    ' Any status other than "1" counts as data found. On "1", message P019 is
                    ' appended and the unchanged request dsobj is returned.
                    If History(0) <> "1" Then
                        dsHis = objthedll.FnXMLToDS(History(1), "")
                        ' The history table is renamed SAM_tPDC. A copy of the request's
                        ' TBLCONTROLDEF is added, because the original still belongs to dsobj and
                        ' a table cannot sit in two datasets.
                        dsHis.Tables(0).TableName = "SAM_tPDC"
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        strOut(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        ' The integer -1 is implicitly converted to the string "-1" here, so
                        ' callers see the same status text as in the other branches.
                        strOut(0) = -1
                        Return strOut
                    Else
                        strOut(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        strOut(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return strOut
                    End If

                Case "G"

                    Dim dsDraftDtl As DataSet = New DataSet
                    ' The draft row's first cell holds the saved screen XML.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim Draft(2) As String
                    Draft = objdraft.FnGetDraft(strunqid, strPKID)        'Fetch Draft Data

                    dsdraft = objthedll.FnXMLToDS(Draft(1), "")
                    dsDraftDtl = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    ' HDU_PK_ID is overwritten with the requested draft id. A later "GF" save then
                    ' reads this id from TBLCONTROLDEF and updates the same draft.
                    dsDraftDtl.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    strOut(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDraftDtl, StrErrMsg)
                    strOut(0) = -1

            End Select

            ' Reached by "N", by "G", and by any unmatched mode. For an unmatched mode, strOut
            ' still has all three elements set to Nothing.
            Return strOut
        Catch objException As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)                              'Close Connection
        End Try

    End Function
#End Region

#Region "Database Transaction Functions"
    ''' <summary>
    ''' Write-side dispatcher. It returns StrRet, whose element 0 starts as "-1" and is set to "0"
    ''' by failure branches. Element 1 is always replaced at the end by XML built from dsobj, except
    ''' on the two early returns, which hand back StrLclRet.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()                  'SET Function
        Try
            Dim dsTemp As New DataSet
            Dim strPass As String = "-1"
            Dim strUpdXml As String
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                ' These confirmation modes touch no data. They fall through to the final reply
                ' with status "-1".
                Case "NC", "GC"                                               'NEW,CHECK,MODIFY CONFIRMATION CASE
                Case "MC"
                    Dim count As Integer = 0
                    ' These locals shadow the class fields of the same names, so the values
                    ' assigned in this branch never reach the fields that the other modes read.
                    Dim emp_cod, acct_nbr, strdispfld, securitytype As String
                    Dim usrid, LogDt, stropbrid, strid As String
                    Dim StrArr() As String
                    Dim filter1 As String = "Y"

                    objbl.ScrXmlSchema = _ScrXmlSchema                                   'Set ScreenSchema Path '
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strdispfld = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    LogDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
                    strCrtdBy = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
                    stropbrid = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evScrId")
                    emp_cod = ds.Tables(0).Rows(0).Item("BrID")
                    acct_nbr = ds.Tables(0).Rows(0).Item("PrdID")
                    securitytype = ds.Tables(0).Rows(0).Item("AcctID")
                    ' Builds the record key in the same shape as strScrMVal. For example, BrID
                    ' "001", PrdID "SB" and AcctID "123" give "001|SB|123".
                    StrArr = {emp_cod, "|", acct_nbr, "|", securitytype}
                    strid = String.Concat(StrArr)

                    ' The grid's XML stays entity-encoded in its string field, as does any user
                    ' text; the DAL reads the field's text as XML.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrLclRet = objdal.FnUpdate(strunqid, emp_cod, acct_nbr, securitytype, strscreenxml, strLang)

                    ' A "0" from FnUpdate rolls back and returns at once with status "0". Message
                    ' V007 carries the ChequeDt caption and the fixed text as its two parameters.
                    If StrLclRet(0) = "0" Then
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' Writes the unauthorized row as an upsert. If a row keyed by screen id,
                    ' record key and branch already exists, it is updated; otherwise one is
                    ' inserted. The stored data is the full screen dataset as XML.
                    StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, stropbrid, strid, emp_cod)
                    If StrLclRet(0) = "-1" Then                                                           'Unauth Table Record Available Check Condition
                        StrLclRet = objuna.FnUpdateUnAuth(strunqid, stropbrid, strid, emp_cod, "", objtheysdll.FnDSToXML(ds), strCrtdBy, LogDt)  ' Updating Unauthorize Table
                    Else
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, stropbrid, strid, emp_cod, "", strCrtdBy, LogDt, objtheysdll.FnDSToXML(ds))    ' Inserting Unauthorize Table
                    End If

                    ' A failed unauthorized write does not roll back here. TxnFlag stays True, so
                    ' Finally rolls back the whole transaction, FnUpdate's change included.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                        StrRet(0) = "0"
                    End If
                    StrLclRet(1) = StrErrMsg

                Case "A"                                                        'Authorize Case
                    Dim strAuth, strDeltag As String
                    Dim dsAuth, dsReturn As DataSet : dsAuth = New DataSet : dsReturn = New DataSet
                    Dim StrArr() As String
                    strAuth = "N"
                    Dim Narra_tag As Integer = 1
                    Dim I As Integer
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    Dim Branch As String = ds.Tables(0).Rows(0).Item("BrID")
                    ' Works on a copy so that ds keeps its control tables. Both Remove calls throw
                    ' if TBLCONTROLDEF or TBLOMTASK is missing from the screen XML.
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)


                    ' Business-rule validation runs before any transaction is opened. A "0"
                    ' returns immediately with message V007 and status "0", so nothing needs
                    ' rolling back.
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang, False, "", "", "", "", "")
                    If StrLclBR(0) = "0" Then
                        strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    ' Maps FnApprove's code to a message. "1" applies the approved data. "2" adds
                    ' P003 without writing. "3", "4" and "5" add P009, P010 and P007 with status
                    ' "0". Any other code leaves strstatus as Nothing when the message is
                    ' appended. In every case except "1", the open transaction is rolled back by
                    ' Finally.
                    StrArr = objuna.FnApprove(strunqid, strMnuID, strScrMVal, Branch, strUsrID, strDtTime)
                    Dim strstatus As String
                    If StrArr(0) = "1" Then
                        dsAuth = objthedll.FnXMLToDS(StrArr(1), "")
                        ' The approved row's first cell holds the stored screen XML. Columns 1
                        ' onward are then added to its first table as extra string fields before
                        ' it is sent to FnUpdPDC.
                        dsReturn = objthedll.FnXMLToDS(dsAuth.Tables(0).Rows(0).Item(0), "")
                        ds = dsReturn.Copy
                        For I = 1 To dsAuth.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsAuth.Tables(0).Columns(I).ToString, dsAuth.Tables(0).Rows(0).Item(I))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema                                             'Set Screen Schema Path To DAL
                        strUpdXml = objthedll.FnDSToXML(ds)
                        StrLclRet = objdal.FnUpdPDC(strMnuID, strunqid, strUpdXml, strDtTime, strUsrID, AllowOverride, strAuth, Narra_tag, strmode, strLang)
                        ' The unauthorized row is deleted in the same transaction as the update.
                        ' This is why the commit below needs both calls to return "-1".
                        StrArr = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, Branch)
                        If StrLclRet(0) = "-1" And StrArr(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                        ' The message follows the commit: P003 when both succeeded, E014
                        ' otherwise.
                        If StrLclRet(0) = "-1" And StrArr(0) = "-1" Then
                            strstatus = "P003"
                        Else
                            strstatus = "E014"
                        End If
                    ElseIf StrArr(0) = "2" Then
                        strstatus = "P003"
                    ElseIf StrArr(0) = "3" Then
                        strstatus = "P009"
                        StrRet(0) = "0"
                    ElseIf StrArr(0) = "4" Then
                        strstatus = "P010"
                        StrRet(0) = "0"
                    ElseIf StrArr(0) = "5" Then
                        strstatus = "P007"
                        StrRet(0) = "0"
                    End If

                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strstatus, "PROCESS", objthedll.FNReadResource(strstatus, strLang, "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                Case "NF"            'NEW SCREEN DRAFT ENTRY CONFIRMATION CASE                
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' StrRet is replaced by the draft call's own array, so its element 0 becomes
                    ' the reply status for this mode.
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then                                                             'Insert Add Mode Draft
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "Err001", "validation", objthedll.FNReadResource("Err001", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    End If
                    ' The commit decision reads StrRet(0) after the branch above. The failure
                    ' branch leaves it as the draft call returned it, so the transaction rolls
                    ' back.
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                Case "GF"         'MODIFY SCREEN DRAFT ENTRY CONFIRMATION CASE                     
                    ' Updates the draft row whose id is held in TBLCONTROLDEF, the id that "G"
                    ' mode placed there when the draft was loaded.
                    ds = New DataSet : strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)

                    If StrRet(0) = "-1" Then                                                         'Modify Add Mode Draft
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

                ' Commit depends only on FnReject's result. When that is not "-1", no commit or
                ' rollback runs here, the reply answers "0", TxnFlag stays True and Finally rolls
                ' back.
                Case "R"                                               'REJECT CONFIRMATION CASE
                    Dim strAuth As String
                    Dim Tag As Integer
                    strAuth = "R"
                    Tag = 1
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strUpdXml = objthedll.FnDSToXML(ds)
                    objdal.ScrXmlSchema = _ScrXmlSchema                                             'Set Screen Schema Path To DAL
                    ' Same DAL call as approval, but with strAuth "R" in place of "N". Its
                    ' returned array is not kept.
                    objdal.FnUpdPDC(strMnuID, strunqid, strUpdXml, strDtTime, strUsrID, AllowOverride, strAuth, Tag, strmode, strLang)
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")                       'On Success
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
                        StrRet(0) = "0"
                    End If

            End Select
            ' Every branch that did not return early ends here. The reply is built from dsobj with
            ' all accumulated messages, replacing whatever element 1 held before.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch objException As Exception
            Throw
        Finally
            ' Any branch that left a transaction open without committing, or an exception thrown
            ' between begin and commit, is rolled back here before the connection closes.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)                          'Close Connection
        End Try
    End Function

    ''' <summary>
    ''' No return type is declared, so this returns Object; the value is a two-element string array.
    ''' The first table of the request must have an AssetCode column, otherwise the lookup below
    ''' throws before any connection opens.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)                         'DELETE FUNCTION
        Try
            Dim StrOutArr(2) As String
            Dim blnSaveStatus As Boolean = False
            Dim pkid As String : Dim strstatus As String
            Dim strDelXml As String
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            pkid = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")

            ' Only mode "D" does any work. For other modes no connection is opened, yet Finally
            ' still calls FuncCloseConnection. StrOutArr(0) then carries whatever StrLclRet(0)
            ' held from an earlier call on this instance, or Nothing on a fresh one.
            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn) : objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted) : TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml, "")
                strDelXml = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema
                strstatus = "Y"
                ' Deletes by screen id and record key, with status "Y". A result other than "-1"
                ' skips the commit, and Finally rolls back because TxnFlag is still True.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strstatus, blnSaveStatus)
                If StrLclRet(0) = "-1" Then
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")                       'On Success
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
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrOutArr(1) = StrLclRet(1)
            StrOutArr(0) = StrLclRet(0)
            Return StrOutArr
        Catch objException As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)                                                  'to close the connection created
        End Try
    End Function
#End Region

#Region "General Functions"

    ''' <summary>
    ''' Adds a string column to the first table and sets its value in row 0. The table must already
    ''' have a row. DataColumnCollection.Add throws DuplicateNameException if the name already
    ''' exists, so the approval branch needs the extra columns to be new to the stored screen data.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch objException As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Must be set before any public call. FnAssgnEvToStr passes it to FuncGetXMLString, and the BL
    ''' and DAL objects receive it in the fetch and update modes.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(value As String)
            _ScrXmlSchema = value
        End Set
    End Property


    Private _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal strvalue As String)
            _ParentScrId = strvalue
        End Set
    End Property

    Private _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal strvalue As String)
            _ParentMnuId = strvalue
        End Set
    End Property
    Private _ParentXML As String
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal strvalue As String)
            _ParentXML = strvalue
        End Set
    End Property

    ''' <summary>
    ''' Parses the XML twice. The schema-driven pass fills colnEntVar and DS; the second pass fills
    ''' dsentity, whose first row supplies the ev* values read below. DS is ByRef, so the caller's
    ''' dataset variable is replaced.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)            'Assign XML to DS -   FW
        Try
            DS = New DataSet : Dim dsentity As New DataSet()
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsentity, DS, StrErrMsg)
            strScrID = dsentity.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsentity.Tables(0).Rows(0).Item("evUsrId")            'USER ID
            strmode = dsentity.Tables(0).Rows(0).Item("evOprtnTag")            'OPERATION MODE
            strMnuID = dsentity.Tables(0).Rows(0).Item("evMnuId")            'MENU ID
            strlogtime = dsentity.Tables(0).Rows(0).Item("evLogTime")       'LOG TIME
            strDtTime = dsentity.Tables(0).Rows(0).Item("evDateTime")        'DATE TIME
            strLang = dsentity.Tables(0).Rows(0).Item("evUsrBrwLang")
            strTblName = DS.Tables(0).TableName
            ' The key is the user id, screen id and date-time joined with no separator. It names
            ' the connection and transaction inside objDATxn and is passed to every DAL call.
            strunqid = strUsrID & strScrID & strDtTime                                  'FORM STRING UNIQUE CODE
            strconn = objconfig.GetCnStr()                                             'CONNECTION STRING 
            ' Key built as BrID, PrdID and AcctID joined with "|", the same form FnSetToDB builds
            ' for the unauthorized row key. The first table must carry all three columns.
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("PrdID") + "|" + DS.Tables(strTblName).Rows(0).Item("AcctID")
            strBrID = DS.Tables(strTblName).Rows(0).Item("BrID")
            strPrdID = DS.Tables(strTblName).Rows(0).Item("PrdID")
            strAcctID = DS.Tables(strTblName).Rows(0).Item("AcctID")
            strscreenxml = objthedll.FnDSToXML(DS)
            ' Every public database call therefore requires a TBLCONTROLDEF table with an
            ' HDU_PK_ID column. Without it this line throws and the caller's Finally still runs.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            stropbrid = dsentity.Tables(0).Rows(0).Item("evBrId")
        Catch objException As Exception
            Throw
        End Try
    End Function
#End Region

#Region "User Defined Functions"
    ''' <summary>
    ''' These fields are filled by FnAssgnEvToStr or used as message parameters in FnFetchFrmDB and
    ''' FnSetToDB.
    ''' </summary>
    Dim strBrID, strPrdID, strAcctID, strerrmsgBR As String
    Dim StrMsgParam As String
    Dim strmsgparam1 As String
    Dim strmsgparam2 As String
    Dim strerrmsg1 As String

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            ds = New DataSet
            ObjWELNONO.FuncInitComp()
            ' Uses the strunqid left by the most recent FnAssgnEvToStr call, and replaces the
            ' shared ds with the list result before it is serialized.
            ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(ds)
        Catch objException As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the Value field from the first row of the sequence result. If no table or row comes
    ''' back, control reaches the end of the function, which returns Nothing because the return type
    ''' is Object.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsSeqGen As New DataSet
            Dim dsIDVal As New DataSet
            Dim strValue As String
            dsSeqGen = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID), "")
            If dsSeqGen.Tables.Count > 0 Then
                If dsSeqGen.Tables(0).Rows.Count > 0 Then
                    strValue = dsSeqGen.Tables(0).Rows(0).Item("Value")
                    Return strValue
                End If
            End If
        Catch
            Throw
        End Try
    End Function
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsInput As New DataSet
            Dim dsIDVal As New DataSet
            Dim strValue As String
            dsIDVal = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            ' Keeps the caller's value unless the sequence service reports a change. For example,
            ' current value "A10" with Changed "1" and Value "A11" returns "A11"; with Changed "0"
            ' it returns "A10".
            If dsIDVal.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strValue = dsIDVal.Tables(0).Rows(0).Item("Value")
            Else
                strValue = strCurVal
            End If
            Return strValue
        Catch
            Throw
        End Try
    End Function
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            ' This local ds shadows the field, so initializing the page leaves the shared dataset
            ' alone. The schema must yield a SAM_tPDC table with at least one row.
            Dim ds As New DataSet
            Dim strarr(2) As String
            ds.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ' Default values for a new screen: the branch comes from evBrId and the transaction
            ' date from evBusnsDt.
            ds.Tables("SAM_tPDC").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ds.Tables("SAM_tPDC").Rows(0).Item("ChqTransDt") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            strarr(0) = "-1"
            strarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return strarr
        Catch
            Throw
        End Try
    End Function

    Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            ' Does not go through FnAssgnEvToStr, so strmode, strunqid and the other request
            ' fields keep their values from earlier calls.
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)                  'Assign Event Variable Values To Collection Instance From XMLSTR                                
            ' SecAmtChk "Y" sets evTASKNAME to TSK_ENB. Any other value sets TSK_DSB and zeroes
            ' both percentage bounds, so a switched-off check never sends stale bounds back.
            If ds.Tables(0).Rows(0).Item("SecAmtChk") = "Y" Then
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_ENB")
            Else
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_DSB")
                ds.Tables(0).Rows(0).Item("SecPercentLBound") = 0 : ds.Tables(0).Rows(0).Item("SecPercentUBound") = 0
            End If
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            ' Returns the shared StrRet array, the same object FnSetToDB returns, so the two calls
            ' overwrite each other's elements.
            Return StrRet
        Catch objException As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Read by the BL in modes N, M and V, and by FnReadCaption when it builds the V007 message
    ''' parameters.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(value As String)
            _ScrXmlCaption = value
        End Set
    End Property

#End Region

End Class
