' Serves one screen that keeps a defaulters list keyed by customer id, passing screen XML in and
' out as string arrays whose element 0 is a status ("-1" on success) and element 1 the rebuilt
' screen XML with accumulated messages. Each public Fn method first parses the incoming XML,
' mostly through FnAssgnEvToStr, which fills the shared event collection, mode, menu, user, branch
' and the connection key strunqid. FnFetchFrmDB loads data for a screen mode, FnSetToDB saves,
' drafts, approves or rejects, and FnDeleteFrmDB deletes. These three open a connection under that
' key, run any transaction on it and close it in Finally. Most state lives in fields, so calls on
' one instance share it and the order parse, connect, work, close must be kept.
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.CBS_Config


Public Class OM_DefaultersLst
    ''' <summary>
    ''' Message document that FuncAppendMessage grows one entry at a time. It starts as an empty
    ''' ERRMSG element and is replaced wholesale only where a branch copies a validator or data-call
    ''' message into it, so entries added by earlier calls on the same instance still appear in
    ''' later replies.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Schema text set through ScrXmlSchema. The parser uses it in FnAssgnEvToStr, FnFillCusDetl,
    ''' FnCallFrmUIEvent and FnInitPage, and it is copied into objbl and objdal before their
    ''' validation and write calls, so it must be set before any public method runs.
    ''' </summary>
    Private _ScrXmlSchema As String
    ''' <summary>
    ''' Caption text set through ScrXmlCaption and handed to objbl along with the schema; the V
    ''' branch of FnFetchFrmDB also reads the CusID caption from it to build message V083.
    ''' </summary>
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Serialized copy of the parsed screen, made in FnAssgnEvToStr before AddRdOnly is set.
    ''' FnSetToDB reparses it for checked saves, stores it as draft or pending content, and
    ''' reserializes it after grid statuses are rewritten.
    ''' </summary>
    Dim strscreenxml As String
    Dim strconn As String
    ''' <summary>
    ''' Connection key built in FnAssgnEvToStr from user id, screen id and event date-time. The
    ''' objDATxn, data, validation, pending-record and draft calls all pass it, so it must be set
    ''' before FuncCreateConnection and must stay unchanged until FuncCloseConnection.
    ''' </summary>
    Dim strunqid As String
    ''' <summary>
    ''' Shared reply array (indexes 0 to 2) returned by FnSetToDB, FnDeleteFrmDB, FnFillCusDetl and
    ''' FnCallFrmUIEvent, with the status in element 0 and the reply XML in element 1. A call to any
    ''' of these overwrites whatever an earlier one left.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft As String
    Dim strstatus As String
    ''' <summary>
    ''' Working result array for FnSetToDB and FnDeleteFrmDB; FnFetchFrmDB declares a local with the
    ''' same name, so its writes never reach this field.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim strchanges As String
    Dim struniqueid As String
    ''' <summary>
    ''' Operation tag read from evOprtnTag; each database method branches on it, and a tag missing
    ''' from its Select Case skips the mode-specific work.
    ''' </summary>
    Dim strmode As String
    Dim strLang As String
    Dim strCrtdBy As String
    Dim strScrChangXML As String
    Dim strScrMVal As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strKyFlds As String
    ''' <summary>
    ''' Value of TBLCONTROLDEF.HDU_PK_ID, refreshed by FnAssgnEvToStr and again by the U, H, G, GC
    ''' and GF branches; it names the pending, history or draft entry those branches read, update or
    ''' delete.
    ''' </summary>
    Dim strPKID As String
    Dim strTblName As String
    Dim strid As String
    Dim strMsgID As String
    Dim strlinkid As String
    Dim strtxnflag As String
    Dim strMnuID As String
    Dim strxml As String
    ''' <summary>
    ''' Customer id for record-status and address lookups. FnFetchFrmDB sets it from the parsed
    ''' screen, and its U branch replaces it with the id stored in the pending record.
    ''' </summary>
    Dim strcusid As String
    Dim StrDtTime As String
    ''' <summary>
    ''' Branch id from evBrId, passed with menu id and strScrMVal to the pending-record lookups,
    ''' inserts, updates, approve and reject calls.
    ''' </summary>
    Dim stropbrid As String
    ''' <summary>
    ''' MemFName value captured at parse time and stored as the display text of pending and draft
    ''' entries.
    ''' </summary>
    Dim strdispfld As String
    ''' <summary>
    ''' Event-value collection filled by the XML parser. FuncSetXMLString writes it back into the
    ''' replies it builds, and FnReturnRecStatusEnt and FnChngEntColValues adjust its entries before
    ''' those replies are built.
    ''' </summary>
    Dim colnEntVar() As Collection
    Dim colparam As Collection
    Dim colln As Collection
    Dim objds As New DataSet
    Dim dsnew As New DataSet
    ''' <summary>
    ''' Parsed screen for the current call. FnAssgnEvToStr replaces it through its ByRef parameter,
    ''' and in FnFetchFrmDB the reparsed output of FnFillCusDetl replaces it again; most replies are
    ''' rebuilt from it.
    ''' </summary>
    Dim dsobj As New DataSet
    Dim dsapp As New DataSet
    Dim dsdraft As New DataSet
    Dim ds As New DataSet
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim ds1 As New DataSet
    Dim dssupd As New DataSet
    ''' <summary>
    ''' True from FuncBeginTransaction until the branch commits or rolls back. The Finally blocks of
    ''' FnSetToDB and FnDeleteFrmDB roll back while it is still true, so any new transactional
    ''' branch must clear it after its own commit or rollback.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    ''' <summary>
    ''' Customer address rows in attribute-format XML, or an empty string when the address fetch
    ''' does not answer "-1"; copied into SAM_tAddDetl.ADDRESS.
    ''' </summary>
    Dim HDNAdrDet As String
    Dim dsaddr As New DataSet
    ''' <summary>
    ''' When non-empty, FnSetToDB also records a pending entry under this menu, using _ParentXML,
    ''' before the screen's own entry, but only if that menu has nothing pending for the same
    ''' customer and branch.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String


    Dim objdal As New WELNONO.DAL_Loans.DAL_DefaultersLst
    Dim objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Connection and transaction manager addressed by strunqid; the three database methods create
    ''' the connection after parsing and close it in Finally.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New StrManip
    Dim objconfig As New CBS_Config
    Dim objbl As New WELNONO.BL_Loans.BL_DefaultersLst
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objadd As New DAL_Address

    ''' <summary>
    ''' Loads the screen for the tag in evOprtnTag and returns status and XML. Validation runs first
    ''' for every tag, and for N, M, V and H a passing result also triggers FnFillCusDetl. After
    ''' that, N and M either keep the filled screen or, when the validator reports "1", take the
    ''' record from a pending entry or from stored data. U reads a pending entry by key, V and H
    ''' read stored and history data, and G reads a draft.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverRide As Boolean = False) As String()
        Try
            Dim StrRetMsg(2) As String
            Dim StrLclRet(2) As String
            Dim dsnew As DataSet
            Dim dsCusData, dsTxnData, dsUaData As DataSet
            Dim stremp As String

            dsCusData = New DataSet
            dsTxnData = New DataSet

            ' Must come before the connection is created: it sets strunqid, strconn, strmode and
            ' the event values that every later call reads, and it replaces dsobj.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' Taken before FnFillCusDetl can replace dsobj; the U branch later overwrites it.
            strcusid = dsobj.Tables("LON_tDefaultersList").Rows(0)("CusID")

            objDATxn.FuncCreateConnection(strunqid, strconn)
            objbl.ScrXmlSchema = _ScrXmlSchema
            objbl.ScrXmlCaption = _ScrXmlCaption
            ' The validator receives XML rebuilt from the parsed dataset and event collection, not
            ' the raw input string.
            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRetMsg = objbl.FnRecValdtn(strunqid, XMLStr)

            ' On "-1" for these tags, FnFillCusDetl's output replaces both the status and dsobj.
            ' Its status is always "-1", so N and M below see "-1" unless validation answered some
            ' other code.
            If StrRetMsg(0) = "-1" Then
                If strmode = "N" Or strmode = "M" Or strmode = "V" Or strmode = "H" Then
                    StrRetMsg = FnFillCusDetl(XMLStr)
                    dsobj = objthedll.FnXMLToDS(StrRetMsg(1), "")
                End If
            End If

            Select Case strmode
                Case "N", "M"
                    'TO CHECK ALL VALIDATIONS ARE SUCCESSFUL
                    If StrRetMsg(0) = "-1" Then
                        ' Rebuilt from the dsobj that FnFillCusDetl produced, so the reply carries
                        ' the filled address and MemFName.
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRetMsg(0) = "-1"
                        StrRetMsg(1) = XMLStr
                        Exit Select
                    End If

                    'TO CHECK ANY VALIDATIONS ARE FAILED
                    If StrRetMsg(0) = "1" Then
                        dsTxnData = New DataSet
                        ' A validator answer of "1" leads to the pending-record store for this
                        ' menu, customer and branch; the codes handled below are "6", "0" and any
                        ' other value.
                        StrRetMsg = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                        'SAME RECORD AVAILABLE IN UNAUTHORISED
                        If StrRetMsg(0) = "6" Then
                            ' Status stays "6", and the reply is built from the empty dsCusData,
                            ' so it carries only the event values and message P009.
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", "en-US", "MSG"), "")
                            StrRetMsg(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsCusData, StrErrMsg)
                        Else
                            ' For any code other than "0", the result is treated as a pending
                            ' entry: the first cell of its first table holds XML that is parsed a
                            ' second time into dsTxnData.
                            If StrRetMsg(0) <> "0" Then
                                dsUaData = objthedll.FnXMLToDS(StrRetMsg(1), "")
                                dsTxnData = objthedll.FnXMLToDS(dsUaData.Tables(0).Rows(0)(0), "")
                                ' A pending screen with rows is returned here with record-status
                                ' entries set using "N","N", and element 0 keeps the pending
                                ' lookup's code.
                                If (dsTxnData.Tables(0).Rows.Count > 0) Then
                                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                    dsnew = New DataSet
                                    ' The modification fields change only when FnFetchRecStat
                                    ' answers "1"; otherwise the event values set by
                                    ' FnReturnRecStatusEnt stay as they are.
                                    StrLclRet = objdal.FnFetchRecStat(strunqid, strcusid)
                                    If StrLclRet(0) = "1" Then
                                        dsnew = objthedll.FnXMLToDS(StrLclRet(1), "")
                                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsnew.Tables(0).Rows(0)("SendToEdit"))
                                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsnew.Tables(0).Rows(0)("LstModBy"))
                                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsnew.Tables(0).Rows(0)("LstModDt"))
                                    End If
                                    StrRetMsg(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsTxnData, StrErrMsg)
                                    Return StrRetMsg
                                End If
                            Else
                                ' With "0" from the pending lookup, the stored data for the
                                ' customer is read instead; a "1" answer must carry at least two
                                ' tables, and the second supplies Remarks and AccountName.
                                StrLclRet = objdal.Fngetdata(strunqid, strScrMVal)
                                Dim dsdef As New DataSet
                                Dim Dt1 As New DataTable
                                Dim Dt2 As New DataTable
                                If StrLclRet(0) = "1" Then
                                    dsdef = objthedll.FnXMLToDS(StrLclRet(1), "")
                                    dsobj.Tables("LON_tDefaultersList").Rows(0).Item("Remarks") = dsdef.Tables(1).Rows(0).Item("Remarks")
                                    dsobj.Tables("CUS_tCusMst").Rows(0).Item("MemFName") = dsdef.Tables(1).Rows(0).Item("AccountName")
                                    ' Dropping the second table (default name Table1) and renaming
                                    ' the first to ITEMDET leaves a one-table set whose
                                    ' attribute-format XML becomes the grid content. For example,
                                    ' a first cell of "" leaves GDefaulterLst_GrdXml as it was,
                                    ' while any other text replaces it.
                                    dsdef.Tables.Remove("Table1")
                                    dsdef.Tables(0).TableName = "ITEMDET"
                                    If dsdef.Tables(0).Rows.Count > 0 Then
                                        If dsdef.Tables(0).Columns.Count > 0 Then
                                            If dsdef.Tables(0).Rows(0)(0) <> "" Then
                                                dsobj.Tables("TBLCONTROL").Rows(0)("GDefaulterLst_GrdXml") = objthedll.FnXMLInAttrFrmt(dsdef)
                                            End If
                                        End If
                                    End If
                                    ' Address lookup for the customer with type "CUS"; any status
                                    ' other than "-1" stores an empty address instead of failing.
                                    StrRetMsg = objadd.FuncFetchAddDetail(strunqid, strcusid, "CUS", "")
                                    If StrRetMsg(0) = "-1" Then
                                        dsaddr = objthedll.FnXMLToDS(StrRetMsg(1), "")
                                        HDNAdrDet = objthedll.FnXMLInAttrFrmt(dsaddr)
                                    Else
                                        HDNAdrDet = ""
                                    End If
                                    dsobj.Tables("SAM_tAddDetl").Rows(0)("ADDRESS") = HDNAdrDet
                                    ' Unlike the pending path, the record-status entries are set
                                    ' here with "Y" as the first flag.
                                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                                    dsnew = New DataSet
                                    StrLclRet = objdal.FnFetchRecStat(strunqid, strcusid)
                                    If StrLclRet(0) = "1" Then
                                        dsnew = objthedll.FnXMLToDS(StrLclRet(1), "")
                                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsnew.Tables(0).Rows(0)("SendToEdit"))
                                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsnew.Tables(0).Rows(0)("LstModBy"))
                                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsnew.Tables(0).Rows(0)("LstModDt"))
                                    End If


                                    StrRetMsg(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    StrRetMsg(0) = "-1"
                                    Return StrRetMsg
                                Else
                                    StrRetMsg(0) = "1"
                                    ' Status "1" with V017 when the stored-data read does not
                                    ' answer "1".
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", "en-US", "MSG"), "")
                                    StrRetMsg(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrRetMsg

                                End If

                            End If

                        End If
                    Else
                        ' Any other validator code: its message document replaces StrErrMsg
                        ' entirely, dropping messages appended earlier, and the status becomes
                        ' "1".
                        StrErrMsg = StrRetMsg(1)
                        StrRetMsg(0) = "1"
                        StrRetMsg(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If
                Case "U"
                    ' U does not look at the validation outcome. It reads the pending entry by
                    ' HDU_PK_ID, whose first cell holds XML that is parsed into dsUATxnData.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    StrLclRet = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(StrLclRet(1), "")
                    Dim dsUATxnData As New DataSet
                    dsUATxnData = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")

                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    ' The customer id comes from the pending record rather than the screen, so the
                    ' record-status lookup follows the pending data.
                    strcusid = dsUATxnData.Tables("LON_tDefaultersList").Rows(0)("CusID")
                    dsnew = New DataSet
                    StrLclRet = objdal.FnFetchRecStat(strunqid, strcusid)
                    If StrLclRet(0) = "1" Then
                        dsnew = objthedll.FnXMLToDS(StrLclRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsnew.Tables(0).Rows(0)("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsnew.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsnew.Tables(0).Rows(0)("LstModDt"))
                    End If

                    stremp = objxmlmsg.FuncSetXMLString(colnEntVar, dsUATxnData, StrErrMsg)
                    StrRetMsg(0) = "-1"
                    StrRetMsg(1) = stremp

                ' V validates again from the current dsobj and continues only on "1". Any other
                ' code returns status "1" with the validator's message, or with V083 built from
                ' the CusID caption when the validator gave no message.
                Case "V"
                    Dim dsxml As New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) <> "1" Then
                        If StrLclRet(1) = "" Then
                            Dim strChkCaption As String = objxmlmsg.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                            ' The caption and the text "Defaulters List" are joined with "|" and
                            ' substituted into the V083 resource text in the user's language.
                            strChkCaption = objxmlmsg.FnAssgnMsgParam(strChkCaption & "|Defaulters List", objthedll.FNReadResource("V083", strLang, "MSG"))
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V083", "VALIDATION", strChkCaption, "")
                        Else
                            StrErrMsg = StrLclRet(1)
                        End If
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' Same stored-data load as the N/M "0" path, except that a failed read reports
                    ' P019 rather than V017.
                    StrLclRet = objdal.Fngetdata(strunqid, strScrMVal)
                    If StrLclRet(0) = "1" Then
                        dsxml = objthedll.FnXMLToDS(StrLclRet(1), "")
                        dsobj.Tables("LON_tDefaultersList").Rows(0).Item("Remarks") = dsxml.Tables(1).Rows(0).Item("Remarks")
                        dsobj.Tables("CUS_tCusMst").Rows(0).Item("MemFName") = dsxml.Tables(1).Rows(0).Item("AccountName")
                        dsxml.Tables.Remove("Table1")
                        dsxml.Tables(0).TableName = "ITEMDET"
                        If dsxml.Tables(0).Rows.Count > 0 Then
                            If dsxml.Tables(0).Columns.Count > 0 Then
                                If dsxml.Tables(0).Rows(0)(0) <> "" Then
                                    dsobj.Tables("TBLCONTROL").Rows(0)("GDefaulterLst_GrdXml") = objthedll.FnXMLInAttrFrmt(dsxml)
                                End If
                            End If
                        End If
                        StrRetMsg = objadd.FuncFetchAddDetail(strunqid, strcusid, "CUS", "")
                        If StrRetMsg(0) = "-1" Then
                            dsaddr = objthedll.FnXMLToDS(StrRetMsg(1), "")
                            HDNAdrDet = objthedll.FnXMLInAttrFrmt(dsaddr)
                        Else
                            HDNAdrDet = ""
                        End If
                        dsobj.Tables("SAM_tAddDetl").Rows(0)("ADDRESS") = HDNAdrDet
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        dsnew = New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strcusid)
                        If StrLclRet(0) = "1" Then
                            dsnew = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsnew.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsnew.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsnew.Tables(0).Rows(0)("LstModDt"))
                        End If

                        StrRetMsg(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' The integer -1 is converted to the string "-1", matching the other
                        ' branches.
                        StrRetMsg(0) = -1
                        Return StrRetMsg
                    Else
                        StrRetMsg(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", "en-US", "MSG"), "")
                        StrRetMsg(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRetMsg
                    End If
                ' H reads history for the customer and HDU_PK_ID. When the result has a
                ' LON_tDefaultersList table, Remarks and AccountName come from its second table,
                ' CUS_tCusMst is removed, and the first table becomes the grid whenever it has
                ' rows and columns. Otherwise both values come from CUS_tCusMst.
                Case "H"

                    Dim dsdraft As New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    StrLclRet = objdal.FnFetchHis(strunqid, strScrMVal, strPKID)
                    If StrLclRet(0) = "1" Then
                        dsdraft = objthedll.FnXMLToDS(StrLclRet(1), "")
                        If (dsdraft.Tables.Contains("LON_tDefaultersList")) Then
                            dsobj.Tables("LON_tDefaultersList").Rows(0).Item("Remarks") = dsdraft.Tables(1).Rows(0).Item("Remarks")
                            dsobj.Tables("CUS_tCusMst").Rows(0).Item("MemFName") = dsdraft.Tables(1).Rows(0).Item("AccountName")
                            dsdraft.Tables.Remove("CUS_tCusMst")
                            dsdraft.Tables(0).TableName = "ITEMDET"
                            If dsdraft.Tables(0).Rows.Count > 0 Then
                                If dsdraft.Tables(0).Columns.Count > 0 Then
                                    dsobj.Tables("TBLCONTROL").Rows(0)("GDefaulterLst_GrdXml") = objthedll.FnXMLInAttrFrmt(dsdraft)
                                End If
                            End If
                        Else
                            dsobj.Tables("LON_tDefaultersList").Rows(0).Item("Remarks") = dsdraft.Tables("CUS_tCusMst").Rows(0).Item("Remarks")
                            dsobj.Tables("CUS_tCusMst").Rows(0).Item("MemFName") = dsdraft.Tables("CUS_tCusMst").Rows(0).Item("AccountName")

                        End If
                        StrRetMsg = objadd.FuncFetchAddDetail(strunqid, strcusid, "CUS", "")
                        If StrRetMsg(0) = "-1" Then
                            dsaddr = objthedll.FnXMLToDS(StrRetMsg(1), "")
                            HDNAdrDet = objthedll.FnXMLInAttrFrmt(dsaddr)
                        Else
                            HDNAdrDet = ""
                        End If
                        dsobj.Tables("SAM_tAddDetl").Rows(0)("ADDRESS") = HDNAdrDet
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        dsnew = New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strcusid)
                        If StrLclRet(0) = "1" Then
                            dsnew = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsnew.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsnew.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsnew.Tables(0).Rows(0)("LstModDt"))
                        End If
                        StrRetMsg(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRetMsg(0) = -1
                        Return StrRetMsg
                    Else
                        StrRetMsg(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", "en-US", "MSG"), "")
                        StrRetMsg(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRetMsg
                    End If
                ' G reads a draft by HDU_PK_ID and writes the key back into the draft's own
                ' TBLCONTROLDEF, so a later GC or GF save from this screen carries the same key.
                Case "G"

                    Dim dsuadraft As New DataSet
                    Dim dstxndraft As New DataSet
                    Dim dtdrafttxn As New DataTable
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    StrLclRet = objdraft.FnGetDraft(strunqid, strPKID)
                    dsuadraft = objthedll.FnXMLToDS(StrLclRet(1), "")
                    dstxndraft = objthedll.FnXMLToDS(dsuadraft.Tables(0).Rows(0)(0), "")
                    dstxndraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrRetMsg(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dstxndraft, StrErrMsg)
                    StrRetMsg(0) = -1
            End Select
            ' Reached by N and M after Exit Select, by U and G, and by unlisted tags; for an
            ' unlisted tag the reply is the validation or FnFillCusDetl result unchanged.
            Return StrRetMsg
        Catch ex As Exception
            Throw
        Finally
            ' Only the connection is closed; this method opens no transaction.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Saves according to the tag. NC, MC and GC validate and write through objdal and the
    ''' pending-record store, A approves, NF and GF store a draft, and R rejects. Each of these
    ''' opens a serializable transaction on the strunqid connection and commits only when every step
    ''' it checks reports success. Unlisted tags do no work and answer "-1". AllowOverride is passed
    ''' straight to the data calls.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Try

            Dim dsmain As New DataSet
            ' Flags passed to FnInsDefaultLst; strEditAllow becomes "N" only on the update path,
            ' taken when no approval is needed and the grid yields no tables.
            Dim strLstModBy As String = "N"
            Dim strEditAllow As String = "Y"
            ' With As New, both variables start as empty datasets; NF and GF build their interim
            ' reply from this empty dsnew.
            Dim dsnew, dstxn As New DataSet
            Dim strTxnXML As String
            ' Commit gate for NC, MC and GC: any failed step sets it to "0" and nothing sets it
            ' back, so a single failure rolls back the whole save.
            Dim StrChkReq As String = "-1"
            ' Element 0 stays "-1" unless a branch rolls back or a draft call replaces the whole
            ' array.
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                'CHECKED CASE AND CREATE
                Case "NC", "MC", "GC"
                    Dim intApprov As Integer
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.trnSerializable)
                    TxnFlag = True
                    ' GC needs the draft key for the draft deletion that follows the save.
                    If strmode = "GC" Then strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    ' Works on strscreenxml, the copy serialized before FnAssgnEvToStr set
                    ' AddRdOnly, so the saved screen carries AddRdOnly as received.
                    dsnew = objthedll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsnew, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Three outcomes: "-1" saves as a new record, "1" takes the approval-aware
                    ' path below, and any other code saves nothing.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        ' FnChkDefaulterlst runs before any write; a "0" answer returns at once
                        ' with its message as element 1.
                        Dim dtCheck() As String = objbl.FnChkDefaulterlst(strunqid, XMLStr)
                        If dtCheck(0) = "0" Then
                            StrLclRet(0) = "0"
                            StrLclRet(1) = dtCheck(1)
                            Return StrLclRet
                        End If
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strTxnXML = objxmlmsg.FuncSetXMLString(colnEntVar, dsnew, StrErrMsg)
                        ' Inserted with approval flag 0, and the insert's message document
                        ' replaces StrErrMsg. A failed insert only marks StrChkReq, so the pending
                        ' entry is still attempted before the rollback.
                        StrLclRet = objdal.FnInsDefaultLst(strunqid, strMnuID, strTxnXML, StrDtTime, strUsrID, strLstModBy, strEditAllow, 0, AllowOverride, strmode, strLang)
                        StrErrMsg = StrLclRet(1)

                        If StrLclRet(0) = "-1" Then
                            StrRet(0) = "-1"
                        Else
                            StrChkReq = "0"
                        End If
                        ' Every grid row is marked "U" before the screen is stored as pending
                        ' content, including rows marked "D"; the approval path below keeps "D".
                        strxml = dsnew.Tables("TBLCONTROL").Rows(0)("GDefaulterLst_GrdXml")

                        If strxml <> "" Then
                            dstxn = objthedll.FnXMLToDS(strxml, "")
                            For intApprov = 0 To dstxn.Tables(0).Rows.Count - 1
                                dstxn.Tables(0).Rows(intApprov)("GrdRecStatus") = "U"
                            Next
                            dsnew.Tables("TBLCONTROL").Rows(0)("GDefaulterLst_GrdXml") = objthedll.FnXMLInAttrFrmt(dstxn)
                        End If

                        strscreenxml = objthedll.FnDSToXML(dsnew)
                        ' With a parent menu, the parent's pending entry is created from
                        ' _ParentXML only when FnFetchFrmUnAuth answers "0", and the screen's own
                        ' entry is inserted after that succeeds; a failure of either sets
                        ' StrChkReq to "0". If the parent already has an entry, only the screen's
                        ' own entry is inserted.
                        If _ParentMnuId <> "" Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                            If StrLclRet(0) = "0" Then
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, StrDtTime, _ParentXML)
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        StrChkReq = "0"
                                    End If
                                Else
                                    StrChkReq = "0"
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    StrChkReq = "0"
                                End If
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrDtTime, strscreenxml)
                            If StrLclRet(0) <> "-1" Then
                                StrChkReq = "0"
                            End If
                        End If
                        ' For GC the draft is deleted inside the same transaction, and AndAlso
                        ' keeps NC and MC from calling FnDeleteDraft; a failure adds P027 and
                        ' forces a rollback.
                        If strmode = "GC" AndAlso objdraft.FnDeleteDraft(strunqid, strPKID)(0) <> "-1" Then
                            StrChkReq = "0"
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strLang, "MSG"), "")
                        End If
                        If StrChkReq = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            StrRet(0) = "-1"
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            StrRet(0) = "0"
                            StrLclRet(0) = "0"
                            TxnFlag = False
                        End If
                    ElseIf StrLclRet(0) = "1" Then
                        Dim dtCheck() As String = objbl.FnChkDefaulterlst(strunqid, XMLStr)
                        If dtCheck(0) = "0" Then
                            StrLclRet(0) = "0"
                            StrLclRet(1) = dtCheck(1)
                            Return StrLclRet
                        End If
                        Dim StrAuth() As String
                        StrAuth = objuna.FnChkApprv(strunqid, strMnuID)
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strTxnXML = objxmlmsg.FuncSetXMLString(colnEntVar, dsnew, StrErrMsg)
                        ' "0" from FnChkApprv writes directly with approval flag 1. When the grid
                        ' XML parses into at least one table this is an insert; otherwise it is an
                        ' update of strscreenxml with edit flag "N" and message P001. Nothing is
                        ' written when the grid XML is empty.
                        If StrAuth(0) = "0" Then
                            strxml = dsnew.Tables("TBLCONTROL").Rows(0)("GDefaulterLst_GrdXml")
                            If strxml <> "" Then
                                dstxn = objthedll.FnXMLToDS(strxml, "")
                                If dstxn.Tables.Count > 0 Then
                                    StrLclRet = objdal.FnInsDefaultLst(strunqid, strMnuID, strTxnXML, StrDtTime, strUsrID, strLstModBy, strEditAllow, 1, AllowOverride, strmode, strLang)
                                    StrErrMsg = StrLclRet(1)
                                Else
                                    Dim intApp As Integer = 1
                                    strEditAllow = "N"
                                    StrLclRet = objdal.FnUpdDefaultLst(strMnuID, strunqid, strscreenxml, StrDtTime, strUsrID, AllowOverride, strEditAllow, intApp, strmode, strLang)
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", "en-US", "MSG"), "")
                                End If
                            End If
                            If StrLclRet(0) <> "-1" Then
                                StrChkReq = "0"
                            End If
                        Else
                            ' Otherwise the pending store decides. "0" (no entry yet) inserts with
                            ' flag 0 and creates pending entries as in the "-1" path, while an
                            ' existing entry gets the insert plus FnUpdateUnAuth with the new
                            ' screen.
                            Dim StrUA() As String
                            StrUA = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            If StrUA(0) = "0" Then
                                strxml = dsnew.Tables("TBLCONTROL").Rows(0)("GDefaulterLst_GrdXml")
                                If strxml <> "" Then
                                    dstxn = objthedll.FnXMLToDS(strxml, "")
                                    If (dstxn.Tables.Count > 0) Then
                                        Dim intApp As Integer = 0
                                        StrLclRet = objdal.FnInsDefaultLst(strunqid, strMnuID, strTxnXML, StrDtTime, strUsrID, strLstModBy, strEditAllow, intApp, AllowOverride, strmode, strLang)
                                        StrErrMsg = StrLclRet(1)
                                        If StrLclRet(0) <> "-1" Then
                                            StrChkReq = "0"
                                        End If
                                    End If
                                End If

                                ' Rows marked "D" keep that status and all others become "U"
                                ' before the screen is stored; for example, statuses D, N, M
                                ' become D, U, U.
                                strxml = dsnew.Tables("TBLCONTROL").Rows(0)("GDefaulterLst_GrdXml")
                                If strxml <> "" Then
                                    dstxn = objthedll.FnXMLToDS(strxml, "")
                                    If (dstxn.Tables.Count > 0) Then
                                        dstxn = objthedll.FnXMLToDS(strxml, "")
                                        For intApprov = 0 To dstxn.Tables(0).Rows.Count - 1
                                            If dstxn.Tables(0).Rows(intApprov)("GrdRecStatus") <> "D" Then dstxn.Tables(0).Rows(intApprov)("GrdRecStatus") = "U"
                                        Next
                                        dsnew.Tables("TBLCONTROL").Rows(0)("GDefaulterLst_GrdXml") = objthedll.FnXMLInAttrFrmt(dstxn)
                                    End If
                                End If
                                strscreenxml = objthedll.FnDSToXML(dsnew)
                                If _ParentMnuId <> "" Then
                                    StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                    If StrLclRet(0) = "0" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, StrDtTime, _ParentXML)
                                        If StrLclRet(0) = "-1" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrDtTime, strscreenxml)
                                            If StrLclRet(0) <> "-1" Then
                                                StrChkReq = "0"
                                            End If
                                        Else
                                            StrChkReq = "0"
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            StrChkReq = "0"
                                        End If
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        StrChkReq = "0"
                                    End If
                                End If
                            Else
                                strxml = dsnew.Tables("TBLCONTROL").Rows(0)("GDefaulterLst_GrdXml")
                                If strxml <> "" Then
                                    dstxn = objthedll.FnXMLToDS(strxml, "")
                                    If (dstxn.Tables.Count > 0) Then
                                        StrLclRet = objdal.FnInsDefaultLst(strunqid, strMnuID, strTxnXML, StrDtTime, strUsrID, strLstModBy, strEditAllow, 0, AllowOverride, strmode, strLang)
                                        ' For MC the insert's message is not kept; P001 is
                                        ' appended instead after the pending update.
                                        If strmode <> "MC" Then
                                            StrErrMsg = StrLclRet(1)
                                        End If
                                        If StrLclRet(0) <> "-1" Then
                                            StrChkReq = "0"
                                        End If
                                        dstxn = objthedll.FnXMLToDS(strxml, "")
                                        For intApprov = 0 To dstxn.Tables(0).Rows.Count - 1
                                            If dstxn.Tables(0).Rows(intApprov)("GrdRecStatus") <> "D" Then dstxn.Tables(0).Rows(intApprov)("GrdRecStatus") = "U"
                                        Next

                                        dsnew.Tables("TBLCONTROL").Rows(0)("GDefaulterLst_GrdXml") = objthedll.FnXMLInAttrFrmt(dstxn)
                                    End If

                                End If

                                strscreenxml = objthedll.FnDSToXML(dsnew)
                                ' Replaces the content of the existing pending entry with the
                                ' reserialized screen.
                                StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, StrDtTime)
                                If StrLclRet(0) <> "-1" Then
                                    StrChkReq = "0"
                                End If


                                If strmode = "MC" Then
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", "en-US", "MSG"), "")
                                End If

                            End If
                        End If

                        ' GC deletes its draft here as well; a failure adds P027 and forces the
                        ' rollback.
                        If strmode = "GC" Then
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)

                            If StrLclRet(0) <> "-1" Then
                                StrChkReq = "0"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strLang, "MSG"), "")
                            End If
                        End If
                        If StrChkReq = "-1" Then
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
                        ' Any other validator code: its message becomes StrErrMsg and nothing is
                        ' written, while the transaction stays flagged.
                        StrErrMsg = StrLclRet(1)
                    End If

                    ' The reply XML comes from dsobj, the screen as received, together with the
                    ' accumulated messages.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' The status returned is StrLclRet(0), "0" after a rollback and otherwise the
                    ' result of the last data call made in this branch, not StrRet(0).
                    Return StrLclRet
                ' A approves the pending entry for this menu, customer and branch. On "1" the
                ' stored screen is rebuilt, written with edit flag "N" and approval flag 1, and
                ' the pending entry deleted, with P003 on success and E014 on failure. Codes 2 to
                ' 5 map to P014, P007, V040 and P008, and "2" alone is forced onto the commit
                ' path.
                Case "A"
                    Dim dsAppXml, dsapp, dsVal As New DataSet
                    Dim StrApprv() As String
                    Dim strAppMsgCode As String
                    Dim strEditAllow1 As String = "N"
                    Dim intApp As Integer = 1
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.trnSerializable)


                    TxnFlag = True
                    StrApprv = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, StrDtTime)
                    If StrApprv(0) = "1" Then
                        ' The first cell of the approval result holds the stored screen XML, and
                        ' every other column of that row is added to the copy's first table.
                        ' Example: columns X0, X1, X2 give a screen parsed from X0 with new string
                        ' columns X1 and X2 holding row 0's values.
                        dsAppXml = objthedll.FnXMLToDS(StrApprv(1), "")
                        dsapp = objthedll.FnXMLToDS(dsAppXml.Tables(0).Rows(0)(0), "")
                        dsnew = dsapp.Copy
                        For inti As Integer = 1 To dsAppXml.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsnew, dsAppXml.Tables(0).Columns(inti).ToString, dsAppXml.Tables(0).Rows(0)(inti))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        ' The XML written is the approved copy, not the incoming screen.
                        strTxnXML = objthedll.FnDSToXML(dsnew)
                        StrLclRet = objdal.FnUpdDefaultLst(strMnuID, strunqid, strTxnXML, StrDtTime, strUsrID, AllowOverride, strEditAllow1, intApp, strmode, strLang)
                        If StrLclRet(0) = "-1" Then
                            ' The pending entry is deleted only after the update succeeds, and
                            ' both steps run in the same transaction.
                            StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        End If
                        If StrLclRet(0) = "-1" Then
                            strAppMsgCode = "P003"
                        Else
                            strAppMsgCode = "E014"
                        End If

                    Else
                        Select Case StrApprv(0)
                            Case "2"
                                strAppMsgCode = "P014"
                                StrLclRet(0) = "-1"
                            Case "3"
                                strAppMsgCode = "P007"
                            Case "4"
                                strAppMsgCode = "V040"
                            Case "5"
                                strAppMsgCode = "P008"
                        End Select
                    End If

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
                    ' The message code chosen above is appended with its en-US text, so success
                    ' and failure are both reported this way.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strAppMsgCode, "PROCESS", objthedll.FNReadResource(strAppMsgCode, "en-US", "MSG"), "")

                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsnew, StrErrMsg)


                    'To save in case of new
                Case "NF"
                    ' NF stores the screen as a new draft under this menu, customer and branch,
                    ' with strdispfld as display text, and appends P005 or P026. The draft call's
                    ' own array becomes the reply, so element 0 is its status.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.trnSerializable)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, StrDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsnew, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsnew, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                Case "GF"
                    dsnew = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.trnSerializable)
                    TxnFlag = True
                    ' GF updates the draft identified by HDU_PK_ID with the current screen; its
                    ' messages and reply work as in NF.
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, StrDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsnew, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsnew, StrErrMsg)

                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                ' R rejects the pending entry and then writes the received screen with edit flag
                ' "R" and approval flag 0. P004 is appended when both steps succeed and E001 in
                ' the user's language otherwise, and the transaction commits only in the first
                ' case.
                Case "R"
                    Dim strEditAllow1 As String = "R"
                    Dim intApp As Integer = 0
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.trnSerializable)
                    TxnFlag = True

                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnUpdDefaultLst(strMnuID, strunqid, strscreenxml, StrDtTime, strUsrID, AllowOverride, strEditAllow1, intApp, strmode, strLang)
                    End If
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        StrLclRet(0) = "-1"
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If


            End Select
            ' Every branch that reaches this line gets element 1 rebuilt from dsobj and the
            ' accumulated messages, including A, whose earlier dsnew-based XML is replaced here.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            ' For A, NF, GF and R, element 0 is StrRet(0). A rolled-back approval or reject
            ' answers "0".
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Rolls back any transaction left flagged, including the one left open by the early
            ' returns after FnChkDefaulterlst.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Parses the incoming XML and loads the shared state that the public methods rely on; it must
    ''' run first because strunqid and strconn come from here. It fills colnEntVar and DS with the
    ''' schema-aware parse and reads event values from a second parse into dsTmp.
    ''' LON_tDefaultersList, CUS_tCusMst, TBLCONTROLDEF and TBLCONTROL must each be present with a
    ''' row; a missing table or row throws.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            ' DS is ByRef, so the caller's dataset (dsobj in every call here) is replaced rather
            ' than added to.
            DS = New DataSet
            Dim dsTmp As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            ' This second overload puts the event values into the first table of dsTmp, and only
            ' row 0 is read.
            objxmlmsg.FuncGetXMLString(strXML, dsTmp, DS, StrErrMsg)
            strScrID = dsTmp.Tables(0).Rows(0)("evScrId")
            strUsrID = dsTmp.Tables(0).Rows(0)("evUsrId")
            strmode = dsTmp.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dsTmp.Tables(0).Rows(0)("evMnuId")
            StrDtTime = dsTmp.Tables(0).Rows(0)("evDateTime")
            stropbrid = dsTmp.Tables(0).Rows(0)("evBrId")
            strLang = dsTmp.Tables(0).Rows(0)("evUsrBrwLang")
            ' Looking the table up by name and reading its TableName yields "LON_tDefaultersList",
            ' which later indexes the same table.
            strTblName = DS.Tables("LON_tDefaultersList").TableName
            ' Example: user "U1", screen "S5" and date-time "T9" give the key "U1S5T9"; the empty
            ' strings add nothing.
            strunqid = "" & strUsrID & "" & strScrID & "" & StrDtTime & ""
            strconn = objconfig.GetCnStr
            ' CusID becomes the record key passed to pending, draft and data lookups; CStr throws
            ' when the column holds DBNull.
            strScrMVal = CStr(DS.Tables(strTblName).Rows(0)("CusID"))
            strdispfld = CStr(DS.Tables("CUS_tCusMst").Rows(0)("MemFName"))
            ' Serialized before AddRdOnly is set on the next line, so strscreenxml and dsobj
            ' differ in that column.
            strscreenxml = objthedll.FnDSToXML(DS)
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            DS.Tables("TBLCONTROL").Rows(0)("AddRdOnly") = "Y"
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Adds one string column named ItmName to the first table and stores ItmVal in row 0.
    ''' DataColumnCollection.Add throws when a column with that name already exists, and a first
    ''' table with no rows throws on Rows(0), so each name can be added only once per dataset.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = CStr(ItmVal).ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the screen with address and customer name filled in. It parses into the field ds,
    ''' reruns FnAssgnEvToStr (which replaces dsobj and the event values), loads address and
    ''' customer details, and writes them into ds. Element 0 is always "-1", whatever the detail
    ''' fetch answered, and element 1 is ds serialized without the event collection. It also
    ''' overwrites the shared StrRet.
    ''' </summary>
    Public Function FnFillCusDetl(ByVal xmlstr As String)
        Try
            Dim strCusID As String
            Dim dsaddr As New DataSet
            Dim dscusdt As New DataSet
            Dim HDNAdrDet As String

            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            Dim clmAddtyp As New DataColumn
            Dim clmAddDetl As New DataColumn
            Dim clmCntDtl As New DataColumn
            dsobj = New DataSet
            dsnew = New DataSet
            FnAssgnEvToStr(xmlstr, colnEntVar, dsobj)
            strCusID = ds.Tables("LON_tDefaultersList").Rows(0)("CusID")
            ' Address type "CUS"; any status other than "-1" leaves the address empty.
            StrRet = objadd.FuncFetchAddDetail(strunqid, strCusID, "CUS", "")
            If StrRet(0) = "-1" Then
                dsaddr = objthedll.FnXMLToDS(StrRet(1))
                HDNAdrDet = objthedll.FnXMLInAttrFrmt(dsaddr)
            Else
                HDNAdrDet = ""
            End If
            ' Customer details are read by strScrMVal, the CusID that FnAssgnEvToStr took from the
            ' same XML; the result must contain CUS_tCusMst with a row.
            StrRet = objdal.FnFetchCusDetl(strunqid, strScrMVal)
            dscusdt = objthedll.FnXMLToDS(StrRet(1))
            ' The address goes into the first column of SAM_tAddDetl by position, whereas
            ' FnFetchFrmDB writes the ADDRESS column by name.
            ds.Tables("SAM_tAddDetl").Rows(0)(0) = HDNAdrDet
            ds.Tables("CUS_tCusMst").Rows(0)("MemFName") = dscusdt.Tables("CUS_tCusMst").Rows(0).Item("AccountName")
            StrRet(0) = "-1"

            StrRet(1) = objthedll.FnDSToXML(ds)
            Return StrRet
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Parses the screen and returns it rebuilt with status "-1". ctrlname, Eventname and
    ''' AllowOverRide do not change the result, so every UI event gets its screen back as received,
    ''' plus any accumulated messages.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverRide As Boolean = False)
        Try
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Prepares a new screen by parsing into a local dataset named DETAIL and copying the evBrId
    ''' event value into TBLCONTROL.OpBrid, then returns status "-1". It opens no connection and
    ''' leaves dsobj untouched.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverRide As Boolean = False) As String()
        Try
            Dim ds As New DataSet
            Dim Strout(2) As String
            ds.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ds.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            Strout(0) = "-1"
            Strout(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return Strout
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the record for the CusID in the screen when the tag is D. The transaction opens
    ''' before the tag is checked, so any other tag leaves it flagged for the rollback in Finally.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverRide As Boolean = False) As String()
        Try
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.trnSerializable)
            TxnFlag = True

            Dim StrDefaultLstCode As Object
            ' Kept as Object and passed unchanged to the check and delete calls.
            StrDefaultLstCode = dsobj.Tables("LON_tDefaultersList").Rows(0)("CusID")
            strxml = objthedll.FnDSToXML(dsobj)

            Select Case strmode
                Case "D"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    ' FnDefaltAppChk returns a single value, stored as element 0. On "-1", pending
                    ' entries for this menu and customer are removed first, then the record
                    ' itself, and P002 reports success.
                    StrLclRet(0) = objdal.FnDefaltAppChk(strunqid, StrDefaultLstCode)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                        If StrLclRet(0) = "-1" Then
                            ' Runs only if FnDelUnAuthRecs answered "-1"; otherwise StrLclRet
                            ' keeps that answer and the transaction rolls back with no message
                            ' added.
                            StrLclRet = objdal.FnDelDefaultLst(strunqid, StrDefaultLstCode, strLang)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg
                            Else
                                ' The delete's message document replaces StrErrMsg, and the status
                                ' is forced to "0" so the rollback below runs.
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else

                        ' When that check fails, FnDefseditChk is tried on the same customer.
                        ' "-1" takes the same delete steps; anything else adds V099 and rolls
                        ' back.
                        StrLclRet(0) = objdal.FnDefseditChk(strunqid, StrDefaultLstCode)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)

                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelDefaultLst(strunqid, StrDefaultLstCode, strLang)

                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"), "")

                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If

                            End If

                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objthedll.FNReadResource("V099", strLang, "MSG"), "")
                        End If


                    End If


                    ' Commits only on "-1". Element 0 of the returned StrRet is set at the start
                    ' and never changed in this method, so a rollback shows only in the messages.
                    If StrLclRet(0) = "-1" Then

                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False

                    Else

                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
            End Select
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

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' Set before FnSetToDB so that NC, MC and GC saves also create the parent menu's pending entry
    ''' from ParentXML; an empty or unset value skips that step.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    ''' <summary>
    ''' Content stored as the parent's pending entry; it is read only when ParentMnuId is non-empty.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before any public method runs, because it drives parsing and is copied to objbl
    ''' and objdal.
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
    ''' Copied to objbl along with the schema, and read when the V branch builds message V083.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

End Class
