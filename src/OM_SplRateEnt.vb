#Region "Imports"
Imports System.Xml
Imports System.Data.SqlClient
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_Loans
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.BL_Loans
Imports WELNONOFRW.FRW.TTSeqCreator
Imports tt = TTDataAccess.FRW.TTDataAccess.DAComCon
#End Region

''' <summary>
''' Serves one screen whose record lives in the SAM_tSplRateMst table. FnFetchFrmDB loads data for
''' display and FnSetToDB writes changes, and each picks its path from the operation tag read into
''' strmode. Both call FnAssgnEvToStr first, which fills the shared fields (mode, user, menu,
''' connection key, record key, screen XML) that every later step reads. Both then open a connection
''' keyed by strunqid and close it in Finally. A write goes straight to the master table or into the
''' pending queue handled by objuna, depending on FnChkApprv, and drafts are kept through objdraft.
''' </summary>
Public Class OM_SplRateEnt

#Region "Private Variable Declaration"

    ''' <summary>
    ''' Running message document. FuncAppendMessage adds entries to it, and every reply built by
    ''' FuncSetXMLString embeds it. Nothing in this class resets it, so messages appended during one
    ''' call are still present if the same instance handles another call.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Set by the caller through ScrXmlSchema. It is handed to the XML parser in FnAssgnEvToStr,
    ''' FnInitPage and FnCallFrmUIEvent, and copied onto objbl (and onto objdal in approval) before
    ''' validation or update.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    'Screen XML and the Unique Id creation
    Private strscreenxml As String
    ''' <summary>
    ''' Connection string, filled from objconfig.GetCnStr in FnAssgnEvToStr before any connection is
    ''' opened.
    ''' </summary>
    Private strconn As String
    ''' <summary>
    ''' Key for the connection and transaction held by objDATxn, built in FnAssgnEvToStr from user
    ''' id, screen id and request date-time. Every data, queue, draft and sequence call in this
    ''' class passes it.
    ''' </summary>
    Private strunqid As String
    ''' <summary>
    ''' Three-slot result used by FnSetToDB: slot 0 is the status code and slot 1 the reply XML.
    ''' Calls such as FnChkApprv, FnInsertDraft and FnUpdateDraft replace the whole array, so its
    ''' length then follows what the callee returned.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft As String
    Private strstatus As String
    ''' <summary>
    ''' Scratch result of validation and data-layer calls. In several branches its slot 0 decides
    ''' commit or rollback, and slot 1 carries the reply.
    ''' </summary>
    Private StrLclRet(2) As String

    Private strchanges As String
    Private struniqueid As String
    ''' <summary>
    ''' Operation tag from evOprtnTag; it selects the branch in both FnFetchFrmDB and FnSetToDB.
    ''' </summary>
    Private strmode As String
    Private strCrtdBy As String
    Private strScrChangXML As String
    ''' <summary>
    ''' SplRateID of the current record. Pending queue entries are stored and looked up under this
    ''' key together with menu id and branch id.
    ''' </summary>
    Private strScrMVal As String



    'Global User Variable
    Private strScrID As String
    Private strUsrID As String
    Private strKyFlds As String
    ''' <summary>
    ''' HDU_PK_ID from TBLCONTROLDEF; identifies the draft, pending entry or history rows in the G,
    ''' U, H, GC and GF paths.
    ''' </summary>
    Private strPKID As String
    ''' <summary>
    ''' Name of the first table of the parsed screen dataset; used to read SplRateID and captions.
    ''' </summary>
    Private strTblName As String
    Private strid As String
    Private strMsgID As String
    Private strlinkid As String
    Private strMnuID As String
    Private strxml As String
    Private stropbrid As String
    ''' <summary>
    ''' SplRateName of the current record, stored as the display field with pending and draft
    ''' entries.
    ''' </summary>
    Private strdispfld As String
    ''' <summary>
    ''' Entity variable collections filled when request XML is parsed and read back when a reply is
    ''' serialised. FnChngEntColValues edits them to push record-status values to the screen.
    ''' </summary>
    Private colnEntVar() As Microsoft.VisualBasic.Collection
    Private colparam As Collection
    Private colln As Collection
    Private dss As DataSet
    Private DsMst As New DataSet
    Private objds As New DataSet
    Private dsnew As New DataSet
    Private dsobj As New DataSet
    Private objds1 As New DataSet
    Private dsapp As New DataSet
    Private dsby As New DataSet
    Private dsdraft As New DataSet
    Private ds As New DataSet
    Private dsHis As New DataSet
    Private dssel As New DataSet
    Private ds1 As New DataSet
    Private dssupd As New DataSet
    ''' <summary>
    ''' True while a transaction begun in FnSetToDB is open. Each branch clears it after commit or
    ''' rollback, so the Finally rollback only runs when an exception escaped between begin and end.
    ''' </summary>
    Private TxnFlag As Boolean
    Private tranmode1, tranmode2 As Boolean
    Private StrMsgParam As String

    Private strerrmsg1 As String
    Private strlogtime As String
    Private strDtTime As String
    ''' <summary>
    ''' When non-empty, a new record (NC or GC) that needs approval is first queued under this
    ''' parent menu with _ParentXML.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    Dim objdal As New DAL_Loans.DAL_SplRateEnt
    Dim objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objtheysdll As New StrManip
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Connection and transaction manager; every call on it is keyed by strunqid.
    ''' </summary>
    Dim objDATxn As New tt
    Dim objthedll As New StrManip
    Dim objconfig As New CBS_Config
    Dim objbl As New BL_Loans.BL_SplRateEnt
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim strLang As String

#End Region


    ''' <summary>
    ''' Loads screen data for display according to strmode. It returns three slots: slot 0 is "-1"
    ''' when data was produced and "1" with validation or process messages otherwise, and slot 1 is
    ''' screen XML built from colnEntVar and the chosen dataset. The local StrRet hides the field of
    ''' the same name.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()
        Dim strOpbrid As String
        Dim StrRet() As String
        Try
            ReDim StrRet(2)
            ' Must run first: it sets strmode, strunqid, strTblName, strPKID and dsobj, which
            ' every branch below reads.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' Captured before the N branch overwrites SplRateID. The other branches use it as the
            ' lookup key for FnFetchRecStat and Fngetdata.
            strOpbrid = dsobj.Tables(strTblName).Rows(0)("SplRateID")
            ' Opened once for all branches; Finally closes it whichever branch returns.
            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode
                Case "N"
                    ' N: the new record gets the next sequence value under purpose "SPR" and the
                    ' current high level, and is returned without validation.
                    dsobj.Tables(strTblName).Rows(0)("SplRateID") = FuncGenRateId(strunqid, "SPR")
                    dsobj.Tables(strTblName).Rows(0)("HighLevel") = objdal.FuncFetchHlvl(strunqid)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = XMLStr
                    Return StrRet
                Case "M"
                    Dim DsMod As New DataSet
                    Dim DsCustmod As New DataSet
                    ' Re-parsed from strscreenxml, which FnAssgnEvToStr built from the request, so
                    ' DsMod holds the submitted values.
                    DsMod = objthedll.FnXMLToDS(strscreenxml, "")
                    objbl.ScrXmlSchema = Me.ScrXmlSchema
                    objbl.ScrXmlCaption = Me.ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, DsMod, StrErrMsg)
                    ' In this branch a "-1" from FnRecValdtn is treated as failure: its slot 1
                    ' becomes the message document and the status becomes "1". "1" continues, and
                    ' any other value returns its message with status "1".
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsMod, StrErrMsg)
                        Return (StrLclRet)
                    Else
                        If StrLclRet(0) = "1" Then
                            Dim DsExpData As New DataSet
                            ' Looks for a pending entry for this menu, record key and branch. "6"
                            ' yields message P009. "0" means no pending entry, so the master table
                            ' is read. Any other code means an entry exists whose payload sits in
                            ' the first cell.
                            StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, Me.stropbrid)
                            If StrRet(0) = "6" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsMod, StrErrMsg)
                            Else
                                If StrRet(0) <> "0" Then
                                    ' The pending payload is XML nested in XML: the outer
                                    ' document's first cell holds the record document, so it is
                                    ' parsed a second time on the next line.
                                    DsExpData = objthedll.FnXMLToDS(StrRet(1), "")
                                    DsMod = objthedll.FnXMLToDS(DsExpData.Tables(0).Rows(0)(0), "")
                                    ' When the nested record has no rows, no Return runs here and
                                    ' control reaches the final Return with StrRet as
                                    ' FnFetchFrmUnAuth left it.
                                    If DsMod.Tables(0).Rows.Count > 0 Then
                                        ' Record-status refresh, repeated in U, V and H:
                                        ' FnReturnRecStatusEnt updates the entity variables, then
                                        ' SendToEdit, LstModBy and LstModDt from FnFetchRecStat
                                        ' are copied into evRecModifiedStatus, evModifiedBy and
                                        ' evModifiedDate.
                                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                        Dim DsDatas As DataSet
                                        DsDatas = New DataSet
                                        ' Slot 0 "1" means a status row was returned; otherwise
                                        ' the entity variables keep their values.
                                        StrLclRet = objdal.FnFetchRecStat(strunqid, strOpbrid)
                                        If StrLclRet(0) = "1" Then
                                            DsDatas = objthedll.FnXMLToDS(StrLclRet(1), "")
                                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", DsDatas.Tables(0).Rows(0)("SendToEdit"))

                                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", DsDatas.Tables(0).Rows(0)("LstModBy"))
                                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", DsDatas.Tables(0).Rows(0)("LstModDt"))

                                        End If
                                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsMod, StrErrMsg)
                                        Return StrRet
                                    End If
                                Else
                                    'get the data from master table
                                    Dim strout() As String = objdal.Fngetdata(strScrID, strunqid, strOpbrid)
                                    ' Fngetdata reports a found record with any slot 0 other than
                                    ' "1"; "1" leads to message V017 below.
                                    Dim dsdata As New DataSet
                                    Dim dtctrl As New DataTable
                                    If strout(0) <> "1" Then
                                        dsdata = objthedll.FnXMLToDS(strout(1), "")
                                        ' A copy is required because a DataTable can belong to
                                        ' only one DataSet, and Tables.Add throws if the table is
                                        ' still owned by dsobj.
                                        dtctrl = dsobj.Tables("TBLCONTROLDEF").Copy
                                        dsdata.Tables.Add(dtctrl)
                                        ' Called with "Y" where the pending path passes "N"; this
                                        ' is the only difference between the two status refreshes.
                                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")

                                        Dim DsDatasnew As DataSet
                                        DsDatasnew = New DataSet
                                        StrLclRet = objdal.FnFetchRecStat(strunqid, strOpbrid)
                                        If StrLclRet(0) = "1" Then
                                            DsDatasnew = objthedll.FnXMLToDS(StrLclRet(1), "")
                                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", DsDatasnew.Tables(0).Rows(0)("SendToEdit"))

                                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", DsDatasnew.Tables(0).Rows(0)("LstModBy"))
                                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", DsDatasnew.Tables(0).Rows(0)("LstModDt"))

                                        End If
                                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdata, StrErrMsg)
                                        StrRet(0) = "-1"
                                        Return StrRet
                                    Else
                                        StrRet(0) = "1"
                                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsMod, StrErrMsg)
                                        Return StrRet
                                    End If
                                End If

                            End If
                        Else
                            ' Any validation result other than "-1" or "1" returns its message
                            ' with status "1".
                            StrErrMsg = StrLclRet(1)
                            StrRet(0) = "1"
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsMod, StrErrMsg)
                        End If
                    End If
                Case "U"
                    ' U: loads the pending entry named by HDU_PK_ID and shows it.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim strunable() As String
                    Dim strunauth As String
                    Dim dsunatmp As New DataSet
                    strunable = objuna.FnGETUnAuth(strunqid, strPKID)
                    ' dsobj is replaced by the outer pending document, and the record document is
                    ' parsed from its first cell.
                    dsobj = objthedll.FnXMLToDS(strunable(1), "")
                    dsunatmp = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    ' The key now comes from the pending record rather than the request, so the
                    ' status lookup matches the queued entry.
                    strOpbrid = dsunatmp.Tables("SAM_tSplRateMst").Rows(0)("SplRateID")
                    Dim DsDatas As New DataSet
                    StrLclRet = objdal.FnFetchRecStat(strunqid, strOpbrid)
                    If StrLclRet(0) = "1" Then
                        DsDatas = objthedll.FnXMLToDS(StrLclRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", DsDatas.Tables(0).Rows(0)("SendToEdit"))

                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", DsDatas.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", DsDatas.Tables(0).Rows(0)("LstModDt"))

                    End If
                    ' No early return: the result reaches the final Return with status "-1".
                    strunauth = objxmlmsg.FuncSetXMLString(colnEntVar, dsunatmp, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = strunauth
                ' V: validates, then reads the master record; a lookup result of "1" yields
                ' message P019.
                Case "V"
                    Dim DsModVal As New DataSet
                    Dim Dtctrl As New DataTable

                    objDATxn.FuncCreateConnection(strunqid, strconn)

                    objbl.ScrXmlSchema = Me.ScrXmlSchema
                    objbl.ScrXmlCaption = Me.ScrXmlCaption

                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return (StrLclRet)
                    End If
                    ' Looked up by the SplRateID the request carried (captured on entry).
                    Dim StrVal() As String = objdal.Fngetdata(strScrID, strunqid, strOpbrid)
                    If StrVal(0) <> "1" Then
                        DsModVal = objthedll.FnXMLToDS(StrVal(1), "")
                        Dtctrl = dsobj.Tables("TBLCONTROLDEF").Copy
                        DsModVal.Tables.Add(Dtctrl)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        Dim DsDatas As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strOpbrid)
                        If StrLclRet(0) = "1" Then
                            DsDatas = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", DsDatas.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", DsDatas.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", DsDatas.Tables(0).Rows(0)("LstModDt"))

                        End If
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsModVal, StrErrMsg)
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If


                ' H: validates, then reads history rows for HDU_PK_ID; a result of "1" yields
                ' message V017.
                Case "H"
                    Dim DsHisVal As New DataSet
                    Dim Dtctrl As New DataTable

                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    objbl.ScrXmlSchema = Me.ScrXmlSchema
                    objbl.ScrXmlCaption = Me.ScrXmlCaption


                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))

                    If StrLclRet(0) = "-1" Then
                        StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "SplRateID")
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return (StrLclRet)
                    End If

                    ' History is keyed by HDU_PK_ID, while the status refresh below still uses the
                    ' request's SplRateID.
                    Dim StrVal() As String = objdal.FnGetHist(strunqid, strPKID)
                    If StrVal(0) <> "1" Then
                        DsHisVal = objthedll.FnXMLToDS(StrVal(1), "")

                        Dtctrl = dsobj.Tables("TBLCONTROLDEF").Copy
                        DsHisVal.Tables.Add(Dtctrl)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")

                        Dim DsDatas As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strOpbrid)
                        If StrLclRet(0) = "1" Then
                            DsDatas = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", DsDatas.Tables(0).Rows(0)("SendToEdit"))

                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", DsDatas.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", DsDatas.Tables(0).Rows(0)("LstModDt"))

                        End If

                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsHisVal, StrErrMsg)
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return (StrRet)
                    End If


                ' G: reopens a saved draft by HDU_PK_ID.
                Case "G"

                    Dim DsDraft As New DataSet
                    Dim DsDraftInto As New DataSet

                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    Dim StrMst As String()
                    StrMst = objdraft.FnGetDraft(strunqid, strPKID)
                    DsDraft = objthedll.FnXMLToDS(StrMst(1), "")
                    ' The draft payload is nested XML in the first cell, parsed the same way as
                    ' pending entries.
                    DsDraftInto = objthedll.FnXMLToDS(DsDraft.Tables(0).Rows(0)(0), "")
                    ' Writing the key back into the draft's control row lets a later GF save
                    ' update this same draft.
                    DsDraftInto.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsDraftInto, StrErrMsg)
                    StrRet(0) = -1
            End Select
            Return StrRet
        Catch ex As Exception
            ' Rethrows with the original stack; the connection is still closed in Finally.
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

    ''' <summary>
    ''' Persists the submitted screen according to strmode: NC/GC create, MC modify, A approve
    ''' pending, R reject, and NF/GF insert or update a draft. AllowOverride is passed to the data
    ''' layer unchanged. It returns status in slot 0 and screen XML with the accumulated messages in
    ''' slot 1; NC/GC return StrLclRet instead of StrRet.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()

        Try
            Dim DsSetDraft As New DataSet
            Dim strapp, strhighlvl, strok, stronc As String
            Dim strout() As String
            Dim structxml, strmodxml, StrParam, strxml1, strxml2 As String
            ' Starts at "-1" and is set to "0" as soon as any step returns something other than
            ' "-1". NC/GC and MC commit only while it is still "-1". Example: the master insert
            ' returns "-1" but the queue insert returns "0", so TxnStatus becomes "0" and
            ' everything is rolled back.
            Dim TxnStatus As String = "-1"
            Dim strunauth3, strunauth4, strdeinto, strdeout() As String
            Dim strerr As String
            StrRet(0) = "-1"

            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            '======================= NEW CASE START =========================================

            Select Case strmode

                ' NC creates a new record; GC does the same from a draft and then deletes that
                ' draft.
                Case "NC", "GC"
                    ' Defaults for the path that needs approval: not approved, high level "Y".
                    strapp = "N"
                    strhighlvl = "Y"
                    Dim DsMod As New DataSet
                    Dim DsCustmod As New DataSet
                    DsMod = objthedll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, DsMod, StrErrMsg)
                    objbl.ScrXmlSchema = Me.ScrXmlSchema
                    objbl.ScrXmlCaption = Me.ScrXmlCaption
                    ' In this branch a "-1" from FnRecValdtn lets the save proceed; otherwise its
                    ' slot 1 becomes the message document and the status becomes "1", with no
                    ' transaction opened.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        ' RepeatableRead transaction; TxnFlag lets Finally roll it back if
                        ' anything below throws.
                        objDATxn.FuncBeginTransaction(strunqid, tt.UdtTransactionLevel.RepeatableRead)
                        TxnFlag = True

                        ' Reconciles the submitted id with the sequence. Example: the screen sent
                        ' "100" and the sequence reports Changed with Value "101". The row,
                        ' strscreenxml and strScrMVal then all switch to "101", and message P010
                        ' reports the new id.
                        strok = FuncGenRateIDChk(strunqid, DsMod.Tables(0).Rows(0)("SplRateID"), "SPR")
                        If DsMod.Tables(0).Rows(0)("SplRateID") <> strok Then
                            DsMod.Tables(0).Rows(0)("SplRateID") = strok
                            ' Refreshed so that queue entries and drafts store the reassigned id.
                            strscreenxml = objthedll.FnDSToXML(DsMod)
                            strScrMVal = DsMod.Tables(0).Rows(0)("SplRateID")
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "SplRateID") 'Read caption from screen xml
                            ' The caption is passed twice, joined by "|", as the two parameters of
                            ' message P010.
                            StrMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objthedll.FNReadResource("P010", strLang, "MSG")) 'Assign caption with msg resource
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", StrMsgParam & " : " & strok, "") 'Assign values to parameters
                        End If

                        ' FnChkApprv slot 0 "0" means direct posting: the record is stamped as
                        ' approved by "Auto" at the request time, with approval "Y", high level
                        ' "N" and status argument 1.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        If StrRet(0) = "0" Then
                            ' DHighLevel must be present in the screen data, since Columns.Remove
                            ' throws when the column is missing.
                            DsMod.Tables(0).Columns.Remove("DHighLevel")
                            ' FnAssignToDS adds new columns, so it throws if the screen XML
                            ' already carries LSTAPPRVDBY or LSTAPPRVDDT.
                            FnAssignToDS(DsMod, "LSTAPPRVDBY", "Auto")
                            FnAssignToDS(DsMod, "LSTAPPRVDDT", strDtTime)
                            strmodxml = objthedll.FnDSToXML(DsMod)
                            'Data is posted into the master table

                            strapp = "Y"
                            strhighlvl = "N"

                            StrLclRet = objdal.FnInsRateMst(strunqid, strMnuID, strmodxml, strDtTime, strUsrID, strapp, strhighlvl, 1, AllowOverride, strmode, strLang)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"), "")
                                StrRet(0) = "-1"
                            Else
                                TxnStatus = "0"
                            End If
                        Else
                            ' Approval required: the master row is inserted with approval "N",
                            ' high level "Y" and status 0, then an entry is queued for approval.
                            DsMod.Tables(0).Columns.Remove("DHighLevel")
                            strmodxml = objthedll.FnDSToXML(DsMod)
                            StrLclRet = objdal.FnInsRateMst(strunqid, strMnuID, strmodxml, strDtTime, strUsrID, strapp, strhighlvl, 0, AllowOverride, strmode, strLang)

                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                                StrRet(0) = "-1"
                            Else
                                TxnStatus = "0"
                            End If
                            ' With a parent menu, a parent that has no pending entry for this key
                            ' ("0") gets one first, holding _ParentXML. This record's own entry is
                            ' added only when that parent insert returns "-1". If the parent
                            ' already has an entry, only the own entry is queued.
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            TxnStatus = "0"
                                        End If
                                    Else
                                        TxnStatus = "0"
                                    End If

                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        TxnStatus = "0"
                                    End If
                                End If


                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    TxnStatus = "0"
                                End If
                            End If
                        End If
                        ' For GC, the draft named by strPKID is deleted in the same transaction; a
                        ' result other than "-1" forces rollback and adds message P027.
                        If strmode = "GC" Then
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                TxnStatus = "0"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strLang, "MSG"), "")
                            End If
                        End If
                        ' Commits only when every step returned "-1". Otherwise it rolls back and
                        ' reports status "0" in both result arrays.
                        If TxnStatus = "-1" Then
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
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                    End If
                    ' NC/GC return here with StrLclRet, bypassing the common tail at the end of
                    ' the method.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                ' MC: applies a modification to an existing record.
                Case "MC"
                    'Data is updated into the master table
                    Dim DsMod As New DataSet
                    ' Status 0 is passed to every master update made by this branch.
                    Dim intRecModStatus As Integer = 0
                    Dim StrChkUnauth() As String
                    strapp = "Y"
                    DsMod = objthedll.FnXMLToDS(strscreenxml, "")
                    strxml2 = objxmlmsg.FuncSetXMLString(colnEntVar, DsMod, StrErrMsg)
                    objbl.ScrXmlSchema = Me.ScrXmlSchema
                    objbl.ScrXmlCaption = Me.ScrXmlCaption

                    ' Unlike NC, this branch proceeds only when FnRecValdtn returns "1"; any other
                    ' result returns its message with status "1".
                    StrChkUnauth = objbl.FnRecValdtn(strunqid, strxml2)

                    If StrChkUnauth(0) = "1" Then
                        strconn = objsys.GetCnStr
                        objDATxn.FuncBeginTransaction(strunqid, tt.UdtTransactionLevel.RepeatableRead)
                        TxnFlag = True
                        Dim StrFetchUnauth() As String
                        StrChkUnauth = objuna.FnChkApprv(strunqid, strMnuID)
                        ' DHighLevel is removed and the XML is re-serialised before either path
                        ' below uses strxml2.
                        DsMod.Tables(0).Columns.Remove("DHighLevel")
                        strxml2 = objthedll.FnDSToXML(DsMod)
                        ' Direct posting: modifier and time are stamped on the row and the master
                        ' is updated at once.
                        If StrChkUnauth(0) = "0" Then
                            FnAssignToDS(DsMod, "LSTMODBY", strUsrID)
                            FnAssignToDS(DsMod, "LSTMODDT", strDtTime)
                            strxml2 = objthedll.FnDSToXML(DsMod)
                            StrLclRet = objdal.FnUpdRateMSt(strMnuID, strunqid, strxml2, strDtTime, strUsrID, AllowOverride, strapp, intRecModStatus, strmode, strLang)
                            If StrLclRet(0) <> "-1" Then
                                TxnStatus = "0"
                            End If
                        Else
                            ' Approval required: with no pending entry ("0"), the master is
                            ' updated and a new queue entry inserted; with an existing entry, that
                            ' entry is overwritten in place.
                            StrFetchUnauth = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            If StrFetchUnauth(0) = "0" Then

                                StrLclRet = objdal.FnUpdRateMSt(strMnuID, strunqid, strxml2, strDtTime, strUsrID, AllowOverride, strapp, intRecModStatus, strmode, strLang)
                                If StrLclRet(0) <> "-1" Then
                                    TxnStatus = "0"
                                End If

                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    TxnStatus = "0"
                                End If

                            Else
                                StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                                If StrLclRet(0) <> "-1" Then
                                    TxnStatus = "0"
                                End If

                            End If

                        End If

                        ' Success adds message P001 and failure adds message E001 after rollback.
                        ' Slot 1 is rebuilt at the tail, so the outcome travels in StrErrMsg.
                        If TxnStatus = "-1" Then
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
                        StrErrMsg = StrChkUnauth(1)
                        StrLclRet(0) = "1"
                        StrRet(0) = "1"
                    End If
                ' A: approves the pending entry and writes it to the master table.
                Case "A"
                    Dim Dsauth As New DataSet
                    Dim Dsmod As New DataSet
                    Dim Dsupd As New DataSet
                    Dim DsUpdTmp As New DataSet
                    Dim strauth As String = "N"
                    Dim intRecModStatus As Integer
                    Dim strunauth() As String

                    ' Approval passes status 1 and approval flag "N" to FnUpdRateMSt.
                    intRecModStatus = 1
                    objDATxn.FuncBeginTransaction(strunqid, tt.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True

                    'Get the data from Unauth table
                    strunauth = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If strunauth(0) = "1" Then
                        Dsauth = objthedll.FnXMLToDS(strunauth(1), "")
                        Dsmod = objthedll.FnXMLToDS(Dsauth.Tables(0).Rows(0)(0), "")
                        ' A copy of the queued record receives the outer document's extra columns
                        ' below.
                        DsUpdTmp = Dsmod.Copy()
                        ' Starts at 1 to skip column 0, which holds the record XML itself.
                        ' Example: an outer table with three columns adds columns 1 and 2 to the
                        ' copy. This throws if the record already has a column of that name.
                        For i As Integer = 1 To Dsauth.Tables(0).Columns.Count - 1
                            FnAssignToDS(DsUpdTmp, Dsauth.Tables(0).Columns(i).ToString(), Dsauth.Tables(0).Rows(0)(i))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strmodxml = objthedll.FnDSToXML(DsUpdTmp)

                        StrLclRet = objdal.FnUpdRateMSt(strMnuID, strunqid, strmodxml, strDtTime, strUsrID, AllowOverride, strauth, intRecModStatus, strmode, strLang)
                        ' The pending entry is deleted only after the master update returns "-1",
                        ' and that delete result then decides the outcome.
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        End If
                        ' P003 reports success; E014 reports a failed update or delete.
                        If StrLclRet(0) = "-1" Then
                            strerr = "P003"
                        Else
                            strerr = "E014"
                        End If
                    Else
                        ' Code "2" forces slot 0 to "-1", so that case commits while reporting
                        ' P014.
                        If strunauth(0) = "2" Then
                            strerr = "P014"
                            StrLclRet(0) = "-1"
                        Else
                            If strunauth(0) = "3" Then
                                strerr = "P007"
                            Else
                                If strunauth(0) = "4" Then
                                    strerr = "V040"
                                Else
                                    If strunauth(0) = "5" Then
                                        strerr = "P008"
                                    End If
                                End If
                            End If
                        End If

                    End If
                    ' Commit or rollback follows StrLclRet(0) as left by the update/delete chain
                    ' or the code "2" case.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strerr, "PROCESS", objthedll.FNReadResource(strerr, strLang, "MSG"), "")
                    ' Built from the approved record; the common tail below replaces it with the
                    ' dsobj rendering.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsUpdTmp, StrErrMsg)

                ' NF: saves the screen as a new draft under menu, record key and branch. "-1" adds
                ' message P005 and commits; any other result adds message P026 and rolls back.
                Case "NF"
                    Dim DsNewdraft As New DataSet
                    objDATxn.FuncBeginTransaction(strunqid, tt.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsNewdraft, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsNewdraft, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                ' GF: overwrites the draft named by HDU_PK_ID. "-1" adds message P005 and commits;
                ' any other result adds message E001 and rolls back.
                Case "GF"
                    ds = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, tt.UdtTransactionLevel.RepeatableRead)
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
                ' R: rejects the pending entry, then updates the master with approval flag "R" and
                ' status 0. The master is touched only when the reject returns "-1".
                Case "R"

                    Dim strReject As String = "R"
                    Dim intRecModStatus As Integer

                    intRecModStatus = 0
                    objDATxn.FuncBeginTransaction(strunqid, tt.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) = "-1" Then

                        StrLclRet = objdal.FnUpdRateMSt(strMnuID, strunqid, strscreenxml, strDtTime, strUsrID, AllowOverride, strReject, intRecModStatus, strmode, strLang)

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
                    ' Commits only when both the reject and the master update returned "-1";
                    ' otherwise the status becomes "0".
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
            ' Common tail for every branch that did not return earlier: the reply is rebuilt from
            ' dsobj with StrErrMsg, so branch messages reach the caller through StrErrMsg.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' TxnFlag is still true only if an exception escaped after a transaction began.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
        Return Nothing

    End Function
#Region "Delete"
    Public Function FnDeleteFrmDB(ByVal strXML As String)
    End Function
#End Region
    ''' <summary>
    ''' Parses the request twice: once against the screen schema into DS and Coln, and once into a
    ''' temporary dataset for the common tags. It then derives the connection key, record key,
    ''' display field and screen XML. Exceptions are swallowed, so after a malformed request the
    ''' fields keep earlier values and callers continue with them.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Microsoft.VisualBasic.Collection, ByRef DS As DataSet)

        Try
            DS = New DataSet
            Dim ObjTmpDs As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, ScrXmlSchema)

            'To get the common tags
            objxmlmsg.FuncGetXMLString(strXML, ObjTmpDs, DS, StrErrMsg)
            strScrID = ObjTmpDs.Tables(0).Rows(0)("evScrId")
            strUsrID = ObjTmpDs.Tables(0).Rows(0)("evUsrId")
            strmode = ObjTmpDs.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = ObjTmpDs.Tables(0).Rows(0)("evMnuId")
            strLang = ObjTmpDs.Tables(0).Rows(0)("evUsrBrwLang")
            strDtTime = ObjTmpDs.Tables(0).Rows(0)("evDateTime")
            stropbrid = ObjTmpDs.Tables(0).Rows(0)("evBrId")
            strTblName = DS.Tables(0).TableName
            ' Example: user "U1", screen "S7" and date-time "T" give "U1S7T", so two requests with
            ' the same user, screen and timestamp share a key.
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr

            ' The request must carry SAM_tSplRateMst with SplRateID and SplRateName, and
            ' TBLCONTROLDEF with HDU_PK_ID.
            strScrMVal = DS.Tables("SAM_tSplRateMst").Rows(0)("SplRateID")
            strdispfld = DS.Tables("SAM_tSplRateMst").Rows(0)("SplRateName")
            ' Re-serialised from the parsed dataset; this string is what queue entries and drafts
            ' store.
            strscreenxml = objthedll.FnDSToXML(DS)
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column to the first table and sets it on row 0. Columns.Add throws
    ''' DuplicateNameException for an existing name and the exception is rethrown, and the table
    ''' needs at least one row.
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
    ''' Must be set before FnFetchFrmDB, FnSetToDB, FnInitPage or FnCallFrmUIEvent, since parsing
    ''' and validation read it.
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
    ''' Caption XML, read by FnReadCaption for message parameters and copied to objbl before
    ''' validation.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property


    ''' <summary>
    ''' Builds the initial screen: parses the request into a dataset named DETAIL and sets
    ''' TBLCONTROL.opbrid from the evBrId entity variable. The status is always "-1"; errors are
    ''' rethrown.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String) As String()
        Try
            Dim DsCtrl As New DataSet
            Dim strStartupRet(2) As String

            DsCtrl.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, DsCtrl, StrErrMsg, ScrXmlSchema)
            strStartupRet(0) = "-1"

            DsCtrl.Tables("TBLCONTROL").Rows(0)("opbrid") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strStartupRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsCtrl, StrErrMsg)


            Return strStartupRet
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Parses the request into the shared ds and serialises it straight back, returning the screen
    ''' unchanged with the current messages and status "-1" in the shared StrRet.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        Try
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, ScrXmlSchema)

            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Requests the next sequence value for strPurpose on connection key strunqid and returns the
    ''' Value column of the first row. When the reply has no table or no rows, no Return runs and
    ''' the result is Nothing.
    ''' </summary>
    Public Function FuncGenRateId(ByVal UniqueId As String, ByVal strPurpose As String) As String

        Dim DsChkFlag As New DataSet

        Dim DsSeq As New DataSet
        Try
            Dim strGenNum As String

            DsSeq = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, ""), "")
            If DsSeq.Tables.Count > 0 Then
                If DsSeq.Tables(0).Rows.Count > 0 Then
                    strGenNum = DsSeq.Tables(0).Rows(0)("Value")
                    Return DsSeq.Tables(0).Rows(0)("Value")
                End If
            End If
        Catch Exp As Exception
            Throw
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Passes the candidate id to SetNextValue: a Changed value other than "0" returns the
    ''' sequence's Value, otherwise the candidate itself. NC/GC call it after their transaction has
    ''' begun.
    ''' </summary>
    Public Function FuncGenRateIDChk(ByVal strunqid As String, ByVal strCurVal As String, ByVal strpurpose As String) As String
        Dim dsend As New DataSet
        Try
            Dim dsapp As DataSet
            dsapp = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strunqid, strCurVal, strpurpose, "", ""), "")
            If dsapp.Tables(0).Rows(0)("Changed") <> "0" Then
                Return dsapp.Tables(0).Rows(0)("Value")
            Else
                Return strCurVal
            End If
        Catch Exp As Exception
            Throw
        Finally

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
    ''' Parent menu id used by NC/GC queueing; an empty value skips the parent path.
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
    ''' Record XML stored in the parent's pending entry when NC/GC queue under ParentMnuId.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

End Class
