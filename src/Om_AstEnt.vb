' Handles reads, writes and deletes of one asset-class record (table LON_tAssetClass, identified
' by AssetCode) for a single screen, using pending unauthorized entries, drafts and history for
' maker-checker work. FnFetchFrmDB, FnSetToDB and FnDeleteFrmDB each begin with FnAssgnEvToStr,
' which parses the request XML into colnEntVar and dsobj and fills the shared string fields (mode,
' user, menu, branch, language, unique id). They then open a connection keyed by strunqid and
' branch on the mode. Replies are string arrays whose element 0 is a status ("-1" on the success
' paths) and whose element 1 is screen XML carrying the messages gathered in StrErrMsg. In most
' branches, when SecAmtChk is "N", both security percentage bounds are zeroed and evTASKNAME is
' set to TSK_DSB.
#Region "Imports"
Imports System
Imports System.data.SqlClient
Imports WELNONO.DAL_Loans
Imports System.Collections.ObjectModel
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN.clsWELNONOGEN
Imports WELNONOFRW.FRW.TTDraft
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.BL_Loans
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTMaker.DAL_Maker
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTSeqCreator
#End Region
Public Class Om_AstEnt
#Region "Variable Declaration"
    ''' <summary>
    ''' Schema XML handed to the request parser and to the business and data-layer objects. It must
    ''' be set through ScrXmlSchema before any data method runs, because FnAssgnEvToStr passes it to
    ''' the parser first.
    ''' </summary>
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''''''''''''''''''''Variable Declaration''''''''''''''''''''''''''''
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' strunqid is the user id, screen id and request date-time joined together (see
    ''' FnAssgnEvToStr), and it keys the connection, transaction and sequence calls. strscreenxml is
    ''' the parsed request serialized back to XML.
    ''' </summary>
    Dim strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' Declared with upper bound 2, so each array holds three elements; index 0 carries the status
    ''' and index 1 the XML. As fields they keep values from earlier calls wherever a branch does
    ''' not overwrite them.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2) As String
    Dim stredit, struniqueid, strmode, strCrtdBy, strDtTime, strScrMVal, strScrID, strUsrID, strKyFlds, strPKID As String
    Dim strTblName, strMnuID As String
    Dim strxml As String
    ''' <summary>
    ''' Environment values of the request (ev* entries such as evTASKNAME and evBrId). The parser
    ''' fills them, FnChngEntColValues changes them, and FuncSetXMLString writes them back into
    ''' every reply.
    ''' </summary>
    Dim colnEntVar() As Collection
    Dim strLang, stropbrid As String
    ''''''''''''''''''''Variable Declaration''''''''''''''''''''''''''''
    Dim dsnew As New DataSet
    Dim dsobj As New DataSet
    Dim dsdraft As New DataSet
    Dim ds As New DataSet
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim dsun As New DataSet
    Dim dt As New DataTable
    Dim strdispfld As String
    ''' <summary>
    ''' True only between FuncBeginTransaction and the matching commit or rollback. The Finally
    ''' blocks roll back while it is still True.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim StrMsgParam As String
    Dim strerrmsg1 As String

    ''' <summary>
    ''' When create mode needs approval and _ParentMnuId is not empty, the save also queues a
    ''' pending entry under the parent menu, built from _ParentXML.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String

    ''''''''''''''''Objects Creation'''''''''''''''''''''
    Dim objdal As New Dal_AstClsEnt
    Dim objxmlmsg As New clsXMLMessage
    Dim objsys As New clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objdraft As New DAL_Draft
    Dim objuna As New TTUnAuthorized
    ''' <summary>
    ''' Connection and transaction manager. Every call passes strunqid, so open, begin, commit,
    ''' rollback and close all refer to the same connection entry.
    ''' </summary>
    Dim objDATxn As New DAComCon
    Dim objthedll As New StrManip
    Dim objconfig As New CBS_Config
    Dim objbl As New BL_AstEnt
    ''' <summary>
    ''' Sequence generator used by FuncGenCode and FuncGenCodeChk to issue and check asset codes
    ''' under purpose "AST".
    ''' </summary>
    Dim objSeqGen As New DAComCon_SeqCreator

