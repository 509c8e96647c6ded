Option Strict Off
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.DAL_Loans
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.CBS_Config
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.BL_Loans
Imports WELNONO.DAL_WELNONO

''' <summary>
''' Screen-side logic for the guarantor details screen. Each public method takes the screen's XML
''' message, splits it into the event collection ColnEntVar and one or more screen DataSets, runs
''' business-layer validation and data-access calls, and returns a (code, XML) pair. The returned
''' XML is rebuilt from the event collection, the screen DataSet and the accumulated StrErrMsg.
''' Per-request values such as ids, the operation tag, the connection key and the transaction flag
''' live in fields, so two calls running at once on one instance would overwrite each other's
''' values.
''' </summary>
Public Class OM_GuarDetl
    ''' <summary>
    ''' Message block that FuncAppendMessage extends and FuncSetXMLString embeds in every returned
    ''' screen XML. It starts as an empty ERRMSG element and, being a field, carries its content
    ''' from one call to the next on the same instance unless a branch assigns it afresh.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Screen snapshot as XML. FnSetToDB stores it in drafts and unauthorised entries, while
    ''' FnCallFrmUIEvent and FnAssignAddsToDS reuse the same field for address XML. Its content is
    ''' therefore whatever the last writer put there.
    ''' </summary>
    Dim strXML As String
    Dim strMode As String
    Dim strScrID As String
    Dim strUsrID As String
    ''' <summary>
    ''' Operation tag from evOprtnTag; it picks the Case branch in each entry method. It holds N, M,
    ''' G, U, V or H on fetch; NC, GC, MC, NF, GF, A or R on save; and D on delete.
    ''' </summary>
    Dim strOPRTN As String
    ''' <summary>
    ''' Menu id from evMnuId; used as the key for the approval-rights check, the unauthorised queue
    ''' and the draft store.
    ''' </summary>
    Dim strMnuID As String
    Dim strKeyID As String
    Dim StringXml As String
    Dim strKyFlds As String
    Dim strscreenxml As String
    ''' <summary>
    ''' Record key built by FnAssgnEvToStr as BrID, PrdID and AcctID joined by "|". It identifies
    ''' this account's entry in the unauthorised queue and the draft store.
    ''' </summary>
    Dim strScrMVal As String
    Dim strTblName As String
    ''' <summary>
    ''' Connection string read from CBS_Config.GetCnStr.
    ''' </summary>
    Dim strConn As String
    ''' <summary>
    ''' Key under which objDATxn keeps this request's connection and transaction, made of user id,
    ''' screen id and event time. Every begin, commit, rollback and close must pass the same key
    ''' that created the connection.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' HDU_PK_ID from the control-definition table; it selects the draft, unauthorised entry or
    ''' history rows to load, update or delete.
    ''' </summary>
    Dim strPkid As String
    ''' <summary>
    ''' Event date-time; it stamps created, modified and approved times and forms the tail of
    ''' strUnqID.
    ''' </summary>
    Dim strDtTime As String
    Dim stracctid As String
    Dim strLang As String
    ''' <summary>
    ''' Business date from evBusnsDt, copied into the control row's BusnsDt column.
    ''' </summary>
    Dim strbusnsdt As String
    ''' <summary>
    ''' Display text stored with draft and unauthorised entries: a customer's MemLName, or the first
    ''' guarantor row's MemLName, or empty.
    ''' </summary>
    Dim strdisplayFlds As String
    ''' <summary>
    ''' Schema name passed to FuncGetXMLString to shape the screen DataSet, and copied into objbl
    ''' and objdal before their calls.
    ''' </summary>
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''' <summary>
    ''' Parent menu id. It is passed as the procedure argument to FnRecValdtn and, when not empty,
    ''' also gets its own unauthorised-queue entry during saves.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    ''' <summary>
    ''' Parent screen XML stored as the parent menu's unauthorised entry when the parent is not yet
    ''' queued.
    ''' </summary>
    Dim _ParentXML As String
    Dim strOprBrID As String
    ''' <summary>
    ''' Account key parts read from the first table's first row by FnAssgnEvToStr. FnCallFrmUIEvent
    ''' overwrites strprdid and stracctid from the link table.
    ''' </summary>
    Dim Strbrid As String
    Dim strprdid As String

    ''' <summary>
    ''' Overall (code, payload) pair returned by FnSetToDB and FnDeleteFrmDB. Dim (2) gives indexes
    ''' 0 to 2, of which 0 and 1 are used. Because it is a field, entry code resets element 0 to
    ''' "-1".
    ''' </summary>
    Dim StrRet(2) As String
    ''' <summary>
    ''' Scratch pair for business and data-layer results. Each call's result replaces the previous
    ''' one, so a check always sees only the latest step.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim intretval As Integer
    ''' <summary>
    ''' True while this instance has an open transaction. The Finally blocks of FnSetToDB and
    ''' FnDeleteFrmDB roll back when it is still True, so an exception or an early Return between
    ''' begin and commit undoes the writes.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim BlnRes As Boolean = False
    Dim colParam As Collection
    ''' <summary>
    ''' Event collections filled from the incoming XML. FnChngEntColValues edits them and
    ''' FuncSetXMLString writes them back, so any change made here appears in the returned XML.
    ''' </summary>
    Dim ColnEntVar() As Collection

    ''' <summary>
    ''' Shared DataSets. ds holds the screen parsed with the schema in FnFetchFrmDB, FnSetToDB and
    ''' FnCallFrmUIEvent; dsobj is rebuilt by FnAssgnEvToStr on each call; dsAddr is the guarantor
    ''' grid extended with an address column.
    ''' </summary>
    Dim dsOM As DataSet
    Dim dsnew As New DataSet
    Dim dsobj As New DataSet
    Dim dstemp As New DataSet
    Dim dsapp As New DataSet
    Dim dsby As New DataSet
    Dim dsdraft As New DataSet
    Dim ds As New DataSet
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim ds1 As New DataSet
    Dim dssupd As New DataSet
    Dim dsGur As New DataSet
    Dim dsAddr As New DataSet
    Dim dsun As New DataSet

    ''' <summary>
    ''' Helpers used throughout. objTheDll converts between XML and DataSets (plain and attribute
    ''' format) and reads resource messages; objXMLMsg reads and writes the screen message; objDATxn
    ''' owns connections and transactions keyed by strUnqID.
    ''' </summary>
    Dim objTheDll As New StrManip
    Dim objDraft As New DAL_Draft
    Dim objXMLMsg As New clsXMLMessage
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objuna As New TTUnAuthorized
    Dim objdal As New DAL_GuarDetl
    Dim objBSGen As New clsWELNONOGEN
    Dim objBConfg As New CBS_Config
    Dim objDATxn As New DAComCon
    Dim objbl As New BL_GuarDetl
    Dim objadd As New DAL_Address
    Dim objsys As New clsWELNONO
    Dim ObjWELNONO As New clsWELNONO

    ''' <summary>
    ''' Returns, as XML, the list that clsWELNONO.FnRtnListItem yields for strPurpose. The key for
    ''' that call is the user id, then evMnuId, then the event time with its spaces removed.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim ds As New DataSet
        Dim dsnew As New DataSet
        Try
            ' This overload fills ds with the event fields; its first table's first row supplies
            ' evUsrId, evMnuId and evDateTime below.
            objXMLMsg.FuncGetXMLString(strxml, ds, dsnew, StrErrMsg)
            strUsrID = CStr(ds.Tables(0).Rows(0).Item("evUsrId"))
            strScrID = CStr(ds.Tables(0).Rows(0).Item("evMnuId"))
            strUnqID = CStr(ds.Tables(0).Rows(0).Item("evDateTime"))
            ' Spaces in the event time are dropped before concatenation, so a time of "10 30"
            ' contributes "1030" to the key.
            strUnqID = Replace(strUnqID, " ", "")
            strUnqID = strUsrID & strScrID & strUnqID
            ds = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose)
            Return objTheDll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Loads data for the screen according to the operation tag and returns code and screen XML.
    ''' "-1" marks a normal load; "1" or "0" come back with a message in the XML. The connection
    ''' opened here is closed in Finally on every path, including re-thrown exceptions.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverRide As Boolean = False) As String()
        Dim StrDescRet(2), StrFetchRet(2), strProc As String
        Dim dsnew As New DataSet
        ' Every successful path rebuilds the reply through FuncSetXMLString, so edits to
        ' ColnEntVar and to the returned DataSet both reach the caller.
        Try
            ' STEP 1: ASSIGN THE GIVEN EVENT STRING TO THE EVENT COLLECTION

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            ' The operating branch comes from the evBrId event value. It is written into the
            ' control row and kept in strOprBrID for the unauthorised-queue calls below.
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strOprBrID = ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID")
            strOPRTN = objBSGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            'ASSIGN THE EVENTS IN STRING TO THE LOCAL DATASET WITH COLUMNNAME ATTACHED.

            Call FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)

            ' The connection is opened only after FnAssgnEvToStr, because that call sets strUnqID
            ' and strConn. Opening earlier would use the previous call's values or empty ones.
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            ' The parent menu id serves as the procedure argument of FnRecValdtn; it is empty when
            ' no parent was set.
            strProc = Me._ParentMnuId

            '''''''''''''''''New or Modify ''''''''''''''''''''''''''

            Select Case strOPRTN
                ' New or modify: validation decides which path runs. The "-1" path adds only
                ' description fields and task rows. The "1" path loads the record from the
                ' unauthorised queue or from live data. Any other code returns validation text
                ' with code "1".
                Case "N", "M"

                    ' objbl receives schema and captions only through these properties, so they
                    ' are copied before each FnRecValdtn call.
                    objbl.ScrXmlSchema = Me._ScrXmlSchema

                    objbl.ScrXmlCaption = Me._ScrXmlCaption

                    ' The event collection and dsobj are serialized so validation sees the current
                    ' screen values.
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    ' The address area is flagged read-only on fetch; the CHKAcctLevelAdd event in
                    ' FnCallFrmUIEvent switches it.
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("AddressRdOnly") = "Y"

                    ' The validation result code selects the branch below; element 1 carries the
                    ' message when validation fails.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr, strProc)
                    ' CusBr defaults to the account branch. FnCallFrmUIEvent later reads CusBr as
                    ' the branch for customer and guarantor lookups.
                    dsobj.Tables("LON_tGuarDetl").Rows(0).Item("CusBr") = Strbrid

                    If StrLclRet(0) = "-1" Then

                        ''''''''''''''''''''''''''''''''' Bring the description fields '''''''''''''''''''''''''''''''''
                        StrDescRet = objdal.FnGetDescFld(strUnqID, Strbrid, strprdid, stracctid)

                        ' FnGetDescFld returns "-1" with a one-row table holding BrName, PrdDesc
                        ' and AccountName for the account key.
                        If StrDescRet(0) = "-1" Then

                            ' The description table is renamed and its columns are renamed to
                            ' DBrID, DPrdID and DAcctID, matching the display columns on the
                            ' screen's link table. Only row 0 is copied across.
                            dsnew = objTheDll.FnXMLToDS(StrDescRet(1))

                            dsnew.Tables(0).TableName = "Lon_tguaracctlink"

                            dsnew.Tables("Lon_tguaracctlink").Columns("BrName").ColumnName = "DBrID"

                            dsnew.Tables("Lon_tguaracctlink").Columns("PrdDesc").ColumnName = "DPrdID"

                            dsnew.Tables("Lon_tguaracctlink").Columns("AccountName").ColumnName = "DAcctID"
                            ' Each display column is added only when absent, because
                            ' DataColumnCollection.Add rejects a duplicate name. The String
                            ' overload of Add creates a string column.
                            If Not (dsobj.Tables("Lon_tguaracctlink").Columns.Contains("DBrID")) Then
                                dsobj.Tables("Lon_tguaracctlink").Columns.Add("DBrID")
                            End If
                            If Not (dsobj.Tables("Lon_tguaracctlink").Columns.Contains("DPrdID")) Then
                                dsobj.Tables("Lon_tguaracctlink").Columns.Add("DPrdID")
                            End If
                            If Not (dsobj.Tables("Lon_tguaracctlink").Columns.Contains("DAcctID")) Then
                                dsobj.Tables("Lon_tguaracctlink").Columns.Add("DAcctID")
                            End If

                            ' The account's names and descriptions are copied into the screen's
                            ' single link row, for example the product description into DPrdID.
                            dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("DBrID") = dsnew.Tables("Lon_tguaracctlink").Rows(0).Item("DBrID")
                            dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("DPrdID") = dsnew.Tables("Lon_tguaracctlink").Rows(0).Item("DPrdID")
                            dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("DAcctID") = dsnew.Tables("Lon_tguaracctlink").Rows(0).Item("DAcctID")

                        End If
                        ' Two task rows are written. The first overwrites the last existing
                        ' TBLOMTASK row for TXTGuarID, with visible "y" and the other flags "n".
                        ' The second passes IsNewDataRow True, so a new row is appended for
                        ' TTFTXTGuarID.
                        Call FnTaskGroup(dsobj, "TXTGuarID", "n"c, "y"c, "n"c, "n"c, "n"c)
                        Call FnTaskGroup(dsobj, "TTFTXTGuarID", "n"c, "y"c, "n"c, "n"c, "n"c, , True)

                        XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                        ' Code "-1" with the rebuilt screen XML tells the caller the screen is
                        ' ready.
                        StrFetchRet(0) = "-1"

                        StrFetchRet(1) = XMLStr
                    ElseIf StrLclRet(0) = "1" Then
                        'This is when Record is Un Authorised

                        StrFetchRet = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        ' FnFetchFrmUnAuth result codes: "6" adds message P009 and returns the
                        ' schema DataSet ds. "0" means no queued entry, and live data is read in
                        ' the Else part. Any other code means a queued entry exists.
                        If StrFetchRet(0) = "6" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Process", objTheDll.FNReadResource("P009", "en-US", "MSG"), "")
                            StrFetchRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        ElseIf StrFetchRet(0) <> "0" Then
                            ' A queue entry's table carries the whole saved screen XML in its
                            ' first cell, so it is parsed twice. After this, ds is the saved
                            ' screen.
                            dsun = objTheDll.FnXMLToDS(StrFetchRet(1))
                            ds = objTheDll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0))
                            ' If the saved screen's first table has no rows, nothing below runs,
                            ' and the method returns the FnFetchFrmUnAuth pair at the end.
                            If ds.Tables(0).Rows.Count > 0 Then
                                ' Record-status event values are appended first; the three values
                                ' taken from FnFetchRecStatus are written after this call.
                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N") 'append Rec Status Details
                                Dim dsRecStatus As New DataSet

                                ' Record status is looked up by the account key on the incoming
                                ' screen (dsobj). A "1" result's first row supplies edit status,
                                ' last modifier and last modified date for the event collection.
                                StrLclRet = objdal.FnFetchRecStatus(strUnqID, dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("BrID"), dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("PrdID"), dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("AcctID"))

                                If StrLclRet(0) = "1" Then

                                    dsRecStatus = objTheDll.FnXMLToDS(StrLclRet(1), "")
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsRecStatus.Tables(0).Rows(0).Item("SendToEdit")))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsRecStatus.Tables(0).Rows(0).Item("LstModBy")))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsRecStatus.Tables(0).Rows(0).Item("LstModDt")))
                                End If
                                ' The description merge is applied to the saved screen ds, because
                                ' ds is what this path returns.
                                StrDescRet = objdal.FnGetDescFld(strUnqID, Strbrid, strprdid, stracctid)
                                If StrDescRet(0) = "-1" Then

                                    dsnew = objTheDll.FnXMLToDS(StrDescRet(1), "")

                                    dsnew.Tables(0).TableName = "Lon_tguaracctlink"

                                    dsnew.Tables("Lon_tguaracctlink").Columns("BrName").ColumnName = "DBrID"

                                    dsnew.Tables("Lon_tguaracctlink").Columns("PrdDesc").ColumnName = "DPrdID"

                                    dsnew.Tables("Lon_tguaracctlink").Columns("AccountName").ColumnName = "DAcctID"

                                    If Not (ds.Tables("Lon_tguaracctlink").Columns.Contains("DBrID")) Then
                                        ds.Tables("Lon_tguaracctlink").Columns.Add("DBrID")
                                    End If
                                    If Not (ds.Tables("Lon_tguaracctlink").Columns.Contains("DPrdID")) Then
                                        ds.Tables("Lon_tguaracctlink").Columns.Add("DPrdID")
                                    End If
                                    If Not (ds.Tables("Lon_tguaracctlink").Columns.Contains("DAcctID")) Then
                                        ds.Tables("Lon_tguaracctlink").Columns.Add("DAcctID")
                                    End If

                                    ds.Tables("Lon_tguaracctlink").Rows(0).Item("DBrID") = dsnew.Tables("Lon_tguaracctlink").Rows(0).Item("DBrID")
                                    ds.Tables("Lon_tguaracctlink").Rows(0).Item("DPrdID") = dsnew.Tables("Lon_tguaracctlink").Rows(0).Item("DPrdID")
                                    ds.Tables("Lon_tguaracctlink").Rows(0).Item("DAcctID") = dsnew.Tables("Lon_tguaracctlink").Rows(0).Item("DAcctID")

                                End If
                                ' Task rows go into ds for the same reason.
                                Call FnTaskGroup(ds, "TXTGuarID", "n"c, "y"c, "n"c, "n"c, "n"c)
                                Call FnTaskGroup(ds, "TTFTXTGuarID", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                                StrFetchRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                                ' Returning here still runs Finally, which closes the connection.
                                Return StrFetchRet
                            End If
                        Else
                            ' No queued entry: the live guarantor rows for the account are read.
                            Dim StrData() As String
                            StrData = objdal.Fngetdata(strUnqID, Strbrid, stracctid, strprdid)
                            ' Only the payload is tested against Nothing; the result code in
                            ' element 0 is not examined here.
                            If Not (IsNothing(StrData(1))) Then
                                dssel = objTheDll.FnXMLToDS(StrData(1))
                                ' Every grid XML this class builds names its row table ITEMDET
                                ' before the attribute-format conversion.
                                dssel.Tables(0).TableName = "ITEMDET"
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml") = objTheDll.FnXMLInAttrFrmt(dssel)
                                '''''''''''''''''''''''''' Guar- Address Details''''''''''''''''''
                                Dim grdGui, strcusid As String
                                ' The first column of the control row is taken as the grid XML
                                ' that is enriched with addresses.
                                grdGui = dsobj.Tables("TBLCONTROL").Rows(0).Item(0)
                                dsAddr = objTheDll.FnXMLToDS(grdGui)
                                dsAddr.Tables(0).Columns.Add("AddrDet", Type.GetType("System.String"))
                                Dim grdijk As Integer
                                ' The loop makes one address fetch per guarantor row, using the
                                ' row's CusID and purpose "CUS". With Option Strict Off, comparing
                                ' the string code to -1 is numeric, so "-1" matches. A match
                                ' stores that address set as attribute-format XML in the row's
                                ' AddrDet; any other code stores an empty string.
                                For grdijk = 0 To dsAddr.Tables(0).Rows.Count - 1
                                    strcusid = dsAddr.Tables(0).Rows(grdijk).Item("CusID")
                                    ' StrFetchRet is reused as scratch inside the loop; this path
                                    ' replaces both of its elements before returning.
                                    StrFetchRet = objadd.FuncFetchAddDetail(strUnqID, strcusid, "CUS", "")
                                    If StrFetchRet(0) = -1 Then
                                        '''''''''''''''''''''''''''''''''''''''''''' Address Xml''''''''''''''''''''''''''
                                        dssel = objTheDll.FnXMLToDS(StrFetchRet(1), "")
                                        dssel.Tables(0).TableName = "ITEMDET"
                                        Dim strAddr As String
                                        strAddr = objTheDll.FnXMLInAttrFrmt(dssel)
                                        dsAddr.Tables(0).Rows(grdijk).Item("AddrDet") = strAddr
                                    Else
                                        dsAddr.Tables(0).Rows(grdijk).Item("AddrDet") = ""
                                    End If
                                Next

                                ' The grid, now with its AddrDet column, is serialized again and
                                ' replaces the plain grid in the control row.
                                grdGui = objTheDll.FnXMLInAttrFrmt(dsAddr)
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml") = grdGui

                                '''''''''''''''''''''''''''''''''''''''''''''''''''

                            End If

                            dsobj.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = strbusnsdt
                            ' Status events are appended before the record-status overrides that
                            ' follow.
                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, "Y", "N", "N") 'append Rec Status Details
                            Call FnTaskGroup(dsobj, "TXTGuarID", "n"c, "y"c, "n"c, "n"c, "n"c)
                            Call FnTaskGroup(dsobj, "TTFTXTGuarID", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                            Dim dsRecStatus1 As New DataSet
                            StrLclRet = objdal.FnFetchRecStatus(strUnqID, dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("BrID"), dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("PrdID"), dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("AcctID"))
                            If StrLclRet(0) = "1" Then

                                dsRecStatus1 = objTheDll.FnXMLToDS(StrLclRet(1), "")

                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsRecStatus1.Tables(0).Rows(0).Item("SendToEdit")))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsRecStatus1.Tables(0).Rows(0).Item("LstModBy")))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsRecStatus1.Tables(0).Rows(0).Item("LstModDt")))
                            End If
                            ' For an existing record, only the modify tag loads description
                            ' fields; a new-tag fetch returns without them.
                            If strOPRTN = "M" Then
                                StrDescRet = objdal.FnGetDescFld(strUnqID, Strbrid, strprdid, stracctid)
                                If StrDescRet(0) = "-1" Then

                                    dsnew = objTheDll.FnXMLToDS(StrDescRet(1), "")

                                    dsnew.Tables(0).TableName = "Lon_tguaracctlink"

                                    dsnew.Tables("Lon_tguaracctlink").Columns("BrName").ColumnName = "DBrID"

                                    dsnew.Tables("Lon_tguaracctlink").Columns("PrdDesc").ColumnName = "DPrdID"

                                    dsnew.Tables("Lon_tguaracctlink").Columns("AccountName").ColumnName = "DAcctID"
                                    If Not (dsobj.Tables("Lon_tguaracctlink").Columns.Contains("DBrID")) Then
                                        dsobj.Tables("Lon_tguaracctlink").Columns.Add("DBrID")
                                    End If
                                    If Not (dsobj.Tables("Lon_tguaracctlink").Columns.Contains("DPrdID")) Then
                                        dsobj.Tables("Lon_tguaracctlink").Columns.Add("DPrdID")
                                    End If
                                    If Not (dsobj.Tables("Lon_tguaracctlink").Columns.Contains("DAcctID")) Then
                                        dsobj.Tables("Lon_tguaracctlink").Columns.Add("DAcctID")
                                    End If

                                    dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("DBrID") = dsnew.Tables("Lon_tguaracctlink").Rows(0).Item("DBrID")
                                    dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("DPrdID") = dsnew.Tables("Lon_tguaracctlink").Rows(0).Item("DPrdID")
                                    dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("DAcctID") = dsnew.Tables("Lon_tguaracctlink").Rows(0).Item("DAcctID")

                                End If
                            End If
                            StrDescRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                            StrFetchRet(0) = "-1"

                            StrFetchRet(1) = StrDescRet(1)
                        End If
                    Else
                        ' Validation failure returns code "1" with FnRecValdtn's message embedded
                        ' in the screen XML.
                        StrFetchRet(0) = "1"
                        StrErrMsg = StrLclRet(1)
                        StrFetchRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    End If


                    '''''''''''''''''''''New or Modify Ends''''''''''''''''''''''''''

                Case "G" ''''''''''''''''''''' Draft ''''''''''''''''''''''''''
                    ' Draft fetch. An empty HDU_PK_ID means no draft was picked, and the screen is
                    ' echoed back unchanged.
                    Dim dsdraftFetch As New DataSet
                    Dim dsDraft As New DataSet

                    strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    If strPkid <> "" Then
                        Dim strDraft() As String
                        ' FnGetDraft's payload nests the saved screen XML in its first cell, just
                        ' like the unauthorised queue.
                        strDraft = objDraft.FnGetDraft(strUnqID, strPkid)
                        dsdraftFetch = objTheDll.FnXMLToDS(strDraft(1))
                        dsDraft = objTheDll.FnXMLToDS(dsdraftFetch.Tables(0).Rows(0).Item(0))
                        ' The primary key is written back into the draft screen. A later save can
                        ' then find the same draft through FnAssgnEvToStr, either to update it
                        ' (GF) or to delete it after saving (GC).
                        dsDraft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPkid

                        ' evTASKNAME gets "GuarIdDisable", the same value FnInitPage sets.
                        objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "GuarIdDisable")

                        StrFetchRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDraft, StrErrMsg)
                        ' Under Option Strict Off, storing the integer -1 into the string array
                        ' stores "-1".
                        StrFetchRet(0) = -1

                    Else
                        StrFetchRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        StrFetchRet(0) = -1

                    End If
                    '''''''''''''''''''''''''''''''''''''''''''''' Draft Ends ''''''''''''''''''''''''''

                    '''''''''''''''''''''''''''''''''''''''''' Unauthorise ''''''''''''''''''''''''''
                Case "U"
                    ' strPkid holds HDU_PK_ID as set by FnAssgnEvToStr. A value of "-1" gets
                    ' message V017 and code "0" without reading the queue.
                    If strPkid = "-1" Then
                        StrFetchRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(Me.StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                        StrFetchRet(1) = StrErrMsg
                        StrFetchRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrFetchRet

                    Else
                        strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                        Dim strUnAuth() As String
                        ' The queue entry is fetched by primary key. dsobj is replaced by the raw
                        ' result, and the nested screen (dsUnAuth) is what gets returned.
                        strUnAuth = objuna.FnGETUnAuth(strUnqID, strPkid)
                        dsobj = objTheDll.FnXMLToDS(strUnAuth(1))
                        Dim dsUnAuth As New DataSet
                        dsUnAuth = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0))
                        objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N") 'append Rec Status Details
                        Dim dsRecStatus1 As New DataSet
                        ' Record status is keyed by the account stored in the saved screen, not by
                        ' the incoming one.
                        StrLclRet = objdal.FnFetchRecStatus(strUnqID, dsUnAuth.Tables("Lon_tguaracctlink").Rows(0).Item("BrID"), dsUnAuth.Tables("Lon_tguaracctlink").Rows(0).Item("PrdID"), dsUnAuth.Tables("Lon_tguaracctlink").Rows(0).Item("AcctID"))
                        If StrLclRet(0) = "1" Then

                            dsRecStatus1 = objTheDll.FnXMLToDS(StrLclRet(1), "")

                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsRecStatus1.Tables(0).Rows(0).Item("SendToEdit")))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsRecStatus1.Tables(0).Rows(0).Item("LstModBy")))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsRecStatus1.Tables(0).Rows(0).Item("LstModDt")))
                        End If
                        Dim strUnAuth1 As String
                        strUnAuth1 = objXMLMsg.FuncSetXMLString(ColnEntVar, dsUnAuth, StrErrMsg)
                        StrFetchRet(0) = -1
                        StrFetchRet(1) = strUnAuth1
                    End If

                    '''''''''''''''''''''''''''''''' Unauthorise Ends '''''''''''''''

                    '''''''''''''''''''''''''''''''''''''''''''''' Verify '''''''''''''''''''''''''''''''''''''''''''''
                Case "V"


                    ' Verify. FnRecValdtn must return something other than "0" or "-1". "0"
                    ' returns its message as-is, and "-1" adds V017 with code "1". Only then are
                    ' the live guarantor rows loaded.
                    Dim gridFetch As New DataSet
                    Dim gridTable As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema

                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Validation sees the screen as serialized from the current event collection
                    ' and dsobj.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg), strProc)


                    If StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet

                    ElseIf StrLclRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", "en-US", "MSG"), "")
                        '''''validationerror in verify

                        XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        StrFetchRet(0) = "1"
                        StrFetchRet(1) = XMLStr
                        Return StrFetchRet

                    End If


                    Dim StrData() As String
                    StrData = objdal.Fngetdata(strUnqID, Strbrid, stracctid, strprdid)

                    ' Fngetdata code "1" means rows were found. Any other code adds message P019
                    ' and returns code "1".
                    If StrData(0) = "1" Then

                        gridFetch = objTheDll.FnXMLToDS(StrData(1), "")

                        gridFetch.Tables(0).TableName = "ITEMDET"

                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml") = objTheDll.FnXMLInAttrFrmt(gridFetch)


                        '''''''''''''''''''''''''''''''''''''''''' Guar- Address Details''''''''''''''''''
                        Dim grdGur, strcusiD As String
                        ' Unlike the modify path, the grid XML is read back by column name here.
                        grdGur = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml")
                        dsAddr = objTheDll.FnXMLToDS(grdGur)
                        dsAddr.Tables(0).Columns.Add("AddrDet", Type.GetType("System.String"))
                        Dim grdijk As Integer

                        ' Same per-guarantor address enrichment as the modify path, each row
                        ' getting its own AddrDet.
                        For grdijk = 0 To dsAddr.Tables(0).Rows.Count - 1

                            strcusiD = dsAddr.Tables(0).Rows(grdijk).Item("CusID")
                            StrFetchRet = objadd.FuncFetchAddDetail(strUnqID, strcusiD, "CUS", "")
                            If StrFetchRet(0) = -1 Then
                                ''''''''''''''''''''''''''''''''''''''''''''''''''' Address Xml '''''''''''''''''
                                gridFetch = objTheDll.FnXMLToDS(StrFetchRet(1), "")
                                gridFetch.Tables(0).TableName = "ITEMDET"
                                Dim strAddr As String
                                strAddr = objTheDll.FnXMLInAttrFrmt(gridFetch)
                                dsAddr.Tables(0).Rows(grdijk).Item("AddrDet") = strAddr
                            Else
                                dsAddr.Tables(0).Rows(grdijk).Item("AddrDet") = ""
                            End If
                        Next

                        grdGur = objTheDll.FnXMLInAttrFrmt(dsAddr)
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml") = grdGur

                        '''''''''''''''''''''''''''''''''''''''''''''''''''
                        objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N") 'append Rec Status Details
                        Dim dsRecStatus3 As New DataSet
                        ' Record-status overrides come from the incoming screen's account key.
                        StrLclRet = objdal.FnFetchRecStatus(strUnqID, dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("BrID"), dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("PrdID"), dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("AcctID"))
                        If StrLclRet(0) = "1" Then

                            dsRecStatus3 = objTheDll.FnXMLToDS(StrLclRet(1), "")
                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsRecStatus3.Tables(0).Rows(0).Item("SendToEdit")))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsRecStatus3.Tables(0).Rows(0).Item("LstModBy")))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsRecStatus3.Tables(0).Rows(0).Item("LstModDt")))
                        End If

                        ' strOPRTN is "V" inside this Case, so the description merge runs on every
                        ' verify fetch.
                        If strOPRTN = "V" Then

                            StrDescRet = objdal.FnGetDescFld(strUnqID, Strbrid, strprdid, stracctid)
                            If StrDescRet(0) = "-1" Then

                                dsnew = objTheDll.FnXMLToDS(StrDescRet(1), "")

                                dsnew.Tables(0).TableName = "Lon_tguaracctlink"

                                dsnew.Tables("Lon_tguaracctlink").Columns("BrName").ColumnName = "DBrID"

                                dsnew.Tables("Lon_tguaracctlink").Columns("PrdDesc").ColumnName = "DPrdID"

                                dsnew.Tables("Lon_tguaracctlink").Columns("AccountName").ColumnName = "DAcctID"
                                If Not (dsobj.Tables("Lon_tguaracctlink").Columns.Contains("DBrID")) Then
                                    dsobj.Tables("Lon_tguaracctlink").Columns.Add("DBrID")
                                End If
                                If Not (dsobj.Tables("Lon_tguaracctlink").Columns.Contains("DPrdID")) Then
                                    dsobj.Tables("Lon_tguaracctlink").Columns.Add("DPrdID")
                                End If
                                If Not (dsobj.Tables("Lon_tguaracctlink").Columns.Contains("DAcctID")) Then
                                    dsobj.Tables("Lon_tguaracctlink").Columns.Add("DAcctID")
                                End If

                                dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("DBrID") = dsnew.Tables("Lon_tguaracctlink").Rows(0).Item("DBrID")
                                dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("DPrdID") = dsnew.Tables("Lon_tguaracctlink").Rows(0).Item("DPrdID")
                                dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("DAcctID") = dsnew.Tables("Lon_tguaracctlink").Rows(0).Item("DAcctID")

                            End If
                        End If
                        StrDescRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                        StrFetchRet(0) = "-1"

                        StrFetchRet(1) = StrDescRet(1)
                        ' Each verify outcome returns inside this Case; Finally then closes the
                        ' connection.
                        Return StrFetchRet
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTheDll.FNReadResource("P019", "en-US", "MSG"), "")
                        XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        StrFetchRet(0) = "1"
                        StrFetchRet(1) = XMLStr
                        Return StrFetchRet
                    End If
                    '''''''''''''''''''''''''''''''''''''''''''''''''' Verify Ends ''''''''''''''''''''''''''''''''''''''''''''''''''
                Case "H"
                    ' History. Only validation code "1" lets it proceed; any other code comes back
                    ' with its own message and that same code.
                    Dim HistFetch As New DataSet
                    Dim HistTable As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema

                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg), strProc)

                    If StrLclRet(0) <> "1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If


                    Dim strhist() As String

                    ' History rows are selected by HDU_PK_ID; code "1" means rows were found.
                    strhist = objdal.FnGetHist(strUnqID, strPkid)

                    If strhist(0) = "1" Then


                        HistFetch = objTheDll.FnXMLToDS(strhist(1))

                        HistFetch.Tables(0).TableName = "ITEMDET"

                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml") = objTheDll.FnXMLInAttrFrmt(HistFetch)
                        ''''''''''''''''''''''''''''''''''''''''''''''''''Address Xml History''''''''''
                        Dim grdGur, strcusID As String
                        grdGur = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml")
                        dsAddr = objTheDll.FnXMLToDS(grdGur)
                        dsAddr.Tables(0).Columns.Add("AddrDet", Type.GetType("System.String"))
                        Dim j As Integer
                        For j = 0 To dsAddr.Tables(0).Rows.Count - 1
                            strcusID = dsAddr.Tables(0).Rows(j).Item("CusID")
                            ' Addresses come from the history variant FuncFetchAddDetail_H, with
                            ' the same per-row AddrDet handling as the live paths.
                            StrFetchRet = objadd.FuncFetchAddDetail_H(strUnqID, strcusID, "CUS", "")
                            If StrFetchRet(0) = -1 Then
                                dssel = objTheDll.FnXMLToDS(StrFetchRet(1))
                                dssel.Tables(0).TableName = "ITEMDET"
                                Dim strAddr As String
                                strAddr = objTheDll.FnXMLInAttrFrmt(dssel)
                                dsAddr.Tables(0).Rows(j).Item("AddrDet") = strAddr
                            Else
                                dsAddr.Tables(0).Rows(j).Item("AddrDet") = ""
                            End If
                        Next

                        grdGur = objTheDll.FnXMLInAttrFrmt(dsAddr)
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml") = grdGur

                        '''''''''''''''''''''''''''''''''''''''

                        objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strMode, "Y", "N", "N") 'append Rec Status Details

                        Dim dsRecStatus2 As New DataSet
                        ' Record-status overrides are keyed by the incoming screen's account.
                        StrLclRet = objdal.FnFetchRecStatus(strUnqID, dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("BrID"), dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("PrdID"), dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("AcctID"))
                        If StrLclRet(0) = "1" Then
                            dsRecStatus2 = objTheDll.FnXMLToDS(StrLclRet(1), "")

                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsRecStatus2.Tables(0).Rows(0).Item("SendToEdit")))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsRecStatus2.Tables(0).Rows(0).Item("LstModBy")))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsRecStatus2.Tables(0).Rows(0).Item("LstModDt")))
                        End If

                        ' strOPRTN is "H" inside this Case, so descriptions are always merged for
                        ' history.
                        If strOPRTN = "H" Then


                            StrDescRet = objdal.FnGetDescFld(strUnqID, Strbrid, strprdid, stracctid)
                            If StrDescRet(0) = "-1" Then

                                dsnew = objTheDll.FnXMLToDS(StrDescRet(1), "")

                                dsnew.Tables(0).TableName = "Lon_tguaracctlink"

                                dsnew.Tables("Lon_tguaracctlink").Columns("BrName").ColumnName = "DBrID"

                                dsnew.Tables("Lon_tguaracctlink").Columns("PrdDesc").ColumnName = "DPrdID"

                                dsnew.Tables("Lon_tguaracctlink").Columns("AccountName").ColumnName = "DAcctID"
                                If Not (dsobj.Tables("Lon_tguaracctlink").Columns.Contains("DBrID")) Then
                                    dsobj.Tables("Lon_tguaracctlink").Columns.Add("DBrID")
                                End If
                                If Not (dsobj.Tables("Lon_tguaracctlink").Columns.Contains("DPrdID")) Then
                                    dsobj.Tables("Lon_tguaracctlink").Columns.Add("DPrdID")
                                End If
                                If Not (dsobj.Tables("Lon_tguaracctlink").Columns.Contains("DAcctID")) Then
                                    dsobj.Tables("Lon_tguaracctlink").Columns.Add("DAcctID")
                                End If

                                dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("DBrID") = dsnew.Tables("Lon_tguaracctlink").Rows(0).Item("DBrID")
                                dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("DPrdID") = dsnew.Tables("Lon_tguaracctlink").Rows(0).Item("DPrdID")
                                dsobj.Tables("Lon_tguaracctlink").Rows(0).Item("DAcctID") = dsnew.Tables("Lon_tguaracctlink").Rows(0).Item("DAcctID")

                            End If
                        End If
                        StrDescRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                        StrFetchRet(0) = -1

                        StrFetchRet(1) = StrDescRet(1)
                        Return StrFetchRet

                    Else 'strhist(0)<>1
                        ' With no history rows, V017 is appended, yet the code returned is "-1".
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", "en-US", "MSG"), "")
                        XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        StrFetchRet(0) = "-1"
                        StrFetchRet(1) = XMLStr
                        Return StrFetchRet

                    End If
                    '''''''''''''''''''''''''''''''''''''''''''''''' Hist Ends '''''''''''''''''''''''''''''''''''''
            End Select
            ' Reached by the draft and unauthorised branches and by new or modify paths that did
            ' not return early. A tag matching no Case returns the array's default Nothing
            ' elements.
            Return StrFetchRet
        Catch ex As Exception
            Throw
        Finally
            ' The connection is closed on every path, after the Catch re-throws as well.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Saves the screen according to the operation tag. NC, GC and MC insert or update the
    ''' guarantor data directly or through the unauthorised queue; NF and GF write drafts; A
    ''' approves; R rejects. Database writes run inside one transaction per call, and TxnFlag lets
    ''' Finally roll back anything not committed.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()

        Dim strm(2) As String
        Dim strChkApprv(2), strSLCndt, strApproved As String
        Dim intSrlNo As Integer
        Dim dsGrid As New DataSet
        Dim dsApp As New DataSet
        Dim dsDup As New DataSet
        Dim dstemp As New DataTable
        Dim strresult As String = "-1"
        Dim strProc As String
        Dim strAcctID As String


        Try
            ' StrRet is a field, so its code is reset to "-1" on entry; failing branches lower it
            ' to "0".
            StrRet(0) = "-1"

            'STEP 1 : Assign the XML String to Screen Specific Event Collection
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            ' The operating branch is set exactly as in FnFetchFrmDB.
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strOprBrID = ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID")

            Call FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            strProc = Me._ParentMnuId
            ' The account name in the DAcctID display column becomes the display text of the
            ' parent's queue entry.
            strAcctID = dsobj.Tables("LON_tGuarAcctLink").Rows(0).Item("DAcctID")

            ' strXML is a snapshot of the screen as received. NF and GF store it as the draft; the
            ' NC path re-snapshots it after editing the grid.
            strXML = objTheDll.FnDSToXML(dsobj)
            strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' The connection is opened after FnAssgnEvToStr has set strUnqID and strConn.
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case Me.strOPRTN

                '''''''''''''''''' New or modify '''''''''''''''''''''''''
                Case "NC", "GC", "MC"


                    ' Initial values for a pending entry: not approved, SLCndt "Y", serial 0. They
                    ' are passed to the insert calls, and the direct-approval path uses its own
                    ' values.
                    strApproved = "N"

                    strSLCndt = "Y"

                    intSrlNo = 0

                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                    '' BUSINESS RULES VERIFICATION

                    objbl.ScrXmlSchema = _ScrXmlSchema

                    objbl.ScrXmlCaption = _ScrXmlCaption

                    ' Validation runs before the transaction begins, and the transaction opens
                    ' whatever the result. TxnFlag True then makes Finally roll back on any path
                    ' that returns without its own commit or rollback.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr, strProc) 'THIS METHOD CAN BE CUSTOM WRITTEN



                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)

                    TxnFlag = True

                    'STEP 5 : IF BUSINESS RULES VERIFIED SENDS "-1" AS THE RETURN VALUE IN LOCAL STRING ARRAY STRLCLRET(0) THEN GO FOR AUTHORIZATION

                    If StrLclRet(0) = "-1" Then

                        ' FnRecordValidation is a second check. On "0" its raw message is returned
                        ' without being wrapped in screen XML, and Finally rolls back the open
                        ' transaction.
                        strm = objbl.FnRecordValidation(strUnqID, XMLStr)
                        If strm(0) = "0" Then
                            StrLclRet(0) = "0"
                            StrLclRet(1) = strm(1)
                            Return StrLclRet
                        End If

                        Dim ssGur As String
                        ' The grid XML is loaded into dsGrid so its rows can be edited, and the
                        ' control row is rewritten in attribute format.
                        ssGur = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml")
                        dsGrid = objTheDll.FnXMLToDS(ssGur)
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsGrid)

                        objdal.ScrXmlSchema = _ScrXmlSchema
                        Dim strrXML As String
                        strrXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        ' The link row is inserted first, and the detail rows only when that
                        ' insert returns "-1". Any final code other than "-1" sets strresult to
                        ' "0", which forces the rollback below.
                        StrLclRet = objdal.FnInsGurLnk(strUnqID, strMnuID, strrXML, strDtTime, strUsrID, strApproved, strSLCndt, intSrlNo, AllowOverride, strOPRTN, strLang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnInsertGurDet(strUnqID, strMnuID, strrXML, strDtTime, strUsrID, strApproved, strSLCndt, intSrlNo, AllowOverride, strOPRTN, strLang)
                        End If
                        ' On success, the data layer's element 1 becomes the message block
                        ' returned to the screen.
                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = StrLclRet(1)
                        End If
                        If StrLclRet(0) <> "-1" Then
                            strresult = "0"
                        End If
                        Dim i As Integer
                        ' Every grid row is marked GuaridExists "Y" and GrdRecStatus "U", and the
                        ' GuarID entry field is cleared. The XML that is queued and returned thus
                        ' shows the rows as saved.
                        For i = 0 To dsGrid.Tables(0).Rows.Count - 1
                            If dsGrid.Tables(0).Rows(i).Item("GuaridExists") = "N" Then
                                dsGrid.Tables(0).Rows(i).Item("GuaridExists") = "Y"
                            End If
                            dsGrid.Tables(0).Rows(i).Item("GrdRecStatus") = "U"
                        Next

                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsGrid)
                        dsobj.Tables("LON_tGuarDetl").Rows(0).Item("GuarID") = ""
                        ' strXML is re-snapshotted after these edits; this version is what
                        ' FnInsertUnAuth stores.
                        strXML = objTheDll.FnDSToXML(dsobj)

                        'STEP 6.1 : CHECK THE APPROVAL RIGHTS OF THE USER FOR THIS RECORD.

                        strChkApprv = objuna.FnChkApprv(strUnqID, strMnuID)

                        ' A non-zero approval-rights code sends the record to the unauthorised
                        ' queue; "0" writes no queue entry. With Option Strict Off the string code
                        ' is compared to 0 numerically.
                        If strChkApprv(0) <> 0 Then

                            Dim dssNew As New DataSet

                            dssNew = objTheDll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml"))
                            If dssNew.Tables.Count > 0 Then
                                ' The display text is the first grid row's MemLName, so a grid
                                ' table that is present must have at least one row.
                                strdisplayFlds = dssNew.Tables(0).Rows(0).Item("MemLName")
                            Else
                                strdisplayFlds = ""
                            End If
                            ' With a parent menu set, a parent without a queue entry ("0") is
                            ' queued first, with the account name and ParentXML, and then this
                            ' screen is queued. A failed parent insert sets strresult to "0" and
                            ' skips the child. If the parent is already queued, only the child
                            ' entry is inserted.
                            If (_ParentMnuId <> "") Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID)
                                If (StrLclRet(0) = "0") Then

                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID, strAcctID, strUsrID, strDtTime, _ParentXML)
                                    If (StrLclRet(0) = "-1") Then

                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strUsrID, strDtTime, strXML)
                                        If (StrLclRet(0) <> "-1") Then
                                            strresult = "0"
                                        End If
                                    Else
                                        strresult = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strUsrID, strDtTime, strXML)
                                    If (StrLclRet(0) <> "-1") Then
                                        strresult = "0"
                                    End If
                                End If
                            Else ' If ParentmnuId="" then the Insertunauth to be done here.
                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strUsrID, strDtTime, strXML)
                                If (StrLclRet(0) <> "-1") Then
                                    strresult = "0"
                                End If
                            End If

                        End If
                        'STEP 6.1.2 : IF THE STRRET IS NOT -1 THEN SET RESULT AS "0"

                        If StrRet(0) <> "-1" Then
                            strresult = "0"
                        End If

                        ' strresult stays "-1" only when every step above returned "-1". Then the
                        ' transaction is committed; otherwise it is rolled back and both code
                        ' arrays get "0". Clearing TxnFlag keeps Finally from rolling back a
                        ' second time.
                        If strresult = "-1" Then

                            'STEP 6.1.4.1 : IF RESULT IS TRUE THEN COMMIT THE ACTION IN THE DB THEN SEND THE STRRET AS "-1"

                            objDATxn.FuncCommitTransaction(strUnqID)

                            TxnFlag = False

                            StrRet(0) = "-1"

                        Else

                            '6.1.4.2 : IF RESULT IS "0" THEN ROLLBACK THE ACTION IN DB THEN SEND THE STRRET AS "0"

                            objDATxn.FuncRollbackTransaction(strUnqID)

                            TxnFlag = False

                            StrRet(0) = "0"
                            StrLclRet(0) = "0"

                        End If


                    Else

                        ' Validation code "1" takes the existing-record path. The second
                        ' validation failing returns early, and Finally rolls back.
                        If StrLclRet(0) = "1" Then
                            strm = objbl.FnRecordValidation(strUnqID, XMLStr)
                            If strm(0) = "0" Then
                                StrLclRet(0) = "0"
                                StrLclRet(1) = strm(1)
                                Return StrLclRet
                            End If

                            Dim ssGurdet As String
                            ssGurdet = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml")
                            dsGrid = objTheDll.FnXMLToDS(ssGurdet)
                            ' FnChkApprv returning "0" means the record is updated directly,
                            ' stamped as approved by "AUTO"; any other code routes it through the
                            ' unauthorised queue.
                            strChkApprv = objuna.FnChkApprv(strUnqID, strMnuID)
                            objdal.ScrXmlSchema = _ScrXmlSchema
                            StringXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            If strChkApprv(0) = "0" Then
                                strApproved = "Y"
                                strSLCndt = "N"
                                ' strscreenxml is the screen XML captured by FnAssgnEvToStr at the
                                ' start of this call. FnAssignToDS adds each audit column to its
                                ' first table, so none of these columns may already exist there.
                                dsApp = objTheDll.FnXMLToDS(strscreenxml)
                                FnAssignToDS(dsApp, "LSTMODBY", strUsrID)
                                FnAssignToDS(dsApp, "LSTMODDT", strDtTime)
                                FnAssignToDS(dsApp, "LSTAPPRVDBY", "AUTO")
                                FnAssignToDS(dsApp, "LSTAPPRVDDT", strDtTime)
                                StringXml = objTheDll.FnDSToXML(dsApp)
                                ' The link row is updated before the detail rows, and the details
                                ' only when the link update returns "-1". The flag "N" and serial
                                ' 1 are passed to both.
                                StrLclRet = objdal.FnUpdGurLnk(strMnuID, strUnqID, StringXml, strDtTime, strUsrID, "N", 1, strOPRTN, strLang)

                                If StrLclRet(0) = "-1" Then

                                    StrLclRet = objdal.FnUpdGurDetl(strMnuID, strUnqID, StringXml, strDtTime, strUsrID, "N", 1, strOPRTN, strLang)
                                End If
                                If StrLclRet(0) <> "-1" Then
                                    strresult = "0"
                                End If
                            Else

                                'STEP 5.2.1 : Check for the record in UnAuth file
                                strm = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                                ' Queue code "0" means the record is not yet queued. Both inserts
                                ' run whatever the first returns, and their codes are checked
                                ' together below.
                                If strm(0) = "0" Then

                                    ' If record doesnt exist in UnAuth then insert
                                    StrLclRet = objdal.FnInsGurLnk(strUnqID, strMnuID, StringXml, strDtTime, strUsrID, strApproved, strSLCndt, intSrlNo, AllowOverride, strOPRTN, strLang)
                                    strm = objdal.FnInsertGurDet(strUnqID, strMnuID, StringXml, strDtTime, strUsrID, strApproved, strSLCndt, intSrlNo, AllowOverride, strOPRTN, strLang)


                                    ' Either insert failing sets strresult to "0" and leads to
                                    ' rollback.
                                    If StrLclRet(0) <> "-1" Or strm(0) <> "-1" Then
                                        strresult = "0"
                                    End If
                                    Dim i As Integer
                                    For i = 0 To dsGrid.Tables(0).Rows.Count - 1
                                        If dsGrid.Tables(0).Rows(i).Item("GuaridExists") = "N" Then
                                            dsGrid.Tables(0).Rows(i).Item("GuaridExists") = "Y"
                                        End If
                                        dsGrid.Tables(0).Rows(i).Item("GrdRecStatus") = "U"
                                    Next

                                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsGrid)

                                    dsobj.Tables("LON_tGuarDetl").Rows(0).Item("GuarID") = ""
                                    ' strscreenxml now holds the edited screen that goes into the
                                    ' queue entry.
                                    strscreenxml = objTheDll.FnDSToXML(dsobj)

                                    Dim dssNew As New DataSet
                                    dssNew = objTheDll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml"))
                                    If dssNew.Tables.Count > 0 Then
                                        strdisplayFlds = dssNew.Tables(0).Rows(0).Item("MemLName")
                                    Else
                                        strdisplayFlds = ""
                                    End If
                                    ' Same parent-first queueing as the new-record path, this time
                                    ' storing strscreenxml.
                                    If (_ParentMnuId <> "") Then
                                        StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID)
                                        If (StrLclRet(0) = "0") Then

                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID, strAcctID, strUsrID, strDtTime, _ParentXML)
                                            If (StrLclRet(0) = "-1") Then
                                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strUsrID, strDtTime, strscreenxml)
                                                If (StrLclRet(0) <> "-1") Then
                                                    strresult = "0"
                                                End If
                                            Else
                                                strresult = "0"
                                            End If
                                        Else
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strUsrID, strDtTime, strscreenxml)
                                            If (StrLclRet(0) <> "-1") Then
                                                strresult = "0"
                                            End If
                                        End If
                                    Else ' If ParentmnuId="" then the Insertunauth to be done here.
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strUsrID, strDtTime, strscreenxml)
                                        If (StrLclRet(0) <> "-1") Then
                                            strresult = "0"
                                        End If
                                    End If


                                Else

                                    ' Already queued: both inserts run again, and FnUpdateUnAuth
                                    ' replaces the queued XML and display text instead of adding a
                                    ' second entry.
                                    StrLclRet = objdal.FnInsGurLnk(strUnqID, strMnuID, StringXml, strDtTime, strUsrID, strApproved, strSLCndt, intSrlNo, AllowOverride, strOPRTN, strLang)
                                    strm = objdal.FnInsertGurDet(strUnqID, strMnuID, StringXml, strDtTime, strUsrID, strApproved, strSLCndt, intSrlNo, AllowOverride, strOPRTN, strLang)
                                    If StrLclRet(0) <> "-1" Or strm(0) <> "-1" Then
                                        strresult = "0"
                                    End If
                                    Dim j As Integer
                                    For j = 0 To dsGrid.Tables(0).Rows.Count - 1
                                        If dsGrid.Tables(0).Rows(j).Item("GuaridExists") = "N" Then
                                            dsGrid.Tables(0).Rows(j).Item("GuaridExists") = "Y"
                                        End If
                                        dsGrid.Tables(0).Rows(j).Item("GrdRecStatus") = "U"
                                    Next
                                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsGrid)

                                    dsobj.Tables("LON_tGuarDetl").Rows(0).Item("GuarID") = ""
                                    strscreenxml = objTheDll.FnDSToXML(dsobj)

                                    Dim dssNew As New DataSet
                                    dssNew = objTheDll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml"))
                                    If dssNew.Tables.Count > 0 Then
                                        strdisplayFlds = dssNew.Tables(0).Rows(0).Item("MemLName")
                                    Else
                                        strdisplayFlds = ""
                                    End If
                                    StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strscreenxml, strUsrID, strDtTime)
                                    If StrLclRet(0) <> "-1" Then
                                        strresult = "0"
                                    End If
                                End If

                            End If
                            ' The modify-confirm tag always appends message P001, whatever the
                            ' outcome.
                            If strOPRTN = "MC" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTheDll.FNReadResource("P001", "en-US", "MSG"), "")
                            End If

                            If strresult = "-1" Then
                                'STEP 5.2.3 : IF RESULT IS TURE THEN COMMIT THE ACTION IN THE DB THEN SEND THE STRRET AS "-1"
                                objDATxn.FuncCommitTransaction(strUnqID)

                                TxnFlag = False
                            Else

                                ' STEP 5.2.4 : IF RESULT IS "0" THEN ROLLBACK THE ACTION IN DB THEN SEND THE STRRET AS "0"

                                objDATxn.FuncRollbackTransaction(strUnqID)
                                ' On rollback, code "0" in StrLclRet tells the caller, because
                                ' this Case returns StrLclRet.
                                StrLclRet(0) = "0"

                                TxnFlag = False

                            End If

                        Else
                            ' Any other validation code leaves the transaction open with TxnFlag
                            ' True, so Finally rolls it back.
                            StrErrMsg = StrLclRet(1)
                        End If
                    End If
                    ''Delete draft 
                    If strOPRTN = "GC" And StrLclRet(0) = "-1" Then
                        ' A save started from a draft deletes that draft by primary key only after
                        ' a successful save. This runs after the commit above, so its outcome
                        ' cannot undo the saved record, and its result replaces StrLclRet.
                        StrLclRet = objDraft.FnDeleteDraft(strUnqID, strPkid)
                    End If
                    ' NC, GC and MC return StrLclRet, not StrRet, carrying the screen XML and
                    ' accumulated messages.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet

                    '''''''''''''''''''' Confirm or Modify '''''''''''''''''''''''''''''''''''
                Case "NF"

                    ' New draft. The transaction is committed or rolled back explicitly in this
                    ' branch.
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    Dim dsDrFt As New DataSet
                    ' The display text is the customer name from CUS_tCusMst when present, else
                    ' the first grid row's MemLName, else empty.
                    If ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName") <> "" Then
                        strdisplayFlds = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName")
                    Else
                        dsDrFt = objTheDll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml"))
                        If dsDrFt.Tables.Count > 0 Then
                            strdisplayFlds = dsDrFt.Tables(0).Rows(0).Item("MemLName")
                        Else
                            strdisplayFlds = ""
                        End If
                    End If
                    ' The draft stores the entry snapshot strXML under the account key strScrMVal.
                    StrRet = objDraft.FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strXML, strUsrID, strDtTime)

                    ' "-1" appends message P005; any other code appends E001.
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "Process", objTheDll.FNReadResource("P005", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", "en-US", "MSG"), "")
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
                    ' Draft update: the draft chosen earlier is identified by HDU_PK_ID, which the
                    ' fetch wrote back into the screen.
                    strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    Dim dsDrFt As New DataSet
                    If ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName") <> "" Then
                        strdisplayFlds = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName")
                    Else
                        dsDrFt = objTheDll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml"))
                        If dsDrFt.Tables.Count > 0 Then
                            strdisplayFlds = dsDrFt.Tables(0).Rows(0).Item("MemLName")
                        Else
                            strdisplayFlds = ""
                        End If
                    End If
                    ' Same display-text rule as NF; the stored draft XML is replaced with the
                    ' entry snapshot.
                    StrRet = objDraft.FnUpdateDraft(strUnqID, strPkid, strdisplayFlds, strXML, strUsrID, strDtTime)


                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "Process", objTheDll.FNReadResource("P005", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", "en-US", "MSG"), "")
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

                Case "A"    '''''''Approve

                    ' Approve. FnApprove's outcome picks the message: "1" writes the queued record
                    ' to the guarantor tables, and "2" to "5" map to P003, P009, P010 and P007.
                    Dim dsUnauth, dsDAppG As New DataSet
                    Dim dsAppr, dsv As New DataSet
                    Dim strChr As String = "N"
                    Dim chr As Integer = 1
                    Dim str As String = "Y"
                    Dim ErrNo As String

                    'STEP 1 : START DB TRANSACTION SINCE IN APPROVE DB OPERATION HAPPENS

                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' Fetch From UnAuth
                    Dim ArrUnath() As String
                    ' FnApprove is called inside the transaction just begun, so its effects are
                    ' committed or rolled back together with the updates below.
                    ArrUnath = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strDtTime)

                    If ArrUnath(0) = "1" Then ' Record Fetched After Authorization

                        dsUnauth = objTheDll.FnXMLToDS(ArrUnath(1))
                        ' The queued screen XML is nested in the first cell of the queue result's
                        ' first table, so it is parsed again.
                        dsDAppG = objTheDll.FnXMLToDS(dsUnauth.Tables(0).Rows(0).Item(0))

                        ' A copy is made so that the columns added below go into dsAppr and not
                        ' into dsDAppG.
                        dsAppr = dsDAppG.Copy()

                        Dim i As Int32

                        Dim j As Int32

                        ' For every table in the queue result, columns from index 1 onward are
                        ' added to dsAppr's first table, carrying that table's row 0 value. Index
                        ' 0 is skipped; in table 0 it is the nested screen XML. Example: a table
                        ' with columns XML, A and B adds A and B. A name already present in
                        ' dsAppr's first table would be rejected by Columns.Add.
                        For i = 0 To dsUnauth.Tables.Count - 1
                            For j = 1 To dsUnauth.Tables(i).Columns.Count - 1
                                FnAssignToDS(dsAppr, dsUnauth.Tables(i).Columns(j).ToString, dsUnauth.Tables(i).Rows(0).Item(j))
                            Next
                        Next
                        strXML = objTheDll.FnDSToXML(dsAppr)

                        ' Here the details are updated before the link row, the reverse of the
                        ' insert order, with flag "N" and serial 1.
                        StrLclRet = objdal.FnUpdGurDetl(strMnuID, strUnqID, strXML, strDtTime, strUsrID, strChr, chr, strOPRTN, strLang)
                        If StrLclRet(0) = "-1" Then

                            StrLclRet = objdal.FnUpdGurLnk(strMnuID, strUnqID, strXML, strDtTime, strUsrID, strChr, chr, strOPRTN, strLang)

                        End If

                        Dim strstr() As String
                        ' The queue entry is deleted in the same transaction, whatever the updates
                        ' returned. Both codes must be "-1" to commit.
                        strstr = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                        If StrLclRet(0) = "-1" And strstr(0) = "-1" Then
                            'STEP 1.1.2 : Verify whether the DB operation is successful.
                            'STEP 1.1.2.1 : If the result is successful then commit the db transaction and send the "-1" to the PresentationLayer.
                            objDATxn.FuncCommitTransaction(strUnqID)

                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If

                        If StrLclRet(0) = "-1" And strstr(0) = "-1" Then
                            ErrNo = "P003"
                        Else
                            ErrNo = "E014"
                        End If

                    ElseIf ArrUnath(0) = "2" Then
                        ' Code "2" reports P003 and sets StrLclRet(0) to "-1" but writes nothing.
                        ' The transaction stays open, and Finally rolls it back because TxnFlag is
                        ' still True.
                        ErrNo = "P003"
                        StrLclRet(0) = "-1"
                    ElseIf ArrUnath(0) = "3" Then
                        ErrNo = "P009"
                        StrRet(0) = "0"

                    ElseIf ArrUnath(0) = "4" Then
                        ErrNo = "P010"
                        StrRet(0) = "0"
                    ElseIf ArrUnath(0) = "5" Then
                        ErrNo = "P007"
                        StrRet(0) = "0"
                    End If
                    ' The message chosen above is appended. When FnApprove did not return "1",
                    ' dsAppr is the empty DataSet declared at the top of this Case.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, ErrNo, "Process", objTheDll.FNReadResource(ErrNo, "en-US", "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsAppr, StrErrMsg)

                ' Reject. FnReject runs on the queue first; then details and link are updated with
                ' tag "R" and serial 0, each step only after the previous one returned "-1".
                Case "R"
                    Dim strOPerTg As String
                    strOPerTg = "R"
                    intSrlNo = 0
                    strApproved = "N"
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StringXml = objTheDll.FnDSToXML(dsobj)
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnUpdGurDetl(strMnuID, strUnqID, StringXml, strDtTime, strUsrID, strOPerTg, intSrlNo, strOPRTN, strLang)
                    End If
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnUpdGurLnk(strMnuID, strUnqID, StringXml, strDtTime, strUsrID, strOPerTg, intSrlNo, strOPRTN, strLang)
                    End If
                    If StrLclRet(0) = "-1" Then
                        ' Success appends message P004 and commits.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTheDll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            StrLclRet(0) = "-1"
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If

                    Else
                        ' Failure sets StrRet(0) to "0" and leaves the transaction open for
                        ' Finally to roll back.
                        StrRet(0) = "0"
                    End If


            End Select

            ' For every Case that reaches here, StrRet(1) is rebuilt from dsobj and the
            ' accumulated messages, replacing any payload set inside the branch.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally

            ' Rolls back only a transaction no branch finished, then always closes the connection.
            If TxnFlag Then objDATxn.FuncRollbackTransaction(strUnqID)
            objDATxn.FuncCloseConnection(strUnqID)
        End Try


    End Function
    ''' <summary>
    ''' Handles screen control events: customer lookup, guarantor lookup, the address-level checkbox
    ''' and a hidden button. It returns a (code, XML) pair. With no As clause, the return type is
    ''' Object.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverRide As Boolean = False)
        Dim strUnpk As String
        Dim StrUIRet(2) As String
        Dim dsGuar As New DataSet
        Dim dsAdd As New DataSet
        Dim dsHalf As New DataSet

        Try

            ' The screen is parsed into the shared ds with the schema; FnAssgnEvToStr is not
            ' called here.
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            strScrID = objBSGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strDtTime = objBSGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' The key is the plain concatenation of user, screen and time; the same value opens
            ' and closes the connection in this method.
            strUnqID = strUsrID & strScrID & strDtTime
            ' The connection string is read here because FnAssgnEvToStr, which normally sets it,
            ' is not run.
            strConn = objBConfg.GetCnStr

            objDATxn.FuncCreateConnection(strUnqID, strConn)
            If ctrlname = "TXTCusID" Then

                Dim Cusidd As String
                Dim strLnkBrID As String
                ' The entered customer id is read together with the linked account's product and
                ' account, which overwrite the strprdid and stracctid fields.
                Cusidd = ds.Tables("CUS_tCusMst").Rows(0).Item("CusID")
                strprdid = ds.Tables("LON_tGuarAcctLink").Rows(0).Item("PrdID")
                stracctid = ds.Tables("LON_tGuarAcctLink").Rows(0).Item("AcctID")

                strLnkBrID = ds.Tables("LON_tGuarAcctLink").Rows(0).Item("BrID")
                If Not Cusidd = "" Then
                    strUnpk = ds.Tables("LON_tGuarDetl").Rows(0).Item("CusBr")

                    ' FnFetchParentCus is keyed by CusBr, product and account. On "-1", the first
                    ' cell of its result is compared with the entered customer. If they are equal,
                    ' the reply is message V025 with the CusID caption and code "1".
                    StrLclRet = objdal.FnFetchParentCus(strUnqID, strUnpk, strprdid, stracctid)

                    If StrLclRet(0) = "-1" Then


                        dsnew = objTheDll.FnXMLToDS(StrLclRet(1))

                        Dim customid As String

                        customid = dsnew.Tables(0).Rows(0).Item(0)


                        If customid = Cusidd Then


                            Dim capm As String

                            ' FnReadCaption gives the field's screen caption, and FnAssgnMsgParam
                            ' places it into the V025 message text.
                            capm = clsXMLMessage.FnReadCaption(ScrXmlCaption, "CUS_tCusMst", "CusID")

                            Dim msgg As String


                            msgg = objTheDll.FNReadResource("V025", "en-US", "MSG")


                            Dim strval As String

                            strval = clsXMLMessage.FnAssgnMsgParam(capm, msgg)


                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V025", "VALIDATION", strval, "")

                            StrUIRet(0) = "1"
                            StrUIRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                            Return StrUIRet
                        End If
                    End If

                    ' The result's msg column decides: "-1" fills the customer fields, "1" gives
                    ' V023, and anything else gives V025. With zero rows nothing changes, and the
                    ' method ends with code "-1".
                    StrLclRet = objdal.FnFetchCusdet(strUnqID, Cusidd, strUnpk)
                    dsnew = objTheDll.FnXMLToDS(StrLclRet(1))

                    If dsnew.Tables(0).Rows.Count - 1 >= 0 Then

                        If dsnew.Tables(0).Rows(0).Item("msg") = "-1" Then

                            ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName") = dsnew.Tables(0).Rows(0).Item("MemLName")
                            ds.Tables("CUS_tCusMst").Rows(0).Item("Occupation") = dsnew.Tables(0).Rows(0).Item("Occupation")
                            ds.Tables("CUS_tCusMst").Rows(0).Item("YrsinService") = dsnew.Tables(0).Rows(0).Item("YrsinService")

                            ' The guarantor id is set to the customer id, so a later TXTGuarID
                            ' lookup uses the same id.
                            ds.Tables("LON_tGuarDetl").Rows(0).Item("GuarID") = Cusidd

                            '''''''''''''''''''''''''Address''''''''''''''''''''''''''''
                            StrUIRet = objadd.FuncFetchAddDetail(strUnqID, Cusidd, "CUS", "")

                            ' Any address result other than "0" is treated as found and stored as
                            ' attribute-format XML with an ITEMDET table.
                            If Not (StrUIRet(0)) = "0" Then
                                dsAdd = objTheDll.FnXMLToDS(StrUIRet(1), "")
                                dsAdd.DataSetName = "NewDataSet"
                                dsAdd.Tables(0).TableName = "ITEMDET"
                                strXML = objTheDll.FnXMLInAttrFrmt(dsAdd)
                                ds.Tables("SAM_tAddDetl").Rows(0).Item("ADDRESS") = strXML
                            Else
                                ds.Tables("SAM_tAddDetl").Rows(0).Item("ADDRESS") = ""
                            End If

                        ElseIf dsnew.Tables(0).Rows(0).Item("msg") = "1" Then
                            ds.Tables("LON_tGuarDetl").Rows(0).Item("GuarID") = Cusidd
                            Dim capm As String
                            capm = clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tGuarDetl", "GuarID")

                            Dim msgg As String
                            msgg = objTheDll.FNReadResource("V023", "en-US", "MSG")


                            Dim strval As String
                            strval = clsXMLMessage.FnAssgnMsgParam(capm, msgg)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strval, "")
                            StrUIRet(0) = "1"
                            StrUIRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                            ' The connection is closed here, and Finally calls close again for the
                            ' same key.
                            objDATxn.FuncCloseConnection(strUnqID)
                            Return StrUIRet
                        Else
                            Dim capm As String

                            capm = clsXMLMessage.FnReadCaption(ScrXmlCaption, "CUS_tCusMst", "CusID")

                            Dim msgg As String


                            msgg = objTheDll.FNReadResource("V025", "en-US", "MSG")


                            Dim strval As String

                            strval = clsXMLMessage.FnAssgnMsgParam(capm, msgg)


                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V025", "VALIDATION", strval, "")

                            StrUIRet(0) = "1"
                            StrUIRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                            Return StrUIRet
                        End If
                    End If
                Else
                    ' An empty customer id clears the customer, guarantor and address fields.
                    ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName") = ""
                    ds.Tables("CUS_tCusMst").Rows(0).Item("Occupation") = ""
                    ds.Tables("CUS_tCusMst").Rows(0).Item("YrsinService") = ""
                    ds.Tables("LON_tGuarDetl").Rows(0).Item("GuarID") = ""
                    ds.Tables("SAM_tAddDetl").Rows(0).Item("ADDRESS") = ""
                End If
            End If
            If ctrlname = "CHKAcctLevelAdd" Then

                ' AcctLevelAdd "Y" makes the address editable (AddressRdOnly "N"); any other value
                ' makes it read-only.
                If ds.Tables("LON_tInstEnt").Rows(0).Item("AcctLevelAdd") = "Y" Then
                    ds.Tables("TBLCONTROL").Rows(0).Item("AddressRdOnly") = "N"
                    StrUIRet(0) = "-1"

                Else
                    ds.Tables("TBLCONTROL").Rows(0).Item("AddressRdOnly") = "Y"
                    StrUIRet(0) = "-1"

                End If
            End If

            If ctrlname = "TXTGuarID" Then

                ' When the guarantor does not already exist, the last TBLOMTASK row is overwritten
                ' with focus to TXTCusID and blank flags, since IsNewDataRow is False.
                If ds.Tables("TBLCONTROL").Rows(0).Item("GuaridExists") <> "Y" Then
                    Call FnTaskGroup(ds, "TXTCusID", , , , , , "TXTCusID")
                End If


                Dim GuardID, CusBr As String

                GuardID = ds.Tables("LON_tGuarDetl").Rows(0).Item("GuarID")
                CusBr = ds.Tables("LON_tGuarDetl").Rows(0).Item("CusBr")
                If Not GuardID = "" Then

                    Dim StrGuarRet() As String
                    ' FnfetchGurDetl is keyed by guarantor id and CusBr. A result with no tables
                    ' or no rows leaves the screen fields as they are.
                    StrGuarRet = objdal.FnfetchGurDetl(strUnqID, GuardID, CusBr)

                    dsGuar = objTheDll.FnXMLToDS(StrGuarRet(1))
                    If dsGuar.Tables.Count > 0 Then

                        If dsGuar.Tables(0).Rows.Count > 0 Then

                            ' msg "1" copies guarantor and customer details. CurrentWorth goes
                            ' through CDbl, so it must be numeric.
                            If dsGuar.Tables(0).Rows(0).Item("msg") = "1" Then
                                ds.Tables("LON_tGuarDetl").Rows(0).Item("Dateofvalue") = dsGuar.Tables(0).Rows(0).Item("Dateofvalue")
                                ds.Tables("LON_tGuarDetl").Rows(0).Item("CurrentWorth") = CDbl(dsGuar.Tables(0).Rows(0).Item("CurrentWorth"))
                                ds.Tables("LON_tGuarDetl").Rows(0).Item("SurityType") = dsGuar.Tables(0).Rows(0).Item("SurityType")
                                ds.Tables("CUS_tCusMst").Rows(0).Item("CusID") = dsGuar.Tables(0).Rows(0).Item("CusID")
                                ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName") = dsGuar.Tables(0).Rows(0).Item("MemLName")
                                ds.Tables("CUS_tCusMst").Rows(0).Item("Occupation") = dsGuar.Tables(0).Rows(0).Item("Occupation")
                                ds.Tables("CUS_tCusMst").Rows(0).Item("YrsinService") = dsGuar.Tables(0).Rows(0).Item("YrsinService")
                                ' '''''''''''''''''''''''''''''''''''''' Address'''''''''''''''


                                StrUIRet = objadd.FuncFetchAddDetail(strUnqID, ds.Tables("CUS_tCusMst").Rows(0).Item("CusID"), "CUS", "")
                                If Not StrUIRet(0) = "0" Then
                                    dsAdd = objTheDll.FnXMLToDS(StrUIRet(1), "")
                                    dsAdd.DataSetName = "NewDataSet"
                                    dsAdd.Tables(0).TableName = "ITEMDET"
                                    strXML = objTheDll.FnXMLInAttrFrmt(dsAdd)

                                    ds.Tables("SAM_tAddDetl").Rows(0).Item("ADDRESS") = strXML
                                Else
                                    ds.Tables("SAM_tAddDetl").Rows(0).Item("ADDRESS") = ""
                                End If
                            Else
                                Dim capm As String
                                capm = clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tGuarDetl", "GuarID")

                                Dim msgg As String
                                msgg = objTheDll.FNReadResource("V025", "en-US", "MSG")


                                Dim strval As String
                                strval = clsXMLMessage.FnAssgnMsgParam(capm, msgg)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V025", "VALIDATION", strval, "")
                                StrUIRet(0) = "1"
                                StrUIRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                                objDATxn.FuncCloseConnection(strUnqID)
                                Return StrUIRet

                            End If


                        End If
                    End If

                Else

                    ' An empty guarantor id clears the customer, guarantor and address fields.
                    ds.Tables("CUS_tCusMst").Rows(0).Item("CusID") = ""
                    ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName") = ""
                    ds.Tables("CUS_tCusMst").Rows(0).Item("Occupation") = ""
                    ds.Tables("CUS_tCusMst").Rows(0).Item("YrsinService") = ""
                    ds.Tables("LON_tGuarDetl").Rows(0).Item("GuarID") = ""
                    ds.Tables("SAM_tAddDetl").Rows(0).Item("ADDRESS") = ""
                End If

            End If

            ' The hidden-button click only rebuilds the reply; the final lines do the same for
            ' every event.
            If UCase(ctrlname) = "BTNHIDDEN" And Eventname = "ServerClick" Then
                StrUIRet(0) = "-1"
                StrUIRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

            End If

            ' Every path that did not return early ends here with code "-1" and the XML of ds,
            ' replacing any code set above.
            StrUIRet(0) = "-1"
            StrUIRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return StrUIRet
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try


    End Function

    ''' <summary>
    ''' Deletes a guarantor link inside one transaction. Validation code "1" deletes at once.
    ''' Otherwise FnGuaSEChk must return "-1" before the same queue and guarantor deletions run. A
    ''' failure rolls back, and StrRet(0) becomes "0".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverRide As Boolean = False) As String()
        Dim dsSI, dsnew As New DataSet
        Dim StrAcctID, StrBrID, strPrdID, StrGuarID As String
        Dim strProc As String
        Try


            StrRet(0) = "-1"
            ' Only FnAssgnEvToStr parses the message here, filling dsobj and the key fields before
            ' the connection opens.
            Call FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            strProc = Me._ParentMnuId
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            TxnFlag = True
            ' The copy provides the key values and the strXML snapshot passed to FnDelGuarantor.
            dsSI = dsobj.Copy()
            StrBrID = dsSI.Tables("Lon_tguaracctlink").Rows(0).Item("BrID")
            strPrdID = dsSI.Tables("Lon_tguaracctlink").Rows(0).Item("PrdID")
            StrAcctID = dsSI.Tables("Lon_tguaracctlink").Rows(0).Item("AcctID")
            Dim GuarText As String
            GuarText = dsSI.Tables("TBLCONTROL").Rows(0).Item("GrdGuarDetl_GrdXml")
            dsnew = objTheDll.FnXMLToDS(GuarText)
            ' Only the first grid row's GuarID is deleted, so the grid must hold at least one row.
            StrGuarID = dsnew.Tables(0).Rows(0).Item("GuarID")

            strXML = objTheDll.FnDSToXML(dsSI)


            Select Case strOPRTN
                Case "D"
                    objbl.ScrXmlSchema = _ScrXmlSchema

                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr, strProc)
                    If StrLclRet(0) = "1" Then
                        ' Unauthorised entries for the record are removed before the guarantor,
                        ' and the guarantor delete runs only after that succeeds.
                        StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnDelGuarantor(strUnqID, strMnuID, strXML, strOPRTN, StrBrID, strPrdID, StrAcctID, StrGuarID, strLang)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTheDll.FNReadResource("P002", strLang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg
                            Else
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        ' FnGuaSEChk returns a single value, stored in element 0. Element 1 keeps
                        ' the previous text until a later step replaces it.
                        StrLclRet(0) = objdal.FnGuaSEChk(strUnqID, StrBrID, strPrdID, StrAcctID, StrGuarID)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelGuarantor(strUnqID, strMnuID, strXML, strOPRTN, StrBrID, strPrdID, StrAcctID, StrGuarID, strLang)
                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTheDll.FNReadResource("P002", strLang, "MSG"), "")
                                    StrLclRet(1) = StrErrMsg
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        Else
                            ' A failed check appends V099 and leaves the code as FnGuaSEChk
                            ' returned it, which leads to rollback.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "Validation", objTheDll.FNReadResource("V099", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg
                        End If


                    End If

                    ' Commit happens only on "-1". Clearing TxnFlag in either branch stops Finally
                    ' from rolling back again.
                    If StrLclRet(0) = "-1" Then


                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else

                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
            End Select
            ' The reply is always the screen XML from dsobj with the accumulated messages.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw

        Finally

            If TxnFlag Then objDATxn.FuncRollbackTransaction(strUnqID)
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Prepares the empty screen without database access. It sets evTASKNAME to "GuarIdDisable" and
    ''' copies the business date and operating branch into the control row.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverRide As Boolean = False) As String()
        ' This local StrLclRet hides the field of the same name.
        Dim StrLclRet(2) As String
        Dim dsObj As New DataSet
        Dim dsnew As New DataSet

        Try
            ' The DataSet is named DETAIL before parsing.
            dsObj.DataSetName = "DETAIL"
            ' The first parse fills ColnEntVar and dsObj using the schema. The second fills dsnew
            ' with the event table, whose first row supplies evBusnsDt.
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsObj, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, dsnew, dsObj, StrErrMsg)
            objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "GuarIdDisable")
            dsObj.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = dsnew.Tables(0).Rows(0).Item("evBusnsDt")
            strOprBrID = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            dsObj.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = strOprBrID


            StrLclRet(0) = "-1"
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsObj, StrErrMsg)
            Return StrLclRet

        Catch ex As Exception
            Throw

        Finally

        End Try



    End Function
    ''' <summary>
    ''' Writes control flags into a row of TBLOMTASK for the screen to apply. Without IsNewDataRow,
    ''' the last existing row is overwritten, so the table needs at least one row. With it, a new
    ''' row is appended: for 2 rows, nRow goes from 1 to 2, and a third row is added and filled.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, _
                                        Optional ByVal yRnEnable As Char = Chr(0), _
                                        Optional ByVal yRnVisible As Char = Chr(0), _
                                        Optional ByVal yRnReadOnly As Char = Chr(0), _
                                        Optional ByVal yRnRowHide As Char = Chr(0), _
                                        Optional ByVal yRnClearCtl As Char = Chr(0), _
                                        Optional ByVal FocusToCtlID As String = Nothing, _
                                        Optional ByVal IsNewDataRow As Boolean = False)
        Try

            Dim nRow As Int32 = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow Then
                nRow += 1
                ' nRow equals the current row count at this point, so a row is added whenever
                ' IsNewDataRow is True.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= nRow Then
                    Dim dr As DataRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(nRow).Item("CTLID") = CtlID
            ' Chr(0) is the "not given" default. An omitted flag is written as an empty string,
            ' not left at its old value, so overwriting a row clears earlier flags.
            If yRnEnable <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(nRow).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(nRow).Item("ENABLE") = ""
            End If
            If yRnVisible <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(nRow).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(nRow).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(nRow).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(nRow).Item("READONLY") = ""
            End If
            If yRnRowHide <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(nRow).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(nRow).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(nRow).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(nRow).Item("CLEARCTL") = ""
            End If
            ' VB string comparison treats Nothing as empty, so both an omitted and an empty
            ' FocusToCtlID store an empty string.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(nRow).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(nRow).Item("FOCUSTOCTRL") = ""
            End If


        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Parses the message into a new DataSet and the event collection, then fills the per-request
    ''' fields: ids, operation tag, language, account key, business date, primary key and screen
    ''' snapshot. Entry methods call it before opening a connection, because strUnqID and strConn
    ''' come from here.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            ' Because DS is passed ByRef, the caller's variable (dsobj) ends up referring to this
            ' new DataSet, so nothing from an earlier call carries over.
            DS = New DataSet

            Dim dsnew As New DataSet

            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            ' The second overload fills dsnew with the event fields, whose first row is read
            ' below.
            objXMLMsg.FuncGetXMLString(strXML, dsnew, DS, StrErrMsg)

            strScrID = dsnew.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsnew.Tables(0).Rows(0).Item("evUsrId")
            strOPRTN = dsnew.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsnew.Tables(0).Rows(0).Item("evMnuId")
            strDtTime = dsnew.Tables(0).Rows(0).Item("evDateTime")
            strTblName = DS.Tables(0).TableName
            strUnqID = strUsrID & strScrID & strDtTime
            ' Spaces are removed from the key: user "U", screen "S" and time "1 2" give "US12".
            strUnqID = Replace(strUnqID, " ", "")

            strConn = objBConfg.GetCnStr
            ' The first table of the parsed screen must be the account table holding BrID, AcctID
            ' and PrdID in its first row.
            Strbrid = DS.Tables(0).Rows(0).Item("BrID")
            stracctid = DS.Tables(0).Rows(0).Item("AcctID")
            strprdid = DS.Tables(0).Rows(0).Item("PrdID")

            strLang = dsnew.Tables(0).Rows(0).Item("evUsrBrwLang")

            ' Example: BrID "10", PrdID "20" and AcctID "30" give the record key "10|20|30".
            strScrMVal = Strbrid & "|" & strprdid & "|" & stracctid

            strbusnsdt = dsnew.Tables(0).Rows(0).Item("evBusnsDt")
            DS.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = strbusnsdt

            ' strPkid is set for every entry method; FnFetchFrmDB's U branch tests it before
            ' reading the queue.
            strPkid = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' To get the xml string after entering the data
            strscreenxml = objTheDll.FnDSToXML(DS)


        Catch ex As Exception
            Throw

        Finally

        End Try
    End Function

    ''' <summary>
    ''' Sets column ItmName of one row in the first table to ItmVal. The column is created only when
    ''' RowID is 0, so row 0 must be set first for each name.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Try

            If RowID = 0 Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns the next value of the sequence named by strPurpose. The value read from GetNextValue
    ''' is stored back through SetNextValue, and the value from SetNextValue's result is returned.
    ''' If GetNextValue yields no table or row, the function returns Nothing.
    ''' </summary>
    Public Function FuncGenGuarID(ByVal strunqid As String, ByVal strPurpose As String) As String

        Dim ds, dsSeqCreator As DataSet

        Dim strPrimaryVal As String

        Try
            dsSeqCreator = New DataSet

            ds = New DataSet

            With objSeqGen

                '' Calling Sub Routine for getting the Primary key Value from DataBase 

                ds = objTheDll.FnXMLToDS(.GetNextValue(strunqid, strPurpose))

                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        strPrimaryVal = ds.Tables(0).Rows(0).Item("Value")

                        '' Calling Sub Routine for storing the Maximum Primary Key Value in DataBase
                        dsSeqCreator = objTheDll.FnXMLToDS(.SetNextValue(strunqid, strPrimaryVal, strPurpose))

                        '' Returns the Maximum Primary Key Value in DataBase and Stores it in Class Variable
                        FuncGenGuarID = dsSeqCreator.Tables(0).Rows(0).Item("Value")

                    End If

                End If

            End With

        Catch ex As Exception

            Throw

        End Try
    End Function

    ''' <summary>
    ''' Adds string column ItmName to the first table and writes ItmVal into every row. The column
    ''' must not already exist, because Columns.Add rejects a duplicate name.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim i As Integer
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For i = 0 To DSet.Tables(0).Rows.Count - 1

                DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
            Next

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Adds audit and approval columns to an address table according to the operation, then
    ''' PURPOSE, ID and SUBID, and returns it in attribute format. The result is also written to the
    ''' strXML field.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim strChkApprv(2) As String

            Dim dsAddrs As New DataSet
            Dim dtAddrs As New DataTable
            dsAddrs = objTheDll.FnXMLToDS(strAddsXml)

            ' New and draft-confirm are tested on the strOPRTN field; MC and A are tested on the
            ' Oprtn parameter. Approval code "0" stamps automatic approval; any other code leaves
            ' the address pending with SENDTOEDIT "Y".
            If (strOPRTN = "NC" Or strOPRTN = "GC") Then
                strChkApprv = objuna.FnChkApprv(strUnqID, strMnuID)
                If strChkApprv(0) = "0" Then
                    Call FnAssignToDS(dsAddrs, "LSTAPPRVDBY", "Auto")
                    Call FnAssignToDS(dsAddrs, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsAddrs, "APPROVE", "Y")
                    FnAssignToDS(dsAddrs, "REJECT", "N")
                    FnAssignToDS(dsAddrs, "SENDTOEDIT", "N")
                Else
                    Call FnAssignToDS(dsAddrs, "LSTAPPRVDBY", "")
                    Call FnAssignToDS(dsAddrs, "LSTAPPRVDDT", "")
                    Call FnAssignToDS(dsAddrs, "APPROVE", "N")
                    Call FnAssignToDS(dsAddrs, "REJECT", "")
                    Call FnAssignToDS(dsAddrs, "SENDTOEDIT", "Y")

                End If

                Call FnAssignToDS(dsAddrs, "CRTDBY", AccessdBy)
                Call FnAssignToDS(dsAddrs, "CRTDDT", AccessdDt)

            ElseIf (Oprtn = "MC") Then

                ' For MC, the first row's STATUS decides: "I" gets creation stamps, anything else
                ' gets modification stamps.
                If (dsAddrs.Tables(0).Rows(0).Item("STATUS") = "I") Then
                    Call FnAssignToDS(dsAddrs, "CRTDBY", AccessdBy)
                    Call FnAssignToDS(dsAddrs, "CRTDDT", AccessdDt)
                Else
                    Call FnAssignToDS(dsAddrs, "LSTMODBY", AccessdBy)
                    Call FnAssignToDS(dsAddrs, "LSTMODDT", AccessdDt)
                End If

            ElseIf Oprtn = "A" Then

                strChkApprv = objuna.FnChkApprv(strUnqID, strMnuID)

                ' Both approve branches mark the address approved. Only the approver name and the
                ' date format differ.
                If strChkApprv(0) = "0" Then

                    Call FnAssignToDS(dsAddrs, "LSTAPPRVDBY", "Auto")
                    Call FnAssignToDS(dsAddrs, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsAddrs, "APPROVE", "Y")
                    FnAssignToDS(dsAddrs, "REJECT", "N")
                    FnAssignToDS(dsAddrs, "SENDTOEDIT", "N")
                Else

                    Call FnAssignToDS(dsAddrs, "LSTAPPRVDBY", "SSS")
                    Dim AprvDt As String
                    ' AccessdDt must convert with CDate; it is reformatted as month-day-year.
                    AprvDt = Format(CDate(AccessdDt), "MM-dd-yyyy")
                    Call FnAssignToDS(dsAddrs, "LSTAPPRVDDT", AprvDt)
                    Call FnAssignToDS(dsAddrs, "APPROVE", "Y")
                    FnAssignToDS(dsAddrs, "REJECT", "N")
                    FnAssignToDS(dsAddrs, "SENDTOEDIT", "N")
                End If
            End If

            Call FnAssignToDS(dsAddrs, "PURPOSE", Purp)
            Call FnAssignToDS(dsAddrs, "ID", KeyFldID)
            Call FnAssignToDS(dsAddrs, "SUBID", SubID)
            ' The returned XML also overwrites the shared strXML field.
            strXML = objTheDll.FnXMLInAttrFrmt(dsAddrs)

            Return strXML
        Catch ex As Exception
            Throw
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Parent screen id; only stored and returned by this class.
    ''' </summary>
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal strParentScrId As String)
            _ParentScrId = strParentScrId
        End Set
    End Property

    ''' <summary>
    ''' Parent menu id; it drives strProc and the parent queue entry in FnSetToDB.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal strParentMnuId As String)
            _ParentMnuId = strParentMnuId
        End Set
    End Property
    ''' <summary>
    ''' Parent screen XML, queued under the parent menu when that parent has no entry yet.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal strParentXML As String)
            _ParentXML = strParentXML
        End Set
    End Property
    ''' <summary>
    ''' Schema name; it must be set before any entry method parses a message.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal strSchemaName As String)
            _ScrXmlSchema = strSchemaName
        End Set
    End Property
    ''' <summary>
    ''' Caption source that FnReadCaption uses for validation messages; it is also passed to objbl.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal strScrXmlCaption As String)
            _ScrXmlCaption = strScrXmlCaption
        End Set
    End Property
End Class
