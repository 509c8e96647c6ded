' Serves one data-entry screen through XML messages: each public call parses its input message
' into the shared DataSet ds and the entity collection ColnEntVar, reads the user, menu, branch
' and operation tags, and builds a per-request key that names its database connection and
' transaction. FnSetToDB saves, drafts, rejects or approves the record and its address rows inside
' a transaction, FnFetchFrmDB loads it for the requested view, and FnDeleteFrmDB removes it.
' Results come back as a two-element string array: a status, then reply XML rebuilt by
' FuncSetXMLString. Working values live in class fields, so private helpers such as
' FnAssignAddsToDS rely on fields that a public entry point has already set.
Imports System.Data.SqlClient
Imports System
Imports System.Data
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.DateAndTime
Imports System.DateTime
Imports System.Math
Imports System.Convert

Imports System.Data.SqlClient.SqlConnection
Imports System.Data.SqlClient.SqlTransaction
Imports System.Data.SqlClient.SqlCommand
Imports System.Data.SqlClient.SqlDataAdapter
Imports System.Data.SqlClient.SqlException

Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Exception


Imports DAL_Reports
Public Class OM_InPrincipal
    ''' <summary>
    ''' Supplies the connection string through GetCnStr, which each public method reads just before
    ''' it opens its connection.
    ''' </summary>
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBL As New BL_Loans.BL_InPrincipal
    Dim objdal As New DAL_Loans.DAL_InPrincipal
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Owns the connection and transactions for FnSetToDB and FnFetchFrmDB, keyed by struniqueid;
    ''' every create, begin, commit, rollback and close call passes that key, so the key must be
    ''' built before FuncCreateConnection runs.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' A second, separate instance; FnDeleteFrmDB commits, rolls back and closes through this
    ''' object while passing the same struniqueid key.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' mode holds evOprtnTag for the current call and picks the branch in FnSetToDB and
    ''' FnDeleteFrmDB; _ScrXmlSchema and _ScrXmlCaption are set through the properties and passed to
    ''' the parser and to objBL.
    ''' </summary>
    Dim mode, strerrmsg, _ScrXmlSchema, _ScrXmlCaption, strconn, passval As String
    ''' <summary>
    ''' Per-call working values shared by every method; each public entry point reassigns the ones
    ''' it uses from its own input, so a value read here may still hold what an earlier call on the
    ''' same instance left.
    ''' </summary>
    Dim StrRet(2), StrLRet(2), StrLclRet(2), strScreen, strCrtdBy, strCrtdDt, struniqueid, strMnuid, strScrMnVal, strTblName, strlang, strtxnflag, strCrtdDtTm, strapprove, strPKID, strDispFields As String
    Dim strscreenxml, StrOprBrID As String
    Dim strbrid, strprdid, stracctid, strseqNo As String
    Dim StrOccold, strIirold, strNetold, strPrimeold, strltvold As String
    Dim strPrdtID(2), strMsgID, StringXml As String
    Dim Ret(2) As String
    Dim _ParentMnuId, _ParentScrId, _ParentXML As String
    Dim tranmode1, tranmode2 As Boolean
    ''' <summary>
    ''' In FnDeleteFrmDB, True while a transaction is open and not yet ended; the Finally block
    ''' rolls back only while it is still True.
    ''' </summary>
    Dim TxnFlag As Boolean = False
    ''' <summary>
    ''' Set True by any FnSetToDB step whose status is "0"; at the end of a branch, True means
    ''' rollback and False means commit.
    ''' </summary>
    Dim EFlag As Boolean
    Dim strXML, strretval As String
    Dim StrMsgParam As String

    Dim straddxml As String
    ''' <summary>
    ''' Reused scratch sets for address rows; the MC branch replaces dsadd with a new DataSet first,
    ''' because adding a second table named ITEMDET to a set that already holds one throws
    ''' DuplicateNameException.
    ''' </summary>
    Dim dsAddRef As New DataSet, dsadd As New DataSet
    Dim dradd As DataRow
    Dim stradd As String
    Dim count, i, j As Integer
    Dim StrAddRet(2) As String
    Dim StrCommitFld As String
    Dim dsAddUpd As New DataSet
    Dim objadd As New DAL_Address
    ''' <summary>
    ''' Shared DataSets; ds receives each parsed screen message and is overwritten at the start of
    ''' every public method that parses one.
    ''' </summary>
    Dim dsby, ds1, dss1, dssupd, Dsparam, dsdraft, dss, dshdr, dssnew, ds, dsstat, dsreturn, DsSel, dsDesc, dsobj As New DataSet
    Dim colparam As Collection
    ''' <summary>
    ''' Entity values for the request: filled by FuncGetXMLString, read by name through
    ''' FnRtnEntColValue, changed through FnChngEntColValues and serialized back by
    ''' FuncSetXMLString, so any change made during a call appears in the reply.
    ''' </summary>
    Dim ColnEntVar() As Collection
#Region "InitPage"
    ''' <summary>
    ''' Prepares the initial screen: stamps operating branch, instrument branch and business date
    ''' from entity values, sets AddressRO to "N", and returns "-1" with the rebuilt XML. No
    ''' connection is opened here; the local StrLclRet hides the class field of the same name, so
    ''' the field is left untouched.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsHead As New DataSet
            Dim StrLclRet(2) As String

            dsHead.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsHead, strerrmsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXml, dshdr, dsHead, strerrmsg)
            ' Needs TBLCONTROL and BRS_tInstEnt each to hold a row 0 after parsing; if either is
            ' missing the indexing throws and the Catch rethrows it.
            dsHead.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsHead.Tables("BRS_tInstEnt").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsHead.Tables("TBLCONTROL").Rows(0)("BusnsDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsHead.Tables("TBLCONTROL").Rows(0)("AddressRO") = "N"
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' The same key is built in every public method. For example, menu "MN1", user "U7" and
            ' date-time "12 30" concatenate to "MN1U712 30", and removing spaces leaves
            ' "MN1U71230"; every transaction call must use this exact string.
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            StrLclRet(0) = "-1"
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsHead, strerrmsg)
            Return StrLclRet
        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region
