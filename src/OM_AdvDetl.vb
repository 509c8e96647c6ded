#Region "Namespace"

Imports System
Imports System.Data
Imports System.Xml
Imports BS = WELNONO.WELNONOGEN.clsWELNONOGEN
Imports TTSTR = WELNONOFRW.FRW.TTDeveloper.StrManip
Imports TXN = TTDataAccess.FRW.TTDataAccess.DAComCon
Imports TTDRF = WELNONOFRW.FRW.TTDraft.DAL_Draft
Imports TTXML = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports TTSEQ = WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
Imports CONF = WELNONOFRW.FRW.CBS_Config.CBS_Config
Imports TTUNA = WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
Imports BL = WELNONO.BL_Loans.BL_AdvDetl
Imports DAL = WELNONO.DAL_Loans.DAL_AdvDetl
Imports SM = WELNONO.DAL_WELNONO.clsWELNONO

#End Region

#Region "OM Class"

''' <summary>
''' Handles records of table SAM_tAdvDetl keyed by BrID and AdvID. Each public entry point takes an
''' XML message and unpacks it into ColnEntVar and a DataSet. It then branches on the operation tag
''' read from that message and calls the validation, data, unauthorized-store, draft and address
''' objects. It returns a string array whose element 0 is a status code and whose element 1 is the
''' response XML built by FuncSetXMLString. All working values live in instance fields, so two
''' overlapping calls on one instance would overwrite each other's values.
''' </summary>
Public Class OM_AdvDetl

