' Serves a demand charge screen whose header is keyed by branch, product, account and demand
' header ID, with detail rows carried as grid XML in TBLCONTROL. FnFetchFrmDB, FnSetToDB and
' FnDeleteFrmDB each start with FnAssgnEvToStr, which fills the shared fields that the rest of the
' method reads: mode, user, connection key strunqid, record key and dsobj. Writes run in one
' read-uncommitted transaction through objDATxn and pass records through unauthorised copies,
' approval, rejection and drafts, and TxnFlag lets Finally roll back on exceptions. Replies are
' string arrays with the status in slot 0 ("-1" is success) and, in slot 1, the screen XML with
' the accumulated StrErrMsg.
#Region "References"
Imports WELNONO.DAL_WELNONO
Imports WELNONO.DAL_Loans
Imports WELNONO.WELNONOGEN
Imports WELNONO.BL_Loans
Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
#End Region
Public Class OM_DemandCharges
#Region " Variables Declaration "
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    ''' <summary>
    ''' Message list shared by every method of the instance. Each FuncAppendMessage call adds to it
    ''' and nothing here resets it to the empty element, so one instance used for several calls also
    ''' returns the earlier messages.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''' <summary>
    ''' Screen dataset serialized by FnAssgnEvToStr before any change. Drafts (NF, GF), reject (R)
    ''' and the reparse at the start of NC/GC/MC use this copy, and the update path of FnSetToDB
    ''' overwrites it with the grid marked U.
    ''' </summary>
    Dim strscreenxml As String
    Dim strconn As String
    ''' <summary>
    ''' Key of the connection and transaction held by objDATxn, built as user ID + screen ID + event
    ''' timestamp. Every call in one method passes the same value, so they all share one connection
    ''' and transaction.
    ''' </summary>
    Dim strunqid As String
    Dim strLang As String
    ''' <summary>
    ''' Three-slot arrays (indices 0 to 2): slot 0 is the status, where "-1" means success, and slot
    ''' 1 is the XML sent back. This class does not set slot 2.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft As String
    Dim strstatus As String
    ''' <summary>
    ''' Holds the latest validator or DAL result inside a method. Most paths copy its XML into
    ''' StrRet at the end, but the NC/GC/MC save returns it directly.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim strchanges As String
    Dim struniqueid As String
    ''' <summary>
    ''' Operation tag read from evOprtnTag. It selects the branch in FnFetchFrmDB (N, M, U, V, H,
    ''' G), in FnSetToDB (NC, GC, MC, A, NF, GF, R) and in FnDeleteFrmDB (D).
    ''' </summary>
    Dim strmode As String
    Dim strCrtdBy As String
    Dim strScrChangXML As String
    ''' <summary>
    ''' Record key joined with pipes as BrID|PrdID|AcctID|DemandHdrID. Unauthorised-store,
    ''' draft-insert and approval calls find the record by it, so it is rebuilt whenever the header
    ''' ID changes.
    ''' </summary>
    Dim strScrMVal As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strKyFlds As String
    ''' <summary>
    ''' Key of the unauthorised or draft row, read from TBLCONTROLDEF.HDU_PK_ID. The U, H, G and GF
    ''' paths and the draft delete after a GC save use it.
    ''' </summary>
    Dim strPKID As String
    ''' <summary>
    ''' Name of the first table in the parsed screen dataset. N mode writes the generated
    ''' DemandHdrID into this table's first row, and the DemandHdrID caption is read under this
    ''' name.
    ''' </summary>
    Dim strTblName As String
    Dim strid As String
    Dim strMsgID As String
    Dim strlinkid As String
    Dim strdoccode As String
    Dim strtxnflag As String
    Dim strMnuID As String
    Dim strxml As String
    Dim strprdid As String
    Dim strrateid As String
    Dim strDtTime As String
    Dim stropbrid As String
    ''' <summary>
    ''' Display value stored with unauthorised and draft rows; FnAssgnEvToStr fills it with the
    ''' header's BusnDt.
    ''' </summary>
    Dim strdispfld As String
    ''' <summary>
    ''' Event values of the request (screen, user, mode, record status fields). FuncGetXMLString
    ''' fills it and FuncSetXMLString writes it back into every reply, so values changed with
    ''' FnChngEntColValues reach the client.
    ''' </summary>
    Dim colnEntVar() As Collection
    Dim colparam As Collection
    Dim colln As Collection
    Dim dss As DataSet
    Dim DsMst As New DataSet
    Dim ds As New DataSet
    Dim objds As New DataSet
    Dim dsnew As New DataSet
    ''' <summary>
    ''' Screen dataset of the current request, replaced by FnAssgnEvToStr on each entry. It holds
    ''' LON_tDemandHdr, TBLCONTROL with the grid XML, and TBLCONTROLDEF.
    ''' </summary>
    Dim dsobj As New DataSet
    Dim objds1 As New DataSet
    Dim dsapp As New DataSet
    Dim dsby As New DataSet
    Dim dsdraft As New DataSet
    Dim ds1 As New DataSet
    Dim dsDocType As New DataSet
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim dssupd As New DataSet
    ''' <summary>
    ''' True while a transaction begun here is neither committed nor rolled back. The Finally blocks
    ''' of FnSetToDB and FnDeleteFrmDB roll back while it is still set, which covers exceptions and
    ''' modes that skip the commit step.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    Dim StrMsgParam As String
    Dim strerrmsg1 As String
    ''' <summary>
    ''' Key parts of the demand header, taken from dsobj by FnAssgnEvToStr. U mode replaces them
    ''' with the values stored in the unauthorised XML, and NC/GC replace dhdrid when the sequence
    ''' moves it.
    ''' </summary>
    Dim dhdrid As String
    Dim brid As String
    Dim prdid As String
    Dim acctid As String

#End Region
#Region " Object Creation "

    ''' <summary>
    ''' Charge calculator; FnCallFrmUIEvent uses it to price a charge code.
    ''' </summary>
    Dim objchrgcal As New clsDmdChrgCalc
    Dim objdal As New DAL_Loans.DAL_DemandCharges
    Dim objxmlmsg As New FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objtheysdll As New TTDeveloper.StrManip
    ''' <summary>
    ''' Draft rows saved for later (NF inserts, GF updates). G mode reads them and a successful GC
    ''' save deletes them.
    ''' </summary>
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Store of unauthorised copies that wait for approval: check, insert, fetch, update, approve,
    ''' reject and delete by menu and record key.
    ''' </summary>
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Owns connections and transactions keyed by strunqid. Each method that creates a connection
    ''' closes it in its Finally block.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Converts between XML and DataSet and reads message texts by resource code.
    ''' </summary>
    Dim objthedll As New FRW.TTDeveloper.StrManip
    Dim objconfig As New FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Record and charge validator. Each method copies the screen schema and caption into it before
    ''' calling FnRecValdtn.
    ''' </summary>
    Dim objbl As New BL_Demand
    ''' <summary>
    ''' Sequence source for DemandHdrID under the purpose "DMD".
    ''' </summary>
    Dim objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator

#End Region
#Region "Attributes"
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' When not empty, a save that needs approval first looks for an unauthorised row with the same
    ''' record key under this menu. If there is none, it inserts one holding ParentXML before
    ''' inserting this screen's own row.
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
    ''' XML stored as the parent's unauthorised row in that case; it is not read while ParentMnuId
    ''' is empty.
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
    ''' Schema passed to FuncGetXMLString when request XML is parsed, and copied into objbl and
    ''' objdal before validation and writes.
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
    ''' Caption source that FnReadCaption uses to name fields (DemandHdrID, ChargeID) inside the
    ''' V002, P010 and V025 messages; it is also copied into objbl.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
#End Region
#Region " Fetch Logic Data -- FnFetchFrmDb "
    ''' <summary>
    ''' Loads the screen for the mode in evOprtnTag and returns the status in slot 0 and the screen
    ''' XML in slot 1. No transaction is opened, and the connection is closed in Finally even when
    ''' an exception is rethrown.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()

        Try
            Dim ArrStr(2) As String
            Dim ArrStrS(2) As String
            Dim dsaud As New DataSet
            Dim dsDraftRtv As New DataSet
            Dim ArrStrU() As String
            Dim ArrStrL() As String
            Dim strLnAmt As String
            Dim strMsgDisp As String

            'Assigning the xml values to the string
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' Needs strunqid and strconn, which FnAssgnEvToStr sets on the line above.
            objDATxn.FuncCreateConnection(strunqid, strconn)

            'if Function called in New (Insert) Mode and Edit (Update Mode)
            Select Case strmode
                ' The FnRecValdtn result picks the path. With "-1", N mode goes on to a loan check
                ' and a new header ID, while M mode gets V002. With "1", the unauthorised copy is
                ' loaded if there is one. Any other result returns the validator's message with
                ' status "0".
                Case "N", "M"
                    'Validating data
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ArrStr = objbl.FnRecValdtn(strunqid, XMLStr)
                    If ArrStr(0) = "-1" Then
                        If strmode = "N" Then
                            ' N mode draws a new DemandHdrID from the DMD sequence only when the
                            ' loan-amount check returns "Y". Any other answer adds V177 and status
                            ' "0", but the XML is still rebuilt below.
                            strLnAmt = objdal.Fn_LON_sgetLnAmt_Dmd(strunqid, brid, prdid, acctid)
                            If strLnAmt = "Y" Then
                                dsobj.Tables(strTblName).Rows(0)("DemandHdrID") = FuncGenDhdrID(strunqid, "DMD")
                                ArrStr(0) = "-1"
                                ArrStr(1) = XMLStr
                            Else
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V177", "Validation", objthedll.FNReadResource("V177"), "")
                                ArrStr(0) = "0"
                            End If
                        Else
                            ' V002 names the DemandHdrID field by its caption from ScrXmlCaption,
                            ' and FnAssgnMsgParam places the caption into the resource text.
                            StrMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "DemandHdrID")
                            strerrmsg1 = objthedll.FNReadResource("V002")
                            strMsgDisp = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strMsgDisp, "")
                            ArrStrS(0) = "1"
                            ArrStrS(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return ArrStrS
                        End If
                        ' Rebuilt from dsobj, so in N mode the reply carries the newly generated
                        ' header ID.
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ArrStr(1) = XMLStr
                    ElseIf ArrStr(0) = "1" Then
                        ' Looks for an unauthorised copy under this menu and key. Status "6" gives
                        ' P009. Status "0" means there is none and gives V038 with status "1". Any
                        ' other status carries the stored row.
                        dsDraftRtv = New DataSet
                        ArrStr = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If ArrStr(0) = "6" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009"), "")
                            ArrStr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ElseIf Not ArrStr(0) = "0" Then
                            dsDraftRtv = objthedll.FnXMLToDS(ArrStr(1))
                            ' The unauthorised row keeps the whole screen XML in its first cell,
                            ' so the XML is parsed a second time to get the screen dataset.
                            dsaud = objthedll.FnXMLToDS(dsDraftRtv.Tables(0).Rows(0)(0))
                            If dsaud.Tables(0).Rows.Count > 0 Then
                                ' Refreshes the record-status event fields. Then, when
                                ' FnFetchRecStat returns "1", evRecModifiedStatus, evModifiedBy
                                ' and evModifiedDate are overwritten from its SendToEdit, LstModBy
                                ' and LstModDt columns. The U, V and H paths repeat this step.
                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                Dim dsrectmp As New DataSet
                                ArrStrS = objdal.FnFetchRecStat(strunqid, brid, prdid, acctid, dhdrid)
                                If ArrStrS(0) = "1" Then
                                    dsrectmp = objthedll.FnXMLToDS(ArrStrS(1))
                                    objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsrectmp.Tables(0).Rows(0).Item("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsrectmp.Tables(0).Rows(0).Item("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsrectmp.Tables(0).Rows(0).Item("LstModDt"))
                                End If
                                ' Adds the TBLOMTASK row that locks or unlocks the demand amount,
                                ' then returns the unauthorised copy in place of the entered data.
                                Fntask(dsaud)
                                ArrStr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsaud, StrErrMsg)
                                Return ArrStr
                            End If
                        Else
                            Fntask(dsobj)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATION", objthedll.FNReadResource("V038"), "")
                            ArrStr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            ArrStr(0) = "1"
                            Return ArrStr
                        End If
                    Else
                        ' A validation failure returns the validator's message list itself, with
                        ' status "0".
                        StrErrMsg = ArrStr(1)
                        ArrStr(0) = "0"
                        ArrStr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If

                ' Opens the unauthorised copy for editing with no validation, and always returns
                ' "-1".
                Case "U"
                    'Fetching data from unauth table for edit mode
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    ArrStrU = objuna.FnGETUnAuth(strunqid, strPKID)
                    ' dsobj is replaced by the unauthorised result, whose first cell holds the
                    ' screen XML parsed on the next lines.
                    dsobj = objthedll.FnXMLToDS(ArrStrU(1))
                    Dim dsXML As New DataSet
                    dsXML = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0))
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")

                    ' These stored key values replace the request's key before FnFetchRecStat, so
                    ' the status lookup matches the stored record.
                    dhdrid = dsXML.Tables("LON_tDemandHdr").Rows(0).Item("DemandHdrID")
                    brid = dsXML.Tables("LON_tDemandHdr").Rows(0).Item("BrID")
                    prdid = dsXML.Tables("LON_tDemandHdr").Rows(0).Item("PrdID")
                    acctid = dsXML.Tables("LON_tDemandHdr").Rows(0).Item("AcctID")

                    Dim dsrectmp As New DataSet
                    ArrStrS = objdal.FnFetchRecStat(strunqid, brid, prdid, acctid, dhdrid)
                    If ArrStrS(0) = "1" Then
                        dsrectmp = objthedll.FnXMLToDS(ArrStrS(1))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsrectmp.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsrectmp.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsrectmp.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    Fntask(dsXML)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsXML, StrErrMsg)
                    ArrStr(0) = "-1"
                    ArrStr(1) = XMLStr
                    Return ArrStr


                ' View from the main table. Only a validator result other than "0" and "-1"
                ' reaches the fetch: "0" returns the validator message, and "-1" returns V017,
                ' both with status "1".
                Case "V"
                    'Fetching data from main table for view mode
                    Dim dsgrid As New DataSet
                    Dim dtGrid As New DataTable

                    'Validate screen record before fetching the record for view
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' The validator receives XML rebuilt from the event values and dsobj, not the
                    ' raw request string.
                    ArrStrL = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If ArrStrL(0) = "0" Then
                        StrErrMsg = ArrStrL(1)
                        ArrStrL(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ArrStrL(0) = "1"
                        Return ArrStrL
                    End If


                    If ArrStrL(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017"), "")
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ArrStr(0) = "1"
                        ArrStr(1) = XMLStr
                        Return ArrStr
                    End If

                    Dim ArrStrLocal() As String
                    ' Fngetdata returning "-1" is handled as failure and gives P019; any other
                    ' status carries the grid rows.
                    ArrStrLocal = objdal.Fngetdata(strunqid, strScrID, brid, prdid, acctid, dhdrid)
                    If Not ArrStrLocal(0) = "-1" Then
                        dsgrid = objthedll.FnXMLToDS(ArrStrLocal(1))
                        ' BusnDt is taken from the first grid row into the header. The column is
                        ' then dropped so it does not repeat in the grid XML stored in
                        ' TBLCONTROL.DemandCharges_GrdXml.
                        dsobj.Tables("LON_tDemandHdr").Rows(0)("BusnDt") = dsgrid.Tables(0).Rows(0).Item("BusnDt")
                        dsgrid.Tables(0).Columns.Remove("BusnDt")
                        dsobj.Tables("TBLCONTROL").Rows(0)("DemandCharges_GrdXml") = objthedll.FnXMLInAttrFrmt(dsgrid)

                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        Dim dsrectmp As New DataSet
                        ArrStrS = objdal.FnFetchRecStat(strunqid, brid, prdid, acctid, dhdrid)
                        If ArrStrS(0) = "1" Then
                            dsrectmp = objthedll.FnXMLToDS(ArrStrS(1))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsrectmp.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsrectmp.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsrectmp.Tables(0).Rows(0).Item("LstModDt"))
                        End If

                        ArrStr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ArrStr(0) = "-1"
                        Return ArrStr
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019"), "")
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ArrStr(0) = "1"
                        ArrStr(1) = XMLStr
                        Return ArrStr
                    End If

                ' History view. Unlike V, only validator status "1" continues; every other status
                ' returns the validator message with status "1".
                Case "H"
                    'Fetching data from history table

                    Dim dsgrid As New DataSet
                    Dim dtGrid As New DataTable

                    'validate screen record before fetching the record from history
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ArrStrL = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If Not ArrStrL(0) = "1" Then
                        StrErrMsg = ArrStrL(1)
                        ArrStrL(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ArrStrL(0) = "1"
                        Return ArrStrL
                    End If

                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim Arrstr1() As String
                    ' History is looked up by HDU_PK_ID rather than by the record key. Here too
                    ' "-1" is handled as failure and gives P019.
                    Arrstr1 = objdal.FnFetchHis(strunqid, strScrID, strPKID)

                    If Not Arrstr1(0) = "-1" Then
                        dssel = objthedll.FnXMLToDS(Arrstr1(1))
                        ' BusnDt is read from the first result table before the table named
                        ' "Table" is removed. The table then left first is renamed ITEMDET and
                        ' becomes the grid XML.
                        dsobj.Tables("LON_tDemandHdr").Rows(0)("BusnDt") = dssel.Tables(0).Rows(0).Item("BusnDt")
                        dssel.Tables.Remove("Table")
                        dssel.Tables(0).TableName = "ITEMDET"

                        strxml = objthedll.FnXMLInAttrFrmt(dssel)
                        dsobj.Tables("TBLCONTROL").Rows(0)("DemandCharges_GrdXml") = strxml
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        Dim dsrectmp As New DataSet
                        ArrStrS = objdal.FnFetchRecStat(strunqid, brid, prdid, acctid, dhdrid)
                        If ArrStrS(0) = "1" Then
                            dsrectmp = objthedll.FnXMLToDS(ArrStrS(1))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsrectmp.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsrectmp.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsrectmp.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        ArrStr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' The number -1 is assigned into a string slot and stored as "-1".
                        ArrStr(0) = -1
                        Return ArrStr
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019"), "")
                        ArrStr(0) = "1"
                        ArrStr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return ArrStr

                    End If


                ' Reopens a draft; the draft row's first cell holds the saved screen XML.
                Case "G"
                    '<summary>
                    'Fetching data from draft table
                    '</summary>
                    '<remarks></remarks>
                    Dim dsdraft As New DataSet
                    Dim dsmain As New DataSet
                    Dim ArrDraft() As String
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    ArrDraft = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(ArrDraft(1))
                    dsmain = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0))
                    ' The draft key is written back into HDU_PK_ID. A later GF update reads that
                    ' field, and FnAssgnEvToStr reads it for the GC draft delete, so both act on
                    ' this same draft row.
                    dsmain.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    ArrStr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsmain, StrErrMsg)
                    ArrStr(0) = -1
                    Return ArrStr

            End Select

            Return ArrStr
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
#End Region