#End Region

#Region "FrameWork Fetching"
    ''' <summary>
    ''' Read side of the screen, chosen by evOprtnTag. N prepares a new record with a generated
    ''' code. M loads a record for editing and prefers a pending version. U loads a pending entry by
    ''' PK id, V the stored record, H its history and G a draft.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()
        Try
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' AssetCode as submitted. M, V and H use it to read the stored record and its
            ' maker-checker status; U overwrites it with the code from the pending entry.
            Dim strid As String = dsobj.Tables(strTblName).Rows(0)("AssetCode")
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "N"
                    ' The submitted code is replaced by the next value of the "AST" sequence.
                    ' FuncGenCode yields Nothing if the sequence returns no row.
                    dsobj.Tables(strTblName).Rows(0)("AssetCode") = FuncGenCode(strunqid, "AST")

                    ' With the security amount check off, both percentage bounds are set to 0 and
                    ' evTASKNAME becomes TSK_DSB before the screen is returned.
                    If dsobj.Tables(strTblName).Rows(0)("SecAmtChk") = "N" Then
                        dsobj.Tables("LON_tAssetClass").Rows(0)("SecPercentLBound") = 0
                        dsobj.Tables("LON_tAssetClass").Rows(0)("SecPercentUBound") = 0
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_DSB")
                    End If
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = XMLStr
                Case "M"
                    ' ds is rebuilt from the parsed request, so validation and error replies start
                    ' from the submitted data rather than from whatever ds held before.
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ' A validation result of "-1" stops the fetch here with V002 (filled with the
                    ' AssetCode caption) and status "1". Create mode treats the same "-1" as leave
                    ' to insert, and modify mode goes ahead only on "1".
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr) 'Record Validation
                    If StrLclRet(0) = "-1" Then
                        StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tAssetClass", "AssetCode")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        Dim strvalmsg As String = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strvalmsg, "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' Looks for a pending entry for this menu, AssetCode and branch. Status "6"
                    ' adds P009 and is returned as is. "0" means none, so the stored record is
                    ' read. Any other status means a pending version exists, and that version is
                    ' shown.
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ElseIf StrRet(0) <> "0" Then
                        dsun = objthedll.FnXMLToDS(StrRet(1))
                        ' The pending entry keeps the screen XML as text in the first cell of its
                        ' first row, so it is parsed twice: once for the row, then for the
                        ' embedded record.
                        ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0)(0))
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' The last two arguments depend on the source: "N","N" for a pending
                            ' or history version, "Y","N" for the stored record read from the
                            ' database.
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")

                            If ds.Tables(strTblName).Rows(0)("SecAmtChk") = "N" Then
                                ds.Tables("LON_tAssetClass").Rows(0)("SecPercentLBound") = 0
                                ds.Tables("LON_tAssetClass").Rows(0)("SecPercentUBound") = 0
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_DSB")

                            End If

                            Dim dsstatus As New DataSet
                            ' When the lookup returns "1", SendToEdit, LstModBy and LstModDt are
                            ' copied into evRecModifiedStatus, evModifiedBy and evModifiedDate.
                            ' Otherwise those values stay as received.
                            StrLclRet = objdal.FnFetchRecStat(strunqid, strid) 'Getting Record Status for Maker Checker
                            If StrLclRet(0) = "1" Then
                                dsstatus = objthedll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsstatus.Tables(0).Rows(0)("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsstatus.Tables(0).Rows(0)("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsstatus.Tables(0).Rows(0)("LstModDt"))
                            End If
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrRet
                        End If
                    Else
                        Dim strdb() As String
                        ' Any status other than "1" means the record was found, and element 1
                        ' holds its XML. Status "1" gives V017 and returns status "1".
                        strdb = objdal.Fngetdata(strScrID, strunqid, strid) 'Getting Data From Database
                        Dim dssel As New DataSet
                        If strdb(0) <> "1" Then
                            dssel = objthedll.FnXMLToDS(strdb(1))


                            ' The request's TBLCONTROLDEF is copied because a DataTable can belong
                            ' to only one DataSet. Adding the original, still owned by dsobj,
                            ' would throw.
                            dt = dsobj.Tables("TBLCONTROLDEF").Copy
                            dssel.Tables.Add(dt)
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")

                            If dssel.Tables(strTblName).Rows(0)("SecAmtChk") = "N" Then
                                dssel.Tables("LON_tAssetClass").Rows(0)("SecPercentLBound") = 0
                                dssel.Tables("LON_tAssetClass").Rows(0)("SecPercentUBound") = 0
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_DSB")

                            End If

                            Dim dsstatus As New DataSet
                            StrLclRet = objdal.FnFetchRecStat(strunqid, strid) 'Getting Record Status for Maker Checker
                            If StrLclRet(0) = "1" Then
                                dsstatus = objthedll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsstatus.Tables(0).Rows(0)("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsstatus.Tables(0).Rows(0)("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsstatus.Tables(0).Rows(0)("LstModDt"))
                            End If
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)

                            StrRet(0) = "-1"

                            Return StrRet
                        Else
                            StrRet(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrRet
                        End If
                    End If
                Case "U"
                    ' Pending entries are found by HDU_PK_ID from the request's TBLCONTROLDEF, not
                    ' by AssetCode. The code is then read from the pending record and copied into
                    ' strScrMVal, so the status calls refer to the record shown.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim UN() As String
                    UN = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(UN(1))
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0))
                    strid = dsun.Tables("LON_tAssetClass").Rows(0)("AssetCode")
                    strScrMVal = strid
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    Dim dsstatus As New DataSet
                    StrLclRet = objdal.FnFetchRecStat(strunqid, strid) 'Getting Record Status for Maker Checker
                    If StrLclRet(0) = "1" Then
                        dsstatus = objthedll.FnXMLToDS(StrLclRet(1))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsstatus.Tables(0).Rows(0)("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsstatus.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsstatus.Tables(0).Rows(0)("LstModDt"))
                    End If
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = XMLStr
                Case "V"

                    ' Validates the same way as M, then reads the stored record. A lookup
                    ' returning "1" gives P019 and status "1".
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)) 'Record Validation
                    If StrLclRet(0) = "-1" Then
                        StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tAssetClass", "AssetCode")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        Dim strvalmsg As String = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strvalmsg, "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    Dim strdb() As String
                    strdb = objdal.Fngetdata(strScrID, strunqid, strid) 'Getting Data From Database

                    If strdb(0) <> "1" Then
                        dssel = objthedll.FnXMLToDS(strdb(1))
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dssel.Tables.Add(dt)

                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        Dim dsstatus As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strid) 'Getting Record Status for Maker Checker
                        If StrLclRet(0) = "1" Then
                            dsstatus = objthedll.FnXMLToDS(StrLclRet(1))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsstatus.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsstatus.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsstatus.Tables(0).Rows(0)("LstModDt"))
                        End If
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                        ' The integer -1 converts implicitly to the string "-1", the same value
                        ' the other success paths return.
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If
                Case "H"

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)) 'Record Validation
                    If StrLclRet(0) = "-1" Then
                        StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tAssetClass", "AssetCode")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        Dim strvalmsg As String = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strvalmsg, "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' History is read by HDU_PK_ID, while the status lookup below still uses the
                    ' AssetCode from the request.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim HDS() As String
                    HDS = objdal.FnGetHist(strunqid, strPKID)
                    If HDS(0) <> "1" Then
                        dsHis = objthedll.FnXMLToDS(HDS(1))
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                        Dim dsstatus As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strid) 'Getting Record Status for Maker Checker
                        If StrLclRet(0) = "1" Then
                            dsstatus = objthedll.FnXMLToDS(StrLclRet(1))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsstatus.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsstatus.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsstatus.Tables(0).Rows(0)("LstModDt"))
                        End If
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If

                Case "G" ' Draft

                    ' Drafts are keyed by HDU_PK_ID. Like pending entries, they keep the screen
                    ' XML as text in the first cell, hence the double parse.
                    Dim dsdraftnew As New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim draft() As String
                    draft = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(draft(1))
                    dsdraftnew = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0))
                    ' Writing the PK id back into the draft's TBLCONTROLDEF means a resubmitted
                    ' screen carries the same id, so GF updates and GC deletes this same draft.
                    dsdraftnew.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    ' Unlike the other read branches, the bound values stored in the draft are
                    ' kept; only evTASKNAME is switched.
                    If dsdraftnew.Tables(strTblName).Rows(0)("SecAmtChk") = "N" Then
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_DSB")

                    End If
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdraftnew, StrErrMsg)

                    StrRet(0) = "-1"

            End Select
            ' A mode not matched above returns StrRet with whatever it held from earlier calls on
            ' this instance.
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Runs on every Return and on exceptions, so each early return in the branches above
            ' still closes the connection.
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