#Region "FnSetToDB"
    ''' <summary>
    ''' Routes on evOprtnTag: NC and GC create, MC modifies, NF and GF save drafts, R rejects and A
    ''' approves. Each branch begins its own transaction on the connection opened before dispatch,
    ''' ends it, and returns; the Finally closes the connection after every path. A mode matching no
    ''' branch reaches no Return, so the caller receives Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()

        Try

            EFlag = False
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' Primary key from the hidden control table; the update, draft-update and approval
            ' calls below use it to locate the stored row.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' The branch ID doubles as the display field handed to the unauthorised-queue and
            ' draft calls.
            strDispFields = ds.Tables("BRS_tInstEnt").Rows(0).Item("BrID")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrID
            stracctid = ds.Tables("BRS_tInstEnt").Rows(0).Item("PrdID")
            passval = objTDll.FnDSToXML(ds)
            ' Composite key built as BrID|PrdID|PrdID, for example BrID "01" and PrdID "P5" give
            ' "01|P5|P5"; the queue, address and draft records are found by it, so FnFetchFrmDB
            ' and FnDeleteFrmDB must build it the same way.
            strScrMnVal = ds.Tables("BRS_tInstEnt").Rows(0).Item("BrID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0).Item("PrdID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0).Item("PrdID")
            passval = objTDll.FnDSToXML(ds)
            strconn = objBbkConfig.GetCnStr
            ' The connection is opened before the mode is known so that every branch can begin its
            ' transaction on it.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

            If mode = "NC" Or mode = "GC" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                objBL.FuncInitComp()
                StrLclRet(0) = "-1"
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    strtxnflag = "Y"
                    TxnFlag = True
                    strbrid = ds.Tables("BRS_tInstEnt").Rows(0).Item("BrID")
                    strscreenxml = objTDll.FnDSToXML(ds)
                    ' Reads and advances the "RISK" sequence for the branch before the transaction
                    ' begins on the next lines; the value read becomes the sequence number passed
                    ' to the insert.
                    strseqNo = FuncGenCode(struniqueid, "RISK", strbrid)
                    StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)

                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UTLReadCommitted)
                    ' Inserts the record. Status "-1" appends message P020, rebuilds the reply and
                    ' commits; any other status rolls back and returns the data layer's array as
                    ' it came, so its second element is whatever that call put there.
                    StrLclRet = objdal.FuncBRS_sINSAcctCreation(struniqueid, strseqNo, strXml, allowoverride)
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "PROCESS", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                        objtxn.FuncCommitTransaction(struniqueid)

                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                End If
                Return StrLclRet
            ElseIf mode = "MC" Then
                dsadd = New DataSet
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                objBL.FuncInitComp()
                ' Status "0" from the approval check sends the change straight to the main table
                ' and its addresses; any other status routes it through the unauthorised queue in
                ' the Else branch.
                StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)


                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UTLReadCommitted)

                If StrLclRet(0) = "0" Then
                    dsby = ds.Copy
                    ' FnAssignToDS adds these audit columns to the first table of the copy dsby,
                    ' so ds itself is left without them.
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                    StrLclRet = objdal.FuncBRS_sUpdAcctCreation(struniqueid, strPKID, strXml, allowoverride)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If

                    dsAddUpd = ds.Copy
                    ' Column 0 of TBLCONTROL row 0 holds the address rows as XML; converting to
                    ' element format and parsing again yields one row per address in
                    ' dsAddRef.Tables(0).
                    straddxml = dsAddUpd.Tables("TBLCONTROL").Rows(0).Item(0)
                    dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                    straddxml = objTDll.FnXMLInEltFrmt(dsAddRef)
                    dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                    dsadd.Tables.Add("ITEMDET")
                    dradd = dsadd.Tables("ITEMDET").NewRow()
                    dsadd.Tables("ITEMDET").Rows.Add(dradd)
                    stradd = ""

                    ' Each source row is copied into the single ITEMDET row, serialized and
                    ' stamped separately. Columns are added only on the first pass, so every
                    ' address row must share the first row's columns. With two addresses, two
                    ' fragments are appended to stradd.
                    For count = 0 To dsAddRef.Tables(0).Rows.Count - 1
                        For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                            If count = 0 Then
                                dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                            End If
                            dsadd.Tables("ITEMDET").Rows(0).Item(j) = dsAddRef.Tables(0).Rows(count).Item(j)
                        Next
                        straddxml = objTDll.FnXMLInAttrFrmt(dsadd)
                        StringXml = FnAssignAddsToDS("BRS", strScrMnVal, "1", straddxml, strCrtdDtTm, strCrtdBy, mode)
                        stradd = stradd & StringXml
                    Next

                    ' Each fragment carries its own NewDataSet wrapper; removing all wrappers and
                    ' adding one outer pair turns two fragments into a single document holding
                    ' both address rows.
                    stradd = Replace(stradd, "<NewDataSet>", "")
                    stradd = Replace(stradd, "</NewDataSet>", "")
                    stradd = "<NewDataSet>" & stradd & "</NewDataSet>"

                    ' Any status other than "-1" from the address write sets EFlag, so the record
                    ' update is rolled back together with the addresses.
                    StrAddRet = objadd.FuncSetToDB(struniqueid, stradd, "Y", "")

                    If Not StrAddRet(0) = "-1" Then
                        StrCommitFld = "0"
                        EFlag = True
                    End If
                Else
                    strscreenxml = objTDll.FnDSToXML(ds)
                    ' Status "0" here is the same status that FnFetchFrmDB treats as having no
                    ' queued copy, so this branch updates the record, rewrites addresses and then
                    ' adds a new queue entry.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                    If StrRet(0) = "0" Then
                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objdal.FuncBRS_sUpdAcctCreation(struniqueid, strPKID, strXml, allowoverride)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If

                        dsAddUpd = ds.Copy
                        straddxml = dsAddUpd.Tables("TBLCONTROL").Rows(0).Item(0)
                        dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                        straddxml = objTDll.FnXMLInEltFrmt(dsAddRef)
                        dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                        dsadd.Tables.Add("ITEMDET")
                        dradd = dsadd.Tables("ITEMDET").NewRow()
                        dsadd.Tables("ITEMDET").Rows.Add(dradd)
                        stradd = ""

                        For count = 0 To dsAddRef.Tables(0).Rows.Count - 1
                            For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                If count = 0 Then
                                    dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                End If
                                dsadd.Tables("ITEMDET").Rows(0).Item(j) = dsAddRef.Tables(0).Rows(count).Item(j)
                            Next
                            straddxml = objTDll.FnXMLInAttrFrmt(dsadd)
                            StringXml = FnAssignAddsToDS("BRS", strScrMnVal, "1", straddxml, strCrtdDtTm, strCrtdBy, mode)
                            stradd = stradd & StringXml
                        Next

                        stradd = Replace(stradd, "<NewDataSet>", "")
                        stradd = Replace(stradd, "</NewDataSet>", "")
                        stradd = "<NewDataSet>" & stradd & "</NewDataSet>"

                        StrAddRet = objadd.FuncSetToDB(struniqueid, stradd, "Y", "")

                        If Not StrAddRet(0) = "-1" Then
                            StrCommitFld = "0"
                            EFlag = True
                        End If
                        ' With a parent menu set, the parent's queue entry is checked first:
                        ' status "0" inserts the parent entry with _ParentXML, and a "-1" from
                        ' that insert then also inserts this screen's entry; any other parent
                        ' status inserts only this screen's entry.
                        If Not _ParentMnuId = "" Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)
                            If StrLclRet(0) = "0" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, _ParentXML)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True
                                    End If


                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If

                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If

                        End If

                    Else
                        ' A queued entry already exists, so it is replaced with the new screen
                        ' XML, and the address rows are restamped before being written back.
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If

                        dsAddUpd = ds.Copy
                        ' Address rows found by the HAddTr column name; every row with STATUS "I"
                        ' becomes "U" and the converted XML is stored back into ds before the rows
                        ' are read again below.
                        stradd = dsAddUpd.Tables("TBLCONTROL").Rows(0).Item("HAddTr")
                        dsAddUpd = objTDll.FnXMLToDS(stradd, "")
                        dsAddUpd.Tables(0).TableName = "ITEMDET"

                        For i = 0 To dsAddUpd.Tables("ITEMDET").Rows.Count - 1
                            If dsAddUpd.Tables("ITEMDET").Rows(i).Item("STATUS") = "I" Then
                                dsAddUpd.Tables("ITEMDET").Rows(i).Item("STATUS") = "U"
                            End If
                        Next
                        stradd = objTDll.FnXMLInAttrFrmt(dsAddUpd)
                        ds.Tables("TBLCONTROL").Rows(0).Item("HAddTr") = stradd

                        dsAddUpd = ds.Copy
                        straddxml = dsAddUpd.Tables("TBLCONTROL").Rows(0).Item("HAddTr")
                        dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                        straddxml = objTDll.FnXMLInEltFrmt(dsAddRef)
                        dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                        dsadd.Tables.Add("ITEMDET")
                        dradd = dsadd.Tables("ITEMDET").NewRow()
                        dsadd.Tables("ITEMDET").Rows.Add(dradd)
                        stradd = ""

                        For count = 0 To dsAddRef.Tables(0).Rows.Count - 1
                            For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                If count = 0 Then
                                    dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                End If
                                ' Only source rows whose STATUS is "I" are copied into the single
                                ' ITEMDET row; the "NC" tag passed next stamps approval flags,
                                ' PURPOSE, ID and SUBID instead of the MC modification columns.
                                If dsAddRef.Tables("ITEMDET").Rows(count).Item("STATUS") = "I" Then
                                    If (dsadd.Tables("ITEMDET").Rows.Count < 1) Then
                                        dradd = dsadd.Tables("ITEMDET").NewRow()
                                        dsadd.Tables("ITEMDET").Rows.Add(dradd)
                                    End If
                                    dsadd.Tables("ITEMDET").Rows(0).Item(j) = dsAddRef.Tables(0).Rows(count).Item(j)
                                End If
                            Next
                            If (dsadd.Tables("ITEMDET").Rows.Count > 0) Then
                                straddxml = objTDll.FnXMLInAttrFrmt(dsadd)
                                StringXml = FnAssignAddsToDS("BRS", strScrMnVal, "1", straddxml, strCrtdDtTm, strCrtdBy, "NC")
                                stradd = stradd & StringXml
                            End If

                        Next

                        stradd = Replace(stradd, "<NewDataSet>", "")
                        stradd = Replace(stradd, "</NewDataSet>", "")
                        stradd = "<NewDataSet>" & stradd & "</NewDataSet>"

                        ' The address write here passes "N" where the other two MC paths pass "Y";
                        ' a status other than "-1" again sets EFlag.
                        StrAddRet = objadd.FuncSetToDB(struniqueid, stradd, "N", "")

                        If Not StrAddRet(0) = "-1" Then
                            StrCommitFld = "0"
                            EFlag = True
                        End If
                    End If


                End If
                ' The reply message follows the last status and EFlag. Commit or rollback follows
                ' EFlag, which any earlier step that failed has set.
                If StrLclRet(0) = "-1" And Not EFlag Then

                    ' P001 is used only when the last status is "-1" and no step set EFlag; every
                    ' other outcome reports E001 and returns status "0".
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "0"
                End If
                If EFlag Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)

                End If
                Return StrLclRet

            ElseIf mode = "NF" Then


                ' Saves the whole screen as a draft under menu, composite key and branch. Status
                ' "-1" adds message P005; otherwise E001 is added and the draft call's status is
                ' returned unchanged. Only a "0" from the draft call reaches the rollback; every
                ' other status commits.
                strscreenxml = objTDll.FnDSToXML(ds)
                ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrID
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UTLReadCommitted)
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If


                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If

                End If
                If EFlag Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)

                End If
                Return StrLclRet
            ElseIf mode = "GF" Then
                strscreenxml = objTDll.FnDSToXML(ds)
                ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrID
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UTLReadCommitted)
                ' Replaces the draft found by strPKID with the current screen XML; status "0" sets
                ' EFlag and rolls back, any other status commits.
                StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "0" Then
                    EFlag = True
                End If
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                End If
                If EFlag Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)

                End If
                Return StrLclRet
            ElseIf mode = "R" Then

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UTLReadCommitted)
                strtxnflag = "Y"
                ' Rejecting takes two steps in one transaction, removing the queued change and
                ' then writing the submitted XML to the main record; a "0" from either sets EFlag.
                ' The message follows the update's status only.
                StrLclRet = objuna.FnReject(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                If StrLclRet(0) = "0" Then
                    EFlag = True
                End If

                StrLclRet = objdal.FuncBRS_sUpdAcctCreation(struniqueid, strPKID, strXml, allowoverride)

                If StrLclRet(0) = "0" Then
                    EFlag = True

                End If

                If StrLclRet(0) = "-1" Then

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTDll.FNReadResource("P004", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                End If
                If EFlag Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                    ' After a commit the status is forced to "-1"; after a rollback it stays as
                    ' the update returned it.
                    StrLclRet(0) = "-1"
                End If
                Return StrLclRet

            ElseIf mode = "A" Then
                strtxnflag = "Y"
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UTLReadCommitted)

                ' Approval codes "1" and "2" keep the transaction; "3", "4", "5" and any other
                ' code set EFlag, so only the message is returned and nothing is written.
                StrLclRet = objuna.FnApprove(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strCrtdBy, strCrtdDt)
                If StrLclRet(0) <> "1" And StrLclRet(0) <> "2" Then
                    EFlag = True

                End If

                If StrLclRet(0) = "1" Then

                    ' The second element is XML whose first table's row 0 holds the queued screen
                    ' XML in column 0; the loop starts at 1 so that only the remaining columns are
                    ' added onto the rebuilt ds. With three columns, two extra columns are added.
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")

                    ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0), "")
                    ds = ds1.Copy
                    For i As Integer = 1 To dssupd.Tables(0).Columns.Count - 1

                        FnAssignToDS(ds, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0).Item(i))

                    Next
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' The main record is updated from XML rebuilt out of the queued data, not from
                    ' the submitted message, after the schema is handed to the data layer.
                    StrLclRet = objdal.FuncBRS_sUpdAcctCreation(struniqueid, strPKID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                    ' Deleting the queue entry overwrites the update's status; only a "-1" from
                    ' this delete picks message P003.
                    StrLclRet = objuna.FnDeleteUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)

                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If

                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    End If

                ElseIf StrLclRet(0) = "2" Then

                    ' Code "2" commits nothing new but reports P014 and returns status "-1".
                    strMsgID = "P014"
                    StrLclRet(0) = "-1"

                ElseIf StrLclRet(0) = "3" Then
                    strMsgID = "P007"
                ElseIf StrLclRet(0) = "4" Then
                    strMsgID = "V040"
                ElseIf StrLclRet(0) = "5" Then
                    strMsgID = "P008"
                End If

                ' strMsgID is a class field, so when no branch above assigns it in this call, the
                ' ID left by an earlier call on this instance is used.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objTDll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                If EFlag Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)

                End If
                ' The reply is built after the transaction ends; for code "1" it describes the
                ' queued record that was applied, not the submitted one.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                Return StrLclRet
            End If
        Catch ex As Exception
            ' Rolls back the open transaction before rethrowing; the Finally then closes the
            ' connection on this path too.
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try

    End Function

#End Region
#Region "FnFetchFrmDB"

    ''' <summary>
    ''' Loads data for the screen according to evOprtnTag (M, N, G, U, H or V). A connection is
    ''' opened but no transaction is begun, and the Finally always closes it. Tags that match no
    ''' branch, and paths that skip every Return, leave the caller with Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrMainEvent As String = ""
            colparam = New Microsoft.VisualBasic.Collection
            Dim dtaltbrs As New DataTable

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            StrMainEvent = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strDispFields = ds.Tables("BRS_tInstEnt").Rows(0).Item("BrID")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrID
            strScrMnVal = ds.Tables("BRS_tInstEnt").Rows(0).Item("BrID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0).Item("PrdID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0).Item("PrdID")
            strbrid = ds.Tables("BRS_tInstEnt").Rows(0).Item("BrID")
            strprdid = ds.Tables("BRS_tInstEnt").Rows(0).Item("PrdID")
            stracctid = ds.Tables("BRS_tInstEnt").Rows(0).Item("PrdID")
            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' The queue component is initialised before any queue lookups in the branches below.
            objuna.FuncInitComp()
            If StrMainEvent = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' Status "0" from key validation parses the validator's XML back into ds and
                ' ColnEntVar and returns that array; "-1" continues to the lookup.
                StrLclRet = objBL.FnKeyFieldValdtion(struniqueid, strXml)
                If StrLclRet(0) = "0" Then
                    objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg, "")
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    StrLRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                    ' Queue status "6" adds message P010 and returns the submitted data.
                    If StrLRet(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", "en-US", "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    ElseIf Not StrLRet(0) = "0" Then
                        ' Any queue status other than "0" or "6" means a queued copy is shown: its
                        ' screen XML sits in row 0, column 0, and the listed fields overwrite the
                        ' first table of ds, so both must have these columns.
                        dsreturn = objTDll.FnXMLToDS(StrLRet(1), "")
                        dss1 = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0).Item(0), "")
                        ds.Tables(0).Rows(0).Item("BrID") = dss1.Tables(0).Rows(0).Item("BrID")
                        ds.Tables(0).Rows(0).Item("PrdID") = dss1.Tables(0).Rows(0).Item("PrdID")
                        ds.Tables(0).Rows(0).Item("PrdID") = dss1.Tables(0).Rows(0).Item("PrdID")
                        ds.Tables(0).Rows(0).Item("OBnkID") = dss1.Tables(0).Rows(0).Item("OBnkID")
                        ds.Tables(0).Rows(0).Item("OBrID") = dss1.Tables(0).Rows(0).Item("OBrID")
                        ds.Tables(0).Rows(0).Item("AcctName") = dss1.Tables(0).Rows(0).Item("AcctName")
                        ds.Tables(0).Rows(0).Item("SigAuthority") = dss1.Tables(0).Rows(0).Item("SigAuthority")
                        ds.Tables(0).Rows(0).Item("BnkAcctID") = dss1.Tables(0).Rows(0).Item("BnkAcctID")
                        ds.Tables(0).Rows(0).Item("AcctOpeningDate") = dss1.Tables(0).Rows(0).Item("AcctOpeningDate")
                        ds.Tables(0).Rows(0).Item("Status") = dss1.Tables(0).Rows(0).Item("Status")
                        Dim dsadd1 As New DataSet
                        Dim StrAddRet() As String
                        ' Status "-1" from the address fetch puts the stored addresses, in
                        ' attribute format, into HAddTr.
                        StrAddRet = objadd.FuncFetchAddDetail(struniqueid, strScrMnVal, "BRS", "")
                        If StrAddRet(0) = "-1" Then
                            dsadd1 = New DataSet
                            dsadd1 = objTDll.FnXMLToDS(StrAddRet(1), "")
                            ds.Tables("TBLCONTROL").Rows(0)("HAddTr") = objTDll.FnXMLInAttrFrmt(dsadd1)
                        End If

                        ' Record-status entity values are filled first; then a "-1" from
                        ' FnFetchRecStatus copies SendToEdit, LstModBy and LstModDt into the
                        ' matching entity entries, which FuncSetXMLString carries into the reply.
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, StrMainEvent, StrOprBrID, "N", "N")
                        StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables(0).Rows(0).Item("BrID"), ds.Tables(0).Rows(0).Item("PrdID"), ds.Tables(0).Rows(0).Item("PrdID"))
                        If StrLclRet(0) = "-1" Then
                            dsstat = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    Else
                        ' No queued copy, so the record is read from the main table.
                        DsSel = objTDll.FnXMLToDS(objdal.FuncBRS_sSelAcctCreation(struniqueid, strbrid, strprdid, stracctid), "")
                        If DsSel.Tables.Count > 0 Then
                            dss = DsSel.Copy

                            ' A table that belongs to ds cannot be added to another DataSet, so a
                            ' detached copy is used; it must land at index 1, which holds only
                            ' when DsSel returned exactly one table.
                            dtaltbrs = ds.Tables("TBLCONTROLDEF").Copy
                            dss.Tables.Add(dtaltbrs)


                            dss.Tables(0).TableName = "BRS_tInstEnt"
                            dss.DataSetName = "DETAIL"
                            dss.Tables(1).TableName = "TBLCONTROL"
                            dss.Tables(1).Columns(0).ColumnName = "HAddTr"


                            Dim dsadd1 As New DataSet
                            Dim StrAddRet() As String
                            StrAddRet = objadd.FuncFetchAddDetail(struniqueid, strScrMnVal, "BRS", "")
                            If StrAddRet(0) = "-1" Then
                                dsadd1 = New DataSet
                                dsadd1 = objTDll.FnXMLToDS(StrAddRet(1), "")
                                dss.Tables("TBLCONTROL").Rows(0)("HAddTr") = objTDll.FnXMLInAttrFrmt(dsadd1)
                            End If

                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, StrMainEvent, StrOprBrID, "N", "N")
                            StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables(0).Rows(0).Item("BrID"), dss.Tables(0).Rows(0).Item("PrdID"), dss.Tables(0).Rows(0).Item("PrdID"))
                            If StrLclRet(0) = "-1" Then
                                dsstat = objthedll.FnXMLToDS(StrLclRet(1), "")
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                            StrLclRet(0) = "-1"
                        Else
                            ' With no table returned, the submitted data is echoed back with
                            ' status "-1".
                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        End If
                    End If
                End If
                Return StrLclRet

                ''''' THIS CASE IS FOR NEWMODE 
            ElseIf StrMainEvent = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                strbrid = ds.Tables("BRS_tInstEnt").Rows(0).Item("BrID")
                Dim strseqNo As String
                ' Each call advances the "BRS1" sequence for the branch, consuming one value even
                ' when nothing is saved.
                strseqNo = FuncGenCode(struniqueid, "BRS1", strbrid)
                strbrid = ds.Tables("BRS_tInstEnt").Rows(0).Item("BrID")
                strprdid = ds.Tables("BRS_tInstEnt").Rows(0).Item("PrdID")

                stracctid = strbrid & strprdid & strseqNo
                stracctid = ds.Tables("BRS_tInstEnt").Rows(0).Item("PrdID")
                ' Status "-1" copies five values from row 0 of the returned "Table" into the OLD
                ' columns of Lon_select, which must exist in the parsed screen.
                Ret = objdal.FuncLON_sSelMIS(struniqueid, stracctid)
                If Ret(0) = "-1" Then
                    dsdraft = objTDll.FnXMLToDS(Ret(1), "")
                    ds.Tables("Lon_select").Rows(0).Item("OCCOLD") = dsdraft.Tables("Table").Rows(0).Item("occup")
                    ds.Tables("Lon_select").Rows(0).Item("IIROLD") = dsdraft.Tables("Table").Rows(0).Item("SANC_IIR")
                    ds.Tables("Lon_select").Rows(0).Item("NETOLD") = dsdraft.Tables("Table").Rows(0).Item("incomeapp")
                    ds.Tables("Lon_select").Rows(0).Item("PRIMEOLD") = dsdraft.Tables("Table").Rows(0).Item("Purpose")
                    ds.Tables("Lon_select").Rows(0).Item("LTVOLD") = dsdraft.Tables("Table").Rows(0).Item("SANC_LCR")
                End If
                ' Both statuses return at once; a status other than "0" or "-1" falls out of the
                ' branch and the caller receives Nothing.
                StrLclRet = objBL.FnKeyFieldValdtion(struniqueid, strXml)
                If StrLclRet(0) = "0" Then
                    objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg, "")
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If


            ElseIf StrMainEvent = "G" Then
                ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' The draft row's column 0 holds the saved screen XML; its key is restamped so
                ' that a later GF save updates the same draft. With no rows, control falls through
                ' and the caller receives Nothing.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")
                If (dsdraft.Tables(0).Rows.Count > 0) Then

                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                    Return StrLclRet
                End If
            ElseIf StrMainEvent = "U" Then
                ' The reply is built from the queued copy found by strPKID rather than from the
                ' submitted message, while the composite key for the status lookup still comes
                ' from the submitted data.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")


                strScrMnVal = ds.Tables("BRS_tInstEnt").Rows(0).Item("BrID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0).Item("PrdID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0).Item("PrdID")
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, StrMainEvent, StrOprBrID, "N", "N")
                StrLclRet = objdal.FnFetchRecStatus(struniqueid, dssnew.Tables(0).Rows(0).Item("BrID"), dssnew.Tables(0).Rows(0).Item("PrdID"), dssnew.Tables(0).Rows(0).Item("PrdID"))
                If StrLclRet(0) = "-1" Then
                    dsstat = objthedll.FnXMLToDS(StrLclRet(1), "")
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                End If

                StrLclRet(0) = "-1"
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)
                Return StrLclRet

            ElseIf StrMainEvent = "H" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' Reads the record by strPKID and appends BrID, PrdID and AcctID from the
                ' submitted message as extra columns; TBLCONTROL is copied in only when the
                ' address fetch succeeds. With no tables, StrLclRet is returned as this instance
                ' last left it.
                DsSel = objTDll.FnXMLToDS(objdal.FuncBRS_sSelAcctCreation_H(struniqueid, strPKID), "")
                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy
                    FnAssignToDS(dss, "BrID", strbrid)
                    FnAssignToDS(dss, "PrdID", strprdid)
                    FnAssignToDS(dss, "AcctID", stracctid)
                    dss.Tables(0).TableName = "BRS_tInstEnt"
                    dss.DataSetName = "DETAIL"

                    Dim dsadd1 As New DataSet
                    Dim StrAddRet() As String
                    StrAddRet = objadd.FuncFetchAddDetail(struniqueid, strScrMnVal, "BRS", "")
                    If StrAddRet(0) = "-1" Then
                        dsadd1 = New DataSet
                        dsadd1 = objTDll.FnXMLToDS(StrAddRet(1), "")

                        dss.Tables.Add(ds.Tables("TBLCONTROL").Copy)
                        dss.Tables("TBLCONTROL").Rows(0)("HAddTr") = objTDll.FnXMLInAttrFrmt(dsadd1)
                    End If

                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, StrMainEvent, StrOprBrID, "N", "N")
                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables(0).Rows(0).Item("BrID"), dss.Tables(0).Rows(0).Item("PrdID"), dss.Tables(0).Rows(0).Item("PrdID"))
                    If StrLclRet(0) = "-1" Then
                        dsstat = objthedll.FnXMLToDS(StrLclRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                End If
                Return StrLclRet


            ElseIf StrMainEvent = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                StrLclRet = objBL.FnKeyFieldValdtion(struniqueid, strXml)
                ' The validator's XML is parsed into ds before its status is checked, so on both
                ' paths ds reflects the validated message.
                objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg, "")
                If StrLclRet(0) = "0" Then
                    objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg, "")
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then

                    ' On a found record, P001 is appended before the address and status details
                    ' are added; with no tables the reply carries P019 and status "0".
                    DsSel = objTDll.FnXMLToDS(objdal.FuncBRS_sSelAcctCreationVW(struniqueid, strbrid, strprdid, stracctid), "")
                    If DsSel.Tables.Count > 0 Then
                        dss = DsSel.Copy
                        dss.Tables(0).TableName = "BRS_tInstEnt"
                        dss.DataSetName = "DETAIL"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")

                        Dim dsadd1 As New DataSet
                        Dim StrAddRet() As String
                        StrAddRet = objadd.FuncViewAddDetail(struniqueid, strScrMnVal, "BRS", "")
                        If StrAddRet(0) = "-1" Then
                            dsadd1 = New DataSet
                            dsadd1 = objTDll.FnXMLToDS(StrAddRet(1), "")

                            dss.Tables("TBLCONTROL").Rows(0)("HAddTr") = objTDll.FnXMLInAttrFrmt(dsadd1)
                        End If

                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, StrMainEvent, StrOprBrID, "N", "N")
                        StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables(0).Rows(0).Item("BrID"), dss.Tables(0).Rows(0).Item("PrdID"), dss.Tables(0).Rows(0).Item("PrdID"))
                        If StrLclRet(0) = "-1" Then
                            dsstat = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                    Else
                        StrLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")

                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    End If

                    Return StrLclRet
                End If


            End If


        Catch ex As Exception

            Throw

        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

