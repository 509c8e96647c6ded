Imports System
''' <summary>
''' Handles fetch, save, approve, reject, draft and delete requests for a charge record, with each
''' request and response carried as XML strings. Each public entry point except FnInitPage and
''' FnCallFrmUIEvent first calls FnAssgnEvToStr. That call parses the request into dsobj and
''' colnEntVar and fills the shared string fields: mode, menu, user, branch, timestamp, ChargeId,
''' and the strunqid key used for every connection and transaction call. The method then branches on
''' the operation tag in strmode and delegates to objdal for stored charges, objuna for pending
''' entries, objdraft for drafts and objSeqGen for codes. Messages build up in StrErrMsg and are
''' wrapped with colnEntVar into the returned XML. Results are string arrays holding a status code
''' and an XML string, and TxnFlag lets the Finally blocks roll back any transaction left open.
''' </summary>
Public Class Om_ChrgsEntity

#Region "Global Variables"
    ''' <summary>
    ''' Starts as an empty ERRMSG element that FuncAppendMessage extends. It is a field, so it is
    ''' shared by every method of the instance, and the code here only appends to it or replaces it
    ''' from validation results.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Set through the ScrXmlSchema property. It is passed to every FuncGetXMLString parse and
    ''' copied onto objbl and objdal before validation or update.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' strscreenxml is the request dataset serialized again in FnAssgnEvToStr. strconn comes from
    ''' objconfig.GetCnStr. strunqid keys the connection and transaction calls on objDATxn.
    ''' </summary>
    Private strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' FnSetToDB and FnCallFrmUIEvent fill this field array. FnFetchFrmDB and FnDeleteFrmDB declare
    ''' a local StrRet of their own that hides it.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft As String
    ''' <summary>
    ''' Receives the status and XML pairs returned by the helper objects. Several branches return it
    ''' directly or copy its second element into StrRet.
    ''' </summary>
    Private StrLclRet(2) As String
    ''' <summary>
    ''' strmode holds evOprtnTag, which chooses the Select branch. strScrMVal holds the request's
    ''' ChargeId and is the key for pending entries and drafts.
    ''' </summary>
    Private struniqueid, strmode, strCrtdBy, strScrMVal, strScrID, strUsrID As String
    ''' <summary>
    ''' strPKID is read from HDU_PK_ID in TBLCONTROLDEF and keys the pending, historic and draft
    ''' lookups.
    ''' </summary>
    Private strKyFlds, strPKID As String
    Private strTblName As String
    Private stropbrid As String
    Private strdispfld As String
    Private strMnuID As String
    Private strxml, strDtTime As String
    ''' <summary>
    ''' Filled by FuncGetXMLString from the request and passed back into every FuncSetXMLString
    ''' call, so the entity values survive into the response. FnChngEntColValues updates them in
    ''' place.
    ''' </summary>
    Private colnEntVar() As Collection
    Private dsnew, dsobj, dsdraft, ds, dsHis, dssel, dsun As New DataSet
    Private dt As New DataTable
    ''' <summary>
    ''' True while a transaction may be open. Each explicit commit or rollback clears it, and the
    ''' Finally blocks roll back whenever it is still True.
    ''' </summary>
    Private TxnFlag As Boolean
    Private StrMsgParam As String
