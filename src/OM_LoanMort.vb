Imports System.Data
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports WELNONO.WELNONOGEN
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.DAL_Loans.DAL_LoanMort
Imports WELNONO.BL_Loans.BL_LoanMort
Imports WELNONO.BRValidation
''' <summary>
''' Serves one loan screen whose records are keyed by branch, product and account. It answers fetch,
''' save, delete, initialisation and UI-event requests, each passed in and returned as XML.
''' FnFetchFrmDB, FnSetToDB and FnDeleteFrmDB first parse the request through FnAssgnEvToStr, which
''' fills shared class fields: the operation tag, the identifiers, the entity collection and the
''' screen XML. They then branch on the operation tag and call the validation object, the data
''' layer, the pending-approval store or the draft store. Database work runs on a connection and,
''' for saves, a RepeatableRead transaction, both keyed by strunqid, and each of these three methods
''' closes its connection in its Finally block. Because parsed state, datasets, StrErrMsg and
''' TxnFlag are instance fields, calls on one instance must be sequential, and ScrXmlSchema and
''' ScrXmlCaption must be set before any request.
''' </summary>
Public Class OM_LoanMort
    ''' <summary>
    ''' Message envelope that FuncAppendMessage extends and that is embedded in every reply. The
    ''' methods here append to its current value or replace it with a returned message, and none of
    ''' them restores the empty envelope, so one instance carries earlier entries into later calls.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''' <summary>
    ''' strunqid is rebuilt on each parse from user, screen and event time. It is the key that ties
    ''' objDATxn's connection and transaction calls together, so every open, begin, commit, rollback
    ''' and close in one request must use the same value.
    ''' </summary>
    Dim strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' Class-level result pair returned by FnSetToDB and FnCallFrmUIEvent. FnFetchFrmDB and
    ''' FnDeleteFrmDB declare a local array of the same name, which hides this field inside those
    ''' methods.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft, strstatus As String
    Dim StrLclRet(2), StrLclBR(2) As String
    ''' <summary>
    ''' Operation tag read from evOprtnTag. FnAssgnEvToStr blanks it before parsing, so a request
    ''' whose parse fails leaves no stale mode behind for the Select Case branches.
    ''' </summary>
    Dim strmode As String
    Dim strCrtdBy, strDtTime, strScrChangXML, strScrMVal, strScrID, strUsrID, strKyFlds, strPKID, strTblName, strid, strMsgID, strlinkid As String
    Dim stropbrid As String
    Dim strdispfld As String = ""
    Dim strtxnflag, strMnuID, strxml, strxml2 As String
    Dim strScrMnVal, strlogtime As String
    ''' <summary>
    ''' Entity collection filled by FuncGetXMLString. It is handed back to FuncSetXMLString when a
    ''' reply is built, so changes made to it, such as the evTASKNAME value in FnCallFrmUIEvent,
    ''' travel back in the reply XML.
    ''' </summary>
    Dim colnEntVar() As Collection
    ''' <summary>
    ''' These datasets are instance fields reused across calls and branches. A branch that does not
    ''' assign ds itself sends whatever ds last held.
    ''' </summary>
    Dim dsnew As New DataSet, dsobj As New DataSet, dsapp As New DataSet, dsby As New DataSet, dsdraft As New DataSet, ds As New DataSet, dsHis As New DataSet, dssel As New DataSet, dsun As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' Set to True right after each transaction begins and to False after each explicit commit or
    ''' rollback. The Finally blocks roll back only while it is still True, which covers exceptions
    ''' and branches that leave without ending the transaction.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim StrMsgParam As String
    Dim strerrmsg1, strBrID, strPrdID, strAcctID, strmsgparam1, strmsgparam2, strerrmsgBR As String
    Dim objdal As New DAL_Loans.DAL_LoanMort
    Dim objxmlmsg As New FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objtheysdll As New FRW.TTDeveloper.StrManip
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Connection and transaction helper shared by all database work. Its calls address the open
    ''' connection by strunqid rather than by an object reference.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New FRW.TTDeveloper.StrManip
    Dim objconfig As New FRW.CBS_Config.CBS_Config
    Dim objbl As New BL_Loans.BL_LoanMort
    Dim objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator()
    Dim strLang As String
    Dim objbr As New BRValidation.ClsBRValidation
    ''' <summary>
    ''' Returns (status, reply XML) for a fetch whose kind comes from the operation tag in the
    ''' request. N checks a new record, M loads stored details for modification, U reads a pending
    ''' record, V views the stored record, H reads history and G reads a draft. A tag matched by
    ''' none of these returns the local two-element array with both elements Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim strerrmsg As String
            Dim strerrmsgBR As String
            Dim dtun As DataTable
            Dim strDSun, strerrmsg2 As String
            Dim strerrmsg3, strerrmsg4 As String
            Dim strxmlobj As String
            Dim dttbl As DataTable
            Dim strstopbind As String
            Dim StrRet(2) As String
            ' dsobj is passed ByRef and replaced by FnAssgnEvToStr, so from here on it holds the
            ' freshly parsed request, and strmode, strunqid and the key fields are set for this
            ' call.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' The connection must exist before any branch calls the data layer. The Finally block
            ' closes it even when a branch leaves through Return.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "N"
                        '------------- Code for New mode of Fetch ------------------------------------
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' New mode validates with FnRecValdtn1, and the schema and caption are copied
                    ' onto objbl first so that the validation uses this screen's definitions.
                    StrLclRet = objbl.FnRecValdtn1(strunqid, XMLStr)
                    ' Arrays are reference types, so StrRet now names the same array as StrLclRet
                    ' and a write through either name is seen through both.
                    StrRet = StrLclRet
                    ' Rebuilds ds from the screen XML saved during parsing, so the reply is
                    ' produced from a dataset separate from dsobj.
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                    ' A "-1" status from the validation sends the screen back unchanged with
                    ' status "-1". Any other status becomes a V023 validation message with the
                    ' parameter "Record" and status "1".
                    If StrLclRet(0) = "-1" Then
                        If StrRet(0) = "-1" Then
                            StrRet(0) = "-1"
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            strerrmsg3 = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strerrmsg3, "")
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = "1"
                            StrRet(1) = XMLStr
                        End If
                    Else
                        ' The V023 reply is built from dsobj, the parsed request, instead of ds.
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        strerrmsg4 = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strerrmsg4, "")
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "1"
                        StrRet(1) = XMLStr
                    End If

                Case "M"
                    '------------------- Code For Modify Mode of Fetch -------------------------------
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ' Only a "-1" status goes on to load the stored details. Otherwise the second
                    ' element of the result is used as the message envelope in the reply.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        Dim StrMortRet() As String
                        Dim dst As DataSet
                        ' Reads stored details for the branch, product and account set by
                        ' FnAssgnEvToStr. The result's second element is XML whose first table's
                        ' first row supplies the values copied into the screen.
                        StrMortRet = objdal.FnLngetMortdata(strunqid, strBrID, strPrdID, strAcctID)
                        dst = objthedll.FnXMLToDS(StrMortRet(1), "")
                        Dim dsact As New DataSet
                        Dim dt As DataTable
                        Dim str, strstp As String
                        dt = New DataTable
                        ' On a "-1" lookup, the listed columns are copied from the first row of
                        ' the first returned table into row 0 of TBLCONTROL. Both tables must
                        ' contain those columns and at least one row, or the indexing throws.
                        If StrMortRet(0) = "-1" Then
                            ds.Tables("TBLCONTROL").Rows(0)("MortBy") = dst.Tables(0).Rows(0)("MortBy")
                            ds.Tables("TBLCONTROL").Rows(0)("DODeedDt") = dst.Tables(0).Rows(0)("DODeedDt")
                            ds.Tables("TBLCONTROL").Rows(0)("DOCDt") = dst.Tables(0).Rows(0)("DOCDt")
                            ds.Tables("TBLCONTROL").Rows(0)("DOMDt") = dst.Tables(0).Rows(0)("DOMDt")
                            ds.Tables("TBLCONTROL").Rows(0)("EcumFrmDt") = dst.Tables(0).Rows(0)("EcumFrmDt")
                            ds.Tables("TBLCONTROL").Rows(0)("EcumToDt") = dst.Tables(0).Rows(0)("EcumToDt")
                            ds.Tables("TBLCONTROL").Rows(0)("FurEcumFrmDt") = dst.Tables(0).Rows(0)("FurEcumFrmDt")
                            ds.Tables("TBLCONTROL").Rows(0)("FurEcumToDt") = dst.Tables(0).Rows(0)("FurEcumToDt")
                            ds.Tables("TBLCONTROL").Rows(0)("Pincode") = dst.Tables(0).Rows(0)("Pincode")
                            ds.Tables("TBLCONTROL").Rows(0)("DocType") = dst.Tables(0).Rows(0)("DocType")
                            ds.Tables("TBLCONTROL").Rows(0)("SubReg") = dst.Tables(0).Rows(0)("SubReg")
                            ds.Tables("TBLCONTROL").Rows(0)("DocNum") = dst.Tables(0).Rows(0)("DocNum")
                            ds.Tables("TBLCONTROL").Rows(0)("District") = dst.Tables(0).Rows(0)("District")
                            ds.Tables("TBLCONTROL").Rows(0)("Taluka") = dst.Tables(0).Rows(0)("Taluka")
                            ds.Tables("TBLCONTROL").Rows(0)("DocNum") = dst.Tables(0).Rows(0)("DocNum")
                            ds.Tables("TBLCONTROL").Rows(0)("District") = dst.Tables(0).Rows(0)("District")
                            ds.Tables("TBLCONTROL").Rows(0)("Taluka") = dst.Tables(0).Rows(0)("Taluka")
                            ds.Tables("TBLCONTROL").Rows(0)("DocNum") = dst.Tables(0).Rows(0)("DocNum")
                            ds.Tables("TBLCONTROL").Rows(0)("District") = dst.Tables(0).Rows(0)("District")
                            ds.Tables("TBLCONTROL").Rows(0)("Taluka") = dst.Tables(0).Rows(0)("Taluka")
                            ' Exit Select skips the Return below, so both the loaded-record path
                            ' and the V017 path leave through the common assignment after End
                            ' Select.
                            StrRet(0) = "-1"
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            StrRet(0) = "1"
                            ' A lookup status other than "-1" becomes a V017 validation message
                            ' with status "1", and the screen dataset is still returned so the
                            ' user keeps what they entered.
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Exit Select
                        End If
                        Exit Select
                    Else
                        ' When validation fails, the status ends as "1" and the reply is the
                        ' screen with the validator's message envelope. That pair is returned
                        ' directly.
                        StrLclRet(0) = "0"
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    End If
                    Return StrLclRet
                Case "U"
                    Dim StrUnAuthRet() As String
                    ' Pending-record reads are keyed by the HDU_PK_ID held in the control table of
                    ' the request.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    StrUnAuthRet = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(StrUnAuthRet(1), "")
                    ' The pending record comes back as XML whose first table's first cell is
                    ' itself the stored screen XML. That cell is parsed a second time to recover
                    ' the screen dataset.
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                    ' Called with the shared entity collection before the reply is serialised, so
                    ' anything it sets in colnEntVar is carried in the reply.
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    strDSun = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = strDSun
                Case "V"
                    Dim dttib As New DataTable
                    Dim StrDataRet() As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' View mode validates the request XML rebuilt from dsobj, using the schema and
                    ' caption copied onto objbl just above.
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    ' In view mode a "-1" validation status is turned into a V002 message naming
                    ' BrID, PrdID and AcctID, with reply status "1".
                    If StrLclRet(0) = "-1" Then
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        strerrmsg4 = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("BrID, PrdID, AcctID", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strerrmsg4, "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "0" Then
                        ' A "0" status passes the validator's message envelope straight through
                        ' with reply status "1". Only a status other than "-1" and "0" reaches the
                        ' data read below.
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' Any status other than "1" from the read is treated as data. The read's XML
                    ' and a copy of the request's control table are combined into one reply
                    ' dataset.
                    StrDataRet = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
                    If StrDataRet(0) <> "1" Then
                        dssel = objthedll.FnXMLToDS(StrDataRet(1), "")
                        ' A DataTable can belong to only one DataSet, so the control table is
                        ' copied before it is added; adding the original would throw.
                        dttib = dsobj.Tables("TBLCONTROLDEF").Copy
                        dssel.Tables.Add(dttib)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                        ' Option Strict is off, so the integer -1 is stored as the string "-1",
                        ' matching the status the callers compare against.
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If
                Case "H"
                    Dim StrHisRet() As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    ' History is read by the same HDU_PK_ID key used for pending records and
                    ' drafts. A status of "1" means no data, and the reply is a P019 process
                    ' message built from the request.
                    StrHisRet = objdal.FnGetHist(strunqid, strPKID)
                    If StrHisRet(0) <> "1" Then
                        dsHis = objthedll.FnXMLToDS(StrHisRet(1), "")
                        ' The returned table is renamed so that the reply XML uses the table name
                        ' the screen expects, and the control table is appended as a copy as in
                        ' view mode.
                        dsHis.Tables(0).TableName = "SAM_tERT"
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If
                Case "G"
                    '---------------------------- Fetch Code for Draft --------------------------------
                    Dim StrDrftRet() As String
                    Dim dst As New DataSet
                    ' Draft fetch reads by the primary key from the request's control table. As
                    ' with pending records, the first cell of the first returned table is the
                    ' saved screen XML and is parsed again.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    StrDrftRet = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(StrDrftRet(1), "")
                    dst = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    ' The saved draft's control row is given the key it was just read with, so a
                    ' later draft update or conversion refers to the same draft.
                    dst.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dst, StrErrMsg)
                    StrRet(0) = "-1"
            End Select


            ' Common exit for branches that fall out of the Select. Because of Exit Select, this
            ' is also how the modify branch's loaded-record and V017 results leave.
            FnFetchFrmDB = StrRet
        Catch ex As Exception
            ' Rethrows with the original stack trace; the Finally still closes the connection.
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Performs the save or workflow action named by the operation tag and returns (status, reply
    ''' XML). NC and GC store a new pending record, MC stores a pending modification, A approves, NF
    ''' and GF insert or update a draft, and R rejects. Each branch that begins a transaction
    ''' commits on a "-1" status and otherwise either rolls back or leaves the rollback to the
    ''' Finally block.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strMsgCd As String = Nothing
        Try

            Dim StrCalLType As String
            Dim strerrorcode As String
            Dim strtxnSTATus As String
            Dim dst As New DataSet
            Dim EOO As Boolean
            Dim StrCrtBy, strChq As String
            Dim strrolldnallow As String
            Dim strRoll As String
            Dim strDrAc, strcrac, stramt, strvdt, strvno, strNR, strcrstt As String
            Dim strCreditAC, strCreditOCR As String
            Dim StrRetFrmDB() As String
            Dim strrollback As String
            Dim RollBackValue As Integer
            Dim StrRtnCBFromDB As String
            Dim newStrScrMVal, oldstrScrMVal As String
            Dim intRowindex As Integer
            Dim strnewamt As String
            Dim strUnauthAllwdFlg As String
            Dim NewUnqId As String
            Dim strHDUPKID As String
            Dim strTransWFTag1 As String
            Dim strxmldsnew, strxmldsold As String
            Dim strmsg As String
            Dim strupdparm As String
            Dim strdeldraft As String
            Dim strerrmsg2 As String

            ' strdeldraft records the outcome for the MC branch. It stays "-1" to commit, becomes
            ' "1" after a validation failure when no transaction was begun, and becomes "0" to
            ' roll back.
            strdeldraft = "-1"
            ' The class-level result starts as "-1". Branches that never reset it, such as an
            ' approval whose store returns a status other than "1", still report "-1" in the first
            ' element.
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode

                ' NC and GC validate the screen, then store it as a pending record inside a
                ' transaction. GC also removes the draft it came from.
                Case "NC", "GC"
                    Dim strScrChangXML, strdisprevflag As String
                    strScrChangXML = "N"
                    strdisprevflag = "Y"
                    ' ''''''''''''''''''''' Insert Code ''''''''''''''''
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)


                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Validates the XML just rebuilt from ds. dsnew and strxml2 keep a copy of the
                    ' screen, and strscreenxml is re-serialised from the same ds so that the
                    ' stored pending record matches what was validated.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    dsnew = ds.Copy
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    strscreenxml = objthedll.FnDSToXML(ds)

                    If StrLclRet(0) = "-1" Then
                        ' A transaction is begun only after validation succeeds, so the
                        ' validation-failure path needs neither commit nor rollback.
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                        TxnFlag = True
                        ' The approval check's result lands in StrRet, but this branch returns
                        ' StrLclRet, so the insert result decides the reply.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID) 'strRet(1) Contains Either Authorised/UnAuthorised info
                        ' Stores the screen XML as a pending record, passing the menu, the
                        ' BrID|PrdID|AcctID value, the operating branch, the display field, the
                        ' user and the event time.
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            StrLclRet(0) = "-1"
                        End If
                        ' Only a successful GC insert deletes the draft, keyed by the HDU_PK_ID
                        ' set during parsing. The deletion's status then replaces StrLclRet, so a
                        ' failed deletion rolls back the pending insert as well.
                        If strmode = "GC" And StrLclRet(0) = "-1" Then 'If Loan is done for a generated Customer
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                strdeldraft = "0"
                            End If
                        End If
                        ' StrLclRet(0) decides commit or rollback. StrRet(0) is set to match but
                        ' is not what this branch returns.
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                    Else
                        ' A validation status of "1" becomes a V023 message with parameter
                        ' "Record". Any other non-"-1" status reuses the validator's second
                        ' element as the message envelope.
                        If StrLclRet(0) = "1" Then
                            StrMsgParam = "Record"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            strerrmsg2 = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strerrmsg2, "")
                            StrLclRet(0) = "1"
                        Else
                            StrErrMsg = StrLclRet(1)
                        End If
                    End If

                    ' The NC and GC reply is built from dsobj with the accumulated messages. Exit
                    ' Function then skips the common tail, which would otherwise return StrRet.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    FnSetToDB = StrLclRet
                    Exit Function
                Case "MC"
                    Dim strErrMod As Integer = 0
                    Dim strOthStatus As String = "Y"
                    Dim strNewXml, strOldXml, strValidate As String
                    Dim StrOldRet() As String

                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strOldXml = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' The stored screen is validated too, but only the validation of the incoming
                    ' XMLStr below decides whether the modification is saved.
                    StrOldRet = objbl.FnRecValdtn(strunqid, strOldXml)
                    strscreenxml = objthedll.FnDSToXML(ds)

                    ' Unlike NC, this validates the raw request XML as received.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        ' Same pattern as NC: begin a transaction, run the approval check and
                        ' store the screen as a pending record. A failed insert sets strdeldraft
                        ' to "0" so that the transaction is rolled back.
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                        TxnFlag = True
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            StrLclRet(0) = "-1"
                        Else
                            strdeldraft = "0"
                        End If
                    Else
                        StrErrMsg = StrLclRet(1)
                        ' A validation failure marks strdeldraft "1", so no commit or rollback is
                        ' attempted and the status is "1". The validator's envelope becomes the
                        ' message.
                        strdeldraft = "1"
                    End If
                    If strmode = "GC" Then
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If StrLclRet(0) <> "-1" Then
                            strdeldraft = "0"
                        End If
                    End If

                    ' Maps strdeldraft to the outcome. For example, a successful insert leaves
                    ' "-1", which commits and reports "-1"; a failed insert gives "0", which rolls
                    ' back and reports "0".
                    If strdeldraft = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    ElseIf strdeldraft = "1" Then
                        StrRet(0) = "1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If

                    '----------update end----------------
                Case "A"
                    Dim strAuthDetail As New DataSet
                    Dim strdata As New DataSet
                    Dim strTransWFTag As String = "N"
                    Dim strVer As Integer = 1
                    Dim strUnauthDS, strxml, strdemo As String
                    Dim strErmsg As String
                    Dim StrDelRet() As String
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    dsnew = ds.Copy
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    ' Approval runs entirely inside one transaction: approve in the pending store,
                    ' write the record, then delete the pending entry.
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True

                    ' The approve call's first element selects the path. "1" continues with the
                    ' update, and "2" to "5" only choose a process message.
                    StrRetFrmDB = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If StrRetFrmDB(0) = "1" Then


                        strAuthDetail = objthedll.FnXMLToDS(StrRetFrmDB(1), "")
                        ' The first cell of the returned row is the saved screen XML. Parsing it
                        ' again gives the record that will be written.
                        strdata = objthedll.FnXMLToDS(strAuthDetail.Tables(0).Rows(0).Item(0), "")
                        ds = strdata.Copy

                        ' Starts at column 1 because column 0 holds the screen XML. Every other
                        ' column of the approval row is appended to the record's first table as a
                        ' string column with its value. For example, a row with three columns adds
                        ' two columns.
                        For intRowindex = 1 To strAuthDetail.Tables(0).Columns.Count - 1
                            Call FnAssignToDS(ds, strAuthDetail.Tables(0).Columns(intRowindex).ToString, strAuthDetail.Tables(0).Rows(0).Item(intRowindex))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strxml = objthedll.FnDSToXML(ds)
                        ' Writes the approved record through the data layer using workflow tag
                        ' "N", version 1, the current mode and the override flag passed by the
                        ' caller.
                        StrLclRet = objdal.FnUpdLONAct(strMnuID, strunqid, strxml, strDtTime, strUsrID, AllowOverride, strTransWFTag, strVer, strmode, strLang)
                        StrDelRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        ' Commits only if both the write and the pending-entry deletion return
                        ' "-1". Otherwise it rolls back and sets the status to "0", which selects
                        ' E014 instead of P003 below.
                        If StrLclRet(0) = "-1" And StrDelRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                        If StrRet(0) = "-1" Then
                            strMsgCd = "P003"
                        Else
                            strMsgCd = "E014"
                        End If
                    Else
                        ' These statuses leave the transaction open with TxnFlag still True, so
                        ' the Finally block rolls it back.
                        If StrRetFrmDB(0) = "2" Then
                            strMsgCd = "P003"
                        ElseIf StrRetFrmDB(0) = "3" Then
                            strMsgCd = "P009"
                        ElseIf StrRetFrmDB(0) = "4" Then
                            strMsgCd = "P010"
                        ElseIf StrRetFrmDB(0) = "5" Then
                            strMsgCd = "P007"
                        End If
                    End If
                    ' Adds the chosen process message. The reply for the approval branch is built
                    ' from ds here, and the common tail then builds the returned XML again from
                    ' dsobj.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgCd, "PROCESS", objthedll.FNReadResource(strMsgCd, strLang, "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    '''''''''''''''''''''' End of Authorisation '''''''''''''''''''
                Case "NF"
                    '------------------------------------ Insert Code for Draft --------------------------------
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True
                    ' Draft insert stores the current screen XML with menu, key value, operating
                    ' branch, display field, user and time. The insert's status array becomes the
                    ' returned result.
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        ' A failed draft insert adds the Err001 message and rolls back. The status
                        ' stays as the insert returned it.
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
                    ' Draft update starts from an empty dataset, so the reply built inside this
                    ' branch carries only the entity values and messages.
                    ds = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True

                    ' Updates the draft found by the HDU_PK_ID of the request, replacing its
                    ' screen XML, display field, user and time.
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
                    '------------------------------------ End of Code for Draft --------------------------------
                Case "R"
                    '----------------------------Code for Rejection------------------------------------
                    Dim strUnauthDS, strUnAuthXML, strxml As String
                    Dim strValidate As String = "R"
                    Dim intver As Integer = 1

                    ' Rejection runs in a transaction. When FnReject does not return "-1", no
                    ' commit or rollback happens here, and the Finally block rolls back because
                    ' TxnFlag is still True.
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True
                    ' Rejects the pending entry identified by menu, BrID|PrdID|AcctID value and
                    ' operating branch.
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strxml = objthedll.FnDSToXML(ds)
                    objdal.ScrXmlSchema = _ScrXmlSchema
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
                    End If
                    '-------------------------- End of Code for Rejection--------------------------
            End Select
            ' Common tail for every branch that did not exit early. The reply XML is always
            ' rebuilt from dsobj with the accumulated messages and copied into the class-level
            ' StrRet.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            FnSetToDB = StrRet
            Exit Function
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back any transaction still open, for example after an exception or an
            ' unhandled status, before the connection is closed.
            If TxnFlag Then objDATxn.FuncRollbackTransaction(strunqid)
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the record when the operation tag is "D" and returns a two-element status and reply
    ''' array typed as Object. For any other tag, the connection is never opened, and the reply
    ''' reuses whatever StrLclRet held from an earlier call.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim strDSold, strunAuthXML As String
            Dim StrAst_No As String
            Dim StrRet(2) As String
            Dim strdel As String
            Dim blnnewRec As Boolean = False
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            ' Reads the AssetCode column from the first table of the request, so a request without
            ' that column or without a row throws before any database work.
            StrAst_No = dsobj.Tables(strTblName).Rows(0)("AssetCode")

            ' The connection and transaction are opened only for "D". The Finally block still
            ' calls close for the same strunqid on every path.
            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml, "")
                strDSold = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema
                strdel = "Y"
                ' Deletes by screen id and the BrID|PrdID|AcctID value, with the delete flag "Y"
                ' and the new-record flag False. On "-1", message P004 is added and the
                ' transaction is committed.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strdel, blnnewRec)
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
                End If
            End If
            ' The reply XML is always rebuilt from dsobj, and the status is copied from
            ' StrLclRet(0).
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(0) = StrLclRet(0)
            StrRet(1) = StrLclRet(1)
            FnDeleteFrmDB = StrRet


        Catch ex As Exception
            Throw
        Finally
            ' A non-"-1" delete status leaves TxnFlag True, so the rollback happens here.
            If TxnFlag Then objDATxn.FuncRollbackTransaction(strunqid)
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column named ItmName to the first table and sets its value in row 0. The table
    ''' must have a row, and adding a name that already exists makes DataColumnCollection.Add throw
    ''' DuplicateNameException.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    '--------------------------------------- Property to set XMLSchema Path -------------------------------
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            ' The schema path is forwarded to FuncGetXMLString, to the validation object and to
            ' the data layer, so it must be set before any request method is called.
            _ScrXmlSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' The parent screen id, parent menu id and parent XML are only stored and returned by their
    ''' properties; no method in this class reads them.
    ''' </summary>
    Dim _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    Dim _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    Dim _ParentXML As String
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Parses a request into the shared fields that every save, fetch and delete relies on. Because
    ''' DS is ByRef, callers passing dsobj get it replaced with the new dataset.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try

            Dim tblinXML As New DataSet
            DS = New DataSet
            Dim strCalLType, str, strtemp, stres As String
            Dim strbrtemp As String
            strmode = ""
            ' The first parse fills colnEntVar and DS using the screen schema. The second reads
            ' the event header into tblinXML, whose first table's row 0 must contain every ev
            ' column read below, or the lookup throws.
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, tblinXML, DS, StrErrMsg)
            strScrID = tblinXML.Tables(0).Rows(0)("evScrId")
            strUsrID = tblinXML.Tables(0).Rows(0)("evUsrId")
            strmode = tblinXML.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = tblinXML.Tables(0).Rows(0)("evMnuId")
            strlogtime = tblinXML.Tables(0).Rows(0)("evLogTime")
            strDtTime = tblinXML.Tables(0).Rows(0)("evDateTime")
            strLang = tblinXML.Tables(0).Rows(0)("evUsrBrwLang")
            ' The first table of DS is treated as the screen's main table. It must have BrID,
            ' PrdID and AcctID in row 0.
            strTblName = DS.Tables(0).TableName

            ' Concatenation gives one key per user, screen and event time. For example, user "U1",
            ' screen "S2" and time "T3" give "U1S2T3".
            strunqid = strUsrID + strScrID + strDtTime
            strconn = objconfig.GetCnStr
            ' Builds the record key from branch, product and account separated by "|". For
            ' example, "001", "LN" and "9" give "001|LN|9". The pending-record, draft and delete
            ' calls all use this value.
            strScrMVal = DS.Tables(strTblName).Rows(0)("BrID") + "|" + DS.Tables(strTblName).Rows(0)("PrdID") + "|" + DS.Tables(strTblName).Rows(0)("AcctID")
            strBrID = DS.Tables(strTblName).Rows(0)("BrID")
            strPrdID = DS.Tables(strTblName).Rows(0)("PrdID")
            strAcctID = DS.Tables(strTblName).Rows(0)("AcctID")
            ' Keeps a serialised copy of the parsed screen. Later branches rebuild ds from it and
            ' store it in the pending, draft and approval records.
            strscreenxml = objthedll.FnDSToXML(DS)
            ' Every request must include a TBLCONTROLDEF table with HDU_PK_ID in row 0, or parsing
            ' fails here.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            stropbrid = tblinXML.Tables(0).Rows(0)("evBrId")

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Asks the sequence object for the next value for a purpose and branch, and returns the Value
    ''' column of the first row. When the reply has no table or no row, nothing is returned
    ''' explicitly, so the function gives Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Purpose   To generate Code
        ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Try
            Dim rsTmp As New DataSet
            Dim dsLonTmp As New DataSet
            Dim strCode As String


            With objSeqGen
                ' GetNextValue returns XML, which is converted to a dataset so the first table can
                ' be checked before it is read.
                rsTmp = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID), "")
                If rsTmp.Tables.Count > 0 Then
                    If rsTmp.Tables(0).Rows.Count > 0 Then
                        strCode = rsTmp.Tables(0).Rows(0)("Value")
                        Return strCode
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns a list for the given purpose as XML. It uses the strunqid left by the last parse, so
    ''' it depends on an earlier request on this instance. The strxml argument is not read.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            ds = New DataSet
            ' The component is initialised before the list call on the same object.
            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            FnRtnListItem = objthedll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Submits the current value to the sequence object. If the reply's Changed column is anything
    ''' but "0", the returned Value replaces it; otherwise the current value is kept. For example,
    ''' current "100" with Changed "1" and Value "101" gives "101".
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        ' ''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Purpose   To generate Code
        ' ''''''''''''''''''''''''''''''''''''''''''''''''''''
        Try
            Dim rsTmp As New DataSet
            Dim rsTmp1 As New DataSet
            Dim strCode As String

            With objSeqGen
                rsTmp1 = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                ' Reads the first row of the first table without checking that either exists, so
                ' an empty reply throws.
                If rsTmp1.Tables(0).Rows(0)("Changed") <> "0" Then
                    strCode = rsTmp1.Tables(0).Rows(0)("Value")
                Else
                    strCode = strCurVal
                End If
                Return strCode
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Prepares a blank screen. It parses the request into a dataset named DETAIL and seeds the
    ''' branch, operating branch and menu fields from the event values. It returns status "-1" with
    ''' the resulting XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim dsObject As New DataSet
            Dim StrRtn(2) As String
            dsObject.DataSetName = "DETAIL"
            ' Event values here are read from colnEntVar through FnRtnEntColValue, not from a
            ' header table as in FnAssgnEvToStr.
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsObject, StrErrMsg, _ScrXmlSchema)
            strScrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")

            ' Sets strunqid in the same way as FnAssgnEvToStr, so later calls such as
            ' FnRtnListItem can use it.
            strunqid = strUsrID + strScrID + strDtTime
            ' The schema must produce an LON_tInstEnt table with a row 0. Both BrID and OprBrID
            ' take the event's branch.
            dsObject.Tables("LON_tInstEnt").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsObject.Tables("LON_tInstEnt").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsObject.Tables("LON_tInstEnt").Rows(0)("MnuId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            stropbrid = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            StrRtn(0) = "-1"
            StrRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsObject, StrErrMsg)
            Return StrRtn

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Handles a UI event on the SecAmtChk field. "Y" sets evTASKNAME to TSK_ENB; any other value
    ''' sets TSK_DSB and zeroes both percent bounds. The ctrlname and Eventname arguments are not
    ''' read.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            ' Parses into the shared ds field. The first table's row 0 must contain SecAmtChk,
            ' SecPercentLBound and SecPercentUBound.
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            If ds.Tables(0).Rows(0).Item("SecAmtChk") = "Y" Then
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_ENB")
            Else
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_DSB")
                ds.Tables(0).Rows(0).Item("SecPercentLBound") = 0
                ds.Tables(0).Rows(0).Item("SecPercentUBound") = 0
            End If
            ' Returns the class-level StrRet, the same array FnSetToDB returns, so a caller that
            ' keeps a reference to an earlier result sees its contents change.
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' The caption is copied onto the validation object before each validation, together with
    ''' ScrXmlSchema, so both must be set before fetches and saves.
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