#Region "Variable declaration"
    ''' <summary>
    ''' Working DataSet for FnSetToDB, FnRtnListItem and FnCallFrmUIEvent. FnAssgnEvToStr fills it
    ''' ByRef, and every FnSetToDB response, including the "A" branch's, is serialized from it.
    ''' </summary>
    Dim ds As New DataSet
    Dim dsNxtVal As New DataSet
    Dim dsSetVal As New DataSet
    Dim dr As DataRow
    ''' <summary>
    ''' Record ID taken from the request row. In FnSetToDB's create branch it is replaced by the
    ''' value FuncchkAdvId claims, and the address writes use whatever it holds at that point.
    ''' </summary>
    Dim AdvId As String
    Dim strXML As String
    Dim strScrID As String
    Dim strUsrID As String
    ''' <summary>
    ''' Operation tag read from evOprtnTag. The Select Case blocks in FnFetchFrmDB and FnSetToDB
    ''' dispatch on it, so FnAssgnEvToStr must run before either switch.
    ''' </summary>
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDate As String
    Dim StringXml As String
    ''' <summary>
    ''' Key for the unauthorized and draft stores: BrID, a pipe, then AdvID. For example, BrID "01"
    ''' and AdvID "77" give "01|77".
    ''' </summary>
    Dim strScrMVal As String
    Dim strTblName As String
    Dim strConn As String
    ''' <summary>
    ''' Connection key built in FnAssgnEvToStr. It is passed to FuncCreateConnection, to every data
    ''' call in a method and to FuncCloseConnection in the Finally blocks.
    ''' </summary>
    Dim strUnqID As String
    Dim strpkid As String
    ''' <summary>
    ''' Business date from evBusnsDt. It is copied into TBLCONTROL.Busnsdt of the working DataSet
    ''' after parsing.
    ''' </summary>
    Dim StrBusnsdt As String
    ''' <summary>
    ''' Environment entries parsed from the incoming message, with keys such as evMnuId and
    ''' evOprtnTag. They are read with FnRtnEntColValue, changed with FnChngEntColValues and passed
    ''' back into FuncSetXMLString so the response carries them.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim dsobj As New DataSet
    ''' <summary>
    ''' Result array returned by most branches. Element 0 is the status the caller sees; this class
    ''' writes "-1" after success and "0" after failure. Element 1 is the response XML. Several
    ''' branches replace the whole array with a callee's returned array.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrLclRet(2) As String
    Dim StrUnRet(2) As String
    Dim StrAppRet(2) As String
    Dim TxnFlag As Boolean = False
    Dim strlang As String
    ''' <summary>
    ''' Message accumulator. FuncAppendMessage returns it with one more entry. Because it is a
    ''' field, messages from earlier calls on the same instance stay in it unless a branch replaces
    ''' it outright with a returned message.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"

    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    Dim objsys As New SM
    Dim objBL As New BL
    Dim objDAL As New DAL
    Dim objthedll As New TTSTR
    Dim objDATxn As New TXN
    Dim objDraft As New TTDRF
    Dim objXMLMsg As New TTXML
    Dim objSeqGen As New TTSEQ
    Dim objBConfg As New CONF
    Dim objuna As New TTUNA
    Dim ObjWELNONO As New SM
    Dim objBSGen As New BS
    Dim dsTmp As New DataSet
    Dim StrMsgParam As String
    Dim StrBrId As String

    Dim stradd As String
    Dim i As Integer
    Dim j As Integer
    ''' <summary>
    ''' Scratch DataSet whose ITEMDET table holds a single row, used to serialize one address row at
    ''' a time in FnSetToDB. FnFetchFrmDB's "H" branch also loads address history into it.
    ''' </summary>
    Dim dsadd As New DataSet
    Dim objadd As New DAL_Address
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    ''' <summary>
    ''' Operator branch from evBrId. It is passed to the unauthorized-store and draft calls together
    ''' with strScrMVal.
    ''' </summary>
    Dim StrOprBrId As String
    ''' <summary>
    ''' Value of AdvLName from the request row. It is passed as the display field to FnInsertUnAuth,
    ''' FnUpdateUnAuth, FnInsertDraft and FnUpdateDraft.
    ''' </summary>
    Dim StrDispFld As String
    Dim dsStat As New DataSet
    Dim StrRetLcl(2) As String
    Dim Ret(2) As String
    Dim dsDesc As New DataSet
    Dim dsRtn As New DataSet
    ''' <summary>
    ''' Commit decision for FnSetToDB. It starts each call at "-1", and any failed step sets it to
    ''' "0". Nothing sets it back within a call, so one failure leads to rollback and usually the
    ''' E001 message.
    ''' </summary>
    Dim StrCommitFld As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    Dim strtxnflag As String
    Dim dsAddUpd As New DataSet
    Dim dsAddRef As New DataSet
#End Region

#Region "Set to DB Function"

    ''' <summary>
    ''' Loads data for display according to the operation tag and returns status and response XML.
    ''' Shared preparation parses the message into dsRtn, fills the environment fields, derives the
    ''' record key and opens the connection. Each Case then validates and replaces parts of dsRtn
    ''' from the description, unauthorized, main-table, view, history or draft sources. Whatever
    ''' dsRtn and StrErrMsg hold afterwards is serialized. The Finally block closes the connection
    ''' on every path, including a rethrown exception.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()
        Try
            Dim dsStr3 As New DataSet
            Dim dsStr4 As New DataSet
            Dim dasnbus As New clsDALBusnValidation
            Dim dsTmp1 As New DataSet
            Dim dsFetch As New DataSet
            Dim dt As New DataTable
            Dim dsHist As New DataSet
            ' dsRtn is filled here. FnAssgnEvToStr parses the same message again into dsobj; its
            ' role is setting strUnqID, strOPRTN and the other environment fields read below.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            Call FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            ' strTblName is read back from the table found by that name, so it always equals
            ' "SAM_tAdvDetl". Lookups by strTblName and by the literal name therefore reach the
            ' same table.
            strTblName = dsRtn.Tables("SAM_tAdvDetl").TableName
            StrBrId = dsRtn.Tables("SAM_tAdvDetl").Rows(0)("BrID")
            ' The key is built from row 0, so the request must carry at least one SAM_tAdvDetl
            ' row. For example, BrID "01" and AdvID "77" give "01|77".
            strScrMVal = dsRtn.Tables(strTblName).Rows(0)("BrID") + "|" + dsRtn.Tables(strTblName).Rows(0)("AdvID")
            AdvId = dsRtn.Tables(strTblName).Rows(0)("AdvId")
            ' HDU_PK_ID from the control-definition table is the key passed to FnGETUnAuth,
            ' FnGetHist and FnGetDraft below.
            strpkid = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            StrDispFld = dsRtn.Tables("SAM_tAdvDetl").Rows(0)("AdvLName")
            ' Depends on StrBusnsdt, which FnAssgnEvToStr set from evBusnsDt, so this line must
            ' stay after that call.
            dsRtn.Tables("TBLCONTROL").Rows(0)("Busnsdt") = StrBusnsdt
            ' Opened only after parsing because strUnqID and strConn both come from
            ' FnAssgnEvToStr.
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN
                ' Validates the entered data. On success it fills AdvId with FuncGenAdvId, which
                ' reads the next sequence value without calling SetNextValue. FnSetToDB's "NC" and
                ' "GC" branch later claims a value with FuncchkAdvId and reports if it differs
                ' from this one.
                Case "N"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' FuncSetXMLString rebuilds the message from ColnEntVar and the current dsRtn,
                    ' so the validator sees what was parsed. A "0" in element 0 means failure,
                    ' with the message in element 1.
                    StrLclRet = objBL.FnRecValdtn(objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg), strUnqID)
                    If StrLclRet(0) = "0" Then
                        StrRet(0) = "0"
                        StrErrMsg = StrLclRet(1)
                    Else
                        dsRtn.Tables(strTblName).Rows(0)("AdvId") = FuncGenAdvId(strUnqID, "AdvId")
                        ' Branch description lookup. On "-1" the BrName column is renamed DBrID so
                        ' its value can be copied by column name. DBrID is added to dsRtn's table
                        ' first if absent, because assigning to a column a DataRow does not have
                        ' throws.
                        Ret = objDAL.FnGetDescFldBr(strUnqID, StrBrId)
                        If Ret(0) = "-1" Then
                            dsDesc = objthedll.FnXMLToDS(Ret(1))
                            dsDesc.Tables(0).TableName = "SAM_tAdvDetl"
                            dsDesc.Tables("SAM_tAdvDetl").Columns("BrName").ColumnName = "DBrID"
                            If Not dsRtn.Tables("SAM_tAdvDetl").Columns.Contains("DBrID") Then
                                dsRtn.Tables("SAM_tAdvDetl").Columns.Add("DBrID")
                            End If
                            dsRtn.Tables("SAM_tAdvDetl").Rows(0)("DBrID") = dsDesc.Tables("SAM_tAdvDetl").Rows(0)("DBrID")
                        End If
                        StrRet(0) = "-1"
                        ' On success StrErrMsg is replaced by the validator's element 1, not
                        ' appended to.
                        StrErrMsg = StrLclRet(1)

                    End If
                ' Runs validation, then FnChkExists. The record then comes from the unauthorized
                ' store when an entry exists there, otherwise from the main table via Fngetdata.
                ' In both cases the modification status in ColnEntVar is refreshed from
                ' FnFetchRecStatus, and description columns are added afterwards.
                Case "M"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnRecValdtn(objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg), strUnqID)
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrRet(0) = "0"
                    Else
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg))
                            If StrLclRet(0) = "0" Then
                                StrErrMsg = StrLclRet(1)
                                StrRet(0) = "0"
                            Else
                                ' StrRet is replaced by this call's result. "6" only appends P009
                                ' and is returned as the status. "0" falls through to the
                                ' main-table load. Any other value is treated as a found entry.
                                StrRet = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                                If StrRet(0) = "6" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strlang, "MSG"))
                                ElseIf StrRet(0) <> "0" Then
                                    ' The returned XML is nested: row 0, column 0 of the first
                                    ' table holds the entry's own XML. That XML becomes the new
                                    ' dsRtn and replaces everything parsed from the request,
                                    ' including TBLCONTROL.
                                    dsFetch = objthedll.FnXMLToDS(StrRet(1))
                                    dsRtn = objthedll.FnXMLToDS(dsFetch.Tables(0).Rows(0)(0))
                                    If (dsRtn.Tables(0).Rows.Count > 0) Then
                                        ' The last two arguments differ by source. They are
                                        ' "N","N" for entries from the unauthorized store (here
                                        ' and in "U"), and "Y","N" where the row comes from the
                                        ' main table, view or history.
                                        Call objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                                        If strOPRTN = "M" Then
                                            StrRetLcl = objDAL.FnFetchRecStatus(strUnqID, StrBrId, AdvId)
                                            If StrRetLcl(0) = "-1" Then
                                                dsStat = objthedll.FnXMLToDS(StrRetLcl(1))
                                                ' Copies the status row's SendToEdit, LstModBy and
                                                ' LstModDt into evRecModifiedStatus, evModifiedBy
                                                ' and evModifiedDate so the response reflects the
                                                ' stored record. The same block recurs in the "U",
                                                ' "V" and "H" branches.
                                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))
                                            End If
                                        End If
                                        StrRet(0) = "-1"
                                    End If
                                Else
                                    ' No unauthorized entry, so the main-table row is read by
                                    ' AdvId alone. An empty result gives V017 and status "0".
                                    Dim Str() As String = objDAL.Fngetdata(strUnqID, AdvId)
                                    dsTmp = objthedll.FnXMLToDS(Str(1))
                                    If dsTmp.Tables.Count > 0 Then
                                        ' Copied because a DataTable still owned by dsTmp cannot
                                        ' be added to dsRtn. The copy replaces the request's
                                        ' SAM_tAdvDetl table.
                                        dt = dsTmp.Tables(0).Copy()
                                        dsRtn.Tables.Remove("SAM_tAdvDetl")
                                        dsRtn.Tables.Add(dt)
                                        Dim dsAddFet As New DataSet
                                        ' Address rows keyed by AdvId. When found, they are
                                        ' reformatted with FnXMLInAttrFrmt and stored in
                                        ' TBLCONTROL.Address, the field FnSetToDB later reads
                                        ' back.
                                        Dim StrAddDtl() As String = objadd.FuncFetchAddDetail(strUnqID, AdvId, "AdvId")
                                        If StrAddDtl(0) = "-1" Then
                                            dsAddFet = New DataSet
                                            dsAddFet = objthedll.FnXMLToDS(StrAddDtl(1))
                                            dsRtn.Tables("TBLCONTROL").Rows(0)("Address") = objthedll.FnXMLInAttrFrmt(dsAddFet)
                                        End If

                                        dsRtn.Tables("TBLCONTROL").Rows(0)("Busnsdt") = StrBusnsdt
                                        Call objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                                        If strOPRTN = "M" Then
                                            StrRetLcl = objDAL.FnFetchRecStatus(strUnqID, StrBrId, AdvId)
                                            If StrRetLcl(0) = "-1" Then
                                                dsStat = objthedll.FnXMLToDS(StrRetLcl(1))
                                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))
                                            End If
                                        End If
                                        StrRet(0) = "-1"
                                    Else
                                        StrRet(0) = "0"
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strlang, "MSG"))
                                    End If
                                End If
                            End If
                            ' Runs after the FnChkExists check whatever its outcome, as long as
                            ' validation passed. It renames BrName and AdvocateName to DBrID and
                            ' DAdvID and copies both into dsRtn's row 0, adding the columns when
                            ' the loaded table lacks them.
                            Ret = objDAL.FnGetDescFld(strUnqID, StrBrId, AdvId)
                            If Ret(0) = "-1" Then
                                dsDesc = objthedll.FnXMLToDS(Ret(1))
                                dsDesc.Tables(0).TableName = "SAM_tAdvDetl"
                                dsDesc.Tables("SAM_tAdvDetl").Columns("BrName").ColumnName = "DBrID"
                                dsDesc.Tables("SAM_tAdvDetl").Columns("AdvocateName").ColumnName = "DAdvID"
                                If Not dsRtn.Tables("SAM_tAdvDetl").Columns.Contains("DBrID") Then
                                    dsRtn.Tables("SAM_tAdvDetl").Columns.Add("DBrID")
                                End If
                                If Not dsRtn.Tables("SAM_tAdvDetl").Columns.Contains("DAdvID") Then
                                    dsRtn.Tables("SAM_tAdvDetl").Columns.Add("DAdvID")
                                End If
                                dsRtn.Tables("SAM_tAdvDetl").Rows(0)("DBrID") = dsDesc.Tables("SAM_tAdvDetl").Rows(0)("DBrID")
                                dsRtn.Tables("SAM_tAdvDetl").Rows(0)("DAdvID") = dsDesc.Tables("SAM_tAdvDetl").Rows(0)("DAdvID")
                            End If
                        End If
                    End If
                ' Reads the pending entry by HDU_PK_ID with FnGETUnAuth rather than by strScrMVal.
                ' No validation runs, and any result other than "-1" yields V017 with status "0".
                Case "U"
                    strpkid = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim Str() As String = objuna.FnGETUnAuth(strUnqID, strpkid)
                    If Str(0) = "-1" Then
                        ' Two parses because the entry's XML sits in row 0, column 0 of the outer
                        ' result.
                        dsRtn = objthedll.FnXMLToDS(Str(1))
                        dsRtn = objthedll.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0))
                        Call objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                        ' AdvId and StrBrId still come from the request, not from the loaded
                        ' entry.
                        StrRetLcl = objDAL.FnFetchRecStatus(strUnqID, StrBrId, AdvId)
                        If StrRetLcl(0) = "-1" Then
                            dsStat = objthedll.FnXMLToDS(StrRetLcl(1))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))
                        End If
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strlang, "MSG"))
                        StrRet(0) = "0"
                    End If
                ' Uses the same validation and existence checks as "M", then FnViewdata supplies
                ' the row. It never consults the unauthorized store. A result other than "-1"
                ' passes its element 1 back as the whole message.
                Case "V"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnRecValdtn(objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg), strUnqID)
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrRet(0) = "0"
                    Else
                        StrLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg))
                        If StrLclRet(0) = "0" Then
                            StrErrMsg = StrLclRet(1)
                            StrRet(0) = "0"
                        Else
                            ' FnViewdata receives the schema through this property, so it is set
                            ' just before the call.
                            objDAL.ScrXmlSchema = _ScrXmlSchema
                            Dim StrViews() As String = objDAL.FnViewdata(strScrID, strUnqID, StrBrId, AdvId, strlang)
                            If StrViews(0) <> "-1" Then
                                StrRet(0) = "0"
                                StrErrMsg = StrViews(1)
                            Else
                                Dim dsAddFet As New DataSet
                                dsTmp = objthedll.FnXMLToDS(StrViews(1))
                                ' Copied because dsTmp still owns the table. The copy replaces the
                                ' request's SAM_tAdvDetl table.
                                dt = dsTmp.Tables(0).Copy()
                                dsRtn.Tables.Remove("SAM_tAdvDetl")
                                dsRtn.Tables.Add(dt)
                                Dim StrAddDtl() As String = objadd.FuncFetchAddDetail(strUnqID, AdvId, "AdvId")
                                If StrAddDtl(0) = "-1" Then
                                    dsAddFet = New DataSet
                                    dsAddFet = objthedll.FnXMLToDS(StrAddDtl(1))
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("Address") = objthedll.FnXMLInAttrFrmt(dsAddFet)
                                End If

                                dsRtn.Tables("TBLCONTROL").Rows(0)("Busnsdt") = StrBusnsdt
                                Call objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                                StrRetLcl = objDAL.FnFetchRecStatus(strUnqID, StrBrId, AdvId)
                                If StrRetLcl(0) = "-1" Then
                                    dsStat = objthedll.FnXMLToDS(StrRetLcl(1))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))
                                End If
                                StrRet(0) = "-1"
                            End If
                        End If
                    End If
                ' Only an exact "-1" from validation lets history load. FnGetHist is keyed by
                ' HDU_PK_ID, while address history comes from FuncFetchAddDetail_H keyed by AdvId.
                Case "H"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnRecValdtn(objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg), strUnqID)
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrRet(0) = "0"
                    Else
                        Dim Str() As String = objDAL.FnGetHist(strUnqID, strpkid)
                        If Str(0) = "-1" Then
                            dsHist = objthedll.FnXMLToDS(Str(1))
                            Dim StrAddDtl() As String = objadd.FuncFetchAddDetail_H(strUnqID, AdvId, "AdvId")
                            ' Address history is applied for any result other than "0". The table
                            ' is renamed ITEMDET, the name used for address rows elsewhere in this
                            ' class, before it is formatted into TBLCONTROL.Address.
                            If StrAddDtl(0) <> "0" Then
                                dsadd = objthedll.FnXMLToDS(StrAddDtl(1))
                                dsadd.Tables(0).TableName = "ITEMDET"
                                strXML = objthedll.FnXMLInAttrFrmt(dsadd)
                                dsRtn.Tables("TBLCONTROL").Rows(0)("Address") = strXML
                            End If
                            dsRtn.Tables.Remove("SAM_tAdvDetl")
                            ' The history row replaces the request's SAM_tAdvDetl table. Copy is
                            ' needed because dsHist still owns the original.
                            dsRtn.Tables.Add(dsHist.Tables("SAM_tAdvDetl").Copy)
                            Call objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                            StrRetLcl = objDAL.FnFetchRecStatus(strUnqID, StrBrId, AdvId)
                            If StrRetLcl(0) = "-1" Then
                                dsStat = objthedll.FnXMLToDS(StrRetLcl(1))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))
                            End If
                            StrRet(0) = "-1"
                        Else
                            ' History lookup failed, so its element 1 becomes the whole message.
                            StrErrMsg = Str(1)
                            StrRet(0) = "0"
                        End If

                    End If
                ' Loads a saved draft by HDU_PK_ID. The outer XML's row 0, column 0 holds the
                ' draft's own XML, which replaces all of dsRtn. HDU_PK_ID is then written back so
                ' the response keeps the key from the request.
                Case "G"
                    strpkid = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim Str() As String = objDraft.FnGetDraft(strUnqID, strpkid)
                    dsRtn = objthedll.FnXMLToDS(Str(1))
                    If dsRtn.Tables.Count > 0 Then
                        If dsRtn.Tables(0).Rows.Count > 0 Then
                            dsRtn = objthedll.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0))
                            dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strpkid
                            StrRet(0) = "-1"
                        Else
                            StrRet(0) = "0"
                        End If
                    End If
            End Select
            ' The response is built from whatever dsRtn and StrErrMsg hold after the branch, on
            ' failures as well as successes.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Runs on every exit, so the connection opened above is closed even when a callee
            ' throws.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Writes the request according to the operation tag and returns status and response XML; the
    ''' "A" branch returns StrLclRet instead. Branches that change data open a read-uncommitted
    ''' transaction and record each step's failure in StrCommitFld. They commit only if every step
    ''' left it at "-1". AllowOverride is only handed through to FnUPDAdvDetl. The connection is
    ''' closed in Finally on every path.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim StrTaskVals As String
        Dim Process As String
        Try
            Dim Ret() As String
            Dim StrTagVals As String
            Dim dsStr4 As New DataSet
            Dim dsAprv As New DataSet
            Dim dsStr3 As New DataSet
            Dim dsIns As New DataSet
            Dim drAdd As DataRow
            Dim StrAddXml As String
            Dim intRow As Integer
            Dim intCol As Integer
            ' Both values are reset on each call because they are fields. StrRet may still hold a
            ' previous call's values, and StrCommitFld must start at success.
            StrRet(0) = "-1"
            StrCommitFld = "-1"
            ' Fills ds and every environment field. It must come first because strOPRTN, strUnqID
            ' and the user and timestamp values used below all come from it.
            Call FnAssgnEvToStr(XMLStr, ColnEntVar, ds)
            strTblName = ds.Tables("SAM_tAdvDetl").TableName
            StrBrId = ds.Tables("SAM_tAdvDetl").Rows(0)("BrID")
            strScrMVal = ds.Tables(strTblName).Rows(0)("BrID") + "|" + ds.Tables(strTblName).Rows(0)("AdvID")
            AdvId = ds.Tables(strTblName).Rows(0)("AdvId")
            strpkid = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            StrDispFld = ds.Tables("SAM_tAdvDetl").Rows(0)("AdvLName")
            StringXml = objthedll.FnDSToXML(ds)
            ds.Tables("TBLCONTROL").Rows(0)("Busnsdt") = StrBusnsdt
            tranmode1 = objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN
                ' Creates a record. The raw request is validated first. Then FuncchkAdvId claims
                ' an ID and the transaction starts. The row is inserted with flags chosen by
                ' FnChkApprv, address rows are written and the request is stored in the
                ' unauthorized store. For "GC" the source draft is also deleted. Any failing step
                ' flips StrCommitFld and everything is rolled back.
                Case "NC", "GC"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnRecValdtn(XMLStr, strUnqID)
                    If StrLclRet(0) = "-1" Then
                        ' If the claimed value differs from the request's AdvID, the row,
                        ' StringXml and strScrMVal are updated and P010 is appended with the field
                        ' caption and the new ID. The request's AdvID was proposed earlier by
                        ' FuncGenAdvId. For example, request "15" and claimed "16" give a message
                        ' ending in " 16".
                        AdvId = FuncchkAdvId(strUnqID, "AdvID")
                        If ds.Tables(0).Rows(0)("AdvID") <> AdvId Then
                            ds.Tables(0).Rows(0)("AdvID") = AdvId
                            StringXml = objthedll.FnDSToXML(ds)
                            strScrMVal = ds.Tables(strTblName).Rows(0)("BrID") + "|" + ds.Tables(strTblName).Rows(0)("AdvID")
                            ' The caption for AdvID is read from ScrXmlCaption and passed twice,
                            ' joined by a pipe, to fill the P010 template.
                            StrMsgParam = TTXML.FnReadCaption(ScrXmlCaption, strTblName, "AdvID")
                            StrMsgParam = TTXML.FnAssgnMsgParam(StrMsgParam + "|" + StrMsgParam, objthedll.FNReadResource("P010", strlang, "MSG"))
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", StrMsgParam + " " + AdvId)
                        End If
                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        objDAL.ScrXmlCaption = _ScrXmlCaption
                        ' The approval check happens before the transaction begins. "0" in element
                        ' 0 selects the self-approved insert; anything else selects the pending
                        ' insert.
                        StrLclRet = objuna.FnChkApprv(strUnqID, strMnuID)
                        tranmode2 = objDATxn.FuncBeginTransaction(strUnqID, TXN.UdtTransactionLevel.Txn_ReadUnCommitted)
                        strtxnflag = "Y"
                        If StrLclRet(0) = "0" Then
                            ' Works on a copy so the flag columns that FnAssignToDS adds stay out
                            ' of ds, which is later stored in the unauthorized store. Process is
                            ' set only on this path and later selects P020 instead of P006.
                            dsIns = ds.Copy()

                            'Insert database
                            Process = "0"
                            FnAssignToDS(dsIns, "LstApprvdDt", strLogDate)
                            FnAssignToDS(dsIns, "LstApprvdBy", "AUTO")
                            FnAssignToDS(dsIns, "SendToEdit", "N")
                            FnAssignToDS(dsIns, "Approve", "Y")
                            FnAssignToDS(dsIns, "CrtdDt", strLogDate)
                            FnAssignToDS(dsIns, "CrtdBy", strUsrID)
                            FnAssignToDS(dsIns, "Reject", "N")
                            StrTaskVals = "Y"
                            ' The third argument to FnInsAdvDetl is "Y" on this path and "N" on
                            ' the pending path. Those values and the flag columns are the only
                            ' differences between the two inserts.
                            StrLclRet = objDAL.FnInsAdvDetl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsIns, StrErrMsg), StrTaskVals)
                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If

                        Else
                            dsIns = ds.Copy()

                            'Insert database
                            FnAssignToDS(dsIns, "LstApprvdDt", "")
                            FnAssignToDS(dsIns, "LstApprvdBy", "")
                            FnAssignToDS(dsIns, "SendToEdit", "Y")
                            FnAssignToDS(dsIns, "Approve", "N")
                            FnAssignToDS(dsIns, "CrtdDt", strLogDate)
                            FnAssignToDS(dsIns, "CrtdBy", strUsrID)
                            FnAssignToDS(dsIns, "Reject", "N")
                            StrTagVals = "N"
                            StrLclRet = objDAL.FnInsAdvDetl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsIns, StrErrMsg), StrTagVals)
                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                        End If
                        ' StrLclRet now holds the insert's result. Address and unauthorized-store
                        ' writes therefore happen only after a successful insert, on either
                        ' approval path.
                        If StrLclRet(0) = "-1" Then

                            dsAddUpd = ds.Copy()
                            ' Column 0 of TBLCONTROL is read by position. An empty string skips
                            ' all address work, including the unauthorized-store insert further
                            ' down.
                            StrAddXml = dsAddUpd.Tables("TBLCONTROL").Rows(0)(0)
                            If StrAddXml <> "" Then
                                ' The address XML is parsed, rewritten with FnXMLInEltFrmt and
                                ' parsed again. Rows are then taken from table 0 of the result.
                                dsAddRef = objthedll.FnXMLToDS(StrAddXml)
                                StrAddXml = objthedll.FnXMLInEltFrmt(dsAddRef)
                                dsAddRef = objthedll.FnXMLToDS(StrAddXml)
                                ' ITEMDET gets one row that is overwritten for each address row,
                                ' so each serialized piece holds exactly one row.
                                dsadd.Tables.Add("ITEMDET")
                                drAdd = dsadd.Tables("ITEMDET").NewRow()
                                dsadd.Tables("ITEMDET").Rows.Add(drAdd)
                                stradd = ""
                                ' Columns are added only on the first pass, named after dsAddRef's
                                ' columns, so values line up by index j. For example, two address
                                ' rows produce two single-row pieces, each stamped by
                                ' FnAssignAddsToDS with this operation's tag and appended to
                                ' stradd.
                                For intRow = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If intRow = 0 Then
                                            dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                        End If
                                        dsadd.Tables("ITEMDET").Rows(0)(j) = dsAddRef.Tables(0).Rows(intRow)(j)
                                    Next
                                    StrAddXml = objthedll.FnXMLInAttrFrmt(dsadd)
                                    StringXml = FnAssignAddsToDS("AdvId", AdvId, "1", StrAddXml, strLogDate, strUsrID, strOPRTN)
                                    stradd = stradd + StringXml
                                Next
                                ' Inner wrappers are stripped and one pair put around the whole.
                                ' For example, two pieces "<NewDataSet><ITEMDET a/></NewDataSet>"
                                ' and "<NewDataSet><ITEMDET b/></NewDataSet>" become
                                ' "<NewDataSet><ITEMDET a/><ITEMDET b/></NewDataSet>".
                                stradd = Replace(stradd, "<NewDataSet>", "")
                                stradd = Replace(stradd, "</NewDataSet>", "")
                                stradd = "<NewDataSet>" + stradd + "</NewDataSet>"
                                ' The third argument is "N" here. The "MC" self-approved path
                                ' passes "Y", and "A" adds a fourth argument "A".
                                StrLclRet = objadd.FuncSetToDB(strUnqID, stradd, "N")
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If

                                ' After the rows were written with their original marks, rows
                                ' marked STATUS "I" are changed to "U" in the copy stored with the
                                ' pending entry. Every address row must carry a STATUS column for
                                ' this comparison.
                                stradd = dsAddUpd.Tables("TBLCONTROL").Rows(0)(0)
                                If stradd <> "" Then
                                    dsAddUpd = objthedll.FnXMLToDS(stradd)
                                    dsAddUpd.Tables(0).TableName = "ITEMDET"
                                    For i = 0 To dsAddUpd.Tables("ITEMDET").Rows.Count - 1
                                        If dsAddUpd.Tables("ITEMDET").Rows(i)("STATUS") = "I" Then
                                            dsAddUpd.Tables("ITEMDET").Rows(i)("STATUS") = "U"
                                        End If
                                    Next
                                    stradd = objthedll.FnXMLInAttrFrmt(dsAddUpd)
                                End If


                                ds.Tables("TBLCONTROL").Rows(0)("ADDRESS") = stradd
                                StringXml = objthedll.FnDSToXML(ds)
                                ' The stored XML is ds with the rewritten Address, not the flagged
                                ' dsIns copy.
                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strLogDate, StringXml)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            End If
                        End If
                        If strOPRTN = "GC" Then
                            ' For "GC" the draft keyed by HDU_PK_ID is removed inside the same
                            ' transaction. StrRet is replaced by the delete's result, and its
                            ' element 0 is set again just below.
                            StrRet = objDraft.FnDeleteDraft(strUnqID, strpkid)
                            If StrRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                        End If
                        ' Message choice: P020 after the self-approved path, P006 after the
                        ' pending path, E001 after any failure.
                        If StrCommitFld = "-1" Then
                            If Process = "0" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strlang, "MSG"))
                                StrRet(0) = "-1"
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strlang, "MSG"))
                                StrRet(0) = "-1"
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang, "MSG"))
                            StrRet(0) = "0"
                        End If
                        ' A single commit or rollback covers the insert, address rows,
                        ' unauthorized entry and draft delete together.
                        If StrCommitFld = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            strtxnflag = "N"
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                        End If
                    Else
                        ' Validation failed, so no transaction was begun, and the validator's
                        ' message replaces StrErrMsg.
                        StrErrMsg = StrLclRet(1)
                        StrRet(0) = "0"
                    End If
                ' Modifies a record. After validation, FnChkApprv picks one of three paths. The
                ' first is a self-approved update of the main row and its addresses. The second,
                ' when approval is needed and FnFetchFrmUnAuth reports no pending entry ("0"), is
                ' an update plus a new pending entry. Otherwise the existing pending entry is
                ' updated. All three run in one transaction under the same commit rule as
                ' creation.
                Case "MC"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnRecValdtn(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg), strUnqID)
                    If StrLclRet(0) = "-1" Then
                        StrAppRet = objuna.FnChkApprv(strUnqID, strMnuID)
                        tranmode2 = objDATxn.FuncBeginTransaction(strUnqID, TXN.UdtTransactionLevel.Txn_ReadUnCommitted)
                        strtxnflag = "Y"
                        If StrAppRet(0) = "0" Then
                            Dim StrTaskVals1 As String
                            Dim StrTaskVals2 As String

                            StrTaskVals1 = "Y"
                            StrTaskVals2 = "N"

                            ' Modification stamps LSTMODDT and LSTMODBY go on a copy of ds. The
                            ' two flag arguments to FnUPDAdvDetl are "Y" and "N".
                            dsIns = ds.Copy()

                            FnAssignToDS(dsIns, "LSTMODDT", strLogDate)
                            FnAssignToDS(dsIns, "LSTMODBY", strUsrID)
                            StrLclRet = objDAL.FnUPDAdvDetl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsIns, StrErrMsg), StrTaskVals1, StrTaskVals2, strOPRTN, strlang, AllowOverride)
                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                            '-------------- For updating Address -----------------------
                            AdvId = ds.Tables(strTblName).Rows(0)("AdvId")
                            dsAddUpd = ds.Copy()
                            StrAddXml = dsAddUpd.Tables("TBLCONTROL").Rows(0)(0)
                            dsAddRef = objthedll.FnXMLToDS(StrAddXml)
                            StrAddXml = objthedll.FnXMLInEltFrmt(dsAddRef)
                            dsAddRef = objthedll.FnXMLToDS(StrAddXml)
                            dsadd.Tables.Add("ITEMDET")
                            drAdd = dsadd.Tables("ITEMDET").NewRow()
                            dsadd.Tables("ITEMDET").Rows.Add(drAdd)
                            stradd = ""
                            For intRow = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                    If intRow = 0 Then
                                        dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                    End If
                                    dsadd.Tables("ITEMDET").Rows(0)(j) = dsAddRef.Tables(0).Rows(intRow)(j)
                                Next
                                StrAddXml = objthedll.FnXMLInAttrFrmt(dsadd)
                                StringXml = FnAssignAddsToDS("AdvId", AdvId, "1", StrAddXml, strLogDate, strUsrID, strOPRTN)
                                stradd = stradd + StringXml

                            Next
                            stradd = Replace(stradd, "<NewDataSet>", "")
                            stradd = Replace(stradd, "</NewDataSet>", "")
                            stradd = "<NewDataSet>" + stradd + "</NewDataSet>"
                            StrLclRet = objadd.FuncSetToDB(strUnqID, stradd, "Y")
                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                        Else
                            ' Approval is required, so the code looks for a pending entry under
                            ' strScrMVal. "0" means none exists and a new pending entry is
                            ' inserted. Any other result updates the existing one.
                            StrUnRet = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                            If StrUnRet(0) = "0" Then
                                Dim StrTaskVals1 As String
                                Dim StrTaskVals2 As String

                                StrTaskVals1 = "Y"
                                StrTaskVals2 = "N"

                                dsIns = ds.Copy()

                                ' This update receives ds directly, without the LSTMODDT and
                                ' LSTMODBY stamps added on the self-approved path.
                                StrLclRet = objDAL.FnUPDAdvDetl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsIns, StrErrMsg), StrTaskVals1, StrTaskVals2, strOPRTN, strlang, AllowOverride)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If


                                '-------------- For updating Address -----------------------
                                dsAddUpd = ds.Copy()
                                ' Address rows marked "I" are relabelled "U" and written back into
                                ' ds's Address. The next step then re-reads Address from a fresh
                                ' copy of ds.
                                stradd = dsAddUpd.Tables("TBLCONTROL").Rows(0)("Address")
                                dsAddUpd = objthedll.FnXMLToDS(stradd)
                                dsAddUpd.Tables(0).TableName = "ITEMDET"
                                For i = 0 To dsAddUpd.Tables("ITEMDET").Rows.Count - 1
                                    If dsAddUpd.Tables("ITEMDET").Rows(i)("STATUS") = "I" Then
                                        dsAddUpd.Tables("ITEMDET").Rows(i)("STATUS") = "U"
                                    End If
                                Next

                                stradd = objthedll.FnXMLInAttrFrmt(dsAddUpd)
                                ds.Tables("TBLCONTROL").Rows(0)("Address") = stradd


                                dsAddUpd = ds.Copy()
                                StrAddXml = dsAddUpd.Tables("TBLCONTROL").Rows(0)("Address")
                                dsAddRef = objthedll.FnXMLToDS(StrAddXml)
                                StrAddXml = objthedll.FnXMLInEltFrmt(dsAddRef)
                                dsAddRef = objthedll.FnXMLToDS(StrAddXml)
                                dsadd.Tables.Add("ITEMDET")
                                drAdd = dsadd.Tables("ITEMDET").NewRow()
                                dsadd.Tables("ITEMDET").Rows.Add(drAdd)
                                stradd = ""
                                For intRow = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If intRow = 0 Then
                                            dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                        End If
                                        ' Only rows with STATUS "I" are copied and written. They
                                        ' go through FnAssignAddsToDS as "NC", so they receive the
                                        ' purpose, ID, sub-ID and approval flags of a new address
                                        ' rather than the "MC" modifier stamps.
                                        If dsAddRef.Tables("ITEMDET").Rows(intRow)("STATUS") = "I" Then
                                            If dsadd.Tables("ITEMDET").Rows.Count < 1 Then
                                                drAdd = dsadd.Tables("ITEMDET").NewRow()
                                                dsadd.Tables("ITEMDET").Rows.Add(drAdd)
                                            End If
                                            dsadd.Tables("ITEMDET").Rows(0)(j) = dsAddRef.Tables(0).Rows(intRow)(j)
                                        End If
                                    Next
                                    If dsAddRef.Tables("ITEMDET").Rows(intRow)("STATUS") = "I" Then
                                        StrAddXml = objthedll.FnXMLInAttrFrmt(dsadd)
                                        StringXml = FnAssignAddsToDS("AdvId", AdvId, "1", StrAddXml, strLogDate, strUsrID, "NC")
                                        stradd = stradd + StringXml
                                    End If
                                Next
                                stradd = Replace(stradd, "<NewDataSet>", "")
                                stradd = Replace(stradd, "</NewDataSet>", "")
                                stradd = "<NewDataSet>" + stradd + "</NewDataSet>"
                                StrLclRet = objadd.FuncSetToDB(strUnqID, stradd, "N")
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If


                                '--- Insert into unauth ---
                                strXML = objthedll.FnDSToXML(ds)
                                StrRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strLogDate, strXML)
                                If StrRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            Else
                                ' An existing pending entry exists, so new ("I") address rows are
                                ' written as "NC". Then every "I" row is relabelled "U" and the
                                ' entry is replaced with FnUpdateUnAuth. An empty result from
                                ' FnXMLInEltFrmt skips both the address write and the entry
                                ' update.
                                dsAddUpd = ds.Copy()
                                stradd = dsAddUpd.Tables("TBLCONTROL").Rows(0)("Address")
                                dsAddRef = objthedll.FnXMLToDS(stradd)
                                StrAddXml = objthedll.FnXMLInEltFrmt(dsAddRef)
                                If StrAddXml <> "" Then
                                    dsAddRef = objthedll.FnXMLToDS(StrAddXml)
                                    ' Renamed ITEMDET because the status checks below look the
                                    ' table up by that name.
                                    dsAddRef.Tables(0).TableName = "ITEMDET"
                                    ' No row is pre-added here. The first "I" row creates it
                                    ' through the Count < 1 check, and later "I" rows overwrite
                                    ' row 0.
                                    dsadd.Tables.Add("ITEMDET")
                                    stradd = ""
                                    For intRow = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                        For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                            If intRow = 0 Then
                                                dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                            End If
                                            If dsAddRef.Tables("ITEMDET").Rows(intRow)("STATUS") = "I" Then
                                                If dsadd.Tables("ITEMDET").Rows.Count < 1 Then
                                                    drAdd = dsadd.Tables("ITEMDET").NewRow()
                                                    dsadd.Tables("ITEMDET").Rows.Add(drAdd)
                                                End If
                                                dsadd.Tables("ITEMDET").Rows(0)(j) = dsAddRef.Tables(0).Rows(intRow)(j)
                                            End If
                                        Next
                                        If dsAddRef.Tables("ITEMDET").Rows(intRow)("STATUS") = "I" Then
                                            StrAddXml = objthedll.FnXMLInAttrFrmt(dsadd)
                                            StringXml = FnAssignAddsToDS("AdvId", AdvId, "1", StrAddXml, strLogDate, strUsrID, "NC")
                                            stradd = stradd + StringXml
                                        End If
                                    Next
                                    stradd = Replace(stradd, "<NewDataSet>", "")
                                    stradd = Replace(stradd, "</NewDataSet>", "")
                                    stradd = "<NewDataSet>" + stradd + "</NewDataSet>"
                                    StrLclRet = objadd.FuncSetToDB(strUnqID, stradd, "N")
                                    If StrLclRet(0) <> "-1" Then
                                        StrCommitFld = "0"
                                    End If


                                    For intRow = 0 To dsAddRef.Tables("ITEMDET").Rows.Count - 1
                                        If dsAddRef.Tables("ITEMDET").Rows(intRow)("STATUS") = "I" Then
                                            dsAddRef.Tables("ITEMDET").Rows(intRow)("STATUS") = "U"
                                        End If
                                    Next

                                    stradd = objthedll.FnXMLInAttrFrmt(dsAddRef)
                                    ds.Tables("TBLCONTROL").Rows(0)("Address") = stradd
                                    strXML = objthedll.FnDSToXML(ds)
                                    StrRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strXML, strUsrID, strLogDate)
                                    If StrRet(0) <> "-1" Then
                                        StrCommitFld = "0"
                                    End If
                                End If
                            End If
                        End If

                        ' P001 on success, E001 otherwise. The commit or rollback below follows
                        ' the same flag.
                        If StrCommitFld = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objthedll.FNReadResource("P001", strlang, "MSG"))
                            StrRet(0) = "-1"
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang, "MSG"))
                            StrRet(0) = "0"
                        End If
                        If StrCommitFld = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            strtxnflag = "N"
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                        End If
                    Else
                        StrErrMsg = StrLclRet(1)
                        StrRet(0) = "0"

                    End If
                ' Approves a pending entry. FnApprove signals success with "1", not "-1". Its
                ' result row holds the stored request XML in column 0, plus further columns that
                ' are copied onto the record before FnUPDAdvDetl is called with "N" and "Y". The
                ' pending entry is then deleted and address rows are written with tag "A". This
                ' branch returns StrLclRet, whose element 0 is the last data call's result.
                Case "A"
                    tranmode2 = objDATxn.FuncBeginTransaction(strUnqID, TXN.UdtTransactionLevel.Txn_ReadUnCommitted)
                    strtxnflag = "Y"
                    Ret = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strLogDate)
                    If Ret(0) = "1" Then
                        dsAprv = objthedll.FnXMLToDS(Ret(1))
                        dsStr3 = objthedll.FnXMLToDS(dsAprv.Tables(0).Rows(0)(0))
                        dsStr4 = dsStr3.Copy()
                        ' Starting at index 1 skips the XML column. For example, a three-column
                        ' result copies its second and third columns by name onto every row of
                        ' dsStr4's first table, adding them if missing.
                        For intCol = 1 To dsAprv.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsStr4, dsAprv.Tables(0).Columns(intCol).ToString, dsAprv.Tables(0).Rows(0)(intCol))
                        Next
                        Dim Approved As String
                        Dim rejected As String
                        Approved = "N"
                        rejected = "Y"
                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        StrLclRet = objDAL.FnUPDAdvDetl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsStr4, StrErrMsg), Approved, rejected, strOPRTN, strlang, AllowOverride)
                        If StrLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        ' An update failure ends the branch at once. Its message replaces
                        ' StrErrMsg, element 1 becomes the response XML, and the transaction is
                        ' rolled back before returning. Finally still closes the connection.
                        If StrCommitFld = "0" Then
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            Return StrLclRet
                        Else
                            ' The chain continues only while each returned element 0 is "-1". A
                            ' failed delete skips the address write and flips StrCommitFld.
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            End If

                            If StrLclRet(0) = "-1" Then
                                dsAddUpd = ds.Copy()
                                ' The address XML is read from ds, the original request, not from
                                ' the approved XML in dsStr3.
                                StrAddXml = dsAddUpd.Tables("TBLCONTROL").Rows(0)(0)
                                If StrAddXml <> "" Then
                                    dsAddRef = objthedll.FnXMLToDS(StrAddXml)
                                    StrAddXml = objthedll.FnXMLInEltFrmt(dsAddRef)
                                    dsAddRef = objthedll.FnXMLToDS(StrAddXml)
                                    dsadd.Tables.Add("ITEMDET")
                                    drAdd = dsadd.Tables("ITEMDET").NewRow()
                                    dsadd.Tables("ITEMDET").Rows.Add(drAdd)
                                    stradd = ""
                                    For intRow = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                        For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                            If intRow = 0 Then
                                                dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                            End If
                                            dsadd.Tables("ITEMDET").Rows(0)(j) = dsAddRef.Tables(0).Rows(intRow)(j)
                                        Next
                                        ' On the first row only, the approval result columns are
                                        ' also copied onto dsadd's first table. Because its single
                                        ' row is reused and later passes assign only dsAddRef's
                                        ' columns, those values carry into every later piece.
                                        If intRow = 0 Then
                                            For intCol = 1 To dsAprv.Tables(0).Columns.Count - 1
                                                FnAssignToDS(dsadd, dsAprv.Tables(0).Columns(intCol).ToString, dsAprv.Tables(0).Rows(0)(intCol))
                                            Next
                                        End If

                                        StrAddXml = objthedll.FnXMLInAttrFrmt(dsadd)
                                        StringXml = FnAssignAddsToDS("AdvId", AdvId, "1", StrAddXml, strLogDate, strUsrID, strOPRTN)
                                        stradd = stradd + StringXml
                                    Next
                                    stradd = Replace(stradd, "<NewDataSet>", "")
                                    stradd = Replace(stradd, "</NewDataSet>", "")
                                    stradd = "<NewDataSet>" + stradd + "</NewDataSet>"
                                    ' The fourth argument "A" is passed only in this branch.
                                    StrLclRet = objadd.FuncSetToDB(strUnqID, stradd, "Y", "A")
                                    If StrLclRet(0) <> "-1" Then
                                        StrCommitFld = "0"
                                    End If
                                End If

                            End If


                            ' Message key P003 if every step succeeded, E001 otherwise. The shared
                            ' append below uses it.
                            If StrCommitFld = "-1" Then
                                StrTagVals = "P003"
                            Else
                                StrTagVals = "E001"
                            End If
                        End If
                    Else


                        ' Other FnApprove results map to message keys. "2" maps to P014 without
                        ' touching StrCommitFld, so that path still commits. "3", "4" and "5" map
                        ' to P007, V040 and P008 and cause a rollback.
                        If Ret(0) = "2" Then
                            StrTagVals = "P014"
                        ElseIf Ret(0) = "3" Then
                            StrTagVals = "P007"
                            StrCommitFld = "0"
                        ElseIf Ret(0) = "4" Then
                            StrTagVals = "V040"
                            StrCommitFld = "0"
                        ElseIf Ret(0) = "5" Then
                            StrTagVals = "P008"
                            StrCommitFld = "0"
                        End If
                    End If
                    ' One message is appended for each outcome that reaches here. The response is
                    ' then built from the request ds.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrTagVals, "Process", objthedll.FNReadResource(StrTagVals, strlang, "MSG"))
                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If
                    ' StrLclRet(1) is replaced with the response XML. Element 0 keeps whatever the
                    ' last called method returned.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    Return StrLclRet
                ' Saves the whole request as a new draft under strScrMVal inside a transaction,
                ' with no validation. Success gives P005, failure E001 and a rollback.
                Case "NF"
                    tranmode2 = objDATxn.FuncBeginTransaction(strUnqID, TXN.UdtTransactionLevel.Txn_ReadUnCommitted)
                    strtxnflag = "Y"
                    strXML = objthedll.FnDSToXML(ds)
                    StrLclRet = objDraft.FnInsertDraft(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strXML, strUsrID, strLogDate)
                    If StrLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrCommitFld = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"))
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang, "MSG"))
                        StrRet(0) = "0"
                    End If
                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If
                ' Replaces the existing draft keyed by HDU_PK_ID with the current request. The
                ' messages and commit rule are the same as for "NF".
                Case "GF"
                    tranmode2 = objDATxn.FuncBeginTransaction(strUnqID, TXN.UdtTransactionLevel.Txn_ReadUnCommitted)
                    strtxnflag = "Y"
                    strXML = objthedll.FnDSToXML(ds)
                    StrLclRet = objDraft.FnUpdateDraft(strUnqID, strpkid, StrDispFld, strXML, strUsrID, strLogDate)
                    If StrLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrCommitFld = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"))
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang, "MSG"))
                        StrRet(0) = "0"
                    End If
                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If
                ' Rejects a pending entry. FnReject must return "-1" before FnUPDAdvDetl is called
                ' with "R" and "N". If FnReject fails, StrRet(0) carries its code back to the
                ' caller unchanged, with E001 appended.
                Case "R"
                    tranmode2 = objDATxn.FuncBeginTransaction(strUnqID, TXN.UdtTransactionLevel.Txn_ReadUnCommitted)
                    strtxnflag = "Y"
                    Ret = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                    If Ret(0) = "-1" Then
                        Dim StrTaskVals1 As String
                        Dim StrTaskVals2 As String

                        StrTaskVals1 = "R"
                        StrTaskVals2 = "N"
                        StrLclRet = objDAL.FnUPDAdvDetl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg), StrTaskVals1, StrTaskVals2, strOPRTN, strlang, AllowOverride)
                        If StrLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrCommitFld = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objthedll.FNReadResource("P004", strlang, "MSG"))
                            StrRet(0) = "-1"
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang, "MSG"))
                            StrRet(0) = "0"
                        End If
                    Else
                        StrCommitFld = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrRet(0) = Ret(0)
                    End If
                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                        ' StrLclRet(0) is set after commit, but StrRet is what this branch
                        ' returns.
                        StrLclRet(0) = "0"
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If
            End Select
            ' Shared response for every branch except "A": ds serialized with ColnEntVar and the
            ' accumulated messages.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            If TxnFlag = True Then objDATxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            ' Runs on every exit, including the early Returns in the "A" branch.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region

