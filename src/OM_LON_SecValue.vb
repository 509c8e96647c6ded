' Serves a loan security-value screen: it turns request XML into a screen dataset plus event
' parameters, then, by the operation tag, loads, validates, queues for authorisation, approves,
' rejects, drafts or deletes the record. Every fetch, save and delete entry point first calls
' FnAssgnEvToStr, which fills the instance fields (tag, user, connection key strunqid, composite
' key strScrMVal, screen XML) that later steps read, and only then opens the connection keyed by
' strunqid, which its Finally block closes. Writes run inside a serializable transaction, with
' TxnFlag marking it open so the Finally block rolls back anything left uncommitted. Results are
' string arrays whose element 0 is a status, with -1 for success, and whose element 1 is the
' screen XML carrying the messages collected in StrErrMsg. Because request state, messages and
' results live in fields, calls on one instance share them and must not overlap.
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Transactions
Imports System.IO
Imports System.Type
Imports WELNONOFRW

Public Class OM_LON_SecValue
#Region "DECLARATIONS"
    ' Declare the DAL class
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"

    ''' <summary>
    ''' Schema handed to the XML parser in FnAssgnEvToStr, FnInitPage and FnCallFrmUIEvent, and
    ''' copied onto objbl and objdal before they validate or write; set it through ScrXmlSchema
    ''' before calling any entry point.
    ''' </summary>
    Dim _ScrXmlSchema As String
    ''' <summary>
    ''' Copied onto objbl right before each business-layer validation call.
    ''' </summary>
    Dim _ScrXmlCaption As String

    ''' <summary>
    ''' Filled by FnAssgnEvToStr: strscreenxml is the whole screen dataset as XML, strconn the
    ''' configured connection string and strunqid the key naming the connection and transaction in
    ''' objDATxn. StrRet is a three-slot array shared by FnSetToDB and FnCallFrmUIEvent, with status
    ''' in slot 0 and response XML in slot 1.
    ''' </summary>
    Dim strscreenxml, strconn, strunqid, StrRet(2), strdraft, strstatus As String
    ''' <summary>
    ''' StrLclRet receives results from business, DAL and framework calls; many assignments replace
    ''' the whole array with the callee's result, so its contents follow the last callee.
    ''' </summary>
    Dim StrLclRet(2), StrLclBR(2) As String
    Dim strmode, strCrtdBy, strDtTime As String
    ''' <summary>
    ''' strScrMVal is the composite key BrID|PrdID|AcctID used for pending and draft entries;
    ''' strPKID is HDU_PK_ID from TBLCONTROLDEF; strTblName is the name of the first table of the
    ''' parsed screen.
    ''' </summary>
    Dim strScrChangXML, strScrMVal, strScrID, strUsrID, strKyFlds, strPKID, strTblName, strid As String
    Dim strMsgID, strlinkid, stropbrid As String
    Dim strdispfld As String = ""
    Dim strtxnflag As String
    Dim strMnuID As String
    Dim strxml, strxml2, strScrMnVal As String
    Dim strlogtime As String
    ''' <summary>
    ''' Entity and event collection filled by the XML parser and handed back to FuncSetXMLString, so
    ''' each response carries the same event parameters.
    ''' </summary>
    Dim colnEntVar() As Collection
    ''' <summary>
    ''' Each name in a Dim with As New gets its own DataSet instance. The fetch and save paths
    ''' reassign these per call, and FnAssgnEvToStr replaces dsobj with the parsed request screen on
    ''' every entry.
    ''' </summary>
    Dim dsnew, dsobj, dsapp, dsby, dsdraft As New DataSet
    Dim ds, dsHis As New DataSet
    Dim dssel, dsun As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' True from FuncBeginTransaction until a commit or rollback in the same branch; the Finally
    ''' blocks of FnSetToDB and FnDeleteFrmDB roll back whenever it is still True.
    ''' </summary>
    Dim TxnFlag As Boolean

    ' 1. Variables for Message
    Dim StrMsgParam As String
    Dim strerrmsg1 As String
    ' Branch Id 
    Dim strBrID As String
    Dim strPrdID As String
    Dim strAcctID As String
    Dim strmsgparam1 As String
    Dim strmsgparam2 As String
    'For Validatin of BR
    Dim strerrmsgBR As String

    ''' <summary>
    ''' Screen data-access object: fetches security values, history and live data, applies approved
    ''' records and performs the delete.
    ''' </summary>
    Dim objdal As New DAL_Loans.DAL_LON_SecValue
    Dim objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO                        ' Declaration for TTSystems class 
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN           ' Declaration for TTSystems class 
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip ' Dec for XML String and Maniputation
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft ' Dec for XML String and Maniputation
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized ' Dec for XML String and Maniputation
    ''' <summary>
    ''' Connection and transaction manager; every open, begin, commit, rollback and close is keyed
    ''' by strunqid, so FnAssgnEvToStr must set strunqid before FuncCreateConnection runs.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config

    ''' <summary>
    ''' Business-layer validation; callers copy ScrXmlSchema and ScrXmlCaption onto it right before
    ''' each FnRecValdtn call.
    ''' </summary>
    Private objbl As New WELNONO.BL_Loans.BL_LON_SecValue
    ''' <summary>
    ''' Sequence generator used by FuncGenCode and FuncGenCodeChk.
    ''' </summary>
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    'General Configurations - CBS_Config Class Defined in the TTSystemsCollection.dll - Ref File is added 
    ' Language and Date and Time
    Dim strLang As String
    Dim objbr As New WELNONO.BRValidation.ClsBRValidation ' Declaration for Holiday class 
