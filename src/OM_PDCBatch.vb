' Handles a screen for a batch of cheques selected by branch and cheque-date range. Each public
' entry point turns an incoming screen XML message into a DataSet plus environment values, opens a
' connection keyed by user, screen and time, and branches on the operation tag to fetch, validate,
' save, queue for authorization, approve, reject, draft or delete. FnAssgnEvToStr must run first
' in FnFetchFrmDB, FnSetToDB and FnDeleteFrmDB, because it fills the class fields that every
' branch reads: mode, key values, connection string and serialized screen XML. Most results go
' back as a string array: element 0 is a reply code, and element 1 is reply XML built by
' FuncSetXMLString with the message block StrErrMsg. In FnSetToDB and FnDeleteFrmDB, writes run
' inside a transaction tracked by TxnFlag, and their Finally blocks roll back while that flag is
' set and then close the connection.
#Region "Imports"
Imports System
Imports System.Data
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports WELNONO.DAL_Loans
Imports WELNONOFRW.FRW
Imports WELNONO.OM_Reports

#End Region

Public Class OM_PDCBatch
#Region "Global Variables/Classes"
    ''' <summary>
    ''' Message block that branches extend with FuncAppendMessage and then embed in their reply XML
    ''' through FuncSetXMLString.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Schema and caption XML set through the ScrXmlSchema and ScrXmlCaption properties. The schema
    ''' is handed to FuncGetXMLString when requests are parsed. Both are copied onto objbl, and the
    ''' schema onto objdal, before validation or updates, so they must be set before the first call.
    ''' </summary>
    Dim _ScrXmlSchema, _ScrXmlCaption As String
    Dim strscreenxml As String
    Dim strconn As String
    ''' <summary>
    ''' Built by FnAssgnEvToStr as user id + screen id + date-time, e.g. "U1" + "S1" + "T1" gives
    ''' "U1S1T1". Every connection, transaction, sequence and data call passes it, so a connection
    ''' opened under it must be committed, rolled back and closed under the same value.
    ''' </summary>
    Dim strunqid As String
    ''' <summary>
    ''' A Dim with (2) gives three elements, 0 to 2; the code only uses element 0 for the reply code
    ''' and element 1 for the reply XML. StrRet is what FnSetToDB returns and what FnCallFrmUIEvent
    ''' fills. StrLclRet holds the latest callee result, and StrLclBR holds the business-rule
    ''' validation result.
    ''' </summary>
    Dim StrRet(2), strdraft, strstatus As String
    Dim StrLclRet(2), StrLclBR(2), strmode As String
    ''' <summary>
    ''' strScrMVal is the record key passed to the unauthorized-queue and draft routines. Fetches
    ''' use "BrID|FromChqDt|ToChqDt", and FnSetToDB uses six parts. strDtTime is evDateTime and is
    ''' stamped as creation and approval time.
    ''' </summary>
    Dim strCrtdBy, strDtTime, strScrChangXML, strScrMVal, strScrID, strUsrID As String
    ''' <summary>
    ''' strPKID holds HDU_PK_ID from TBLCONTROLDEF; the U, H and G fetches, the GF draft update and
    ''' the GC draft delete all locate their row by it. strTblName is the name of the first table of
    ''' the parsed request, which must contain BrID, FromChqDt and ToChqDt.
    ''' </summary>
    Dim strKyFlds, strPKID, strTblName, strid, strMsgID As String
    ''' <summary>
    ''' stropbrid is the evBrId environment value, passed as the branch argument to the
    ''' unauthorized-queue and draft calls.
    ''' </summary>
    Dim strlinkid, stropbrid As String
    Dim strdispfld As String = ""
    Dim strtxnflag As String
    Dim strMnuID As String
    Dim strxml, strxml2 As String
    Dim strlogtime As String
    Dim colnEntVar() As Collection
    Dim dsnew As New DataSet
    Dim dsobj As New DataSet
    Dim dsapp As New DataSet
    Dim dsby As New DataSet
    Dim dsdraft As New DataSet
    Dim ds As New DataSet
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim dsun As New DataSet
    Dim dt As New DataTable
    Dim dsBr As New DataSet
    ''' <summary>
    ''' True from FuncBeginTransaction until a commit or rollback. The Finally blocks roll back
    ''' while it is still True, so any path that commits must set it to False, or the committed
    ''' connection gets a second rollback call.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim StrMsgParam As String
    Dim strerrmsg1, strBrID, strPrdID, strAcctID As String
    Dim strmsgparam1, strmsgparam2, strerrmsgBR As String


    Dim objdal As New DAL_PDCBatch
    Dim objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config


    ''' <summary>
    ''' Business validator whose FnRecValdtn result decides N-mode fetch replies and whether NC/GC
    ''' proceeds. Its ScrXmlSchema and ScrXmlCaption are copied from this class before each call.
    ''' </summary>
    Dim objbl As New WELNONO.BL_Loans.BL_PDCScreen
    ''' <summary>
    ''' Shared by FuncGenCode and FuncGenCodeChk, which alias it locally rather than creating their
    ''' own generator.
    ''' </summary>
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim strLang As String
    Dim objbr As New WELNONO.BRValidation.ClsBRValidation
    ''' <summary>
    ''' When _ParentMnuId is non-empty, the NC/GC authorization path also writes an
    ''' unauthorized-queue entry under the parent menu id carrying _ParentXML.
    ''' </summary>
    Private _ParentMnuId, _ParentScrId, _ParentXML As String
#End Region

#Region "Utility Functions"
    ''' <summary>
    ''' Reads data for the screen according to the operation tag. N validates the entered record, M
    ''' builds the cheque batch for the branch and date range, U loads a pending unauthorized
    ''' record, V lists the batch history, H loads history by primary key, and G loads a saved
    ''' draft. Element 0 of the result is the reply code: "-1" where data is returned, and "1" for a
    ''' message-only reply in most branches. Element 1 is the reply XML. The connection is closed in
    ''' Finally on every path, including the early Returns.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Dim StrFetchRet() As String
        Try
            Dim StrAcctFLag, StrOD, StrEquivAmt As String
            Dim strRateCode, StrRateLblRet() As String
            StrFetchRet = New String(2) {}
            ' Must come first, because it sets strmode, strunqid, strconn, strTblName and
            ' strscreenxml, and the connection below needs strconn and strunqid.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' The grid cell is cleared on the parsed request so that replies built from dsobj do
            ' not carry back the grid XML the screen sent; only V fills it again.
            dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
            strScrMVal = dsobj.Tables(strTblName).Rows(0).Item("BrID") + "|" + dsobj.Tables(strTblName).Rows(0).Item("FromChqDt") + "|" + dsobj.Tables(strTblName).Rows(0).Item("ToChqDt")
            Select Case strmode
                Case "N"
                    Dim GridXml As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' The validator's result decides the reply. Its element 1 becomes the message
                    ' block of a reply built from a fresh parse of strscreenxml. Code "-1"
                    ' replaces that with a reply from dsobj, and code "1" replaces it with the
                    ' V023 message filled with the word "Record". Any other code is returned as
                    ' given, together with the first reply.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    StrFetchRet = StrLclRet
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                    If StrLclRet(0) = "-1" Then
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrFetchRet(0) = "-1"
                        StrFetchRet(1) = XMLStr
                    ElseIf StrLclRet(0) = "1" Then
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        Dim Result As String = FnAssgnMsgParam("Record", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", Result, "")
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrFetchRet(0) = "1"
                        StrFetchRet(1) = XMLStr
                    End If

                ' M fetches the batch for the branch, the cheque-date range and the Type value
                ' held in TBLCONTROL, then rebuilds TBLCONTROL around the returned rows.
                Case "M"
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Dim strBatchBrID, strFromChqDt, strToChqDt, strProcessDt As String
                    strBatchBrID = ds.Tables(0).Rows(0).Item("BrID")
                    strFromChqDt = ds.Tables(0).Rows(0).Item("FromChqDt")
                    strToChqDt = ds.Tables(0).Rows(0).Item("ToChqDt")
                    strProcessDt = ds.Tables(0).Rows(0).Item("ProcessDt")
                    Dim StrBatchType As String
                    StrBatchType = dsobj.Tables("TBLCONTROL").Rows(0).Item("Type")
                    ' FnGetBatch's code picks the branch. "-1" carries rows in element 1, and "0"
                    ' is answered with V017 and reply code "1". Both of these return before the
                    ' unauthorized-queue lookup further down, so that lookup runs only for other
                    ' codes.
                    StrLclRet = objdal.FnGetBatch(strunqid, strBatchBrID, strFromChqDt, strToChqDt, StrBatchType)

                    If StrLclRet(0) = "-1" Then
                        Dim ds1 As New DataSet
                        Dim strBankName, strBankName1, StrRate As String
                        ds1 = objthedll.FnXMLToDS(StrLclRet(1), "")
                        Dim GridXml As String

                        Dim l As Integer
                        ' Each fetched row gets a fresh BRDID from the sequence generator for
                        ' purpose BRDID, scoped by that row's BRID_BRS_tInstrAcctLink value.
                        ' FuncGenCodeChk then submits the new code back for the same purpose and
                        ' scope. For three rows, the generator is asked three times.
                        For l = 0 To ds1.Tables("Table").Rows.Count - 1
                            strBankName1 = ds1.Tables(0).Rows(l).Item("BRID_BRS_tInstrAcctLink")
                            ds1.Tables("Table").Rows(l).Item("BRDID") = FuncGenCode(strunqid, "BRDID", strBankName1)
                            Dim k1 As String
                            k1 = FuncGenCodeChk(strunqid, ds1.Tables("Table").Rows(l).Item("BRDID"), "BRDID", strBankName1)
                        Next

                        ' Builds a replacement TBLCONTROL with one row. DataGrid1 holds the
                        ' fetched rows, renamed ITEMDET inside a DataSet named NewDataSet and
                        ' written in attribute format, and the other columns repeat the header
                        ' values read from the request. The request's own TBLCONTROL is removed
                        ' first because a DataSet cannot hold two tables with the same name.
                        Dim dtNew As New DataTable
                        dtNew = New DataTable
                        dtNew.Columns.Add("DataGrid1", Type.GetType("System.String"))
                        Dim drNew As DataRow = dtNew.NewRow
                        dtNew.Rows.Add(drNew)
                        Dim dtCurGridXML As New DataTable
                        Dim dsCurGridXML As New DataSet
                        dtCurGridXML = ds1.Tables(0).Copy
                        dsCurGridXML.Tables.Add(dtCurGridXML)
                        dsCurGridXML.Tables(0).TableName = "ITEMDET"
                        dsCurGridXML.DataSetName = "NewDataSet"
                        dtNew.Rows(0).Item("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsCurGridXML)
                        dtNew.Columns.Add("BrID", Type.GetType("System.String"))
                        dtNew.Columns.Add("ProcessDt", Type.GetType("System.String"))
                        dtNew.Columns.Add("FromChqDt", Type.GetType("System.String"))
                        dtNew.Columns.Add("ToChqDt", Type.GetType("System.String"))
                        dtNew.Columns.Add("BankName", Type.GetType("System.String"))
                        dtNew.Rows(0).Item("BrID") = strBatchBrID
                        dtNew.Rows(0).Item("ProcessDt") = strProcessDt
                        dtNew.Rows(0).Item("FromChqDt") = strFromChqDt
                        dtNew.Rows(0).Item("ToChqDt") = strToChqDt
                        dtNew.Rows(0).Item("BankName") = strBankName
                        dtNew.TableName = "TBLCONTROL"
                        ds.Tables.Remove("TBLCONTROL")
                        ds.Tables.Add(dtNew)
                        ' Header totals come from the batch reply: TotalChequeAmount is Amount
                        ' from the first row of Table1, and ToChequeNo is the row count of Table,
                        ' e.g. 4 fetched cheques give 4. Table1 must have at least one row, or
                        ' this line throws.
                        ds.Tables("BRS_tBillsReceivDet").Rows(0).Item("TotalChequeAmount") = ds1.Tables("Table1").Rows(0).Item("Amount")
                        ds.Tables("BRS_tBillsReceivDet").Rows(0).Item("ToChequeNo") = ds1.Tables("Table").Rows.Count
                    End If
                    ' Code "0" becomes reply code "1", so the screen gets the V017 message without
                    ' data.
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' Looks for a pending unauthorized entry under the three-part key. "6" adds
                    ' P009 to the reply. Any other code except "0" means an entry exists; its
                    ' screen XML sits in the first cell of the first table and is parsed in two
                    ' steps. "0" falls back to Fngetdata.
                    StrFetchRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrFetchRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
                        StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ElseIf StrFetchRet(0) <> "0" Then
                        dsun = objthedll.FnXMLToDS(StrFetchRet(1), "")
                        ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0), "")
                        ' The pending record is returned only when its first table has rows;
                        ' otherwise control reaches the Return at the end with the queue call's
                        ' own result.
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' Called before FuncSetXMLString, so whatever it sets in colnEntVar is
                            ' serialized into the reply.
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                            StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrFetchRet
                        End If
                    Else
                        Dim StrArDetailsRet() As String = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
                        Dim m As Integer
                        Dim dsadded As New DataSet
                        Dim dt1 As New DataTable
                        ' A Fngetdata code of "1" is answered with V017 and reply code "1". Any
                        ' other code returns its rows with TBLCONTROLDEF copied from the request,
                        ' so HDU_PK_ID goes back to the screen.
                        If StrArDetailsRet(0) <> "1" Then
                            dsadded = objthedll.FnXMLToDS(StrArDetailsRet(1), "")
                            dt1 = dsobj.Tables("TBLCONTROLDEF").Copy()
                            dsadded.Tables.Add(dt1)
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                            StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsadded, StrErrMsg)
                            StrFetchRet(0) = "-1"
                            Return StrFetchRet
                        Else
                            StrFetchRet(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                            StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrFetchRet
                        End If

                    End If
                ' U reads HDU_PK_ID and loads the pending entry by that key. It parses twice
                ' because the entry's screen XML is stored as text in the first cell of the first
                ' table; dsobj is replaced by the outer parse.
                Case "U"


                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim UnauthRet As String()
                    UnauthRet = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(UnauthRet(1), "")
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    StrFetchRet(0) = "-1"
                ' V lists history. The query receives branch and ToChqDt from TBLCONTROL, and
                ' product and account from BRS_tBillsReceivDet.
                Case "V"
                    Dim Result As New DataTable
                    Dim dsXml, dsAllXml As New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    Dim oDataset As New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    Dim strBrid, StrAcctId, Strproductid, strfrmchqdt, strtochqdt As String
                    strBrid = dsobj.Tables("TBLCONTROL").Rows(0).Item("BrID")
                    strfrmchqdt = dsobj.Tables("TBLCONTROL").Rows(0).Item("ProcessDt")
                    Dim Strfromdt As String = dsobj.Tables("TBLCONTROL").Rows(0).Item("FromChqDt")
                    strtochqdt = dsobj.Tables("TBLCONTROL").Rows(0).Item("ToChqDt")
                    Strproductid = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId")
                    StrAcctId = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctId")
                    Dim strHistRet() As String = objdal.FnBRS_sSelBillsView(strunqid, strBrid, strtochqdt, Strproductid, StrAcctId)
                    ' Code "0" means no history: the reply is P019 with reply code "1", built from
                    ' the request.
                    If strHistRet(0) = "0" Then
                        StrFetchRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrFetchRet
                    Else
                        dsHis = objthedll.FnXMLToDS(strHistRet(1), "")
                        Result = dsHis.Tables(0).Copy()
                        dsXml.Tables.Add(Result)
                        dsXml.Tables(0).TableName = "ITEMDET"
                        ' The grid is filled only when the first table has rows. Table1 must still
                        ' have a row for the total-amount line below.
                        If dsXml.Tables.Count > 0 Then
                            If dsXml.Tables(0).Rows.Count > 0 Then
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = dsXml.GetXml()
                            End If
                        End If

                        dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("TotalChequeAmount") = dsHis.Tables("Table1").Rows(0).Item("Amount")
                        dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("ToChequeNo") = dsXml.Tables(0).Rows.Count
                        StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' Assigning the Integer -1 to a String element stores "-1" through VB's
                        ' implicit conversion, so callers see the same code as in the other
                        ' branches.
                        StrFetchRet(0) = -1
                        Return StrFetchRet
                    End If

                ' H loads history by HDU_PK_ID. The first returned table is renamed SAM_tPDC, so
                ' the reply carries it under that name. TBLCONTROLDEF is copied in so the primary
                ' key returns with it. Code "1" yields P019 instead.
                Case "H"
                    Dim StrCATLvl As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim strHistRet() As String = objdal.FnGetHist(strunqid, strPKID)
                    If strHistRet(0) <> "1" Then

                        dsHis = objthedll.FnXMLToDS(strHistRet(1), "")
                        dsHis.Tables(0).TableName = ("SAM_tPDC")
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        StrFetchRet(0) = -1
                        Return StrFetchRet
                    Else
                        StrFetchRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrFetchRet
                    End If

                ' G loads a saved draft by HDU_PK_ID; the draft's screen XML is nested in the
                ' first cell and parsed in two steps. HDU_PK_ID is written back into the draft's
                ' TBLCONTROLDEF so a later GC or GF save can find the draft by it.
                Case "G"
                    Dim dsgt As New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim Draft() As String
                    Draft = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(Draft(1), "")
                    dsgt = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    dsgt.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsgt, StrErrMsg)
                    StrFetchRet(0) = -1


            End Select
        Catch ex As Exception
            ' Exceptions propagate unchanged; the Finally block still closes the connection.
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
        ' For a tag that matches no Case, this returns the array created at the top, whose three
        ' elements are Nothing.
        Return StrFetchRet
    End Function

    ''' <summary>
    ''' Saves according to the operation tag: NC and GC create (GC from a draft), MC modifies, A
    ''' approves and posts, NF and GF save drafts, and R rejects. Each writing branch begins a
    ''' transaction and commits only after the results it checks pass ("-1" in most branches). On
    ''' other results it rolls back, either itself or through Finally.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strsequencearrytr(), fromdateStr, todateStr, strflag As String
            Dim strlnsptdt, newdate As String
            Dim dsTemp As New DataSet
            Dim SrFlAcctID, SrFlSectID, SrFlUnsecID, secFlAcctID, secflsectid As String
            Dim SrFlUnsecAcctID, UnsecflAcctID As String
            Dim Paymentdate, EndDT, tomorow As String
            strflag = "-1"
            ' StrRet is a field preset to "-1", and NF and GF overwrite it. A and R set
            ' StrRet(0) to "0" when they fail; otherwise, when MC, A and R reach the final
            ' Return, the reply code is this preset.
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' Six-part key BrID|FromChqDt|ToChqDt|BRSPrdId|BRSAcctId|TotalChequeAmount, e.g.
            ' "B1|F1|T1|P1|A1|500". Queue and draft entries written here are keyed by all six
            ' parts, while FnFetchFrmDB looks entries up with the three-part key.
            strScrMVal = dsobj.Tables(strTblName).Rows(0).Item("BrID") + "|" + dsobj.Tables(strTblName).Rows(0).Item("FromChqDt") + "|" + dsobj.Tables(strTblName).Rows(0).Item("ToChqDt") + "|" + dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId") + "|" + dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctId") + "|" + dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("TotalChequeAmount")
            Select Case strmode
                ' NC and GC validate a fresh parse of strscreenxml through objbl, then run the
                ' business-rule validator before any transaction is opened.
                Case "NC", "GC"
                    Dim strXMLvalue As String
                    Dim strStatus As String
                    Dim strDraft As String
                    strStatus = "N"
                    strDraft = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    dsnew = ds.Copy

                    ' Both control tables must be present in the request, or Remove throws. The
                    ' copy without them is what the business-rule validator sees.
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang, False, "", "", "", "", "")
                    ' A business-rule code of "0" returns at once with V007. Its parameters are
                    ' the ChequeDt caption and the fixed phrase, joined by "|". No transaction has
                    ' been opened yet.
                    If StrLclBR(0) = "0" Then
                        strmsgparam1 = FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' Code "-1" from FnRecValdtn lets the save proceed. "1" answers with V023, and
                    ' any other code uses the validator's element 1 as the whole message block.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                        TxnFlag = True
                        ' A FnChkApprv code of "0" takes the direct path: the record is inserted
                        ' already stamped as approved by "Auto", with flags "Y", "N" and 1. Any
                        ' other code inserts with status "N", draft "Y" and 0, and then queues the
                        ' screen XML for authorization.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)

                        If StrRet(0) = "0" Then
                            dsnew = ds.Copy
                            dsnew.Tables.Remove("TBLCONTROLDEF")
                            dsnew.Tables.Remove("TBLOMTASK")
                            strxml = objthedll.fndstoxml(dsnew)

                            ' FnAssignToDS adds these as new columns, so the request must not
                            ' already carry LSTAPPRVDBY or LSTAPPRVDDT.
                            FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                            FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                            strXMLvalue = objthedll.fndstoxml(ds)

                            StrLclRet = objdal.FnInsertPDC(strunqid, strMnuID, strXMLvalue, strDtTime, strUsrID, "Y", "N", 1, strmode, strLang, AllowOverride)
                            ' P020 is added when the insert returns "-1"; any other code marks
                            ' strflag, so the transaction rolls back.
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"), "")
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strflag = "0"
                            End If
                        Else
                            dsnew = ds.Copy
                            dsnew.Tables.Remove("TBLCONTROLDEF")
                            dsnew.Tables.Remove("TBLOMTASK")
                            strxml = objthedll.FnDSToXML(dsnew)

                            strXMLvalue = objthedll.FnDSToXML(dsnew)
                            StrLclRet = objdal.FnInsertPDC(strunqid, strMnuID, strXMLvalue, strDtTime, strUsrID, strStatus, strDraft, 0, strmode, strLang, AllowOverride)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strflag = "0"
                            End If
                            ' With a parent menu set, the parent's queue is checked under the same
                            ' key. A "0" reply leads to a parent entry holding _ParentXML and,
                            ' when that insert returns "-1", to this screen's own entry; a failed
                            ' parent insert marks strflag. If the parent entry already exists,
                            ' only this screen's entry is added.
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            strflag = "0"
                                        End If
                                    Else
                                        strflag = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        strflag = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    strflag = "0"
                                End If

                            End If
                        End If
                        If StrLclRet(0) <> "-1" Then
                            strflag = "0"
                        End If
                        ' GC also deletes the draft it was opened from, inside the same
                        ' transaction, so the new record and the draft removal commit or roll back
                        ' together.
                        If strmode = "GC" Then
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                strflag = "0"
                            End If
                        End If
                        ' strflag stays "-1" only if every checked call returned "-1"; a single
                        ' other code rolls back all inserts and queue entries of this branch.
                        If strflag = "-1" Then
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
                        Dim Result As String = FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", Result, "")
                        StrLclRet(0) = "1"
                    Else

                        StrErrMsg = StrLclRet(1)
                    End If

                    ' This case returns StrLclRet, so the reply code is whatever StrLclRet(0)
                    ' holds at this point, not the StrRet code set above. The reply XML is built
                    ' from the request with every appended message.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet


                ' MC modifies. The request is stamped with creation and approval values, and the
                ' grid is checked for distinct cheques before any transaction. Then, inside one
                ' transaction, the queue entry is rewritten for the selected rows, and FnUpdPDC
                ' applies the change with status "Y".
                Case "MC"
                    Dim txnid As Integer = 0
                    Dim strStatus As String
                    strStatus = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    ' The grid XML sits in a text field, so its brackets come back as &lt; and
                    ' &gt;. Turning them back lets the grid be read as nested elements; other
                    ' entities such as &amp; stay escaped.
                    strxml2 = Replace(strxml2, "&gt;", ">")
                    strxml2 = Replace(strxml2, "&lt;", "<")
                    ' FnAssignToDS adds each stamp as a new column of the first table, so the
                    ' request must not already contain CrtdDt, CRTDBY, LSTAPPRVDBY or LSTAPPRVDDT,
                    ' or Columns.Add throws.
                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CRTDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                    strScrChangXML = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    Dim strModifySameDetails As String
                    Dim strBrID As String
                    strBrID = ds.Tables(0).Rows(0).Item("BrID")
                    ' strscreenxml is rebuilt from the stamped DataSet. The loop below reparses it
                    ' and writes it to the queue, so the queued entry carries the stamps.
                    strscreenxml = objthedll.fndstoxml(ds)
                    ' Distinctness is checked on the unescaped XML without the control tables. "0"
                    ' returns at once with the callee's element 1 as the message text, and no
                    ' transaction is opened.
                    StrLclRet = objdal.PDC_sChequedistinct(strunqid, strxml2)
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "", "Process", StrLclRet(1), "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True
                    Dim ds_scr, ds_Grid As New DataSet
                    Dim dtView As DataView
                    Dim drXml As DataRow
                    Dim i As Integer
                    ds_scr = objthedll.FnXMLToDS(strscreenxml, "")
                    ' ds_Grid holds the grid rows parsed from the DataGrid1 text of the rebuilt
                    ' screen XML; its first table is the one filtered below.
                    ds_Grid = objthedll.FnXMLToDS(ds_scr.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"), "")
                    dtView = New DataView(ds_Grid.Tables(0))
                    ' The filter is set on the table's DefaultView, and the loop reads that same
                    ' DefaultView, so only grid rows whose Chequesubmission is 'Yes' are copied.
                    dtView.Table.DefaultView.RowFilter = "Chequesubmission='Yes'"
                    Dim ds_xml As New DataSet
                    ds_xml.Tables.Add("ITEMDET")

                    ' Each pass appends the next selected row to ds_xml, with FnAssignToDS1 adding
                    ' columns on first sight. It then rewrites DataGrid1 with all rows copied so
                    ' far and writes the queue entry. With three selected rows, the entry is
                    ' written three times and finally holds all three. With none, no queue write
                    ' happens, and FnUpdPDC still runs.
                    For i = 0 To (dtView.Table.DefaultView.Count - 1)
                        drXml = ds_xml.Tables("ITEMDET").NewRow
                        ds_xml.Tables("ItemDet").Rows.Add(drXml)
                        Dim k As Integer
                        For k = 0 To dtView.Table.Columns.Count - 1
                            FnAssignToDS1(ds_xml, dtView.Table.Columns(k).ColumnName, dtView.Table.DefaultView(i).Item(k), i)
                        Next
                        ds_scr.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
                        ds_scr.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = objthedll.FnXMLInAttrFrmt(ds_xml)
                        strscreenxml = objthedll.FnDSToXML(ds_scr)

                        Dim strUnauthString() As String = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        ' A "-1" from the lookup is treated as an existing entry, which is
                        ' updated; any other code inserts a new entry under the six-part key.
                        If strUnauthString(0) <> "-1" Then
                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        Else
                            StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, "", strscreenxml, strUsrID, strDtTime)
                        End If
                        ' Any queue write that does not return "-1" rolls back and returns E001
                        ' with reply code "0".
                        If StrLclRet(0) <> "-1" Then
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                            StrLclRet(0) = "0"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If

                    Next i
                    ' FnUpdPDC receives the unescaped XML without control tables and without the
                    ' stamp columns, with status "Y" and transaction id 0. Code "0" rolls back and
                    ' answers with V007; any other code commits.
                    StrLclRet = objdal.FnUpdPDC(strMnuID, strunqid, strxml2, strDtTime, strUsrID, AllowOverride, strStatus, txnid, strmode, strLang)
                    If StrLclRet(0) = "0" Then
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        strmsgparam1 = FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    objDATxn.FuncCommitTransaction(strunqid)
                    TxnFlag = False
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                    ' This message XML is replaced after the Select by the reply built from dsobj;
                    ' only StrErrMsg carries the P001 message into it.
                    StrLclRet(1) = StrErrMsg
                ' A approves. The request is stamped with the current user as creator and
                ' approver, and the business rules run on the unescaped XML. Then FnApprove,
                ' FnUpdate, FnUpdPDC (status "N", transaction id 1), FnDeleteUnAuth and the
                ' posting call run inside one transaction, which is committed only after posting
                ' returns "-1".
                Case "A"
                    Dim dsapprove, dsApproveGrid As New DataSet
                    Dim txnid As Integer
                    Dim strStatus As String
                    Dim StrMsgID As String
                    strStatus = "N"
                    txnid = 1
                    ds = objthedll.FnXMLToDS(strscreenxml, "")

                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CRTDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                    Dim stropr1 As String
                    ' The branch read from the first table is what FnUpdate receives.
                    stropr1 = ds.Tables(0).Rows(0).Item("BrID")
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    strxml2 = Replace(strxml2, "&gt;", ">")
                    strxml2 = Replace(strxml2, "&lt;", "<")


                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang, False, "", "", "", "", "")
                    ' Returns with V007 in the same form as NC/GC, before the transaction begins.
                    If StrLclBR(0) = "0" Then
                        strmsgparam1 = FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True
                    Dim strApprover() As String
                    strApprover = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    ' Only FnApprove code "1" continues to the update. FnUpdate must then return
                    ' "-1" for the status update, queue deletion and posting to run.
                    If strApprover(0) = "1" Then
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strxml = objthedll.FnDSToXML(ds)
                        strxml = Replace(strxml, "&gt;", ">")
                        strxml = Replace(strxml, "&lt;", "<")
                        StrLclRet = objdal.FnUpdate(strunqid, stropr1, strxml, strLang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnUpdPDC(strMnuID, strunqid, strxml2, strDtTime, strUsrID, AllowOverride, strStatus, txnid, strmode, strLang)
                            Dim strResult() As String = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            ' Posting runs only when both the status update and the queue deletion
                            ' returned "-1". Its inputs come from the request: evBrId from the
                            ' environment, and ProcessDt, ToChqDt and the grid XML from
                            ' TBLCONTROL.
                            If StrLclRet(0) = "-1" And strResult(0) = "-1" Then
                                Dim objBillsPostBatch As New WELNONO.BRS_DAL.DAL_BillsEnty
                                Dim objtable As New WELNONO.BRS_DAL.DAL_BillsEnty

                                Dim strBrID As String
                                Dim strBusnsDate As String
                                Dim strFromChqDate As String
                                Dim strToChqDt As String
                                Dim StrPrdID As String
                                Dim strAcctID As String
                                strBrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                                strBusnsDate = dsobj.Tables("TBLCONTROL").Rows(0).Item("ProcessDt")
                                strFromChqDate = dsobj.Tables("TBLCONTROL").Rows(0).Item("FromChqDt")
                                strToChqDt = dsobj.Tables("TBLCONTROL").Rows(0).Item("ToChqDt")
                                StrPrdID = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId")
                                strAcctID = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctId")
                                XMLStr = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")

                                StrLclRet = objBillsPostBatch.FnPDC_sPosting(strunqid, strBrID, strBusnsDate, strUsrID, strToChqDt, strMnuID, "", "", XMLStr)
                                ' A posting code other than "-1" returns with P037, whose
                                ' parameter is the posting call's element 1 text. TxnFlag is still
                                ' True, so Finally rolls back the update, the status change and
                                ' the queue deletion.
                                If StrLclRet(0) <> "-1" Then
                                    StrLclRet(0) = "0"
                                    strerrmsg1 = objthedll.FNReadResource("P037", strLang, "MSG")
                                    Dim ResultA As String = FnAssgnMsgParam(StrLclRet(1).ToString, strerrmsg1)
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", ResultA, "")
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                End If

                                objDATxn.FuncCommitTransaction(strunqid)

                                TxnFlag = False
                            Else
                                objDATxn.FuncRollbackTransaction(strunqid)
                                TxnFlag = False
                                StrRet(0) = "0"
                            End If
                            ' P003 is chosen when the last result and the queue deletion both
                            ' returned "-1"; otherwise E014.
                            If StrLclRet(0) = "-1" And strResult(0) = "-1" Then
                                StrMsgID = "P003"
                            Else
                                StrMsgID = "E014"
                            End If
                        ElseIf strApprover(0) = "2" Then
                            StrMsgID = "P003"
                        ElseIf strApprover(0) = "3" Then
                            StrMsgID = "P009"
                        ElseIf strApprover(0) = "4" Then
                            StrMsgID = "P010"
                        ElseIf strApprover(0) = "5" Then
                            StrMsgID = "P007"
                        Else
                            StrMsgID = "E014"
                            StrRet(0) = "0"
                        End If
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, StrMsgID, "PROCESS", objthedll.FNReadResource(StrMsgID, strLang, "MSG"), "")
                        ' The reply XML here is built from the stamped data, but after the Select
                        ' it is replaced by a reply from dsobj. The reply code is the preset in
                        ' StrRet unless a branch above set "0".
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", "en-US", "MSG"), "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If

                ' NF stores the screen XML as a new draft under the six-part key. "-1" adds P005
                ' and commits; any other code adds Err001 and rolls back. StrRet keeps the draft
                ' call's code and becomes the method's result.
                Case "NF"
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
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
                ' GF overwrites the draft found by HDU_PK_ID with the current screen XML. Success
                ' and failure follow NF, except that failure adds E001 instead of Err001.
                Case "GF"
                    ds = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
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

                Case "R"
                    Dim strStatus As String
                    Dim txnnum As Integer
                    Dim stRejRet() As String
                    strStatus = "R"
                    txnnum = 1

                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True
                    ' The rejection is recorded in the queue first. The record update follows with
                    ' status "R", transaction id 1 and the unescaped screen XML, in the same
                    ' transaction.
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strxml = objthedll.FnDSToXML(ds)
                    strxml = Replace(strxml, "&gt;", ">")
                    strxml = Replace(strxml, "&lt;", "<")
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    objdal.FnUpdPDC(strMnuID, strunqid, strxml, strDtTime, strUsrID, AllowOverride, strStatus, txnnum, strmode, strLang)
                    ' Only FnReject's code decides the outcome; the reply from FnUpdPDC is not
                    ' read. When FnReject does not return "-1", nothing is committed, the reply
                    ' code is "0", and the Finally block rolls back everything including the
                    ' status "R" update.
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
                        StrRet(0) = "0"
                    End If


            End Select

            ' Common ending for MC, A, NF, GF and R when they do not return earlier, and for a tag
            ' that matches no Case. The reply XML is rebuilt from the request DataSet with every
            ' appended message and paired with StrRet's code.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Exceptions are rethrown to the caller after this block runs. Here an open
            ' transaction is rolled back whenever TxnFlag is still True.
            If TxnFlag = True Then objDATxn.FuncRollbackTransaction(strunqid)
            ' Runs on every path, including the early Returns.
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
    ''' <summary>
    ''' Deletes by screen id and the three-part key when the tag is "D". The request's first table
    ''' must hold AssetCode, since that column is read before the tag is checked. A FndeleteAst
    ''' result of "-1" adds P004 and commits; any other code leaves TxnFlag set, so Finally rolls
    ''' back. For other tags, no connection or transaction is opened here.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim StrRet(2) As String
            Dim Status As Boolean = False
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            Dim strAssetcode As String = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")
            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml, "")
                Dim XMLstr As String
                XMLstr = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema
                Dim strstatus1 As String = "Y"
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strstatus1, Status)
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
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            StrRet(0) = StrLclRet(0)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then objDATxn.FuncRollbackTransaction(strunqid)
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
#End Region
#Region "Private Functions"