#Region "Init Page Function"
    ''' <summary>
    ''' Prepares a blank screen. The message is parsed into dsobj, and through a second
    ''' FuncGetXMLString overload into dsAcYear. evBusnsDt is then copied into TBLCONTROL.Busnsdt,
    ''' and evBrId into both the record's BrID and TBLCONTROL.OprBrID. No connection is opened, and
    ''' the status is "-1" unless parsing throws.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String) As String()
        Try
            Dim dsAcYear As New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, dsAcYear, ds, StrErrMsg)
            ' dsAcYear's first table must have a row 0 carrying evBusnsDt and evBrId, or these
            ' lookups throw.
            dsobj.Tables("TBLCONTROL").Rows(0)("Busnsdt") = dsAcYear.Tables(0).Rows(0)("evBusnsDt")
            dsobj.Tables("SAM_tadvDetl").Rows(0)("BrID") = dsAcYear.Tables(0).Rows(0)("evBrId")
            dsobj.Tables("TBLCONTROL").Rows(0)("OprBrID") = dsAcYear.Tables(0).Rows(0)("evBrId")

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "UI Event Function"
    ''' <summary>
    ''' Returns list items as XML. The message is parsed so strUnqID is set, then
    ''' objsys.FnRtnListItem is called with the purpose and two empty Collections, and its DataSet
    ''' is serialized with FnDSToXML.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim dsTmp As New DataSet
        Dim clntcode As Collection
        Dim colparam As New Collection
        clntcode = New Collection
        Try


            Call FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Select Case strPurpose
                Case "BSOPR"
                Case "CY"
            End Select

            objsys.FuncInitComp()

            dsTmp = objsys.FnRtnListItem(strUnqID, strPurpose, clntcode, colparam)
            strxml = objthedll.FnDSToXML(dsTmp)
            Return strxml


        Catch ex As Exception
            Throw
        Finally
            ' Clearing dsTmp here leaves the already built return string intact.
            dsTmp = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Echoes the parsed message back with status "-1". The LowLevel test reads row 0 of the first
    ''' table, so that row must exist or the call throws. No return type is declared, so the array
    ''' comes back as Object.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
        If ds.Tables(0).Rows(0)("LowLevel") = "Y" Then
        End If
        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
        Return StrRet

    End Function

#End Region


#Region "Generate AdvId"
    ''' <summary>
    ''' Reads the next value for strPurpose from the sequence generator without calling
    ''' SetNextValue. It returns column Value of the first row; with no table or no row it falls
    ''' through and returns Nothing. FnFetchFrmDB's "N" branch uses it to show a proposed ID.
    ''' </summary>
    Public Function FuncGenAdvId(ByVal strunqid As String, ByVal strPurpose As String) As String
        Try
            With objSeqGen
                dsNxtVal = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose))
                If dsNxtVal.Tables.Count > 0 Then
                    If dsNxtVal.Tables(0).Rows.Count > 0 Then
                        Return dsNxtVal.Tables(0).Rows(0)("Value")
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Reads the next value, passes it to SetNextValue, and returns column Value from
    ''' SetNextValue's first table. FnSetToDB compares that returned value with the request's AdvID.
    ''' It returns Nothing when GetNextValue gives no row, and it shares the dsNxtVal and dsSetVal
    ''' fields with FuncGenAdvId.
    ''' </summary>
    Public Function FuncchkAdvId(ByVal strunqid As String, ByVal strPurpose As String) As String
        Try
            Dim StrSeqValue As String
            With objSeqGen
                dsNxtVal = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose))
                If dsNxtVal.Tables.Count > 0 Then
                    If dsNxtVal.Tables(0).Rows.Count > 0 Then
                        StrSeqValue = dsNxtVal.Tables(0).Rows(0)("Value")
                        dsSetVal = objthedll.FnXMLToDS(.SetNextValue(strunqid, StrSeqValue, strPurpose))
                        Return dsSetVal.Tables(0).Rows(0)("Value")
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
#End Region

