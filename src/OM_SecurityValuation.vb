''' <summary>
''' Handles one security valuation record for a screen. Each request arrives as XML, is split into a
''' DataSet plus a collection of environment entries, and is sent down a branch chosen by an
''' operation tag to fetch, save, draft, approve, reject or delete the record. Most public entry
''' points start with FnAssgnEvToStr, which fills the shared fields that every later step reads
''' (user, screen, menu, tag, log dates, table name, connection key, primary key) and the shared
''' dsobj, so it must run first. Writes run in a transaction keyed by strUnqID. Data goes to the
''' main table through objDAL, to a pending-approval store through objuna, or to drafts through
''' objDraft. Replies are string arrays: element 0 holds a status ("-1" for success) and element 1
''' holds XML rebuilt with the accumulated StrErrMsg messages.
''' </summary>
Public Class OM_SecurityValuation
    Dim strXML As String
    Dim strMode As String
    Dim strScrID As String
    Dim strUsrID As String
    ''' <summary>
    ''' Operation tag read from evOprtnTag. FnFetchFrmDB branches on N, M, U, V, H and G. FnSetToDB
    ''' branches on NC, GC, MC, A, NF, GF and R. FnDeleteFrmDB handles D. Any other tag matches no
    ''' Case and skips the branch work.
    ''' </summary>
    Dim strOPRTN As String
    Dim strMnuID As String
    ''' <summary>
    ''' Both fields come from the same evDateTime value. strLogDt is formatted MM-dd-yyyy, goes into
    ''' strUnqID and is passed to the objDAL writes. strLogDate is formatted dd-MM-yyyy and is
    ''' passed to several objuna calls. The two strings differ whenever day and month differ.
    ''' </summary>
    Dim strLogDt As String
    Dim strLogDate As String
    Dim strKeyID As String
    ''' <summary>
    ''' XML of the whole request DataSet, including TBLCONTROLDEF, built in FnAssgnEvToStr. Several
    ''' branches parse it, drop TBLCONTROLDEF and write it back, so its content depends on which
    ''' branch already ran.
    ''' </summary>
    Dim StringXml As String
    Dim strKyFlds As String
    ''' <summary>
    ''' Starts as the SecID. Branches then replace it with the composite key
    ''' BrID|PrdId|AcctID|SecID|ValuationID, which objuna and objDraft use to find the pending or
    ''' draft entry for the record.
    ''' </summary>
    Dim strScrMVal As String
    Dim strTblName As String
    Dim TBLCONTROL As String
    Dim strConn As String
    ''' <summary>
    ''' Built as user ID &amp; screen ID &amp; strLogDt, so user "U1" on screen "S9" gives "U1S9"
    ''' followed by the formatted date. It names the connection and transaction held by objDATxn and
    ''' is passed to every data and sequence call.
    ''' </summary>
    Dim strUnqID As String
    Dim strpkid As String
    Dim intretval As Integer
    Dim colParam As Collection
    ''' <summary>
    ''' Array of Collections that FuncGetXMLString fills, each keyed with NAME and INNERTEXT. It is
    ''' passed back into every FuncSetXMLString call, so replies carry the same environment entries,
    ''' including any changed by FnChangeColValues.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim dsobj As New DataSet
    Dim retval() As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    ''' <summary>
    ''' Each array is declared with upper bound 2, giving three elements, 0 to 2. They are fields,
    ''' so their contents survive between calls on one instance, which is why the set and delete
    ''' methods reset StrRet(0) first. StrRet carries the overall status; StrLclRet holds the result
    ''' of the latest individual call.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2) As String
    ''' <summary>
    ''' Set to True right after a transaction is begun. The Catch blocks in FnSetToDB and
    ''' FnDeleteFrmDB roll back only when it is True.
    ''' </summary>
    Dim TxnFlag As Boolean = False
    ''' <summary>
    ''' Message accumulator that starts as an empty ERRMSG element. Each FuncAppendMessage call
    ''' returns the string with one more message added, and FnInsSecDetl can replace the whole
    ''' string.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Schema passed to FuncGetXMLString and copied onto objBL and objDAL before validation and
    ''' writes. It is set only through the ScrXmlSchema property, so callers set it before using the
    ''' entry points.
    ''' </summary>
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String

    Dim StrOprBrID As String
    Dim CrtdBy As String
    Dim CrtdDt As String
    Dim ModfdBy As String
    Dim ModfdDt As String
    Dim ApprvdBy As String
    Dim ApprvdDt As String
    Dim CreatedBy As String
    Dim CreatedDate As String
    Dim strpurpose As String
    Dim LstDipFlds As String
    Dim StrDispFld As String
    Dim UniqueId As String
    Dim ConStr As String
    Dim StrLang As String
    ''' <summary>
    ''' Collaborators used by the methods. objBL runs FnRecValdtn; objDAL reads and writes the
    ''' stored valuation; objuna manages the pending-approval store; objDraft stores drafts;
    ''' objSeqGen issues sequence numbers; objXMLMsg converts between request XML and DataSets;
    ''' objthedll and objTTDepr convert between DataSets and XML and read message resources.
    ''' </summary>
    Dim objBL As New BL_Loans.BL_SecurityValuation
    Dim objDAL As New DAL_Loans.DAL_SecurityValuation
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objDALBS As New DAL_WELNONO.clsWELNONO
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
#Region "Base Methods"

