''' <summary>
''' Runs the server side of the loan application registration screen. The public entry points take a
''' screen XML message and unpack it into class fields, mostly through FnAssgnEvToStr. Each one
''' opens a connection keyed by strUnqID and branches on the operation tag held in strOPRTN.
''' FnFetchFrmDB builds the dataset a screen load needs, FnSetToDB writes records, queue entries,
''' drafts and address rows inside one transaction, and FnDeleteFrmDB removes a record together with
''' its queue entries. Results come back as a string array: slot 0 is a status, where "-1" counts as
''' success and leads to a commit, and slot 1 is response XML built by FuncSetXMLString from
''' ColnEntVar, a dataset and StrErrMsg. The result array, the messages, the working datasets and
''' the transaction flag are all fields, so their state carries over between calls on the same
''' instance.
''' </summary>
Public Class OM_LnApplnReg
    ''''Regional declarations
    Private strXML As String
    Private strMode As String
    Private strScrID As String
    Private strUsrID As String
    Private strOPRTN As String
    Private strMnuID As String
    Private strBusnDt As String
    Private strLogDt As String
    Private strLogDate As String
    Private strunqdt As String
    Private strKeyID As String
    ''' <summary>
    ''' The screen dataset, serialized by FnAssgnEvToStr before BusnsDate is written into
    ''' TBLCONTROL. The save paths reparse it and rewrite it with the reserved LANo or with tables
    ''' stripped. They later reuse it as scratch for each address fragment, so once the address
    ''' loops run it no longer holds the screen.
    ''' </summary>
    Private StringXml As String
    Private strKyFlds As String
    Private strScrMVal As String
    Private strTblName As String
    Private strConn As String
    ''' <summary>
    ''' Key passed to every objDATxn call, so the connection, begin, commit, rollback and close of
    ''' one request must all see the same string. FnAssgnEvToStr builds it from the user id, menu id
    ''' and date-time with spaces removed. FnCallFrmUIEvent and FnRtnListItem build it with the
    ''' screen id instead of the menu id.
    ''' </summary>
    Private strUnqID As String
    Private strpkid As String
    Private intretval As Integer
    Private colParam As Collection
    ''' <summary>
    ''' Entity values parsed out of the message by FuncGetXMLString. Each element is a Collection
    ''' read through its "NAME" and "INNERTEXT" keys. Every response is rebuilt from this array by
    ''' FuncSetXMLString, so values changed through FnChngEntColValues show up in the XML that goes
    ''' back.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private dsobj As DataSet = New DataSet
    Private retval() As String
    Private tranmode1 As Boolean
    Private tranmode2 As Boolean
    ''' <summary>
    ''' Shared result array with slots 0 to 2, of which only slot 0 (status) and slot 1 (response
    ''' XML) are used. Because it is a field, it keeps its contents between calls. FnSetToDB also
    ''' overwrites it partway through a case with the address-save result.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrLclRet(2) As String
    ''' <summary>
    ''' Set to True right after each BeginTransaction and back to False after the commit or
    ''' rollback. The Finally blocks roll back while it is still True. That covers exceptions thrown
    ''' mid-transaction and any branch that ends without committing or rolling back.
    ''' </summary>
    Dim TxnFlag As Boolean = False

    Dim i As Integer
    Dim stradd As String
    Dim strlang As String
    Dim StrOprBrID As String
    Dim strDispFlds As String
    ''' <summary>
    ''' Message XML returned with every response. FuncAppendMessage adds coded process, error and
    ''' validation messages to it. Several failure branches instead replace the whole value with the
    ''' message text returned by the validator or the data layer.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private StrSubErrMsg As String
    'Screen Description
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    'Implementing Parent Declarations
    Dim _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    '' Adding Object Instance to respective layer

    Private objAdds As DAL_Address = New DAL_Address
    ''' <summary>
    ''' Refreshes the entity status values through FnReturnRecStatusEnt after each load. List items
    ''' are fetched through ObjWELNONO instead.
    ''' </summary>
    Dim objsys As WELNONO.DAL_WELNONO.clsWELNONO = New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objBL As WELNONO.BL_Loans.BL_LnApplnReg = New WELNONO.BL_Loans.BL_LnApplnReg
    Dim objDAL As WELNONO.DAL_Loans.DAL_LnApplnReg = New WELNONO.DAL_Loans.DAL_LnApplnReg
    Dim objthedll As WELNONOFRW.FRW.TTDeveloper.StrManip = New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Holds the connection and transaction for each strUnqID key: create, begin, commit, rollback
    ''' and close.
    ''' </summary>
    Dim objDATxn As TTDataAccess.FRW.TTDataAccess.DAComCon = New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objDraft As WELNONOFRW.FRW.TTDraft.DAL_Draft = New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage = New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objDALBS As WELNONO.DAL_WELNONO.clsWELNONO = New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Sequence source for the application number. FuncGenLAno only reads the next value;
    ''' FuncSetLAno also calls SetNextValue with it.
    ''' </summary>
    Dim objSeqGen As WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator = New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objBSGen As WELNONO.WELNONOGEN.clsWELNONOGEN = New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As WELNONOFRW.FRW.CBS_Config.CBS_Config = New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Unauthorized-queue operations used throughout: approval check, fetch, insert, update,
    ''' approve, reject and delete.
    ''' </summary>
    Dim objuna As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized = New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim ObjWELNONO As WELNONO.DAL_WELNONO.clsWELNONO = New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As WELNONO.WELNONOGEN.clsWELNONOGEN = New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objadd As DAL_Address = New DAL_Address


    Dim objtll As WELNONOFRW.FRW.TTDeveloper.StrManip = New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim strCusID As String
    Dim strhispkid As String
    Dim ds As New DataSet
    Dim dsun As New DataSet
    Dim str As String
    Dim str1() As String
    Dim dsmod As New DataSet
    Dim dsmod2 As New DataSet
    Dim dt As New DataTable
    Dim dr As DataRow
    Dim dsadd As New DataSet
    Dim strauth() As String
    Dim dstest As DataSet = New DataSet
    Dim retstr As String
    Dim dssel As New DataSet
    Dim strsel() As String
    Dim strhis() As String
    Dim dshis As New DataSet
    Dim strdrft() As String
    Dim dsdrft As New DataSet
    Dim dsTmp As DataSet = New DataSet
    Dim retvalhis() As String
    Dim retvalun() As String
    Dim retvaldr() As String
    Dim strretval As String
    Dim app, sedit As String
    Dim inthist As Integer
    Dim lano As String
    Dim dradd As DataRow
    Dim count As Integer
    Dim straddxml As String
    Dim j As Integer
    Dim dsnew As New DataSet
    Dim resbol() As String
    Dim strsdxml As String
    Dim strchkapp() As String
    Dim dsOM As New DataSet
    Dim ds1 As New DataSet
    Dim strapp As String
    Dim strtest() As String
    Dim dsapp As New DataSet
    Dim msgid As String
    Dim intcnt As Integer
    Dim StrMsgParam As String
    ''' <summary>
    ''' Event-value dataset. FnAssgnEvToStr and FnInitPage fill it, and the fetch paths read
    ''' evBusnsDt from its first table. FnCallFrmUIEvent and FnRtnListItem declare a local variable
    ''' of the same name that hides this field.
    ''' </summary>
    Dim dscoln As New DataSet


#Region " Public Functions "

    '--------------------------------------------------------------------
    ' Purpose  : To Fetch values from database
    '--------------------------------------------------------------------
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        '' Wrapper function to fetch values from database
        Dim StrEvValueBrID As Object
        Dim StrEvValuePrdID As Object
        Dim StrEvValueLANo As String

        ' Loads the screen for the operation tag. A validation failure returns StrLclRet early
        ' with the validator's status. The modify-from-database and view branches return from
        ' inside the Select; the other branches fall through to the shared return of StrRet. The
        ' Finally closes the connection on every path, including the early returns.
        Try

            Dim dsCusName As New DataSet
            Dim dsCusAdd As New DataSet

            Dim strCustDet() As String = New String(2) {}
            Dim strAddDet As String

            ' Must run first. It parses the message into dsobj and ColnEntVar and sets strOPRTN,
            ' strTblName, strUnqID, strConn, strScrMVal and StringXml, which every case below
            ' relies on.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            ' These key values are read from the first row of the screen's first table before
            ' branching. The history, description and address lookups therefore all use the
            ' incoming BrID, PrdID and LANo, even in cases that later replace dsobj.
            strhispkid = CStr(dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
            StrEvValueLANo = CStr(dsobj.Tables(strTblName).Rows(0).Item("LANo")) 'Founds String Entity Value
            StrEvValueBrID = dsobj.Tables(strTblName).Rows(0).Item("BrID")
            StrEvValuePrdID = dsobj.Tables(strTblName).Rows(0).Item("PrdID")
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            ' Each tag takes its data from a different source. "N" prepares a new entry, and "M"
            ' prefers a queued copy over the stored record. "U" and "G" load by HDU_PK_ID from the
            ' queue and from drafts. "V" and "H" read the stored record and its history.
            Select Case strOPRTN
                'New case
                Case "N"
                    ' The validator needs the screen schema and captions, so both are copied to
                    ' objBL before every FnRecValdtn call.
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    'Validate entity values before do transaction
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    StrLclRet = objBL.FnRecValdtn(XMLStr)
                    ' Any status other than "-1" ends the load. The validator's message replaces
                    ' StrErrMsg and goes back inside the response XML, and no description lookup
                    ' or number generation takes place.
                    If Not StrLclRet(0) = "-1" Then  'validation error
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' On success the description table is renamed to strTblName so both datasets
                    ' can be indexed by the same name. BrName fills DBrID, and PrdDesc fills both
                    ' DPrdID and PrdName.
                    strCustDet = objDAL.FnGetDescFld(strUnqID, StrEvValueBrID, StrEvValuePrdID, StrEvValueLANo, strOPRTN)
                    If strCustDet(0) = "-1" Then
                        dsCusName = objthedll.FnXMLToDS(strCustDet(1))
                        dsCusName.Tables(0).TableName = strTblName
                        dsobj.Tables(strTblName).Rows(0).Item("DBrID") = dsCusName.Tables(strTblName).Rows(0).Item("BrName")
                        dsobj.Tables(strTblName).Rows(0).Item("DPrdID") = dsCusName.Tables(strTblName).Rows(0).Item("PrdDesc")
                        dsobj.Tables(strTblName).Rows(0).Item("PrdName") = dsCusName.Tables(strTblName).Rows(0).Item("PrdDesc")

                    End If
                    ' FuncGenLAno only reads the next sequence value, so the number shown here is
                    ' a preview. The save path reserves the number with FuncSetLAno and reports it
                    ' if it differs. ReceiptDate defaults to the business date from the message.
                    dsobj.Tables(strTblName).Rows(0).Item("LANo") = FuncGenLAno(strUnqID, "LNAPP")
                    dsobj.Tables(strTblName).Rows(0).Item("ReceiptDate") = strBusnDt
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = XMLStr
                Case "M"
                    ' This branch works on ds, parsed from StringXml, but validation errors are
                    ' still reported against dsobj.
                    ds = objthedll.FnXMLToDS(StringXml)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    StrLclRet = objBL.FnRecValdtn(XMLStr)
                    If Not StrLclRet(0) = "-1" Then  'validation error
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    strCustDet = objDAL.FnGetDescFld(strUnqID, StrEvValueBrID, StrEvValuePrdID, StrEvValueLANo, strOPRTN)
                    If strCustDet(0) = "-1" Then
                        dsCusName = objthedll.FnXMLToDS(strCustDet(1))
                        dsCusName.Tables(0).TableName = strTblName
                    End If
                    ' The queue is searched by menu id, strScrMVal (BrID|PrdID|LANo) and operating
                    ' branch. Status "6" returns the incoming data with message P010 under status
                    ' "6". Status "0" falls through to the database read below. Any other status
                    ' is treated as a queued copy.
                    StrRet = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                    If StrRet(0) = "6" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", strlang, "MSG"))
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    Else
                        If Not StrRet(0) = "0" Then
                            ' The queue answer is XML whose first cell holds the saved screen XML,
                            ' so it is parsed twice to reach the screen tables.
                            dsun = objthedll.FnXMLToDS(StrRet(1))
                            ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0))
                            ' When the queued dataset has no rows, this block is skipped and
                            ' StrRet still carries the queue fetch result to the shared return.
                            If ds.Tables(0).Rows.Count > 0 Then
                                ' The entity status values are refreshed with flags "N","N" here.
                                ' The database, view and history reads pass "Y","N".
                                objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "N", "N")
                                Dim dsvalpass As New DataSet
                                ' Looks up the stored status by BrID, PrdID and LANo. On "-1",
                                ' SendToEdit, LstModBy and LstModDt are written into
                                ' evRecModifiedStatus, evModifiedBy and evModifiedDate, so the
                                ' response carries them. The same block follows every other load
                                ' in this method.
                                StrLclRet = objDAL.FnFetchRecStatus(strUnqID, ds.Tables("LON_tLnApplnReg").Rows(0).Item("BrID"), ds.Tables("LON_tLnApplnReg").Rows(0).Item("PrdID"), ds.Tables("LON_tLnApplnReg").Rows(0).Item("LANo"))
                                If StrLclRet(0) = "-1" Then
                                    dsvalpass = objthedll.FnXMLToDS(StrLclRet(1))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsvalpass.Tables(0).Rows(0).Item("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsvalpass.Tables(0).Rows(0).Item("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsvalpass.Tables(0).Rows(0).Item("LstModDt"))
                                End If
                                ' Description values are copied only if the lookup earlier
                                ' produced a table with at least one row.
                                If dsCusName.Tables.Count > 0 Then
                                    If dsCusName.Tables(0).Rows.Count > 0 Then
                                        ds.Tables(strTblName).Rows(0).Item("DBrID") = dsCusName.Tables(strTblName).Rows(0).Item("BrName")
                                        ds.Tables(strTblName).Rows(0).Item("DPrdID") = dsCusName.Tables(strTblName).Rows(0).Item("PrdDesc")
                                        ds.Tables(strTblName).Rows(0).Item("DLANo") = dsCusName.Tables(strTblName).Rows(0).Item("DLANo")

                                    End If
                                End If

                                StrRet(0) = "-1"
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                            End If
                        Else
                            ' No queued copy: the stored record is read, and a DETAIL dataset is
                            ' assembled from the stored header, the incoming TBLCONTROL and detail
                            ' tables, and the screen's address, control-definition and task
                            ' tables.
                            str1 = objDAL.Fngetdata(ds.Tables("LON_tLnApplnReg").Rows(0).Item("BrID"), ds.Tables("LON_tLnApplnReg").Rows(0).Item("PrdID"), strUnqID, StrEvValueLANo, strlang)
                            dsmod2.DataSetName = "DETAIL"
                            dsmod = objthedll.FnXMLToDS(str1(1))
                            dsmod.Tables("TBLCONTROL").Columns.Add("Address")
                            dsmod.Tables("TBLCONTROL").Rows(0).Item("BusnsDate") = dscoln.Tables(0).Rows(0).Item("evBusnsDt")
                            ' The stored TBLCONTROL is removed from dsmod before anything is
                            ' moved, so the control values in the response come from the incoming
                            ' message.
                            dsmod.Tables.Remove("TBLCONTROL")
                            ' Each table is copied because a DataTable can belong to only one
                            ' DataSet, and adding the original to a second one throws.
                            dt = dsmod.Tables("LON_tLnApplnReg").Copy
                            dsmod2.Tables.Add(dt)
                            dt = ds.Tables("TBLCONTROL").Copy
                            dsmod2.Tables.Add(dt)
                            dt = ds.Tables("LON_tLnApplnRegdetl").Copy
                            dsmod2.Tables.Add(dt)
                            ' With the header removed, dsmod holds only the stored detail rows.
                            ' They are renamed ITEMDET and serialized in attribute form into
                            ' GRID_GrdXml, so the grid travels as one string inside the control
                            ' row.
                            dsmod.Tables.Remove("LON_tLnApplnReg")
                            dsmod.Tables("LON_tLnApplnRegdetl").TableName = "ITEMDET"
                            dsmod.DataSetName = "NewDataSet"

                            dsmod2.Tables("TBLCONTROL").Rows(0).Item("GRID_GrdXml") = objthedll.FnXMLInAttrFrmt(dsmod)

                            dsadd = New DataSet
                            Dim strArr() As String

                            ' Addresses are looked up by LANo with purpose "LNAPP". Status "0"
                            ' means none were found and Address is left untouched. Otherwise the
                            ' first table is renamed ITEMDET and its attribute-form XML is stored
                            ' in TBLCONTROL.Address.
                            strArr = objadd.FuncFetchAddDetail(strUnqID, StrEvValueLANo, "LNAPP")
                            If Not strArr(0) = "0" Then
                                dsadd = objthedll.FnXMLToDS(strArr(1))
                                dsadd.Tables(0).TableName = "ITEMDET"

                                strAddDet = objthedll.FnXMLInAttrFrmt(dsadd)
                                dsmod2.Tables("TBLCONTROL").Rows(0).Item("Address") = strAddDet
                            End If
                            ' Copies keep the screen's own SAM_tAddDetl, TBLCONTROLDEF and
                            ' TBLOMTASK tables in the DETAIL response alongside the stored data.
                            dt = dsobj.Tables("SAM_tAddDetl").Copy
                            dsmod2.Tables.Add(dt)
                            dt = dsobj.Tables("TBLCONTROLDEF").Copy
                            dsmod2.Tables.Add(dt)
                            dt = dsobj.Tables("TBLOMTASK").Copy
                            dsmod2.Tables.Add(dt)
                            objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y", "N")
                            Dim dsvalpass As New DataSet
                            StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dsmod2.Tables("LON_tLnApplnReg").Rows(0).Item("BrID"), dsmod2.Tables("LON_tLnApplnReg").Rows(0).Item("PrdID"), dsmod2.Tables("LON_tLnApplnReg").Rows(0).Item("LANo"))
                            If StrLclRet(0) = "-1" Then
                                dsvalpass = objthedll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsvalpass.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsvalpass.Tables(0).Rows(0).Item("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsvalpass.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsmod2, StrErrMsg)
                            StrRet(0) = "-1"
                            Return StrRet
                        End If
                    End If
                Case "U"
                    ' The entry is fetched from the unauthorized queue by HDU_PK_ID. dsobj is
                    ' replaced by the queue answer; its first cell holds the saved screen XML,
                    ' which is parsed into dstest, and dstest is what goes back.
                    strpkid = CStr(dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
                    strauth = objuna.FnGETUnAuth(strUnqID, strpkid)
                    dsobj = objthedll.FnXMLToDS(strauth(1))
                    dstest = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0))
                    objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "N", "N")
                    Dim dsvalpass As New DataSet
                    StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dstest.Tables("LON_tLnApplnReg").Rows(0).Item("BrID"), dstest.Tables("LON_tLnApplnReg").Rows(0).Item("PrdID"), dstest.Tables("LON_tLnApplnReg").Rows(0).Item("LANo"))
                    If StrLclRet(0) = "-1" Then
                        dsvalpass = objthedll.FnXMLToDS(StrLclRet(1))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsvalpass.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsvalpass.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsvalpass.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    retstr = objXMLMsg.FuncSetXMLString(ColnEntVar, dstest, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = retstr
                Case "V"
                    ' Validates first, then reads the stored record with FnViewdata. It assembles
                    ' the same DETAIL layout as the modify branch's database read, but takes
                    ' TBLCONTROL and the detail table from dsobj.
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnRecValdtn(objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))
                    If Not StrLclRet(0) = "-1" Then  'validation error
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If


                    objDAL.ScrXmlSchema = _ScrXmlSchema
                    'Call business layer

                    strsel = objDAL.FnViewdata(dsobj.Tables("LON_tLnApplnReg").Rows(0).Item("BrID"), dsobj.Tables("LON_tLnApplnReg").Rows(0).Item("PrdID"), strUnqID, StrEvValueLANo, strlang)
                    If strsel(0) = "-1" Then
                        dsmod2.DataSetName = "DETAIL"
                        dsmod = objthedll.FnXMLToDS(strsel(1))
                        dsmod.Tables("TBLCONTROL").Columns.Add("Address")
                        dsmod.Tables("TBLCONTROL").Rows(0).Item("BusnsDate") = dscoln.Tables(0).Rows(0).Item("evBusnsDt")
                        dsmod.Tables.Remove("TBLCONTROL")
                        dt = dsmod.Tables("LON_tLnApplnReg").Copy
                        dsmod2.Tables.Add(dt)
                        dt = dsobj.Tables("TBLCONTROL").Copy
                        dsmod2.Tables.Add(dt)
                        dt = dsobj.Tables("LON_tLnApplnRegdetl").Copy()
                        dsmod2.Tables.Add(dt)
                        dsmod.Tables.Remove("LON_tLnApplnReg")
                        dsmod.Tables("LON_tLnApplnRegdetl").TableName = "ITEMDET"
                        dsmod.DataSetName = "NewDataSet"

                        dsmod2.Tables("TBLCONTROL").Rows(0).Item("GRID_GrdXml") = objthedll.FnXMLInAttrFrmt(dsmod)

                        dsadd = New DataSet
                        Dim strArr() As String

                        strArr = objadd.FuncFetchAddDetail(strUnqID, StrEvValueLANo, "LNAPP")
                        If Not strArr(0) = "0" Then
                            dsadd = objthedll.FnXMLToDS(strArr(1))
                            dsadd.Tables(0).TableName = "ITEMDET"

                            strAddDet = objthedll.FnXMLInAttrFrmt(dsadd)
                            dsmod2.Tables("TBLCONTROL").Rows(0).Item("Address") = strAddDet

                        End If
                        dt = dsobj.Tables("SAM_tAddDetl").Copy
                        dsmod2.Tables.Add(dt)
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsmod2.Tables.Add(dt)
                        dt = dsobj.Tables("TBLOMTASK").Copy
                        dsmod2.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y", "N")
                        Dim dsvalpass As New DataSet
                        StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dsmod2.Tables("LON_tLnApplnReg").Rows(0).Item("BrID"), dsmod2.Tables("LON_tLnApplnReg").Rows(0).Item("PrdID"), dsmod2.Tables("LON_tLnApplnReg").Rows(0).Item("LANo"))
                        If StrLclRet(0) = "-1" Then
                            dsvalpass = objthedll.FnXMLToDS(StrLclRet(1))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsvalpass.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsvalpass.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsvalpass.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsmod2, StrErrMsg)

                        StrRet(0) = "-1"

                    Else
                        ' A failed read returns dsobj with the data layer's message and status
                        ' "0".
                        StrErrMsg = strsel(1)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "0"
                    End If
                    Return StrRet
                Case "H"
                    ' History is keyed by strhispkid, the HDU_PK_ID read on entry. The history
                    ' result has no TBLCONTROL, so one is created with a single empty row. The
                    ' Address column is added after that row, which DataTable allows; the cell
                    ' holds DBNull until the history address lookup fills it.
                    strhis = objDAL.FnGetHist(strUnqID, strhispkid)
                    If strhis(0) = "-1" Then
                        dshis = objthedll.FnXMLToDS(strhis(1))
                        dshis.Tables.Add("TBLCONTROL")
                        dr = dshis.Tables("TBLCONTROL").NewRow()
                        dshis.Tables("TBLCONTROL").Rows.Add(dr)
                        dshis.Tables("TBLCONTROL").Columns.Add("Address")
                        Dim strArr() As String

                        ' FuncFetchAddDetail_H supplies the address history for the same LANo.
                        ' Status "0" leaves Address empty.
                        strArr = objadd.FuncFetchAddDetail_H(strUnqID, StrEvValueLANo, "LNAPP")
                        If Not strArr(0) = "0" Then
                            dsadd = objthedll.FnXMLToDS(strArr(1))
                            dsadd.Tables(0).TableName = "ITEMDET"

                            strAddDet = objthedll.FnXMLInAttrFrmt(dsadd)
                            dshis.Tables("TBLCONTROL").Rows(0).Item("Address") = strAddDet

                        End If
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dshis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y", "N")
                        Dim dsvalpass As New DataSet
                        StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dshis.Tables("LON_tLnApplnReg").Rows(0).Item("BrID"), dshis.Tables("LON_tLnApplnReg").Rows(0).Item("PrdID"), dshis.Tables("LON_tLnApplnReg").Rows(0).Item("LANo"))
                        If StrLclRet(0) = "-1" Then
                            dsvalpass = objthedll.FnXMLToDS(StrLclRet(1))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsvalpass.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsvalpass.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsvalpass.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        ' The description columns are added to the history header table before
                        ' they are filled. Columns.Add throws if the history result already
                        ' carries a column with one of these names.
                        strCustDet = objDAL.FnGetDescFld(strUnqID, StrEvValueBrID, StrEvValuePrdID, StrEvValueLANo, strOPRTN)

                        If strCustDet(0) = "-1" Then
                            dsCusName = objthedll.FnXMLToDS(strCustDet(1))
                            dsCusName.Tables(0).TableName = strTblName
                            dshis.Tables(strTblName).Columns.Add("DBrID")
                            dshis.Tables(strTblName).Columns.Add("DPrdID")
                            dshis.Tables(strTblName).Columns.Add("DLANo")
                            dshis.Tables(strTblName).Rows(0).Item("DBrID") = dsCusName.Tables(strTblName).Rows(0).Item("BrName")
                            dshis.Tables(strTblName).Rows(0).Item("DPrdID") = dsCusName.Tables(strTblName).Rows(0).Item("PrdDesc")
                            dshis.Tables(strTblName).Rows(0).Item("DLANo") = dsCusName.Tables(strTblName).Rows(0).Item("DLANo")

                        End If
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dshis, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        ' A failed history read returns dsobj with the history message and status
                        ' "0".
                        StrErrMsg = strhis(1)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "0"
                    End If
                Case "G"
                    'Call Business layer
                    strpkid = CStr(dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
                    ' The draft is loaded by HDU_PK_ID, and the first cell of the answer holds the
                    ' saved screen XML.
                    strdrft = objDraft.FnGetDraft(strUnqID, strpkid)
                    ds = objthedll.FnXMLToDS(strdrft(1))
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            dsdrft = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0))
                            ' The current HDU_PK_ID is written back into the loaded draft, so the
                            ' screen carries the key of the draft it came from. StrRet is set only
                            ' when the draft has a row; otherwise it goes back with its previous
                            ' contents.
                            dsdrft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strpkid
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdrft, StrErrMsg)
                            StrRet(0) = -1
                        End If
                    End If
            End Select
            Return StrRet
        Catch ex As Exception
            ' Throw rethrows the original exception with its stack trace intact, and the Finally
            ' still closes the connection.
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    '--------------------------------------------------------------------
    ' Purpose  : To Data save tdo database
    '--------------------------------------------------------------------
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        '' Wrapper function save values to database
        Try
            ' Saves according to the operation tag. strretval starts at "-1", and any failing step
            ' sets it to "0"; each transactional case commits only if it is still "-1". Every case
            ' falls through to the shared ending, which rebuilds the response from dsobj and the
            ' accumulated messages.
            strretval = "-1"
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN
                Case "NC", "GC"
                    ' The new and draft-confirm cases work on ds parsed from StringXml. A
                    ' validation failure skips the transaction entirely.
                    ds = objthedll.FnXMLToDS(StringXml)
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnRecValdtn(XMLStr)
                    If StrLclRet(0) = "-1" Then
                        ' The approval setting is read before the transaction begins. "0" saves
                        ' the record as approved with history; any other value saves it pending
                        ' and also queues it for authorization. The value is passed on to the data
                        ' layer as well.
                        strchkapp = objuna.FnChkApprv(strUnqID, strMnuID)
                        ' From here on TxnFlag is True, so an exception before the commit or
                        ' rollback is rolled back in Finally.
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        ' FuncSetLAno reserves the number. Suppose the screen showed 105 from the
                        ' earlier preview and the reservation returns 106. The row is then updated
                        ' to 106, StringXml is rebuilt, strScrMVal is rekeyed, and P010 is
                        ' appended with the LANo caption and the new number.
                        lano = FuncSetLAno(strUnqID, "LNAPP")
                        If ds.Tables(0).Rows(0).Item("LANo") <> lano Then
                            ds.Tables(0).Rows(0).Item("LANo") = lano
                            StringXml = objthedll.FnDSToXML(ds)
                            ' When the reserved number differs, strScrMVal is rebuilt in the
                            ' BrID|PrdID|LANo form with the reserved LANo, so the queue entries
                            ' written below are keyed by that value.
                            strScrMVal = CStr(ds.Tables(strTblName).Rows(0).Item("BrID") + "|" _
                                     + ds.Tables(strTblName).Rows(0).Item("PrdID") + "|" + ds.Tables(strTblName).Rows(0).Item("LANo"))
                            StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "LANo")
                            ' The caption is passed twice, joined by "|", as the parameters for
                            ' the P010 resource text. The new number follows the filled text after
                            ' a space.
                            StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam((StrMsgParam & "|" & StrMsgParam), objthedll.FNReadResource("P010", strlang, "MSG"))
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", StrMsgParam + " " + lano)
                        End If
                        dsnew = ds.Copy
                        dsnew.Tables.Remove("TBLCONTROLDEF")
                        strXML = objthedll.FnDSToXML(dsnew)
                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        ' The data layer receives the full message built from ColnEntVar and ds,
                        ' so it sees the reserved LANo.
                        strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        ' Direct approval path: app "Y", sedit "N", inthist 1. P020 is appended
                        ' only when the insert returns "-1"; any other status marks the whole save
                        ' as failed.
                        If strchkapp(0) = "0" Then
                            app = "Y"
                            sedit = "N"
                            inthist = 1
                            StrLclRet = objDAL.FnInsLnApplnReg(strUnqID, strScrID, strXML, strLogDt, strUsrID, app, sedit, inthist, AllowOverride, strMnuID, strOPRTN, strlang, strchkapp(0))

                            If Not StrLclRet(0) = "-1" Then
                                strretval = "0"
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strlang, "MSG"))
                            End If
                        Else
                            ' Pending path: app "N", sedit "Y", inthist 0, with P006 appended on
                            ' success. The record is then also placed in the unauthorized queue.
                            app = "N"
                            sedit = "Y"
                            inthist = 0
                            StrLclRet = objDAL.FnInsLnApplnReg(strUnqID, strScrID, strXML, strLogDt, strUsrID, app, sedit, inthist, AllowOverride, strMnuID, strOPRTN, strlang, strchkapp(0))
                            If Not StrLclRet(0) = "-1" Then
                                strretval = "0"
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strlang, "MSG"))
                            End If

                            ' In the queued copy, address rows inside SAM_tAddDetl.ADDRESS with
                            ' STATUS "I" or a single space become "U". An empty ADDRESS stays
                            ' empty and skips the parse.
                            ds = objthedll.FnXMLToDS(StringXml)
                            stradd = ds.Tables("SAM_tAddDetl").Rows(0).Item("ADDRESS")
                            If Not stradd = "" Then
                                ds = objthedll.FnXMLToDS(stradd)
                                ds.Tables(0).TableName = "SAM_tAddDetl"
                                For i = 0 To ds.Tables("SAM_tAddDetl").Rows.Count - 1
                                    If (ds.Tables("SAM_tAddDetl").Rows(i).Item("STATUS") = "I" _
                                        Or ds.Tables("SAM_tAddDetl").Rows(i).Item("STATUS") = " ") Then
                                        ds.Tables("SAM_tAddDetl").Rows(i).Item("STATUS") = "U"
                                    End If
                                Next
                                stradd = objthedll.FnXMLInAttrFrmt(ds)
                            End If
                            dsobj.Tables("SAM_tAddDetl").Rows(0).Item("ADDRESS") = stradd
                            Dim dssend As New DataSet
                            ' The queue payload is a copy of dsobj carrying the reserved LANo and
                            ' the updated address. dsobj itself keeps the LANo it arrived with.
                            dssend = dsobj.Copy
                            dssend.Tables(strTblName).Rows(0).Item("LANo") = lano
                            dssend.Tables("SAM_tAddDetl").Rows(0).Item("ADDRESS") = dssend.Tables("SAM_tAddDetl").Rows(0).Item("ADDRESS")
                            StringXml = objthedll.FnDSToXML(dssend)
                            ' With a parent menu set, the parent's queue is checked under the same
                            ' strScrMVal. If it is absent ("0"), _ParentXML is queued first, and
                            ' this screen is queued only when that insert returns "-1"; a failed
                            ' parent insert marks the save as failed. If it is present, only this
                            ' screen is queued.
                            If Not _ParentMnuId = "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                        If Not StrLclRet(0) = "-1" Then
                                            strretval = "0"
                                        End If
                                    Else
                                        strretval = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                    If Not StrLclRet(0) = "-1" Then
                                        strretval = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                If Not StrLclRet(0) = "-1" Then
                                    strretval = "0"
                                End If
                            End If
                        End If
                        ' Confirming a draft deletes it by strpkid inside the same transaction. A
                        ' failure appends P027 as ERROR and forces a rollback.
                        If strOPRTN = "GC" Then
                            StrLclRet = objDraft.FnDeleteDraft(strUnqID, strpkid)
                            If Not StrLclRet(0) = "-1" Then
                                strretval = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "ERROR", objthedll.FNReadResource("P027", strlang, "MSG"))
                            End If
                        End If
                        ' Address rows are saved one at a time. The ADDRESS XML is converted to
                        ' element form and reparsed so that each address becomes a row. dsadd
                        ' keeps a single ITEMDET row whose columns are created during the first
                        ' address and whose values are overwritten for each one. dsadd.Tables.Add
                        ' throws if an ITEMDET table is already present.
                        straddxml = dsobj.Tables("SAM_tAddDetl").Rows(0).Item(0)
                        If Not straddxml = "" Then
                            ds = New DataSet
                            ds = objthedll.FnXMLToDS(straddxml)
                            straddxml = objthedll.FnXMLInEltFrmt(ds)
                            ds = objthedll.FnXMLToDS(straddxml)
                            dsadd.Tables.Add("ITEMDET")
                            dradd = dsadd.Tables("ITEMDET").NewRow()
                            dsadd.Tables("ITEMDET").Rows.Add(dradd)
                            stradd = ""
                            For count = 0 To ds.Tables(0).Rows.Count - 1
                                For j = 0 To ds.Tables(0).Columns.Count - 1
                                    If count = 0 Then
                                        dsadd.Tables("ITEMDET").Columns.Add(ds.Tables(0).Columns(j).ColumnName)
                                    End If
                                    dsadd.Tables("ITEMDET").Rows(0).Item(j) = ds.Tables(0).Rows(count).Item(j)
                                Next
                                straddxml = objthedll.FnXMLInAttrFrmt(dsadd)
                                ' Each row is stamped by FnAssignAddsToDS with purpose "LNAPP",
                                ' the reserved LANo and sub id "1". StringXml is reused here as
                                ' scratch.
                                StringXml = FnAssignAddsToDS("LNAPP", lano, "1", straddxml, strLogDate, strUsrID, strOPRTN)
                                stradd = stradd & StringXml
                            Next
                            ' Each fragment carries its own wrapper. Two addresses give
                            ' "<NewDataSet>A</NewDataSet><NewDataSet>B</NewDataSet>". Stripping
                            ' every wrapper and adding one back gives
                            ' "<NewDataSet>AB</NewDataSet>", a single document for FuncSetToDB.
                            stradd = Replace(stradd, "<NewDataSet>", "")
                            stradd = Replace(stradd, "</NewDataSet>", "")
                            stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                            ' StrRet is overwritten here by the address save result; only its
                            ' status is checked.
                            StrRet = objadd.FuncSetToDB(strUnqID, stradd, "Y")
                            If Not StrRet(0) = "-1" Then
                                strretval = "0"
                            End If
                        End If
                        ' StrRet(0) set here is replaced at the end of the method by the shared
                        ' status rule.
                        If strretval = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            StrRet(0) = "-1"
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                    Else
                        ' On a validation failure the validator's message replaces StrErrMsg.
                        ' Because strretval is still "-1", the validator's status becomes the
                        ' returned status.
                        StrErrMsg = StrLclRet(1)
                        StrRet(0) = StrLclRet(0)
                    End If


                    ' Modify the existing record case 
                Case "MC"
                    ' Modify is validated the same way as a new entry. TBLCONTROLDEF is then
                    ' removed before StringXml is rebuilt, so the update receives the screen
                    ' tables without it.
                    ds = objthedll.FnXMLToDS(StringXml)
                    strsdxml = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    resbol = objBL.FnRecValdtn(strsdxml)
                    If resbol(0) = "-1" Then
                        strchkapp = objuna.FnChkApprv(strUnqID, strMnuID)
                        strConn = objBConfg.GetCnStr
                        ds = objthedll.FnXMLToDS(StringXml)
                        ds.Tables.Remove("TBLCONTROLDEF")
                        StringXml = objthedll.FnDSToXML(ds)
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        ' Direct approval path: the record is updated with sedit "N" and inthist
                        ' 0. Every address row is then saved as operation "MC", so
                        ' FnAssignAddsToDS adds LSTMODBY, LSTMODDT, CRTDBY and CRTDDT but no
                        ' approval, PURPOSE, ID or SUBID columns.
                        If strchkapp(0) = "0" Then
                            sedit = "N"
                            inthist = 0
                            StrLclRet = objDAL.FnUPDLnApplnReg(strScrID, strUnqID, StringXml, strLogDt, strUsrID, AllowOverride, sedit, inthist, strMnuID, strOPRTN, strlang, strchkapp(0))
                            If Not StrLclRet(0) = "-1" Then
                                strretval = "0"
                            End If
                            lano = CStr(dsobj.Tables(strTblName).Rows(0).Item("LANo"))
                            straddxml = dsobj.Tables("SAM_tAddDetl").Rows(0).Item(0)
                            If Not straddxml = "" Then
                                ds = objthedll.FnXMLToDS(straddxml)
                                straddxml = objthedll.FnXMLInEltFrmt(ds)
                                ds = objthedll.FnXMLToDS(straddxml)
                                dsadd.Tables.Add("ITEMDET")
                                dradd = dsadd.Tables("ITEMDET").NewRow()
                                dsadd.Tables("ITEMDET").Rows.Add(dradd)
                                stradd = ""
                                For count = 0 To ds.Tables(0).Rows.Count - 1
                                    For j = 0 To ds.Tables(0).Columns.Count - 1
                                        If count = 0 Then
                                            dsadd.Tables("ITEMDET").Columns.Add(ds.Tables(0).Columns(j).ColumnName)
                                        End If
                                        dsadd.Tables("ITEMDET").Rows(0).Item(j) = ds.Tables(0).Rows(count).Item(j)
                                    Next
                                    straddxml = objthedll.FnXMLInAttrFrmt(dsadd)
                                    StringXml = FnAssignAddsToDS("LNAPP", lano, "1", straddxml, strLogDate, strUsrID, strOPRTN)
                                    stradd = stradd & StringXml
                                Next
                                stradd = Replace(stradd, "<NewDataSet>", "")
                                stradd = Replace(stradd, "</NewDataSet>", "")
                                stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                                StrRet = objadd.FuncSetToDB(strUnqID, stradd, "Y")
                                If Not StrRet(0) = "-1" Then
                                    strretval = "0"
                                End If
                            End If
                        Else
                            ' Pending path, which checks the queue first. With status "0" (no
                            ' entry yet) the record is updated with sedit "Y", a new queue entry
                            ' is written and only inserted addresses are saved. With any other
                            ' status the inserted addresses are saved and the existing queued
                            ' payload is replaced.
                            retval = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                            If retval(0) = "0" Then
                                sedit = "Y"
                                inthist = 0
                                StrLclRet = objDAL.FnUPDLnApplnReg(strScrID, strUnqID, StringXml, strLogDt, strUsrID, AllowOverride, sedit, inthist, strMnuID, strOPRTN, strlang, strchkapp(0))
                                If Not StrLclRet(0) = "-1" Then
                                    strretval = "0"
                                End If
                                ' The queued payload is rebuilt from StringXml. The first column
                                ' of TBLCONTROL holds the address XML, which is renamed ITEMDET,
                                ' converted to attribute form and written back into
                                ' TBLCONTROL.Address.
                                dsobj = objthedll.FnXMLToDS(StringXml)
                                stradd = dsobj.Tables("TBLCONTROL").Rows(0).Item(0)
                                ds = objthedll.FnXMLToDS(stradd)
                                ds.Tables(0).TableName = "ITEMDET"
                                stradd = objthedll.FnXMLInAttrFrmt(ds)

                                dsobj.Tables("TBLCONTROL").Rows(0).Item("Address") = stradd
                                StringXml = objthedll.FnDSToXML(dsobj)
                                ' Parent-first queuing works the same way as in the new-entry
                                ' save.
                                If Not _ParentMnuId = "" Then
                                    StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID)
                                    If StrLclRet(0) = "0" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, _ParentXML)
                                        If StrLclRet(0) = "-1" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                            If Not StrLclRet(0) = "-1" Then
                                                strretval = "0"
                                            End If
                                        Else
                                            strretval = "0"
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                        If Not StrLclRet(0) = "-1" Then
                                            strretval = "0"
                                        End If
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                    If Not StrLclRet(0) = "-1" Then
                                        strretval = "0"
                                    End If
                                End If
                                lano = CStr(dsobj.Tables(strTblName).Rows(0).Item("LANo"))
                                straddxml = dsobj.Tables("SAM_tAddDetl").Rows(0).Item(0)
                                ds = objthedll.FnXMLToDS(straddxml)
                                straddxml = objthedll.FnXMLInEltFrmt(ds)
                                ds = objthedll.FnXMLToDS(straddxml)
                                dsadd.Tables.Add("ITEMDET")
                                dradd = dsadd.Tables("ITEMDET").NewRow()
                                dsadd.Tables("ITEMDET").Rows.Add(dradd)
                                stradd = ""
                                For count = 0 To ds.Tables(0).Rows.Count - 1
                                    dsadd.Tables("ITEMDET").Rows.Clear()
                                    For j = 0 To ds.Tables(0).Columns.Count - 1
                                        If count = 0 Then
                                            dsadd.Tables("ITEMDET").Columns.Add(ds.Tables(0).Columns(j).ColumnName)
                                        End If
                                        If ds.Tables("ITEMDET").Rows(count).Item("STATUS") = "I" Then
                                            If dsadd.Tables("ITEMDET").Rows.Count < 1 Then
                                                dradd = dsadd.Tables("ITEMDET").NewRow()
                                                dsadd.Tables("ITEMDET").Rows.Add(dradd)
                                            End If
                                            dsadd.Tables("ITEMDET").Rows(0).Item(j) = ds.Tables(0).Rows(count).Item(j)
                                        End If
                                    Next
                                    If dsadd.Tables("ITEMDET").Rows.Count > 0 Then
                                        straddxml = objthedll.FnXMLInAttrFrmt(dsadd)
                                        StringXml = FnAssignAddsToDS("LNAPP", lano, "1", straddxml, strLogDate, strUsrID, "NC")
                                        stradd = stradd & StringXml
                                    End If
                                Next
                                stradd = Replace(stradd, "<NewDataSet>", "")
                                stradd = Replace(stradd, "</NewDataSet>", "")
                                stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                                StrRet = objadd.FuncSetToDB(strUnqID, stradd, "Y")
                                If Not StrRet(0) = "-1" Then
                                    strretval = "0"
                                End If
                            Else
                                ' Already queued: the addresses come from the first column of
                                ' TBLCONTROL in StringXml. Inserted rows are saved as in the
                                ' branch above, and an empty element form skips the save.
                                ds = objthedll.FnXMLToDS(StringXml)
                                stradd = ds.Tables("TBLCONTROL").Rows(0).Item(0)
                                ds = objthedll.FnXMLToDS(stradd)
                                straddxml = objthedll.FnXMLInEltFrmt(ds)
                                If Not straddxml = "" Then
                                    ds = objthedll.FnXMLToDS(straddxml)
                                    ds.Tables(0).TableName = "ITEMDET"
                                    dsadd.Tables.Add("ITEMDET")
                                    lano = CStr(dsobj.Tables(strTblName).Rows(0).Item("LANo"))
                                    stradd = ""
                                    For count = 0 To ds.Tables(0).Rows.Count - 1
                                        dsadd.Tables("ITEMDET").Rows.Clear()
                                        For j = 0 To ds.Tables(0).Columns.Count - 1
                                            If count = 0 Then
                                                dsadd.Tables("ITEMDET").Columns.Add(ds.Tables(0).Columns(j).ColumnName)
                                            End If
                                            If ds.Tables("ITEMDET").Rows(count).Item("STATUS") = "I" Then
                                                If dsadd.Tables("ITEMDET").Rows.Count < 1 Then
                                                    dradd = dsadd.Tables("ITEMDET").NewRow()
                                                    dsadd.Tables("ITEMDET").Rows.Add(dradd)
                                                End If
                                                dsadd.Tables("ITEMDET").Rows(0).Item(j) = ds.Tables(0).Rows(count).Item(j)
                                            End If
                                        Next
                                        If dsadd.Tables("ITEMDET").Rows.Count > 0 Then
                                            straddxml = objthedll.FnXMLInAttrFrmt(dsadd)
                                            StringXml = FnAssignAddsToDS("LNAPP", lano, "1", straddxml, strLogDate, strUsrID, "NC")
                                            stradd = stradd & StringXml
                                        End If
                                    Next
                                    stradd = Replace(stradd, "<NewDataSet>", "")
                                    stradd = Replace(stradd, "</NewDataSet>", "")
                                    stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                                    StrRet = objadd.FuncSetToDB(strUnqID, stradd, "Y")
                                    If Not StrRet(0) = "-1" Then
                                        strretval = "0"
                                    End If
                                End If
                                ' Rows with STATUS "I" are marked "U" before the address XML goes
                                ' back into dsobj. FnUpdateUnAuth then replaces the queued payload
                                ' with that dataset.
                                For count = 0 To ds.Tables("ITEMDET").Rows.Count - 1
                                    If ds.Tables("ITEMDET").Rows(count).Item("STATUS") = "I" Then ds.Tables("ITEMDET").Rows(count).Item("STATUS") = "U"
                                Next
                                stradd = objthedll.FnXMLInAttrFrmt(ds)
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("Address") = stradd
                                StringXml = objthedll.FnDSToXML(dsobj)
                                StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, StringXml, strUsrID, strLogDate)
                                If Not StrLclRet(0) = "-1" Then
                                    strretval = "0"
                                End If
                            End If
                        End If
                        ' On success the transaction commits and P001 is appended. On failure it
                        ' rolls back without a message of its own.
                        If strretval = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang, "MSG"))
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If

                        StrLclRet(1) = StrErrMsg
                    Else
                        StrErrMsg = resbol(1)
                    End If
                Case "A"
                    ' The transaction begins before FnApprove, so the queue change, the record
                    ' update, the queue delete and the address save all commit or roll back
                    ' together.
                    app = "Y"
                    sedit = "N"
                    inthist = 1
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    strchkapp = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrID, strUsrID, strLogDate)
                    ' Status "1" lets the approval proceed. The first cell of the answer holds the
                    ' queued screen XML. Each further column of the answer, from index 1 on, is
                    ' added to every row of the screen's first table by FnAssignToDS; an answer
                    ' with three columns adds its second and third.
                    If strchkapp(0) = "1" Then
                        dsOM = objthedll.FnXMLToDS(strchkapp(1))
                        ds1 = objthedll.FnXMLToDS(dsOM.Tables(0).Rows(0).Item(0))
                        ds = ds1.Copy
                        For intcnt = 1 To dsOM.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsOM.Tables(0).Columns(intcnt).ToString, dsOM.Tables(0).Rows(0).Item(intcnt))
                        Next
                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        StringXml = objthedll.FnDSToXML(ds)
                        ' The record update receives strchkapp(0), here "1", as the approval flag,
                        ' together with app "Y", sedit "N" and inthist 1.
                        StrLclRet = objDAL.FnUPDLnApplnReg(strScrID, strUnqID, StringXml, strLogDt, strUsrID, AllowOverride, sedit, inthist, strMnuID, strOPRTN, strlang, strchkapp(0))
                        If Not StrLclRet(0) = "-1" Then
                            strretval = "0"
                        End If
                        retvalun = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                        ' P003 when the record is updated and the queue entry removed, E001
                        ' otherwise. Either failure also makes the check below roll back.
                        If retvalun(0) = "-1" And strretval = "-1" Then
                            msgid = "P003"
                        Else
                            msgid = "E001"
                        End If
                        ' Addresses come from the incoming dsobj. Each row also gets the approval
                        ' columns from FnApprove and is stamped as operation "A", which calls
                        ' FnChkApprv again for every row.
                        lano = CStr(dsobj.Tables(strTblName).Rows(0).Item("LANo"))
                        straddxml = dsobj.Tables("SAM_tAddDetl").Rows(0).Item(0)
                        If Not straddxml = "" Then
                            ds = objthedll.FnXMLToDS(straddxml)
                            straddxml = objthedll.FnXMLInEltFrmt(ds)
                            ds = objthedll.FnXMLToDS(straddxml)
                            dsadd.Tables.Add("ITEMDET")
                            dradd = dsadd.Tables("ITEMDET").NewRow()
                            dsadd.Tables("ITEMDET").Rows.Add(dradd)
                            stradd = ""
                            For count = 0 To ds.Tables(0).Rows.Count - 1
                                For j = 0 To ds.Tables(0).Columns.Count - 1
                                    If count = 0 Then
                                        dsadd.Tables("ITEMDET").Columns.Add(ds.Tables(0).Columns(j).ColumnName)
                                    End If
                                    dsadd.Tables("ITEMDET").Rows(0).Item(j) = ds.Tables(0).Rows(count).Item(j)
                                Next
                                For intcnt = 1 To dsOM.Tables(0).Columns.Count - 1
                                    FnAssignToDS(dsadd, dsOM.Tables(0).Columns(intcnt).ToString, dsOM.Tables(0).Rows(0).Item(intcnt))
                                Next
                                straddxml = objthedll.FnXMLInAttrFrmt(dsadd)
                                StringXml = FnAssignAddsToDS("LNAPP", lano, "1", straddxml, strLogDate, strUsrID, strOPRTN)
                                stradd = stradd & StringXml
                            Next
                            stradd = Replace(stradd, "<NewDataSet>", "")
                            stradd = Replace(stradd, "</NewDataSet>", "")
                            stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                            StrLclRet = objadd.FuncSetToDB(strUnqID, stradd, "Y", "A")
                        End If
                        ' StrLclRet holds the address save result when addresses exist, and
                        ' otherwise the record update result. The commit also needs the record
                        ' update to have succeeded and the queue entry to have been deleted.
                        If StrLclRet(0) = "-1" And retvalun(0) = "-1" And strretval = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                    Else
                        ' For any status other than "1" this branch neither commits nor rolls
                        ' back. TxnFlag stays True, so Finally rolls the transaction back.
                        If strchkapp(0) = "2" Then
                            'Unauthorize reject
                            msgid = "P014"
                        Else
                            If strchkapp(0) = "3" Then
                                'Max approve reach
                                msgid = "P007"
                            Else
                                If strchkapp(0) = "4" Then
                                    'Invalid user authorization
                                    msgid = "V040"
                                Else
                                    If strchkapp(0) = "5" Then
                                        'Invalid user
                                        msgid = "P008"
                                    End If
                                End If
                            End If
                        End If
                    End If
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, msgid, "PROCESS", objthedll.FNReadResource(msgid, strlang, "MSG"))
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                Case "NF"
                    ' Draft save: FnInsertDraft runs in its own transaction, with P005 on success
                    ' and P026 as "validation" otherwise. strretval stays "-1", so the returned
                    ' status is the draft call's own.
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrLclRet = objDraft.FnInsertDraft(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, StringXml, strUsrID, strLogDate)

                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "-1"

                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strlang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If

                Case "GF"
                    ' Updates the draft whose key is strpkid, the HDU_PK_ID read from the screen.
                    ' Messages and the commit rule match the draft insert.
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrLclRet = objDraft.FnUpdateDraft(strUnqID, strpkid, strDispFlds, StringXml, strUsrID, strLogDate)
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strlang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If


                Case "R"
                    'Auth Reject
                    sedit = "R"
                    ' Reject runs the queue reject and a record update in one transaction. The
                    ' update gets sedit "R", with "R" also passed as the approval flag. Both calls
                    ' must return "-1" for P004 and a commit; otherwise E001 is appended and the
                    ' status is "0".
                    inthist = 0
                    strConn = objBConfg.GetCnStr
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                    If Not StrLclRet(0) = "-1" Then
                        strretval = "0"
                    End If
                    StrLclRet = objDAL.FnUPDLnApplnReg(strScrID, strUnqID, StringXml, strLogDt, strUsrID, AllowOverride, sedit, inthist, strMnuID, strOPRTN, strlang, "R")
                    If Not StrLclRet(0) = "-1" Then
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

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If
            End Select
            ' The status handed back is StrLclRet(0) from whichever call ran last in the case, or
            ' "0" when strretval marks a failed step. It overrides any StrRet(0) set inside the
            ' case. StrRet(1) is always rebuilt from dsobj and the accumulated StrErrMsg.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            If strretval = "-1" Then
                StrRet(0) = StrLclRet(0)
            Else
                StrRet(0) = "0"
            End If
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Runs on every exit. A transaction still open is rolled back before the connection
            ' closes.
            If (TxnFlag) Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles TextChanged on the customer id and joint id fields by looking up addresses for the
    ''' typed id with purpose "CUS". It parses the message itself rather than through FnAssgnEvToStr
    ''' and opens its own connection. No transaction begins here.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal Strctrlname As String, ByVal StrEventname As String, Optional ByVal blnAllowOverride As Boolean = False) As Object
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'To call FnFetchFrm UI
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Try
            Dim dscoln As New DataSet
            Dim dsadd As New DataSet
            Dim dtadd As New DataTable("SAM_tAddDetl")
            Dim drow As DataRow
            Dim Strval(2) As String
            Dim JointID As String
            ' The message is parsed with the screen schema into ColnEntVar and the local dscoln,
            ' and the event values are then read from ColnEntVar by name.
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dscoln, StrErrMsg, _ScrXmlSchema)

            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' strUnqID is first set to the user id, then extended with the screen id and the raw
            ' date-time, spaces kept.
            strUnqID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strBusnDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strUnqID = strUnqID & strScrID & strLogDt
            strConn = objBConfg.GetCnStr
            ' Both ids are read before branching, so both header tables need a row even when only
            ' one of the controls fired.
            strCusID = dscoln.Tables("LON_tLnApplnReg").Rows(0).Item("CusID")
            JointID = CStr(dscoln.Tables("LON_tLnApplnRegDetl").Rows(0).Item("JointID"))

            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Strval(0) = "-1"

            If Strctrlname = "TXTCusID" And StrEventname = "TextChanged" Then
                ' An empty id clears the member fields and both address values instead of running
                ' a lookup.
                If strCusID = "" Then
                    dscoln.Tables("TBLCONTROL").Rows(0).Item("Address") = ""

                    dscoln.Tables("LON_tLnApplnReg").Rows(0).Item("CusID") = ""
                    dscoln.Tables("LON_tLnApplnReg").Rows(0).Item("MemNo") = ""
                    dscoln.Tables("LON_tLnApplnReg").Rows(0).Item("Title") = ""
                    dscoln.Tables("LON_tLnApplnReg").Rows(0).Item("Initial") = ""
                    dscoln.Tables("LON_tLnApplnReg").Rows(0).Item("MemLName") = ""
                    dscoln.Tables("SAM_tAddDetl").Rows(0).Item("ADDRESS") = ""
                Else

                    ' On "-1", SAM_tAddDetl is replaced by a one-column table whose Address cell
                    ' holds the attribute-form address XML. The same string is copied into
                    ' TBLCONTROL.Address.
                    Strval = objAdds.FuncFetchAddDetail(strUnqID, strCusID, "CUS")
                    If Strval(0) = "-1" Then
                        dsadd = New DataSet
                        dsadd = objthedll.FnXMLToDS(Strval(1))
                        dtadd = New DataTable
                        dtadd.Columns.Add("Address", Type.GetType("System.String"))

                        drow = dtadd.NewRow()
                        dtadd.Rows.Add(drow)
                        dtadd.Rows(0).Item("Address") = objthedll.FnXMLInAttrFrmt(dsadd)
                        dtadd.TableName = "SAM_tAddDetl"

                        ' The old table is removed first because a DataSet cannot hold two tables
                        ' with the same name.
                        dscoln.Tables.Remove("SAM_tAddDetl")
                        dscoln.Tables.Add(dtadd)
                        dscoln.Tables("TBLCONTROL").Rows(0).Item("Address") = objthedll.FnXMLInAttrFrmt(dsadd)
                    Else
                        ' A failed lookup appends V025 with the CusID caption as its parameter,
                        ' clears CusID and returns status "0".
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tLnApplnReg", "CusID")
                        StrSubErrMsg = objthedll.FNReadResource("V025", strlang, "MSG")
                        StrSubErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, StrSubErrMsg)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V025", "VALIDATION", StrSubErrMsg)
                        dscoln.Tables("LON_tLnApplnReg").Rows(0).Item("CusID") = ""
                        Strval(0) = "0"
                    End If
                End If
                dscoln.DataSetName = "DETAIL"
            ElseIf Strctrlname = "TXTJointID" And StrEventname = "TextChanged" Then
                If JointID = "" Then
                    dscoln.Tables("LON_tLnApplnRegDetl").Rows(0).Item("JointID") = ""
                    dscoln.Tables("LON_tLnApplnRegDetl").Rows(0).Item("MemberNo") = ""
                    dscoln.Tables("LON_tLnApplnRegDetl").Rows(0).Item("AppFName") = ""
                    dscoln.Tables("LON_tLnApplnRegDetl").Rows(0).Item("AppLName") = ""
                    dscoln.Tables("TBLCONTROL").Rows(0).Item("NominAddr") = ""
                Else
                    ' The joint id follows the same pattern but writes NominAddr. The replacement
                    ' SAM_tAddDetl then has only a NominAddr column.
                    Strval = objAdds.FuncFetchAddDetail(strUnqID, JointID, "CUS")
                    If Strval(0) = "-1" Then
                        dsadd = New DataSet
                        dsadd = objthedll.FnXMLToDS(Strval(1))
                        dtadd = New DataTable
                        dtadd.Columns.Add("NominAddr", Type.GetType("System.String"))

                        drow = dtadd.NewRow()
                        dtadd.Rows.Add(drow)
                        dtadd.Rows(0).Item("NominAddr") = objthedll.FnXMLInAttrFrmt(dsadd)
                        dtadd.TableName = "SAM_tAddDetl"

                        dscoln.Tables.Remove("SAM_tAddDetl")
                        dscoln.Tables.Add(dtadd)

                        dscoln.Tables("TBLCONTROL").Rows(0).Item("NominAddr") = objthedll.FnXMLInAttrFrmt(dsadd)
                    Else
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tLnApplnRegDetl", "JointID")
                        StrSubErrMsg = objthedll.FNReadResource("V025", strlang, "MSG")
                        StrSubErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, StrSubErrMsg)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V025", "VALIDATION", StrSubErrMsg)
                        dscoln.Tables("LON_tLnApplnRegDetl").Rows(0).Item("JointID") = ""
                        Strval(0) = "0"
                    End If
                End If
                dscoln.DataSetName = "DETAIL"
            End If
            ' Other controls or events return the parsed data unchanged with status "-1".
            Strval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dscoln, StrErrMsg)
            Return Strval
        Catch ex As Exception
            Throw
        Finally
            If (TxnFlag) Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Prepares the first screen. The message is parsed once with the schema into ColnEntVar and
    ''' ds, and again without it into the event tables. The business date and branch then fill
    ''' BusnsDate, OprBrID and the header BrID. The status is always "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim strArr(2) As String
            ds = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, dscoln, dsOM, StrErrMsg)
            ' Here dscoln and dsOM are the class fields, so the values written into them stay
            ' available to later calls on this instance.
            ds.Tables("TBLCONTROL").Rows(0).Item("BusnsDate") = dscoln.Tables(0).Rows(0).Item("evBusnsDt")
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = dscoln.Tables(0).Rows(0).Item("evBrId")
            ds.Tables("LON_tLnApplnReg").Rows(0).Item("BrID") = dscoln.Tables(0).Rows(0).Item("evBrId")
            strArr(0) = "-1"
            strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return strArr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds its own key from the user id, screen id and date-time with spaces removed. It then
    ''' returns the list for strPurpose, serialized as XML.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim dscoln As New DataSet
        Dim ds As New DataSet
        Try
            ds = New DataSet
            objXMLMsg.FuncGetXMLString(strxml, dscoln, ds, StrErrMsg)
            strUsrID = CStr(dscoln.Tables(0).Rows(0).Item("evUsrId"))
            strScrID = CStr(dscoln.Tables(0).Rows(0).Item("evScrId"))
            strunqdt = CStr(dscoln.Tables(0).Rows(0).Item("evDateTime"))
            strunqdt = Replace(strunqdt, " ", "")
            strUnqID = strUsrID & strScrID & strunqdt
            ds = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, Nothing, Nothing)

            Return objthedll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Deletes the record for tag "D". The key values come from the header row of StringXml, which
    ''' FnAssgnEvToStr has just set.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            StrRet(0) = "-1"
            FnAssgnEvToStr(strXmlMsg, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Dim bRsTyp As Object
            Dim cu As Object
            Dim lrp As Object
            Dim ds As New DataSet
            ds = objthedll.FnXMLToDS(StringXml)
            bRsTyp = ds.Tables("LON_tLnApplnReg").Rows(0).Item("BrID")
            lrp = ds.Tables("LON_tLnApplnReg").Rows(0).Item("PrdID")
            cu = ds.Tables("LON_tLnApplnReg").Rows(0).Item("LANo")
            strXML = objthedll.FnDSToXML(ds)

            Select Case strOPRTN
                Case "D"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' A record that passes validation, or fails it but passes
                    ' FnLnApplnRegseditChk, is deleted. Queue entries go first and then the
                    ' record, in one transaction, so a failed record delete also rolls back the
                    ' queue deletion.
                    StrLclRet = objBL.FnRecValdtn(strXmlMsg)
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objDAL.FnDelLnApplnReg(strUnqID, strMnuID, strXML, strOPRTN, bRsTyp, lrp, cu, "LNAPP", strlang)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"))
                                StrLclRet(1) = StrErrMsg
                            Else
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        ' Only slot 0 is replaced, so slot 1 still holds the validator's message.
                        ' That message becomes StrErrMsg when the check fails too.
                        StrLclRet(0) = objDAL.FnLnApplnRegseditChk(strUnqID, bRsTyp, lrp, cu)
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                            TxnFlag = True
                            StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objDAL.FnDelLnApplnReg(strUnqID, strMnuID, strXML, strOPRTN, bRsTyp, lrp, cu, "LNAPP", strlang)
                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"))
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = StrLclRet(1)
                        End If
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If
                    StrRet(0) = StrLclRet(0)

            End Select
            ' For "D", StrRet(0) takes the delete status; for any other operation it keeps the
            ' "-1" set on entry.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            If (TxnFlag) Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region

#Region " Public GetSet Properties "
    '--------------------------------------------------------------------
    ' Purpose  : A property that returns the XMLCaption
    '--------------------------------------------------------------------
    Public Property ScrXmlCaption() As String
        Get
            ' Caption source for FnReadCaption when messages are parameterized; it is also copied
            ' to objBL before validation.
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the next value for strPurpose and returns the "Value" of its first row without calling
    ''' SetNextValue. If the answer has no table or row, the result is Nothing.
    ''' </summary>
    Public Function FuncGenLAno(ByVal strunqid As String, ByVal strPurpose As String) As String
        Dim CronVal As String
        Try
            Dim dsTemp As New DataSet
            Dim dsVal As New DataSet
            With objSeqGen
                dsTemp = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, ""))
                If dsTemp.Tables.Count > 0 Then
                    If dsTemp.Tables(0).Rows.Count > 0 Then
                        CronVal = dsTemp.Tables(0).Rows(0).Item("Value")

                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally

        End Try
        Return CronVal
    End Function

    ''' <summary>
    ''' Reads the next value and passes it to SetNextValue. The result is the "Value" that
    ''' SetNextValue reports, which the save compares with the LANo on screen. If the first answer
    ''' has no table or row, the result is Nothing.
    ''' </summary>
    Public Function FuncSetLAno(ByVal strunqid As String, ByVal strPurpose As String) As String
        Dim CronValo As String
        Try
            Dim dsTemp As New DataSet
            Dim dsVal As New DataSet
            Dim CronVal As String
            With objSeqGen
                dsTemp = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, ""))
                If dsTemp.Tables.Count > 0 Then
                    If dsTemp.Tables(0).Rows.Count > 0 Then
                        CronVal = dsTemp.Tables(0).Rows(0).Item("Value")
                        dsVal = objthedll.FnXMLToDS(.SetNextValue(strunqid, CronVal, strPurpose, "", ""))
                        CronValo = dsVal.Tables(0).Rows(0).Item("Value")

                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally

        End Try
        Return CronValo
    End Function


    ''' <summary>
    ''' Stamps one address fragment with bookkeeping columns for the given operation and returns it
    ''' in attribute form. Every call adds CRTDBY and CRTDDT; an operation other than "NC", "GC",
    ''' "MC" or "A" gets only those two. For example, "MC" with AccessdBy "u" and AccessdDt "d" adds
    ''' LSTMODBY=u, LSTMODDT=d, CRTDBY=u and CRTDDT=d.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, _
                                    ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, _
                                    ByVal Oprtn As String) As String
        Try
            Dim dsmodi As New DataSet
            Dim dttbl As New DataTable
            Dim strval(2) As String
            dsmodi = objthedll.FnXMLToDS(strAddsXml)
            ' For a new or draft-confirm save, approval status "0" marks the row auto-approved
            ' ("Auto", the access date, APPROVE "Y"). Any other status leaves it pending, with a
            ' blank approver, APPROVE "N" and SENDTOEDIT "Y".
            If Oprtn = "NC" Or Oprtn = "GC" Then
                strval = objuna.FnChkApprv(strUnqID, strMnuID)
                If strval(0) = "0" Then
                    FnAssignToDS(dsmodi, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsmodi, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsmodi, "APPROVE", "Y")
                    FnAssignToDS(dsmodi, "REJECT", "N")
                    FnAssignToDS(dsmodi, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(dsmodi, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsmodi, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsmodi, "APPROVE", "N")
                    FnAssignToDS(dsmodi, "REJECT", "")
                    FnAssignToDS(dsmodi, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsmodi, "PURPOSE", Purp)
                FnAssignToDS(dsmodi, "ID", KeyFldID)
                FnAssignToDS(dsmodi, "SUBID", SubID)
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsmodi, "LSTMODBY", AccessdBy)
                FnAssignToDS(dsmodi, "LSTMODDT", AccessdDt)
            ElseIf Oprtn = "A" Then
                strval = objuna.FnChkApprv(strUnqID, strMnuID)
                If strval(0) = "0" Then
                    FnAssignToDS(dsmodi, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsmodi, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsmodi, "APPROVE", "Y")
                    FnAssignToDS(dsmodi, "REJECT", "N")
                    FnAssignToDS(dsmodi, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(dsmodi, "APPROVE", "Y")
                    FnAssignToDS(dsmodi, "REJECT", "N")
                    FnAssignToDS(dsmodi, "SENDTOEDIT", "N")
                End If
                FnAssignToDS(dsmodi, "PURPOSE", Purp)
                FnAssignToDS(dsmodi, "ID", KeyFldID)
                FnAssignToDS(dsmodi, "SUBID", SubID)
            End If
            ' FnAssignToDS writes into every row of the first table, so a fragment holding several
            ' rows gets the same values on each.
            FnAssignToDS(dsmodi, "CRTDBY", AccessdBy)
            FnAssignToDS(dsmodi, "CRTDDT", AccessdDt)
            strXML = objthedll.FnXMLInAttrFrmt(dsmodi)
            Return strXML
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Parses the message twice: once with the schema into Coln and DSScr for the screen tables,
    ''' and once without it into dscoln for the event values. It then copies the values the other
    ''' methods read from fields.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln As Collection(), ByRef DSScr As DataSet)
        '-----------------------------------------------------------------------------------------------------
        ' Purpose  : To assign Screen related information of a collection to local variables
        '-----------------------------------------------------------------------------------------------------
        Try
            DSScr = New DataSet
            Dim dsEvVal As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DSScr, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXML, dscoln, dsEvVal, StrErrMsg)
            strUsrID = CStr(dscoln.Tables(0).Rows(0).Item("evUsrId"))
            strScrID = CStr(dscoln.Tables(0).Rows(0).Item("evScrId"))
            strOPRTN = CStr(dscoln.Tables(0).Rows(0).Item("evOprtnTag"))
            strMnuID = CStr(dscoln.Tables(0).Rows(0).Item("evMnuId"))
            strBusnDt = CStr(dscoln.Tables(0).Rows(0).Item("evBusnsDt"))
            strLogDt = CStr(dscoln.Tables(0).Rows(0).Item("evDateTime"))
            strLogDate = CStr(dscoln.Tables(0).Rows(0).Item("evDateTime"))
            strunqdt = CStr(dscoln.Tables(0).Rows(0).Item("evDateTime"))
            strunqdt = Replace(strunqdt, " ", "")
            ' The first table of the screen dataset names the header table used everywhere else.
            ' The next line throws if that table has no LANo column.
            strTblName = DSScr.Tables(0).TableName
            strKyFlds = DSScr.Tables(strTblName).Columns("LANo").ColumnName
            ' Joins the three key fields with "|". For example, BrID "01", PrdID "HL" and LANo
            ' "105" give "01|HL|105", the key used for every queue and draft call.
            strScrMVal = CStr(DSScr.Tables(strTblName).Rows(0).Item("BrID") + "|" _
                     + DSScr.Tables(strTblName).Rows(0).Item("PrdID") + "|" + DSScr.Tables(strTblName).Rows(0).Item("LANo"))
            StringXml = objthedll.FnDSToXML(DSScr)
            strConn = objBConfg.GetCnStr
            ' Built from the user id, menu id and spaceless date-time, so each request gets its
            ' own connection key.
            strUnqID = strUsrID & strMnuID & strunqdt
            strpkid = CStr(DSScr.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
            strlang = CStr(dscoln.Tables(0).Rows(0).Item("evUsrBrwLang"))
            DSScr.Tables("TBLCONTROL").Rows(0).Item("BusnsDate") = dscoln.Tables(0).Rows(0).Item("evBusnsDt")
            StrOprBrID = CStr(dscoln.Tables(0).Rows(0).Item("evBrId"))
            ' Joined with no separator: Initial "X", Title "Y" and MemLName "Z" give "XYZ", the
            ' display text stored with queue and draft entries.
            strDispFlds = DSScr.Tables(strTblName).Rows(0).Item("Initial") + DSScr.Tables(strTblName).Rows(0).Item("Title") + DSScr.Tables(strTblName).Rows(0).Item("MemLName")

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Replaces, or with Uppend appends to, the INNERTEXT of every entry whose NAME matches. If no
    ''' entry matches, nothing changes.
    ''' </summary>
    Private Function FnChangeColValues(ByVal ItemName As String, ByVal ItemValue As String, Optional ByVal Uppend As Boolean = False)
        Try
            Dim iCnt As Integer
            Dim objTmp As Object

            For iCnt = 0 To UBound(ColnEntVar)
                'find the item name
                If ColnEntVar(iCnt)("NAME") = ItemName Then
                    'assign the value
                    objTmp = ColnEntVar(iCnt)("INNERTEXT")
                    ' Collection items are read-only through the indexer, so the value is removed
                    ' and added back under the same key. With Uppend, "AB" plus "C" gives "ABC".
                    ColnEntVar(iCnt).Remove("INNERTEXT")
                    If Uppend Then
                        ColnEntVar(iCnt).Add(objTmp + ItemValue, "INNERTEXT", Nothing, Nothing)
                    Else
                        ColnEntVar(iCnt).Add(ItemValue, "INNERTEXT", Nothing, Nothing)
                    End If
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Works only on the first table of DSet. Rows in other tables are never touched.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        '----------------------------------------------------------------------------------------------
        'Purpose : To assign value to a column of a dataset - if column does not exists then create one
        '----------------------------------------------------------------------------------------------
        Try
            Dim blnFound As Boolean = False
            Dim dcNew As New DataColumn
            Dim i As Integer
            'Lets see if the column exist
            For i = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                    blnFound = True
                    Exit For
                End If
            Next
            ' A missing column is added as String. The existing rows then hold DBNull in it until
            ' the loop below fills them.
            If Not blnFound Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            ' Every row receives the same value, so a table with three rows gets it three times.
            ' With no rows, only the column is added.
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmName = "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    '-------------------------------------------------------------------------------------------------
    ' Purpose : A property that returns the Screen XML Schema
    '-------------------------------------------------------------------------------------------------
    Public Property ScrXmlSchema() As String
        Get
            ' Passed to FuncGetXMLString when the message is parsed, and copied to objBL and
            ' objDAL before validation and writes.
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property


    Public Property ParentScrId() As String
        '** Sets Parent Screen Id to the current Screen class in order to
        '** update Screen Ids
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    Public Property ParentMnuId() As String
        '** Sets Parent Screen Id to the current Screen class in order to
        '** update Screen Ids
        Get
            ' A non-empty value makes the new and modify saves queue ParentXML under this menu id
            ' first, when no entry exists there for the same key.
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    Public Property ParentXML() As String
        '** Sets Parent Screen Id to the current Screen class in order to
        '** update Screen Ids
        Get
            ' Payload queued under ParentMnuId, written ahead of the current screen's own queue
            ' entry.
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
#End Region


End Class
