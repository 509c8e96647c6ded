' Loads, validates and saves loan insurance records for one screen, working between XML messages
' from the UI and the business, data, draft and unauthorized-queue layers. Each public entry point
' first calls FnAssgnEvToStr, which parses the message and sets the operation tag, the connection
' key, the record key parts and the screen XML into class fields that every later step reads.
' FnFetchFrmDB and FnSetToDB then branch on that tag. Both open a connection keyed by the unique
' id and close it in Finally, and TxnFlag tells Finally to roll back any transaction still open.
' Replies are string arrays: element 0 holds the status ("-1" for success, "1" or "0" otherwise)
' and element 1 holds the XML that FuncSetXMLString builds with the accumulated message envelope.
Imports System.Xml
Imports WELNONOFRW
Imports WELNONO.DAL_Loans.DAL_LON_Insurance
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports WELNONOFRW.FRW.TTDeveloper.StrManip
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports WELNONO.WELNONOGEN.clsWELNONOGEN
Imports WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft.DAL_Draft
Imports WELNONO.DAL_WELNONO.clsWELNONO
Imports WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator


Public Class OM_LON_Insurance

    ''' <summary>
    ''' Message envelope that FuncAppendMessage grows and that some error paths replace outright
    ''' with a message from the business layer. It is set only here, at construction, so messages
    ''' added during one call remain in the replies of later calls on the same instance.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    Dim strscreenxml As String
    Dim strconn As String
    Dim strunqid As String
    ''' <summary>
    ''' Reply array of FnSetToDB for every mode except NC and GC. Calls such as FnChkApprv and
    ''' FnInsertDraft can replace the whole array, so its element 0 is reassigned after them.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft As String
    Dim strstatus As String
    ''' <summary>
    ''' Working reply shared by validation, queue and data-layer calls. It is a field, so a path
    ''' that does not assign it returns whatever an earlier call on this instance left in it.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim StrLclBR(2) As String
    Dim strmode As String
    Dim strCrtdBy As String
    Dim strDtTime As String
    Dim strScrChangXML As String
    Dim strScrMVal As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strKyFlds As String
    Dim strPKID As String
    Dim strTblName As String
    Dim strid As String
    Dim strMsgID As String
    Dim strlinkid As String
    Dim stropbrid As String
    Dim strdispfld As String = ""
    Dim strtxnflag As String
    Dim strMnuID As String
    Dim strxml, strxml2, strScrMnVal As String
    Dim strlogtime As String
    ''' <summary>
    ''' Event collection filled when a message is parsed and passed back to every FuncSetXMLString,
    ''' so each reply carries the same event context as its request.
    ''' </summary>
    Dim colnEntVar() As Collection
    Dim dsnew As New DataSet
    ''' <summary>
    ''' Dataset parsed from the incoming message. FnAssgnEvToStr replaces it on every call, and the
    ''' U branch replaces it again with the queue envelope.
    ''' </summary>
    Dim dsobj As New DataSet
    Dim dsapp As New DataSet
    Dim dsby As New DataSet
    Dim dsdraft As New DataSet
    ''' <summary>
    ''' Working dataset, usually rebuilt from strscreenxml at the start of a branch. It is also the
    ''' target of FnRtnListItem and FnCallFrmUIEvent, so its content depends on which method ran
    ''' last.
    ''' </summary>
    Dim ds As New DataSet
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim dsun As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' True only between FuncBeginTransaction and the explicit commit or rollback. The Finally
    ''' blocks roll back when it is still True, which covers exceptions and branches that leave a
    ''' transaction open.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim StrMsgParam As String
    Dim strerrmsg1, strBrID, strPrdID, strAcctID As String
    Dim strmsgparam1, strmsgparam2, strerrmsgBR As String
    ''' <summary>
    ''' Data layer for this screen. Its ScrXmlSchema is copied from this class just before
    ''' FnUpdLONAct and FndeleteAst are called.
    ''' </summary>
    Dim objdal As New DAL_Loans.DAL_LON_Insurance
    Dim objxmlmsg As New FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objtheysdll As New FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Draft store used by the G, NF, GF and GC paths. Drafts are keyed by the HDU_PK_ID value
    ''' taken from TBLCONTROLDEF.
    ''' </summary>
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Unauthorized-queue layer. NC, GC and MC insert into the queue, A approves and removes
    ''' entries, R rejects them, and M and U read from it.
    ''' </summary>
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New FRW.TTDeveloper.StrManip
    Dim objconfig As New FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Business layer. Its ScrXmlSchema and ScrXmlCaption must be copied from this class before
    ''' each FnRecValdtn or FnRecValdtn1 call, which is why every validating branch sets them first.
    ''' </summary>
    Dim objbl As New BL_Loans.BL_LON_Insurance
    Dim objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim strLang As String
    Dim objbr As New BRValidation.ClsBRValidation()
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String


    ''' <summary>
    ''' Returns the screen data for the operation tag. N prefills from account data, M loads the
    ''' stored policy or the queued version, U reads a queued record by primary key, V reads the
    ''' saved record, H reads history and G reads a draft. For a tag outside these cases, the empty
    ''' array is returned after the connection is closed.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Dim strarr(2) As String
        Dim strtemp As String
        Dim newdatatable As DataTable
        Try
            ' Must run first, because it sets strmode, strunqid, strconn and the key fields that
            ' the connection and every branch below depend on.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            'First of all create a DB Connection
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "N"
                    Dim Cusds As DataSet
                    'initialize the properties of the BL layer
                    'BUT FIRST OF ALL, Validate if the record already exists
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' For a new record, FnRecValdtn1 returns account details as XML in element 1
                    ' when the status is "-1". That XML is what Cusds is parsed from below.
                    StrLclRet = objbl.FnRecValdtn1(strunqid, XMLStr)
                    ' Arrays are reference types, so strarr and StrLclRet now point to the same
                    ' array. Writes through either name change both.
                    strarr = StrLclRet
                    ' Parsed before the status is checked, so element 1 must be parseable XML even
                    ' when validation fails.
                    Cusds = objthedll.FnXMLToDS(StrLclRet(1))
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    strarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                    If StrLclRet(0) = "-1" Then
                        If strarr(0) = "-1" Then
                            ' Copies account facts from the first lookup row into the screen row,
                            ' renaming columns on the way (for example MemLName into Acctname). An
                            ' empty lookup table throws here, and the exception propagates.
                            ds.Tables("SAM_tERT").Rows(0)("cusid") = Cusds.Tables(0).Rows(0)("Cusid")
                            ds.Tables("SAM_tERT").Rows(0)("Acctname") = Cusds.Tables(0).Rows(0)("MemLName")
                            ds.Tables("SAM_tERT").Rows(0)("Accstatus") = Cusds.Tables(0).Rows(0)("acctstatus")
                            ds.Tables("SAM_tERT").Rows(0)("Sancdate") = Cusds.Tables(0).Rows(0)("sanctiondate")
                            ds.Tables("SAM_tERT").Rows(0)("Disbstat") = Cusds.Tables(0).Rows(0)("Disburstatus")
                            ds.Tables("SAM_tERT").Rows(0)("Lontenure") = Cusds.Tables(0).Rows(0)("Loantenure")
                            ds.Tables("SAM_tERT").Rows(0)("Expdate") = Cusds.Tables(0).Rows(0)("Loanexpiry")
                            ds.Tables("SAM_tERT").Rows(0)("Loanroi") = Cusds.Tables(0).Rows(0)("loanroi")
                            ds.Tables("SAM_tERT").Rows(0)("Loanemi") = Cusds.Tables(0).Rows(0)("loanemi")
                            strarr(0) = "-1"
                            strarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            ' The failure reply reuses V023 with "Record" as its parameter and
                            ' echoes the original input (dsobj) rather than the screen dataset.
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            strtemp = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strtemp, "")
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                            strarr(0) = "1"
                            strarr(1) = XMLStr
                        End If
                    Else
                        ' Validation failed: the reply is status "1" with V023 and the input as
                        ' received.
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        strtemp = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strtemp, "")
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        strarr(0) = "1"
                        strarr(1) = XMLStr
                    End If
                Case "M"
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    ' The message is rebuilt from the screen dataset so that the business layer
                    ' validates the same shape of data that is returned to the screen.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        Dim planDs As DataSet
                        Dim strSecArr() As String
                        ' Looks up the stored insurance record by the branch, product and account
                        ' values that FnAssgnEvToStr extracted from the input.
                        strSecArr = objdal.FnLngetSecValdata(strunqid, strBrID, strPrdID, strAcctID)
                        planDs = objthedll.FnXMLToDS(strSecArr(1))

                        ' "-1" means the record was found. Every policy, premium and contact
                        ' column is then copied into the screen row, each under its screen column
                        ' name.
                        If strSecArr(0) = "-1" Then
                            ds.Tables("SAM_tERT").Rows(0)("cusid") = planDs.Tables(0).Rows(0)("cusid")
                            ds.Tables("SAM_tERT").Rows(0)("Acctname") = planDs.Tables(0).Rows(0)("Accountholdername")
                            ds.Tables("SAM_tERT").Rows(0)("Accstatus") = planDs.Tables(0).Rows(0)("Acctstat")
                            ds.Tables("SAM_tERT").Rows(0)("Sancdate") = planDs.Tables(0).Rows(0)("Loansanctiondate")
                            ds.Tables("SAM_tERT").Rows(0)("Disbstat") = planDs.Tables(0).Rows(0)("Loandisstat")
                            ds.Tables("SAM_tERT").Rows(0)("Lontenure") = planDs.Tables(0).Rows(0)("Loantenure")
                            ds.Tables("SAM_tERT").Rows(0)("Expdate") = planDs.Tables(0).Rows(0)("LoExpdate")

                            ds.Tables("SAM_tERT").Rows(0)("Insuexecby") = planDs.Tables(0).Rows(0)("Insurexecby")
                            ds.Tables("SAM_tERT").Rows(0)("Comminu") = planDs.Tables(0).Rows(0)("Communidetails")
                            ds.Tables("SAM_tERT").Rows(0)("Loanroi") = planDs.Tables(0).Rows(0)("ROI")
                            ds.Tables("SAM_tERT").Rows(0)("Loanemi") = planDs.Tables(0).Rows(0)("EMI")
                            ds.Tables("SAM_tERT").Rows(0)("Policynatur") = planDs.Tables(0).Rows(0)("Policynature")
                            ds.Tables("SAM_tERT").Rows(0)("Policover") = planDs.Tables(0).Rows(0)("Policycovetype")
                            ds.Tables("SAM_tERT").Rows(0)("Insurtype") = planDs.Tables(0).Rows(0)("Insutype")
                            ds.Tables("SAM_tERT").Rows(0)("Polino") = planDs.Tables(0).Rows(0)("Policyno")
                            ds.Tables("SAM_tERT").Rows(0)("policer") = planDs.Tables(0).Rows(0)("Policycertino")
                            ds.Tables("SAM_tERT").Rows(0)("Polibene") = planDs.Tables(0).Rows(0)("Policybene")
                            ds.Tables("SAM_tERT").Rows(0)("Policostdt") = planDs.Tables(0).Rows(0)("Policystdate")
                            ds.Tables("SAM_tERT").Rows(0)("Policoendt") = planDs.Tables(0).Rows(0)("Policyenddate")
                            ds.Tables("SAM_tERT").Rows(0)("Poliprstdt") = planDs.Tables(0).Rows(0)("Policyprstdate")
                            ds.Tables("SAM_tERT").Rows(0)("Poliprendt") = planDs.Tables(0).Rows(0)("Policyprenddate")
                            ds.Tables("SAM_tERT").Rows(0)("Lstprpaidt") = planDs.Tables(0).Rows(0)("Lstpredate")
                            ds.Tables("SAM_tERT").Rows(0)("Lstnxtdudt") = planDs.Tables(0).Rows(0)("Nxtpredate")

                            ds.Tables("SAM_tERT").Rows(0)("Preamt") = planDs.Tables(0).Rows(0)("Premiumamt")
                            ds.Tables("SAM_tERT").Rows(0)("Gsttax") = planDs.Tables(0).Rows(0)("GSTTaxes")
                            ds.Tables("SAM_tERT").Rows(0)("Toprem") = planDs.Tables(0).Rows(0)("Totalpre")
                            ds.Tables("SAM_tERT").Rows(0)("Prpayfr") = planDs.Tables(0).Rows(0)("Prepayment")
                            ds.Tables("SAM_tERT").Rows(0)("Polinomi") = planDs.Tables(0).Rows(0)("Polinomi")
                            ds.Tables("SAM_tERT").Rows(0)("Popapar") = planDs.Tables(0).Rows(0)("Policpaypar")
                            ds.Tables("SAM_tERT").Rows(0)("Addicovdet") = planDs.Tables(0).Rows(0)("Addicovedeta")
                            ds.Tables("SAM_tERT").Rows(0)("Addrdetail") = planDs.Tables(0).Rows(0)("Addressdetails")
                            ds.Tables("SAM_tERT").Rows(0)("Processedby") = planDs.Tables(0).Rows(0)("Processedby")
                            ' The stored row's ID is copied too, so the reply carries the
                            ' identifier of the existing record.
                            ds.Tables("SAM_tERT").Rows(0)("ID") = planDs.Tables(0).Rows(0)("ID")
                            ds.Tables("SAM_tERT").Rows(0)("contdet") = planDs.Tables(0).Rows(0)("Contactdetl")


                            strarr(0) = "-1"
                            strarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            strarr(0) = "1"
                            ' No stored record: the reply is status "1" with V017 and the screen
                            ' data unchanged.
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                            strarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return strarr
                        End If
                        ' Both outcomes of the lookup return here. The unauthorized-queue lookup
                        ' below is reached only when FnRecValdtn returns neither "-1" nor "0".
                        Return strarr
                    ElseIf StrLclRet(0) = "0" Then
                        ' Status "0" means the business layer supplied its own message envelope in
                        ' element 1. It replaces StrErrMsg instead of being appended to it.
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' Looks for a queued, unapproved version of this record under the menu and the
                    ' "BrID|PrdID|AcctID" key.
                    strarr = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                    ' Code "6" adds the P009 process message to the reply. Element 0 stays "6", as
                    ' returned by the queue layer.
                    If strarr(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
                        strarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ElseIf strarr(0) <> "0" Then
                        ' The queue reply is nested: element 1 is XML whose first table's first
                        ' cell holds the record XML itself, so two parses are needed.
                        dsun = objthedll.FnXMLToDS(strarr(1))
                        ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0)(0))
                        ' Only a queued record with rows is returned with status flags. Otherwise
                        ' control falls to the end and strarr is returned as the queue layer
                        ' filled it.
                        If ds.Tables(0).Rows.Count > 0 Then
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal,
                                                         colnEntVar, strmode, stropbrid, "N", "N")
                            strarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return strarr
                        End If
                    End If
                Case "U"
                    Dim strUnAuthArr() As String
                    Dim strUnAuthXml As String
                    ' Reads the primary key again from the same TBLCONTROLDEF cell that
                    ' FnAssgnEvToStr already used.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strUnAuthArr = objuna.FnGETUnAuth(strunqid, strPKID)
                    ' dsobj is replaced by the queue envelope, whose first cell holds the queued
                    ' record XML parsed on the next line.
                    dsobj = objthedll.FnXMLToDS(strUnAuthArr(1))
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0))
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal,
                                                 colnEntVar, strmode, stropbrid, "N", "N")
                    strUnAuthXml = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    ' The U path always reports "-1"; a missing queue entry surfaces as an
                    ' exception from the parsing or row access above.
                    strarr(0) = "-1"
                    strarr(1) = strUnAuthXml
                Case "V"
                    Dim strDataArr() As String

                    newdatatable = New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    ' In view mode the business-layer check runs on the input as received (dsobj).
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    ' A "-1" from FnRecValdtn is reported back as V002 naming BrID, PrdID and
                    ' AcctID, with status "1". Only a status other than "-1" and "0" goes on to
                    ' read the record.
                    If StrLclRet(0) = "-1" Then
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        strtemp = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("BrID, PrdID, AcctID", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strtemp, "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet

                    End If

                    strDataArr = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)

                    ' Any status other than "1" from Fngetdata is treated as a successful read.
                    If Not strDataArr(0) = "1" Then
                        dssel = objthedll.FnXMLToDS(strDataArr(1))
                        ' The control table is copied because a DataTable that already belongs to
                        ' one DataSet cannot be added to another; adding the original would throw.
                        newdatatable = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dssel.Tables.Add(newdatatable)

                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal,
                                                      colnEntVar, strmode, "Y", "N", "N")
                        strarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                        ' The integer -1 is converted implicitly to the string "-1" on assignment,
                        ' so callers see the same status text as on the other paths.
                        strarr(0) = -1
                        Return strarr
                    Else

                        strarr(0) = "1"

                        ' Nothing found: P019 with status "1", and the input is echoed back.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        strarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return strarr
                    End If
                Case "H"
                    Dim strHisArr() As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' History is read by the HDU_PK_ID primary key, not by the branch, product and
                    ' account key.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strHisArr = objdal.FnGetHist(strunqid, strPKID)
                    If Not strHisArr(0) = "1" Then

                        dsHis = objthedll.FnXMLToDS(strHisArr(1))
                        ' The first history table is renamed SAM_tERT, the table name that the
                        ' other paths use for the screen row.
                        dsHis.Tables(0).TableName = "SAM_tERT"
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal,
                                                      colnEntVar, strmode, stropbrid, "Y", "N")
                        strarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        strarr(0) = -1
                        Return strarr
                    Else
                        strarr(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        strarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return strarr
                    End If


                Case "G"
                    Dim dsBL As New DataSet()
                    Dim strDraftArr() As String
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strDraftArr = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(strDraftArr(1))
                    ' The draft reply is nested like the queue reply: the first cell of its first
                    ' table holds the saved screen XML.
                    dsBL = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0))
                    'Make the critical field values of the BL dataset same as of the one given
                    dsBL.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    strarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsBL, StrErrMsg)
                    strarr(0) = -1
            End Select
            ' Reached by N, U and G, and by M when the unauthorized lookup does not return early.
            Return strarr
        Catch ex As Exception
            ' Rethrowing keeps the original stack trace, and Finally still closes the connection.
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
    ''' <summary>
    ''' This function calls the Insertunatuhrec Add prco
    ''' </summary>
    ''' <param name="XMLStr">Requires a XML string which Is in the DB format.
    ''' </param>
    ''' <returns>It returns an array of string</returns>
    ''' <remarks>
    ''' This function takes the input of the XML string and at the end returns an array of string
    ''' consisting of the return code and return message.
    ''' </remarks>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsaccept As New DataSet
        Dim strupdretrn As String = "-1"
        Dim strunauthreq() As String
        Dim strArr() As String
        Dim strbr() As String
        Dim strxml As String
        Dim str As String
        Dim dtCurrent As DateTime
        Dim Policodstdate As DateTime
        Dim Policodendate As DateTime
        Dim Poliprstdate As DateTime
        Dim Poliprendate As DateTime
        Dim Lstprpaidate As DateTime
        Dim Lstnxtdudate As DateTime
        Dim strres As String
        Dim errMsg1 As String


        Try
            ' Element 0 is preset to "-1". Modes that never overwrite it therefore report success;
            ' for example, A keeps "-1" when FnApprove returns a code other than "1", and the
            ' outcome is then carried only by the message code.
            StrRet(0) = "-1"

            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            'First of all create a DB Connection
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' NC and GC create a record (GC from a draft), MC modifies, A approves, R rejects, and
            ' NF and GF save a new or an existing draft.
            Select Case strmode
                Case "NC", "GC"
                    Dim strAllwNewVerfctn As String = "N"
                    Dim strNewInstall As String = "Y"
                    ' Rebuilt from the screen XML that FnAssgnEvToStr serialised, so the validated
                    ' XML and the queued XML come from the same dataset.
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    'First of all if any validation fails then do not proceed and exit the code there only
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    ' The mandatory-field and date checks run only when the record has an account
                    ' id.
                    If dsobj.Tables("SAM_tERT").Rows(0)("Acctid") <> "" Then
                        ' Today's date is taken at midnight through a string round trip. For
                        ' example, at 15:30 dtCurrent is 00:00 of the same day, so a start date of
                        ' today passes and yesterday's fails.
                        Dim CurrentDateTime As DateTime = DateTime.Now
                        Dim dtCurDate As DateTime = CurrentDateTime.Date
                        str = dtCurDate.ToString()
                        dtCurrent = Convert.ToDateTime(str)
                        ' Any empty mandatory field adds a V023 message and sets status "1".
                        ' Processing continues, so the date checks below can add further messages.
                        If dsobj.Tables("SAM_tERT").Rows(0)("Policostdt") = "" Or
                            dsobj.Tables("SAM_tERT").Rows(0)("Policoendt") = "" Or
                             dsobj.Tables("SAM_tERT").Rows(0)("Poliprstdt") = "" Or
                             dsobj.Tables("SAM_tERT").Rows(0)("Poliprendt") = "" Or
                            dsobj.Tables("SAM_tERT").Rows(0)("Lstprpaidt") = "" Or
                             dsobj.Tables("SAM_tERT").Rows(0)("Lstnxtdudt") = "" Or
                               dsobj.Tables("SAM_tERT").Rows(0)("Insurtype") = "" Or
                               dsobj.Tables("SAM_tERT").Rows(0)("Insuexecby") = "" Or
                               dsobj.Tables("SAM_tERT").Rows(0)("Polino") = "" Or
                               dsobj.Tables("SAM_tERT").Rows(0)("policer") = "" Or
                             dsobj.Tables("SAM_tERT").Rows(0)("Policynatur") = "" Or
                             dsobj.Tables("SAM_tERT").Rows(0)("Prpayfr") = "" Or
                             dsobj.Tables("SAM_tERT").Rows(0)("Addrdetail") = "" Then
                            StrMsgParam = "Fill all the Policy date or premium dates and mandatory fields--"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            errMsg1 = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", errMsg1, "")
                            StrLclRet(0) = "1"
                        End If

                        ' The dates are compared only when all six are filled. Convert.ToDateTime
                        ' parses with the current culture, and text it cannot parse throws; the
                        ' exception propagates.
                        If dsobj.Tables("SAM_tERT").Rows(0)("Policostdt") <> "" And
                             dsobj.Tables("SAM_tERT").Rows(0)("Policoendt") <> "" And
                             dsobj.Tables("SAM_tERT").Rows(0)("Poliprstdt") <> "" And
                             dsobj.Tables("SAM_tERT").Rows(0)("Poliprendt") <> "" And
                            dsobj.Tables("SAM_tERT").Rows(0)("Lstprpaidt") <> "" And
                             dsobj.Tables("SAM_tERT").Rows(0)("Lstnxtdudt") <> "" Then
                            Policodstdate = Convert.ToDateTime(dsobj.Tables("SAM_tERT").Rows(0)("Policostdt"))
                            Policodendate = Convert.ToDateTime(dsobj.Tables("SAM_tERT").Rows(0)("Policoendt"))
                            Poliprstdate = Convert.ToDateTime(dsobj.Tables("SAM_tERT").Rows(0)("Poliprstdt"))
                            Poliprendate = Convert.ToDateTime(dsobj.Tables("SAM_tERT").Rows(0)("Poliprendt"))
                            Lstprpaidate = Convert.ToDateTime(dsobj.Tables("SAM_tERT").Rows(0)("Lstprpaidt"))
                            Lstnxtdudate = Convert.ToDateTime(dsobj.Tables("SAM_tERT").Rows(0)("Lstnxtdudt"))
                            ' Policy start, premium start and last premium paid dates must not
                            ' fall before today. Each failing rule appends its own V023 message.
                            If dtCurrent > Policodstdate Or dtCurrent > Poliprstdate Or
                               dtCurrent > Lstprpaidate Then
                                StrMsgParam = "Date must be equal or greater than current date--"
                                strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                                errMsg1 = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", errMsg1, "")
                                StrLclRet(0) = "1"
                            End If
                            ' Only a start date later than the end date fails, so equal dates
                            ' pass. For example, start on the 11th and end on the 10th fails; both
                            ' on the 10th passes.
                            If Policodstdate > Policodendate Then
                                StrMsgParam = "Policy End date must be greater than than policy start date--"
                                strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                                errMsg1 = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", errMsg1, "")
                                StrLclRet(0) = "1"
                            End If
                            If Poliprstdate > Poliprendate Then
                                StrMsgParam = "Policy premium End date must be greater than than policy premium start date--"
                                strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                                errMsg1 = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", errMsg1, "")
                                StrLclRet(0) = "1"
                            End If
                            ' The last premium paid date must not be later than the next due date,
                            ' compared the same way.
                            If Lstprpaidate > Lstnxtdudate Then
                                StrMsgParam = "Last Next due date must be greater than than Last premium start date--"
                                strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                                errMsg1 = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", errMsg1, "")
                                StrLclRet(0) = "1"
                            End If
                        End If
                    End If

                    ' The copy drops the two control tables. Both must be present, because
                    ' DataTableCollection.Remove throws when the named table does not exist.
                    dsnew = ds.Copy()
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    ' This serialised input is what FnInsertUnAuth stores in the queue for later
                    ' approval.
                    strscreenxml = objthedll.FnDSToXML(ds)
                    If StrLclRet(0) = "-1" Then
                        ' The queue insert and, for GC, the draft deletion share one transaction,
                        ' so a failed draft deletion also undoes the queue insert.
                        objDATxn.FuncBeginTransaction(strunqid, UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg
                            ' Element 1 is assigned twice; the XML reply built here is the value
                            ' that remains.
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            StrLclRet(0) = "-1"
                        End If
                        If strmode = "GC" And StrLclRet(0) = "-1" Then
                            ' A record created from a draft removes that draft, keyed by the
                            ' HDU_PK_ID read from the input.
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If Not StrLclRet(0) = "-1" Then
                                strupdretrn = "0"
                            End If
                        End If
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If

                    Else
                        ' Status "1" from the local checks gets an extra generic V023 "Record"
                        ' message. Any other status replaces StrErrMsg with the business layer's
                        ' envelope, dropping messages appended earlier.
                        If StrLclRet(0) = "1" Then
                            StrMsgParam = "Record"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            strres = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strres, "")
                            StrLclRet(0) = "1"
                        Else
                            StrErrMsg = StrLclRet(1)
                        End If
                    End If
                    ' The reply echoes the input (dsobj) with all accumulated messages. NC and GC
                    ' return StrLclRet, so their status is that of the last step that wrote it.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    FnSetToDB = StrLclRet
                    ' Exit Function still runs Finally, which rolls back if TxnFlag is set and
                    ' closes the connection.
                    Exit Function

                Case "MC"

                    Dim strsigcnt As Integer = 0
                    Dim strupdflag As String = "Y"
                    Dim strBrXml As String
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    strBrXml = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    'First of all if any validation fails then do not proceed and exit the code there only
                    strbr = objbl.FnRecValdtn(strunqid, strBrXml)
                    strscreenxml = objthedll.FnDSToXML(ds)

                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    'This condition checks whether the Business validations are successful or no
                    'If any of the BR Validation condition fails then this block would not be successful
                    If StrLclRet(0) = "-1" Then
                        'Begin the txn scope 
                        objDATxn.FuncBeginTransaction(strunqid, UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        ' Queues the modified record for approval. A failed insert sets
                        ' strupdretrn to "0", which leads to rollback below.
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            StrLclRet(0) = "-1"
                        Else
                            strupdretrn = "0"
                        End If
                    Else
                        If StrLclRet(0) = "1" Then
                            StrMsgParam = "Record"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            strres = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strres, "")
                        Else
                            StrErrMsg = StrLclRet(1)
                        End If
                        ' Validation failed before any transaction began, so "1" leads to neither
                        ' commit nor rollback below.
                        strupdretrn = "1"
                        StrRet(0) = "1"
                    End If
                    If strmode = "GC" Then
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If Not StrLclRet(0) = "-1" Then
                            strupdretrn = "0"
                        End If
                    End If
                    ' strupdretrn starts at "-1", so a successful queue insert commits here.
                    If strupdretrn = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    ElseIf strupdretrn = "0" Then
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
                Case "A"

                    Dim dsApprv As New DataSet()
                    Dim dsApprvRec As New DataSet
                    Dim strAllwNewVerfctn As String = "N"
                    Dim intAuthLvl As Integer = 1
                    Dim strerrcode As String
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    dsnew = ds.Copy()
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    ' The transaction starts before FnApprove. When approval does not return "1",
                    ' TxnFlag stays True and Finally rolls the transaction back.
                    objDATxn.FuncBeginTransaction(strunqid, UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    strArr = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    ' "1" means the queued record is ready to apply. Element 1 is an approval row
                    ' whose first column holds the record XML and whose later columns carry
                    ' approval data.
                    If strArr(0) = "1" Then
                        dsApprv = objthedll.FnXMLToDS(strArr(1))
                        dsApprvRec = objthedll.FnXMLToDS(dsApprv.Tables(0).Rows(0)(0))
                        ds = dsApprvRec.Copy()
                        ' Column 0 is skipped because it holds the record XML itself. For example,
                        ' an approval row with 3 columns adds columns 1 and 2 to the record's
                        ' first table as string columns; a name already present makes Columns.Add
                        ' throw.
                        For i As Integer = 1 To dsApprv.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsApprv.Tables(0).Columns(i).ToString(), dsApprv.Tables(0).Rows(0)(i))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strxml = objthedll.FnDSToXML(ds)
                        ' Applies the approved record at authorization level 1 with new
                        ' verification off.
                        StrLclRet = objdal.FnUpdLONAct(strMnuID, strunqid, strxml, strDtTime, strUsrID, AllowOverride, strAllwNewVerfctn, intAuthLvl, strmode, strLang)
                        ' The queue entry is removed in the same transaction whether or not the
                        ' update succeeded. Both results must be "-1" to commit.
                        strunauthreq = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If StrLclRet(0) = "-1" And strunauthreq(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                        ' The message reports whether both the update and the queue removal
                        ' succeeded and were committed.
                        If StrLclRet(0) = "-1" And strunauthreq(0) = "-1" Then
                            strerrcode = "P003"
                        Else
                            strerrcode = "E014"
                        End If
                    Else
                        ' Codes 2 to 5 from FnApprove map to process messages. For any other code,
                        ' strerrcode is still Nothing when it is passed to the resource lookup.
                        If strArr(0) = "2" Then
                            strerrcode = "P003"
                        ElseIf strArr(0) = "3" Then
                            strerrcode = "P009"
                        ElseIf strArr(0) = "4" Then
                            strerrcode = "P010"
                        ElseIf strArr(0) = "5" Then
                            strerrcode = "P007"
                        End If
                    End If
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strerrcode, "PROCESS", objthedll.FNReadResource(strerrcode, strLang, "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                Case "NF"
                    objDATxn.FuncBeginTransaction(strunqid, UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' Saves the screen XML as a new draft under the menu and the record key. The
                    ' draft layer's reply becomes StrRet, so its status is what NF returns.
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
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' Overwrites the existing draft identified by HDU_PK_ID with the current
                    ' screen XML.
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
                    Dim strAllwVerfctn As String = "R"
                    Dim intAuthLvl As Integer = 1
                    objDATxn.FuncBeginTransaction(strunqid, UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' The rejection is performed before the screen XML is parsed, inside the
                    ' transaction opened just above.
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    strxml = objthedll.FnDSToXML(ds)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' If FnReject does not return "-1", the reply carries E001 and status 0, and the
                    ' transaction is left for the Finally block to roll back.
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
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                        StrRet(0) = "0"
                    End If
            End Select
            ' For MC, A, NF, GF and R, the XML reply is rebuilt here from dsobj with every
            ' accumulated message, replacing the element 1 set inside those branches.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            FnSetToDB = StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back a transaction left open by an exception or by a branch that did not
            ' commit or roll back, such as R or A on failure.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the record only for tag "D". For any other tag, no connection or transaction is
    ''' opened, and element 0 of the reply is whatever StrLclRet holds from earlier work on this
    ''' instance.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try

            Dim strArr(2) As String
            Dim strDelRetcode As Boolean = False
            Dim strassetcode, strtemp1 As String
            Dim strAuthStatus As String
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            ' Read before the mode check, so the first input table must have an AssetCode column
            ' on every call; a missing column makes the row indexer throw.
            strassetcode = dsobj.Tables(strTblName).Rows(0)("AssetCode")

            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, UdtTransactionLevel.ReadCommitted)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml)
                strtemp1 = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema
                strAuthStatus = "Y"
                ' Deletes by screen id and the "BrID|PrdID|AcctID" key, with authorization status
                ' "Y".
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strAuthStatus, strDelRetcode)
                ' A status other than "-1" leaves the transaction open, and Finally rolls it back.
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
            strArr(0) = StrLclRet(0)
            strArr(1) = StrLclRet(1)
            FnDeleteFrmDB = strArr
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
    ''' Adds a string column to the first table and sets its value in row 0. The table must already
    ''' have a row, and the column name must not exist yet.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Schema passed to FuncGetXMLString when parsing, and copied to the business and data layers
    ''' before validation and updates. It must be set before any entry point is called.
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

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    '************************************************************************************************
    'Purpose		:Sets some common values from the Unique string
    'Input		    :Unique String and the Collection array which we are using to store the values
    'Outputs	    :The collection array is populated with the common values like user name etc..
    '				And a dataset in the Database format
    'Calls		    : WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FuncGetXMLString
    '************************************************************************************************
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DSet As DataSet)
        Try
            Dim dsEvent As New DataSet

            ' DSet is ByRef, so this replaces the caller's dataset (dsobj) with a fresh one before
            ' parsing.
            DSet = New DataSet

            ' The message is parsed twice: first into the event collection and the record dataset
            ' using the screen schema, then to extract the event table into dsEvent.
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DSet, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsEvent, DSet, StrErrMsg)
            strScrID = dsEvent.Tables(0).Rows(0)("evScrId")
            strUsrID = dsEvent.Tables(0).Rows(0)("evUsrId")
            ' evOprtnTag becomes strmode, the tag that FnFetchFrmDB, FnSetToDB and FnDeleteFrmDB
            ' branch on.
            strmode = dsEvent.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dsEvent.Tables(0).Rows(0)("evMnuId")
            strlogtime = dsEvent.Tables(0).Rows(0)("evLogTime")
            strDtTime = dsEvent.Tables(0).Rows(0)("evDateTime")
            strLang = dsEvent.Tables(0).Rows(0)("evUsrBrwLang")
            ' The first parsed table is taken as the record table. Its name is used below for the
            ' key columns, and FnDeleteFrmDB uses it for AssetCode.
            strTblName = DSet.Tables(0).TableName
            ' The key for connections and transactions in objDATxn. For example, user "U1", screen
            ' "S5" and date-time "T9" give "U1S5T9".
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
            ' The record key used for queue and draft operations. For example, BrID "001", PrdID
            ' "02" and AcctID "345" give "001|02|345".
            strScrMVal = DSet.Tables(strTblName).Rows(0)("BrID") & "|" &
                DSet.Tables(strTblName).Rows(0)("PrdID") & "|" &
                DSet.Tables(strTblName).Rows(0)("AcctID")
            strBrID = DSet.Tables(strTblName).Rows(0)("BrID")
            strPrdID = DSet.Tables(strTblName).Rows(0)("PrdID")
            strAcctID = DSet.Tables(strTblName).Rows(0)("AcctID")
            ' Serialises the parsed record. The branches rebuild ds from this XML, and it is what
            ' gets queued or saved as a draft.
            strscreenxml = objthedll.FnDSToXML(DSet)
            ' Every input must carry a TBLCONTROLDEF table with HDU_PK_ID; a missing table gives
            ' Nothing here and the row access throws.
            strPKID = DSet.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            stropbrid = dsEvent.Tables(0).Rows(0)("evBrId")


        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Asks the sequence generator for the next value for a purpose and, optionally, a branch, and
    ''' returns the Value column of the first row.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Dim dsRet, Ds2 As DataSet
        Try
            dsRet = New DataSet
            Ds2 = New DataSet
            Dim objSeqGen As FRW.TTSeqCreator.DAComCon_SeqCreator = Me.objSeqGen
            dsRet = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID))
            If dsRet.Tables.Count > 0 Then
                If dsRet.Tables(0).Rows.Count > 0 Then
                    Dim strCode As String = dsRet.Tables(0).Rows(0)("Value")
                    Return strCode
                End If
            End If
            ' Reached only when the generator returns no table or no row; the function then ends
            ' without a value and returns Nothing.
            objSeqGen = Nothing
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            ds = New DataSet
            ' The component is initialised before each list request. The list is read under
            ' strunqid, so it uses the unique id of the most recently parsed message.
            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose)
            Return objthedll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function
    '************************************************************************************************
    'Purpose		: This function is used when the process is create new.For a given Branch Code 
    '                 at the time of modify it checks whether the user as modified the code or it 
    '                 is system generated code.
    'Input		    : strUniqueID, strCurVal, strPurpose, strBrID as string
    '************************************************************************************************
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim ds As New DataSet
            Dim ds2 As New DataSet
            Dim strRes As String
            Dim objSeqGen As FRW.TTSeqCreator.DAComCon_SeqCreator = Me.objSeqGen
            ' SetNextValue reports in Changed whether the generated value differs from the one
            ' supplied.
            ds2 = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
            ' A Changed other than "0" replaces the caller's value. For example, strCurVal "A7"
            ' with Changed "1" and Value "A8" returns "A8"; with Changed "0" it returns "A7".
            If ds2.Tables(0).Rows(0)("Changed") <> "0" Then
                strRes = ds2.Tables(0).Rows(0)("Value")
            Else
                strRes = strCurVal
            End If
            Return strRes
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim dsInit As New DataSet
            ' This local array hides the class field, so initialising the page leaves the shared
            ' reply untouched.
            Dim StrLclRet(2) As String
            dsInit.DataSetName = "DETAIL"
            ' The dataset is named DETAIL before parsing, and the screen schema shapes the tables
            ' that are filled.
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsInit, StrErrMsg, _ScrXmlSchema)
            ' The operator's branch from the event (evBrId) is written both as the operating
            ' branch and as the record's branch, so a new record starts in the user's branch.
            dsInit.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsInit.Tables("SAM_tERT").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            StrLclRet(0) = "-1"
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsInit, StrErrMsg)
            Return StrLclRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            ' Parses into the shared ds field, which is not cleared first.
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            'based on the checkbox option disable/enable the events
            If ds.Tables(0).Rows(0)("SecAmtChk") = "Y" Then
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_ENB")
            Else
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_DSB")
                ds.Tables(0).Rows(0)("SecPercentLBound") = 0
                ds.Tables(0).Rows(0)("SecPercentUBound") = 0
            End If
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            ' Returns the shared StrRet array, so a later call on this instance that writes StrRet
            ' also changes the array the caller holds.
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Caption data copied to the business layer together with ScrXmlSchema before each validation.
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