#End Region

#Region "Framework Setting"
    ''' <summary>
    ''' Write side of the screen; each mode runs in one read-committed transaction. NC/GC create a
    ''' record (GC also removes the draft it came from), MC modifies, A approves a pending entry, R
    ''' rejects one, NF inserts a draft and GF updates one. For create and modify, FnChkApprv
    ''' decides whether the change goes straight to the master table ("0") or into the pending
    ''' queue. AllowOverride is passed through to the data layer.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim strflag, stripadd, strnewxml, newid, strup, action, strdel As String
        Dim StrConstruct, dispfld, straction, strxx, TaskName, xmlresult, DbStatus As String
        Dim newidobj As New DataSet
        Dim newidobjcopy As New DataSet
        Dim historyout, strseqid, strseqcode As String
        Dim inti As Integer
        Dim ChkRec() As String
        Dim strDupMsg() As String
        Dim StrQuoNum As String
        Dim MessageDescription As String
        Try
            ' strflag stays "-1" while every step succeeds. Any step returning something else sets
            ' it to "0", and the commit-or-rollback choice in NC/GC reads it.
            strflag = "-1"
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "NC", "GC" 'New record Create
                    stripadd = "N"
                    strup = "Y"


                    ds = objthedll.FnXMLToDS(strscreenxml)

                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr) 'Record Validation
                    If StrLclRet(0) = "-1" Then
                        ' The transaction begins only after validation passes, so a refused record
                        ' never opens one.
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommited)
                        TxnFlag = True

                        Dim Astcd As String
                        ' The submitted code is checked against the "AST" sequence. Example:
                        ' submitting "A1" when the reply is Changed "1", Value "A7" stores "A7" in
                        ' ds, strscreenxml and strScrMVal and appends P010 ending " : A7". Changed
                        ' "0" returns "A1" and adds nothing.
                        Astcd = FuncGenCodeChk(strunqid, ds.Tables(0).Rows(0)("AssetCode"), "AST")

                        If ds.Tables(0).Rows(0)("AssetCode") = Astcd Then

                        Else
                            ds.Tables(0).Rows(0)("AssetCode") = Astcd
                            strscreenxml = objthedll.FnDSToXML(ds)
                            strScrMVal = ds.Tables(0).Rows(0)("AssetCode")
                            Dim StrQuoNum1 As String = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "AssetCode")

                            ' The caption is passed twice, joined by "|", to fill two parameters
                            ' of the P010 text. For caption "Asset Code" the argument is "Asset
                            ' Code|Asset Code".
                            StrQuoNum1 = clsXMLMessage.FnAssgnMsgParam(StrQuoNum1 & "|" & StrQuoNum1, objthedll.FNReadResource("P010", strLang, "MSG"))

                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", StrQuoNum1 + " : " + Astcd, "")

                        End If


                        ' "0" takes the direct path: the record is inserted already marked
                        ' approved by "Auto". Any other value inserts it unapproved and queues a
                        ' pending entry for a checker.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        If StrRet(0) = "0" Then
                            ' dsnew is ds without TBLCONTROLDEF and TBLOMTASK. On this path only
                            ' strxml is built from it; the insert receives ds itself with the
                            ' approval columns added.
                            dsnew = ds.Copy
                            dsnew.Tables.Remove("TBLCONTROLDEF")
                            dsnew.Tables.Remove("TBLOMTASK")
                            strxml = objthedll.FnDSToXML(dsnew)

                            ' FnAssignToDS adds new columns to the first table, so these names
                            ' must not already exist there or the call throws.
                            FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                            FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                            strnewxml = (objthedll.FnDSToXML(ds))
                            ' A result of "-1" counts as success and appends P020. Anything else
                            ' marks the transaction for rollback.
                            StrLclRet = objdal.FnInsertAstMst(strunqid, strMnuID, strnewxml, strDtTime, strUsrID, "Y", "N", 1, strmode, strLang, AllowOverride)


                            If StrLclRet(0) = "-1" Then



                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"), "")

                            End If
                            If StrLclRet(0) <> "-1" Then
                                strflag = "0"
                            End If
                        Else

                            ' Approval needed: the master row is inserted from dsnew (control
                            ' tables removed) with flags "N","Y" and 0 instead of "Y","N" and 1.
                            ' P006 is added on success.
                            dsnew = ds.Copy
                            dsnew.Tables.Remove("TBLCONTROLDEF")
                            dsnew.Tables.Remove("TBLOMTASK")
                            strxml = objthedll.FnDSToXML(dsnew)
                            strnewxml = objthedll.FnDSToXML(dsnew)

                            StrLclRet = objdal.FnInsertAstMst(strunqid, strMnuID, strnewxml, strDtTime, strUsrID, stripadd, strup, 0, strmode, strLang, AllowOverride)

                            If StrLclRet(0) = "-1" Then

                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")

                            End If
                            If StrLclRet(0) <> "-1" Then
                                strflag = "0"
                            End If
                            'Enterprise
                            If _ParentMnuId <> "" Then
                                ' If the parent has no pending entry (status "0"), one is created
                                ' from _ParentXML first, and the child entry is inserted only if
                                ' that succeeds. If the parent already has one, only the child
                                ' entry is inserted. Each failure sets strflag to "0".
                                StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            strflag = "0"
                                        End If
                                    Else
                                        strflag = "0"
                                    End If

                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        strflag = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    strflag = "0"
                                End If
                            End If
                        End If
                        ' A create that started from a draft removes that draft in the same
                        ' transaction. A failure adds P027 and rolls the whole create back.
                        If strmode = "GC" Then
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                strflag = "0"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strLang, "MSG"), "")
                            End If
                        End If

                        ' A commit sets status "-1". A rollback sets both StrRet(0) and
                        ' StrLclRet(0) to "0", and this branch returns StrLclRet.
                        If strflag = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                            StrLclRet(0) = "0"
                        End If

                    Else
                        ' Validation status "1" is refused with V002 and the AssetCode caption.
                        ' Any other status replaces StrErrMsg with the text in element 1, and when
                        ' SecAmtChk is "Y" the security fields are re-enabled with TSK_ENB.
                        If StrLclRet(0) = "1" Then
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tAssetClass", "AssetCode")
                            strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                            Dim strvalmsg As String = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strvalmsg, "")
                            StrLclRet(0) = "1"
                        Else
                            StrErrMsg = StrLclRet(1)
                            If dsobj.Tables(0).Rows(0)("SecAmtChk") = "Y" Then
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_ENB")
                            End If
                        End If

                    End If
                    ' NC and GC return here and skip the common reply after the Select. The XML is
                    ' built from dsobj, the parsed request, so a replaced AssetCode reaches the
                    ' caller only in the P010 text.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet

                Case "MC" 'Modify Record 
                    ' The edit flags for FnUpdAstMSt are inti 0 and stredit "Y"; approval passes 1
                    ' and "N", and reject passes 0 and "R".
                    inti = 0
                    stredit = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml)

                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ChkRec = objbl.FnRecValdtn(strunqid, XMLStr) 'Record Validation
                    ' Modify goes ahead only on "1", the opposite of create. On "-1" the user gets
                    ' V002.
                    If ChkRec(0) = "1" Then
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommited)
                        TxnFlag = True

                        ' "0" means no approval is needed: LSTMODBY and LSTMODDT are added and the
                        ' master row is updated directly. Otherwise the change is held for a
                        ' checker.
                        ChkRec = objuna.FnChkApprv(strunqid, strMnuID)
                        strxml = objthedll.FnDSToXML(ds)
                        If ChkRec(0) = "0" Then
                            FnAssignToDS(ds, "LSTMODBY", strUsrID)
                            FnAssignToDS(ds, "LSTMODDT", strDtTime)
                            strxml = objthedll.FnDSToXML(ds)

                            StrLclRet = objdal.FnUpdAstMSt(strMnuID, strunqid, strxml, strDtTime, strUsrID, AllowOverride, stredit, inti, strmode, strLang)

                            If StrLclRet(0) <> "-1" Then
                                strflag = "0"
                            End If
                        Else
                            Dim UnAuthRet() As String
                            UnAuthRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                            ' With nothing pending yet, the master row is updated (without the
                            ' LSTMOD columns) and a pending entry holding the screen XML is
                            ' inserted. With an entry already pending, only that entry is replaced
                            ' and the master row is left alone.
                            If UnAuthRet(0) = "0" Then
                                StrLclRet = objdal.FnUpdAstMSt(strMnuID, strunqid, strxml, strDtTime, strUsrID, AllowOverride, stredit, inti, strmode, strLang)
                                If StrLclRet(0) <> "-1" Then
                                    strflag = "0"
                                End If
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    strflag = "0"
                                End If
                            Else
                                StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)

                                If StrLclRet(0) <> "-1" Then
                                    strflag = "0"
                                End If
                            End If
                        End If


                        ' Success reports P001. Failure rolls back, reports E001 and sets status
                        ' "0".
                        If strflag = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                            StrRet(0) = "0"
                        End If

                        StrLclRet(1) = StrErrMsg
                    Else
                        If ChkRec(0) = "-1" Then
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tAssetClass", "AssetCode")
                            strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                            Dim strvalmsg As String = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strvalmsg, "")
                            StrLclRet(0) = "1"
                        Else
                            StrErrMsg = ChkRec(1)
                            StrLclRet(1) = StrErrMsg
                        End If
                        StrRet(0) = "1"
                    End If


                ' FnApprove returns "1" together with the pending entry. Its embedded record is
                ' written to the master with flags "N" and 1, then the pending entry is deleted.
                ' P003 reports success; E014 reports a failed update or delete.
                Case "A" 'Approve Transaction
                    Dim dsnew1 As New DataSet
                    Dim dsapp1 As New DataSet
                    stredit = "N"
                    inti = 1

                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommited)
                    TxnFlag = True

                    Dim AL() As String
                    AL = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If AL(0) = "1" Then
                        dsnew1 = objthedll.FnXMLToDS(AL(1))
                        dsapp1 = objthedll.FnXMLToDS(dsnew1.Tables(0).Rows(0)(0))
                        ds = dsapp1.Copy
                        Dim i As Integer
                        ' Column 0 of the outer row holds the embedded record XML, so the loop
                        ' starts at 1 and copies every other column of that row onto the record as
                        ' string columns. With four outer columns, columns 1 to 3 are added.
                        For i = 1 To dsnew1.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsnew1.Tables(0).Columns(i).ToString, dsnew1.Tables(0).Rows(0)(i))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strxml = objthedll.FnDSToXML(ds)
                        StrLclRet = objdal.FnUpdAstMSt(strMnuID, strunqid, strxml, strDtTime, strUsrID, AllowOverride, stredit, inti, strmode, strLang)

                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        End If
                        If StrLclRet(0) = "-1" Then
                            MessageDescription = "P003"
                        Else
                            MessageDescription = "E014"
                        End If
                    Else
                        ' Other statuses map to fixed messages: "2" to P014, "3" to P007, "4" to
                        ' V040 and "5" to P008. Only "2" forces StrLclRet(0) to "-1", so that case
                        ' commits.
                        If AL(0) = "2" Then


                            MessageDescription = "P014"
                            StrLclRet(0) = "-1"
                        ElseIf AL(0) = "3" Then

                            MessageDescription = "P007"
                        ElseIf AL(0) = "4" Then


                            MessageDescription = "V040"
                        ElseIf AL(0) = "5" Then

                            MessageDescription = "P008"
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
                    ' The message picked above is appended once, after the commit or rollback.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, MessageDescription, "PROCESS", objthedll.FNReadResource(MessageDescription, strLang, "MSG"), "")


                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                ' Stores the submitted screen XML as a new draft under this menu, AssetCode and
                ' branch, with AssetDesc as the display field. Success adds P005. Failure adds
                ' P026 and leaves the draft call's status in element 0.
                Case "NF"
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommited)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime) 'Creating draft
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

                Case "GF"
                    ' ds is reset, so the draft reply is built from an empty data set rather than
                    ' from data left by an earlier call.
                    ds = New DataSet

                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommited)
                    TxnFlag = True
                    ' The draft named by the request's HDU_PK_ID is overwritten with the current
                    ' screen XML. Messages and the commit rule match NF.
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime) 'Updating draft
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
                ' The pending entry is rejected first, and the master row is updated with flag "R"
                ' only if that works. Both steps share one transaction, so they commit or roll
                ' back together. P004 reports success, E001 failure.
                Case "R"

                    Dim red As String = "R"
                    Dim intr As Integer = 0
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommited)
                    TxnFlag = True
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnUpdAstMSt(strMnuID, strunqid, strscreenxml, strDtTime, strUsrID, AllowOverride, red, intr, strmode, strLang)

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
            ' For every mode except NC and GC, the second element is replaced here by the screen
            ' XML carrying all messages collected so far. The first element is whatever StrRet
            ' holds: set by the draft branches and by a refused or rolled-back change, approval or
            ' reject, otherwise the "-1" set at the start.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw

        Finally
            ' TxnFlag is still True here only when an exception escaped between begin and the
            ' matching commit or rollback.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
