Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math
Imports TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.DAL_Loans
Imports WELNONO.BL_Loans
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONO.BRValidation


''' <summary>
''' Loads, saves, approves, rejects, drafts and deletes one screen record, whose data sits in the
''' SAM_tERT table of a screen XML envelope. Each public entry first runs FnAssgnEvToStr, which
''' parses the envelope into dsobj and colnEntVar and fills the shared string fields that the later
''' steps read: the mode tag, user, menu, the strunqid connection key and the BrID|PrdID|AcctID
''' value. FnFetchFrmDB and FnSetToDB then branch on the mode tag. Entries go through validation in
''' BL_LON_Provision and are held as pending rows through TTUnAuthorized until approval writes them
''' through DAL_LON_Provision and removes the pending row. Results come back as string arrays:
''' element 0 is a status code, "-1" on success, and element 1 is the screen XML rebuilt with the
''' messages gathered in StrErrMsg. ScrXmlSchema must be set before any call, because parsing and
''' validation both use it.
''' </summary>
Public Class OM_LON_Provision
    ''' <summary>
    ''' Message envelope that the methods add to with FuncAppendMessage or replace with
    ''' business-rule text. Nothing in this class resets it to the empty envelope, so on a reused
    ''' instance, messages from earlier calls stay in it and are sent out again.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema, _ScrXmlCaption As String
    Private strscreenxml As String
    Private strconn As String
    Private strunqid As String
    ''' <summary>
    ''' Status array returned by FnSetToDB and FnCallFrmUIEvent; only indexes 0 (status code) and 1
    ''' (XML) are used. Because it is a field, element 0 keeps its value between calls unless a path
    ''' sets it.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft, strstatus As String
    ''' <summary>
    ''' StrLclRet holds the latest result from a validation or data call and is also reused as a
    ''' return value; stgcons holds the second validation result of the fetch "N" path.
    ''' </summary>
    Private StrLclRet(2), stgcons(2), StrLclBR(2) As String
    Private strmode, strCrtdBy, strDtTime, strScrChangXML, strScrMVal, strScrID As String
    Private strUsrID, strKyFlds, strPKID, strTblName, strid, strMsgID As String
    Private strlinkid, stropbrid As String
    Private strdispfld As String = ""
    Private strtxnflag As String
    Private strMnuID, strxmlval As String
    Private strxml2, strScrMnVal, strlogtime As String
    ''' <summary>
    ''' Filled by FuncGetXMLString whenever an envelope is parsed, and handed back to
    ''' FuncSetXMLString so each reply carries the same event values. FnInitPage and
    ''' FnCallFrmUIEvent also read and change entries in it.
    ''' </summary>
    Private colnEntVar() As Collection
    Private dsnew As New DataSet
    Private dsobj As New DataSet
    Private dsapp As New DataSet
    Private dsby As New DataSet
    Private dsdraft As New DataSet
    ''' <summary>
    ''' Shared scratch DataSet: several paths load the current screen XML into it, and
    ''' FnCallFrmUIEvent parses straight into it.
    ''' </summary>
    Private ds As New DataSet
    Private dsHis As New DataSet
    Private dssel As New DataSet
    Private dsun As New DataSet
    Private dt As New DataTable
    ''' <summary>
    ''' True from each FuncBeginTransaction until the matching commit or rollback. The Finally
    ''' blocks of FnSetToDB and FnDeleteFrmDB roll back whenever it is still True, which covers
    ''' exceptions and branches that leave a transaction open.
    ''' </summary>
    Private TxnFlag As Boolean
    Private StrMsgParam As String
    Private strerrmsg1, strBrID, strPrdID, strAcctID As String
    Private strmsgparam1, strmsgparam2, strerrmsgBR As String
    Private objdal As New DAL_LON_Provision
    Private objxmlmsg As New clsXMLMessage
    Private objsys As New DAL_WELNONO.clsWELNONO
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objtheysdll As New StrManip
    Private objdraft As New DAL_Draft
    Private objuna As New TTUnAuthorized
    Private objDATxn As New FRW.TTDataAccess.DAComCon
    Private objthedll As New StrManip
    Private objconfig As New CBS_Config
    Private objbl As New BL_LON_Provision
    Private objSeqGen As New DAComCon_SeqCreator
    Private strLang As String
    Private objbr As New ClsBRValidation

    ''' <summary>
    ''' Returns data for display according to the mode tag N, M, U, V, H or G. The connection is
    ''' opened under strunqid and closed in Finally, and exceptions are rethrown unchanged. A mode
    ''' with no matching Case returns an array whose elements are still Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim retstr(2), strmsgtxt, strstatus As String
            Dim ClnRes(), strval1, strval2, strval3, strval4, strval5 As String
            Dim strfnval As DataSet
            Dim strarray() As String
            Dim secval As String
            Dim dr As DataRow
            Dim strqlitytp As String
            Dim dsnw As New DataSet
            ' Must run first: it sets strmode, strunqid, strconn and the key fields, and replaces
            ' dsobj with the parsed envelope.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' This local dt hides the class field dt; the H branch reaches the field through
            ' Me.dt.
            Dim dt As DataTable
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode

                Case "N"                    ' New
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' The result of FnRecValdtn1 drives the decision; its element 1 is XML holding
                    ' the valuername and legalofficer columns.
                    StrLclRet = objbl.FnRecValdtn1(strunqid, XMLStr)
                    stgcons = objbl.FnRecValdtn2(strunqid, XMLStr)
                    ' Array assignment copies the reference, so retstr and StrLclRet are now the
                    ' same array, and writing retstr(1) also overwrites StrLclRet(1).
                    retstr = StrLclRet
                    ' Parsed before the next step overwrites the shared element 1; moving it after
                    ' that step would parse the rebuilt screen XML instead of the validation
                    ' output.
                    strfnval = objthedll.FnXMLToDS(StrLclRet(1))
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    retstr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                    If stgcons(0) = "0" Then ' BR Error Messages
                    Else
                    End If
                    If StrLclRet(0) = "-1" Then
                        If retstr(0) = "-1" Then
                            ' Copies the two names from the first row of the validation result
                            ' into the screen row before the envelope is rebuilt.
                            ds.Tables("SAM_tERT").Rows(0)("TXTNameProp") = strfnval.Tables(0).Rows(0)("valuername")
                            ds.Tables("SAM_tERT").Rows(0)("TXTNameLegal") = strfnval.Tables(0).Rows(0)("legalofficer")
                            retstr(0) = "-1"
                            retstr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            ' The failure reply is V023 with "Record" as its parameter and status
                            ' "1", built from dsobj so the user's input goes back unchanged.
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang)
                            strmsgtxt = objxmlmsg.FnAssgnMsgParam("Record", strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgtxt)
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            retstr(0) = "1"
                            retstr(1) = XMLStr
                        End If
                    Else
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang)
                        strmsgtxt = objxmlmsg.FnAssgnMsgParam("Record", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgtxt)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        retstr(0) = "1"
                        retstr(1) = XMLStr
                    End If

                ' Validates the screen data. On "-1", it loads SecId, PropId and RezVal for the
                ' BrID, PrdID and AcctID set by FnAssgnEvToStr; if ClnRes(0) is anything other
                ' than "-1", V017 is reported instead. Both outcomes return at once.
                Case "M"                    'Modify
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        ClnRes = objdal.FnLngetSecValdata(strunqid, strBrID, strPrdID, strAcctID)
                        strval1 = ClnRes(1)
                        strfnval = objthedll.FnXMLToDS(strval1)
                        dsnw = New DataSet
                        dt = New DataTable
                        If ClnRes(0) = "-1" Then
                            ds.Tables("SAM_tERT").Rows(0)("SecId") = strfnval.Tables(0).Rows(0)("SecId")
                            ds.Tables("SAM_tERT").Rows(0)("PropId") = strfnval.Tables(0).Rows(0)("PropId")
                            ds.Tables("SAM_tERT").Rows(0)("RezVal") = strfnval.Tables(0).Rows(0)("RezVal")

                            retstr(0) = "-1"
                            retstr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            retstr(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang))
                            retstr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return retstr
                        End If
                        Return retstr
                    ElseIf StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' Reached only when validation returned neither "-1" nor "0"; looks up a
                    ' pending entry keyed by menu, the BrID|PrdID|AcctID value and the operating
                    ' branch.
                    retstr = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                    ' "6" adds P009 and falls through to the final Return; "0" falls through with
                    ' the array as FnFetchFrmUnAuth returned it.
                    If retstr(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang))
                        retstr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ElseIf retstr(0) <> "0" Then ''(0) - OK  (1) - Error

                        ' The first cell of the pending row is itself the saved screen XML, so it
                        ' is parsed a second time to get the screen DataSet shown to the user.
                        dsun = objthedll.FnXMLToDS(retstr(1))
                        ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0))
                        If ds.Tables(0).Rows.Count > 0 Then
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                            retstr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return retstr
                        End If
                    Else
                        'do nothing just continue

                    End If
                Case "U"
                    ' Shows the pending entry named by the HDU_PK_ID in the control table. dsobj
                    ' is replaced by the pending row, and its first cell is parsed into dsun,
                    ' which becomes the reply with status "-1".
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strarray = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(strarray(1))
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0))
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    strmsgtxt = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    retstr(0) = "-1"
                    retstr(1) = strmsgtxt

                Case "V"

                    dt = New DataTable

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Validation runs on the envelope rebuilt from dsobj. "-1" is answered with
                    ' V002 naming BrID, PrdID and AcctID and status "1"; "0" returns the rule
                    ' messages; any other code goes on to the lookup.
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) = "-1" Then
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang)
                        strmsgtxt = objxmlmsg.FnAssgnMsgParam("BrID, PrdID, AcctID", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strmsgtxt)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet        ' validation error
                    ElseIf StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' Fngetdata returns "1" when there is nothing to show, which gives P019; any
                    ' other code means element 1 holds the stored record as XML.
                    strarray = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
                    If strarray(0) <> "1" Then
                        dssel = objthedll.FnXMLToDS(strarray(1))
                        ' A copy is needed because a DataTable can belong to only one DataSet;
                        ' adding dsobj's own table would throw.
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dssel.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                        retstr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                        ' The integer -1 is converted to the string "-1" on assignment.
                        retstr(0) = -1
                        Return retstr
                    Else
                        retstr(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang))
                        retstr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return retstr
                    End If

                ' Reads the history rows for HDU_PK_ID; the first table is renamed SAM_tERT so the
                ' envelope builder treats it as the screen table.
                Case "H"                    'History
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strarray = objdal.FnGetHist(strunqid, strPKID)
                    If strarray(0) <> "1" Then
                        dsHis = objthedll.FnXMLToDS(strarray(1))
                        dsHis.Tables(0).TableName = "SAM_tERT"
                        ' Me.dt is the class field, not the local dt declared at the top of this
                        ' method.
                        Me.dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsHis.Tables.Add(Me.dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        retstr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        retstr(0) = -1
                        Return retstr
                    Else
                        retstr(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang))
                        retstr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return retstr
                    End If
                ' Loads a saved draft by HDU_PK_ID; the first cell of the draft row holds the
                ' stored screen XML.
                Case "G"
                    Dim dsdHist As New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim strdarray() As String
                    strdarray = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(strdarray(1))
                    dsdHist = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0))
                    ' Puts the current key back into the restored control row, so a later GF or GC
                    ' save in FnSetToDB reads the same HDU_PK_ID.
                    dsdHist.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    retstr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdHist, StrErrMsg)
                    retstr(0) = -1

            End Select
            Return retstr
        Catch ex As Exception
            Throw
        Finally
            ' Runs on every exit, including the early Returns and rethrown exceptions.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Persists according to the mode tag: NC, GC and MC submit for authorisation, A approves, R
    ''' rejects, and NF and GF save a draft. Each write runs inside a READ_COMMITTED transaction on
    ''' the connection keyed by strunqid. res stays "-1" only while every write reports "-1"; a
    ''' single failure switches it to "0" and forces a rollback. Unless a branch returns early,
    ''' element 1 is rebuilt from dsobj at the end.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ds1 As New DataSet
            Dim res As String = "-1"
            Dim strnewflag, strvalflag As String
            Dim strasondate, straccid, strbrid, strdtvalid, strdtverify As String
            Dim strmsgtxt As String
            Dim intmcflag As Integer
            Dim strmcflag, strmcxml As String
            Dim strmcret() As String
            Dim dsunauth, dsapprv As DataSet
            Dim strflag As String
            Dim intflag As Integer
            Dim strapprv(), strdelunauth() As String
            Dim strdsxml As String
            Dim strcode As String
            Dim strrejflag As String
            Dim intrejflag As Integer
            Dim i As Integer

            ' Default status that failing paths overwrite with "0"; the reset matters because
            ' StrRet is a field and keeps its value across calls.
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode
                ' Every check below runs even after an earlier one fails, so all problems are
                ' reported together; each failure appends V023 with its own parameter and sets
                ' StrLclRet(0) to "1".
                Case "NC", "GC"
                    strnewflag = "N"
                    strvalflag = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Business validation runs first; the field checks after it can only turn a
                    ' pass into "1", never the reverse.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If dsobj.Tables("SAM_tERT").Rows(0)("Asondate") = "" Then
                        StrMsgParam = "Please enter Date of Inspection--"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang)
                        strmsgtxt = objxmlmsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgtxt)
                        StrLclRet(0) = "1"
                    End If
                    If dsobj.Tables("SAM_tERT").Rows(0)("Asondate") <> "" Then
                        strasondate = dsobj.Tables("SAM_tERT").Rows(0)("Asondate")
                        straccid = dsobj.Tables("SAM_tERT").Rows(0)("AcctID")
                        strbrid = dsobj.Tables("SAM_tERT").Rows(0)("BrID")
                        ' A "1" from FnDateValidation rejects the inspection date, and a "0" from
                        ' FnDateVerification adds a second V023. Both are keyed by the date and
                        ' AcctID; the second also uses BrID.
                        strdtvalid = objdal.FnDateValidation(strunqid, strasondate, straccid)
                        strdtverify = objdal.FnDateVerification(strunqid, strasondate, straccid, strbrid)
                        If strdtvalid = "1" Then
                            StrMsgParam = "Date of Inspection--"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang)
                            strmsgtxt = objxmlmsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgtxt)
                            StrLclRet(0) = "1"
                        End If
                        If strdtverify = "0" Then
                            StrMsgParam = "PSIR ENTRY AVAILABLE FOR DISBURSERMENT FOR THE SELECTED ACCT. ID--"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang)
                            strmsgtxt = objxmlmsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgtxt)
                            StrLclRet(0) = "1"
                        End If
                    End If
                    If dsobj.Tables("SAM_tERT").Rows(0)("MarBui") = "" Then
                        StrMsgParam = "Please enter Stage of Construction--"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang)
                        strmsgtxt = objxmlmsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgtxt)
                        StrLclRet(0) = "1"
                    End If
                    If dsobj.Tables("SAM_tERT").Rows(0)("Property") = "" Then
                        StrMsgParam = "Please select the Categorisation of Property --"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang)
                        strmsgtxt = objxmlmsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgtxt)
                        StrLclRet(0) = "1"
                    End If
                    If dsobj.Tables("SAM_tERT").Rows(0)("TXTNameProp") = "" Then
                        StrMsgParam = "Please enter Property Valuer Name--"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang)
                        strmsgtxt = objxmlmsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgtxt)
                        StrLclRet(0) = "1"
                    End If
                    If dsobj.Tables("SAM_tERT").Rows(0)("TXTNameLegal") = "" Then
                        StrMsgParam = "Please enter the Legal Advisor Name--"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang)
                        strmsgtxt = objxmlmsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgtxt)
                        StrLclRet(0) = "1"
                    End If
                    If dsobj.Tables("SAM_tERT").Rows(0)("Attach") = "" Then
                        StrMsgParam = "Please attach Property Photo--"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang)
                        strmsgtxt = objxmlmsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgtxt)
                        StrLclRet(0) = "1"
                    End If
                    If dsobj.Tables("SAM_tERT").Rows(0)("Attachnew") = "" Then
                        StrMsgParam = "Please attach Post Sanction Inspection Report--"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang)
                        strmsgtxt = objxmlmsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgtxt)
                        StrLclRet(0) = "1"
                    End If
                    ' dsnew is the screen data without the two control tables, serialised into
                    ' strxml2. strscreenxml is serialised again from ds so the pending entry
                    ' stores the current screen data.
                    dsnew = ds.Copy()
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    strscreenxml = objthedll.FnDSToXML(ds)
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strunqid, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.AC_TXN_READ_COMMITTED)
                        TxnFlag = True
                        ' The result of FnChkApprv lands in StrRet, whose element 0 is set again
                        ' below on commit or rollback.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        ' Stores the whole screen XML as a pending entry under the menu, the
                        ' BrID|PrdID|AcctID value and the operating branch.
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) <> "-1" Then res = "0"
                        If res = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "-1"
                        ' For GC, the draft the entry came from is deleted in the same
                        ' transaction, so saving the pending entry and removing the draft commit
                        ' or roll back together.
                        If strmode = "GC" Then
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then res = "0"
                        End If
                        If res = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                            StrLclRet(0) = "0"
                        End If
                    ElseIf StrLclRet(0) = "1" Then
                        StrMsgParam = "Record"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang)
                        strmsgtxt = objxmlmsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgtxt)
                        StrLclRet(0) = "1"
                    Else
                        ' Any other code, such as "0" from business rules, replaces StrErrMsg with
                        ' StrLclRet(1), dropping the field messages appended above.
                        StrErrMsg = StrLclRet(1)
                    End If
                    ' This branch returns StrLclRet, not StrRet, so the caller sees its "-1", "1"
                    ' or "0".
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet

                ' Makes the same pending-entry insert as NC but without the field checks. The
                ' decision uses validation of the incoming XMLStr, while the result of validating
                ' the screen XML is kept in strmcret.
                Case "MC"
                    intmcflag = 0
                    strmcflag = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    strmcxml = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    strmcret = objbl.FnRecValdtn(strunqid, strmcxml)
                    strscreenxml = objthedll.FnDSToXML(ds)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strunqid, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.AC_TXN_READ_COMMITTED)
                        TxnFlag = True
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) <> "-1" Then res = "0"
                        If res = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        ' On validation failure, the rule messages are returned at once and no
                        ' transaction is started.
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    If strmode = "GC" Then
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If StrLclRet(0) <> "-1" Then res = "0"
                    End If
                    ' Falls out of the Select to the common ending, which rebuilds element 1 from
                    ' dsobj with the P006 message.
                    If res = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If

                ' FnApprove code "1" returns the pending entry to apply. Codes "2" to "5" map to
                ' P003, P009, P010 and P007, and codes 3 to 5 also set the status to "0".
                Case "A"
                    dsunauth = New DataSet
                    dsapprv = New DataSet
                    strflag = "N"
                    intflag = 1
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    dsnew = ds.Copy()
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    objDATxn.FuncBeginTransaction(strunqid, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.AC_TXN_READ_COMMITTED)
                    TxnFlag = True
                    strapprv = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If strapprv(0) = "1" Then
                        ' Row 0 of the returned table holds the stored screen XML in column 0 and
                        ' further values in the later columns.
                        dsunauth = objthedll.FnXMLToDS(strapprv(1))
                        dsapprv = objthedll.FnXMLToDS(dsunauth.Tables(0).Rows(0).Item(0))
                        ds = dsapprv.Copy()
                        ' Each column from index 1 onward is added to the screen table as a string
                        ' column carrying the row's value; a returned table with columns 0 to 3,
                        ' for example, adds three columns.
                        For i = 1 To dsunauth.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsunauth.Tables(0).Columns(i).ToString(), dsunauth.Tables(0).Rows(0).Item(i))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strdsxml = objthedll.FnDSToXML(ds)
                        ' Writes the approved data to the main tables, then deletes the pending
                        ' entry. Both calls must return "-1", or the whole transaction rolls back
                        ' and the status becomes "0".
                        StrLclRet = objdal.FnUpdLONAct(strMnuID, strunqid, strdsxml, strDtTime, strUsrID, AllowOverride, strflag, intflag, strmode, strLang)
                        strdelunauth = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If StrLclRet(0) = "-1" And strdelunauth(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                        ' P003 reports a completed approval and E014 a failed one; the message
                        ' uses the same test as the commit.
                        If StrLclRet(0) = "-1" And strdelunauth(0) = "-1" Then
                            strcode = "P003"
                        Else
                            strcode = "E014"
                        End If
                    ElseIf strapprv(0) = "2" Then
                        strcode = "P003"
                    ElseIf strapprv(0) = "3" Then
                        strcode = "P009"
                        StrRet(0) = "0"
                    ElseIf strapprv(0) = "4" Then
                        strcode = "P010"
                        StrRet(0) = "0"
                    ElseIf strapprv(0) = "5" Then
                        strcode = "P007"
                        StrRet(0) = "0"
                    End If
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strcode, "PROCESS", objthedll.FNReadResource(strcode, strLang))
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                ' Saves the screen XML as a new draft, adding P005 on success and Err001
                ' otherwise. StrRet(0) from the insert decides commit or rollback.
                Case "NF"
                    objDATxn.FuncBeginTransaction(strunqid, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.AC_TXN_READ_COMMITTED)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "Err001", "validation", objthedll.FNReadResource("Err001", strLang))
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

                ' Overwrites the draft named by HDU_PK_ID with the current screen XML, adding E001
                ' on failure.
                Case "GF"
                    ds = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.AC_TXN_READ_COMMITTED)
                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objthedll.FNReadResource("E001", strLang))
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

                ' Removes the pending entry through FnReject; on "-1", P004 is added and the
                ' transaction commits.
                Case "R"
                    strrejflag = "R"
                    intrejflag = 1
                    objDATxn.FuncBeginTransaction(strunqid, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.AC_TXN_READ_COMMITTED)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    strdsxml = objthedll.FnDSToXML(ds)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang))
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
                        ' On failure, the transaction stays open with TxnFlag True, so the Finally
                        ' block performs the rollback.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", strLang, "MSG"))
                        StrRet(0) = "0"
                    End If

            End Select
            ' Common ending for branches that do not return early: element 1 carries the dsobj
            ' envelope with every message gathered so far.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' After a commit, TxnFlag is already False, so only a transaction that was neither
            ' committed nor rolled back is undone here.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Deletes through FndeleteAst only when the mode tag is "D", under its own connection and
    ''' transaction. AssetCode is read from the screen table before the mode test. Outside mode D no
    ''' connection is opened and nothing is deleted, and the status returned is whatever
    ''' StrLclRet(0) already holds.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim strReturnCode(2), assetcode, strtxn, strdsxml As String
            Dim stockexists As Boolean = False
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            assetcode = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")
            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.AC_TXN_READ_COMMITTED) ' begin new transaction
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml) ' strscreenxml is set by FnAssgn.. and has datasets of data shown in screen.
                strdsxml = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema
                strtxn = "Y"
                ' strtxn "Y" and stockexists, which starts False, go to the data layer together
                ' with the screen id and the BrID|PrdID|AcctID value.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strtxn, stockexists)
                If StrLclRet(0) = "-1" Then
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang))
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
                    ' On failure, StrLclRet(1) is the message XML from the data layer and replaces
                    ' StrErrMsg; TxnFlag stays True, so Finally rolls back.
                    StrErrMsg = StrLclRet(1)
                End If

            End If
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            ' Copies into a new array so the caller does not receive the StrLclRet field itself.
            strReturnCode(1) = StrLclRet(1)
            strReturnCode(0) = StrLclRet(0)
            Return strReturnCode
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
                TxnFlag = False
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
    ''' <summary>
    ''' Adds ItmName as a string column to the first table and sets its value on row 0, so that
    ''' table must already have a row. Columns.Add throws DuplicateNameException if a column of that
    ''' name exists, and the function returns Nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region " Properties & Events "
#Region " Properties "

    ''' <summary>
    ''' Passed to FuncGetXMLString whenever an envelope is parsed, and copied to BL_LON_Provision
    ''' and DAL_LON_Provision before validation and writes.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    Private _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    Private _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    Private _ParentXML As String
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value

        End Set
    End Property
