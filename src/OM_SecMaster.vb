' Handles a security-master screen's requests. FnFetchFrmDB loads a record for display, and
' FnSetToDB inserts, updates, approves, rejects or drafts one; each picks its branch from the
' operation tag in the request's event header. Both start with FnAssgnEvToStr, which parses the
' request XML into the instance fields (entity collection, screen dataset, user, menu, language,
' SecCode and the connection key strUnqID), so it must run before any other step. Each then opens
' a connection keyed by strUnqID, hands that key to every business, data, queue and draft call,
' and closes it in Finally. Slot 0 of the returned string array is a status, with "-1" meaning
' success, and slot 1 is response XML built from the entity collection, a dataset and the
' accumulated StrErrMsg.
Option Strict Off
Imports System.Xml.XPath
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTCommonfun
Imports WELNONOFRW.FRW.TTServices
Imports WELNONOFRW.FRW.TTDeveloper
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.BL_Loans.Cls_BL_SecMaster
Imports WELNONO.DAL_Loans.Cls_DAL_SecMaster

Public Class OM_SecMaster
    Private strXML, strMode As String
    Private strScrID As String
    Private strUsrID As String
    Private strOPRTN As String
    Private strMnuID As String
    Private strLogDt As String
    Private strLogDate As String
    Private strunqDt As String
    Private strKeyID As String
    ''' <summary>
    ''' Serialized copy of the screen dataset, taken by FnAssgnEvToStr. Save branches reparse it
    ''' whenever they need a fresh copy of the submitted data, and some rewrite it after editing so
    ''' that the queued or drafted XML matches.
    ''' </summary>
    Private StringXml As String
    Private strKyFlds As String
    ''' <summary>
    ''' SecCode of the record in hand and the key passed to the unauthorized-queue calls and
    ''' FnReturnRecStatusEnt. The "U" fetch and the "NC"/"GC" code allocation overwrite it.
    ''' </summary>
    Private strScrMVal As String
    Private strTblName As String
    Private strConn As String
    ''' <summary>
    ''' Connection and transaction key: user ID, then menu ID, then event time with spaces removed,
    ''' built in FnAssgnEvToStr or FnRtnListItem.
    ''' </summary>
    Private strUnqID As String
    ''' <summary>
    ''' HDU_PK_ID from TBLCONTROLDEF. It locates the queue or draft entry for "U", "G", "GC" and
    ''' "GF", and becomes the record's Pk_ID on approval.
    ''' </summary>
    Private strpkid As String
    Private intretval As Integer
    Dim colParam As Collection
    ''' <summary>
    ''' Entity values parsed from the request, each a Collection keyed "NAME" and "INNERTEXT". Every
    ''' response is built from it, so values changed through FnChangeColValues or the
    ''' FnChngEntColValues calls reach the returned XML.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Screen dataset from the last FnAssgnEvToStr or FnInitPage. FnSetToDB's common response at
    ''' the end is built from it, whichever branch ran.
    ''' </summary>
    Private dsobj As DataSet = New DataSet
    Private retval() As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    ''' <summary>
    ''' Declared with upper bound 2, so each array holds indexes 0 to 2, and only 0 (status) and 1
    ''' (XML) are filled. StrRet is the instance's return array and is not cleared between calls;
    ''' several branches replace it wholesale with arrays returned by other calls.
    ''' </summary>
    Private StrRet(2), StrLclRet(2) As String
    ''' <summary>
    ''' Set True right after each FuncBeginTransaction and False after each commit or rollback.
    ''' FnSetToDB's Finally rolls back whenever it is still True.
    ''' </summary>
    Private TxnFlag As Boolean = False
    Private StrOprBrID As String
    Private strDispFlds As String
    ''' <summary>
    ''' Message XML that FuncAppendMessage adds to and that every response includes. It lives on the
    ''' instance, so messages appended in one call are still present in later calls unless a branch
    ''' replaces it with a validation or data-layer message.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String

    ''' <summary>
    ''' Collaborators are created once per instance and shared by all methods. objDATxn opens,
    ''' transacts, commits, rolls back and closes the connection for each strUnqID key.
    ''' </summary>
    Dim objBL As New Cls_BL_SecMaster
    Dim objDAL As New Cls_DAL_SecMaster
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDATxn As New DAComCon
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objDALBS As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objtll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Private stredit, strhispkid As String
    ''' <summary>
    ''' Scratch datasets and arrays shared by the branches of the two main methods.
    ''' </summary>
    Private ds As New DataSet
    Private dsun As New DataSet
    Private str As String
    Private str1() As String
    Private dsmod As New DataSet
    Private dt As New DataTable
    Private strauth() As String
    Private dstest As New DataSet
    Private retstr As String
    Private dssel As New DataSet
    Private strsel() As String
    Private strhis() As String
    Private dshis As New DataSet
    Private dsTmp As New DataSet
    Private retvalhis() As String
    Private retvalun() As String
    Private retvaldr() As String
    Private strretval As String
    Private app As String
    Private sedit As String
    Private inthist As Integer
    Private seccode As String
    Private resbol() As String

    ''' <summary>
    ''' Returns what the screen should show for the operation tag. "N" fills a new code and top
    ''' level; "M" validates and then prefers a queued copy over the master row; "U" loads a queue
    ''' entry by HDU_PK_ID; "V" validates and reads the master row; "H" reads history; "G" loads a
    ''' draft.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()
        Try
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            ' Read before the Select because "H" uses it as the history key.
            strhispkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            Dim str As String
            ' Local copy of the submitted SecCode that hides the field of the same name; "M" and
            ' "V" look up the master row by it.
            str = dsobj.Tables(strTblName).Rows(0).Item("SecCode")
            ' Every call below receives strUnqID and works on this connection. The Finally closes
            ' it even when a branch returns early or throws.
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN
                Case "N"
                    ' FnGenerateSecCode only reads the sequence's next value, without the
                    ' SetNextValue step of FnSetSecCode. The stored code is allocated again on
                    ' "NC"/"GC", which reports P010 if it differs from this one.
                    dsobj.Tables(strTblName).Rows(0).Item("SecCode") = FnGenerateSecCode(strUnqID, "SEC")
                    objDAL.ScrXmlSchema = _ScrXmlSchema

                    ' If the top-level lookup succeeds, TopLevel and DTopLevel are copied from its
                    ' first row. Otherwise the submitted values stay, and the branch still returns
                    ' "-1".
                    StrLclRet = objDAL.FnFetchTopLevel(strUnqID, strlang)
                    If StrLclRet(0) = "-1" Then

                        dsnew = New DataSet
                        dsnew = objthedll.FnXMLToDS(StrLclRet(1), "")

                        dsobj.Tables(strTblName).Rows(0).Item("TopLevel") = dsnew.Tables(0).Rows(0).Item("TopLevel")
                        dsobj.Tables(strTblName).Rows(0).Item("DTopLevel") = dsnew.Tables(0).Rows(0).Item("DTopLevel")

                    End If
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = XMLStr

                Case "M"
                    dsun = New DataSet
                    ds = New DataSet
                    ' ds is parsed from the StringXml snapshot, so validation and any early
                    ' response work on a copy of the submitted data rather than on dsobj.
                    ds = objthedll.FnXMLToDS(StringXml, "")
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    ' A validation failure returns status "0", with the validator's message
                    ' replacing StrErrMsg and the submitted data echoed back.
                    StrLclRet = objBL.FnRecValdtn(XMLStr)
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        StrRet(0) = "0"
                        StrRet(1) = StrLclRet(1)
                    Else
                        ' The queue lookup decides the source. "6" answers with P009 and the
                        ' submitted data, "0" reads the committed master row, and any other code
                        ' loads the queued copy. In the "6" and queued cases, StrRet(0) keeps the
                        ' lookup's own code.
                        StrRet = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                        If StrRet(0) = "6" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strlang, "MSG"), "")
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        ElseIf StrRet(0) <> "0" Then 'FetchfromUnauth
                            dsun = objthedll.FnXMLToDS(StrRet(1), "")
                            ' The queue row's first column holds the record as XML of its own, so
                            ' it is parsed a second time to get the screen tables.
                            ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0), "")
                            ' With no rows, this branch leaves StrRet(1) as the queue lookup
                            ' returned it.
                            If ds.Tables(0).Rows.Count > 0 Then
                                ' The two trailing flags are "N","N" for queued data, and "Y","N"
                                ' when the data comes from the master table, as in the "0" branch
                                ' below.
                                objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "N", "N")
                                Dim dsenr As New DataSet
                                ' When the status read succeeds, the master's send-to-edit flag,
                                ' last modifier and last modified date overwrite the entity
                                ' values. On failure, the values set by FnReturnRecStatusEnt stay.
                                ' The same block recurs in the "0", "U", "V" and "H" branches.
                                StrLclRet = objDAL.FnFetchRecStatus(strUnqID, ds.Tables(strTblName).Rows(0).Item("Seccode"))
                                If StrLclRet(0) = "-1" Then
                                    dsenr = objthedll.FnXMLToDS(StrLclRet(1), "")
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsenr.Tables(0).Rows(0).Item("SendToEdit"))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsenr.Tables(0).Rows(0).Item("LstModBy"))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsenr.Tables(0).Rows(0).Item("LstModDt"))
                                End If
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                            End If
                        Else
                            dsmod = New DataSet
                            str1 = objDAL.Fngetdata(strScrID, strUnqID, str)
                            dsmod = objthedll.FnXMLToDS(str1(1), "")
                            ' Copy is required because a DataTable can belong to only one DataSet,
                            ' and adding dsobj's own table would throw. Attaching it keeps the
                            ' request's TBLCONTROLDEF in the response.
                            dt = dsobj.Tables("TBLCONTROLDEF").Copy
                            dsmod.Tables.Add(dt)
                            objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y", "N")
                            Dim dsenr As New DataSet
                            StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dsmod.Tables(strTblName).Rows(0).Item("Seccode"))
                            If StrLclRet(0) = "-1" Then
                                dsenr = objthedll.FnXMLToDS(StrLclRet(1), "")
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsenr.Tables(0).Rows(0).Item("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsenr.Tables(0).Rows(0).Item("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsenr.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsmod, StrErrMsg)
                            StrRet(0) = "-1"
                        End If
                    End If

                Case "U"
                    ' The queue entry is found by HDU_PK_ID. Its first cell is XML parsed again
                    ' into the record, and dsobj is replaced by the wrapper dataset.
                    strpkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strauth = objuna.FnGETUnAuth(strUnqID, strpkid)
                    dsobj = objthedll.FnXMLToDS(strauth(1), "")
                    dstest = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                    ' strScrMVal switches to the queued record's SecCode so FnReturnRecStatusEnt
                    ' reports on that record rather than the submitted one.
                    strScrMVal = dstest.Tables(strTblName).Rows(0).Item("Seccode")
                    objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "N", "N")
                    Dim dsenr As New DataSet
                    StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dstest.Tables(strTblName).Rows(0).Item("Seccode"))
                    If StrLclRet(0) = "-1" Then
                        dsenr = objthedll.FnXMLToDS(StrLclRet(1), "")
                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsenr.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsenr.Tables(0).Rows(0).Item("LstModBy"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsenr.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    retstr = objXMLMsg.FuncSetXMLString(ColnEntVar, dstest, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = retstr
                Case "V"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' A validation failure returns StrLclRet at once; the Finally still closes the
                    ' connection.
                    StrLclRet = objBL.FnRecValdtn(objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    objDAL.ScrXmlSchema = _ScrXmlSchema
                    ' A result other than "-1" passes the data layer's code and message through,
                    ' together with the submitted data.
                    strsel = objDAL.FnViewSecMaster(strScrID, strUnqID, str, strlang)
                    If strsel(0) <> "-1" Then
                        StrErrMsg = strsel(1)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = strsel(0)
                    Else
                        dssel = objthedll.FnXMLToDS(strsel(1), "")
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dssel.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y", "N")
                        Dim dsenr As New DataSet
                        StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dssel.Tables(strTblName).Rows(0).Item("Seccode"))
                        If StrLclRet(0) = "-1" Then
                            dsenr = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsenr.Tables(0).Rows(0).Item("SendToEdit"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsenr.Tables(0).Rows(0).Item("LstModBy"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsenr.Tables(0).Rows(0).Item("LstModDt"))
                        End If

                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssel, StrErrMsg)
                        StrRet(0) = "-1"
                    End If

                Case "H"
                    objDAL.ScrXmlSchema = _ScrXmlSchema

                    ' History is keyed by the HDU_PK_ID read at the top, not by SecCode.
                    strhis = objDAL.FnGetHist(strUnqID, strhispkid, strlang)
                    If strhis(0) <> "-1" Then
                        StrErrMsg = strhis(1)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = strhis(0)
                    Else
                        dshis = objthedll.FnXMLToDS(strhis(1), "")

                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dshis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y", "N")
                        Dim dsenr As New DataSet
                        StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dshis.Tables(strTblName).Rows(0).Item("Seccode"))
                        If StrLclRet(0) = "-1" Then
                            dsenr = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsenr.Tables(0).Rows(0).Item("SendToEdit"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsenr.Tables(0).Rows(0).Item("LstModBy"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsenr.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dshis, StrErrMsg)
                        StrRet(0) = "-1"
                    End If

                Case "G"

                    Dim dstest As New DataSet
                    Dim dstr As New DataSet

                    strpkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    Dim retstring() As String
                    ' The draft is found by HDU_PK_ID and, like queue entries, stores the record
                    ' as nested XML in its first cell.
                    retstring = objDraft.FnGetDraft(strUnqID, strpkid)

                    dstest = objthedll.FnXMLToDS(retstring(1), "")
                    dstr = objthedll.FnXMLToDS(dstest.Tables(0).Rows(0).Item(0), "")

                    ' Writing HDU_PK_ID back means a request built from this response carries it
                    ' again, and FnAssgnEvToStr reads it into strpkid for "GF" and "GC".
                    dstr.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strpkid
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dstr, StrErrMsg)
                    ' Option Strict Off converts the integer -1 to the string "-1".
                    StrRet(0) = -1

            End Select

            ' For a tag no case handles, StrRet is returned with whatever the instance already
            ' held.
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Parses a request and fills the shared fields that FnFetchFrmDB and FnSetToDB depend on. DS
    ''' is replaced before parsing, so the caller's ByRef reference (dsobj) ends up pointing at the
    ''' freshly parsed screen data.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try

            DS = New DataSet
            Dim DSEvnts As New DataSet
            Dim ClmnDS As New DataSet
            Dim dt As String
            ' The schema-aware overload fills the entity collection and the screen tables. The
            ' second overload fills DSEvnts, whose first table holds the event header fields read
            ' below.
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXML, DSEvnts, ClmnDS, StrErrMsg)

            strUsrID = DSEvnts.Tables(0).Rows(0).Item("evUsrId")
            strScrID = DSEvnts.Tables(0).Rows(0).Item("evScrId")
            strOPRTN = DSEvnts.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = DSEvnts.Tables(0).Rows(0).Item("evMnuId")
            strLogDt = DSEvnts.Tables(0).Rows(0).Item("evDateTime")
            strLogDate = DSEvnts.Tables(0).Rows(0).Item("evDateTime")
            strunqDt = DSEvnts.Tables(0).Rows(0).Item("evDateTime")
            ' Spaces are removed before the time joins the key. For user "U1", menu "M5" and time
            ' "12 34", strUnqID becomes "U1M51234".
            strunqDt = Replace(strunqDt, " ", "")

            ' The first parsed table is taken as the main table. It must have at least one row and
            ' columns SecCode and SecName, and TBLCONTROLDEF must have HDU_PK_ID, or these reads
            ' throw.
            strTblName = DS.Tables(0).TableName
            strKyFlds = DS.Tables(0).Columns("SecCode").ColumnName
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("SecCode")
            StrOprBrID = DSEvnts.Tables(0).Rows(0).Item("evBrId")
            strDispFlds = DS.Tables(strTblName).Rows(0).Item("SecName")
            strlang = DSEvnts.Tables(0).Rows(0).Item("evUsrBrwLang")
            ' Snapshot taken before any branch edits the data; later branches reparse it to get
            ' the submitted values.
            StringXml = objthedll.FnDSToXML(DS)

            strConn = objBConfg.GetCnStr
            strUnqID = strUsrID & strMnuID & strunqDt
            strpkid = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
        Catch ex As Exception

            Throw
        End Try

    End Function

    ''' <summary>
    ''' Sets INNERTEXT on every entity whose NAME matches, not just the first. A Collection item
    ''' can't be replaced in place, so the old value is removed and re-added under the same key.
    ''' With Uppend, the text is appended: "AB" plus "C" gives "ABC". A name that matches nothing
    ''' changes nothing.
    ''' </summary>
    Private Function FnChangeColValues(ByVal ItemName As String, ByVal ItemValue As String, Optional ByVal Uppend As Boolean = False)
        Try
            Dim iCnt As Integer
            Dim strVal
            For iCnt = 0 To UBound(ColnEntVar)
                If ColnEntVar(iCnt).Item("NAME") = ItemName Then
                    strVal = ColnEntVar(iCnt).Item("INNERTEXT")
                    ColnEntVar(iCnt).Remove("INNERTEXT")
                    If Uppend Then
                        ColnEntVar(iCnt).Add(strVal + ItemValue, "INNERTEXT")
                    Else
                        ColnEntVar(iCnt).Add(ItemValue, "INNERTEXT")
                    End If
                End If
            Next

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to the first table, with ItmVal as its default, so the
    ''' value travels as a column default rather than being set on a particular row. A name already
    ''' present makes Columns.Add throw.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try

            Dim DSCol As New DataColumn

            DSCol.ColumnName = ItmName
            DSCol.DataType = System.Type.GetType("System.String")
            DSCol.DefaultValue = ItmVal.ToString()
            DSet.Tables(0).Columns.Add(DSCol)

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves according to the operation tag. "NC"/"GC" insert (GC also deletes its draft), "MC"
    ''' updates, "A" approves through the queue and updates the master, "R" rejects, and "NF"/"GF"
    ''' create or update a draft. Master and queue work runs read-committed, drafts
    ''' read-uncommitted. AllowOverride is only passed on to the data layer.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Try
            ' strretval starts as "-1" and any failing step sets it to "0". In "NC"/"GC", "MC" and
            ' "R" it alone decides between commit and rollback.
            strretval = -1
            StrRet(0) = -1
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)

            objDATxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN
                Case "NC", "GC"
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnRecValdtn(XMLStr)
                    If StrLclRet(0) = "-1" Then
                        ' A fresh copy of the submitted data; the edits below go into it, not into
                        ' dsobj.
                        ds = objthedll.FnXMLToDS(StringXml, "")
                        ' FnChkApprv's code picks the path. "0" writes straight to the master as
                        ' approved, with history; any other code writes an unapproved row and
                        ' queues the record for authorization.
                        strchkapp = objuna.FnChkApprv(strUnqID, strMnuID)
                        objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.dtReadCommitted)
                        TxnFlag = True
                        ' FnSetSecCode takes and sets the next sequence value. If that differs
                        ' from the code on the form (the one shown by "N"), the record, the
                        ' snapshot and strScrMVal switch to it, and P010 reports the assigned code
                        ' with the SecCode caption.
                        seccode = FnSetSecCode(strUnqID, "SEC")
                        If ds.Tables(0).Rows(0).Item("SecCode") <> seccode Then
                            ds.Tables(0).Rows(0).Item("SecCode") = seccode
                            StringXml = objthedll.FnDSToXML(ds)
                            strScrMVal = ds.Tables(strTblName).Rows(0).Item("SecCode")
                            ' The SecCode caption is joined to itself with "|" to form the message
                            ' parameters.
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "SecCode")
                            StrMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objthedll.FNReadResource("P010", strlang, "MSG"))
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", StrMsgParam & " " & seccode, "")
                        End If
                        dsnew = New DataSet

                        ' DTopLevel is dropped so it is not in the XML the data layer receives;
                        ' Columns.Remove throws if the column is absent.
                        ds.Tables(strTblName).Columns.Remove("DTopLevel")

                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        strXML = objthedll.FnDSToXML(ds)
                        ' Direct path: approved "Y", send-to-edit "N", history 1. P020 is added on
                        ' success.
                        If strchkapp(0) = "0" Then
                            app = "Y"
                            sedit = "N"
                            inthist = 1
                            StrLclRet = objDAL.FnInsSecMst(strUnqID, strScrID, strXML, strLogDt, strUsrID, app, sedit, inthist, strMnuID, strOPRTN, strlang, AllowOverride, strchkapp(0))

                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                            End If
                        Else
                            ' Queued path: approved "N", send-to-edit "Y", history 0. P006 is
                            ' added on success, then the record is queued under this menu.
                            app = "N"
                            sedit = "Y"
                            inthist = 0
                            StrLclRet = objDAL.FnInsSecMst(strUnqID, strScrID, strXML, strLogDt, strUsrID, app, sedit, inthist, strMnuID, strOPRTN, strlang, AllowOverride, strchkapp(0))
                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strlang, "MSG"), "")
                            End If
                            ' An unset ParentMnuId is Nothing, which VB string comparison treats
                            ' as equal to "", so it takes the else branch. When set and the parent
                            ' menu has no entry for this SecCode (code "0"), a parent entry
                            ' holding ParentXML is inserted first, and this menu's entry only if
                            ' that succeeds. If the parent already has one, only this menu's entry
                            ' is inserted.
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                        If StrLclRet(0) <> "-1" Then
                                            strretval = "0"
                                        End If
                                    Else
                                        strretval = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                    If StrLclRet(0) <> "-1" Then
                                        strretval = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                End If
                            End If
                        End If

                        ' For "GC", the draft at HDU_PK_ID is removed in the same transaction;
                        ' failure adds P027 and forces a rollback.
                        If strOPRTN = "GC" Then
                            StrLclRet = objDraft.FnDeleteDraft(strUnqID, strpkid)
                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "ERROR", objthedll.FNReadResource("P027", strlang, "MSG"), "")
                            End If
                        End If

                        ' Commits only when every step left strretval at "-1".
                        If strretval = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = -1
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = 0
                            StrLclRet(0) = "0"
                        End If
                    Else
                        ' On validation failure no transaction is begun, and the validator's
                        ' message replaces StrErrMsg.
                        StrErrMsg = StrLclRet(1)
                    End If
                    ' This branch returns StrLclRet itself, so slot 0 holds the validation result,
                    ' or whatever the last data-layer or queue call left there, set to "0" on rollback.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                    Return StrLclRet

                Case "MC"
                    ' Validation runs on the snapshot without DTopLevel, whereas "NC"/"GC"
                    ' validate dsobj as parsed.
                    ds = objthedll.FnXMLToDS(StringXml, "")
                    ds.Tables(strTblName).Columns.Remove("DTopLevel")
                    strsdxml = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    resbol = objBL.FnRecValdtn(strsdxml)

                    If resbol(0) = "-1" Then

                        strConn = objBConfg.GetCnStr
                        strchkapp = objuna.FnChkApprv(strUnqID, strMnuID)

                        objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.dtReadCommitted)
                        TxnFlag = True

                        ds = objthedll.FnXMLToDS(StringXml, "")
                        ' TBLCONTROLDEF is removed and StringXml rewritten, so later reparses and
                        ' the XML queued below hold the screen table only.
                        ds.Tables.Remove("TBLCONTROLDEF")
                        StringXml = objthedll.FnDSToXML(ds)

                        ' Direct path: the master is updated with send-to-edit "N" and history 0.
                        If strchkapp(0) = "0" Then
                            stredit = "N"
                            inthist = 0
                            ds = objthedll.FnXMLToDS(StringXml, "")
                            ds.Tables(strTblName).Columns.Remove("DTopLevel")
                            strXML = objthedll.FnDSToXML(ds)
                            StrLclRet = objDAL.FnUPDSecMaster(strScrID, strUnqID, strXML, strLogDt, strUsrID, AllowOverride, stredit, inthist, strMnuID, strOPRTN, strlang, strchkapp(0))
                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                            End If
                        Else
                            stredit = "Y"
                            inthist = 0
                            ' Queued path. If this SecCode is not yet queued ("0"), the master is
                            ' updated with send-to-edit "Y" and the record is queued, with the
                            ' same parent-menu handling as "NC". If it is already queued, only the
                            ' queue entry's XML is replaced and the master is left alone.
                            retval = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)

                            If retval(0) = "0" Then
                                ds = objthedll.FnXMLToDS(StringXml, "")
                                ' An empty LowLevel column is added before the update; the
                                ' snapshot must not already have one, or Columns.Add throws.
                                ds.Tables(strTblName).Columns.Add("LowLevel")

                                ds.Tables(strTblName).Columns.Remove("DTopLevel")
                                strXML = objthedll.FnDSToXML(ds)
                                StrLclRet = objDAL.FnUPDSecMaster(strScrID, strUnqID, strXML, strLogDt, strUsrID, AllowOverride, stredit, inthist, strMnuID, strOPRTN, strlang, strchkapp(0))
                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                End If
                                If _ParentMnuId <> "" Then
                                    StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID)
                                    If StrLclRet(0) = "0" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, _ParentXML)
                                        If StrLclRet(0) = "-1" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                            If StrLclRet(0) <> "-1" Then
                                                strretval = "0"
                                            End If
                                        Else
                                            strretval = "0"
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                        If StrLclRet(0) <> "-1" Then
                                            strretval = "0"
                                        End If
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                    If StrLclRet(0) <> "-1" Then
                                        strretval = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, StringXml, strUsrID, strLogDate)
                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                End If
                            End If
                        End If
                        If strretval = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                        ' P001 is added only after a commit. StrLclRet(1) set below is replaced by
                        ' the common response at the end.
                        If strretval = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang, "MSG"), "")
                        End If
                        StrLclRet(1) = StrErrMsg
                    Else
                        ' On validation failure: status "0", no transaction, and the validator's
                        ' message replaces StrErrMsg.
                        StrErrMsg = resbol(1)
                        StrRet(0) = "0"
                    End If
                Case "A"

                    ' Approval uses send-to-edit "N" and history 1. The record's Pk_ID is set from
                    ' HDU_PK_ID and the snapshot rewritten before FnApprove runs inside the
                    ' transaction.
                    stredit = "N"
                    inthist = 1
                    dsapp = objthedll.FnXMLToDS(StringXml, "")
                    dsapp.Tables(0).Rows(0).Item("Pk_ID") = strpkid
                    StringXml = objthedll.FnDSToXML(dsapp)

                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.dtReadCommitted)
                    TxnFlag = True
                    strchkapp = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrID, strUsrID, strLogDate)

                    ' Only code "1" goes on to the master update. Codes "2" to "5" each pick a
                    ' message and set status "0", and the transaction is left open for the Finally
                    ' to roll back, since TxnFlag is still True. Any other code leaves msgid as it
                    ' was on the instance.
                    If strchkapp(0) = "1" Then
                        dsOM = objthedll.FnXMLToDS(strchkapp(1), "")

                        ' The first cell is nested XML, as elsewhere; the loop then adds every
                        ' other column of the approval row, from index 1, as a default-valued
                        ' column via FnAssignToDS.
                        ds1 = objthedll.FnXMLToDS(dsOM.Tables(0).Rows(0).Item(0), "")
                        ds = ds1.Copy

                        For i As Integer = 1 To dsOM.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsOM.Tables(0).Columns(i).ToString(), dsOM.Tables(0).Rows(0).Item(i))
                        Next

                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        ' The update input is rebuilt from the snapshot with an empty LowLevel
                        ' column and no DTopLevel, and the approval code "1" is passed to the
                        ' master update.
                        ds = objthedll.FnXMLToDS(StringXml, "")
                        ds.Tables(strTblName).Columns.Add("LowLevel")

                        ds.Tables(strTblName).Columns.Remove("DTopLevel")
                        strXML = objthedll.FnDSToXML(ds)

                        StrLclRet = objDAL.FnUPDSecMaster(strScrID, strUnqID, strXML, strLogDt, strUsrID, AllowOverride, stredit, inthist, strMnuID, strOPRTN, strlang, strchkapp(0))
                        ' The queue entry is deleted after the update, in the same transaction.
                        retvalun = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                        ' msgid and the commit below both need the master update and the queue
                        ' delete to have returned "-1".
                        If StrLclRet(0) = "-1" And retvalun(0) = "-1" Then
                            msgid = "P003"
                        Else
                            msgid = "E001"
                        End If
                        If StrLclRet(0) = "-1" And retvalun(0) = "-1" Then

                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False

                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "0"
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
                    If strchkapp(0) <> "1" Then
                        StrRet(0) = "0"
                    End If

                    ' The chosen message is appended on every path of "A". The response built here
                    ' is replaced by the common one at the end.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, msgid, "PROCESS", objthedll.FNReadResource(msgid, strlang, "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)


                Case "NF"
                    ' The local dsnew hides the field and stays empty. StrRet is replaced by the
                    ' draft call's result, P005 marks success and P026 failure, and the commit
                    ' happens only on "-1".
                    Dim dsnew As New DataSet

                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.dtReadUnCommitted)
                    TxnFlag = True
                    StrRet = objDraft.FnInsertDraft(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, StringXml, strUsrID, strLogDate)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "ERROR", objthedll.FNReadResource("P026", strlang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If
                Case "GF"

                    ' Same as "NF", but FnUpdateDraft rewrites the draft at HDU_PK_ID.
                    Dim dsnew As New DataSet
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.dtReadUnCommitted)
                    TxnFlag = True
                    StrRet = objDraft.FnUpdateDraft(strUnqID, strpkid, strDispFlds, StringXml, strUsrID, strLogDate)

                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "ERROR", objthedll.FNReadResource("P026", strlang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, StrErrMsg)

                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If

                Case "R"

                    Dim dsun As New DataSet
                    Dim status As String

                    Dim intRjctHist As Integer
                    ' Rejection calls FnReject, then updates the master with "R" both in the
                    ' send-to-edit position and as the approval code, and history 0. Both calls
                    ' must return "-1" for P004 and a commit; otherwise E001, status "0" and a
                    ' rollback.
                    intRjctHist = 0

                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.dtReadCommitted)

                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                    If StrLclRet(0) <> "-1" Then
                        strretval = "0"
                    End If

                    status = "R"

                    dsun = objthedll.FnXMLToDS(StringXml, "")
                    ' The snapshot must contain both DSecCode and DTopLevel, or Columns.Remove
                    ' throws.
                    dsun.Tables(0).Columns.Remove("DSecCode")
                    dsun.Tables(0).Columns.Remove("DTopLevel")
                    strXML = objthedll.FnDSToXML(dsun)

                    StrLclRet = objDAL.FnUPDSecMaster(strScrID, strUnqID, strXML, strLogDt, strUsrID, AllowOverride, status, intRjctHist, strMnuID, strOPRTN, strlang, "R")
                    If StrLclRet(0) <> "-1" Then
                        strretval = "0"
                    End If

                    If strretval = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strlang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(0) = "0"
                        StrRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If

            End Select
            ' Every case that doesn't return early ends here. Slot 1 is rebuilt from dsobj and the
            ' accumulated messages, replacing any response a branch built, while slot 0 keeps the
            ' status the branch left.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

            StrRet(1) = StrLclRet(1)

            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Rolls back any transaction still marked open, whether an exception escaped or "A"
            ' stopped on an approval code other than "1", before the connection closes.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Converts LowLevel in the first row between letter and digit forms: "Y" to 1, "N" to 0, "0"
    ''' to "N", "1" to "Y". Any other value is left unchanged, and only row 0 of the first table is
    ''' touched.
    ''' </summary>
    Public Function FnChangeIntBool(ByVal ds As DataSet) As DataSet
        Dim i As Integer
        Dim str As String

        If ds.Tables(0).Rows(0).Item("LowLevel") = "Y" Then
            ds.Tables(0).Rows(0).Item("LowLevel") = 1
        ElseIf ds.Tables(0).Rows(0).Item("LowLevel") = "N" Then
            ds.Tables(0).Rows(0).Item("LowLevel") = 0
        ElseIf ds.Tables(0).Rows(0).Item("LowLevel") = "0" Then
            ds.Tables(0).Rows(0).Item("LowLevel") = "N"
        ElseIf ds.Tables(0).Rows(0).Item("LowLevel") = "1" Then
            ds.Tables(0).Rows(0).Item("LowLevel") = "Y"
        End If
        Return ds
    End Function
    ''' <summary>
    ''' Returns Value from the first row of the sequence's next-value XML, without calling
    ''' SetNextValue. If that XML yields no table or no row, the function ends without a Return and
    ''' gives Nothing.
    ''' </summary>
    Public Function FnGenerateSecCode(ByVal strunqid As String, ByVal strPurpose As String) As String
        Try


            Dim ds, dsXML As DataSet
            ds = New DataSet
            dsXML = New DataSet

            'now get the new seqence number and update into table
            'take the next sequence value from the table


            ds = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, ""), "")
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    Return ds.Tables(0).Rows(0).Item("Value")
                End If
            End If
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Reads the next value, passes it to SetNextValue, and returns the Value from that call's
    ''' reply; the caller stores the reply, not the value first read. An empty first reply gives
    ''' Nothing, as in FnGenerateSecCode.
    ''' </summary>
    Public Function FnSetSecCode(ByVal strunqid As String, ByVal strPurpose As String) As String
        Try

            Dim tmpSeqNo As String
            Dim ds, dsXML As DataSet
            ds = New DataSet
            dsXML = New DataSet

            'now get the new seqence number and update into table
            'take the next sequence value from the table


            ds = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, ""), "")
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    tmpSeqNo = ds.Tables(0).Rows(0).Item("Value")
                    dsXML = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strunqid, tmpSeqNo, strPurpose, "", ""), "")
                    Return dsXML.Tables(0).Rows(0).Item("Value")
                End If
            End If
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String) As String()
    End Function

