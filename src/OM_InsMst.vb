Imports System.Data.SqlClient
Imports System.Math
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW

Public Class OM_InsMst
    ''' <summary>
    ''' Starts as an empty ERRMSG element. The methods add codes to it with FuncAppendMessage and
    ''' embed it in the XML they return. Nothing shown resets it between calls on the same instance,
    ''' so messages from one call stay in place for the next.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    Dim strscreenxml As String
    Dim strconn As String
    ''' <summary>
    ''' Built by FnAssgnEvToStr as user ID, then screen ID, then the event date-time, joined
    ''' together. For example, "U1", "S2" and "T" give "U1S2T". Every connection, transaction and
    ''' DAL call in this class is keyed by this string, so it must be set before
    ''' FuncCreateConnection runs.
    ''' </summary>
    Dim strunqid As String
    ''' <summary>
    ''' Shared result array of FnSetToDB and FnCallFrmUIEvent. Element 0 is a status code and
    ''' element 1 is the screen XML. "-1" means success, "0" means the transaction was rolled back,
    ''' and "1" means a validation failure.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft As String
    Dim strstatus As String
    ''' <summary>
    ''' Holds the return of the most recent DAL, validation or queue call. Its element 0 decides the
    ''' next branch. It is reused across cases, so each use overwrites the previous result.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim strchanges As String
    Dim struniqueid As String
    ''' <summary>
    ''' The operation tag read from evOprtnTag. It selects the branch in FnFetchFrmDB (N, M, U, V,
    ''' H, G) and in FnSetToDB (NC, GC, MC, A, NF, GF, R).
    ''' </summary>
    Dim strmode As String
    Dim strCrtdBy As String
    Dim strScrChangXML As String
    ''' <summary>
    ''' InsCode of the screen's LON_tInsHead row. It is the record key passed to the
    ''' unauthorised-queue and draft calls. On a new save it is replaced when the sequence check
    ''' issues a different code.
    ''' </summary>
    Dim strScrMVal As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strKyFlds As String
    ''' <summary>
    ''' HDU_PK_ID from the TBLCONTROLDEF table. It identifies the unauthorised or draft row being
    ''' reopened, updated or deleted.
    ''' </summary>
    Dim strPKID As String
    Dim strTblName As String
    Dim strid As String
    Dim strMsgID As String
    Dim strlinkid As String
    Dim strdoccode As String
    Dim strtxnflag As String
    Dim strMnuID As String
    Dim strXmlVal As String
    Dim stropbrid As String
    Dim strDtTime As String
    ''' <summary>
    ''' InsCatg of the screen row. It is stored as the display field with queue and draft entries.
    ''' </summary>
    Dim strdispfld As String
    Dim colnEntVar() As Collection
    Dim colparam As Collection
    Dim colln As Collection
    Dim dss As DataSet
    Dim DsMst As New DataSet
    Dim objds As New DataSet
    Dim dsnew As New DataSet
    Dim dsobj As New DataSet
    Dim objds1 As New DataSet
    Dim dsapp As New DataSet
    Dim dsby As New DataSet
    Dim dsdraft As New DataSet
    Dim dsom As New DataSet
    Dim ds As New DataSet
    Dim dsDocType As New DataSet
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim ds1 As New DataSet
    Dim dssupd As New DataSet
    Dim objdal As New DAL_Loans.DAL_InsMst
    Dim objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New DAComCon
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objbl As New BL_Loans.BL_InsMst
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim strLang As String
    ''' <summary>
    ''' True from FuncBeginTransaction until a commit or rollback. The Finally block of FnSetToDB
    ''' rolls back whenever it is still True, which covers exceptions and any path that neither
    ''' commits nor rolls back.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    Dim StrMsgParam As String
    Dim strerrmsg1 As String
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String

    ''' <summary>
    ''' Loads data for the screen according to strmode and returns {status, screen XML}, with "-1"
    ''' meaning success and "1" meaning a message was added. FnAssgnEvToStr must run first, because
    ''' it fills strunqid, strconn, strmode and dsobj, which the connection and every branch depend
    ''' on. The connection is always closed in Finally.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrRetDet(2) As String
            Dim strdispfld As String
            ' This local hides the field of the same name. It receives the incoming InsCode and is
            ' the key passed to Fngetdata and FnFetchRecStat below.
            Dim strCrtdBy As String

            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            strCrtdBy = dsobj.Tables(strTblName).Rows(0).Item("InsCode")
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "N"
                    ' New mode: the InsCode is issued from the "INS" sequence through
                    ' FuncGenDocCode. TopLvl is filled from the DAL before the screen XML is
                    ' rebuilt around dsobj.
                    dsobj.Tables(strTblName).Rows(0).Item("InsCode") = FuncGenDocCode(strunqid, "INS")
                    dsobj.Tables(strTblName).Rows(0).Item("TopLvl") = objdal.FuncFetchHlvl(strunqid)

                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    StrRetDet(0) = "-1"
                    StrRetDet(1) = XMLStr
                Case "M"
                    Dim dsMod As New DataSet
                    Dim dsTmp As New DataSet
                    Dim strCaption As String
                    Dim strcaption1 As String
                    Dim strParam As String
                    Dim strAppStatus As Object
                    ' Modify mode works on a fresh parse of strscreenxml rather than dsobj. All
                    ' later returns in this case serialise dsMod or the fetched detail set.
                    dsMod = objthedll.FnXMLToDS(strscreenxml)
                    strAppStatus = dsMod.Tables(0).Rows(0)("InsCode")
                    ' An InsCode of exactly "1" blocks modification outright. The caption built
                    ' just above is then replaced by fixed message text, and the result is status
                    ' "1".
                    If strAppStatus = "1" Then
                        strCaption = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "InsCode")
                        strParam = "This" & " |"
                        strcaption1 = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strCaption, strParam)
                        strcaption1 = "This Inspection Code Cannot be Edited/Deleted"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strcaption1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsMod, StrErrMsg)
                        Return StrLclRet
                    Else
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption

                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsMod, StrErrMsg)
                        ' For modify, validation must return "1" to continue. "-1" is reported as
                        ' V002 with the InsCode caption, and any other code passes the validator's
                        ' own message back as StrErrMsg.
                        StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                        If StrLclRet(0) = "-1" Then
                            StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "InsCode")
                            strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                            strcaption1 = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strcaption1)
                            StrLclRet(0) = "1"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsMod, StrErrMsg)
                            Return StrLclRet
                        ElseIf StrLclRet(0) = "1" Then
                            Dim dsUnAuth As New DataSet
                            ' Checks whether the record already waits in the unauthorised queue.
                            ' "6" appends P009 and falls through to the final return with status
                            ' "6". Another non-"0" code means a pending entry exists, whose screen
                            ' XML is nested in the first cell of the returned table and is shown
                            ' instead of the stored record. "0" means nothing is pending.
                            StrRetDet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            If StrRetDet(0) = "6" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"))
                                StrRetDet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsMod, StrErrMsg)
                            ElseIf StrRetDet(0) <> "0" Then
                                dsTmp = objthedll.FnXMLToDS(StrRetDet(1))
                                ' Unwraps the nested screen XML stored in column 0 of the queue
                                ' row. If it has no rows, the method falls through and returns
                                ' StrRetDet as the queue call left it.
                                dsMod = objthedll.FnXMLToDS(dsTmp.Tables(0).Rows(0).Item(0))
                                If dsMod.Tables(0).Rows.Count > 0 Then
                                    StrRetDet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsMod, StrErrMsg)
                                    Return StrRetDet
                                End If
                            Else
                                Dim StrDtl() As String
                                ' No pending entry, so the committed record is read by its
                                ' InsCode. A result code of "1" means it could not be fetched and
                                ' gives V017.
                                StrDtl = objdal.Fngetdata(strScrID, strunqid, strCrtdBy)
                                Dim dsDtl As New DataSet
                                Dim tmpDtTbl As New DataTable
                                If StrDtl(0) <> "1" Then
                                    dsDtl = objthedll.FnXMLToDS(StrDtl(1))
                                    ' A copy of the incoming TBLCONTROLDEF table is attached so
                                    ' that the returned screen keeps its control row. A copy is
                                    ' needed because a DataTable can belong to only one DataSet.
                                    tmpDtTbl = dsobj.Tables("TBLCONTROLDEF").Copy()
                                    dsDtl.Tables.Add(tmpDtTbl)
                                    ' The final "N" argument differs from the view and history
                                    ' branches, which pass "Y".
                                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N")
                                    Dim dsHdRecmodStat As New DataSet
                                    ' When FnFetchRecStat returns "1", the record's SendToEdit,
                                    ' LstModBy and LstModDt values are pushed into the entity
                                    ' variables evRecModifiedStatus, evModifiedBy and
                                    ' evModifiedDate, which FuncSetXMLString then writes into the
                                    ' reply. This same pattern repeats in the U, V and H branches.
                                    StrLclRet = objdal.FnFetchRecStat(strunqid, strCrtdBy)
                                    If StrLclRet(0) = "1" Then
                                        dsHdRecmodStat = objthedll.FnXMLToDS(StrLclRet(1))
                                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsHdRecmodStat.Tables(0).Rows(0).Item("SendToEdit"))
                                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsHdRecmodStat.Tables(0).Rows(0).Item("LstModBy"))
                                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsHdRecmodStat.Tables(0).Rows(0).Item("LstModDt"))
                                    End If
                                    StrRetDet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDtl, StrErrMsg)
                                    StrRetDet(0) = "-1"
                                    Return StrRetDet
                                Else
                                    StrRetDet(0) = "1"
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                                    StrRetDet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsMod, StrErrMsg)
                                    Return StrRetDet
                                End If
                            End If
                        Else
                            StrErrMsg = StrLclRet(1)
                            StrRetDet(0) = "1"
                            StrRetDet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsMod, StrErrMsg)

                        End If
                    End If
                Case "U"
                    ' Reopens a queued unauthorised entry by HDU_PK_ID. The returned XML wraps the
                    ' screen XML in its first cell, hence the two-step parse. The LON_tInsHead
                    ' table must exist in it.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim strRetun() As String
                    strRetun = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(strRetun(1))
                    Dim dstmp As New DataSet
                    dstmp = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0))
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N")
                    ' The key for the status lookup is taken from the queued copy, not from the
                    ' incoming screen.
                    strCrtdBy = dstmp.Tables("LON_tInsHead").Rows(0).Item("InsCode")
                    Dim dsHistRecStat As New DataSet
                    StrLclRet = objdal.FnFetchRecStat(strunqid, strCrtdBy)
                    If StrLclRet(0) = "1" Then
                        dsHistRecStat = objthedll.FnXMLToDS(StrLclRet(1))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsHistRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsHistRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsHistRecStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    Dim dsScreen As String
                    dsScreen = objxmlmsg.FuncSetXMLString(colnEntVar, dstmp, StrErrMsg)
                    StrRetDet(0) = "-1"
                    StrRetDet(1) = dsScreen
                Case "V"
                    Dim dsDet As New DataSet
                    Dim dtblDet As New DataTable
                    Dim strcaption1 As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' View and history both validate first. Only a validation result of "-1" stops
                    ' them, with V002. Any other code lets the read continue.
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) = "-1" Then
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "InsCode")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        strcaption1 = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strcaption1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    Dim strRetun() As String
                    ' Reads the committed record by the incoming InsCode. A result code of "1"
                    ' returns the input screen with P019.
                    strRetun = objdal.Fngetdata(strScrID, strunqid, strCrtdBy)
                    If strRetun(0) <> "1" Then
                        dsDet = objthedll.FnXMLToDS(strRetun(1))
                        dtblDet = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dsDet.Tables.Add(dtblDet)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y")
                        Dim dsHistRecStat As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strCrtdBy)
                        If StrLclRet(0) = "1" Then
                            dsHistRecStat = objthedll.FnXMLToDS(StrLclRet(1))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsHistRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsHistRecStat.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsHistRecStat.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        StrRetDet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDet, StrErrMsg)
                        StrRetDet(0) = "-1"
                        Return StrRetDet
                    Else
                        StrRetDet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        StrRetDet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRetDet
                    End If
                Case "H"
                    Dim dsDet As New DataSet
                    Dim dtblDet As New DataTable
                    Dim strcaption1 As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) = "-1" Then
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "InsCode")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        strcaption1 = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strcaption1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' History rows are fetched by HDU_PK_ID rather than by InsCode. A result code
                    ' of "1" gives V017.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim strRetun() As String
                    strRetun = objdal.FnGetHist(strunqid, strPKID)
                    If strRetun(0) <> "1" Then
                        dsDet = objthedll.FnXMLToDS(strRetun(1))
                        dtblDet = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dsDet.Tables.Add(dtblDet)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y")
                        Dim dsHistRecStat As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strCrtdBy)
                        If StrLclRet(0) = "1" Then
                            dsHistRecStat = objthedll.FnXMLToDS(StrLclRet(1))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsHistRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsHistRecStat.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsHistRecStat.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        StrRetDet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDet, StrErrMsg)
                        StrRetDet(0) = "-1"
                        Return StrRetDet
                    Else
                        StrRetDet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                        StrRetDet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRetDet
                    End If
                Case "G"
                    Dim dsret As New DataSet
                    Dim dsGetDrft As New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim strRetun() As String
                    ' Loads a saved draft. Its screen XML is nested in the first cell of the draft
                    ' row.
                    strRetun = objdraft.FnGetDraft(strunqid, strPKID)
                    dsret = objthedll.FnXMLToDS(strRetun(1))
                    dsGetDrft = objthedll.FnXMLToDS(dsret.Tables(0).Rows(0).Item(0))
                    ' Writes the draft key back into the loaded control row, so a later GC or GF
                    ' save can find the same draft through HDU_PK_ID.
                    dsGetDrft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    StrRetDet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsGetDrft, StrErrMsg)
                    StrRetDet(0) = "-1"
            End Select
            Return StrRetDet
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Saves according to strmode inside a REPEATABLEREAD transaction and returns StrRet as
    ''' {status, screen XML with messages}, except for the NC/GC branch, which returns StrLclRet
    ''' directly. Within each branch, strResult stays "-1" only while every DAL or queue call
    ''' returns "-1". Any other result flips it to "0" and the transaction is rolled back instead of
    ''' committed.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim StrUnAuth() As String
            Dim StrCheck() As String
            Dim DupDs As New DataSet
            Dim strResult As String = "-1"
            Dim strDAppRecSts As String
            Dim strDApprovStatus As String
            Dim strModXML As String
            Dim strExNo As String
            Dim strStr As String
            Dim strcaption1 As String
            Dim strlinkinscode As String

            ' Defaults to success, so branches that never touch StrRet(0), such as a committed MC,
            ' report "-1".
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)


            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                ' NC is a direct new entry and GC is a new entry coming from a draft. Both use the
                ' same path, and GC additionally deletes its draft.
                Case "NC", "GC"
                    ' Default flags for an entry that still needs approval. The auto-approval path
                    ' below swaps them to Y and N.
                    strDAppRecSts = "N"
                    strDApprovStatus = "Y"

                    Dim dsScreen As New DataSet
                    Dim dsmn As New DataSet

                    strlinkinscode = dsobj.Tables(0).Rows(0).Item("InsCode")
                    dsScreen = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsScreen, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    ' For new entries, validation must return "-1" to continue. "0" passes the
                    ' validator's message back, and anything else gives V002. Both failures return
                    ' status "1" without opening a transaction.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.REPEATABLEREAD)
                        TxnFlag = True
                        'Duplicate check
                        Dim strNewDocCode As String
                        ' Checks the screen's InsCode against the "INS" sequence inside the
                        ' transaction. If another code is issued, the screen row, strscreenxml and
                        ' strScrMVal are all switched to it, and P010 tells the user the new code.
                        strNewDocCode = FuncGenDocCodeChk(strunqid, strlinkinscode, "INS")
                        If dsScreen.Tables(0).Rows(0).Item("InsCode") <> strNewDocCode Then
                            dsScreen.Tables(0).Rows(0).Item("InsCode") = strNewDocCode
                            strscreenxml = objthedll.FnDSToXML(dsScreen)
                            strScrMVal = dsScreen.Tables(0).Rows(0).Item("InsCode")
                            Dim strCusVal As String
                            strCusVal = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "InsCode")
                            strCusVal = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strCusVal & "|" & strCusVal, objthedll.FNReadResource("P010", strLang, "MSG"))

                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", strCusVal & " : " & strNewDocCode)
                        End If

                        ' FnChkApprv returning "0" means the menu needs no approval step, so the
                        ' record is inserted as already approved. Otherwise it is inserted pending
                        ' and queued as unauthorised.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)

                        If StrRet(0) = "0" Then
                            ' DHighLevel must exist in the screen table, or Remove throws. It is
                            ' dropped before the direct insert, and LSTAPPRVDBY and LSTAPPRVDDT
                            ' are added, which would throw if they were already columns.
                            dsScreen.Tables(0).Columns.Remove("DHighLevel")
                            objdal.ScrXmlSchema = _ScrXmlSchema
                            FnAssignToDS(dsScreen, "LSTAPPRVDBY", "Auto")
                            FnAssignToDS(dsScreen, "LSTAPPRVDDT", strDtTime)
                            strDAppRecSts = "Y"
                            strDApprovStatus = "N"
                            strexno = objthedll.FnDSToXML(dsScreen)

                            ' The integer argument is 1 for the approved insert and 0 for the
                            ' pending insert below.
                            StrLclRet = objdal.FnInsertInspecMst(strunqid, strMnuID, strexno, strDtTime, strUsrID, strDAppRecSts, strDApprovStatus, 1, AllowOverride, strmode, strLang)

                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"))
                                StrRet(0) = "-1"
                            Else
                                strResult = "0"
                            End If
                        Else
                            TxnFlag = True
                            objdal.ScrXmlSchema = _ScrXmlSchema
                            strexno = objxmlmsg.FuncSetXMLString(colnEntVar, dsScreen, StrErrMsg)

                            ' Inserts strscreenxml, which already carries any InsCode changed by
                            ' the sequence check.
                            StrLclRet = objdal.FnInsertInspecMst(strunqid, strMnuID, strscreenxml, strDtTime, strUsrID, strDAppRecSts, strDApprovStatus, 0, AllowOverride, strmode, strLang)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"))
                                StrRet(0) = "-1"
                            Else
                                strResult = "0"
                            End If
                            ' When a parent menu is set and has no pending entry (code "0"), the
                            ' parent's queue entry is inserted first with _ParentXML, and this
                            ' screen's entry is added only if that succeeded. With no parent, or a
                            ' parent already pending, only this screen's entry is inserted.
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            strResult = "0"
                                        End If
                                    Else
                                        strResult = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        strResult = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    strResult = "0"
                                End If
                            End If
                        End If
                        If strmode = "GC" Then
                            ' GC removes the draft it came from, found through the HDU_PK_ID read
                            ' by FnAssgnEvToStr.
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                strResult = "0"
                            End If
                        End If
                        ' Commit only if every call above returned "-1". On rollback both status
                        ' elements become "0".
                        If strResult = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            StrRet(0) = "-1"
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            StrRet(0) = "0"
                            StrLclRet(0) = "0"
                            TxnFlag = False
                        End If
                    ElseIf StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                    Else
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "InsCode")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        strcaption1 = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strcaption1)
                        StrLclRet(0) = "1"
                    End If
                    ' This branch returns here, so the common tail after the Select is not used
                    ' for new entries.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                Case "MC"
                    ' Modify path. The record goes back with modification status "Y" and number 0
                    ' in every branch.
                    Dim strApRecSts As String
                    Dim strModRecSts As String
                    Dim intModNo As Integer
                    intModNo = 0
                    Dim strApprovStatus As String
                    Dim StrAuth() As String
                    Dim dstmp As New DataSet
                    strModRecSts = "Y"
                    dstmp = objthedll.FnXMLToDS(strscreenxml)
                    strModXML = objxmlmsg.FuncSetXMLString(colnEntVar, dstmp, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrCheck = objbl.FnRecValdtn(strunqid, strModXML)
                    ' For modification, validation must return "1" to continue, the opposite of
                    ' the new-entry rule.
                    If StrCheck(0) = "1" Then
                        strconn = objsys.GetCnStr
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.REPEATABLEREAD)
                        TxnFlag = True
                        ' With no approval step the master row is updated directly, with LSTMODBY
                        ' and LSTMODDT added as new columns. With an approval step the change goes
                        ' through the queue instead.
                        StrAuth = objuna.FnChkApprv(strunqid, strMnuID)
                        strModXML = objthedll.FnDSToXML(dstmp)
                        If StrAuth(0) = "0" Then
                            FnAssignToDS(dstmp, "LSTMODBY", strUsrID)
                            FnAssignToDS(dstmp, "LSTMODDT", strDtTime)

                            strModXML = objthedll.FnDSToXML(dstmp)
                            StrLclRet = objdal.FnUpdInspecMst(strMnuID, strunqid, strModXML, strDtTime, strUsrID, AllowOverride, strModRecSts, intModNo, strmode, strLang)
                            If StrLclRet(0) <> "-1" Then
                                strResult = "0"
                            End If
                        Else
                            ' If nothing is pending ("0"), the master row is marked as modified
                            ' and a new queue entry is inserted. If an entry is already pending,
                            ' that entry is overwritten with the new screen XML.
                            StrUnAuth = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            If StrUnAuth(0) = "0" Then
                                StrLclRet = objdal.FnUpdInspecMst(strMnuID, strunqid, strModXML, strDtTime, strUsrID, AllowOverride, strModRecSts, intModNo, strmode, strLang)
                                If StrLclRet(0) <> "-1" Then
                                    strResult = "0"
                                End If
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    strResult = "0"
                                End If
                            Else
                                StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                                If StrLclRet(0) <> "-1" Then
                                    strResult = "0"
                                End If
                            End If
                        End If
                        ' P001 is added only on commit. On rollback StrRet(0) becomes "0" and no
                        ' message is added.
                        If strResult = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"))
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                        StrLclRet(1) = StrErrMsg
                    ElseIf StrCheck(0) = "0" Then
                        StrErrMsg = StrCheck(1)
                        StrLclRet(0) = "1"
                        StrRet(0) = "1"
                    Else
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "InsCode")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        strcaption1 = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strcaption1)
                        StrLclRet(0) = "1"
                        StrRet(0) = "1"
                    End If
                ' Approve path. FnApprove returning "1" gives a row whose column 0 holds the
                ' queued screen XML. Its other columns are copied into that dataset as new string
                ' columns, so the master update carries them.
                Case "A"
                    Dim strApStatus As String
                    Dim strAuthStatus As String
                    Dim intNo As Integer
                    strApStatus = "N"
                    intNo = 1
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.REPEATABLEREAD)
                    TxnFlag = True
                    Dim strApprRet() As String
                    strApprRet = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If strApprRet(0) = "1" Then
                        dsom = objthedll.FnXMLToDS(strApprRet(1))
                        ds1 = objthedll.FnXMLToDS(dsom.Tables(0).Rows(0).Item(0))
                        ds = ds1.Copy()

                        ' The loop starts at 1 to skip column 0, the nested XML itself.
                        ' FnAssignToDS throws if the screen XML already has a column with one of
                        ' those names.
                        For i As Integer = 1 To dsom.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsom.Tables(0).Columns(i).ToString(), dsom.Tables(0).Rows(0).Item(i))
                        Next

                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strexno = objthedll.FnDSToXML(ds)
                        ' The master row is updated with status "N" and number 1, and the queue
                        ' entry is deleted. The commit happens only when both calls return "-1".
                        StrLclRet = objdal.FnUpdInspecMst(strMnuID, strunqid, strexno, strDtTime, strUsrID, AllowOverride, strApStatus, intNo, strmode, strLang)
                        Dim strunauth1() As String
                        strunauth1 = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If (StrLclRet(0) = "-1" And strunauth1(0) = "-1") Then

                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                        If StrLclRet(0) = "-1" And strunauth1(0) = "-1" Then
                            strStr = "P003"
                        Else
                            strStr = "E014"
                        End If
                    Else
                        ' Non-"1" approval results map to messages: "2" gives P003 and reports
                        ' success, "3" gives P009, "4" gives P010 and "5" gives P007. In these
                        ' cases ds is not reloaded and keeps its earlier contents.
                        If strApprRet(0) = "2" Then
                            strStr = "P003"
                            StrLclRet(0) = "-1"
                        ElseIf strApprRet(0) = "3" Then
                            strStr = "P009"
                        ElseIf strApprRet(0) = "4" Then
                            strStr = "P010"
                        ElseIf strApprRet(0) = "5" Then
                            strStr = "P007"
                        End If
                    End If
                    Dim strlogmsg As String
                    strlogmsg = objthedll.FNReadResource(strStr, strLang, "MSG")
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strStr, "PROCESS", strlogmsg)
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                Case "NF"
                    Dim dsDrft As New DataSet
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.REPEATABLEREAD)
                    TxnFlag = True

                    ' Saves the whole screen XML as a new draft. "-1" commits with P005, and any
                    ' other result rolls back with E001.
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDrft, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objthedll.FNReadResource("E001", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDrft, StrErrMsg)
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
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.REPEATABLEREAD)
                    TxnFlag = True


                    ' Overwrites the existing draft found by HDU_PK_ID, with the same commit and
                    ' message rule as NF.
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
                    Dim strAuthStatus As String
                    Dim intNo As Integer
                    ' Reject path. The queue entry is rejected, and the master row is updated with
                    ' status "R" and number 0 from the incoming screen.
                    strAuthStatus = "R"
                    intNo = 0
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.REPEATABLEREAD)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    strexno = objthedll.FnDSToXML(ds)
                    Dim StrUpdRet() As String
                    StrUpdRet = objdal.FnUpdInspecMst(strMnuID, strunqid, strexno, strDtTime, strUsrID, AllowOverride, strAuthStatus, intNo, strmode, strLang)


                    ' Commits only when both the rejection and the update return "-1". Otherwise
                    ' E001 is added and StrRet(0) becomes "0", but no rollback is called here, so
                    ' the Finally block rolls back because TxnFlag is still True.
                    If StrLclRet(0) = "-1" AndAlso StrUpdRet(0) = "-1" Then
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

            ' Common tail for every case except NC/GC. The reply XML is rebuilt from dsobj with
            ' all messages gathered so far, replacing any StrLclRet(1) a branch set earlier.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Undoes any transaction still open, which covers exceptions and paths that neither
            ' committed nor rolled back. The connection is closed in every case.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)

    End Function
    ''' <summary>
    ''' Adds ItmName as a new string column on the first table and sets it in the first row. The
    ''' column must not exist yet, and the table must have at least one row.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            ''''''''''''''Adding the columns and the value into the dataset which is going to pass to the DAL
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Screen schema passed to FuncGetXMLString when parsing. It is also copied to objbl and objdal
    ''' before validation or DAL calls, so it must be set before any method here runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal strval As String)
            _ScrXmlSchema = strval

        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal strval As String)
            _ScrXmlCaption = strval
        End Set
    End Property
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal strval As String)
            _ParentScrId = strval
        End Set
    End Property
    ''' <summary>
    ''' When non-empty, a pending new entry also creates or relies on a queue entry for this parent
    ''' menu.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal strval As String)
            _ParentMnuId = strval
        End Set
    End Property
    ''' <summary>
    ''' Screen XML stored as the parent's queue entry when that entry is created during a pending
    ''' new save.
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
    ''' Parses the request twice: once into the entity collection and screen dataset using the
    ''' schema, and once into the control table. Every class field used by the fetch and save
    ''' methods is filled from these. The screen must contain LON_tInsHead with InsCode and InsCatg,
    ''' and TBLCONTROLDEF with HDU_PK_ID, or the lookups throw.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DSet As DataSet)
        Try
            DSet = New DataSet
            Dim dsCntrlTAble As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DSet, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsCntrlTAble, DSet, StrErrMsg)
            strScrID = dsCntrlTAble.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsCntrlTAble.Tables(0).Rows(0).Item("evUsrId")
            strmode = dsCntrlTAble.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsCntrlTAble.Tables(0).Rows(0).Item("evMnuId")
            strLang = dsCntrlTAble.Tables(0).Rows(0).Item("evUsrBrwLang")
            strDtTime = dsCntrlTAble.Tables(0).Rows(0).Item("evDateTime")
            stropbrid = dsCntrlTAble.Tables(0).Rows(0).Item("evBrId")
            ' The first screen table's name becomes strTblName, which the caption lookups and
            ' dsobj.Tables(strTblName) rely on.
            strTblName = DSet.Tables(0).TableName
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
            '''''''''''''''Key field is given from the form level otherwise default condion is Globally used for all form 
            strKyFlds = DSet.Tables(0).Columns("InsCode").ColumnName
            strScrMVal = DSet.Tables("LON_tInsHead").Rows(0).Item("InsCode")
            strdispfld = DSet.Tables("LON_tInsHead").Rows(0).Item("InsCatg")
            ' Snapshot of the parsed screen, reused by later branches that reparse it instead of
            ' using dsobj.
            strscreenxml = objthedll.FnDSToXML(DSet)
            strPKID = DSet.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the "Value" of the first row the sequence generator gives for strpurpose. If no
    ''' table or row comes back, the function returns without assigning a value, so the result is
    ''' Nothing.
    ''' </summary>
    Public Function FuncGenDocCode(ByVal strunqid As String, ByVal strpurpose As String) As String
        Try
            Dim StrGeneratedVal As String
            Dim dsResDetls As New DataSet
            Dim dsConfig As New DataSet
            Dim strresp As String
            dsResDetls = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strpurpose))
            If dsResDetls.Tables.Count > 0 Then
                If dsResDetls.Tables(0).Rows.Count > 0 Then
                    StrGeneratedVal = dsResDetls.Tables(0).Rows(0).Item("Value")
                    FuncGenDocCode = dsResDetls.Tables(0).Rows(0).Item("Value")
                    Exit Function
                End If
            End If
            Exit Function
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    Public Function FuncGenDocCodeChk(ByVal strunqid As String, ByVal strCurVal As String, ByVal strpurpose As String) As String

        Try

            Dim dsResDetls As New DataSet
            Dim dsConfig As New DataSet
            ' SetNextValue reports through "Changed" whether strCurVal can be kept. Any value
            ' other than "0" returns the generator's "Value". Otherwise the current code is
            ' returned unchanged, so an unchanged result leaves the screen's InsCode alone.
            dsResDetls = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strunqid, strCurVal, strpurpose, "", ""))
            If dsResDetls.Tables(0).Rows(0).Item("Changed") <> "0" Then
                FuncGenDocCodeChk = dsResDetls.Tables(0).Rows(0).Item("Value")
                Exit Function
            End If

            FuncGenDocCodeChk = strCurVal
            Exit Function
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Parses the opening request and copies the user's branch entity variable evBrId into OprBrID
    ''' of the TBLCONTROL row, which must exist. It always returns status "-1" unless parsing
    ''' throws.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim StrRetDet(2) As String
            Dim dsPage As New DataSet
            dsPage.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsPage, StrErrMsg, _ScrXmlSchema)

            dsPage.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")

            StrRetDet(0) = "-1"
            StrRetDet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsPage, StrErrMsg)

            Return StrRetDet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Handles a UI event by reading LowLevel of the first screen row. "Y" sets evTASKNAME to
    ''' HighLevelEn, and any other value sets HighLevelDis. The control and event names are not
    ''' used, and the reply is built from the class-level ds.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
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
