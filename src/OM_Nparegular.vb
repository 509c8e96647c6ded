''' <summary>
''' Loads, saves, approves, rejects and deletes one loan screen record by exchanging XML strings
''' with the caller, and handles one UI event on that screen. Every fetch, save, delete and UI-event
''' flow starts with FnAssgnEvToStr, which parses the incoming XML into dsobj and ColnEntVar and
''' fills the shared fields that every later call reads: the request id, the operation tag, the
''' "BrID|PrdID|AcctID" key and the re-serialised screen XML. FnFetchFrmDB then validates through
''' objbl and reads from the unauthorised store (objuna) or the DAL (objdal). FnSetToDB and
''' FnDeleteFrmDB do their writes inside a ReadCommitted transaction tracked by TxnFlag, and their
''' Finally blocks roll back if that flag is still set. Results come back as a string array: element
''' 0 is a status code, with "-1" meaning success on the success paths, and element 1 is the rebuilt
''' screen XML with the message envelope folded in.
''' </summary>
Public Class OM_Nparegular
    ''' <summary>
    ''' Shared result arrays, declared with upper bound 2 but used through indexes 0 and 1 only.
    ''' StrLclRet is often replaced outright by the array a callee returns, so its length and
    ''' contents depend on the last call that assigned it.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2) As String
    ''' <summary>
    ''' Per-request values filled by FnAssgnEvToStr (and partly by FnRtnListItem). strUnqID keys the
    ''' connection and transaction on objDATxn, so every open, begin, commit, rollback and close in
    ''' one call must see the same value.
    ''' </summary>
    Dim strXML, strScrID, strUsrID, strOPRTN, strMnuID, strKeyID, StringXml, strKyFlds, strScrMVal, strTblName, strConn, strUnqID, strPkid As String
    Dim intretval As Integer
    Dim strDtTime, strbusndate, stropbrid, strdispfld, strscreenxml, struserrole As String
    Dim BlnRes As Boolean = False
    Dim dsOM As DataSet
    Dim colParam As Collection
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Starts as an empty message envelope. Branches either append coded messages to it through
    ''' FuncAppendMessage or replace it with an error XML returned by a callee. The final value is
    ''' embedded in the returned screen XML through FuncSetXMLString.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Passed on to objbl before each validation and to FuncGetXMLString when the entity collection
    ''' is parsed.
    ''' </summary>
    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String
    Dim dss As DataSet
    ''' <summary>
    ''' dsobj holds the parsed screen data of the current request; FnAssgnEvToStr replaces it
    ''' through its ByRef parameter on each call.
    ''' </summary>
    Dim dsnew, dsobj, objds1 As New DataSet
    Dim dsapp, dsby As New DataSet
    Dim dsdraft, ds, dsHis As New DataSet
    Dim dssel As New DataSet
    Dim strLang As String
    ''' <summary>
    ''' Set to True right after FuncBeginTransaction and to False after each explicit commit or
    ''' rollback. The Finally blocks use it to roll back any transaction left open by an early exit
    ''' or an exception.
    ''' </summary>
    Dim TxnFlag As Boolean
    ''' <summary>
    ''' Record key taken from the first screen table by FnAssgnEvToStr. The "U" fetch overwrites it
    ''' with the key of the pending record.
    ''' </summary>
    Dim Strbrid, strprdid, stracctid, struniqueid As String
    ''' <summary>
    ''' Used only by the "MC" save: when ParentMnuId is not empty, ParentXML is stored as a pending
    ''' record under that menu before this screen's own pending record is stored.
    ''' </summary>
    Public Property ParentScrId() As String
    Public Property ParentMnuId() As String
    Public Property ParentXML() As String
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objdal As New WELNONO.DAL_Loans.DAL_Nparegular
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objbl As New WELNONO.BL_Loans.BL_Nparegular

    Dim objadd As New DAL_Address
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objbr As New WELNONO.BRValidation.ClsBRValidation

    ''' <summary>
    ''' Fetches the record for display according to strOPRTN: "M" (modify), "U" (pending record by
    ''' primary key), "V" (view) and "H" (history). Validation failures come back with status "1"
    ''' and the message XML. Successful reads come back with "-1".
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal blnAllowOverride As Boolean) As String()
        Try
            Dim dummy1(2) As String
            Dim dsmain, dsdraf As DataSet
            dsmain = New DataSet
            dsdraf = New DataSet
            ' This parse only supplies the environment row that carries evJobRole, which is needed
            ' by the validations below.
            objXMLMsg.FuncGetXMLString(XMLStr, dsdraf, dsmain, StrErrMsg)
            struserrole = dsdraf.Tables(0).Rows(0)("evJobRole")
            ' Must run before the connection is opened, because it sets strUnqID and strConn.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection((strUnqID), strConn)
            Select Case strOPRTN
                Case "M"
                    Dim dsmod, dsdraftm As DataSet
                    Dim DsLclRet As DataSet
                    dsmod = New DataSet
                    dsdraftm = New DataSet
                    ' dsmod is built from strscreenxml, the copy of the screen data that
                    ' FnAssgnEvToStr serialised, so the "M" replies echo the user's own input when
                    ' nothing is loaded.
                    dsmod = objTheDll.FnXMLToDS(strscreenxml, "")
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsmod, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Three outcomes: "-1" appends the V017 message and returns status "1"; "1"
                    ' carries on to the lookup; any other code treats element 1 as the callee's
                    ' message XML.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr, struserrole)
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", "en-US", "MSG"), "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsmod, StrErrMsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "1" Then
                        Dim DsUnauth As New DataSet
                        ' Looks for a pending record of this menu under the composite key
                        ' strScrMVal, for example "01|NL|123".
                        dummy1 = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, _
                                                            stropbrid)
                        ' Code "6" stops the modify with message P009 and echoes the input screen.
                        If dummy1(0) = "6" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objTheDll.FNReadResource("P009", "en-US", "MSG"), "")
                            dummy1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsmod, StrErrMsg)
                            Return dummy1
                        ElseIf dummy1(0) <> "0" Then
                            dsdraftm = objTheDll.FnXMLToDS(dummy1(1), "")
                            dsmod = objTheDll.FnXMLToDS(dsdraftm.Tables(0).Rows(0).Item(0), "")
                            If dsmod.Tables(0).Rows.Count > 0 Then
                                ' The flag arguments here are "N","N", while the main-table path
                                ' below passes "Y","N".
                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "N", "N")
                                Dim DsRecStat As New DataSet
                                ' The fourth argument here is strdispfld, which FnAssgnEvToStr
                                ' fills from the same Acctid column as stracctid.
                                StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, strdispfld)
                                If StrLclRet(0) = "1" Then
                                    DsRecStat = objTheDll.FnXMLToDS(StrLclRet(1), "")
                                    ' Copies the last-modified user and date of the stored record
                                    ' into the environment values, so the reply shows who changed
                                    ' it last.
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsRecStat.Tables(0).Rows(0)("LstModBy"))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsRecStat.Tables(0).Rows(0)("LstModDt"))
                                End If
                                dummy1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsmod, StrErrMsg)
                                dummy1(0) = "-1"
                                Return dummy1
                            End If
                            ' Reached when the pending data set has no rows. The reply is built
                            ' from dsobj with status "1".
                            dummy1(0) = "1"
                            dummy1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            Return dummy1
                        Else
                            ' Code "0": nothing is pending, so the record is read from the main
                            ' tables.
                            Dim Loc_Strarr() As String
                            Loc_Strarr = objdal.FnGetData(strUnqID, Strbrid, stracctid, strprdid)
                            Dim objds2 As New DataSet
                            Dim objdscopy As New DataTable
                            objds2 = objTheDll.FnXMLToDS(Loc_Strarr(1), "")
                            If Loc_Strarr(0) = "1" Then
                                ' The loaded table is renamed and copied because a DataTable can
                                ' belong to only one DataSet; adding objds2's table directly would
                                ' throw. Remove throws an ArgumentException if dsobj has no
                                ' Lon_tNachmandate table.
                                objds2.Tables(0).TableName = "Lon_tNachmandate"
                                objdscopy = objds2.Tables(0).Copy
                                dsobj.Tables.Remove("Lon_tNachmandate")
                                dsobj.Tables.Add(objdscopy)
                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")
                                Dim DsRecStat As New DataSet
                                StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                                If StrLclRet(0) = "1" Then
                                    DsRecStat = objTheDll.FnXMLToDS(StrLclRet(1), "")
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsRecStat.Tables(0).Rows(0)("LstModBy"))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsRecStat.Tables(0).Rows(0)("LstModDt"))
                                End If
                                ' Adds the descriptive BrID and AcctID values to the replaced
                                ' Lon_tNachmandate table before the table is serialised.
                                FnAssignDescrFlds(dsobj)
                                dummy1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)


                                dummy1(0) = "-1"
                                Return dummy1
                            Else
                                ' The DAL found no record, so the V017 message goes back with the
                                ' input screen and status "1".
                                dummy1(0) = "1"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", "en-US", "MSG"), "")
                                dummy1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsmod, StrErrMsg)
                                Return dummy1
                            End If

                        End If
                    Else
                        ' Validation returned a code other than "-1" or "1". Its element 1 is used
                        ' as the message envelope as it stands.
                        StrErrMsg = StrLclRet(1)
                        dummy1(0) = "1"
                        dummy1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsmod, StrErrMsg)
                        Return dummy1
                    End If
                ' Reads a pending record by the HDU_PK_ID in TBLCONTROLDEF, unwraps its nested
                ' screen XML and returns it with status "-1". No validation runs for this
                ' operation.
                Case "U"
                    Dim strarr() As String
                    strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strarr = objuna.FnGETUnAuth(strUnqID, strPkid)
                    ' dsobj is replaced by the wrapper data set, whose first cell holds the screen
                    ' XML parsed into rsult on the next lines.
                    dsobj = objTheDll.FnXMLToDS(strarr(1), "")
                    Dim rsult As New DataSet
                    rsult = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")

                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "N", "N")
                    ' The key fields are overwritten with the pending record's BrID, AcctID and
                    ' prdid, so the status lookup below uses that record's key rather than the
                    ' input's key.
                    Strbrid = rsult.Tables(0).Rows(0)("BrID")
                    stracctid = rsult.Tables(0).Rows(0)("AcctID")
                    strprdid = rsult.Tables(0).Rows(0)("prdid")
                    Dim DsRecStat As New DataSet
                    StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                    If StrLclRet(0) = "1" Then
                        DsRecStat = objTheDll.FnXMLToDS(StrLclRet(1), "")
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsRecStat.Tables(0).Rows(0)("LstModBy"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsRecStat.Tables(0).Rows(0)("LstModDt"))
                    End If
                    Dim XMLStr1 As String
                    XMLStr1 = objXMLMsg.FuncSetXMLString(ColnEntVar, rsult, StrErrMsg)
                    dummy1(0) = "-1"
                    dummy1(1) = XMLStr1
                    Return dummy1
                ' Validates the current screen first, then reads the record from the main tables
                ' and also copies SendToEdit into evRecModifiedStatus.
                Case "V"
                    Dim dsget As DataSet
                    Dim Loc_Strarr() As String
                    dsget = New DataSet
                    Dim rs As DataTable
                    rs = New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' The same XML-from-dsobj conversion is repeated at 169 only when validation
                    ' fails, to echo the screen with the message.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg), struserrole) 'fnchkdup or valdns
                    If StrLclRet(0) <> "1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    Loc_Strarr = objdal.FnGetData(strUnqID, Strbrid, stracctid, strprdid)
                    If Loc_Strarr(0) = "1" Then
                        dsget = objTheDll.FnXMLToDS(Loc_Strarr(1), "")
                        objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")
                        Dim DsRecStat As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                        If StrLclRet(0) = "1" Then
                            DsRecStat = objTheDll.FnXMLToDS(StrLclRet(1), "")
                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsRecStat.Tables(0).Rows(0)("SendToEdit"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsRecStat.Tables(0).Rows(0)("LstModBy"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsRecStat.Tables(0).Rows(0)("LstModDt"))
                        End If
                        dummy1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsget, StrErrMsg)
                        ' The integer -1 is converted to the string "-1" when it is stored in the
                        ' String array.
                        dummy1(0) = -1
                        Return dummy1
                    Else
                        dummy1(0) = "1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", "en-US", "MSG"), "")
                        ' The failure reply is built from the class-level ds rather than from
                        ' dsget or dsobj.
                        dummy1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        Return dummy1
                    End If
                ' Validates, then returns the history rows for the HDU_PK_ID with a copy of
                ' TBLCONTROLDEF appended, so the screen keeps its control definition alongside the
                ' history.
                Case "H"
                    Dim rsult, dsret As DataSet
                    Dim strarr() As String
                    Dim rs As DataTable
                    rsult = New DataSet
                    rs = New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg), struserrole) 'fnchkdup or valdns
                    If StrLclRet(0) <> "1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strarr = objdal.FnGetHist(strUnqID, strPkid)
                    If strarr(0) = "1" Then
                        rsult = objTheDll.FnXMLToDS(strarr(1), "")
                        ' Copy is needed because TBLCONTROLDEF still belongs to dsobj, and a table
                        ' cannot be added to a second DataSet.
                        rs = dsobj.Tables("TBLCONTROLDEF").Copy
                        rsult.Tables.Add(rs)
                        objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")
                        Dim DsRecStat As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                        If StrLclRet(0) = "1" Then
                            DsRecStat = objTheDll.FnXMLToDS(StrLclRet(1), "")
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsRecStat.Tables(0).Rows(0)("LstModBy"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsRecStat.Tables(0).Rows(0)("LstModDt"))
                        End If
                        dummy1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, rsult, StrErrMsg)
                        dummy1(0) = -1
                        Return dummy1
                    Else
                        dummy1(0) = "1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", "en-US", "MSG"), "")
                        dummy1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        Return dummy1
                    End If

            End Select
        Catch Exp As Exception
            Throw
        Finally
            ' Runs on every exit, including the early Returns and rethrown exceptions, so the
            ' connection keyed by strUnqID is closed each time.
            objDATxn.FuncCloseConnection(strUnqID)

        End Try
    End Function
    ''' <summary>
    ''' Saves through one of three flows chosen by strOPRTN: "MC" (modify, direct or via the
    ''' maker-checker store), "A" (approve a pending record) and "R" (reject it). Each flow opens
    ''' its own transaction.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Try
            Dim InstEntVal As Integer
            Dim AppStat As String
            Dim strMsgID As String
            ' Must precede the connection and the parse below, because it sets strUnqID, strConn
            ' and strOPRTN.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)

            objDATxn.FuncCreateConnection((strUnqID), strConn)
            Dim ds, dsxml, dsrslt As DataSet
            Dim dummy1() As String
            ds = New DataSet
            dsxml = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, dsxml, ds, StrErrMsg)
            struserrole = dsxml.Tables(0).Rows(0)("evJobRole")
            Select Case strOPRTN
                'Check Modify option used in maker checker
                Case "MC"
                    Dim inc, res, aprrej, Deleted, dummy(), strXML As String
                    Dim dsunappr As DataSet
                    Dim intres, StrLocRec(), StrErr() As String
                    Dim BusinessDate As String
                    Dim iLoop, intDesc, intTotRecCount As Integer
                    Dim RecFetDup As Integer = 0
                    Deleted = "Y"
                    res = "-1"
                    Dim dsrecauth As New DataSet
                    ' The transaction is opened before validation. If validation fails, nothing
                    ' commits it, and the Finally block rolls it back because TxnFlag is still
                    ' True.
                    objDATxn.FuncBeginTransaction((strUnqID), TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    dsrecauth = objTheDll.FnXMLToDS(strscreenxml, "")
                    strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsrecauth, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLocRec = objbl.FnRecValdtn(strUnqID, strXML, struserrole) 'fnchkdup or valdns
                    If StrLocRec(0) = "1" Then
                        strConn = objsys.GetCnStr
                        ' "0" means this menu needs no approval, so the main tables are updated
                        ' directly. Any other code routes the change through the unauthorised
                        ' store.
                        StrLocRec = objuna.FnChkApprv(strUnqID, strMnuID)
                        ' strXML is rebuilt from dsrecauth alone here, while validation above
                        ' received the XML with the environment values.
                        strXML = objTheDll.FnDSToXML(dsrecauth)
                        If StrLocRec(0) = "0" Then
                            StrLclRet = objdal.FnupdInstEnt _
                                    (strMnuID, strUnqID, strXML, strDtTime, strUsrID, Deleted, RecFetDup, strOPRTN, strLang, AllowOverride, _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)
                            If StrLclRet(0) <> "-1" Then
                                res = "0"
                            End If

                        Else
                            ' "0" means no pending record exists for this key. The main-table
                            ' update runs first, and only if it returns "-1" is the screen also
                            ' stored as a new pending record.
                            dummy = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                            If dummy(0) = "0" Then
                                StrLclRet = objdal.FnupdInstEnt _
                                  (strMnuID, strUnqID, strXML, strDtTime, strUsrID, Deleted, RecFetDup, strOPRTN, strLang, AllowOverride, _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)
                                If StrLclRet(0) <> "-1" Then
                                    res = "0"
                                End If
                                If StrLclRet(0) = "-1" Then
                                    ' With a parent menu set and no pending parent record, the
                                    ' parent XML is stored first and the child screen is stored
                                    ' only if that succeeds. If the parent already has a pending
                                    ' record, only the child is stored.
                                    If _ParentMnuId <> "" Then
                                        StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, stropbrid)
                                        If StrLclRet(0) = "0" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                            If StrLclRet(0) = "-1" Then
                                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                                If StrLclRet(0) <> "-1" Then
                                                    res = "0"
                                                End If
                                            Else
                                                res = "0"
                                            End If
                                        Else
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                            If StrLclRet(0) <> "-1" Then
                                                res = "0"
                                            End If
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            res = "0"
                                        End If
                                    End If
                                End If
                            Else
                                ' A pending record already exists. Business-rule validation runs,
                                ' and on "-1" the pending record is overwritten with the new
                                ' screen XML. Otherwise the rule message becomes StrErrMsg and the
                                ' save fails.
                                StrLclRet = objbr.FnBrValidation(strMnuID, strscreenxml, strOPRTN, strUnqID, strLang, AllowOverride, _ScrXmlCaption, strDtTime, strUsrID, strMnuID, stropbrid)
                                If StrLclRet(0) = -1 Then
                                    StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                                    If StrLclRet(0) <> "-1" Then
                                        res = "0"
                                    End If
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    res = "0"
                                End If
                            End If
                        End If
                        ' Commit only if every step kept res at "-1", then append P001. On
                        ' rollback, StrErrMsg takes element 1 of the last callee's result.
                        If res = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", "en-US", "MSG"), "")
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            StrErrMsg = StrLclRet(1)
                        End If
                    Else
                        ' Validation failed: the message comes from the validator, and the open
                        ' transaction is left for the Finally block to roll back.
                        StrErrMsg = StrLocRec(1)
                        res = "0"
                    End If
                    ' Element 0 is res, so the caller sees "-1" for success and "0" for any
                    ' failure.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    StrLclRet(0) = res
                    Return StrLclRet

                    'Check Approve option used in maker checker
                Case "A"
                    Dim intCurRecCount, iLoop As Integer
                    Dim dsapp, dsrec, dscurr, objdup As New DataSet
                    Dim typPrevRecFmt, strcolname() As String
                    Dim strprevxml As String
                    Dim intInstNo As Integer
                    Dim intLegInstNo As Integer
                    Dim aprdel As String = "N"
                    Dim intcount As Integer = 1
                    objDATxn.FuncBeginTransaction((strUnqID), TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' Pre-set to "0" and empty so that any code other than "1" reaches the
                    ' rollback branch below.
                    StrLclRet(0) = "0"
                    StrLclRet(1) = ""
                    dummy1 = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)

                    If dummy1(0) = "1" Then
                        dsapp = objTheDll.FnXMLToDS(dummy1(1), "")
                        ' The approval result nests the screen XML in the first cell, so it is
                        ' parsed a second time into dsrec.
                        dsrec = objTheDll.FnXMLToDS(dsapp.Tables(0).Rows(0).Item(0), "")
                        dscurr = dsrec.Copy
                        ' Starts at column 1, skipping the nested XML in column 0, and adds every
                        ' other column of the approval row as a string column on every row of
                        ' dscurr's first table. For example, an approval row with three columns
                        ' adds columns 1 and 2.
                        For iLoop = 1 To (dsapp.Tables(0).Columns.Count - 1)
                            FnAssignToDS(dscurr, dsapp.Tables(0).Columns(iLoop).ToString, dsapp.Tables(0).Rows(0).Item(iLoop))
                        Next

                        strXML = objTheDll.FnDSToXML(dscurr)

                        StrLclRet = objdal.FnupdInstEnt _
                            (strMnuID, strUnqID, strXML, strDtTime, strUsrID, aprdel, intcount, strOPRTN, strLang, AllowOverride, _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)
                        ' The pending record is deleted only after the main-table update has
                        ' returned "-1". Both steps must succeed for P003 to be chosen.
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)

                        End If
                        If StrLclRet(0) = "-1" Then
                            strMsgID = "P003"
                        End If
                    ElseIf dummy1(0) = "2" Then
                        strMsgID = "P014"
                    ElseIf dummy1(0) = "3" Then
                        strMsgID = "P007"
                    ElseIf dummy1(0) = "4" Then
                        strMsgID = "V040"

                    ElseIf dummy1(0) = "5" Then
                        strMsgID = "P008"
                    End If
                    ' Failure codes are appended here. The success message P003 is appended only
                    ' after the commit below.
                    If strMsgID = "P014" Or strMsgID = "P007" Or strMsgID = "V040" Or strMsgID = "P008" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objTheDll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objTheDll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                        ' On rollback, the accumulated messages are kept unless the last callee
                        ' returned a non-empty message.
                        If StrLclRet(1) <> "" Then
                            StrErrMsg = StrLclRet(1)
                        End If
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet

                ' Rejects the pending record, then writes the screen as entered with aprdel "R"
                ' and count 0. The commit happens only if both calls return "-1".
                Case "R"
                    Dim aprdel As String = "R"
                    Dim intcount As Integer = 0

                    objDATxn.FuncBeginTransaction((strUnqID), TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) = "-1" Then
                        ' Inserting modified values
                        StrLclRet = objdal.FnupdInstEnt _
                            (strMnuID, strUnqID, strscreenxml, strDtTime, strUsrID, aprdel, intcount, strOPRTN, strLang, AllowOverride, _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)
                    End If

                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    Else
                        ' This error message is read in strLang, while the other messages in this
                        ' class are read in "en-US".
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTheDll.FNReadResource("E001", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                        StrLclRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet

            End Select


        Catch exp As Exception

            Throw

        Finally
            ' Rolls back any transaction that an early Return or an exception left open, such as
            ' the "MC" validation failure.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' Handles UI events for the CHKFreezed control only; other controls just echo the screen with
    ''' status "-1". No return type is declared, so the function returns Object.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal AllowOverride As Boolean)
        Try
            ' This parses into the class-level ds. FnAssgnEvToStr then supplies strbusndate, which
            ' the date logic below uses.
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            FnAssgnEvToStr(xmlstr, ColnEntVar, dsobj)
            If ctrlname = "CHKFreezed" Then
                ' A blank previous status is treated as "N" before it is compared.
                If ds.Tables("TBLCONTROL").Rows(0).Item("PrevStatus") = "" Then
                    ds.Tables("TBLCONTROL").Rows(0).Item("PrevStatus") = "N"
                End If
                ' Both branches do the same thing. If Freezed equals PrevStatus, PrevDate is
                ' restored; otherwise FreezedDt becomes the business date. For example, a blank
                ' PrevStatus (now "N") with Freezed "Y" sets FreezedDt to strbusndate.
                If ds.Tables("LON_tInstEnt").Rows(0).Item("Freezed") = "Y" Then
                    If ds.Tables("LON_tInstEnt").Rows(0).Item("Freezed") = ds.Tables("TBLCONTROL").Rows(0).Item("PrevStatus") Then
                        ds.Tables(0).Rows(0)("FreezedDt") = ds.Tables("TBLCONTROL").Rows(0).Item("PrevDate")
                    Else
                        ds.Tables(0).Rows(0)("FreezedDt") = strbusndate
                    End If
                Else
                    If ds.Tables("LON_tInstEnt").Rows(0).Item("Freezed") = ds.Tables("TBLCONTROL").Rows(0).Item("PrevStatus") Then
                        ds.Tables(0).Rows(0)("FreezedDt") = ds.Tables("TBLCONTROL").Rows(0).Item("PrevDate")
                    Else
                        ds.Tables(0).Rows(0)("FreezedDt") = strbusndate
                    End If

                End If


            End If
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Deletes the record for operation "D": pending entries are removed first, then the account
    ''' status is changed through the DAL, inside one transaction. StrRet(0) stays "-1" unless that
    ''' transaction is rolled back.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection((strUnqID), strConn)
            Dim ds As New DataSet
            ds = objTheDll.FnXMLToDS(strscreenxml, "")
            ' The key objects are read from LON_tInstEnt in the re-serialised screen and passed to
            ' the DAL as Objects.
            Dim Objbrid As Object = ds.Tables("LON_tInstEnt").Rows(0).Item("BrID")
            Dim Objprdid As Object = ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID")
            Dim Objacctid As Object = ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")
            strXML = objTheDll.FnDSToXML(ds)
            Select Case strOPRTN
                Case "D"
                    objDATxn.FuncBeginTransaction((strUnqID), TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                    ' The DAL change runs only if the pending records were removed. Otherwise
                    ' StrLclRet keeps that call's failing result.
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnDelchgAccStat(strUnqID, strMnuID, strXML, strOPRTN, Objbrid, Objprdid, Objacctid, strLang)
                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg
                        Else
                            StrErrMsg = StrLclRet(1)
                            ' Forces a non-success code so that the rollback branch runs with the
                            ' DAL's message.
                            StrLclRet(0) = "0"
                        End If
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                        ' The caller receives the failing status code of whichever step failed.
                        StrRet(0) = StrLclRet(0)
                    End If
            End Select
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch Exp As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)

        End Try
    End Function
    ''' <summary>
    ''' Fetches descriptive values for the current key through FnGetDesc, which signals success with
    ''' "-1". It copies BrID and AcctID into the first row of Lon_tNachmandate, adding both columns
    ''' when BrID is absent.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try
            Dim dsdesc As New DataSet
            Dim strd() As String
            strd = objdal.FnGetDesc(strUnqID, Strbrid, strprdid, stracctid)
            If strd(0) = "-1" Then
                dsdesc = objTheDll.FnXMLToDS(strd(1), "")
                If Not ds.Tables("Lon_tNachmandate").Columns.Contains("BrID") Then
                    ds.Tables("Lon_tNachmandate").Columns.Add("BrID")
                    ds.Tables("Lon_tNachmandate").Columns.Add("AcctID")
                End If

                ds.Tables("Lon_tNachmandate").Rows(0)("BrID") = dsdesc.Tables(0).Rows(0)("BrID")
                ds.Tables("Lon_tNachmandate").Rows(0)("AcctID") = dsdesc.Tables(0).Rows(0)("AcctID")
            End If
        Catch Exp As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prepares a new screen: it names the data set DETAIL, sets the task name, and defaults the
    ''' operating branch, BrID and menu id from the environment values. It does not call
    ''' FnAssgnEvToStr.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, ByVal blnAllowOverride As Boolean) As String()
        Try
            Dim ds As New DataSet
            Dim Strarr(2) As String
            ds.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "DisFrezdDt")
            ds.Tables("TBLCONTROL").Rows(0)("OpBrid") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ds.Tables("Lon_tNachmandate").Rows(0)("BrID") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ds.Tables("TBLCONTROL").Rows(0)("MnuId") = objBSGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            Strarr(0) = "-1"
            Strarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return Strarr
        Catch Exp As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a request id from user, screen and date-time, then returns the list items for
    ''' strPurpose as XML. The collections passed in start empty.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim dsxml, dsRLI As New DataSet
        Dim ENT_MODULE As New Collection
        Dim ENT_CONTROL As New Collection
        Try
            objXMLMsg.FuncGetXMLString(strxml, dsxml, dsRLI, StrErrMsg)
            strScrID = dsxml.Tables(0).Rows(0)("evScrId")
            strUsrID = dsxml.Tables(0).Rows(0)("evUsrId")
            strDtTime = dsxml.Tables(0).Rows(0)("evDateTime")
            ' Unlike FnAssgnEvToStr, this id keeps its spaces. For example, "U1", "S9" and "T 1"
            ' give "U1S9T 1" here but "U1S9T1" there.
            strUnqID = strUsrID & strScrID & strDtTime
            dsRLI = objsys.FnRtnListItem(strUnqID, strPurpose, ENT_MODULE, ENT_CONTROL)
            Return objTheDll.FnDSToXML(dsRLI)
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Parses the request twice: once into the entity collection and screen data set with the
    ''' schema, and once into the environment data set dsodp. It then copies the environment values
    ''' and the record key into the shared fields that every later flow depends on.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            ' A fresh data set ensures that no tables from a previous request stay in the caller's
            ' dsobj.
            DS = New DataSet
            Dim dsodp As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXML, dsodp, DS, StrErrMsg)
            strScrID = dsodp.Tables(0).Rows(0)("evScrId")
            strUsrID = dsodp.Tables(0).Rows(0)("evUsrId")
            strOPRTN = dsodp.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dsodp.Tables(0).Rows(0)("evMnuId")
            strLang = dsodp.Tables(0).Rows(0)("evUsrBrwLang")
            strDtTime = dsodp.Tables(0).Rows(0)("evDateTime")
            strTblName = DS.Tables(0).TableName
            strUnqID = strUsrID & strScrID & strDtTime
            ' Spaces are removed so that the same id is used for the connection and the
            ' transaction calls on objDATxn.
            strUnqID = Replace(strUnqID, " ", "")
            strConn = objBConfg.GetCnStr
            Strbrid = DS.Tables(0).Rows(0)("BrID")
            stracctid = DS.Tables(0).Rows(0)("Acctid")
            strprdid = DS.Tables(0).Rows(0)("PrdID")
            strbusndate = dsodp.Tables(0).Rows(0)("evBusnsDt")
            stropbrid = dsodp.Tables(0).Rows(0)("evBrId")
            strdispfld = DS.Tables(0).Rows(0)("Acctid")
            ' Key order is branch, product, account. For example, BrID "01", PrdID "NL" and AcctID
            ' "123" give "01|NL|123", which is used for every lookup in the unauthorised store.
            strScrMVal = Strbrid + "|" + strprdid + "|" + stracctid
            strPkid = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' The screen data is serialised last, after parsing, and this string is what the "M",
            ' "MC", "R" and "D" flows rebuild or store.
            strscreenxml = objTheDll.FnDSToXML(DS)

        Catch Exp As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Ensures that the first table of DSet has a string column named ItmName and writes ItmVal
    ''' into every row. For example, a two-row table without that column gains it, and both rows
    ''' receive the value.
    ''' </summary>
    Private Function FnAssignToDS( _
                    ByRef DSet As DataSet, _
                    ByVal ItmName As String, _
                    ByVal ItmVal As String)

        Dim blnDupCol As Boolean = False
        Dim Dtcol As New DataColumn
        Try
            Dim iLoop As Integer
            ' The column-name check is case-sensitive, since it compares names with "=" rather
            ' than through Columns.Contains.
            For iLoop = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(iLoop).ColumnName = ItmName Then
                    blnDupCol = True
                    Exit For
                End If
            Next
            If blnDupCol = False Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            For iLoop = 0 To DSet.Tables(0).Rows.Count - 1
                ' When ItmName is empty, the row loop writes nothing.
                If ItmName <> "" Then
                    DSet.Tables(0).Rows(iLoop)(ItmName) = ItmVal.ToString
                End If
            Next
        Catch Exp As Exception
            Throw
        End Try
    End Function
End Class
