Imports WELNONO.OM_LOANS
Imports System.Data.OleDb
Imports System.Xml
Imports BL_LOANS

Imports TTDataAccess.FRW
Namespace Global.WELNONO
Partial Public Class OM_ReceiptNoModification
    ''' <summary>
    ''' Accumulates the reply's message block. FuncAppendMessage adds entries to it, and
    ''' FuncSetXMLString packs it into each reply. Because it is a field, entries appended by one
    ''' call stay for the next call on the same instance, unless a branch replaces the whole value
    ''' with a message returned by a lower layer.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Callers set these through the ScrXmlSchema and ScrXmlCaption properties. The schema is
    ''' passed to every schema-based FuncGetXMLString parse, and both values are copied into ObjBL
    ''' or objDAL before those objects are used.
    ''' </summary>
    Private _ScrXmlSchema, _ScrXmlCaption As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Private StrMsgId As String
    Private strPKID As String
    Private StrMnuId As String
    Private StrScrId As String
    Private StrCtdBy As String
    Private StrCtdDt As String
    Private StrBrId As String
    ''' <summary>
    ''' Operation tag read by FnSetToDB. FnUpdate, FnReject and FnApprove also pass it on to
    ''' objDAL.FnUpdate.
    ''' </summary>
    Private Operation As String
    ''' <summary>
    ''' Connection key for FnSetToDB and for the save, draft and authorization helpers it calls.
    ''' Those helpers read this field instead of taking a parameter, so FnSetToDB must assign it
    ''' before dispatching. FnFetchFrmDB declares a local of the same name, so its value does not
    ''' reach this field.
    ''' </summary>
    Private UniqueId As String
    Private ConStr As String
    Private StrLang As String
    Private XMLString As String
    ''' <summary>
    ''' Failure flag for FnSetToDB. It is reset to 0 at the start of each save, set to 1 by FnInsert
    ''' or FnApprove when the data layer reports failure, and read after dispatch to choose commit
    ''' or rollback. It is declared String, so the numeric 0 and 1 are stored as text and compared
    ''' through VB's implicit conversion.
    ''' </summary>
    Private ErrorFlag As String
    ''' <summary>
    ''' Result array of FnSetToDB; the bound (2) gives three slots, of which only 0 and 1 are used.
    ''' FnReject and FnApprove write "0" into slot 0 to mark failure, and FnSetToDB returns the
    ''' array as it stands after dispatch.
    ''' </summary>
    Private ReturnString(2) As String
    ''' <summary>
    ''' Shared parse target. FnFetchFrmDB, FnDeleteFrmDB and FnCallFrmUIEvent fill it from the
    ''' request, and FnApprove overwrites it with the approved record.
    ''' </summary>
    Private ds As DataSet
    Private dsobj As DataSet
    Private dsRtn As DataSet
    ''' <summary>
    ''' Holds the parsed save request for FnSetToDB. FnInsert, FnUpdate, FnInsertDraft, FnReject and
    ''' FnApprove read row 0 of its tables, so they depend on FnSetToDB having filled it first.
    ''' </summary>
    Private Detailds As DataSet = New DataSet()
    ''' <summary>
    ''' Header entries from the request (menu, user, branch, date-time, operation tag, language),
    ''' read by name through FnRtnEntColValue.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private HeaderCol() As Collection
    Private StrRet(2) As String
    Private strTblName As String
    Private strUnqID As String
    Private strConn As String
    ''' <summary>
    ''' Operation tag cached by FnFetchFrmDB, FnDeleteFrmDB and FnCallFrmUIEvent. FnSetToDB does not
    ''' assign it but passes it to FnChkARCAcctID in the GC branch, so that call sees whatever an
    ''' earlier call on this instance left here.
    ''' </summary>
    Private strOPRTN As String
    Private strLclRet(2) As String
    Private Ret(2) As String
    Private _XMLSchema As String
    Private dsOM As DataSet
    Private strScrMVal As String
    Private strUsrID As String
    Private strLogDt As String
    Dim ObjBL As New BL_ReceiptNoModification()
    Dim objDAL As New DAL_ReceiptNoModification()
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' objDATxn serves only FnInitPage, while ObjDB serves FnFetchFrmDB, FnSetToDB and
    ''' FnCallFrmUIEvent. Each connection is opened under a string key, and those methods pass that
    ''' same key to their data-layer calls and to the close in their Finally blocks.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon()
    Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBLValdn As New clsDALBusnValidation
    Private objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized()
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip()
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' Loads screen data according to the operation tag. M and V look up the receipt and fill the
    ''' receipt fields; U, G and H restore a record from the unauthorized, draft or history store; N
    ''' only runs a validation. In the returned arrays, "-1" in slot 0 goes with success replies and
    ''' "0" with replies carrying an error message.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim objBD As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim objDe As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim dsUnAuth As New DataSet
        Dim dsl As New DataSet
        Dim objBC As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim FnFetchFrmDBRet(2), strHstryFlg As String
        Dim strAppStatus As String
        Dim StrBrId, strPrd, FetchStage As String
        Dim StrCtdDt As String
        Dim strDesc, StrRtn, StrRec, StrRtnMsg, StrPkVal, UniqueId, ConStr, UnqID, XMLString, strAcctId(2), aprvStatus As String
        Dim strMenu(2), strClCodes(2), strRateCodes(2) As String
        Dim FnGetARCAmtchkk(2) As String
        Dim StrCrsTy, StrTh, strStauts, StrMnth, strYr, InterestType As String
        Dim UsrDfnd_Table, UsrDfnd_Col, UsrDfnd_PkCol, UserDefOrclMsg As String
        Dim dsXml, dsTemp As DataSet
        Dim dr As DataRow
        Dim LadType As String
        Dim dsPrdRuleFrq As DataSet
        Try
            ' The message is parsed twice. This pass yields ColnEntVar and dsRtn, used for the
            ' operation tag and for the fallback reply after the Select. The next pass yields
            ' HeaderCol and ds, which the branches read and modify.
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)
            ' Control key from TBLCONTROLDEF, which the U, H and G branches use to locate the
            ' pending, history or draft record. Reading row 0 throws if the request carries no
            ' control row.
            Dim strHduPkId As String = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ConStr = objBConfg.GetCnStr
            Dim strMenuId As String = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            Dim strUserId As String = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            Dim strLogDt As String = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime") 'used for auth table
            ' Key for the connection and every data call here, made by joining menu id, user id
            ' and date-time; for example "MN1" & "U9" & "T5" gives "MN1U9T5". FnSetToDB builds its
            ' key from the screen id instead of the menu id.
            UniqueId = strMenuId & strUserId & StrCtdDt
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            ' Opened before the Select. The Finally block closes it on every exit, including the
            ' early returns and exceptions.
            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            objAuth.FuncInitComp()

            Dim strBrdPrdAcct, BranchID, ProductID, AcctID, ReceiptNO, ScreenName As String
            ' Branch, product, account and receipt number come from row 0 of DEP_tDupCertDetl.
            ' These reads run before the dispatch, so every operation tag needs that row.
            BranchID = ds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID")
            ProductID = ds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID")
            AcctID = ds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID")
            ReceiptNO = ds.Tables("DEP_tDupCertDetl").Rows(0).Item("ReceiptNo")
            ' Record key in branch|product|receipt form; for example branch "01", product "FD" and
            ' receipt "R7" give "01|FD|R7". The U and H branches pass it to FnReturnRecStatusEnt.
            strBrdPrdAcct = BranchID & "|" & ProductID & "|" & ReceiptNO
            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema
            Select Case strOPRTN
                ' Modification fetch. FnGetARCAmt must succeed first; otherwise the reply carries
                ' message V652 and slot 0 is "0". Only then does FnGetARCAmtchkk run, and its
                ' first result row supplies NewReceiptNo from NoOfChk and CurrentRcptNo from
                ' ReceiptNo.
                Case "M"
                    FnGetARCAmtchkk = objDAL.FnGetARCAmt(UniqueId, BranchID, ProductID, AcctID, ReceiptNO)
                    If FnGetARCAmtchkk(0) = "-1" Then
                        Dim dstemp1 As DataSet = objthedll.FnXMLToDS(FnGetARCAmtchkk(1), "")
                        FnGetARCAmtchkk(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        FnGetARCAmtchkk(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V652", "Process", objthedll.FNReadResource("V652", StrLang, "MSG"), "")
                        FnGetARCAmtchkk(0) = "0"
                        FnGetARCAmtchkk(1) = StrErrMsg
                        FnGetARCAmtchkk(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        ObjDB.FuncCloseConnection(UniqueId)
                        Return FnGetARCAmtchkk
                    End If

                    ' Both outcomes of this lookup return, so the common reply after the Select is
                    ' never reached for M. On failure, message V038 is added.
                    FnGetARCAmtchkk = objDAL.FnGetARCAmtchkk(UniqueId, BranchID, ProductID, AcctID, ReceiptNO)
                    If FnGetARCAmtchkk(0) = "-1" Then
                        Dim dstemp1 As DataSet = objthedll.FnXMLToDS(FnGetARCAmtchkk(1), "")
                        ds.Tables("TblControl").Rows(0).Item("NewReceiptNo") = dstemp1.Tables(0).Rows(0).Item("NoOfChk")
                        ds.Tables("TblControl").Rows(0).Item("CurrentRcptNo") = dstemp1.Tables(0).Rows(0).Item("ReceiptNo")
                        FnGetARCAmtchkk(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        FnGetARCAmtchkk(0) = "-1"
                        Return FnGetARCAmtchkk
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "Process", objthedll.FNReadResource("V038", StrLang, "MSG"), "")
                        FnGetARCAmtchkk(0) = "0"
                        FnGetARCAmtchkk(1) = StrErrMsg
                        FnGetARCAmtchkk(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        ObjDB.FuncCloseConnection(UniqueId)
                        Return FnGetARCAmtchkk
                    End If

                ' New entry: only the branch/product check runs, with mode 1 and the branch id as
                ' its fourth argument. When it passes, nothing is returned here and control falls
                ' through to the common reply after the Select.
                Case "N"
                    FnGetARCAmtchkk = ObjBL.FnChk_BrdPrdAcct(UniqueId, BranchID, ProductID, BranchID, StrErrMsg, StrLang, 1)

                    If FnGetARCAmtchkk(0) = "0" Then
                        StrErrMsg = FnGetARCAmtchkk(1)
                        FnGetARCAmtchkk(0) = "0"
                        FnGetARCAmtchkk(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return FnGetARCAmtchkk
                    End If
                Case "U"
                    ' Fetches the pending unauthorized record by the control key. The first cell
                    ' of the returned XML is itself the saved screen XML, so a second parse
                    ' replaces ds with the screen data.
                    FnGetARCAmtchkk = objAuth.FnGETUnAuth(UniqueId, strHduPkId)
                    ds = objthedll.FnXMLToDS(FnGetARCAmtchkk(1), "")

                    ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0), "")  ' to get the xml string from the unauth table

                    objDe.FnReturnRecStatusEnt(UniqueId, StrLang, strMenuId, strBrdPrdAcct, HeaderCol, strOPRTN, StrBrId, "N", "N")
                    FnGetARCAmtchkk(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Return FnGetARCAmtchkk
                ' View follows the same shape as M, with two differences: it first runs the view
                ' variant of the branch/product check, and its second lookup is FnGetARCAmtchk,
                ' which fills only NewReceiptNo. Every path of this branch returns; when the
                ' second lookup fails, the reply carries message P019.
                Case "V"
                    FnGetARCAmtchkk = ObjBL.FnChk_BrdPrdAcct_View(UniqueId, BranchID, ProductID, BranchID, StrErrMsg, StrLang, 1)
                    If FnGetARCAmtchkk(0) = "0" Then
                        StrErrMsg = FnGetARCAmtchkk(1)
                        FnGetARCAmtchkk(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        Return FnGetARCAmtchkk
                    End If
                    FnGetARCAmtchkk = objDAL.FnGetARCAmt(UniqueId, BranchID, ProductID, AcctID, ReceiptNO)
                    If FnGetARCAmtchkk(0) = "-1" Then
                        Dim dstemp1 As DataSet = objthedll.FnXMLToDS(FnGetARCAmtchkk(1), "")
                        FnGetARCAmtchkk(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        FnGetARCAmtchkk(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V652", "Process", objthedll.FNReadResource("V652", StrLang, "MSG"), "")
                        FnGetARCAmtchkk(0) = "0"
                        FnGetARCAmtchkk(1) = StrErrMsg
                        FnGetARCAmtchkk(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        ObjDB.FuncCloseConnection(UniqueId)
                        Return FnGetARCAmtchkk
                    End If
                    FnGetARCAmtchkk = objDAL.FnGetARCAmtchk(UniqueId, BranchID, ProductID, AcctID, ReceiptNO)
                    If FnGetARCAmtchkk(0) = "-1" Then
                        Dim dstemp1 As DataSet = objthedll.FnXMLToDS(FnGetARCAmtchkk(1), "")
                        ds.Tables("TblControl").Rows(0).Item("NewReceiptNo") = dstemp1.Tables(0).Rows(0).Item("NoOfChk")
                        FnGetARCAmtchkk(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        FnGetARCAmtchkk(0) = "-1"
                        Return FnGetARCAmtchkk
                    End If

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objthedll.FNReadResource("P019", StrLang, "MSG"), "")
                    FnGetARCAmtchkk(0) = "0"
                    FnGetARCAmtchkk(1) = StrErrMsg
                    FnGetARCAmtchkk(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    ObjDB.FuncCloseConnection(UniqueId)
                    Return FnGetARCAmtchkk
                ' History: on success, a copy of the request's TBLCONTROLDEF is appended to the
                ' fetched data set so the control key travels with the reply. A copy is needed
                ' because ADO.NET refuses to add a DataTable that already belongs to another
                ' DataSet. When FnSelect_H fails, the array is returned with its slots still
                ' Nothing.
                Case "H"
                    Dim dsHst As New DataSet
                    Dim dsHstTemp As New DataSet
                    Dim dtHst As New DataTable
                    Dim strHst(2) As String
                    strHst = objDAL.FnSelect_H(UniqueId, strHduPkId)
                    If strHst(0) = "-1" Then
                        dsHstTemp = objthedll.FnXMLToDS(strHst(1), "")
                        dtHst = ds.Tables("TBLCONTROLDEF").Copy()
                        dsHstTemp.Tables.Add(dtHst)
                        FnGetARCAmtchkk(0) = "-1"
                        FnGetARCAmtchkk(1) = objXMLMsg.FuncSetXMLString(HeaderCol, dsHstTemp, StrErrMsg)
                    End If

                    objDe.FnReturnRecStatusEnt(UniqueId, StrLang, strMenuId, strBrdPrdAcct, HeaderCol, strOPRTN, StrBrId, "N", "N")
                    Return FnGetARCAmtchkk
                ' Draft recall uses the same double parse as U. The request's control key is then
                ' written back into the restored TBLCONTROLDEF, because FnSetToDB reads HDU_PK_ID
                ' on the next save and FnInsertDraft and FnDraftConfirm delete the draft by it.
                Case "G"
                    FnGetARCAmtchkk = objDraft.FnGetDraft(UniqueId, strHduPkId)
                    ds = objthedll.FnXMLToDS(FnGetARCAmtchkk(1), "")
                    ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0), "")  ' to get the xml string from the draft table
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strHduPkId
                    FnGetARCAmtchkk(0) = "-1"
                    FnGetARCAmtchkk(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Return FnGetARCAmtchkk
            End Select


            ' Reached by N when its check passes and by any tag the Select does not handle. The
            ' reply is built from the first parse, so the screen data goes back unchanged with
            ' whatever messages have accumulated.
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg) 'Screen Fetching


            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try
    End Function
    ''' <summary>
    ''' Deletes a record inside a ReadCommitted transaction on its own connection object. Pending
    ''' unauthorized entries for the key are removed first, and the main record is deleted only when
    ''' that succeeds. The commit runs for both the success and the failure reply; only an exception
    ''' triggers the rollback.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim objD = New TTDataAccess.FRW.TTDataAccess.DAComCon
        ' This local hides the field, so the parse below does not change the shared collection.
        Dim ColnEntVar() As Collection = Nothing

        Dim dsl As New DataSet
        Dim datestr, strStDt, ReceiptNo, DraftNo, BranchId, ProductID, strAcctId, strPkVal As String
        Dim Amt, PenalInterest, PrinciPal, Interest, PNExpenses, Noofunits, AcctOpnDate As String
        Dim ACCTotalAmt As String
        Dim Rate As String
        Dim PenalDate As String
        Dim StrBrId, StrCtdDt, strCnStr As String
        Dim strUnqID As String = Nothing
        Try
            Dim DelRetString(2) As String
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            Dim strMenu As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            Dim strUsr As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim strLoginDt As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUnqID = strMenu & strUsr & StrCtdDt
            StrLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            ' Positional reads: columns 1, 3 and 5 of the first table are taken as branch, product
            ' and account, so a change in the schema's column order changes the key. With "01",
            ' "FD" and "A3" the key is "01|FD|A3".
            BranchId = ds.Tables(0).Rows(0).Item(1)
            ProductID = ds.Tables(0).Rows(0).Item(3)
            strAcctId = ds.Tables(0).Rows(0).Item(5)
            strPkVal = BranchId & "|" & ProductID & "|" & strAcctId
            objD.FuncCreateConnection(strUnqID, objBConfg.GetCnStr)
            objD.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            objDAL.ScrXmlSchema = ScrXmlSchema
            ' The menu id scopes which unauthorized entries are removed for this key.
            DelRetString = objAuth.FnDelUnAuthRecs(strUnqID, strMenu, strPkVal, StrBrId)
            If DelRetString(0) = "-1" Then
                DelRetString = objDAL.FnDelete(strUnqID, BranchId, ProductID, strAcctId)
            End If
            If DelRetString(0) = "-1" Then
                DelRetString(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objthedll.FNReadResource("P002", StrLang, "MSG"), "")
                DelRetString(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Else
                DelRetString(0) = "0"
                StrErrMsg = DelRetString(1)
                DelRetString(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

            End If
            objD.FuncCommitTransaction(strUnqID)
            Return DelRetString
        Catch ex As Exception
            objD.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objD.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Saves the screen for the operation tag inside one ReadCommitted transaction. NC inserts, MC
    ''' updates, GC confirms a draft, NF and GF store drafts, R rejects and A approves. After the
    ''' Select, the transaction is committed when ErrorFlag is 0 and rolled back otherwise; an
    ''' exception also rolls back before being rethrown.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Try
            Dim ds As New DataSet
            Dim strReceiptNo As String
            StrRet(0) = "-1"
            Dim StrChkVer As String = "-1"
            ' ErrorFlag is a field shared with the helpers, so it is reset here; otherwise a
            ' failure left by an earlier save on this instance would roll back this one.
            ErrorFlag = 0

            ' Fills the Detailds field and HeaderCol, which the helper methods read later.
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, Detailds, StrErrMsg, _ScrXmlSchema)
            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            Dim strDtTime As String = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            Operation = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            Dim strAcctId As String
            Dim BranchID, ProductID, AcctID As String

            BranchID = Detailds.Tables(0).Rows(0).Item(1)
            ProductID = Detailds.Tables(0).Rows(0).Item(3)
            ' Branch, product and account come from positional columns 1, 3 and 8 of the first
            ' table.
            AcctID = Detailds.Tables(0).Rows(0).Item(8)
            strAcctId = BranchID & "|" & ProductID & "|" & AcctID
            ' Control key, kept in strPKID so FnDraftConfirm can delete the draft the record came
            ' from.
            strPKID = Detailds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' Key built from screen id, user id and date-time. It is stored in the UniqueId field
            ' because FnInsert, FnUpdate and the other helpers read it from there.
            UniqueId = StrScrId & StrCtdBy & strDtTime
            ConStr = objBConfg.GetCnStr
            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            ObjDB.FuncBeginTransaction(UniqueId, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            ' Defaults to success, so NF, GF and any unhandled tag report "-1" unless a helper
            ' overwrites slot 0.
            ReturnString(0) = "-1"
            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema
            Select Case Operation
                ' New confirm runs the branch/product check in mode 11, then Fn_checkrecptID. A
                ' "0" from Fn_checkrecptID adds message V703 and returns at once, so neither the
                ' commit nor the rollback below runs; only the Finally close follows. Otherwise
                ' FnInsert does the save, and ErrorFlag selects the status and the P006 message.
                Case "NC"
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, BranchID, ProductID, BranchID, StrErrMsg, StrLang, 11)

                    If ReturnString(0) = "-1" Then

                        ReturnString = objDAL.Fn_checkrecptID(UniqueId, BranchID, ProductID, AcctID)
                        If ReturnString(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V703", "Process", objthedll.FNReadResource("V703", StrLang, "MSG"), "")
                            ReturnString(1) = StrErrMsg
                            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                            Return ReturnString
                        End If

                        FnInsert()
                        If ErrorFlag = 0 Then
                            ReturnString(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", StrLang, "MSG"), "")
                        Else
                            ReturnString(0) = "0"
                        End If
                    End If
                ' FnUpdate sets no ErrorFlag and its data-layer results are not checked. So once
                ' the check passes, this path appends P001 and commits unless an exception occurs.
                Case "MC"
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, BranchID, ProductID, BranchID, StrErrMsg, StrLang, 1)
                    If ReturnString(0) = "-1" Then
                        FnUpdate()
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", StrLang, "MSG"), "")
                        ReturnString(0) = "-1"

                    End If
                ' Draft confirm runs three checks in order, with modes 11, 22 and 33 and with the
                ' branch, product and receipt number as fourth argument; it stops at the first
                ' that returns "0". FnChkARCAcctID has the opposite sense: a "-1" from it stops
                ' the save, and slot 0 is turned into "0" before returning.
                Case "GC"
                    strReceiptNo = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("ReceiptNo")
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, BranchID, ProductID, BranchID, StrErrMsg, StrLang, 11)

                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, BranchID, ProductID, ProductID, StrErrMsg, StrLang, 22)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, BranchID, ProductID, strReceiptNo, StrErrMsg, StrLang, 33)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If
                    ReturnString = ObjBL.FnChkARCAcctID(UniqueId, BranchID, ProductID, strReceiptNo, StrErrMsg, StrLang, strOPRTN)
                    If ReturnString(0) = "-1" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(0) = "0"
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If

                    FnDraftConfirm()
                    If ErrorFlag = 0 Then
                        ReturnString(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", StrLang, "MSG"), "")
                    Else
                        ReturnString(0) = "0"
                    End If


                ' Draft saves. The P005 text is read for "en-US" rather than the user's language.
                Case "NF"
                    FnInsertDraft()
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "en-US", "MSG"), "")
                Case "GF"
                    FnUpdateDraft()
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "en-US", "MSG"), "")

                    'Draft Section
                Case "R"
                    ' FnReject and FnApprove append their own message and set slot 0 to "0" when
                    ' they fail.
                    FnReject()
                Case "A"
                    FnApprove()
            End Select
            ' Only ErrorFlag decides here. A "0" in ReturnString without ErrorFlag set, as
            ' FnReject can leave, still commits.
            If ErrorFlag = 0 Then

                ObjDB.FuncCommitTransaction(UniqueId)
            Else
                ObjDB.FuncRollbackTransaction(UniqueId)

            End If
            ' The reply is built from Detailds, so the client gets back the submitted screen data
            ' together with the collected messages.
            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
            Return ReturnString
        Catch ex As Exception
            ObjDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try
    End Function
    ''' <summary>
    ''' Prepares a blank screen by writing the user's branch as the default into
    ''' DEP_tDupCertDetl.BrID and TBLCONTROL.OprBrID; the reply is built from the schema-based
    ''' parse. The request is also parsed a second time through the four-argument overload, with
    ''' dsxml and the shared ds as targets.
    ''' </summary>
    Public Function FnInitPage(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim dsxml As New DataSet

        Dim strBrNm, strScrNm, StrMnuNam As String
        Dim RetStr(2) As String


        Try
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)

            objXMLMsg.FuncGetXMLString(strXmlMsg, dsxml, ds, StrErrMsg)
            dsobj.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsobj.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            Dim strCnStr As String = objBConfg.GetCnStr            ' To get the connection string from the CBS_Config (INI) File 
            ' The key is the strUnqID field, which only FnRtnListItem assigns in this class;
            ' FnDeleteFrmDB uses a local of that name.
            objDATxn.FuncCreateConnection(strUnqID, strCnStr)

            Dim strMenuId As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            Dim strUserId As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim strLogDt As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            Dim strUnqKey As String = strMenuId + strUserId + strLogDt

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Fetches list items for strPurpose, passing the user's menu id and branch id as the
    ''' parameters p_MnuID and p_BrID. It returns the resulting data set serialized as XML.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strXml As String) As String
        Dim ds As New DataSet
        Dim ColHD, ColVl As New Collection
        Try

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Key order here is user, menu, then date-time, unlike the menu-first keys of the
            ' other methods. The key is kept in the strUnqID field.
            strUnqID = strUsrID & StrMnuId & strLogDt

            ' ColHD holds the values and ColVl the matching parameter names. The two collections
            ' pair by position, so items must be added to both in the same order.
            ColHD.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
            ColHD.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))

            ColVl.Add("p_MnuID")
            ColVl.Add("p_BrID")

            objDALBSy.FuncInitComp()
            ds = objDALBSy.FnRtnListItem(strUnqID, strPurpose, ColHD, ColVl)
            FnRtnListItem = objthedll.FnDSToXML(ds)
            Return FnRtnListItem

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a message-box settings block to a reply's ERRMSG element. The closing tag is stripped
    ''' in every case, and the block plus a new closing tag are appended only when StrBtnType is
    ''' non-empty. For example, "&lt;ERRMSG&gt;&lt;/ERRMSG&gt;" with "B", "F" and "E" becomes
    ''' "&lt;ERRMSG&gt;&lt;MSGBOXSET&gt;&lt;BTNTYPE&gt;B&lt;/BTNTYPE&gt;&lt;DEFFOCUS&gt;F&lt;/DEFFOCUS&gt;&lt;DEFEVENT&gt;E&lt;/DEFEVENT&gt;&lt;/MSGBOXSET&gt;&lt;/ERRMSG&gt;".
    ''' StrXML is ByRef, so the caller's string changes in place.
    ''' </summary>
    Public Function FnAppenMsgSet(ByRef StrXML As String, ByVal StrBtnType As String, ByVal StrDefFocus As String, ByVal StrDefEvent As String)
        Try
            StrXML = Replace(StrXML, "</ERRMSG>", "")
            If StrBtnType <> "" Then
                StrXML = StrXML & "<MSGBOXSET><BTNTYPE>" & StrBtnType & "</BTNTYPE><DEFFOCUS>" & StrDefFocus & "</DEFFOCUS><DEFEVENT>" & StrDefEvent & "</DEFEVENT></MSGBOXSET></ERRMSG>"
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Merges apportionment XML kept in TBLCONTROL. When ActualApp has no row for the screen's
    ''' account, product and branch, the rows of dsL in attribute format are spliced into it. When
    ''' ActualApp is empty, it takes dsL's XML whole if dsL has rows. PendingApp and ActualApp are
    ''' then written back to TBLCONTROL.
    ''' </summary>
    Private Function FnFetchAppropDet() As String
        Dim dsL As New DataSet
        Dim dsProdAppr As New DataSet
        Dim dsScrFetch As New DataSet
        Dim DvCheck As DataView
        Dim intI As Integer
        Dim strPendGLHd, strActGLHD, strTmp As String
        Try
            strPendGLHd = dsScrFetch.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            strActGLHD = dsScrFetch.Tables("TBLCONTROL").Rows(0).Item("ActualApp")
            If strPendGLHd = "" Then
                strPendGLHd = "<Apprptn><ApprRec GLHeadName="" OverDueAmt="" PendAmt="" /></Apprptn>"
            End If
            If strActGLHD <> "" Then
                dsProdAppr = objthedll.FnXMLToDS(strActGLHD, "")
                DvCheck = New DataView(dsProdAppr.Tables(0))
                ' The filter is set on the underlying table's DefaultView, and the count below is
                ' read from that same view, not from a filter on DvCheck itself.
                DvCheck.Table.DefaultView.RowFilter = "AcctID='" & dsScrFetch.Tables(0).Rows(0).Item("AcctNo") & "' and PrdID='" & dsScrFetch.Tables(0).Rows(0).Item("PrdID") & "' and BrID='" & dsScrFetch.Tables(0).Rows(0).Item("BrID") & "'"
                If DvCheck.Table.DefaultView.Count = 0 Then
                    If strActGLHD = "" Then
                        strActGLHD = strActGLHD & objthedll.FnXMLInAttrFrmt(dsL)
                    Else
                        ' dsL's opening <Apprptn> is dropped, and the remainder replaces the
                        ' existing closing tag. If dsL's XML is "<Apprptn><B/></Apprptn>" and
                        ' ActualApp is "<Apprptn><A/></Apprptn>", the result is
                        ' "<Apprptn><A/><B/></Apprptn>".
                        strTmp = objthedll.FnXMLInAttrFrmt(dsL).Replace("<Apprptn>", "")
                        strActGLHD = strActGLHD.Replace("</Apprptn>", strTmp)
                    End If
                End If
            Else
                If dsL.Tables.Count <> 0 Then
                    If dsL.Tables(0).Rows.Count <> 0 Then
                        strActGLHD = objthedll.FnXMLInAttrFrmt(dsL)

                    End If
                End If
            End If
            dsScrFetch.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendGLHd
            dsScrFetch.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActGLHD

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one task row into TBLOMTASK with UI flags for control CtlID: enable, visible,
    ''' read-only, row-hide, clear and focus target. Each flag left out is stored as an empty
    ''' string.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional _
                               ByVal yRnEnable As Char = Nothing, _
                               Optional ByVal yRnVisible As Char = Nothing, Optional _
                               ByVal yRnReadOnly As Char = Nothing, Optional _
                               ByVal yRnRowHide As Char = Nothing, Optional _
                               ByVal yRnClearCtl As Char = Nothing, Optional _
                               ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            ' Normally the last existing row is overwritten; with 2 rows, the index is 1. With
            ' IsNewDataRow, the index becomes Rows.Count (2 here) and a new row is added to
            ' receive it. An empty table without IsNewDataRow gives index -1, and the row access
            ' throws.
            Dim TaskRowCount As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim drTask As DataRow
            If IsNewDataRow = True Then
                TaskRowCount = TaskRowCount + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= TaskRowCount Then
                    drTask = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drTask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(TaskRowCount).Item("CTLID") = CtlID
            ' An omitted Char parameter is Nothing, which for Char is Chr(0), so comparing against
            ' Nothing detects "not supplied". For the String FocusToCtlID, VB treats Nothing and
            ' "" as equal, so an empty target is also stored as "".
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(TaskRowCount).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(TaskRowCount).Item("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(TaskRowCount).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(TaskRowCount).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(TaskRowCount).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(TaskRowCount).Item("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(TaskRowCount).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(TaskRowCount).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(TaskRowCount).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(TaskRowCount).Item("CLEARCTL") = ""
            End If
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(TaskRowCount).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(TaskRowCount).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds ItmName as a String column to the first table and sets its value in row 0. The table
    ''' must already have a row. A column of the same name makes Columns.Add throw, and a Nothing
    ''' ItmVal throws on ToString.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        '   Add Columns from Metadata Entries for the Screen

        '   ItmName - Name of the Item to be assigned
        '   ItmVal  - Value of the Column
        Try

            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString


        Catch ex As Exception
            Throw
        End Try
    End Function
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
    ''' Handles control events. Only TextChanged on TXTGLHeadId does any work; any other event
    ''' returns "-1" with the request XML unchanged. The connection is still opened for every event
    ''' and closed in Finally.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXmlMsg As String, ByVal ctrlName As String, ByVal EventName As String, Optional ByVal CtrlSpecValue As String = "") As String()
        Dim dsretVal As New DataSet
        Dim dsClCodes As DataSet
        Dim dsRec, dsData, dsCustDet As DataSet
        Dim RECPP, EMPID, ManPowName, ManPowDesg As String
        Dim StrCtdDt As String
        Dim strUnqKey As String = Nothing
        Try
            Dim arrStr(2) As String
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)

            strOPRTN = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            strConn = objBConfg.GetCnStr
            Dim strMenuId As String = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            Dim strUserId As String = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            Dim strLogDt As String = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            strUnqKey = strMenuId + strUserId + StrCtdDt
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            ObjDB.FuncCreateConnection(strUnqKey, strConn)
            objDAL.ScrXmlCaption = ScrXmlCaption
            objDAL.ScrXmlSchema = ScrXmlSchema

            If ctrlName = "TXTGLHeadId" And EventName = "TextChanged" Then
                ' Looks up the GL head given in CtrlSpecValue. On success, the reply is rebuilt
                ' from the request data. If the lookup fails and the value is empty, the lookup's
                ' message is dropped and "-1" returned; if the value is non-empty, the lookup's
                ' message replaces StrErrMsg and slot 0 is "0".
                arrStr = objDAL.FnGetHeadDetails(strUnqKey, CtrlSpecValue, StrErrMsg, StrLang)
                If arrStr(0) = "-1" Then
                    dsretVal = objthedll.FnXMLToDS(arrStr(1), "")
                    arrStr(0) = "-1"
                    arrStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                Else
                    If Len(CtrlSpecValue) = 0 Then
                        arrStr(0) = "-1"
                        arrStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Else
                        arrStr(0) = "0"
                        StrErrMsg = arrStr(1)
                        arrStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    End If
                End If


            Else
                arrStr(0) = "-1"
                arrStr(1) = strXmlMsg
            End If

            Return arrStr

        Catch ex As Exception
            Throw
        Finally
            ObjDB.FuncCloseConnection(strUnqKey)
        End Try
    End Function
#Region "     ###########  Unauthorized Save ##############     "
    ''' <summary>
    ''' Saves a new record for NC and GC. When FnChkApprv reports "0", the status comes from
    ''' FnIsHistory; otherwise it is "N". A "0" from objDAL.FnInsert sets ErrorFlag to 1 and
    ''' replaces StrErrMsg with the data-layer message, which makes FnSetToDB roll back. On success,
    ''' the serialized Detailds is written to the unauthorized store twice, once under the screen id
    ''' and once under the menu id.
    ''' </summary>
    Public Function FnInsert() As String
        Try
            Dim ArrStr(3), ArrStr1(2), strDtlsXml, strAuthStatus, HstryFlg As String
            Dim ArrStr2(2), strRcptID, Pkval, BranchID, ProductID, AcctID As String
            strDtlsXml = objthedll.FnDSToXML(Detailds)
            ' Key from columns 1 and 3 plus ReceiptNo, for example "01|FD|R7". FnUpdate, FnReject
            ' and FnApprove build the same key shape.
            Pkval = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item(1) + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item(3) + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("ReceiptNo")
            ArrStr = objAuth.FnChkApprv(UniqueId, StrMnuId)
            If ArrStr(0) = "0" Then
                'if approval is not required
                strAuthStatus = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            Else
                strAuthStatus = "N"
            End If
            BranchID = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID")
            ProductID = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID")
            AcctID = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID")
            ArrStr1 = objDAL.FnInsert(UniqueId, BranchID, ProductID, AcctID, strDtlsXml, StrScrId, strAuthStatus, StrCtdBy, StrCtdDt)
            If ArrStr1(0) = "0" Then
                ErrorFlag = 1
                StrErrMsg = ArrStr1(1)
            Else

                objAuth.FnInsertUnAuth(UniqueId, StrScrId, Pkval, StrBrId, "", StrCtdBy, StrCtdDt, strDtlsXml)
                ArrStr2 = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, Pkval, StrBrId, "", StrCtdBy, StrCtdDt, strDtlsXml)
                If ArrStr2(0) <> "-1" Then
                    strRcptID = "0"
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Applies a modification. When FnChkApprv reports anything but "0", the serialized screen goes
    ''' to the unauthorized store under the menu id: inserted if FnFetchFrmUnAuth reports "0",
    ''' updated otherwise. The main record is then updated with history flag "N" and final argument
    ''' "Y". When FnChkApprv reports "0", the main record is updated directly with the FnIsHistory
    ''' result and "N". No result is checked, and ErrorFlag is left as is.
    ''' </summary>
    Public Function FnUpdate() As String
        Try
            Dim strHisFlg, strDtlsXml As String
            Dim strsta(3), Pkval As String
            Dim BranchID, ProductID, Acctid As String
            Dim strAuthStatus, strRespMsg As String

            strHisFlg = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            strDtlsXml = objthedll.FnDSToXML(Detailds)


            Pkval = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("ReceiptNo")
            strsta = objAuth.FnChkApprv(UniqueId, StrMnuId)

            If strsta(0) <> "0" Then
                Dim SelRetstrin() As String
                SelRetstrin = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, Pkval, StrBrId)
                If SelRetstrin(0) = "0" Then
                    objAuth.FnInsertUnAuth(UniqueId, StrMnuId, Pkval, StrBrId, "", StrCtdBy, StrCtdDt, strDtlsXml)
                Else
                    objAuth.FnUpdateUnAuth(UniqueId, StrMnuId, Pkval, StrBrId, "", strDtlsXml, StrCtdBy, StrCtdDt)
                End If

                strHisFlg = "N"
                BranchID = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID")
                ProductID = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID")
                Acctid = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID")
                objDAL.FnUpdate(UniqueId, BranchID, ProductID, Acctid, strDtlsXml, StrScrId, strHisFlg, StrCtdBy, StrCtdDt, Operation, "Y")
            Else
                'updation without approval
                BranchID = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID")
                ProductID = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID")
                Acctid = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID")
                objDAL.FnUpdate(UniqueId, BranchID, ProductID, Acctid, strDtlsXml, StrScrId, strHisFlg, StrCtdBy, StrCtdDt, Operation, "N")
            End If

            Return Nothing
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Confirms a draft: FnInsert saves the record, then the draft is deleted by strPKID, the
    ''' control key FnSetToDB read from the request. The delete runs even when FnInsert has set
    ''' ErrorFlag.
    ''' </summary>
    Public Function FnDraftConfirm() As String
        FnInsert()
        objDraft.FnDeleteDraft(UniqueId, strPKID)
        Return Nothing
    End Function
#End Region
#Region "     #######  Unauthorized Drafting Save  #######     "
    ''' <summary>
    ''' Stores the screen as a draft, replacing any draft under the current control key. The delete
    ''' runs first; the insert then receives the branch|product|column-5 key and the whole Detailds
    ''' serialized as XML. The insert's result is not checked.
    ''' </summary>
    Public Function FnInsertDraft() As String
        Dim ArrStr(3) As String
        Dim Pkval As String
        Dim strDTLS_XML As String

        Pkval = Detailds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
        ' strDTLS_XML holds the pipe-joined key, for example "01|FD|A3". The serialized screen is
        ' passed to the insert separately.
        strDTLS_XML = Detailds.Tables(0).Rows(0).Item(1) + "|" + Detailds.Tables(0).Rows(0).Item(3) + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item(5)


        objDraft.FnDeleteDraft(UniqueId, Pkval)

        ArrStr = objDraft.FnInsertDraft(UniqueId, StrMnuId, strDTLS_XML, StrBrId, "", objthedll.FnDSToXML(Detailds), StrCtdBy, StrCtdDt)
        Return Nothing
    End Function
    ''' <summary>
    ''' Both update variants delegate to FnInsertDraft, so updating a draft is the same
    ''' delete-then-insert.
    ''' </summary>
    Public Function FnUpdateDraft() As String
        FnInsertDraft()
        Return Nothing
    End Function
    Public Function FnDraftUpdate() As String
        FnInsertDraft()
        Return Nothing
    End Function
#End Region
#Region "     #############  Authorization  #############    "
    ''' <summary>
    ''' Rejects a pending change. objAuth.FnReject must return "-1" before the main record is
    ''' updated with status "R". On failure, ReturnString slot 0 becomes "0" but ErrorFlag is not
    ''' set, so FnSetToDB still commits. The message text is read for "en-US".
    ''' </summary>
    Public Function FnReject() As String
        Dim RejArr(3), strStatus, Pk2Chk, Pkval As String
        Dim BranchID, ProductID, AcctID As String
        Pkval = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item(1) + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item(3) + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("ReceiptNo")
        strStatus = FnIsHistory(UniqueId, StrScrId, StrMnuId)
        RejArr = objAuth.FnReject(UniqueId, StrMnuId, Pkval, StrBrId)
        BranchID = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID")
        ProductID = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID")
        AcctID = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID")
        If RejArr(0) = "-1" Then
            RejArr = objDAL.FnUpdate(UniqueId, BranchID, ProductID, AcctID, objthedll.FnDSToXML(Detailds), StrScrId, strStatus, StrCtdBy, StrCtdDt, Operation, "R")
        End If


        If RejArr(0) = "-1" Then
            StrMsgId = "P004" 'Updation in Unauth Table before Approval / After Reject
        Else
            StrMsgId = "E001" 'Error In Rejecting A Record
            ReturnString(0) = "0"
        End If
        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, "en-US", "MSG"), "")

        Return Nothing
    End Function
    ''' <summary>
    ''' Approves a pending change. Code "1" from objAuth.FnApprove carries the approved data, whose
    ''' first cell holds the saved screen XML. That XML is parsed into the shared ds, written with
    ''' objDAL.FnUpdate, and the unauthorized entry is deleted; an update failure sets ErrorFlag so
    ''' FnSetToDB rolls back. Code "2" counts as success and is normalised to "-1"; codes "3", "4"
    ''' and "5" map to P007, P008 and P007.
    ''' </summary>
    Public Function FnApprove() As String
        Dim appArr(3), UnAuthAppValue As String
        Dim Pk2Chk, Pkval As String
        Dim strStatus As String
        Dim BranchID, ProductID, AcctID As String

        Try
            Pkval = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item(1) + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item(3) + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("ReceiptNo")
            strStatus = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            appArr = objAuth.FnApprove(UniqueId, StrMnuId, Pkval, StrBrId, StrCtdBy, StrCtdDt)
            BranchID = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID")
            ProductID = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID")
            AcctID = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID")
            If appArr(0) = "1" Then
                ds = objthedll.FnXMLToDS(appArr(1), "")
                ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0), "")
                appArr = objDAL.FnUpdate(UniqueId, BranchID, ProductID, AcctID, objthedll.FnDSToXML(ds), StrScrId, strStatus, StrCtdBy, StrCtdDt, Operation, "N")
                objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, Pkval, StrBrId)
                If appArr(0) = "-1" Then
                    StrMsgId = "P003" 'successful updation after Approve
                Else
                    StrMsgId = "E014" 'Error in update after 2 Approve
                    ErrorFlag = 1
                End If
            ElseIf appArr(0) = "2" Then
                StrMsgId = "P003"
                appArr(0) = "-1"
            ElseIf appArr(0) = "3" Then
                StrMsgId = "P007"
            ElseIf appArr(0) = "4" Then
                StrMsgId = "P008" 'First Approve
            ElseIf appArr(0) = "5" Then
                StrMsgId = "P007" 'Already Approved
            End If
            ' Every outcome except a successful update or code "2" leaves slot 0 other than "-1",
            ' so FnSetToDB returns "0" for those.
            If appArr(0) <> "-1" Then
                ReturnString(0) = "0"
            End If
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, "en-US", "MSG"), "")

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
End Class
End Namespace
