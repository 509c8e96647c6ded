' Loads, saves, approves, rejects, drafts and deletes a demand header that carries a grid of
' detail rows for one branch, product and account. Each request arrives as screen XML. The main
' entry points parse it into DataSets and an entity collection, read the operation tag, open a
' connection keyed by user, screen and event time, and answer with a string array whose first slot
' is a status code and whose second slot is the rebuilt XML with messages appended. FnAssgnEvToStr
' fills the class fields that later steps read, so it must run before those fields are used. The
' fields keep their values between calls on one instance. Queued records and drafts are keyed by
' the pipe-joined branch, product, account and demand number.
#Region "user NameSpaces"
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports TTDataAccess.FRW
Imports WELNONO.DAL_Loans
#End Region
Public Class OM_ManualLoanDemand

#Region "Global Variables"
    ''' <summary>
    ''' Collects message XML across the steps of a call, and every answer embeds it. Only
    ''' FnCallFrmUIEvent resets it to the empty element when it finishes, so in the other methods
    ''' messages from an earlier call on the same instance can carry over.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Receives the messages produced when the NC, GC and MC insert path re-parses its own XML,
    ''' which keeps them out of StrErrMsg.
    ''' </summary>
    Private StrErrMsgUW As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Schema and caption text come in through the properties below. They are copied onto the
    ''' business and data objects before each validation or save, and the captions name fields
    ''' inside messages.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Holds the whole parsed screen as XML, written by FnAssgnEvToStr and refreshed in NC, GC and
    ''' MC. It is the source of saved records, drafts and rejections.
    ''' </summary>
    Private strscreenxml As String
    Private strLang As String
    Private strconn As String
    ''' <summary>
    ''' Key for the connection and transaction of one call: user id, screen id and event time joined
    ''' with nothing between them, so 101, 77 and 123 give 10177123. Every data-layer call in that
    ''' call passes it.
    ''' </summary>
    Private strunqid As String
    Private strchanges As String
    Private struniqueid As String
    ''' <summary>
    ''' Operation tag read from evOprtnTag. The Select Case blocks branch on it.
    ''' </summary>
    Private strmode As String
    Private strCrtdBy As String
    Private strCrtdDt As String
    Private strScrChangXML As String
    ''' <summary>
    ''' Branch, product, account and demand number joined by pipes, for example B1|P2|A3|D9. The
    ''' queue, approval, rejection and draft calls all use it as the record key.
    ''' </summary>
    Private strScrMVal As String
    Private strdraft As String
    Private strstatus As String
    Private strScrID As String
    Private strUsrID As String
    Private strKyFlds As String
    ''' <summary>
    ''' Primary key taken from HDU_PK_ID in TBLCONTROLDEF. It locates a queued record, a history set
    ''' or a draft.
    ''' </summary>
    Private strPKID As String
    Private strTblName As String
    Private strMnuID As String
    Private strxml As String
    Private strprdid As String
    Private StrMsgParam As String
    ''' <summary>
    ''' Taken from evOprtnTag through the entity collection, unlike strmode, which reads the same
    ''' tag from the event table. Modes V and H load descriptions only when it also equals their own
    ''' letter.
    ''' </summary>
    Private strOPRTN As String
    Private strerrmsg1 As String
    ''' <summary>
    ''' These four are copied from the header row by FnAssgnEvToStr. NC and GC overwrite them when
    ''' the demand number changes, and FnDeleteFrmDB declares locals with the same names.
    ''' </summary>
    Private dhdrid As String
    Private brid As String
    Private prdid As String
    Private acctid As String
    Private strDtTime As String
    Private XMLSchema As String
    Private StrOprBrID As String
    Private strUID As String
    ''' <summary>
    ''' True from the start of a transaction until its commit or rollback. The Finally blocks of
    ''' FnSetToDB and FnDeleteFrmDB roll back while it is still True, which covers exceptions and
    ''' paths that leave a transaction open.
    ''' </summary>
    Private TxnFlag As Boolean
    Private tranmode1 As Boolean
    Private tranmode2 As Boolean
    ''' <summary>
    ''' Shared result arrays. FnFetchFrmDB hides both with locals of the same names, while FnSetToDB
    ''' returns the field StrRet, so its status depends on what each mode writes into it.
    ''' </summary>
    Private StrLclRet(2) As String
    Private StrRet(2) As String
    Private Coln() As Collection
    ''' <summary>
    ''' Entity collection filled while parsing. Values are read with FnRtnEntColValue, changed with
    ''' FnChngEntColValues and serialised back into every answer.
    ''' </summary>
    Private colnEntVar() As Collection
    Private colparam As Collection
    Private colln As Collection
    ''' <summary>
    ''' Parsed screen used by FnSetToDB, FnCallFrmUIEvent and FnInitPage, each of which reloads it.
    ''' </summary>
    Dim ds As DataSet
    Dim dss As DataSet
    Dim DsMst As New DataSet
    Dim objds As New DataSet
    Dim dsnew As New DataSet
    ''' <summary>
    ''' Parsed screen of the current call. FnAssgnEvToStr replaces it through its ByRef parameter,
    ''' and most answers are built from it.
    ''' </summary>
    Dim dsobj As New DataSet
    Dim objds1 As New DataSet
    Dim dsapp As New DataSet
    Dim dsby As New DataSet
    Dim dsdraft As New DataSet
    Dim dsDocType As New DataSet
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim ds1 As New DataSet
    Dim dssupd As New DataSet
    Dim objdal As New DAL_Loans.DAL_ManualLoanDemand
    Dim objxmlmsg As New TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objtheysdll As New TTDeveloper.StrManip
    Dim objdraft As New TTDraft.DAL_Draft
    Dim objuna As New TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Opens, commits, rolls back and closes connections and transactions, each identified by
    ''' strunqid.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New TTDeveloper.StrManip
    Dim objconfig As New CBS_Config.CBS_Config
    Dim objbl As New BL_Loans.BL_ManualLoanDemand
    ''' <summary>
    ''' Supplies and checks demand numbers for the "DMD" purpose.
    ''' </summary>
    Dim objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
#End Region

#Region "User Methods"
    ''' <summary>
    ''' Answers the fetch request for the current mode. N and M validate and then hand out a new
    ''' number or read a queued copy. U shows a queued record, V shows live data, H shows history
    ''' and G reopens a draft. No transaction is opened, and the connection is always closed in
    ''' Finally.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal Allowoverride As Boolean = False) As String()

        Try
            Dim StrRet(2) As String
            Dim dsnew1 As New DataSet
            Dim StrLclRet(2) As String
            Dim StrSelRet(2) As String
            Dim StrTxnAllwd As String
            Dim strxml11 As String
            Dim objds As New DataSet
            Dim dsxml As New DataSet

            ' Parses into the local objds and the entity collection, so the control row can be
            ' stamped with the operating branch before the full parse below.
            objxmlmsg.FuncGetXMLString(XMLStr, colnEntVar, objds, StrErrMsg, _ScrXmlSchema)

            objds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            StrOprBrID = objds.Tables("TBLCONTROL").Rows(0).Item("OprBrID")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")

            ' Must run before the connection is created, because it sets strunqid, strconn,
            ' strmode and the key fields that every later step uses.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode

                Case "N", "M"
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' The validator's first slot chooses the path: -1 leads to numbering or an
                    ' error for a known number, 1 leads to reading the queued copy, and any other
                    ' value returns the validator's message with status 0.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        ' An empty number means the demand is new. Mode N with a number already
                        ' set skips both branches and returns the validator's answer. Mode M with
                        ' a validator result of -1 ends with V002 whether or not a number is
                        ' present.
                        If dhdrid = "" Then

                            If strmode = "N" Then
                                ' The loan check must answer exactly "Y" before a number is given
                                ' out. Any other answer returns V177 with status 0, and no number
                                ' is drawn.
                                StrTxnAllwd = objdal.Fn_LON_sgetLnAmt_Dmd(strunqid, brid, prdid, acctid)

                                If StrTxnAllwd = "Y" Then
                                    ' The demand number is drawn here from the "DMD" sequence with
                                    ' no branch, the one counter of both demand screens, and the
                                    ' save in NC or GC mode checks it again.
                                    dsobj.Tables(strTblName).Rows(0).Item("DemandHdrID") = FuncGenDhdrID(strunqid, "DMD", "")
                                    ' Descriptions are fetched only on -1. Without them the header
                                    ' still returns with the new number.
                                    StrRet = objdal.FnGetDescFld(strunqid, brid, prdid, acctid)
                                    If StrRet(0) = "-1" Then
                                        DSXML = objthedll.FnXMLToDS(StrRet(1), "")

                                        ' The reply's columns are renamed to the screen's display
                                        ' names, for example BrName becomes DBrID, so that the
                                        ' row-to-row copy below matches by name.
                                        DSXML.Tables(0).TableName = "LON_tDemandHdr"
                                        DSXML.Tables("LON_tDemandHdr").Columns("BrName").ColumnName = "DBrID"
                                        DSXML.Tables("LON_tDemandHdr").Columns("PrdDesc").ColumnName = "DPrdID"
                                        DSXML.Tables("LON_tDemandHdr").Columns("AccountName").ColumnName = "DAcctID"
                                        ' Columns are added only when missing, because
                                        ' DataColumnCollection.Add throws DuplicateNameException
                                        ' on a repeated name.
                                        If Not dsobj.Tables("LON_tDemandHdr").Columns.Contains("DBrID") Then
                                            dsobj.Tables("LON_tDemandHdr").Columns.Add("DBrID")
                                        End If
                                        If Not dsobj.Tables("LON_tDemandHdr").Columns.Contains("DPrdID") Then
                                            dsobj.Tables("LON_tDemandHdr").Columns.Add("DPrdID")
                                        End If
                                        If Not dsobj.Tables("LON_tDemandHdr").Columns.Contains("DAcctID") Then
                                            dsobj.Tables("LON_tDemandHdr").Columns.Add("DAcctID")
                                        End If

                                        dsobj.Tables("LON_tDemandHdr").Rows(0).Item("DBrID") = DSXML.Tables("LON_tDemandHdr").Rows(0).Item("DBrID")
                                        dsobj.Tables("LON_tDemandHdr").Rows(0).Item("DPrdID") = DSXML.Tables("LON_tDemandHdr").Rows(0).Item("DPrdID")
                                        dsobj.Tables("LON_tDemandHdr").Rows(0).Item("DAcctID") = DSXML.Tables("LON_tDemandHdr").Rows(0).Item("DAcctID")

                                    End If
                                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    StrLclRet(0) = "-1"
                                    StrLclRet(1) = XMLStr


                                Else
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V177", "Validation", objthedll.FNReadResource("V177", "en-US", "MSG"), "")
                                    StrLclRet(0) = "0"
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                End If

                            Else
                                ' Mode M with no number, and mode N with the loan check passed but
                                ' no descriptions, never reach here. This branch reports V002 with
                                ' the caption of DemandHdrID and status 1.
                                StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "DemandHdrID")
                                strerrmsg1 = objthedll.FNReadResource("V002", "en-US", "MSG")
                                strxml11 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", strxml11, "")
                                StrRet(0) = "1"
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrRet
                            End If

                        Else
                            If strmode = "M" And StrLclRet(0) = "-1" Then

                                StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "DemandHdrID")
                                strerrmsg1 = objthedll.FNReadResource("V002", "en-US", "MSG")
                                strxml11 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", strxml11, "")
                                StrRet(0) = "1"
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrRet
                            End If
                        End If

                    Else
                        If StrLclRet(0) = "1" Then
                            Dim dsdraft As New DataSet
                            ' The queue is searched by menu, record key and operating branch.
                            StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrID)
                            ' If Fetch is successfully completed from unauthorised table
                            If StrLclRet(0) = "6" Then

                                ' The status 6 from the queue fetch stays in slot 0 and reaches
                                ' the caller through the final Return.
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "Process", objthedll.FNReadResource("P009", "en-US", "MSG"), "")
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, objds, StrErrMsg)

                            ElseIf StrLclRet(0) <> "0" Then

                                ' The reply is wrapped twice: the first cell of its first table
                                ' holds the record's own XML, which is parsed a second time.
                                dsnew1 = objthedll.FnXMLToDS(StrLclRet(1), "")
                                objds = objthedll.FnXMLToDS(dsnew1.Tables(0).Rows(0).Item(0), "")

                                ' If the unwrapped record has no rows, the queue fetch result
                                ' falls through to the final Return unchanged.
                                If objds.Tables(0).Rows.Count > 0 Then
                                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, StrOprBrID, "N", "N")
                                    Dim dsdte As New DataSet

                                    ' A status reply of 1 copies SendToEdit, LstModBy and LstModDt
                                    ' into the entity collection. Modes U, V and H repeat the same
                                    ' step.
                                    StrSelRet = objdal.FnFetchRecStatus(strunqid, dsobj.Tables("LON_tDemandHdr").Rows(0).Item("DemandHdrID"))
                                    If StrSelRet(0) = "1" Then
                                        dsdte = objthedll.FnXMLToDS(StrSelRet(1), "")

                                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsdte.Tables(0).Rows(0).Item("SendToEdit"))
                                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsdte.Tables(0).Rows(0).Item("LstModBy"))
                                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsdte.Tables(0).Rows(0).Item("LstModDt"))

                                    End If

                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, objds, StrErrMsg)
                                    ' set for binding when the Screen moves to Appr mode from Input.
                                    Return StrLclRet

                                End If
                            Else
                                ' A queue result of 0 gives V038 with status 1. That text is read
                                ' in the user's language, while most other messages here use
                                ' en-US.
                                StrLclRet(0) = "1"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V038", "Validation", objthedll.FNReadResource("V038", strLang, "MSG"), "")
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            End If
                        Else
                            ' The validator's second slot becomes the whole message set.
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(0) = "0"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        End If
                    End If
                Case "U"
                    Dim strData As String
                    Dim strUnAuthRet() As String
                    ' Mode U reads the queued record by its primary key and answers from the
                    ' unwrapped data, not from dsobj.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    strUnAuthRet = objuna.FnGETUnAuth(strunqid, strPKID)

                    ' The answer's first cell holds the stored record XML, which the next line
                    ' parses.
                    dsobj = objthedll.FnXMLToDS(strUnAuthRet(1), "")
                    Dim dsdta As New DataSet
                    dsdta = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")

                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, StrOprBrID, "N", "N")
                    Dim dsdte As New DataSet


                    ' The status lookup uses the number inside the queued record, which can differ
                    ' from the number on screen.
                    StrSelRet = objdal.FnFetchRecStatus(strunqid, dsdta.Tables("LON_tDemandHdr").Rows(0).Item("DemandHdrID"))
                    If StrSelRet(0) = "1" Then
                        dsdte = objthedll.FnXMLToDS(StrSelRet(1), "")

                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsdte.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsdte.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsdte.Tables(0).Rows(0).Item("LstModDt"))

                    End If

                    strData = objxmlmsg.FuncSetXMLString(colnEntVar, dsdta, StrErrMsg)
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = strData
                    Return StrLclRet

                ' In mode V the validator must return 1. Any other value gives V017 with status 1
                ' before any data is read.
                Case "V"

                    Dim dsres As New DataSet
                    Dim dssch As New DataTable
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' To call business logic layer function


                    StrSelRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrSelRet(0) <> "1" Then
                        StrErrMsg = StrSelRet(1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrSelRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrSelRet(0) = "1"
                        Return StrSelRet

                    End If
                    Dim strgetdata() As String
                    strgetdata = objdal.Fngetdata(strunqid, strScrID, brid, prdid, acctid, dhdrid)
                    ' Here -1 means no data came back and leads to P019 with status 0. Any other
                    ' code carries the data in slot 1.
                    If strgetdata(0) <> "-1" Then
                        dsres = objthedll.FnXMLToDS(strgetdata(1), "")
                        ' BusnDt moves to the header and is then dropped from the grid, so the
                        ' grid keeps only detail columns.
                        dsobj.Tables("LON_tDemandHdr").Rows(0).Item("BusnDt") = dsres.Tables(0).Rows(0).Item("BusnDt")
                        dsres.Tables(0).Columns.Remove("BusnDt")
                        ' The grid travels inside TBLCONTROL as attribute-form XML.
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("Grd_Details_GrdXml") = objthedll.FnXMLInAttrFrmt(dsres)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                        Dim dsdte As New DataSet
                        StrSelRet = objdal.FnFetchRecStatus(strunqid, dsobj.Tables("LON_tDemandHdr").Rows(0).Item("DemandHdrID"))
                        If StrSelRet(0) = "1" Then
                            dsdte = objthedll.FnXMLToDS(StrSelRet(1), "")

                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsdte.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsdte.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsdte.Tables(0).Rows(0).Item("LstModDt"))

                        End If
                        If strOPRTN = "V" Then
                            StrRet = objdal.FnGetDescFld(strunqid, brid, prdid, acctid)
                            If StrRet(0) = "-1" Then
                                DSXML = objthedll.FnXMLToDS(StrRet(1), "")

                                DSXML.Tables(0).TableName = "LON_tDemandHdr"
                                DSXML.Tables("LON_tDemandHdr").Columns("BrName").ColumnName = "DBrID"
                                DSXML.Tables("LON_tDemandHdr").Columns("PrdDesc").ColumnName = "DPrdID"
                                DSXML.Tables("LON_tDemandHdr").Columns("AccountName").ColumnName = "DAcctID"
                                If Not dsobj.Tables("LON_tDemandHdr").Columns.Contains("DBrID") Then
                                    dsobj.Tables("LON_tDemandHdr").Columns.Add("DBrID")
                                End If
                                If Not dsobj.Tables("LON_tDemandHdr").Columns.Contains("DPrdID") Then
                                    dsobj.Tables("LON_tDemandHdr").Columns.Add("DPrdID")
                                End If
                                If Not dsobj.Tables("LON_tDemandHdr").Columns.Contains("DAcctID") Then
                                    dsobj.Tables("LON_tDemandHdr").Columns.Add("DAcctID")
                                End If

                                dsobj.Tables("LON_tDemandHdr").Rows(0).Item("DBrID") = DSXML.Tables("LON_tDemandHdr").Rows(0).Item("DBrID")
                                dsobj.Tables("LON_tDemandHdr").Rows(0).Item("DPrdID") = DSXML.Tables("LON_tDemandHdr").Rows(0).Item("DPrdID")
                                dsobj.Tables("LON_tDemandHdr").Rows(0).Item("DAcctID") = DSXML.Tables("LON_tDemandHdr").Rows(0).Item("DAcctID")

                            End If
                        End If

                        ' A successful view returns status -1 and the enriched dsobj.
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = StrRet(1)


                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objthedll.FNReadResource("P019", "en-US", "MSG"), "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If

                Case "H"

                    Dim dsres As New DataSet
                    Dim dssch As New DataTable
                    Dim strHisRet() As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' History is read by primary key. A result of -1 means nothing was found and
                    ' leads to V017 with status 1.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strHisRet = objdal.FnFetchHis(strunqid, strScrID, strPKID)
                    If strHisRet(0) <> "-1" Then
                        dssel = objthedll.FnXMLToDS(strHisRet(1), "")
                        ' BusnDt is read from the first table before the table named Table is
                        ' dropped. Whichever table is then first is renamed ITEMDET and becomes
                        ' the grid.
                        dsobj.Tables("LON_tDemandHdr").Rows(0).Item("BusnDt") = dssel.Tables(0).Rows(0).Item("BusnDt")
                        dssel.Tables.Remove("Table")
                        dssel.Tables(0).TableName = "ITEMDET"
                        strxml = objthedll.FnXMLInAttrFrmt(dssel)
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("Grd_Details_GrdXml") = strxml
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                        Dim dsdte As New DataSet
                        StrSelRet = objdal.FnFetchRecStatus(strunqid, dsobj.Tables("LON_tDemandHdr").Rows(0).Item("DemandHdrID"))
                        If StrSelRet(0) = "1" Then
                            dsdte = objthedll.FnXMLToDS(StrSelRet(1), "")

                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsdte.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsdte.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsdte.Tables(0).Rows(0).Item("LstModDt"))

                        End If
                        ' Descriptions are loaded only when the entity tag is also H, as in mode
                        ' V.
                        If strOPRTN = "H" Then
                            StrRet = objdal.FnGetDescFld(strunqid, brid, prdid, acctid)
                            If StrRet(0) = "-1" Then
                                DSXML = objthedll.FnXMLToDS(StrRet(1), "")

                                DSXML.Tables(0).TableName = "LON_tDemandHdr"
                                DSXML.Tables("LON_tDemandHdr").Columns("BrName").ColumnName = "DBrID"
                                DSXML.Tables("LON_tDemandHdr").Columns("PrdDesc").ColumnName = "DPrdID"
                                DSXML.Tables("LON_tDemandHdr").Columns("AccountName").ColumnName = "DAcctID"
                                If Not dsobj.Tables("LON_tDemandHdr").Columns.Contains("DBrID") Then
                                    dsobj.Tables("LON_tDemandHdr").Columns.Add("DBrID")
                                End If
                                If Not dsobj.Tables("LON_tDemandHdr").Columns.Contains("DPrdID") Then
                                    dsobj.Tables("LON_tDemandHdr").Columns.Add("DPrdID")
                                End If
                                If Not dsobj.Tables("LON_tDemandHdr").Columns.Contains("DAcctID") Then
                                    dsobj.Tables("LON_tDemandHdr").Columns.Add("DAcctID")
                                End If

                                dsobj.Tables("LON_tDemandHdr").Rows(0).Item("DBrID") = DSXML.Tables("LON_tDemandHdr").Rows(0).Item("DBrID")
                                dsobj.Tables("LON_tDemandHdr").Rows(0).Item("DPrdID") = DSXML.Tables("LON_tDemandHdr").Rows(0).Item("DPrdID")
                                dsobj.Tables("LON_tDemandHdr").Rows(0).Item("DAcctID") = DSXML.Tables("LON_tDemandHdr").Rows(0).Item("DAcctID")
                            End If
                        End If

                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = StrRet(1)


                    Else
                        StrLclRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet

                    End If

                Case "G"
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim strdraft_res() As String

                    ' The draft reply is wrapped like the queue reply: the first cell of its first
                    ' table holds the saved screen XML.
                    strdraft_res = objdraft.FnGetDraft(strunqid, strPKID)
                    Dim dsdraft As New DataSet
                    Dim dsdata As New DataSet
                    dsdraft = objthedll.FnXMLToDS(strdraft_res(1), "")
                    dsdata = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    ' The draft key is written back so that a later GF save updates this draft,
                    ' and a GC save deletes it, through HDU_PK_ID.
                    dsdata.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdata, StrErrMsg)
                    ' The integer -1 is stored in a string slot, where VB turns it into "-1".
                    StrLclRet(0) = -1
                    Return StrLclRet
            End Select

            ' Mode N or M without an early return, and modes V and H, return here. A mode not
            ' listed returns the local array with both slots unset.
            Return StrLclRet
        Catch ex As Exception
            Throw
        Finally

            ' Closing here runs on every exit, including the early returns and rethrown
            ' exceptions.
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
    ''' <summary>
    ''' Writes the screen for the current mode. NC, GC and MC validate and insert or update with the
    ''' approval queue, A approves a queued record, R rejects one, NF and GF save drafts. Every
    ''' write runs inside one repeatable-read transaction that commits only when each step reports
    ''' -1.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()

        Try
            Dim dss As New DataSet
            Dim updflag As String = "N"
            Dim TranMode As String = "-1"
            Dim StrUnAuthRet() As String
            Dim strDmdXml As String

            ' The field starts at -1 for each call. Modes that finish at the bottom return it, so
            ' only an explicit "0" reports failure.
            StrRet(0) = "-1"
            objxmlmsg.FuncGetXMLString(XMLStr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            StrOprBrID = ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID")
            ' Must precede the connection and Select Case, because it fills strmode, strunqid,
            ' strconn and the record key.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode


                Case "NC", "GC", "MC"

                    Dim strRstXML As String
                    Dim grdDs As New DataSet
                    Dim inputds As New DataSet
                    Dim originputds As New DataSet
                    Dim rtnds As New DataSet
                    Dim resXml As String
                    Dim icnt As Integer

                    Dim updflagfalse As String
                    Dim updflagtrue As String
                    updflagfalse = "N"
                    updflagtrue = "Y"
                    ' The saved copy of the whole screen, with the grid XML carried in TBLCONTROL,
                    ' is the base of this save.
                    inputds = objthedll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, inputds, StrErrMsg)

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    ' TxnFlag marks the open transaction, so an exception from here on is rolled
                    ' back by Finally.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.conRepRead)
                    TxnFlag = True

                    If strmode = "NC" Or strmode = "GC" Then

                        Dim strgendmdid As String
                        ' SetNextValue checks the number given out in mode N. When it reports
                        ' Changed other than "0", its Value replaces that number. The header (also
                        ' in the answer), every grid row, the globals and strScrMVal are all rewritten
                        ' below so the saved record, its queue key and the answer agree.
                        strgendmdid = FuncGenCodeChk(strunqid, dsobj.Tables("LON_tDemandHdr").Rows(0).Item("DemandHdrID"), "DMD", "")
                        ' Example: the screen holds 100, and SetNextValue answers with Changed 1
                        ' and Value 101. Then 101 is used everywhere below. With Changed 0 the
                        ' value stays 100, and nothing below runs.
                        If dsobj.Tables("LON_tDemandHdr").Rows(0).Item("DemandHdrID") <> strgendmdid Then

                            Dim strCaption As String
                            Dim strErrMsgParam As String

                            inputds.Tables(0).Rows(0).Item("DemandHdrID") = strgendmdid
                            dsobj.Tables("LON_tDemandHdr").Rows(0).Item("DemandHdrID") = strgendmdid

                            strscreenxml = objthedll.FnDSToXML(inputds)
                            ' Initialise Global Var(s) from inside the Xml

                            dhdrid = inputds.Tables(0).Rows(0).Item("DemandHdrID")
                            brid = inputds.Tables(0).Rows(0).Item("BrID")
                            prdid = inputds.Tables(0).Rows(0).Item("PrdID")
                            acctid = inputds.Tables(0).Rows(0).Item("AcctID")
                            strScrMVal = brid & "|" & prdid & "|" & acctid & "|" & dhdrid

                            resXml = inputds.Tables("TBLCONTROL").Rows(0).Item("Grd_Details_GrdXml")


                            grdDs = objthedll.FnXMLToDS(resXml, "")

                            ' Every grid row must carry the header's number, or the details would
                            ' point at the discarded one.
                            For icnt = 0 To grdDs.Tables(0).Rows.Count - 1
                                'Assigning autogenerated Numerce scheme value to 1st grid table

                                grdDs.Tables(0).Rows(icnt).Item("DemandHdrID") = strgendmdid

                            Next

                            resXml = objthedll.FnDSToXML(grdDs)
                            inputds.Tables("TBLCONTROL").Rows(0).Item("Grd_Details_GrdXml") = resXml

                            strCaption = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "DemandHdrID")
                            strErrMsgParam = objthedll.FNReadResource("P010", strLang, "MSG")
                            ' The caption is passed twice, joined by a pipe, to fill both
                            ' parameters of P010, and the new number is appended after a colon.
                            strCaption = clsXMLMessage.FnAssgnMsgParam(strCaption & "|" & strCaption, strErrMsgParam)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "Process", strCaption + " : " + strgendmdid, "")

                        End If
                    End If


                    ' The rebuilt XML carries any new number, so the validator and the save see
                    ' the final value.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, inputds, StrErrMsg)

                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    ' The validator's -1 leads to an insert, 1 leads to an update, and any other
                    ' value only replaces the messages with its text.
                    If StrLclRet(0) = "-1" Then

                        resXml = inputds.Tables("TBLCONTROL").Rows(0).Item("Grd_Details_GrdXml")

                        grdDs = objthedll.FnXMLToDS(resXml, "")
                        ' The grid is converted to attribute form before saving, which is the form
                        ' the save expects inside TBLCONTROL.
                        inputds.Tables("TBLCONTROL").Rows(0).Item("Grd_Details_GrdXml") = objthedll.FnXMLInAttrFrmt(grdDs)

                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strDmdXml = objxmlmsg.FuncSetXMLString(colnEntVar, inputds, StrErrMsg)

                        StrLclRet = objdal.FnINSDmdDet(strunqid, strMnuID, strDmdXml, strDtTime, strUsrID, updflagfalse, updflagtrue, updflag, AllowOverride, strmode, strLang)

                        ' On success the save's second slot replaces the collected messages. Any
                        ' other code marks the transaction for rollback.
                        If StrLclRet(0) = "-1" Then

                            StrErrMsg = StrLclRet(1)
                        End If
                        If StrLclRet(0) <> "-1" Then
                            TranMode = "0"
                        End If
                        ' After the save every grid row is marked U, so the queued copy shows them
                        ' as existing rows.
                        For icnt = 0 To grdDs.Tables(0).Rows.Count - 1
                            grdDs.Tables(0).Rows(icnt).Item("GrdRecStatus") = "U"
                        Next

                        inputds.Tables("TBLCONTROL").Rows(0).Item("Grd_Details_GrdXml") = objthedll.FnXMLInAttrFrmt(grdDs)
                        strxml = objthedll.FnDSToXML(inputds)

                        Dim strUnAuthCnt() As String

                        strUnAuthCnt = objuna.FnChkApprv(strunqid, strMnuID)
                        strDmdXml = objxmlmsg.FuncSetXMLString(colnEntVar, inputds, StrErrMsg)
                        ' The round trip through the schema refreshes inputds and the collection
                        ' Coln, and its messages go to StrErrMsgUW so they do not mix with those
                        ' of this call.
                        objxmlmsg.FuncGetXMLString(strDmdXml, Coln, inputds, StrErrMsgUW, _ScrXmlSchema)
                        strRstXML = objthedll.FnDSToXML(inputds)
                        ' A count other than 0 from FnChkApprv means the record needs approval, so
                        ' a queue entry is written in the same transaction.
                        If strUnAuthCnt(0) <> 0 Then
                            StrUnAuthRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrID, "", strUsrID, strDtTime, strRstXML)

                            If StrUnAuthRet(0) <> "-1" Then
                                TranMode = "0"
                            End If
                        End If

                        If StrRet(0) <> "-1" Then
                            TranMode = "0"
                        End If
                        ' Any step that failed set TranMode to 0, and then everything is rolled
                        ' back together.
                        If TranMode = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                            ' Both arrays get status 0, because this branch returns StrLclRet
                            ' directly.
                            StrLclRet(0) = "0"
                        End If
                    ElseIf StrLclRet(0) = "1" Then

                        Dim strUnAuthCnt() As String
                        ' The update path works on dsobj and its grid, not on inputds.
                        resXml = dsobj.Tables("TBLCONTROL").Rows(0).Item("Grd_Details_GrdXml")
                        grdDs = objthedll.FnXMLToDS(resXml, "")

                        strUnAuthCnt = objuna.FnChkApprv(strunqid, strMnuID)
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        ' A count of 0 from FnChkApprv writes the change straight to the demand
                        ' without queueing.
                        If strUnAuthCnt(0) = "0" Then
                            StrLclRet = objdal.FnUPDDmdDet(strunqid, strMnuID, strxml, strDtTime, strUsrID, "N", "Y", strmode, strLang)

                            If StrLclRet(0) <> "-1" Then
                                TranMode = "0"
                            End If
                        Else
                            Dim StrUnAuth() As String
                            ' Otherwise the queue is searched by record key. A result of 0 inserts
                            ' a new queue entry, and any other result replaces the existing one.
                            StrUnAuth = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrID)
                            If StrUnAuth(0) = "0" Then


                                StrLclRet = objdal.FnINSDmdDet(strunqid, strMnuID, strxml, strDtTime, strUsrID, "N", "Y", updflag, AllowOverride, strmode, strLang)


                                If StrLclRet(0) <> "-1" Then
                                    TranMode = "0"
                                End If

                                For icnt = 0 To grdDs.Tables(0).Rows.Count - 1
                                    grdDs.Tables(0).Rows(icnt).Item("GrdRecStatus") = "U"
                                Next

                                dsobj.Tables("TBLCONTROL").Rows(0).Item("Grd_Details_GrdXml") = objthedll.FnXMLInAttrFrmt(grdDs)
                                strscreenxml = objthedll.FnDSToXML(dsobj)
                                ' The queued XML is the full screen with every grid row marked U.
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrID, "", strUsrID, strDtTime, strscreenxml)

                                If StrLclRet(0) <> "-1" Then
                                    TranMode = "0"
                                End If
                            Else

                                StrLclRet = objdal.FnINSDmdDet(strunqid, strMnuID, strxml, strDtTime, strUsrID, "N", "Y", updflag, AllowOverride, strmode, strLang)
                                If StrLclRet(0) <> "-1" Then
                                    TranMode = "0"
                                End If
                                For icnt = 0 To grdDs.Tables(0).Rows.Count - 1
                                    grdDs.Tables(0).Rows(icnt).Item("GrdRecStatus") = "U"
                                Next

                                dsobj.Tables("TBLCONTROL").Rows(0).Item("Grd_Details_GrdXml") = objthedll.FnXMLInAttrFrmt(grdDs)
                                strscreenxml = objthedll.FnDSToXML(dsobj)
                                StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrID, "", strscreenxml, strUsrID, strDtTime)
                                If StrLclRet(0) <> "-1" Then
                                    TranMode = "0"
                                End If

                            End If
                        End If


                        ' P001 is added only in mode MC, and only when every step succeeded.
                        If strmode = "MC" And TranMode = "-1" Then

                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objthedll.FNReadResource("P001", "en-US", "MSG"), "")
                        End If

                        If TranMode = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrLclRet(0) = "0"
                        End If
                    Else
                        StrErrMsg = StrLclRet(1)

                    End If
                    ' After a successful GC save the draft found by primary key is deleted, and
                    ' its result becomes the returned status.
                    If strmode = "GC" And TranMode = "-1" And StrLclRet(0) = "-1" Then
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                    End If
                    ' NC, GC and MC return here with the messages of the whole save.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                Case "A"

                    ' Approval uses the queued copy. The result of FnApprove chooses between a
                    ' full update and a message only.
                    Dim strAppRejID As String
                    Dim strUnAuthXml() As String
                    Dim dsnew As New DataSet
                    Dim dssupd As New DataSet
                    Dim dsmst As New DataSet
                    Dim dsnew1 As New DataSet
                    Dim updflagfalse As String
                    updflagfalse = "N"
                    updflag = "Y"

                    ' The update and the removal from the queue share this transaction, so both
                    ' commit or neither does.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.conRepRead)
                    TxnFlag = True
                    strUnAuthXml = objuna.FnApprove(strunqid, strMnuID, strScrMVal, StrOprBrID, strUsrID, strCrtdDt)

                    'checks if approval is authorized process or done by
                    If strUnAuthXml(0) = "1" Then
                        dsnew = objthedll.FnXMLToDS(strUnAuthXml(1), "")

                        ' The queue row's first cell holds the record XML, and dsmst starts as a
                        ' copy of it.
                        dssupd = objthedll.FnXMLToDS(dsnew.Tables(0).Rows(0).Item(0), "")
                        dsmst = dssupd.Copy
                        ' Columns from index 1 onward are added to the record as strings, because
                        ' index 0 is the XML itself. A queue row with four columns adds three.
                        For icnt As Integer = 1 To dsnew.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsmst, dsnew.Tables(0).Columns(icnt).ToString(), dsnew.Tables(0).Rows(0).Item(icnt))
                        Next

                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strDmdXml = objthedll.FnDSToXML(dsmst)
                        ' The update is stamped with evLogDt rather than the event time used in
                        ' other modes.
                        StrLclRet = objdal.FnUPDDmdDet(strunqid, strMnuID, strDmdXml, strCrtdDt, strUsrID, updflagfalse, updflag, strmode, strLang)

                        StrUnAuthRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrID)
                        If StrLclRet(0) = "-1" And StrUnAuthRet(0) = "-1" Then

                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False


                        Else

                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"

                        End If
                        ' P003 reports success and E014 a rollback.
                        If StrLclRet(0) = "-1" And StrUnAuthRet(0) = "-1" Then
                            strAppRejID = "P003"
                        Else
                            strAppRejID = "E014"


                        End If
                    ElseIf strUnAuthXml(0) = "2" Then
                        ' Results 2 to 5 only choose a message. The transaction opened above stays
                        ' open and Finally rolls it back, because TxnFlag is still True.
                        strAppRejID = "P003"
                        StrLclRet(0) = "-1"
                    ElseIf strUnAuthXml(0) = "3" Then
                        strAppRejID = "P009"
                    ElseIf strUnAuthXml(0) = "4" Then
                        strAppRejID = "P010"
                    ElseIf strUnAuthXml(0) = "5" Then
                        strAppRejID = "P007"
                    End If
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strAppRejID, "Process", objthedll.FNReadResource(strAppRejID, "en-US", "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsmst, StrErrMsg)

                Case "NF"
                    ' The new draft stores the whole screen XML under the record key. Success
                    ' gives P005 and a commit, and failure gives E001 and a rollback.
                    Dim dssave As New DataSet
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.conRepRead)
                    TxnFlag = True

                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, StrOprBrID, "", strscreenxml, strUsrID, strCrtdDt)

                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "Process", objthedll.FNReadResource("P005", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssave, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "Validation", objthedll.FNReadResource("E001", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssave, StrErrMsg)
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


                    ' GF replaces the draft found by primary key, which FnFetchFrmDB mode G put
                    ' back into the screen.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.conRepRead)
                    TxnFlag = True

                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, "", strscreenxml, strUsrID, strDtTime)

                    If StrRet(0) = "-1" Then

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "Process", objthedll.FNReadResource("P005", "en-US", "MSG"), "")

                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "Validation", objthedll.FNReadResource("E001", "en-US", "MSG"), "")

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
                    Dim strAppRejflg As String
                    strAppRejflg = "R"

                    ' The integer 0 is stored in the string as "0" and goes with the flag R to the
                    ' update.
                    updflag = 0

                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.conRepRead)
                    TxnFlag = True

                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, StrOprBrID)

                    ' The rejected record is written from the saved screen XML.
                    ds = objthedll.FnXMLToDS(strscreenxml, "")

                    strDmdXml = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objdal.ScrXmlSchema = _ScrXmlSchema


                    strDmdXml = objthedll.FnDSToXML(ds)
                    StrLclRet = objdal.FnUPDDmdDet(strunqid, strMnuID, strDmdXml, strCrtdDt, strUsrID, strAppRejflg, updflag, strmode, strLang)

                    ' Success gives P004, and the commit follows while the status is -1.
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objthedll.FNReadResource("P004", "en-US", "MSG"), "")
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
                        ' On failure no rollback happens here. Finally rolls back, because TxnFlag
                        ' is still True.
                        StrRet(0) = "0"
                    End If

            End Select

            ' For A, NF, GF and R the answer is rebuilt from dsobj with every message. This
            ' replaces the XML those branches put in StrRet(1), and the status comes from
            ' StrRet(0).
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Rolls back whatever is still open when an exception or a branch skipped its own
            ' commit or rollback.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)

            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
    ''' <summary>
    ''' Parses the message and sets the shared fields. Every caller passes dsobj ByRef, so the new
    ''' DataSet assigned to DS becomes dsobj, which is why the key fields below are read from dsobj.
    ''' The message must carry TBLCONTROLDEF and LON_tDemandHdr rows.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim objds As New DataSet
            DS = New DataSet
            ' The first parse fills DS and the entity collection through the schema. The second
            ' fills objds with the event values read below.
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, objds, DS, StrErrMsg)


            strScrID = objds.Tables(0).Rows(0).Item("evScrId")
            strUsrID = objds.Tables(0).Rows(0).Item("evUsrId")
            strmode = objds.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = objds.Tables(0).Rows(0).Item("evMnuId")
            strCrtdDt = objds.Tables(0).Rows(0).Item("evLogDt")
            strLang = objds.Tables(0).Rows(0).Item("evUsrBrwLang")
            strDtTime = objds.Tables(0).Rows(0).Item("evDateTime")
            ' The first table's name later serves as the table name for captions and for the
            ' number written in mode N.
            strTblName = DS.Tables(0).TableName
            strunqid = strUsrID & strScrID & strDtTime


            ' The connection string is read again from configuration on every call.
            strconn = objconfig.GetCnStr

            strscreenxml = objthedll.FnDSToXML(DS)
            ' The record key and the four key fields must be set before any Select Case reads
            ' them.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            dhdrid = dsobj.Tables("LON_tDemandHdr").Rows(0).Item("DemandHdrID")
            brid = dsobj.Tables("LON_tDemandHdr").Rows(0).Item("BrID")
            prdid = dsobj.Tables("LON_tDemandHdr").Rows(0).Item("PrdID")
            acctid = dsobj.Tables("LON_tDemandHdr").Rows(0).Item("AcctID")
            ' Example: branch B1, product P2, account A3 and number D9 give B1|P2|A3|D9. An empty
            ' number leaves a trailing pipe.
            strScrMVal = brid & "|" & prdid & "|" & acctid & "|" & dhdrid

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column with the given name to the first table and sets it on row 0. A name
    ''' that already exists makes DataColumnCollection.Add throw DuplicateNameException, which is
    ''' rethrown, so such a column aborts approval.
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
    ''' Draws the next number for a purpose and location. When the reply has no table or no row, the
    ''' function ends without a Return and yields Nothing.
    ''' </summary>
    Public Function FuncGenDhdrID(ByVal strunqid As String, ByVal strpurpose As String, ByVal strLocation As String) As String
        Try
            Dim dsres As New DataSet
            Dim dsres1 As New DataSet
            dsres = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strpurpose, strLocation), "")

            If dsres.Tables.Count > 0 Then
                If dsres.Tables(0).Rows.Count > 0 Then
                    Return dsres.Tables(0).Rows(0).Item("Value")
                End If
            End If
        Catch ex As Exception
            Throw
        Finally

        End Try


    End Function
    ''' <summary>
    ''' Asks SetNextValue whether the current number still stands. With Changed other than "0" the
    ''' reply's Value is used. Example: 100 with Changed 1 and Value 101 gives 101, and Changed 0
    ''' gives 100.
    ''' </summary>
    Public Function FuncSetDHdrID(ByVal strunqid As String, ByVal strCurVal As String, ByVal strpurpose As String) As String
        Dim strRst As String
        Dim dsTmp As New DataSet
        Dim dsRes As New DataSet
        Try
            dsRes = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strunqid, strCurVal, strpurpose, "", ""), "")
            If dsRes.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strRst = dsRes.Tables(0).Rows(0).Item("Value")
            Else
                strRst = strCurVal
            End If
            Return strRst
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function
#End Region

#Region "properties"
    ''' <summary>
    ''' The schema used for parsing and validation, copied onto the business and data objects before
    ''' they run.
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
    ''' The captions used to name fields in messages, such as DemandHdrID and ChargeID.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value

        End Set
    End Property
#End Region

#Region "User Event"
    ''' <summary>
    ''' Handles a control event without saving anything. It fills charge details, switches the
    ''' address to read-only, checks an option type or simply echoes the screen, and answers with
    ''' status and XML. The connection opened here is closed in Finally, even after the early
    ''' closes.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal Allowoverride As Boolean = False)

        Try
            Dim strchrgid As String
            Dim DSXML As New DataSet
            Dim dsres As New DataSet
            Dim dsres1 As New DataSet
            Dim StrRet(2) As String
            Dim strerrmsg1 As String
            Dim strmsgparam As String
            Dim resXML As String
            Dim strprdid As String
            Dim lnkcd As Object

            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ' The second parse fills DSXML with the event values read below.
            objxmlmsg.FuncGetXMLString(xmlstr, DSXML, ds, StrErrMsg)
            strScrID = DSXML.Tables(0).Rows(0).Item("evScrId")
            strUsrID = DSXML.Tables(0).Rows(0).Item("evUsrId")
            strLang = DSXML.Tables(0).Rows(0).Item("evUsrBrwLang")
            strDtTime = DSXML.Tables(0).Rows(0).Item("evDateTime")
            ' The same user, screen and time key as in FnAssgnEvToStr.
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr

            strmode = DSXML.Tables(0).Rows(0).Item("evOprtnTag")


            objDATxn.FuncCreateConnection(strunqid, strconn)

            If ctrlname = "TXTChargeID" Then
                ' Reads the charge from row 0 of the detail table. Any result other than -1 copies
                ' OptnType and OptnTypeID into that row.
                strchrgid = ds.Tables("LON_tDemandDet").Rows(0).Item("ChargeID")

                StrLclRet = objdal.Fngetchrgdetl(strunqid, strchrgid)

                If StrLclRet(0) <> "-1" Then
                    dsres = objthedll.FnXMLToDS(StrLclRet(1), "")

                    ds.Tables("LON_tDemandDet").Rows(0).Item("OptnType") = dsres.Tables(0).Rows(0).Item("OptnType")
                    ds.Tables("LON_tDemandDet").Rows(0).Item("OptnTypeID") = dsres.Tables(0).Rows(0).Item("OptnTypeID")

                    StrRet(0) = "-1"
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    objDATxn.FuncCloseConnection(strunqid)
                    Return StrRet


                Else


                    ' A failed lookup reports the ChargeID caption inside the message and returns
                    ' status 1.
                    strmsgparam = clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tDemandDet", "ChargeID")
                    strerrmsg1 = objthedll.FNReadResource("VO25", strLang, "MSG")
                    resXML = clsXMLMessage.FnAssgnMsgParam(strmsgparam, strerrmsg1)
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "VO25", "Validation", resXML, "")

                    StrRet(0) = "1"
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Return StrRet

                End If


            ElseIf ctrlname = "CHKAcctLevelAdd" Then
                ' When AcctLevelAdd is "Y" the address becomes editable, and any other value locks
                ' it. The result then passes through the option check below.
                If ds.Tables("LON_tInstEnt").Rows(0).Item("AcctLevelAdd") = "Y" Then
                    ds.Tables("TBLCONTROL").Rows(0).Item("AddressRdOnly") = "N"
                    StrRet(0) = "-1"

                Else
                    ds.Tables("TBLCONTROL").Rows(0).Item("AddressRdOnly") = "Y"
                    StrRet(0) = "-1"


                End If
            End If

            ' OptnType is read for every control, so each event message must carry a
            ' LON_tDemandDet row.
            lnkcd = ds.Tables("LON_tDemandDet").Rows(0).Item("OptnType")
            If ctrlname = "TXTOptnType" And lnkcd <> "" Then

                strprdid = ds.Tables("LON_tDemandHdr").Rows(0).Item("PrdID")
                ' Here only a 1 counts as success. Any other result clears both option fields, so
                ' the rejected code does not remain on screen.
                StrLclRet = objdal.FngetOptionID(strunqid, lnkcd, strprdid)
                If StrLclRet(0) <> "1" Then
                    ds.Tables("LON_tDemandDet").Rows(0).Item("DOptnType") = ""
                    ds.Tables("LON_tDemandDet").Rows(0).Item("OptnType") = ""

                    strmsgparam = clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tDemandDet", "OptnType")
                    strerrmsg1 = objthedll.FNReadResource("V025", strLang, "MSG")
                    resXML = clsXMLMessage.FnAssgnMsgParam(strmsgparam, strerrmsg1)
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V025", "Validation", resXML, "")
                    StrRet(0) = "1"
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Return StrRet
                Else
                    dsres = objthedll.FnXMLToDS(StrLclRet(1), "")

                    ds.Tables("LON_tDemandDet").Rows(0).Item("DOptnType") = dsres.Tables(0).Rows(0).Item("OptnType")

                    StrRet(0) = "-1"
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    objDATxn.FuncCloseConnection(strunqid)
                    Return StrRet

                End If

            ElseIf ctrlname = "btnHidden" Then
                ' The hidden button echoes the screen with its messages and status -1.
                StrRet(0) = "-1"
                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                Return StrRet
            End If


            ' Other controls, including the checkbox, end here with status -1.
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Messages are cleared, so the next event on this instance starts empty.
            StrErrMsg = "<ERRMSG></ERRMSG>"
            objDATxn.FuncCloseConnection(strunqid)

        End Try

    End Function
