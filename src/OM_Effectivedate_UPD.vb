' Serves one account screen through a queued write flow: FnFetchFrmDB reads or validates data for
' the operation tag, FnSetToDB writes, and FnDeleteFrmDB deletes. Each of these three calls
' FnAssgnEvToStr first. It parses the incoming XML and fills the shared fields (tag, ids, unique
' id, key string, screen XML) that every later step reads, so it must run before any connection is
' opened. NC, GC and MC hand the screen XML to objuna's queue, and A takes it back with FnApprove,
' writes it with FnLneffdt_INS and deletes the queue entry. Replies are string arrays: element 0
' holds the status code, with "-1" on the success path, and element 1 holds XML built from
' colnEntVar, a DataSet and the accumulated StrErrMsg.
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.BL_Loans
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_Loans

Public Class OM_Effectivedate_UPD
#Region "variable"
    ''' <summary>
    ''' Starts as an empty ERRMSG element. Each FuncAppendMessage result is stored back here, so
    ''' messages from several steps of one call add up and travel together in the reply.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema, _ScrXmlCaption As String
    ''' <summary>
    ''' Serialized screen DataSet set by FnAssgnEvToStr; most branches parse it again into ds
    ''' instead of reusing dsobj.
    ''' </summary>
    Private strscreenxml As String
    Private strconn As String
    ''' <summary>
    ''' Built by FnAssgnEvToStr from user id, screen id and event date-time, then passed as the
    ''' first argument to every connection, transaction and data call in this class, so they all
    ''' address the connection opened under it.
    ''' </summary>
    Private strunqid As String
    ''' <summary>
    ''' Declared with upper bound 2, giving three slots; only slot 0 (status code) and slot 1 (reply
    ''' XML) are used. Branches that assign a returned array replace it entirely, so its length then
    ''' follows the called method.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft As String
    Private strstatus As String
    ''' <summary>
    ''' Same slot layout as StrRet. After an assignment such as strRes = StrLclRet, both names refer
    ''' to one array, so a write through either shows in both.
    ''' </summary>
    Private StrLclRet(2) As String
    Private StrLclBR(2) As String
    Private strmode As String
    Private strCrtdBy, strDtTime, strScrChangXML As String
    ''' <summary>
    ''' Key string made of BrID, PrdID and AcctID joined by "|". For example "01", "L2" and "900"
    ''' give "01|L2|900". It is the key given to the queue, approve, reject and delete calls.
    ''' </summary>
    Private strScrMVal, strScrID, strUsrID, strKyFlds As String
    Private strPKID As String
    Private strTblName As String
    Private strid As String
    Private strMsgID As String
    Private strlinkid As String
    Private stropbrid As String
    Private strdispfld As String = ""
    Private strtxnflag As String
    Private strMnuID As String
    Private strxml, strxml2 As String
    Private strScrMnVal As String
    Private strlogtime As String
    ''' <summary>
    ''' Entity collection filled by FuncGetXMLString and read back by FuncSetXMLString, so event
    ''' values parsed from the request reappear in each reply.
    ''' </summary>
    Private colnEntVar() As Collection
    Private dsnew As New DataSet
    ''' <summary>
    ''' Screen DataSet parsed by FnAssgnEvToStr; error replies and the closing FnSetToDB reply are
    ''' built from it rather than from ds.
    ''' </summary>
    Private dsobj As New DataSet
    Private dsapp As New DataSet
    Private dsby As New DataSet
    Private dsdraft As New DataSet
    Private ds As New DataSet
    Private dsHis As New DataSet
    Private dssel As New DataSet
    Private dsun As New DataSet
    Private dt As New DataTable
    ''' <summary>
    ''' True from FuncBeginTransaction until a commit or rollback in the branch. The Finally blocks
    ''' roll back while it is still True, which covers exceptions and branches that leave the
    ''' transaction open.
    ''' </summary>
    Private TxnFlag As Boolean
    Private StrMsgParam As String
    Private strerrmsg1 As String
    Private strBrID, strPrdID, strAcctID, strmsgparam1, strmsgparam2, strerrmsgBR As String
    Dim objdal As New DAL_Loans.DAL_Effectivedate_UPD
    Private objxmlmsg As New clsXMLMessage
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New clsWELNONOGEN
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objtheysdll As New StrManip
    Dim objdraft As New DAL_Draft
    Dim objuna As New TTUnAuthorized
    Dim objDATxn As New DAComCon
    Dim objthedll As New StrManip
    Dim objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objbl As New BL_Loans.BL_Effectivedate_UPD
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim strLang As String

    Dim objbr As New BRValidation.ClsBRValidation

    ''' <summary>
    ''' Reads or validates according to the operation tag parsed from XMLStr. A tag not handled
    ''' below returns strRes with empty slots, and the Finally block closes the connection on every
    ''' path.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Dim strRes(2) As String
        Try
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' Opened only after FnAssgnEvToStr has set strunqid and strconn; a parse exception
            ' still reaches Finally, which calls FuncCloseConnection.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "N"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Tag N validates the raw request through FnRecValdtn1 after handing the
                    ' schema and caption to objbl.
                    StrLclRet = objbl.FnRecValdtn1(strunqid, XMLStr)
                    ' strRes now refers to the same array as StrLclRet.
                    strRes = StrLclRet
                    ' ds1 must be parsed here, before the next lines overwrite slot 1 of the
                    ' shared array with reply XML; in the other order the lookup result would be
                    ' lost.
                    Dim ds1 As DataSet = objthedll.FnXMLToDS(StrLclRet(1))
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    strRes(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                    If StrLclRet(0) = "-1" Then
                        If (strRes(0) = "-1") Then
                            ' Copies eight values from the first row of the validation result into
                            ' row 0 of SAM_tERT, renaming where the columns differ (depeffdt to
                            ' Effectivedt, INTFreq to freq). Both tables need a row or an
                            ' exception is thrown.
                            ds.Tables("SAM_tERT").Rows(0).Item("Effectivedt") = ds1.Tables(0).Rows(0).Item("depeffdt")
                            ds.Tables("SAM_tERT").Rows(0).Item("depamt") = ds1.Tables(0).Rows(0).Item("DepAmt")
                            ds.Tables("SAM_tERT").Rows(0).Item("perdmnth") = ds1.Tables(0).Rows(0).Item("PerdMnth")
                            ds.Tables("SAM_tERT").Rows(0).Item("matdt") = ds1.Tables(0).Rows(0).Item("matdt")
                            ds.Tables("SAM_tERT").Rows(0).Item("ROI") = ds1.Tables(0).Rows(0).Item("ROI")
                            ds.Tables("SAM_tERT").Rows(0).Item("freq") = ds1.Tables(0).Rows(0).Item("INTFreq")
                            ds.Tables("SAM_tERT").Rows(0).Item("matamt") = ds1.Tables(0).Rows(0).Item("MatAmt")
                            ds.Tables("SAM_tERT").Rows(0).Item("matamtchk") = ds1.Tables(0).Rows(0).Item("matamtchk")
                            strRes(0) = "-1"
                            ' Reply rebuilt from ds so the filled values are returned with status
                            ' "-1".
                            strRes(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            ' Failure path: message V023 is appended with "Record" as its
                            ' parameter, and the reply is built from dsobj, returning the request
                            ' data with status "1".
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim strparam As String = clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strparam)
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            strRes(0) = "1"
                            strRes(1) = XMLStr
                        End If
                    Else
                        ' Same V023 reply as above, reached when FnRecValdtn1 answers anything but
                        ' "-1".
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        Dim strparam As String = clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strparam)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        strRes(0) = "1"
                        strRes(1) = XMLStr
                    End If
                Case "M"
                    ' Tag M parses the screen XML into ds and validates it. "-1" leads to the
                    ' lookup below, "0" returns the validator's message, and any other code falls
                    ' through to the queue lookup further down.
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        ' Looks up data keyed by the branch, product and account ids read from the
                        ' request.
                        Dim strs() As String = objdal.FnLngetSecValdata(strunqid, strBrID, strPrdID, strAcctID)
                        Dim ds1 As DataSet = objthedll.FnXMLToDS(strs(1))
                        Dim ds2 As DataSet = New DataSet
                        Dim dt1 As New DataTable
                        If (strs(0) = "-1") Then
                            ' Only SecId, PropId and RezVal are filled from the lookup; all other
                            ' screen values stay as sent.
                            ds.Tables("SAM_tERT").Rows(0).Item("SecId") = ds1.Tables(0).Rows(0).Item("SecId")
                            ds.Tables("SAM_tERT").Rows(0).Item("PropId") = ds1.Tables(0).Rows(0).Item("PropId")
                            ds.Tables("SAM_tERT").Rows(0).Item("RezVal") = ds1.Tables(0).Rows(0).Item("RezVal")
                            strRes(0) = "-1"
                            strRes(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            strRes(0) = "1"
                            ' A failed lookup appends V017 with its resource text and returns
                            ' status "1" with the request data.
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                            strRes(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return strRes
                        End If
                        Return strRes
                    ElseIf StrLclRet(0) = "0" Then
                        ' On "0" the validator's slot 1 is taken whole as the message XML,
                        ' replacing whatever StrErrMsg held, and the reply goes out with status
                        ' "1".
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                        'refer 5 in clsXMLMessage class
                    End If
                    ' Asks the queue for an entry under this menu, key string and operator branch.
                    strRes = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                    ' Code "6" appends P009 and keeps the current ds in the reply.
                    If (strRes(0) = "6") Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"))
                        strRes(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ElseIf Not (strRes(0) = "0") Then
                        ' Any other code except "0" carries the queued record: the first cell of
                        ' its first table holds saved screen XML, which is parsed again into ds.
                        dsun = objthedll.FnXMLToDS(strRes(1))
                        ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0)(0))
                        ' The method returns here only when the queued data has rows; otherwise
                        ' control reaches the final Return with strRes as the queue call left it.
                        If ds.Tables(0).Rows.Count > 0 Then
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                            strRes(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return strRes
                        End If
                    Else
                        'refer 4 in clsXMLMessage class
                    End If
                Case "U"
                    ' Tag U reads the queued entry by the HDU_PK_ID key from TBLCONTROLDEF.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim strunauth() As String = objuna.FnGETUnAuth(strunqid, strPKID)
                    ' The first cell of the result holds saved screen XML, which becomes dsun.
                    ' This branch always answers "-1".
                    dsobj = objthedll.FnXMLToDS(strunauth(1))
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0))
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    Dim x As String = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    strRes(0) = "-1"
                    strRes(1) = x
                Case "V"
                    Dim strs() As String
                    Dim dt As New DataTable
                    'to validate with respect to the application date
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Tag V validates dsobj rebuilt as XML. Here a "-1" from FnRecValdtn ends with
                    ' message V002 (parameter "BrID, PrdID, AcctID") and status "1"; a "0" returns
                    ' the validator's message.
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) = "-1" Then
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        Dim strparam As String = clsXMLMessage.FnAssgnMsgParam("BrID, PrdID, AcctID", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strparam)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                        'refer 5 in clsXMLMessage class
                    End If
                    ' Fngetdata is keyed by the three account ids; any code other than "1" is
                    ' treated as data found.
                    strs = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
                    If strs(0) <> "1" Then
                        dssel = objthedll.FnXMLToDS(strs(1))
                        ' Copy is needed because a DataTable can belong to only one DataSet, and
                        ' Tables.Add throws ArgumentException for a table still owned by dsobj.
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dssel.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                        strRes(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                        ' The integer -1 is implicitly converted to the string "-1" in the string
                        ' array.
                        strRes(0) = -1
                        Return strRes
                    Else
                        'label is not existing t hen throw warning
                        strRes(0) = "1"
                        ' Code "1" appends P019 and returns the request data with status "1".
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        strRes(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return strRes
                    End If
                Case "H"
                    'added for history
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' Tag H fetches rows for the HDU_PK_ID key through FnGetHist.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim strghis() As String = objdal.FnGetHist(strunqid, strPKID)
                    If strghis(0) <> "1" Then
                        dsHis = objthedll.FnXMLToDS(strghis(1))
                        ' Renamed to SAM_tERT, the same table name the other branches fill, before
                        ' the copied control table is added and the reply is built.
                        dsHis.Tables(0).TableName = "SAM_tERT"
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        strRes(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        strRes(0) = -1
                        Return strRes
                    Else
                        'label is not existing t hen throw warning
                        strRes(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        strRes(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        'refer 14 in clsXMLMessage class
                        Return strRes
                    End If
                Case "G"
                    Dim ds1 As New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    ' Tag G reads the draft stored under HDU_PK_ID; the first cell of its first
                    ' table holds the saved screen XML.
                    Dim strghis() As String = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(strghis(1))
                    ds1 = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0))
                    ' Writes the current key back into the restored control table, so the reply
                    ' carries the key of the draft just read.
                    ds1.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    strRes(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds1, StrErrMsg)
                    strRes(0) = -1
            End Select
            Return strRes
        Catch ex As Exception
            ' Throw without an argument rethrows the exception with its original stack trace.
            Throw
        Finally
            ' Runs on success, early return and exception alike.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Saves according to the operation tag: NC/GC and MC insert into the pending queue, A calls
    ''' FnApprove, R calls FnReject, NF inserts a draft and GF updates one. Exceptions are passed
    ''' on to the caller. Finally rolls back any transaction
    ''' still marked open and always closes the connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsStf As New DataSet
            ' Stays "-1" until a step fails and sets it to "0". NC, GC and MC commit only while it
            ' is still "-1".
            Dim strSeqcd As String = "-1"
            ' Default status. A and R keep it unless one of their failure paths sets "0".
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "NC", "GC"
                    Dim strv, strs, stre As String
                    Dim rowno, n As Integer
                    Dim dsTmp As New DataSet
                    strv = "N"
                    strs = "Y"
                    stre = "N"
                    rowno = 1

                    ' NC and GC parse the screen XML again and rebuild XMLStr from ds.
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    strscreenxml = objthedll.FnDSToXML(ds)

                    ' Copy keeps ds intact while TBLCONTROLDEF and TBLOMTASK are dropped; Remove
                    ' throws ArgumentException if either table is absent from the request.
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)

                    strscreenxml = objthedll.FnDSToXML(ds)

                    StrLclRet(0) = "-1"
                    ' FnValidateMatDt checks the full screen XML before any transaction exists.
                    ' Only "-1" opens one, "1" gives the maturity-date message, and any other code
                    ' returns that call's own message XML.
                    StrLclRet = objdal.FnValidateMatDt(strunqid, strscreenxml)

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True

                        ' StrRet is replaced by FnChkApprv's array, but NC and GC return StrLclRet
                        ' at the end of this case, so StrRet's slots do not reach the caller here.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        ' Stores the full screen XML, control table included, under menu, key
                        ' string and operator branch, together with the display field, user and
                        ' event time.
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid _
                                                 , strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) <> "-1" Then strSeqcd = "0"
                        If strSeqcd = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "", "PROCESS", "Updated Successfully ")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "-1"
                        If (strmode = "GC") Then
                            ' The draft is deleted by HDU_PK_ID after the insert and before the
                            ' commit decision.
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                strSeqcd = "0"
                            End If
                        End If

                        ' NC commits only when the queue insert returned "-1", and GC only when the
                        ' draft delete did too.
                        If strSeqcd = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                            StrLclRet(0) = "0"
                        End If
                    ElseIf StrLclRet(0) = "1" Then
                        ' The maturity failure appends a fixed "Check Maturity Date" text with an
                        ' empty message code and answers "1".
                        StrMsgParam = "Check Maturity Date"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        Dim strparam As String = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "", "VALIDATION", "Check Maturity Date")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(0) = "1"
                    Else
                        ' For any other code, slot 1 of the maturity check is taken whole as the
                        ' message XML.
                        StrErrMsg = StrLclRet(1)
                    End If
                    ' NC and GC return here, skipping the shared ending below. Slot 0 is "-1"
                    ' after a commit, "0" after a rollback, "1" on the maturity failure, or the
                    ' check's own code otherwise.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                Case "MC"

                    Dim y As Integer = 0
                    Dim strc As String = "Y"

                    ds = objthedll.FnXMLToDS(strscreenxml)
                    Dim st As String = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    'refer 4 in clsXMLMessage class
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' MC validates twice, first the XML rebuilt from ds and then the incoming
                    ' XMLStr; only the second result decides the branch.
                    Dim stds() As String = objbl.FnRecValdtn(strunqid, st)
                    strscreenxml = objthedll.FnDSToXML(ds)

                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        'Checking for Unauthorized Record
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid _
                            , strdispfld, strUsrID, strDtTime, strscreenxml)
                        ' As in NC, a failed queue insert sets strSeqcd to "0" and suppresses
                        ' message P006.
                        If StrLclRet(0) <> "-1" Then strSeqcd = "0"
                        If strSeqcd = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        ' On a failed validation its slot 1 becomes the message XML and its code
                        ' becomes strSeqcd. That code is not "-1" here, so StrRet(0) ends as "0".
                        StrErrMsg = StrLclRet(1)
                        strSeqcd = StrLclRet(0)
                    End If
                    If (strmode = "GC") Then
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If StrLclRet(0) <> "-1" Then
                            strSeqcd = "0"
                        End If
                    End If
                    If (strSeqcd = "-1") Then

                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
                Case "A"
                    Dim strs() As String
                    Dim dsuna As New DataSet
                    Dim ds1 As New DataSet
                    Dim str, statusitem As String
                    Dim strv As String = "N"
                    Dim rowno As Integer = 1
                    ' Tag A parses the screen XML and builds the trimmed copy as NC does before
                    ' opening the transaction.
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' FnApprove receives the same menu, key string and branch as the queue insert,
                    ' plus the approving user and time.
                    strs = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)

                    ' Only "1" carries a pending record. For "2" to "5" nothing is committed, so
                    ' the Finally block rolls back the open transaction. A rolled-back approval
                    ' and "3" to "5" answer "0"; "2" keeps the "-1".
                    If strs(0) = "1" Then
                        ' The queued data's first cell holds the saved screen XML. It is parsed,
                        ' and its copy replaces ds so the rest of the queued row can be added to
                        ' it.
                        dsuna = objthedll.FnXMLToDS(strs(1))
                        ds1 = objthedll.FnXMLToDS(dsuna.Tables(0).Rows(0)(0))
                        ds = ds1.Copy
                        ' Column 0 holds the XML, so the loop starts at 1 and adds every other
                        ' column of the queued row as a string column of ds. A queued row (xml,
                        ' C1, C2) adds C1 and C2 to row 0 of ds's first table.
                        For intLbCtr As Integer = 1 To (dsuna.Tables(0).Columns.Count - 1)
                            FnAssignToDS(ds, dsuna.Tables(0).Columns(intLbCtr).ToString, dsuna.Tables(0).Rows(0).Item(intLbCtr))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        str = objthedll.FnDSToXML(ds)
                        ' The write and the queue deletion both run before the commit decision;
                        ' the queue delete runs even when the write failed, and a commit needs
                        ' "-1" from both.
                        StrLclRet = objdal.FnLneffdt_INS(strunqid, str)
                        Dim strsuna() As String = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If StrLclRet(0) = "-1" And strsuna(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                        ' P003 is reported after a commit and E014 after a rollback.
                        If StrLclRet(0) = "-1" And strsuna(0) = "-1" Then
                            statusitem = "P003"
                        Else
                            statusitem = "E014"
                        End If
                    ElseIf strs(0) = "2" Then
                        statusitem = "P003"
                    ElseIf strs(0) = "3" Then
                        statusitem = "P009"
                        StrRet(0) = "0"
                    ElseIf strs(0) = "4" Then
                        statusitem = "P010"
                        StrRet(0) = "0"
                    ElseIf strs(0) = "5" Then
                        statusitem = "P007"
                        StrRet(0) = "0"
                    End If
                    ' The message text is read from the resource for statusitem in the user's
                    ' browser language.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, statusitem, "PROCESS", objthedll.FNReadResource(statusitem, strLang, "MSG"))
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                Case "NF"
                    ' Tag NF stores the screen XML as a draft under menu, key string and branch,
                    ' with display field, user and time.
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid _
                           , strdispfld, strscreenxml, strUsrID, strDtTime)

                    If (StrRet(0) = "-1") Then
                        ' P005 on success, Err001 on failure. The draft call's slot 0 then decides
                        ' commit or rollback.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))

                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "Err001", "validation", objthedll.FNReadResource("Err001", strLang, "MSG"))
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
                    ' Tag GF starts from an empty DataSet; slot 1 built from it is replaced by the
                    ' shared ending below.
                    ds = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' Updates the draft stored under HDU_PK_ID with the current screen XML,
                    ' display field, user and time.
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If (StrRet(0) = "-1") Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))

                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objthedll.FNReadResource("E001", strLang, "MSG"))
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
                    Dim statusitem, str As String
                    Dim stre As String = "R"
                    Dim rowno As Integer = 1
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' Tag R rejects the queued entry under the same menu, key string and branch
                    ' used for the insert.
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    str = objthedll.FnDSToXML(ds)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' A "-1" from FnReject leads to the commit. Any other code answers "0" with
                    ' E001 and leaves the transaction open for the rollback in Finally.
                    If (StrLclRet(0) = "-1") Then
                        ' P004 is appended, and the commit follows because FnReject's code is
                        ' unchanged at the next check.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))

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
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", strLang, "MSG"))
                        StrRet(0) = "0"
                    End If
            End Select
            ' Every tag except NC and GC ends here. Slot 1 is rebuilt from dsobj with all
            ' accumulated messages, replacing any reply XML the branch built, while slot 0 is
            ' StrRet(0).
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)

            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back only a transaction still open, such as after an exception or a failed
            ' approval.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function


    ''' <summary>
    ''' Only mode "D" opens a connection and deletes; element 0 is the delete's own result.
    ''' The screen table must have an AssetCode column. Exceptions are passed on to
    ''' the caller, and Finally rolls back an open transaction.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            '21/08/2010
            Dim strDelRet(2) As String
            ' deleteflag is passed as False to FndeleteAst.
            Dim deleteflag As Boolean = False
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            ' AssetCode is read before the tag is checked, so every call needs that column in the
            ' first screen row.
            Dim strassetcode As String = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")
            If (strmode = "D") Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml)
                Dim str As String = objthedll.FnDSToXML(ds)
                Dim strtxn As String
                objdal.ScrXmlSchema = _ScrXmlSchema
                strtxn = "Y"
                ' Deletes by screen id and key string with the transaction flag "Y" inside the
                ' transaction just opened.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strtxn, deleteflag)

                If StrLclRet(0) = "-1" Then
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))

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
                    ' A failed delete keeps its own slot 1 as the message XML; the open
                    ' transaction is left to the rollback in Finally.
                    StrErrMsg = StrLclRet(1)
                End If
            End If
            ' The reply is built from dsobj with the accumulated messages, and slot 0 carries the
            ' delete's code through.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            strDelRet(1) = StrLclRet(1)
            strDelRet(0) = StrLclRet(0)
            Return strDelRet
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
    ''' Adds ItmName as a string column of the first table and sets it on row 0. Columns.Add throws
    ''' DuplicateNameException when the name already exists, and the rethrow ends an approval in the
    ''' rollback of FnSetToDB's Finally.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Given to FuncGetXMLString when requests are parsed and copied onto objbl and objdal before
    ''' their calls, so it needs to be set before the public methods run.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' ParentScrId, ParentMnuId and ParentXML are only stored and returned by the code here.
    ''' </summary>
    Private _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    Private _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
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


    ''' <summary>
    ''' Parses the request twice: once with the schema into the entity collection and screen
    ''' DataSet, once into an event table. It then copies the event values and account ids into the
    ''' shared fields. The first screen table needs BrID, PrdID and AcctID, TBLCONTROLDEF needs
    ''' HDU_PK_ID, and any missing column or row throws and is rethrown.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsScreen As DataSet)
        Try
            ' A new DataSet is assigned to the ByRef argument, so the caller's dsobj is replaced
            ' rather than appended to.
            dsScreen = New DataSet
            Dim dsEvnt As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, dsScreen, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsEvnt, dsScreen, StrErrMsg)
            strScrID = dsEvnt.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsEvnt.Tables(0).Rows(0).Item("evUsrId")
            strmode = dsEvnt.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsEvnt.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = dsEvnt.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = dsEvnt.Tables(0).Rows(0).Item("evDateTime")
            strLang = dsEvnt.Tables(0).Rows(0).Item("evUsrBrwLang")
            strTblName = dsScreen.Tables(0).TableName
            ' Plain concatenation: user "U7", screen "S12" and event time "T1" give "U7S12T1".
            strunqid = strUsrID + strScrID + strDtTime
            ' The connection string is read from objconfig on every call.
            strconn = objconfig.GetCnStr
            ' BrID "01", PrdID "L2" and AcctID "900" give "01|L2|900".
            strScrMVal = dsScreen.Tables(strTblName).Rows(0).Item("BrID") + "|" + dsScreen.Tables(strTblName).Rows(0).Item("PrdID") + "|" + dsScreen.Tables(strTblName).Rows(0).Item("AcctID")
            strBrID = dsScreen.Tables(strTblName).Rows(0).Item("BrID")
            strPrdID = dsScreen.Tables(strTblName).Rows(0).Item("PrdID")
            strAcctID = dsScreen.Tables(strTblName).Rows(0).Item("AcctID")
            strscreenxml = objthedll.FnDSToXML(dsScreen)
            strPKID = dsScreen.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            stropbrid = dsEvnt.Tables(0).Rows(0).Item("evBrId")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fetches the next sequence value for strPurpose (and branch) as XML and returns the Value of
    ''' its first row. With no table or no row the function ends without Return and yields Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim ds As New DataSet
            Dim dsnew As New DataSet
            ds = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID))
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    Dim strVal As String
                    strVal = ds.Tables(0).Rows(0).Item("Value")
                    Return strVal
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses strunqid from the last FnAssgnEvToStr call, since this method parses nothing itself,
    ''' and calls FuncInitComp before the list lookup. The resulting DataSet is returned as XML.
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
    ''' Offers strCurVal to the sequence and keeps it unless the reply's Changed column differs from
    ''' "0". Current "105" with Changed "1" and Value "106" returns "106"; with Changed "0" it
    ''' returns "105". A reply with no table or row throws.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim ds As New DataSet
            Dim dsnew As New DataSet
            Dim strNewVal As String
            dsnew = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
            If dsnew.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strNewVal = dsnew.Tables(0).Rows(0).Item("Value")
            Else
                strNewVal = strCurVal
            End If
            Return strNewVal
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Parses the request with the schema into a DataSet named DETAIL and sets OprBrID in
    ''' TBLCONTROL and BrID in SAM_tERT to the event's evBrId. It always answers "-1"; both tables
    ''' need a row.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim DsetInit As New DataSet
            Dim StrArr(2) As String
            DsetInit.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, DsetInit, StrErrMsg, _ScrXmlSchema)
            'refer 2,7 in clsXMLMessage class
            DsetInit.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            DsetInit.Tables("SAM_tERT").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            StrArr(0) = "-1"
            StrArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsetInit, StrErrMsg)
            Return StrArr
        Catch ex As Exception
            Throw
        End Try
    End Function

    '27102009
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        ' Parses into the shared ds. SecAmtChk "Y" sets evTASKNAME to TSK_ENB; any other value
        ' sets TSK_DSB and zeroes SecPercentLBound and SecPercentUBound. The reply is written into
        ' the shared StrRet array and returned.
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
    ''' Copied onto objbl before each validation in FnFetchFrmDB and FnSetToDB, together with
    ''' ScrXmlSchema.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
#End Region
End Class
