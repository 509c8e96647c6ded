' Serves fetch, save, approval, reject, draft and delete requests for a screen whose records are
' keyed by BrID, PrdID and AcctID and carry a ChequeDt field. The fetch, save and delete entry
' points first call FnAssgnEvToStr, which parses the request XML into dsobj and colnEntVar and
' fills the shared string fields (mode, user, menu, record key, connection key), so those fields
' describe only the current call. FnFetchFrmDB and FnSetToDB then branch on the operation tag in
' strmode, call validators, the data layer and the objuna and objdraft services, and wrap writes
' in one RepeatableRead transaction keyed by strunqid. Replies are three-slot string arrays: slot
' 0 a status code, slot 1 XML built from colnEntVar, a dataset and the accumulated StrErrMsg.
Imports WELNONOFRW.FRW.TTXMLMessage
Imports System.Data
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config

''' <summary>
''' Request state lives in instance fields that FnAssgnEvToStr overwrites on each fetch, save or
''' delete call, and later steps read those fields rather than parameters, so overlapping calls on
''' one instance would share them. StrErrMsg works the same way: each message call passes its
''' current value and stores the result back, and no method here restores the initial tag.
''' </summary>
Public Class OM_PDC

    'Declaration of Private Variables    
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"             'Error Message from Util. Functions
    Dim _ScrXmlSchema As String                             'Holds Screen XML Schema Data
    Dim _ScrXmlCaption As String                            'Holds Screen Xml Caption
    ''' <summary>
    ''' Screen dataset reserialised by FnAssgnEvToStr; each mode rebuilds ds from it, so for the
    ''' save modes that strip tables it must include TBLCONTROLDEF and TBLOMTASK.
    ''' </summary>
    Dim strscreenxml As String
    Dim strconn As String
    ''' <summary>
    ''' Key for every objDATxn call, built as strUsrID &amp; strScrID &amp; strDtTime; for example
    ''' user U1, screen S9 and time T give U1S9T.
    ''' </summary>
    Dim strunqid As String
    ''' <summary>
    ''' Reply array of FnSetToDB and FnCallFrmUIEvent; upper bound 2 gives slots 0 to 2, and as a
    ''' field it keeps its values between calls unless reassigned.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft As String
    Dim strstatus As String
    ''' <summary>
    ''' Result of the latest validator or data call; several branches return it as the reply, so its
    ''' slot 0 doubles as the returned status.
    ''' </summary>
    Dim StrLclRet(2) As String
    ''' <summary>
    ''' Result of FnBrValidation; a slot 0 of "0" stops a save before any transaction is opened.
    ''' </summary>
    Dim StrLclBR(2) As String
    ''' <summary>
    ''' Operation tag read from evOprtnTag; picks the Select Case branch in the fetch, save and
    ''' delete methods.
    ''' </summary>
    Dim strmode As String
    Dim strCrtdBy As String
    Dim strDtTime As String
    Dim strScrChangXML As String
    ''' <summary>
    ''' Record key text BrID|PrdID|AcctID, e.g. 001|10|5000; passed to the objuna and objdraft calls
    ''' that name a record.
    ''' </summary>
    Dim strScrMVal As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strKyFlds As String
    ''' <summary>
    ''' HDU_PK_ID from the request's TBLCONTROLDEF row; modes U, H, G, GF and GC use it to find
    ''' stored entries.
    ''' </summary>
    Dim strPKID As String
    Dim strTblName As String
    Dim strid As String
    Dim strMsgID As String
    Dim strlinkid As String
    ''' <summary>
    ''' Copy of evBrId; passed alongside strScrMVal in each call that takes it.
    ''' </summary>
    Dim stropbrid As String
    ''' <summary>
    ''' Stays empty here and is passed unchanged to the draft and objuna insert and update calls.
    ''' </summary>
    Dim strdispfld As String = ""
    Dim strtxnflag As String
    Dim strMnuID As String
    Dim strxml As String
    Dim strxml2 As String
    Dim strlogtime As String
    ''' <summary>
    ''' Entity variables parsed from the request; FuncSetXMLString reads them back to wrap each
    ''' reply, and FnReturnRecStatusEnt and FnChngEntColValues receive them before a reply is built.
    ''' </summary>
    Dim colnEntVar() As Collection
    Dim dsnew As New DataSet
    ''' <summary>
    ''' Incoming request data after parsing; most error replies and the final FnSetToDB reply are
    ''' built from it, so they echo what the caller sent. Mode U of FnFetchFrmDB replaces it.
    ''' </summary>
    Dim dsobj As New DataSet
    Dim dsapp As New DataSet
    Dim dsby As New DataSet
    Dim dsdraft As New DataSet
    Dim ds As New DataSet
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim dsun As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' True between FuncBeginTransaction and the matching commit or rollback; the Finally blocks
    ''' roll back only while it is still True, which covers thrown exceptions and returns made with
    ''' a transaction open.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim StrMsgParam As String
    Dim strerrmsg1 As String
    Dim strBrID As String
    Dim strPrdID As String
    Dim strAcctID As String
    Dim strmsgparam1 As String
    Dim strmsgparam2 As String
    Dim strerrmsgBR As String
    Dim objdal As New DAL_Loans.DAL_PDC
    Dim objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Every call is keyed by strunqid, so that value must stay the same from FuncCreateConnection
    ''' to FuncCloseConnection within one request.
    ''' </summary>
    Dim objDATxn As New DAComCon
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objbl As New BL_Loans.BL_PDC
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim strLang As String
    Dim objbr As New BRValidation.ClsBRValidation


    'Public Declaration for BackGround Clipboard
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
'Public Function for the components
    'Added for Transaction Processing
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        ' Upper bound 2 gives three slots; the branches fill only 0 and 1.
        Dim ThmRetDB(2) As String
        Try
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' Must follow FnAssgnEvToStr, which sets both strunqid and strconn.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "N"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' In N a validator result of "-1" returns the incoming data with current
                    ' messages and status "-1", "1" adds V023 with the parameter Record, and any
                    ' other code is passed back unchanged.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    ' Array assignment shares the reference, so ThmRetDB and StrLclRet now name
                    ' one array and the write to ThmRetDB(1) also replaces StrLclRet(1); the
                    ' argument StrLclRet(1) is read before that write.
                    ThmRetDB = StrLclRet
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    ' When the validator code is neither "-1" nor "1", this reply, built from the
                    ' screen data with the validator's text as the message, is what the method
                    ' returns.
                    ThmRetDB(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                    If StrLclRet(0) = "-1" Then
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ThmRetDB(0) = "-1"
                        ThmRetDB(1) = XMLStr
                    ElseIf StrLclRet(0) = "1" Then
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        ' FnAssgnMsgParam merges the word Record into the V023 resource text
                        ' before it is appended.
                        Dim strNewMsgParam As String = clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strNewMsgParam)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ThmRetDB(0) = "1"
                        ThmRetDB(1) = XMLStr
                    End If
                ' Unlike N, a validator result of "-1" here is an error (V017) and "0" forwards
                ' the validator's own text, both answering "1"; any other result goes on to look
                ' for an objuna entry for the record.
                Case "M"
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", _
                            objthedll.FNReadResource("V017", strLang, "MSG"))
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' "6" adds P009; "0" leads to reading the live record with Fngetdata; any
                    ' other code carries XML whose first cell is itself a serialised dataset.
                    ThmRetDB = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                    If ThmRetDB(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"))
                        ThmRetDB(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Else
                        If Not ThmRetDB(0) = "0" Then
                            dsun = objthedll.FnXMLToDS(ThmRetDB(1))
                            ' The nested dataset is returned with FnFetchFrmUnAuth's status when
                            ' its first table has rows; with no rows control reaches the final
                            ' Return with slot 1 still holding the outer XML.
                            ds = objthedll.FnXMLToDS(CStr(dsun.Tables(0).Rows(0)(0)))
                            If ds.Tables(0).Rows.Count > 0 Then
                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                ThmRetDB(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                Return ThmRetDB
                            End If
                        Else
                            ' Reads the live record by BrID, PrdID and AcctID; any answer other
                            ' than "1" is treated as found.
                            Dim strselXML() As String = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
                            Dim dtnew As New DataSet
                            Dim dtnew_CD As New DataTable
                            If Not strselXML(0) = "1" Then
                                dtnew = objthedll.FnXMLToDS(strselXML(1))
                                ' Copy is needed because a DataTable can belong to only one
                                ' DataSet; adding dsobj's own table would raise an exception.
                                dtnew_CD = dsobj.Tables("TBLCONTROLDEF").Copy()
                                dtnew.Tables.Add(dtnew_CD)

                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                                ThmRetDB(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dtnew, StrErrMsg)
                                ' Status "-1" accompanies a loaded record here, as in U, V, H and
                                ' G.
                                ThmRetDB(0) = "-1"
                                Return ThmRetDB
                            Else
                                ThmRetDB(0) = "1"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                                ThmRetDB(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                Return ThmRetDB
                            End If
                        End If
                    End If
                ' Reads the stored objuna entry by HDU_PK_ID; dsobj is replaced with the result
                ' and its first cell is parsed again as the dataset to show, and missing rows
                ' raise an exception that reaches the caller.
                Case "U"
                    strPKID = CStr(dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
                    Dim strUnAuth() As String = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(strUnAuth(1))
                    dsun = objthedll.FnXMLToDS(CStr(dsobj.Tables(0).Rows(0)(0)))
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    Dim strUnAuthXml As String = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    ThmRetDB(0) = "-1"
                    ThmRetDB(1) = strUnAuthXml

                ' Validates dsobj wrapped with current messages: "-1" adds V002 with the parameter
                ' text BrID, PrdID, AcctID and "0" forwards the validator's text, both answering
                ' "1"; any other result reads the live record, where a data-layer "1" adds P019.
                Case "V"
                    Dim dtnew_CD As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) = "-1" Then
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        Dim strNewMsgParam As String = clsXMLMessage.FnAssgnMsgParam("BrID, PrdID, AcctID", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strNewMsgParam)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet

                    ElseIf StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    
                    Dim strselXML() As String = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
                    If Not strselXML(0) = "1" Then
                        dssel = objthedll.FnXMLToDS(strselXML(1))
                        ' Copied for the same single-owner reason as in M.
                        dtnew_CD = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dssel.Tables.Add(dtnew_CD)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                        ThmRetDB(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                        ThmRetDB(0) = -1
                        Return ThmRetDB
                    Else
                        ThmRetDB(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        ThmRetDB(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return ThmRetDB
                    End If
                
                    
                ' Loads history rows for HDU_PK_ID; the first table is renamed SAM_tPDC, the table
                ' name the caption lookups in FnSetToDB use, before the control table copy is
                ' appended.
                Case "H"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    strPKID = CStr(dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
                    Dim StrHis() As String = objdal.FnGetHist(strunqid, strPKID)
                    If Not StrHis(0) = "1" Then
                        dsHis = objthedll.FnXMLToDS(StrHis(1))
                        dsHis.Tables(0).TableName = "SAM_tPDC"
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        ThmRetDB(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        ThmRetDB(0) = "-1"
                        Return ThmRetDB
                    Else
                        ThmRetDB(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        ThmRetDB(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return ThmRetDB
                    End If

                ' The draft's first cell is a nested dataset whose control row takes the request's
                ' HDU_PK_ID, which FnSetToDB reads back as strPKID in GF and GC. No status is
                ' checked, so a missing draft raises an exception.
                Case "G"
                    Dim dsdft As New DataSet
                    strPKID = CStr(dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
                    Dim strdraft() As String = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(strdraft(1))
                    dsdft = objthedll.FnXMLToDS(CStr(dsdraft.Tables(0).Rows(0)(0)))
                    dsdft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    ThmRetDB(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdft, StrErrMsg)
                    ThmRetDB(0) = "-1"

            End Select
            Return ThmRetDB
        Catch ex As Exception
            Throw
        Finally
            ' Runs on every exit, including the Returns inside the Select, so each path leaves the
            ' connection closed.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    'Added for Transaction Processing
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Exceptions are rethrown to the caller. The Finally block still rolls back and closes
        ' the connection.
        Try
            Dim mDS As New DataSet
            ' Stays "-1" while each write step answers "-1"; any other answer sets it to "0", and
            ' only "-1" leads to a commit.
            Dim strtxnstatus As String = "-1"
            ' Default reply status for modes that do not set StrRet(0) themselves.
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' NC and GC call FnInsertPDC, MC FnUpdPDC, A FnApprove, NF FnInsertDraft, GF
            ' FnUpdateDraft and R FnReject. NC and GC return from inside their branch; the other
            ' tags reach the shared reply at the end.
            Select Case strmode

                Case "NC", "GC"
                    ' Flags passed to FnInsertPDC only on the path where FnChkApprv answers other
                    ' than "0".
                    Dim strRecExist As String = "N"
                    Dim strS As String = "Y"
                    Dim strInsXml As String

                    ds = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Validated before the business-rule check but acted on after it; "-1" is the
                    ' go-ahead code in this mode.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    ' Works on a copy so ds keeps TBLCONTROLDEF and TBLOMTASK; Remove raises an
                    ' exception if either table is absent.
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    ' The rule check sees only the data tables; a "0" answer stops the save with
                    ' V007 before any transaction is opened.
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang, False)

                    If StrLclBR(0) = "0" Then
                        ' V007 takes two parameters joined by |: the screen caption of ChequeDt
                        ' and fixed text, e.g. Cheque Date|six months from current date.
                        strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1)
                        ' Returns status "0" from the rule check with dsobj and the messages as
                        ' the reply.
                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    If StrLclRet(0) = "-1" Then
                        ' TxnFlag is raised right after the begin so the Finally block can roll
                        ' back if an exception escapes.
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                        TxnFlag = True
                        ' "0" takes the direct path: the full ds, with LSTAPPRVDBY Auto and
                        ' LSTAPPRVDDT the request time, is inserted with flags Y, N and 1.
                        ' Otherwise only the data tables are inserted with N, Y and 0 and an
                        ' objuna entry is created.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)

                        If StrRet(0) = "0" Then
                            dsnew = ds.Copy
                            dsnew.Tables.Remove("TBLCONTROLDEF")
                            dsnew.Tables.Remove("TBLOMTASK")
                            strxml = objthedll.FnDSToXML(dsnew)
                            ' FnAssignToDS adds each name as a new column, so ds must not already
                            ' hold LSTAPPRVDBY or LSTAPPRVDDT.
                            Call FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                            Call FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                            strInsXml = objthedll.FnDSToXML(ds)
                            StrLclRet = objdal.FnInsertPDC(strunqid, strMnuID, strInsXml, strDtTime, _
                                strUsrID, "Y", "N", 1, strmode, strLang, AllowOverride)
                            ' P020 is appended when the insert answers "-1"; any other answer
                            ' marks the transaction for rollback.
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", _
                                   objthedll.FNReadResource("P020", strLang, "MSG"))
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strtxnstatus = "0"
                            End If
                        Else

                            dsnew = ds.Copy
                            dsnew.Tables.Remove("TBLCONTROLDEF")
                            dsnew.Tables.Remove("TBLOMTASK")
                            strxml = objthedll.FnDSToXML(dsnew)

                            strInsXml = objthedll.FnDSToXML(dsnew)
                            StrLclRet = objdal.FnInsertPDC(strunqid, strMnuID, strInsXml, strDtTime, _
                                strUsrID, strRecExist, strS, 0, strmode, strLang, AllowOverride)
                            ' P006 on a successful insert; the block below then adds the objuna
                            ' entries in the same transaction.
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", _
                                    objthedll.FNReadResource("P006", strLang, "MSG"))
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strtxnstatus = "0"
                            End If

                            ' With no entry yet under the parent menu ("0"), the parent entry is
                            ' inserted with _ParentXML first and this screen's entry only if that
                            ' insert answered "-1"; an existing parent entry goes straight to this
                            ' screen's entry. Nothing compares equal to "" in VB, so an unset
                            ' parent also skips this step.
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, _
                                        strUsrID, strDtTime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, _
                                            strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then strtxnstatus = "0"
                                    Else
                                        strtxnstatus = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, _
                                        strUsrID, strDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then strtxnstatus = "0"
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, _
                                    strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then strtxnstatus = "0"
                            End If
                            ' Rechecks the last objuna answer, so a failure of that call on any
                            ' path above still marks rollback.
                            If StrLclRet(0) <> "-1" Then strtxnstatus = "0"
                        End If

                        ' GC also removes the draft keyed by strPKID inside the same transaction,
                        ' so the draft goes only if the insert commits.
                        If strmode = "GC" Then
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then strtxnstatus = "0"
                        End If

                        ' Commit answers "-1" and rollback "0"; TxnFlag is cleared either way so
                        ' Finally does not roll back again.
                        If strtxnstatus = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrLclRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrLclRet(0) = "0"
                        End If
                    ElseIf StrLclRet(0) = "1" Then
                        ' Validator "1" adds V023 with the parameter Record and answers "1"; any
                        ' other code replaces the whole message XML with the validator's text and
                        ' keeps its code.
                        StrMsgParam = "Record"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        Dim strNewMsgParam As String = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strNewMsgParam)
                        StrLclRet(0) = "1"
                    Else
                        StrErrMsg = StrLclRet(1)
                    End If
                    ' NC and GC return StrLclRet, not StrRet, so the StrRet default above never
                    ' reaches these callers.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet


                ' StrMrkDel Y and count 0 go to FnUpdPDC on both update paths of MC.
                Case "MC"

                    Dim strOvrCnt As Integer = 0
                    Dim StrMrkDel As String = "Y"
                    Dim StrValRet() As String
                    Dim StrUnAuthRet() As String

                    ds = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Acted on after the rule check; here the go-ahead code is "1", while "-1"
                    ' adds V002 with the ChequeDt caption and answers "1", and any other code
                    ' forwards the validator's text with status "0".
                    StrValRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang, False)

                    If StrLclBR(0) = "0" Then
                        strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1)
                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If


                    If StrValRet(0) = "1" Then

                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                        TxnFlag = True
                        ' "0" leads to a direct update stamped with LSTMODBY and LSTMODDT;
                        ' otherwise the record is updated only when no objuna entry exists yet,
                        ' and an existing entry is rewritten with FnUpdateUnAuth instead.
                        StrValRet = objuna.FnChkApprv(strunqid, strMnuID)
                        ' Serialised before any stamping, so the path that does not update
                        ' directly sends ds without LSTMODBY and LSTMODDT.
                        XMLStr = objthedll.FnDSToXML(ds)

                        If StrValRet(0) = "0" Then
                            Call FnAssignToDS(ds, "LSTMODBY", strUsrID)
                            Call FnAssignToDS(ds, "LSTMODDT", strDtTime)
                            XMLStr = objthedll.FnDSToXML(ds)
                            StrLclRet = objdal.FnUpdPDC(strMnuID, strunqid, XMLStr, strDtTime, _
                                  strUsrID, AllowOverride, StrMrkDel, strOvrCnt, strmode, strLang)
                            If StrLclRet(0) <> "-1" Then strtxnstatus = "0"

                            ' An update answer of "0" returns V007 with the transaction still
                            ' open; TxnFlag is still True, so the Finally block rolls it back.
                            If StrLclRet(0) = "0" Then
                                strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                                strmsgparam2 = "six months from current date."
                                strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))

                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1)
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            End If

                        Else

                            StrUnAuthRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            If StrUnAuthRet(0) = "0" Then
                                StrLclRet = objdal.FnUpdPDC(strMnuID, strunqid, XMLStr, strDtTime, _
                                    strUsrID, AllowOverride, StrMrkDel, strOvrCnt, strmode, strLang)
                                If StrLclRet(0) <> "-1" Then strtxnstatus = "0"

                                If StrLclRet(0) = "0" Then
                                    strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                                    strmsgparam2 = "six months from current date."
                                    strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))

                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1)
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                End If

                                If _ParentMnuId <> "" Then
                                    StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                    If StrLclRet(0) = "0" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, _
                                            strUsrID, strDtTime, _ParentXML)
                                        If StrLclRet(0) = "-1" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, _
                                                strUsrID, strDtTime, strscreenxml)
                                            If StrLclRet(0) <> "-1" Then strtxnstatus = "0"
                                        Else
                                            strtxnstatus = "0"
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, _
                                            strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then strtxnstatus = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, _
                                        strUsrID, strDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then strtxnstatus = "0"
                                End If

                                If StrLclRet(0) <> "-1" Then strtxnstatus = "0"
                            Else
                                StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, _
                                    strscreenxml, strUsrID, strDtTime)
                                If StrLclRet(0) <> "-1" Then strtxnstatus = "0"
                            End If
                        End If

                        ' P001 after a commit; after a rollback E001 is appended and the reply
                        ' status becomes "0".
                        If strtxnstatus = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", _
                                        objthedll.FNReadResource("P001", strLang, "MSG"))
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"))
                            StrRet(0) = "0"
                        End If
                        StrLclRet(1) = StrErrMsg

                    ElseIf StrValRet(0) = "-1" Then
                        StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        Dim strNewMsgParam As String = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strNewMsgParam)
                        StrRet(0) = "1"
                    Else
                        StrErrMsg = StrValRet(1)
                        StrLclRet(1) = StrErrMsg
                        StrRet(0) = "0"
                    End If

                ' A runs the rule check, then FnApprove in a transaction; only code "1" writes,
                ' updating the stored screen data and deleting its objuna entry, with a commit
                ' only when both answer "-1".
                Case "A"
                    Dim dsApr As New DataSet
                    Dim dnew As New DataSet

                    Dim StstrRecExist As String = "N"

                    Dim strOvrCnt As Integer = 1
                    Dim strMsgCode As String = Nothing
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang, False)

                    If StrLclBR(0) = "0" Then
                        strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1)
                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If


                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True
                    Dim strRetVal() As String = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, _
                                                                strUsrID, strDtTime)
                    ' Code "1" returns XML whose first cell is the stored screen dataset and whose
                    ' other columns are values to add to it.
                    If strRetVal(0) = "1" Then
                        dsApr = objthedll.FnXMLToDS(strRetVal(1))
                        dnew = objthedll.FnXMLToDS(CStr(dsApr.Tables(0).Rows(0)(0)))
                        ds = dnew.Copy
                        ' Starts at 1 to skip the column holding the nested XML; with four
                        ' columns, i runs 1 to 3 and three string columns are added to ds's first
                        ' table with their row-0 values.
                        For i As Integer = 1 To dsApr.Tables(0).Columns.Count - 1
                            Call FnAssignToDS(ds, dsApr.Tables(0).Columns(i).ToString, _
                                               dsApr.Tables(0).Rows(0)(i))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        XMLStr = objthedll.FnDSToXML(ds)

                        StrLclRet = objdal.FnUpdPDC(strMnuID, strunqid, XMLStr, strDtTime, _
                            strUsrID, AllowOverride, StstrRecExist, strOvrCnt, strmode, strLang)
                        ' The entry is deleted even when the update failed; the check below rolls
                        ' both back unless both answered "-1".
                        Dim strDelRet() As String = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If StrLclRet(0) = "-1" And strDelRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If

                        ' P003 after a commit, E014 after a rollback.
                        If StrLclRet(0) = "-1" And strDelRet(0) = "-1" Then
                            strMsgCode = "P003"
                        Else
                            strMsgCode = "E014"
                        End If
                    ElseIf strRetVal(0) = "2" Then 'Not Checked
                        strMsgCode = "P003"
                    ElseIf strRetVal(0) = "3" Then 'No Changes Found
                        strMsgCode = "P009"
                    ElseIf strRetVal(0) = "4" Then 'Conflict 
                        strMsgCode = "P010"
                        StrRet(0) = "0"
                    ElseIf strRetVal(0) = "5" Then 'Deleted by Other User
                        strMsgCode = "P007"
                        StrRet(0) = "0"
                    End If

                    ' For codes 2 to 5 no commit or rollback ran, so TxnFlag is still True and the
                    ' Finally block rolls back. The chosen code is read from resources in strLang.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgCode, "PROCESS", _
                        objthedll.FNReadResource(strMsgCode, strLang, "MSG"))
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                ' Stores the whole screen XML as a new draft under menu and record key; P005 and
                ' commit on "-1", otherwise Err001 and rollback. StrRet becomes the draft call's
                ' own array, so its slot 0 is the reply status.
                Case "NF"
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, _
                            strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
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

                ' Rewrites the draft keyed by strPKID with the current screen XML; same commit
                ' rule as NF, with E001 on failure.
                Case "GF"

                    ds = New DataSet
                    strPKID = CStr(dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))


                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)

                    If StrRet(0) = "-1" Then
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
                    ' R passes R where MC passes StrMrkDel, and count 1, to FnUpdPDC.
                    Dim strRejFlag As String = "R"
                    Dim strOvrCnt As Integer = 1
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objthedll.FnDSToXML(ds)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    objdal.FnUpdPDC(strMnuID, strunqid, XMLStr, strDtTime, _
                        strUsrID, AllowOverride, strRejFlag, strOvrCnt, strmode, strLang)

                    ' Only the FnReject result decides the outcome; the FnUpdPDC result above is
                    ' not read. When FnReject does not return "-1", nothing is committed here, the
                    ' reply answers "0" and the Finally block rolls back.
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", _
                            objthedll.FNReadResource("P004", strLang, "MSG"))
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
            ' Each branch reaching here gets its slot-1 XML rebuilt from dsobj and the accumulated
            ' messages, replacing any reply set inside the case; an unlisted mode answers "-1"
            ' with this reply.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Rolls back only a transaction left open by a thrown exception or by a return made
            ' before commit or rollback.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
    'Added for Transaction Processing
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        ' Only mode "D" opens a connection and deletes. AssetCode is read before the mode check,
        ' so a missing column ends the call with an exception to the caller.
        Dim strRetStat As String()
        Dim AssetCode As String
        ReDim strRetStat(2)
        Try
            Dim strgetstatus As String
            Dim blnNoRec As Boolean = False        'Set False to take records not mark As deleted    
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            AssetCode = CStr(dsobj.Tables(strTblName).Rows(0).Item("AssetCode"))
            If strmode = "D" Then

                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml)
                Dim StrTagID As String = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema

                strgetstatus = "Y"
                ' Deletes by screen ID and record key with flag Y and blnNoRec False; on "-1" P004
                ' is appended and the work committed, otherwise nothing commits and Finally rolls
                ' back.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strgetstatus, blnNoRec)
                If StrLclRet(0) = "-1" Then
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", _
                        objthedll.FNReadResource("P004", strLang, "MSG"))
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)                'Commit Transaction
                        TxnFlag = False
                        StrLclRet(0) = "-1"
                    Else                                                        'Rollback Transaction
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                End If
            End If

            ' For a mode other than D no call sets StrLclRet here, so slot 0 is whatever an
            ' earlier call on this instance left in the field.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            strRetStat(1) = StrLclRet(1)
            strRetStat(0) = StrLclRet(0)
            Return strRetStat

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
    ''' Adds ItmName as a String column to the first table and writes ItmVal to its first row; an
    ''' existing column name raises DuplicateNameException and an empty table fails on Rows(0), both
    ''' rethrown.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    'Public Declaration    
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            ' Passed to FuncGetXMLString when requests are parsed and handed to objbl and objdal;
            ' set it before calling the fetch, save or delete methods.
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
            ' Read by the NC, GC and MC save paths; leave empty or Nothing to skip the parent
            ' objuna entry.
            _ParentMnuId = Value
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            ' Stored as the parent objuna entry when ParentMnuId is set and no entry exists under
            ' it.
            _ParentXML = Value
        End Set
    End Property
'Private Function declaration
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        'Assigning the Variables with their values from XML        
        Try
            ' A new DataSet is assigned, so the caller's dsobj, passed ByRef, ends up pointing to
            ' the fresh parse result.
            DS = New DataSet
            Dim DSEvnet As New DataSet
            ' First pass fills colnEntVar and DS using the screen schema; second pass reads the
            ' event values into DSEvnet.
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, DSEvnet, DS, StrErrMsg)
            ' Each ev column must be in DSEvnet's first row; a missing one raises an exception
            ' that is rethrown.
            strScrID = CStr(DSEvnet.Tables(0).Rows(0)("evScrId"))
            strUsrID = CStr(DSEvnet.Tables(0).Rows(0)("evUsrId"))
            strmode = CStr(DSEvnet.Tables(0).Rows(0)("evOprtnTag"))
            strMnuID = CStr(DSEvnet.Tables(0).Rows(0)("evMnuId"))
            strlogtime = CStr(DSEvnet.Tables(0).Rows(0)("evLogTime"))
            strDtTime = CStr(DSEvnet.Tables(0).Rows(0)("evDateTime"))
            strLang = CStr(DSEvnet.Tables(0).Rows(0)("evUsrBrwLang"))
            strTblName = DS.Tables(0).TableName
            ' Example: user U1, screen S9 and date-time T give U1S9T, which keys every connection
            ' and transaction call.
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
            ' Built from the first table's three key columns, e.g. 001, 10 and 5000 give
            ' 001|10|5000; the first table must have all three columns.
            strScrMVal = DS.Tables(strTblName).Rows(0)("BrID") + "|" + DS.Tables(strTblName).Rows(0)("PrdID") + "|" + DS.Tables(strTblName).Rows(0)("AcctID")
            strBrID = DS.Tables(strTblName).Rows(0)("BrID")
            strPrdID = DS.Tables(strTblName).Rows(0)("PrdID")
            strAcctID = DS.Tables(strTblName).Rows(0)("AcctID")
            ' Reserialised so each branch can rebuild ds fresh from the same data.
            strscreenxml = objthedll.FnDSToXML(DS)
            ' Every request handled by the fetch, save and delete methods must carry TBLCONTROLDEF
            ' with HDU_PK_ID.
            strPKID = CStr(DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
            stropbrid = CStr(DSEvnet.Tables(0).Rows(0)("evBrId"))   'Object Branch ID        
        Catch ex As Exception
            Throw
        End Try
    End Function    
    ''' <summary>
    ''' Asks objSeqGen for the next value for strPurpose and optional strBrID and returns the Value
    ''' cell of the first row; with no table or no row it ends without a Return and yields Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        'OP: strUniqueID, strPurpose, strDocType, strBrCode
        Try
            Dim dsTemp As New DataSet
            Dim DS As New DataSet
            Dim strValue As String
            dsTemp = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID))
            If dsTemp.Tables.Count > 0 Then
                If dsTemp.Tables(0).Rows.Count > 0 Then
                    strValue = dsTemp.Tables(0).Rows(0)("Value").ToString
                    Return strValue
                End If
            End If

        Catch ex As Exception
            Throw
        End Try

    End Function   
    ''' <summary>
    ''' Calls FuncInitComp, then the list lookup for strPurpose with strunqid as left by the latest
    ''' FnAssgnEvToStr, and returns the result as XML.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            ds = New DataSet
            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)

            Return (objthedll.FnDSToXML(ds))

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Submits strCurVal to SetNextValue; a Changed cell other than "0" swaps in the returned
    ''' Value, e.g. A100 with Changed 1 and Value A101 gives A101, while Changed 0 gives back A100.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, _
            Optional ByVal strBrID As String = "") 'OP: strCurVal, strUniqueID, strPurpose, strDocType, strBrCode        
        Try
            Dim dsTemp As New DataSet
            Dim DS As New DataSet
            Dim strValue As String

            DS = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
            If DS.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strValue = DS.Tables(0).Rows(0).Item("Value").ToString
            Else : strValue = strCurVal
            End If
            Return strValue
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Parses the request into a dataset named DETAIL, copies evBrId from the entity variables into
    ''' OprBrID of TBLCONTROL's first row and answers "-1", without opening a connection.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim DS As New DataSet
            Dim strRetStat(2) As String
            DS.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)

            DS.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strRetStat(0) = "-1"
            strRetStat(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DS, StrErrMsg)
            Return strRetStat
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Y in SecAmtChk of the first row sets evTASKNAME to TSK_ENB; any other value sets TSK_DSB and
    ''' zeroes SecPercentLBound and SecPercentUBound. The reply reuses the StrRet field.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, _
            ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            ' Parses into the existing ds field rather than a new DataSet.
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

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            ' Given to objbl and read by FnReadCaption for the ChequeDt text in the V007 and V002
            ' messages.
            _ScrXmlCaption = Value
        End Set
    End Property
End Class
