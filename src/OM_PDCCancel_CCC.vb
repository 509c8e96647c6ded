' Serves a screen whose data sits in a SAM_tPDC table keyed by branch, product and account, taking
' each request as XML and answering with XML. FnAssgnEvToStr parses every request into the entity
' collection, the screen DataSet dsobj and per-request fields. The operation tag it extracts then
' drives a Select in FnFetchFrmDB (reads), FnSetToDB (pending entries, approval, rejection,
' drafts) and FnDeleteFrmDB (delete). Each of these opens a connection named by strunqid and
' closes it in Finally. Writes run in a transaction tracked by TxnFlag, so Finally rolls back any
' transaction a branch neither committed nor rolled back. Because request state lives in fields,
' FnAssgnEvToStr must run before anything else in a call reads them.
Imports System.String
Imports WELNONOFRW
Imports WELNONOFRW.FRW.TTXMLMessage

Public Class OM_PDCCancel_CCC


#Region "Variables Declaration"
    ''' <summary>
    ''' Collects the reply's messages. Each FuncAppendMessage result is stored back here, and no
    ''' method here resets it to the empty ERRMSG element, so messages from earlier calls on the
    ''' same instance remain in later replies.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' strscreenxml is the parsed screen serialized again, and strconn is the configured connection
    ''' string. strunqid joins user ID, screen ID and request date-time, and it names the connection
    ''' and transaction in every objDATxn call.
    ''' </summary>
    Private strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' Dim x(2) gives three elements, but only slot 0 (status text such as "-1", "0" or "1") and
    ''' slot 1 (reply XML) are filled by the methods here.
    ''' </summary>
    Private StrRet(2), strdraft, strstatus As String
    Private StrLclRet(2), StrFetchRet(2), StrDelRet(2), StrLclBR(2) As String
    ''' <summary>
    ''' strmode holds the request's evOprtnTag, which every public request method branches on;
    ''' strCrtdBy is set from evUsrId in mode MC and stored with the pending entry.
    ''' </summary>
    Private strmode, strCrtdBy As String
    Private strDtTime As String
    Private strScrChangXML As String
    ''' <summary>
    ''' Key in the form BrID|PrdID|AcctID, passed to the approval, rejection, draft and delete
    ''' calls.
    ''' </summary>
    Private strScrMVal As String
    Private strScrID As String
    Private strUsrID As String
    Private strKyFlds As String
    ''' <summary>
    ''' HDU_PK_ID of the request's TBLCONTROLDEF row, the key for pending, history and draft
    ''' lookups.
    ''' </summary>
    Private strPKID As String
    Private strTblName As String
    Private strid, strMsgID As String
    ''' <summary>
    ''' Operating branch taken from the request's evBrId, passed to draft insert and reject.
    ''' </summary>
    Private strlinkid, stropbrid As String
    Private strdispfld As String = ""
    Private strtxnflag, strMnuID As String
    Private strxmlDoc, strxml2 As String
    Private strlogtime As String
    ''' <summary>
    ''' Entity collection filled by the parser, read and changed through FnRtnEntColValue and
    ''' FnChngEntColValues. It is passed to every FuncSetXMLString call, so each reply carries it
    ''' back.
    ''' </summary>
    Private colnEntVar() As Collection
    Private dsnew As New DataSet
    Private dsobj As New DataSet
    Private dsapp As New DataSet
    Private dsby As New DataSet
    Private dsdraft As New DataSet
    ''' <summary>
    ''' Shared working DataSet: FnFetchFrmDB, FnSetToDB, FnRtnListItem and FnCallFrmUIEvent all
    ''' replace or fill it, so its contents only mean something within the current call.
    ''' </summary>
    Private ds As New DataSet
    Private dsHis As New DataSet
    Private dssel As New DataSet
    Private dsun As New DataSet
    Private dt As New DataTable
    ''' <summary>
    ''' Set True right after a transaction begins and False only by an explicit commit or rollback.
    ''' A True value when Finally runs triggers a rollback.
    ''' </summary>
    Private TxnFlag As Boolean
    Private StrMsgParam As String
    Private strerrmsg1 As String
    Private strBrID, strPrdID, strAcctID, strmsgparam1, strmsgparam2 As String
    Private strerrmsgBR As String
    ''' <summary>
    ''' objdal and objbl get ScrXmlSchema, and objbl also ScrXmlCaption, assigned just before the
    ''' calls that use them.
    ''' </summary>
    Private objdal As New DAL_Loans.DAL_PDCCancel_CCC
    Private objxmlmsg As New FRW.TTXMLMessage.clsXMLMessage
    Private objsys As New DAL_WELNONO.clsWELNONO
    Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Private ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Private objtheysdll As New FRW.TTDeveloper.StrManip
    Private objdraft As New FRW.TTDraft.DAL_Draft
    Private objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Connection and transaction manager; every call on it is keyed by strunqid, so create, begin,
    ''' commit, rollback and close all refer to the same request.
    ''' </summary>
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objthedll As New FRW.TTDeveloper.StrManip
    Private objconfig As New FRW.CBS_Config.CBS_Config
    Private objbl As New BL_Loans.BL_PDCCancel_CCC
    Private objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator
    Private strLang As String
    Private objbr As New BRValidation.ClsBRValidation

   
#End Region

    ''' <summary>
    ''' Read path. Each branch that returns builds its reply with FuncSetXMLString, so the entity
    ''' collection and StrErrMsg travel back with the data. A tag not listed here falls through to
    ''' return strarr with its slots still Nothing. Exceptions are rethrown unchanged, and Finally
    ''' closes the connection in every case.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Dim strarr(2) As String
        Try
            ' Must run first: it sets strmode, strunqid, strconn and strscreenxml, and replaces
            ' dsobj with the parsed screen.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "N"
                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    ' strarr and StrLclRet now refer to the same array, so writes through strarr
                    ' below also change StrLclRet. Any status other than "-1" or "1" is returned
                    ' exactly as FnRecValdtn gave it.
                    strarr = StrLclRet
                    ds = objthedll.FnXMLToDS(strscreenxml, "")

                    ' On "-1" the reply is the parsed screen dsobj with whatever messages
                    ' StrErrMsg already holds. On "1", message V023 with the parameter "Record" is
                    ' appended first.
                    If StrLclRet(0) = "-1" Then
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        strarr(0) = "-1" : strarr(1) = XMLStr
                    ElseIf StrLclRet(0) = "1" Then
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        Dim strRecMsg As String = objxmlmsg.FnAssgnMsgParam("Record", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strRecMsg, "")
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        strarr(0) = "1" : strarr(1) = XMLStr
                    End If
                Case "M"
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    ' Branch, product and account are read by ordinal positions 1, 3 and 5 of the
                    ' first table, while mode MC reads them by column name. Reordering that
                    ' table's columns changes what is looked up here.
                    Dim strBrID As String = CType(ds.Tables(0).Rows(0)(1), String)
                    Dim strPrdID As String = CType(ds.Tables(0).Rows(0)(3), String)
                    Dim strAcctID As String = CType(ds.Tables(0).Rows(0)(5), String)
                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption
                    StrLclRet = objdal.FnGetPDCCancel(strunqid, strBrID, strPrdID, strAcctID)
                    ' On "-1" the first table of the returned XML becomes the grid. It is copied,
                    ' because a DataTable can belong to only one DataSet, then renamed ITEMDET
                    ' inside a DataSet named NewDataSet. That DataSet is turned into
                    ' attribute-format XML and stored in the single row of a new TBLCONTROL table.
                    If StrLclRet(0) = "-1" Then
                        Dim dsBLSLAdv As DataSet
                        dsBLSLAdv = New DataSet : dsBLSLAdv = objthedll.FnXMLToDS(StrLclRet(1), "")


                        Dim dtcntrl As DataTable
                        dtcntrl = New DataTable("TBLCONTROL")
                        dtcntrl = New DataTable
                        dtcntrl.Columns.Add("Details_GrdXml", Type.GetType("System.String"))
                        Dim rownew As DataRow
                        rownew = dtcntrl.NewRow()
                        dtcntrl.Rows.Add(rownew)

                        Dim dt As DataTable
                        dt = New DataTable
                        Dim dsItem As DataSet
                        dsItem = New DataSet
                        dt = dsBLSLAdv.Tables(0).Copy
                        dsItem.Tables.Add(dt)
                        dsItem.Tables(0).TableName = "ITEMDET"
                        dsItem.DataSetName = "NewDataSet"
                        dtcntrl.Rows(0).Item("Details_GrdXml") = objthedll.FnXMLInAttrFrmt(dsItem)
                        dtcntrl.TableName = "TBLCONTROL"
                        ' ds must already hold a table named TBLCONTROL, since Remove by name
                        ' throws ArgumentException otherwise. The replacement gets the same name
                        ' on the line above, so the swap keeps the table name the reply expects.
                        ds.Tables.Remove("TBLCONTROL")
                        ds.Tables.Add(dtcntrl)
                    End If
                    ' Status "0" appends V017 and answers "1". Every other status, "-1" included,
                    ' answers "-1" with ds, so the grid is present only when the lookup gave "-1".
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


                Case "U"
                    ' The pending entry is fetched by the request's HDU_PK_ID. The first cell of
                    ' its first table holds a whole saved screen, which is parsed again into dsun
                    ' and returned in place of the current screen.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim strarrXML() As String
                    strarrXML = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(strarrXML(1), "")
                    Dim fnarr(2) As String
                    dsun = objthedll.FnXMLToDS(CType(dsobj.Tables(0).Rows(0)(0), String), "")
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    fnarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    strarr(0) = "-1" : strarr(1) = fnarr(1)
                    Return strarr
                Case "V"

                    ' Same steps as mode M, differing only in using FnGetPDCView for the lookup.
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    Dim strBrID As String = CType(ds.Tables(0).Rows(0)(1), String)
                    Dim strPrdID As String = CType(ds.Tables(0).Rows(0)(3), String)
                    Dim strAcctID As String = CType(ds.Tables(0).Rows(0)(5), String)
                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption
                    StrLclRet = objdal.FnGetPDCView(strunqid, strBrID, strPrdID, strAcctID)
                    If StrLclRet(0) = "-1" Then
                        Dim dsBLSLAdv As DataSet
                        dsBLSLAdv = New DataSet : dsBLSLAdv = objthedll.FnXMLToDS(StrLclRet(1), "")


                        Dim dtcntrl As DataTable
                        dtcntrl = New DataTable("TBLCONTROL")
                        dtcntrl = New DataTable
                        dtcntrl.Columns.Add("Details_GrdXml", Type.GetType("System.String"))
                        Dim rownew As DataRow
                        rownew = dtcntrl.NewRow()
                        dtcntrl.Rows.Add(rownew)

                        Dim dt As DataTable
                        dt = New DataTable
                        Dim dsItem As DataSet
                        dsItem = New DataSet
                        dt = dsBLSLAdv.Tables(0).Copy
                        dsItem.Tables.Add(dt)
                        dsItem.Tables(0).TableName = "ITEMDET"
                        dsItem.DataSetName = "NewDataSet"
                        dtcntrl.Rows(0).Item("Details_GrdXml") = objthedll.FnXMLInAttrFrmt(dsItem)
                        dtcntrl.TableName = "TBLCONTROL"
                        ds.Tables.Remove("TBLCONTROL")
                        ds.Tables.Add(dtcntrl)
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


                Case "H"
                    objbl.ScrXmlSchema = ScrXmlSchema
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim strarrch() As String
                    strarrch = objdal.FnGetHist(strunqid, strPKID)

                    ' Any status other than "1" counts as found. The history table is renamed
                    ' SAM_tPDC, and a copy of TBLCONTROLDEF is added so the reply keeps the
                    ' control-definition row.
                    If strarrch(0) <> "1" Then
                        dsHis = objthedll.FnXMLToDS(strarrch(1), "")
                        dsHis.Tables(0).TableName = "SAM_tPDC"
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy : dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        strarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        ' Assigning the integer -1 to a String slot stores the text "-1" through
                        ' implicit conversion.
                        strarr(0) = -1
                    Else
                        ' Status "1" answers "1" with message P019 and the current screen dsobj.
                        strarr(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        strarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If
                    Return strarr
                Case "G"
                    Dim fnarr() As String
                    ' This local ds shadows the field for the draft branch only.
                    Dim ds As New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    fnarr = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(fnarr(1), "")
                    ' The draft's first cell holds a saved screen XML. After parsing, HDU_PK_ID is
                    ' set back to the requested key, the field mode GF later reads to choose which
                    ' draft FnUpdateDraft rewrites.
                    ds = objthedll.FnXMLToDS(CType(dsdraft.Tables(0).Rows(0)(0), String), "")
                    ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    strarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg) : strarr(0) = -1
            End Select
            Return strarr
        Catch ex As Exception
            Throw
        Finally
            ' Runs on success and on exception, so the connection opened above is always closed.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Write path. Modes MC, A, NF, GF and R run in a ReadUncommitted transaction; NC and GC do no
    ''' work. Except for the early returns in MC and A, the code after the Select rebuilds slot 1
    ''' from dsobj and StrErrMsg, whatever a branch put there. AllowOverride reaches only FnUpdPDC.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim dsXML As New DataSet
            Dim strAstTyp, strAstCat, strAstDepCat As String
            Dim strarr(2), strrec(2), strImpPrd, strStartDt As String
            Dim strApplChrgs As String = "-1"
            Dim strPDCXml As String
            ' Slot 0 starts as "-1", and only the draft modes, a rolled-back approval and a refused
            ' reject change it. MC and A return their own status early only when validation fails.
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                ' No work for these tags; they go straight to the common reply with slot 0 still
                ' "-1".
                Case "NC", "GC"

                Case "MC"
                    Dim LGppr As Integer = 0
                    Dim strDepex, strInsTyp, strcust, strOprID, strAstMAcct, strAstMAcctID As String
                    Dim strAstSAcct, strAstLegalCode As String
                    Dim strAstDesc As String
                    Dim bllpurMode As String
                    Dim straryXML As String
                    Dim strvalues() As String
                    Dim strLogDt, strLclMnuID, strEvBrID, strLclScrMVal As String


                    Dim strBrID As String
                    Dim strPrdID As String
                    Dim strAcctID As String
                    Dim strChkIssuedBy As String
                    Dim blnrun As String = "Y"
                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption

                    ds = objthedll.FnXMLToDS(strscreenxml, "")

                    straryXML = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    strLogDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
                    strCrtdBy = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
                    strLclMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evScrId")
                    strEvBrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")

                    ' Here the key fields are read by column name. strLclScrMVal joins them with
                    ' "|": BrID 001, PrdID L01 and AcctID 42 give "001|L01|42", the key used by
                    ' the pending-entry calls below.
                    strBrID = CType(ds.Tables(0).Rows(0)("BrID"), String)
                    strPrdID = CType(ds.Tables(0).Rows(0)("PrdID"), String)
                    strAcctID = CType(ds.Tables(0).Rows(0)("AcctID"), String)
                    strLclScrMVal = String.Concat(New String() {strBrID, "|", strPrdID, "|", strAcctID})

                    ' The grid's XML stays entity-encoded in its string field, as does any user
                    ' text; the DAL reads the field's text as XML.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUnCommitted)
                    TxnFlag = True

                    ' A status of "0" means the update was refused. The transaction is rolled back
                    ' at once, and V007 is filled with the ChequeDt caption and the fixed text,
                    ' joined by "|" into FnAssgnMsgParam's parameter string.
                    StrLclRet = objdal.FnUpdate(strunqid, strBrID, strPrdID, strAcctID, strscreenxml, strLang)

                    If StrLclRet(0) = "0" Then
                        objDATxn.FuncRollbackTransaction(strunqid) : TxnFlag = False

                        strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' Returns the FnUpdate array itself, so slot 0 is "0" and slot 1 is the
                        ' dsobj reply. Finally then finds TxnFlag False and only closes the
                        ' connection.
                        strarr = StrLclRet
                        Return strarr
                    Else

                        ' Looks for a pending entry under menu, key and branch. "-1" means one
                        ' exists and is overwritten; otherwise a new one is inserted. Both calls
                        ' store the XML of ds, the parsed screen, with strCrtdBy and the log date.
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strLclMnuID, strLclScrMVal, strEvBrID)

                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnUpdateUnAuth(strunqid, strLclMnuID, strLclScrMVal, strEvBrID, "", objtheysdll.FnDSToXML(ds), strCrtdBy, strLogDt)
                        Else
                            'Insert Unauth table
                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strLclMnuID, strLclScrMVal, strEvBrID, "", strCrtdBy, strLogDt, objtheysdll.FnDSToXML(ds))
                        End If
                        ' Commits only after the pending write succeeds. On failure E001 is added
                        ' and slot 0 is set to "0" without an explicit rollback; Finally performs
                        ' it because TxnFlag is still True.
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid) : TxnFlag = False
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                            StrRet(0) = "0"
                        End If
                        StrLclRet(1) = StrErrMsg
                    End If
                ' Approval. The screen without its TBLCONTROLDEF and TBLOMTASK tables is
                ' serialized for the branch-rule check. Both tables must be present, because
                ' Remove by name throws when a table is absent.
                Case "A"
                    Dim dsAprv As New DataSet
                    Dim dsold As New DataSet
                    Dim strApprove As String = "N" : Dim strSplPrev As Integer = 1
                    Dim strMsg, strtmsg As String
                    Dim strBrID As String
                    Dim strScrVal As String
                    Dim strarrDel() As String
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strBrID = CType(ds.Tables(0).Rows(0)("BrID"), String)
                    dsnew = ds.Copy() : dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")

                    strxml2 = objthedll.FnDSToXML(dsnew)

                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang, False, "", "", "", "", "")
                    strScrVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")

                    ' A "0" from the rule check returns at once with V007, before any transaction
                    ' begins, so nothing needs rolling back. Slot 0 then carries that "0".
                    If StrLclBR(0) = "0" Then
                        strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        strarr = StrLclRet
                        Return strarr
                    End If
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUnCommitted)
                    TxnFlag = True
                    Dim strarrr() As String
                    ' Approval is keyed by menu, screen key, the branch from evBrId, the user and
                    ' the request date-time.
                    strarrr = objuna.FnApprove(strunqid, strMnuID, strScrMVal, strScrVal, strUsrID, strDtTime)

                    ' "1" means the pending entry was found and approved. "2" to "5" map to the
                    ' messages P003, P009, P010 and P007, and "3" to "5" answer "0".
                    If strarrr(0) = "1" Then
                        ' The first cell of the approval result holds the pending screen XML,
                        ' which is rebuilt into ds. Each further column j ≥ 1 of the approval row
                        ' is then added to its first table as a string column with that row's
                        ' value; a three-column result adds the values of columns 1 and 2.
                        dsAprv = objthedll.FnXMLToDS(strarrr(1), "")
                        dsold = objthedll.FnXMLToDS(CType(dsAprv.Tables(0).Rows(0)(0), String), "")
                        ds = dsold.Copy()
                        For j As Integer = 1 To dsAprv.Tables(0).Columns.Count - 1
                            ' Columns.Add throws DuplicateNameException if a result column name
                            ' already exists in the rebuilt table. A DBNull cell fails the String
                            ' conversion before the call.
                            FnAssignToDS(ds, dsAprv.Tables(0).Columns(j).ToString(), CType(dsAprv.Tables(0).Rows(0)(j), String))
                        Next
                        objdal.ScrXmlSchema = ScrXmlSchema
                        strPDCXml = objthedll.FnDSToXML(ds)
                        ' Writes the merged screen with approval flag "N" and strSplPrev 1. The
                        ' pending entry is then deleted inside the same transaction, so both
                        ' changes stand or fall together.
                        StrLclRet = objdal.FnUpdPDC(strMnuID, strunqid, strPDCXml, strDtTime, strUsrID, AllowOverride, strApprove, strSplPrev, strmode, strLang)
                        strarrDel = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, strScrVal)

                        ' Commit needs both the PDC update and the delete to answer "-1". If
                        ' either fails, both are rolled back and slot 0 is set to "0".
                        If StrLclRet(0) = "-1" And strarrDel(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid) : TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid) : TxnFlag = False : StrRet(0) = "0"
                        End If

                        ' Same test as above, choosing P003 when both steps succeeded and E014
                        ' otherwise.
                        If StrLclRet(0) = "-1" And strarrDel(0) = "-1" Then
                            strtmsg = "P003"
                        Else
                            strtmsg = "E014"
                        End If

                    Else
                        ' For every status other than "1", the transaction begun above is neither
                        ' committed nor rolled back in this branch; Finally rolls it back because
                        ' TxnFlag is still True.
                        If strarrr(0) = "2" Then
                            strtmsg = "P003"
                        Else
                            If strarrr(0) = "3" Then
                                strtmsg = "P009"
                                StrRet(0) = "0"
                            Else
                                If strarrr(0) = "4" Then
                                    strtmsg = "P010"
                                    StrRet(0) = "0"
                                Else
                                    If strarrr(0) = "5" Then
                                        strtmsg = "P007"
                                        StrRet(0) = "0"
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' strtmsg selects both the message code and its resource text, so the two
                    ' always match in the reply.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strtmsg, "PROCESS", objthedll.FNReadResource(strtmsg, strLang, "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                ' Saves the screen as a new draft under menu, key and operating branch. StrRet is
                ' replaced by the draft call's array, so its slot 0 becomes the draft status and
                ' drives the commit or rollback below.
                Case "NF"
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUnCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg : StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg) : StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "Err001", "validation", objthedll.FNReadResource("Err001", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg : StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid) : TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid) : TxnFlag = False
                    End If
                ' ds is emptied, so the slot-1 text built in this branch holds no screen data; the
                ' common reply after the Select supplies dsobj instead. The draft to rewrite is
                ' chosen by HDU_PK_ID.
                Case "GF"
                    ds = New DataSet : strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUnCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg : StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg) : StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg : StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid) : TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid) : TxnFlag = False
                    End If

                Case "R"
                    Dim strAprov As String = "R" : Dim strSplPrev As Integer = 1

                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUnCommitted)
                    TxnFlag = True

                    ' The rejection is keyed by menu, screen key and operating branch, and runs
                    ' inside the transaction before the screen is written with flag "R".
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)

                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strPDCXml = objthedll.FnDSToXML(ds)
                    objdal.ScrXmlSchema = ScrXmlSchema
                    objdal.FnUpdPDC(strMnuID, strunqid, strPDCXml, strDtTime, strUsrID, AllowOverride, strAprov, strSplPrev, strmode, strLang)

                    ' Only the FnReject status decides the outcome. When it is not "-1", neither
                    ' commit nor rollback runs here, the reply answers "0", and the Finally block
                    ' rolls back because TxnFlag is still True.
                    If StrLclRet(0) = "-1" Then
                        ' On success, P004 is added and the transaction committed, and slot 0 of
                        ' StrRet stays "-1".
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid) : TxnFlag = False : StrLclRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid) : TxnFlag = False
                        End If
                    Else
                        StrRet(0) = "0"
                    End If
            End Select

            ' Common reply: slot 1 is rebuilt from dsobj and every message gathered in StrErrMsg,
            ' replacing whatever a branch put in StrLclRet(1) or StrRet(1).
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Rolls back any transaction a branch left open, including after an exception, and
            ' then closes the connection.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

    ''' <summary>
    ''' Delete path for mode D only; other tags skip the database work but still return a reply. No
    ''' return type is declared, so callers receive an Object holding the String array.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim strarr(2) As String
            Dim blnBDepchk As Boolean = False

            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            ' The screen's first table must have an AssetCode column, or this read throws. It
            ' happens before the mode check, so it applies to every tag.
            Dim strAsstCode As String = dsobj.Tables(strTblName).Rows(0)("AssetCode")

            If strmode = "D" Then

                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUnCommitted)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml, "")
                Dim strDelXml As String = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = ScrXmlSchema
                Dim strAprov As String = "Y"

                ' Deletes by screen ID and the BrID|PrdID|AcctID key, with approval flag "Y" and
                ' blnBDepchk False.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strAprov, blnBDepchk)

                ' Only "-1" adds P004 and commits. Any other status leaves the transaction open
                ' for Finally to roll back.
                If StrLclRet(0) = "-1" Then
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid) : TxnFlag = False : StrLclRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid) : TxnFlag = False
                    End If
                End If
            End If
            ' Slot 0 is copied from the StrLclRet field. Outside mode D it holds whatever the last
            ' call on this instance stored there.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            strarr(1) = StrLclRet(1)
            strarr(0) = StrLclRet(0)
            Return strarr
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back a transaction left open and closes the connection, whether or not mode D
            ' opened one.
            If TxnFlag Then objDATxn.FuncRollbackTransaction(strunqid)
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Adds one string column to the first table and sets it on row 0 only, so the table needs at
    ''' least one row. ByRef keeps the caller's variable pointing at the changed DataSet.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        'Add Itemname as column to dataset & then assign an Itemvalue to the Row.
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Parses the request twice: once with the screen schema into colnEntVar and dsScr, and once
    ''' into dsManc, whose first row carries the ev* request fields. dsScr is replaced with a new
    ''' DataSet first, so the caller's dsobj never keeps data from an earlier request.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsScr As Data.DataSet)
        'This function is to assing entcol values and dsobj defined in visualbasic to form the values specific to entcol specific to WELNONO. 
        Try
            dsScr = New DataSet
            Dim dsManc As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, dsScr, StrErrMsg, ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsManc, dsScr, StrErrMsg)
            strScrID = dsManc.Tables(0).Rows(0).Item("evScrId") 'Screen ID from Screen Designer table  
            strUsrID = dsManc.Tables(0).Rows(0).Item("evUsrId")  'Not maitained as EVUSERID in View.  
            strmode = dsManc.Tables(0).Rows(0).Item("evOprtnTag")  'Operation Tag --if not maitained as EVOPRTAG in table.  
            strMnuID = dsManc.Tables(0).Rows(0).Item("evMnuId")  'Menu ID --- Not maitained as EVMENUID in view.  
            strlogtime = dsManc.Tables(0).Rows(0).Item("evLogTime")  'Log Date Menu ID --- Not maitained as EVLOGTIME in view.  
            strDtTime = dsManc.Tables(0).Rows(0).Item("evDateTime")
            strLang = CType(dsManc.Tables(0).Rows(0)("evUsrBrwLang"), String)
            strTblName = dsScr.Tables(0).TableName
            ' Plain concatenation: user U1, screen S9 and date-time T5 give "U1S9T5", the name
            ' shared by every connection and transaction call for this request.
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
            ' Same BrID|PrdID|AcctID format that mode MC builds with String.Concat. Here + joins
            ' the row values as text, so all three columns must hold strings.
            strScrMVal = dsScr.Tables(strTblName).Rows(0)("BrID") + "|" + dsScr.Tables(strTblName).Rows(0)("PrdID") + "|" + dsScr.Tables(strTblName).Rows(0)("AcctID")
            strBrID = dsScr.Tables(strTblName).Rows(0)("BrID")
            strPrdID = dsScr.Tables(strTblName).Rows(0)("PrdID")
            strAcctID = dsScr.Tables(strTblName).Rows(0)("AcctID")

            ' Branches call FnXMLToDS on this text to get their own DataSet, separate from dsobj.
            strscreenxml = objthedll.FnDSToXML(dsScr)
            ' The screen must contain TBLCONTROLDEF with HDU_PK_ID, or this step throws for every
            ' tag.
            strPKID = dsScr.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            stropbrid = dsManc.Tables(0).Rows(0).Item("evBrId")

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''internal function for Sequence  code generation
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        'Returns Sequence Code.
        Try
            Dim dsSeqGen As New DataSet
            Dim dsSeq As New DataSet

            With objSeqGen
                ' Returns the Value of the first row of the sequencer's reply. If the reply has no
                ' table or no row, control leaves the function without a Return and the caller
                ' receives Nothing.
                dsSeqGen = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID), "")
                If dsSeqGen.Tables.Count > 0 Then
                    If dsSeqGen.Tables(0).Rows.Count > 0 Then
                        Dim strNewSeq As String = dsSeqGen.Tables(0).Rows(0)("Value")
                        Return strNewSeq
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            ds = New DataSet
            ' The list is fetched by strPurpose alone, with Nothing for the last two arguments,
            ' under strunqid as the most recent parsed request on this instance left it.
            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        'Returns either the same sequence code or a new sequence code.
        Try
            Dim dsSetStart As New DataSet
            Dim dsSeq As New DataSet
            Dim strNewSeq As String

            With objSeqGen
                ' The reply must have a first table with a row, or the read below throws.
                dsSeq = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                ' A Changed value other than "0" means the sequencer replaced the code: Changed
                ' "1" with Value "0012" returns "0012", while Changed "0" returns strCurVal
                ' unchanged.
                If dsSeq.Tables(0).Rows(0)("Changed") <> "0" Then
                    strNewSeq = dsSeq.Tables(0).Rows(0)("Value")
                Else
                    strNewSeq = strCurVal
                End If
                Return strNewSeq
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the opening screen. The request is parsed with the schema into a DataSet named
    ''' DETAIL, whose SAM_tPDC table needs a first row. BrID then gets the user's branch and
    ''' ChqTransDt the business date from the entity collection, and the status is always "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim DS1 As New DataSet
            Dim strArr(2) As String
            DS1.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, DS1, StrErrMsg, ScrXmlSchema)
            DS1.Tables("SAM_tPDC").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            DS1.Tables("SAM_tPDC").Rows(0)("ChqTransDt") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            strArr(0) = "-1"
            strArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DS1, StrErrMsg)
            Return strArr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reacts to the SecAmtChk flag. "Y" sets evTASKNAME to TSK_ENB; any other value sets TSK_DSB
    ''' and sets both percent bounds to 0. The reply is built from the field ds, in the shared
    ''' StrRet array, with status "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, ScrXmlSchema)

            If ds.Tables(0).Rows(0)("SecAmtChk") = "Y" Then
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_ENB")
            Else
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_DSB")
                ds.Tables(0).Rows(0)("SecPercentLBound") = 0
                ds.Tables(0).Rows(0)("SecPercentUBound") = 0
            End If
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "ScrXmlSchema,ScrXmlCaption"
    ''' <summary>
    ''' Must be set before any request method runs: FnAssgnEvToStr, FnInitPage and FnCallFrmUIEvent
    ''' parse with it, and modes N, M, V, H, MC, A, R and D copy it to objbl or objdal.
    ''' </summary>
    Public Property ScrXmlSchema As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    ''' <summary>
    ''' Source of the ChequeDt caption used in message V007, and copied to objbl in modes N, M, V
    ''' and MC.
    ''' </summary>
    Public Property ScrXmlCaption As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
#End Region

    Private _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Private _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    Private _ParentXML As String
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

End Class
