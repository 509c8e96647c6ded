' Serves a loan security screen's fetch, save, approve, reject, draft and delete requests. Each
' public entry point passes the screen's XML envelope to FnAssgnEvToStr, which fills the shared
' fields: event values, key fields, the main table name and a unique id. It then opens a
' connection under that id and branches on the operation tag held in strmode. Writes go through
' the unauthorised queue, the draft store or the live tables inside a repeatable-read transaction,
' and a Finally block rolls back whatever is still open and closes the connection. Results are
' string arrays whose item 0 is a status code, "-1" on the committed or found paths, and whose
' item 1 is the envelope rebuilt with the messages gathered so far. All request state lives in
' instance fields, so calls on one instance must not overlap.
Imports System.Xml
Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage

Public Class OM_LON_SecTDS

    ''' <summary>
    ''' Each FuncAppendMessage call takes this value and its result replaces it, so messages build
    ''' up in order. It is set to the empty element only here, once per instance, and is never
    ''' restored to it.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim _ScrXmlSchema, _ScrXmlCaption As String
    ''' <summary>
    ''' strunqid is the user id, screen id and date-time joined together in FnAssgnEvToStr. The
    ''' connection, the transaction and every data call are keyed by it.
    ''' </summary>
    Dim strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' Upper bound 2 gives indices 0 to 2. FnSetToDB and FnCallFrmUIEvent return this array, though
    ''' FnSetToDB often replaces it with an array returned by a called method.
    ''' </summary>
    Dim StrRet(2), strdraft, strstatus As String
    Dim StrLclRet(2), StrLclBR(2), strmode As String
    Dim strCrtdBy, strDtTime, strScrChangXML, strScrMVal As String
    Dim strScrID, strUsrID, strKyFlds, strPKID, strTblName As String
    Dim strid, strMsgID, strlinkid, stropbrid As String, strdispfld As String = ""
    Dim strtxnflag, strMnuID, strxml, strxml2, strScrMnVal As String
    Dim strlogtime As String
    ''' <summary>
    ''' FuncGetXMLString fills colnEntVar with the envelope's event entries, and every
    ''' FuncSetXMLString call takes it back to rebuild the outgoing XML.
    ''' </summary>
    Dim colnEntVar() As Collection
    Dim dsnew, dsobj, dsapp, dsby, dsdraft, ds, dsHis, dssel As New DataSet
    Dim dsun As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' Set True right after each BeginTransaction and False after each explicit commit or rollback.
    ''' The Finally blocks roll back when it is still True, which covers exceptions and branches
    ''' that leave the transaction open.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim StrMsgParam, strerrmsg1, strBrID, strPrdID As String
    Dim strAcctID, strmsgparam1, strmsgparam2, strerrmsgBR As String
    Dim objdal As New WELNONO.DAL_Loans.DAL_LON_SecTDS
    Dim objxmlmsg As New FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objtheysdll As New FRW.TTDeveloper.StrManip
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New FRW.TTDeveloper.StrManip
    Dim objconfig As New FRW.CBS_Config.CBS_Config
    Dim objbl As New BL_Loans.BL_LON_SecTDS
    Dim objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim strLang As String
    Dim objbr As New BRValidation.ClsBRValidation
    Dim objTTDepr As New FRW.TTDeveloper.StrManip
    Dim dsOM As DataSet, strprid As String
    Dim _ParentMnuId, _ParentScrId, _ParentXML As String
    ''' <summary>
    ''' Unpacks the envelope, opens the connection and answers one read-style operation: "N" new,
    ''' "M" modify, "U" authorisation view, "V" view, "H" history or "G" get draft. The connection
    ''' is closed in Finally on every path, including the early returns inside the cases.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim strRetErrCode As String()
            Dim strAuthoriseCheckRes As String()
            Dim strXMLTemp As String
            Dim dtTemp As DataTable
            Dim strDraftRes As String()
            ' ReDim (2) gives three empty items. A tag with no matching case returns this array
            ' unchanged.
            ReDim strRetErrCode(2)
            'To Assign the XMLstring and to the collections and ds
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            'To Create the Connection
            objDATxn.FuncCreateConnection(strunqid, strconn)
            'To Fetch the Values from DB
            Select Case strmode
                Case "N" 'Insert Condition
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' From here on strRetErrCode and StrLclRet refer to one array, because an
                    ' array assignment shares the reference. A write through either name changes
                    ' both.
                    StrLclRet = objbl.FnRecValdtn1(strunqid, XMLStr)
                    strRetErrCode = StrLclRet
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    ' The generated value replaces AcctID in row 0 before the validation result is
                    ' looked at. FnGenID returns Nothing when the sequence result has no rows, and
                    ' the named table must exist in the screen XML or this line throws.
                    ds.Tables("Sam_sservicetaxtdsmaster").Rows(0).Item("AcctID") = FnGenID(strunqid, strprid, strBrID)
                    ' The validator's own item 1 is used as the message block for this first
                    ' rebuild.
                    strRetErrCode(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                    ' Validation "-1" returns the dataset with the new AcctID under StrErrMsg. Any
                    ' other code returns V023 with the parameter "Record", status "1", built from
                    ' dsobj as it arrived.
                    If StrLclRet(0) = "-1" Then
                        If strRetErrCode(0) = "-1" Then
                            strRetErrCode(0) = "-1"
                            strRetErrCode(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else

                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            strmsgparam1 = clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgparam1, "")
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            strRetErrCode(0) = "1"
                            strRetErrCode(1) = XMLStr

                        End If
                    Else

                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgparam1, "")
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        strRetErrCode(0) = "1"
                        strRetErrCode(1) = XMLStr

                    End If
                Case "M" 'Modify Condition
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ' FnRecValdtn has three outcomes here: "-1" loads the security values, "0"
                    ' returns the validator's message, and any other code checks the unauthorised
                    ' queue.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        Dim StrResult() As String
                        Dim StrResultDS, StrResultDSBC As DataSet
                        Dim StrResultDT As DataTable

                        ' The security row is looked up by branch, product and account from the
                        ' key fields. The result XML is parsed before its status is checked.
                        StrResult = objdal.FnLngetSecValdata(strunqid, strBrID, strPrdID, strAcctID)
                        StrResultDS = objthedll.FnXMLToDS(StrResult(1), "")
                        StrResultDSBC = New DataSet
                        StrResultDT = New DataTable
                        If StrResult(0) = "-1" Then
                            ' Copies SecId, PropId and RezVal from the first result row into row 0
                            ' of SAM_tERT. Both tables need a row, or the indexer throws.
                            ds.Tables("SAM_tERT").Rows(0).Item("SecId") = StrResultDS.Tables(0).Rows(0).Item("SecId")
                            ds.Tables("SAM_tERT").Rows(0).Item("PropId") = StrResultDS.Tables(0).Rows(0).Item("PropId")
                            ds.Tables("SAM_tERT").Rows(0).Item("RezVal") = StrResultDS.Tables(0).Rows(0).Item("RezVal")

                            strRetErrCode(0) = "-1"
                            strRetErrCode(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            ' No security data was found, so V017 is returned with status "1".
                            strRetErrCode(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                            strRetErrCode(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return strRetErrCode
                        End If
                        Return strRetErrCode
                    ElseIf StrLclRet(0) = "0" Then
                        ' The validator's item 1 becomes the whole message block, and the answer
                        ' is reported with status "1".
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    Else
                        ' Here status "6" means a queue entry exists: P009 is added and "6" is
                        ' returned. Any code other than "0" means the first cell holds a queued
                        ' screen XML, which is parsed and returned when it has rows. Otherwise the
                        ' final Return passes on FnFetchFrmUnAuth's array as it is.
                        strRetErrCode = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)  'To check whether any unauthorized data exists
                        If strRetErrCode(0) = "6" Then '//unauthorised....
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
                            strRetErrCode(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            If Not strRetErrCode(0) = "0" Then
                                dsun = objthedll.FnXMLToDS(strRetErrCode(1), "")
                                ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0)(0), "")
                                If ds.Tables(0).Rows.Count > 0 Then
                                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                    strRetErrCode(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                    Return strRetErrCode
                                End If
                            End If
                        End If
                    End If
                Case "U" 'Authorisation mode
                    ' The queue is keyed by HDU_PK_ID from the control table. dsobj is replaced by
                    ' the queue row, and that row's first cell, a screen XML, becomes the answer
                    ' with status "-1".
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim strUNARes() As String = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(strUNARes(1), "")
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    strXMLTemp = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    strRetErrCode(0) = "-1"
                    strRetErrCode(1) = strXMLTemp
                Case "V"
                    dtTemp = New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Validation is read the other way round here: "-1" gives V002 for the
                    ' parameters "BrID, PrdID, AcctID" with status "1", and "0" passes on the
                    ' validator's message.
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) = "-1" Then
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam("BrID, PrdID, AcctID", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strmsgparam1, "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    Else
                        ' Fngetdata status "1" means no record and gives P019. Any other status
                        ' returns the record with a copy of the control table.
                        strAuthoriseCheckRes = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
                        If strAuthoriseCheckRes(0) <> "1" Then
                            dssel = objthedll.FnXMLToDS(strAuthoriseCheckRes(1), "")

                            ' Copy is needed because a DataTable can belong to only one DataSet,
                            ' and adding one that already belongs to dsobj would throw.
                            dtTemp = dsobj.Tables("TBLCONTROLDEF").Copy
                            dssel.Tables.Add(dtTemp)
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                            strRetErrCode(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                            ' The Integer -1 is converted to the string "-1" when it is stored in
                            ' the String array.
                            strRetErrCode(0) = -1
                            Return strRetErrCode
                        Else
                            strRetErrCode(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                            strRetErrCode(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return strRetErrCode
                        End If
                    End If
                Case "H"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim strHisRes() As String
                    ' FnGetHist is keyed by HDU_PK_ID. Status "1" gives P019, and any other status
                    ' returns the rows.
                    strHisRes = objdal.FnGetHist(strunqid, strPKID)
                    If Not strHisRes(0) = "1" Then
                        dsHis = objthedll.FnXMLToDS(strHisRes(1), "")
                        ' Renaming the first history table to SAM_tERT lets the rebuilt envelope
                        ' treat it as the screen's own table.
                        dsHis.Tables(0).TableName = "SAM_tERT"
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        strRetErrCode(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        strRetErrCode(0) = -1
                        Return strRetErrCode
                    Else
                        strRetErrCode(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        strRetErrCode(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return strRetErrCode
                    End If
                Case "G" 'Get Draft
                    Dim dsGD As DataSet
                    dsGD = New DataSet
                    ' The draft's first cell holds the saved screen XML. HDU_PK_ID is written back
                    ' into that XML's control row so that a later save can find the same draft.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") 'to get primary key from dataset for draft fetch 
                    strDraftRes = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(strDraftRes(1), "")
                    dsGD = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                    dsGD.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID 'after fetching assign to dataset
                    strRetErrCode(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsGD, StrErrMsg)
                    strRetErrCode(0) = -1
            End Select
            ' This return is reached by "N", "U", "G" and by those "M" paths that do not return
            ' earlier.
            Return strRetErrCode
        Catch ex As Exception
            Throw
        Finally
            'To close the Connection
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Unpacks the envelope, opens the connection and performs one write-style operation: "NC"/"GC"
    ''' queue a new record, "MC" queues a modification, "A" approves, "R" rejects, and "NF"/"GF"
    ''' insert or update a draft. Cases that end their transaction early leave TxnFlag False. Any
    ''' transaction still open when the method leaves is rolled back in Finally.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsDCRes As DataSet
        Dim strSaveCmtlines() As String
        Dim lclFlag As String = "-1"
        Try
            dsDCRes = New DataSet
            ' This is the default result code. A refused or rolled-back approval and a refused
            ' reject set "0".
            StrRet(0) = "-1"
            'To Assign the XMLstring and to the collections and ds
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            'To Create the Connection
            objDATxn.FuncCreateConnection(strunqid, strconn)

            'To insert the values into database

            Select Case strmode
                ' Validation decides the path. "-1" queues the record for authorisation in a
                ' transaction, "1" adds V023, and any other code passes on the validator's
                ' message. This case returns StrLclRet directly and skips the common ending.
                Case "NC", "GC" 'New & Confirm
                    Dim strRecStatusInnew = "N"
                    Dim strRecstatusdemand = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    dsnew = ds.Copy
                    ' DataTableCollection.Remove throws when the named table is missing, so the
                    ' screen XML must carry both TBLCONTROLDEF and TBLOMTASK.
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")

                    strxml2 = objthedll.FnDSToXML(dsnew)
                    strscreenxml = objthedll.FnDSToXML(ds)

                    If StrLclRet(0) = "-1" Then

                        objDATxn.FuncBeginTransaction(strunqid, clsFWGenVariables.cnTXNREPEATABLEREAD)
                        TxnFlag = True
                        ' StrRet becomes the array returned by FnChkApprv. Its item 0 is
                        ' overwritten below by the commit or rollback result.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        ' The full screen XML is queued under the key string strScrMVal. Any
                        ' status other than "-1" sets lclFlag to "0", which forces the rollback
                        ' below.
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) <> "-1" Then lclFlag = "0"
                        If lclFlag = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")   '"P006 - Record Inserted successfully and waiting for authorization"
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                        StrLclRet(0) = "-1"
                        ' For "GC" the draft the record came from is deleted by HDU_PK_ID inside
                        ' the same transaction. If that fails, the queue insert is rolled back as
                        ' well.
                        If (strmode = "GC") Then
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If Not StrLclRet(0) = "-1" Then
                                lclFlag = "0"
                            End If
                        End If

                        If lclFlag = "-1" Then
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
                        StrMsgParam = "Record"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgparam1, "")
                        StrLclRet(0) = "1"
                    Else
                        StrErrMsg = StrLclRet(1)
                    End If
                    ' The returned status is what the branch set: "-1" after a commit, "0" after a
                    ' rollback, "1" for V023, or the validator's own code otherwise.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                Case "MC" 'Modify, confirm
                    Dim strOprAllow As Integer = 0
                    Dim strCmtLines As String
                    Dim strRecStatusInmod = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strCmtLines = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Validation runs twice, once on the envelope rebuilt from the parsed screen
                    ' and once on the original XMLStr. The path depends on the second call at 309.
                    strSaveCmtlines = objbl.FnRecValdtn(strunqid, strCmtLines)

                    strscreenxml = objthedll.FnDSToXML(ds)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strunqid, clsFWGenVariables.cnTXNREPEATABLEREAD)
                        TxnFlag = True
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        ' As in "NC", the modified screen XML is queued for authorisation. A
                        ' failed insert sets lclFlag to "0" and leads to the rollback branch.
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) <> "-1" Then lclFlag = "0"
                        If lclFlag = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")   '"P006 - Record Inserted successfully and waiting for authorization"
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                        StrLclRet(0) = "-1"
                    Else
                        ' lclFlag takes the validator's code, so any non-"-1" result reaches the
                        ' rollback branch and the status "0".
                        StrErrMsg = StrLclRet(1)
                        lclFlag = StrLclRet(0)
                    End If
                    If (strmode = "GC") Then
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If Not StrLclRet(0) = "-1" Then
                            lclFlag = "0"
                        End If
                    End If
                    If (lclFlag = "-1") Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
                Case "A" 'Authorise   
                    Dim strMsgTag As String
                    Dim dsAuth() As String
                    Dim dsAppAuth, dsDbAuth2 As dataset
                    Dim intFLAG As Integer
                    Dim strRecStatusInAut = "N"
                    intFLAG = 1
                    dsAppAuth = New DataSet
                    dsDbAuth2 = New DataSet
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")

                    strxml2 = objthedll.FnDSToXML(dsnew)
                    objDATxn.FuncBeginTransaction(strunqid, clsFWGenVariables.cnTXNREPEATABLEREAD)
                    TxnFlag = True
                    ' FnApprove status "1" means a queued record was found and can be applied.
                    ' Statuses 2 to 5 only choose a message, as described below.
                    dsAuth = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If dsAuth(0) = "1" Then
                        dsAppAuth = objthedll.FnXMLToDS(dsAuth(1), "")
                        ' The queue row's first cell is the queued screen XML. The rest of the
                        ' row's columns are copied onto the parsed dataset.
                        dsDbAuth2 = objthedll.FnXMLToDS(dsAppAuth.Tables(0).Rows(0)(0), "")

                        ds = dsDbAuth2.Copy
                        ' Starts at 1 to skip the XML column. With four columns in the queue row,
                        ' columns 1 to 3 are added to table 0 of the dataset as strings.
                        For intCount As Integer = 1 To dsAppAuth.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsAppAuth.Tables(0).Columns(intCount).ToString, dsAppAuth.Tables(0).Rows(0)(intCount))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strscreenxml = objthedll.FnDSToXML(ds)
                        ' The live tables are updated with record status "N" and flag 1. The queue
                        ' entry is then deleted, and the transaction is committed only when both
                        ' steps return "-1".
                        StrLclRet = objdal.FnUpdLONAct(strMnuID, strunqid, strscreenxml, strDtTime, strUsrID, AllowOverride, strRecStatusInAut, intFLAG, strmode, strLang)
                        dsAuth = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                        If StrLclRet(0) = "-1" And dsAuth(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If

                        ' The message follows the commit: P003 when the live update and the queue
                        ' delete both succeeded, E014 otherwise.
                        If StrLclRet(0) = "-1" And dsAuth(0) = "-1" Then
                            strMsgTag = "P003"
                        Else
                            strMsgTag = "E014"
                        End If
                    ElseIf dsAuth(0) = "2" Then
                        ' Codes 2 to 5 from FnApprove choose a message, and 3 to 5 the status
                        ' "0". The transaction opened above is neither committed nor rolled back
                        ' here, so the Finally block rolls it back.
                        strMsgTag = "P003"

                    ElseIf dsAuth(0) = "3" Then
                        strMsgTag = "P009"
                        StrRet(0) = "0"

                    ElseIf dsAuth(0) = "4" Then
                        strMsgTag = "P010"
                        StrRet(0) = "0"

                    ElseIf dsAuth(0) = "5" Then
                        strMsgTag = "P007"
                        StrRet(0) = "0"

                    End If

                    ' FNReadResource resolves the chosen tag to message text in the user's
                    ' language before the text is added as a PROCESS message.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgTag, "PROCESS", objthedll.FNReadResource(strMsgTag, strLang, "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                Case "NF" 'New From Draft
                    objDATxn.FuncBeginTransaction(strunqid, clsFWGenVariables.cnTXNREPEATABLEREAD)
                    TxnFlag = True
                    ' The draft is stored with the screen XML, the display field, the user and the
                    ' time. The commit below depends only on FnInsertDraft's status, and a failure
                    ' gives Err001.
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
                    ' GF updates the existing draft found by HDU_PK_ID. A failure gives E001 and a
                    ' rollback.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, clsFWGenVariables.cnTXNREPEATABLEREAD)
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

                Case "R" ' REJECT...
                    Dim strRecStatusInRej = "R"
                    Dim intrejFLAG = 1
                    objDATxn.FuncBeginTransaction(strunqid, clsFWGenVariables.cnTXNREPEATABLEREAD)
                    TxnFlag = True
                    ' FnReject removes the queued entry for the menu and key. On success the
                    ' transaction is committed and P004 is added.
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strxml = objthedll.FnDSToXML(ds)
                    objDAL.ScrXmlSchema = _ScrXmlSchema
                    ' If FnReject does not return "-1", nothing is committed here, the answer is
                    ' "0" with E001, and the Finally block rolls the transaction back.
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
            ' Every case that reaches this line gets item 1 rebuilt from dsobj with the
            ' accumulated messages. Item 0 keeps whatever status the case set in StrRet.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            'To close the Connection
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Adds ItmName to table 0 as a string column and stores ItmVal in row 0. Table 0 must have a
    ''' row, and Columns.Add throws DuplicateNameException if that column already exists.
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
    ''' Only operation tag "D" changes data: the record keyed by strScrMVal is deleted in a
    ''' transaction. The answer is copied into a new three-item array.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim strRecStatus As String
            Dim strRecSts() As String
            Dim csInstNo As Boolean, cs As String
            ReDim strRecSts(2)
            csInstNo = False

            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            ' The main table must have an AssetCode column in row 0, or this read throws before
            ' any connection is made.
            cs = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")
            If strmode = "D" Then ' to delete the records physically from dbf
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, clsFWGenVariables.cnTXNREPEATABLEREAD)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml, "")
                strscreenxml = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema
                strRecStatus = "Y"
                ' Deletes by screen id and key string with status "Y". A result other than "-1"
                ' leaves TxnFlag True, so Finally rolls back.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strRecStatus, csInstNo)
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

            strRecSts(0) = StrLclRet(0)
            strRecSts(1) = StrLclRet(1)
            Return strRecSts
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            'To close the Connection
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    Public Property ParentScrId() As String
        Get
            Return Me._ParentScrId
        End Get
        Set(ByVal value As String)
            Me._ParentScrId = value
        End Set
    End Property
    Public Property ParentMnuId() As String
        Get
            Return Me._ParentMnuId
        End Get
        Set(ByVal value As String)
            Me._ParentMnuId = value
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            Return Me._ParentXML
        End Get
        Set(ByVal value As String)
            Me._ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Reads the envelope twice: first the data tables with the screen schema, together with
    ''' colnEntVar, then the event values into evDs2. It then sets the fields that every request
    ''' method uses. Each read below throws if its table, row or column is missing.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim evDs2 As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, evDs2, DS, StrErrMsg)
            strScrID = evDs2.Tables(0).Rows(0).Item("evScrId")
            strUsrID = evDs2.Tables(0).Rows(0).Item("evUsrId")
            strmode = evDs2.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = evDs2.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = evDs2.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = evDs2.Tables(0).Rows(0).Item("evDateTime")
            strLang = evDs2.Tables(0).Rows(0).Item("evUsrBrwLang")
            ' The first table in the screen XML is taken as the main table, and the key fields
            ' below are read from its row 0.
            strTblName = DS.Tables(0).TableName
            ' The parts are joined with no separator, so user "U1", screen "S9" and time "T5" give
            ' "U1S9T5".
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
            ' Builds the key as BrID|PrdID|AcctID, so "001", "LN" and "42" give "001|LN|42". The
            ' queue and delete calls use this string.
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("PrdID") + "|" + DS.Tables(strTblName).Rows(0).Item("AcctID")  'To assign the key fields
            strBrID = DS.Tables(strTblName).Rows(0).Item("BrID")
            strPrdID = DS.Tables(strTblName).Rows(0).Item("PrdID")
            strAcctID = DS.Tables(strTblName).Rows(0).Item("AcctID")
            strscreenxml = objthedll.FnDSToXML(DS) 'To convert the ds to xml 
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            stropbrid = evDs2.Tables(0).Rows(0).Item("evBrId")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Asks the sequence generator for the next value for the purpose and branch. It returns
    ''' Nothing when the result has no table or no row.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim StrResult, ConResultDS As DataSet
            Dim strConvoluted As String

            StrResult = New DataSet
            ConResultDS = New DataSet


            'Pass Unique Id and Purpose.
            StrResult = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID), "")
            'Convert above to DataSet if its Not Nothing
            If StrResult.Tables.Count > 0 Then
                If StrResult.Tables(0).Rows.Count > 0 Then
                    strConvoluted = StrResult.Tables(0).Rows(0).Item("Value")
                    Return strConvoluted
                End If
            End If
        Catch ex As Exception
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Uses strunqid as the last request on this instance left it. The value is not rebuilt here.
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
    ''' Hands the current value to SetNextValue. When "Changed" is not "0" the generator's Value
    ''' wins, so current "105" with Changed "1" and Value "107" gives "107". Otherwise the current
    ''' value is kept.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim StrResult, ConResultDS As DataSet
            Dim strConvoluted As String

            StrResult = New DataSet
            ConResultDS = New DataSet


            'Pass Unique Id and Purpose.

            ConResultDS = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            'Convert above to DataSet if its Not Nothing
            If ConResultDS.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strConvoluted = ConResultDS.Tables(0).Rows(0).Item("Value")
            Else
                strConvoluted = strCurVal
            End If

            Return strConvoluted

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prepares a blank screen: the operating branch goes into TBLCONTROL and SAM_tERT, and the
    ''' menu id into SAM_tERT. Both tables need a row 0, and the status is always "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String() 'to Assign the control values to screen xml
        Try
            Dim rsGerResults As New DataSet
            Dim StrRes() As String
            ReDim StrRes(2)

            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, rsGerResults, StrErrMsg, _ScrXmlSchema) 'To Retrieve values in Collection
            rsGerResults.DataSetName = "DETAIL"
            rsGerResults.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            rsGerResults.Tables("SAM_tERT").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            rsGerResults.Tables("SAM_tERT").Rows(0)("MnuId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            StrRes(0) = "-1"
            StrRes(1) = objxmlmsg.FuncSetXMLString(colnEntVar, rsGerResults, StrErrMsg)

            Return StrRes
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reacts to a UI event by reading SecAmtChk from row 0 of the first table. "Y" sets the task
    ''' to TSK_ENB. Any other value sets TSK_DSB and zeroes both percentage bounds. The result uses
    ''' the shared StrRet array.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)

        Try
            Dim comptrueval As String
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            comptrueval = ds.Tables(0).Rows(0)("SecAmtChk")
            If comptrueval = "Y" Then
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

    ''' <summary>
    ''' Whatever value this holds at call time is passed to FuncGetXMLString, objbl and objdal.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return Me._ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            Me._ScrXmlSchema = Value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            Return Me._ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            Me._ScrXmlCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' Combines the two sequence steps: it takes the next value, then confirms it with
    ''' SetNextValue, and uses the generator's replacement when "Changed" is not "0". It returns
    ''' Nothing when the first result has no rows.
    ''' </summary>
    Public Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim objResultDS, objSeqDs As DataSet
            Dim strVal As String
            objResultDS = New DataSet
            objSeqDs = New DataSet
            objResultDS = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID), "")
            If objResultDS.Tables.Count > 0 Then
                If objResultDS.Tables(0).Rows.Count > 0 Then
                    strVal = objResultDS.Tables(0).Rows(0).Item("Value")
                    objSeqDs = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, strVal, strPurpose, "", strBrID), "")
                    If objSeqDs.Tables(0).Rows(0).Item("Changed") <> "0" Then
                        strVal = objSeqDs.Tables(0).Rows(0).Item("Value")
                    End If
                    Return strVal
                End If
            End If
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns the generator's next value without confirming it. "N" fetches use it to fill AcctID,
    ''' and it returns Nothing when the result has no table or row.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim objResultDS, objSeqDs As DataSet
            Dim strVal As String

            objResultDS = New DataSet
            objSeqDs = New DataSet

            'Pass Unique Id and Purpose.
            objResultDS = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUniqueID, strPurpose, strBrID), "")

            'Convert above to DataSet if its Not Nothing
            If objResultDS.Tables.Count > 0 Then
                If objResultDS.Tables(0).Rows.Count > 0 Then
                    strVal = objResultDS.Tables(0).Rows(0).Item("Value")

                    Return strVal
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Confirms strCurVal with the generator. When "Changed" is not "0" its Value is returned, and
    ''' otherwise strCurVal comes back as it was.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String

        Try
            Dim objResultDS, objSeqDs As DataSet
            Dim strVal As String

            objResultDS = New DataSet
            objSeqDs = New DataSet

            'Pass Unique Id and Purpose.
            'Pass the present screens saving with auto id number.
            objSeqDs = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If objSeqDs.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strVal = objSeqDs.Tables(0).Rows(0).Item("Value")
            Else
                strVal = strCurVal
            End If

            Return strVal
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