#End Region

#Region "Page Init"
    ''' <summary>
    ''' Fills defaults for an empty screen without touching the database. The operating branch goes
    ''' into the header and control rows, and the business date into TransactionDate and BusnDt. It
    ''' returns status -1.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal Allowoverride As Boolean = False) As String()
        Try

            Dim StrRet(2) As String
            ds = New DataSet
            ' The root name DETAIL is set before parsing.
            ds.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ds.Tables("LON_tDemandHdr").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrID

            ds.Tables("TBLCONTROL").Rows(0).Item("TransactionDate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            ds.Tables("LON_tDemandHdr").Rows(0).Item("BusnDt") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")

            StrRet(0) = "-1"

            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns list values as XML for a purpose. For the purpose BSOPR no list is built, and the
    ''' function returns Nothing.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim dsres As DataSet
            Dim strRst As String
            '' Extract the Values from the Incoming XML
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsres, StrErrMsg, XMLSchema)
            strScrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strUID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            ' The same user, screen and time key as in the other methods, built here from the
            ' entity collection.
            strunqid = strUID & strScrID & strDtTime
            dsres = New DataSet

            If strPurpose <> "BSOPR" Then
                ' The component is initialised before each list request.
                objsys.FuncInitComp()
                dsres = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
                strRst = objthedll.FnDSToXML(dsres)
            End If

            Return strRst
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Deletes a demand in mode D inside one transaction. The local key fields hide the class
    ''' fields and are read from a copy of the parsed screen. For any other mode nothing is written,
    ''' and Finally rolls back the transaction opened here.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal Allowoverride As Boolean = False) As String()
        Dim brid As String
        Dim prdid As String
        Dim acctid As String
        Dim dhdrid As String
        Try

            Dim dssel1 As New DataSet


            StrRet(0) = "-1"

            ' Sets strunqid, strconn and the record key, which the connection and delete calls
            ' below need.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.conRepRead)
            TxnFlag = True
            dssel1 = dsobj.Copy

            brid = dssel1.Tables("LON_tDemandHdr").Rows(0).Item("BrID")
            prdid = dssel1.Tables("LON_tDemandHdr").Rows(0).Item("PrdID")
            acctid = dssel1.Tables("LON_tDemandHdr").Rows(0).Item("AcctID")
            dhdrid = dssel1.Tables("LON_tDemandHdr").Rows(0).Item("DemandHdrID")
            strxml = objthedll.FnDSToXML(dssel1)
            Select Case strmode
                Case "D"

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    ' A validator result of 1 removes the queued entries first and then the
                    ' demand. Each step must return -1, or the whole delete rolls back.
                    If StrLclRet(0) = "1" Then
                        StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnDelManualDmd(strunqid, strMnuID, strxml, strmode, brid, prdid, acctid, dhdrid, strLang)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objthedll.FNReadResource("P002", strLang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg

                            Else

                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        Dim strchkdmdseq As String
                        ' Otherwise this check's code becomes the status. Only -1 allows the same
                        ' two deletes, and any other value gives V099.
                        strchkdmdseq = objdal.FnManualDemdSEChk(strunqid, brid, prdid, acctid)
                        StrLclRet(0) = strchkdmdseq
                        If strchkdmdseq = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelManualDmd(strunqid, strMnuID, strxml, strmode, brid, prdid, acctid, dhdrid, strLang)
                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objthedll.FNReadResource("P002", strLang, "MSG"), "")
                                    StrLclRet(1) = StrErrMsg

                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"

                                End If
                            End If
                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V099", "Validation", objthedll.FNReadResource("V099", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg
                        End If

                    End If

                    ' The commit depends only on the final status, so a failure in either delete
                    ' rolls back both.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    ' The caller receives the same status that decided the commit.
                    StrRet(0) = StrLclRet(0)

            End Select
            ' The answer always carries the parsed screen with the messages gathered during the
            ' delete.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Covers an exception and modes other than D, which leave the transaction open.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)

            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

    ''' <summary>
    ''' Checks a number against the sequence, passing a branch as the last argument. NC and GC call
    ''' it with "DMD" and an empty branch. When Changed is not "0" the reply's Value replaces
    ''' strCurVal, and otherwise strCurVal is returned unchanged.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String) As String
        Try
            Dim strRst As String
            Dim dsTmp As New DataSet
            Dim dsRes As New DataSet
            dsRes = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If dsRes.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strRst = dsRes.Tables(0).Rows(0).Item("Value")
            Else
                strRst = strCurVal
            End If
            Return strRst
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

End Class
