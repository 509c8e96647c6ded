' Runs the server side of a loan product-change screen. It takes the screen's XML, validates it
' through BL_LON_Prdchange, and reads or writes records through DAL_LON_Prdchange, the
' unauthorised-entry store and the draft store. FnFetchFrmDB, FnSetToDB and FnDeleteFrmDB each
' first call FnAssgnEvToStr. That call parses the request into colnEntVar and dsobj and fills
' shared fields such as strmode, strunqid, strBrID, strPrdID, strAcctID and strscreenxml, which
' every later step reads. The operation tag in strmode then picks a branch, on a connection keyed
' by strunqid that is opened per call and closed in Finally. Results are string arrays whose index
' 0 holds a status code and index 1 the response XML.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports WELNONO.DAL_LOANS
Imports TTDataAccess
Imports WELNONOFRW.FRW

Public Class OM_LON_Prdchange
    ''' <summary>
    ''' Starts as an empty ERRMSG element that the message helpers append to. As a field it is never
    ''' reset, so messages appended in one call stay for later calls on the same instance.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Private strscreenxml As String
    Private strconn As String
    ''' <summary>
    ''' Built in FnAssgnEvToStr from user id, screen id and request date-time. It keys the
    ''' connection and transaction inside objDATxn and is passed to every DAL call.
    ''' </summary>
    Private strunqid As String
    ''' <summary>
    ''' Declared with bound 2, so it has indexes 0 to 2, but only 0 (status) and 1 (response XML)
    ''' are used. FnSetToDB sets index 0 to "-1" at its start.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft As String
    Private strstatus As String
    Dim StrLclRet(2) As String
    Dim StrLclBR(2) As String
    Private strmode As String
    Private strCrtdBy As String
    Private strDtTime As String
    Private strScrChangXML As String
    ''' <summary>
    ''' Record key in the unauthorised store: BrID, PrdID and AcctID joined by "|". For example,
    ''' BrID "01", PrdID "L5" and AcctID "123" give "01|L5|123".
    ''' </summary>
    Private strScrMVal As String
    Private strScrID As String
    Private strUsrID As String
    Private strKyFlds As String
    Private strPKID As String
    Dim strTblName As String
    Private strid As String
    Private strMsgID As String
    Private strlinkid As String
    ''' <summary>
    ''' Operating branch, taken from the request's evBrId and passed to the unauthorised-store
    ''' calls.
    ''' </summary>
    Private stropbrid As String
    Dim strdispfld As String = ""
    Private strtxnflag As String
    Private strMnuID As String
    Private strxml As String
    Private strxml2 As String
    Private strScrMnVal As String
    Private strlogtime As String
    ''' <summary>
    ''' Entity variables parsed from the request. Every response is built from them by
    ''' FuncSetXMLString, so helpers that change them also change the reply.
    ''' </summary>
    Private colnEntVar() As Collection
    Private dsnew As New DataSet
    Private dsobj As New DataSet
    Private dsapp As New DataSet
    Private dsby As New DataSet
    Private dsdraft As New DataSet
    Private ds As New DataSet
    Private dsHis As New DataSet
    Private dssel As New DataSet
    Private dsun As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' True from a begin-transaction call until its commit or rollback. The Finally blocks of
    ''' FnSetToDB and FnDeleteFrmDB roll back whenever it is still True.
    ''' </summary>
    Private TxnFlag As Boolean
    Private StrMsgParam As String
    Private strerrmsg1 As String
    Private strBrID As String
    Private strPrdID As String
    Private strAcctID As String
    Private strmsgparam1 As String
    Private strmsgparam2 As String
    Dim strerrmsgBR As String
    Dim objdal As New DAL_LON_Prdchange
    ''' <summary>
    ''' A second DAL_LON_Prdchange instance, used by FnSetToDB only for FnInsertprdcha; the other
    ''' DAL calls go through objdal.
    ''' </summary>
    Private objUnAuth As New DAL_LON_Prdchange
    Private objxmlmsg As New TTXMLMessage.clsXMLMessage
    Private objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objtheysdll As New TTDeveloper.StrManip
    Private objdraft As New TTDraft.DAL_Draft
    Private objuna As New TTUnAuthorized.TTUnAuthorized
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objthedll As New TTDeveloper.StrManip
    Private objconfig As New CBS_Config.CBS_Config
    Private objbl As New BL_LOANS.BL_LON_Prdchange
    Private objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
    Private strLang As String
    Dim objbr As New BRValidation.ClsBRValidation
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    ''' <summary>
    ''' Fetches data for the screen by mode. N, M and V validate first, M also reads pending
    ''' unauthorised entries, U reads one entry by primary key, H reads history, and G reads a
    ''' draft. Exceptions pass up to the caller, and the connection is closed in Finally on every
    ''' path.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim arrRetval(2) As String
            Dim strFetchRetXML As String
            Dim lclstrscreenxml() As String
            Dim lclXMLStr As String
            Dim dsrec As DataSet
            Dim strbr() As String
            Dim strFetchRetdXML As String
            Dim date1 As String
            Dim arrRetStat(2) As String
            Dim dsout As DataSet
            Dim s1 As String
            Dim arrRetVS(2) As String
            Dim output As String
            Dim arrRetHis(2) As String
            Dim arrRetdsdraft As String()
            Dim retxml As String

            ' Must run first: the connection below and every branch read strunqid, strconn,
            ' strmode and the key fields that it sets.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)


            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode
                Case "N"

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Validates the raw request XML. The branches below act on the status it
                    ' returns.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    ' Array assignment copies the reference, so arrRetval and StrLclRet are now
                    ' the same array. The next step passes the validation message StrLclRet(1) in
                    ' as message text before arrRetval(1) overwrites it.
                    arrRetval = StrLclRet

                    ds = objthedll.FnXMLToDS(strscreenxml, "")

                    arrRetval(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))

                    lclstrscreenxml = objdal.FnLngetdata(strunqid, strBrID, strPrdID, strAcctID)

                    strFetchRetXML = lclstrscreenxml(1)

                    dsrec = objthedll.FnXMLToDS(strFetchRetXML, "")
                    ' A status of "-1" or "1" from FnLngetdata gives status "-1" and a response
                    ' built from StrErrMsg. Any other status leaves the validation status and
                    ' message in place.
                    If lclstrscreenxml(0) = "-1" Then
                        arrRetval(0) = "-1"

                        arrRetval(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    ElseIf lclstrscreenxml(0) = "1" Then
                        arrRetval(0) = "-1"
                        arrRetval(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    End If

                Case "M"
                    ds = objthedll.FnXMLToDS(strscreenxml, "")

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Rebuilds the request XML from the screen dataset, so validation sees the
                    ' screen's data together with the entity variables.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    ' When validation returns "-1", cancel data is looked up. A "-1" from that
                    ' lookup returns status "-1" with no new message; any other result returns "1"
                    ' with message V017.
                    If StrLclRet(0) = "-1" Then

                        strbr = objdal.FnLngetCanceldata(strunqid, strBrID, strPrdID, strAcctID)

                        strFetchRetXML = strbr(1)


                        dsrec = objthedll.FnXMLToDS(strFetchRetXML, "")

                        Dim dsf As DataSet = New DataSet
                        Dim dstxt As DataTable = New DataTable

                        If strbr(0) = "-1" Then
                            arrRetval(0) = "-1"
                            arrRetval(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            arrRetval(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                            arrRetval(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return arrRetval
                        End If

                        Return arrRetval

                    ElseIf StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    Else
                        ' Any other validation status reads the pending entry stored under menu
                        ' id, strScrMVal and operating branch.
                        arrRetval = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        ' Status "6" is answered with P009 and returned with status "6". Status
                        ' "0" falls through to the return below unchanged.
                        If arrRetval(0) = "6" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
                            arrRetval(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        ElseIf arrRetval(0) <> "0" Then

                            dsun = objthedll.FnXMLToDS(arrRetval(1), "")

                            ' The first cell of the first row holds the stored screen XML itself,
                            ' which is parsed again into ds and replaces the screen data.
                            ds = objthedll.FnXMLToDS((dsun.Tables(0).Rows(0)(0)), "")

                            If ds.Tables(0).Rows.Count > 0 Then

                                ' Called before FuncSetXMLString, so anything it writes into
                                ' colnEntVar becomes part of the response.
                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")


                                arrRetval(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                Return arrRetval

                            End If
                        Else

                        End If

                    End If

                    ' Reached when the pending entry had no rows or the store answered "0"; the
                    ' store's own array is then returned.
                    Return arrRetval

                Case "U"


                    ' U mode looks the entry up by the HDU_PK_ID of the control row rather than by
                    ' strScrMVal. The stored screen XML is again nested in the first cell and
                    ' parsed a second time into dsun.
                    strPKID = (dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))

                    Dim arrUnAuth() As String = objuna.FnGETUnAuth(strunqid, strPKID)

                    dsobj = objthedll.FnXMLToDS(arrUnAuth(1), "")

                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0).ToString, "")

                    Dim retval As String

                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")

                    retval = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)

                    ' U mode always answers with status "-1" when no exception occurs.
                    arrRetStat(0) = "-1"
                    arrRetStat(1) = retval
                    Return arrRetStat

                Case "V"

                    Dim dt As New DataTable

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    lclXMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' In V mode a "-1" from validation is reported as V002 with the key fields
                    ' BrID, PrdID and AcctID as parameters and status "1". A "0" returns the
                    ' validator's own message.
                    StrLclRet = objbl.FnRecValdtn(strunqid, lclXMLStr)
                    If StrLclRet(0) = "-1" Then
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        StrMsgParam = objxmlmsg.FnAssgnMsgParam("BrID, PrdID, AcctID", strerrmsg1)

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", StrMsgParam, "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If


                    Dim lclstrscreenxmlVS(2) As String

                    lclstrscreenxmlVS = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)

                    ' Any status except "1" counts as found. The control table is copied because a
                    ' DataTable belongs to only one DataSet, and Tables.Add throws for a table
                    ' that already has one.
                    If lclstrscreenxmlVS(0) <> "1" Then

                        dssel = objthedll.FnXMLToDS(lclstrscreenxmlVS(1), "")

                        dt = dsobj.Tables("TBLCONTROLDEF").Copy()

                        dssel.Tables.Add(dt)

                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")

                        arrRetVS(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)

                        ' The integer -1 is converted implicitly to the string "-1".
                        arrRetVS(0) = -1
                        Return arrRetVS

                    Else

                        ' Status "1" from Fngetdata gives status "1" with message P019.
                        arrRetStat(0) = "1"

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        arrRetStat(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return arrRetStat

                    End If

                Case "H"

                    objbl.ScrXmlSchema = _ScrXmlSchema

                    strPKID = (dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
                    ' History is read by the HDU_PK_ID of the control row. Status "1" means
                    ' nothing was found and gives P019.
                    Dim arrHisData() As String = objdal.FnGetHist(strunqid, strPKID)
                    If arrHisData(0) <> "1" Then
                        dsHis = objthedll.FnXMLToDS(arrHisData(1), "")
                        ' The first history table is renamed to SAM_tERT, and a copy of the
                        ' control table is added beside it, for the response.
                        dsHis.Tables(0).TableName = "SAM_tERT"

                        dt = dsobj.Tables("TBLCONTROLDEF").Copy()

                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")

                        arrRetHis(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        arrRetHis(0) = -1
                        Return arrRetHis
                    Else
                        arrRetStat(0) = "1"

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")

                        arrRetStat(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return arrRetStat
                    End If

                Case "G"
                    Dim dsDraftRec As New DataSet
                    ' G mode loads a draft by the HDU_PK_ID of the control row. The draft's screen
                    ' XML is nested in the first cell of the first row.
                    strPKID = (dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
                    arrRetdsdraft = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(arrRetdsdraft(1), "")
                    dsDraftRec = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                    ' Puts the draft key into the returned control row, where GF later reads it
                    ' back as HDU_PK_ID to update that same draft.
                    dsDraftRec.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    arrRetval(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDraftRec, StrErrMsg)
                    arrRetval(0) = -1

            End Select

            ' N and G end here. A mode not listed returns arrRetval with its elements still unset.
            Return arrRetval

        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column named ItmName to the first table and writes ItmVal into its first row.
    ''' The table must already have a row, and a name that already exists makes Columns.Add throw.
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
    ''' The schema set here is passed to the validator, the DAL and the XML parser before they run,
    ''' so the caller must set it before any entry point.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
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

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    ''' <summary>
    ''' Saves by mode. NC, GC and ZC insert a product change and an unauthorised entry; MC inserts
    ''' an unauthorised entry; A approves; R rejects; NF and GF insert or update a draft. Each
    ''' writing mode opens its own transaction. NC, GC and ZC return StrLclRet from inside the
    ''' Select; the others reach the common exit, which returns StrRet.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim arrRetSUAval(2) As String
            Dim dsdraft1 As DataSet = New DataSet
            Dim OM_DISP_MAST_Rec As String = "-1"
            StrRet(0) = "-1"
            Dim strDraftTypeCode As String
            Dim strDraftSubType As String
            Dim strDraftDesc As String

            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "NC", "GC", "ZC"
                    Dim Status As String
                    Dim status1 As String

                    Status = "N"
                    status1 = "Y"

                    ' Serialises the screen dataset back into the request shape, so validation
                    ' sees the current screen data with the entity variables.
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    ' dsnew is a copy without the control and task tables, so its first table is
                    ' the first data table that remains. The Remove calls throw if either table is
                    ' absent.
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    strscreenxml = objthedll.FnDSToXML(ds)

                    ' An empty Reason or Attachment forces status "2", overriding whatever
                    ' validation returned, "-1" included.
                    If dsnew.Tables(0).Rows(0).Item("Reason") = "" Then
                        StrLclRet(0) = "2"
                    End If

                    If dsnew.Tables(0).Rows(0).Item("Attachment") = "" Then
                        StrLclRet(0) = "2"
                    End If

                    ' Only "-1" writes. The transaction stays open until the commit or rollback
                    ' further down.
                    If StrLclRet(0) = "-1" Then

                        objDATxn.FuncBeginTransaction(strunqid, 4096)
                        TxnFlag = True
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        Dim strPKID As String
                        ' The key is the branch id followed by the next sequence value for
                        ' "PRDCHANGE". For example, branch "01" and sequence "000045" give
                        ' "01000045".
                        strPKID = funcgencode(strunqid, "PRDCHANGE", strBrID)
                        StrLclRet = objUnAuth.FnInsertprdcha(strunqid, strscreenxml, strUsrID, strDtTime, strPKID)
                        ' A failed insert is recorded only in OM_DISP_MAST_Rec. The status is
                        ' forced back to "-1" below, so the next block still runs and rolls back.
                        If StrLclRet(0) <> "-1" Then OM_DISP_MAST_Rec = "0"

                        ' On success the P006 text carries the generated key after "Txn id:", so
                        ' the caller sees which key was used.
                        If OM_DISP_MAST_Rec = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG") & "Txn id:" & strPKID, "")
                        StrLclRet(1) = StrErrMsg

                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "-1"
                    ElseIf StrLclRet(0) = "1" Then
                        StrMsgParam = "Record"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        StrMsgParam = objxmlmsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", StrMsgParam, "")
                        StrLclRet(0) = "1"
                    Else
                        ' Status "2" appends V002 of type ERROR with the literal prompt text as
                        ' its parameter, and the status becomes "1".
                        If StrLclRet(0) = "2" Then
                            Dim strMsgParam1 As String
                            Dim strErrMsg2 As String
                            strMsgParam1 = "Enter the Reason for product change"
                            strErrMsg2 = objxmlmsg.FnAssgnMsgParam(strMsgParam1, objthedll.FNReadResource("V002", strLang, "MSG"))
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "ERROR", strMsgParam1, "")
                            StrLclRet(0) = "1"
                        Else
                            StrErrMsg = StrLclRet(1)
                        End If

                    End If

                    ' A failed product-change or unauthorised insert, or for GC a failed draft
                    ' deletion, rolls back the product-change row and the unauthorised entry.
                    If StrLclRet(0) = "-1" Then
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        ' Stores the full screen XML, control and task tables included, under menu
                        ' id and strScrMVal. An approve or reject later acts on it through that
                        ' key.
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) <> "-1" Then OM_DISP_MAST_Rec = "0"
                        If strmode = "GC" Then
                            ' The strPKID declared inside the earlier If block is out of scope
                            ' here, so GC deletes the draft keyed by the request's HDU_PK_ID
                            ' field, not the generated key.
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                OM_DISP_MAST_Rec = "0"
                            End If

                        End If
                        ' Commits only when the product-change insert, the unauthorised insert
                        ' and, for GC, the draft deletion all returned "-1".
                        If OM_DISP_MAST_Rec = "-1" Then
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
                        StrMsgParam = "Record"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        StrMsgParam = objxmlmsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", StrMsgParam, "")
                        StrLclRet(0) = "1"
                    Else
                        StrErrMsg = StrLclRet(1)
                    End If
                    ' The response is built from dsobj, the dataset parsed from the request, with
                    ' every message appended so far.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' These modes return StrLclRet, whose status is "0" after a rollback and
                    ' otherwise that of the last DAL call made, and they skip the common exit at
                    ' the end of the method.
                    Return StrLclRet
                ' MC validates twice. Only the second result, from the raw request XMLStr, decides
                ' whether the unauthorised entry is written.
                Case "MC"

                    Dim intRes As Integer = Nothing
                    Dim evAuthRem As String
                    Dim arrRetVal1(2) As String
                    Dim strDraftTypeCode1 As String
                    Dim strXMLStr1 As String
                    Dim Status As String

                    Status = "Y"


                    intRes = 0

                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strXMLStr1 = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    arrRetVal1 = objbl.FnRecValdtn(strunqid, strXMLStr1)

                    strscreenxml = objthedll.FnDSToXML(ds)

                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    If StrLclRet(0) = "-1" Then

                        objDATxn.FuncBeginTransaction(strunqid, 4096)
                        TxnFlag = True
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        ' As in NC, a failed insert is recorded in OM_DISP_MAST_Rec, and the
                        ' status below is forced to "-1".
                        If StrLclRet(0) <> "-1" Then OM_DISP_MAST_Rec = "0"
                        If OM_DISP_MAST_Rec = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg

                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        StrErrMsg = StrLclRet(1)
                        ' On a validation failure the flag takes the validation status, so the
                        ' commit test below fails unless that status is "-1".
                        OM_DISP_MAST_Rec = StrLclRet(0)
                    End If
                    If strmode = "GC" Then
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If StrLclRet(0) <> "-1" Then
                            OM_DISP_MAST_Rec = "0"
                        End If
                    End If


                    ' Commits only when validation and the unauthorised insert both returned "-1".
                    ' Otherwise StrRet(0) becomes "0" for the common exit.
                    If OM_DISP_MAST_Rec = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If



                Case "A"
                    Dim strscreenxmlApp(2) As String
                    Dim ds12 As DataSet = New DataSet
                    dsapp = New DataSet
                    Dim evAuthRem As String
                    Dim msgid As String
                    Dim actionCode As String = "N"
                    Dim task As Integer = 1
                    Dim intRes As Integer = Nothing
                    Dim lintCount1 As Integer
                    Dim retxml As String
                    Dim dsnew1 As DataSet
                    Dim DSQry As DataSet
                    Dim tmpRetPKId As String
                    Dim tmpStr As String
                    Dim strErrCode As String
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)

                    ' The transaction opens before FnApprove, so the approval and the writes that
                    ' follow commit or roll back together.
                    objDATxn.FuncBeginTransaction(strunqid, 4096)
                    TxnFlag = True

                    ' FnApprove's status decides the path. Only "1" writes anything; "2" to "5"
                    ' only pick a message ("3" to "5" with the status "0"), and the transaction
                    ' opened above is left for the Finally block to roll back.
                    strscreenxmlApp = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)

                    If strscreenxmlApp(0) = "1" Then
                        dsapp = objthedll.FnXMLToDS(strscreenxmlApp(1), "")
                        ' The first cell of the approval row holds the stored screen XML. It is
                        ' parsed and copied into ds as the data to write.
                        ds12 = objthedll.FnXMLToDS(dsapp.Tables(0).Rows(0)(0), "")
                        ds = ds12.Copy
                        Dim lintRowNum1 As Integer
                        ' Starts at column 1 because column 0 is the screen XML itself. Each other
                        ' column of the approval row becomes a string column on ds's first table;
                        ' an approval row with columns (XML, A, B) adds A and B.
                        For lintCount1 = 1 To dsapp.Tables(0).Columns.Count - 1
                            Call FnAssignToDS(ds, dsapp.Tables(0).Columns(lintCount1).ToString, dsapp.Tables(0).Rows(0)(lintCount1))
                        Next

                        objdal.ScrXmlSchema = _ScrXmlSchema

                        retxml = objthedll.FnDSToXML(ds)

                        ' Writes the approved record with action code "N". Reject uses the same
                        ' call with "R".
                        StrLclRet = objdal.FnInsertprdapprove(strunqid, retxml, strUsrID, strDtTime, actionCode)

                        arrRetSUAval = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                        ' Commits only when both the write and the removal of the pending entry
                        ' returned "-1". Otherwise it rolls back and sets StrRet(0) to "0".
                        If StrLclRet(0) = "-1" And arrRetSUAval(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If

                        ' P003 reports success and E014 failure. The same two results are tested
                        ' again here to pick the message.
                        If StrLclRet(0) = "-1" And arrRetSUAval(0) = "-1" Then

                            strErrCode = "P003"
                        Else
                            strErrCode = "E014"
                        End If

                    ElseIf strscreenxmlApp(0) = "2" Then
                        ' Status "2" reports P003 and leaves StrRet(0) at "-1", although nothing
                        ' was written.
                        strErrCode = "P003"

                    ElseIf strscreenxmlApp(0) = "3" Then

                        strErrCode = "P009"
                        StrRet(0) = "0"

                    ElseIf strscreenxmlApp(0) = "4" Then

                        strErrCode = "P010"
                        StrRet(0) = "0"

                    ElseIf strscreenxmlApp(0) = "5" Then
                        strErrCode = "P007"
                        StrRet(0) = "0"

                    End If

                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strErrCode, "PROCESS", objthedll.FNReadResource(strErrCode, strLang, "MSG"), "")
                    ' The common exit rebuilds StrLclRet(1) from dsobj, so this value is replaced
                    ' before it is returned.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)


                Case "NF"

                    objDATxn.FuncBeginTransaction(strunqid, 4096)
                    TxnFlag = True

                    ' Saves the screen XML as a new draft under menu id and strScrMVal. "-1" gives
                    ' P005 and a commit; any other status gives Err001 and a rollback, and is
                    ' returned as StrRet(0).
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "Err001", "validation", objthedll.FNReadResource("Err001", strLang, "MSG"), "")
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
                    ds = New DataSet
                    ' GF updates the draft whose key came back in HDU_PK_ID from G mode. ds is
                    ' reset, so the branch's own response XML is built from an empty dataset.
                    strPKID = (dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))

                    objDATxn.FuncBeginTransaction(strunqid, 4096)
                    TxnFlag = True

                    ' "-1" gives P005 and a commit; any other status gives E001 and a rollback,
                    ' and that status becomes StrRet(0).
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

                Case "R"
                    Dim rejretxml As String
                    Dim s1 As String = "R"
                    Dim lintAvailPOA As Integer = 1
                    objDATxn.FuncBeginTransaction(strunqid, 4096)
                    TxnFlag = True

                    ' The insert with action "R" runs only when FnReject found the pending entry,
                    ' and its result decides the commit. When either fails, the answer is "0" with
                    ' E001, TxnFlag stays True and the Finally block rolls back.
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)

                    ' The screen XML is parsed and serialised again to produce the payload written
                    ' with action "R".
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    rejretxml = objthedll.FnDSToXML(ds)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    If StrLclRet(0) = "-1" Then StrLclRet = objdal.FnInsertprdapprove(strunqid, rejretxml, strUsrID, strDtTime, s1)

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
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                        StrRet(0) = "0"
                    End If
            End Select
            ' Every mode that reaches here returns XML built from dsobj with the accumulated
            ' StrErrMsg, and StrRet(0) as its status.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Exceptions are passed on to the caller. TxnFlag
            ' tells whether a transaction is still open and must be rolled back here.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try



    End Function
    ''' <summary>
    ''' Only mode D does anything. It opens a connection and transaction and deletes through
    ''' FndeleteAst, keyed by screen id and strScrMVal. Any other mode skips the delete and returns
    ''' StrLclRet(0) as the last call on this instance left it.
    ''' </summary>
    Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Dim DeletionDone As Boolean = False
        Dim strAssetCode As String
        Dim strModuleCode As String
        Dim arrRet(2) As String
        Dim strDelType As String
        Dim strDelConfirm As String
        Dim strUpdRemarks As String


        Try

            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            ' Read for every mode, so the entity table must have an AssetCode column and a first
            ' row, or this throws.
            strAssetCode = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")

            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, 4096)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml, "")
                strxml = objthedll.FnDSToXML(ds)

                objdal.ScrXmlSchema = _ScrXmlSchema
                strDelConfirm = "Y"

                ' Deletes with confirmation flag "Y". DeletionDone is passed in as False.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strDelConfirm, DeletionDone)

                ' "-1" appends P004 and commits. Any other status returns the DAL message and
                ' leaves TxnFlag True, so Finally rolls back.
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
                    StrErrMsg = StrLclRet(1)
                End If

            End If
            ' The status comes from StrLclRet(0) and the XML from dsobj with the accumulated
            ' messages.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            arrRet(1) = StrLclRet(1)
            arrRet(0) = StrLclRet(0)
            Return arrRet
        Catch ex As Exception
            Throw
        Finally

            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

    ''' <summary>
    ''' Parses a request twice. The first pass, against the screen schema, fills the colnEntVar
    ''' field and DS; the second fills dsXml with the event header and DS again. It then copies
    ''' header values and key fields into the shared fields. DS is ByRef and replaced, so the
    ''' caller's dataset becomes the parsed entity data.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)

        Dim dsXml As DataSet


        Try

            DS = New DataSet
            dsXml = New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsXml, DS, StrErrMsg)
            ' Header values are read from the first row of dsXml's first table. A missing ev
            ' column throws, and the exception passes up to the caller.
            strScrID = dsXml.Tables(0).Rows(0)("evScrId")
            strUsrID = dsXml.Tables(0).Rows(0)("evUsrId")
            strmode = dsXml.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dsXml.Tables(0).Rows(0)("evMnuId")
            strlogtime = dsXml.Tables(0).Rows(0)("evLogTime")
            strDtTime = dsXml.Tables(0).Rows(0)("evDateTime")

            strLang = dsXml.Tables(0).Rows(0)("evUsrBrwLang")
            ' The entity table is taken to be the first table of DS. Its name is used for the key
            ' lookups below and by FnDeleteFrmDB.
            strTblName = DS.Tables(0).TableName
            ' For example, user "U7", screen "S42" and date-time "T1" give "U7S42T1". The same
            ' request values always yield the same connection key.
            strunqid = strUsrID & strScrID & strDtTime

            strconn = objconfig.GetCnStr()
            'Binding values to the entity values of the Screen
            strScrMVal = DS.Tables(strTblName).Rows(0)("BrID") + "|" + DS.Tables(strTblName).Rows(0)("PrdID") + "|" + DS.Tables(strTblName).Rows(0)("AcctID")
            strBrID = DS.Tables(strTblName).Rows(0)("BrID")
            strPrdID = DS.Tables(strTblName).Rows(0)("PrdID")
            strAcctID = DS.Tables(strTblName).Rows(0)("AcctID")

            ' Holds the whole parsed dataset, entity, control and task tables together. FnSetToDB
            ' stores it and parses it again.
            strscreenxml = objthedll.FnDSToXML(DS)

            ' The control table must have a row with HDU_PK_ID. U, H, G and GF read this key again
            ' from dsobj.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            stropbrid = dsXml.Tables(0).Rows(0)("evBrId")

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the branch id followed by the next sequence value for strPurpose, read from column
    ''' Value of the first row. When the sequence returns no table or no row, the function ends
    ''' without a Return and yields Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")

        Dim ds As DataSet
        Dim objCon As DataSet

        Try
            ds = New DataSet
            objCon = New DataSet
            Dim str As String

            With objSeqGen
                ds = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID), "")
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        str = ds.Tables(0).Rows(0)("Value")
                        str = strBrID & str
                        Return str
                    End If
                End If

            End With

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the list items for strPurpose as XML, using the strunqid left by the last request
    ''' parsed on this instance. The incoming strxml is overwritten with the result.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            ds = New DataSet
            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            strxml = objthedll.FnDSToXML(ds)
            Return strxml
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Offers strCurVal to the sequence through SetNextValue. If the result's Changed column is not
    ''' "0", the sequence's Value is returned; otherwise strCurVal comes back unchanged, so "17"
    ''' with Changed "0" returns "17".
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsc17 As DataSet
            Dim strEff17 As String
            dsc17 = New DataSet
            dsc17 = New DataSet
            With objSeqGen
                dsc17 = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsc17.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strEff17 = dsc17.Tables(0).Rows(0).Item("Value")
                Else
                    strEff17 = strCurVal
                End If
                Return strEff17
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Prepares a new screen. The request is parsed into a dataset named DETAIL, and the operating
    ''' branch and product-change BrID default to the user's evBrId. The tables TBLCONTROL and
    ''' Lon_tprdchange must each have a first row. The status is always "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try

            Dim objDSet As DataSet = New DataSet
            Dim arrRet(2) As String
            objDSet.DataSetName = "DETAIL"

            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, objDSet, StrErrMsg, _ScrXmlSchema)
            objDSet.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")

            objDSet.Tables("Lon_tprdchange").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")

            arrRet(0) = "-1"
            arrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, objDSet, StrErrMsg)
            Return arrRet

        Catch ex As Exception
            Throw

        End Try

    End Function
    ''' <summary>
    ''' Handles a UI event. SecAmtChk "Y" sets evTASKNAME to TSK_ENB. Any other value sets TSK_DSB
    ''' and zeroes both security percent bounds, so values kept from an earlier entry do not remain.
    ''' The parse writes into the shared ds field, and the status is always "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try

            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            If ds.Tables(0).Rows(0).Item("SecAmtChk") = "Y" Then
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_ENB")
            Else
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_DSB")
                ds.Tables(0).Rows(0).Item("SecPercentLBound") = 0
                ds.Tables(0).Rows(0).Item("SecPercentUBound") = 0

            End If
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet

        Catch ex As Exception

            Throw ex

        End Try

    End Function
    ''' <summary>
    ''' Passed to the validator together with ScrXmlSchema before each validation call.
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