#Region "Delete From DB"
    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String) As String()
    End Function
#End Region

#Region "Assign XML to Dataset"

    ''' <summary>
    ''' Parses the message into DSet and ColnEntVar. It then copies environment entries into the
    ''' fields the rest of the class uses: connection string, menu, user, timestamp, language,
    ''' operation tag, operator branch, screen and business date. Every public method except
    ''' FnInitPage and FnCallFrmUIEvent calls it before touching the database.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DSet As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DSet, StrErrMsg, _ScrXmlSchema)
            strConn = objBConfg.GetCnStr
            strMnuID = objBSGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strUsrID = objBSGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLogDate = objBSGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objBSGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objBSGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objBSGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            StrBusnsdt = objBSGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strlang = objBSGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' The key joins the user, menu and timestamp strings and then drops spaces. For
            ' example, "u1", "m9" and "a b" give "u1m9ab".
            strUnqID = strUsrID + strMnuID + strLogDate
            strUnqID = Replace(strUnqID, " ", "")

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

#End Region

#Region "Adding a field to DataSet "

    ''' <summary>
    ''' Sets one column to the same string on every row of DSet's first table, adding it as a String
    ''' column when no column has exactly that name. For example, a three-row table gets the value
    ''' in all three rows. Only table 0 is touched, so callers rely on the target table being first.
    ''' An empty ItmName skips the row writes.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim blnFldCreated As Boolean = False
        Dim col As New DataColumn
        Dim intIdx As Integer
        Try
            For intIdx = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(intIdx).ColumnName = ItmName Then
                    blnFldCreated = True
                    Exit For
                End If
            Next
            If blnFldCreated = False Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            For intIdx = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmName <> "" Then
                    DSet.Tables(0).Rows(intIdx)(ItmName) = ItmVal.ToString()
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Stamps one serialized address piece according to Oprtn and returns it in attribute form.
    ''' "NC" and "GC" take self-approved or pending flags from a fresh FnChkApprv result and link
    ''' the row to the record through PURPOSE, ID and SUBID. "MC" sets only modifier stamps. "A"
    ''' sets approved flags on both results, adding approver stamps only on "0". Every case,
    ''' unlisted tags included, then sets CRTDBY and CRTDDT, and the result is also left in the
    ''' strXML field.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Dim dsAdds As New DataSet
        Dim dt As New DataTable
        Dim Str(2) As String
        Try
            dsAdds = objthedll.FnXMLToDS(strAddsXml)
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' FnChkApprv is called again for each address piece, using the strUnqID and
                ' strMnuID fields set by FnAssgnEvToStr.
                Str = objuna.FnChkApprv(strUnqID, strMnuID)
                If Str(0) = "0" Then
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsAdds, "APPROVE", "Y")
                    FnAssignToDS(dsAdds, "REJECT", "N")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsAdds, "APPROVE", "N")
                    ' On the pending path REJECT is set to an empty string rather than "N".
                    FnAssignToDS(dsAdds, "REJECT", "")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsAdds, "PURPOSE", Purp)
                FnAssignToDS(dsAdds, "ID", KeyFldID)
                FnAssignToDS(dsAdds, "SUBID", SubID)
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsAdds, "LSTMODBY", AccessdBy)
                FnAssignToDS(dsAdds, "LSTMODDT", AccessdDt)
            ElseIf Oprtn = "A" Then
                Str = objuna.FnChkApprv(strUnqID, strMnuID)
                If Str(0) = "0" Then
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsAdds, "APPROVE", "Y")
                    FnAssignToDS(dsAdds, "REJECT", "N")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(dsAdds, "APPROVE", "Y")
                    FnAssignToDS(dsAdds, "REJECT", "N")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N")
                End If
                FnAssignToDS(dsAdds, "PURPOSE", Purp)
                FnAssignToDS(dsAdds, "ID", KeyFldID)
                FnAssignToDS(dsAdds, "SUBID", SubID)
            End If
            FnAssignToDS(dsAdds, "CRTDBY", AccessdBy)
            FnAssignToDS(dsAdds, "CRTDDT", AccessdDt)
            strXML = objthedll.FnXMLInAttrFrmt(dsAdds)
            Return strXML
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "public Properties"
    ''' <summary>
    ''' Schema passed to FuncGetXMLString during parsing and handed to the validation and data
    ''' objects before their calls. The value set here is what those calls receive.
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
    ''' Caption source handed to the validation and data objects. FnReadCaption also reads it to
    ''' build the P010 message.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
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

End Class
#End Region