#End Region

    Private strerrmsg1 As String
    Private strLang As String
    ''' <summary>
    ''' Parent menu values supplied by the caller through properties. Only the NC and GC path that
    ''' records a pending entry reads _ParentMnuId and _ParentXML.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

#Region "Global Objects"
    Private objdal As New WELNONO.DAL_Loans.Dal_ChrgsEntity
    Private objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objbl As New WELNONO.BL_Loans.BL_ChrgsEntity
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
#End Region
    'method used to fetch the data from database
    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()
        ' Branches on strmode. N generates a new ChargeId. M loads a record for modification,
        ' returning a pending copy if one exists. U loads a pending copy by key, V and H validate
        ' and then load the current or historic record, and G loads a draft. Success is "-1"; a
        ' failed validation or lookup gives "1" with messages. Any other mode returns an array
        ' with empty elements.
        Try
            ' This local array hides the class field, so nothing here changes the StrRet that
            ' FnSetToDB uses.
            Dim StrRet(2) As String
            Dim ubd, slid As String
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' Captures the ChargeId as submitted before mode N replaces it. Later record status
            ' and data lookups use it as their key.
            ubd = dsobj.Tables(strTblName).Rows(0)("ChargeId")
            ' The connection opened here is closed in the Finally block, which runs on every path,
            ' including early Returns and rethrown exceptions.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "N"
                    ' FuncGenCode asks the sequence generator for the next value, using the menu
                    ' id as the purpose. If the generator's XML has no rows, FuncGenCode returns
                    ' Nothing and the column receives that.
                    dsobj.Tables(strTblName).Rows(0)("ChargeId") = FuncGenCode(strunqid, strMnuID)

                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = XMLStr
                    'set the returned values after assigning values      
                Case "M"
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ' In this branch a "-1" from FnRecValdtn is handled as a rejection. Its second
                    ' element becomes StrErrMsg and the caller receives status "1" with the
                    ' request data.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' Looks up a pending entry for this menu, ChargeId and branch. Status "6" adds
                    ' message P009 and echoes the request data. "0" reads the stored record. Any
                    ' other status returns the pending copy.
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"))
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    ElseIf StrRet(0) <> "0" Then
                        ' The pending copy is XML stored inside the first cell of the first row,
                        ' so it is parsed twice to reach the record tables.
                        dsun = objthedll.FnXMLToDS(StrRet(1))
                        ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0)(0))
                        ' If the pending copy has no rows, control leaves the Select. StrRet then
                        ' returns as FnFetchFrmUnAuth produced it, with its status and the raw
                        ' pending XML.
                        If ds.Tables(0).Rows.Count > 0 Then
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                            Dim RecDS As New DataSet
                            ' FnFetchRecStat is keyed by the original ChargeId. Only on status "1"
                            ' are SendToEdit, LstModBy and LstModDt copied into the entity
                            ' variables. Otherwise those values stay as the request sent them.
                            StrLclRet = objdal.FnFetchRecStat(strunqid, ubd)
                            If StrLclRet(0) = "1" Then
                                RecDS = objthedll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", RecDS.Tables(0).Rows(0)("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", RecDS.Tables(0).Rows(0)("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", RecDS.Tables(0).Rows(0)("LstModDt"))
                            End If
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrRet
                        End If
                    Else
                        Dim strRtnFetVal(2) As String
                        ' Reads the stored record for this screen and ChargeId. A status of "1" is
                        ' handled as not found and gives message V017; any other status is parsed
                        ' as data.
                        strRtnFetVal = objdal.Fngetdata(strScrID, strunqid, ubd)
                        Dim dsRtnFetVal As New DataSet
                        Dim dt_cntrldef As New DataTable
                        If Not strRtnFetVal(0) = "1" Then
                            dsRtnFetVal = objthedll.FnXMLToDS(strRtnFetVal(1))
                            ' The stored data has no control table, so the request's TBLCONTROLDEF
                            ' is attached. Copy is needed because a DataTable that already belongs
                            ' to one DataSet cannot be added to another.
                            dt_cntrldef = dsobj.Tables("TBLCONTROLDEF").Copy
                            dsRtnFetVal.Tables.Add(dt_cntrldef)
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                            Dim RecDS As New DataSet
                            StrLclRet = objdal.FnFetchRecStat(strunqid, ubd)
                            If StrLclRet(0) = "1" Then
                                RecDS = objthedll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", RecDS.Tables(0).Rows(0)("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", RecDS.Tables(0).Rows(0)("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", RecDS.Tables(0).Rows(0)("LstModDt"))
                            End If

                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsRtnFetVal, StrErrMsg)
                            StrRet(0) = "-1"
                            Return StrRet
                        Else
                            StrRet(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrRet
                        End If
                    End If

                Case "U"
                    ' U mode finds the pending entry by HDU_PK_ID instead of ChargeId. dsobj is
                    ' replaced by the wrapper, and the record inside it is parsed into dsun.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim uns As String() = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(uns(1))
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0))
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    ' ubd is taken again from the pending copy so the status lookup uses the
                    ' ChargeId stored there, not the one submitted.
                    ubd = dsun.Tables(strTblName).Rows(0)("ChargeId")
                    Dim RecDS As New DataSet
                    StrLclRet = objdal.FnFetchRecStat(strunqid, ubd)
                    If StrLclRet(0) = "1" Then
                        RecDS = objthedll.FnXMLToDS(StrLclRet(1))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", RecDS.Tables(0).Rows(0)("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", RecDS.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", RecDS.Tables(0).Rows(0)("LstModDt"))
                    End If
                    ' U mode does not return early. Its "-1" result reaches the shared Return
                    ' after the Select.
                    slid = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = slid

                Case "V"
                    Dim strVeriFet(2) As String
                    Dim dt_cntrldef As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Unlike M, V validates dsobj, the request as parsed, and passes the rebuilt
                    ' XML straight to FnRecValdtn.
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) = "-1" Then
                        StrLclRet(0) = "1"
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    strVeriFet = objdal.Fngetdata(strScrID, strunqid, ubd)
                    If Not strVeriFet(0) = "1" Then
                        dssel = objthedll.FnXMLToDS(strVeriFet(1))
                        dt_cntrldef = dsobj.Tables("TBLCONTROLDEF").Copy
                        dssel.Tables.Add(dt_cntrldef)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        Dim RecDS As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, ubd)
                        If StrLclRet(0) = "1" Then
                            RecDS = objthedll.FnXMLToDS(StrLclRet(1))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", RecDS.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", RecDS.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", RecDS.Tables(0).Rows(0)("LstModDt"))
                        End If
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                        ' The integer -1 is converted implicitly to the string "-1" when stored in
                        ' the String array.
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If
                Case "H"
                    'Historic Fetch
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) = "-1" Then
                        StrLclRet(0) = "1"
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' Historic rows are read by HDU_PK_ID through FnGetHist, while the record
                    ' status lookup below still uses the ChargeId in ubd.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim strprevrec() As String = objdal.FnGetHist(strunqid, strPKID)
                    If Not strprevrec(0) = "1" Then
                        dsHis = objthedll.FnXMLToDS(strprevrec(1))
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")

                        Dim RecDS As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, ubd)
                        If StrLclRet(0) = "1" Then
                            RecDS = objthedll.FnXMLToDS(StrLclRet(1))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", RecDS.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", RecDS.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", RecDS.Tables(0).Rows(0)("LstModDt"))
                        End If
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If

                Case "G"
                    Dim dsenb As New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    ' The draft is XML wrapped in the first cell of the returned table, so it is
                    ' parsed twice, just like pending copies.
                    Dim dresult As String() = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(dresult(1))
                    dsenb = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0))
                    ' Writes the draft key back into the loaded control row. A later GF or GC
                    ' request then carries it, and those branches read it as HDU_PK_ID to update
                    ' or delete the draft.
                    dsenb.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsenb, StrErrMsg)
                    StrRet(0) = -1
            End Select


            Return StrRet
        Catch ex As Exception
            ' Rethrows with the original stack trace. The Finally block still closes the
            ' connection.
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    'method used to persist (add,modify,delete,update etc.) the data 
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        ' Handles every write mode. NC and GC create a record, MC modifies one, A approves, R
        ' rejects, NF saves a new draft and GF updates one. StrRet(0) is "-1" on success, "0"
        ' after a rollback and "1" after a failed MC validation. Its second element is response
        ' XML rebuilt from dsobj. NC and GC return StrLclRet instead.
        Try
            Dim dsSet As New DataSet
            Dim strRecValFlag, strRecValFlagN, strRecValFlagY, StrErrCode, StrCde As String
            Dim ValRtn() As String
            ' Each branch starts from "-1", and any failing step sets "0". The value at the end
            ' decides between commit and rollback.
            strRecValFlag = "-1"
            ' StrRet is a field, so element 0 is reset here. Otherwise a status from an earlier
            ' call on the same instance would carry over.
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            '---------------------------------------------------------------------------------------------------------
            Dim i, j, k As Integer
            Dim StrRtnVal() As String
            Dim dsChk As DataSet
            Dim StrRtn() As String
            Dim strApprValue, strApp, strAppChk, strAplId As String
            '---------------------------------------------------------------------------------------------------------
            TxnFlag = True
            Select Case strmode
                Case "NC", "GC"

                    strRecValFlagN = "N"
                    strRecValFlagY = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' In this branch a "-1" from FnRecValdtn lets the insert go ahead. Any other
                    ' status copies its second element into StrErrMsg and skips the transaction.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        Dim strCodGen As String
                        ' FuncGenCodeChk offers the submitted ChargeId to the sequence generator.
                        ' If the request carries 100 and the generator reports Changed other than
                        ' "0" with Value 101, then ds, strscreenxml and strScrMVal all switch to
                        ' 101 and message P010 reports the new code.
                        strCodGen = FuncGenCodeChk(strunqid, ds.Tables(0).Rows(0)("ChargeId"), strMnuID)
                        If Not ds.Tables(0).Rows(0)("ChargeId") = strCodGen Then
                            ds.Tables(0).Rows(0)("ChargeId") = strCodGen
                            ' strscreenxml and strScrMVal are refreshed so the pending entries
                            ' stored below hold and are keyed by the regenerated code.
                            strscreenxml = objthedll.FnDSToXML(ds)
                            strScrMVal = ds.Tables(0).Rows(0)("ChargeId")

                            Dim StrCaption, StrTblCaption As String
                            StrTblCaption = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "ChargeId")
                            ' Reads the ChargeId caption from the screen caption XML and merges it
                            ' twice, joined by a bar, into the P010 resource text. The new code is
                            ' then appended after a colon.
                            StrTblCaption = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrTblCaption & "|" & StrTblCaption, objthedll.FNReadResource("P010", strLang, "MSG"))

                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", StrTblCaption & " : " & strCodGen)
                        End If
                        ' A status of "0" from FnChkApprv takes the path that stamps LSTAPPRVDBY
                        ' as Auto and inserts with flags Y, N and 1. Any other status inserts with
                        ' N, Y and 0 and records a pending entry for approval.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        If StrRet(0) = "0" Then
                            dsnew = ds.Copy

                            ' The control and task tables are removed from the copy so dsnew holds
                            ' only record tables. On this path, though, the insert is sent StrCde
                            ' built from ds with the two stamp columns added.
                            dsnew.Tables.Remove("TBLCONTROLDEF")
                            dsnew.Tables.Remove("TBLOMTASK")
                            strxml = objthedll.FnDSToXML(dsnew)
                            ' FnAssignToDS adds a new column each time. Calling it twice with the
                            ' same name on one dataset would throw because the column already
                            ' exists.
                            FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                            FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                            StrCde = objthedll.FnDSToXML(ds)
                            StrLclRet = objdal.FnInsertCharge(strunqid, strMnuID, StrCde, strDtTime, strUsrID, "Y", "N", 1, strmode, strLang, AllowOverride)
                            ' From FnInsertCharge, "-1" adds the success message. Any other status
                            ' sets strRecValFlag to "0", which forces the rollback below.
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"))
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strRecValFlag = "0"
                            End If
                            
                        Else
                            'Add in main
                            dsnew = ds.Copy
                            dsnew.Tables.Remove("TBLCONTROLDEF")
                            dsnew.Tables.Remove("TBLOMTASK")
                            strxml = objthedll.FnDSToXML(dsnew)
                            StrCde = objthedll.FnDSToXML(dsnew)
                            StrLclRet = objdal.FnInsertCharge(strunqid, strMnuID, StrCde, strDtTime, strUsrID, strRecValFlagN, strRecValFlagY, 0, strmode, strLang, AllowOverride)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"))
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strRecValFlag = "0"
                            End If
                            ' When a parent menu is set and has no pending entry for this
                            ' ChargeId, the parent entry is inserted first with _ParentXML, and
                            ' then this menu's entry with strscreenxml. If the parent already has
                            ' one, only this menu's entry is added. An empty or Nothing
                            ' _ParentMnuId compares equal to "" and skips the parent step.
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            strRecValFlag = "0"
                                        End If
                                    Else
                                        strRecValFlag = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        strRecValFlag = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    strRecValFlag = "0"
                                End If
                            End If
                        End If
                        ' GC deletes the draft identified by strPKID inside the same transaction,
                        ' so the draft removal and the new record commit or roll back together.
                        If strmode = "GC" Then
                            'delete the draft record in the enb data
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If Not StrLclRet(0) = "-1" Then
                                strRecValFlag = "0"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strLang, "MSG"))
                            End If
                        End If

                        ' Commits only if no step changed the flag. TxnFlag is cleared so the
                        ' Finally block does not roll back a second time.
                        If strRecValFlag = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                            ' Setting StrLclRet(0) matters because this branch returns StrLclRet,
                            ' not StrRet.
                            StrLclRet(0) = "0"
                        End If

                    Else
                        StrLclRet(0) = "1"
                        StrErrMsg = StrLclRet(1)
                    End If
                    ' The response is built from dsobj, which still holds the ChargeId as
                    ' submitted. A regenerated code therefore reaches the caller only through
                    ' message P010.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                ' MC proceeds only when FnRecValdtn returns "1". Otherwise its second element
                ' becomes the message and the caller gets status "1".
                Case "MC"
                    i = 0
                    strRecValFlagY = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    Dim strtemp = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrRtnVal = objbl.FnRecValdtn(strunqid, strtemp)
                    If StrRtnVal(0) = "1" Then
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        ' On "0", LSTMODBY and LSTMODDT are stamped and the main record is updated
                        ' directly. Otherwise, with no pending entry, the main record is updated
                        ' and a pending entry inserted. With a pending entry already present, only
                        ' that entry is updated and the main record is left alone.
                        StrRtnVal = objuna.FnChkApprv(strunqid, strMnuID)
                        ' Serialized again so the unstamped paths send the dataset without the
                        ' added modified-by columns.
                        strtemp = objthedll.FnDSToXML(ds)

                        If StrRtnVal(0) = "0" Then
                            FnAssignToDS(ds, "LSTMODBY", strUsrID)
                            FnAssignToDS(ds, "LSTMODDT", strDtTime)
                            strtemp = objthedll.FnDSToXML(ds)
                            StrLclRet = objdal.FnUpdCharge(strMnuID, strunqid, strtemp, strDtTime, strUsrID, AllowOverride, strRecValFlagY, i, strmode, strLang)
                            If StrLclRet(0) <> "-1" Then
                                strRecValFlag = "0"
                            End If
                        Else
                            StrRtn = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            If StrRtn(0) = "0" Then
                                StrLclRet = objdal.FnUpdCharge(strMnuID, strunqid, strtemp, strDtTime, strUsrID, AllowOverride, strRecValFlagY, i, strmode, strLang)
                                If StrLclRet(0) <> "-1" Then
                                    strRecValFlag = "0"
                                End If
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    strRecValFlag = "0"
                                End If
                            Else
                                StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                                If StrLclRet(0) <> "-1" Then
                                    strRecValFlag = "0"
                                End If
                            End If
                        End If
                        If strRecValFlag = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            ' The success message P001 is added only after the commit.
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"))
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                        StrLclRet(1) = StrErrMsg
                    Else
                        StrLclRet(1) = StrRtnVal(1)
                        StrLclRet(0) = "1"
                        StrRet(0) = "1"
                    End If
                ' Approval runs inside one transaction. FnApprove, the update of the main record
                ' and the deletion of the pending entry commit or roll back together.
                Case "A"
                    Dim ds1, dnew As New DataSet
                    Dim strActionCode As String
                    Dim strN As String = "N"
                    Dim intIni As Integer = 1
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrRtn = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If StrRtn(0) = "1" Then
                        ds1 = objthedll.FnXMLToDS(StrRtn(1))
                        ' A status of "1" returns the pending copy as XML in the first cell, with
                        ' approval details in the other columns of that row.
                        dnew = objthedll.FnXMLToDS(ds1.Tables(0).Rows(0)(0))

                        ds = dnew.Copy
                        ' Copies every wrapper column after the first onto ds as a new string
                        ' column. With three wrapper columns, columns 1 and 2 are added and column
                        ' 0, the record XML, is skipped.
                        For k = 1 To ds1.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, ds1.Tables(0).Columns(k).ToString, ds1.Tables(0).Rows(0)(k))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strApprValue = objthedll.FnDSToXML(ds)
                        ' Updates the main record with flag N and count 1. On "-1" the pending
                        ' entry is deleted. P003 is used when both succeed and E014 when either
                        ' fails.
                        StrLclRet = objdal.FnUpdCharge(strMnuID, strunqid, strApprValue, strDtTime, strUsrID, AllowOverride, strN, intIni, strmode, strLang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        End If
                        If StrLclRet(0) = "-1" Then
                            StrCde = "P003"
                        Else
                            StrCde = "E014"
                        End If
                    Else
                        ' Other FnApprove statuses only choose a message. "2" forces StrLclRet(0)
                        ' to "-1" and gives P014 before the commit test, while 3, 4 and 5 give
                        ' P007, V040 and P008.
                        If StrRtn(0) = "2" Then
                            StrLclRet(0) = "-1"
                            StrCde = "P014"
                        ElseIf StrRtn(0) = "3" Then
                            StrCde = "P007"
                        ElseIf StrRtn(0) = "4" Then
                            StrCde = "V040"
                        ElseIf StrRtn(0) = "5" Then
                            StrCde = "P008"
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

                    ' The message chosen above is appended after the commit or rollback, using the
                    ' resource text for the user's language.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, StrCde, "PROCESS", objthedll.FNReadResource(StrCde, strLang, "MSG"))

                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                Case "NF"
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' NF stores the whole screen XML as a draft under menu, ChargeId and branch.
                    ' "-1" adds P005 and commits; any other status adds P026 and rolls back.
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strLang, "MSG"))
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
                    ' GF starts from an empty ds, so the XML it builds here carries only entity
                    ' values and messages. The draft row to update is found by HDU_PK_ID.
                    ds = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strLang, "MSG"))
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
                    Dim strRecFlag As String
                    Dim intRecInit As Integer
                    strRecFlag = "R"
                    intRecInit = 0
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' FnReject handles the pending entry first. Only on "-1" is the main record
                    ' updated with flag R and count 0, and P004 or E001 follows from the final
                    ' status.
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnUpdCharge(strMnuID, strunqid, strscreenxml, strDtTime, strUsrID, AllowOverride, strRecFlag, intRecInit, strmode, strLang)
                    End If

                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"))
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
            ' Every branch except NC and GC ends here. The response is rebuilt from dsobj with all
            ' messages gathered so far, replacing the XML that a branch put in StrLclRet(1).
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back whenever TxnFlag is still True. That covers an exception thrown
            ' mid-branch and any path that did not commit or roll back explicitly.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    'method used to delete the data 
    Public Function FnDeleteFrmDB(ByVal strXML As String)
        ' Acts only when the operation tag is "D". In that case it opens a connection and
        ' transaction and appends P004 according to the status held in StrLclRet. The second
        ' element of the returned local array is response XML built from dsobj.
        Try
            Dim strRecValFlagN, strRecValFlagY, StrErrCode As String
            Dim StrRet(2) As String
            Dim flag As Boolean = False
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            ' Reading ChargeId here throws if the request table has no row, before any connection
            ' is opened.
            Dim strchargeid As String = dsobj.Tables(strTblName).Rows(0)("ChargeId")
            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml)


                Dim sl As String
                sl = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema
                strRecValFlagY = "Y"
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
                End If
            End If
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    Public Function FnInitPage(ByVal strxml As String) As String()
        ' Does not call FnAssgnEvToStr, so the shared mode, key and user fields keep their values
        ' from any earlier call. It parses the request into a dataset named DETAIL and sets opbrid
        ' in TBLCONTROL from the evBrId entity value. It returns "-1" with the rebuilt XML.
        Try
            Dim dsllst As New DataSet
            Dim strRet(2) As String
            dsllst.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsllst, StrErrMsg, _ScrXmlSchema)
            dsllst.Tables("TBLCONTROL").Rows(0)("opbrid") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strRet(0) = "-1"
            strRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsllst, StrErrMsg)
            Return strRet
        Catch ex As Exception
            Throw
        End Try

    End Function
#Region "fncalled when validate the Form"
    ''' <summary>
    ''' ctrlname and Eventname are not read. The request is parsed into the shared ds field and sent
    ''' back with status -1 and the messages gathered so far.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        Try

            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            StrRet(0) = -1

            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try


    End Function

