Imports WELNONO.OM_LOANS
Imports System.Data.SqlClient


Namespace Global.WELNONO
Partial Public Class OM_ReceiptNoModification_BRS

#Region "Global Area"

    ''' <summary>
    ''' Running XML message envelope that FuncAppendMessage extends and FuncSetXMLString puts into
    ''' each reply. Some lines replace it with a message returned by a check or a DAL call. Nothing
    ''' else clears it, so messages added by earlier calls on the same instance carry into later
    ''' replies.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Screen schema passed to every FuncGetXMLString call and copied onto ObjBL and objDAL before
    ''' they run. Callers must set ScrXmlSchema before using any of the Fn entry points.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
#End Region

#Region "Global variable"
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
    Dim StrMsgId As String

    ''' <summary>
    ''' Draft key (HDU_PK_ID) captured by FnSetToDB. FnDraftConfirm deletes the draft by this key
    ''' after it inserts the confirmed record.
    ''' </summary>
    Dim strPKID As String
    'Related to insert update module
    Dim StrMnuId As String, StrScrId As String, StrCtdBy As String, StrCtdDt As String, StrBrId As String, Operation As String, UniqueId As String, ConStr As String
    Dim StrLang As String
    Dim XMLString As String
    Dim ErrorFlag As String
    ''' <summary>
    ''' Status/XML pair returned by FnSetToDB, where slot 0 is "-1" for success and "0" for failure.
    ''' FnReject and FnApprove write slot 0 directly, and that only reaches the caller because this
    ''' is a shared field.
    ''' </summary>
    Dim ReturnString(2) As String
    Dim ds As DataSet

    Dim dsobj As DataSet
    Dim dsRtn As DataSet
    ''' <summary>
    ''' Detail data parsed from the request by FnSetToDB. FnInsert, FnUpdate, FnInsertDraft,
    ''' FnReject and FnApprove read DEP_tDupCertDetl from it instead of taking parameters, so they
    ''' only work after FnSetToDB has filled it.
    ''' </summary>
    Dim Detailds As DataSet = New DataSet
    ''' <summary>
    ''' Parsed header entries, from which FnRtnEntColValue reads values such as evMnuId, evBrId and
    ''' evOprtnTag.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim HeaderCol() As Collection
    Dim StrRet(2) As String
    Dim strTblName As String
    Dim strUnqID As String
    Dim strConn As String
    Dim strOPRTN As String
    Dim strLclRet(2) As String
    Dim Ret(2) As String
    Private _XMLSchema As String

    Dim dsOM As DataSet
    Dim strScrMVal As String
    Dim strUsrID As String
    Dim strLogDt As String
#End Region

    '' Object Declarations

    Dim ObjBL As New BL_ReceiptNoModification_BRS
    ''' <summary>
    ''' Data-access object used by every entry point. FnDeleteFrmDB, FnSetToDB and FnCallFrmUIEvent
    ''' copy the schema onto it before calling it.
    ''' </summary>
    Dim objDAL As New DAL_ReceiptNoModification_BRS

    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage

    '''Objects for Frw Classes
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft

    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config

    Dim objAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBLValdn As New clsDALBusnValidation

    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