#Region " Insert Logic Data -- FnSetToDb "
    ''' <summary>
    ''' Writes the screen for the mode in evOprtnTag. strSts starts at "-1" and drops to "0" at the
    ''' first failed step, and commit or rollback follows it. NC/GC/MC return StrLclRet directly;
    ''' the other modes fall through to the end, where StrRet takes the XML.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()

        Try
            Dim dschk1 As New DataSet
            Dim strApprove As String
            ' Passed as "N" in every FnINSDmdChrg call.
            Dim strEligble As String = "N"
            Dim strAuthFlag As String
            Dim NArrStr() As String
            Dim UArrStr() As String
            Dim strSts As String = "-1"
            StrRet(0) = "-1"

            'Assigning values to global collection
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            'Selecting the case based on the Operational Status.

            Select Case strmode
                ' Save of new, draft-origin and modified records. Writes start unapproved with
                ' auth flag "Y"; only when FnChkApprv reports "0" is the record written as
                ' approved.
                Case "NC", "GC", "MC"
                    'In case of New/Modify Condition the follwing code will get Excecuted
                    strApprove = "N"
                    strAuthFlag = "Y"
                    Dim dst As New DataSet
                    Dim dse As New DataSet
                    Dim dss As New DataSet
                    Dim ds As New DataSet
                    Dim strchanges As String

                    ' Reparses the request as received, so XMLStr starts from the unchanged screen
                    ' before any header ID change below.
                    dss = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dss, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Opens a read-uncommitted transaction. TxnFlag tells the Finally block to
                    ' roll back if an exception escapes before the commit or rollback step.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.mConReadUnCommitted)
                    TxnFlag = True
                    If strmode = "NC" Or strmode = "GC" Then
                        ' For NC and GC the sequence is set from the entered header ID. When it
                        ' reports Changed other than "0", its returned value replaces the entered
                        ' one, and the record key, the XML to validate and a P010 message follow it.
                        dsobj.Tables("LON_tDemandHdr").Rows(0)("DemandHdrID") = FuncSetDHdrID(strunqid, dhdrid, "DMD")
                        If dsobj.Tables("LON_tDemandHdr").Rows(0)("DemandHdrID") <> dhdrid Then
                            dhdrid = dsobj.Tables("LON_tDemandHdr").Rows(0)("DemandHdrID")
                            strScrMVal = brid + "|" + prdid + "|" + acctid + "|" + dhdrid
                            StrMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "DemandHdrID")
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objthedll.FNReadResource("P010", strLang, "MSG")) + " : " + dhdrid, "")
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        End If
                    End If

                    ' XMLStr carries the header ID that is saved, so validation checks that one.
                    ' The ID reaches the database through dsobj, which is serialized again before
                    ' the insert or update.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    TxnFlag = True
                    ' Validator "-1" takes the insert path and "1" the update path. Any other
                    ' status only sets the message list. Because strSts is then unchanged, that
                    ' last case still commits and returns the validator's own status.
                    If StrLclRet(0) = "-1" Then
                        ' Grid rows arrive as XML in DemandCharges_GrdXml. Parsing them and
                        ' writing them back with FnXMLInAttrFrmt stores them in attribute form
                        ' before dsobj is serialized for the insert.
                        strchanges = dsobj.Tables("TBLCONTROL").Rows(0)("DemandCharges_GrdXml")
                        ds = objthedll.FnXMLToDS(strchanges)
                        dsobj.Tables("TBLCONTROL").Rows(0)("DemandCharges_GrdXml") = objthedll.FnXMLInAttrFrmt(ds)
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        XMLStr = objthedll.FnDSToXML(dsobj)
                        ' FnChkApprv decides whether this menu needs approval. Any status other
                        ' than "0" puts the record into the main table unapproved and a copy into
                        ' the unauthorised store. "0" writes it approved by AUTO.
                        UArrStr = objuna.FnChkApprv(strunqid, strMnuID)
                        If Not UArrStr(0) = 0 Then
                            StrLclRet = objdal.FnINSDmdChrg(strunqid, strMnuID, XMLStr, strDtTime, strUsrID, strApprove, strAuthFlag, strEligble, AllowOverride, strmode, strLang)
                            If StrLclRet(0) = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang), "")
                            If Not StrLclRet(0) = "-1" Then strSts = "0"
                            Dim intCnt As Integer
                            ' Every grid row is marked GrdRecStatus "U" before the XML for the
                            ' unauthorised copy is built from dsobj.
                            For intCnt = 0 To ds.Tables(0).Rows.Count - 1
                                ds.Tables(0).Rows(intCnt)("GrdRecStatus") = "U"
                            Next
                            dsobj.Tables("TBLCONTROL").Rows(0)("DemandCharges_GrdXml") = objthedll.FnXMLInAttrFrmt(ds)
                            strxml = objthedll.FnDSToXML(dsobj)
                            ' With a parent menu, the parent's unauthorised row is created first
                            ' when it is missing, and this screen's row is inserted only if that
                            ' succeeds; otherwise strSts fails. When the parent row already
                            ' exists, only this screen's row is inserted.
                            If Not _ParentMnuId = "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strxml)
                                        If Not StrLclRet(0) = "-1" Then strSts = "0"
                                    Else
                                        strSts = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strxml)
                                    If Not StrLclRet(0) = "-1" Then strSts = "0"
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strxml)
                                If Not StrLclRet(0) = "-1" Then strSts = "0"

                                If Not StrLclRet(0) = "-1" Then strSts = "0"
                            End If

                        Else
                            ' No approval needed: audit columns LstApprvdBy = AUTO and LstApprvdDt
                            ' are added to the first table of dsobj, and the record is written
                            ' with approve "Y" and auth flag "N". Success adds P020.
                            FnAssignToDS(dsobj, "LstApprvdBy", "AUTO")
                            FnAssignToDS(dsobj, "LstApprvdDt", strDtTime)
                            strApprove = "Y"
                            strAuthFlag = "N"
                            StrLclRet = objdal.FnINSDmdChrg(strunqid, strMnuID, XMLStr, strDtTime, strUsrID, strApprove, strAuthFlag, strEligble, AllowOverride, strmode, strLang)
                            If StrLclRet(0) = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang), "")
                        End If
                        ' Marks failure when the last step of either branch did not return "-1".
                        If Not StrLclRet(0) = "-1" Then strSts = "0"

                        If strSts = "-1" Then
                            StrRet(0) = "-1"
                        Else
                            StrRet(0) = "0"
                        End If
                    Else

                        ' Validator "1" takes the update path. It uses the same approval split,
                        ' but without approval the main record is updated directly, with LstModBy
                        ' set to AUTO.
                        If StrLclRet(0) = "1" Then
                            strchanges = dsobj.Tables("TBLCONTROL").Rows(0)("DemandCharges_GrdXml")
                            ds = objthedll.FnXMLToDS(strchanges)
                            UArrStr = objuna.FnChkApprv(strunqid, strMnuID)
                            objdal.ScrXmlSchema = _ScrXmlSchema
                            strxml = objthedll.FnDSToXML(dsobj)

                            If UArrStr(0) = "0" Then
                                FnAssignToDS(dsobj, "LstModBy", "AUTO")
                                FnAssignToDS(dsobj, "LstModDt", strDtTime)
                                strxml = objthedll.FnDSToXML(dsobj)
                                StrLclRet = objdal.FnUPDDmdChrg(strunqid, strMnuID, strxml, strDtTime, strUsrID, "N", "Y", strmode, strLang)
                                If Not StrLclRet(0) = "-1" Then strSts = "0"
                            Else
                                ' With approval, the steps depend on whether this key already has
                                ' an unauthorised row. If none, the main table gets an insert and
                                ' a new unauthorised row (with the parent step as above). If one
                                ' exists, the main table gets an insert and the stored
                                ' unauthorised XML is replaced.
                                NArrStr = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                                If NArrStr(0) = "0" Then 'if record not present in unauth table 
                                    StrLclRet = objdal.FnINSDmdChrg(strunqid, strMnuID, strxml, strDtTime, strUsrID, strApprove, strAuthFlag, strEligble, AllowOverride, strmode, strLang)

                                    If Not StrLclRet(0) = "-1" Then strSts = "0"
                                    Dim intCnt As Integer
                                    For intCnt = 0 To ds.Tables(0).Rows.Count - 1

                                        ds.Tables(0).Rows(intCnt)("GrdRecStatus") = "U"

                                    Next
                                    dsobj.Tables("TBLCONTROL").Rows(0)("DemandCharges_GrdXml") = objthedll.FnXMLInAttrFrmt(ds)
                                    ' strscreenxml is overwritten here with the U-marked grid, so
                                    ' later steps in this call use the saved version.
                                    strscreenxml = objthedll.FnDSToXML(dsobj)
                                    If Not _ParentMnuId = "" Then
                                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                        If StrLclRet(0) = "0" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                            If StrLclRet(0) = "-1" Then
                                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                                If Not StrLclRet(0) = "-1" Then strSts = "0"
                                            Else
                                                strSts = "0"
                                            End If
                                        Else
                                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                            If Not StrLclRet(0) = "-1" Then strSts = "0"
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                        If Not StrLclRet(0) = "-1" Then strSts = "0"
                                    End If

                                    If Not StrLclRet(0) = "-1" Then strSts = "0"

                                Else

                                    StrLclRet = objdal.FnINSDmdChrg(strunqid, strMnuID, strxml, strDtTime, strUsrID, strApprove, strAuthFlag, strEligble, AllowOverride, strmode, strLang)
                                    If Not StrLclRet(0) = "-1" Then strSts = "0"
                                    Dim intCnt As Integer
                                    For intCnt = 0 To ds.Tables(0).Rows.Count - 1
                                        ds.Tables(0).Rows(intCnt)("GrdRecStatus") = "U"

                                    Next
                                    dsobj.Tables("TBLCONTROL").Rows(0)("DemandCharges_GrdXml") = objthedll.FnXMLInAttrFrmt(ds)
                                    strscreenxml = objthedll.FnDSToXML(dsobj)
                                    StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                                    If Not StrLclRet(0) = "-1" Then strSts = "0"
                                End If

                            End If
                            ' MC adds P001 whatever the outcome of the update path.
                            If strmode = "MC" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001"), "")
                            End If
                        Else
                            ' Validator failure: its result becomes the message list.
                            StrErrMsg = StrLclRet(1)
                        End If
                    End If

                    ' A draft-origin save that succeeded also deletes its draft in the same
                    ' transaction, so a failed delete rolls back the save itself.
                    If strmode = "GC" And strSts = "-1" And StrLclRet(0) = "-1" Then
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If Not StrLclRet(0) = "-1" Then
                            strSts = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strLang), "")
                        End If
                    End If

                    ' A rollback also forces status "0" into the returned array, so the caller
                    ' sees failure even when the last call itself returned "-1".
                    If strSts = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(0) = "0"
                    End If
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet


                ' Approval of an unauthorised record. The stored copy is read, the main record is
                ' updated as approved, and the unauthorised row is deleted, all in one
                ' transaction.
                Case "A"
                    Dim dsaud As New DataSet
                    Dim dataout As New DataSet
                    Dim dsgrid As New DataSet
                    Dim dsdraft As New DataSet
                    strAuthFlag = "N"
                    strApprove = "Y"
                    '<summary>
                    'Function called in Unauth
                    'Used to approve a record inserted in unauth table 
                    '</summary>
                    '<remarks></remarks>
                    Dim ErrCode As String
                    Dim resultarr() As String

                    'beginning tranasction
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.mConReadUnCommitted)
                    TxnFlag = True

                    'fetching data from unauth and passing it to the main table
                    resultarr = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    ' Status "1" returns a row whose first column holds the screen XML and whose
                    ' later columns hold extra values. FnAssignToDS adds each later column, from
                    ' index 1, to a copy of the screen dataset before the update.
                    If resultarr(0) = "1" Then
                        dataout = objthedll.FnXMLToDS(resultarr(1))
                        dsgrid = objthedll.FnXMLToDS(dataout.Tables(0).Rows(0)(0))
                        dsdraft = dsgrid.Copy()
                        For i As Int32 = 1 To dataout.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsdraft, dataout.Tables(0).Columns(i).ToString(), dataout.Tables(0).Rows(0).Item(i))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        XMLStr = objthedll.FnDSToXML(dsdraft)
                        StrLclRet = objdal.FnUPDDmdChrg(strunqid, strMnuID, XMLStr, strDtTime, strUsrID, strAuthFlag, strApprove, strmode, strLang)

                        ' The unauthorised row is deleted only after the update succeeds, inside
                        ' the same transaction. P003 marks success, and E014 covers either step
                        ' failing.
                        If StrLclRet(0) = "-1" Then StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If StrLclRet(0) = "-1" Then ErrCode = "P003" Else ErrCode = "E014"
                    Else
                        ' Other FnApprove statuses map to messages. "2" gives P014 and, by setting
                        ' status "-1", still commits. "3" gives P007, "4" gives V040 and "5" gives
                        ' P008, and these roll back.
                        StrLclRet(0) = "0"
                        If resultarr(0) = "2" Then
                            ErrCode = "P014"
                            StrLclRet(0) = "-1"
                        ElseIf resultarr(0) = "3" Then
                            ErrCode = "P007"
                        ElseIf resultarr(0) = "4" Then
                            ErrCode = "V040"
                        ElseIf resultarr(0) = "5" Then
                            ErrCode = "P008"
                        End If
                    End If

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, ErrCode, "PROCESS", objthedll.FNReadResource(ErrCode), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdraft, StrErrMsg)


                ' Save for later on a new record: the request XML as received is stored as a draft
                ' under the record key, without validation. P005 reports success and P026 failure.
                Case "NF"
                    '<summary>
                    'Function Called in New Mode case Save For Later is true
                    'It inserts a record in draft table
                    '</summary>
                    '<remarks></remarks>
                    Dim dsdraft As New DataSet
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.mConReadUnCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If
                    ' Commit depends only on the draft insert.
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    Return StrRet

                ' Updates the existing draft found by HDU_PK_ID with the current screen XML,
                ' without validation. The messages and commit rule are the same as for NF.
                Case "GF"

                    '<summary>
                    'Function Called when in New Mode case Save For Later is true
                    'It updates a record inserted in draft table
                    '</summary>
                    '<remarks></remarks>
                    ds = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.mConReadUnCommitted)
                    TxnFlag = True

                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)

                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If

                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                ' Rejection: FnReject acts on the unauthorised row for this key, then the main
                ' record is updated from strscreenxml with approval status "R". Both calls must
                ' return "-1" for the commit, and P004 or E001 reports the outcome.
                Case "R"

                    Dim ApprStatus As String = "R"

                    ' The number 0 is stored in the string variable as "0".
                    strAuthFlag = 0


                    '<summary>
                    'Function Called in Modify Case and
                    'Used when data roll backs to old values fromunauth table and main table is in modified state.
                    '</summary>
                    '<remarks></remarks>
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.mConReadUnCommitted)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) = "-1" Then StrLclRet = objdal.FnUPDDmdChrg(strunqid, strMnuID, strscreenxml, strDtTime, strUsrID, ApprStatus, strAuthFlag, strmode, strLang)

                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang), "")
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
                    End If

            End Select
            ' Modes that fall through (A, NF, GF, R) get their reply XML rebuilt from dsobj here.
            ' A and R turn a failure into status "0". NF and GF already carry the draft call's
            ' status in StrRet.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            If (strmode = "A" Or strmode = "R") AndAlso Not StrLclRet(0) = "-1" Then StrRet(0) = "0"
            StrRet(1) = StrLclRet(1)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Rolls back when an exception left the transaction open.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