#Region "BL_LOANS and Others Defined Under this Region"

    ''' <summary>
    ''' Loads data for the screen according to the operation tag and returns {status, reply XML}.
    ''' The transaction is opened only to give the data calls a connection keyed by strUnqID. The
    ''' Finally block closes that connection on every exit path, including each early Exit Function.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal blnAllowOverride As Boolean) As String()
        Try
            Dim PkVal, PkField, Brid, DupPkVal, strpurpose As String
            Dim RetStr() As String = New String(2) {}

            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            ' HDU_PK_ID from the TBLCONTROLDEF control table. Case H uses it as the history key;
            ' cases U and G read the same column again into strpkid.
            PkField = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' These reads need row 0 of the data table to contain SecID, BrID and ValuationID. A
            ' missing column throws, and the exception is rethrown to the caller.
            PkVal = dsobj.Tables(strTblName).Rows(0)("SecID")
            Brid = dsobj.Tables(strTblName).Rows(0)("BrID")
            strpurpose = dsobj.Tables(strTblName).Rows(0)("ValuationID")
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            objDATxn.FuncBeginTransaction(strUnqID, 4096)
            TxnFlag = True
            Select Case strOPRTN
                Case "N"
                    ' Case N: puts the next "SECD" sequence number into ValuationID. FnGetAutoNum
                    ' only reads the next value and does not advance the sequence. The sequence
                    ' moves forward later, when FnSetToDB's NC/GC branch calls FnSetAutoNum.
                    dsobj.Tables(0).Rows(0)("ValuationID") = FnGetAutoNum(strUnqID, "SECD", "")
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    RetStr(0) = "-1"
                    RetStr(1) = XMLStr
                Case "M"
                    Dim NNewDS As New DataSet
                    Dim CurDs As New DataSet
                    ' Case M: NNewDS is a fresh parse of StringXml, so edits to it do not touch
                    ' dsobj.
                    NNewDS = objthedll.FnXMLToDS(StringXml, "")
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, NNewDS, StrErrMsg)
                    StrLclRet = objBL.FnRecValdtn(XMLStr, strUnqID)
                    Brid = NNewDS.Tables(0).Rows(0).Item("BrID")
                    StrLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                    strpkid = dsobj.Tables(0).Rows(0).Item("Pk_ID")
                    strpurpose = NNewDS.Tables(0).Rows(0).Item("ValuationID")
                    ' The approval check's status replaces the validation status. "-1" continues
                    ' into the lookup below. Any other value returns message V194 together with
                    ' dsobj.
                    StrLclRet(0) = objDAL.FnAcctEntApprvdChk(strUnqID, Brid, strpurpose)
                    If StrLclRet(0) = "-1" Then
                        If StrLclRet(0) = "1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", objthedll.FNReadResource("V002", "", "MSG") & " SECID", "")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, NNewDS, StrErrMsg)
                            FnFetchFrmDB = StrLclRet
                            Exit Function
                        Else
                            ' Composite key. For example, BrID "01", PrdId "P1", AcctID "A7",
                            ' SecID "S3" and ValuationID "V5" give "01|P1|A7|S3|V5". The same
                            ' five-part key is built in every branch that talks to objuna or
                            ' objDraft.
                            strScrMVal = NNewDS.Tables("LON_tSecDetl").Rows(0).Item("BrID") + "|" + NNewDS.Tables("LON_tSecDetl").Rows(0).Item("PrdId") + "|" + NNewDS.Tables("LON_tSecDetl").Rows(0).Item("AcctID") + "|" + NNewDS.Tables("LON_tSecDetl").Rows(0).Item("SecID") + "|" + NNewDS.Tables("LON_tSecDetl").Rows(0).Item("ValuationID")
                            ' Status "6" from the pending lookup returns message P010. Any other
                            ' status loads the stored record through Fngetdata instead.
                            RetStr = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, Brid)
                            If RetStr(0) = "6" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", "en-US", "MSG"), "")
                                RetStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, NNewDS, StrErrMsg)
                            Else
                                Dim DSdat() As String
                                Dim AuthDS As DataSet = New DataSet
                                Dim dt As DataTable = New DataTable
                                ' Element 1 of the result is XML for the stored record found by
                                ' ValuationID (strpurpose).
                                DSdat = objDAL.Fngetdata(strScrID, strUnqID, strpurpose)

                                AuthDS = objthedll.FnXMLToDS(DSdat(1), "")
                                If AuthDS.Tables.Count > 0 Then
                                    ' The stored record has no TBLCONTROLDEF, so a copy of the
                                    ' request's table is attached. A copy is required because a
                                    ' DataTable can belong to only one DataSet, and adding dsobj's
                                    ' own table would throw.
                                    dt = dsobj.Tables("TBLCONTROLDEF").Copy
                                    AuthDS.Tables.Add(dt)
                                    AuthDS.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "D|Y"
                                    RetStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, AuthDS, StrErrMsg)
                                    RetStr(0) = "-1"
                                    FnFetchFrmDB = RetStr
                                    Exit Function
                                Else
                                    ' An empty result returns status "0" and echoes the request
                                    ' data.
                                    RetStr(0) = "0"
                                    RetStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, NNewDS, StrErrMsg)
                                End If
                            End If
                        End If
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V194", "PROCESS", objTTDepr.FNReadResource("V194", StrLang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        FnFetchFrmDB = StrLclRet
                        Exit Function
                    End If
                Case "U"
                    Dim RetString As String
                    ' Case U: loads the pending entry by HDU_PK_ID. dsobj is replaced by the outer
                    ' result, whose first cell holds another XML string, and that inner XML is
                    ' parsed again to get the record.
                    strpkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim retun() As String = objuna.FnGETUnAuth(strUnqID, strpkid)
                    dsobj = objthedll.FnXMLToDS(retun(1), "")
                    Dim CDNewds As DataSet = New DataSet
                    CDNewds = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                    RetString = objXMLMsg.FuncSetXMLString(ColnEntVar, CDNewds, StrErrMsg)
                    RetStr(0) = "-1"
                    RetStr(1) = RetString
                Case "V" 'Modify after authorize
                    Dim curntds As New DataSet
                    Dim currentdt As New DataTable
                    Dim OutDS As DataSet = New DataSet
                    Dim CDs As DataSet = New DataSet
                    Dim modds() As String
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    ' Case V: validation status "1" stops here with message V002. Any other status
                    ' goes on to the pending lookup.
                    StrLclRet = objBL.FnRecValdtn(objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg), strUnqID)
                    If StrLclRet(0) = "1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", objthedll.FNReadResource("V002", "", "MSG") & " SecID", "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        FnFetchFrmDB = StrLclRet
                        Exit Function
                    End If
                    curntds = objthedll.FnXMLToDS(StringXml, "")
                    ' TBLCONTROLDEF is removed before StringXml is rebuilt, so the saved XML holds
                    ' only the data tables.
                    curntds.Tables.Remove("TBLCONTROLDEF")

                    StringXml = objthedll.FnDSToXML(curntds)
                    strScrMVal = curntds.Tables("LON_tSecDetl").Rows(0).Item("BrID") + "|" + curntds.Tables("LON_tSecDetl").Rows(0).Item("PrdId") + "|" + curntds.Tables("LON_tSecDetl").Rows(0).Item("AcctID") + "|" + curntds.Tables("LON_tSecDetl").Rows(0).Item("SecID") + "|" + curntds.Tables("LON_tSecDetl").Rows(0).Item("ValuationID")
                    ' The pending lookup decides the outcome. "6" returns P010 with an empty data
                    ' set. Any other non-"0" status returns the pending record, unwrapped from its
                    ' first cell. "0" returns the stored record with TBLCONTROLDEF attached.
                    RetStr = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, Brid)
                    If RetStr(0) = "6" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", "", "MSG"), "")
                        RetStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, OutDS, StrErrMsg)
                    Else
                        If RetStr(0) <> "0" Then
                            CDs = objthedll.FnXMLToDS(RetStr(1), "")
                            OutDS = objthedll.FnXMLToDS(CDs.Tables(0).Rows(0).Item(0), "")
                            ' The reply is replaced only when the unwrapped table has rows;
                            ' otherwise RetStr(1) keeps the XML that FnFetchFrmUnAuth returned.
                            If OutDS.Tables(0).Rows.Count > 0 Then
                                RetStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, OutDS, StrErrMsg)
                            End If
                        Else
                            modds = objDAL.Fngetdata(strScrID, strUnqID, strpurpose)
                            curntds = objthedll.FnXMLToDS(modds(1), "")
                            currentdt = dsobj.Tables("TBLCONTROLDEF").Copy
                            curntds.Tables.Add(currentdt)
                            RetStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, curntds, StrErrMsg)
                            ' The integer -1 is converted to the string "-1" when it is stored in
                            ' the String array.
                            RetStr(0) = -1
                            FnFetchFrmDB = RetStr
                            Exit Function
                        End If
                    End If
                Case "H"
                    Dim history As New DataSet
                    Dim currentdt As New DataTable
                    Dim hisvalue() As String
                    ' Case H: history is found by the HDU_PK_ID value, and the control table is
                    ' attached as in case M.
                    hisvalue = objDAL.FnGetHist(PkField)
                    history = objthedll.FnXMLToDS(hisvalue(1), "")
                    currentdt = dsobj.Tables("TBLCONTROLDEF").Copy
                    history.Tables.Add(currentdt)
                    RetStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, history, StrErrMsg)
                    RetStr(0) = -1
                    FnFetchFrmDB = RetStr : Exit Function
                Case "G"
                    Dim DraftSTr As String
                    Dim DraftDS As DataSet = New DataSet
                    Dim OutDS As DataSet = New DataSet

                    ' Case G: loads a draft by HDU_PK_ID and unwraps the record XML from the first
                    ' cell of the draft result.
                    strpkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim retun() As String = objDraft.FnGetDraft(strUnqID, strpkid)
                    DraftDS = objthedll.FnXMLToDS(retun(1), "")
                    OutDS = objthedll.FnXMLToDS(DraftDS.Tables(0).Rows(0).Item(0), "")

                    ' The loop counts columns of Tables(0) but writes to Tables(strTblName); these
                    ' are the same table because FnAssgnEvToStr sets strTblName from Tables(0).
                    ' Values are copied by position, so the draft's table needs at least as many
                    ' columns, in the same order.
                    For i As Integer = 0 To dsobj.Tables(0).Columns.Count - 1
                        dsobj.Tables(strTblName).Rows(0)(i) = OutDS.Tables(0).Rows(0)(i)
                    Next
                    ' The positional copy overwrites Pk_ID, so the draft key is written back
                    ' afterwards.
                    dsobj.Tables(strTblName).Rows(0)("Pk_ID") = strpkid
                    RetStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    RetStr(0) = -1

            End Select
            ' When the tag matches no Case, RetStr is still the three-element array holding
            ' Nothing.
            FnFetchFrmDB = RetStr
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Set the values to  BS process 
    ''' </summary>
    ''' <param name="XMLStr">XmlString will consists form the values and will be converted to DS</param>
    ''' <remarks></remarks>

    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        ' Saves the record according to the operation tag inside one transaction. Each step that
        ' does not return "-1" sets RetVal to "0", and the branch then commits or rolls back.
        ' NC/GC return directly from their branch; the other tags reach the common tail, which
        ' builds the reply from dsobj and StrRet.
        Try
            Dim RtnRes As DataSet = New DataSet
            Dim IntCount As Integer
            Dim DraftXml As String
            Dim RetVal As String = "-1"
            Dim RetString() As String
            Dim RetStr() As String
            ' StrRet is a field, so its status is reset on every call.
            StrRet(0) = "-1"
            'Assigning ColnEntVar by separating out the values from XMLStr 

            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            objDATxn.FuncBeginTransaction(strUnqID, 4096)
            TxnFlag = True

            Select Case strOPRTN
                Case "NC", "GC"
                    Dim NewAuth As String = "N"
                    Dim ChkAppr As String = "Y"
                    Dim KnumID As String
                    Dim ChkCtr As Integer = 0
                    Dim remark As String
                    Dim CurrDS As DataSet = New DataSet
                    CurrDS = objthedll.FnXMLToDS(StringXml, "")
                    ' FnSetAutoNum advances the "SECD" sequence. remark is then replaced by the
                    ' ValuationID already held in dsobj, which case N of FnFetchFrmDB filled in.
                    remark = FnSetAutoNum(strUnqID, "SECD", "")
                    remark = dsobj.Tables(0).Rows(0).Item("ValuationID")
                    ' When CurrDS holds a different ValuationID, it takes dsobj's value, StringXml
                    ' is rebuilt from CurrDS, and message V008 is appended.
                    If CurrDS.Tables(0).Rows(0).Item("ValuationID") <> remark Then
                        CurrDS.Tables(0).Rows(0).Item("ValuationID") = remark
                        StringXml = objthedll.FnDSToXML(CurrDS)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V008", "PROCESS", objthedll.FNReadResource("V008", "", "MSG") & KnumID, "")
                    End If
                    strScrMVal = CurrDS.Tables("LON_tSecDetl").Rows(0).Item("BrID") + "|" + CurrDS.Tables("LON_tSecDetl").Rows(0).Item("PrdId") + "|" + CurrDS.Tables("LON_tSecDetl").Rows(0).Item("AcctID") + "|" + CurrDS.Tables("LON_tSecDetl").Rows(0).Item("SecID") + "|" + CurrDS.Tables("LON_tSecDetl").Rows(0).Item("ValuationID")
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, CurrDS, StrErrMsg)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objBL.FnRecValdtn(XMLStr, strUnqID)
                    ' In this branch, validation status "1" leads to the insert. Any other status
                    ' appends message V002 with " CODE" and skips all writes.
                    If StrLclRet(0) = "1" Then
                        ' CDbl converts each amount column to Double using the current culture and
                        ' stores the result back. Empty or non-numeric text throws
                        ' InvalidCastException, which goes to the Catch and rolls back.
                        CurrDS.Tables(0).Rows(0).Item("Market_Value") = CDbl(CurrDS.Tables(0).Rows(0).Item("Market_Value"))
                        CurrDS.Tables(0).Rows(0).Item("Realize_Value") = CDbl(CurrDS.Tables(0).Rows(0).Item("Realize_Value"))
                        CurrDS.Tables(0).Rows(0).Item("Appraisal_Value") = CDbl(CurrDS.Tables(0).Rows(0).Item("Appraisal_Value"))
                        CurrDS.Tables(0).Rows(0).Item("GuideLine_Value") = CDbl(CurrDS.Tables(0).Rows(0).Item("GuideLine_Value"))
                        ' DataColumnCollection.Remove throws ArgumentException when DSecID is not
                        ' present, so requests for this branch must include that column.
                        CurrDS.Tables(0).Columns.Remove("DSecID")
                        Dim XNewDs As DataSet = New DataSet
                        XNewDs = CurrDS.Copy
                        XNewDs.Tables.Remove("TBLCONTROLDEF")
                        strXML = objthedll.FnDSToXML(XNewDs)
                        ' objDAL needs the screen schema before FnInsSecDetl is called.
                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, CurrDS, StrErrMsg)

                        ' Inserts with NewAuth "N", ChkAppr "Y" and ChkCtr 0. Element 1 of the
                        ' result replaces StrErrMsg, discarding the messages added earlier.
                        StrLclRet = objDAL.FnInsSecDetl(strUnqID, strMnuID, strXML, _
                                        strLogDt, strUsrID, NewAuth, ChkAppr, ChkCtr, _
                                        AllowOverride)
                        StrErrMsg = StrLclRet(1)
                        If StrLclRet(0) <> "-1" Then
                            RetVal = "0"
                        End If
                        ' Also records the entry in the pending-approval store under the composite
                        ' key, with the full StringXml as its payload.
                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, _
                                    StrOprBrID, LstDipFlds, strUsrID, strLogDt, StringXml)
                        If StrLclRet(0) <> "-1" Then
                            RetVal = "0"
                        End If
                        ' For GC, the draft that was loaded through case G is deleted by strpkid
                        ' in the same transaction.
                        If strOPRTN = "GC" Then
                            StrLclRet = objDraft.FnDeleteDraft(strUnqID, strpkid)
                            If StrLclRet(0) <> "-1" Then
                                RetVal = "0"
                            End If
                        End If

                        ' Commits only when every step returned "-1". For example, an insert that
                        ' returns "-1" followed by a pending insert that returns "0" leaves RetVal
                        ' at "0", so everything rolls back and StrRet(0) becomes "0".
                        If RetVal = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            StrRet(0) = "0"
                        End If
                    Else
                        StrLclRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", objthedll.FNReadResource("V002", "", "MSG") & " CODE", "")
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, CurrDS, StrErrMsg)
                    ' This branch returns StrLclRet, not StrRet. Element 0 is therefore the status
                    ' of the last call made (FnInsertUnAuth or FnDeleteDraft), or "0" when
                    ' validation failed.
                    FnSetToDB = StrLclRet
                    Exit Function
                Case "MC"
                    Dim ChkCtr As Integer = 0
                    Dim ModAuth As String = "Y"
                    Dim CurDs As New DataSet
                    Dim modXml As String
                    CurDs = objthedll.FnXMLToDS(StringXml, "")
                    modXml = objXMLMsg.FuncSetXMLString(ColnEntVar, CurDs, StrErrMsg)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    ' Case MC: validation status "-1" means the record passes.
                    RetStr = objBL.FnRecValdtn(modXml, strUnqID)

                    If RetStr(0) = "-1" Then
                        strConn = objBConfg.GetCnStr
                        CurDs = objthedll.FnXMLToDS(StringXml, "")
                        CurDs.Tables.Remove("TBLCONTROLDEF")
                        StringXml = objthedll.FnDSToXML(CurDs)
                        strScrMVal = CurDs.Tables("LON_tSecDetl").Rows(0).Item("BrID") + "|" + CurDs.Tables("LON_tSecDetl").Rows(0).Item("PrdId") + "|" + CurDs.Tables("LON_tSecDetl").Rows(0).Item("AcctID") + "|" + CurDs.Tables("LON_tSecDetl").Rows(0).Item("SecID") + "|" + CurDs.Tables("LON_tSecDetl").Rows(0).Item("ValuationID")

                        ' When FnChkApprv returns "0", the stored record is updated directly with
                        ' ModAuth "Y". Otherwise the change goes to the pending store: it is
                        ' inserted when no pending entry exists for the key (lookup status "0")
                        ' and updated otherwise.
                        RetStr = objuna.FnChkApprv(strUnqID, strMnuID)

                        If RetStr(0) = "0" Then  'Not to allow Modified Record is Posted Already....... 
                            StrLclRet = objDAL.FnUPDSecDetl(strScrID, strUnqID, StringXml, strLogDt, _
                                   strUsrID, AllowOverride, ModAuth, ChkCtr)
                            If StrLclRet(0) <> "-1" Then
                                RetVal = "0"
                            End If
                        Else

                            RetStr = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)

                            If RetStr(0) = "0" Then
                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, _
                                                StrOprBrID, LstDipFlds, strUsrID, strLogDate, StringXml)
                                If StrLclRet(0) <> "-1" Then
                                    RetVal = "0"
                                End If

                            Else
                                StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, _
                                                StrOprBrID, LstDipFlds, StringXml, strUsrID, strLogDate)

                                If StrLclRet(0) <> "-1" Then
                                    RetVal = "0"
                                End If
                            End If
                        End If
                        If RetVal = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            StrRet(0) = "0"
                        End If
                        ' Message P001 is appended whether the branch committed or rolled back.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Prc001", "PROCESS", objthedll.FNReadResource("P001", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                    Else
                        ' A validation failure makes no writes and only sets the status and V002
                        ' message.
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", objthedll.FNReadResource("V002", "en-US", "MSG") & " SECID", "")
                    End If
                Case "A"
                    Dim outds As New DataSet
                    Dim outxml As New DataSet
                    Dim inds As New DataSet
                    Dim inXml As New DataSet
                    Dim Auth As String = "N"
                    Dim ChkAuth As Integer = 1
                    Dim RetChk(3) As String
                    Dim Msg As String
                    ' Case A approves a pending change. The amounts are converted to Double, and
                    ' Pk_ID is set from strpkid before the key is built.
                    inXml = objthedll.FnXMLToDS(StringXml, "")
                    inXml.Tables(0).Rows(0).Item("Market_Value") = CDbl(inXml.Tables(0).Rows(0).Item("Market_Value"))
                    inXml.Tables(0).Rows(0).Item("Realize_Value") = CDbl(inXml.Tables(0).Rows(0).Item("Realize_Value"))
                    inXml.Tables(0).Rows(0).Item("Appraisal_Value") = CDbl(inXml.Tables(0).Rows(0).Item("Appraisal_Value"))
                    inXml.Tables(0).Rows(0).Item("GuideLine_Value") = CDbl(inXml.Tables(0).Rows(0).Item("GuideLine_Value"))
                    inXml.Tables(0).Rows(0).Item("Pk_ID") = strpkid
                    StringXml = objthedll.FnDSToXML(inXml)
                    strScrMVal = inXml.Tables("LON_tSecDetl").Rows(0).Item("BrID") + "|" + inXml.Tables("LON_tSecDetl").Rows(0).Item("PrdId") + "|" + inXml.Tables("LON_tSecDetl").Rows(0).Item("AcctID") + "|" + inXml.Tables("LON_tSecDetl").Rows(0).Item("SecID") + "|" + inXml.Tables("LON_tSecDetl").Rows(0).Item("ValuationID")
                    ' FnApprove status "1" applies the pending record. "2" gives message P003
                    ' without writing. "3", "4" and "5" give P009, P010 and P007 with status "0".
                    RetChk = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrID, strUsrID, strLogDate)
                    If RetChk(0) = "1" Then
                        outds = objthedll.FnXMLToDS(RetChk(1), "")
                        ' The pending record XML sits in the first cell of the result, so it is
                        ' parsed a second time.
                        outxml = objthedll.FnXMLToDS(outds.Tables(0).Rows(0).Item(0), "")
                        inds = outxml.Copy
                        ' Starts at column 1 because column 0 holds the record XML. Each remaining
                        ' pending column is added to inds as a new string column. For example,
                        ' pending columns (XML, A, B) add A and B.
                        For IntCount = 1 To outds.Tables(0).Columns.Count - 1
                            FnAssignToDS(inds, outds.Tables(0).Columns(IntCount).ToString, outds.Tables(0).Rows(0)(IntCount))
                        Next IntCount
                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        StringXml = objthedll.FnDSToXML(inds)
                        ' Writes the approved record with Auth "N" and ChkAuth 1, then removes the
                        ' pending entry. Both calls must return "-1" for message P003 and a
                        ' commit; otherwise the message is E014 and the transaction rolls back.
                        StrLclRet = objDAL.FnUPDSecDetl(strScrID, strUnqID, StringXml, strLogDt, strUsrID, AllowOverride, Auth, ChkAuth)
                        RetString = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                        If StrLclRet(0) = "-1" And RetString(0) = "-1" Then
                            Msg = "P003"
                        Else
                            Msg = "E014"
                        End If

                        If StrLclRet(0) = "-1" And RetString(0) = "-1" Then

                            objDATxn.FuncCommitTransaction(strUnqID)

                        Else

                            objDATxn.FuncRollbackTransaction(strUnqID)
                            StrRet(0) = "0"

                        End If
                    ElseIf RetChk(0) = "2" Then

                        Msg = "P003"

                    ElseIf RetChk(0) = "3" Then
                        Msg = "P009"
                        StrRet(0) = "0"
                    ElseIf RetChk(0) = "4" Then
                        Msg = "P010"
                        StrRet(0) = "0"
                    ElseIf RetChk(0) = "5" Then
                        Msg = "P007"
                        StrRet(0) = "0"
                    End If
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, Msg, "PROCESS", objthedll.FNReadResource(Msg, "en-US", "MSG"), "")
                    ' When FnApprove did not return "1", inds is still the empty DataSet, so the
                    ' reply carries only the messages.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, inds, StrErrMsg)
                Case "NF", "GF"
                    Dim Curnds As DataSet = New DataSet
                    ' Cases NF and GF save the request as a draft under the composite key, with no
                    ' validation. The draft call's status alone decides commit or rollback.
                    Curnds = objthedll.FnXMLToDS(StringXml, "")
                    strScrMVal = Curnds.Tables("LON_tSecDetl").Rows(0).Item("BrID") + "|" + Curnds.Tables("LON_tSecDetl").Rows(0).Item("PrdId") + "|" + Curnds.Tables("LON_tSecDetl").Rows(0).Item("AcctID") + "|" + Curnds.Tables("LON_tSecDetl").Rows(0).Item("SecID") + "|" + Curnds.Tables("LON_tSecDetl").Rows(0).Item("ValuationID")

                    StrRet = objDraft.FnInsertDraft(strUnqID, strScrID, _
                                strScrMVal, StrOprBrID, StrDispFld, _
                                StringXml, CreatedBy, CreatedDate)
                    ' Success appends message P005 and failure appends E001. StrRet(1) ends up as
                    ' the data set XML that carries the messages.
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", _
                             objthedll.FNReadResource("P006", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Curnds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", _
                             objthedll.FNReadResource("E001", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Curnds, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                    End If

                Case "R"
                    Dim FinDs As DataSet = New DataSet
                    Dim ChkAuth As Integer = 0
                    Dim VerStr As String = "R"
                    ' Case R rejects a pending change. FnReject acts on the pending entry, then
                    ' the stored record is updated with VerStr "R" and ChkAuth 0. Both calls must
                    ' return "-1" for message P004 and a commit.
                    FinDs = objthedll.FnXMLToDS(StringXml, "")
                    strConn = objBConfg.GetCnStr
                    strScrMVal = FinDs.Tables("LON_tSecDetl").Rows(0).Item("BrID") + "|" + FinDs.Tables("LON_tSecDetl").Rows(0).Item("PrdId") + "|" + FinDs.Tables("LON_tSecDetl").Rows(0).Item("AcctID") + "|" + FinDs.Tables("LON_tSecDetl").Rows(0).Item("SecID") + "|" + FinDs.Tables("LON_tSecDetl").Rows(0).Item("ValuationID")
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                    If StrLclRet(0) <> "-1" Then
                        RetVal = "0"
                    End If
                    StrLclRet = objDAL.FnUPDSecDetl(strScrID, strUnqID, StringXml, strLogDt, strUsrID, AllowOverride, VerStr, ChkAuth)
                    If StrLclRet(0) <> "-1" Then
                        RetVal = "0"
                    End If
                    If RetVal = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        objDATxn.FuncCommitTransaction(strUnqID)
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        StrRet(0) = "0"
                    End If
            End Select
            ' Common tail for MC, A, NF/GF and R: the reply XML is built from dsobj with all
            ' accumulated messages, and StrRet(0) carries the status set above.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            FnSetToDB = StrRet

        Catch ex As Exception
            ' Rolls back only when a transaction was begun, then rethrows the original exception.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reads the next value for strPurpose from the sequence generator without advancing it, and
    ''' returns the Value column of the first row. When the result has no table or no row, execution
    ''' leaves the With block and the function returns Nothing.
    ''' </summary>
    Public Function FnGenerateSecID(ByVal strunqid As String, ByVal strPurpose As String) As String
        Try

            Dim RtnRes As DataSet
            Dim ActionStatus As DataSet
            RtnRes = New DataSet
            ActionStatus = New DataSet
            With objSeqGen
                RtnRes = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, ""), "")
                If RtnRes.Tables.Count > 0 Then
                    If RtnRes.Tables(0).Rows.Count > 0 Then
                        FnGenerateSecID = RtnRes.Tables(0).Rows(0).Item("Value")
                        Exit Function
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally

        End Try


    End Function

    ''' <summary>
    ''' Reads the next value for strPurpose, and when a row exists calls SetNextValue and returns
    ''' the Value column of that call's first row. With no table or row, the function returns
    ''' Nothing.
    ''' </summary>
    Public Function FnSetSecID(ByVal strunqid As String, ByVal strPurpose As String) As String
        Try

            Dim RtnRes As DataSet
            Dim ActionStatus As DataSet
            Dim StrValue As String

            RtnRes = New DataSet
            ActionStatus = New DataSet
            With objSeqGen
                RtnRes = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, ""), "")
                If RtnRes.Tables.Count > 0 Then
                    If RtnRes.Tables(0).Rows.Count > 0 Then
                        ActionStatus = objthedll.FnXMLToDS(.SetNextValue(strunqid, StrValue, strPurpose, "", ""), "")
                        FnSetSecID = ActionStatus.Tables(0).Rows(0).Item("Value")
                        Exit Function
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally

        End Try

    End Function
#End Region

#End Region

#Region "Commonly Used Methods"
    ''' <summary>
    ''' Handles a UI event by parsing the request into DsKeys and updating one environment entry.
    ''' When IsParent in the first row is True, evTASKNAME becomes "TopLevel D"; otherwise it
    ''' becomes "TopLevelEn". The reply is rebuilt from DsKeys with status "-1". The method does not
    ''' call FnAssgnEvToStr, and having no declared return type, it returns the array as Object.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, _
                      ByVal Eventname As String, ByVal blnAllowOverride As Boolean)
        Dim DsKeys As New DataSet
        Dim RetVal(2) As String

        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, DsKeys, StrErrMsg, _ScrXmlSchema)
        If DsKeys.Tables(0).Rows(0).Item("IsParent") = True Then
            FnChangeColValues("evTASKNAME", "TopLevel D", False)
        Else
            FnChangeColValues("evTASKNAME", "TopLevelEn", False)
        End If
        RetVal(0) = "-1"
        RetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsKeys, StrErrMsg)
        Return RetVal
    End Function

    ''' <summary>
    ''' Starts a screen by replacing dsobj with a fresh parse of the request and echoing it back
    ''' with status "-1". None of the shared fields that FnAssgnEvToStr fills are set here.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, ByVal blnAllowOverride As Boolean) As String()

        Try

            Dim ResStr() As String = New String(2) {}
            dsobj = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            ResStr(0) = "-1"
            ResStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            Return ResStr
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The strxml argument is not read. The list comes from strPurpose and strUnqID, which only
    ''' FnAssgnEvToStr fills, so it needs an earlier call on the same instance.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim outds As New DataSet
            ObjWELNONO.FuncInitComp()
            outds = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(outds)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes the record for tag D inside one transaction. It validates first, then deletes either
    ''' directly or together with its pending entries, depending on the menu's approval setting.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim ChkCtr As Integer = 0
            Dim DrftAuth As String = "Y"
            Dim NewDs As DataSet = New DataSet
            Dim CurDs As DataSet = New DataSet 'This dataset is to mark the default dataset is related to Bs...to pass the dataset to DAL 
            Dim RetVal As String = "-1"
            ' StrRet is a field, so its status is reset on every call.
            StrRet(0) = "-1"
            'Assgning Column Object from Coming XMLstr 
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)

            objDATxn.FuncCreateConnection(strUnqID, strConn)
            objDATxn.FuncBeginTransaction(strUnqID, 4096)
            TxnFlag = True
            Select Case strOPRTN
                Case "D"
                    Dim ValuationID As String
                    Dim RtnSt(), RtnStr1() As String
                    Dim RetStr() As String
                    Dim HduPkID As String
                    Dim strnxml As String
                    Dim strSecID As String

                    ValuationID = dsobj.Tables(strTblName).Rows(0).Item("ValuationID")

                    FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
                    HduPkID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    RetStr = New String(2) {}
                    objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, NewDs, StrErrMsg, _ScrXmlSchema)
                    strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, NewDs, StrErrMsg)
                    StringXml = objthedll.FnDSToXML(NewDs)
                    ' The branch's working values (branch, primary key, SecID, ValuationID) are
                    ' taken from the first row of this fresh parse.
                    StrOprBrID = NewDs.Tables(0).Rows(0).Item("BrID")
                    strpkid = NewDs.Tables(0).Rows(0).Item("Pk_ID")
                    strSecID = NewDs.Tables(0).Rows(0).Item("SecID")
                    ValuationID = NewDs.Tables(0).Rows(0).Item("ValuationID")
                    StringXml = objthedll.FnDSToXML(NewDs)
                    NewDs = objthedll.FnXMLToDS(StringXml, "")
                    strnxml = objXMLMsg.FuncSetXMLString(ColnEntVar, NewDs, StrErrMsg)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    RtnStr1 = objBL.FnRecValdtn(strnxml, strUnqID)
                    ' Validation status "-1" allows the delete. Any other status appends message
                    ' V099 with " ValuationID" and skips all writes.
                    If RtnStr1(0) = "-1" Then
                        strConn = objBConfg.GetCnStr
                        NewDs = objthedll.FnXMLToDS(StringXml, "")
                        NewDs.Tables.Remove("TBLCONTROLDEF")
                        StringXml = objthedll.FnDSToXML(NewDs)
                        RtnSt = objuna.FnChkApprv(strUnqID, strMnuID)

                        ' When FnChkApprv returns "0", only the stored record is deleted, passing
                        ' strSecID as the last argument. Otherwise the key is built and the
                        ' pending store is consulted, which is queried with the screen ID rather
                        ' than the menu ID.
                        If RtnSt(0) = "0" Then
                            RetStr = objDAL.FnDelete(strUnqID, StringXml, strpkid, StrOprBrID, strSecID)
                            If RetStr(0) <> "-1" Then
                                RetVal = "0"
                            End If

                        Else
                            strScrMVal = NewDs.Tables("LON_tSecDetl").Rows(0).Item("BrID") + "|" + NewDs.Tables("LON_tSecDetl").Rows(0).Item("PrdId") + "|" + NewDs.Tables("LON_tSecDetl").Rows(0).Item("AcctID") + "|" + NewDs.Tables("LON_tSecDetl").Rows(0).Item("SecID") + "|" + NewDs.Tables("LON_tSecDetl").Rows(0).Item("ValuationID")
                            RetStr = objuna.FnFetchFrmUnAuth(strUnqID, strScrID, strScrMVal, StrOprBrID)
                            ' With pending status "0", the stored record and the pending entries
                            ' are both deleted, and each result is checked. In the other path,
                            ' RetVal is decided by FnDelUnAuthRecs alone.
                            If RetStr(0) = "0" Then
                                RetStr = objDAL.FnDelete(strUnqID, StringXml, strpkid, StrOprBrID, ValuationID)
                                If RetStr(0) <> "-1" Then
                                    RetVal = "0"
                                End If
                                RetStr = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                                If RetStr(0) <> "-1" Then
                                    RetVal = "0"
                                End If
                            Else

                                RetStr = objDAL.FnDelete(strUnqID, StringXml, strpkid, StrOprBrID, ValuationID)

                                RetStr = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, StrOprBrID)

                                If RetStr(0) <> "-1" Then
                                    RetVal = "0"
                                End If
                            End If
                        End If


                        If RetVal = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            StrRet(0) = "0"
                        End If
                        ' Message P002 is appended whether the delete committed or rolled back.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", "en-US", "MSG"), "")
                        RetStr(1) = StrErrMsg

                    Else
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "VALIDATION", objthedll.FNReadResource("V099", "en-US", "MSG") & " ValuationID", "")
                    End If

            End Select

            ' The reply is built from dsobj as reparsed in the branch, with the accumulated
            ' messages and StrRet(0) as status.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            FnDeleteFrmDB = StrRet
        Catch ex As Exception
            ' Rolls back only when a transaction was begun, then rethrows.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try

    End Function
#End Region


#Region "Private Methods"

    ''' <summary>
    ''' Returns the next sequence value without advancing the sequence. It returns Nothing when the
    ''' first table has no rows; with no declared return type, the result is an Object.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim AutoDs As New DataSet
            Dim ActDs As New DataSet

            Dim AutoNum As String
            With objSeqGen
                AutoDs = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If AutoDs.Tables(0).Rows.Count > 0 Then
                    AutoNum = AutoDs.Tables(0).Rows(0).Item("Value")
                    Return AutoNum
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value and then commits it with SetNextValue. When the result's Changed column
    ''' is not "0", its Value replaces the read number. For example, a read of "105" with a reply of
    ''' Changed "1" and Value "106" returns "106"; Changed "0" returns "105".
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim AutoDs As New DataSet
            Dim ActDs As New DataSet

            Dim AutoNum As String
            With objSeqGen
                AutoDs = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If AutoDs.Tables.Count > 0 Then
                    If AutoDs.Tables(0).Rows.Count > 0 Then
                        AutoNum = AutoDs.Tables(0).Rows(0).Item("Value")
                        ActDs = objthedll.FnXMLToDS(.SetNextValue(strUnqID, AutoNum, strPurpose, "", strBrID), "")
                        If ActDs.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            AutoNum = ActDs.Tables(0).Rows(0).Item("Value")
                        End If
                        Return AutoNum
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Parses the request into the shared entry collection and a fresh data set, and reads the
    ''' environment values from the first row of a second parse into tempds. It then derives the
    ''' shared fields that every branch relies on: operation tag, table name, key fields, branch,
    ''' StringXml, connection string, strUnqID and Pk_ID. DS is ByRef, so the caller's variable,
    ''' usually dsobj, is replaced.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim tempds As New DataSet

            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXML, tempds, DS, StrErrMsg)
            strUsrID = tempds.Tables(0).Rows(0).Item("evUsrId")
            strScrID = tempds.Tables(0).Rows(0).Item("evScrId")
            strOPRTN = tempds.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = tempds.Tables(0).Rows(0).Item("evMnuId")
            ' CDate parses evDateTime using the current culture, so text it cannot parse throws
            ' here, before any transaction starts.
            strLogDt = Format(CDate(tempds.Tables(0).Rows(0).Item("evDateTime")), "MM-dd-yyyy")
            strLogDate = Format(CDate(tempds.Tables(0).Rows(0).Item("evDateTime")), "dd-MM-yyyy")
            strTblName = DS.Tables(0).TableName
            ' Columns.Item returns Nothing when SecID is missing, so reading ColumnName then
            ' throws.
            strKyFlds = DS.Tables(0).Columns.Item("SecID").ColumnName
            strScrMVal = DS.Tables(strTblName).Rows(0)("SecID")
            StrOprBrID = DS.Tables(strTblName).Rows(0)("BrID")
            LstDipFlds = DS.Tables(strTblName).Rows(0)("SecID")
            StringXml = objthedll.FnDSToXML(DS)
            strConn = objBConfg.GetCnStr
            strUnqID = strUsrID & strScrID & strLogDt
            strpkid = DS.Tables(strTblName).Rows(0).Item("Pk_ID")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' A Collection cannot overwrite a keyed item, and Add throws on an existing key, so INNERTEXT
    ''' is removed and added again. Every entry whose NAME matches is changed. With Uppend True,
    ''' INNERTEXT "Top" and ItemValue "X" become "TopX"; with False the value becomes "X".
    ''' </summary>
    Private Function FnChangeColValues(ByVal ItemName As String, ByVal ItemValue As String, Optional ByVal Uppend As Boolean = False)
        Try
            Dim _val As Object
            For i As Integer = 0 To UBound(ColnEntVar)
                If ColnEntVar(i).Item("NAME") = ItemName Then
                    _val = ColnEntVar(i).Item("INNERTEXT")
                    ColnEntVar(i).Remove("INNERTEXT")
                    If Uppend Then
                        ColnEntVar(i).Add(_val + ItemValue, "INNERTEXT")
                    Else
                        ColnEntVar(i).Add(ItemValue, "INNERTEXT")
                    End If
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds ItmName as a new string column on the first table and sets it in row 0. A column name
    ''' that already exists makes Columns.Add throw DuplicateNameException. A DBNull argument cannot
    ''' be converted to the String parameter and throws.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Stores a caption string for the screen; nothing else in the class reads it.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set

    End Property

    ''' <summary>
    ''' Sets the schema that parsing, validation and writes all use, so callers set it before
    ''' calling any entry point.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set

    End Property


End Class