#Region "AssignToDataset"
    ''' <summary>
    ''' Adds ItmName as a new String column of the first table and sets it in the first row.
    ''' DataColumnCollection.Add throws when the name already exists, and the exception is rethrown,
    ''' so each name can be added only once per DataSet. ItmVal must not be Nothing, because
    ''' ToString is called on it.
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
    ''' Writes ItmVal into row RowID of the first table, adding the column only when no column with
    ''' that name exists yet, so repeated calls across rows reuse it. The row must already exist; MC
    ''' adds row i before copying its columns. For a grid of five columns, the first row adds five
    ''' columns and later rows add none.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Dim Rw As Boolean = False
        Dim col As New DataColumn
        Try
            Dim i As Integer
            For i = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                    Rw = True
                    Exit For
                End If
            Next
            If Rw = False Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If

            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception

            Throw
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Must be set before any entry point runs, since FnAssgnEvToStr, FnInitPage and
    ''' FnCallFrmUIEvent pass it to FuncGetXMLString.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' A non-empty value makes NC and GC, on the path that needs authorization, also queue an entry
    ''' for this menu id carrying ParentXML.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    ''' <summary>
    ''' Queued as the parent entry's screen XML when ParentMnuId is set.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    ''' <summary>
    ''' Parses the request twice: first with the schema into DS and the colnEntVar field, then into
    ''' ds1, whose first table supplies the environment values. It then sets the shared fields:
    ''' screen, user, menu, mode, language and time; the connection string; the first table's name;
    ''' the three-part key; the branch; strscreenxml, which is the request serialized before any
    ''' change; and HDU_PK_ID. The first table needs BrID, FromChqDt and ToChqDt, and the request
    ''' needs TBLCONTROLDEF, or a read here throws and is rethrown.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln As Collection(), ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim ds1 As New DataSet


            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)

            objxmlmsg.FuncGetXMLString(strXML, ds1, DS, StrErrMsg)

            strScrID = ds1.Tables(0).Rows(0).Item("evScrId")
            strUsrID = ds1.Tables(0).Rows(0).Item("evUsrId")
            strmode = ds1.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = ds1.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = ds1.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = ds1.Tables(0).Rows(0).Item("evDateTime")
            strLang = ds1.Tables(0).Rows(0).Item("evUsrBrwLang")
            strTblName = DS.Tables(0).TableName
            strunqid = strUsrID + strScrID + strDtTime
            strconn = objconfig.GetCnStr
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("FromChqDt") + "|" + DS.Tables(strTblName).Rows(0).Item("ToChqDt")
            strBrID = DS.Tables(strTblName).Rows(0).Item("BrID")
            Dim strFromChqDt, strToChqDt As String
            strFromChqDt = DS.Tables(strTblName).Rows(0).Item("FromChqDt")
            strToChqDt = DS.Tables(strTblName).Rows(0).Item("ToChqDt")
            strscreenxml = objthedll.FnDSToXML(DS)

            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            stropbrid = ds1.Tables(0).Rows(0).Item("evBrId")
        Catch ex As Exception

            Throw
        End Try

    End Function