#End Region
#Region "FnDeleteFrmDB"

    ''' <summary>
    ''' Deletes the record and its queued entries in one transaction for mode "D".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()


        Try

            Dim dss As DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StringXml = objthedll.FnDSToXML(ds)
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strDispFields = ds.Tables("BRS_tInstEnt").Rows(0).Item("BrID")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrID
            strbrid = ds.Tables("BRS_tInstEnt").Rows(0).Item("BrID")
            strprdid = ds.Tables("BRS_tInstEnt").Rows(0).Item("PrdID")
            stracctid = ds.Tables("BRS_tInstEnt").Rows(0).Item("PrdID")

            strScrMnVal = ds.Tables("BRS_tInstEnt").Rows(0).Item("BrID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0).Item("PrdID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0).Item("PrdID")

            passval = objTDll.FnDSToXML(ds)

            strconn = objBbkConfig.GetCnStr
            StrRet(0) = "-1"
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)


            ' The transaction begins before the mode is tested, and TxnFlag stays True until a
            ' commit or rollback inside "D"; any other mode leaves it True, so the Finally rolls
            ' back.
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UTLReadCommitted)
            TxnFlag = True
            dss = New DataSet
            dss = objthedll.FnXMLToDS(passval, "")
            strXML = objthedll.FnDSToXML(dss)
            Select Case mode

                Case "D"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' A "-1" from the BL check deletes queued entries and then the record; any
                    ' other result falls back to FnBRSAcctCreationChk, whose "-1" deletes only the
                    ' record.
                    StrLclRet = objBL.FnChkDelBRSAcctCreation(struniqueid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FuncBRS_sDelAcctCreation(struniqueid, XMLStr, strbrid, strprdid, stracctid)
                            If StrLclRet(0) = "-1" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                                StrLclRet(1) = strerrmsg
                            Else
                                ' On a failed delete the data layer's message becomes the reply
                                ' message and the status becomes "0", which leads to rollback
                                ' below.
                                strerrmsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If

                    Else
                        StrLclRet(0) = objdal.FnBRSAcctCreationChk(struniqueid, strbrid, strprdid, stracctid)
                        If StrLclRet(0) = "-1" Then


                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FuncBRS_sDelAcctCreation(struniqueid, XMLStr, strbrid, strprdid, stracctid)
                                If StrLclRet(0) = "-1" Then
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                                    StrLclRet(1) = strerrmsg
                                Else
                                    strerrmsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        End If

                    End If
                    ' Clearing TxnFlag after the commit or rollback stops the Finally from ending
                    ' the transaction a second time.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(struniqueid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(struniqueid)
                        TxnFlag = False
                    End If
            End Select

            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            StrRet(1) = StrLclRet(1)
            ' StrRet's first element is the "-1" set before the transaction began; only the
            ' message XML is copied into it.
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            If TxnFlag Then

                objDATxn.FuncRollbackTransaction(struniqueid)

            End If
            objDATxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns list-item XML for strPurpose; the message is parsed only to build the request key
    ''' from entity values.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String
        Dim dsCaption As New DataSet
        objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsCaption, strerrmsg, _ScrXmlSchema)
        Try
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StringXml = objthedll.FnDSToXML(dsCaption)
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            dsCaption = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(dsCaption)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets evTASKNAME from the IsParent flag in the first table's row 0 and returns the rebuilt
    ''' message; no database is touched.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False) As Object
        '' StrRet(0) = Sucess        
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        If ds.Tables(0).Rows(0).Item("IsParent") = True Then
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
        Else
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
        End If

        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrRet
    End Function
    ''' <summary>
    ''' Passed to objBL before validation and checks; set it before calling the entry points.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' Passed to every parse and to objBL and objdal, so it must be set before any public method
    ''' runs.
    ''' </summary>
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
    ''' <summary>
    ''' An empty value turns off the parent queue handling in the MC branch of FnSetToDB.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId

        End Get
        Set(ByVal Value As String)

            _ParentMnuId = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as the parent's queue entry when the MC branch inserts one for ParentMnuId.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML

        End Get
        Set(ByVal Value As String)

            _ParentXML = Value
        End Set
    End Property
