' Serves one screen whose record is keyed by BrID, PrdID and AcctID. It reads that record, stores
' new or changed entries as pending records through objuna, approves or rejects them, keeps drafts
' and deletes. FnFetchFrmDB, FnSetToDB and FnDeleteFrmDB each begin with FnAssgnEvToStr, which
' parses the request into dsobj and into class fields that the rest of the call reads, so those
' fields carry over from one call to the next. The request's evOprtnTag picks a Select Case
' branch, and objDATxn holds the connection and any transaction under the key strunqid.
Option Explicit On
Imports System.Xml
Imports System.Xml.XPath
Imports System.Data
Imports System.Data.SqlClient
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.DAL_Loans
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.BL_Loans
Imports WELNONO.BRValidation

Public Class OM_LON_ERT
    ''' <summary>
    ''' Message container that FuncAppendMessage adds coded messages to and FuncSetXMLString embeds
    ''' in each reply. Some branches replace it outright with the message XML returned in element 1
    ''' of FnRecValdtn or FndeleteAst.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' strunqid keys the connection and transaction in objDATxn and is passed to every validation,
    ''' data and pending-record call, so all work in one request shares it.
    ''' </summary>
    Private strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' StrRet is the three-element array (VB array bounds are inclusive) that FnSetToDB and
    ''' FnCallFrmUIEvent return, with a status in element 0 and reply XML in element 1.
    ''' </summary>
    Private StrRet(2), strdraft As String
    Private strstatus As String
    ''' <summary>
    ''' StrLclRet holds the latest status and XML pair from a validation, data or pending call.
    ''' Arrays are references, so assigning a call's result to it shares that array rather than
    ''' copying it. StrLclBR holds FnBrValidation's result in MC.
    ''' </summary>
    Private StrLclRet(2), StrLclBR(2) As String
    Private strmode, strCrtdBy, strDtTime As String
    ''' <summary>
    ''' strScrMVal is "BrID|PrdID|AcctID" from the screen table's first row and names the record in
    ''' the pending, delete and status calls.
    ''' </summary>
    Private strScrChangXML, strScrMVal As String
    Private strScrID, strUsrID As String
    ''' <summary>
    ''' strPKID holds HDU_PK_ID from TBLCONTROLDEF, which U, H, G, GC and GF use to find a pending
    ''' record, history or draft. strTblName is the name of the first parsed table, taken as the
    ''' screen table.
    ''' </summary>
    Private strKyFlds, strPKID, strTblName As String
    ''' <summary>
    ''' stropbrid is the request's evBrId, passed along with strScrMVal to the pending-record and
    ''' status calls.
    ''' </summary>
    Private strid, strMsgID, strlinkid, stropbrid As String
    Private strdispfld As String = ""
    Private strtxnflag, strMnuID As String
    Private strxmlout, strxml2 As String
    Private strScrMnVal, strlogtime As String
    ''' <summary>
    ''' Event and entity values filled by FuncGetXMLString and passed to FuncSetXMLString for each
    ''' reply. FnCallFrmUIEvent changes evTASKNAME in it before building its reply.
    ''' </summary>
    Private colnEntVar() As Collection
    Private objdal As DAL_LON_ERT = New DAL_LON_ERT
    Private objxmlmsg As WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage = New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objsys As DAL_WELNONO.clsWELNONO = New DAL_WELNONO.clsWELNONO
    Private objWELNONOGEN As WELNONO.WELNONOGEN.clsWELNONOGEN = New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private ObjWELNONO As DAL_WELNONO.clsWELNONO = New DAL_WELNONO.clsWELNONO
    Private objtheysdll As WELNONOFRW.FRW.TTDeveloper.StrManip = New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objdraft As WELNONOFRW.FRW.TTDraft.DAL_Draft = New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objuna As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized = New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Keeps connections and transactions by key. Every method here opens, commits, rolls back and
    ''' closes through it using strunqid.
    ''' </summary>
    Private objDATxn As TTDataAccess.FRW.TTDataAccess.DAComCon = New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objthedll As WELNONOFRW.FRW.TTDeveloper.StrManip = New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objconfig As WELNONOFRW.FRW.CBS_Config.CBS_Config = New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objbl As BL_LON_ERT = New BL_LON_ERT
    Private objSeqGen As WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator = New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private strLang As String
    Private objbr As ClsBRValidation = New ClsBRValidation
    ''' <summary>
    ''' These DataSets are fields, not locals. Each branch reassigns the ones it uses, and a value
    ''' left by one call, such as ds, is what the next call starts with until it is overwritten.
    ''' </summary>
    Dim dsnew As New DataSet, dsobj As New DataSet, dsapp As New DataSet, dsby As New DataSet, dsdraft As New DataSet, ds As New DataSet, dsHis As New DataSet, dssel As New DataSet, dsun As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' TxnFlag is True from FuncBeginTransaction until the branch commits or rolls back. The
    ''' Finally blocks of FnSetToDB and FnDeleteFrmDB roll back while it is still True, which covers
    ''' early Returns and exceptions. Each branch that ends the transaction itself sets it to False,
    ''' so Finally does not roll back a second time.
    ''' </summary>
    Private TxnFlag As Boolean
    Dim StrMsgParam As String
    Dim strerrmsg1, strBrID, strPrdID, strAcctID, strmsgparam1, strmsgparam2, strerrmsgBR As String
    ''' <summary>
    ''' When _ParentMnuId is non-empty, the MC pending path also stores _ParentXML as a pending
    ''' record under that menu id, ahead of the screen's own record.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    ''' <summary>
    ''' Reads data for the mode in evOprtnTag. N loads current values for a new entry, M the record
    ''' or its pending version for change, U a pending record by key, V the record for viewing, H
    ''' its history and G a draft. Element 0 is -1 when data came back and 1 on refusal or a missing
    ''' record, with some pending-record codes passed through; element 1 is the reply XML.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Dim StrRetFetUI(2), StrRetFet(2), StrRetFetData() As String
        Dim dsfet As DataSet
        Dim strXMLFet, strRetFetXML As String
        Try
            ' Three elements, indices 0 to 2. A mode not matched below returns this array with
            ' every element Nothing.
            StrRetFet = New String(2) {}
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' Opened before the Select so every branch shares it; Finally closes it on every exit.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "N"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' In N, FnRecValdtn status -1 lets the new entry go ahead and status 1 gives
                    ' V023. Any other status is returned as is, with the reply built just below.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    ' StrRetFet now refers to the same array object as StrLclRet, not a copy, so
                    ' writing an element through either name changes both.
                    StrRetFet = StrLclRet
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    StrRetFet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                    ' FnLngetdata runs whatever the validation status. Its first table must have a
                    ' row, because the -1 branch reads Rows(0) without a check.
                    StrRetFetData = objdal.FnLngetdata(strunqid, strBrID, strPrdID, strAcctID)
                    dsfet = objthedll.FnXMLToDS(StrRetFetData(1), "")
                    If StrLclRet(0) = "-1" Then
                        ' Each current figure fills both the editable column and its Ex column, so
                        ' the screen opens with revised and existing values equal. An EMI of 1200
                        ' gives EMI 1200 and ExEMI 1200; Tenure fills Tenr and ExTenr, and LnAmt
                        ' also fills RevLnAmt.
                        ds.Tables("SAM_tERT").Rows(0).Item("SancAmt") = dsfet.Tables(0).Rows(0).Item("SancAmt")
                        ds.Tables("SAM_tERT").Rows(0).Item("LnAmt") = dsfet.Tables(0).Rows(0).Item("LnAmt")
                        ds.Tables("SAM_tERT").Rows(0).Item("EMI") = dsfet.Tables(0).Rows(0).Item("EMI")
                        ds.Tables("SAM_tERT").Rows(0).Item("ROI") = dsfet.Tables(0).Rows(0).Item("ROI")
                        ds.Tables("SAM_tERT").Rows(0).Item("Tenr") = dsfet.Tables(0).Rows(0).Item("Tenure")
                        ds.Tables("SAM_tERT").Rows(0).Item("ExEMI") = dsfet.Tables(0).Rows(0).Item("EMI")
                        ds.Tables("SAM_tERT").Rows(0).Item("ExROI") = dsfet.Tables(0).Rows(0).Item("ROI")
                        ds.Tables("SAM_tERT").Rows(0).Item("ExTenr") = dsfet.Tables(0).Rows(0).Item("Tenure")
                        ds.Tables("SAM_tERT").Rows(0).Item("RevLnAmt") = dsfet.Tables(0).Rows(0).Item("LnAmt")
                        StrRetFet(0) = "-1"
                        ' The reply is rebuilt from ds, which now holds the fetched figures, with
                        ' StrErrMsg. This replaces the XML that carried the validation messages.
                        StrRetFet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ElseIf StrLclRet(0) = "1" Then
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        strRetFetXML = clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strRetFetXML, "")
                        ' On refusal the reply is built from dsobj, the request as received,
                        ' rather than from ds.
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRetFet(0) = "1"
                        StrRetFet(1) = XMLStr
                    End If
                    Exit Select
                ' In M the check runs on the request's own data. Status -1 gives V017 and 0
                ' returns FnRecValdtn's messages, both as status 1. Any other status goes on to
                ' look for a pending record before reading the stored one.
                Case "M"
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' FnFetchFrmUnAuth status 6 adds P009 and is returned as 6. Status 0 means no
                    ' pending record, so stored data is read through Fngetdata. Any other status
                    ' means a pending record came back, and its saved screen is shown instead.
                    StrRetFet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrRetFet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
                        StrRetFet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ElseIf StrRetFet(0) <> "0" Then
                        dsun = objthedll.FnXMLToDS(StrRetFet(1), "")
                        ' The pending row's first column holds a whole screen XML, so it is parsed
                        ' a second time to get the screen tables.
                        ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0), "")
                        ' If that saved screen has no rows, nothing is returned here. The Select
                        ' ends and the caller gets FnFetchFrmUnAuth's status and its raw XML.
                        If ds.Tables(0).Rows.Count > 0 Then
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                            StrRetFet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrRetFet
                        End If
                    Else
                        ' Fngetdata status 1 means nothing was read and gives V017. Otherwise its
                        ' data is returned with the request's control table and status -1.
                        StrRetFetData = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
                        dsfet = New DataSet
                        Dim dtfet As New DataTable
                        If StrRetFetData(0) <> "1" Then
                            dsfet = objthedll.FnXMLToDS(StrRetFetData(1), "")
                            ' A DataTable can belong to only one DataSet, so the control table is
                            ' copied before it is added to dsfet.
                            dtfet = dsobj.Tables("TBLCONTROLDEF").Copy()
                            dsfet.Tables.Add(dtfet)
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                            StrRetFet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsfet, StrErrMsg)
                            StrRetFet(0) = "-1"
                            Return StrRetFet
                        Else
                            StrRetFet(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRetFet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrRetFet
                        End If
                    End If
                    Exit Select
                ' U reads a pending record by HDU_PK_ID, unpacks the screen XML in its first
                ' column and reports -1 whatever FnGETUnAuth returned.
                Case "U"
                    strPKID = CStr(dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
                    StrRetFetUI = objuna.FnGETUnAuth(strunqid, strPKID)
                    ' dsobj is replaced here by the outer pending row, so the request's own tables
                    ' are gone for the rest of this call.
                    dsobj = objthedll.FnXMLToDS(StrRetFetUI(1), "")
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    strXMLFet = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    StrRetFet(0) = "-1"
                    StrRetFet(1) = strXMLFet
                    Exit Select
                ' V validates the request. Status -1 gives V002 naming BrID, PrdID and AcctID, and
                ' 0 returns the validation messages. Any other status reads the record, and
                ' Fngetdata status 1 then gives P019.
                Case "V"
                    Dim dtdata2 As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) = "-1" Then
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        strRetFetXML = clsXMLMessage.FnAssgnMsgParam("BrID, PrdID, AcctID", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strRetFetXML, "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    StrRetFetData = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
                    If StrRetFetData(0) <> "1" Then
                        dssel = objthedll.FnXMLToDS(StrRetFetData(1), "")
                        dtdata2 = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dssel.Tables.Add(dtdata2)
                        ' V and H pass "Y" as the first of the two final flags to
                        ' FnReturnRecStatusEnt, where M and U pass "N".
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        StrRetFet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                        ' CStr(-1) yields "-1", the same success code the other branches write as
                        ' a literal.
                        StrRetFet(0) = CStr(-1)
                        Return StrRetFet
                    Else
                        StrRetFet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        StrRetFet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRetFet
                    End If
                ' H reads the history rows for HDU_PK_ID. Status 1 from FnGetHist gives P019 and
                ' status 1.
                Case "H"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    strPKID = CStr(dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
                    StrRetFetUI = objdal.FnGetHist(strunqid, strPKID)
                    If StrRetFetUI(0) <> "1" Then
                        dsHis = objthedll.FnXMLToDS(StrRetFetUI(1), "")
                        ' The history table is renamed SAM_tERT, the name under which this class
                        ' reads the screen table. The request's control table is then copied in
                        ' beside it.
                        dsHis.Tables(0).TableName = "SAM_tERT"
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        StrRetFet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        StrRetFet(0) = CStr(-1)
                        Return StrRetFet
                    Else
                        StrRetFet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        StrRetFet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRetFet
                    End If
                ' G loads a draft by HDU_PK_ID. The saved screen XML sits in the first column of
                ' the draft row and is parsed a second time.
                Case "G"
                    Dim oDraftDs As New DataSet
                    strPKID = CStr(dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
                    StrRetFetUI = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(StrRetFetUI(1), "")
                    oDraftDs = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    ' The draft's key is written back into the reply's control table, because GF
                    ' and GC read HDU_PK_ID from the request to update or delete this draft.
                    oDraftDs.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    StrRetFet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, oDraftDs, StrErrMsg)
                    StrRetFet(0) = CStr(-1)
                    Exit Select
            End Select
            ' N, U and G return from here, and so does M when a pending status 6 or an empty
            ' pending screen ends the Select.
            Return StrRetFet
        Catch ex As Exception
            Throw
        Finally
            ' Runs after every Return and after the rethrow, so the connection keyed by strunqid
            ' is closed on each exit.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
#Region "Setting Information to DataBase"
    ''' <summary>
    ''' Saves according to evOprtnTag, with each write inside a ReadCommitted transaction on the
    ''' connection keyed by strunqid. An exception is rethrown to the caller after Finally
    ''' runs.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' strResult starts at -1 and becomes 0 at the first failed write. The commit-or-rollback
        ' decision reads it.
        Dim strResult As String = "-1"
        Dim StrUnAuthDs(), readxslStr As String
        Dim dsc1 As New DataSet
        Dim StrRetUI(2) As String
        Dim strAccDtXML As String
        Dim StrRetValidate(2) As String
        Dim strAppRemarks, strAppStatus As String
        Dim TaskRetValidate(2) As String
        Dim strAccctRemarks, strAccctStatus As String
        Dim caseval As Integer = 0
        Dim sms As String
        Dim i As Integer
        Dim StrRetUI1(2), StrRetUI2(2), StrRetUI3(2), StrRetUI4(2) As String
        Dim TmpReqRes As String
        Dim j As Integer
        Dim strAppRemarks1, strsql, strelig, stracctstatus1, strBillDate, strAddonrate, strxmlnew, StrLclXMLStr, _
             stracctno1, sacctno, strcode, strtemplate, strTempXML, strdelete As String
        Dim dEMIAmt As Decimal
        Dim strOd As String

        Try
            strResult = "-1"
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)


            Select Case strmode
                ' NC stores a new entry as a pending record. GC does the same and also deletes the
                ' draft it came from, both in one transaction.
                Case "NC", "GC"
                    Dim nxtstg As String
                    Dim nxtvalues As String
                    nxtstg = "N"
                    nxtvalues = "Y"

                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Here FnRecValdtn status -1 lets the entry be stored and status 1 gives V023
                    ' for "Record". Any other status passes FnRecValdtn's message XML through with
                    ' that status.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    dsnew = ds.Copy()
                    ' DataTableCollection.Remove throws if the table is absent, so the request
                    ' must carry TBLCONTROLDEF and TBLOMTASK in every mode that strips them.
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    ' strscreenxml is regenerated from ds. This is the XML stored as the pending
                    ' record, which M in FnFetchFrmDB and mode A later unpack from the row's first
                    ' column.
                    strscreenxml = objthedll.FnDSToXML(ds)
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        ' FnInsertUnAuth must return -1. Otherwise strResult becomes 0 and P006 is
                        ' not added.
                        If StrLclRet(0) <> "-1" Then strResult = "0"
                        If strResult = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg

                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = strResult

                        ' GC deletes the draft keyed by HDU_PK_ID inside the same transaction, so
                        ' a failed deletion also undoes the pending insert. StrLclRet now holds
                        ' the deletion's result.
                        If strmode = "GC" Then
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then strResult = "0"
                        End If

                        ' An insert of -1, plus a deletion of -1 for GC, leaves strResult at -1
                        ' and commits with status -1. A failure of either rolls back and returns
                        ' status 0.
                        If strResult = "-1" Then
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
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        strxmlnew = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strxmlnew, "")
                        StrLclRet(0) = "1"
                    Else
                        StrErrMsg = StrLclRet(1)
                    End If
                    ' The reply is rebuilt from dsobj, the parsed request, for every outcome. NC
                    ' and GC return here and skip the shared ending.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
               
                ' MC changes an existing record, and FnRecValdtn status 1 is the one that lets it
                ' go on, the reverse of NC. FnBrValidation runs on the screen data without control
                ' tables before any transaction starts.
                Case "MC"
                    Dim ChngCrd As Integer = 0
                    Dim nxtstg As String
                    nxtstg = "Y"

                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    Dim strxml As String
                    strxml = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrRetValidate = objbl.FnRecValdtn(strunqid, strxml)
                    dsnew = ds.Copy()
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang, False, "", "", "", "", "")
                    ' FnBrValidation status 0 returns at once with status 0 and V007. V007's
                    ' parameters are the ChequeDt caption and the text after it, joined by "|".
                    If StrLclBR(0) = "0" Then
                        strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tERT", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    If StrRetValidate(0) = "1" Then
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)

                        TxnFlag = True
                        ' FnChkApprv status 0 sends the change straight to FnUpdPDC with LSTMODBY
                        ' and LSTMODDT added. Any other status first checks for a pending record
                        ' for this key.
                        StrRetUI = objuna.FnChkApprv(strunqid, strMnuID)

                        strxml = objthedll.FnDSToXML(ds)
                        If StrRetUI(0) = "0" Then
                            ' FnAssignToDS adds these as new string columns of the first table,
                            ' which fails if the columns already exist.
                            FnAssignToDS(ds, "LSTMODBY", strUsrID)
                            FnAssignToDS(ds, "LSTMODDT", strDtTime)
                            strxml = objthedll.FnDSToXML(ds)
                            StrLclRet = objdal.FnUpdPDC(strMnuID, strunqid, strxml, strDtTime, strUsrID, AllowOverride, nxtstg, ChngCrd, strmode, strLang)
                            If StrLclRet(0) <> "-1" Then strResult = "0"
                            ' FnUpdPDC status 0 returns with V007 while TxnFlag is still True, so
                            ' Finally rolls the transaction back. Other statuses that are not -1
                            ' fall through to the rollback below.
                            If StrLclRet(0) = "0" Then
                                strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tERT", "ChequeDt")
                                strmsgparam2 = "six months from current date."
                                strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            End If
                        Else
                            ' Status 0 from FnFetchFrmUnAuth means no pending record exists, so
                            ' FnUpdPDC runs and then a new pending record is inserted. Otherwise
                            ' the existing pending record is overwritten with this screen.
                            StrRetUI1 = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                            If StrRetUI1(0) = "0" Then
                                ' In this path strxml has no LSTMODBY or LSTMODDT columns, since
                                ' those are added only in the FnChkApprv status 0 path.
                                StrLclRet = objdal.FnUpdPDC(strMnuID, strunqid, strxml, strDtTime, strUsrID, AllowOverride, nxtstg, ChngCrd, strmode, strLang)
                                If StrLclRet(0) <> "-1" Then strResult = "0"
                                If StrLclRet(0) = "0" Then
                                    strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tERT", "ChequeDt")
                                    strmsgparam2 = "six months from current date."
                                    strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                End If

                                ' With a parent menu set, the parent's pending record is inserted
                                ' from _ParentXML only if none exists under that menu, and the
                                ' child's only after that insert succeeds. A failed parent insert
                                ' sets strResult to 0 without inserting the child. If the parent
                                ' already has a pending record, only the child is inserted.
                                If _ParentMnuId <> "" Then
                                    StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                    If StrLclRet(0) = "0" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                        If StrLclRet(0) = "-1" Then

                                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                            If StrLclRet(0) <> "-1" Then strResult = "0"
                                        Else
                                            strResult = "0"
                                        End If

                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then strResult = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then strResult = "0"
                                End If

                                If StrLclRet(0) <> "-1" Then strResult = "0"
                            Else
                                ' The existing pending record for this key is overwritten with the
                                ' new screen XML.
                                StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                                If StrLclRet(0) <> "-1" Then strResult = "0"
                            End If
                        End If
                        ' A commit adds P001, and a rollback sets status 0. In both cases the
                        ' reply is rebuilt at the shared ending.
                        If strResult = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                        StrLclRet(1) = StrErrMsg

                    ElseIf StrRetValidate(0) = "-1" Then
                        StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tERT", "ChequeDt")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        strxml = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strxml, "")
                        StrLclRet(0) = "1"
                        StrRet(0) = "1"
                    Else
                        StrErrMsg = StrRetValidate(1)
                        StrLclRet(1) = StrErrMsg
                        StrRet(0) = "1"
                    End If
                    Exit Select
                ' A applies a pending record. FnApprove's row is merged back into a full screen
                ' and written through FnUpdLONAct, then the pending record is deleted.
                Case "A"
                    Dim dsc2 As New DataSet
                    Dim dsc2old As New DataSet
                    Dim nxtstg As String
                    Dim ChngCrd As Integer = 1
                    nxtstg = "N"

                    ds = objthedll.FnXMLToDS(strscreenxml, "")

                    dsnew = ds.Copy()
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrRetUI = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    ' Only status 1 carries a pending record to apply. Statuses 2 to 5 just select
                    ' P003, P009, P010 or P007, and 3 to 5 the status 0. For those, TxnFlag stays
                    ' True and Finally rolls back the open transaction.
                    If StrRetUI(0) = "1" Then

                        dsc2 = objthedll.FnXMLToDS(StrRetUI(1), "")
                        ' The first column of FnApprove's row holds the saved screen XML. Parsing
                        ' it restores the screen tables.
                        dsc2old = objthedll.FnXMLToDS(dsc2.Tables(0).Rows(0).Item(0), "")


                        ds = dsc2old.Copy()
                        ' Columns from index 1 onward are the pending row's other fields, each
                        ' added to the screen's first table as a string column with its value.
                        ' With columns (XML, A, B), the loop runs for j = 1 and 2 and adds A and
                        ' B. CStr raises an exception on a DBNull value, so none of these fields
                        ' may be null.
                        For j = 1 To dsc2.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsc2.Tables(0).Columns(j).ToString(), CStr(dsc2.Tables(0).Rows(0).Item(j)))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        Dim strxml As String
                        strxml = objthedll.FnDSToXML(ds)

                        ' The loan account update and the deletion of the pending record share one
                        ' transaction, and both must return -1 to commit. P003 or E014 reflects
                        ' whether both succeeded and were committed.
                        StrLclRet = objdal.FnUpdLONAct(strMnuID, strunqid, strxml, strDtTime, strUsrID, AllowOverride, nxtstg, ChngCrd, strmode, strLang)

                        ' FnDeleteUnAuth runs whatever FnUpdLONAct returned.
                        StrUnAuthDs = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                        If StrLclRet(0) = "-1" And StrUnAuthDs(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                        If StrLclRet(0) = "-1" And StrUnAuthDs(0) = "-1" Then
                            strAppStatus = "P003"
                        Else
                            strAppStatus = "E014"
                        End If
                    Else

                        If StrRetUI(0) = "2" Then
                            strAppStatus = "P003"

                        ElseIf StrRetUI(0) = "3" Then
                            strAppStatus = "P009"
                            StrRet(0) = "0"

                        ElseIf StrRetUI(0) = "4" Then
                            strAppStatus = "P010"
                            StrRet(0) = "0"

                        ElseIf StrRetUI(0) = "5" Then
                            strAppStatus = "P007"
                            StrRet(0) = "0"

                        End If
                    End If
                    ' The chosen code's resource text is appended as a PROCESS message. The reply
                    ' stored here is replaced at the shared ending.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strAppStatus, "PROCESS", objthedll.FNReadResource(strAppStatus, strLang, "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Exit Select
                ' NF stores the request screen as a new draft. Status -1 from FnInsertDraft adds
                ' P005 and commits. Anything else adds Err001, rolls back and becomes the returned
                ' status.
                Case "NF"
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "Err001", "validation", objthedll.FNReadResource("Err001", strLang, "MSG"), "")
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
                    Exit Select
                ' GF overwrites the draft keyed by HDU_PK_ID. Status -1 adds P005 and commits;
                ' anything else adds E001 and rolls back.
                Case "GF"
                    ds = New DataSet
                    strPKID = CStr(dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objthedll.FNReadResource("E001", strLang, "MSG"), "")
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
                    Exit Select
                ' R rejects the pending record for this key through FnReject. Status -1 adds P004
                ' and commits.
                Case "R"
                    Dim nxtstg As String
                    Dim ChngCrd As Integer = 1
                    Dim strxml As String
                    nxtstg = "R"
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strxml = objthedll.FnDSToXML(ds)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' A failed FnReject gives E001 and status 0. TxnFlag stays True and Finally
                    ' rolls back.
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg


                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        ' Only element 1 has changed since the outer test, so StrLclRet(0) is
                        ' still -1 and this test takes the commit branch.
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrLclRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                        StrRet(0) = "0"
                    End If
                    Exit Select
            End Select
            ' Every mode except NC and GC, which return earlier, ends here. The reply is rebuilt
            ' from dsobj and StrErrMsg, replacing whatever XML the branch stored. The status is
            ' StrRet(0): NF and GF set it from the draft call, while A, R and the MC paths that
            ' reach this line keep the -1 set on entry unless they failed validation, rolled back,
            ' were refused by FnApprove or FnReject failed.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Runs on every exit, including after the rethrow, so a transaction a branch left open
            ' is rolled back before the connection is closed.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
