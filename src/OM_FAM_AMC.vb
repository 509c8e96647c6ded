' Handles one screen's requests, each of which arrives as an XML string. Every entry point first
' runs FnAssgnEvToStr, which parses the request into dsobj and colnEntVar and fills the
' class-level fields: operation tag, user, menu, branch and account key, unique id, connection
' string and screen XML. FnFetchFrmDB, FnSetToDB and FnDeleteFrmDB then branch on the operation
' tag held in strmode. They call objbl, objdal, objuna and objdraft inside a connection, and for
' writes a transaction, that objDATxn keys by strunqid. Each call returns a string array whose
' element 0 is a status ("-1" where the code commits or reports success) and whose element 1 is
' the reply XML built by FuncSetXMLString from the accumulated StrErrMsg.
Imports WELNONOFRW
Imports WELNONOFRW.FRW.TTXMLSTRING
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.CBS_Config
Imports TTDataAccess.FRW.TTDataAccess

Public Class OM_FAM_AMC

#Region "DLL Variables"
    ''' <summary>
    ''' Starts as an empty ERRMSG element, and each FuncAppendMessage call returns it with one more
    ''' message added. Nothing in this class resets it, so messages from earlier calls on the same
    ''' instance stay in later replies.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"

    Dim _ScrXmlSchema As String

    Dim _ScrXmlCaption As String

    ''' <summary>
    ''' Filled by FnAssgnEvToStr. strunqid keys the connection and transaction in objDATxn and is
    ''' handed to every data call, so all calls in one request must see the same value.
    ''' </summary>
    Dim strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' StrRet(2) declares elements 0 to 2. The code uses only element 0 (status) and element 1
    ''' (reply XML). StrRet is class-level, so it keeps its contents between calls.
    ''' </summary>
    Dim StrRet(2) As String, strdraft, strstatus As String
    Dim StrLclRet(2), StrLclBR(2) As String
    ''' <summary>
    ''' strmode holds the request's evOprtnTag and picks the Select Case branch in each public
    ''' method.
    ''' </summary>
    Dim strmode, strCrtdBy, strDtTime, strScrChangXML, strScrMVal As String
    ''' <summary>
    ''' strScrMVal is the record key "BrID|AcctID" passed to the objuna and objsys calls. strPKID
    ''' holds HDU_PK_ID from TBLCONTROLDEF. strTblName is the name of the first table in the
    ''' request.
    ''' </summary>
    Dim strScrID, strUsrID, strKyFlds, strPKID, strTblName As String
    Dim strid, strMsgID, strlinkid, stropbrid As String
    ''' <summary>
    ''' Passed to FnInsertUnAuth, FnInsertDraft and FnUpdateDraft. It is assigned only here in this
    ''' class.
    ''' </summary>
    Dim strdispfld As String = ""
    Dim strtxnflag As String
    Dim strMnuID, strxml, strxml2, strScrMnVal As String
    Dim strlogtime As String

    ''' <summary>
    ''' Filled by FuncGetXMLString and passed back into every FuncSetXMLString, so the reply carries
    ''' the same entity values. FnCallFrmUIEvent changes evTASKNAME in it before building its reply.
    ''' </summary>
    Dim colnEntVar() As Collection
    ''' <summary>
    ''' Class-level, so a branch that reads ds without assigning it sees whatever an earlier step or
    ''' call left there. dsobj is the request as parsed by FnAssgnEvToStr.
    ''' </summary>
    Dim dsnew, dsobj, dsapp, dsby, dsdraft, ds, dsHis, dssel, dsun As New DataSet
    Dim dt As New DataTable

    ''' <summary>
    ''' Set True right after each FuncBeginTransaction and False after each commit or rollback. The
    ''' Finally blocks roll back whenever it is still True, which covers exceptions and branches
    ''' that begin a transaction without ending it.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim StrMsgParam As String
    Dim strerrmsg1 As String

    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
#End Region
#Region "Object Creation"
    Dim objdal As New DAL_Loans.DAL_FAM_AMC
    Dim objxmlmsg As New FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objtheysdll As New FRW.TTDeveloper.StrManip
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Owns the connection and transaction for a given strunqid. The same strunqid is passed to the
    ''' objbl, objdal, objuna and objdraft calls made between FuncCreateConnection and
    ''' FuncCloseConnection.
    ''' </summary>
    Dim objDATxn As New DAComCon
    Dim objthedll As New FRW.TTDeveloper.StrManip
    Dim objconfig As New CBS_Config
    Dim objbl As New BL_Loans.BL_FAM_AMC
    Dim objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim strBrID, strPrdID, strAcctID, strmsgparam1, strmsgparam2, strLang As String
    Dim objbr As New BRValidation.ClsBRValidation
    Dim strerrmsgBR As String