#Region "Sequence Generator"
    Public Function FuncGenAcctID(ByVal strunqid As String, ByVal strPurpose As String) As String
        Try
            Dim dsupd, DsSel As New DataSet
            Dim strseq As String
            Dim strVal As String
            With objSeqGen
                ' Reads the next value for the purpose with an empty branch, writes it back
                ' through SetNextValue, and returns the Value from that reply, not the value read.
                ' With no table or row, the function returns Nothing.
                dsupd = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, ""), "")
                If dsupd.Tables.Count > 0 Then
                    If dsupd.Tables(0).Rows.Count > 0 Then
                        strVal = dsupd.Tables(0).Rows(0).Item("Value")
                        DsSel = objthedll.FnXMLToDS(.SetNextValue(strunqid, strVal, strPurpose, "", ""), "")
                        Return DsSel.Tables(0).Rows(0).Item("Value")
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
#End Region

#Region "Assign dataset values to xml string"


    ''' <summary>
    ''' Stamps audit and approval columns onto one address row's XML and returns it in attribute
    ''' format; it reads the class fields struniqueid and strMnuid, so a public method must set them
    ''' first.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim dsAdds As New DataSet
            Dim tblNewAdds As New DataTable
            Dim strstr As String
            Dim StrRet(2) As String
            dsAdds = objTDll.FnXMLToDS(strAddsXml, "")
            ' For NC and GC, approval-check status "0" marks the row approved by "Auto" with the
            ' access date; any other status leaves it pending with SENDTOEDIT "Y". Both cases set
            ' PURPOSE, ID and SUBID.
            If Oprtn = "NC" Or Oprtn = "GC" Then
                StrRet = objuna.FnChkApprv(struniqueid, strMnuid)
            
                If StrRet(0) = "0" Then
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsAdds, "APPROVE", "Y")
                    FnAssignToDS(dsAdds, "REJECT", "N")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsAdds, "APPROVE", "N")
                    FnAssignToDS(dsAdds, "REJECT", "")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsAdds, "PURPOSE", Purp)
                FnAssignToDS(dsAdds, "ID", KeyFldID)
                FnAssignToDS(dsAdds, "SUBID", SubID)
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsAdds, "LSTMODBY", AccessdBy)
                FnAssignToDS(dsAdds, "LSTMODDT", AccessdDt)
            Else
                ' Approval sets APPROVE "Y" either way; only approval-check status "0" also
                ' records "Auto" and the date. Oprtn values other than NC, GC, MC and A get only
                ' the creation columns.
                If Oprtn = "A" Then
                    StrRet = objuna.FnChkApprv(struniqueid, strMnuid)
                    If StrRet(0) = "0" Then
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
            End If
            ' Every Oprtn gets these two columns; since each column is added fresh, input that
            ' already has any stamped column throws DuplicateNameException.
            FnAssignToDS(dsAdds, "CRTDBY", AccessdBy)
            FnAssignToDS(dsAdds, "CRTDDT", AccessdDt)


            strstr = objTDll.FnXMLInAttrFrmt(dsAdds)
            Return strstr
        Catch ex As Exception
            Throw
        End Try
    End Function
    '''''''''''for code generation 
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsupd As New DataSet
            Dim DsSel As New DataSet
            Dim strseq As String
            Dim strVal As String
            With objSeqGen
                ' Reads the next value for the purpose and branch and writes it back through
                ' SetNextValue, then returns the value read. With no table or row, the function
                ' returns Nothing.
                dsupd = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID), "")
                If dsupd.Tables.Count > 0 Then
                    If dsupd.Tables(0).Rows.Count > 0 Then
                        strVal = dsupd.Tables(0).Rows(0).Item("Value")
                        DsSel = objthedll.FnXMLToDS(.SetNextValue(struniqueid, strVal, strPurpose, "", strBrID), "")
                        Return strVal
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsUpd As New DataSet
            Dim DsSel As New DataSet
            With objSeqGen
                ' Mid takes six characters from position 7, so "ABCDEF000123" yields "000123". The
                ' sequence's Value is returned when Changed is not "0"; otherwise the input is
                ' returned unchanged.
                DsSel = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, Mid(strCurVal, 7, 6), strPurpose, "", strBrID), "")
                If DsSel.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    Return DsSel.Tables(0).Rows(0).Item("Value")
                Else
                    Return strCurVal
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column to the first table and sets it on row 0; the table needs that row, and
    ''' a name already present throws DuplicateNameException.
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

    Function GETRiskRateom(ByVal UniqueId As String, ByVal TXTPrdID As String, ByVal TXTAmtReq As String, ByVal TXTCusID As String, ByVal TXTTotMonInc As String, ByVal TXTTotMonDed As String, ByVal TXTProjCost As String, ByVal TXTFinDis As String, ByVal TXTbantxn As String, ByVal TXTprim As String, ByVal TXTperf As String, ByVal TXTmod As String)
        Try
            ' Passes every argument straight to the data layer's risk-rate call and returns its
            ' result unchanged.
            Return objdal.GetRiskRate(UniqueId, TXTPrdID, TXTAmtReq, TXTCusID, TXTTotMonInc, TXTTotMonDed, TXTProjCost, TXTFinDis, TXTbantxn, TXTprim, TXTperf, TXTmod)
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