#End Region
    ''' <summary>
    ''' When the mode is "D", deletes the asset class named by strScrMVal inside a transaction;
    ''' other modes make no data-layer call. The reply uses the same status and screen-XML layout as
    ''' the other data methods.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String)
        Dim blnDelete As Boolean = False
        Try
            Dim strstatus As String
            Dim output As String
            Dim strDispFld As String
            Dim strdel As String
            ' This local array hides the StrRet field, so a delete never changes the array the
            ' other methods return.
            Dim StrRet(2) As String

            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            Dim strid As String = dsobj.Tables(strTblName).Rows(0)("AssetCode")
            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommited)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml)
                output = objthedll.FnDSToXML(ds)


                objdal.ScrXmlSchema = _ScrXmlSchema
                strdel = "Y"
                ' strdel "Y" and blnDelete False go to the data layer together with the screen id
                ' and AssetCode.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strdel, blnDelete)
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
                    ' On failure the delete's own message text becomes StrErrMsg and the
                    ' transaction stays open. TxnFlag is still True, so the Finally block rolls it
                    ' back.
                    StrErrMsg = StrLclRet(1)
                End If
            End If
            ' In delete mode element 0 copies the delete status: "-1" after a commit, otherwise
            ' the status FndeleteAst returned.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            StrRet(0) = StrLclRet(0)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column named ItmName to the first table and stores ItmVal in its first row.
    ''' The call throws if that name already exists or the table has no rows, so each name may be
    ''' added only once per data set.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function





    ''' <summary>
    ''' Set this before the first data call, because FnAssgnEvToStr hands the value to the parser.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property


    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' Only create mode reads this. Left unset, it compares equal to "" in VB, so no parent entry
    ''' is made.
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
    ''' Screen XML stored as the parent's pending entry when create mode has to make one.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