#End Region
#Region "Deleting from Database"
    ''' <summary>
    ''' Only mode D does any work. The returned array holds the delete's status in element 0 and the
    ''' reply XML in element 1.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Dim StrRetDelete(2), strDeleteXML, strDeleteRemarks, Mntxt As String
        Dim MakerChkDelete, PDCExists As Boolean
        Try
            StrRetDelete = New String(2) {}
            MakerChkDelete = False
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            ' AssetCode is read from the screen table before the mode is checked, so a request
            ' without that column fails in every mode.
            Mntxt = CStr(dsobj.Tables(strTblName).Rows(0).Item("AssetCode"))
            Select Case strmode
                Case "D"



                    ' The connection and transaction are opened only in D.
                    objDATxn.FuncCreateConnection(strunqid, strconn)
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strXML = objthedll.FnDSToXML(ds)
                    objdal.ScrXmlSchema = _ScrXmlSchema

                    strDeleteRemarks = "Y"
                    ' FndeleteAst gets the screen id, the record key, remarks "Y" and
                    ' MakerChkDelete as text, which CStr turns into "False".
                    StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strDeleteRemarks, CStr(MakerChkDelete))
                    ' Status -1 adds P004 and commits. Any other status makes FndeleteAst's
                    ' message XML the message container and leaves the transaction open for
                    ' Finally to roll back.
                    If StrLclRet(0) = "-1" Then


                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg

                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        ' StrLclRet(0) is unchanged since the outer test, so the commit branch is
                        ' the one taken.
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrLclRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                    Else
                        StrErrMsg = StrLclRet(1)
                    End If
            End Select
            ' The status and reply both come from StrLclRet, and the reply is rebuilt from dsobj
            ' with the gathered messages.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRetDelete(1) = StrLclRet(1)
            StrRetDelete(0) = StrLclRet(0)
            Return StrRetDelete

        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
#End Region
#Region "Assigning values from Control to DS"
    ''' <summary>
    ''' Adds a string column named ItmName to the first table and sets it to ItmVal on row 0. The
    ''' table needs a row 0 and must not already have that column, because DataColumnCollection.Add
    ''' throws on a duplicate name; ItmVal must not be Nothing. The function has no Return, so it
    ''' yields Nothing and callers use it as a statement.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
    ''' <summary>
    ''' The schema is passed to FuncGetXMLString when requests are parsed. It is also copied into
    ''' objbl and objdal just before they validate or write, so a new value applies from the next
    ''' such call.
    ''' </summary>
    Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
	


    ''' <summary>
    ''' A non-empty value makes MC's pending path store ParentXML as a pending record under this
    ''' menu id as well.
    ''' </summary>
    Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    ''' <summary>
    ''' Screen XML stored as the parent's pending record. It is read only when ParentMnuId is
    ''' non-empty.
    ''' </summary>
    Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
#Region "Assign Value to String"
    ''' <summary>
    ''' Parses a request and fills the shared fields every data method reads. The first
    ''' FuncGetXMLString call fills colnEntVar and DSScr against the schema; the second fills dsEve,
    ''' whose first row holds the ev fields. The first table of DSScr is taken as the screen table
    ''' and needs a row with BrID, PrdID and AcctID, and TBLCONTROLDEF needs HDU_PK_ID. A missing
    ''' row or column raises an exception that is rethrown.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DSScr As DataSet)
        Try
            DSScr = New DataSet
            Dim dsEve As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DSScr, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsEve, DSScr, StrErrMsg)

            strScrID = CStr(dsEve.Tables(0).Rows(0).Item("evScrId"))
            strUsrID = CStr(dsEve.Tables(0).Rows(0).Item("evUsrId"))


            strmode = CStr(dsEve.Tables(0).Rows(0).Item("evOprtnTag"))
            strMnuID = CStr(dsEve.Tables(0).Rows(0).Item("evMnuId"))
            strlogtime = CStr(dsEve.Tables(0).Rows(0).Item("evLogTime"))
            strDtTime = CStr(dsEve.Tables(0).Rows(0).Item("evDateTime"))
            strLang = CStr(dsEve.Tables(0).Rows(0).Item("evUsrBrwLang"))

            strTblName = DSScr.Tables(0).TableName
            ' The parts are joined with no separator: user "U1", screen "S9" and time "T" give
            ' "U1S9T".
            strunqid = strUsrID & strScrID & strDtTime

            ' The connection string is read from configuration on each parse.
            strconn = objconfig.GetCnStr
            ' BrID 001, PrdID 10 and AcctID 55 give "001|10|55".
            strScrMVal = CStr(DSScr.Tables(strTblName).Rows(0).Item("BrID") + "|" + DSScr.Tables(strTblName).Rows(0).Item("PrdID") + "|" + DSScr.Tables(strTblName).Rows(0).Item("AcctID"))
            strBrID = CStr(DSScr.Tables(strTblName).Rows(0).Item("BrID"))
            strPrdID = CStr(DSScr.Tables(strTblName).Rows(0).Item("PrdID"))
            strAcctID = CStr(DSScr.Tables(strTblName).Rows(0).Item("AcctID"))

            ' The serialised request screen, which FnSetToDB stores as a pending record or a
            ' draft.
            strscreenxml = objthedll.FnDSToXML(DSScr)
            strPKID = CStr(DSScr.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
            stropbrid = CStr(dsEve.Tables(0).Rows(0).Item("evBrId"))

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "FuncGenCode"
    ''' <summary>
    ''' Asks objSeqGen for the next value for strPurpose, and for the branch when one is given, then
    ''' returns the Value column of the first row. When the result has no table or no row, the
    ''' function ends without a Return and yields Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Dim dsuni As DataSet = New DataSet()
        Dim dsGenCode As DataSet = New DataSet()
        Dim strGenCode As String

        Try
            dsuni = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID), "")

            If dsuni.Tables.Count > 0 Then
                If dsuni.Tables(0).Rows.Count > 0 Then
                    strGenCode = CStr(dsuni.Tables(0).Rows(0).Item("Value"))
                    Return strGenCode
                End If
            End If
        Catch
            Throw
        End Try
    End Function
#End Region
#Region "Gert the Xml String of The Combo Values"
    ''' <summary>
    ''' Replaces the shared ds with FnRtnListItem's list for strPurpose and returns it as XML. It
    ''' passes the strunqid left by the most recently parsed request.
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
#End Region
#Region "FuncGenCodeChk"
    ''' <summary>
    ''' Hands strCurVal to objSeqGen.SetNextValue. When the Changed column is anything but "0", the
    ''' generated Value is returned; otherwise strCurVal itself is. For Changed "1" and Value "A2"
    ''' the result is "A2". The first table of the result must have a row.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Dim dsgen As DataSet = New DataSet()
        Dim dsUniqueID As DataSet = New DataSet()
        Dim strUniqueGenID As String
        Try
            dsUniqueID = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If dsUniqueID.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strUniqueGenID = CStr(dsUniqueID.Tables(0).Rows(0).Item("Value"))
            Else
                strUniqueGenID = strCurVal
            End If
            Return strUniqueGenID

        Catch
            Throw
        End Try
    End Function
