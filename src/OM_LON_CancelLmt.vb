' Handles one screen record keyed by BrID, PrdID and AcctID: it loads the record for display,
' saves it as a draft or into a pending-approval queue, approves or rejects pending entries, and
' deletes it. FnFetchFrmDB, FnSetToDB and FnDeleteFrmDB each start with FnAssgnEvToStr, which
' parses the incoming XML and fills class fields (mode, user, menu, branch keys, connection key)
' that the rest of the call reads. The mode field picks a Select Case arm, and the arms call the
' validator objbl, the data layer objdal, the pending-queue helper objuna or the draft helper
' objdraft. Each arm then wraps a DataSet back into XML through objxmlmsg, together with the
' messages gathered in StrErrMsg. Writes run in a transaction on a connection opened under
' strunqid, and TxnFlag lets each Finally block roll back whatever was not committed before it
' closes the connection. Results are string arrays whose element 0 is a status ("-1" on success)
' and whose element 1 is the reply XML.
Imports System.Xml
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.BRValidation
Imports WELNONO.DAL_WELNONO
Imports WELNONO.DAL_WELNONO.clsWELNONO
Imports WELNONO.DAL_Loans
Imports WELNONO.DAL_Loans.DAL_LON_CancelLmt
Imports WELNONO.WELNONOGEN
Imports WELNONO.WELNONOGEN.clsWELNONOGEN
Public Class OM_LON_CancelLmt
    ''' <summary>
    ''' Message accumulator shared by every method. FuncAppendMessage adds message entries to it,
    ''' and each reply XML is built from its current content, so the order of the append calls is
    ''' the order of the messages.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' strunqid is the key for the connection and the transaction in objDATxn. It is built in
    ''' FnAssgnEvToStr, so it must be set before any Create, Begin, Commit, Rollback or Close call.
    ''' </summary>
    Dim strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' FnFetchFrmDB and FnDeleteFrmDB declare a local StrRet that hides this field. FnSetToDB and
    ''' FnCallFrmUIEvent write to this field. Dim (2) gives indexes 0 to 2, but only 0 and 1 are
    ''' used.
    ''' </summary>
    Dim StrRet(2), strdraft, strstatus As String
    Dim StrLclRet(2), StrLclBR(2) As String
    Dim strmode, strCrtdBy As String
    Dim strDtTime, strScrChangXML, strScrMVal, strScrID As String
    Dim strUsrID, strKyFlds, strPKID, strTblName As String
    Dim strid, strMsgID, strlinkid, stropbrid As String
    Dim strdispfld As String = ""
    Dim strtxnflag, strMnuID As String
    Dim strXmlData, strxml2, strScrMnVal As String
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
    ''' <summary>
    ''' Set to True right after a transaction begins and to False after each commit or rollback. A
    ''' True value in a Finally block means the transaction is still open and must be rolled back.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim StrMsgParam As String
    Dim strerrmsg1 As String
    Dim strBrID, strPrdID, strAcctID As String
    Dim strmsgparam1, strmsgparam2, strerrmsgBR As String
    Dim objdal As New DAL_Loans.DAL_LON_CancelLmt
    Dim objxmlmsg As New clsXMLMessage
    Dim objsys As New clsWELNONO
    Dim objWELNONOGEN As New clsWELNONOGEN
    Dim ObjWELNONO As New clsWELNONO
    Dim objtheysdll As New StrManip
    Dim objdraft As New TTDraft.DAL_Draft
    Dim objuna As New TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New TTDeveloper.StrManip
    Dim objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objbl As New BL_Loans.BL_LON_CancelLmt
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim strLang As String
    Dim objbr As New BRValidation.ClsBRValidation

    ''' <summary>
    ''' Read-side entry point. After FnAssgnEvToStr, strmode chooses the data to return: N (fresh
    ''' figures for entry), M (figures for modify, or the pending copy), U (pending copy by key), V
    ''' (stored record), H (history row) or G (saved draft). The connection opened here is closed in
    ''' Finally on every path, including early Returns and exceptions.
    ''' </summary>
    Public Overloads Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()

        Try
            Dim StrRet(2) As String
            Dim strHistXML As String
            Dim dsDAHist As DataSet
            Dim dsDA As DataSet, dsDatxn As DataSet
            Dim strTellerXml As String
            Dim strOppBrXml As String
            Dim strtxnxml As String
            Dim strError As String
            Dim strTranType As String
            ' Must run first. It fills strmode, strunqid, strconn, the BrID/PrdID/AcctID fields
            ' and dsobj, and every arm below reads them.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            Dim retds As DataSet
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "N"
                    objbl.ScrXmlSchema = Me.ScrXmlSchema
                    objbl.ScrXmlCaption = Me.ScrXmlCaption
                    ' The validator gets the same schema and caption this object holds. Its status
                    ' is copied into StrRet, and that status is what is returned if the DAL call
                    ' below gives neither "-1" nor "1".
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    StrRet = StrLclRet
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                    Dim myGroupConnLnCancel() As String
                    ' Part Payment reads its figures through FnLngetprepaydata. Any other Purpose
                    ' uses FnLngetdata. Both give a status and XML whose first table's first row
                    ' supplies the figures.
                    If dsobj.Tables("SAM_tERT").Rows(0)("Purpose") = "Part Payment" Then
                        myGroupConnLnCancel = objdal.FnLngetprepaydata(strunqid, strBrID, strPrdID, strAcctID)
                        dsDatxn = objthedll.FnXMLToDS(myGroupConnLnCancel(1))
                    Else
                        myGroupConnLnCancel = objdal.FnLngetdata(strunqid, strBrID, strPrdID, strAcctID)
                        dsDatxn = objthedll.FnXMLToDS(myGroupConnLnCancel(1))
                    End If

                    ' On "-1", the DAL columns map onto differently named screen columns: EMI to
                    ' ExEMI, ROI to ExROI, Tenure to ExTenr, REVTENURERYRS to RTEN and REVEMI to
                    ' REMI. The other columns keep their names.
                    If myGroupConnLnCancel(0) = "-1" Then
                        ds.Tables("SAM_tERT").Rows(0)("SancAmt") = dsDatxn.Tables(0).Rows(0)("SancAmt")
                        ds.Tables("SAM_tERT").Rows(0)("LnAmt") = dsDatxn.Tables(0).Rows(0)("LnAmt")
                        ds.Tables("SAM_tERT").Rows(0)("ExEMI") = dsDatxn.Tables(0).Rows(0)("EMI")
                        ds.Tables("SAM_tERT").Rows(0)("ExROI") = dsDatxn.Tables(0).Rows(0)("ROI")
                        ds.Tables("SAM_tERT").Rows(0)("ExTenr") = dsDatxn.Tables(0).Rows(0)("Tenure")
                        ds.Tables("SAM_tERT").Rows(0)("LnCancelAmt") = dsDatxn.Tables(0).Rows(0)("LnCancelAmt")
                        ds.Tables("SAM_tERT").Rows(0)("RTEN") = dsDatxn.Tables(0).Rows(0)("REVTENURERYRS")
                        ds.Tables("SAM_tERT").Rows(0)("REMI") = dsDatxn.Tables(0).Rows(0)("REVEMI")
                        ds.Tables("SAM_tERT").Rows(0)("Osamt") = dsDatxn.Tables(0).Rows(0)("Osamt")
                        ds.Tables("SAM_tERT").Rows(0)("SchOsamt") = dsDatxn.Tables(0).Rows(0)("SchOsamt")
                        ' Only the Part Payment query is used for SchBeginDt here, so the column
                        ' is copied only in that case.
                        If dsobj.Tables("SAM_tERT").Rows(0)("Purpose") = "Part Payment" Then
                            ds.Tables("SAM_tERT").Rows(0)("SchBeginDt") = dsDatxn.Tables(0).Rows(0)("SchBeginDt")
                        End If
                        StrRet(0) = "-1"
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ElseIf myGroupConnLnCancel(0) = "1" Then
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        Dim strmsgparamRec As String = clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgparamRec)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "1"
                        StrRet(1) = XMLStr
                    End If

                    Return StrRet
                ' Modify: screen data is validated first. "-1" loads the stored figures, "0"
                ' returns the validator's own message, and any other code goes on to the
                ' pending-queue lookup below.
                Case "M"
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    objbl.ScrXmlSchema = Me.ScrXmlSchema
                    objbl.ScrXmlCaption = Me.ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    ' The validator's XML input comes from ds together with the current StrErrMsg,
                    ' so any message already gathered is part of what it sees.
                    If StrLclRet(0) = "-1" Then
                        Dim myGroupConnLnCancel() As String = objdal.FnLngetCanceldata(strunqid, strBrID, strPrdID, strAcctID)
                        Dim dsData As DataSet

                        dsData = objthedll.FnXMLToDS(myGroupConnLnCancel(1))

                        retds = New DataSet
                        Dim DTFULLRESULT As New DataTable

                        If myGroupConnLnCancel(0) = "-1" Then
                            ds.Tables("SAM_tERT").Rows(0)("SancAmt") = dsData.Tables(0).Rows(0)("SancAmt")
                            ds.Tables("SAM_tERT").Rows(0)("LnAmt") = dsData.Tables(0).Rows(0)("LnAmt")
                            ds.Tables("SAM_tERT").Rows(0)("ExEMI") = dsData.Tables(0).Rows(0)("EMI")
                            ds.Tables("SAM_tERT").Rows(0)("ExROI") = dsData.Tables(0).Rows(0)("ROI")
                            ds.Tables("SAM_tERT").Rows(0)("ExTenr") = dsData.Tables(0).Rows(0)("Tenure")
                            ' Unlike mode N, modify copies SchBeginDt whatever the Purpose.
                            ds.Tables("SAM_tERT").Rows(0)("SchBeginDt") = dsData.Tables(0).Rows(0)("SchBeginDt")
                            ds.Tables("SAM_tERT").Rows(0)("LnCancelAmt") = dsData.Tables(0).Rows(0)("LnCancelAmt")
                            ds.Tables("SAM_tERT").Rows(0)("RTEN") = dsData.Tables(0).Rows(0)("REVTENURERYRS")
                            ds.Tables("SAM_tERT").Rows(0)("REMI") = dsData.Tables(0).Rows(0)("REVEMI")
                            ds.Tables("SAM_tERT").Rows(0)("Osamt") = dsData.Tables(0).Rows(0)("Osamt")
                            ds.Tables("SAM_tERT").Rows(0)("SchOsamt") = dsData.Tables(0).Rows(0)("SchOsamt")

                            StrRet(0) = "-1"
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                        Else
                            ' Any status other than "-1" from FnLngetCanceldata is reported as
                            ' V017, and the screen data is kept as it was.
                            StrRet(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrRet
                        End If


                        Return StrRet

                    ElseIf StrLclRet(0) = "0" Then

                        ' A "0" from the validator means StrLclRet(1) already holds the message
                        ' XML. It replaces StrErrMsg, and the caller sees status "1".
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If


                    ' Reached only for validator codes other than "-1" and "0". This asks the
                    ' pending queue for an entry under the same menu, BrID|PrdID|AcctID value and
                    ' operating branch.
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                    ' Status "6" adds P009 and keeps the screen data. The method then returns at
                    ' the end with status "6".
                    If StrRet(0) = "6" Then

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"))
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    ElseIf StrRet(0) <> "0" Then

                        ' Any other non-"0" status carries a pending entry whose first cell holds
                        ' the stored screen XML. A second FnXMLToDS unpacks that XML.
                        dsun = objthedll.FnXMLToDS(StrRet(1))

                        ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0)(0))

                        ' The pending copy is returned only when it has rows. With no rows,
                        ' control falls through to the final Return with the queue's status and
                        ' XML unchanged.
                        If ds.Tables(0).Rows.Count > 0 Then

                            Dim blnret As Boolean
                            blnret = objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")

                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrRet

                        End If

                    Else
                        ' Nothing waits: the stored cancellation, as in view mode.
                        dssel = objthedll.FnXMLToDS(objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)(1))
                        dssel.Tables.Add(dsobj.Tables("TBLCONTROLDEF").Copy)
                        StrRet(0) = "-1"
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                    End If
                ' Pending copy by primary key: HDU_PK_ID comes from the request's TBLCONTROLDEF.
                ' The reply is always "-1" with the unpacked pending screen data.
                Case "U"
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    Dim myGroup() As String = objuna.FnGETUnAuth(strunqid, strPKID)
                    ' dsobj is replaced by the queue wrapper, and its first cell, the stored
                    ' screen XML, becomes dsun.
                    dsobj = objthedll.FnXMLToDS(myGroup(1))
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0))

                    Dim blnret As Boolean
                    blnret = objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")

                    Dim strXmlTemp As String
                    strXmlTemp = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)


                    StrRet(0) = "-1"
                    StrRet(1) = strXmlTemp

                ' View: the validator result decides whether the stored record is read. "-1" stops
                ' with V002 naming BrID, PrdID, AcctID, "0" returns its message, and only other
                ' codes reach Fngetdata.
                Case "V"

                    Dim datemp As New DataTable
                    Dim par As String
                    objbl.ScrXmlSchema = Me.ScrXmlSchema
                    objbl.ScrXmlCaption = Me.ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) = "-1" Then

                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        Dim strmsgparam0 As String = clsXMLMessage.FnAssgnMsgParam("BrID, PrdID, AcctID", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strmsgparam0)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet

                    ElseIf StrLclRet(0) = "0" Then

                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' A DAL status of "1" means no stored row and gives P019. Any other status
                    ' treats element 1 as the record XML.
                    Dim myGroupConnLnCancel() As String = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
                    If myGroupConnLnCancel(0) <> ("1") Then
                        dssel = objthedll.FnXMLToDS(myGroupConnLnCancel(1))
                        ' The request's TBLCONTROLDEF is copied into the reply so the control data
                        ' returns with the record. Copy is needed because a DataTable can belong
                        ' to only one DataSet.
                        datemp = dsobj.Tables("TBLCONTROLDEF").Copy
                        dssel.Tables.Add(datemp)
                        Dim blnret As Boolean
                        blnret = objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                        ' An Integer -1 stored into a String element becomes "-1", so callers that
                        ' compare with "-1" still match.
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If
                ' History: one history row is read by HDU_PK_ID. "1" means none was found and
                ' gives P019.
                Case "H"

                    objbl.ScrXmlSchema = Me.ScrXmlSchema

                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim myGroupHis() As String = objdal.FnGetHist(strunqid, strPKID)
                    If myGroupHis(0) <> "1" Then
                        dsHis = objthedll.FnXMLToDS(myGroupHis(1))
                        ' The history table is renamed SAM_tERT so that the XML builder and the
                        ' screen see the same table name as for a live record.
                        dsHis.Tables(0).TableName = "SAM_tERT"
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsHis.Tables.Add(dt)
                        Dim blnret As Boolean
                        blnret = objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If


                ' Draft: the saved draft is read by HDU_PK_ID, and its first cell holds the
                ' draft's screen XML.
                Case "G"

                    Dim dstmp As New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim myGroup() As String = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(myGroup(1))
                    dstmp = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0))
                    ' The key is written back into the draft's control row. A later GF or GC save
                    ' then reads it through FnAssgnEvToStr and updates or deletes this draft.
                    dstmp.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID

                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dstmp, StrErrMsg)
                    StrRet(0) = -1


            End Select
            Return StrRet
        Catch ex As Exception
            ' Throw with no argument rethrows the same exception and keeps its stack trace.
            ' Finally still runs.
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function


    ''' <summary>
    ''' Write-side entry point, chosen by strmode: NC/GC queue a new record for approval (GC also
    ''' deletes its draft), MC queues a modified record, A approves, NF/GF insert or update a draft,
    ''' and R rejects. Only NC/GC return from inside the Select. The other arms end at the shared
    ''' reply built from dsobj.
    ''' </summary>
    Public Overloads Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strstatus, strErrorXML As String
            Dim dsTapp As New DataSet
            Dim strAuthXML, strValerrMsg, strHistXML, strTranType, strAppXMl, strMsgID, strmsg As String
            Dim strScrChangXML As String
            Dim strRetDraft As String
            Dim strBRStatus As String
            strRetDraft = "-1"
            ' StrRet is the class field here, so its status starts at "-1" and an arm that never
            ' sets it returns success.
            StrRet(0) = "-1"

            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode

                Case "NC", "GC"
                    Dim strReturn, strRetn As String
                    Dim strTxnTable, strWhereclause As String
                    Dim lngRetn As Integer
                    Dim strTag As String
                    Dim strNewXML, strTranXML As String
                    Dim strChargeResult As String
                    strReturn = "N"
                    strTag = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = Me.ScrXmlSchema
                    objbl.ScrXmlCaption = Me.ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    strscreenxml = objthedll.FnDSToXML(ds)
                    If StrLclRet(0) = "-1" Then

                        ' The validator passed, so the queue insert and the GC draft delete share
                        ' one ReadCommitted transaction. Either both are kept or both are undone.
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                        TxnFlag = True
                        'Check Authorization
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        ' The full screen XML, control tables included, is stored in the pending
                        ' queue under the menu, the BrID|PrdID|AcctID value and the operating
                        ' branch. Any status but "-1" marks the save as failed.
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) <> "-1" Then strRetDraft = "0"
                        If strRetDraft = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "-1"
                        'draft
                        If strmode = "GC" Then
                            ' strPKID holds HDU_PK_ID from FnAssgnEvToStr. For GC it names the
                            ' draft that is removed once the record is queued.
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                strRetDraft = "0"
                            End If
                        End If

                        ' Commit only when the insert and, for GC, the delete both returned "-1".
                        ' Otherwise everything is undone and status "0" is reported.
                        If strRetDraft = "-1" Then
                            ' draft delete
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

                        ' Validator code "1" is reported as V023 for "Record", and no transaction
                        ' is opened.
                        StrMsgParam = "Record"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        Dim strAssgnParam As String = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strAssgnParam)
                        StrLclRet(0) = "1"

                    Else
                        ' Any other validator code passes its message XML on as StrErrMsg.
                        StrErrMsg = StrLclRet(1)
                    End If
                    ' This branch returns StrLclRet, not StrRet, with its XML rebuilt from dsobj.
                    ' In GC its status is the FnDeleteDraft result, and "0" after a rollback.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet


                ' Modify-and-queue follows the NC steps. The record is validated twice, and only
                ' the second result, on the raw request XML, decides the path.
                Case "MC"
                    Dim strReturn, strRetn As String
                    Dim strTxnTable, strWhereclause As String
                    Dim intcmt, lngRetn As Integer
                    Dim strTag As String
                    Dim strNewXML, strTranXML As String
                    Dim strChargeResult As String
                    Dim strValXML As String
                    Dim aryBRRet() As String
                    intcmt = 0
                    strTag = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    strValXML = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = Me.ScrXmlSchema
                    objbl.ScrXmlCaption = Me.ScrXmlCaption
                    aryBRRet = objbl.FnRecValdtn(strunqid, strValXML)
                    strscreenxml = objthedll.FnDSToXML(ds)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    If StrLclRet(0) = "-1" Then

                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                        TxnFlag = True
                        'Check Autharization
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) <> "-1" Then strRetDraft = "0"
                        If strRetDraft = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        ' The validator's own status becomes strRetDraft, so any code other than
                        ' "-1" takes the status "0" arm below.
                        StrErrMsg = StrLclRet(1)
                        strRetDraft = StrLclRet(0)
                    End If

                    If strmode = "GC" Then
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If StrLclRet(0) <> "-1" Then
                            strRetDraft = "0"
                        End If
                    End If

                    ' Commits only after a successful queue insert. The outcome goes into
                    ' StrRet(0), and the XML is built at the end of the method.
                    If strRetDraft = "-1" Then
                        '' draft deleted
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If


                ' Approve: FnApprove's status picks the outcome. "1" carries the pending record
                ' and applies it, "2" gives P003, and "3", "4" and "5" give P009, P010 and P007
                ' with status "0".
                Case "A"

                    Dim strReturn, strAuth As String
                    Dim lngRetn As Integer
                    Dim strTag As String
                    Dim strNewXML, strTranXML As String
                    Dim strChargeResult As String
                    Dim ds1 As New DataSet, dsDA As New DataSet
                    strAuth = "N"
                    lngRetn = 1

                    ' dsnew is the screen data without the two control tables, TBLCONTROLDEF and
                    ' TBLOMTASK.
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                    TxnFlag = True

                    ' The transaction began before this call, so the approval, the update and the
                    ' queue delete are kept or undone together. For any status except "1", TxnFlag
                    ' stays True and Finally rolls back.
                    Dim myGroup() As String = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)

                    If myGroup(0) = "1" Then

                        ds1 = objthedll.FnXMLToDS(myGroup(1))
                        dsDA = objthedll.FnXMLToDS(ds1.Tables(0).Rows(0)(0))
                        ds = dsDA.Copy()
                        Dim cc As Integer
                        ' Column 0 of the queue row holds the screen XML. Each further column is
                        ' added as a string column to the screen row. For example, columns [xml,
                        ' A, B] give cc = 1 and 2, so A and B are added.
                        For cc = 1 To ds1.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, ds1.Tables(0).Columns(cc).ToString, ds1.Tables(0).Rows(0)(cc))
                        Next

                        objdal.ScrXmlSchema = Me.ScrXmlSchema

                        strScrChangXML = objthedll.FnDSToXML(ds)


                        ' Applies the approved record through the data layer with strAuth "N" and
                        ' lngRetn 1, passing the override flag and mode.
                        StrLclRet = objdal.FnUpdLONAct(strMnuID, strunqid, strScrChangXML, strDtTime, strUsrID, AllowOverride, strAuth, lngRetn, strmode, strLang)

                        Dim myGroup1() As String = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                        ' Commits only if the update and the removal from the queue both returned
                        ' "-1". Either failure undoes both and reports "0" with E014.
                        If StrLclRet(0) = "-1" And myGroup1(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If

                        If StrLclRet(0) = "-1" And myGroup1(0) = "-1" Then
                            strMsgID = "P003"

                        Else
                            strMsgID = "E014"
                        End If

                    ElseIf myGroup(0) = "2" Then
                        strMsgID = "P003"

                    ElseIf myGroup(0) = "3" Then
                        strMsgID = "P009"
                        StrRet(0) = "0"

                    ElseIf myGroup(0) = "4" Then
                        strMsgID = "P010"
                        StrRet(0) = "0"

                    ElseIf myGroup(0) = "5" Then
                        strMsgID = "P007"
                        StrRet(0) = "0"

                    End If
                    ' strMsgID is set only for statuses "1" through "5". The message text is read
                    ' from the resource file in the user's language.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, strLang, "MSG"))
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                ' New draft: the full screen XML is inserted as a draft. "-1" adds P005 and
                ' commits, and anything else adds Err001 and rolls back.
                Case "NF"

                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)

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
                ' Draft update: the draft named by HDU_PK_ID is overwritten with the current
                ' screen XML. "-1" gives P005 and a commit, and anything else gives E001 and a
                ' rollback.
                Case "GF"

                    ' ds is emptied before the XML calls below. The reply sent back is rebuilt
                    ' from dsobj after the Select anyway.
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

                ' Reject: the pending entry for this menu, BrID|PrdID|AcctID value and branch is
                ' removed in one transaction, and P004 is added on success.
                Case "R"
                    Dim strAuth As String = "R", lngRetn As Integer = 1
                    Dim strReject As String
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)


                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)


                    ds = objthedll.FnXMLToDS(strscreenxml)
                    strScrChangXML = objthedll.FnDSToXML(ds)
                    objdal.ScrXmlSchema = Me.ScrXmlSchema

                    ' When FnReject does not return -1, the answer is "0" with E001, TxnFlag stays
                    ' True and the Finally block rolls back.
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
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", strLang, "MSG"))
                        StrRet(0) = "0"
                    End If
            End Select

            ' Every arm that has not returned ends here. The XML built inside those arms is
            ' replaced by one built from dsobj, carrying all messages now in StrErrMsg.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)

            Return StrRet


        Catch ex As Exception
            Throw

        Finally

            ' An arm that began a transaction but neither committed nor rolled back leaves TxnFlag
            ' True. The rollback runs here, even after an exception.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)


        End Try

    End Function

    ''' <summary>
    ''' Delete: only mode "D" does any work. It deletes through FndeleteAst with strAuth "Y" and
    ''' pfid False, inside a transaction, and returns that call's status with the reply XML. The
    ''' return type is undeclared, so callers receive an Object that holds the string array.
    ''' </summary>
    Public Overloads Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim StrRet(2) As String
            Dim strHist, Hist, selstr As String
            Dim pfid As Boolean = False
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            ' Reads AssetCode from the request's first table before the mode check, so a request
            ' without that column fails here for every mode.
            Dim psacode As String = dsobj.Tables(strTblName).Rows(0)("AssetCode")
            ' The connection and the transaction open only in this branch. For other modes the
            ' reply uses StrLclRet as it was last left.
            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml)
                strHist = objthedll.FnDSToXML(ds)


                objdal.ScrXmlSchema = Me.ScrXmlSchema


                Dim strAuth As String = "Y"
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strAuth, pfid)
                If StrLclRet(0) = "-1" Then

                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)


                    ' StrLclRet(0) is still the "-1" tested above, so this arm always commits.
                    If StrLclRet(0) = "-1" Then

                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(0) = "-1"
                    Else

                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                Else
                    StrErrMsg = StrLclRet(1)
                End If
            End If
            ' The reply is rebuilt from the request data and all gathered messages, whatever
            ' FndeleteAst returned.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            StrRet(0) = StrLclRet(0)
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
    '004- Private Function for Assign the value to DataSet
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        ' Adds ItmName as a new string column on table 0 and sets its value in row 0. The table
        ' must have a row 0, and adding a column name that already exists throws a
        ' DuplicateNameException from ADO.NET.
        Try

            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))

            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString()

            Return Nothing
        Catch ex As Exception
            Throw
        End Try

    End Function
    '006- for returning the XML Schema to BusinessEntity forms
    Public Property ScrXmlSchema() As String
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
        Get
            Return _ScrXmlSchema
        End Get
    End Property
    '007- for returning the XML Schema to BusinessEntity forms
    Private _ScrXmlSchema As String

    '008- PageChanges to accept data from BS and pass
    '           to DAL
    Public Property ParentScrId() As String
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
        Get
            Return _ParentScrId
        End Get
    End Property
    Private _ParentScrId As String

    Public Property ParentMnuId() As String
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
        Get
            Return _ParentMnuId
        End Get
    End Property
    Private _ParentMnuId As String

    Public Property ParentXML() As String
        Set(ByVal value As String)
            _ParentXML = value
        End Set
        Get
            Return _ParentXML
        End Get
    End Property
    Private _ParentXML As String
    ''' <summary>
    ''' Parses the request once into two shapes: dsRet holds the screen tables, checked against
    ''' _ScrXmlSchema, and dsUXML holds the event fields. Every field used by the fetch, set and
    ''' delete paths is copied from them. The screen table must have BrID, PrdID and AcctID, and
    ''' TBLCONTROLDEF must have HDU_PK_ID, or an exception is thrown.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsRet As DataSet)
        Try
            dsRet = New DataSet
            Dim MsgCol() As Collection
            Dim strValERRORxml As String
            Dim dsUXML As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, dsRet, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsUXML, dsRet, StrErrMsg)
            strScrID = dsUXML.Tables(0).Rows(0)("evScrId")
            strUsrID = dsUXML.Tables(0).Rows(0)("evUsrId")
            strmode = dsUXML.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dsUXML.Tables(0).Rows(0)("evMnuId")
            strlogtime = dsUXML.Tables(0).Rows(0)("evLogTime")
            strDtTime = dsUXML.Tables(0).Rows(0)("evDateTime")
            strLang = dsUXML.Tables(0).Rows(0)("evUsrBrwLang")
            strTblName = dsRet.Tables(0).TableName
            ' Connection key: user, screen and date-time joined with no separator. For example,
            ' "U1", "S5" and "T9" give "U1S5T9".
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
            ' Record key for the pending queue and the drafts. BrID "01", PrdID "LN" and AcctID
            ' "1001" give "01|LN|1001".
            strScrMVal = dsRet.Tables(strTblName).Rows(0)("BrID") + "|" + dsRet.Tables(strTblName).Rows(0)("PrdID") + "|" + dsRet.Tables(strTblName).Rows(0)("AcctID")
            strBrID = dsRet.Tables(strTblName).Rows(0)("BrID")
            strPrdID = dsRet.Tables(strTblName).Rows(0)("PrdID")
            strAcctID = dsRet.Tables(strTblName).Rows(0)("AcctID")
            strscreenxml = objthedll.FnDSToXML(dsRet)
            ' strPKID is taken from the request here. U, H, G and GF read HDU_PK_ID again
            ' themselves.
            strPKID = dsRet.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            stropbrid = dsUXML.Tables(0).Rows(0)("evBrId")
        Catch ex As Exception
            Throw
        End Try
    End Function
    '012- Function to generate Sequence
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        ' Returns the Value column of the first row that the sequence creator gives for strPurpose
        ' and the branch. With no table or no row it falls off the end and returns Nothing.
        Dim ds As New DataSet
        Dim dstmp As New DataSet
        Dim strtmp As String
        Try
            ds = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID))
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    strtmp = ds.Tables(0).Rows(0)("Value")
                    FuncGenCode = strtmp
                    Exit Function
                End If
            End If
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' strxml is not read. The list comes from strPurpose and the strunqid left by the last
    ''' FnAssgnEvToStr call, and FuncInitComp is called before the lookup.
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
    ''' Asks the sequence creator to set strCurVal as the next value. If the reply's Changed is not
    ''' "0", its Value is returned; otherwise strCurVal comes back. For example, current "105" with
    ''' Changed "1" and Value "106" returns "106".
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Dim ds As New DataSet
        Dim dstmp As New DataSet
        Dim strtmp As String
        Try
            dstmp = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, , strBrID))
            If dstmp.Tables(0).Rows(0)("Changed") <> "0" Then
                strtmp = dstmp.Tables(0).Rows(0)("Value")
            Else
                strtmp = strCurVal
            End If
            Return strtmp
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prepares a new screen without FnAssgnEvToStr or a database connection. It parses the request
    ''' into a DataSet named DETAIL and defaults the operating and record branch from the event
    ''' data, always with status "-1".
    ''' </summary>
    Public Overloads Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim strXMLModel As String
            Dim dsInnXml, dsMdl, dsDef As DataSet
            Dim strxmlFields As String
            Dim StrRet(2) As String
            dsInnXml = New DataSet
            dsInnXml.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsInnXml, StrErrMsg, _ScrXmlSchema)
            ' Both TBLCONTROL.OprBrID and SAM_tERT.BrID take the user's evBrId, so a new record
            ' starts in the operator's own branch.
            dsInnXml.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsInnXml.Tables("SAM_tERT").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsInnXml, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function
    '016- Function call from ui event
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        ' Handles a control event on the screen. The ctrlname and Eventname arguments are not
        ' read, and only SecAmtChk decides the result. The class fields ds and StrRet carry the
        ' data, and the undeclared return type hands back an Object that holds the array.
        Try
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            ' "Y" sets evTASKNAME to TSK_ENB. Any other value sets TSK_DSB and resets both
            ' SecPercent bounds to 0, so no earlier bounds stay on the screen.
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

    ''' <summary>
    ''' for returning the XML Schema to BusinessEntity forms
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>string</returns>
    ''' <remarks>String</remarks>
    Public Property ScrXmlCaption() As String
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
        Get
            Return _ScrXmlCaption
        End Get
    End Property
    Private _ScrXmlCaption As String
End Class
