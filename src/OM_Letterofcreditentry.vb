Imports System.Data.SqlClient
Imports System.Type
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_Loans

''' <summary>
''' Serves a letter-of-credit entry screen. Each message-handling function parses the incoming XML
''' through objXMLMsg into the entity-variable collection ColnEntVar and a DataSet, acts on the
''' evOprtnTag operation tag, and returns a three-cell array whose first cell is "-1" for success or
''' "0" for failure and whose second cell is the rebuilt XML. FnInitPage presets branch and product,
''' FnFetchFrmDB reads an entry's status or a queued draft, and FnSetToDB saves ("MC"), approves
''' ("A") or rejects ("R") an entry inside one ReadCommitted transaction. Saving either writes at
''' once through objdal.FuncUpdLCDet or queues the draft in objuna's unauthorized store under a
''' branch|product|account key, for a later approve or reject. Calls on objtxn and the DAL objects
''' name their connection by a key built from user, screen or menu and event time, and ColnEntVar,
''' dsobj and ds1 are instance fields shared by every call on one instance.
''' </summary>
Public Class OM_Letterofcreditentry

#Region "Global Var Declaration Sec"
    ''' <summary>
    ''' Result of objdal.FnFetchRecStatus in FnFetchFrmDB "M"; its first cell is "-1" on success and
    ''' its second holds the status XML.
    ''' </summary>
    Dim StrDALRet(2) As String
    ''' <summary>
    ''' Entity variables of the last parsed message (evUsrId, evMnuId, evOprtnTag and others); each
    ''' public entry function refills it through FuncGetXMLString before reading any ev value.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim StrLclRet(2) As String
    ''' <summary>
    ''' True while a transaction begun in FnSetToDB is open; each commit or rollback sets it back to
    ''' False, which is how the closing block of "MC" tells whether the direct write already ended
    ''' the transaction.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim strOPRTN As String
    Dim strLang As String
    ''' <summary>
    ''' Wrapper DataSet of the queued draft last read by FnFetchFrmDB "U"; FnSetToDB "R" serializes
    ''' it, so its content depends on an earlier "U" call on the same instance.
    ''' </summary>
    Dim dsobj As New DataSet
    Dim dsom As New DataSet
    ''' <summary>
    ''' Holds the decoded queued entry in FnSetToDB "A"; FnFetchFrmDB declares a local of the same
    ''' name that hides this field.
    ''' </summary>
    Dim ds1 As New DataSet
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim _ScrXmlSchema As String, _ScrXmlCaption As String
    ''' <summary>
    ''' Adds ItmName as a new string column to the first table and sets it on row 0. The column must
    ''' not exist yet, because a duplicate name makes Columns.Add throw, and ItmVal must not be
    ''' Nothing; the first table needs at least one row. Any exception is rethrown to the caller.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Read at each call rather than captured: passed to every FuncGetXMLString parse and copied
    ''' onto objBL, and onto objdal in "R", just before they run.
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
    ''' Copied onto objBL before validation in FnFetchFrmDB "M" and before the save in FnSetToDB
    ''' "MC".
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    Dim objXMLMsg As New clsXMLMessage
    Dim ObjWELNONO As New clsWELNONO
    Dim objTheDll As New StrManip
    Dim objBbkConfig As New CBS_Config
    Dim objuna As New TTUnAuthorized
    Dim objTDll As New StrManip
    Dim objdraft As New DAL_Draft
    Dim objWELNONOGEN As New clsWELNONOGEN
    ''' <summary>
    ''' Connection and transaction manager; each call names its connection by the key string, so
    ''' create, begin, commit and rollback for one request must all use the same key.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Result of objuna.FnApprove in FnSetToDB "A"; its first cell is the outcome code "1" to "5"
    ''' and its second the queued entry's XML.
    ''' </summary>
    Dim strchkapp() As String

#End Region
    Dim objdal As New DAL_Letterofcreditentry
    Dim objBL As New BL_Loans.BL_Letterofcreditentry
    Dim ObjDALAcctCreation As New DAL_AcctCreation
    ''' <summary>
    ''' Starts as an empty ERRMSG element and is passed to every parse and rebuild;
    ''' FuncAppendMessage results are assigned back to it, so this one field carries messages for
    ''' all calls on the instance.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim strerrmsg1 As String
#Region "Function Set"
    ''' <summary>
    ''' Reads an entry for the screen. "M" validates the message with objBL and, when validation
    ''' passes, overlays four stored columns from objdal; "U" returns the queued unauthorized draft
    ''' instead of the message's own data. Any other tag echoes the message back with status "-1".
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Try
            Dim strBrID, strPrdID, StrAcctID, StrCnStr As String
            Dim strXMLMessage1 As String
            Dim dsTemp As DataSet

            Dim StrLclRet(2) As String
            Dim ds1 As New DataSet
            Dim strusr As Object, strscr As Object, strMnu As Object, strtime As Object
            Dim StrOut As String
            Dim StrValdRet(2) As String

            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, ds1, StrErrMsg, _ScrXmlSchema)
            strscr = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strusr = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnu = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strtime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' The connection key is user + menu + event time; for user "U1", menu "M5" and time
            ' "1200" it is "U1M51200". FnSetToDB builds its key from the screen id instead of the
            ' menu id.
            strtime = strusr + strMnu + strtime
            strLang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strBrID = CType((ds1.Tables(0).Rows(0)("BrID")), String)
            strPrdID = CType((ds1.Tables(0).Rows(0)("PrdID")), String)
            StrAcctID = CType((ds1.Tables(0).Rows(0)("AcctID")), String)
            StrCnStr = objBbkConfig.GetCnStr
            objtxn.FuncCreateConnection(CType(strtime, String), StrCnStr)
            ' Snapshot of the message as received; objBL validates this text, not the DataSet that
            ' is changed below.
            StrOut = objXMLMsg.FuncSetXMLString(ColnEntVar, ds1, StrErrMsg)
            Select Case strOPRTN
                Case "M"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrValdRet = objBL.FnRecValdtn(CType(strtime, String), StrOut)
                    ' "-1" from FnRecValdtn means the entry passed validation; only then is the
                    ' stored record status fetched.
                    If StrValdRet(0) = "-1" Then
                        StrDALRet = objdal.FnFetchRecStatus(CType(strtime, String), strBrID, strPrdID, StrAcctID)
                        If StrDALRet(0) = "-1" Then
                            dsTemp = objTheDll.FnXMLToDS(StrDALRet(1), "")
                            ' TypeOfLC, Status, TxnID and Remarks come from the database, so the
                            ' reply shows stored values even if the message carried others.
                            ds1.Tables("LON_tLCCreation").Rows(0)("TypeOfLC") = dsTemp.Tables(0).Rows(0)("TypeOfLC")
                            ds1.Tables("LON_tLCCreation").Rows(0)("Status") = dsTemp.Tables(0).Rows(0)("Status")
                            ds1.Tables("LON_tLCCreation").Rows(0)("TxnID") = dsTemp.Tables(0).Rows(0)("TxnID")
                            ds1.Tables("LON_tLCCreation").Rows(0)("Remarks") = dsTemp.Tables(0).Rows(0)("Remarks")
                            StrLclRet(0) = "-1"
                        End If
                    Else
                        StrLclRet(1) = StrValdRet(1)
                        ' A failed validation adds V002 in the user's browser language and marks
                        ' the result "0".
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", objTheDll.FNReadResource("V002", strLang, "MSG"), "")
                        StrLclRet(0) = "0"
                    End If
                    ' The reply is rebuilt from ds1 either way, so after a failed validation the
                    ' screen gets its own input back with the V002 message.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds1, StrErrMsg)
                    Return StrLclRet

                Case "U"
                    Dim dsUnAuth As New DataSet()
                    ' Parsed again so ColnEntVar and ds1 are refreshed before the queue lookup.
                    objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, ds1, StrErrMsg, _ScrXmlSchema)
                    strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                    ' Queue key in the form branch|product|account; "01", "LC" and "0005" give
                    ' "01|LC|0005".
                    Dim strAuthKey As Object = ds1.Tables("LON_tLCCreation").Rows(0)("brid") + _
                      "|" + ds1.Tables("LON_tLCCreation").Rows(0)("prdid") + "|" + ds1.Tables("LON_tLCCreation").Rows(0)("acctid")
                    Dim strMenu As Object = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                    Dim strUsrLang As Object = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                    ' HDU_PK_ID in TBLCONTROLDEF identifies which queued draft FnGETUnAuth
                    ' returns.
                    Dim STRXMLDRAFT As Object = ds1.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim strOprBrID As Object = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                    StrCnStr = objBbkConfig.GetCnStr
                    objtxn.FuncCreateConnection(CType(strtime, String), StrCnStr)
                    Dim StrLclRet2() As String
                    StrLclRet2 = objuna.FnGETUnAuth(CType(strtime, String), CType(STRXMLDRAFT, String))
                    ' The draft comes back wrapped: the first cell of the first table of this
                    ' wrapper is itself the XML of the queued DataSet, decoded on the next line.
                    dsobj = objTheDll.FnXMLToDS(StrLclRet2(1), "")
                    dsUnAuth = objTheDll.FnXMLToDS(CType(dsobj.Tables(0).Rows(0).Item(0), String), "")
                    ' Called with the record-status key and ColnEntVar before the reply envelope
                    ' is built from that collection.
                    objsys.FnReturnRecStatusEnt(CType(strtime, String), CType(strUsrLang, String), CType(strMenu, String), CType(strAuthKey, String), ColnEntVar, strOPRTN, CType(strOprBrID, String), "N", "N")
                    ' The reply carries dsUnAuth, so the screen receives the queued draft's values
                    ' rather than the message's.
                    strXMLMessage1 = objXMLMsg.FuncSetXMLString(ColnEntVar, dsUnAuth, StrErrMsg)
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = strXMLMessage1
                    Return StrLclRet
            End Select

            ' Reached only for tags other than "M" and "U", which return the message unchanged
            ' with status "-1".
            StrLclRet(0) = "-1"
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds1, StrErrMsg)
            Return StrLclRet
        Catch
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Performs no database work: it parses the message and returns it rebuilt with status "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Try
            Dim StrLclRet(2) As String
            Dim ds As New DataSet()
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            StrLclRet(0) = "-1"
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return StrLclRet
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes an entry by operation tag. "MC" saves directly or queues for approval, "A" approves a
    ''' queued entry and writes it, "R" rejects a queued entry. Each opens a ReadCommitted
    ''' transaction under the connection key and commits only when every step returns "-1"; "A"
    ''' returns early, while the others share the return at the end.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXmlMsg As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrAcID, StrBrID, strPrdID As String
            Dim StrCnStr As String
            Dim strResult(2) As String
            Dim ds, dsTemp As New DataSet
            Dim StrOPRTN As String
            Dim StrOut As String
            Dim StrRet As String
            Dim strscr As Object, strMnu As Object, strtime As Object
            Dim strAcctID As Object, StrEventName As String
            Dim strchks As Object, strConDate As Object, strLclRet1() As String
            Dim strApprvRet() As String
            Dim struserid As Object, strbusndt As Object, strBrID1 As Object
            Dim strLang As String

            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            StrOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' Parses the same message a second time so dsTemp receives the entity variables as a
            ' DataSet, which "A" reads from.
            objXMLMsg.FuncGetXMLString(strXmlMsg, dsTemp, ds, StrErrMsg)
            ' Success unless a branch sets "0"; unknown tags leave it "-1".
            StrRet = "-1"
            strscr = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            struserid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnu = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strtime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strConDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strbusndt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strBrID1 = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Key is user + screen + event time; "A" rebuilds its own key from the menu id
            ' instead.
            strtime = struserid + strscr + strtime
            ' Queue key branch|product|account, passed to the insert, approve, delete and reject
            ' calls on objuna.
            strchks = (ds.Tables("LON_tLCCreation").Rows(0)("brid")) + "|" + (ds.Tables("LON_tLCCreation").Rows(0)("prdid")) + "|" + (ds.Tables("LON_tLCCreation").Rows(0)("acctid"))
            strAcctID = ds.Tables("LON_tLCCreation").Rows(0)("acctid")
            strLang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Select Case StrOPRTN
                Case "MC"
                    Dim StrMCFlag, StrXMLDraft As String
                    Dim IntRowIndx As Integer
                    IntRowIndx = 0
                    StrCnStr = objBbkConfig.GetCnStr
                    objtxn.FuncCreateConnection(CType(strtime, String), StrCnStr)
                    StrMCFlag = "Y"
                    StrXMLDraft = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    StrOut = objTheDll.FnDSToXML(ds)
                    ds = objTheDll.FnXMLToDS(StrOut, "")
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    TxnFlag = True
                    ' Begun before the approval check so the direct write or the queue insert runs
                    ' inside it.
                    objtxn.FuncBeginTransaction(CType(strtime, String), DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    ' "0" from FnChkApprv means this menu needs no approval, so the entry is
                    ' stamped as approved by "Auto" and written at once.
                    strApprvRet = objuna.FnChkApprv(CType(strtime, String), CType(strMnu, String))
                    StrXMLDraft = objTheDll.FnDSToXML(ds)
                    If strApprvRet(0) = "0" Then
                        FnAssignToDS(ds, "LstApprvdBy", "Auto")
                        FnAssignToDS(ds, "LstApprvdDt", CType(strConDate, String))
                        FnAssignToDS(ds, "ApprvdBy", "Auto")
                        FnAssignToDS(ds, "ApprvdDt", CType(strConDate, String))
                        FnAssignToDS(ds, "Approve", "Y")
                        FnAssignToDS(ds, "Reject", "N")
                        FnAssignToDS(ds, "SendToEdit", "N")
                        StrXMLDraft = objTheDll.FnDSToXML(ds)
                        StrBrID = CType(ds.Tables("LON_tLCCreation").Rows(0)("brid"), String)
                        strPrdID = CType(ds.Tables("LON_tLCCreation").Rows(0)("prdid"), String)
                        StrAcID = CType(ds.Tables("LON_tLCCreation").Rows(0)("acctid"), String)
                        ' The full DataSet XML is written for the branch, product and account read
                        ' back from the stamped DataSet.
                        StrLclRet = objdal.FuncUpdLCDet(CType(strtime, String), StrBrID, strPrdID, StrAcID, StrXMLDraft)
                        If StrLclRet(0) = "-1" Then
                            ' Committed here, so TxnFlag becomes False and the closing block below
                            ' does nothing more.
                            objtxn.FuncCommitTransaction(CType(strtime, String))
                            TxnFlag = False
                            strResult(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg
                        Else
                            objtxn.FuncRollbackTransaction(CType(strtime, String))
                            TxnFlag = False
                            StrRet = "0"
                            ' On failure the DAL's second cell replaces the whole message block.
                            StrErrMsg = StrLclRet(1)
                        End If
                    Else
                        ' Approval is needed: the draft gets the modifier and time, then is queued
                        ' rather than written to the entry table.
                        FnAssignToDS(ds, "LstModDt", CType(strConDate, String))
                        FnAssignToDS(ds, "LstModBy", CType(struserid, String))
                        StrXMLDraft = objTheDll.FnDSToXML(ds)
                        StrLclRet = objuna.FnInsertUnAuth(CType(strtime, String), CType(strMnu, String), CType(strchks, String), CType(strBrID1, String), CType(strAcctID, String), CType(struserid, String), CType(strConDate, String), StrXMLDraft)
                        ' Only a failed insert changes the result; the commit or rollback below
                        ' follows StrRet.
                        If StrLclRet(0) <> "-1" Then
                            StrRet = "0"
                        End If
                    End If
                    If Not TxnFlag Then
                        ' The change written at once has committed or rolled back above.
                    ElseIf StrRet = "-1" Then
                        objtxn.FuncCommitTransaction(CType(strtime, String))
                        TxnFlag = False
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                    Else
                        objtxn.FuncRollbackTransaction(CType(strtime, String))
                        TxnFlag = False
                    End If
                Case "A"
                    Dim strXmlDraft As String
                    objXMLMsg.FuncGetXMLString(strXmlMsg, dsTemp, ds, StrErrMsg)
                    ' Read from dsTemp, the second parse of the message, rather than from
                    ' ColnEntVar.
                    struserid = dsTemp.Tables(0).Rows(0)("evUsrId")
                    strscr = dsTemp.Tables(0).Rows(0)("evMnuId")
                    strtime = dsTemp.Tables(0).Rows(0)("evDateTime")
                    ' Spaces are removed from the time before building the key; user "U1", menu
                    ' "M5" and time "12 30" give "U1M51230".
                    strtime = Replace(CType(strtime, String), " ", "")
                    strtime = struserid + strscr + strtime
                    StrCnStr = objBbkConfig.GetCnStr
                    objtxn.FuncCreateConnection(CType(strtime, String), StrCnStr)
                    objtxn.FuncBeginTransaction(CType(strtime, String), DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' The approver is the acting user; strConDate is still the unmodified
                    ' evDateTime from ColnEntVar.
                    FnAssignToDS(ds, "LstApprvdBy", CType(struserid, String))
                    FnAssignToDS(ds, "LstApprvdDt", CType(strConDate, String))
                    FnAssignToDS(ds, "ApprvdBy", CType(struserid, String))
                    FnAssignToDS(ds, "ApprvdDt", CType(strConDate, String))
                    FnAssignToDS(ds, "Approve", "Y")
                    FnAssignToDS(ds, "Reject", "N")
                    FnAssignToDS(ds, "SendToEdit", "N")
                    strXmlDraft = objTheDll.FnDSToXML(ds)
                    StrBrID = CType(ds.Tables("LON_tLCCreation").Rows(0)("brid"), String)
                    strPrdID = CType(ds.Tables("LON_tLCCreation").Rows(0)("prdid"), String)
                    StrAcID = CType(ds.Tables("LON_tLCCreation").Rows(0)("acctid"), String)
                    ' Returns "1" when the queued entry can be approved; "2" to "5" are other
                    ' outcomes mapped to message codes below.
                    strchkapp = objuna.FnApprove(CType(strtime, String), CType(strMnu, String), CType(strchks, String), StrBrID, CType(struserid, String), CType(strConDate, String))
                    If strchkapp(0) = "1" Then
                        ' The entry written is the one queued (FnApprove's first cell), with the approval's stamps.
                        ds1 = objTheDll.FnXMLToDS(objTheDll.FnXMLToDS(strchkapp(1), "").Tables(0).Rows(0)(0), "")
                        ' Status, TxnID and Remarks come from the queued entry and override the
                        ' values in the approving message.
                        ds.Tables("LON_tLCCreation").Rows(0)("Status") = ds1.Tables("LON_tLCCreation").Rows(0)("Status")
                        ds.Tables("LON_tLCCreation").Rows(0)("TxnID") = ds1.Tables("LON_tLCCreation").Rows(0)("TxnID")
                        ds.Tables("LON_tLCCreation").Rows(0)("Remarks") = ds1.Tables("LON_tLCCreation").Rows(0)("Remarks")
                        strXmlDraft = objTheDll.FnDSToXML(ds)
                        StrLclRet = objdal.FuncUpdLCDet(CType(strtime, String), StrBrID, strPrdID, StrAcID, strXmlDraft)
                        ' Runs after the write, even if the write failed; both results decide
                        ' commit or rollback.
                        strLclRet1 = objuna.FnDeleteUnAuth(CType(strtime, String), CType(strMnu, String), CType(strchks, String), CType(strBrID1, String))
                        If StrLclRet(0) = "-1" And strLclRet1(0) = "-1" Then
                            ' P003 when both the write and the queue deletion succeeded, E001
                            ' otherwise.
                            StrEventName = "P003"
                        Else
                            StrEventName = "E001"
                        End If
                        If StrLclRet(0) = "-1" And strLclRet1(0) = "-1" Then
                            ' The write and the queue deletion commit or roll back together.
                            objtxn.FuncCommitTransaction(CType(strtime, String))
                            TxnFlag = False
                        Else
                            objtxn.FuncRollbackTransaction(CType(strtime, String))
                            TxnFlag = False
                            StrRet = "0"
                        End If
                    ElseIf strchkapp(0) = "2" Then
                        StrEventName = "P014"
                    ElseIf strchkapp(0) = "3" Then
                        StrEventName = "P007"
                    ElseIf strchkapp(0) = "4" Then
                        StrEventName = "V040"
                    ElseIf strchkapp(0) = "5" Then
                        StrEventName = "P008"
                    End If
                    ' Codes "2" to "5" approve nothing.
                    If strchkapp(0) <> "1" Then StrRet = "0" : objtxn.FuncRollbackTransaction(CType(strtime, String)) : TxnFlag = False
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrEventName, "PROCESS", objTheDll.FNReadResource(StrEventName, strLang, "MSG"), "")
                    strResult(0) = StrRet
                    strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    ' "A" returns here with its own message and never reaches the shared return at
                    ' the end.
                    Return strResult
                Case "R"
                    Dim strAuthlvl As String
                    Dim strXMLDraft As String
                    strAuthlvl = "R"
                    Dim IntRowIndx As Integer
                    IntRowIndx = 0
                    StrCnStr = objBbkConfig.GetCnStr
                    objtxn.FuncCreateConnection(CType(strtime, String), StrCnStr)
                    objtxn.FuncBeginTransaction(CType(strtime, String), DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    strXMLDraft = objTheDll.FnDSToXML(ds)
                    ' Removes the queued entry under the branch|product|account key; nothing is
                    ' written to the entry table.
                    StrLclRet = objuna.FnReject(CType(strtime, String), CType(strMnu, String), CType(strchks, String), CType(strBrID1, String))
                    ds = objTheDll.FnXMLToDS(strXMLDraft, "")
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    StrOut = objTheDll.FnDSToXML(ds)
                    If StrLclRet(0) = "-1" Then
                        ' P004 is added and the transaction committed only when FnReject returns
                        ' "-1".
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        If StrLclRet(0) = "-1" Then
                            objtxn.FuncCommitTransaction(CType(strtime, String))
                            TxnFlag = False
                            StrLclRet(0) = "-1"
                        Else
                            objtxn.FuncRollbackTransaction(CType(strtime, String))
                            TxnFlag = False
                        End If
                    Else
                        objtxn.FuncRollbackTransaction(CType(strtime, String))
                        TxnFlag = False
                        ' A failed reject rolls back, adds E001 and returns "0".
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objTheDll.FNReadResource("E001", strLang, "MSG"), "")
                        StrRet = "0"
                    End If
            End Select
            ' Shared return for "MC", "R" and unknown tags, built from ds with the accumulated
            ' messages.
            strResult(0) = StrRet
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return strResult
        Catch
            Throw
        Finally
        End Try
    End Function
#End Region
#Region "Main Entry Point Pub Functions"
    ''' <summary>
    ''' Prepares a new entry: the operator's branch fills both TBLCONTROL.OprBrID and the entry's
    ''' BrID, and the product id is looked up from the menu. The connection is closed in Finally, so
    ''' it is released on success and on any thrown exception.
    ''' </summary>
    Public Function FnInitPage(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim StrRet(2) As String
        Dim PrdRet(2) As String
        Dim ds As New DataSet
        Dim strscr As String, strusr As String, strtime As String, strKey As String
        Try
            Dim StrCnStr, strdate, StrMenuID As String
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            strscr = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strusr = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMenuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strtime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strdate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strKey = strusr + strscr + strtime
            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ds.Tables("LON_tLCCreation").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrMenuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrCnStr = objBbkConfig.GetCnStr
            objtxn.FuncCreateConnection(strKey, StrCnStr)
            ' The product is found by menu id; the first row of its XML result supplies PrdID.
            PrdRet = ObjDALAcctCreation.FnGetPrdID(strKey, StrMenuID)
            ds.Tables("LON_tLCCreation").Rows(0)("PrdID") = objTDll.FnXMLToDS((PrdRet(1)), "").Tables(0).Rows(0)("PrdID")
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strKey)
        End Try
    End Function
    ''' <summary>
    ''' Calls FuncInitComp before FnRtnListItem, passing strPurpose and an unassigned date, and
    ''' returns the list as DataSet XML.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim strTranDate As String
        Try
            Dim ds As New DataSet
            ObjWELNONO.FuncInitComp()
            ds = (ObjWELNONO.FnRtnListItem(strTranDate, strPurpose, Nothing, Nothing))
            Return (objTheDll.FnDSToXML(ds))
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' No event-specific handling: the message is parsed and returned unchanged with status "-1",
    ''' whatever CtlID and EventName are.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXmlMsg As String, ByVal CtlID As String, ByVal EventName As String, Optional ByVal CtrlSpecValue As String = "") As String()
        Try
            Dim ds As New DataSet()
            Dim StrLclRet(2) As String
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            StrLclRet(0) = "-1"
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return StrLclRet
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a message-box setting inside the ERRMSG block. With "&lt;ERRMSG&gt;&lt;/ERRMSG&gt;",
    ''' "OK", "b1" and "e1", StrXML becomes
    ''' "&lt;ERRMSG&gt;&lt;MSGBOXSET&gt;&lt;BTNTYPE&gt;OK&lt;/BTNTYPE&gt;&lt;DEFFOCUS&gt;b1&lt;/DEFFOCUS&gt;&lt;DEFEVENT&gt;e1&lt;/DEFEVENT&gt;&lt;/MSGBOXSET&gt;&lt;/ERRMSG&gt;".
    ''' An empty or Nothing StrBtnType leaves StrXML unchanged, since VB compares Nothing as "".
    ''' </summary>
    Public Function FnAppenMsgSet(ByRef StrXML As String, ByVal StrBtnType As String, ByVal StrDefFocus As String, ByVal StrDefEvent As String)
        Try
            If StrBtnType <> "" Then
                ' Every closing tag is removed, so StrXML should end with the ERRMSG block; any
                ' text after it would end up before the new element.
                StrXML = Replace(StrXML, "</ERRMSG>", "")
                StrXML += "<MSGBOXSET><BTNTYPE>" + (StrBtnType) + "</BTNTYPE><DEFFOCUS>" + (StrDefFocus) + "</DEFFOCUS><DEFEVENT>" + (StrDefEvent) + "</DEFEVENT>" + "</MSGBOXSET>" + "</ERRMSG>"
            End If
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one control's settings into a TBLOMTASK row: by default the last existing row is
    ''' overwritten, and with IsNewDataRow a new row is appended and filled. Each omitted flag
    ''' column is set to "".
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim intRow As Integer
            Dim NewROw As DataRow

            ' Targets the last row; an empty table without IsNewDataRow gives index -1 and the row
            ' access throws.
            intRow = dsTask.Tables("TBLOMTASK").Rows.Count() - 1

            If IsNewDataRow = True Then
                ' With two rows the index moves from 1 to 2, the count equals it, so a row is
                ' added and the table grows to three.
                intRow = intRow + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count() <= intRow Then
                    NewROw = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(NewROw)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CTLID") = CtlID

            ' An omitted Char equals Nothing, which is Chr(0), so passing Chr(0) also writes "".
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CLEARCTL") = ""
            End If

            ' VB treats "" as equal to Nothing, so an empty FocusToCtlID also writes "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try

    End Function
#End Region
End Class
