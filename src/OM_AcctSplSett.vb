' Serves one screen that maintains a record keyed by branch, product and account, whose detail
' grid (with a WaiverAmt column) travels as an XML string inside one TBLCONTROL cell. FnFetchFrmDB
' loads the record for display from the live tables, the pending unauthorized store, history or
' drafts. FnSetToDB saves, approves, rejects or drafts it inside one read-committed transaction,
' and FnDeleteFrmDB removes it. Each of these three calls FnAssgnEvToStr first; it parses the
' request and fills the shared instance fields (operation tag, key string, connection key, table
' name, dsobj, StringXml) that every later step reads. Results come back as a string array whose
' element 0 is "-1" for success and "0" or a code from a called layer otherwise, and whose element
' 1 is the response XML built from the entity variables, a dataset and StrErrMsg.
Imports System.Resources
Imports System.Data

Imports TTDataAccess.FRW.TTDataAccess
Imports System.Xml.Schema
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTDT
Imports WELNONOFRW.FRW.TTXMLMessage

''' <summary>
''' Nearly all request state lives in instance fields that the entry points overwrite, so one
''' instance handles one request at a time; values left by an earlier call stay in the fields until
''' something overwrites them.
''' </summary>
Public Class OM_AcctSplSett
    ''' <summary>
    ''' In FnSetToDB this is the request dataset serialized after the key columns are stamped but
    ''' before the grid is rewritten, and it is the XML written to the unauthorized store; in
    ''' FnDeleteFrmDB it is the payload that is validated and deleted.
    ''' </summary>
    Dim strXML As String
    Dim strMode As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    Dim strLogDate As String
    Dim strunqdt As String
    Dim strKeyID As String
    ''' <summary>
    ''' Serialized request dataset, set by FnAssgnEvToStr after DBrID and DPrdId are dropped;
    ''' FnSetToDB rebuilds it with the rewritten grid, and the draft operations store it as it
    ''' stands.
    ''' </summary>
    Dim StringXml As String
    Dim strKyFlds As String
    ''' <summary>
    ''' Key string "BrID|PrdID|AcctID" from the first row of the request's first table, e.g.
    ''' "B1|P1|A1"; it locates the pending unauthorized entry for the record.
    ''' </summary>
    Dim strScrMVal As String
    Dim strTblName As String
    Dim strConn As String
    ''' <summary>
    ''' User ID, menu ID and request timestamp with spaces removed, e.g. "U1" + "M9" + "T1" gives
    ''' "U1M9T1"; it names the connection and transaction that DAComCon holds for the call.
    ''' </summary>
    Dim strUnqID As String
    Dim strpkid As String
    Dim intretval As Integer
    Dim colParam As Collection 
    ''' <summary>
    ''' One Collection per entity variable, each keyed by "NAME" and "INNERTEXT"; FuncGetXMLString
    ''' fills it and FuncSetXMLString writes it back into every response.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Request dataset parsed against _ScrXmlSchema; FnSetToDB and FnDeleteFrmDB build their final
    ''' response from it.
    ''' </summary>
    Dim dsobj As New DataSet
    Dim retval() As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    ''' <summary>
    ''' Result array returned by the public methods: index 0 is the status ("-1" success, "0"
    ''' failure), index 1 the response XML. Some branches replace it with the array returned by a
    ''' called layer.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrLclRet(2) As String
    ''' <summary>
    ''' True from BeginTransaction until a branch commits or rolls back; a Finally block that still
    ''' sees True rolls back, which covers exceptions and any branch that ends without deciding.
    ''' </summary>
    Dim TxnFlag As Boolean = False
    ''' <summary>
    ''' Messages accumulate here through FuncAppendMessage or are replaced by an error text from a
    ''' called layer; no method in this class resets it to this initial value, so text from an
    ''' earlier call on the same instance can carry over.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Set through the ScrXmlSchema and ScrXmlCaption properties; copied onto objBL and objDAL
    ''' before validation or data calls, and the schema is passed to FuncGetXMLString when a request
    ''' is parsed.
    ''' </summary>
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''' <summary>
    ''' When non-empty, a save that needs approval also queues an entry for this parent menu, built
    ''' from _ParentXML, if the parent has none pending.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String

    Dim objBL As New BL_Loans.BL_AcctSplSett
    Dim objDAL As New DAL_Loans.DAL_AcctSplSet
    Dim objthedll As New StrManip
    ''' <summary>
    ''' Opens, commits, rolls back and closes the connection and transaction named by strUnqID.
    ''' </summary>
    Dim objDATxn As New DAComCon
    Dim objDraft As New DAL_Draft
    ''' <summary>
    ''' Converts between request XML, the entity-variable collections and datasets, and appends
    ''' coded messages to StrErrMsg.
    ''' </summary>
    Dim objXMLMsg As New clsXMLMessage
    Dim objDALBS As New DAL_WELNONO.clsWELNONO
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objBSGen As New WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New CBS_Config
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO

    Dim objtll As New StrManip
    ''' <summary>
    ''' HDU_PK_ID from TBLCONTROLDEF, read only by the history branch of FnFetchFrmDB.
    ''' </summary>
    Dim strlnkid As String
    Dim ds As New DataSet
    Dim dsun As New DataSet
    Dim str As String
    Dim str1() As String
    Dim dsmod As New DataSet
    Dim dt As New DataTable
    Dim strauth() As String
    Dim dstest As New DataSet
    Dim retstr As String
    Dim dssel As New DataSet
    Dim strsel() As String
    Dim strdrft() As String
    Dim dsdrft As New DataSet
    Dim strhis() As String
    Dim dshis As New DataSet
    Dim dsTmp As New DataSet
    Dim strretval As String
    Dim resbol() As String
    ''' <summary>
    ''' Passed to FnUPDAcctSplDetl together with sedit: (N, 1) for a direct or approved write, (Y,
    ''' 0) for a write that is also queued for approval, (R, 0) for a reject.
    ''' </summary>
    Dim inthist As Integer
    Dim sedit As String
    Dim strsdxml As String
    Dim strchkapp() As String
    Dim dsgrd As New DataSet
    Dim i As Integer
    Dim dsOM As New DataSet
    Dim ds1 As New DataSet
    Dim strtest() As String
    Dim dsapp As New DataSet
    Dim msgid As String
    Dim intcnt As Integer
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim strlang As String
    Dim StrOprBrID As String
    Dim strDispFlds As String

    ''' <summary>
    ''' Loads the record named by the request for display, choosing the source from the operation
    ''' tag: N/M validate and then read pending or live data, U reads the pending entry by primary
    ''' key, V reads live data for viewing, H reads history, G reads a draft. The paths attach
    ''' copies of request tables and, where the lookup succeeds, branch, product and account
    ''' descriptions as DBrID, DPrdID and DAcctID. No transaction is opened.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim SBrID As String
        Dim SPrdID As String
        Dim SAcctID As String
        Dim StrDescRet(2) As String
        Dim dsDESC As New DataSet

        Try
            ' Must run first: it fills dsobj, strTblName, strOPRTN, strUnqID, strConn, StringXml
            ' and strScrMVal, which every line below reads.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            strlnkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            SBrID = dsobj.Tables(strTblName).Rows(0).Item("BrID")
            SPrdID = dsobj.Tables(strTblName).Rows(0).Item("PrdID")
            SAcctID = dsobj.Tables(strTblName).Rows(0).Item("AcctID")

            ' The connection is named by strUnqID; the Finally block closes it even after the
            ' early Return statements below.
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN
                Case "N", "M"
                    ' ds starts from StringXml, the request without DBrID and DPrdId, and is what
                    ' gets echoed back in the "6" case.
                    ds = objthedll.FnXMLToDS(StringXml)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    ' Any code other than "-1" is a validation failure: the validator's array is
                    ' returned with its message put into the response XML, and nothing is read.
                    StrLclRet = objBL.FnRecValdtn(XMLStr)
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' Only on "-1" is dsDESC filled, and its first table is renamed to strTblName
                    ' so the strTblName lookups below find it; otherwise dsDESC has no tables and
                    ' the description blocks in this branch are skipped.
                    StrDescRet = objDAL.FnGetDescFld(strUnqID, SBrID, SPrdID, SAcctID)
                    If StrDescRet(0) = "-1" Then
                        dsDESC = objthedll.FnXMLToDS(StrDescRet(1))
                        dsDESC.Tables(0).TableName = strTblName
                    End If

                    ' "6" leads to message P010 with the request echoed, "0" means nothing is
                    ' pending so the live tables are read, and any other code means StrRet(1)
                    ' wraps the pending XML.
                    StrRet = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                    If StrRet(0) = "6" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", strlang, "MSG"))

                        If dsDESC.Tables.Count > 0 Then
                            If dsDESC.Tables(0).Rows.Count > 0 Then
                                ' FnAssgnEvToStr drops DBrID and DPrdId but not DAcctID, so a
                                ' column can already be present; Contains avoids a
                                ' duplicate-column exception from Columns.Add.
                                If Not ds.Tables(strTblName).Columns.Contains("DBrID") Then ds.Tables(strTblName).Columns.Add("DBrID")
                                If Not ds.Tables(strTblName).Columns.Contains("DPrdID") Then ds.Tables(strTblName).Columns.Add("DPrdID")
                                If Not ds.Tables(strTblName).Columns.Contains("DAcctID") Then ds.Tables(strTblName).Columns.Add("DAcctID")
                                ds.Tables(strTblName).Rows(0).Item("DBrID") = dsDESC.Tables(strTblName).Rows(0).Item("BrName")
                                ds.Tables(strTblName).Rows(0).Item("DPrdID") = dsDESC.Tables(strTblName).Rows(0).Item("PrdDesc")
                                ds.Tables(strTblName).Rows(0).Item("DAcctID") = dsDESC.Tables(strTblName).Rows(0).Item("AccountName")
                            End If
                        End If
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    ElseIf StrRet(0) <> "0" Then
                        ' The store returns a wrapper whose first cell of its first row holds the
                        ' saved screen XML, so the XML is parsed twice.
                        dsun = objthedll.FnXMLToDS(StrRet(1))
                        ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0))
                        ' If the saved snapshot has no rows, nothing here runs and the method
                        ' falls through to the final Return with StrRet(1) still holding the
                        ' wrapper XML.
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' This path passes the flag pair "N","N" for a pending record, while
                            ' the live, view and history paths pass "Y","N".
                            objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "N", "N")
                            
                            If dsDESC.Tables.Count > 0 Then
                                If dsDESC.Tables(0).Rows.Count > 0 Then
                                    ' Columns.Add is skipped for any of these columns the stored
                                    ' XML already has.
                                    If Not ds.Tables(strTblName).Columns.Contains("DBrID") Then ds.Tables(strTblName).Columns.Add("DBrID")
                                    If Not ds.Tables(strTblName).Columns.Contains("DPrdID") Then ds.Tables(strTblName).Columns.Add("DPrdID")
                                    If Not ds.Tables(strTblName).Columns.Contains("DAcctID") Then ds.Tables(strTblName).Columns.Add("DAcctID")
                                    ds.Tables(strTblName).Rows(0).Item("DBrID") = dsDESC.Tables(strTblName).Rows(0).Item("BrName")
                                    ds.Tables(strTblName).Rows(0).Item("DPrdID") = dsDESC.Tables(strTblName).Rows(0).Item("PrdDesc")
                                    ds.Tables(strTblName).Rows(0).Item("DAcctID") = dsDESC.Tables(strTblName).Rows(0).Item("AccountName")
                                End If
                            End If
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                            Return StrRet
                        End If
                    Else
                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        objDAL.ScrXmlCaption = _ScrXmlCaption
                        ' Nothing is pending, so the live record is read; "-1" is success with the
                        ' record XML in element 1.
                        str1 = objDAL.Fngetdata(strScrID, strUnqID, SBrID, SPrdID, SAcctID, strlang)
                        If str1(0) = "-1" Then
                            dsmod = objthedll.FnXMLToDS(str1(1))
                            ' OprBrID is added and set to the operator branch only when absent; an
                            ' existing column keeps its stored value.
                            If Not dsmod.Tables("TBLCONTROL").Columns.Contains("OprBrID") Then
                                dsmod.Tables("TBLCONTROL").Columns.Add("OprBrID")
                                dsmod.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrID
                            End If

                            ' Copy is needed because a DataTable can belong to only one DataSet;
                            ' adding dsobj's own table would throw.
                            dt = dsobj.Tables("TBLCONTROLDEF").Copy
                            dsmod.Tables.Add(dt)

                            dt = New DataTable
                            dt = dsobj.Tables("TBLOMTASK").Copy
                            dsmod.Tables.Add(dt)

                            ' Writes the add-to-grid button's flags into the last TBLOMTASK row,
                            ' which was copied in just above.
                            Call FnTaskGroup(dsmod, "btnAddToGRDGrdAcctSplDetl", "y", "n", "n", "y", "n")
                            
                            objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y", "N")
                            
                            If dsDESC.Tables.Count > 0 Then
                                If dsDESC.Tables(0).Rows.Count > 0 Then
                                    ' These adds have no Contains check, so they rely on the
                                    ' Fngetdata result carrying none of the three description
                                    ' columns.
                                    dsmod.Tables(strTblName).Columns.Add("DBrID")
                                    dsmod.Tables(strTblName).Columns.Add("DPrdID")
                                    dsmod.Tables(strTblName).Columns.Add("DAcctID")
                                    dsmod.Tables(strTblName).Rows(0).Item("DBrID") = dsDESC.Tables(strTblName).Rows(0).Item("BrName")
                                    dsmod.Tables(strTblName).Rows(0).Item("DPrdID") = dsDESC.Tables(strTblName).Rows(0).Item("PrdDesc")
                                    dsmod.Tables(strTblName).Rows(0).Item("DAcctID") = dsDESC.Tables(strTblName).Rows(0).Item("AccountName")
                                End If
                            End If                                                                                    
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsmod, StrErrMsg)
                            StrRet(0) = "-1"
                            Return StrRet
                        Else
                            ' The live read failed: its message replaces StrErrMsg and the request
                            ' is echoed back with status "0".
                            StrErrMsg = str1(1)
                            Call FnTaskGroup(dsobj, "btnAddToGRDGrdAcctSplDetl", "y", "n", "n", "y", "n")                                
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = "0"

                        End If
                    End If
                ' The pending entry is read by the primary key in TBLCONTROLDEF; dsobj is replaced
                ' by the store's wrapper and the saved snapshot is parsed into dstest. The status
                ' from FnGETUnAuth is not inspected.
                Case "U"
                    strpkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    strauth = objuna.FnGETUnAuth(strUnqID, strpkid)
                    dsobj = objthedll.FnXMLToDS(strauth(1))
                    dstest = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0))
                    ' The saved snapshot must contain a TBLOMTASK table with at least one row for
                    ' FnTaskGroup to write into.
                    Call FnTaskGroup(dstest, "btnAddToGRDGrdAcctSplDetl", "y", "n", "n", "y", "n")
                    objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "N", "N")
                    retstr = objXMLMsg.FuncSetXMLString(ColnEntVar, dstest, StrErrMsg)

                    StrRet(0) = "-1"
                    StrRet(1) = retstr
                ' The request is validated first, then the live record is read for viewing.
                Case "V"

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    ' The validator receives the entity variables combined with dsobj.
                    StrLclRet = objBL.FnRecValdtn(objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    objDAL.ScrXmlSchema = _ScrXmlSchema
                    objDAL.ScrXmlCaption = _ScrXmlCaption

                    strsel = objDAL.Fnviewdata(strScrID, strUnqID, SBrID, SPrdID, SAcctID)
                    If strsel(0) = "-1" Then
                        ' The same table copies as the N/M path are attached before the task row
                        ' is written.
                        dssel = objthedll.FnXMLToDS(strsel(1))
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dssel.Tables.Add(dt)
                        dt = New DataTable
                        dt = dsobj.Tables("TBLOMTASK").Copy()
                        dssel.Tables.Add(dt)
                        Call FnTaskGroup(dssel, "btnAddToGRDGrdAcctSplDetl", "y", "n", "n", "y", "n")
                    
                        objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y", "N")
                        StrDescRet = objDAL.FnGetDescFld(strUnqID, SBrID, SPrdID, SAcctID)
                        If StrDescRet(0) = "-1" Then
                            dsDESC = objthedll.FnXMLToDS(StrDescRet(1))
                            dsDESC.Tables(0).TableName = strTblName
                            ' The strTblName adds here have no Contains check, so the view result
                            ' must not already carry these columns.
                            dssel.Tables(strTblName).Columns.Add("DBrID")
                            dssel.Tables(strTblName).Columns.Add("DPrdID")
                            dssel.Tables(strTblName).Columns.Add("DAcctID")
                            dssel.Tables(strTblName).Rows(0).Item("DBrID") = dsDESC.Tables(strTblName).Rows(0).Item("BrName")
                            dssel.Tables(strTblName).Rows(0).Item("DPrdID") = dsDESC.Tables(strTblName).Rows(0).Item("PrdDesc")
                            dssel.Tables(strTblName).Rows(0).Item("DAcctID") = dsDESC.Tables(strTblName).Rows(0).Item("AccountName")
                            
                        End If

                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssel, StrErrMsg)
                        ' Integer -1 is converted to the string "-1" on assignment, the same
                        ' success code used elsewhere.
                        StrRet(0) = -1

                        Return StrRet
                    Else
                        StrErrMsg = strsel(1)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "0"
                        Return StrRet
                    End If

                ' History is read by strlnkid; only TBLCONTROLDEF is appended and FnTaskGroup is
                ' not called, so this branch adds no TBLOMTASK table. The FnGetHist status is not
                ' inspected before the result is parsed.
                Case "H"
                    strhis = objDAL.FnGetHist(strUnqID, strlnkid)
                    dshis = objthedll.FnXMLToDS(strhis(1))
                    dt = dsobj.Tables("TBLCONTROLDEF").Copy
                    dshis.Tables.Add(dt)
                    objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y", "N")
                    StrDescRet = objDAL.FnGetDescFld(strUnqID, SBrID, SPrdID, SAcctID)
                    If StrDescRet(0) = "-1" Then
                        dsDESC = objthedll.FnXMLToDS(StrDescRet(1))
                        dsDESC.Tables(0).TableName = strTblName
                        ' The history XML must contain a table named strTblName with at least one
                        ' row, or these lines throw.
                        dshis.Tables(strTblName).Columns.Add("DBrID")
                        dshis.Tables(strTblName).Columns.Add("DPrdID")
                        dshis.Tables(strTblName).Columns.Add("DAcctID")
                        dshis.Tables(strTblName).Rows(0).Item("DBrID") = dsDESC.Tables(strTblName).Rows(0).Item("BrName")
                        dshis.Tables(strTblName).Rows(0).Item("DPrdID") = dsDESC.Tables(strTblName).Rows(0).Item("PrdDesc")
                        dshis.Tables(strTblName).Rows(0).Item("DAcctID") = dsDESC.Tables(strTblName).Rows(0).Item("AccountName")
                    End If


                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dshis, StrErrMsg)
                    StrRet(0) = -1

                    Return StrRet

                ' A saved draft is loaded by primary key; like the U path it parses a wrapper
                ' whose first cell holds the screen XML.
                Case "G"
                    strpkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strdrft = objDraft.FnGetDraft(strUnqID, strpkid)
                    ds = objthedll.FnXMLToDS(strdrft(1))
                    dsdrft = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0))
                    ' The current HDU_PK_ID is written back into the draft, so the next request
                    ' built from it carries the key that the GF save in FnSetToDB reads into
                    ' strpkid.
                    dsdrft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strpkid
                    Call FnTaskGroup(dsdrft, "btnAddToGRDGrdAcctSplDetl", "y", "n", "n", "y", "n")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdrft, StrErrMsg)
                    StrRet(0) = -1
            End Select

            ' Reached by G, U, the no-row case above and any unlisted tag; for an unlisted tag
            ' StrRet holds whatever an earlier call on this instance left in it.
            Return StrRet

        Catch ex As Exception
            ' Rethrows with the original stack; the Finally block still closes the connection.
            Throw


        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Writes the screen inside one read-committed transaction, branching on the operation tag:
    ''' NC/MC save (directly, or through the approval queue when approval is required), A approves
    ''' the pending entry, NF/GF insert or update a draft, R rejects. Commit happens only on a fully
    ''' successful path; otherwise the branch or the Finally block rolls back. For every tag the
    ''' response is rebuilt at the end from dsobj and StrErrMsg.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim dsapp As DataSet

        Try
            ' strretval stays "-1" until a step of NC/MC or R fails and sets it to "0".
            strretval = "-1"
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)

            objDATxn.FuncCreateConnection(strUnqID, strConn)
            objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            TxnFlag = True

            Select Case strOPRTN
                Case "NC", "MC"

                    ' The request must not already carry these three columns in LON_tLnAcctBaln,
                    ' since Columns.Add throws on a duplicate name. Each row then gets the key of
                    ' LON_tInstEnt's first row, e.g. two balance rows both receive B1, P1 and A1.
                    dsobj.Tables("LON_tLnAcctBaln").Columns.Add("BrID")
                    dsobj.Tables("LON_tLnAcctBaln").Columns.Add("PrdID")
                    dsobj.Tables("LON_tLnAcctBaln").Columns.Add("AcctID")
                    For i = 0 To dsobj.Tables("LON_tLnAcctBaln").Rows.Count - 1
                        dsobj.Tables("LON_tLnAcctBaln").Rows(i).Item("BrID") = dsobj.Tables("LON_tInstEnt").Rows(0).Item("BrID") 
                        dsobj.Tables("LON_tLnAcctBaln").Rows(i).Item("PrdID") = dsobj.Tables("LON_tInstEnt").Rows(0).Item("PrdID") 
                        dsobj.Tables("LON_tLnAcctBaln").Rows(i).Item("AcctID") = dsobj.Tables("LON_tInstEnt").Rows(0).Item("AcctID") 
                    Next

                    ' This snapshot, taken before the grid rewrite below, is what FnInsertUnAuth
                    ' and FnUpdateUnAuth store; the approve branch later repeats the grid rewrite
                    ' on it.
                    strXML = objthedll.FnDSToXML(dsobj)

                    ' The grid XML from the TBLCONTROL cell is passed through FnXMLInEltFrmt and
                    ' reparsed so its fields can be set row by row.
                    str = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdAcctSplDetl_GrdXml")

                    dsgrd = objthedll.FnXMLToDS(str)
                    str = objthedll.FnXMLInEltFrmt(dsgrd)
                    dsgrd = objthedll.FnXMLToDS(str)
                    dsgrd.Tables(0).Columns.Add("BrID")
                    dsgrd.Tables(0).Columns.Add("PrdID")
                    dsgrd.Tables(0).Columns.Add("AcctID")


                    ' Each grid row receives the screen key, a WaiverAmt converted with CDbl, and
                    ' GrdRecStatus "U".
                    For i = 0 To dsgrd.Tables(0).Rows.Count - 1

                        dsgrd.Tables(0).Rows(i).Item("BrID") = dsobj.Tables("LON_tInstEnt").Rows(0).Item("BrID")
                        dsgrd.Tables(0).Rows(i).Item("PrdID") = dsobj.Tables("LON_tInstEnt").Rows(0).Item("PrdID") 
                        dsgrd.Tables(0).Rows(i).Item("AcctID") = dsobj.Tables("LON_tInstEnt").Rows(0).Item("AcctID") 
                        ' CDbl throws InvalidCastException on an empty, DBNull or non-numeric
                        ' amount; the exception propagates and the Finally block rolls back.
                        dsgrd.Tables(0).Rows(i).Item("WaiverAmt") = CDbl(dsgrd.Tables(0).Rows(i).Item("WaiverAmt"))

                        dsgrd.Tables(0).Rows(i).Item("GrdRecStatus") = "U"
                    Next
                    ' Renamed ITEMDET before conversion back with FnXMLInAttrFrmt and storage in
                    ' the same TBLCONTROL cell.
                    dsgrd.Tables(0).TableName = "ITEMDET"
                    str = objthedll.FnXMLInAttrFrmt(dsgrd)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdAcctSplDetl_GrdXml") = str
                    ' StringXml now holds the rewritten grid; strsdxml adds the entity variables
                    ' for validation.
                    StringXml = objthedll.FnDSToXML(dsobj)
                    ds = objthedll.FnXMLToDS(StringXml)
                    strsdxml = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    resbol = objBL.FnRecValdtn(strsdxml)
                    ' Only a "-1" from validation leads to any write; on failure the validator's
                    ' code becomes StrRet(0), TxnFlag stays True, and the Finally block rolls
                    ' back.
                    If resbol(0) = "-1" Then

                        ' Reassigning strConn does not affect the connection already open under
                        ' strUnqID.
                        strConn = objBConfg.GetCnStr
                        ds = objthedll.FnXMLToDS(StringXml)
                        ' TBLCONTROLDEF is dropped from the XML given to the data layer, while
                        ' strXML, stored for approval, keeps it.
                        ds.Tables.Remove("TBLCONTROLDEF")
                        StringXml = objthedll.FnDSToXML(ds)

                        dsapp = New DataSet
                        ' A "0" from FnChkApprv leads to an immediate write, stamped as approved
                        ' and modified by AUTO at strLogDt.
                        strchkapp = objuna.FnChkApprv(strUnqID, strMnuID)
                        If strchkapp(0) = "0" Then
                            sedit = "N"
                            inthist = 1
                            dsapp = objthedll.FnXMLToDS(StringXml)
                            ' FnAssignToDS adds each stamp as a new string column on the first
                            ' table only, so these four names must not already exist there.
                            Call FnAssignToDS(dsapp, "LSTAPPRVDDT", strLogDt)
                            Call FnAssignToDS(dsapp, "LSTAPPRVDBY", "AUTO")
                            Call FnAssignToDS(dsapp, "LSTMODBY", "AUTO")
                            Call FnAssignToDS(dsapp, "LSTMODDT", strLogDt)
                            StringXml = objthedll.FnDSToXML(dsapp)
                            StrLclRet = objDAL.FnUPDAcctSplDetl(strScrID, strUnqID, StringXml, strLogDt, strUsrID, AllowOverride, sedit, inthist, strMnuID, strOPRTN, strlang)
                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                            Else
                                ' Within this Case only "NC" takes P020; "MC" gets P001.
                                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strlang, "MSG"))
                                Else
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang, "MSG"))
                                End If
                            End If
                        Else
                            ' Otherwise the save goes through the approval queue: "0" from
                            ' FnFetchFrmUnAuth means nothing is pending for this key, so the
                            ' record is written with sedit "Y" and then queued; any other code
                            ' means a pending entry exists and only its XML is replaced.
                            retval = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                            If retval(0) = "0" Then
                                sedit = "Y"
                                inthist = 0
                                StrLclRet = objDAL.FnUPDAcctSplDetl(strScrID, strUnqID, StringXml, strLogDt, strUsrID, AllowOverride, sedit, inthist, strMnuID, strOPRTN, strlang)
                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                Else
                                    ' With a parent menu set, a parent entry built from _ParentXML
                                    ' is queued first when the parent has none pending; a failed
                                    ' parent insert fails the save, while an existing parent entry
                                    ' is left as is and only this screen's entry is added.
                                    If _ParentMnuId <> "" Then
                                        StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID)
                                        If StrLclRet(0) = "0" Then

                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, _ParentXML)

                                            If StrLclRet(0) = "-1" Then
                                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, strXML)
                                                If StrLclRet(0) <> "-1" Then
                                                    strretval = "0"
                                                Else
                                                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strlang, "MSG"))
                                                    Else
                                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang, "MSG"))
                                                    End If
                                                End If
                                            Else
                                                strretval = "0"
                                            End If
                                        Else

                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, strXML)
                                            If StrLclRet(0) <> "-1" Then
                                                strretval = "0"
                                            Else
                                                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strlang, "MSG"))
                                                Else
                                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang, "MSG"))
                                                End If
                                            End If
                                            
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, strXML)
                                        If StrLclRet(0) <> "-1" Then
                                            strretval = "0"
                                        Else
                                            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strlang, "MSG"))
                                            Else
                                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang, "MSG"))
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                ' The pending entry's XML is replaced by strXML; the live tables
                                ' are not written on this path.
                                StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strXML, strUsrID, strLogDate)
                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                Else
                                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strlang, "MSG"))
                                    Else
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang, "MSG"))
                                    End If
                                End If
                            End If
                        End If
                        ' On success the pending-transaction flag for the account is set to "1"
                        ' before commit; on failure E001 is added and status "0" returned.
                        If strretval = "-1" Then
                            objDAL.FnUPDPendTxn(strUnqID, dsobj.Tables("LON_tInstEnt").Rows(0).Item("BrID"), dsobj.Tables("LON_tInstEnt").Rows(0).Item("PrdID"), dsobj.Tables("LON_tInstEnt").Rows(0).Item("AcctID"), "1")
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang, "MSG"))
                            StrRet(0) = "0"
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                        StrLclRet(1) = StrErrMsg
                    Else
                        StrErrMsg = resbol(1)
                        StrRet(0) = resbol(0)
                    End If

                ' FnApprove returns "1" with the pending entry's XML; codes "2" to "5" map to
                ' messages P014, P007, V040 and P008, and nothing is written for them.
                Case "A"
                    sedit = "N"
                    inthist = 1

                    strchkapp = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrID, strUsrID, strLogDate)
                    If strchkapp(0) = "1" Then

                        ' The first cell holds the saved screen XML; the grid is read back out of
                        ' its TBLCONTROL cell.
                        dsOM = objthedll.FnXMLToDS(strchkapp(1))
                        ds1 = objthedll.FnXMLToDS(dsOM.Tables(0).Rows(0).Item(0))
                        str = ds1.Tables("TBLCONTROL").Rows(0).Item("GrdAcctSplDetl_GrdXml")
                        ds = objthedll.FnXMLToDS(str)

                        ' Every column of the store's row after the first becomes a constant
                        ' column on the grid table; e.g. a row with columns XML, X and Y adds X
                        ' and Y holding that row's values.
                        For intcnt = 1 To dsOM.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsOM.Tables(0).Columns(intcnt).ToString, dsOM.Tables(0).Rows(0).Item(intcnt))
                        Next

                        ' Key columns and BusnDt are added fresh, so the saved grid must not
                        ' contain them; the key comes from the current request's LON_tInstEnt, not
                        ' from the snapshot.
                        ds.Tables(0).Columns.Add("BrID")
                        ds.Tables(0).Columns.Add("PrdID")
                        ds.Tables(0).Columns.Add("AcctID")
                        ds.Tables(0).Columns.Add("BusnDt")

                        Dim objBSGen As New WELNONOGEN.clsWELNONOGEN

                        For i = 0 To ds.Tables(0).Rows.Count - 1
                            ds.Tables(0).Rows(i).Item("BrID") = dsobj.Tables("LON_tInstEnt").Rows(0).Item("BrID")
                            ds.Tables(0).Rows(i).Item("PrdID") = dsobj.Tables("LON_tInstEnt").Rows(0).Item("PrdID")
                            ds.Tables(0).Rows(i).Item("AcctID") = dsobj.Tables("LON_tInstEnt").Rows(0).Item("AcctID")
                            ds.Tables(0).Rows(i).Item("WaiverAmt") = CDbl(ds.Tables(0).Rows(i).Item("WaiverAmt"))
                            ds.Tables(0).Rows(i).Item("GrdRecStatus") = "U"
                            ' BusnDt is the evBusnsDt entity variable, the same for all rows.
                            ds.Tables(0).Rows(i).Item("BusnDt") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

                        Next
                        
                        ds.Tables(0).TableName = "ITEMDET"
                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        StringXml = objthedll.FnXMLInAttrFrmt(ds)
                        ds1.Tables("TBLCONTROL").Rows(0).Item("GrdAcctSplDetl_GrdXml") = StringXml
                        StringXml = objthedll.FnDSToXML(ds1)
                        
                        ' Written with sedit "N" and inthist 1, as the direct save is.
                        StrLclRet = objDAL.FnUPDAcctSplDetl(strScrID, strUnqID, StringXml, strLogDt, strUsrID, AllowOverride, sedit, inthist, strMnuID, strOPRTN, strlang)
                       
                        ' The pending entry is deleted only after a successful write; P003 needs
                        ' both calls to succeed.
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                            If StrLclRet(0) = "-1" Then
                                msgid = "P003"
                            Else
                                msgid = "E001"
                            End If
                        Else
                            msgid = "E001"
                        End If
                        ' StrLclRet here carries the delete result whenever the write succeeded,
                        ' so commit requires both; the pending flag is set to "0" first.
                        If StrLclRet(0) = "-1" Then
                            objDAL.FnUPDPendTxn(strUnqID, dsobj.Tables("LON_tInstEnt").Rows(0).Item("BrID"), dsobj.Tables("LON_tInstEnt").Rows(0).Item("PrdID"), dsobj.Tables("LON_tInstEnt").Rows(0).Item("AcctID"), "0")
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            StrRet(0) = "0"
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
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
                    ' For codes other than "1" no commit or rollback happens in this branch;
                    ' TxnFlag stays True and the Finally block rolls back.
                    If strchkapp(0) <> "1" Then StrRet(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, msgid, "PROCESS", objthedll.FNReadResource(msgid, strlang, "MSG"))
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)


                ' Inserts a new draft of StringXml; "-1" commits with P005, anything else adds
                ' E001 and rolls back. StrRet is replaced by the draft call's array.
                Case "NF"
                    StrRet = objDraft.FnInsertDraft(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, StringXml, strUsrID, strLogDate)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"))
                        StrRet(1) = StrErrMsg
                        ' The response built here is replaced at the end of the method by one
                        ' built from dsobj.
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objthedll.FNReadResource("E001", strlang, "MSG"))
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

                ' Updates the draft named by strpkid, the HDU_PK_ID of the request, with the same
                ' outcome handling as NF.
                Case "GF"
                    StrRet = objDraft.FnUpdateDraft(strUnqID, strpkid, strDispFlds, StringXml, strUsrID, strLogDate)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objthedll.FNReadResource("E001", strlang, "MSG"))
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


                ' Rejects the pending entry, then writes the record with sedit "R"; P004 and
                ' commit follow only if both calls return "-1".
                Case "R"
                    inthist = 0
                    sedit = "R"
                    strConn = objBConfg.GetCnStr
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                    If StrLclRet(0) <> "-1" Then
                        strretval = "0"
                    Else
                        StringXml = objthedll.FnDSToXML(dsobj)
                        StrLclRet = objDAL.FnUPDAcctSplDetl(strScrID, strUnqID, StringXml, strLogDt, strUsrID, AllowOverride, sedit, inthist, strMnuID, strOPRTN, strlang)
                        If StrLclRet(0) <> "-1" Then
                            strretval = "0"
                        End If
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
            ' Every tag ends here: the response is rebuilt from dsobj and the accumulated
            ' StrErrMsg, replacing the element 1 that the branches set, so the reply reflects the
            ' request dataset.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet


        Catch ex As Exception
            Throw
        Finally
            ' Still True after an exception, a failed NC/MC validation, a non-"1" approval code or
            ' an unmatched tag; the transaction is then rolled back before the connection closes.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    
    ''' <summary>
    ''' Parses the request and echoes it with status "-1"; both branches of the test make the same
    ''' evTASKNAME call, so the result does not depend on it. Declared without a return type, so it
    ''' returns Object.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)




        Dim ds As New DataSet
        Dim StrRet(2) As String
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

        If ds.Tables(0).Rows(0).Item("") = "Y" Then
            Call FnChangeColValues("evTASKNAME", "")
        Else
            Call FnChangeColValues("evTASKNAME", "")

        End If
        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
        Return StrRet

    End Function

    ''' <summary>
    ''' Writes one control's UI state (ENABLE, VISIBLE, READONLY, ROWHIDE, CLEARCTL, FOCUSTOCTRL)
    ''' into TBLOMTASK, which must exist with those columns. By default it overwrites the last row;
    ''' with IsNewDataRow it appends a row and writes that. An omitted flag is written as an empty
    ''' string.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim iCnt As Int32

            ' With two rows iCnt is 1; with zero rows it is -1, and unless IsNewDataRow is set,
            ' Rows(-1) throws.
            iCnt = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow = True Then
                ' iCnt now equals Rows.Count, so the check passes and a new row is appended at
                ' index iCnt, e.g. index 2 when two rows exist.
                iCnt = iCnt + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= iCnt Then
                    Dim objRow As DataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(objRow)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(iCnt).Item("CTLID") = CtlID

            ' Omitted Char arguments default to Nothing, which is Chr(0), so this comparison tells
            ' a passed flag from an omitted one.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iCnt).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(iCnt).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iCnt).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(iCnt).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iCnt).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(iCnt).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iCnt).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(iCnt).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iCnt).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(iCnt).Item("CLEARCTL") = ""
            End If

            ' VB string comparison treats Nothing and an empty string as equal, so both count as
            ' absent here.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iCnt).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(iCnt).Item("FOCUSTOCTRL") = ""

            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the initial screen: parses the request into a fresh dsobj against the schema, sets
    ''' the add-to-grid button state, and fills OprBrID and LON_tInstEnt's BrID with the operator
    ''' branch evBrId. It does not call FnAssgnEvToStr, so fields such as strUnqID keep earlier
    ''' values.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrRet(2) As String
            Dim ds As New DataSet
            dsobj = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            Call FnTaskGroup(dsobj, "btnAddToGRDGrdAcctSplDetl", "y", "n", "n", "y", "n")
            ' This overload puts the ev* environment values into ds's first table, the same layout
            ' FnAssgnEvToStr reads.
            objXMLMsg.FuncGetXMLString(XMLStr, ds, dsobj, StrErrMsg)
            ' TBLCONTROL must already have an OprBrID column and LON_tInstEnt a row; these lines
            ' only assign.
            dsobj.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = ds.Tables(0).Rows(0).Item("evBrId")
            dsobj.Tables("LON_tInstEnt").Rows(0).Item("BrID") = ds.Tables(0).Rows(0).Item("evBrId")
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list items for a purpose as XML; it builds strUnqID the same way as FnAssgnEvToStr
    ''' and overwrites the shared strUsrID, strScrID, strunqdt and strUnqID fields.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim ds As New DataSet, dsout As DataSet
        Try
            dsout = New DataSet()
            objXMLMsg.FuncGetXMLString(strxml, ds, dsout, StrErrMsg)
            
            strUsrID = ds.Tables(0).Rows(0).Item("evUsrId")
            ' strScrID receives evMnuId here, not evScrId.
            strScrID = ds.Tables(0).Rows(0).Item("evMnuId")
            strunqdt = ds.Tables(0).Rows(0).Item("evDateTime")
            strunqdt = Replace(strunqdt, " ", "")
            strUnqID = strUsrID & strScrID & strunqdt

            dsout = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(dsout)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes the record keyed in LON_tCollatAcctLink within one read-committed transaction. When
    ''' validation fails, FnAcctseditChk decides whether the delete may still go ahead, otherwise
    ''' V099 is reported. Pending entries are removed before the record itself, and commit requires
    ''' each step to return "-1".
    ''' </summary>
    Function FnDeleteFrmDB(ByVal strXmlMsg As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim sBrID As Object
        Dim sPrdID As Object
        Dim sAcctID As Object
        Dim dsres As DataSet

        Try
            StrRet(0) = "-1"
            FnAssgnEvToStr(strXmlMsg, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            TxnFlag = True

            dsres = New DataSet
            dsres = objthedll.FnXMLToDS(StringXml)
            ' The request must contain LON_tCollatAcctLink with at least one row, or these lookups
            ' throw.
            sBrID = dsres.Tables("LON_tCollatAcctLink").Rows(0).Item("BrID")
            sPrdID = dsres.Tables("LON_tCollatAcctLink").Rows(0).Item("PrdID")
            sAcctID = dsres.Tables("LON_tCollatAcctLink").Rows(0).Item("AcctID")
            ' strXML carries the entity variables and is both validated and passed to the delete.
            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsres, StrErrMsg)

            ' Only "D" is handled; any other tag leaves TxnFlag True, so the Finally block rolls
            ' back while StrRet(0) stays "-1".
            Select Case strOPRTN

                Case "D"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnRecValdtn(strXML)

                    If StrLclRet(0) = "-1" Then

                        StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
                        If StrLclRet(0) = "-1" Then
                            
                            StrLclRet = objDAL.FnDelAcctSpldetl(strUnqID, strMnuID, strXML, strOPRTN, sBrID, sPrdID, sAcctID, strlang)

                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"))
                                StrLclRet(1) = StrErrMsg
                            Else
                                ' The data layer's message replaces StrErrMsg, and status "0"
                                ' forces the rollback below.
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If

                        End If
                    Else
                        ' Only element 0 is replaced, so StrLclRet(1) keeps the validator's text.
                        StrLclRet(0) = objDAL.FnAcctseditChk(strUnqID, sBrID, sPrdID, sAcctID)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objDAL.FnDelAcctSpldetl(strUnqID, strMnuID, strXML, strOPRTN, sBrID, sPrdID, sAcctID, strlang)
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

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                        
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                        StrRet(0) = "0"

                    End If

            End Select
            ' The response is built from dsobj, not from dsres.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet


        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)

        End Try

    End Function
    ''' <summary>
    ''' Parses the request twice, into Coln and DS with the screen schema and into dsTemp for the
    ''' ev* environment values, then derives the shared fields from both. It needs evUsrId, evScrId,
    ''' evOprtnTag, evMnuId, evDateTime, evUsrBrwLang and evBrId; a first table with BrID, PrdID,
    ''' AcctID, DBrID and DPrdId; TBLCONTROLDEF with HDU_PK_ID; and TBLCONTROL with AcctName. A
    ''' missing item throws.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim dsTemp As New DataSet


            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)

            objXMLMsg.FuncGetXMLString(strXML, dsTemp, DS, StrErrMsg)

            strUsrID = dsTemp.Tables(0).Rows(0).Item("evUsrId")
            strScrID = dsTemp.Tables(0).Rows(0).Item("evScrId")
            strOPRTN = dsTemp.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsTemp.Tables(0).Rows(0).Item("evMnuId")
            ' Month-first and day-first forms of the same timestamp, parsed by CDate with the
            ' current culture; the data layer receives strLogDt, the unauthorized and draft stores
            ' receive strLogDate.
            strLogDt = Format(CDate(dsTemp.Tables(0).Rows(0).Item("evDateTime")), "MM-dd-yyyy")
            strLogDate = Format(CDate(dsTemp.Tables(0).Rows(0).Item("evDateTime")), "dd-MM-yyyy")
            strunqdt = dsTemp.Tables(0).Rows(0).Item("evDateTime")
            strunqdt = Replace(strunqdt, " ", "")
            ' The first table of the parsed request is the main table, and its first row supplies
            ' the key.
            strTblName = DS.Tables(0).TableName

            ' Both fields hold the same key, e.g. BrID "B1", PrdID "P1" and AcctID "A1" give
            ' "B1|P1|A1".
            strKyFlds = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("PrdID") + "|" + DS.Tables(strTblName).Rows(0).Item("AcctID")
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("PrdID") + "|" + DS.Tables(strTblName).Rows(0).Item("AcctID")
            ' Removed before StringXml is serialized, so StringXml lacks them; DAcctID is not
            ' removed.
            DS.Tables(strTblName).Columns.Remove("DBrID")
            DS.Tables(strTblName).Columns.Remove("DPrdId")

            strlang = dsTemp.Tables(0).Rows(0).Item("evUsrBrwLang")


            StringXml = objthedll.FnDSToXML(DS)
            strConn = objBConfg.GetCnStr
            ' Same layout as the key built in FnRtnListItem.
            strUnqID = strUsrID + strMnuID + strunqdt
            strpkid = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strlang = dsTemp.Tables(0).Rows(0).Item("evUsrBrwLang")
            StrOprBrID = dsTemp.Tables(0).Rows(0).Item("evBrId")
            strDispFlds = DS.Tables("TBLCONTROL").Rows(0).Item("AcctName")
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets the INNERTEXT of every entity variable whose NAME equals ItemName, or appends to it
    ''' when Uppend is True. A VB Collection item cannot be replaced in place, so the old value is
    ''' removed by key and the new one added under the same key.
    ''' </summary>
    Private Function FnChangeColValues(ByVal ItemName As String, ByVal ItemValue As String, Optional ByVal Uppend As Boolean = False)
        Dim Ctr As Integer
        Dim ValueString As Object
        Try

            For Ctr = 0 To UBound(ColnEntVar)
                If ColnEntVar(Ctr).Item("NAME") = ItemName Then
                    ValueString = ColnEntVar(Ctr).Item("INNERTEXT")
                    ColnEntVar(Ctr).Remove("INNERTEXT")
                    ' e.g. old text "AB" and ItemValue "C" give "ABC" with Uppend and "C" without.
                    If Uppend = True Then
                        ColnEntVar(Ctr).Add(ValueString + ItemValue, "INNERTEXT")
                    Else
                        ColnEntVar(Ctr).Add(ItemValue, "INNERTEXT")
                    End If
                End If
            Next
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column named ItmName to the first table of DSet with ItmVal as DefaultValue,
    ''' so each existing row takes that value. A name already in the table throws
    ''' DuplicateNameException, and a Nothing ItmVal makes ToString throw.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim col As New DataColumn

            col.ColumnName = ItmName

            col.DataType = Type.GetType("System.String")

            col.DefaultValue = ItmVal.ToString
            DSet.Tables(0).Columns.Add(col)
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Copied onto objBL and objDAL before validation and data calls.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return (_ScrXmlCaption)
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Passed to FuncGetXMLString when requests are parsed and copied onto objBL and objDAL; set it
    ''' before calling an entry point.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return (_ScrXmlSchema)
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
#Region "Navigation between the Screens"
    Public Property ParentScrId() As String
        Get
            Return (_ParentScrId)
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
#End Region
#Region "Navigation between the Screens"
    ''' <summary>
    ''' Read by FnSetToDB when a save needs approval; an empty value skips the parent queue entry.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return (_ParentMnuId)
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
#End Region
#Region "Navigation between the Screens to produce UnAuth record for the Parent Screen when a operation is done any child screen"
    ''' <summary>
    ''' Screen XML queued for the parent menu when that parent entry is created.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return (_ParentXML)
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

#End Region

End Class