#End Region

    ''' <summary>
    ''' Parses the envelope twice: once with the schema into colnEntVar and DS, and once into
    ''' dsevents, whose first row supplies the screen, user, mode, menu, times and language. Every
    ''' caller passes dsobj as DS, and because DS is ByRef, dsobj refers to the new DataSet once it
    ''' is created here; that is why the operating branch can be read from dsobj directly. A missing
    ''' column or row throws, and the exception is rethrown.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim dsevents = New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsevents, DS, StrErrMsg)
            strScrID = dsevents.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsevents.Tables(0).Rows(0).Item("evUsrId")
            strmode = dsevents.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsevents.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = dsevents.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = dsevents.Tables(0).Rows(0).Item("evDateTime")
            strLang = dsevents.Tables(0).Rows(0).Item("evUsrBrwLang")
            ' The first parsed table is taken as the screen table; FnDeleteFrmDB also uses its
            ' name.
            strTblName = DS.Tables(0).TableName
            ' Key for the connection and transaction: user "U1", screen "S2" and time "T3" give
            ' "U1S2T3", so calls with the same three values share one key.
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
            ' Composite key for pending entries: BrID "10", PrdID "20" and AcctID "30" give
            ' "10|20|30".
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("PrdID") + "|" + DS.Tables(strTblName).Rows(0).Item("AcctID")
            strBrID = DS.Tables(strTblName).Rows(0).Item("BrID")
            strPrdID = DS.Tables(strTblName).Rows(0).Item("PrdID")
            strAcctID = DS.Tables(strTblName).Rows(0).Item("AcctID")
            ' Snapshot of the parsed screen data; most write paths read it back into ds.
            strscreenxml = objthedll.FnDSToXML(DS)
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            stropbrid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_OPERATED_BY_BRID")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Asks the sequence creator for the next value for strPurpose, optionally per branch, and
    ''' returns the Value column of the first row. With no table or no row, the function ends
    ''' without a Return and yields Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim strval As String
            Dim ds, ds1 As New DataSet
            Dim dr As DataRow
            Dim strcode As String
            ds = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID))
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    strcode = ds.Tables(0).Rows(0).Item("Value")
                    Return strcode
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the list items for strPurpose as XML; the lookup uses the strunqid left by the most
    ''' recent FnAssgnEvToStr.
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
    ''' Offers strCurVal to SetNextValue. If the result's Changed column is anything but "0", the
    ''' generated Value is returned; otherwise the caller's value comes back unchanged. For example,
    ''' Changed "1" with Value "105" returns "105".
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim ds, ds1 As New DataSet
            Dim dr As DataRow
            Dim strval As String
            ds = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
            If ds.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strval = ds.Tables(0).Rows(0).Item("Value")
            Else
                strval = strCurVal
            End If
            Return strval
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prepares a new screen by parsing the envelope into a DataSet named DETAIL and copying the
    ''' evBrId event value into TBLCONTROL.OprBrID and SAM_tERT.BrID. It always reports "-1" and
    ''' does not run FnAssgnEvToStr, so the shared fields stay as they were.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try

            Dim ds As DataSet
            Dim strarr(2) As String

            ds = New DataSet
            ds.DataSetName = "DETAIL"

            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ds.Tables("SAM_tERT").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")


            strarr(0) = "-1"
            strarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

            Return strarr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reacts to the SecAmtChk value: "Y" sets evTASKNAME to TSK_ENB, and anything else sets
    ''' TSK_DSB and zeroes both percentage bounds. It parses into the shared ds field and returns
    ''' the shared StrRet array.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False) As Object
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
    ''' Caption XML handed to BL_LON_Provision alongside the schema before validation.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
#End Region

End Class