#End Region

#Region "Generate Code"
    ''' <summary>
    ''' Asks the sequence generator for the next value of strPurpose within strBrID and returns
    ''' Value from the first row of the reply. When the reply has no table or no row, the function
    ''' ends without a Return and so yields Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim objSeqGen1 As WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator = objSeqGen
            Dim ds As New DataSet
            Dim dsUniv As New DataSet
            Dim strValue As String
            ds = objthedll.FnXMLToDS(objSeqGen1.GetNextValue(strunqid, strPurpose, strBrID), "")
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    strValue = ds.Tables(0).Rows(0).Item("Value")
                    Return strValue
                End If
            End If
            objSeqGen1 = Nothing
        Catch ex As Exception
            Throw

        End Try
    End Function


#End Region

#Region "Get List Item"
    ''' <summary>
    ''' Returns list items for strPurpose as XML, using the strunqid left by an earlier call on this
    ''' instance. It replaces the shared ds field with the list.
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
#End Region

#Region "Check Gencode"
    ''' <summary>
    ''' Submits strCurVal to the generator's SetNextValue for the purpose and branch. When the
    ''' reply's Changed is not "0", the generator's Value is returned; otherwise strCurVal is
    ''' returned, e.g. current "100" with Changed "0" returns "100". The reply must have at least
    ''' one row.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim objSeqGen1 As WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator = objSeqGen
            Dim ds As New DataSet
            Dim strValue As String

            Dim dsUniv As New DataSet
            ds = objthedll.FnXMLToDS(objSeqGen1.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If ds.Tables(0).Rows(0).Item("Changed") <> "0" Then

                strValue = ds.Tables(0).Rows(0).Item("Value")
            Else
                strValue = strCurVal
            End If
            Return strValue

        Catch ex As Exception
            Throw
        End Try
    End Function


#End Region
#Region "InitPage"
    ''' <summary>
    ''' Prepares a new screen without opening a connection. It parses the request into a DataSet
    ''' named DETAIL, fills ProcessDt with evBusnsDt and BrID with evBrId from the environment
    ''' collection, and returns code "-1" with the reply XML. TBLCONTROL must be present with at
    ''' least one row.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try

            Dim ds As New DataSet
            Dim StrRet(2) As String

            ds.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ds.Tables("TBLCONTROL").Rows(0).Item("ProcessDt") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            ds.Tables("TBLCONTROL").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")

            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region

#Region "Form UI Event"
    ''' <summary>
    ''' Reacts to a screen event by checking SecAmtChk on the first table. "Y" sets evTASKNAME to
    ''' TSK_ENB; any other value, including empty, sets TSK_DSB and zeros SecPercentLBound and
    ''' SecPercentUBound. It parses into the shared ds field and returns the shared StrRet with code
    ''' "-1".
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

#End Region

    ''' <summary>
    ''' Caption XML: FnReadCaption reads the ChequeDt caption from it for V007 messages, and it is
    ''' copied onto objbl before validation.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property


End Class
