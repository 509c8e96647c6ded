' Serves a sector-type maintenance screen: each public call receives a screen XML message and
' returns a two-element string array of status and rebuilt screen XML, where this code treats "-1"
' as success. FnAssgnEvToStr parses the message into the shared fields dsobj, ColnEntVar and the
' request strings (user, menu, operation tag, table name, key value, connection id), so it runs
' first in both FnFetchFrmDB and FnSetToDB. The operation tag then selects a branch. FnFetchFrmDB
' loads a new, stored, pending, historical or draft record for display. FnSetToDB saves within a
' ReadCommitted transaction, either writing the sector-type table directly or queuing the change
' for approval, depending on FnChkApprv. The ScrXmlSchema and ScrXmlCaption properties feed the
' parsing and validation calls, and all state lives in instance fields reused across calls.
Imports WELNONO.DAL_Loans
Imports WELNONO.BL_Loans

Public Class OM_SectorType
    ''' <summary>
    ''' Per-request strings filled by FnAssgnEvToStr; strOPRTN holds the operation tag that picks
    ''' the Select Case branch in FnFetchFrmDB and FnSetToDB, and StringXml is the screen serialised
    ''' at parse time.
    ''' </summary>
    Private strXML As String, strMode As String, strScrID As String, strUsrID As String, strOPRTN As String
    Private strMnuID As String, strLogDt As String, strLogDate As String, strunqdt As String, strKeyID As String
    Private StringXml As String, strKyFlds As String, strScrMVal As String, strTblName As String, strConn As String
    ''' <summary>
    ''' strUnqID is user id, menu id and the space-stripped timestamp joined together; it names the
    ''' connection and transaction used by every data call. strpkid is HDU_PK_ID from TBLCONTROLDEF,
    ''' the key for drafts and for the approval step.
    ''' </summary>
    Private strUnqID As String, strpkid As String
    Dim intretval As Integer
    Dim colParam As Collection
    ''' <summary>
    ''' Entity-variable collections parsed from the message and written back into every returned
    ''' XML; FnChangeColValues and FnChngEntColValues edit them in place, so changes made in one
    ''' branch show up in the reply.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Screen dataset from the request, holding the data table named by strTblName plus
    ''' TBLCONTROLDEF; FnAssgnEvToStr replaces it on each call, and the U branch of FnFetchFrmDB
    ''' overwrites it with the queue result.
    ''' </summary>
    Dim dsobj As New DataSet
    Dim retval() As String
    Dim tranmode1, tranmode2 As Boolean
    ''' <summary>
    ''' StrRet is the array the public methods return and StrLclRet holds results of inner calls;
    ''' being fields, they keep values from earlier calls on the same instance until overwritten.
    ''' Once TxnFlag is set, the Finally block of FnSetToDB requests a rollback.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2) As String, TxnFlag As Boolean = False
    Dim strlang As String = ""
    ''' <summary>
    ''' Message XML built up by FuncAppendMessage and embedded in each reply; it starts as an empty
    ''' ERRMSG element only through this initialiser, so messages accumulate across calls on one
    ''' instance.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema, _ScrXmlCaption As String
    ''' <summary>
    ''' Operating branch id from evBrId, passed with the key value to every unauthorised-queue and
    ''' draft-insert call.
    ''' </summary>
    Private StrOprBrID As String = ""
    ''' <summary>
    ''' Display text for queue and draft entries, taken from SectorName by FnAssgnEvToStr.
    ''' </summary>
    Private strDispFlds As String

    Private objsys As New DAL_WELNONO.clsWELNONO
    Private objBL As New BL_Loans.SectorType
    Private objDAL As New DAL_Loans.DAL_SectType
    Private objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objDALBS As New DAL_WELNONO.clsWELNONO
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objBSGen As New WELNONOGEN.clsWELNONOGEN

    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Private objtll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    Private dsTmp As New DataSet
    Dim retvalhis(3), retvalun(3), retvaldr(3) As String
    Dim strretval As String
    Dim inthist As Integer
    Dim app, sedit As String
    Dim ds As New DataSet
    Dim sectorcode As String
    Dim dsnew As New DataSet
    Dim resbol() As String
    Dim dsmod As New DataSet
    Dim strsdxml As String
    Dim strchkapp() As String
    Dim dsOM As New DataSet
    Dim ds1 As New DataSet
    Dim strapp As String
    Dim strtest() As String
    Dim dsapp As New DataSet
    Dim msgid As String
    Dim intcnt As Integer
    Dim stredit As String
    Dim strhispkid As String
    Dim dsun As New DataSet
    Dim str As String
    Dim str1() As String
    Dim dt As New DataTable
    Dim strauth() As String
    Dim dstest As New DataSet
    Dim retstr As String
    Dim strsel() As String
    Dim strhis() As String
    Dim dshis As New DataSet
    Dim strdrft() As String
    Dim dsdrft As New DataSet
    Dim dssel As New DataSet
    Dim StrMsgParam As String
    Dim strerrmsg1 As String

    ''' <summary>
    ''' When _ParentMnuId is non-empty, FnSetToDB also queues _ParentXML under the parent menu id if
    ''' the parent has no pending entry for the same key.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String


    ''' <summary>
    ''' Parses the request, opens the connection keyed by strUnqID and fills the screen by tag: N
    ''' prepares a new record, M loads one for modification, U shows a pending entry, V views a
    ''' stored record, H shows a history row, G reopens a draft. The Finally block closes the
    ''' connection on every exit, including exceptions.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()
         Try
            ' This local shadows the sectorcode field, so the M and V reads below use the key from
            ' the request and leave the field untouched.
            Dim sectorcode As String

            Call FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            ' Kept in a field for the H branch, which fetches history by this control-row key.
            strhispkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            sectorcode = dsobj.Tables(strTblName).Rows(0).Item("SectorCode")
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN
                Case "N"
                    ' A new record shows the value returned by GetNextValue for purpose SECT;
                    ' FnSetToDB obtains the code again through FuncchkSecCode at save time and
                    ' replaces the shown one if they differ.
                    dsobj.Tables(strTblName).Rows(0).Item("SectorCode") = FuncGenSecCode(strUnqID, "SECT")
                    objDAL.ScrXmlSchema = _ScrXmlSchema

                    ' HighLevel and DHighLevel defaults come from the DAL; unless that call
                    ' reports -1, both fields keep whatever the request carried.
                    StrLclRet = objDAL.FnFetchHighLevel(strUnqID, strlang)

                    If StrLclRet(0) = "-1" Then
                        dsnew = New DataSet
                        dsnew = objthedll.FnXMLToDS(StrLclRet(1))
                        dsobj.Tables(strTblName).Rows(0).Item("HighLevel") = dsnew.Tables(0).Rows(0).Item("HighLevel")
                        dsobj.Tables(strTblName).Rows(0).Item("DHighLevel") = dsnew.Tables(0).Rows(0).Item("DHighLevel")
                    End If

                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                    StrRet(0) = "-1"
                    StrRet(1) = XMLStr

                Case "M"
                    ' M validates StringXml, the snapshot taken in FnAssgnEvToStr, so the check
                    ' sees the screen exactly as submitted.
                    ds = objthedll.FnXMLToDS(StringXml)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    ' On validation failure the reply has status 0 with the messages in the screen
                    ' XML, and no record is loaded.
                    StrLclRet = objBL.FnRecValdtn(XMLStr)

                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        StrRet(0) = "0"
                        StrRet(1) = StrLclRet(1)
                    Else
                        ' Looks for a pending queue entry for this key and branch. Status 6 adds
                        ' message P009 and returns the current screen; status 0 means none exists,
                        ' so the stored record is read; any other status shows the pending entry's
                        ' stored XML.
                        StrRet = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)

                        If StrRet(0) = "6" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strlang, "MSG"))
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        ElseIf StrRet(0) <> "0" Then
                            ' The queue result wraps the stored screen XML in the first cell of
                            ' its first row, so it is parsed twice to recover the screen dataset.
                            dsun = objthedll.FnXMLToDS(StrRet(1))
                            ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0)(0))
                            If (ds.Tables(0).Rows.Count > 0) Then
                                objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID)

                                Dim dsstat As New DataSet
                                ' SendToEdit, LstModBy and LstModDt from the record status fill
                                ' evRecModifiedStatus, evModifiedBy and evModifiedDate; if the
                                ' status call does not return -1 those entity variables keep their
                                ' parsed values. The same pattern repeats in the U, V and H
                                ' branches.
                                StrLclRet = objDAL.FnFetchRecStatus(strUnqID, ds.Tables(strTblName).Rows(0).Item("Sectorcode"))

                                If StrLclRet(0) = "-1" Then
                                    dsstat = objthedll.FnXMLToDS(StrLclRet(1))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                                End If
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                                ' Returns with StrRet(0) still holding the status given by
                                ' FnFetchFrmUnAuth rather than -1.
                                Return StrRet
                            End If
                        Else
                            ' No pending entry: the stored record is read by the key from the
                            ' request, and its first element is not checked before parsing the
                            ' second.
                            str1 = objDAL.Fngetdata(strScrID, strUnqID, sectorcode)
                            dsmod = objthedll.FnXMLToDS(str1(1))
                            ' TBLCONTROLDEF is copied from the request so the reply keeps its
                            ' control definition; a DataTable can belong to one DataSet only,
                            ' hence Copy before Tables.Add.
                            dt = dsobj.Tables("TBLCONTROLDEF").Copy
                            dsmod.Tables.Add(dt)
                            objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y")

                            Dim dsstat As New DataSet
                            StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dsmod.Tables(strTblName).Rows(0).Item("Sectorcode"))

                            If StrLclRet(0) = "-1" Then
                                dsstat = objthedll.FnXMLToDS(StrLclRet(1))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsmod, StrErrMsg)
                            StrRet(0) = "-1"
                            Return StrRet
                        End If
                    End If
                ' U opens a pending entry chosen by its HDU_PK_ID; dsobj is replaced by the queue
                ' result, and the screen XML stored in its first cell becomes the reply.
                Case "U"
                    strpkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strauth = objuna.FnGETUnAuth(strUnqID, strpkid)
                    dsobj = objthedll.FnXMLToDS(strauth(1))
                    dstest = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0))
                    ' strScrMVal is reset to the entry's own code so the status calls refer to
                    ' that record, not to the key the request carried.
                    strScrMVal = dstest.Tables(strTblName).Rows(0).Item("Sectorcode")
                    objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID)
                    Dim dsstat As New DataSet
                    StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dstest.Tables(strTblName).Rows(0).Item("Sectorcode"))
                    If StrLclRet(0) = "-1" Then
                        dsstat = objthedll.FnXMLToDS(StrLclRet(1))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    retstr = objXMLMsg.FuncSetXMLString(ColnEntVar, dstest, StrErrMsg)

                    StrRet(0) = "-1"
                    StrRet(1) = retstr
                ' V validates, then reads the stored record with FnViewdata; a status other than
                ' -1 from that read is passed back unchanged with its message on the current
                ' screen.
                Case "V"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnRecValdtn(objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))

                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "0"
                        StrRet(1) = StrLclRet(1)
                    Else
                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        strsel = objDAL.FnViewdata(strScrID, strUnqID, sectorcode, strlang)
                        If strsel(0) <> "-1" Then
                            StrErrMsg = strsel(1)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = strsel(0)
                        Else
                            dssel = objthedll.FnXMLToDS(strsel(1))
                            dt = dsobj.Tables("TBLCONTROLDEF").Copy
                            dssel.Tables.Add(dt)
                            objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y")

                            Dim dsstat As New DataSet
                            StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dssel.Tables(strTblName).Rows(0).Item("Sectorcode"))

                            If StrLclRet(0) = "-1" Then
                                dsstat = objthedll.FnXMLToDS(StrLclRet(1))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                            End If

                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssel, StrErrMsg)
                            StrRet(0) = "-1"
                        End If
                        Return StrRet
                    End If
                ' H validates, then reads the history row keyed by strhispkid, captured at the top
                ' of the method, and attaches the request's control table as M and V do.
                Case "H"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnRecValdtn(objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "0"
                        StrRet(1) = StrLclRet(1)
                    Else
                        strhis = objDAL.FnGetHist(strUnqID, strhispkid)
                        dshis = objthedll.FnXMLToDS(strhis(1))

                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dshis.Tables.Add(dt)

                        objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y")

                        Dim dsstat As New DataSet
                        StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dshis.Tables(strTblName).Rows(0).Item("Sectorcode"))

                        If StrLclRet(0) = "-1" Then
                            dsstat = objthedll.FnXMLToDS(StrLclRet(1))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                        End If

                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dshis, StrErrMsg)
                        StrRet(0) = -1
                        Return StrRet
                    End If
                ' G reopens a saved draft: the draft holds a whole screen XML, and its control key
                ' is overwritten with strpkid so a later GC or GF save addresses the same draft.
                Case "G"
                    strpkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strdrft = objDraft.FnGetDraft(strUnqID, strpkid)

                    ds = objthedll.FnXMLToDS(strdrft(1))
                    dsdrft = objthedll.FnXMLToDS(ds.Tables(0).Rows(0)(0))
                    dsdrft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strpkid

                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdrft, StrErrMsg)
                    StrRet(0) = -1

            End Select
            ' N, U and G reach this return; a tag matching no case returns whatever StrRet last
            ' held.
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try


    End Function

    ''' <summary>
    ''' Parses the request and saves by tag inside a ReadCommitted transaction: NC and GC insert, MC
    ''' modifies, A approves a pending entry, NF and GF save drafts, R rejects. Sub-steps set
    ''' strretval to 0 on failure and a branch commits only while it is still -1; AllowOverride is
    ''' passed through to the DAL insert and update calls.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()

        Try
            ' Nothing sets strretval back to -1 after a failure, so a single failing step forces
            ' the rollback path.
            strretval = "-1"
            StrRet(0) = "-1"

            Call FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN
                Case "NC", "GC"

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnRecValdtn(XMLStr)
                    ' FnChkApprv decides the path: status 0 writes the record as approved with
                    ' history (app Y, edit N, hist 1); any other status writes it unapproved and
                    ' editable (app N, edit Y, hist 0) and adds a queue entry.
                    If StrLclRet(0) = "-1" Then
                        strchkapp = objuna.FnChkApprv(strUnqID, strMnuID)
                        objDATxn.FuncBeginTransaction(strUnqID, Data.IsolationLevel.ReadCommitted)
                        TxnFlag = True

                        ds = objthedll.FnXMLToDS(StringXml)

                        ' The code is fetched again and passed through SetNextValue at save. If
                        ' the result differs from the code on the screen, the new one replaces it
                        ' in StringXml and strScrMVal, and P010 reports it. For example, a screen
                        ' showing code A saves under code B when FuncchkSecCode returns B.
                        sectorcode = FuncchkSecCode(strUnqID, "SECT")
                        If ds.Tables(0).Rows(0).Item("SectorCode") <> sectorcode Then
                            ds.Tables(0).Rows(0).Item("SectorCode") = sectorcode
                            StringXml = objthedll.FnDSToXML(ds)
                            strScrMVal = ds.Tables(strTblName).Rows(0).Item("SectorCode")
                            ' The SectorCode caption, joined to itself with a | separator, fills
                            ' the placeholders of message P010, and the assigned code is appended
                            ' after the text.
                            StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "SectorCode")
                            StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objthedll.FNReadResource("P010", strlang, "MSG"))
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", StrMsgParam & " " & sectorcode)
                        End If
                        ' The literal table name means this branch expects the data table to be
                        ' LON_tSectorType; DHighLevel is not sent to the DAL, and TBLCONTROLDEF is
                        ' dropped from a copy so only the data table is serialised.
                        ds.Tables("LON_tSectorType").Columns.Remove("DHighLevel")
                        dsnew = ds.Copy()
                        dsnew.Tables.Remove("TBLCONTROLDEF")

                        strXML = objthedll.FnDSToXML(dsnew)
                        objDAL.ScrXmlSchema = _ScrXmlSchema

                        ' Direct write; if the insert does not return -1, the transaction is
                        ' marked to roll back, otherwise P020 is appended.
                        If strchkapp(0) = "0" Then
                            app = "Y"
                            sedit = "N"
                            inthist = 1

                            StrLclRet = objDAL.FnInsSectorType(strUnqID, strScrID, strXML, strLogDt, strUsrID, app, sedit, inthist, _
                                                            strUnqID, AllowOverride, strMnuID, strOPRTN, strlang, strchkapp(0))

                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strlang, "MSG"))
                            End If
                        Else
                            ' Queued write: the record is inserted unapproved, then an
                            ' unauthorised entry holding the full screen XML is created under this
                            ' menu.
                            app = "N"
                            sedit = "Y"
                            inthist = 0

                            StrLclRet = objDAL.FnInsSectorType(strUnqID, strScrID, strXML, strLogDt, strUsrID, app, sedit, inthist, _
                                                            strUnqID, AllowOverride, strMnuID, strOPRTN, strlang, strchkapp(0))

                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strlang, "MSG"))
                            End If

                            ' With a parent screen, the parent's XML is queued under the parent
                            ' menu only when the parent has no pending entry (status 0). If that
                            ' insert fails, the child entry is skipped and the save rolls back. If
                            ' the parent already has an entry, only the child is queued.
                            If Not (_ParentMnuId = "") Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDt, _ParentXML)

                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDt, StringXml)
                                        If StrLclRet(0) <> "-1" Then
                                            strretval = "0"
                                        End If
                                    Else
                                        strretval = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDt, StringXml)

                                    If StrLclRet(0) <> "-1" Then
                                        strretval = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDt, StringXml)
                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                End If
                            End If
                        End If

                        ' GC saves from a draft, so the draft keyed by strpkid is deleted in the
                        ' same transaction; a failed delete rolls everything back and adds P027.
                        If strOPRTN = "GC" Then
                            StrLclRet = objDraft.FnDeleteDraft(strUnqID, strpkid)
                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "VALIDATION", objthedll.FNReadResource("P027", strlang, "MSG"))
                            End If
                        End If

                        If strretval = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            StrRet(0) = "-1"
                            TxnFlag = True
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            StrRet(0) = "0"
                            TxnFlag = True
                        End If
                    Else
                        StrErrMsg = StrLclRet(1)
                        StrRet(0) = StrLclRet(0)
                    End If

                    ' This branch returns early, so the common tail after the Select that rebuilds
                    ' StrRet(1) does not run for NC and GC.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                    ' The caller gets StrLclRet, not StrRet. Its first element is copied from
                    ' StrRet(0), the overall result of this branch.
                    StrLclRet(0) = StrRet(0)
                    Return StrLclRet

                Case "MC"
                    ' MC removes DHighLevel before validating; DataColumnCollection.Remove throws
                    ' when the column is missing, so the screen must carry it.
                    ds = objthedll.FnXMLToDS(StringXml)

                    ds.Tables(strTblName).Columns.Remove("DHighLevel")
                    strsdxml = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    resbol = objBL.FnRecValdtn(strsdxml)

                    If resbol(0) = "-1" Then

                        strConn = objBConfg.GetCnStr

                        strchkapp = objuna.FnChkApprv(strUnqID, strMnuID)
                        objDATxn.FuncBeginTransaction(strUnqID, Data.IsolationLevel.ReadCommitted)
                        TxnFlag = True
                        ' Approval not required: the record is updated in place with history.
                        ' Otherwise, with no pending entry the record is updated as editable and a
                        ' new entry inserted, parent first as in NC. With an entry already
                        ' pending, FnUpdateUnAuth overwrites it and the record itself is not
                        ' updated.
                        If strchkapp(0) = "0" Then
                            sedit = "N"
                            inthist = 1

                            ds = objthedll.FnXMLToDS(StringXml)
                            ds.Tables(strTblName).Columns.Remove("DHighLevel")
                            strXML = objthedll.FnDSToXML(ds)

                            StrLclRet = objDAL.FnUPDSectorType(strScrID, strUnqID, strXML, strLogDt, strUsrID, AllowOverride,
                                                        sedit, inthist, strMnuID, strOPRTN, strlang, strchkapp(0))
                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                            End If
                        Else

                            sedit = "Y"
                            inthist = 0

                            retval = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)

                            If retval(0) = "0" Then
                                ds = objthedll.FnXMLToDS(StringXml)
                                ds.Tables(strTblName).Columns.Add("LowLevel")
                                ds.Tables(strTblName).Columns.Remove("DHighLevel")
                                strXML = objthedll.FnDSToXML(ds)

                                StrLclRet = objDAL.FnUPDSectorType(strScrID, strUnqID, strXML, strLogDt, strUsrID, AllowOverride,
                                                             sedit, inthist, strMnuID, strOPRTN, strlang, strchkapp(0))
                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                End If
                                If Not (_ParentMnuId = "") Then
                                    StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID)
                                    If StrLclRet(0) = "0" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, _ParentXML)
                                        If StrLclRet(0) = "-1" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                            If StrLclRet(0) <> "-1" Then
                                                strretval = "0"
                                            End If
                                        Else
                                            strretval = "0"
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                        If StrLclRet(0) <> "-1" Then
                                            strretval = "0"
                                        End If
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                    If StrLclRet(0) <> "-1" Then
                                        strretval = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, StringXml, strUsrID, strLogDate)
                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                End If
                            End If
                        End If
                        ' On success P001 is appended and StrRet(0) keeps the -1 set at the start
                        ' of the method.
                        If strretval = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = True
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang, "MSG"))
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            StrRet(0) = "0"
                            TxnFlag = True
                        End If
                        StrLclRet(1) = StrErrMsg
                    Else
                        ' Validation failure returns status 0 with the validation messages; no
                        ' transaction is begun.
                        StrErrMsg = resbol(1)
                        StrRet(0) = "0"
                    End If
                ' A approves a pending entry. FnApprove status 1 carries the stored screen XML
                ' plus extra columns and leads to the update. Statuses 2 to 5 map to P014, P007,
                ' V040 and P008, and nothing is written.
                Case "A"
                    app = "Y"
                    sedit = "N"
                    inthist = 1

                    dsapp = objthedll.FnXMLToDS(StringXml)
                    ' Pk_ID in the data table is set to the control key and StringXml
                    ' re-serialised before the transaction starts.
                    dsapp.Tables(0).Rows(0).Item("Pk_ID") = strpkid
                    StringXml = objthedll.FnDSToXML(dsapp)
                    objDATxn.FuncBeginTransaction(strUnqID, Data.IsolationLevel.ReadCommitted)
                    TxnFlag = True
                    strchkapp = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrID, strUsrID, strLogDate)

                    If strchkapp(0) = "1" Then
                        dsOM = objthedll.FnXMLToDS(strchkapp(1))
                        ds1 = objthedll.FnXMLToDS(dsOM.Tables(0).Rows(0)(0))
                        ds = ds1.Copy()

                        ' Column 0 of the approval result holds the stored XML, and every later
                        ' column is copied onto the screen as a string column. For example, a
                        ' result with columns XML, A and B adds A and B with row 0's values.
                        For intcnt = 1 To dsOM.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsOM.Tables(0).Columns(intcnt).ToString, dsOM.Tables(0).Rows(0)(intcnt))
                        Next

                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        ' The record is updated as approved with history and the queue entry
                        ' deleted; commit and P003 need both to return -1, otherwise rollback and
                        ' E001.
                        ds.Tables(strTblName).Columns.Remove("DHighLevel")
                        ds.Tables(strTblName).Columns.Add("LowLevel")
                        strXML = objthedll.FnDSToXML(ds)
                        StrLclRet = objDAL.FnUPDSectorType(strScrID, strUnqID, strXML, strLogDt, strUsrID, AllowOverride,
                                                    sedit, inthist, strMnuID, strOPRTN, strlang, strchkapp(0))

                        retvalun = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)

                        If StrLclRet(0) = "-1" And retvalun(0) = "-1" Then
                            msgid = "P003"
                        Else
                            msgid = "E001"
                        End If
                        If StrLclRet(0) = "-1" And retvalun(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = True
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            StrRet(0) = "0"
                            TxnFlag = True
                        End If
                    ElseIf strchkapp(0) = "2" Then
                        msgid = "P014"
                    ElseIf strchkapp(0) = "3" Then
                        msgid = "P007"
                    ElseIf strchkapp(0) = "4" Then
                        msgid = "V040"
                    ElseIf strchkapp(0) = "5" Then
                        msgid = "P008"
                    End If
                    ' Message text here is read with an empty language argument, unlike most other
                    ' branches, which pass strlang.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, msgid, "PROCESS", objthedll.FNReadResource(msgid, "", "MSG"))
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                ' NF stores the screen as a new draft; -1 commits with P005, any other status
                ' rolls back with P026.
                Case "NF"

                    objDATxn.FuncBeginTransaction(strUnqID, Data.IsolationLevel.ReadCommitted)
                    TxnFlag = True
                    ' StrRet is replaced by the draft call's own array, so its first element
                    ' becomes the method's status.
                    StrRet = objDraft.FnInsertDraft(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, StringXml, strUsrID, strLogDate)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "", "MSG"))
                        StrRet(1) = StrErrMsg
                        ' StrRet(1) set here is replaced by the common tail after the Select,
                        ' which rebuilds it from dsobj.
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)


                        StrRet(0) = "-1"
                    Else

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "ERROR", objthedll.FNReadResource("P026", strlang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = True
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = True

                    End If
                ' GF overwrites the draft keyed by strpkid with the current screen, with the same
                ' P005/P026 and commit/rollback rule as NF.
                Case "GF"

                    objDATxn.FuncBeginTransaction(strUnqID, Data.IsolationLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objDraft.FnUpdateDraft(strUnqID, strpkid, strDispFlds, StringXml, strUsrID, strLogDate)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "", "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "ERROR", objthedll.FNReadResource("P026", strlang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = True
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = True
                    End If
                ' R rejects: the queue entry is rejected and the record updated with edit flag R,
                ' passing the literal R where other branches pass the approval status. Either
                ' failure rolls back with E001; success commits with P004.
                Case "R"
                    sedit = "R"
                    inthist = 0
                    objDATxn.FuncBeginTransaction(strUnqID, Data.IsolationLevel.ReadCommitted)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                    If StrLclRet(0) <> "-1" Then
                        strretval = "0"
                    End If

                    ds = objthedll.FnXMLToDS(StringXml)
                    ds.Tables(strTblName).Columns.Remove("DHighLevel")
                    strXML = objthedll.FnDSToXML(ds)

                    StrLclRet = objDAL.FnUPDSectorType(strScrID, strUnqID, strXML, strLogDt, strUsrID, AllowOverride, sedit, inthist, strMnuID, strOPRTN, strlang, "R")

                    If StrLclRet(0) <> "-1" Then
                        strretval = "0"
                    End If
                    If strretval = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strlang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = True
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                        objDATxn.FuncRollbackTransaction(strUnqID)
                        StrRet(0) = "0"
                        TxnFlag = True
                    End If

            End Select

            ' Common tail for every branch except NC and GC: the reply is rebuilt from dsobj with
            ' all accumulated messages, so XML set inside a branch is overwritten here.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)

            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' When TxnFlag is set, a rollback is requested here before the connection closes, and
            ' this path is also taken when an exception leaves the method.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ' Control Events
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        ' Reparses the screen into a local dataset and sets the evTASKNAME entity variable from
        ' LowLevel in the first row of the first table, then returns the screen with status -1.
        Dim ds As New DataSet
        Dim str(2) As String
        Call objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

        ' Only the exact value Y selects TSK_HighLevel_ENB; N, empty or any other value selects
        ' TSK_HighLevel_DSB.
        If ds.Tables(0).Rows(0).Item("LowLevel") = "Y" Then
            Call FnChangeColValues("evTASKNAME", "TSK_HighLevel_ENB")
        Else
            Call FnChangeColValues("evTASKNAME", "TSK_HighLevel_DSB")
        End If

        str(0) = "-1"
        str(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
        Return str
    End Function

    ''' <summary>
    ''' Prepares the initial screen: parses the request into dsobj and copies the branch id into
    ''' OprBrID of TBLCONTROL before returning status -1.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String) As String()
        Dim StrRetVal() As String = New String(2) {}
        Dim DS, dsxml As New DataSet

        Try
            dsobj = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            ' A second parse without the schema yields the entity variables as a table, from which
            ' evBrId is read, the same pattern FnAssgnEvToStr uses.
            objXMLMsg.FuncGetXMLString(XMLStr, DS, dsxml, StrErrMsg)
            dsobj.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = DS.Tables(0).Rows(0).Item("evBrId")

            StrRetVal(0) = "-1"
            StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

            Return StrRetVal
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds its own connection id from evUsrId, evMnuId and the space-stripped evDateTime, the
    ''' same form FnAssgnEvToStr uses, and returns the list items for strPurpose serialised as XML.
    ''' It also sets the shared strScrID field to the menu id.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim ds, dsxml As New DataSet
        Try
            dsxml = New DataSet
            objXMLMsg.FuncGetXMLString(strxml, ds, dsxml, StrErrMsg)

            strUsrID = ds.Tables(0).Rows(0).Item("evUsrId")
            strScrID = ds.Tables(0).Rows(0).Item("evMnuId")
            strunqdt = ds.Tables(0).Rows(0).Item("evDateTime")
            strunqdt = Replace(strunqdt, " ", "")
            strUnqID = strUsrID & strScrID & strunqdt

            dsxml = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(dsxml)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Converts LowLevel in the first row between flag and numeric forms: Y to 1, N to 0, 0 to N, 1
    ''' to Y; any other value is left unchanged. ElseIf stops at the first match, so one call
    ''' converts in one direction only.
    ''' </summary>
    Public Function FnChangeIntBool(ByVal ds As DataSet) As DataSet

        If ds.Tables(0).Rows(0).Item("LowLevel") = "Y" Then
            ds.Tables(0).Rows(0).Item("LowLevel") = 1
        ElseIf ds.Tables(0).Rows(0).Item("LowLevel") = "N" Then
            ds.Tables(0).Rows(0).Item("LowLevel") = 0
        ElseIf ds.Tables(0).Rows(0).Item("LowLevel") = "0" Then
            ds.Tables(0).Rows(0).Item("LowLevel") = "N"
        ElseIf ds.Tables(0).Rows(0).Item("LowLevel") = "1" Then
            ds.Tables(0).Rows(0).Item("LowLevel") = "Y"
        End If
        Return ds
    End Function

    ''' <summary>
    ''' Returns Value from the first row of GetNextValue's result for strPurpose; an empty result
    ''' falls through and the function returns Nothing.
    ''' </summary>
    Public Function FuncGenSecCode(ByVal strunqid As String, ByVal strPurpose As String) As String
        Dim strValue As String
        Dim dsxml, dsval As DataSet

        Try
            dsxml = New DataSet
            dsval = New DataSet

            dsxml = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose))

            If dsxml.Tables.Count > 0 Then
                If dsxml.Tables(0).Rows.Count > 0 Then

                    strValue = dsxml.Tables(0).Rows(0).Item("Value")

                    Return strValue
                End If
            End If

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the current value from GetNextValue, passes it to SetNextValue and returns the Value
    ''' that second call reports; an empty first result returns Nothing.
    ''' </summary>
    Public Function FuncchkSecCode(ByVal strunqid As String, ByVal strPurpose As String) As String
        Dim strValue, stroldval As String
        Dim dsxml, dsval As DataSet

        Try
            dsxml = New DataSet
            dsval = New DataSet

            dsxml = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose))
            If dsxml.Tables.Count > 0 Then
                If dsxml.Tables(0).Rows.Count > 0 Then
                    stroldval = dsxml.Tables(0).Rows(0).Item("Value")
                    dsval = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strunqid, stroldval, strPurpose))
                    strValue = dsval.Tables(0).Rows(0).Item("Value")
                    Return strValue

                End If
            End If

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String) As String()

    End Function

    '' set up global variables from environment variables

    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)

        Try

            ' DS is replaced by a fresh dataset and filled from the message, then the shared
            ' request fields are set from the entity variables and screen data. The first table
            ' must contain SectorCode and SectorName, and TBLCONTROLDEF must have a row, otherwise
            ' the exception propagates.
            DS = New DataSet
            Dim ds1, dxml As New DataSet
            Call objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            Call objXMLMsg.FuncGetXMLString(strXML, ds1, dxml, StrErrMsg)
            strUsrID = ds1.Tables(0).Rows(0).Item("evUsrId")
            strScrID = ds1.Tables(0).Rows(0).Item("evScrId")
            strOPRTN = ds1.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = ds1.Tables(0).Rows(0).Item("evMnuId")
            strLogDt = ds1.Tables(0).Rows(0).Item("evDateTime")
            ' strLogDt and strLogDate hold the same timestamp; different save calls pass one or
            ' the other.
            strLogDate = ds1.Tables(0).Rows(0).Item("evDateTime")
            strunqdt = ds1.Tables(0).Rows(0).Item("evDateTime")
            strunqdt = Replace(strunqdt, " ", "")
            ' The first table's name becomes strTblName, so the data table must come before
            ' TBLCONTROLDEF in the parsed screen.
            strTblName = DS.Tables(0).TableName
            strlang = ds1.Tables(0).Rows(0).Item("evUsrBrwLang")
            strKyFlds = DS.Tables(0).Columns("SectorCode").ColumnName
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("SectorCode")
            ' StringXml is a string snapshot, so later edits to dsobj do not reach it unless it is
            ' re-serialised, as the NC and A branches do.
            StringXml = objthedll.FnDSToXML(DS)
            strConn = objBConfg.GetCnStr
            ' Example: user U1, menu M2 and evDateTime "10:00 AM" give the connection id
            ' "U1M210:00AM".
            strUnqID = strUsrID & strMnuID & strunqdt
            strpkid = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            StrOprBrID = ds1.Tables(0).Rows(0).Item("evBrId")
            strDispFlds = DS.Tables(strTblName).Rows(0).Item("SectorName")

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets INNERTEXT of every entity variable whose NAME equals ItemName. A Collection item cannot
    ''' be replaced by key, so it is removed and re-added. With Uppend the new text is joined to the
    ''' old, so "TSK_" plus "A" gives "TSK_A". ColnEntVar must already be filled, or UBound throws.
    ''' </summary>
    Private Function FnChangeColValues(ByVal ItemName As String, ByVal ItemValue As String, Optional ByVal Uppend As Boolean = False)
        Dim intRef As Integer
        Dim objval As Object
        Try
            For intRef = 0 To UBound(ColnEntVar)
                If ColnEntVar(intRef).Item("NAME") = ItemName Then
                    objval = ColnEntVar(intRef).Item("INNERTEXT")
                    ColnEntVar(intRef).Remove("INNERTEXT")
                    If Uppend = True Then
                        ColnEntVar(intRef).Add(objval + ItemValue, "INNERTEXT")
                    Else
                        ColnEntVar(intRef).Add(ItemValue, "INNERTEXT")
                    End If
                End If
            Next

        Catch ex As Exception

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column to the first table and sets it in row 0; a name already present in that
    ''' table throws DuplicateNameException, so extra approval columns must not share names with
    ''' screen columns.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))

            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Schema used to parse incoming screens and handed to the BL and DAL objects before validation
    ''' and reads.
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
    ''' Caption XML handed to validation, and read by FnSetToDB to name the SectorCode field in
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
    ''' <summary>
    ''' Screen XML queued under the parent menu id when FnSetToDB finds no pending parent entry for
    ''' the same key.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

End Class