#Region "Fetching Related Functions"


    ''' <summary>
    ''' Returns a result whose slot 0 is "-1" on success or "0" on failure and whose slot 1 is the
    ''' reply XML. The evOprtnTag value picks the branch. Unknown tags, and "N" when its check
    ''' passes, fall through to echoing the parsed request. The local UniqueId and StrMnuId hide the
    ''' same-named fields, so helpers that read the fields do not see these values.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()

        Dim dsTblControl, dsTblMain As New DataSet
        Dim strDraftNo, strDateTime As String
        Dim objclsfunc As New WELNONOGEN.clsWELNONOGEN
        Dim Objbszgen As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim objDALBSy As New DAL_WELNONO.clsWELNONO

        Dim arrTransfer(2) As String
        Dim strAcctId As String
        Dim arrHisTransfer(2) As String
        Dim strHdrBrId, strBrId, strCarForw, ConStr, StrUserId, StrLoginDt As String
        Dim arrOutstanding(2), arrOvd(2), retval11(2) As String
        Dim strHduPkId, strPrdId, strReceiptNo As String
        Dim retval(2) As String
        Dim StrMnuId As String
        Dim retval1(2) As String
        Dim UniqueId As String
        Dim dsARCMain11 As DataSet
        Dim retout12 As String()
        Dim receno As String
        Dim dsHis1 As DataSet
        Dim retout As String()
        Dim Flgfound As String
        Try

            ' The same message is parsed twice. ColnEntVar and dsRtn feed the fall-through reply,
            ' while HeaderCol and ds are read and edited by the branches.
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            'Getting Header Values
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)

            ' Every branch needs the control key, so a request without a TBLCONTROLDEF row throws
            ' here before any connection is opened.
            strHduPkId = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            ConStr = objBConfg.GetCnStr
            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrUserId = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrLoginDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            strHdrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            strDateTime = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            ' The connection key joins menu, user and request timestamp, e.g. "M1" + "U7" + "1200"
            ' gives "M1U71200". Every data call below passes this key, and Finally closes the
            ' connection by it.
            UniqueId = StrMnuId & StrUserId & strDateTime
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

            ''Creating & Open Connection 
            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            ' Prepares objAuth before FnGETUnAuth is used in the "U" branch.
            objAuth.FuncInitComp()

            strBrId = ds.Tables("DEP_tDupCertDetl").Rows(0)("BrID")
            strPrdId = ds.Tables("DEP_tDupCertDetl").Rows(0)("PrdID")
            strAcctId = ds.Tables("DEP_tDupCertDetl").Rows(0)("AcctID")
            strReceiptNo = ds.Tables("DEP_tDupCertDetl").Rows(0)("ReceiptNo")

            ' Record code in the form branch|product|receipt, e.g. "01|P2|R55".
            ' FnReturnRecStatusEnt receives it in the "U" and "H" branches.
            strDraftNo = strBrId & "|" & strPrdId & "|" & strReceiptNo

            ' ObjBL reads its own schema and caption, so both are copied before any of its checks
            ' run.
            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema

            Select Case strOPRTN

                Case "M" 'Modify
                    ' Modify needs two lookups in this order: FnGetARCAmt must return "-1" before
                    ' FnGetARCAmtchkk is tried. If either fails, a message (V652 or V038) is
                    ' appended, the request is re-serialised with it, and "0" is returned.
                    retval11 = objDAL.FnGetARCAmt(UniqueId, strBrId, strPrdId, strAcctId, strReceiptNo)
                    If retval11(0) = "-1" Then
                        dsARCMain11 = objthedll.FnXMLToDS(retval11(1), "")

                        retval11(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                        retval11(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V652", "Process", objthedll.FNReadResource("V652", StrLang, "MSG"), "")

                        retval11(0) = "0"
                        retval11(1) = StrErrMsg

                        retval11(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                        ObjDB.FuncCloseConnection(UniqueId)

                        Return retval11
                    End If

                    retval11 = objDAL.FnGetARCAmtchkk(UniqueId, strBrId, strPrdId, strAcctId, strReceiptNo)
                    If retval11(0) = "-1" Then
                        dsARCMain11 = objthedll.FnXMLToDS(retval11(1), "")

                        ' NoOfChk from the lookup goes into NewReceiptNo and its ReceiptNo into
                        ' CurrentRcptNo, so the reply's control row carries both returned values.
                        ds.Tables("TblControl").Rows(0)("NewReceiptNo") = dsARCMain11.Tables(0).Rows(0)("NoOfChk")
                        ds.Tables("TblControl").Rows(0)("CurrentRcptNo") = dsARCMain11.Tables(0).Rows(0)("ReceiptNo")
                        retval11(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                        retval11(0) = "-1"
                        Return retval11
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "Process", objthedll.FNReadResource("V038", StrLang, "MSG"), "")

                        retval11(0) = "0"
                        retval11(1) = StrErrMsg

                        retval11(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                        ObjDB.FuncCloseConnection(UniqueId)

                        Return retval11
                    End If

                Case "N"
                    ' Checks with mode 1, passing the branch in both the first and the fourth
                    ' slot. On failure the returned message replaces StrErrMsg and the reply is
                    ' built from HeaderCol. On success nothing is returned here, and control
                    ' reaches the generic echo after End Select.
                    retval11 = ObjBL.FnChk_BrdPrdAcct(UniqueId, strBrId, strPrdId, strBrId, StrErrMsg, StrLang, 1)
                    If retval11(0) = "0" Then
                        StrErrMsg = retval11(1)

                        retval11(0) = "0"
                        retval11(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return retval11
                    End If

                Case "U" 'UnAuthorize
                    ' The pending record comes back wrapped: the outer XML is a dataset whose
                    ' first cell holds the saved screen XML. It is therefore parsed twice to
                    ' rebuild ds.
                    retval11 = objAuth.FnGETUnAuth(UniqueId, strHduPkId)
                    ds = objthedll.FnXMLToDS(retval11(1), "")
                    ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0), "")

                    ' Called with the record code and the flags "N","N". Its result is not used,
                    ' and the reply is built from the unwrapped ds.
                    objDALBSy.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, strDraftNo, HeaderCol, strOPRTN, strHdrBrId, "N", "N")

                    retval11(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Return retval11


                Case "V" 'Verify

                    ' Verify follows the same steps as Modify, with three differences. It runs the
                    ' _View check first, uses FnGetARCAmtchk for the second lookup, and fills only
                    ' NewReceiptNo. Its final failure message is P019 instead of V038.
                    retval11 = ObjBL.FnChk_BrdPrdAcct_View(UniqueId, strBrId, strPrdId, strBrId, StrErrMsg, StrLang, 1)
                    If retval11(0) = "0" Then
                        StrErrMsg = retval11(1)
                        retval11(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        Return retval11
                    End If

                    retval11 = objDAL.FnGetARCAmt(UniqueId, strBrId, strPrdId, strAcctId, strReceiptNo)
                    If retval11(0) = "-1" Then
                        dsHis1 = objthedll.FnXMLToDS(retval11(1), "")

                        retval11(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                        retval11(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V652", "Process", objthedll.FNReadResource("V652", StrLang, "MSG"), "")

                        retval11(0) = "0"
                        retval11(1) = StrErrMsg

                        retval11(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                        ObjDB.FuncCloseConnection(UniqueId)

                        Return retval11
                    End If

                    retval11 = objDAL.FnGetARCAmtchk(UniqueId, strBrId, strPrdId, strAcctId, strReceiptNo)
                    If retval11(0) = "-1" Then
                        dsHis1 = objthedll.FnXMLToDS(retval11(1), "")

                        ' Only NoOfChk is copied here, so CurrentRcptNo keeps whatever value the
                        ' request carried.
                        ds.Tables("TblControl").Rows(0)("NewReceiptNo") = dsHis1.Tables(0).Rows(0)("NoOfChk")

                        retval11(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                        retval11(0) = "-1"
                        Return retval11
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objthedll.FNReadResource("P019", StrLang, "MSG"), "")

                        retval11(0) = "0"
                        retval11(1) = StrErrMsg

                        retval11(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                        ObjDB.FuncCloseConnection(UniqueId)

                        Return retval11
                    End If


                Case "H"

                    Dim dshkk As New DataSet
                    Dim dsout11111 As New DataSet
                    Dim dtTblControl As New DataTable
                    Dim stroutfin1 As String()
                    stroutfin1 = New String(2) {}

                    ' Looks the record up by the control key. When the status is "-1", the result
                    ' is returned together with a copy of the request's TBLCONTROLDEF table.
                    stroutfin1 = objDAL.FnSelect_H(UniqueId, strHduPkId)
                    If stroutfin1(0) = "-1" Then
                        dsout11111 = objthedll.FnXMLToDS(stroutfin1(1), "")
                        ' The copy is needed because a DataTable that already belongs to ds cannot
                        ' be added to a second DataSet; adding the original would throw.
                        dtTblControl = ds.Tables("TBLCONTROLDEF").Copy
                        dsout11111.Tables.Add(dtTblControl)
                        retval11(0) = "-1"
                        retval11(1) = objXMLMsg.FuncSetXMLString(HeaderCol, dsout11111, StrErrMsg)
                    End If
                    ' Runs whether or not FnSelect_H succeeded, just before the result is
                    ' returned.
                    objDALBSy.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, strDraftNo, HeaderCol, strOPRTN, strHdrBrId, "N", "N")

                    Return retval11

                Case "G" 'get draft
                    ' Draft XML is unwrapped in the same two steps as in the "U" branch.
                    retval11 = objDraft.FnGetDraft(UniqueId, strHduPkId)
                    ds = objthedll.FnXMLToDS(retval11(1), "")
                    ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0), "")
                    ' The stored draft's key is overwritten with the requested HDU_PK_ID, so a
                    ' later save from this screen refers to the draft that was opened.
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strHduPkId
                    retval11(0) = "-1"
                    retval11(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Return retval11
            End Select

            ' Generic reply for "N" after a passing check and for any tag not listed above. It
            ' returns status "-1" with the parsed request dsRtn and the messages gathered so far.
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)

            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection by the local UniqueId. Branches that already closed it
            ' explicitly also pass through here.
            ObjDB.FuncCloseConnection(UniqueId)
        End Try

    End Function
#End Region
#Region " Delete related functions"

    ''' <summary>
    ''' Deletes the record and its pending-authorisation entries within one ReadCommitted
    ''' transaction. Returns "-1" with message P002, or "0" with the message returned by whichever
    ''' step failed.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim dsDelete As DataSet
        Dim HeaderCol() As Collection
        Dim strDraftCode, strDateTime As String
        Dim dbConnection As New TTDataAccess.FRW.TTDataAccess.DAComCon
        dsDelete = New DataSet
        Dim strProductId, strHdrBrId, strBrcode, connstring, StrUserId, StrLoginDt, strTDAcno, StrMnuId, UnqID As String

        Try
            Dim OpValues(2) As String
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)

            'Getting the needed header Values
            strOPRTN = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrUserId = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrLoginDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            strHdrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            strDateTime = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            UnqID = StrMnuId & StrUserId & strDateTime
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

            ' Values are read by position from the first table: items 1, 3 and 5 feed strBrcode,
            ' strTDAcno and strProductId. The schema's column order must therefore stay fixed.
            strBrcode = ds.Tables(0).Rows(0).Item(1)

            strTDAcno = ds.Tables(0).Rows(0).Item(3)

            strProductId = ds.Tables(0).Rows(0).Item(5)

            ' The code must match the one under which the pending entries were stored, or
            ' FnDelUnAuthRecs will not find them.
            strDraftCode = strBrcode & "|" & strTDAcno & "|" & strProductId

            dbConnection.FuncCreateConnection(UnqID, objBConfg.GetCnStr)

            'Begin Transaction

            dbConnection.FuncBeginTransaction(UnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

            objDAL.ScrXmlSchema = ScrXmlSchema

            ' Pending entries are removed first. The main row is deleted only when that step
            ' returns "-1", so a failure leaves the main record untouched.
            OpValues = objAuth.FnDelUnAuthRecs(UnqID, StrMnuId, strDraftCode, strHdrBrId)
            If OpValues(0) = "-1" Then

                OpValues = objDAL.FnDelete(UnqID, strBrcode, strTDAcno, strProductId)
            End If
            If OpValues(0) = "-1" Then

                OpValues(0) = "-1"

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objthedll.FNReadResource("P002", StrLang, "MSG"), "")
                OpValues(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
            Else
                OpValues(0) = "0"
                StrErrMsg = OpValues(1)
                OpValues(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
            End If

            ' The commit runs on both the success path and the "0" path. Only an exception reaches
            ' the rollback in Catch.
            dbConnection.FuncCommitTransaction(UnqID)

            Return OpValues
        Catch ex As Exception

            dbConnection.FuncRollbackTransaction(UnqID)

            Throw

        Finally
            dbConnection.FuncCloseConnection(UnqID)
        End Try
    End Function

#End Region
#Region " Insertion Related Functions "
    'A common function that is made common for insert modify uncomment et
    Public Function FnSetToDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()

        Dim strARCAcct As String
        Dim strDraftCode, strDateTime, strBrcode, strTDAcno, strProductId As String

        ' Handles every save-type action chosen by evOprtnTag inside one transaction keyed by
        ' UniqueId. The helpers read the fields set below (Detailds, UniqueId, StrMnuId, StrScrId,
        ' StrCtdBy, StrCtdDt, StrBrId, Operation). They report failure through ErrorFlag, which
        ' decides between commit and rollback at the end.
        Try
            Dim dsout As New DataSet
            StrRet(0) = "-1"
            Dim strRetVal As String = "-1"
            ' ErrorFlag is a String, so assigning 0 stores "0" and the later numeric comparisons
            ' convert it back. Only FnInsert and one path of FnApprove set it to 1.
            ErrorFlag = 0

            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, Detailds, StrErrMsg, _ScrXmlSchema)
            'Getting the needed header Values
            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            strDateTime = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")

            Operation = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

            ' Positional reads of columns 1, 3 and 8 of the first table. In the FnChk_BrdPrdAcct
            ' calls, strTDAcno fills the slot where FnFetchFrmDB passes the product id.
            strBrcode = Detailds.Tables(0).Rows(0)(1)

            strTDAcno = Detailds.Tables(0).Rows(0)(3)

            strProductId = Detailds.Tables(0).Rows(0)(8)

            strDraftCode = strBrcode & "|" & strTDAcno & "|" & strProductId
            ' Kept in a field so that FnDraftConfirm can delete the draft after a confirm.
            strPKID = Detailds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            'Setting Unique id for ObjDB
            UniqueId = StrScrId & StrCtdBy & strDateTime
            ' This key starts with the screen id rather than the menu id. It differs from the key
            ' FnFetchFrmDB builds from the same header unless the two ids are equal.
            ConStr = objBConfg.GetCnStr
            ObjDB.FuncCreateConnection(UniqueId, ConStr)

            ' Everything up to the commit/rollback decision at the end runs inside this
            ' ReadCommitted transaction.
            ObjDB.FuncBeginTransaction(UniqueId, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

            ReturnString(0) = "-1"

            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema


            Select Case Operation

                Case "NC"

                    ' New record: the mode 11 check must pass first. If Fn_checkrecptID then
                    ' returns "0", message V703 is added and the method returns at once. It leaves
                    ' through Finally, which closes the connection without the commit or rollback
                    ' below.
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, strBrcode, strTDAcno, strBrcode, StrErrMsg, StrLang, 11)
                    If ReturnString(0) = "-1" Then
                        ' Insert record function 

                        ReturnString = objDAL.Fn_checkrecptID(UniqueId, strBrcode, strTDAcno, strProductId)
                        If ReturnString(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V703", "Process", objthedll.FNReadResource("V703", StrLang, "MSG"), "")
                            ReturnString(1) = StrErrMsg
                            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                            Return ReturnString

                        End If

                        ' FnInsert signals failure only through ErrorFlag. P006 is added on
                        ' success; on failure FnInsert has already put the DAL message into
                        ' StrErrMsg.
                        FnInsert()
                        If ErrorFlag = 0 Then
                            ReturnString(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", StrLang, "MSG"), "")
                        Else
                            ReturnString(0) = "0"
                        End If
                    End If
                Case "MC"
                    ' Modify runs the mode 1 check, then FnUpdate. P001 is added whenever the
                    ' check passes, because FnUpdate reports no status.
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, strBrcode, strTDAcno, strBrcode, StrErrMsg, StrLang, 1)
                    If ReturnString(0) = "-1" Then
                        FnUpdate()
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", StrLang, "MSG"), "")
                        ReturnString(0) = "-1"
                    End If
                Case "GC"
                    ' Receipt number from the detail row. It is the value checked in mode 33 and
                    ' by FnChkARCAcctID.
                    strARCAcct = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("ReceiptNo")
                    'Get Confirm
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, strBrcode, strTDAcno, strBrcode, StrErrMsg, StrLang, 11)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If
                    ' The three checks run in order with modes 11, 22 and 33. Each passes a
                    ' different value in the fourth slot: branch code, then strTDAcno, then
                    ' receipt number. The first one returning "0" ends the request with its
                    ' message.
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, strBrcode, strTDAcno, strTDAcno, StrErrMsg, StrLang, 22)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, strBrcode, strTDAcno, strARCAcct, StrErrMsg, StrLang, 33)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If


                    ' Here the status meaning is reversed: "-1" from FnChkARCAcctID aborts the
                    ' request with status "0" and its message. For example, "-1" gives a reply of
                    ' "0", while "0" lets FnDraftConfirm run. strOPRTN is the field last set by
                    ' another entry point, not Operation.
                    ReturnString = ObjBL.FnChkARCAcctID(UniqueId, strBrcode, strTDAcno, strARCAcct, StrErrMsg, StrLang, strOPRTN)
                    If ReturnString(0) = "-1" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(0) = "0"
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If

                    ' confirm from draft
                    FnDraftConfirm()

                    If ErrorFlag = 0 Then
                        ReturnString(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", StrLang, "MSG"), "")
                    Else
                        ReturnString(0) = "0"
                    End If

                Case "NF"
                    ' New Save as Draft
                    FnInsertDraft()
                    ' Draft saves always add P005, read with the fixed language "en-US" rather
                    ' than StrLang. They never set ErrorFlag, so they commit unless an exception
                    ' is thrown.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "en-US", "MSG"), "")
                Case "GF"
                    ' Update as Draft
                    FnUpdateDraft()
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "en-US", "MSG"), "")
                ' FnReject and FnApprove add their own messages and may set ReturnString(0) to
                ' "0".
                Case "R"
                    ' Reject record 
                    FnReject()

                Case "A"
                    ' Approve record 
                    FnApprove()

            End Select

            ' ErrorFlag "0" commits and anything else rolls back. In both cases the reply below is
            ' still built and returned.
            If ErrorFlag = 0 Then

                ObjDB.FuncCommitTransaction(UniqueId)

            Else
                ObjDB.FuncRollbackTransaction(UniqueId)
            End If

            ' The reply is built from Detailds as it was received.
            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
            Return ReturnString

        Catch ex As Exception

            ' Rolls back before rethrowing so a failure inside a helper does not leave the
            ' transaction open. Finally then closes the connection.
            ObjDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally

            'Closing the Connection 
            ObjDB.FuncCloseConnection(UniqueId)

        End Try

    End Function
#End Region

#Region " Initial loading "

    ''' <summary>
    ''' Copies the header's evBrId into both the detail row (BrID) and the control row (OprBrID). It
    ''' then returns the schema-shaped dataset so a new screen starts on the header branch.
    ''' </summary>
    Public Function FnInitPage(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()

        Dim dsout As New DataSet
        Dim dsTblControl As DataSet
        Dim strDateTime, strConn, StrUserId, StrMnuId As String
        Dim strLclRet(2) As String

        Try

            ' This first parse supplies the header entries and dsobj, the dataset that is
            ' returned.
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXmlMsg, dsout, ds, StrErrMsg)

            dsobj.Tables("DEP_tDupCertDetl").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsobj.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            ' The connection key is the field strUnqID, which is assigned only in FnRtnListItem.
            ' Finally closes the connection by the same field.
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrUserId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strDateTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            Dim UniqueId As String = StrMnuId & StrUserId & strDateTime

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw

        Finally
            objDATxn.FuncCloseConnection(strUnqID)

        End Try

    End Function 'FnInitPage

#End Region
#Region " List Item "
    ''' <summary>
    ''' Returns list items for strPurpose as XML. Parameter values and their names go into two
    ''' parallel collections whose order must match: the menu id pairs with p_MnuID and the branch
    ''' id with p_BrID.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strXml As String) As String
        Dim StrRtn As String
        Try
            Dim HeaderCol, HeaderCol1 As New Collection
            Dim dsRtn As New DataSet

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)

            ' Getting the needed header Values
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' The key order here is user + menu + timestamp, unlike the menu-first keys elsewhere.
            ' It is stored in the field strUnqID, which FnInitPage also uses.
            strUnqID = strUsrID & StrMnuId & strLogDt

            HeaderCol.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
            HeaderCol.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))

            HeaderCol1.Add("p_MnuID")
            HeaderCol1.Add("p_BrID")

            ' Initialises objDALBSy before its FnRtnListItem is called.
            objDALBSy.FuncInitComp()

            dsRtn = objDALBSy.FnRtnListItem(strUnqID, strPurpose, HeaderCol, HeaderCol1)

            StrRtn = objthedll.FnDSToXML(dsRtn)

        Catch ex As Exception
            Throw
        End Try

        Return StrRtn

    End Function
#End Region

#Region "Response append and set"

    ''' <summary>
    ''' Adds message-box settings to a reply's ERRMSG element. StrXML is ByRef and is changed in
    ''' place. For example, "&lt;ERRMSG&gt;&lt;M/&gt;&lt;/ERRMSG&gt;" with type "YN", focus "1" and
    ''' event "E" becomes
    ''' "&lt;ERRMSG&gt;&lt;M/&gt;&lt;MSGBOXSET&gt;&lt;BTNTYPE&gt;YN&lt;/BTNTYPE&gt;&lt;DEFFOCUS&gt;1&lt;/DEFFOCUS&gt;&lt;DEFEVENT&gt;E&lt;/DEFEVENT&gt;&lt;/MSGBOXSET&gt;&lt;/ERRMSG&gt;".
    ''' Replace removes every closing tag, so the input should hold one ERRMSG element.
    ''' </summary>
    Public Function FnAppenMsgSet(ByRef StrXML As String, ByVal StrBtnType As String, ByVal StrDefFocus As String, ByVal StrDefEvent As String)
        Try

            '1>remove the end tag: ERRMSG and append with the Mtdt

            StrXML = Replace(StrXML, "</ERRMSG>", "")
            If StrBtnType <> "" Then
                StrXML += "<MSGBOXSET><BTNTYPE>" + StrBtnType + "</BTNTYPE><DEFFOCUS>" + StrDefFocus + "</DEFFOCUS><DEFEVENT>" + StrDefEvent + "</DEFEVENT></MSGBOXSET></ERRMSG>"
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

    Private Function FnFetchAppropDet() As String

        Dim dvViwAd As DataView
        Dim intCount As Integer
        Try
            Dim HeaderCol, dsHistory, dsTblControl As New DataSet
            Dim PendApp, ActualApp As String

            PendApp = dsTblControl.Tables("TBLCONTROL").Rows(0)("PendingApp")
            ActualApp = dsTblControl.Tables("TBLCONTROL").Rows(0)("ActualApp")

            If PendApp = "" Then
                PendApp = "<Apprptn><ApprRec GLHeadName="" OverDueAmt="" PendAmt="" /></Apprptn>"

            End If

            If ActualApp <> "" Then

                dsHistory = objthedll.FnXMLToDS(ActualApp, "")
                dvViwAd = New DataView(dsHistory.Tables(0))
                ' Filters the view to the account, product and branch of the control row. The
                ' header data is appended only when no existing entry matches, so the same key is
                ' not added twice.
                dvViwAd.Table.DefaultView.RowFilter = "AcctID='" & dsTblControl.Tables(0).Rows(0)("AcctNo") & "' and PrdID='" & dsTblControl.Tables(0).Rows(0)("PrdID") & "' and BrID='" & dsTblControl.Tables(0).Rows(0)("BrID") & "'"

                If dvViwAd.Table.DefaultView.Count = 0 Then
                    If ActualApp = "" Then
                        ActualApp = ActualApp + objthedll.FnXMLInAttrFrmt(HeaderCol)

                    Else
                        ' Merging is done on text: the new fragment loses its opening root tag and
                        ' takes the place of the existing closing root tag. For example,
                        ' "<Apprptn><A1/></Apprptn>" plus "<Apprptn><A2/></Apprptn>" gives
                        ' "<Apprptn><A1/><A2/></Apprptn>".
                        Dim str1 As String = objthedll.FnXMLInAttrFrmt(HeaderCol).Replace("<Apprptn>", "")
                        ActualApp = ActualApp.Replace("</Apprptn>", str1)
                    End If

                End If
            Else
                If HeaderCol.Tables.Count <> 0 Then
                    If HeaderCol.Tables(0).Rows.Count <> 0 Then
                        ActualApp = objthedll.FnXMLInAttrFrmt(HeaderCol)
                    End If
                End If
            End If


            dsTblControl.Tables("TBLCONTROL").Rows(0)("PendingApp") = PendApp
            dsTblControl.Tables("TBLCONTROL").Rows(0)("ActualApp") = ActualApp

        Catch ex As Exception
            Throw
        End Try

    End Function