#Region "Assigning XML to Data Table"
    ''' <summary>
    ''' Fills the shared state every data method depends on. The first parse uses the screen schema
    ''' and loads the environment collection and the record tables into DS. The second fills TempDs,
    ''' whose first row supplies screen, user, mode, menu, branch, date-time and language. A request
    ''' without LON_tAssetClass (AssetCode, AssetDesc) or TBLCONTROLDEF (HDU_PK_ID) throws here.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim TempDs As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, TempDs, DS, StrErrMsg)

            strScrID = TempDs.Tables(0).Rows(0)("evScrId")
            strUsrID = TempDs.Tables(0).Rows(0)("evUsrId")
            strmode = TempDs.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = TempDs.Tables(0).Rows(0)("evMnuId")
            stropbrid = TempDs.Tables(0).Rows(0)("evBrId")
            strDtTime = TempDs.Tables(0).Rows(0)("evDateTime")
            strLang = TempDs.Tables(0).Rows(0)("evUsrBrwLang")
            ' Name of the first table. Other methods use both strTblName and the literal
            ' "LON_tAssetClass" for the record, and these agree only when that table comes first
            ' in the request.
            strTblName = DS.Tables(0).TableName
            ' Example: user "U1", screen "S5" and date-time "DT9" give "U1S5DT9". Two requests
            ' from the same user and screen share a key only if their date-time values match.
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
            strKyFlds = DS.Tables(0).Columns("AssetCode").ColumnName

            strScrMVal = DS.Tables("LON_tAssetClass").Rows(0)("AssetCode")
            strdispfld = DS.Tables("LON_tAssetClass").Rows(0)("AssetDesc")
            ' Snapshot of the request as parsed. It becomes the screen XML stored in pending
            ' entries and drafts, and the source of ds in create and modify.
            strscreenxml = objthedll.FnDSToXML(DS)
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region

#Region "Code Generation"


    ''' <summary>
    ''' Draws the next value for strPurpose from the sequence generator and returns the Value column
    ''' of the first row. Returns Nothing when the reply has no table or no row.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Dim dscod, strnewSchm As DataSet
        Try
            dscod = New DataSet
            strnewSchm = New DataSet
            Dim strCode As String
            With objSeqGen
                dscod = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID))

                If dscod.Tables.Count > 0 Then
                    If dscod.Tables(0).Rows.Count > 0 Then
                        strCode = dscod.Tables(0).Rows(0)("Value")
                        Return strCode
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dscod, strnewSchm As DataSet
            dscod = New DataSet
            strnewSchm = New DataSet
            Dim strCode As String
            With objSeqGen
                dscod = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
            End With
            ' Changed "0" keeps the caller's value; any other value takes the issued Value.
            ' Example: current "A1" with Changed "1", Value "A7" returns "A7", and with Changed
            ' "0" returns "A1".
            If (dscod.Tables(0).Rows(0)("Changed") <> "0") Then
                strCode = dscod.Tables(0).Rows(0)("Value")
            Else
                strCode = strCurVal
            End If
            FuncGenCodeChk = strCode
            Exit Function
        Catch
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Prepares the initial screen without opening a connection. It parses the request into a data
    ''' set named DETAIL, applies the SecAmtChk rule and copies evBrId into TBLCONTROL.opbrid. The
    ''' status is always "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String) As String()
        Try
            Dim dsSec As New DataSet
            Dim strRetSec(2) As String
            dsSec.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsSec, StrErrMsg, _ScrXmlSchema)

            If dsSec.Tables("LON_tAssetClass").Rows(0)("SecAmtChk") = "N" Then
                dsSec.Tables("LON_tAssetClass").Rows(0)("SecPercentLBound") = 0
                dsSec.Tables("LON_tAssetClass").Rows(0)("SecPercentUBound") = 0
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_DSB")

            End If
            dsSec.Tables("TBLCONTROL").Rows(0)("opbrid") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strRetSec(0) = "-1"
            strRetSec(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsSec, StrErrMsg)
            Return strRetSec
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' The result depends only on SecAmtChk, not on ctrlname or Eventname. "Y" enables the security
    ''' fields with TSK_ENB; any other value disables them and zeroes both bounds. The status
    ''' returned is "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        Try
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)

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
    ''' Caption XML that FnReadCaption reads for message parameters; create and modify also pass it
    ''' to the business object.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(value As String)
            _ScrXmlCaption = value
        End Set
    End Property
End Class