#End Region
#Region "Generate and Set DemandHdrID"
    ''' <summary>
    ''' Draws the next DemandHdrID for the purpose from the sequence source, which returns XML with
    ''' a Value column. When that XML has no table or no row, the function ends without a Return and
    ''' yields Nothing.
    ''' </summary>
    Public Function FuncGenDhdrID(ByVal strunqid As String, ByVal strpurpose As String) As String
        Try
            Dim strDemandHdrID As String
            Dim ds As New DataSet
            Dim dsnew As New DataSet
            ds = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strpurpose))
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    strDemandHdrID = ds.Tables(0).Rows(0)("Value")
                    Return ds.Tables(0).Rows(0)("Value")
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Offers strCurVal to the sequence through SetNextValue. A Changed value other than "0" means
    ''' the sequence's Value replaces it: entering 105 with Changed "1" and Value 106 returns 106,
    ''' while Changed "0" returns 105.
    ''' </summary>
    Public Function FuncSetDHdrID(ByVal strunqid As String, ByVal strCurVal As String, ByVal strpurpose As String) As String
        Try
            Dim strDemandHdrID As String
            Dim ds As New DataSet
            Dim dsnew As New DataSet
            dsnew = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strunqid, strCurVal, strpurpose))
            If dsnew.Tables(0).Rows(0)("Changed") <> "0" Then
                strDemandHdrID = dsnew.Tables(0).Rows(0)("Value")
            Else
                strDemandHdrID = strCurVal
            End If
            Return strDemandHdrID
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
#End Region
#Region "Fn Chrg Calc "
    ''' <summary>
    ''' Handles a client event without FnAssgnEvToStr. It parses the XML into the field ds with the
    ''' screen schema and sets only the connection fields. It reacts only to TXTChargeID; every
    ''' other control gets status "-1" with the current data.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim ChrgDs As New DataSet
            Dim dsCompChrg As New DataSet
            Dim dsChrgDet As New DataSet
            Dim ArrStr(2) As String
            Dim strCaption As String
            Dim strResMsg As String
            Dim strDispMsg As String
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            strScrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            ' Same connection key rule as in FnAssgnEvToStr.
            strunqid = strUsrID + strScrID + strDtTime
            strconn = objconfig.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)
            strprdid = ds.Tables("LON_tDemandHdr").Rows(0)("PrdID")
            If ctrlname = "TXTChargeID" Then
                Dim objchargeid As Object
                ' The charge ID is taken from the first detail row only. An empty one returns "-1"
                ' without a lookup.
                objchargeid = ds.Tables("LON_tDemandDet").Rows(0)("ChargeID")

                If objchargeid <> "" Then
                    ' Fngetchrgdetl returning "-1" gives V025. Any other status carries OptnType
                    ' and OptnTypeID, which are copied into the detail row.
                    StrLclRet = objdal.Fngetchrgdetl(strunqid, strprdid, objchargeid)
                    If Not StrLclRet(0) = "-1" Then
                        ChrgDs = objthedll.FnXMLToDS(StrLclRet(1))
                        ds.Tables("LON_tDemandDet").Rows(0)("OptnType") = ChrgDs.Tables(0).Rows(0)("OptnType")
                        ds.Tables("LON_tDemandDet").Rows(0)("OptnTypeID") = ChrgDs.Tables(0).Rows(0)("OptnTypeID")

                        Dim objCode As Object
                        ' The calculator receives TBLCONTROL.ChrgID, not the detail ChargeID, with
                        ' zeros for its remaining arguments.
                        objCode = ds.Tables("TBLCONTROL").Rows(0)("ChrgID")

                        ChrgDs = objchrgcal.FnChrgRoutine(strunqid, strprdid, objCode, 0.0, 0, 0, 0, 0)
                        ' A result row sets DemAmt to ChrgAmt, and a result with no tables sets
                        ' DemAmt to 0; both then call Fntask. A table with no rows leaves DemAmt
                        ' and the task rows unchanged.
                        If ChrgDs.Tables.Count > 0 Then
                            If ChrgDs.Tables(0).Rows.Count > 0 Then
                                ds.Tables("LON_tDemandDet").Rows(0)("DemAmt") = ChrgDs.Tables(0).Rows(0)("ChrgAmt")

                                Fntask(ds)
                            End If
                        Else
                            ds.Tables("LON_tDemandDet").Rows(0)("DemAmt") = 0
                            Fntask(ds)
                        End If
                        ' When FnChargeValidation is false, V025 is added with the ChargeID
                        ' caption and status "1" is returned, with the amount already filled in.
                        If objbl.FnChargeValidation(strunqid, strprdid, objchargeid) Then
                            ArrStr(0) = "-1"
                            ArrStr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            strCaption = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tDemandDet", "ChargeID")
                            strResMsg = objthedll.FNReadResource("V025", strLang)
                            strDispMsg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strCaption, strResMsg)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V025", "VALIDATION", strDispMsg, "")
                            ArrStr(0) = "1"
                            ArrStr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        End If
                    Else
                        strCaption = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tDemandDet", "ChargeID")
                        strResMsg = objthedll.FNReadResource("V025", strLang)
                        strDispMsg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strCaption, strResMsg)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V025", "VALIDATION", strDispMsg, "")
                        ArrStr(0) = "1"
                        ArrStr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    End If
                Else

                    ArrStr(0) = "-1"
                    ArrStr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                End If

            Else
                ArrStr(0) = "-1"
                ArrStr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            End If
            ' Returns "-1" with the current data for the hidden button's ServerClick.
            If ctrlname = "btnHidden" And Eventname = "ServerClick" Then
                ArrStr(0) = "-1"
                ArrStr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            End If
            Return ArrStr
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
#End Region
#Region "Taskgroup "
    ''' <summary>
    ''' Writes one UI instruction row for control CtlID into TBLOMTASK. With IsNewDataRow a row is
    ''' appended, since rowCnt then equals the row count; otherwise the last row is overwritten.
    ''' Each flag left unset is written as an empty string. Fntask's call gives CTLID TTNDemAmt,
    ''' ENABLE n, VISIBLE y, READONLY n, ROWHIDE n, CLEARCTL n and an empty FOCUSTOCTRL.
    ''' </summary>
    Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim rowCnt As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow Then
                rowCnt = rowCnt + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= rowCnt Then
                    Dim tblOmTaskrow As DataRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(tblOmTaskrow)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(rowCnt)("CTLID") = CtlID
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rowCnt)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowCnt)("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rowCnt)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowCnt)("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rowCnt)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowCnt)("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rowCnt)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowCnt)("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rowCnt)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowCnt)("CLEARCTL") = ""
            End If
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rowCnt)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowCnt)("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets the state of the demand amount field from the first detail row. A DemAmt that compares
    ''' unequal to "0" disables TTNDemAmt, and a zero one enables it. The caller's dataset gets the
    ''' appended row because the same DataSet object is passed on.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet) As DataSet
        Try
            If ds.Tables("LON_tDemandDet").Rows(0)("DemAmt") <> "0" Then
                FnTaskGroup(ds, "TTNDemAmt", "n", "y", "n", "n", "n", , True)
            Else
                FnTaskGroup(ds, "TTNDemAmt", "y", "y", "n", "n", "n", , True)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "Fn Init Page "
    ''' <summary>
    ''' Prepares an empty screen. It parses the request into a DETAIL dataset, then seeds the
    ''' header's BusnDt from evBusnsDt, and both TBLCONTROL.Opbrid and the header's BrID from
    ''' evBrId. It opens no connection and always returns "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim ds As New DataSet
            Dim ds1 As New DataSet
            Dim ArrStr(2) As String
            ds.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ' The second parse fills ds1 with the event-values row that supplies these defaults.
            objxmlmsg.FuncGetXMLString(strxml, ds1, ds, StrErrMsg)
            ds.Tables("LON_tDemandHdr").Rows(0)("BusnDt") = ds1.Tables(0).Rows(0)("evBusnsDt")
            ds.Tables("TBLCONTROL").Rows(0)("Opbrid") = ds1.Tables(0).Rows(0)("evBrId")
            ds.Tables("LON_tDemandHdr").Rows(0)("BrID") = ds1.Tables(0).Rows(0)("evBrId")
            ArrStr(0) = "-1"
            ArrStr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return ArrStr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region " Delete Logic -- FnDelete "
    ''' <summary>
    ''' Deletes a record in mode D inside one transaction: first the unauthorised rows for the key,
    ''' then the main record through FnDelProdChrg. The commit needs both steps to return "-1". In
    ''' any other mode no step runs, the Finally block rolls back the open transaction, and the
    ''' status stays "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            StrRet(0) = "-1"
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.mConReadUnCommitted)
            TxnFlag = True
            strXML = objthedll.FnDSToXML(dsobj)
            Select Case strmode
                Case "D"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Deletion goes ahead when FnDmdChrgAppChk returns "-1" or, failing that, when
                    ' FnDmdChrgseditChk does. If neither passes, V099 is added and the non-"-1"
                    ' check status causes a rollback.
                    StrLclRet(0) = objdal.FnDmdChrgAppChk(strunqid, brid, prdid, acctid, dhdrid)
                    If StrLclRet(0) = "-1" Then

                        StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnDelProdChrg(strunqid, brid, prdid, acctid, dhdrid, strLang)

                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang), "")
                                StrLclRet(1) = StrErrMsg
                            Else
                                ' A failed main delete returns its own message in place of the
                                ' list, with status "0".
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If

                    Else

                        StrLclRet(0) = objdal.FnDmdChrgseditChk(strunqid, brid, prdid, acctid, dhdrid)
                        If StrLclRet(0) = "-1" Then

                            StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelProdChrg(strunqid, brid, prdid, acctid, dhdrid, strLang)

                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang), "")
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If

                        Else

                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objthedll.FNReadResource("V099", strLang), "")
                        End If

                    End If

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

            End Select
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            ' A rollback in mode D shows as status "0".
            If strmode = "D" AndAlso Not StrLclRet(0) = "-1" Then StrRet(0) = "0"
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
#End Region
#Region " ListItem Data - FnRtnListItem "
    ''' <summary>
    ''' Returns the list items for strPurpose as XML. Only the screen, user and timestamp are read
    ''' from the request, to build the connection key, and empty collections are passed to the
    ''' lookup.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim dsmain As New DataSet
        Dim colln As New Collection
        Dim colnc As New Collection
        Dim dsType As DataSet
        Try
            dsType = New DataSet
            objxmlmsg.FuncGetXMLString(strxml, dsmain, dsType, StrErrMsg)
            strScrID = dsmain.Tables(0).Rows(0)("evScrId")
            strUsrID = dsmain.Tables(0).Rows(0)("evUsrId")
            strDtTime = dsmain.Tables(0).Rows(0)("evDateTime")
            strunqid = strUsrID + strScrID + strDtTime
            dsType = objsys.FnRtnListItem(strunqid, strPurpose, colln, colnc)
            Return objthedll.FnDSToXML(dsType)
        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region
#Region " Assign Event to Variables - FnAssgnEvToStr"
    ''' <summary>
    ''' Parses the request into the screen dataset and the event-values row, then copies out the
    ''' fields the other methods rely on: mode, menu, operating branch, user, language, timestamp,
    ''' connection key and string, the unchanged screen XML and the record key parts. Callers pass
    ''' dsobj as DS by reference, so the later reads of dsobj see the dataset just parsed.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Dim DsTmp As DataSet
        Try

            DS = New DataSet
            DsTmp = New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, DsTmp, DS, StrErrMsg)
            strScrID = DsTmp.Tables(0).Rows(0)("evScrId")
            strUsrID = DsTmp.Tables(0).Rows(0)("evUsrId")
            strmode = DsTmp.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = DsTmp.Tables(0).Rows(0)("evMnuId")
            stropbrid = DsTmp.Tables(0).Rows(0)("evBrId")
            strDtTime = DsTmp.Tables(0).Rows(0)("evDateTime")
            strTblName = DS.Tables(0).TableName

            ' For user U1, screen S2 and timestamp T3, the key is U1S2T3.
            strunqid = strUsrID + strScrID + strDtTime
            strconn = objconfig.GetCnStr
            strLang = DsTmp.Tables(0).Rows(0)("evUsrBrwLang")

            ' Serialized before any change, so strscreenxml keeps the request as it was sent.
            strscreenxml = objthedll.FnDSToXML(DS)

            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            dhdrid = dsobj.Tables("LON_tDemandHdr").Rows(0)("DemandHdrID")
            brid = dsobj.Tables("LON_tDemandHdr").Rows(0)("BrID")
            prdid = dsobj.Tables("LON_tDemandHdr").Rows(0)("PrdID")
            acctid = dsobj.Tables("LON_tDemandHdr").Rows(0)("AcctID")
            strdispfld = dsobj.Tables("LON_tDemandHdr").Rows(0)("BusnDt")
            ' BrID 01, PrdID P1, AcctID A9 and DemandHdrID 105 give 01|P1|A9|105.
            strScrMVal = brid + "|" + prdid + "|" + acctid + "|" + dhdrid

        Catch ex As Exception
            Throw

        End Try
    End Function

#End Region
#Region " Assign Value to DataSet - FnAssignToDS"
    ''' <summary>
    ''' Adds ItmName as a string column to the first table of DSet and sets its value in the first
    ''' row. If that table already has the column, Columns.Add throws and the exception is rethrown.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

End Class