#End Region

    ''' <summary>
    ''' Adds ItmName as a string column to the first table and sets it on the first row. It throws
    ''' if the column already exists or the table has no rows, and the exception is rethrown to the
    ''' caller.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Every fetch, save and delete entry point calls this first. It replaces DS with a fresh
    ''' dataset, parses the request once into the entity collection with the screen schema and once
    ''' into dsSet for the event row, then fills the shared fields. It throws if ChargeId,
    ''' ChargeName or TBLCONTROLDEF is missing.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln As Collection(), ByRef DS As DataSet)
        DS = New DataSet()
        Dim dsSet As New DataSet()
        objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
        objxmlmsg.FuncGetXMLString(strXML, dsSet, DS, StrErrMsg)
        strScrID = dsSet.Tables(0).Rows(0).Item("evScrId")
        strUsrID = dsSet.Tables(0).Rows(0).Item("evUsrID")
        strmode = dsSet.Tables(0).Rows(0).Item("evOprtnTag")
        strMnuID = dsSet.Tables(0).Rows(0).Item("evMnuId")
        stropbrid = dsSet.Tables(0).Rows(0).Item("evBrId")
        strDtTime = dsSet.Tables(0).Rows(0).Item("evDateTime")
        strLang = dsSet.Tables(0).Rows(0).Item("evUsrBrwLang")
        strTblName = DS.Tables(0).TableName
        ' Plain concatenation with no separator. User U1, screen S5 and time T give U1S5T, which
        ' keys the connection and transaction for this request.
        strunqid = strUsrID & strScrID & strDtTime
        strconn = objconfig.GetCnStr
        strKyFlds = DS.Tables(strTblName).Columns("ChargeId").ColumnName()
        strScrMVal = DS.Tables(strTblName).Rows(0)("ChargeId")
        strdispfld = DS.Tables(strTblName).Rows(0)("ChargeName")
        ' A snapshot of the request taken before any branch changes ds. NC and GC refresh it only
        ' when the ChargeId is regenerated.
        strscreenxml = objthedll.FnDSToXML(DS)
        strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

    End Function


    ''' <summary>
    ''' Asks objSeqGen for the next value for this purpose and branch, which defaults to empty, and
    ''' returns Value from the first row. If the XML yields no table or no row, the function ends
    ''' without a Return and yields Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsYd, dsYdchk As New DataSet
            Dim strCod As String

            Dim strXMLStr As String
            With objSeqGen
                strXMLStr = .GetNextValue(strunqid, strPurpose, strBrID)
            End With

            dsYd = objthedll.FnXMLToDS(strXMLStr)
            If dsYd.Tables.Count > 0 Then
                If dsYd.Tables(0).Rows.Count > 0 Then
                    strCod = dsYd.Tables(0).Rows(0)("Value")
                    Return strCod
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Offers strCurVal to SetNextValue. If Changed is "0" the current value is kept; any other
    ''' Changed value returns the generator's Value instead. An empty result table makes the row
    ''' access throw, and that exception is rethrown.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try

            Dim dsSeqTyp, dsYdchk As New DataSet
            Dim strReturnVal As String
            With objSeqGen
                dsYdchk = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
            End With
            If Not dsYdchk.Tables(0).Rows(0)("Changed") = "0" Then
                strReturnVal = dsYdchk.Tables(0).Rows(0)("Value")
                Return strReturnVal
            Else
                strReturnVal = strCurVal
                Return strReturnVal
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Held for the caller, and read by nothing in this class.
    ''' </summary>
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    ''' <summary>
    ''' Set by the caller before FnSetToDB when a create should also record a pending entry under a
    ''' parent menu. An empty value skips that step.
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
    ''' The XML stored as the pending entry under ParentMnuId when no entry exists there for this
    ''' ChargeId.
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
    ''' Must be set before any entry point is called, because every parse passes it to
    ''' FuncGetXMLString and validation and update copy it onto objbl and objdal.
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
    ''' Copied onto objbl for validation and read by FnReadCaption to name the ChargeId field in
    ''' message P010.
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