#End Region

    ''' <summary>
    ''' Loads the screen for the parsed tag: N prefills a new entry from the loan account, M checks
    ''' the live record and loads its security values or the pending copy, U shows a pending entry,
    ''' V the live record, H its history and G a saved draft. An unrecognised tag returns the local
    ''' array with both slots unset.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim StrRet(2) As String
            Dim dsTemp As DataSet

            ' Must run first: it sets strmode, strunqid, strconn and the key fields, and replaces
            ' dsobj with the parsed request screen.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)

            If strmode = "N" Then
                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption
                ' FnRecValdtn1 returns a status and, in slot 1, dataset XML whose first table
                ' holds the loan account details copied below.
                StrLclRet = objbl.FnRecValdtn1(strunqid, XMLStr)

                ' From here StrRet and StrLclRet name the same array, so writing StrRet(1) on the
                ' following lines also changes StrLclRet(1).
                StrRet = StrLclRet

                ' Parsed before StrRet(1) is overwritten, because that slot is the same element as
                ' StrLclRet(1).
                dsTemp = objthedll.FnXMLToDS(StrLclRet(1))

                ' The full screen, including the SAM_tERT table that receives the prefill.
                ds = objthedll.FnXMLToDS(strscreenxml)

                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))  'organising the error to display to the client --To be cross verified

                ' Status -1 means the account details came back; any other status produces a V023
                ' message with the parameter Record.
                If StrLclRet(0) = "-1" Then '  if record doesnot exists go to Modify Mode


                    If StrRet(0) = "-1" Then

                        ' Copies the account details from row 0 of the validation result into the
                        ' screen row, renaming each column on the way (AlterAcctId to Fileno,
                        ' SanctionAmt to SancAmt, and so on). Both tables need a row 0, or the row
                        ' indexer throws.
                        ds.Tables("SAM_tERT").Rows(0).Item("Fileno") = dsTemp.Tables(0).Rows(0).Item("AlterAcctId")
                        ds.Tables("SAM_tERT").Rows(0).Item("SancAmt") = dsTemp.Tables(0).Rows(0).Item("SanctionAmt")
                        ds.Tables("SAM_tERT").Rows(0).Item("Acctstat") = dsTemp.Tables(0).Rows(0).Item("AccStatus")
                        ds.Tables("SAM_tERT").Rows(0).Item("Accstatnpa") = dsTemp.Tables(0).Rows(0).Item("Status")
                        ds.Tables("SAM_tERT").Rows(0).Item("DisbAmt") = dsTemp.Tables(0).Rows(0).Item("Lnamt")
                        ds.Tables("SAM_tERT").Rows(0).Item("FDisb") = dsTemp.Tables(0).Rows(0).Item("firstdisbdt")
                        ds.Tables("SAM_tERT").Rows(0).Item("Lasdisb") = dsTemp.Tables(0).Rows(0).Item("Lastdisbdt")
                        ds.Tables("SAM_tERT").Rows(0).Item("SecID") = dsTemp.Tables(0).Rows(0).Item("Securityid")
                        ds.Tables("SAM_tERT").Rows(0).Item("PropID") = dsTemp.Tables(0).Rows(0).Item("Propertyid")
                        ds.Tables("SAM_tERT").Rows(0).Item("RezVal") = dsTemp.Tables(0).Rows(0).Item("Securtiyval")
                        ds.Tables("SAM_tERT").Rows(0).Item("DMSEC") = dsTemp.Tables(0).Rows(0).Item("Datsecchar")
                        ds.Tables("SAM_tERT").Rows(0).Item("DSSEC") = dsTemp.Tables(0).Rows(0).Item("Datesatis")
                        ds.Tables("SAM_tERT").Rows(0).Item("Bulk") = dsTemp.Tables(0).Rows(0).Item("DateBulksatis")
                        ds.Tables("SAM_tERT").Rows(0).Item("Lasupdate") = dsTemp.Tables(0).Rows(0).Item("Lastupdate")
                        ds.Tables("SAM_tERT").Rows(0).Item("Linkaccts") = dsTemp.Tables(0).Rows(0).Item("LinkLoanList")

                        StrRet(0) = "-1"
                        ' Rebuilt from the prefilled ds, so the client receives the copied values
                        ' together with any accumulated messages.
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Else
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        Dim strParam As String
                        strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "1"
                        StrRet(1) = XMLStr
                    End If
                Else
                    ' V023 is read in the request language, its Record parameter filled in and the
                    ' message appended; the request screen dsobj goes back with status 1.
                    strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                    Dim strParam As String
                    strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "1"
                    StrRet(1) = XMLStr
                End If

            ElseIf strmode = "M" Then

                '' 
                ''Modify Mode
                ''
                ds = objthedll.FnXMLToDS(strscreenxml)
                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption
                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                ' In modify mode, -1 means the live record exists, 0 means validation returned its
                ' own message text in slot 1, and any other status falls through to the
                ' pending-entry lookup below.
                StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                If StrLclRet(0) = "-1" Then ' for exisiting record
                    Dim StrSecRet() As String
                    Dim dssec As DataSet
                    Dim dtcount As DataTable
                    ' Security values are looked up by the branch, product and account taken from
                    ' the request.
                    StrSecRet = objdal.FnLngetSecValdata(strunqid, strBrID, strPrdID, strAcctID)
                    dssec = objthedll.FnXMLToDS(StrSecRet(1))
                    dstemp = New DataSet
                    dtcount = New DataTable
                    If StrSecRet(0) = "-1" Then

                        ' Only the security ID, property ID and value columns are overlaid; the
                        ' rest of the screen stays as the client sent it.
                        ds.Tables("SAM_tERT").Rows(0).Item("SecId") = dssec.Tables(0).Rows(0).Item("SecId")
                        ds.Tables("SAM_tERT").Rows(0).Item("PropId") = dssec.Tables(0).Rows(0).Item("PropId")
                        ds.Tables("SAM_tERT").Rows(0).Item("RezVal") = dssec.Tables(0).Rows(0).Item("RezVal")

                        StrRet(0) = "-1"
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Else
                        StrRet(0) = "1"
                        ' V017 is appended when the security lookup does not return -1; the
                        ' request screen goes back with status 1.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg) ' XMLStr
                        Return StrRet
                    End If
                    Return StrRet
                ElseIf StrLclRet(0) = "0" Then


                    ' Slot 1 of the validation result is already message text, so it replaces the
                    ' accumulated messages before being wrapped in the screen XML.
                    StrErrMsg = StrLclRet(1)
                    StrLclRet(0) = "1"
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Return StrLclRet
                End If
                ' Looks up a pending unauthorised copy for this menu, BrID|PrdID|AcctID key and
                ' operating branch. Status 6 means one is pending, 0 means none, and other
                ' statuses carry it in slot 1.
                StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                '3. If Already in UnAuth (StrRet(0) = "6") - Display Msg - Record is in UnAuthorised State in Modify Mode - Cannot Modify
                If StrRet(0) = "6" Then ' P009
                    ' P009 is shown while a pending copy exists; the request screen ds is returned
                    ' with slot 0 still 6.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"))
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    'Sent By DataSet from Fnfetch and UnAuth Xml from Fnfetch is changed to dataset
                ElseIf StrRet(0) <> "0" Then
                    ' The pending entry arrives as wrapper XML whose first cell holds the stored
                    ' screen XML, so it is parsed twice: once for the wrapper and once for the
                    ' screen.
                    dsun = objthedll.FnXMLToDS(StrRet(1))
                    ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0))
                    ' If the stored screen's first table has no rows, nothing is returned here and
                    ' the method ends with the lookup result in StrRet.
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' Runs before FuncSetXMLString receives the same colnEntVar; the trailing
                        ' flags are N, N here, while view and history pass Y, N.
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrRet
                    End If
                Else
                End If

            ElseIf strmode = "U" Then
                Dim StrUnRet() As String
                ' The pending entry is addressed by the HDU_PK_ID the client sent in
                ' TBLCONTROLDEF, not by the composite key.
                strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                StrUnRet = objuna.FnGETUnAuth(strunqid, strPKID)
                ' dsobj becomes the wrapper, and its first cell, the stored screen XML, becomes
                ' dsun, which is what the client receives.
                dsobj = objthedll.FnXMLToDS(StrUnRet(1))
                dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0))
                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                strxml2 = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                StrRet(0) = "-1"
                StrRet(1) = strxml2
            ElseIf strmode = "V" Then
                ''NOTE: "OPERATION IN UNAUTH LEVEL [X]"
                ' Handler For View Mode 

                Dim dt3 As New DataTable
                Dim StrDataRet() As String
                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption
                ' Validation runs on the request screen dsobj rebuilt as XML.
                StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                ' In view mode a -1 from validation is reported as V002 naming the three key
                ' fields, with status 1; a 0 returns validation's own message instead.
                If StrLclRet(0) = "-1" Then

                    strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                    Dim strParam As String
                    strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("BrID, PrdID, AcctID", strerrmsg1)
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strParam)
                    StrLclRet(0) = "1"
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                ElseIf strlclret(0) = "0" Then

                    StrErrMsg = StrLclRet(1)
                    StrLclRet(0) = "1"
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                End If
                ' Reads the live record by branch, product and account; status 1 leads to P019
                ' below, anything else is parsed as the record.
                StrDataRet = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)

                If StrDataRet(0) <> "1" Then ' if Authorised Record exists go to Modify Mode 
                    dssel = objthedll.FnXMLToDS(StrDataRet(1))
                    ' Copy is needed because a DataTable can belong to only one DataSet; adding
                    ' dsobj's own table would throw. The control table rides along so the client
                    ' keeps its control values.
                    dt3 = dsobj.Tables("TBLCONTROLDEF").Copy
                    dssel.Tables.Add(dt3)
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                    ' The integer -1 is converted to the string -1 when stored in the String
                    ' array.
                    StrRet(0) = -1

                Else
                    StrRet(0) = "1" '' P019
                    ' No live record: P019 is appended and the request screen goes back with
                    ' status 1.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrRet
                End If
            ElseIf strmode = "H" Then
                '' History
                Dim StrHisRet() As String
                objbl.ScrXmlSchema = _ScrXmlSchema
                ' History is keyed by HDU_PK_ID rather than by the composite key.
                strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                StrHisRet = objdal.FnGetHist(strunqid, strPKID)
                ' Status 1 means no history; anything else is parsed as history rows.
                If StrHisRet(0) <> "1" Then
                    dsHis = objthedll.FnXMLToDS(StrHisRet(1))
                    ' Renamed so the history rows bind to the screen's SAM_tERT table.
                    dsHis.Tables(0).TableName = "SAM_tERT"
                    ' The copied control table is attached to dsHis for the same reason as in view
                    ' mode.
                    dt = dsobj.Tables("TBLCONTROLDEF").Copy
                    dsHis.Tables.Add(dt)
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                    StrRet(0) = "-1"
                Else
                    StrRet(0) = "1" '' P019
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrRet
                End If
            ElseIf strmode = "G" Then
                'Draft records
                Dim dt2 As New DataSet
                Dim StrDraftRet() As String
                strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' The draft wrapper's first cell holds the saved screen XML, which is parsed into
                ' dt2.
                StrDraftRet = objdraft.FnGetDraft(strunqid, strPKID)
                dsdraft = objthedll.FnXMLToDS(StrDraftRet(1))
                dt2 = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0))
                ' Writes the requested HDU_PK_ID back into the reopened screen, so a later GF or
                ' GC save reads the same draft key from TBLCONTROLDEF.
                dt2.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dt2, StrErrMsg)
                StrRet(0) = "-1"
            Else
            End If
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection keyed by strunqid on every path, including early Returns and
            ' rethrown exceptions.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Dispatches on the operation tag. NC and GC submit to the unauthorised store, MC submits a
    ''' modification, A approves, NF and GF save a draft, and R rejects. Any exception is rethrown
    ''' to the caller. The Finally block rolls back whenever TxnFlag is still True.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsTemp As New DataSet
            ' This local hides the field of the same name. It stays "-1" unless a draft delete
            ' or the MC queue insert fails.
            Dim strdraft As String = "-1"
            ' Starts each call as success; cases that reassign StrRet take the callee's array
            ' instead.
            StrRet(0) = "-1"

            ' Parses the request first so strmode and strunqid are set before the connection opens
            ' and the tag is dispatched.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, (strconn))
            Select Case strmode
                Case "NC", "GC"

                    Dim strAutStatus, strunautstatus As String
                    strAutStatus = "N"
                    strunautstatus = "Y"
                    ' ds, rebuilt from strscreenxml, is the copy stored in the unauthorised queue;
                    ' the field rules below read dsobj, parsed from the same request.
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    'If Modified to Edit the string set to Modify Mode contains latest dteandtime
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Business validation result; the screen rules that follow can only lower
                    ' StrLclRet(0) to 1, never raise it back to -1.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    ' Each rule runs independently: every failing rule appends its own V023
                    ' message and sets status 1, so the client sees all failures at once. VB Or
                    ' and And evaluate both operands.
                    If dsobj.Tables("SAM_tERT").Rows(0).Item("Latitude") = "" Or dsobj.Tables("SAM_tERT").Rows(0).Item("Longitude") = "" Then
                        StrMsgParam = "Fill the Latitude and Longitude value--"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        Dim strParam As String
                        strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                        StrLclRet(0) = "1"
                    End If
                    ' A live account (Acctstat L) may not be marked with Satis YES.
                    If dsobj.Tables("SAM_tERT").Rows(0).Item("Acctstat") = "L" And dsobj.Tables("SAM_tERT").Rows(0).Item("Satis") = "YES" Then
                        StrMsgParam = "Live Account Satisfaction of charge Cannot be Yes--"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        Dim strParam As String
                        strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                        StrLclRet(0) = "1"
                    End If
                    ' Both combos must hold a choice; an empty value means none was selected.
                    If dsobj.Tables("SAM_tERT").Rows(0).Item("CBOTypofProperty") = "" Or dsobj.Tables("SAM_tERT").Rows(0).Item("CBOTypeOfTrans") = "" Then
                        StrMsgParam = "Please select the Type of Property and Transcations--"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        Dim strParam As String
                        strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                        StrLclRet(0) = "1"
                    End If

                    ' Builder and project names are required only for these two property types.
                    If dsobj.Tables("SAM_tERT").Rows(0).Item("CBOTypofProperty") = "Apartment (Builder Loan - Construction)" Or _
                        dsobj.Tables("SAM_tERT").Rows(0).Item("CBOTypofProperty") = "Flat" Then

                        If dsobj.Tables("SAM_tERT").Rows(0).Item("TXTBuilderName") = "" Or _
                        dsobj.Tables("SAM_tERT").Rows(0).Item("TXTProjectName") = "" Then
                            StrMsgParam = "Fill the Builder / Project Name--"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim strParam As String
                            strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                            StrLclRet(0) = "1"
                        End If
                    End If

                    ' Others needs the free-text specification; Commercial Building, Independent
                    ' House and Vacant Site each need their own sub-option below.
                    If dsobj.Tables("SAM_tERT").Rows(0).Item("CBOTypofProperty") = "Others" Then

                        If dsobj.Tables("SAM_tERT").Rows(0).Item("TXTSpecify") = "" Then
                            StrMsgParam = "Fill the Specify (Type of Property)--"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim strParam As String
                            strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                            StrLclRet(0) = "1"
                        End If
                    End If

                    If dsobj.Tables("SAM_tERT").Rows(0).Item("CBOTypofProperty") = "Commercial Building" Then

                        If dsobj.Tables("SAM_tERT").Rows(0).Item("CBOCommercial") = "" Then
                            StrMsgParam = "Please select any one option in Commercial Building--"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim strParam As String
                            strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                            StrLclRet(0) = "1"
                        End If
                    End If

                    If dsobj.Tables("SAM_tERT").Rows(0).Item("CBOTypofProperty") = "Independent House" Then
                        If dsobj.Tables("SAM_tERT").Rows(0).Item("CBOIndHouse") = "" Then
                            StrMsgParam = "Please select any one option in Independent House--"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim strParam As String
                            strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                            StrLclRet(0) = "1"
                        End If
                    End If

                    If dsobj.Tables("SAM_tERT").Rows(0).Item("CBOTypofProperty") = "Vacant Site" Then
                        If dsobj.Tables("SAM_tERT").Rows(0).Item("CBOVacant") = "" Then
                            StrMsgParam = "Please select any one option in Vacant Site--"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim strParam As String
                            strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                            StrLclRet(0) = "1"
                        End If
                    End If

                    ' The attachment, property status, market value and as-on date rules apply
                    ' only when Satis is not YES. The attachment rule also tests against
                    ' mixed-case Yes, so where string comparison is case-sensitive a Satis of Yes
                    ' enters this block without needing an attachment.
                    If dsobj.Tables("SAM_tERT").Rows(0).Item("Satis") <> "YES" Then
                        If dsobj.Tables("SAM_tERT").Rows(0).Item("Attach") = "" And dsobj.Tables("SAM_tERT").Rows(0).Item("Satis") <> "Yes" Then
                            StrMsgParam = "Attachement is must for the Document--"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim strParam As String
                            strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                            StrLclRet(0) = "1"
                        End If
                        If dsobj.Tables("SAM_tERT").Rows(0).Item("Property") = "" Then
                            StrMsgParam = "Select is not allowed for Property Status--"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim strParam As String
                            strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                            StrLclRet(0) = "1"
                        End If

                        ' Only emptiness is checked here, not the numeric content.
                        If dsobj.Tables("SAM_tERT").Rows(0).Item("Marketval") = "" Then

                            StrMsgParam = "Fill the Market value--"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim strParam As String
                            strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                            StrLclRet(0) = "1"
                        End If

                        If dsobj.Tables("SAM_tERT").Rows(0).Item("MarBui") = "" Then

                            StrMsgParam = "Fill the Market Building value--"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim strParam As String
                            strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                            StrLclRet(0) = "1"
                        End If

                        ' Date rules run only when an as-on date is given; an empty one is
                        ' reported separately below.
                        If dsobj.Tables("SAM_tERT").Rows(0).Item("Asondate") <> "" Then

                            Dim udate, asondate, fdisb, lastupdate As Date
                            ' Updateon and Asondate must parse as dates. A parse failure throws,
                            ' which FnSetToDB rethrows to the caller.
                            udate = Convert.ToDateTime(dsobj.Tables("SAM_tERT").Rows(0).Item("Updateon"))
                            asondate = Convert.ToDateTime(dsobj.Tables("SAM_tERT").Rows(0).Item("Asondate"))
                            ' 1900-01-01 marks no first disbursement; fdisb then keeps Date's
                            ' default value, so it cannot trigger the range rule below.
                            If dsobj.Tables("SAM_tERT").Rows(0).Item("FDisb") <> "1900-01-01" Then
                                fdisb = Convert.ToDateTime(dsobj.Tables("SAM_tERT").Rows(0).Item("FDisb"))
                            End If
                            If dsobj.Tables("SAM_tERT").Rows(0).Item("Lasupdate") <> "1900-01-01" Then
                                lastupdate = Convert.ToDateTime(dsobj.Tables("SAM_tERT").Rows(0).Item("Lasupdate"))
                            End If

                            ' An as-on date later than Updateon is rejected.
                            If asondate > udate Then
                                StrMsgParam = " Please Enter the Ason date should not be above Current date"
                                strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                                Dim strParam As String
                                strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                                StrLclRet(0) = "1"
                            End If
                            ' Worked case: FDisb one day after the as-on date makes asondate <
                            ' fdisb true and appends the first-disbursement message. With FDisb
                            ' 1900-01-01, fdisb keeps Date's default, which no parsed date is
                            ' earlier than.
                            If asondate < fdisb And fdisb <> "1900-01-01" Then
                                StrMsgParam = " Please Enter the Ason date between Current Date and First Disbursement Date"
                                strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                                Dim strParam As String
                                strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                                StrLclRet(0) = "1"
                            End If
                            ' Same rule against the last update date, skipped when Lasupdate is
                            ' 1900-01-01.
                            If asondate < lastupdate And lastupdate <> "1900-01-01" Then
                                StrMsgParam = " Please Enter the Ason date between Current date and Last updated"
                                strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                                Dim strParam As String
                                strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                                StrLclRet(0) = "1"
                            End If
                            ' Start of an April-based year: in months 1 to 3 the year drops by
                            ' one, so month 2 gives month 4, day 1 of the previous year, while
                            ' month 6 gives month 4, day 1 of the current year.
                            Dim fyear As Integer = DateTime.Now.Year
                            Dim fmon As Integer = DateTime.Now.Month
                            If fmon < "4" Then
                                fyear = fyear - 1
                            End If
                            Dim assessment As New Date(fyear, "4", "1")


                        End If
                        ' An empty as-on date gets its own message, separate from the range rules
                        ' above.
                        If dsobj.Tables("SAM_tERT").Rows(0).Item("Asondate") = "" Then
                            StrMsgParam = "Fill the As on Date"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim strParam As String
                            strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                            StrLclRet(0) = "1"
                        End If
                    End If
                    ' Removing the control and task tables requires both to exist, since
                    ' DataTableCollection.Remove throws on an unknown name; ds itself keeps them
                    ' and becomes strscreenxml.
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    strscreenxml = objthedll.FnDSToXML(ds)
                    ' Only a request that passed every rule opens a transaction; failures return
                    ' the messages without touching the database.
                    If StrLclRet(0) = "-1" Then
                        ' TxnFlag marks the transaction open so the Finally block rolls it back if
                        ' anything below throws.
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                        TxnFlag = True
                        ' 2.Check for any pending Authorisationin unauthorised state
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        ' Queues the full screen XML under the BrID|PrdID|AcctID key with user and
                        ' request time, pending authorisation.
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) = "-1" Then
                            ' P006 confirms the queueing; slot 1 is set twice here, and the
                            ' closing assignment of this case rebuilds it from dsobj.
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"))
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            StrLclRet(0) = "-1"
                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", strLang, "MSG"))
                        End If
                        ' A GC submission came from a draft, so the draft is deleted inside the
                        ' same transaction once queueing succeeded.
                        If strmode = "GC" And StrLclRet(0) = "-1" Then
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                strdraft = "0"
                            End If
                        End If
                        ' StrLclRet(0) differs from "-1" here only when the insert or the draft
                        ' delete failed. In that case the whole submission rolls back.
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
                        ' Status 1 comes from the screen rules or validation and gets a general
                        ' V023 Record message; any other status means validation returned message
                        ' text in slot 1, which replaces the accumulated messages.
                        If StrLclRet(0) = "1" Then
                            StrMsgParam = "Record"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim strParam As String
                            strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strParam)
                            StrLclRet(0) = "1"
                        Else
                            StrErrMsg = StrLclRet(1)
                        End If
                    End If
                    ' NC and GC return StrLclRet directly, so the caller sees the validation,
                    ' insert or draft-delete status in slot 0, not the StrRet status set above.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet

                Case "MC"

                    Dim strAutStatus, strunautstatus As String
                    Dim StrAuthChk(), strtempxml As String
                    Dim intcol As Integer = 0
                    strunautstatus = "Y"
                    ' Local variables 
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    strtempxml = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrAuthChk = objbl.FnRecValdtn(strunqid, strtempxml)
                    strscreenxml = objthedll.FnDSToXML(ds)
                    ' Validation of the raw request XML decides whether the modification is
                    ' queued.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                        TxnFlag = True
                        '' 2.Check for any pending Authorisationin unauthorized state
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        ' The modified screen is queued as a new pending entry; a failed insert is
                        ' remembered in strdraft because slot 0 is forced to -1 below.
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) <> "-1" Then strdraft = "0"
                        If strdraft = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        ' Forcing -1 sends the status chain below past its validation branches, so
                        ' strdraft alone selects commit or rollback.
                        StrLclRet(0) = "-1"
                    End If
                    If strmode = "GC" Then
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If StrLclRet(0) <> "-1" Then
                            strdraft = "0"
                        End If
                    End If
                    ' Ordered chain: 1 is a rule failure, other values besides -1 are validation
                    ' messages, then strdraft picks commit with status -1 or rollback with status
                    ' 0. The first two cases never opened a transaction.
                    If StrLclRet(0) = "1" Then
                        StrMsgParam = "Record"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1))
                        StrRet(0) = "1"
                    ElseIf StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrRet(0) = "1"
                    ElseIf strdraft = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
                    ' Leaves the MC case for the shared tail that builds slot 1.
                    Exit Select

                Case "A"
                    Dim ds1, Dset2 As New DataSet
                    Dim strAuth As String
                    Dim intCount As Integer
                    Dim StrApprRet(), StrDelRet() As String
                    Dim strMsgCode As String
                    strAuth = "N"
                    intCount = 1
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    ' Approval, the live update and the pending-entry delete share one
                    ' serializable transaction.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                    TxnFlag = True
                    ' Only status 1 leads to the live update below; statuses 2 to 5 just choose
                    ' the message.
                    StrApprRet = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    '  Adding information to the XMLFile -- To be filed by Client so as to enable sending message of Authorisation to the person....
                    If StrApprRet(0) = "1" Then
                        ' ds1's first cell holds the stored screen XML; its remaining columns hold
                        ' approval details.
                        ds1 = objthedll.FnXMLToDS(StrApprRet(1))
                        Dset2 = objthedll.FnXMLToDS(ds1.Tables(0).Rows(0).Item(0))
                        ds = Dset2.Copy
                        Dim rw As Integer
                        ' Starts at column 1 to skip the nested screen XML in column 0. Every
                        ' other column is added to the screen's first table with its value, so
                        ' those names must not already be columns there.
                        For rw = 1 To ds1.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, ds1.Tables(0).Columns(rw).ToString, ds1.Tables(0).Rows(0).Item(rw))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strscreenxml = objthedll.FnDSToXML(ds)
                        ' Applies the screen, including the added approval columns, to live data
                        ' with strAuth N and count 1, passing the caller's override flag.
                        StrLclRet = objdal.FnUpdLONAct(strMnuID, strunqid, strscreenxml, strDtTime, strUsrID, AllowOverride, strAuth, intCount, strmode, strLang)
                        StrDelRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        ' Commit requires both the live update and the pending-entry delete to
                        ' return -1; otherwise everything rolls back and slot 0 becomes 0. On
                        ' success slot 0 keeps the -1 set at the start of the call.
                        If (StrLclRet(0) = "-1" And StrDelRet(0) = "-1") Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                        ' The message reflects both the live update and the pending-entry delete.
                        If StrLclRet(0) = "-1" And StrDelRet(0) = "-1" Then
                            strMsgCode = "P003"
                        Else
                            strMsgCode = "E014"
                        End If
                    Else
                        ' When FnApprove does not return 1, the transaction opened above is
                        ' neither committed nor rolled back here; TxnFlag is still True, so the
                        ' Finally block rolls it back.
                        If StrApprRet(0) = "2" Then ' this condition determines if Authorization is the last or not
                            strMsgCode = "P003"
                        ElseIf StrApprRet(0) = "3" Then
                            strMsgCode = "P009"
                        ElseIf StrApprRet(0) = "4" Then
                            strMsgCode = "P010"
                        ElseIf StrApprRet(0) = "5" Then
                            strMsgCode = "P007"
                        End If
                    End If
                    ' strMsgCode selects both the message code and its resource text in the
                    ' request language.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgCode, "PROCESS", objthedll.FNReadResource(strMsgCode, strLang, "MSG"))
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                Case "NF"

                    '' Enter a Draft if not complete entry 
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)


                    TxnFlag = True

                    ' Saves the screen as a draft under the composite key, menu and operating
                    ' branch.
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        ' A failed insert appends Err001 instead of P005; slot 1 set here is
                        ' replaced by the shared tail after the Select.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "Err001", "validation", objthedll.FNReadResource("Err001", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    End If
                    ' Commit or rollback depends on the draft insert status alone.
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                Case "GF"

                    '' Modify Draft Records
                    ds = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                    TxnFlag = True
                    ' Overwrites the draft addressed by HDU_PK_ID with the current screen, user
                    ' and time.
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
                Case "R" ' Reject Mode

                    Dim strrejflag As String = "R"
                    Dim intCount As Integer

                    intCount = 1

                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                    TxnFlag = True


                    ' Rejects the pending entry for this menu, key and operating branch; status -1
                    ' leads to P004 and a commit.
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    strscreenxml = objthedll.FnDSToXML(ds)

                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' UnAuth Reject mode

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
                        ' On failure E001 is appended and slot 0 set to 0; the transaction stays
                        ' open with TxnFlag True, so the Finally block rolls it back.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", strLang, "MSG"))
                        StrRet(0) = "0"
                    End If

            End Select
            ' Shared tail: slot 1 is always rebuilt from the request screen dsobj plus all
            ' accumulated messages, so XML assigned to slot 1 inside the cases is replaced here.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

            StrRet(1) = StrLclRet(1)

            Return StrRet
        Catch ex As Exception
            Throw
        Finally
#Region "finally"
            ' Catches every path that left a transaction open: a thrown exception, or a branch
            ' that ended without commit or rollback.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            ' The connection is closed after any rollback, since both are keyed by strunqid.
            objDATxn.FuncCloseConnection(strunqid)
#End Region
        End Try
    End Function
    ''' <summary>
    ''' Only the "D" tag opens a connection and deletes. AssetCode is read before the tag is
    ''' checked, so every call needs that column in the screen table.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False) As Object
        Try
            ' Local variables
            Dim StrRet(2), dat As String
            Dim StrDatSt As Boolean = False
            Dim AssetCode As String
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            ' strTblName is the first table of the parsed screen, as set by FnAssgnEvToStr.
            AssetCode = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")
            'If Delete Mode is SELECTED
            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, (strconn))
                objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml)
                strscreenxml = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema
                dat = "Y"
                ' Deletes by screen ID and the BrID|PrdID|AcctID key, with dat Y and StrDatSt
                ' False.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, dat, StrDatSt)
                ' Only -1 commits, with P004. Any other result leaves the transaction open and
                ' TxnFlag True, so the Finally block rolls it back.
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
                End If
            End If
            ' When the tag is not D, StrLclRet still holds whatever the last call on this instance
            ' left, and its slot 0 is returned as the status.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(0) = StrLclRet(0)
            StrRet(1) = StrLclRet(1)

            Return StrRet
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
    ''' Adds ItmName as a new string column to the first table and stores ItmVal in row 0. The table
    ''' must have a row 0 and no column of that name, since DataColumnCollection.Add throws on a
    ''' duplicate name. It returns no value.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try

            DSet.Tables(0).Columns.Add(ItmName, GetType(System.String))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Schema used to parse every incoming request and handed to objbl and objdal; set it before
    ''' the first call.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    Dim _ParentScrId As String
    Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    Dim _ParentMnuId As String
    Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    Dim _ParentXML As String
    Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Parses a request into the screen dataset and event parameters and fills the fields that the
    ''' fetch, save and delete paths read. DS is replaced with a new dataset, so the caller's
    ''' variable (dsobj) ends up holding the parsed screen.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim dsev As New DataSet
            ' The first pass fills colnEntVar and the screen dataset against the schema; the
            ' second fills dsev with the system parameters from the same XML.
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsev, DS, StrErrMsg) 'Get System Param
            strScrID = dsev.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsev.Tables(0).Rows(0).Item("evUsrId")
            ' evOprtnTag becomes strmode, the tag every entry point dispatches on.
            strmode = dsev.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsev.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = dsev.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = dsev.Tables(0).Rows(0).Item("evDateTime")
            strLang = dsev.Tables(0).Rows(0).Item("evUsrBrwLang")
            strTblName = DS.Tables(0).TableName
            ' Concatenation of user, screen and request time, used as the connection and
            ' transaction key; user U1, screen S5 and time T give U1S5T.
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
            ' Composite key: BrID 001, PrdID 02 and AcctID 345 give 001|02|345. The screen's first
            ' table must have these three columns and a row 0.
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("PrdID") + "|" + DS.Tables(strTblName).Rows(0).Item("AcctID")
            strBrID = DS.Tables(strTblName).Rows(0).Item("BrID")
            strPrdID = DS.Tables(strTblName).Rows(0).Item("PrdID")
            strAcctID = DS.Tables(strTblName).Rows(0).Item("AcctID")
            strscreenxml = objthedll.FnDSToXML(DS)
            ' Every request needs a TBLCONTROLDEF table with a row 0, or this line throws.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            stropbrid = dsev.Tables(0).Rows(0).Item("evBrId")

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Asks the sequence generator for the next value for strPurpose, optionally per branch, and
    ''' returns the Value column of its first row. If the result has no table or no row, the
    ''' function ends without a Return and yields Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Dim strData, strleadCode As String
        Dim ds, ds1 As New DataSet
        Try
            ds = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID))
            If ds.Tables.Count > 0 Then
                If (ds.Tables(0).Rows.Count > 0) Then
                    strData = ds.Tables(0).Rows(0).Item("Value") '
                    Return strData
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns list items for strPurpose as XML, using the strunqid left by the last request parsed
    ''' on this instance.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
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
    ''' Offers strCurVal to the sequence generator. A Changed of 0 keeps the caller's value;
    ''' anything else takes the generator's Value. Current A100 with Changed 0 returns A100; Changed
    ''' 1 with Value A101 returns A101.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As Object
        Try
            Dim strData As String
            Dim ds, ds1 As New DataSet
            ds1 = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
            If Not ds1.Tables(0).Rows(0).Item("Changed") = "0" Then
                strData = ds1.Tables(0).Rows(0).Item("Value") '
            Else
                strData = strCurVal
            End If
            Return strData            '
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Prepares a blank screen: parses the request into a dataset named DETAIL and stamps the
    ''' user's branch (evBrId) into the control table's OprBrID and the screen's BrID. It skips
    ''' FnAssgnEvToStr, opens no connection and always returns -1.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim dsl As New DataSet
            Dim strrslt(2) As String
            dsl.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsl, StrErrMsg, _ScrXmlSchema)
            dsl.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsl.Tables("SAM_tERT").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")

            strrslt(0) = "-1"
            strrslt(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsl, StrErrMsg)
            Return strrslt
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reacts to the security-amount check: Y sets evTASKNAME to TSK_ENB, any other value sets
    ''' TSK_DSB and zeroes both percentage bounds. The field ds receives the parsed screen and the
    ''' field StrRet carries the result.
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
    ''' <summary>
    ''' Caption data handed to objbl before validation.
    ''' </summary>
    Public Property ScrXmlCaption As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(value As String)
            _ScrXmlCaption = value
        End Set
    End Property
End Class
