' Runs the server side of a risk assessment screen: it initialises the screen, saves in several
' operation modes, fetches records, deletes, lists items and answers one UI event. Each public
' entry point first parses the incoming screen XML into the shared ColnEntVar collection and a
' dataset. It then builds a per-call key, struniqueid, from the menu ID, user ID and timestamp.
' Save, fetch and delete open a connection under that key. Save and delete run their writes inside
' one ReadCommitted transaction and close the connection in Finally. Results go back as a string
' array, with a status code in element 0 and the response XML in element 1. Almost all working
' values live in instance fields, so overlapping calls on one instance overwrite each other's
' state.
Option Strict Off
Imports System.Data.SqlClient
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
Imports WELNONO.BL_Loans
Imports WELNONO.DAL_Loans

''' <summary>
''' Datasets such as ds, dss and dsadd are fields that outlive a call. Each entry point refills ds
''' from its input XML before reading it, but other fields keep values from earlier calls unless a
''' branch resets them.
''' </summary>
Public Class OM_RiskAssessment
    Private objBbkConfig As New CBS_Config
    Private mode As String
    Private objBL As New BL_RiskAssessment
    Private objdal As New DAL_Loans.DAL_RiskAssessment
    Private strerrmsg As String
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Private strconn As String
    Private ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Private objTDll As New StrManip
    Private objthedll As New StrManip
    Private objdraft As New DAL_Draft
    Private objuna As New TTUnAuthorized
    Private passval As String
    ''' <summary>
    ''' Declared with upper bound 2, so each of these arrays has three slots. Only indexes 0 and 1
    ''' are read or written in this class.
    ''' </summary>
    Private StrRet(2) As String
    Private StrLRet(2) As String
    Private StrLclRet(2) As String
    Private objWELNONOGEN As New clsWELNONOGEN
    Private objXMLMsg As New clsXMLMessage
    Private strScreen As String
    Private strCrtdBy As String
    Private strCrtdDt As String
    ''' <summary>
    ''' Key under which objtxn and objDATxn track the connection and transaction. Every begin,
    ''' commit, rollback and close call for one request must pass the same value.
    ''' </summary>
    Private struniqueid As String
    Private strMnuid As String
    ''' <summary>
    ''' Screen key in the form BrID|PrdID|AcctID. It identifies the record in the unauthorised
    ''' queue, the draft store and the address store.
    ''' </summary>
    Private strScrMnVal As String
    Private strTblName As String
    Private strlang As String
    Private strtxnflag As String
    Private strCrtdDtTm As String
    Private strapprove As String
    Private strPKID As String
    Private strDispFields As String
    Private StringXml As String
    Private strscreenxml As String
    Private StrOprBrID As String
    Private strbrid As String
    Private strprdid As String
    Private stracctid As String
    Private strseqNo As String
    Private StrOccold As String
    Private strIirold As String
    Private strNetold As String
    Private strPrimeold As String
    Private strltvold As String
    Private strPrdtID(2) As String
    Private strMsgID As String
    Private objtxn As New DAComCon
    Private objDATxn As New DAComCon
    Private objSeqGen As New DAComCon_SeqCreator
    Private tranmode1 As Boolean
    Private tranmode2 As Boolean
    Private TxnFlag As Boolean
    Dim Ret(2) As String
    ''' <summary>
    ''' Failure flag for the current save. Any failed step sets it to True, and at the end of a
    ''' branch True means rollback and False means commit.
    ''' </summary>
    Private EFlag As Boolean
    Private strXML As String
    Private strretval As String
    Private StrMsgParam As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Private straddxml As String
    Private dsAddRef As New DataSet
    Private dsadd, dsAddUpd As New DataSet
    Private dradd As DataRow
    Private stradd As String
    Private count, i, j As Integer
    Private StrAddRet(2) As String
    Private StrCommitFld As String 'if commit fld n no problem
    Private objadd As New DAL_Address
    Private dsby As New DataSet
    Private ds1 As New DataSet
    Private dss1 As New DataSet
    Private dssupd As New DataSet
    Private Dsparam As New DataSet
    Private dsdraft As New DataSet
    Dim ds, dss, dshdr, dssnew As New DataSet
    Private dsstat As New DataSet
    Private dsreturn As DataSet
    Private DsSel As New DataSet
    Private dsDesc As New DataSet
    Private dsobj As New DataSet
    Private colparam As Collection
    ''' <summary>
    ''' Environment values decoded from the screen XML, read through FnRtnEntColValue with keys such
    ''' as evBrId or evUsrId. They are written back into every response by FuncSetXMLString.
    ''' </summary>
    Private ColnEntVar() As Collection

    ''' <summary>
    ''' Prepares a fresh screen. It overrides the operating branch, default branch and business date
    ''' with the user's session values and returns the updated XML with status "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim ObjDataSet As New DataSet
            Dim StrReturnArr(2) As String
            ObjDataSet.DataSetName = "DETAIL"
            ' The first parse applies the screen schema and fills both ColnEntVar and ObjDataSet.
            ' The second parse passes no schema.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ObjDataSet, strerrmsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXml, dshdr, ObjDataSet, strerrmsg)
            'Assigning OprBrID of Screen Session by User's Current Branch ID
            ObjDataSet.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            'Assigning Screen's Defualt Branch ID by User's Current Branch ID
            ObjDataSet.Tables("BRS_tInstEnt").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            'Assigning Business Date of Screen Session by User's Current Business Date
            ObjDataSet.Tables("TBLCONTROL").Rows(0)("BusnsDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' New screens start with the address section editable.
            ObjDataSet.Tables("TBLCONTROL").Rows(0)("AddressRO") = "N"
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Builds the connection key from the menu, user and timestamp with spaces removed. For
            ' example, menu "MNU", user "USR" and timestamp "X Y" give "MNUUSRXY".
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            StrReturnArr(0) = "-1"
            ' Serialises the environment values and the modified dataset back into one XML string
            ' for the screen.
            StrReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ObjDataSet, strerrmsg)
            Return StrReturnArr
        Catch Ex As Exception
            Throw
        End Try
    End Function
    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' The schema set here is passed to FuncGetXMLString in every entry point and copied onto objBL
    ''' and objdal before they validate or update.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    ''' <summary>
    ''' Saves the screen according to the operation tag in evOprtnTag. NC and GC create a record, MC
    ''' modifies one, NF and GF insert or update a draft, R rejects a pending change and A approves
    ''' one. Each branch returns its own status array. A tag outside these falls through and the
    ''' function returns Nothing, though the connection is still closed in Finally.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try
            ' Reset at the start because the flag is a field and would otherwise carry a failure
            ' over from an earlier call.
            EFlag = False
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' Primary key of the record being edited, taken from the hidden control-definition
            ' table. Draft updates, master updates and approvals use it.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' The branch ID doubles as the display value stored with queue and draft entries.
            strDispFields = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            'Making Branch ID equal to OprBrID
            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrID

            stracctid = ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")
            passval = objTDll.FnDSToXML(ds)
            ' For example, BrID "001", PrdID "LN" and AcctID "123" give the screen key
            ' "001|LN|123".
            strScrMnVal = ds.Tables("BRS_tInstEnt").Rows(0)("BrID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("PrdID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")

            passval = objTDll.FnDSToXML(ds)

            strconn = objBbkConfig.GetCnStr
            ' Opens the connection under struniqueid. The Finally block closes it whichever branch
            ' runs or throws.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            If (mode = "NC" Or mode = "GC") Then 'Checks the Add Mode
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
                    strbrid = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
                    strscreenxml = objTDll.FnDSToXML(ds)
                    ' Draws the next "RISK" sequence value for the branch. That value becomes the
                    ' key for both the new record and its unauthorised queue entry.
                    strseqNo = FuncGenCode(struniqueid, "RISK", strbrid)
                    StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                    ' The transaction starts only after the sequence value is drawn.
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' The insert receives the raw input XML, not the modified ds.
                    StrLclRet = objdal.FuncBRS_sINSAcctCreation(struniqueid, strseqNo, strXml, allowoverride)
                    ' On success the new record is also queued as unauthorised, with the screen
                    ' XML snapshot taken above, and the P006 message is returned. On failure the
                    ' transaction is rolled back and the DAL's array is returned as it is.
                    If (StrLclRet(0) = "-1") Then
                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strseqNo, strCrtdBy, strCrtdDt, strscreenxml)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTDll.FNReadResource("P006", strlang, "MSG"))
                        'Instantiates the Error Message Process
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                End If
                Return StrLclRet
            ElseIf (mode = "MC") Then 'Checks the Edit Mode
                ' A fresh dataset, so the ITEMDET table added later in this branch cannot clash
                ' with one left from an earlier call.
                dsadd = New DataSet
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                objBL.FuncInitComp()

                ' A status of "0" leads to the direct path, where the master record and addresses
                ' are updated at once. The same status makes FnAssignAddsToDS stamp new addresses
                ' as automatically approved. Any other status routes the change through the
                ' unauthorised queue.
                StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)

                ' One transaction spans the master update, the address write and any queue writes,
                ' so the final commit or rollback treats them as a unit.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                If (StrLclRet(0) = "0") Then
                    dsby = ds.Copy
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                    ' Any status other than "0" leaves EFlag alone. Only an explicit "0" marks the
                    ' update as failed.
                    StrLclRet = objdal.FuncBRS_sUpdAcctCreation(struniqueid, strPKID, strXml, allowoverride)

                    If (StrLclRet(0) = "0") Then
                        EFlag = True
                    End If
                    'adding the addresses
                    dsAddUpd = ds.Copy
                    ' The first column of the control row carries the address list as an XML
                    ' string.
                    straddxml = dsAddUpd.Tables("TBLCONTROL").Rows(0)(0)
                    ' Parsing, converting to element format and parsing again turns each address
                    ' into a row of Tables(0), with its fields as columns.
                    dsAddRef = objTDll.FnXMLToDS(straddxml)
                    straddxml = objTDll.FnXMLInEltFrmt(dsAddRef)
                    dsAddRef = objTDll.FnXMLToDS(straddxml)
                    ' A single-row staging table. Each address is copied into its one row,
                    ' serialised, stamped and appended to stradd.
                    dsadd.Tables.Add("ITEMDET")
                    dradd = dsadd.Tables("ITEMDET").NewRow
                    dsadd.Tables("ITEMDET").Rows.Add(dradd)
                    stradd = ""
                    For count = 0 To dsAddRef.Tables(0).Rows.Count - 1
                        For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                            ' Columns are added only while handling the first address. Adding the
                            ' same names again would make Columns.Add throw a duplicate-name
                            ' exception.
                            If count = 0 Then
                                dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                            End If
                            dsadd.Tables("ITEMDET").Rows(0)(j) = dsAddRef.Tables(0).Rows(count)(j)
                        Next
                        straddxml = objTDll.FnXMLInAttrFrmt(dsadd)
                        ' Each fragment comes back wrapped in its own NewDataSet root.
                        StringXml = FnAssignAddsToDS("BRS", strScrMnVal, "1", straddxml, strCrtdDtTm, strCrtdBy, mode)
                        stradd = stradd + StringXml
                    Next
                    ' Strips every per-fragment root and wraps the whole once. For example,
                    ' "<NewDataSet><a/></NewDataSet><NewDataSet><b/></NewDataSet>" becomes
                    ' "<NewDataSet><a/><b/></NewDataSet>".
                    stradd = Replace(stradd, "<NewDataSet>", "")
                    stradd = Replace(stradd, "</NewDataSet>", "")
                    stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                    ' Writes all addresses in one call inside the open transaction. The direct and
                    ' first queued paths pass "Y", while the path that updates an existing queue
                    ' entry passes "N".
                    StrAddRet = objadd.FuncSetToDB(struniqueid, stradd, "Y")
                    ' Any status other than "-1" from the address store counts as failure.
                    If (StrAddRet(0) <> "-1") Then
                        StrCommitFld = "0"
                        EFlag = True
                    End If
                Else
                    ' Snapshot of the screen that is stored as the queue entry's payload.
                    strscreenxml = objTDll.FnDSToXML(ds)

                    ' A status of "0" leads to creating a new queue entry, and any other status to
                    ' updating the existing one. The same status rule sends FnFetchFrmDB down its
                    ' pending-data path on any value other than "0".
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                    If (StrRet(0) = "0") Then
                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        ' This path also applies the update and the addresses to the master record
                        ' before it writes the queue entry.
                        StrLclRet = objdal.FuncBRS_sUpdAcctCreation(struniqueid, strPKID, strXml, allowoverride)

                        If (StrLclRet(0) = "0") Then
                            EFlag = True
                        End If
                        'adding the addresses
                        dsAddUpd = ds.Copy
                        straddxml = dsAddUpd.Tables("TBLCONTROL").Rows(0)(0)
                        dsAddRef = objTDll.FnXMLToDS(straddxml)
                        straddxml = objTDll.FnXMLInEltFrmt(dsAddRef)
                        dsAddRef = objTDll.FnXMLToDS(straddxml)
                        dsadd.Tables.Add("ITEMDET")
                        dradd = dsadd.Tables("ITEMDET").NewRow
                        dsadd.Tables("ITEMDET").Rows.Add(dradd)
                        stradd = ""
                        For count = 0 To dsAddRef.Tables(0).Rows.Count - 1
                            For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                If count = 0 Then
                                    dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                End If
                                dsadd.Tables("ITEMDET").Rows(0)(j) = dsAddRef.Tables(0).Rows(count)(j)
                            Next
                            straddxml = objTDll.FnXMLInAttrFrmt(dsadd)
                            StringXml = FnAssignAddsToDS("BRS", strScrMnVal, "1", straddxml, strCrtdDtTm, strCrtdBy, mode)
                            stradd = stradd + StringXml
                        Next
                        stradd = Replace(stradd, "<NewDataSet>", "")
                        stradd = Replace(stradd, "</NewDataSet>", "")
                        stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                        StrAddRet = objadd.FuncSetToDB(struniqueid, stradd, "Y")
                        If (StrAddRet(0) <> "-1") Then
                            StrCommitFld = "0"
                            EFlag = True
                        End If
                        ' When a parent screen is set and has no queue entry, the parent's XML is
                        ' queued first. This screen's entry is added only if that insert returns
                        ' "-1". If the parent already has an entry, or no parent is set, only this
                        ' screen's entry is inserted.
                        If (_ParentMnuId <> "") Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)
                            If (StrLclRet(0) = "0") Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, _ParentXML)
                                If (StrLclRet(0) = "0") Then
                                    EFlag = True
                                End If
                                If (StrLclRet(0) = "-1") Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                    If (StrLclRet(0) = "0") Then
                                        EFlag = True
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                If (StrLclRet(0) = "0") Then
                                    EFlag = True
                                End If
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                            If (StrLclRet(0) = "0") Then
                                EFlag = True
                            End If
                        End If
                    Else
                        ' A pending entry already exists, so its payload is replaced instead of a
                        ' second entry being inserted.
                        StrLclRet = (objuna.FnUpdateUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt))
                        If (StrLclRet(0) = "0") Then
                            EFlag = True
                        End If
                        'Added for address 
                        dsAddUpd = ds.Copy
                        ' HAddTr holds the address list. Rows marked "I" are relabelled "U", and
                        ' the rewritten list is stored back into the control row before it is read
                        ' again below.
                        stradd = dsAddUpd.Tables("TBLCONTROL").Rows(0)("HAddTr")
                        dsAddUpd = objTDll.FnXMLToDS(stradd)
                        dsAddUpd.Tables(0).TableName = "ITEMDET"
                        For i = 0 To dsAddUpd.Tables("ITEMDET").Rows.Count - 1
                            If dsAddUpd.Tables("ITEMDET").Rows(i)("STATUS") = "I" Then
                                dsAddUpd.Tables("ITEMDET").Rows(i)("STATUS") = "U"
                            End If
                        Next
                        stradd = objTDll.FnXMLInAttrFrmt(dsAddUpd)
                        ds.Tables("TBLCONTROL").Rows(0)("HAddTr") = stradd
                        dsAddUpd = ds.Copy
                        straddxml = dsAddUpd.Tables("TBLCONTROL").Rows(0)("HAddTr")
                        dsAddRef = objTDll.FnXMLToDS(straddxml)
                        straddxml = objTDll.FnXMLInEltFrmt(dsAddRef)
                        dsAddRef = objTDll.FnXMLToDS(straddxml)
                        dsadd.Tables.Add("ITEMDET")
                        dradd = dsadd.Tables("ITEMDET").NewRow
                        dsadd.Tables("ITEMDET").Rows.Add(dradd)
                        stradd = ""
                        For count = 0 To dsAddRef.Tables(0).Rows.Count - 1
                            For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                If count = 0 Then
                                    dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                End If
                                ' Only rows whose STATUS is "I" are copied into the staging row.
                                ' Other rows leave it unchanged.
                                If (dsAddRef.Tables("ITEMDET").Rows(count)("STATUS") = "I") Then
                                    If (dsadd.Tables("ITEMDET").Rows.Count < 1) Then
                                        dradd = dsadd.Tables("ITEMDET").NewRow
                                        dsadd.Tables("ITEMDET").Rows.Add(dradd)
                                    End If
                                    dsadd.Tables("ITEMDET").Rows(0)(j) = dsAddRef.Tables(0).Rows(count)(j)
                                End If
                            Next
                            If (dsadd.Tables("ITEMDET").Rows.Count > 0) Then
                                straddxml = objTDll.FnXMLInAttrFrmt(dsadd)
                                ' These fragments are stamped as a new-create operation and keyed
                                ' by the screen key, as in the other branches.
                                StringXml = FnAssignAddsToDS("BRS", strScrMnVal, "1", straddxml, strCrtdDtTm, strCrtdBy, "NC")
                                stradd = stradd + StringXml
                            End If
                        Next
                        stradd = Replace(stradd, "<NewDataSet>", "")
                        stradd = Replace(stradd, "</NewDataSet>", "")
                        stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                        StrAddRet = objadd.FuncSetToDB(struniqueid, stradd, "N")
                        If (StrAddRet(0) <> "-1") Then
                            StrCommitFld = "0"
                            EFlag = True
                        End If
                    End If
                End If
                ' The message reflects the last status written to StrLclRet and EFlag. In the
                ' direct branch that status is the master update; in the queued branches it is
                ' the queue insert or update.
                If (StrLclRet(0) = "-1") And EFlag = False Then 'Checks if Unauthorized Data is Successfully Inserted
                    ' P001 is reported only when the last status is "-1" and no earlier step
                    ' raised EFlag. Every other outcome returns E001 with status "0".
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"))
                    'Instantiates the Error Message Process
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    'Commits the Transactions
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"))
                    'Instantiates the Error Message Process
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "0"
                End If
                ' A failure in any step, including the address write, rolls back the master update
                ' and the queue writes together.
                If EFlag = True Then 'Checks the Variable EFlag, for Successfully Entering in Audit Trail Table
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If
                Return StrLclRet
            ElseIf mode = "NF" Then
                ' Stores the whole screen as a draft under the screen key, inside its own
                ' transaction.
                strscreenxml = objTDll.FnDSToXML(ds)
                ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrID
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                ' A status of "-1" gives the P005 message. Any other status gives E001 and leaves
                ' the DAL's status in element 0.
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then  'Checks if the Draft Data is Successfully Added
                    'Error Message ----> Draft Added
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"))
                    'Instantiates the Error Message Process
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    If (StrLclRet(0) = "0") Then
                        EFlag = True
                    End If
                Else 'If Draft data is not added successfully
                    'Error Message ----> Draft Not Added
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                    'Instantiates the Error Message Process
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    If (StrLclRet(0) = "0") Then
                        EFlag = True
                    End If
                End If
                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If
                Return StrLclRet
            ElseIf mode = "GF" Then
                ' Overwrites the existing draft found by strPKID with the current screen XML.
                strscreenxml = objTDll.FnDSToXML(ds)
                ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrID
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                ' A status of "0" raises EFlag so the draft update is rolled back. Any status
                ' other than "-1" reports E001.
                StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                If (StrLclRet(0) = "0") Then
                    EFlag = True
                End If
                If StrLclRet(0) = "-1" Then  'Checks if the Draft Data is Successfully Added
                    'Error Message ----> Draft Added
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"))
                    'Instantiates the Error Message Process
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else 'If Draft data is not added successfully
                    'Error Message ----> Draft Not Added
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                    'Instantiates the Error Message Process
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If
                Return StrLclRet
            ElseIf mode = "R" Then
                ' Reject runs the queue rejection and then a master update inside one transaction.
                ' The message depends only on the update's status, while either step returning "0"
                ' rolls back both.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                StrLclRet = objuna.FnReject(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                If (StrLclRet(0) = "0") Then
                    EFlag = True
                End If
                StrLclRet = objdal.FuncBRS_sUpdAcctCreation(struniqueid, strPKID, strXml, allowoverride)
                If (StrLclRet(0) = "0") Then
                    EFlag = True
                End If
                If (StrLclRet(0) = "-1") Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTDll.FNReadResource("P004", "en-US", "MSG"))
                    StrLclRet(1) = strerrmsg                   'Instantiates the Error Message Process
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"))   'Instantiates the Error Message Process
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                    ' After a commit the status is forced to "-1", even if the update returned a
                    ' value other than "0" or "-1".
                    StrLclRet(0) = "-1"
                End If
                Return StrLclRet
            ElseIf mode = "A" Then
                strtxnflag = "Y"
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                ' Status "1" means approved with the queued data in element 1, and "2" is reported
                ' as P014 and treated as success. Codes "3", "4" and "5" select their own
                ' messages. Every code other than "1" or "2" raises EFlag and causes a rollback.
                StrLclRet = objuna.FnApprove(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strCrtdBy, strCrtdDt)
                If (StrLclRet(0) <> "1") And (StrLclRet(0) <> "2") Then
                    EFlag = True
                End If
                If StrLclRet(0) = "1" Then
                    ' Column 0 of the returned row holds the queued screen XML, which becomes the
                    ' new ds. Each further column is appended to ds.Tables(0) as a new string
                    ' column with its value. For example, a returned row with three columns adds
                    ' the values of columns 1 and 2.
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1))
                    ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0))
                    ds = ds1.Copy
                    For intCol As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                        FnAssignToDS(ds, dssupd.Tables(0).Columns(intCol).ToString(), dssupd.Tables(0).Rows(0)(intCol))
                    Next
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' The master update uses XML rebuilt from the approved data, not the screen's
                    ' own input.
                    StrLclRet = objdal.FuncBRS_sUpdAcctCreation(struniqueid, strPKID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride)

                    If (StrLclRet(0) = "0") Then
                        EFlag = True
                    End If
                    ' Removes the queue entry only after the master update. Either step returning
                    ' "0" raises EFlag, and a final "-1" selects P003.
                    StrLclRet = objuna.FnDeleteUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                    If (StrLclRet(0) = "0") Then
                        EFlag = True
                    End If
                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    End If
                ElseIf StrLclRet(0) = "2" Then
                    strMsgID = "P014"
                    StrLclRet(0) = "-1"
                ElseIf StrLclRet(0) = "3" Then
                    strMsgID = "P007"
                ElseIf StrLclRet(0) = "4" Then
                    strMsgID = "V040"
                ElseIf StrLclRet(0) = "5" Then
                    strMsgID = "P008"
                End If
                ' If the code matches no case above, strMsgID keeps whatever value it held from an
                ' earlier call on this instance.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objTDll.FNReadResource(strMsgID, "en-US", "MSG"))
                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If
                ' The response carries ds, which after a code "1" approval holds the approved data
                ' and not the screen's input.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet
            End If
        Catch Ex As Exception
            ' Any exception rolls back whatever the branch had begun and is rethrown. Finally
            ' still closes the connection.
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    ''' <summary>
    ''' Loads data for the screen according to evOprtnTag. M is modify, N is new, G loads a draft, U
    ''' loads an unauthorised entry, H loads history and V uses the view. Each branch builds its own
    ''' response dataset and adds record-status values to the environment collection before
    ''' serialising. M, N and V run key-field validation first and return at once when it yields
    ''' "0". No transaction is opened, but the connection is closed in Finally.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            colparam = New Collection
            Dim dtcntdef As New DataTable
            Dim accid, mode1 As String
            Dim strSeq2 As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            accid = ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")
            mode1 = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strDispFields = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrID
            strScrMnVal = ds.Tables("BRS_tInstEnt").Rows(0)("BrID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("PrdID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")
            strbrid = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
            strprdid = ds.Tables("BRS_tInstEnt").Rows(0)("PrdID")
            stracctid = ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")
            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' Initialises the queue helper before any FnFetchFrmUnAuth or FnGETUnAuth call below.
            objuna.FuncInitComp()
            If mode1 = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' A status of "0" returns the validator's XML as the response. A status of "-1"
                ' goes on to look for pending changes.
                StrLclRet = objBL.FnKeyFieldValdtion(struniqueid, strXml)
                If (StrLclRet(0) = "0") Then
                    objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf (StrLclRet(0) = "-1") Then
                    StrLRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                    ' Status "6" reports P010 and returns the screen unchanged, with the status
                    ' the validator returned.
                    If (StrLRet(0) = "6") Then 'Checks if Unauthorized Data is Available
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", "en-US", "MSG")) 'MsgID Needs to be initialized
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    ElseIf (StrLRet(0) <> "0") Then
                        dsreturn = objTDll.FnXMLToDS(StrLRet(1))
                        dss1 = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0)(0))
                        ds.Tables(0).Rows(0)("BrID") = dss1.Tables(0).Rows(0)("BrID")
                        ds.Tables(0).Rows(0)("PrdID") = dss1.Tables(0).Rows(0)("PrdID")
                        ds.Tables(0).Rows(0)("AcctID") = dss1.Tables(0).Rows(0)("AcctID")
                        ds.Tables(0).Rows(0)("OBnkID") = dss1.Tables(0).Rows(0)("OBnkID")
                        ds.Tables(0).Rows(0)("OBrID") = dss1.Tables(0).Rows(0)("OBrID")
                        ds.Tables(0).Rows(0)("AcctName") = dss1.Tables(0).Rows(0)("AcctName")
                        ds.Tables(0).Rows(0)("SigAuthority") = dss1.Tables(0).Rows(0)("SigAuthority")
                        ds.Tables(0).Rows(0)("BnkAcctID") = dss1.Tables(0).Rows(0)("BnkAcctID")
                        ds.Tables(0).Rows(0)("AcctOpeningDate") = dss1.Tables(0).Rows(0)("AcctOpeningDate")
                        ds.Tables(0).Rows(0)("Status") = dss1.Tables(0).Rows(0)("Status")

                        'added for address
                        Dim dsadd As New DataSet
                        Dim straddArr() As String
                        ' Addresses are fetched by the screen key with purpose "BRS". Only a "-1"
                        ' status replaces HAddTr, in attribute format.
                        straddArr = objadd.FuncFetchAddDetail(struniqueid, strScrMnVal, "BRS")
                        If (straddArr(0) = "-1") Then
                            dsadd = New DataSet
                            dsadd = objTDll.FnXMLToDS(straddArr(1))
                            ds.Tables("TBLCONTROL").Rows(0)("HAddTr") = objTDll.FnXMLInAttrFrmt(dsadd)
                        End If
                        'ended for address

                        'code for record status check

                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode1, StrOprBrID, "N", "N")
                        StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables(0).Rows(0)("BrID"), ds.Tables(0).Rows(0)("PrdID"), ds.Tables(0).Rows(0)("AcctID"))
                        If (StrLclRet(0) = "-1") Then
                            dsstat = objthedll.FnXMLToDS(StrLclRet(1))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0)("LstModDt"))
                        End If

                        'code for record status check
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    Else
                        ' No pending change exists, so the record is read from the master table by
                        ' branch, product and account.
                        DsSel = objTDll.FnXMLToDS((objdal.FuncBRS_sSelAcctCreation(struniqueid, strbrid, strprdid, stracctid)))
                        If (DsSel.Tables.Count > 0) Then
                            dss = DsSel.Copy
                            ' The select's tables are renamed to match the screen schema, and a
                            ' copy of the incoming control definition is appended. Tables(1) is
                            ' whichever table sits second, which is the select's second result set
                            ' if it returns one and otherwise the appended copy. That table is
                            ' renamed TBLCONTROL, with its first column named HAddTr.
                            dtcntdef = ds.Tables("TBLCONTROLDEF").Copy
                            dss.Tables.Add(dtcntdef)
                            dss.Tables(0).TableName = "BRS_tInstEnt"
                            dss.DataSetName = "DETAIL"
                            'added for address
                            dss.Tables(1).TableName = "TBLCONTROL"
                            dss.Tables(1).Columns(0).ColumnName() = "HAddTr"
                            Dim dsadd As New DataSet
                            Dim straddArr() As String
                            straddArr = objadd.FuncFetchAddDetail(struniqueid, strScrMnVal, "BRS")
                            If (straddArr(0) = "-1") Then
                                dsadd = New DataSet
                                dsadd = objTDll.FnXMLToDS(straddArr(1))
                                dss.Tables("TBLCONTROL").Rows(0)("HAddTr") = objTDll.FnXMLInAttrFrmt(dsadd)
                            End If
                            'end for address
                            'code for record status check
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode1, StrOprBrID, "N", "N")
                            StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables(0).Rows(0)("BrID"), dss.Tables(0).Rows(0)("PrdID"), dss.Tables(0).Rows(0)("AcctID"))
                            If (StrLclRet(0) = "-1") Then
                                dsstat = objthedll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0)("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0)("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0)("LstModDt"))
                            End If
                            'code for record status check
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                            StrLclRet(0) = "-1"
                        Else
                            ' With no result tables, the input screen is returned as it is, still
                            ' with status "-1".
                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    End If
                End If
                Return StrLclRet
            ElseIf mode1 = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                strbrid = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
                ' Draws the next "BRS1" sequence value for the branch.
                strSeq2 = FuncGenCode(struniqueid, "BRS1", strbrid)
                strbrid = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
                strprdid = ds.Tables("BRS_tInstEnt").Rows(0)("PrdID")
                stracctid = strbrid & strprdid & strSeq2
                stracctid = ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")

                ' The MIS lookup uses stracctid, which at this point holds the screen's own
                ' AcctID.
                Ret = objdal.FuncLON_sSelMIS(struniqueid, stracctid)
                If (Ret(0) = "-1") Then
                    dsdraft = objTDll.FnXMLToDS(Ret(1))
                    ' Five values from the first row of the result's "Table" are copied into the
                    ' OLD columns of Lon_select. These writes expect Lon_select to have a first
                    ' row.
                    ds.Tables("Lon_select").Rows(0)("OCCOLD") = dsdraft.Tables("Table").Rows(0)("occup")
                    ds.Tables("Lon_select").Rows(0)("IIROLD") = dsdraft.Tables("Table").Rows(0)("SANC_IIR")
                    ds.Tables("Lon_select").Rows(0)("NETOLD") = dsdraft.Tables("Table").Rows(0)("incomeapp")
                    ds.Tables("Lon_select").Rows(0)("PRIMEOLD") = dsdraft.Tables("Table").Rows(0)("Purpose")
                    ds.Tables("Lon_select").Rows(0)("LTVOLD") = dsdraft.Tables("Table").Rows(0)("SANC_LCR")
                End If
                ' The response depends on the validator's status. A status other than "0" or "-1"
                ' leaves this branch, and the function returns Nothing.
                StrLclRet = objBL.FnKeyFieldValdtion(struniqueid, strXml)
                If (StrLclRet(0) = "0") Then
                    objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf (StrLclRet(0) = "-1") Then
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

            ElseIf mode1 = "G" Then
                'Assigning Screen's Defualt Branch ID by User's Current Branch ID
                ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' The draft's payload is in row 0 column 0. The primary key is put back into
                ' TBLCONTROLDEF so that a later GF save updates this same draft. With no rows the
                ' branch falls through and the function returns Nothing.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1))
                If (dsdraft.Tables(0).Rows.Count > 0) Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0))
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                    Return StrLclRet
                End If
            ElseIf mode1 = "U" Then
                ' Loads the queued entry by primary key. Its payload in row 0 column 0 becomes the
                ' response dataset, replacing the screen's input.
                StrLclRet = (objuna.FnGETUnAuth(struniqueid, strPKID)) 'for unath
                dss = objTDll.FnXMLToDS(StrLclRet(1))
                dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0))


                ' The screen key is taken from the input, while the record-status query uses the
                ' key fields of the queued payload.
                strScrMnVal = ds.Tables("BRS_tInstEnt").Rows(0)("BrID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("PrdID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")


                'code for record status check
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode1, StrOprBrID, "N", "N")
                StrLclRet = objdal.FnFetchRecStatus(struniqueid, dssnew.Tables(0).Rows(0)("BrID"), dssnew.Tables(0).Rows(0)("PrdID"), dssnew.Tables(0).Rows(0)("AcctID"))
                If (StrLclRet(0) = "-1") Then
                    dsstat = objthedll.FnXMLToDS(StrLclRet(1))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0)("SendToEdit"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0)("LstModBy"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0)("LstModDt"))
                End If
                StrLclRet(0) = "-1"
                'code for record status check

                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)
                Return StrLclRet
            ElseIf mode1 = "H" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' History is read by primary key alone. BrID, PrdID and AcctID come from the key
                ' fields parsed earlier in this call.
                DsSel = objTDll.FnXMLToDS(objdal.FuncBRS_sSelAcctCreation_H(struniqueid, strPKID))
                If (DsSel.Tables.Count > 0) Then
                    dss = DsSel.Copy
                    ' FnAssignToDS adds a new column. These three calls need the history table to
                    ' lack BrID, PrdID and AcctID, or Columns.Add throws.
                    FnAssignToDS(dss, "BrID", strbrid)
                    FnAssignToDS(dss, "PrdID", strprdid)
                    FnAssignToDS(dss, "AcctID", stracctid)
                    dss.Tables(0).TableName = "BRS_tInstEnt"
                    dss.DataSetName = "DETAIL"
                    'added for address
                    Dim dsadd As New DataSet
                    Dim straddArr() As String
                    straddArr = objadd.FuncFetchAddDetail(struniqueid, strScrMnVal, "BRS")
                    If (straddArr(0) = "-1") Then
                        dsadd = New DataSet
                        dsadd = objTDll.FnXMLToDS(straddArr(1))
                        ' TBLCONTROL is copied from the input and filled only when addresses are
                        ' found. Otherwise the response has no control table.
                        dss.Tables.Add(ds.Tables("TBLCONTROL").Copy)
                        dss.Tables("TBLCONTROL").Rows(0)("HAddTr") = objTDll.FnXMLInAttrFrmt(dsadd)
                    End If
                    'ended for address

                    'code for record status check
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode1, StrOprBrID, "N", "N")
                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables(0).Rows(0)("BrID"), dss.Tables(0).Rows(0)("PrdID"), dss.Tables(0).Rows(0)("AcctID"))
                    If (StrLclRet(0) = "-1") Then
                        dsstat = objthedll.FnXMLToDS(StrLclRet(1))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0)("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0)("LstModDt"))
                    End If
                    StrLclRet(0) = "-1"
                    'code for record status check
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                End If
                ' When the history select returns no tables, StrLclRet is returned as it stood.
                ' Because it is a field, it may still hold a previous call's result.
                Return StrLclRet
            ElseIf (mode1 = "V") Then
                'Fetching from the View Table
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrLclRet = objBL.FnKeyFieldValdtion(struniqueid, strXml)
                ' The validator's XML is parsed into ds before the status is tested, on both the
                ' "0" and "-1" outcomes.
                objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg)
                If (StrLclRet(0) = "0") Then
                    objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf (StrLclRet(0) = "-1") Then
                    DsSel = objTDll.FnXMLToDS((objdal.FuncBRS_sSelAcctCreationVW(struniqueid, strbrid, strprdid, stracctid)))
                    If (DsSel.Tables.Count > 0) Then
                        dss = DsSel.Copy
                        dss.Tables(0).TableName = "BRS_tInstEnt"
                        dss.DataSetName = "DETAIL"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"))
                        'Added for Address
                        Dim dsadd As New DataSet
                        Dim straddArr() As String
                        ' The address lookup uses the view store, not the live one. Writing HAddTr
                        ' expects the view select to return a TBLCONTROL table.
                        straddArr = objadd.FuncViewAddDetail(struniqueid, strScrMnVal, "BRS")
                        If (straddArr(0) = "-1") Then
                            dsadd = New DataSet
                            dsadd = objTDll.FnXMLToDS(straddArr(1))
                            dss.Tables("TBLCONTROL").Rows(0)("HAddTr") = objTDll.FnXMLInAttrFrmt(dsadd)
                        End If
                        'code for record status check
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode1, StrOprBrID, "N", "N")
                        StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables(0).Rows(0)("BrID"), dss.Tables(0).Rows(0)("PrdID"), dss.Tables(0).Rows(0)("AcctID"))
                        If (StrLclRet(0) = "-1") Then
                            dsstat = objthedll.FnXMLToDS(StrLclRet(1))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0)("LstModDt"))
                        End If
                        StrLclRet(0) = "-1"
                        'code for record status check
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                    Else
                        'No data in View
                        StrLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"))
                        'Instantiates the Error Message Process
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    Return StrLclRet
                End If

            End If

        Catch Ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Deletes a record when evOprtnTag is "D". It opens a transaction first, and TxnFlag lets
    ''' Finally roll back if an exception skips the commit or rollback. Other tags do no writes and
    ''' only build the response.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StringXml = objthedll.FnDSToXML(ds)
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strDispFields = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            'Making Branch ID equal to OprBrID
            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrID
            strbrid = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
            strprdid = ds.Tables("BRS_tInstEnt").Rows(0)("PrdID")
            stracctid = ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")
            strScrMnVal = ds.Tables("BRS_tInstEnt").Rows(0)("BrID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("PrdID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")
            passval = objTDll.FnDSToXML(ds)
            strconn = objBbkConfig.GetCnStr
            ' The returned array is StrRet, whose status keeps this "-1". Success or failure
            ' reaches the caller only through the messages in element 1.
            StrRet(0) = "-1"
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
            TxnFlag = True
            Dim dsFN As New DataSet
            dsFN = objthedll.FnXMLToDS(passval)
            strXML = objthedll.FnDSToXML(dsFN)
            Select Case mode
                Case "D" 'Checks if the Form is Opened in Delete Mode
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' When the business-layer check passes, pending queue entries for the screen
                    ' key are deleted first and then the master row. If it fails,
                    ' FnBRSAcctCreationChk is tried as a second check before the same two deletes.
                    StrLclRet = objBL.FnChkDelBRSAcctCreation(struniqueid, XMLStr)
                    If (StrLclRet(0) = "-1") Then
                        StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FuncBRS_sDelAcctCreation(struniqueid, XMLStr, strbrid, strprdid, stracctid)
                            If (StrLclRet(0) = "-1") Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"))
                                'Instantiates the Error Message Process
                                StrLclRet(1) = strerrmsg
                            Else
                                ' On a failed delete the DAL's own message text becomes the
                                ' message and the status is set to "0".
                                strerrmsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        ' This check returns a single status string, which replaces element 0
                        ' only. Element 1 keeps the earlier check's value.
                        StrLclRet(0) = objdal.FnBRSAcctCreationChk(struniqueid, strbrid, strprdid, stracctid)
                        If (StrLclRet(0) = "-1") Then
                            StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FuncBRS_sDelAcctCreation(struniqueid, XMLStr, strbrid, strprdid, stracctid)
                                If (StrLclRet(0) = "-1") Then
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"))
                                    'Instantiates the Error Message Process
                                    StrLclRet(1) = strerrmsg
                                Else
                                    strerrmsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        End If
                    End If
                    If (StrLclRet(0) = "-1") Then
                        ' Commit and rollback go through objDATxn, under the same struniqueid key
                        ' that objtxn used when it opened the connection and began the
                        ' transaction.
                        objDATxn.FuncCommitTransaction(struniqueid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(struniqueid)
                        TxnFlag = False
                    End If
            End Select
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch Ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(struniqueid)
            End If
            objDATxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Returns list items for a purpose code as plain XML, not as a status array. It parses the
    ''' screen only to build the connection key and opens no connection of its own.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String
        Dim ObjDS As New DataSet
        ' The parse sits outside the Try block, and its exceptions also propagate to the caller.
        objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ObjDS, strerrmsg, _ScrXmlSchema)
        Try
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StringXml = objthedll.FnDSToXML(ObjDS)
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ' Both filter arguments are passed as Nothing, so the list depends only on strPurpose.
            ObjDS = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(ObjDS)

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Declared without a return type, so under Option Strict Off it returns an Object that holds
    ''' the String array.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        '  Function to handle events triggered from UI (SOM)
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        ' The IsParent flag in the first table picks the evTASKNAME value sent back, "TopLevel D"
        ' for a parent and "TopLevelEn" otherwise.
        If ds.Tables(0).Rows(0)("IsParent") = True Then
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
        Else
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
        End If
        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrRet
    End Function
    Public Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' A non-empty value makes the MC queued path check and possibly queue the parent menu's entry
    ''' before this screen's entry.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            ParentMnuId = _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    ''' <summary>
    ''' XML that the MC path queues for the parent menu when that parent has no pending entry.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the next value for a purpose with no branch, writes it back through SetNextValue and
    ''' returns the value that call reports. If GetNextValue yields no table or row, the function
    ''' returns Nothing.
    ''' </summary>
    Public Function FuncGenAcctID(ByVal strunqid As String, ByVal strPurpose As String) As String
        Dim MsgType As String
        Dim ds, ds1 As DataSet
        Try
            ds = New DataSet
            ds1 = New DataSet

            With objSeqGen
                ds = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, ""))
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        MsgType = ds.Tables(0).Rows(0)("Value")
                        ds1 = objthedll.FnXMLToDS(.SetNextValue(strunqid, MsgType, strPurpose, "", ""))
                        FuncGenAcctID = ds1.Tables(0).Rows(0)("Value")
                        Exit Function
                    End If
                End If
            End With
        Catch Ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Stamps one address fragment for the address store and returns it in attribute format. NC and
    ''' GC stamp approval fields according to whether the menu needs approval. MC stamps only the
    ''' modifier, and A always marks the address approved. Every operation also gets CRTDBY and
    ''' CRTDDT, and every operation except MC gets PURPOSE, ID and SUBID. Each stamp adds a new
    ''' column, so the fragment must not already contain any of these names.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Dim dsAdd As DataSet
        Dim StringXml As String
        Dim StrRetArr(2) As String
        Try
            dsAdd = New DataSet
            Dim dstbl As New DataTable
            dsAdd = objTDll.FnXMLToDS(strAddsXml)
            'Assign LSTAPPRVDBY & LSTAPPRVDDT
            'Assign APPROVE & REJECT & SENDTOEDIT
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' Status "0" stamps the address as automatically approved by "Auto" at the access
                ' time. Any other status leaves it unapproved, with SENDTOEDIT "Y".
                StrRetArr = objuna.FnChkApprv(struniqueid, strMnuid)
                If StrRetArr(0) = "0" Then
                    FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsAdd, "APPROVE", "Y")
                    FnAssignToDS(dsAdd, "REJECT", "N")
                    FnAssignToDS(dsAdd, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(dsAdd, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsAdd, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsAdd, "APPROVE", "N")
                    FnAssignToDS(dsAdd, "REJECT", "")
                    FnAssignToDS(dsAdd, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsAdd, "PURPOSE", Purp)
                FnAssignToDS(dsAdd, "ID", KeyFldID)
                FnAssignToDS(dsAdd, "SUBID", SubID)
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsAdd, "LSTMODBY", AccessdBy)
                FnAssignToDS(dsAdd, "LSTMODDT", AccessdDt)
            ElseIf Oprtn = "A" Then
                ' Both outcomes mark the address approved. Only the automatic case also records
                ' "Auto" and the approval time.
                StrRetArr = objuna.FnChkApprv(struniqueid, strMnuid)
                If StrRetArr(0) = "0" Then
                    FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsAdd, "APPROVE", "Y")
                    FnAssignToDS(dsAdd, "REJECT", "N")
                    FnAssignToDS(dsAdd, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(dsAdd, "APPROVE", "Y")
                    FnAssignToDS(dsAdd, "REJECT", "N")
                    FnAssignToDS(dsAdd, "SENDTOEDIT", "N")
                End If
                FnAssignToDS(dsAdd, "PURPOSE", Purp)
                FnAssignToDS(dsAdd, "ID", KeyFldID)
                FnAssignToDS(dsAdd, "SUBID", SubID)
            End If
            FnAssignToDS(dsAdd, "CRTDBY", AccessdBy)
            FnAssignToDS(dsAdd, "CRTDDT", AccessdDt)
            StringXml = objTDll.FnXMLInAttrFrmt(dsAdd)
            Return StringXml
        Catch Ex As Exception
            Throw
        End Try
    End Function
    'Generate Sequene No
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim MsgType As String
        Dim ds, ds1 As DataSet

        Try
            ds = New DataSet
            ds1 = New DataSet

            With objSeqGen

                ds = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID))
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        MsgType = ds.Tables(0).Rows(0)("Value")
                        ' The SetNextValue call is keyed by the struniqueid field, not the
                        ' strunqid parameter used for GetNextValue.
                        ds1 = objthedll.FnXMLToDS(.SetNextValue(struniqueid, MsgType, strPurpose, "", strBrID))
                        FuncGenCode = MsgType
                        Exit Function
                    End If
                End If
            End With
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sends characters 7 to 12 of the current code to SetNextValue. For example, "ABCDEF123456"
    ''' sends "123456". If the result reports Changed other than "0", the new Value is returned,
    ''' otherwise the code passed in.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        ' function is used for next code generation
        Try
            Dim ds As New DataSet
            Dim ds1 As New DataSet
            With objSeqGen
                ds1 = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, Mid(strCurVal, 7, 6), strPurpose, "", strBrID))
                If ds1.Tables(0).Rows(0)("Changed") <> "0" Then
                    FuncGenCodeChk = ds1.Tables(0).Rows(0)("Value")
                Else
                    FuncGenCodeChk = strCurVal
                End If
                Exit Function
            End With
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds ItmName as a new String column on the first table and sets it on the first row. A name
    ''' already present makes Columns.Add throw, a table with no rows fails on Rows(0), and a
    ''' Nothing value fails on ToString. Because the dataset is passed ByRef, callers see the added
    ''' column on their own dataset.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString()
        Catch Ex As Exception
            Throw
        End Try
    End Function
End Class
