Imports System.Data.SqlClient
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTXMLTagTable
Imports WELNONOFRW.FRW.CBS_Config
''' <summary>
''' Handles the document-type screen and keeps each request's context in instance fields. Each
''' public entry point that takes screen XML first calls FnAssgnEvToStr, which fills the mode, user,
''' menu, branch, unique id and connection string that every later step reads. FnFetchFrmDB serves
''' reads and FnSetToDB serves writes, and both choose their work from the operation tag. Results
''' are string arrays: slot 0 holds a status code and slot 1 holds response XML built from
''' colnEntVar, a DataSet and StrErrMsg. Calls on one instance overwrite each other's context
''' fields.
''' </summary>
Public Class Om_DocType

    ''' <summary>
    ''' Starts as an empty ERRMSG element. FuncAppendMessage returns it with one more message added,
    ''' and FuncSetXMLString embeds it in each response.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Screen schema XML. It is used to parse requests and is copied into objbl and objdal before
    ''' validation and writes.
    ''' </summary>
    Private _ScrXmlSchema As String
    ''' <summary>
    ''' Caption XML, read to find the DocCode caption that fills the V002 and P010 message
    ''' parameters.
    ''' </summary>
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' strscreenxml is the parsed request serialized again by FnAssgnEvToStr; it is the payload
    ''' written to the pending-authorization and draft stores. strunqid keys the connection and
    ''' transaction inside objDATxn.
    ''' </summary>
    Dim strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' Slot 0 is the status and slot 1 the response XML. FnSetToDB returns this field array from
    ''' its shared tail, so values persist between calls until overwritten.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft, strstatus As String
    Dim StrLclRet(2) As String
    Dim strchanges As String
    Dim struniqueid As String
    Dim strmode As String
    Dim strCrtdBy As String
    Dim strScrChangXML As String
    Dim strScrMVal As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strKyFlds As String
    ''' <summary>
    ''' HDU_PK_ID from TBLCONTROLDEF. It identifies the queued, history or draft row that the U, H,
    ''' G, GF and GC operations work on.
    ''' </summary>
    Dim strPKID As String
    ''' <summary>
    ''' Name of the first table in the parsed request. It is the table key into dsobj and for
    ''' caption lookups.
    ''' </summary>
    Dim strTblName As String
    Dim strid As String
    Dim strMsgID As String
    Dim strlinkid As String
    Dim strdoccode, strtxnflag As String
    Dim strMnuID As String
    Dim strxml As String
    ''' <summary>
    ''' Branch id taken from evBrId. It is passed with the menu and record key to every
    ''' pending-authorization and draft call.
    ''' </summary>
    Dim stropbrid As String
    Dim strDtTime As String
    ''' <summary>
    ''' DocName of the record, stored as display text with pending-authorization and draft rows.
    ''' </summary>
    Dim strdispfld As String
    ''' <summary>
    ''' Entity values with "ev" names. FuncGetXMLString fills them, FnChngEntColValues updates them,
    ''' and FuncSetXMLString writes them back into every response.
    ''' </summary>
    Dim colnEntVar() As Collection
    Dim colparam As Collection
    Dim colln As Collection
    Dim dss As DataSet, DsMst As New DataSet
    ''' <summary>
    ''' In VB, As New applies to every name in the list, so each of these starts as its own empty
    ''' DataSet. FnAssgnEvToStr replaces dsobj, and the approval path replaces ds.
    ''' </summary>
    Dim objds, dsnew, dsobj, objds1, dsapp, dsby, dsdraft, dsom, ds, dsDocType, dsHis, dssel As New DataSet
    Dim ds1, dssupd As New DataSet
    ''' <summary>
    ''' True while a transaction begun in FnSetToDB is open. The Finally block there rolls back when
    ''' it is still true, so every commit and rollback path clears it.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    Dim StrMsgParam As String
    Dim strerrmsg1 As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    ''' <summary>
    ''' Reads and writes the document-type row, its history and its last-modified status.
    ''' </summary>
    Dim objdal As New DAL_Loans.DAL_DocType
    Dim objxmlmsg As New clsXMLMessage
    Dim objsys As New clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objtheysdll As New StrManip
    Dim objdraft As New DAL_Draft
    ''' <summary>
    ''' Pending-authorization queue: lookup, insert, update, approve, reject and delete of queued
    ''' screen XML.
    ''' </summary>
    Dim objuna As New TTUnAuthorized
    ''' <summary>
    ''' Connection and transaction holder. Every create, begin, commit, rollback and close call is
    ''' keyed by strunqid.
    ''' </summary>
    Dim objDATxn As New DAComCon
    Dim objthedll As New StrManip
    Dim objconfig As New CBS_Config
    Dim objbl As New BL_Loans.BL_DocMst
    ''' <summary>
    ''' Sequence source for new and re-checked document codes under the purpose "DOC".
    ''' </summary>
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim strLang As String

    ''' <summary>
    ''' Loads what the screen shows for the read-type tags N, M, U, V, H and G, and returns a status
    ''' and response XML. "-1" means data was returned; "1" means messages were added instead. The
    ''' connection opened here is closed in Finally on every path, including the early Returns.
    ''' </summary>
    Function FnFetchFrmDB(ByVal XMLStr As String) As String()

        Try

            Dim strProd, strSubProd, strProdTyp As String
            Dim StrRefCode As String
            Dim dsAuthUnAuth, dsa1, dsUnAuth As DataSet
            Dim dsc, dsOut As DataSet
            Dim dsaHis As DataSet
            Dim dstmp, dsAIOD, dsr As DataSet
            Dim adtTmp As DataTable
            Dim strMsgNo, strval, strPrdTyp, strerrmsg2 As String

            Dim UnAuthList As DataSet
            Dim UnCodelist As String
            Dim StrFetchRet As String() = New String(2) {}

            ' Must run before anything reads strmode, strTblName or strunqid, because it parses
            ' XMLStr into dsobj and sets those fields.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            ' DocCode as sent by the client. The M, V and H branches look the stored record up by
            ' this value.
            StrRefCode = dsobj.Tables(strTblName).Rows(0)("DocCode")

            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode

                ' Fills a fresh code from the "DOC" sequence and a HighLevel value, then returns
                ' the screen; no document-type row is written here.
                Case "N"
                    dsobj.Tables(strTblName).Rows(0)("DocCode") = FuncGenDocCode(strunqid, "DOC")
                    dsobj.Tables(strTblName).Rows(0)("HighLevel") = objdal.FuncFetchHlvl(strunqid)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrFetchRet(0) = "-1"
                    StrFetchRet(1) = XMLStr
                    Exit Select

                ' Validation gate: "-1" from FnRecValdtn produces V002 and stops, "1" continues,
                ' and any other status passes slot 1 through as the message XML. When a
                ' pending-authorization entry exists for the record, its queued copy is returned
                ' instead of the stored row.
                Case "M"
                    Dim ldstmp, dstmp1 As New DataSet
                    ' ldstmp, built from the serialized screen, is the response body for the error
                    ' paths below.
                    ldstmp = objthedll.FnXMLToDS(strscreenxml, "")


                    ' Copied on every call because objbl keeps its own schema and caption
                    ' properties, which FnRecValdtn needs.
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ldstmp, StrErrMsg)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    If StrLclRet(0) = "-1" Then
                        ' The DocCode caption becomes the parameter of the V002 text through
                        ' FnAssgnMsgParam.
                        StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "DocCode")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        strerrmsg2 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strerrmsg2, "")
                        ' The status is flipped to "1" so the caller treats this as a failed load.
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ldstmp, StrErrMsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "1" Then
                        Dim dsnew As New DataSet

                        StrFetchRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        ' Status "6" from the pending lookup ends the branch with P009, and that
                        ' "6" goes back to the caller unchanged.
                        If StrFetchRet(0) = "6" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
                            StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ldstmp, StrErrMsg)
                            Exit Select
                        End If

                        ' "0" means nothing is queued. Any other status carries the queued row,
                        ' whose first cell holds the full screen XML that was queued.
                        If Not StrFetchRet(0) = "0" Then
                            dstmp1 = objthedll.FnXMLToDS(StrFetchRet(1), "")

                            ldstmp = objthedll.FnXMLToDS(dstmp1.Tables(0).Rows(0).Item(0), "")

                            ' When the queued payload has no rows, the branch leaves the Select
                            ' and returns FnFetchFrmUnAuth's array as it came.
                            If ldstmp.Tables(0).Rows.Count > 0 Then
                                ' The trailing flags differ by path: "N","N" for a queued copy,
                                ' and "Y","N" where the stored record is loaded.
                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                Dim ldsRecStatus As New DataSet
                                ' Last-modified details come from the stored row even when the
                                ' queued copy is shown. Status "1" means they were found;
                                ' SendToEdit, LstModBy and LstModDt then fill the three ev fields.
                                StrLclRet = objdal.FnFetchRecStat(strunqid, StrRefCode)
                                If StrLclRet(0) = "1" Then
                                    ldsRecStatus = objthedll.FnXMLToDS(StrLclRet(1), "")
                                    objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", ldsRecStatus.Tables(0).Rows(0).Item("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", ldsRecStatus.Tables(0).Rows(0).Item("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", ldsRecStatus.Tables(0).Rows(0).Item("LstModDt"))
                                End If
                                StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ldstmp, StrErrMsg)
                                Return StrFetchRet
                            End If

                        Else
                            Dim StrArrval As String()
                            ' Fngetdata signals failure with "1", the opposite of most calls here,
                            ' so the test is "not 1".
                            StrArrval = objdal.Fngetdata(strScrID, strunqid, StrRefCode)
                            Dim dsnew1 As New DataSet
                            Dim dttmp1 As New DataTable
                            If Not StrArrval(0) = "1" Then
                                dsnew1 = objthedll.FnXMLToDS(StrArrval(1), "")
                                ' The request's TBLCONTROLDEF is copied into the loaded data so
                                ' control fields such as HDU_PK_ID reach the response. Copy is
                                ' needed because a DataTable can belong to only one DataSet.
                                dttmp1 = dsobj.Tables("TBLCONTROLDEF").Copy
                                dsnew1.Tables.Add(dttmp1)
                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                                Dim ldsRecStatus As New DataSet
                                StrLclRet = objdal.FnFetchRecStat(strunqid, StrRefCode)
                                If StrLclRet(0) = "1" Then
                                    ldsRecStatus = objthedll.FnXMLToDS(StrLclRet(1), "")
                                    objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", ldsRecStatus.Tables(0).Rows(0).Item("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", ldsRecStatus.Tables(0).Rows(0).Item("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", ldsRecStatus.Tables(0).Rows(0).Item("LstModDt"))
                                End If
                                StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsnew1, StrErrMsg)
                                StrFetchRet(0) = "-1"
                                Return StrFetchRet
                            Else
                                StrFetchRet(0) = "1"
                                ' V017 is appended when the stored record could not be read.
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                                StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ldstmp, StrErrMsg)
                                Return StrFetchRet
                            End If
                        End If

                    Else
                        ' Any other validation status carries ready message XML in slot 1, and
                        ' that XML replaces StrErrMsg.
                        StrErrMsg = StrLclRet(1)
                        StrFetchRet(0) = "1"
                        StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ldstmp, StrErrMsg)
                    End If

                    Exit Select

                ' Loads a queued entry by HDU_PK_ID. The entry's first cell holds the queued
                ' screen XML, and its DocCode becomes the key for the status lookup.
                Case "U"

                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    StrLclRet = objuna.FnGETUnAuth(strunqid, strPKID)

                    dsobj = objthedll.FnXMLToDS(StrLclRet(1), "")

                    dstmp = New DataSet

                    dstmp = objthedll.FnXMLToDS(CType(dsobj.Tables(0).Rows(0)(0), String), "")
                    ' The queued record's DocCode replaces the value parsed from the request
                    ' before it is passed to FnReturnRecStatusEnt.
                    strScrMVal = dstmp.Tables("LON_tDocumentType").Rows(0).Item("DocCode")
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    StrRefCode = dstmp.Tables("LON_tDocumentType").Rows(0).Item("DocCode")
                    Dim dstmp2 As New DataSet
                    StrLclRet = objdal.FnFetchRecStat(strunqid, StrRefCode)
                    If StrLclRet(0) = "1" Then
                        dstmp2 = objthedll.FnXMLToDS(StrLclRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dstmp2.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dstmp2.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dstmp2.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    UnCodelist = objxmlmsg.FuncSetXMLString(colnEntVar, dstmp, StrErrMsg)
                    StrFetchRet(0) = "-1"
                    StrFetchRet(1) = UnCodelist

                    Exit Select

                ' Same validation gate as M, where "-1" means V002 and stop. Then it reads the
                ' stored record, merges TBLCONTROLDEF and the status fields, and returns "-1". A
                ' failed read appends P019 here, not the V017 used by the other branches.
                Case "V"

                    Dim dsdc As New DataSet

                    Dim dttmp As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    ' Validates dsobj, the parsed request, rather than the serialized screen XML
                    ' that the modify branch uses.
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))

                    If StrLclRet(0) = "-1" Then
                        StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "DocCode")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        strerrmsg2 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strerrmsg2, "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    Dim StrArrVal As String()
                    StrArrVal = objdal.Fngetdata(strScrID, strunqid, StrRefCode)
                    If Not StrArrVal(0) = "1" Then
                        dsdc = objthedll.FnXMLToDS(StrArrVal(1), "")
                        dttmp = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsdc.Tables.Add(dttmp)

                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        Dim dstmp5 As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, StrRefCode)
                        If StrLclRet(0) = "1" Then
                            dstmp5 = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dstmp5.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dstmp5.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dstmp5.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdc, StrErrMsg)
                        ' The Integer -1 is converted implicitly to the string "-1", so callers
                        ' see the same value as in the other branches.
                        StrFetchRet(0) = -1
                        Return StrFetchRet
                    Else
                        StrFetchRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrFetchRet
                    End If
                    Exit Select

                ' Same gate as V, then reads the history rows for HDU_PK_ID instead of the stored
                ' record. FnGetHist failure is "1", which appends V017.
                Case "H"

                    Dim dsh As New DataSet
                    Dim dtth As New DataTable

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))

                    If StrLclRet(0) = "-1" Then
                        StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "DocCode")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        strerrmsg2 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strerrmsg2, "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    Dim aryval As String()
                    aryval = objdal.FnGetHist(strunqid, strPKID)

                    If Not aryval(0) = "1" Then
                        dsh = objthedll.FnXMLToDS(aryval(1), "")
                        dtth = dsobj.Tables("TBLCONTROLDEF").Copy

                        dsh.Tables.Add(dtth)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        Dim ldsRecStatus As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, StrRefCode)
                        If StrLclRet(0) = "1" Then
                            ldsRecStatus = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", ldsRecStatus.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", ldsRecStatus.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", ldsRecStatus.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsh, StrErrMsg)
                        StrFetchRet(0) = -1
                        Return StrFetchRet
                    Else
                        StrFetchRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrFetchRet

                    End If

                    Exit Select

                ' Restores a saved draft by HDU_PK_ID. The draft row's first cell is the saved
                ' screen XML.
                Case "G"

                    Dim dsdraft As New DataSet
                    Dim strxml1, strPkID1 As String
                    Dim dsdr As New DataSet

                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim aryval As String()
                    aryval = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(aryval(1), "")
                    dsdr = objthedll.FnXMLToDS(CType(dsdraft.Tables(0).Rows(0)(0), String), "")
                    ' The request's HDU_PK_ID is written back into the restored screen, so a later
                    ' GF or GC request updates or deletes this same draft by that id.
                    dsdr.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    StrFetchRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdr, StrErrMsg)
                    StrFetchRet(0) = -1

            End Select

            ' Reached by the N, U and G branches and by M paths that leave the Select; V and H
            ' return from inside their branches.
            Return StrFetchRet
        Catch ex As Exception
            ' Rethrown unchanged; Finally still closes the connection.
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try


    End Function

    ''' <summary>
    ''' Runs the write-type tags inside one ReadCommitted transaction keyed by strunqid: NC/GC
    ''' insert, MC update, A approve, R reject, and NF/GF save a draft. In each branch RefCode
    ''' starts at "-1", and a failing step sets it to "0", which selects rollback over commit. Most
    ''' branches fall through to a shared tail that returns StrRet with response XML; NC/GC return
    ''' StrLclRet directly. AllowOverride is passed to the document-type DAL unchanged.
    ''' </summary>
    Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()

        Try
            Dim dsnew As New DataSet
            Dim strprd, strsbpd, strchnal, strdchktype As String
            Dim strxmlstr1, StrMsgNo1 As String
            Dim RefCode, StrMsgNo As String
            Dim strcqrsn As String
            Dim strprdrange, strsbprdrange As String
            Dim StrRefCode As String
            Dim strsec As String
            Dim dss, dsa, dsAuthUnAuth, dsHis, dsOut, dsp As DataSet
            Dim strVMsgNo, strVerMsg, strparam1, strerrmsg2, strVerrMsg, strval As String
            Dim StrArChg() As String
            Dim dstmp, dstmp1, dsAIOD, dsin, dspr, dsdraft As DataSet
            Dim strsubprd, strdlnno, strprod As String
            Dim dsarc As DataSet
            Dim j, i As Integer
            Dim ArrChgIn() As String
            Dim StrArChg1() As String
            Dim ArrChgIn1() As String
            Dim strmodNo, strdelNo, strmodchkly As String


            ' "-1" is the success value both for the step tracker and for the returned status.
            RefCode = "-1"
            StrRet(0) = "-1"

            ' Sets strmode, strscreenxml, strPKID and the other request fields before any branch
            ' uses them.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode

                ' Validation must return "-1" for an insert. FnChkApprv then chooses between a
                ' direct insert stamped as approved by "Auto" and a queued insert with a
                ' pending-authorization entry.
                Case "NC", "GC"
                    Dim strtmp As String
                    Dim StrRes As String
                    Dim strtxnflag As String
                    ' strtxnflag "N" and strtmp "Y" are the queued-path flags for FnInsertDocType;
                    ' the direct path switches them to "Y" and "N".
                    strtxnflag = "N"
                    strtmp = "Y"
                    Dim intno As Integer
                    Dim strcond As String
                    Dim cntno As String
                    Dim dsdc, dsdochk As New DataSet
                    Dim StrScrCode, StrMsg, StrMsgNo2 As String

                    StrRefCode = CType(dsobj.Tables(0).Rows(0).Item("DocCode"), String)


                    dsdc = objthedll.FnXMLToDS(strscreenxml, "")

                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsdc, StrErrMsg)


                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    If StrLclRet(0) = "-1" Then



                        ' The transaction begins only after validation passes, so rejected input
                        ' never opens one.
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True

                        Dim ldrtn As String
                        ' Re-checks the code against the "DOC" sequence. If the sequence reports a
                        ' change, the new code replaces DocCode in dsdc, strscreenxml and
                        ' strScrMVal before any insert, and P010 reports it. Example: the screen
                        ' shows D5, SetNextValue returns Changed "1" and Value D6, so D6 is stored
                        ' and the message ends with ": D6".
                        ldrtn = FuncGenDocCodeChk(strunqid, StrRefCode, "DOC")
                        If Not dsdc.Tables(0).Rows(0).Item("DocCode") = ldrtn Then
                            dsdc.Tables(0).Rows(0).Item("DocCode") = ldrtn
                            strscreenxml = objthedll.FnDSToXML(dsdc)
                            strScrMVal = dsdc.Tables(0).Rows(0).Item("DocCode")
                            Dim uparam2 As String
                            uparam2 = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "DocCode")
                            uparam2 = clsXMLMessage.FnAssgnMsgParam(uparam2 & "|" & uparam2, objthedll.FNReadResource("P010", strLang, "MSG"))
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", uparam2 & " : " & ldrtn, "")
                        End If

                        ' "0" takes the path with no pending authorization.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        If StrRet(0) = "0" Then
                            ' DHighLevel is dropped before writing, as in every branch that writes
                            ' the document-type row.
                            dsdc.Tables(0).Columns.Remove("DHighLevel")
                            objdal.ScrXmlSchema = _ScrXmlSchema
                            ' LSTAPPRVDBY set to "Auto" marks the row approved at insert.
                            ' FnAssignToDS throws if either column already exists in the table.
                            FnAssignToDS(dsdc, "LSTAPPRVDBY", "Auto")
                            FnAssignToDS(dsdc, "LSTAPPRVDDT", strDtTime)
                            strtxnflag = "Y"
                            strtmp = "N"
                            strxmlstr1 = objxmlmsg.FuncSetXMLString(colnEntVar, dsdc, StrErrMsg)
                            ' Direct path: inserts the serialized dsdc with the audit columns and
                            ' the final code. It passes 1 where the queued insert passes 0.
                            StrLclRet = objdal.FnInsertDocType(strunqid, strMnuID, objthedll.FnDSToXML(dsdc), strDtTime, strUsrID, strtxnflag, strtmp, 1, AllowOverride, strmode, strLang)
                            ' Here "-1" from the insert appends P020 but leaves RefCode unchanged,
                            ' so the transaction commits.
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"), "")
                                StrRet(0) = "-1"
                            End If


                        Else
                            TxnFlag = True

                            dsdc.Tables(0).Columns.Remove("DHighLevel")
                            objdal.ScrXmlSchema = _ScrXmlSchema
                            strxmlstr1 = objxmlmsg.FuncSetXMLString(colnEntVar, dsdc, StrErrMsg)
                            ' The queued path inserts strscreenxml, which already holds any
                            ' replaced code. A "-1" from this insert appends P006.
                            StrLclRet = objdal.FnInsertDocType(strunqid, strMnuID, strscreenxml, strDtTime, strUsrID, strtxnflag, strtmp, 0, AllowOverride, strmode, strLang)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                                StrRet(0) = "-1"
                            Else
                                RefCode = "0"
                            End If

                            ' With a parent menu set and no parent entry queued yet, the parent
                            ' entry is created from ParentXML, followed by this screen's own
                            ' entry. If the parent entry already exists, only this screen's entry
                            ' is added.
                            If Not _ParentMnuId = "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                        If Not StrLclRet(0) = "-1" Then
                                            RefCode = "0"
                                        End If
                                    Else
                                        RefCode = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                    If Not StrLclRet(0) = "-1" Then
                                        RefCode = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If Not StrLclRet(0) = "-1" Then
                                    RefCode = "0"
                                End If
                            End If
                        End If

                        ' A create from a draft removes that draft by HDU_PK_ID in the same
                        ' transaction. A failed delete sets RefCode to "0" and appends P027, which
                        ' rolls back the insert too.
                        If strmode = "GC" Then
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If Not StrLclRet(0) = "-1" Then
                                RefCode = "0"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strLang, "MSG"), "")
                            End If
                        End If

                        ' The work commits only when every step kept RefCode at "-1"; otherwise
                        ' the whole transaction is rolled back.
                        If RefCode = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            StrRet(0) = "-1"
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            StrRet(0) = "0"
                            StrLclRet(0) = "0"
                            TxnFlag = False
                        End If

                    Else

                        ' Validation status "0" supplies message XML in slot 1; any other status
                        ' gets V002 with the DocCode caption.
                        If StrLclRet(0) = "0" Then
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(0) = "1"
                        Else
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "DocCode")
                            strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                            strerrmsg2 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strerrmsg2, "")
                            StrLclRet(0) = "1"
                        End If


                    End If
                    ' This branch returns StrLclRet and leaves before the shared tail, so StrRet
                    ' is not part of its result.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    FnSetToDB = StrLclRet
                    Exit Function

                ' Validation must return "1" here, the opposite of the insert gate. FnChkApprv "0"
                ' then updates the row directly with LSTMODBY and LSTMODDT. Otherwise the row is
                ' updated and a pending entry is inserted when none exists, or only the existing
                ' pending entry is replaced.
                Case "MC"

                    Dim RefCode1, strModchk As String
                    ' MOD1 0 and strModchk "Y" are this branch's flags for FnUpdDocType; approval
                    ' passes 1 and "N", and rejection passes 0 and "R".
                    Dim MOD1 As Integer
                    Dim StrRes As String()
                    Dim StrArr As String()
                    MOD1 = 0
                    strModchk = "Y"
                    Dim strdc1 As New DataSet
                    strdc1 = objthedll.FnXMLToDS(strscreenxml, "")
                    RefCode1 = objxmlmsg.FuncSetXMLString(colnEntVar, strdc1, StrErrMsg)

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    StrRes = objbl.FnRecValdtn(strunqid, RefCode1)
                    If StrRes(0) = "1" Then  'Validates fine then goes in
                        strconn = objsys.GetCnStr
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True


                        StrRes = objuna.FnChkApprv(strunqid, strMnuID)
                        ' Removed before RefCode1 is serialized, so both update paths send XML
                        ' without DHighLevel.
                        strdc1.Tables(0).Columns.Remove("DHighLevel")
                        RefCode1 = objthedll.FnDSToXML(strdc1)
                        If StrRes(0) = "0" Then


                            FnAssignToDS(strdc1, "LSTMODBY", strUsrID)
                            FnAssignToDS(strdc1, "LSTMODDT", strDtTime)
                            RefCode1 = objthedll.FnDSToXML(strdc1)
                            StrLclRet = objdal.FnUpdDocType(strMnuID, strunqid, RefCode1, strDtTime, strUsrID, AllowOverride, strModchk, MOD1, strmode, strLang)

                            If Not StrLclRet(0) = "-1" Then
                                RefCode = "0"
                            End If

                        Else

                            StrArr = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            If StrArr(0) = "0" Then
                                ' Unlike the direct path, this update sends RefCode1 without the
                                ' LSTMODBY and LSTMODDT columns.
                                StrLclRet = objdal.FnUpdDocType(strMnuID, strunqid, RefCode1, strDtTime, strUsrID, AllowOverride, strModchk, MOD1, strmode, strLang)
                                If Not StrLclRet(0) = "-1" Then
                                    RefCode = "0"
                                End If

                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If Not StrLclRet(0) = "-1" Then
                                    RefCode = "0"
                                End If

                            Else
                                StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                                If Not StrLclRet(0) = "-1" Then
                                    RefCode = "0"
                                End If
                            End If
                        End If

                        ' Success appends P001. Failure sets StrRet(0) to "0" without adding a
                        ' message.
                        If RefCode = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If

                        StrLclRet(1) = StrErrMsg


                    Else
                        If StrRes(0) = "0" Then
                            StrErrMsg = StrRes(1)
                            StrLclRet(0) = "1"
                        Else
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "DocCode")
                            strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                            strerrmsg2 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strerrmsg2, "")
                            StrLclRet(0) = "1"
                        End If
                        ' The validation failure reaches the caller as StrRet status "1" through
                        ' the shared tail.
                        StrRet(0) = "1"

                    End If

                ' FnApprove status "1" carries the queued row: its first cell is the queued screen
                ' XML, and each further column is added to the record as an extra string column
                ' before the update. Example: a row with columns (xml, colA, colB) adds colA and
                ' colB. Statuses 2 to 5 map to P014, P007, V040 and P008, and "2" sets the status
                ' that commits.
                Case "A"

                    Dim strchk As String = "N"
                    Dim mod2 As Integer = 1

                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    ArrChgIn = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)

                    If ArrChgIn(0) = "1" Then
                        dsom = objthedll.FnXMLToDS(ArrChgIn(1), "")
                        ds1 = objthedll.FnXMLToDS(CType(dsom.Tables(0).Rows(0)(0), String), "")
                        ds = ds1.Copy

                        ' Starts at 1 because column 0 is the XML parsed above.
                        For i = 1 To dsom.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsom.Tables(0).Columns(i).ToString, dsom.Tables(0).Rows(0)(i))
                        Next i

                        objdal.ScrXmlSchema = _ScrXmlSchema
                        ds.Tables(0).Columns.Remove("DHighLevel")
                        strxmlstr1 = objthedll.FnDSToXML(ds)

                        ' mod2 1 and strchk "N" are the flags for the approval update.
                        StrLclRet = objdal.FnUpdDocType(strMnuID, strunqid, strxmlstr1, strDtTime, strUsrID, AllowOverride, strchk, mod2, strmode, strLang)

                        ' The queued entry is removed only after the row update succeeds, and both
                        ' happen in one transaction.
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        End If

                        ' P003 reports success; E014 reports a failure of either the update or the
                        ' delete.
                        If StrLclRet(0) = "-1" Then
                            strVMsgNo = "P003"
                        Else
                            strVMsgNo = "E014"
                        End If

                    Else

                        If ArrChgIn(0) = "2" Then  'when overridden by other
                            strVMsgNo = "P014" 'No record for Authorization
                            StrLclRet(0) = "-1"
                        ElseIf ArrChgIn(0) = "3" Then
                            strVMsgNo = "P007"
                        ElseIf ArrChgIn(0) = "4" Then
                            strVMsgNo = "V040" 'Maker and checker not be same.
                        ElseIf ArrChgIn(0) = "5" Then
                            strVMsgNo = "P008" 'Authorization Rejected
                        End If

                    End If

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If

                    ' The chosen message code is appended once, whatever the outcome.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strVMsgNo, "PROCESS", objthedll.FNReadResource(strVMsgNo, strLang, "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)


                ' Stores the current screen XML as a new draft under the menu, record value and
                ' branch. "-1" appends P005 and commits; any other status appends P026 and rolls
                ' back.
                Case "NF"
                    dsdraft = New DataSet
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdraft, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdraft, StrErrMsg)
                    End If

                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If


                ' Overwrites the existing draft identified by HDU_PK_ID, with the same P005/P026
                ' messages and commit rule as the new-draft branch.
                Case "GF"

                    ds = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strLang, "MSG"), "")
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

                ' Rejects the pending entry first, and updates the document-type row with strchk
                ' "R" and mod2 0 only if that succeeded. P004 and commit follow success; E001 and
                ' rollback follow failure.
                Case "R"


                    Dim strchk As String = "R"
                    Dim mod2 As Integer = 0

                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)


                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnUpdDocType(strMnuID, strunqid, strscreenxml, strDtTime, strUsrID, AllowOverride, strchk, mod2, strmode, strLang)
                    End If


                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(0) = "-1"

                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"

                    End If


            End Select


            ' Shared tail for MC, A, NF, GF and R. It rebuilds the response from dsobj, replacing
            ' whatever each branch put in slot 1, and returns StrRet, whose slot 0 is the branch's
            ' status or the "-1" set at the start.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            FnSetToDB = StrRet


        Catch ex As Exception
            Throw
        Finally
            ' TxnFlag is still true here only when an exception escaped between BeginTransaction
            ' and a commit or rollback. Rolling back first ensures no open write remains when the
            ' connection closes.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try


    End Function

    Function FnDeleteFrmDB(ByVal strXML As String)

    End Function

    ''' <summary>
    ''' Adds ItmName as a new String column to the first table and sets its value on row 0. The
    ''' column must not already exist, because DataColumnCollection.Add throws
    ''' DuplicateNameException for a taken name, and the table must already have a row. Values
    ''' passed as other types are converted to String by the ByVal parameter.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Must be set before a request arrives: FnAssgnEvToStr, FnInitPage and FnCallFrmUIEvent parse
    ''' with it, and it is copied to objbl and objdal.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Provides the DocCode caption that fills the V002 and P010 message parameters.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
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
    ''' When non-empty, a queued insert also files a pending entry under this menu if none exists
    ''' there.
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
    ''' Payload stored with the parent menu's pending entry during a queued insert.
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
    ''' Parses the request twice: once with the screen schema into DS and the entity collection, and
    ''' once into dscommn for the common event fields. The request must contain a LON_tDocumentType
    ''' table with DocCode and DocName and a TBLCONTROLDEF table with HDU_PK_ID, each with a row, or
    ''' the item reads throw. The mode is not checked here; the method only loads fields for
    ''' FnFetchFrmDB and FnSetToDB.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            ' DS is ByRef, so the caller's dsobj is replaced by this new DataSet.
            DS = New DataSet
            Dim dscommn As DataSet
            dscommn = New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dscommn, DS, StrErrMsg)
            strScrID = dscommn.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dscommn.Tables(0).Rows(0).Item("evUsrId")
            strmode = dscommn.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dscommn.Tables(0).Rows(0).Item("evMnuId")
            strLang = dscommn.Tables(0).Rows(0).Item("evUsrBrwLang")
            strDtTime = dscommn.Tables(0).Rows(0).Item("evDateTime")
            stropbrid = dscommn.Tables(0).Rows(0).Item("evBrId")
            strTblName = DS.Tables(0).TableName
            ' Connection and transaction key built by concatenation. Example: user U1, screen S7
            ' and time T give "U1S7T".
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
            strKyFlds = DS.Tables(0).Columns("DocCode").ColumnName
            strScrMVal = DS.Tables("LON_tDocumentType").Rows(0).Item("DocCode")
            strdispfld = DS.Tables("LON_tDocumentType").Rows(0).Item("DocName")
            ' Serialized again after parsing, so strscreenxml is the form written to the pending
            ' and draft stores.
            strscreenxml = objthedll.FnDSToXML(DS)
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Takes the next value for strpurpose from the sequence generator and returns its "Value"
    ''' cell. When the reply has no table or no row, the function returns Nothing.
    ''' </summary>
    Function FuncGenDocCode(ByVal strunqid As String, ByVal strpurpose As String) As String
        Try
            Dim strVal As String
            Dim ds1, ds_fXMLToDS As DataSet
            ds1 = New DataSet
            ds_fXMLToDS = New DataSet

            ds1 = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strpurpose, ""), "")
            If ds1.Tables.Count > 0 Then
                If ds1.Tables(0).Rows.Count > 0 Then
                    strVal = ds1.Tables(0).Rows(0).Item("Value")
                    FuncGenDocCode = ds1.Tables(0).Rows(0).Item("Value")
                    ' Exit Try skips the rest of the block, and the return value is already set.
                    Exit Try
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Asks the sequence generator whether strCurVal is still usable. A "Changed" value other than
    ''' "0" means a different value was issued, and that value is returned; otherwise the current
    ''' value is kept. Unlike FuncGenDocCode, a reply with no table or row throws.
    ''' </summary>
    Function FuncGenDocCodeChk(ByVal strunqid As String, ByVal strCurVal As String, ByVal strpurpose As String) As String
        Try
            Dim ds1, ds_fXMLToDS As DataSet
            Dim strVal As String
            ds1 = New DataSet
            ds_fXMLToDS = New DataSet
            ds_fXMLToDS = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strunqid, strCurVal, strpurpose, "", ""), "")
            If Not ds_fXMLToDS.Tables(0).Rows(0).Item("Changed") = "0" Then
                FuncGenDocCodeChk = ds_fXMLToDS.Tables(0).Rows(0).Item("Value")
            Else
                FuncGenDocCodeChk = strCurVal
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Builds the first screen: it parses with the schema into a DataSet named DETAIL, sets
    ''' TBLCONTROL.opbrid from the evBrId entity value, and returns "-1" with the XML. It does not
    ''' call FnAssgnEvToStr, so it works only from colnEntVar as parsed here.
    ''' </summary>
    Function FnInitPage(ByVal strxml As String) As String()
        Try
            Dim ds As New DataSet
            Dim ary(2) As String
            ds.DataSetName = "DETAIL"

            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ds.Tables("TBLCONTROL").Rows(0).Item("opbrid") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ary(0) = "-1"
            ary(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return ary
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reacts to a screen event by reading LowLevel in the first table: "Y" sets evTASKNAME to
    ''' HighLevelEn, and any other value sets HighLevelDis. It parses into the class-level ds and
    ''' returns the class-level StrRet array with status "-1".
    ''' </summary>
    Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        Try
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            If ds.Tables(0).Rows(0).Item("LowLevel") = "Y" Then
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "HighLevelEn")
            Else
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "HighLevelDis")
            End If
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