#End Region

#Region "Public Function"


    ''' <summary>
    ''' Loads data for display according to strmode: N, M, U, V, H or G. A mode outside these falls
    ''' through the Select and returns an array whose elements were never set. The connection opened
    ''' here is closed in Finally on every path, including exceptions.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim dsXML As New DataSet
            Dim arrstrValues(2) As String

            ' Must come first because it sets strmode, strunqid and strconn, which the next lines
            ' use.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                ' FnRecValdtn1 returns a status and an XML string. On "-1", Assetname, Dateofpur
                ' (taken from the source column Datofpur) and OCP are copied from that XML's first
                ' row into row 0 of SAM_tERT in the screen dataset.
                Case "N"
                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn1(strunqid, XMLStr)
                    ' Arrays are reference types, so after this assignment arrstrValues and
                    ' StrLclRet name the same array. Writing arrstrValues(1) below also changes
                    ' StrLclRet(1).
                    arrstrValues = StrLclRet
                    ' Parsed before the next statement overwrites element 1 of the shared array
                    ' with the reply XML.
                    dsXML = objthedll.FnXMLToDS(StrLclRet(1))
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    arrstrValues(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                    If StrLclRet(0) = "-1" Then
                        If arrstrValues(0) = "-1" Then
                            ds.Tables("SAM_tERT").Rows(0).Item("Assetname") = dsXML.Tables(0).Rows(0).Item("Assetname")
                            ds.Tables("SAM_tERT").Rows(0).Item("Dateofpur") = dsXML.Tables(0).Rows(0).Item("Datofpur")
                            ds.Tables("SAM_tERT").Rows(0).Item("OCP") = dsXML.Tables(0).Rows(0).Item("OCP")
                            arrstrValues(0) = "-1"
                            arrstrValues(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            ' Reads the V023 text for strLang, fills its parameter with "Record",
                            ' appends it to StrErrMsg and builds the reply from the request
                            ' dataset dsobj with status "1".
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim lngErrMsgParam As String = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", lngErrMsgParam)
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            arrstrValues(0) = "1"
                            arrstrValues(1) = XMLStr
                        End If
                    Else
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        Dim lngErrMsgParam As String = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", lngErrMsgParam)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        arrstrValues(0) = "1"
                        arrstrValues(1) = XMLStr
                    End If
                ' Validates the screen XML with FnRecValdtn. On "-1" it loads stored values by
                ' branch, product and account. On "0" it uses the returned XML as the message. On
                ' any other status it looks the record up through objuna by strScrMVal.
                Case "M"
                    Dim arrstr(2) As String
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        ' FnLngetSecValdata returns a status and XML. Only its first row is read.
                        arrstr = objdal.FnLngetSecValdata(strunqid, strBrID, strPrdID, strAcctID)
                        dsXML = objthedll.FnXMLToDS(arrstr(1))
                        Dim dsmode As New DataSet
                        Dim dtCopy As New DataTable
                        If arrstr(0) = "-1" Then
                            ds.Tables("SAM_tERT").Rows(0).Item("Assetname") = dsXML.Tables(0).Rows(0).Item("Assetname")
                            ds.Tables("SAM_tERT").Rows(0).Item("Dateofpur") = dsXML.Tables(0).Rows(0).Item("Dateofpurchase")
                            ds.Tables("SAM_tERT").Rows(0).Item("OCP") = dsXML.Tables(0).Rows(0).Item("OCP")
                            ' Source and target column names differ, for example warrantenddate to
                            ' warranenddate, AMCamt to Amcamount and percentage to Percent.
                            ' Renaming either side breaks the copy with an exception.
                            ds.Tables("SAM_tERT").Rows(0).Item("warranenddate") = dsXML.Tables(0).Rows(0).Item("warrantenddate")
                            ds.Tables("SAM_tERT").Rows(0).Item("Amcstdate") = dsXML.Tables(0).Rows(0).Item("AMCstdate")
                            ds.Tables("SAM_tERT").Rows(0).Item("Amcendate") = dsXML.Tables(0).Rows(0).Item("AMCenddate")
                            ds.Tables("SAM_tERT").Rows(0).Item("Amcamount") = dsXML.Tables(0).Rows(0).Item("AMCamt")
                            ds.Tables("SAM_tERT").Rows(0).Item("Percent") = dsXML.Tables(0).Rows(0).Item("percentage")

                            arrstrValues(0) = "-1"
                            arrstrValues(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            ' No stored row: the status becomes "1" and message V017 is added,
                            ' read for strLang.
                            arrstrValues(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                            arrstrValues(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return arrstrValues
                        End If

                        ' Both inner branches return, so mode M never reaches the common return
                        ' after the Select from here.
                        Return arrstrValues
                    ElseIf StrLclRet(0) = "0" Then
                        ' Status "0" means FnRecValdtn's element 1 is itself the message XML. It
                        ' replaces everything accumulated in StrErrMsg.
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    Else
                        ' Status "6" adds message P009. Status "0" leaves the array exactly as
                        ' FnFetchFrmUnAuth returned it. Any other status parses element 1 and
                        ' treats the first cell of its first row as a nested screen XML.
                        arrstrValues = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If arrstrValues(0) = "6" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"))
                            arrstrValues(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        ElseIf Not arrstrValues(0) = "0" Then
                            dsun = objthedll.FnXMLToDS(arrstrValues(1))
                            ds = objthedll.FnXMLToDS(CType(dsun.Tables(0).Rows(0)(0), String))
                            ' When the nested XML yields no rows in its first table, nothing
                            ' returns here. The common return then passes on the raw
                            ' FnFetchFrmUnAuth array.
                            If ds.Tables(0).Rows.Count > 0 Then
                                ' Runs before FuncSetXMLString, so the reply is built after it has
                                ' been given colnEntVar.
                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                arrstrValues(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                Return arrstrValues
                            End If
                        End If
                    End If
                ' Uses HDU_PK_ID from the request to fetch a stored record. The first cell of its
                ' first row is a nested XML, and that XML becomes the reply. The status from
                ' FnGETUnAuth is not checked, and this branch sets element 0 to "-1".
                Case "U"
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim arr(1) As String
                    arr = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(arr(1))
                    dsun = objthedll.FnXMLToDS(CType(dsobj.Tables(0).Rows(0)(0), String))
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    arrstrValues(0) = "-1"
                    arrstrValues(1) = XMLStr
                ' Validates the request dataset itself. A "-1" here produces message V002 with the
                ' parameter "BrID, PrdID, AcctID". "0" uses the returned message XML. Only another
                ' status goes on to Fngetdata.
                Case "V"
                    Dim arr(1) As String
                    Dim dt As New DataTable
                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption

                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) = "-1" Then
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        Dim lngErrMsgParam As String = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("BrID, PrdID, AcctID", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", lngErrMsgParam)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' A status of "1" from Fngetdata gives message P019. Otherwise a copy of
                    ' TBLCONTROLDEF is added to the fetched tables. Copy is needed because a
                    ' DataTable that already belongs to dsobj cannot be added to a second DataSet.
                    arr = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
                    If Not arr(0) = "1" Then
                        dssel = objthedll.FnXMLToDS(arr(1))
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dssel.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                        arrstrValues(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                        arrstrValues(0) = "-1"
                        Return arrstrValues
                    Else
                        arrstrValues(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        arrstrValues(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If
                    Return arrstrValues

                ' Fetches history rows by HDU_PK_ID. The first table is renamed SAM_tERT so the
                ' reply uses the screen's table name, and the request's TBLCONTROLDEF is attached
                ' as a copy.
                Case "H"
                    objbl.ScrXmlSchema = ScrXmlSchema
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    Dim arr(1) As String
                    arr = objdal.FnGetHist(strunqid, strPKID)
                    If Not arr(0) = "1" Then
                        dsHis = objthedll.FnXMLToDS(arr(1))
                        dsHis.Tables(0).TableName = "SAM_tERT"
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        arrstrValues(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        arrstrValues(0) = "-1"
                        Return arrstrValues
                    Else
                        arrstrValues(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        arrstrValues(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If
                    Return arrstrValues
                ' Loads a draft by HDU_PK_ID. The draft's first cell holds the saved screen XML.
                ' Its TBLCONTROLDEF row gets the same HDU_PK_ID back, so the reply carries the key
                ' the draft was fetched with. The draft's status is not checked.
                Case "G"
                    Dim dsval As New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    Dim arr(1) As String
                    arr = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(arr(1))

                    dsval = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0))
                    dsval.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    arrstrValues(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsval, StrErrMsg)
                    arrstrValues(0) = "-1"
                Case Else
            End Select
            Return arrstrValues
        Catch ex As Exception
            ' Rethrows with the original stack trace. The Finally still closes the connection.
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Writes data according to strmode: NC/GC, MC, A, NF, GF or R. NC/GC always return inside
    ''' their branch. MC returns early only when validation fails. All other paths reach the common
    ''' tail, which rebuilds element 1 from dsobj and returns StrRet.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim Flag1 As String
            Dim dsimage As New DataSet
            Dim strAuthflag, strget, strauthget, strnewop As String
            Dim decSecPercent As Decimal
            Dim AMCType As String
            Dim dtAMCEndDate As System.DateTime
            Dim dtAMCStartDate As System.DateTime
            Dim strAMCEndDate As String
            Dim strAMCStartDate As String
            Dim strsysdate As System.DateTime
            Dim strCurSchmCode, strMsgParam3, strRemarks As String
            Dim strMsgParam2 As String
            Dim strMsgParam As String
            Dim dtCurDate As System.DateTime
            Dim strCurDate As String
            Dim strxml As String
            ' Flag1 starts at "-1" and any failed write sets it to "0". It decides commit or
            ' rollback. StrRet(0) is reset because the class-level array would otherwise keep the
            ' previous call's status.
            Flag1 = "-1"
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                ' Runs FnRecValdtn first, then the field checks when Acctid is not empty. Each
                ' failed check appends a V023 message and sets StrLclRet(0) to "1", so one reply
                ' can carry several messages.
                Case "NC", "GC"
                    strauthget = "N"
                    strget = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption
                    ' Implicit conversion to Decimal: an empty, non-numeric or DBNull Percent
                    ' throws here, before any validation message is built.
                    decSecPercent = dsobj.Tables("SAM_tERT").Rows(0).Item("Percent")
                    strRemarks = dsobj.Tables("SAM_tERT").Rows(0).Item("Remarks")
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If Not dsobj.Tables("SAM_tERT").Rows(0).Item("Acctid") = "" Then
                        dtCurDate = DateTime.Now.Date
                        strCurDate = dtCurDate.ToString
                        strsysdate = Convert.ToDateTime(strCurDate)
                        ' VB's Or evaluates every operand. If any of the five fields is empty, one
                        ' "Fill all the fields--" message is added.
                        If dsobj.Tables("SAM_tERT").Rows(0).Item("Amcamount") = "" Or dsobj.Tables("SAM_tERT").Rows(0).Item("Roapproval") = "" Or _
                        dsobj.Tables("SAM_tERT").Rows(0).Item("warranenddate") = "" Or dsobj.Tables("SAM_tERT").Rows(0).Item("Amcstdate") = "" Or _
                        dsobj.Tables("SAM_tERT").Rows(0).Item("Amcendate") = "" Then
                            StrMsgParam = "Fill all the fields--"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim lngErrMsgParam As String = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", lngErrMsgParam)
                            StrLclRet(0) = "1"
                        End If
                        ' The dates are converted only when all three date fields are non-empty.
                        ' Text that does not parse as a date still throws FormatException from
                        ' Convert.ToDateTime.
                        If dsobj.Tables("SAM_tERT").Rows(0).Item("warranenddate") <> "" And dsobj.Tables("SAM_tERT").Rows(0).Item("Amcstdate") <> "" And _
                        dsobj.Tables("SAM_tERT").Rows(0).Item("Amcendate") <> "" Then
                            dtAMCEndDate = Convert.ToDateTime(dsobj.Tables("SAM_tERT").Rows(0).Item("Amcstdate"))
                            dtAMCStartDate = Convert.ToDateTime(dsobj.Tables("SAM_tERT").Rows(0).Item("Amcendate"))
                            If dtAMCEndDate > dtAMCStartDate Then
                                StrMsgParam = "AMC Start date must be greater than AMC End date--"
                                strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                                Dim lngErrMsgParam1 As String = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", lngErrMsgParam1)
                                StrLclRet(0) = "1"
                            End If
                        End If

                        ' Example: Percent 9 with empty Remarks adds the message. Percent 8 passes
                        ' even without remarks, because the test is strictly greater than 8.
                        If (decSecPercent > 8 And strRemarks = "") Then
                            StrMsgParam = "Mention remarks for percentage is greater than 8 for confirmation--"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim lngErrMsgParam2 As String = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", lngErrMsgParam2)
                            StrLclRet(0) = "1"
                        End If

                    End If
                    ' DataTableCollection.Remove throws when the table is absent, so the screen
                    ' XML must contain both TBLCONTROLDEF and TBLOMTASK.
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)

                    ' Re-serialised from ds, and this is the XML FnInsertUnAuth stores.
                    strscreenxml = objthedll.FnDSToXML(ds)


                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strunqid, 4096)
                        TxnFlag = True
                        ' StrRet is replaced by the array FnChkApprv returns. This branch itself
                        ' returns StrLclRet.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)

                        ' Inserted under the key strScrMVal with the full screen XML, inside the
                        ' transaction begun above.
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) <> "-1" Then Flag1 = "0"

                        If Flag1 = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "-1"


                        ' GC also deletes the draft identified by strPKID in the same transaction.
                        ' Its result replaces StrLclRet, so after a commit element 0 is the
                        ' delete's status. The final reply XML is rebuilt from dsobj below.
                        If strmode = "GC" Then
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If Not StrLclRet(0) = "-1" Then
                                Flag1 = "0"
                            End If
                        End If
                        ' The commit needs the pending insert and, when the mode is GC, the draft
                        ' delete to have returned "-1".
                        If Flag1 = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                            StrLclRet(0) = "0"
                        End If
                    Else
                        ' Status "1" adds an extra V023 "Record" message on top of any field
                        ' messages. Any other status uses FnRecValdtn's element 1 as the whole
                        ' message, dropping what was appended.
                        If StrLclRet(0) = "1" Then
                            StrMsgParam = "Record"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim lngErrMsgParam As String = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", lngErrMsgParam)
                            StrLclRet(0) = "1"
                        Else
                            StrErrMsg = StrLclRet(1)
                        End If
                    End If
                    ' The reply is built from the request dataset dsobj. Its status is whatever
                    ' StrLclRet(0) holds at this point.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                ' Same field checks as NC/GC. The result that decides is StrLclRet from validating
                ' the raw request XMLStr.
                Case "MC"
                    Dim intAmcendDateval As Integer
                    Dim StrAMCflag As String
                    Dim caryErr2(2), caryErr3(2) As String
                    Dim decAMCAmount, decRoApproval As Decimal
                    intAmcendDateval = 0
                    StrAMCflag = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    Dim strimagedetail As String
                    strimagedetail = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption
                    caryErr2 = objbl.FnRecValdtn(strunqid, strimagedetail)
                    ' Re-serialised before the insert so the stored screen XML matches ds.
                    strscreenxml = objthedll.FnDSToXML(ds)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    decSecPercent = dsobj.Tables("SAM_tERT").Rows(0).Item("Percent")
                    strRemarks = dsobj.Tables("SAM_tERT").Rows(0).Item("Remarks")
                    If Not dsobj.Tables("SAM_tERT").Rows(0).Item("Acctid") = "" Then
                        dtCurDate = DateTime.Now.Date
                        strCurDate = dtCurDate.ToString
                        strsysdate = Convert.ToDateTime(strCurDate)

                        If dsobj.Tables("SAM_tERT").Rows(0).Item("Amcamount") = "" Or dsobj.Tables("SAM_tERT").Rows(0).Item("Roapproval") = "" Or _
                        dsobj.Tables("SAM_tERT").Rows(0).Item("warranenddate") = "" Or dsobj.Tables("SAM_tERT").Rows(0).Item("Amcstdate") = "" Or _
                        dsobj.Tables("SAM_tERT").Rows(0).Item("Amcendate") = "" Then
                            StrMsgParam = "Fill all the fields--"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim lngErrMsgParam As String = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", lngErrMsgParam)
                            StrLclRet(0) = "1"
                        End If

                        If dsobj.Tables("SAM_tERT").Rows(0).Item("warranenddate") <> "" And dsobj.Tables("SAM_tERT").Rows(0).Item("Amcstdate") <> "" And _
                        dsobj.Tables("SAM_tERT").Rows(0).Item("Amcendate") <> "" Then
                            dtAMCStartDate = Convert.ToDateTime(dsobj.Tables("SAM_tERT").Rows(0).Item("Amcstdate"))
                            dtAMCEndDate = Convert.ToDateTime(dsobj.Tables("SAM_tERT").Rows(0).Item("Amcendate"))
                            ' Adds the message when the AMC start date is later than the AMC end
                            ' date.
                            If dtAMCStartDate > dtAMCEndDate Then
                                StrMsgParam = "AMC Start date must be greater than AMC End date--"
                                strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                                Dim lngErrMsgParam1 As String = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", lngErrMsgParam1)
                                StrLclRet(0) = "1"
                            End If
                        End If

                        If (decSecPercent > 8 And strRemarks = "") Then
                            StrMsgParam = "Mention remarks for percentage is greater than 8 for confirmation--"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim lngErrMsgParam2 As String = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", lngErrMsgParam2)
                            StrLclRet(0) = "1"
                        End If
                    End If
                    ' Only a clean validation continues to the insert. Any failure returns
                    ' straight away with a reply built from dsobj.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strunqid, 4096)
                        TxnFlag = True
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)

                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) <> "-1" Then Flag1 = "0"

                        If Flag1 = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        ' Status "1" keeps the accumulated field messages. Any other status
                        ' replaces them with FnRecValdtn's element 1.
                        If StrLclRet(0) <> "1" Then StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    If strmode = "GC" Then
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If Not StrLclRet(0) = "-1" Then
                            Flag1 = "0"
                        End If
                    End If
                    ' StrRet goes to the common tail, which rebuilds element 1 from dsobj. The
                    ' reply built from ds above is therefore not the one returned.
                    If Flag1 = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If


                ' Approves a pending record. FnApprove's code picks the path. Codes other than "1"
                ' commit nothing, and because TxnFlag stays True, the Finally block rolls the
                ' transaction back.
                Case "A"
                    Dim dsuna, dsin As New DataSet
                    Dim strmlevelAplb As String
                    Dim stragentlvl As Integer
                    Dim strMsg As String
                    Dim arrApprove() As String
                    strmlevelAplb = "N"
                    stragentlvl = 1
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    Dim strimagedetail As String
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)


                    objDATxn.FuncBeginTransaction(strunqid, 4096)
                    TxnFlag = True
                    ' Only "1" goes on to post the record. Codes "2" to "5" map to a process
                    ' message without touching the data, and "3" to "5" to the status "0".
                    arrApprove = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If arrApprove(0) = "1" Then
                        ' The outer row holds the stored screen XML in column 0 and extra values
                        ' in the later columns.
                        dsuna = objthedll.FnXMLToDS(arrApprove(1))
                        dsin = objthedll.FnXMLToDS(CType(dsuna.Tables(0).Rows(0)(0), String))
                        ds = dsin.Copy
                        ' Starts at 1 because column 0 is the nested XML. Example: an outer row
                        ' with 4 columns adds columns 1 to 3 to ds. A name that already exists in
                        ' the table makes FnAssignToDS throw DuplicateNameException.
                        For col As Integer = 1 To dsuna.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsuna.Tables(0).Columns(col).ToString, CType(dsuna.Tables(0).Rows(0)(col), String))
                        Next
                        objdal.ScrXmlSchema = ScrXmlSchema
                        strxml = objthedll.FnDSToXML(ds)
                        ' Posts the merged dataset. The approval level "N" and agent level 1 are
                        ' passed as fixed values.
                        StrLclRet = objdal.FnUpdLONAct(strMnuID, strunqid, strxml, strDtTime, strUsrID, AllowOverride, strmlevelAplb, stragentlvl, strmode, strLang)

                        Dim arrDel(2) As String
                        ' The removal runs even when FnUpdLONAct failed. Both results must be "-1"
                        ' for the commit.
                        arrDel = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If StrLclRet(0) = "-1" And arrDel(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                        ' The message follows the posting and the removal of the pending row
                        ' together: P003 only when both succeeded.
                        If StrLclRet(0) = "-1" And arrDel(0) = "-1" Then
                            strMsg = "P003"
                        Else
                            strMsg = "E014"
                        End If

                    ElseIf arrApprove(0) = "2" Then
                        strMsg = "P003"
                    ElseIf arrApprove(0) = "3" Then
                        strMsg = "P009"
                        StrRet(0) = "0"
                    ElseIf arrApprove(0) = "4" Then
                        strMsg = "P010"
                        StrRet(0) = "0"
                    ElseIf arrApprove(0) = "5" Then
                        strMsg = "P007"
                        StrRet(0) = "0"
                    End If
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsg, "PROCESS", objthedll.FNReadResource(strMsg, strLang, "MSG"))
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                ' Saves the screen XML as a new draft in its own transaction. P005 is added on
                ' "-1" and Err001 otherwise, and the same status decides commit or rollback.
                Case "NF"
                    objDATxn.FuncBeginTransaction(strunqid, 4096)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "Err001", "validation", objthedll.FNReadResource("Err001", strLang, "MSG"))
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
                ' Updates the draft identified by HDU_PK_ID with the current screen XML. P005 is
                ' added on success and E001 otherwise. The reply uses the empty ds created just
                ' above.
                Case "GF"
                    ds = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    objDATxn.FuncBeginTransaction(strunqid, 4096)
                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objthedll.FNReadResource("E001", strLang, "MSG"))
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
                ' Rejects the pending record for strScrMVal. On "-1", P004 is added and the work
                ' is committed. On failure, E001 is added and StrRet(0) becomes "0", and the
                ' still-open transaction is rolled back in Finally.
                Case "R"
                    Dim strmlevelrj As String
                    Dim stragentlvl As Integer
                    strmlevelrj = "R"
                    stragentlvl = 1
                    objDATxn.FuncBeginTransaction(strunqid, 4096)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    ds = objthedll.FnXMLToDS(strscreenxml)

                    strxml = objthedll.FnDSToXML(ds)
                    objdal.ScrXmlSchema = ScrXmlSchema
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))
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
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", strLang, "MSG"))
                        StrRet(0) = "0"
                    End If
            End Select
            ' Common tail for every branch that does not return early. The reply is always built
            ' from dsobj, and the status comes from StrRet(0).
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw


        Finally
            ' Rolls back any transaction still open, either after an exception or after a branch
            ' that began one and did not end it.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Only mode "D" opens a connection and runs the delete. For other modes the method returns
    ''' whatever the class-level StrLclRet held, with its element 1 rebuilt from dsobj.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try

            Dim strCode, AllowOver, strdelflag, strdelxml As String

            Dim arr(2) As String
            AllowOver = "False"
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            ' Runs for every mode, so a request whose first table lacks an AssetCode column throws
            ' before the mode is checked.
            strCode = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")
            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, 4096)
                TxnFlag = True

                ds = objthedll.FnXMLToDS(strscreenxml)
                strdelxml = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = ScrXmlSchema
                strdelflag = "Y"

                ' Passes the screen id, the "BrID|AcctID" key, the delete flag "Y" and the
                ' override text "False".
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strdelflag, AllowOver)
                If StrLclRet(0) = "-1" Then
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))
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
                    ' Failure uses element 1 as the whole message. The transaction is left open,
                    ' and Finally rolls it back.
                    StrErrMsg = StrLclRet(1)
                End If
            End If
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            arr(1) = StrLclRet(1)
            arr(0) = StrLclRet(0)
            Return arr
        Catch ex As Exception
            Throw

        Finally
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Adds a string column to the first table and sets it on row 0. It needs that row to exist,
    ''' and it throws DuplicateNameException when the column name is already present.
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