#Region "New Codes August_18_2011"

    ''' <summary>
    ''' Replaces ColnEntVar with the parsed entities and sets evTASKNAME to "High Level" when
    ''' LowLevel is "Y", or "LowLevel" otherwise. It always returns "-1" with the reparsed data; the
    ''' outcome depends only on LowLevel.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        Dim ds As New DataSet
        Dim strret(2) As String
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

        If ds.Tables(0).Rows(0).Item("LowLevel") = "Y" Then
            FnChangeColValues("evTASKNAME", "High Level")
        Else
            FnChangeColValues("evTASKNAME", "LowLevel")
        End If

        strret(0) = "-1"
        strret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

        Return strret

    End Function

    ''' <summary>
    ''' Parses the request without opening a connection and copies the event's branch ID into
    ''' TBLCONTROL.OprBrID, a table the screen schema must provide. It always returns "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String) As String()
        Dim ds1, ds2 As New DataSet
        Dim strret(2) As String
        Try

            'Recovering data to be populated in the header
            dsobj = New DataSet
            ds2 = New DataSet
            ds1 = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, ds1, ds2, StrErrMsg)

            'Putting data to be added to the header
            dsobj.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = ds1.Tables(0).Rows(0).Item("evBrId")

            strret(0) = "-1"
            strret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

            Return strret
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Builds the same user + menu + time key as FnAssgnEvToStr, but stores the menu ID in strScrID
    ''' and leaves strMnuID unchanged. It then returns the data class's list for strPurpose as XML.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim dsinp, dsout As DataSet

        dsinp = New DataSet
        dsout = New DataSet
        Try
            objXMLMsg.FuncGetXMLString(strxml, dsinp, dsout, StrErrMsg)
            strUsrID = dsinp.Tables(0).Rows(0).Item("evUsrId")
            strScrID = dsinp.Tables(0).Rows(0).Item("evMnuId")
            strunqDt = dsinp.Tables(0).Rows(0).Item("evDateTime")
            strunqDt = Replace(strunqDt, " ", "")
            strUnqID = strUsrID & strScrID & strunqDt

            dsout = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(dsout)
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Property"
    ''' <summary>
    ''' Schema passed to every schema-aware parse and to the business and data objects before they
    ''' validate or run.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Caption source for validation and for the P010 message in "NC"/"GC".
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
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

    ''' <summary>
    ''' When non-empty, "NC"/"GC" and "MC" also queue an entry for this SecCode under the parent
    ''' menu.
    ''' </summary>
    Private _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    ''' <summary>
    ''' XML stored in the parent menu's queue entry.
    ''' </summary>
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
    Private strsdxml As String
    ''' <summary>
    ''' Holds FnChkApprv's result in "NC"/"GC" and "MC", and FnApprove's in "A"; slot 0 picks the
    ''' path.
    ''' </summary>
    Private strchkapp() As String
    Private dsOM As New DataSet
    Private ds1 As New DataSet
    Private strapp As String
    Private strtest() As String
    Dim dsapp As DataSet = New DataSet
    ''' <summary>
    ''' Message code chosen in "A". Being a field, it keeps its value between calls.
    ''' </summary>
    Dim msgid As String
    Private dsnew As New DataSet
    ''' <summary>
    ''' Browser language from the event header, set by FnAssgnEvToStr and passed to resource and
    ''' data lookups. FnInitPage and FnRtnListItem don't set it.
    ''' </summary>
    Dim strlang As String
    Private StrMsgParam As String
    Private strerrmsg1 As String

End Class