#End Region
#Region " Initializes the Page "
    ''' <summary>
    ''' Builds the opening screen by parsing the request into a fresh DETAIL DataSet. It puts the
    ''' request's evBrId into TBLCONTROL.OprBrID and SAM_tERT.BrID, so both tables need a first row.
    ''' The status is always -1.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Dim dsInit As DataSet
        Dim StrRetInit(2) As String
        Try
            dsInit = New DataSet
            StrRetInit = New String(2) {}
            dsInit.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsInit, StrErrMsg, _ScrXmlSchema)
            dsInit.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsInit.Tables("SAM_tERT").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            StrRetInit(0) = "-1"
            StrRetInit(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsInit, StrErrMsg)
            Return StrRetInit
        Catch
            Throw
        End Try
    End Function
#End Region

#Region "Call from User Interface Event"
    ''' <summary>
    ''' Sets the task state from the SecAmtChk column of the first table. "Y" sets evTASKNAME to
    ''' TSK_ENB; any other value sets TSK_DSB and zeroes SecPercentLBound and SecPercentUBound. The
    ''' reply is built from the shared ds and returned in StrRet with status -1.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim SecExists As String

            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            SecExists = CStr(ds.Tables(0).Rows(0).Item("SecAmtChk"))

            If SecExists = "Y" Then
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
    ''' <summary>
    ''' Caption source that FnReadCaption reads for the ChequeDt label in MC messages. It is also
    ''' copied into objbl before validation.
    ''' </summary>
    Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
End Class
