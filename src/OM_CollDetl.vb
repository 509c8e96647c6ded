' Loads, saves, approves, rejects, drafts and deletes collateral records of a loan account, keyed
' by branch, product and account, for a screen that exchanges its state as XML. FnFetchFrmDB,
' FnSetToDB, FnDeleteFrmDB and FnCallFrmUIEvent start with FnAssgnEvToStr, which parses the
' request into dsobj, ColnEntVar and dscoln and fills shared fields such as strUnqID and strOPRTN.
' Database calls go through objDATxn under the strUnqID key, and TxnFlag tells each Finally block
' whether to roll back or close. Replies are string arrays: slot 0 is '-1' on success and slot 1
' is the screen XML, including TBLOMTASK control-state rows from FnAssignTask.
Imports System.Data.DataRow
Imports System.Data.SqlClient
Imports System.Math

Imports TTDataAccess.FRW.TTDataAccess

Imports WELNONOFRW.FRW.TTSeqCreator

Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.CBS_Config

Imports WELNONO.BL_Loans
Imports WELNONO.DAL_Loans

Public Class OM_CollDetl
#Region "Initializations"
    ''' <summary>
    ''' Working copy of screen XML passed between the save steps; FnSetToDB reassigns it many times,
    ''' so its value at any point depends on the branch that was reached.
    ''' </summary>
    Private strXML As String
    Private strMode As String
    Private strScrID As String
    Private strUsrID As String
    Private strOPRTN As String
    Private strlang As String
    Private strMnuID As String
    Private strLogDt As String
    Private strLogDate As String
    Private strunqdt As String
    Private strKeyID As String
    ''' <summary>
    ''' The parsed request serialized back to XML by FnAssgnEvToStr, with the business date already
    ''' set; the draft, reject and delete paths read it instead of the raw request, and the
    ''' pending-copy branch of the grid save reuses it for its detail grid.
    ''' </summary>
    Private StringXml As String
    Private strKyFlds As String
    ''' <summary>
    ''' Record key joined as BrID|PrdID|AcctID, for example '01|PL|123'; every pending-store,
    ''' approval and draft call uses it to find the entry for this record.
    ''' </summary>
    Private strScrMVal As String
    Private strTblName As String
    Private strConn As String
    ''' <summary>
    ''' Connection key built from user id, menu id and event time with spaces removed; every
    ''' objDATxn call in one request must pass the same value, so it is set before the connection
    ''' opens.
    ''' </summary>
    Private strUnqID As String
    ''' <summary>
    ''' HDU_PK_ID taken from TBLCONTROLDEF; the update, draft-load, draft-update and draft-delete
    ''' paths use it to find stored copies.
    ''' </summary>
    Private strpkid As String
    Private intretval As Integer
    Private colParam As Collection
    ''' <summary>
    ''' Event variables parsed from the request; FuncSetXMLString writes them back into every reply,
    ''' so values changed through FnChngEntColValues, such as the task name or modified status,
    ''' reach the screen.
    ''' </summary>
    Private ColnEntVar() As Collection
    ''' <summary>
    ''' Screen data parsed from the current request by FnAssgnEvToStr; some paths replace it with a
    ''' stored copy before the reply is built from it.
    ''' </summary>
    Private dsobj As New DataSet
    Private retval() As String
    Private tranmode1, tranmode2 As Boolean
    ''' <summary>
    ''' Shared three-element results (indexes 0 to 2): slot 0 holds the status, '-1' for success,
    ''' '0' for failure or a code passed through from a called method, and slot 1 the reply XML. As
    ''' fields, StrRet and StrLclRet keep their values from one call to the next on the same
    ''' instance.
    ''' </summary>
    Private StrRet() As String = New String(2) {}
    Private StrLclRet() As String = New String(2) {}
    ''' <summary>
    ''' In FnSetToDB and FnDeleteFrmDB this is True while a transaction is open, and their Finally
    ''' blocks roll back when it is still set; FnCallFrmUIEvent uses it instead to mean its
    ''' connection is still open.
    ''' </summary>
    Private TxnFlag As Boolean = False
    Private StrOprBrID As String
    Private strDispFlds As String
    ''' <summary>
    ''' Message XML that FuncAppendMessage extends; the public methods do not reset it, so messages
    ''' added during an earlier call on the same instance stay in it.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim objBL As New BL_CollDetl
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objDAL As New DAL_CollatDet
    Dim objthedll As New StrManip
    ''' <summary>
    ''' Connection and transaction manager; create, begin, commit, rollback and close are all keyed
    ''' by strUnqID.
    ''' </summary>
    Dim objDATxn As New DAComCon
    Dim objDraft As New DAL_Draft
    Private objXMLMsg As New clsXMLMessage
    Private objDALBS As New clsWELNONO
    Private objSeqGen As New DAComCon_SeqCreator
    Private objBSGen As New WELNONOGEN.clsWELNONOGEN
    Private objBConfg As New CBS_Config
    Private objuna As New TTUnAuthorized
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objtll As New StrManip
    Private objsys As New clsWELNONO
    Private dsnew As New DataSet
    Private strlnkid As String
    Private ds As New DataSet
    Private dsun As New DataSet
    Private str1() As String
    Private strauth() As String
    Private dsmod As New DataSet
    Private dt As New DataTable
    Private retstr As String
    Private dssel As New DataSet
    Private strsel() As String
    Private strhis() As String
    Private dshis As DataSet
    Private brid As String
    Private acctid As String
    Private prdid As String
    Private strdrft() As String
    Private dsdrft As New DataSet
    Private dsdrftest As New DataSet
    Private dsTmp As New DataSet
    Private retvalhis() As String
    Private retvalun() As String
    Private retvaldr() As String
    Private strretval As String
    Private app As String
    Private sedit As String
    Private inthist As Integer
    Private collid As String
    Private i As Integer
    Private strchkapp() As String
    Private dscollatdetl As New DataSet
    Private str As String
    Private dscollatdoc As New DataSet
    Private strdoc As String
    Private strunauth As String
    Private dsdoc As New DataSet
    Private dtdoc As DataTable
    Private strdet As String
    Private dstest As New DataSet
    Private strun As String
    Private dsmodun As New DataSet
    Private j As Integer
    Private drflds As DataRow
    Private dsOM As New DataSet
    Private ds1 As New DataSet
    Private strapp As String
    Private strtest() As String
    Private dsapp As New DataSet
    Private msgid As String
    Private intcnt As Integer
    Private dschkapp As New DataSet
    Private dr As DataRow
    Private dstemp As New DataSet
    ''' <summary>
    ''' Event header parsed from the request; its row 0 supplies user, menu, screen, operation tag,
    ''' event time, branch, browser language and business date.
    ''' </summary>
    Private dscoln As New DataSet
    Private ctrlname As String
    Private Ret() As String = New String(2) {}
#End Region

#Region "Properties"
    ''' <summary>
    ''' _ParentMnuId and _ParentXML let FnSetToDB queue a parent screen's pending copy together with
    ''' this one; the schema and caption are handed to objBL and objDAL before validation and
    ''' writes.
    ''' </summary>
    Private _ScrXmlCaption As String
    Private _ScrXmlSchema As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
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
#End Region

    ''' <summary>
    ''' Loads the record for display according to the operation tag: 'N' and 'M' validate and then
    ''' return the pending copy or the authorised record, 'U' returns the pending copy by primary
    ''' key, 'V' the view fetch, 'H' history and 'G' a saved draft. Each branch copies the request's
    ''' business date into TBLCONTROL and builds the reply through FuncSetXMLString with ColnEntVar,
    ''' so event-variable changes made along the way travel back to the screen.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()
        Try
            Dim dsdesc As New DataSet
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            ' strlnkid keeps HDU_PK_ID for the history branch, the only place that passes it on.
            strlnkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            objDATxn.FuncCreateConnection(strUnqID, strConn)
            ' No transaction is begun here; the Finally block only closes the connection,
            ' whichever branch returns.
            TxnFlag = True
            Select Case strOPRTN
                Case "N", "M"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' A validation failure returns status '0' with the validator's slot 1 as the
                    ' error text; the description lookup and record fetch below run only when slot
                    ' 0 is '-1'.
                    StrLclRet = objBL.FnRecValdtn(XMLStr)
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)

                        '---- For Base Date
                        dsobj.Tables("TBLCONTROL").Rows(0)("BusnsDate") = dscoln.Tables(0).Rows(0)("evBusnsDt")
                        '---- For Base Date

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    End If

                    '============ Show Description for BrID, PrdID and AcctID ===================
                    Ret = objDAL.FnGetDescFld(strUnqID, brid, prdid, acctid)
                    If Ret(0) = "-1" Then
                        dsdesc = objthedll.FnXMLToDS(Ret(1))
                        dsdesc.Tables(0).TableName = "LON_tCollatAcctLink"
                        dsdesc.Tables("LON_tCollatAcctLink").Columns("BrName").ColumnName = "DBrID"
                        dsdesc.Tables("LON_tCollatAcctLink").Columns("PrdDesc").ColumnName = "DPrdID"
                        dsdesc.Tables("LON_tCollatAcctLink").Columns("AccountName").ColumnName = "DAcctID"
                    End If

                    dsun = New DataSet

                    '---- Check whether the record is in UnAuth_Dtl
                    StrRet = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                    If StrRet(0) = "6" Then

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", strlang, "MSG"))

                        '-- FOR BASE DATE
                        dsobj.Tables("TBLCONTROL").Rows(0)("BusnsDate") = dscoln.Tables(0).Rows(0)("evBusnsDt")

                        '-- For Show Desc
                        If dsdesc.Tables.Count > 0 Then
                            dsobj.Tables("LON_tCollatAcctLink").Rows(0)("DBrID") = dsdesc.Tables("LON_tCollatAcctLink").Rows(0)("DBrID")
                            dsobj.Tables("LON_tCollatAcctLink").Rows(0)("DPrdID") = dsdesc.Tables("LON_tCollatAcctLink").Rows(0)("DPrdID")
                            dsobj.Tables("LON_tCollatAcctLink").Rows(0)("DAcctID") = dsdesc.Tables("LON_tCollatAcctLink").Rows(0)("DAcctID")

                        End If

                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    ElseIf StrRet(0) <> "0" Then
                        dsun = objthedll.FnXMLToDS(StrRet(1))
                        ' The pending row's first column is the stored screen XML, so ds becomes
                        ' the screen as last submitted. If that screen has no rows, nothing is
                        ' returned inside this block and execution reaches the final Return with
                        ' the status from FnFetchFrmUnAuth.
                        ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0))

                        '---- Assign Task
                        If ds.Tables(0).Rows.Count > 0 Then
                            '---- For Base Date
                            ds.Tables("TBLCONTROL").Rows(0)("BusnsDate") = dscoln.Tables(0).Rows(0)("evBusnsDt")

                            ' Task rows are rebuilt from the stored copy's CollExt, AM, property
                            ' and insurance values, so the controls follow the pending data rather
                            ' than the request.
                            ds = FnAssignTask(ds)
                            ' The pending branch passes 'N' as the first flag to
                            ' FnReturnRecStatusEnt, while the authorised, view and history
                            ' branches pass 'Y'.
                            objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "N", "N")

                            If dsdesc.Tables.Count > 0 Then
                                ds.Tables("LON_tCollatAcctLink").Rows(0)("DBrID") = dsdesc.Tables("LON_tCollatAcctLink").Rows(0)("DBrID")
                                ds.Tables("LON_tCollatAcctLink").Rows(0)("DPrdID") = dsdesc.Tables("LON_tCollatAcctLink").Rows(0)("DPrdID")
                                ds.Tables("LON_tCollatAcctLink").Rows(0)("DAcctID") = dsdesc.Tables("LON_tCollatAcctLink").Rows(0)("DAcctID")
                            End If

                            '---- Modify for Modify 
                            If strOPRTN = "M" Then
                                Dim dsSelCheck As DataSet
                                dsSelCheck = New DataSet
                                ' For modify, the current record's SendToEdit, LstModBy and
                                ' LstModDt are copied into evRecModifiedStatus, evModifiedBy and
                                ' evModifiedDate; if the lookup does not return '-1' those event
                                ' variables keep their request values.
                                StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dsobj.Tables("LON_tCollatAcctLink").Rows(0)("BrID"), dsobj.Tables("LON_tCollatAcctLink").Rows(0)("PrdID"), dsobj.Tables("LON_tCollatAcctLink").Rows(0)("AcctID"))
                                If StrLclRet(0) = "-1" Then
                                    dsSelCheck = objthedll.FnXMLToDS(StrLclRet(1))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsSelCheck.Tables(0).Rows(0)("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsSelCheck.Tables(0).Rows(0)("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsSelCheck.Tables(0).Rows(0)("LstModDt"))
                                End If
                            End If

                            '---- Sell off the form and modify while condition record is in UnAuth
                            StrRet(0) = "-1" 'Record in UnAuth in Modify
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                            Return StrRet

                        End If
                    Else
                        ' Nothing pending: the authorised detail is read, then copies of the
                        ' request's TBLCONTROLDEF and of the freshly built TBLOMTASK are added,
                        ' since a DataTable can belong to only one DataSet.
                        str1 = objDAL.FnFetchColldetl(strUnqID, dsobj.Tables(0).Rows(0).Item("AcctID"), dsobj.Tables(0).Rows(0).Item("BrID"), dsobj.Tables(0).Rows(0).Item("PrdID"))

                        dsmod = New DataSet
                        dsmod = objthedll.FnXMLToDS(str1(1))
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsmod.Tables.Add(dt)
                        dt = New DataTable
                        ' FnAssignTask runs on dsobj, the request, so the task rows reflect the
                        ' request's CollExt, AM, property and insurance values, not those of the
                        ' fetched record.
                        dsobj = FnAssignTask(dsobj)
                        dt = dsobj.Tables("TBLOMTASK").Copy

                        dsmod.Tables.Add(dt)
                        dsmod.Tables("TBLCONTROL").Rows(0)("BusnsDate") = dscoln.Tables(0).Rows(0)("evBusnsDt")
                        objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y", "N")

                        '---- Show Description for BrID, PrdID and AcctID  
                        If dsdesc.Tables.Count > 0 Then
                            ' The fetched link table has no description columns, so they are
                            ' created before the looked-up names are stored; the stored screens in
                            ' the pending branch are written to without adding them.
                            dsmod.Tables("LON_tCollatAcctLink").Columns.Add("DBrID")
                            dsmod.Tables("LON_tCollatAcctLink").Columns.Add("DPrdID")
                            dsmod.Tables("LON_tCollatAcctLink").Columns.Add("DAcctID")
                            dsmod.Tables("LON_tCollatAcctLink").Rows(0)("DBrID") = dsdesc.Tables("LON_tCollatAcctLink").Rows(0)("DBrID")
                            dsmod.Tables("LON_tCollatAcctLink").Rows(0)("DPrdID") = dsdesc.Tables("LON_tCollatAcctLink").Rows(0)("DPrdID")
                            dsmod.Tables("LON_tCollatAcctLink").Rows(0)("DAcctID") = dsdesc.Tables("LON_tCollatAcctLink").Rows(0)("DAcctID")
                        End If

                        '---- Modify for Modify 
                        If strOPRTN = "M" Then
                            Dim dsSelCheck As DataSet
                            dsSelCheck = New DataSet
                            StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dsmod.Tables("LON_tCollatAcctLink").Rows(0)("BrID"), dsmod.Tables("LON_tCollatAcctLink").Rows(0)("PrdID"), dsmod.Tables("LON_tCollatAcctLink").Rows(0)("AcctID"))
                            If StrLclRet(0) = "-1" Then
                                dsSelCheck = objthedll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsSelCheck.Tables(0).Rows(0)("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsSelCheck.Tables(0).Rows(0)("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsSelCheck.Tables(0).Rows(0)("LstModDt"))
                            End If
                        End If

                        '---- Sell off the form and modify while condition record is in Auth
                        StrRet(0) = "-1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsmod, StrErrMsg)
                        Return StrRet
                    End If

                Case "U"
                    ' A key of '-1' is refused with message V017 and status '0', and the request
                    ' data is returned.
                    If strpkid = "-1" Then
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objthedll.FNReadResource("V017", strlang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If

                    dsun = New DataSet
                    ' The key is reread from TBLCONTROLDEF, then dsobj is replaced by the stored
                    ' screen XML in the first column of the pending row, so the reply is that
                    ' stored copy.
                    strpkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    Dim strunauth() As String
                    strunauth = objuna.FnGETUnAuth(strUnqID, strpkid)
                    dsun = objthedll.FnXMLToDS(strunauth(1))
                    dsobj = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0))

                    '-- For Base Date
                    dsobj.Tables("TBLCONTROL").Rows(0)("BusnsDate") = dscoln.Tables(0).Rows(0)("evBusnsDt")
                    objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "N", "N")
                    retstr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = retstr

                    Return StrRet
                Case "V"

                    '-- For View 
                    ds = New DataSet
                    dsun = New DataSet
                    dt = New DataTable

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    ' The view validates XML rebuilt from the event variables and dsobj, not the
                    ' raw request string.
                    StrLclRet = objBL.FnRecValdtn(objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))

                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    objDAL.ScrXmlSchema = _ScrXmlSchema
                    ' On a failed fetch slot 1 of strsel becomes the error text and the request
                    ' data is returned with status '0'.
                    strsel = objDAL.FnViewColldetl(strUnqID, dsobj.Tables(0).Rows(0).Item("AcctID"), dsobj.Tables(0).Rows(0).Item("BrID"), dsobj.Tables(0).Rows(0).Item("PrdID"), strlang)

                    If strsel(0) = "-1" Then
                        dssel = objthedll.FnXMLToDS(strsel(1))
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dssel.Tables.Add(dt)

                        dssel.Tables("TBLCONTROL").Rows(0)("BusnsDate") = dscoln.Tables(0).Rows(0)("evBusnsDt")
                        objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y", "N")


                        '---- Modify for Modify 
                        Dim dsSelCheck As DataSet
                        dsSelCheck = New DataSet
                        ' Same modified-status copy as in the modify branch, run on every
                        ' successful view.
                        StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dssel.Tables("LON_tCollatAcctLink").Rows(0)("BrID"), dssel.Tables("LON_tCollatAcctLink").Rows(0)("PrdID"), dssel.Tables("LON_tCollatAcctLink").Rows(0)("AcctID"))
                        If StrLclRet(0) = "-1" Then
                            dsSelCheck = objthedll.FnXMLToDS(StrLclRet(1))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsSelCheck.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsSelCheck.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsSelCheck.Tables(0).Rows(0)("LstModDt"))
                        End If

                        '============ Show Description for BrID, PrdID and AcctID ===================
                        Ret = objDAL.FnGetDescFld(strUnqID, dssel.Tables("LON_tCollatAcctLink").Rows(0)("BrID"), dssel.Tables("LON_tCollatAcctLink").Rows(0)("PrdID"), dssel.Tables("LON_tCollatAcctLink").Rows(0)("AcctID"))
                        If Ret(0) = "-1" Then
                            dsdesc = objthedll.FnXMLToDS(Ret(1))
                            dsdesc.Tables(0).TableName = "LON_tCollatAcctLink"
                            dsdesc.Tables("LON_tCollatAcctLink").Columns("BrName").ColumnName = "DBrID"
                            dsdesc.Tables("LON_tCollatAcctLink").Columns("PrdDesc").ColumnName = "DPrdID"
                            dsdesc.Tables("LON_tCollatAcctLink").Columns("AccountName").ColumnName = "DAcctID"
                        End If

                        If dsdesc.Tables.Count > 0 Then
                            dssel.Tables("LON_tCollatAcctLink").Columns.Add("DBrID")
                            dssel.Tables("LON_tCollatAcctLink").Columns.Add("DPrdID")
                            dssel.Tables("LON_tCollatAcctLink").Columns.Add("DAcctID")
                            dssel.Tables("LON_tCollatAcctLink").Rows(0)("DBrID") = dsdesc.Tables("LON_tCollatAcctLink").Rows(0)("DBrID")
                            dssel.Tables("LON_tCollatAcctLink").Rows(0)("DPrdID") = dsdesc.Tables("LON_tCollatAcctLink").Rows(0)("DPrdID")
                            dssel.Tables("LON_tCollatAcctLink").Rows(0)("DAcctID") = dsdesc.Tables("LON_tCollatAcctLink").Rows(0)("DAcctID")
                        End If


                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssel, StrErrMsg)
                        StrRet(0) = "-1"
                        Return StrRet
                    Else
                        StrErrMsg = strsel(1)
                        StrRet(0) = "0"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If

                Case "H"
                    dshis = New DataSet
                    dt = New DataTable
                    ' brid, prdid and acctid are refreshed from the request's link table;
                    ' FnGetHist also receives strlnkid, and its slot 1 is parsed without checking
                    ' slot 0.
                    brid = dsobj.Tables("LON_tCollatAcctLink").Rows(0)("BrID")
                    acctid = dsobj.Tables("LON_tCollatAcctLink").Rows(0)("AcctID")
                    prdid = dsobj.Tables("LON_tCollatAcctLink").Rows(0)("PrdID")

                    strhis = objDAL.FnGetHist(strUnqID, strlnkid, brid, acctid, prdid)

                    dshis = objthedll.FnXMLToDS(strhis(1))
                    dt = dsobj.Tables("TBLCONTROLDEF").Copy
                    dshis.Tables.Add(dt)

                    '-- For Base Date
                    dshis.Tables("TBLCONTROL").Rows(0)("BusnsDate") = dscoln.Tables(0).Rows(0)("evBusnsDt")
                    objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y", "N")


                    '---- Modify for Modify 
                    Dim dsSelCheck As DataSet
                    dsSelCheck = New DataSet
                    StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dshis.Tables("LON_tCollatAcctLink").Rows(0)("BrID"), dshis.Tables("LON_tCollatAcctLink").Rows(0)("PrdID"), dshis.Tables("LON_tCollatAcctLink").Rows(0)("AcctID"))
                    If StrLclRet(0) = "-1" Then
                        dsSelCheck = objthedll.FnXMLToDS(StrLclRet(1))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsSelCheck.Tables(0).Rows(0)("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsSelCheck.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsSelCheck.Tables(0).Rows(0)("LstModDt"))

                    End If

                    '============ Show Description for BrID, PrdID and AcctID ===================
                    Ret = objDAL.FnGetDescFld(strUnqID, dshis.Tables("LON_tCollatAcctLink").Rows(0)("BrID"), dshis.Tables("LON_tCollatAcctLink").Rows(0)("PrdID"), dshis.Tables("LON_tCollatAcctLink").Rows(0)("AcctID"))

                    If Ret(0) = "-1" Then
                        dsdesc = objthedll.FnXMLToDS(Ret(1))
                        dsdesc.Tables(0).TableName = "LON_tCollatAcctLink"
                        dsdesc.Tables("LON_tCollatAcctLink").Columns("BrName").ColumnName = "DBrID"
                        dsdesc.Tables("LON_tCollatAcctLink").Columns("PrdDesc").ColumnName = "DPrdID"
                        dsdesc.Tables("LON_tCollatAcctLink").Columns("AccountName").ColumnName = "DAcctID"
                    End If

                    If dsdesc.Tables.Count > 0 Then
                        dshis.Tables("LON_tCollatAcctLink").Columns.Add("DBrID")
                        dshis.Tables("LON_tCollatAcctLink").Columns.Add("DPrdID")
                        dshis.Tables("LON_tCollatAcctLink").Columns.Add("DAcctID")
                        dshis.Tables("LON_tCollatAcctLink").Rows(0)("DBrID") = dsdesc.Tables("LON_tCollatAcctLink").Rows(0)("DBrID")
                        dshis.Tables("LON_tCollatAcctLink").Rows(0)("DPrdID") = dsdesc.Tables("LON_tCollatAcctLink").Rows(0)("DPrdID")
                        dshis.Tables("LON_tCollatAcctLink").Rows(0)("DAcctID") = dsdesc.Tables("LON_tCollatAcctLink").Rows(0)("DAcctID")
                    End If


                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dshis, StrErrMsg)
                    StrRet(0) = "-1"
                    Return StrRet

                Case "G"
                    dsdrft = New DataSet
                    dsdrftest = New DataSet

                    ' The stored draft row's first column is the saved screen XML. Its HDU_PK_ID
                    ' is overwritten with the requested key, so a later 'GC' or 'GF' save from
                    ' this screen, both of which read HDU_PK_ID, reaches the same draft.
                    strpkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strdrft = objDraft.FnGetDraft(strUnqID, strpkid)

                    dsdrft = objthedll.FnXMLToDS(strdrft(1))
                    dsdrftest = objthedll.FnXMLToDS(dsdrft.Tables(0).Rows(0).Item(0))

                    dsdrftest.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strpkid

                    '-- For Base Date
                    dsdrftest.Tables("TBLCONTROL").Rows(0)("BusnsDate") = dscoln.Tables(0).Rows(0)("evBusnsDt")

                    dsdrftest = FnAssignTask(dsdrftest)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdrftest, StrErrMsg)
                    StrRet(0) = "-1"

            End Select
            ' Reached by the draft branch and by a pending lookup whose stored screen had no rows;
            ' any other tag returns whatever StrRet held from an earlier call.
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Closing in Finally releases the connection opened for strUnqID on every return path
            ' and when an exception is rethrown.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Writes changes according to the operation tag: 'NC', 'MC' and 'GC' save the collateral grid,
    ''' authorising it at once when no approval step applies and otherwise queueing a pending copy;
    ''' 'A' approves a pending copy, 'R' rejects it, 'NF' and 'GF' insert or update a draft.
    ''' AllowOverride is passed through to FnUPDCollatDetl. The grid-save branch returns StrLclRet;
    ''' all other tags return StrRet.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Try
            ' strretval stays '-1' until any write step fails, and then decides commit or rollback
            ' in the grid-save and reject branches.
            strretval = "-1"
            Dim StrCreg As String
            Dim strFullXml As String
            Dim dsCollDoc As DataSet
            Dim drchk As DataRow
            Dim dschknew As DataSet
            Dim approvaldschk As DataSet
            StrRet(0) = "-1"

            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)

            objDATxn.FuncCreateConnection(strUnqID, strConn)

            '-- FOR OPERATIONS OTHER THAN VIEW, GRID AND HISTORY
            Select Case strOPRTN
                Case "NC", "MC", "GC"
                    app = "N"
                    sedit = "Y"
                    inthist = 0
                    ds = New DataSet
                    ' ds is rebuilt from StringXml; the collateral grid arrives as XML in the
                    ' TBLCONTROL column ColtDetGrd_GrdXml, and an empty grid skips straight to the
                    ' '0' reply after this If.
                    ds = objthedll.FnXMLToDS(StringXml)
                    str = ds.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml")

                    If str <> "" Then
                        dscollatdetl = New DataSet
                        dscollatdetl = objthedll.FnXMLToDS(str)
                        dt = New DataTable
                        ' The grid's first table is copied and renamed ITEMDET; copying is needed
                        ' because a table cannot be added to a second DataSet.
                        dt = dscollatdetl.Tables(0).Copy()
                        dt.TableName = "ITEMDET"
                        dscollatdetl = New DataSet
                        dscollatdetl.Tables.Add(dt)

                        '----------------------KYC---------------------

                        strdoc = ds.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml")
                        dsdoc = New DataSet
                        dsdoc = objthedll.FnXMLToDS(strdoc)
                        dsdoc.DataSetName = "DETAIL"
                        strdoc = ""

                        For i = 0 To dsdoc.Tables(0).Rows.Count - 1
                            strdoc = strdoc + dsdoc.Tables(0).Rows(i).Item("HdnColtDocuments")
                            strdoc = Replace(strdoc, "</NewDataSet>", "")
                            strdoc = Replace(strdoc, "<NewDataSet>", "")
                        Next

                        strdoc = "<NewDataSet>" + strdoc + "</NewDataSet>"
                        dscollatdoc = objthedll.FnXMLToDS(strdoc)

                        '-- Added for Chinese Tag
                        strdoc = objthedll.FnXMLInEltFrmt(dscollatdoc)
                        dscollatdoc = objthedll.FnXMLToDS(strdoc)

                        dtdoc = dscollatdoc.Tables(0).Copy()
                        dtdoc.TableName = "ITEMDET"
                        dscollatdoc = New DataSet
                        dscollatdoc.Tables.Add(dtdoc)
                        '-----------------KYC----------------------------------

                        strchkapp = objuna.FnChkApprv(strUnqID, strMnuID)
                        ' Everything from here up to the commit or rollback runs in one
                        ' read-committed transaction; TxnFlag lets Finally roll it back if an
                        ' exception escapes.
                        objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.CmtRead)
                        TxnFlag = True
                        ' Amount columns are converted with CDbl so they hold numeric values; an
                        ' empty or non-numeric value makes CDbl throw, which ends the call and
                        ' rolls the transaction back through Finally.
                        For i = 0 To dscollatdetl.Tables("ITEMDET").Rows.Count - 1
                            dscollatdetl.Tables("ITEMDET").Rows(i).Item("SecWorth") = CDbl(dscollatdetl.Tables("ITEMDET").Rows(i).Item("SecWorth"))
                            dscollatdetl.Tables("ITEMDET").Rows(i).Item("Margin") = CDbl(dscollatdetl.Tables("ITEMDET").Rows(i).Item("Margin"))
                            dscollatdetl.Tables("ITEMDET").Rows(i).Item("Value_per_Unit") = CDbl(dscollatdetl.Tables("ITEMDET").Rows(i).Item("Value_per_Unit"))
                            dscollatdetl.Tables("ITEMDET").Rows(i).Item("PledgeToBank") = CDbl(dscollatdetl.Tables("ITEMDET").Rows(i).Item("PledgeToBank"))

                            dscollatdetl.Tables("ITEMDET").Rows(i).Item("PledgeToOthIns") = CDbl(dscollatdetl.Tables("ITEMDET").Rows(i).Item("PledgeToOthIns"))
                            dscollatdetl.Tables("ITEMDET").Rows(i).Item("InsurAmt") = CDbl(dscollatdetl.Tables("ITEMDET").Rows(i).Item("InsurAmt"))
                            dscollatdetl.Tables("ITEMDET").Rows(i).Item("InsurPremAmt") = CDbl(dscollatdetl.Tables("ITEMDET").Rows(i).Item("InsurPremAmt"))
                            dscollatdetl.Tables("ITEMDET").Rows(i).Item("Income") = CDbl(dscollatdetl.Tables("ITEMDET").Rows(i).Item("Income"))

                            dscollatdetl.Tables("ITEMDET").Rows(i).Item("FaceValue") = CDbl(dscollatdetl.Tables("ITEMDET").Rows(i).Item("FaceValue"))
                            dscollatdetl.Tables("ITEMDET").Rows(i).Item("SurrenderValue") = CDbl(dscollatdetl.Tables("ITEMDET").Rows(i).Item("SurrenderValue"))
                            dscollatdetl.Tables("ITEMDET").Rows(i).Item("ArticleValue") = CDbl(dscollatdetl.Tables("ITEMDET").Rows(i).Item("ArticleValue"))
                            dscollatdetl.Tables("ITEMDET").Rows(i).Item("TotValue") = CDbl(dscollatdetl.Tables("ITEMDET").Rows(i).Item("TotValue"))
                            dscollatdetl.Tables("ITEMDET").Rows(i).Item("ValueOfStock") = CDbl(dscollatdetl.Tables("ITEMDET").Rows(i).Item("ValueOfStock"))

                            dscollatdetl.Tables("ITEMDET").Rows(i).Item("SalesTrnOver") = CDbl(dscollatdetl.Tables("ITEMDET").Rows(i).Item("SalesTrnOver"))

                            ' A row needs a new collateral id when Coll_ID is 'NEW' or a single
                            ' space, or CollExt is 'N'. A sequence value is drawn for each such
                            ' row, but it is written only for the seven listed types; rows of any
                            ' other type keep their Coll_ID.
                            If dscollatdetl.Tables("ITEMDET").Rows(i).Item("Coll_ID") = "NEW" Or dscollatdetl.Tables("ITEMDET").Rows(i).Item("Coll_ID") = " " Or dscollatdetl.Tables("ITEMDET").Rows(i).Item("CollExt") = "N" Then
                                collid = FuncGenColl_ID(strUnqID, "COLT")


                                ' Each listed type writes the id to the detail row and to every
                                ' row of the combined document table, so after the loop those
                                ' document rows hold the id of the last new collateral.
                                Select Case (UCase(dscollatdetl.Tables("ITEMDET").Rows(i).Item("CollType")))
                                    Case "AM"
                                        dscollatdetl.Tables("ITEMDET").Rows(i).Item("Coll_ID") = collid
                                        For intcnt = 0 To dscollatdoc.Tables("ITEMDET").Rows.Count - 1
                                            dscollatdoc.Tables("ITEMDET").Rows(intcnt).Item("Coll_ID_LON_tCollatDocuments") = collid
                                        Next
                                    Case "PROP"
                                        dscollatdetl.Tables("ITEMDET").Rows(i).Item("Coll_ID") = collid
                                        For intcnt = 0 To dscollatdoc.Tables("ITEMDET").Rows.Count - 1
                                            dscollatdoc.Tables("ITEMDET").Rows(intcnt).Item("Coll_ID_LON_tCollatDocuments") = collid
                                        Next
                                    Case "PS"
                                        dscollatdetl.Tables("ITEMDET").Rows(i).Item("Coll_ID") = collid
                                        For intcnt = 0 To dscollatdoc.Tables("ITEMDET").Rows.Count - 1
                                            dscollatdoc.Tables("ITEMDET").Rows(intcnt).Item("Coll_ID_LON_tCollatDocuments") = collid
                                        Next
                                    Case "CA"
                                        dscollatdetl.Tables("ITEMDET").Rows(i).Item("Coll_ID") = collid
                                        For intcnt = 0 To dscollatdoc.Tables("ITEMDET").Rows.Count - 1
                                            dscollatdoc.Tables("ITEMDET").Rows(intcnt).Item("Coll_ID_LON_tCollatDocuments") = collid
                                        Next
                                    Case "STK"
                                        dscollatdetl.Tables("ITEMDET").Rows(i).Item("Coll_ID") = collid
                                        For intcnt = 0 To dscollatdoc.Tables("ITEMDET").Rows.Count - 1
                                            dscollatdoc.Tables("ITEMDET").Rows(intcnt).Item("Coll_ID_LON_tCollatDocuments") = collid
                                        Next
                                    Case "FURN"
                                        dscollatdetl.Tables("ITEMDET").Rows(i).Item("Coll_ID") = collid
                                        For intcnt = 0 To dscollatdoc.Tables("ITEMDET").Rows.Count - 1
                                            dscollatdoc.Tables("ITEMDET").Rows(intcnt).Item("Coll_ID_LON_tCollatDocuments") = collid
                                        Next
                                    Case "NA"
                                        dscollatdetl.Tables("ITEMDET").Rows(i).Item("Coll_ID") = collid
                                        For intcnt = 0 To dscollatdoc.Tables("ITEMDET").Rows.Count - 1
                                            dscollatdoc.Tables("ITEMDET").Rows(intcnt).Item("Coll_ID_LON_tCollatDocuments") = collid
                                        Next
                                End Select
                            End If

                        Next

                        dsCollDoc = New DataSet
                        'Sequence order for display
                        Dim g As Integer = 1
                        For i = 0 To dscollatdetl.Tables("ITEMDET").Rows.Count - 1
                            g = 1
                            StrCreg = dscollatdetl.Tables("ITEMDET").Rows(i).Item("HdnColtDocuments")
                            dsCollDoc = objthedll.FnXMLToDS(StrCreg)
                            Dim dcolslink As DataColumnCollection
                            dcolslink = dsCollDoc.Tables("ITEMDET").Columns
                            ' Documents without SeqNo get the column filled with a single space,
                            ' which the next loop turns into '0'.
                            If Not dsCollDoc.Tables("ITEMDET").Columns.Contains("SeqNo") Then
                                Dim dcolnew As DataColumnCollection
                                dcolnew = dcolslink
                                dcolnew.Add("SeqNo", Type.GetType("System.String"))
                                dcolnew = Nothing
                                For j = 0 To dsCollDoc.Tables("ITEMDET").Rows.Count - 1
                                    dsCollDoc.Tables("ITEMDET").Rows(j).Item("SeqNo") = " "
                                Next

                            End If

                            For intcnt = 0 To dsCollDoc.Tables("ITEMDET").Rows.Count - 1


                                '---- Used in Collateral Document 
                                dsCollDoc.Tables("ITEMDET").Rows(intcnt).Item("Coll_ID_LON_tCollatDocuments") = dscollatdetl.Tables("ITEMDET").Rows(i).Item("COll_ID")


                                ' A blank SeqNo becomes '0', and g tracks the largest SeqNo,
                                ' starting from 1; a non-numeric SeqNo makes CDbl throw.
                                If dsCollDoc.Tables("ITEMDET").Rows(intcnt).Item("SeqNo") = " " Then
                                    dsCollDoc.Tables("ITEMDET").Rows(intcnt).Item("SeqNo") = "0"
                                End If

                                If g < CDbl(dsCollDoc.Tables("ITEMDET").Rows(intcnt).Item("SeqNo")) Then
                                    g = CInt(dsCollDoc.Tables("ITEMDET").Rows(intcnt).Item("SeqNo"))
                                End If


                            Next

                            ' Example: SeqNo '2', ' ', '1' become '2', '0', '1' and g is 2, so
                            ' only the '0' row is renumbered, to 3. If every value is ' ', '0' or
                            ' '1', g stays 1 and all rows are numbered 1, 2, 3 in row order,
                            ' replacing any existing values.
                            If g = 1 Then
                                For j = 0 To dsCollDoc.Tables("ITEMDET").Rows.Count - 1
                                    dsCollDoc.Tables("ITEMDET").Rows(j).Item("SeqNo") = j + 1
                                    g = j + 1
                                Next

                            Else
                                For j = 0 To dsCollDoc.Tables("ITEMDET").Rows.Count - 1
                                    If g > 1 And dsCollDoc.Tables("ITEMDET").Rows(j).Item("SeqNo") = "0" Then
                                        dsCollDoc.Tables("ITEMDET").Rows(j).Item("SeqNo") = g + 1
                                        g = g + 1
                                    End If
                                Next
                            End If
                            ' The renumbered documents go back into the detail row in attribute
                            ' form.
                            StrCreg = objthedll.FnXMLInAttrFrmt(dsCollDoc)
                            dscollatdetl.Tables("ITEMDET").Rows(i).Item("HdnColtDocuments") = StrCreg
                        Next

                        ' The combined document XML is rebuilt from the renumbered rows, while str
                        ' keeps the detail grid with HdnColtDocuments still in it; strunauth holds
                        ' that copy for the pending-store paths.
                        strdoc = ""
                        For i = 0 To dscollatdetl.Tables("ITEMDET").Rows.Count - 1
                            strdoc = strdoc + dscollatdetl.Tables("ITEMDET").Rows(i).Item("HdnColtDocuments")
                        Next
                        strdoc = Replace(strdoc, "<NewDataSet>", "")
                        strdoc = Replace(strdoc, "</NewDataSet>", "")
                        strdoc = "<NewDataSet>" + strdoc + "</NewDataSet>"
                        dscollatdoc = objthedll.FnXMLToDS(strdoc)
                        strdoc = objthedll.FnXMLInAttrFrmt(dscollatdoc)
                        str = objthedll.FnDSToXML(dscollatdetl)
                        strunauth = str

                        ' approvaldschk gets one column per document column on the first pass, and
                        ' its first rows mirror the combined document rows; each detail row's
                        ' HdnColtDocuments is replaced by its serialized form, and strFullXml
                        ' receives the resulting detail grid. If either DataSet has no tables,
                        ' strFullXml stays Nothing.
                        dschknew = New DataSet
                        dschknew = objthedll.FnXMLToDS(str)
                        '-----------------KYC------------------------------------------

                        dsdoc = New DataSet
                        dsdoc = objthedll.FnXMLToDS(strdoc)
                        approvaldschk = New DataSet
                        approvaldschk.Tables.Add("ITEMDET")
                        drchk = approvaldschk.Tables("ITEMDET").NewRow
                        approvaldschk.Tables("ITEMDET").Rows.Add(drchk)

                        If dschknew.Tables.Count > 0 Then

                            If dsdoc.Tables.Count > 0 Then
                                For i = 0 To dschknew.Tables(0).Rows.Count - 1

                                    For intcnt = 0 To dsdoc.Tables("ITEMDET").Rows.Count - 1
                                        '------New Value Assign To Getrow------
                                        For j = 0 To dsdoc.Tables(0).Columns.Count - 1
                                            If intcnt = 0 And i = 0 Then
                                                approvaldschk.Tables("ITEMDET").Columns.Add(dsdoc.Tables(0).Columns(j).ColumnName)
                                            End If
                                            If intcnt > 0 And j = 0 Then
                                                drchk = approvaldschk.Tables("ITEMDET").NewRow
                                                approvaldschk.Tables("ITEMDET").Rows.Add(drchk)
                                            End If
                                            If i <= dsdoc.Tables(0).Rows.Count - 1 Then
                                                approvaldschk.Tables("ITEMDET").Rows(intcnt).Item(j) = dsdoc.Tables(0).Rows(intcnt).Item(j)
                                            Else
                                                dsnew = New DataSet
                                            End If

                                        Next
                                    Next
                                    ' The attribute form is used while i is below the number of
                                    ' document rows, and FnDSToXML for later detail rows.
                                    If i <= dsdoc.Tables(0).Rows.Count - 1 Then
                                        StrCreg = objthedll.FnXMLInAttrFrmt(approvaldschk)
                                    Else
                                        StrCreg = objthedll.FnDSToXML(approvaldschk)
                                    End If

                                    dschknew.Tables(0).Rows(i).Item("HdnColtDocuments") = StrCreg
                                Next
                                strFullXml = objthedll.FnXMLInAttrFrmt(dschknew)
                            End If
                        End If
                        ' strFullXml becomes a full screen XML holding that grid, used by the
                        ' pending-update branch below; the screen itself then gets back the plain
                        ' detail grid str and the combined documents strdoc.
                        ds.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml") = strFullXml

                        'converting to normal dataset structure

                        strFullXml = objthedll.FnDSToXML(ds)
                        ds.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml") = ""
                        ds.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml") = str

                        ds.Tables("TBLCONTROL").Rows(0)("CollatDoc_GrdXml") = ""
                        ds.Tables("TBLCONTROL").Rows(0)("CollatDoc_GrdXml") = strdoc


                        strXML = objthedll.FnDSToXML(ds)

                        '-- For Function Check Security
                        XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                        objBL.ScrXmlSchema = _ScrXmlSchema
                        objBL.ScrXmlCaption = _ScrXmlCaption

                        StrLclRet = objBL.FnRecValdtn(XMLStr)
                        ' On validation failure only the message is set; the transaction is still
                        ' open with TxnFlag True, so Finally rolls it back.
                        If StrLclRet(0) = "-1" Then
                            ds = New DataSet
                            ds = objthedll.FnXMLToDS((strXML))
                            dsnew = New DataSet
                            dsnew = ds.Copy
                            ' The stored record drops the HdnColtDocuments column from the detail
                            ' grid; the documents travel separately in CollatDoc_GrdXml.
                            strdet = dsnew.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml")
                            dstest = objthedll.FnXMLToDS(strdet)
                            strdet = objthedll.FnXMLInEltFrmt(dstest)
                            dstest = objthedll.FnXMLToDS(strdet)
                            dstest.Tables(0).Columns.Remove("HdnColtDocuments")
                            strdet = objthedll.FnXMLInAttrFrmt(dstest)
                            dsnew.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml") = strdet
                            strXML = objthedll.FnDSToXML(dsnew)

                            ' No approval step: the record is written as authorised with app 'Y',
                            ' sedit 'N' and inthist 1, plus automatic approval stamps.
                            If strchkapp(0) = "0" Then

                                sedit = "N"
                                app = "Y"
                                inthist = 1

                                dsobj = objthedll.FnXMLToDS(strXML)

                                strXML = dsobj.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml")
                                dsnew = objthedll.FnXMLToDS(strXML)


                                '------------------Append New Column To DataSet-----------
                                FnAssignToDS(dsnew, "LSTAPPRVDDT", strLogDt)
                                FnAssignToDS(dsnew, "LSTAPPRVDBY", "AUTO")
                                FnAssignToDS(dsnew, "LSTMODBY", "AUTO")
                                FnAssignToDS(dsnew, "LSTMODDT", strLogDt)

                                dsobj.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml") = objthedll.FnDSToXML(dsnew)
                                strXML = objthedll.FnDSToXML(dsobj)
                                ' FnConfirm reads app, sedit and inthist from the fields just set,
                                ' so they must be assigned before the call.
                                StrLclRet = FnConfirm(strXML, AllowOverride)

                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                Else
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strlang, "MSG"))
                                End If

                            Else

                                ' Approval needed: the pending store is checked for this key. '0'
                                ' means nothing is pending yet, so the record is written
                                ' unauthorised and a new pending copy queued; any other value
                                ' means a copy exists, so only new rows are written and the copy
                                ' is replaced.
                                retval = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                                If retval(0) = "0" Then
                                    sedit = "Y"
                                    app = "N"
                                    inthist = 0
                                    StrLclRet = FnConfirm(strXML, AllowOverride)
                                    If StrLclRet(0) <> "-1" Then
                                        strretval = "0"

                                    End If

                                    ' The pending copy marks each detail row and each of its
                                    ' documents with CollExt 'Y' and GrdRecStatus 'U', and blanks
                                    ' the separate document grid, the documents staying inside
                                    ' each row's HdnColtDocuments.
                                    dsnew = objthedll.FnXMLToDS(strXML)
                                    dsnew.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml") = strunauth
                                    dsun = New DataSet
                                    Dim dsunnew As New DataSet
                                    Dim acctname As String
                                    Dim strAcRecpt As String
                                    ' acctname is the display text for the parent's entry; this
                                    ' screen's entry uses strDispFlds, which FnAssgnEvToStr also
                                    ' took from DAcctID.
                                    acctname = dsobj.Tables("LON_tCollatAcctLink").Rows(0)("DAcctID")
                                    dsun = objthedll.FnXMLToDS(strunauth)
                                    For i = 0 To dsun.Tables(0).Rows.Count - 1
                                        dsun.Tables(0).Rows(i).Item("CollExt") = "Y"
                                        dsun.Tables(0).Rows(i).Item("GrdRecStatus") = "U"
                                        strAcRecpt = dsun.Tables(0).Rows(i).Item("HdnColtDocuments")
                                        dsunnew = objthedll.FnXMLToDS(strAcRecpt)
                                        For j = 0 To dsunnew.Tables(0).Rows.Count - 1
                                            dsunnew.Tables(0).Rows(j).Item("GrdRecStatus") = "U"
                                        Next
                                        strAcRecpt = objthedll.FnXMLInAttrFrmt(dsunnew)
                                        dsun.Tables(0).Rows(i).Item("HdnColtDocuments") = strAcRecpt
                                    Next

                                    strun = objthedll.FnXMLInAttrFrmt(dsun)
                                    dsnew.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml") = strun
                                    dsnew.Tables("TBLCONTROL").Rows(0)("CollatDoc_GrdXml") = ""
                                    strXML = objthedll.FnDSToXML(dsnew)

                                    ' With a parent menu set: if the parent has no pending entry
                                    ' ('0'), _ParentXML is queued first and this screen's copy
                                    ' only when that insert returns '-1'; if the parent already
                                    ' has an entry, only this screen's copy is queued. Any failed
                                    ' insert sets strretval to '0'.
                                    If Not _ParentMnuId = "" Then
                                        StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID)

                                        If StrLclRet(0) = "0" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID, acctname, strUsrID, strLogDate, _ParentXML)
                                            If StrLclRet(0) = "-1" Then
                                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, strXML)
                                                If StrLclRet(0) <> "-1" Then
                                                    strretval = "0"
                                                End If
                                            Else
                                                strretval = "0"
                                            End If

                                        Else
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, strXML)
                                            If StrLclRet(0) <> "-1" Then
                                                strretval = "0"
                                            End If
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, strXML)
                                        If StrLclRet(0) <> "-1" Then
                                            strretval = "0"
                                        End If
                                    End If

                                Else
                                    ' A pending copy already exists. ds becomes the full screen
                                    ' built into strFullXml earlier, and dsnew's grid the detail
                                    ' copy with its documents.
                                    ds = objthedll.FnXMLToDS(strFullXml)
                                    dsun = objthedll.FnXMLToDS(strunauth)
                                    strun = objthedll.FnXMLInAttrFrmt(dsun)
                                    dsnew.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml") = strun

                                    strdoc = dsnew.Tables("TBLCONTROL").Rows(0)("CollatDoc_GrdXml")
                                    dsdoc = New DataSet
                                    Dim dsdoctest As New DataSet
                                    Dim strdoctest As String
                                    dsdoc = objthedll.FnXMLToDS(strdoc)

                                    strdoctest = objthedll.FnXMLInEltFrmt(dsdoc)
                                    dsdoc = objthedll.FnXMLToDS(strdoctest)
                                    dt = dsdoc.Tables("ITEMDET").Copy
                                    dt.TableName = "ITEMDET"
                                    dsdoc = New DataSet
                                    dsdoc.Tables.Add(dt)
                                    dsdoc.DataSetName = "DETAIL"
                                    dsdoctest.Tables.Add("ITEMDET")
                                    str = ""
                                    ' Only document rows with GrdRecStatus 'NI' are kept: each is
                                    ' copied into the single row of dsdoctest, serialized and the
                                    ' row cleared. Statuses 'NI', 'U', 'NI' give two fragments,
                                    ' joined under one NewDataSet wrapper in str.
                                    For i = 0 To dsdoc.Tables("ITEMDET").Rows.Count - 1
                                        For j = 0 To dsdoc.Tables("ITEMDET").Columns.Count - 1
                                            If i = 0 Then
                                                dsdoctest.Tables("ITEMDET").Columns.Add(dsdoc.Tables("ITEMDET").Columns(j).ColumnName)
                                            End If
                                            If dsdoc.Tables("ITEMDET").Rows(i).Item("GrdRecStatus") = "NI" Then
                                                If dsdoctest.Tables("ITEMDET").Rows.Count < 1 Then
                                                    drflds = dsdoctest.Tables("ITEMDET").NewRow
                                                    dsdoctest.Tables("ITEMDET").Rows.Add(drflds)
                                                End If

                                                dsdoctest.Tables("ITEMDET").Rows(0).Item(j) = dsdoc.Tables("ITEMDET").Rows(i).Item(j)

                                            End If
                                        Next
                                        If dsdoctest.Tables("ITEMDET").Rows.Count > 0 Then
                                            str = str + objthedll.FnXMLInAttrFrmt(dsdoctest)
                                            dsdoctest.Tables("ITEMDET").Rows.Clear()
                                        End If
                                    Next
                                    str = Replace(str, "<NewDataSet>", "")
                                    str = Replace(str, "</NewDataSet>", "")
                                    str = "<NewDataSet>" + str + "</NewDataSet>"
                                    strXML = objthedll.FnDSToXML(dsnew)

                                    StringXml = dsnew.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml")
                                    dsmod = New DataSet
                                    dsmod = objthedll.FnXMLToDS(StringXml)
                                    dt = dsmod.Tables("ITEMDET").Copy
                                    dt.TableName = "ITEMDET"
                                    dsmod = New DataSet
                                    dsmod.Tables.Add(dt)
                                    dsmod.DataSetName = "DETAIL"
                                    dsmodun = New DataSet
                                    dsmodun.Tables.Add("ITEMDET")
                                    strdet = ""

                                    ' The same 'NI' filter builds strdet from the detail grid, so
                                    ' FnUPDCollatDetl below receives only the new rows of both
                                    ' grids.
                                    For i = 0 To dsmod.Tables("ITEMDET").Rows.Count - 1
                                        For j = 0 To dsmod.Tables("ITEMDET").Columns.Count - 1
                                            If i = 0 Then
                                                dsmodun.Tables("ITEMDET").Columns.Add(dsmod.Tables("ITEMDET").Columns(j).ColumnName)
                                            End If
                                            If dsmod.Tables("ITEMDET").Rows(i).Item("GrdRecStatus") = "NI" Then
                                                If dsmodun.Tables("ITEMDET").Rows.Count < 1 Then
                                                    drflds = dsmodun.Tables("ITEMDET").NewRow
                                                    dsmodun.Tables("ITEMDET").Rows.Add(drflds)
                                                End If
                                                dsmodun.Tables("ITEMDET").Rows(0).Item(j) = dsmod.Tables("ITEMDET").Rows(i).Item(j)
                                            End If
                                        Next
                                        If dsmodun.Tables("ITEMDET").Rows.Count > 0 Then
                                            strdet = strdet + objthedll.FnXMLInAttrFrmt(dsmodun)
                                            dsmodun.Tables("ITEMDET").Rows.Clear()
                                        End If
                                    Next
                                    strdet = Replace(strdet, "<NewDataSet>", "")
                                    strdet = Replace(strdet, "</NewDataSet>", "")
                                    strdet = "<NewDataSet>" + strdet + "</NewDataSet>"


                                    dsnew.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml") = strdet
                                    dsnew.Tables("TBLCONTROL").Rows(0)("CollatDoc_GrdXml") = str
                                    objDAL.ScrXmlSchema = _ScrXmlSchema
                                    strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, StrErrMsg)

                                    ' Flags for a non-authorised write, the same as in the first
                                    ' pending path.
                                    sedit = "Y"
                                    app = "N"
                                    inthist = 0

                                    StrLclRet = objDAL.FnUPDCollatDetl(strUnqID, strScrID, strXML, strLogDt, strUsrID, app, sedit, inthist, AllowOverride, strMnuID, strOPRTN, strlang)
                                    If StrLclRet(0) <> "-1" Then
                                        strretval = "0"
                                    End If
                                    strXML = ds.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml")

                                    '-------------------------------------------------------------------
                                    dsun = objthedll.FnXMLToDS(strunauth)

                                    For i = 0 To dsun.Tables(0).Rows.Count - 1
                                        dsun.Tables(0).Rows(i).Item("CollExt") = "Y"
                                        dsun.Tables(0).Rows(i).Item("GrdRecStatus") = "U"
                                        strdoctest = dsun.Tables(0).Rows(i).Item("HdnColtDocuments")
                                        dsdoctest = objthedll.FnXMLToDS(strdoctest)
                                        For j = 0 To dsdoctest.Tables(0).Rows.Count - 1
                                            dsdoctest.Tables(0).Rows(j).Item("GrdRecStatus") = "U"
                                        Next
                                        strdoctest = objthedll.FnXMLInAttrFrmt(dsdoctest)
                                        dsun.Tables(0).Rows(i).Item("HdnColtDocuments") = strdoctest
                                    Next
                                    strun = objthedll.FnXMLInAttrFrmt(dsun)
                                    ds.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml") = strun
                                    ds.Tables("TBLCONTROL").Rows(0)("CollatDoc_GrdXml") = ""
                                    strXML = objthedll.FnDSToXML(ds)


                                    StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strXML, strUsrID, strLogDate)

                                    If StrLclRet(0) <> "-1" Then
                                        strretval = "0"
                                    End If
                                End If
                            End If

                            'added For deleting draft
                            If strOPRTN = "GC" Then
                                StrLclRet = objDraft.FnDeleteDraft(strUnqID, strpkid)
                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "ERROR", objthedll.FNReadResource("P027", strlang, "MSG"))

                                End If

                            End If

                            ' Commit only if every write kept strretval at '-1': 'NC' reports
                            ' P006, 'MC' P001 and 'GC' no success message. On failure both status
                            ' slots are set to '0'.
                            If strretval = "-1" Then
                                objDATxn.FuncCommitTransaction(strUnqID)
                                TxnFlag = False
                                If strOPRTN = "NC" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strlang, "MSG"))
                                ElseIf strOPRTN = "MC" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang, "MSG"))
                                End If

                                StrRet(0) = "-1"
                            Else
                                objDATxn.FuncRollbackTransaction(strUnqID)
                                TxnFlag = False
                                StrRet(0) = "0"
                                StrLclRet(0) = "0"
                            End If

                        Else

                            StrErrMsg = StrLclRet(1)

                        End If

                        ' Reply for a grid save: status from StrLclRet and data from ds.
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        Return StrLclRet

                    End If

                    ' Reached when the grid XML is empty: status '0' and nothing is written.
                    StrLclRet(0) = "0"
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    Return StrLclRet

                '---- For Appprove
                Case "A"
                    ' Approve: for code '1' the pending row is written as authorised with app 'Y',
                    ' sedit 'N' and inthist 1, then removed from the pending store, both inside
                    ' one transaction.
                    dsOM = New DataSet
                    ds = New DataSet

                    '=== Set the Flags
                    sedit = "N"
                    inthist = 1
                    app = "Y"
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.CmtRead)
                    TxnFlag = True
                    ' A "1" means the pending copy can be approved, and slot 1 holds its row. The
                    ' first column of that row is the stored screen XML. The codes "2" to "5" map
                    ' to the messages P014, P007, V040 and P008 with status "0", and nothing is
                    ' written for them.
                    strchkapp = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrID, strUsrID, strLogDate)
                    If strchkapp(0) = "1" Then
                        dsOM = objthedll.FnXMLToDS(strchkapp(1))
                        ds1 = objthedll.FnXMLToDS(dsOM.Tables(0).Rows(0).Item(0))
                        dschkapp = New DataSet
                        dschkapp.Tables.Add("Approve")
                        dr = dschkapp.Tables("Approve").NewRow
                        dschkapp.Tables("Approve").Rows.Add(dr)
                        ' Columns after the first in the pending row are added to dschkapp and, as
                        ' defaulted columns, to the detail grid, so each detail row carries those
                        ' values into the write.
                        For intcnt = 1 To dsOM.Tables(0).Columns.Count - 1
                            FnAssignToDS(dschkapp, dsOM.Tables(0).Columns(intcnt).ToString(), dsOM.Tables(0).Rows(0).Item(intcnt))
                        Next
                        strdet = ds1.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml")
                        dstemp = objthedll.FnXMLToDS(strdet)
                        strdet = objthedll.FnXMLInEltFrmt(dstemp)
                        dstemp = objthedll.FnXMLToDS(strdet)

                        dstemp.Tables(0).TableName = "ITEMDET"
                        For intcnt = 1 To dsOM.Tables(0).Columns.Count - 1
                            FnAssignToDS(dstemp, dsOM.Tables(0).Columns(intcnt).ToString(), dsOM.Tables(0).Rows(0).Item(intcnt))
                        Next
                        '============ KYC -----

                        strdet = objthedll.FnXMLInAttrFrmt(dstemp)
                        ds1.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml") = strdet

                        ' The document grid is rebuilt from the detail rows' HdnColtDocuments, as
                        ' in the save path, so the write receives both grids.
                        strdoc = ds1.Tables("TBLCONTROL").Rows(0)("ColtDetGrd_GrdXml")
                        dsdoc = New DataSet
                        dsdoc = objthedll.FnXMLToDS(strdoc)
                        dsdoc.DataSetName = "DETAIL"
                        strdoc = ""

                        For i = 0 To dsdoc.Tables(0).Rows.Count - 1
                            strdoc = strdoc + dsdoc.Tables(0).Rows(i).Item("HdnColtDocuments")
                            strdoc = Replace(strdoc, "</NewDataSet>", "")
                            strdoc = Replace(strdoc, "<NewDataSet>", "")
                        Next

                        strdoc = "<NewDataSet>" + strdoc + "</NewDataSet>"
                        ds1.Tables("TBLCONTROL").Rows(0)("CollatDoc_GrdXml") = strdoc
                        '===========KYC---


                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        StringXml = objthedll.FnDSToXML(ds1)

                        dsnew = New DataSet
                        dsnew = objthedll.FnXMLToDS(StringXml)

                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, StrErrMsg)

                        StrLclRet = objDAL.FnUPDCollatDetl(strUnqID, strScrID, strXML, strLogDt, strUsrID, app, sedit, inthist, AllowOverride, strMnuID, strOPRTN, strlang)
                        retvalun = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                        ' The write and the pending delete must both return '-1' for message P003
                        ' and a commit; otherwise E001 is used, the transaction rolls back and
                        ' status becomes '0'.
                        If StrLclRet(0) = "-1" And retvalun(0) = "-1" Then
                            msgid = "P003"

                        Else
                            msgid = "E001"
                        End If
                        If (StrLclRet(0) = "-1" And retvalun(0) = "-1") Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "0"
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
                    ' For codes '2' to '5' nothing is committed while TxnFlag stays True, so the
                    ' open transaction is rolled back in Finally.
                    If strchkapp(0) <> "1" Then StrRet(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, msgid, "PROCESS", objthedll.FNReadResource(msgid, strlang, "MSG"))
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                Case "NF"
                    ds = New DataSet

                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.CmtRead)
                    TxnFlag = True

                    ' A new draft stores StringXml, the full request screen with the business
                    ' date, under the record key and display text; P005 on success and P026 on
                    ' failure, with commit or rollback to match.
                    StrRet = objDraft.FnInsertDraft(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, StringXml, strUsrID, strLogDate)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"))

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
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If

                Case "GF"
                    ds = New DataSet

                    ' Updates the draft found by HDU_PK_ID, passing the event time as the modify
                    ' time.
                    strpkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.CmtRead)
                    TxnFlag = True

                    StrRet = objDraft.FnUpdateDraft(strUnqID, strpkid, strDispFlds, StringXml, strUsrID, strLogDt)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"))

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
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If

                ' Reject: the pending entry is rejected and the record written with sedit 'R' and
                ' app 'N'; either step failing sets strretval to '0', giving E001 and a rollback,
                ' otherwise P004 and a commit.
                Case "R"
                    inthist = 0
                    sedit = "R"
                    app = "N"
                    strConn = objBConfg.GetCnStr
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.CmtRead)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                    If StrLclRet(0) <> "-1" Then
                        strretval = "0"
                    End If

                    dsnew = New DataSet
                    dsnew = objthedll.FnXMLToDS(StringXml)

                    objDAL.ScrXmlSchema = _ScrXmlSchema
                    strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, StrErrMsg)

                    StrLclRet = objDAL.FnUPDCollatDetl(strUnqID, strScrID, strXML, strLogDt, strUsrID, app, sedit, inthist, AllowOverride, strMnuID, strOPRTN, strlang)
                    If StrLclRet(0) <> "-1" Then
                        strretval = "0"
                    End If

                    If strretval = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strlang, "MSG"))

                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False

                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang, "MSG"))

                        StrLclRet(1) = StrErrMsg
                        StrLclRet(0) = "0"
                        StrRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If

            End Select
            ' Common reply for the approve, draft and reject branches and for unknown tags: data
            ' from dsobj and status from StrRet(0), still '-1' unless a branch set '0'.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' A transaction left open by an exception or by a branch that never committed is
            ' rolled back before the connection closes.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes for tag 'D': pending entries for the key first, then the collateral data, inside one
    ''' transaction committed only when slot 0 ends as '-1'. Other tags do nothing and return '-1'.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String) As String()
        Try
            StrRet(0) = "-1"

            FnAssgnEvToStr(strXmlMsg, ColnEntVar, dsobj)

            objDATxn.FuncCreateConnection(strUnqID, strConn)

            ' Local brid, prdid and acctid hide the fields of the same name and are read from
            ' StringXml, the parsed request.
            Dim acctid, prdid, brid As Object
            Dim ds As DataSet
            ds = New DataSet
            ds = objthedll.FnXMLToDS(StringXml)

            brid = ds.Tables("LON_tCollatAcctLink").Rows(0)("BrID")
            prdid = ds.Tables("LON_tCollatAcctLink").Rows(0)("PrdID")
            acctid = ds.Tables("LON_tCollatAcctLink").Rows(0)("AcctID")

            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

            Select Case strOPRTN
                Case "D"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    '-- For Function Check Security

                    StrLclRet = objBL.FnRecValdtn(strXML)


                    '-- Modified to include procedure for delete
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.CmtRead)
                        TxnFlag = True

                        StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objDAL.FnDelcollatdetl(strUnqID, strMnuID, strXML, strOPRTN, brid, prdid, acctid, strlang)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"))
                                StrLclRet(1) = StrErrMsg

                            Else
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else

                        ' When validation fails the delete can still go ahead if FncollatseditChk
                        ' returns '-1'; otherwise message V099 is added and nothing is deleted.
                        StrLclRet(0) = objDAL.FncollatseditChk(strUnqID, brid, prdid, acctid)

                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.CmtRead)
                            TxnFlag = True
                            StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)

                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objDAL.FnDelcollatdetl(strUnqID, strMnuID, strXML, strOPRTN, brid, prdid, acctid, strlang)
                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"))
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objthedll.FNReadResource("V099", strlang, "MSG"))
                        End If
                    End If

                    ' Slot 0 of StrLclRet decides commit or rollback; the message is the one added
                    ' above or the data layer's error text.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
            End Select
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles screen events by control name: TXTColl_ID with an id loads that collateral,
    ''' btnHidden reapplies the task rules, TXTSecCode fills type and margin from a security code,
    ''' and other controls reach the shared ending that sets the business date and task rows.
    ''' Declared without a return type, it returns the string array as Object.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        Try
            Dim secdetll As DataSet
            Dim dtcol As DataColumnCollection
            ' Here TxnFlag means the connection is open, so Finally closes it only in that case.
            TxnFlag = False

            '==================Assign Values================
            ds = New DataSet
            Dim objData As New DataSet
            FnAssgnEvToStr(xmlstr, ColnEntVar, dsobj)
            ' The request is parsed twice, with the schema into ds and ColnEntVar and once more
            ' for the event header in dscoln; FnAssgnEvToStr above has also filled dsobj.
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(xmlstr, dscoln, objData, StrErrMsg)

            '=================Fetch Secode  if exists in Lon_tCollatDetl =================
            If (ctrlname = "TXTColl_ID" And ds.Tables("LON_tCollatDetl").Rows(0)("Coll_ID") <> "") Then

                brid = ds.Tables("LON_tCollatAcctLink").Rows(0)("BrID")
                prdid = ds.Tables("LON_tCollatAcctLink").Rows(0)("PrdID")
                acctid = ds.Tables("LON_tCollatAcctLink").Rows(0)("AcctID")

                ' strUnqID is rebuilt from user, menu and event time before the connection opens,
                ' the same value FnAssgnEvToStr computes.
                strUnqID = dscoln.Tables(0).Rows(0).Item("evUsrId") + dscoln.Tables(0).Rows(0).Item("evMnuId") + Replace(dscoln.Tables(0).Rows(0).Item("evDateTime"), " ", "")
                strConn = objBConfg.GetCnStr
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                TxnFlag = True

                objDAL.ScrXmlCaption = _ScrXmlCaption
                objDAL.ScrXmlSchema = _ScrXmlSchema
                StrLclRet = objDAL.FnFetchSECdetl(strUnqID, ds.Tables("LON_tCollatDetl").Rows(0).Item("COll_ID"))

                ' On lookup failure the request data is returned with status '0'; the connection
                ' is closed here and TxnFlag cleared so Finally does not close it again.
                If StrLclRet(0) <> "-1" Then
                    StrRet(0) = "0"
                    StrErrMsg = StrLclRet(1)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    objDATxn.FuncCloseConnection(strUnqID)
                    TxnFlag = False
                    Return StrRet
                End If

                ' ds is replaced by the lookup result, which has no account link table, so one is
                ' created with an empty row; being new it has no columns, and the checks below add
                ' BrID, PrdID and AcctID before the request's keys are stored.
                ds = objthedll.FnXMLToDS(StrLclRet(1))


                ds.Tables.Add("LON_tCollatAcctLink")
                dr = ds.Tables("LON_tCollatAcctLink").NewRow
                ds.Tables("LON_tCollatAcctLink").Rows.Add(dr)


                dtcol = ds.Tables("LON_tCollatAcctLink").Columns

                If Not ds.Tables("LON_tCollatAcctLink").Columns.Contains("BrID") Then
                    Dim dcolnew As DataColumnCollection
                    dcolnew = dtcol
                    dcolnew.Add("BrID", Type.GetType("System.String"))
                    dcolnew = Nothing
                End If
                If Not ds.Tables("LON_tCollatAcctLink").Columns.Contains("PrdID") Then
                    Dim dcolnew As DataColumnCollection
                    dcolnew = dtcol
                    dcolnew.Add("PrdID", Type.GetType("System.String"))
                    dcolnew = Nothing
                End If
                If Not ds.Tables("LON_tCollatAcctLink").Columns.Contains("AcctID") Then
                    Dim dcolnew As DataColumnCollection
                    dcolnew = dtcol
                    dcolnew.Add("AcctID", Type.GetType("System.String"))
                    dcolnew = Nothing
                End If

                ds.Tables("LON_tCollatAcctLink").Rows(0)("BrID") = brid
                ds.Tables("LON_tCollatAcctLink").Rows(0)("PrdID") = prdid
                ds.Tables("LON_tCollatAcctLink").Rows(0)("AcctID") = acctid

                ' TBLOMTASK and TBLCONTROL are copied from the request, then CollatDoc_GrdXml,
                ' CollExt and BusnsDate are taken from the lookup's CollatDoc table.
                dt = New DataTable
                dt = dsobj.Tables("TBLOMTASK").Copy
                ds.Tables.Add(dt)

                dt = New DataTable
                dt = dsobj.Tables("TBLCONTROL").Copy
                ds.Tables.Add(dt)

                ds.Tables("TBLCONTROL").Rows(0)("CollatDoc_GrdXml") = ds.Tables("CollatDoc").Rows(0)("CollatDoc_GrdXml")
                ds.Tables("TBLCONTROL").Rows(0)("CollExt") = ds.Tables("CollatDoc").Rows(0)("CollExt")
                ' This business date is overwritten with the request's date after FnTaskCollType
                ' runs.
                ds.Tables("TBLCONTROL").Rows(0)("BusnsDate") = ds.Tables("CollatDoc").Rows(0)("BusnsDate")

                StrRet(0) = "-1"
                ' Only the task name is set on this path; FnAssignTask is not run, so no task rows
                ' are added.
                Call FnTaskCollType(ds)


                '-- For Base Date
                ds.Tables("TBLCONTROL").Rows(0)("BusnsDate") = dscoln.Tables(0).Rows(0)("evBusnsDt")

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                Return StrRet
            ElseIf ctrlname = "btnHidden" Then
                StrRet(0) = "-1"
                ds = FnAssignTask(ds)

                '-- For Base Date
                ds.Tables("TBLCONTROL").Rows(0)("BusnsDate") = dscoln.Tables(0).Rows(0)("evBusnsDt")

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                Return StrRet

            ElseIf (ctrlname = "TXTSecCode") Then
                '----------------------TXTSEC CODE -----------------------

                strUnqID = dscoln.Tables(0).Rows(0).Item("evUsrId") + dscoln.Tables(0).Rows(0).Item("evMnuId") + Replace(dscoln.Tables(0).Rows(0).Item("evDateTime"), " ", "")
                strConn = objBConfg.GetCnStr
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                TxnFlag = True

                objBL.ScrXmlCaption = _ScrXmlCaption
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' The validator's slot 1 carries the security details; its second table, renamed
                ' TypeMargin, gives secType for CollType and Margin for MarginHdn, and the code
                ' then falls through to the shared ending.
                StrLclRet = objBL.FnRecValdtn(xmlstr)

                If StrLclRet(0) = "-1" Then
                    secdetll = New DataSet
                    secdetll = objthedll.FnXMLToDS(StrLclRet(1))
                    ' If the result has no tables the connection stays open and Finally closes it.
                    If secdetll.Tables.Count <> 0 Then
                        secdetll.DataSetName = "SECURITIES"
                        secdetll.Tables(1).TableName = "TypeMargin"
                        ds.Tables("LON_tCollatDetl").Rows(0)("CollType") = secdetll.Tables("TypeMargin").Rows(0)("secType")
                        ds.Tables("TBLCONTROL").Rows(0)("MarginHdn") = secdetll.Tables("TypeMargin").Rows(0)("Margin")
                        objDATxn.FuncCloseConnection(strUnqID)
                        TxnFlag = False
                    End If
                Else
                    StrRet(0) = "0"
                    StrErrMsg = StrLclRet(1)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    Return StrRet
                End If

            End If

            ' Shared ending for TXTSecCode, for TXTColl_ID with an empty id and for any other
            ' control name.
            StrRet(0) = "-1"

            '-- For Base Date
            ds.Tables("TBLCONTROL").Rows(0)("BusnsDate") = dscoln.Tables(0).Rows(0)("evBusnsDt")

            ds = FnAssignTask(ds)
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return StrRet


        Catch
            Throw
        Finally
            If TxnFlag Then
                objDATxn.FuncCloseConnection(strUnqID)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Writes one control's display rule into TBLOMTASK: CTLID plus ENABLE, VISIBLE, READONLY,
    ''' ROWHIDE, CLEARCTL and FOCUSTOCTRL. With IsNewDataRow a row is appended; without it the last
    ''' existing row is overwritten. An omitted flag (vbNullChar) or focus target is stored as an
    ''' empty string.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = vbNullChar, Optional ByVal yRnVisible As Char = vbNullChar, Optional ByVal yRnReadOnly As Char = vbNullChar, Optional ByVal yRnRowHide As Char = vbNullChar, Optional ByVal yRnClearCtl As Char = vbNullChar, Optional ByVal FocusToCtlID As String = vbNullString, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim iTaskCount As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim drTaskRow As DataRow
            If IsNewDataRow Then
                ' Example: with 3 rows iTaskCount goes from 2 to 3, the count 3 is not above 3, so
                ' a fourth row is added at index 3. With IsNewDataRow False on an empty table the
                ' index is -1 and Rows(-1) throws.
                iTaskCount += 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= iTaskCount Then
                    drTaskRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drTaskRow)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(iTaskCount).Item("CTLID") = CtlID
            If yRnEnable <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(iTaskCount).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(iTaskCount).Item("ENABLE") = ""
            End If
            If yRnVisible <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(iTaskCount).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(iTaskCount).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(iTaskCount).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(iTaskCount).Item("READONLY") = ""
            End If
            If yRnRowHide <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(iTaskCount).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(iTaskCount).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(iTaskCount).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(iTaskCount).Item("CLEARCTL") = ""
            End If
            If FocusToCtlID <> vbNullString Then
                dsTask.Tables("TBLOMTASK").Rows(iTaskCount).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(iTaskCount).Item("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prepares a blank screen: sets the business date, puts the event branch into BrID and
    ''' OprBrID, hides the insurance controls unless the tag is 'V', and sets the task name from
    ''' CollType. FnAssgnEvToStr is not called, so strOPRTN is the only shared field refreshed here.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String) As String()
        Try
            ds = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, dscoln, dsOM, StrErrMsg)

            strOPRTN = dscoln.Tables(0).Rows(0).Item("evOprtnTag")


            '-- For Base Date
            ds.Tables("TBLCONTROL").Rows(0)("BusnsDate") = dscoln.Tables(0).Rows(0)("evBusnsDt")

            ds.Tables("LON_tCollatAcctLink").Rows(0)("BrID") = dscoln.Tables(0).Rows(0)("evBrId")
            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = dscoln.Tables(0).Rows(0)("evBrId")
            If strOPRTN <> "V" Then
                ' FnInsurTaskHide appends eight rows to TBLOMTASK, so the parsed screen must
                ' contain that table.
                FnInsurTaskHide(ds)
            End If
            Call FnTaskCollType(ds)


            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list items as XML for strPurpose. The local ColnEntVar, an empty Collection, hides
    ''' the field and is what the lookup receives.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim ColnEntVar As New Collection

        Dim collbrset As New Collection

        Try

            ds = New DataSet

            objXMLMsg.FuncGetXMLString(strxml, dscoln, ds, StrErrMsg)
            strUsrID = dscoln.Tables(0).Rows(0).Item("evUsrId")
            ' strScrID takes the menu id here, so strUnqID has the same user, menu and time form
            ' as in FnAssgnEvToStr.
            strScrID = dscoln.Tables(0).Rows(0).Item("evMnuId")
            strunqdt = dscoln.Tables(0).Rows(0).Item("evDateTime")
            strunqdt = strunqdt.Replace(" ", "")
            strUnqID = strUsrID + strScrID + strunqdt


            ds = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColnEntVar, collbrset)

            Return objthedll.FnDSToXML(ds)

        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "Seq_Creator"

    ''' <summary>
    ''' Builds a new id for strPurpose, which FnSetToDB passes as 'COLT': GetNextValue returns a
    ''' style in column Value, and SetNextValue turns that style into the id read from its first
    ''' row's Value. If the first result has no table or no rows, the function returns Nothing.
    ''' </summary>
    Public Function FuncGenColl_ID(ByVal strunqid As String, ByVal strPurpose As String) As String

        Try
            Dim ds As DataSet = New DataSet()
            Dim ds1 As DataSet = New DataSet()
            Dim strStyle As String

            ds = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose))

            If ds.Tables.Count > 0 Then
                If Not ds.Tables(0).Rows.Count <= 0 Then
                    strStyle = ds.Tables(0).Rows(0).Item("Value")
                    ds1 = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strunqid, strStyle, strPurpose))
                    FuncGenColl_ID = ds1.Tables(0).Rows(0).Item("Value")
                End If
            End If


        Catch ex As Exception
            Throw
        Finally

        End Try


    End Function

#End Region

#Region "Confirm"
    ''' <summary>
    ''' Writes the screen through FnUPDCollatDetl with the shared app, sedit and inthist flags, so
    ''' callers must set them first. The XML is reparsed and rebuilt with the current event
    ''' variables, and the data layer's array is returned in the shared StrLclRet.
    ''' </summary>
    Public Function FnConfirm(ByVal strxml As String, ByVal AllowOverride As String) As String()
        Dim strChk As String = "-1"

        dsnew = New DataSet
        dsnew = objthedll.FnXMLToDS(strxml)
        objDAL.ScrXmlSchema = _ScrXmlSchema
        strxml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, StrErrMsg)

        StrLclRet = objDAL.FnUPDCollatDetl(strUnqID, strScrID, strxml, strLogDt, strUsrID, app, sedit, inthist, AllowOverride, strMnuID, strOPRTN, strlang)

        Return StrLclRet

    End Function

    ''' <summary>
    ''' Sets evTASKNAME from CollType without regard to case: 'prop' gives TSK_PROP, 'CA' gives
    ''' TSK_CONSART, and 'NA' or any unlisted type gives TSK_ShowALL. A DBNull type leaves the task
    ''' name unchanged.
    ''' </summary>
    Private Function FnTaskCollType(ByVal ds As DataSet)
        If Not IsDBNull(ds.Tables("LON_tCollatDetl").Rows(0)("CollType")) Then
            Select Case (UCase(ds.Tables("LON_tCollatDetl").Rows(0)("CollType")))
                Case "PROP"
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_PROP")
                Case "AM"
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_AM")
                Case "PS"
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_PS")
                Case "CA"
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_CONSART")
                Case "FURN"
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_FURN")
                Case "STK"
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_STK")
                Case Else
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_ShowALL")

            End Select
        End If
    End Function
#End Region

#Region "   Private Functions"
    ''' <summary>
    ''' Parses the request and fills the shared fields later steps read: user, screen, operation,
    ''' menu, event times, connection string and key, primary key, language, branch and display
    ''' text. It must run before any objDATxn call, since strUnqID and strConn come from here.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Dim primarydsval As DataSet
        Try
            DS = New DataSet
            primarydsval = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXML, dscoln, primarydsval, StrErrMsg)
            strUsrID = dscoln.Tables(0).Rows(0).Item("evUsrId")
            strScrID = dscoln.Tables(0).Rows(0).Item("evScrId")
            strOPRTN = dscoln.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dscoln.Tables(0).Rows(0).Item("evMnuId")
            strLogDt = dscoln.Tables(0).Rows(0).Item("evDateTime")
            strunqdt = dscoln.Tables(0).Rows(0).Item("evDateTime")
            strunqdt = Replace(strunqdt, " ", "")
            strLogDate = dscoln.Tables(0).Rows(0).Item("evDateTime")

            ' strTblName is the name of the third parsed table, so a request with fewer than three
            ' tables makes this line throw.
            strTblName = DS.Tables(2).TableName

            ' Key names and values are joined with '|'; values '01', 'PL' and '123' give
            ' strScrMVal '01|PL|123'. The first parsed table must have BrID, PrdID and AcctID
            ' columns.
            strKyFlds = DS.Tables(0).Columns("BrID").ColumnName + "|" + DS.Tables(0).Columns("PrdID").ColumnName + "|" + DS.Tables(0).Columns("AcctID").ColumnName
            strScrMVal = DS.Tables(0).Rows(0).Item("BrID") + "|" + DS.Tables(0).Rows(0).Item("PrdID") + "|" + DS.Tables(0).Rows(0).Item("AcctID")

            '---- FOR HISTRY PURPOSE
            brid = DS.Tables(0).Rows(0).Item("BrID")
            prdid = DS.Tables(0).Rows(0).Item("PrdID")
            acctid = DS.Tables(0).Rows(0).Item("AcctID")

            DS.Tables("TBLCONTROL").Rows(0)("BusnsDate") = dscoln.Tables(0).Rows(0).Item("evBusnsDt")

            ' StringXml captures the request after the business date is set, so drafts and later
            ' rereads carry that date.
            StringXml = objthedll.FnDSToXML(DS)

            strConn = objBConfg.GetCnStr
            ' Example: user 'U1', menu 'M7' and event time '10 20' give strUnqID 'U1M71020'.
            strUnqID = strUsrID + strMnuID + strunqdt

            strpkid = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strlang = dscoln.Tables(0).Rows(0).Item("evUsrBrwLang")
            StrOprBrID = dscoln.Tables(0).Rows(0).Item("evBrId")
            strDispFlds = DS.Tables(0).Rows(0).Item("DAcctID")

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Replaces, or with Uppend appends to, the INNERTEXT of each event variable whose NAME
    ''' matches. Collection items cannot be reassigned, so the value is removed and re-added under
    ''' the same key; 'AB' appended with 'C' becomes 'ABC'.
    ''' </summary>
    Private Function FnChangeColValues(ByVal ItemName As String, ByVal ItemValue As String, Optional ByVal Uppend As Boolean = False)
        Try

            Dim pCount As Integer
            Dim pNode As Object
            For pCount = 0 To UBound(ColnEntVar)
                If ColnEntVar(pCount).Item("NAME") = ItemName Then
                    pNode = ColnEntVar(pCount).Item("INNERTEXT")
                    ColnEntVar(pCount).Remove("INNERTEXT")
                    If Uppend Then
                        ColnEntVar(pCount).Add(pNode + ItemValue, "INNERTEXT")
                    Else
                        ColnEntVar(pCount).Add(ItemValue, "INNERTEXT")
                    End If

                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to the first table with ItmVal as its default, so
    ''' existing rows and rows added later get that value. A name already present in the table makes
    ''' Columns.Add throw.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try

            Dim dcol As DataColumn
            dcol = New DataColumn()
            dcol.ColumnName = ItmName
            dcol.DataType = System.Type.GetType("System.String")
            dcol.DefaultValue = ItmVal.ToString()
            DSet.Tables(0).Columns.Add(dcol)

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Appends eight TBLOMTASK rows that disable, hide and row-hide the insurance controls, without
    ''' clearing their values and with no focus target.
    ''' </summary>
    Private Function FnInsurTaskHide(ByVal ds As DataSet)

        Call FnTaskGroup(ds, "TXTInsurNo", "n", "n", "n", "y", "n", "", True)
        Call FnTaskGroup(ds, "CBOStatus", "n", "n", "n", "y", "n", "", True)
        Call FnTaskGroup(ds, "TTDInsurFrm_TEXT", "n", "n", "n", "y", "n", "", True)
        Call FnTaskGroup(ds, "TTDInsurTo_TEXT", "n", "n", "n", "y", "n", "", True)
        Call FnTaskGroup(ds, "TTCInsurAmt", "n", "n", "n", "y", "n", "", True)
        Call FnTaskGroup(ds, "TTCInsurPremAmt", "n", "n", "n", "y", "n", "", True)
        Call FnTaskGroup(ds, "TXTInsurCoName", "n", "n", "n", "y", "n", "", True)
        Call FnTaskGroup(ds, "MULInsurDesc", "n", "n", "n", "y", "n", "", True)

    End Function

    ''' <summary>
    ''' Appends rows enabling and showing the same eight insurance controls, each with focus sent to
    ''' TXTInsurNo.
    ''' </summary>
    Private Function FnInsurTaskShow(ByVal ds As DataSet)

        '-- "TXTInsurNo", "CBOStatus", "TTDInsurFrm_TEXT", "TTDInsurTo_TEXT", "TTCInsurAmt", "TTCInsurPremAmt", "TXTInsurCoName", "MULInsurDesc" 

        Call FnTaskGroup(ds, "TXTInsurNo", "y", "y", "n", "n", "n", "TXTInsurNo", True)
        Call FnTaskGroup(ds, "CBOStatus", "y", "y", "n", "n", "n", "TXTInsurNo", True)
        Call FnTaskGroup(ds, "TTDInsurFrm_TEXT", "y", "y", "n", "n", "n", "TXTInsurNo", True)
        Call FnTaskGroup(ds, "TTDInsurTo_TEXT", "y", "y", "n", "n", "n", "TXTInsurNo", True)
        Call FnTaskGroup(ds, "TTCInsurAmt", "y", "y", "n", "n", "n", "TXTInsurNo", True)
        Call FnTaskGroup(ds, "TTCInsurPremAmt", "y", "y", "n", "n", "n", "TXTInsurNo", True)
        Call FnTaskGroup(ds, "TXTInsurCoName", "y", "y", "n", "n", "n", "TXTInsurNo", True)
        Call FnTaskGroup(ds, "MULInsurDesc", "y", "y", "n", "n", "n", "TXTInsurNo", True)

    End Function


    ''' <summary>
    ''' Appends task rows for the current data and returns the same DataSet it received, since ByVal
    ''' passes the reference: Coll_ID controls editable when CollExt is 'Y' and read-only otherwise,
    ''' RC book and previous-owner controls from the AM table, income controls from the property
    ''' table, insurance shown or hidden, then the task name. TBLCONTROL, LON_tCollatDetl,
    ''' LON_tCollatAMDetl and LON_tCollatProp each need a row 0.
    ''' </summary>
    Private Function FnAssignTask(ByVal ds As DataSet) As DataSet

        If ds.Tables("TBLCONTROL").Rows(0)("CollExt") = "Y" Then
            Call FnTaskGroup(ds, "TXTColl_ID", "y", "y", "n", "n", "n", "CHKCollExt", True)
            Call FnTaskGroup(ds, "TTFTXTColl_ID", "y", "y", "n", "n", "n", "CHKCollExt", True)
        ElseIf strOPRTN <> "" Then
            Call FnTaskGroup(ds, "TXTColl_ID", "n", "y", "y", "n", "n", "CHKCollExt", True)
            Call FnTaskGroup(ds, "TTFTXTColl_ID", "n", "y", "y", "n", "n", "CHKCollExt", True)
        Else
            Call FnTaskGroup(ds, "TXTColl_ID", "n", "y", "y", "n", "n", "", True)
            Call FnTaskGroup(ds, "TTFTXTColl_ID", "n", "y", "y", "n", "n", "", True)
        End If


        ' The AM and property rules run only with a non-empty operation tag. Example: RtOfRCBook
        ' 'Y' with New_or_Old 'New' enables TXTRCBookNo and hides TTNNoOfPrevOwners, while 'N'
        ' with 'Old' does the reverse. RtOfRCBook values other than 'Y' and 'N' add no rows for
        ' these two controls.
        If strOPRTN <> "" Then
            If ds.Tables("LON_tCollatAMDetl").Rows(0)("RtOfRCBook") = "Y" And ds.Tables("LON_tCollatAMDetl").Rows(0)("New_or_Old") = "Old" Then
                Call FnTaskGroup(ds, "TXTRCBookNo", "y", "y", "n", "n", vbNullChar, "TXTRCBookNo", True)
                Call FnTaskGroup(ds, "TTNNoOfPrevOwners", "y", "y", "n", "n", vbNullChar, "CBONew_or_Old", True)

            ElseIf ds.Tables("LON_tCollatAMDetl").Rows(0)("RtOfRCBook") = "Y" And ds.Tables("LON_tCollatAMDetl").Rows(0)("New_or_Old") <> "Old" Then
                Call FnTaskGroup(ds, "TXTRCBookNo", "y", "y", "n", "n", vbNullChar, "TXTRCBookNo", True)
                Call FnTaskGroup(ds, "TTNNoOfPrevOwners", "n", "n", "y", "y", vbNullChar, "", True)

            ElseIf ds.Tables("LON_tCollatAMDetl").Rows(0)("RtOfRCBook") = "N" And ds.Tables("LON_tCollatAMDetl").Rows(0)("New_or_Old") <> "Old" Then
                Call FnTaskGroup(ds, "TXTRCBookNo", "n", "n", "y", "y", vbNullChar, "", True)
                Call FnTaskGroup(ds, "TTNNoOfPrevOwners", "n", "n", "y", "y", vbNullChar, "", True)

            ElseIf ds.Tables("LON_tCollatAMDetl").Rows(0)("RtOfRCBook") = "N" And ds.Tables("LON_tCollatAMDetl").Rows(0)("New_or_Old") = "Old" Then
                Call FnTaskGroup(ds, "TXTRCBookNo", "n", "n", "y", "y", vbNullChar, "", True)
                Call FnTaskGroup(ds, "TTNNoOfPrevOwners", "y", "y", "n", "n", vbNullChar, "CBONew_or_Old", True)
            End If

            If ds.Tables("LON_tCollatProp").Rows(0)("IncomeEarned") = "Y" Then
                Call FnTaskGroup(ds, "CBOIncomePeriod", "y", "y", "n", "n", vbNullChar, "CBOIncomePeriod", True)
                Call FnTaskGroup(ds, "TTCIncome", "y", "y", "n", "n", vbNullChar, "CBOIncomePeriod", True)
            Else
                Call FnTaskGroup(ds, "CBOIncomePeriod", "n", "n", "y", "y", vbNullChar, "", True)
                Call FnTaskGroup(ds, "TTCIncome", "n", "n", "y", "y", vbNullChar, "", True)
            End If
        End If


        ' InsurReq 'Y' shows the eight insurance controls; any other value hides them.
        If ds.Tables("LON_tCollatDetl").Rows(0)("InsurReq") = "Y" Then
            Call FnInsurTaskShow(ds)
        Else
            Call FnInsurTaskHide(ds)
        End If

        Call FnTaskCollType(ds)

        Return ds

    End Function
#End Region

End Class
