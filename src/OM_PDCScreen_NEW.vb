' Serves one screen's cheque records as XML. Each public entry point takes a request XML, and
' FnAssgnEvToStr parses it into dsobj and the shared fields: mode tag, user, screen, language, key
' string and connection key. A Select on the mode tag then picks a branch. FnFetchFrmDB loads data
' for display from the DAL, the unauthorised store, history, a view or a draft; FnSetToDB runs
' inserts, updates, approvals, rejections and draft saves inside a transaction; FnDeleteFrmDB
' handles delete. Every answer is a string array holding a status code ("-1" on success paths) and
' the screen XML built by FuncSetXMLString with StrErrMsg. Because state passes through fields,
' FnAssgnEvToStr must run first and one instance must not serve two requests at once; Option
' Strict Off lets DataRow items be joined with + and turns integers like -1 into "-1".
Option Strict Off
Imports System.Xml
Imports System.Data.SqlClient
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTDeveloper
Public Class OM_PDCScreen_NEW
    ''' <summary>
    ''' Accumulates message entries through FuncAppendMessage. As a field it keeps entries from
    ''' earlier calls on the same instance unless a branch replaces it, as the MC failure path does
    ''' with the DAL's own text.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    Dim strscreenxml As String
    Dim strconn As String
    ''' <summary>
    ''' Connection and transaction key for objDATxn, built in FnAssgnEvToStr from user ID, screen ID
    ''' and event date-time. Every create, begin, commit, rollback and close call within one request
    ''' must use the same value.
    ''' </summary>
    Dim strunqid As String
    ''' <summary>
    ''' Result array shared by FnSetToDB and FnCallFrmUIEvent. Dim x(2) gives three slots, 0 to 2,
    ''' of which only 0 and 1 are filled. FnFetchFrmDB declares a local of the same name, so it
    ''' leaves this one untouched.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft As String
    Dim strstatus As String
    Dim StrLclRet(2) As String
    Dim StrLclBR(2) As String
    ''' <summary>
    ''' Operation tag read from evOprtnTag; each entry point's Select Case branches on it.
    ''' </summary>
    Dim strmode As String
    Dim strCrtdBy As String
    Dim strDtTime As String
    Dim strScrChangXML As String
    ''' <summary>
    ''' Record key string BrID|Instrno|ProcessDt|CMPID, passed to the unauthorised-store and draft
    ''' calls. For BrID "01", Instrno "775", ProcessDt "P" and CMPID "9" it is "01|775|P|9".
    ''' </summary>
    Dim strScrMVal As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strKyFlds As String
    Dim strPKID As String
    Dim strTblName As String
    Dim strid As String
    Dim strMsgID As String
    Dim strlinkid As String
    Dim stropbrid As String
    ''' <summary>
    ''' Display text passed to the draft insert and update; it starts empty and is passed as is.
    ''' </summary>
    Dim strdispfld As String = ""
    Dim strtxnflag As String
    Dim strMnuID As String
    Dim strxml As String
    Dim strxml2 As String
    Dim strlogtime As String
    ''' <summary>
    ''' Entity variable collection filled by FuncGetXMLString and handed to every FuncSetXMLString,
    ''' so responses carry the request's event values.
    ''' </summary>
    Dim colnEntVar() As Collection
    Dim dsnew As New DataSet
    ''' <summary>
    ''' Parsed request data set. FnAssgnEvToStr replaces it on every call, and fetch mode U replaces
    ''' it again with the unauthorised wrapper.
    ''' </summary>
    Dim dsobj As New DataSet
    Dim dsapp As New DataSet
    Dim dsby As New DataSet
    Dim dsdraft As New System.Data.DataSet
    ''' <summary>
    ''' Scratch data set reused across branches; several branches parse strscreenxml into it before
    ''' building a response.
    ''' </summary>
    Dim ds As New System.Data.DataSet
    Dim dsHis As New System.Data.DataSet
    Dim dssel As New System.Data.DataSet
    Dim dsun As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' True while a transaction begun here is still open. Each Finally block rolls back while it is
    ''' True, so any path that commits or rolls back by itself must reset it first.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim StrMsgParam As String
    Dim strerrmsg1, strBrID, strPrdID, strAcctID, strmsgparam1, strmsgparam2, strerrmsgBR As String
    Dim objdal As New DAL_Loans.DAL_PDCScreen_NEW
    Dim objxmlmsg As New FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objtheysdll As New FRW.TTDeveloper.StrManip
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New FRW.TTDeveloper.StrManip
    Dim objconfig As New FRW.CBS_Config.CBS_Config
    Dim objbl As New BL_Loans.BL_PDCScreen_NEW
    Dim objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator
    '~~~~~~~~~~~~~~~~~~~ Functions Related To data movement ~~~~~~~~~~~~~~~~~~~
    Dim strLang As String
    Dim objbr As New BRValidation.ClsBRValidation
    '******Function to Fetch from the Database
    Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim strpdcregid, strchqfromdt, strchqtodt As String
            Dim strFmChqNo As String
            Dim strToChqNo As String
            Dim strUserid As String
            Dim strReturn As String
            Dim StrRet(2) As String

            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj) 'Assigns event values to local variables

            'creating connection
            objDATxn.FuncCreateConnection(strunqid, strconn)


            ' Clears the grid cell before any branch serializes dsobj, so answers built from dsobj
            ' do not echo the request's grid; mode V refills it from the view data.
            dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
            ' Same expression as in FnAssgnEvToStr. The first row of the main table must hold
            ' BrID, Instrno, ProcessDt and CMPID, or the lookup throws.
            strScrMVal = dsobj.Tables(strTblName).Rows(0).Item("BrID") + "|" + dsobj.Tables(strTblName).Rows(0).Item("Instrno") + "|" + dsobj.Tables(strTblName).Rows(0).Item("ProcessDt") + "|" + dsobj.Tables(strTblName).Rows(0).Item("CMPID")

            Select Case strmode
                ' Returns the request screen as parsed, with status "-1" and no database read.
                Case "N"
                    objbl.ScrXmlSchema = Me._ScrXmlSchema
                    objbl.ScrXmlCaption = Me._ScrXmlCaption
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    StrRet(0) = "-1"
                    StrRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg))
                    Return StrRet
                ' Looks up a batch for the branch and company, and the FnGetBatch result picks one
                ' of three paths. "-1" shows the batch, "0" reports V017, and anything else goes
                ' to the unauthorised store and then to Fngetdata.
                Case "M"
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    objbl.ScrXmlSchema = Me._ScrXmlSchema
                    objbl.ScrXmlCaption = Me._ScrXmlCaption

                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ' The branch comes from the first table of the request screen and the company
                    ' from dsobj. Both are also copied into the rebuilt control table below.
                    Dim strBranchID As String = ds.Tables(0).Rows(0).Item("BrID")
                    Dim strCompCode As String = dsobj.Tables(0).Rows(0).Item("CMPID")

                    StrLclRet = objdal.FnGetBatch(strunqid, strBranchID, strCompCode)

                    ' Replaces the request's TBLCONTROL with a new one-row table. Its DataGrid1
                    ' holds the batch rows, renamed ITEMDET inside a NewDataSet, in attribute XML
                    ' format, plus BrID and CMPID; other TBLCONTROL columns from the request are
                    ' not carried over.
                    If StrLclRet(0) = "-1" Then
                        Dim datagrid As DataTable
                        Dim datastringoldds As DataSet
                        datastringoldds = New DataSet
                        datastringoldds = objthedll.FnXMLToDS(StrLclRet(1))

                        datagrid = New DataTable
                        Dim darow As DataRow
                        datagrid = New DataTable
                        datagrid.Columns.Add("DataGrid1", System.Type.GetType("System.String"))
                        darow = datagrid.NewRow
                        datagrid.Rows.Add(darow)

                        Dim dataset1t As DataTable
                        Dim dataset1ds As DataSet
                        dataset1t = New DataTable
                        dataset1ds = New DataSet

                        ' Copy is needed because a DataTable can belong to only one DataSet at a
                        ' time.
                        dataset1t = datastringoldds.Tables(0).Copy()
                        dataset1ds.Tables.Add(dataset1t)
                        dataset1ds.Tables(0).TableName = "ITEMDET"
                        dataset1ds.DataSetName = "NewDataSet"
                        datagrid.Rows(0).Item("DataGrid1") = objthedll.FnXMLInAttrFrmt(dataset1ds)
                        datagrid.Columns.Add("BrID", System.Type.GetType("System.String"))
                        datagrid.Columns.Add("CMPID", System.Type.GetType("System.String"))
                        datagrid.Rows(0).Item("BrID") = strBranchID
                        datagrid.Rows(0).Item("CMPID") = strCompCode
                        datagrid.TableName = "TBLCONTROL"
                        ' The old TBLCONTROL must be removed before the new table of the same name
                        ' is added, since a DataSet cannot hold two tables with one name.
                        ds.Tables.Remove("TBLCONTROL")
                        ds.Tables.Add(datagrid)
                    End If
                    ' Status "0" is turned into "1" so the caller receives a validation answer
                    ' with V017 in the message.
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                        StrLclRet(0) = "1"
                        StrLclRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg))
                        Return StrLclRet
                    Else
                        If StrLclRet(0) = "-1" Then
                            StrLclRet(0) = "-1"
                            StrLclRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg))
                            Return StrLclRet
                        Else
                            ' Neither "-1" nor "0": looks for a pending unauthorised copy of this
                            ' record by key string and branch.
                            StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            ' On "6", P009 is appended and control falls to the end of the Select,
                            ' so the array is returned with status "6".
                            If StrRet(0) = "6" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"))
                                StrRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg))
                            ElseIf (StrRet(0) <> "0") Then
                                Dim strResult As String
                                dsun = objthedll.FnXMLToDS(StrRet(1))
                                ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0))
                                If ds.Tables(0).Rows.Count > 0 Then
                                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                    StrRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg))
                                    Return StrRet
                                End If
                            Else
                                ' No unauthorised entry, so the record is loaded through
                                ' Fngetdata. A first slot of "1" means nothing was found and
                                ' yields V017 with status "1".
                                Dim StrVal() As String
                                Dim dataset11 As DataSet
                                Dim dataset12 As DataTable
                                StrVal = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
                                dataset11 = New DataSet
                                dataset12 = New DataTable
                                If StrVal(0) <> "1" Then
                                    dataset11 = objthedll.FnXMLToDS(StrVal(1))
                                    ' TBLCONTROLDEF is copied from the request into the result so
                                    ' HDU_PK_ID travels back with the loaded data.
                                    dataset12 = dsobj.Tables("TBLCONTROLDEF").Copy
                                    dataset11.Tables.Add(dataset12)
                                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dataset11, StrErrMsg)
                                    StrRet(0) = "-1"
                                    Return StrRet
                                Else
                                    StrRet(0) = "1"
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                                    StrRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg))
                                    Return StrRet
                                End If
                            End If
                        End If
                    End If
                Case "U"
                    ' Reads the unauthorised entry by primary key. The first cell of its first
                    ' table holds the saved screen XML, which is parsed into dsun and returned
                    ' with status "-1".
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim strResult As String() = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(strResult(1))  '  DS Object holds the Unauth XML
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0).ToString)   '  DS Un is a copy of Unauth XML
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N") 'function to get Status and msg
                    StrRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg))
                    StrRet(0) = "-1"

                ' Builds a bills view from the branch, the ToChqDt value, and the product and
                ' account in BRS_tBillsReceivDet. The local ds declared below shadows the field of
                ' the same name.
                Case "V"
                    Dim dtHist As New DataTable
                    Dim ds As New DataSet
                    Dim dsCntrl As New DataSet
                    objbl.ScrXmlSchema = Me._ScrXmlSchema
                    objbl.ScrXmlCaption = Me._ScrXmlCaption
                    Dim dsMst As New DataSet
                    objbl.ScrXmlSchema = Me._ScrXmlSchema
                    Dim strBRSPrdID, strBRSAcctID As String

                    strReturn = dsobj.Tables("TBLCONTROL").Rows(0).Item("BrID")
                    strchqfromdt = dsobj.Tables("TBLCONTROL").Rows(0).Item("ProcessDt")
                    strFmChqNo = dsobj.Tables("TBLCONTROL").Rows(0).Item("FromChqDt")
                    strchqtodt = dsobj.Tables("TBLCONTROL").Rows(0).Item("ToChqDt")
                    strBRSPrdID = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId")
                    strBRSAcctID = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctId")

                    Dim strVSBillDet As String()
                    strVSBillDet = objdal.FnBRS_sSelBillsView(strunqid, strReturn, strchqtodt, strBRSPrdID, strBRSAcctID)
                    ' "0" from the DAL means no data: P019 is appended and dsobj is returned with
                    ' status "1".
                    If strVSBillDet(0) = "0" Then
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        StrRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                        Return StrRet
                    End If

                    dsHis = objthedll.FnXMLToDS(strVSBillDet(1))

                    ' The first result table is copied into a new data set under the name ITEMDET.
                    ' Its XML goes into DataGrid1 only if it has rows.
                    dtHist = dsHis.Tables(0).Copy
                    ds.Tables.Add(dtHist)
                    ds.Tables(0).TableName = "ITEMDET"
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ds.GetXml
                        End If
                    End If

                    ' The DAL result must contain a table named Table1 with at least one row, or
                    ' this line throws. ToChequeNo then receives the grid's row count, so three
                    ' returned rows give 3.
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("TotalChequeAmount") = dsHis.Tables("Table1").Rows(0).Item("Amount")
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("ToChequeNo") = ds.Tables(0).Rows.Count

                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = -1
                    Return StrRet
                Case "H"
                    objbl.ScrXmlSchema = Me._ScrXmlSchema
                    ' History is read by primary key, and any first slot other than "1" counts as
                    ' found. The first table is renamed SAM_tPDC, and the request's TBLCONTROLDEF
                    ' is appended so the key travels back.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim strHistory, strID As String
                    Dim strHistTable() As String = objdal.FnGetHist(strunqid, strPKID)
                    If strHistTable(0) <> "1" Then
                        dsHis = objthedll.FnXMLToDS(strHistTable(1))
                        dsHis.Tables(0).TableName = "SAM_tPDC"
                        ' Copied because the request's table already belongs to dsobj.
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        StrRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                        Return StrRet
                    End If

                '*********fetch is called from draft
                Case "G"
                    Dim strResult As String()
                    Dim dsresult As DataSet
                    Dim strKey As String
                    dsresult = New DataSet
                    ' The draft is read by HDU_PK_ID and unwrapped like the unauthorised entry:
                    ' the first cell of its first table holds the saved screen XML. The key is
                    ' written back into the restored TBLCONTROLDEF, so mode GF in FnSetToDB, which
                    ' reads HDU_PK_ID, can address this draft.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strResult = objdraft.FnGetDraft(strunqid, strPKID) 'function to fetch from draft
                    dsdraft = objthedll.FnXMLToDS(strResult(1)) '  DS Object holds the draft xml
                    dsresult = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0).ToString)  'DS result holds the draft string
                    dsresult.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    StrRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, dsresult, StrErrMsg))
                    StrRet(0) = -1
            End Select
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Runs after every return inside the Try and closes the connection keyed by strunqid.
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
    ''' <summary>
    ''' Write-side entry point: parses the request, opens the connection and, per mode tag, runs
    ''' DAL, unauthorised-store or draft calls inside a read-uncommitted transaction. Branches that
    ''' do not return early fall to the end, where StrRet(1) is replaced by dsobj's XML plus
    ''' StrErrMsg while StrRet(0) keeps the branch's status. Finally rolls back any transaction
    ''' still open (TxnFlag True), then closes the connection.
    ''' </summary>
    Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrTemp, strdraftval, ChequeAllocAuth As String
            Dim LclErrList As New DataSet
            Dim Strunauth As String()
            Dim strauth, strlink, strkeyfld, strxml3 As String
            Dim LclRetVal As String
            Dim strbrid As String
            Dim dsresult As DataSet
            Dim StrResult As String()
            Dim RetVal As String = "-1"
            Dim inti As Integer
            Dim LclResult As String
            Dim datetimenow As String
            ' Default status; branches set it to "0" on failure or replace the whole array with a
            ' draft call's result.
            StrRet(0) = "-1"
            '*********sets the Xml String to Dataset
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ''Creates the Database Connection
            objDATxn.FuncCreateConnection(strunqid, strconn)

            strScrMVal = dsobj.Tables(strTblName).Rows(0).Item("BrID") + "|" + dsobj.Tables(strTblName).Rows(0).Item("Instrno") + "|" + dsobj.Tables(strTblName).Rows(0).Item("ProcessDt") + "|" + dsobj.Tables(strTblName).Rows(0).Item("CMPID")


            Select Case strmode
                ' Creates the record once FnChkApprv answers "0" for the menu. The screen without
                ' TBLCONTROLDEF and TBLOMTASK goes to FnInsertPDC as strxml2, inside a
                ' transaction. This branch always returns its own StrLclRet, whose slot 1 is
                ' rebuilt from dsobj just before returning, so the P020 text reaches the caller
                ' only inside that XML.
                Case "NC", "GC"

                    strkeyfld = "N"
                    strauth = "Y"

                    ds = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = Me._ScrXmlSchema
                    objbl.ScrXmlCaption = Me._ScrXmlCaption

                    '*****Xmlstring Screen
                    dsnew = ds.Copy
                    ' Removing the control tables leaves only the data tables for the DAL. Either
                    ' removal throws if that table is missing from the request.
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    ' ************begin Transaction Process
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TxnReadUncommitted)

                    TxnFlag = True


                    StrRet = objuna.FnChkApprv(strunqid, strMnuID) 'function to check approve
                    If StrRet(0) = "0" Then
                        dsnew = ds.Copy
                        dsnew.Tables.Remove("TBLCONTROLDEF")
                        dsnew.Tables.Remove("TBLOMTASK")
                        strxml = objthedll.FnDSToXML(dsnew)
                        ' strxml2 keeps DataGrid1, as every field, as escaped text; the DAL reads
                        ' that text as the grid.
                        Me.FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                        Me.FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                        strxml3 = objthedll.FnDSToXML(ds)

                        StrLclRet = objdal.FnInsertPDC(strunqid, strMnuID, strxml2, strDtTime, strUsrID, "Y", "N", 1, strmode, strLang, AllowOverride) 'Function call to insert a new screen

                        ' Commits only when the insert returns "-1". On any other result the
                        ' transaction stays open with TxnFlag True, and Finally rolls it back.
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"))
                            StrLclRet(1) = StrErrMsg
                        End If


                        If StrLclRet(0) <> "-1" Then
                            RetVal = "0"
                        End If

                    Else
                        ' FnChkApprv answered something other than "0": E001 is appended and
                        ' status "0" returned, and Finally rolls back the transaction opened
                        ' above.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"))
                        StrLclRet(0) = "0"
                    End If

                    StrLclRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    Return StrLclRet
                ' Updates the record. strxml2 is taken before the creation and approval columns
                ' are added to ds, so the DAL gets the screen without them, while strscreenxml is
                ' replaced by the stamped version. Any FnUpdPDC result other than "0" commits and
                ' appends P001.
                Case "MC"
                    Dim intChq As Integer = 0
                    Dim streventflag As String
                    streventflag = "Y"

                    Dim Strxmlstring As String

                    ds = objthedll.FnXMLToDS(strscreenxml)
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    ' FnAssignToDS adds each column unconditionally, so a request whose first
                    ' table already has one of these columns makes it throw.
                    Me.FnAssignToDS(ds, "CrtdDt", strDtTime)
                    Me.FnAssignToDS(ds, "CRTDBY", strUsrID)
                    Me.FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                    Me.FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                    Strxmlstring = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = Me._ScrXmlSchema
                    objbl.ScrXmlCaption = Me._ScrXmlCaption

                    strbrid = ds.Tables(0).Rows(0).Item("BrID")
                    strscreenxml = objthedll.FnDSToXML(ds)
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TxnReadUncommitted)
                    '''Assigns TxnFlag to True
                    TxnFlag = True


                    StrLclRet = objdal.FnUpdPDC(strMnuID, strunqid, strxml2, strDtTime, strUsrID, AllowOverride, streventflag, intChq, strmode, strLang)
                    ' On "0" the DAL's own message becomes StrErrMsg before V007 is appended. The
                    ' branch then returns the DAL array directly, with that raw message text in
                    ' slot 1.
                    If StrLclRet(0) = "0" Then
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrErrMsg = StrLclRet(1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        Return StrLclRet
                    End If

                    objDATxn.FuncCommitTransaction(strunqid)
                    TxnFlag = False
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"))
                    StrLclRet(1) = StrErrMsg
                ' Approves the pending record. The stamped screen goes through FnBrValidation
                ' before any transaction, and a "0" answer returns V007. Next, FnApprove must
                ' answer "1". A commit then needs "-1" from all of FnUpdate, FnUpdPDC and
                ' FnDeleteUnAuth.
                Case "A"
                    Dim dtxml(), strValid As String
                    Dim prcres As Integer
                    Dim ds1 As New DataSet
                    Dim dsmatrix As New DataSet
                    Dim strflag As String
                    strflag = "N"
                    Dim intChq As Integer = 1
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    Me.FnAssignToDS(ds, "CrtdDt", strDtTime)
                    Me.FnAssignToDS(ds, "CRTDBY", strUsrID)
                    Me.FnAssignToDS(ds, "LSTAPPRVDBY", strUsrID)
                    Me.FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                    strbrid = ds.Tables(0).Rows(0).Item("BrID")
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)

                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang)

                    If StrLclBR(0) = "0" Then
                        ' FnReadCaption needs ScrXmlCaption set by the caller. The two parameters
                        ' are joined with | and placed into the V007 resource text by
                        ' FnAssgnMsgParam.
                        strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1)
                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                        Return StrLclRet
                    End If
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TxnReadUncommitted)

                    '''Assigns TxnFlag to True
                    TxnFlag = True
                    StrResult = objuna.FnApprove(strunqid, strMnuID, strScrMVal, strbrid, strUsrID, strDtTime)
                    Dim msgcode As String
                    If StrResult(0) = "1" Then
                        objdal.ScrXmlSchema = Me._ScrXmlSchema
                        strxml3 = objthedll.FnDSToXML(ds)
                        ' FnUpdate receives the full stamped screen (strxml3), while FnUpdPDC
                        ' below receives strxml2, which lacks the control tables and the stamps.
                        StrLclRet = objdal.FnUpdate(strunqid, strbrid, strxml3, strLang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnUpdPDC(strMnuID, strunqid, strxml2, strDtTime, strUsrID, AllowOverride, strflag, intChq, strmode, strLang)
                            Strunauth = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, strbrid)
                            ' A commit needs both the record update and the removal of the
                            ' unauthorised entry; otherwise the transaction is rolled back and
                            ' StrRet(0) becomes "0".
                            If StrLclRet(0) = "-1" And Strunauth(0) = "-1" Then
                                Dim objbillsent As New BRS_DAL.DAL_BillsEnty
                                Dim objbillrecevied As New BRS_DAL.DAL_BillsEnty
                                Dim brid As String = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                                Dim reportdate As String = dsobj.Tables("TBLCONTROL").Rows(0).Item("ProcessDt")
                                objDATxn.FuncCommitTransaction(strunqid)
                                TxnFlag = False
                            Else
                                objDATxn.FuncRollbackTransaction(strunqid)
                                TxnFlag = False
                                StrRet(0) = "0"
                            End If
                            ' P003 on success, E014 otherwise; the chosen code is appended once,
                            ' after this block.
                            If StrLclRet(0) = "-1" And Strunauth(0) = "-1" Then

                                msgcode = "P003"
                            Else
                                msgcode = "E014"
                            End If
                        Else
                            ' Reached when FnUpdate did not return "-1". The transaction stays
                            ' open with TxnFlag True, and Finally rolls it back.
                            If StrResult(0) = "2" Then
                                msgcode = "P003"
                            ElseIf StrResult(0) = "3" Then
                                msgcode = "P009"
                            ElseIf StrResult(0) = "4" Then
                                msgcode = "P010"
                            ElseIf StrResult(0) = "5" Then
                                msgcode = "P007"
                            Else
                                msgcode = "E014"
                            End If
                            StrRet(0) = "0"
                        End If
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, msgcode, "PROCESS", objthedll.FNReadResource(msgcode, strLang, "MSG"))
                        ' This builds the response from the stamped ds, but the common code after
                        ' the Select replaces slot 1 with dsobj's XML.
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Else
                        ' FnApprove did not answer "1": E001 and status "0" are returned, and
                        ' Finally rolls back the open transaction.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", "en-US", "MSG"))

                        StrLclRet(0) = "0"
                        StrLclRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg))
                        Return StrLclRet
                    End If
                Case "NF"

                    ' Saves a new draft of the request screen under the key string and branch.
                    ' "-1" commits with P005; anything else rolls back with Err001.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TxnReadUncommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime) 'function to insert draft fetch
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        ' Slot 1 is set twice and the full XML value wins; the common code after
                        ' the Select then replaces it again with dsobj's XML.
                        StrRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg))
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "Err001", "validation", objthedll.FNReadResource("Err001", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg))
                    End If

                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False

                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False

                    End If
                Case "GF"
                    Dim strhistxml, streventflag As String
                    ds = New DataSet
                    ' Updates the draft addressed by HDU_PK_ID with the current screen XML. The
                    ' commit rule is the same as in NF, with E001 on failure.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TxnReadUncommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime) 'function to update from draft
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg))
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objthedll.FNReadResource("E001", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg))
                    End If

                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False

                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                Case "R"
                    ' Rejects the pending record. FnReject handles the unauthorised entry, then
                    ' FnUpdPDC runs with event flag "R" on the full screen XML. The commit or
                    ' rollback below depends on StrLclRet, which holds FnReject's result.
                    Dim streventflag As String
                    Dim iChq As Integer
                    streventflag = "R"
                    iChq = 1
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TxnReadUncommitted)
                    TxnFlag = True
                    'Unauth record
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    'update in main table
                    ds = objthedll.FnXMLToDS(strscreenxml)

                    strxml3 = objthedll.FnDSToXML(ds)
                    objdal.ScrXmlSchema = Me._ScrXmlSchema
                    objdal.FnUpdPDC(strMnuID, strunqid, strxml3, strDtTime, strUsrID, AllowOverride, streventflag, iChq, strmode, strLang)
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrLclRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                    Else
                        ' Failed reject: the work is rolled back and StrRet(0) becomes "0".
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If


            End Select

            ' Common tail: every branch that reaches here answers with dsobj's XML and StrErrMsg,
            ' whatever response the branch built.
            StrLclRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))


            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' A branch that returned early, or threw, with a transaction still open is rolled back
            ' here before the connection closes.
            If TxnFlag = True Then

                objDATxn.FuncRollbackTransaction(strunqid)

            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

    ''' <summary>
    ''' Delete entry point. With no declared return type it returns Object, a three-slot string
    ''' array with slots 0 and 1 set. Only mode D touches the database: it opens a connection and a
    ''' transaction, then calls FndeleteAst with the screen ID and key string. A result other than
    ''' "-1" leaves the transaction open, and Finally rolls it back.
    ''' </summary>
    Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try

            Dim blnAllowbackdated As Boolean
            Dim Assetcode, strDelXML As String
            Dim lclRet(2) As String

            blnAllowbackdated = False
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            ' AssetCode is read from the main table before the mode check, so a request without
            ' that column throws whatever its mode.
            Assetcode = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")

            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TxnReadUncommitted)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml)
                strDelXML = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = Me._ScrXmlSchema
                Dim streventflag As String = "Y"
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, streventflag, blnAllowbackdated)
                If StrLclRet(0) = "-1" Then
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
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

            ' As in FnSetToDB, slot 1 is rebuilt from dsobj and the accumulated StrErrMsg whatever
            ' path was taken.
            StrLclRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))

            lclRet(1) = StrLclRet(1)
            lclRet(0) = StrLclRet(0)
            FnDeleteFrmDB = lclRet

        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then

                objDATxn.FuncRollbackTransaction(strunqid)

            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column to the first table and sets it on the first row. Columns.Add throws if
    ''' the name already exists, and the row lookup throws on an empty table; FnAssignToDS1 checks
    ''' for the column first. With no return type, the result is Nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Like FnAssignToDS, but targets row RowID and adds the column only when no column with
    ''' exactly this name exists, so calls for different rows reuse one column. For RowID 2 the
    ''' table needs at least three rows.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Int32)
        Dim colmatch As Boolean = False
        Dim objcol As New DataColumn
        Dim i As Integer
        Try
            For i = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                    colmatch = True
                    Exit For
                End If
            Next
            If colmatch = False Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Screen schema passed to FuncGetXMLString during parsing and copied into objbl and objdal;
    ''' callers must set it before using the entry points.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return Me._ScrXmlSchema
        End Get
        Set(ByVal value As String)
            Me._ScrXmlSchema = value
        End Set
    End Property

    Public Property ParentScrId() As String
        Get
            Return Me._ParentScrId
        End Get
        Set(ByVal value As String)
            Me._ParentScrId = value
        End Set
    End Property
    Private _ParentScrId As String
    Public Property ParentMnuId() As String
        Get
            Return Me._ParentMnuId
        End Get
        Set(ByVal value As String)
            Me._ParentMnuId = value
        End Set
    End Property
    Private _ParentMnuId As String
    Public Property ParentXML() As String
        Get
            Return Me._ParentXML
        End Get
        Set(ByVal value As String)
            Me._ParentXML = value
        End Set
    End Property
    Private _ParentXML As String
    ''' <summary>
    ''' Shared first step of the three entry points. It parses the request into DS and colnEntVar
    ''' against _ScrXmlSchema and reads event fields from a second parse into EvDS. From these it
    ''' derives into fields the table name, connection key and string, key string, branch, screen
    ''' XML and primary key. Every caller passes dsobj as DS by reference, so the dsobj reads below
    ''' see the data set just loaded.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim EvDS As DataSet
            EvDS = New DataSet

            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, EvDS, DS, StrErrMsg)

            strScrID = EvDS.Tables(0).Rows(0).Item("evScrId")
            strUsrID = EvDS.Tables(0).Rows(0).Item("evUsrId")
            strmode = EvDS.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = EvDS.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = EvDS.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = EvDS.Tables(0).Rows(0).Item("evDateTime")
            strLang = EvDS.Tables(0).Rows(0).Item("evUsrBrwLang")

            ' The first table of the request is treated as the main table; BrID and the key string
            ' come from it.
            strTblName = DS.Tables(0).TableName
            ' For user "U1", screen "S5" and event time "T", the key is "U1S5T".
            strunqid = strUsrID + strScrID + strDtTime
            strconn = objconfig.GetCnStr
            strScrMVal = dsobj.Tables(strTblName).Rows(0).Item("BrID") + "|" + dsobj.Tables(strTblName).Rows(0).Item("Instrno") + "|" + dsobj.Tables(strTblName).Rows(0).Item("ProcessDt") + "|" + dsobj.Tables(strTblName).Rows(0).Item("CMPID")

            strBrID = DS.Tables(strTblName).Rows(0).Item("BrID")
            ' The request screen as parsed; fetch and save branches reparse this string rather
            ' than reuse dsobj.
            strscreenxml = objthedll.FnDSToXML(DS)
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            stropbrid = EvDS.Tables(0).Rows(0).Item("evBrId")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Asks objSeqGen for the next value for a purpose and branch, parses the returned XML and
    ''' gives back the Value column of its first row. If the result has no table or no row, the
    ''' function ends without a Return and yields Nothing. The strunqid parameter shadows the field,
    ''' so the caller chooses the connection key.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim strErr As String
            Dim SeqDs As New DataSet
            Dim strRet As New DataSet

            With objSeqGen
                SeqDs = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID))

                If SeqDs.Tables.Count > 0 Then
                    If SeqDs.Tables(0).Rows.Count > 0 Then
                        Dim codeGen As String
                        codeGen = SeqDs.Tables(0).Rows(0).Item("Value")
                        Return codeGen
                    End If
                End If
            End With
        Catch ex As Exception
            Throw

        End Try

    End Function
    ''' <summary>
    ''' Returns list items for a purpose as XML through ObjWELNONO, after FuncInitComp. It uses the
    ''' field strunqid, which holds whatever the last FnAssgnEvToStr on this instance set, and it
    ''' overwrites the shared ds.
    ''' </summary>
    Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            ds = New DataSet
            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Offers strCurVal to the sequence generator. If the answer's Changed column is anything but
    ''' "0", the generator's Value is used; otherwise the offered value is kept. For current "105",
    ''' Changed "1" and Value "106", it returns "106".
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim SeqGenDs As New DataSet
            Dim SeqDs As New DataSet
            Dim strValue As String

            With objSeqGen
                SeqDs = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))

                If SeqDs.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strValue = SeqDs.Tables(0).Rows(0).Item("Value")
                Else
                    strValue = strCurVal
                End If
                Return strValue
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Prepares a blank screen: parses the request under the data set name DETAIL, sets TBLCONTROL
    ''' ProcessDt to the evBusnsDt entity value, and returns status "-1". It does not call
    ''' FnAssgnEvToStr, so no connection is opened and the mode and key fields keep their earlier
    ''' values.
    ''' </summary>
    Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim objds As New DataSet
            Dim strret(2) As String
            objds.DataSetName = "DETAIL"
            Dim strLnkID As String

            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, objds, StrErrMsg, _ScrXmlSchema)

            objds.Tables("TBLCONTROL").Rows(0).Item("ProcessDt") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")

            strret(0) = -1
            strret(1) = objxmlmsg.FuncSetXMLString(colnEntVar, objds, StrErrMsg)
            Return strret
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds one row, taken from the first row of BRS_tinstracctlink, to the grid held in DataGrid1
    ''' and returns the updated screen. An empty grid cell starts a fresh ITEMDET table with five
    ''' string columns; otherwise the stored grid XML is reparsed, so a two-row grid comes back with
    ''' three. The result goes into the shared StrRet field.
    ''' </summary>
    Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim dr, dr1 As DataRow
            Dim ds1 As DataSet
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, Me._ScrXmlSchema)

            ds1 = New DataSet
            Dim str As String
            ' The lowercase name datagrid1 still finds the DataGrid1 column used elsewhere,
            ' because DataColumnCollection falls back to a case-insensitive match.
            If ds.Tables("TBLCONTROL").Rows(0).Item("datagrid1") = "" Then
                ds1.Tables.Add("ITEMDET")
                With ds1.Tables("ITEMDET").Columns
                    .Add("CMPID", System.Type.GetType("System.String"))
                    .Add("AcctID", System.Type.GetType("System.String"))
                    .Add("AcctName", System.Type.GetType("System.String"))
                    .Add("PRDID", System.Type.GetType("System.String"))
                    .Add("CMPNAME", System.Type.GetType("System.String"))
                End With
            Else
                ds1 = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item("datagrid1").ToString)
            End If

            dr = ds1.Tables("ITEMDET").NewRow
            ' Column mapping: CMPID from BRID_BRS_tInstrAcctLink, AcctName from DAcctID and
            ' CMPNAME from DCMPID1; AcctID and PRDID are copied by name.
            dr.Item("CMPID") = ds.Tables("BRS_tinstracctlink").Rows(0).Item("BRID_BRS_tInstrAcctLink")
            dr.Item("AcctID") = ds.Tables("BRS_tinstracctlink").Rows(0).Item("AcctID")
            dr.Item("AcctName") = ds.Tables("BRS_tinstracctlink").Rows(0).Item("DAcctID")
            dr.Item("PRDID") = ds.Tables("BRS_tinstracctlink").Rows(0).Item("PRDID")
            dr.Item("CMPNAME") = ds.Tables("BRS_tinstracctlink").Rows(0).Item("DCMPID1")
            ds1.Tables("ITEMDET").Rows.Add(dr)
            ' GetXml writes the grid with the default element mapping, and FnXMLToDS reads it back
            ' on the next call.
            ds.Tables(0).Rows(0).Item("datagrid1") = ds1.GetXml
            StrRet(0) = "-1"
            StrRet(1) = (objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg))
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Caption XML that FnReadCaption uses for the approval message parameters; it is also copied
    ''' into objbl. Set it along with ScrXmlSchema before calling the entry points.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return Me._ScrXmlCaption
        End Get
        Set(ByVal value As String)
            Me._ScrXmlCaption = value
        End Set
    End Property

End Class