#Region " Generate Tasks "

    ''' <summary>
    ''' Writes one row of instructions for control CtlID into TBLOMTASK. A flag left at vbNullChar,
    ''' or a FocusToCtlID left empty, is written as an empty string. Every column of the row is
    ''' therefore set on each call, and leftover values are overwritten.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = vbNullChar, Optional ByVal yRnVisible As Char = vbNullChar, Optional ByVal yRnReadOnly As Char = vbNullChar, Optional ByVal yRnRowHide As Char = vbNullChar, Optional ByVal yRnClearCtl As Char = vbNullChar, Optional ByVal FocusToCtlID As String = vbNullString, Optional ByVal IsNewDataRow As Boolean = False)

        Try

            ' Without IsNewDataRow, the last existing row is overwritten. On an empty table the
            ' index is -1 and the row access throws, so the first call for a dataset must pass
            ' IsNewDataRow True.
            Dim intLastNum As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim DataRow_A As DataRow

            If IsNewDataRow Then
                intLastNum = intLastNum + 1 ' Every new OM task should be written in new row
                ' After the increment, intLastNum equals Rows.Count, so this test always holds and
                ' a row is always appended. For example, with 2 rows the index becomes 2 and the
                ' new row lands at index 2.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intLastNum Then
                    DataRow_A = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(DataRow_A)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(intLastNum)("CTLID") = CtlID

            If yRnEnable <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(intLastNum)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLastNum)("ENABLE") = ""
            End If

            If yRnVisible <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(intLastNum)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLastNum)("VISIBLE") = ""
            End If

            If yRnReadOnly <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(intLastNum)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLastNum)("READONLY") = ""
            End If

            If yRnRowHide <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(intLastNum)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLastNum)("ROWHIDE") = ""
            End If

            If yRnClearCtl <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(intLastNum)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLastNum)("CLEARCTL") = ""
            End If

            ' VB string comparison treats Nothing and "" as equal, so an empty focus target counts
            ' as not given.
            If FocusToCtlID <> vbNullString Then
                dsTask.Tables("TBLOMTASK").Rows(intLastNum)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLastNum)("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Adds a string column to the first table and sets its value in the first row. The table must
    ''' already have a row, and reusing a column name throws DuplicateNameException, so each ItmName
    ''' can be added once per dataset.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()

        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region

#Region "Global variable"
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Only the TextChanged event of TXTGLHeadId does any work. Every other control or event
    ''' returns status "-1" with the request XML unchanged. CtrlSpecValue carries the value looked
    ''' up.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXmlMsg As String, ByVal ctrlName As String, ByVal EventName As String, Optional ByVal CtrlSpecValue As String = "") As String()
        Dim dsout As New DataSet
        Dim strcode As String = CtrlSpecValue
        Dim strcode1 As String
        Dim strDateTime, StrUserId, StrLoginDt, StrMnuId, StrUniqueId As String
        Try
            Dim strLclRet(2) As String
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)

            'Getting the needed header Values
            strOPRTN = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            strConn = objBConfg.GetCnStr
            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrUserId = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrLoginDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            strDateTime = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            StrUniqueId = StrMnuId & StrUserId & strDateTime
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

            ObjDB.FuncCreateConnection(StrUniqueId, strConn)

            objDAL.ScrXmlCaption = ScrXmlCaption
            objDAL.ScrXmlSchema = ScrXmlSchema

            If ctrlName = "TXTGLHeadId" And EventName = "TextChanged" Then
                ' The lookup runs even when the code is empty. A "-1" result gives a success
                ' reply. A failure with an empty code is still treated as success, so clearing the
                ' field raises no error. A failure with text gives status "0" and the returned
                ' message.
                strLclRet = objDAL.FnGetHeadDetails(StrUniqueId, strcode, StrErrMsg, StrLang)
                If strLclRet(0) = "-1" Then
                    dsout = objthedll.FnXMLToDS(strLclRet(1), "")
                    strLclRet(0) = "-1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                ElseIf Len(strcode) = 0 Then
                    strLclRet(0) = "-1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                Else
                    strLclRet(0) = "0"
                    StrErrMsg = strLclRet(1)
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                End If
            Else
                strLclRet(0) = "-1"
                strLclRet(1) = strXmlMsg
            End If

            Return strLclRet

        Catch ex As Exception
            Throw
        Finally
            ObjDB.FuncCloseConnection(StrUniqueId)
        End Try

    End Function

    ''' <summary>
    ''' Inserts the detail record and registers it for authorisation, using the fields filled by
    ''' FnSetToDB. A "0" from the DAL insert sets ErrorFlag to 1 and copies the DAL message into
    ''' StrErrMsg, which makes FnSetToDB roll back.
    ''' </summary>
    Public Function FnInsert() As String
        Dim strXmlData As String
        Dim strHistory, strDraftCode, strAcctId, strDetlBrId As String
        Dim strPrdId, strStatus As String
        Try
            Dim arrApprv(3) As String
            Dim arrInsert(2) As String
            Dim arrUnAuth(2) As String

            ' Detailds is serialised once, and the same XML goes to the DAL insert and to both
            ' pending entries.
            strXmlData = objthedll.FnDSToXML(Detailds)
            ' The code uses columns 1 and 3 by position plus ReceiptNo by name. FnReject and
            ' FnApprove build it the same way, so they address the same pending entries.
            strDraftCode = Detailds.Tables("DEP_tDupCertDetl").Rows(0)(1) + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0)(3) + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0)("ReceiptNo")

            ' A "0" from FnChkApprv takes the history flag from FnIsHistory; any other value uses
            ' "N".
            arrApprv = objAuth.FnChkApprv(UniqueId, StrMnuId)
            If arrApprv(0) = "0" Then
                strHistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            Else
                strHistory = "N"
            End If

            strDetlBrId = Detailds.Tables("DEP_tDupCertDetl").Rows(0)("BrID")
            strPrdId = Detailds.Tables("DEP_tDupCertDetl").Rows(0)("PrdID")
            strAcctId = Detailds.Tables("DEP_tDupCertDetl").Rows(0)("AcctID")

            arrInsert = objDAL.FnInsert(UniqueId, strDetlBrId, strPrdId, strAcctId, strXmlData, StrScrId, strHistory, StrCtdBy, StrCtdDt)
            If arrInsert(0) = "0" Then
                ErrorFlag = 1
                StrErrMsg = arrInsert(1)
            Else
                ' The pending entry is written twice with the same code and XML: first under the
                ' screen id, then under the menu id. Only the second result is checked.
                objAuth.FnInsertUnAuth(UniqueId, StrScrId, strDraftCode, StrBrId, "", StrCtdBy, StrCtdDt, strXmlData)
                arrUnAuth = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, strDraftCode, StrBrId, "", StrCtdBy, StrCtdDt, strXmlData)
                If arrUnAuth(0) <> "-1" Then
                    strStatus = "0"
                End If
            End If

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Updates the record, either through a pending authorisation entry or directly, depending on
    ''' FnChkApprv. The DAL results are not checked and ErrorFlag is not changed, so FnSetToDB
    ''' commits afterwards unless an exception is thrown.
    ''' </summary>
    Public Function FnUpdate() As String
        Dim strXmlData, strHistory, strDraftCode, strAcctId, strDetlBrId, strPrdId As String
        Dim arrUnAuth() As String
        Try
            Dim arrApprv(3) As String

            strHistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            strXmlData = objthedll.FnDSToXML(Detailds)
            ' This code is built by column name (BrID, PrdID, ReceiptNo), while FnInsert uses
            ' positions 1 and 3.
            strDraftCode = Detailds.Tables("DEP_tDupCertDetl").Rows(0)("BrID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0)("PrdID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0)("ReceiptNo")

            strDetlBrId = Detailds.Tables("DEP_tDupCertDetl").Rows(0)("BrID")
            strPrdId = Detailds.Tables("DEP_tDupCertDetl").Rows(0)("PrdID")
            strAcctId = Detailds.Tables("DEP_tDupCertDetl").Rows(0)("AcctID")

            arrApprv = objAuth.FnChkApprv(UniqueId, StrMnuId)
            ' Any FnChkApprv result other than "0" holds the change in a pending entry. A fetch
            ' result of "0" means no entry exists, so one is inserted; otherwise the existing
            ' entry is updated. The main row is then updated with history "N" and final flag "Y".
            If arrApprv(0) <> "0" Then
                arrUnAuth = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, strDraftCode, StrBrId)
                If arrUnAuth(0) = "0" Then
                    objAuth.FnInsertUnAuth(UniqueId, StrMnuId, strDraftCode, StrBrId, "", StrCtdBy, StrCtdDt, strXmlData)
                Else
                    objAuth.FnUpdateUnAuth(UniqueId, StrMnuId, strDraftCode, StrBrId, "", strXmlData, StrCtdBy, StrCtdDt)
                End If
                strHistory = "N"
                objDAL.FnUpdate(UniqueId, strDetlBrId, strPrdId, strAcctId, strXmlData, StrScrId, strHistory, StrCtdBy, StrCtdDt, Operation, "Y")
            Else
                ' With "0", the main row is updated directly with the computed history and final
                ' flag "N".
                objDAL.FnUpdate(UniqueId, strDetlBrId, strPrdId, strAcctId, strXmlData, StrScrId, strHistory, StrCtdBy, StrCtdDt, Operation, "N")
            End If

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Confirming means inserting as FnInsert does, then deleting the draft by strPKID. The draft
    ''' delete runs even when FnInsert has set ErrorFlag.
    ''' </summary>
    Public Function FnDraftConfirm() As String
        FnInsert()
        objDraft.FnDeleteDraft(UniqueId, strPKID)
    End Function

    ''' <summary>
    ''' Replaces a draft: any draft with the request's HDU_PK_ID is deleted first, then the whole
    ''' Detailds is stored again. Saving twice therefore keeps a single draft.
    ''' </summary>
    Public Function FnInsertDraft() As String
        Dim strDraftPkId, strDraftCode As String
        Dim arrDraft(3) As String

        strDraftPkId = Detailds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
        ' The draft code takes columns 1 and 3 of the first table and column 5 of
        ' DEP_tDupCertDetl, all by position.
        strDraftCode = Detailds.Tables(0).Rows(0)(1) + "|" + Detailds.Tables(0).Rows(0)(3) + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0)(5)

        objDraft.FnDeleteDraft(UniqueId, strDraftPkId)
        arrDraft = objDraft.FnInsertDraft(UniqueId, StrMnuId, strDraftCode, StrBrId, "", objthedll.FnDSToXML(Detailds), StrCtdBy, StrCtdDt)
    End Function

    ''' <summary>
    ''' Updating a draft shares the new-draft path because FnInsertDraft already deletes before
    ''' inserting.
    ''' </summary>
    Public Function FnUpdateDraft() As String
        FnInsertDraft()
    End Function

    ''' <summary>
    ''' Same replace-style save as FnUpdateDraft.
    ''' </summary>
    Public Function FnDraftUpdate() As String
        FnInsertDraft()
    End Function

    ''' <summary>
    ''' Rejects the pending entry. If that returns "-1", it writes the detail XML to the main row
    ''' with flag "R" and adds message P004; otherwise it adds E001. A failure sets ReturnString(0)
    ''' to "0" but leaves ErrorFlag unchanged, so FnSetToDB still commits.
    ''' </summary>
    Public Function FnReject() As String
        Dim strHistory, strDraftCode, strAcctId, strDetlBrId, strPrdId As String
        Dim arrReject(3) As String

        strDraftCode = Detailds.Tables("DEP_tDupCertDetl").Rows(0)(1) + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0)(3) + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0)("ReceiptNo")
        strHistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)

        arrReject = objAuth.FnReject(UniqueId, StrMnuId, strDraftCode, StrBrId)

        strDetlBrId = Detailds.Tables("DEP_tDupCertDetl").Rows(0)("BrID")
        strPrdId = Detailds.Tables("DEP_tDupCertDetl").Rows(0)("PrdID")
        strAcctId = Detailds.Tables("DEP_tDupCertDetl").Rows(0)("AcctID")

        ' The following status test sees the update result when the reject succeeded, and the
        ' reject result otherwise.
        If arrReject(0) = "-1" Then
            arrReject = objDAL.FnUpdate(UniqueId, strDetlBrId, strPrdId, strAcctId, objthedll.FnDSToXML(Detailds), StrScrId, strHistory, StrCtdBy, StrCtdDt, Operation, "R")
        End If
        If arrReject(0) = "-1" Then
            StrMsgId = "P004"
        Else
            StrMsgId = "E001"
            ReturnString(0) = "0"
        End If
        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, "en-US", "MSG"), "")
    End Function

    ''' <summary>
    ''' Approves the pending entry and maps the status from objAuth.FnApprove to a message. Status
    ''' "1" applies the stored XML, deletes the pending entry and gives P003 or E014. Status "2"
    ''' gives P003 and is treated as success. Statuses "3" and "5" give P007, and "4" gives P008.
    ''' Only E014 sets ErrorFlag, so only it causes a rollback.
    ''' </summary>
    Public Function FnApprove() As String
        Dim strHistory, strDraftCode, strAcctId, strDetlBrId, strPrdId As String
        Dim arrApprove(3) As String
        Dim intCount As Integer
        Try
            strDraftCode = Detailds.Tables("DEP_tDupCertDetl").Rows(0)(1) + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0)(3) + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0)("ReceiptNo")
            strHistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)

            arrApprove = objAuth.FnApprove(UniqueId, StrMnuId, strDraftCode, StrBrId, StrCtdBy, StrCtdDt)

            strDetlBrId = Detailds.Tables("DEP_tDupCertDetl").Rows(0)("BrID")
            strPrdId = Detailds.Tables("DEP_tDupCertDetl").Rows(0)("PrdID")
            strAcctId = Detailds.Tables("DEP_tDupCertDetl").Rows(0)("AcctID")

            If arrApprove(0) = "1" Then
                ' The returned XML is wrapped like draft data: the first cell of its first table
                ' holds the record XML, so it is parsed twice before being written.
                ds = objthedll.FnXMLToDS(arrApprove(1), "")
                ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0)(0), "")
                ' arrApprove is replaced by the update result, so the checks below test the update
                ' status rather than the "1" from the approval.
                arrApprove = objDAL.FnUpdate(UniqueId, strDetlBrId, strPrdId, strAcctId, objthedll.FnDSToXML(ds), StrScrId, strHistory, StrCtdBy, StrCtdDt, Operation, "N")
                objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, strDraftCode, StrBrId)
                If arrApprove(0) = "-1" Then
                    StrMsgId = "P003"
                Else
                    StrMsgId = "E014"
                    ErrorFlag = 1
                End If
            ElseIf arrApprove(0) = "2" Then
                StrMsgId = "P003"
                ' Status "2" is normalised to "-1" so the check below does not mark it as failed.
                arrApprove(0) = "-1"
            ElseIf arrApprove(0) = "3" Then
                StrMsgId = "P007"
            ElseIf arrApprove(0) = "4" Then
                StrMsgId = "P008"
            ElseIf arrApprove(0) = "5" Then
                StrMsgId = "P007"
            End If
            ' Statuses "3", "4" and "5" and a failed update leave slot 0 other than "-1", so the
            ' reply status becomes "0". The transaction still commits unless ErrorFlag was set.
            If arrApprove(0) <> "-1" Then
                ReturnString(0) = "0"
            End If

            ' The message text is read with "en-US" rather than the request language StrLang.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, "en-US", "MSG"), "")

        Catch ex As Exception
            Throw
        End Try

    End Function

End Class
End Namespace