#Region "Properties"


    ''' <summary>
    ''' Must be set before the public methods run. FnAssgnEvToStr, FnInitPage and FnCallFrmUIEvent
    ''' parse with it, and it is copied to objbl and objdal before their calls.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = _ScrXmlSchema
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
    ''' Copied to objbl together with ScrXmlSchema before each validation call.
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


#Region "DLL Functions"
    ''' <summary>
    ''' Parses the request twice: once with the schema into colnEntVar and DS, and once into dsImp,
    ''' whose first row holds the ev* header values. It then derives the keys every later step uses,
    ''' and it throws if BrID, AcctID or TBLCONTROLDEF's HDU_PK_ID is missing.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            ' DS is ByRef, so the caller's dataset variable (dsobj) now refers to this new
            ' DataSet.
            DS = New DataSet
            Dim dsImp As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsImp, DS, StrErrMsg)
            strScrID = dsImp.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsImp.Tables(0).Rows(0).Item("evUsrId")
            strmode = dsImp.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsImp.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = dsImp.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = dsImp.Tables(0).Rows(0).Item("evDateTime")
            strLang = dsImp.Tables(0).Rows(0).Item("evUsrBrwLang")

            strTblName = DS.Tables(0).TableName
            ' Plain concatenation with no separator. Example: user "U1", screen "S1" and date-time
            ' "T" give "U1S1T".
            strunqid = strUsrID + strScrID + strDtTime
            strconn = objconfig.GetCnStr
            ' Example: BrID "001" and AcctID "123" give "001|123".
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("AcctID")
            strBrID = DS.Tables(strTblName).Rows(0).Item("BrID")
            strAcctID = DS.Tables(strTblName).Rows(0).Item("AcctID")

            strscreenxml = objthedll.FnDSToXML(DS)
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            stropbrid = dsImp.Tables(0).Rows(0).Item("evBrId")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the Value column of the first row that GetNextValue returns. When the result has no
    ''' table or no row, the function ends without Return and yields Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsXml, DSType As New DataSet
            With objSeqGen
                dsXml = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID))
                If dsXml.Tables.Count > 0 Then
                    If dsXml.Tables(0).Rows.Count > 0 Then
                        Dim strNextVal As String
                        strNextVal = dsXml.Tables(0).Rows(0).Item("Value")
                        Return strNextVal
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses strunqid from the last FnAssgnEvToStr call on this instance, and the strxml argument is
    ''' not read. It also replaces the class-level ds.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try

            ds = New DataSet
            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose)
            Return objthedll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Passes strCurVal to SetNextValue. Example: with Changed "1" and Value "A2", it returns "A2".
    ''' With Changed "0", it returns strCurVal unchanged.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim strNextVal As String
            Dim dsGen As New DataSet
            Dim dsXml As New DataSet
            With objSeqGen
                dsXml = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
                If Not dsXml.Tables(0).Rows(0).Item("Changed") = "0" Then
                    strNextVal = dsXml.Tables(0).Rows(0).Item("Value")
                Else
                    strNextVal = strCurVal
                End If
                Return strNextVal
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' The local ds hides the class-level one. OprBrID in TBLCONTROL and BrID in SAM_tERT are both
    ''' set from the evBrId entity value, and the status is always "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try

            Dim ds As New DataSet
            Dim arrstrValues(2) As String

            ds.DataSetName = "DETAIL"

            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ds.Tables("SAM_tERT").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            arrstrValues(0) = "-1"
            arrstrValues(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return arrstrValues
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Fills the class-level ds. SecAmtChk "Y" sets evTASKNAME to TSK_ENB. Any other value sets
    ''' TSK_DSB and zeroes both percent bounds. It returns the class-level StrRet with status "-1".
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
            Throw
        End Try
    End Function
#End Region

End Class
