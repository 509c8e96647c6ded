Imports System.Data
Imports WELNONO.DAL_Admin
Imports WELNONO.BL_Admin
Public Class OM_ChgAccStatus
    ''' <summary>
    ''' Three-element result arrays (indexes 0 to 2); by the code's convention index 0 holds a
    ''' status code and index 1 the response XML or a message.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2) As String
    Dim strXML, strScrID, strUsrID As String
    Dim strOPRTN, strMnuID, StrKeyID As String
    Dim StringXml, strKyFlds, strScrMVal, strTblName As String
    Dim strConn As String
    Dim strUnqID, strPkid As String
    Dim intretval As Integer
    Dim strDtTime As String
    Dim strbusndate As String
    Dim stropbrid As String
    Dim strdispfld As String
    Dim strscreenxml As String
    Dim struserrole As String, BlnRes As Boolean = False
    Dim dsOM As DataSet
    Dim colParam As Collection
    Dim ColnEntVar() As Collection
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''' <summary>
    ''' Message block that branches append to with FuncAppendMessage or replace with a callee's
    ''' message before it is embedded in the response XML.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    Dim dss As DataSet, dsnew As New DataSet, dsobj As New DataSet, objds1 As New DataSet
    Dim dsapp As New DataSet, dsby As New DataSet, dsdraft As New DataSet
    Dim ds As New DataSet, dsHis As New DataSet, dssel As New DataSet
    ''' <summary>
    ''' TxnFlag is set right after each FuncBeginTransaction and cleared after each commit or
    ''' rollback, so a True value in a Finally block means the transaction was left open.
    ''' </summary>
    Dim strLang As String, TxnFlag As Boolean
    Dim Strbrid, strprdid, stracctid As String
    Dim _ParentMnuId As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(value As String)
            _ParentScrId = value
        End Set
    End Property
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(value As String)
            _ParentMnuId = value
        End Set
    End Property

    Dim _ParentScrId As String
    Dim _ParentXML As String
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(value As String)
            _ParentXML = value
        End Set
    End Property
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objdal As New DAL_Loans.DAL_ChgAccStatus
    Dim objBSGen As New WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objbl As New BL_Loans.BL_ChgAccStatus
    Dim objadd As New DAL_Address
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objbr As New BRValidation.ClsBRValidation

    ''' <summary>
    ''' Reads the record for the operation tag set by FnAssgnEvToStr: "M" loads it for modification
    ''' from the pending queue or the live table, "U" loads a pending entry by its HDU_PK_ID, "V"
    ''' loads the live record and "H" loads its history.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal blnAllowOverride As Boolean) As String()
        Try
            Dim arrstr(2) As String
            Dim dsOtherInfoOut As New System.Data.DataSet
            Dim dsScreenDataOut As New System.Data.DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, dsScreenDataOut, dsOtherInfoOut, StrErrMsg)
            ' The job role comes from the first table of the header data and is passed to every
            ' FnRecValdtn call below.
            struserrole = dsScreenDataOut.Tables(0).Rows(0)("evJobRole")
            ' Must run before FuncCreateConnection, because it sets strUnqID and strConn, which
            ' that call uses.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN
                Case "M"
                    Dim dsnew As New DataSet, dsunauth As New DataSet
                    ' Rebuilds the request dataset from the strscreenxml snapshot that
                    ' FnAssgnEvToStr took.
                    dsnew = objTheDll.FnXMLToDS(strscreenxml, "")
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' A "1" continues; a "-1" ends with message V017 and status "1"; any other
                    ' code returns the validator's own message text.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr, struserrole)
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", "en-US", "MSG"), "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, StrErrMsg)
                        Return StrLclRet
                    End If
                    If StrLclRet(0) = "1" Then
                        Dim dsapp As New System.Data.DataSet
                        ' Looks for a pending entry under this menu for the key strScrMVal
                        ' (branch|product|account) at the operator's branch.
                        arrstr = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                        ' Code "6" is reported as P009 without loading anything; "0" means no
                        ' pending entry and goes to the live table in the Else branch.
                        If arrstr(0) = "6" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objTheDll.FNReadResource("P009", "en-US", "MSG"), "")
                            arrstr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, StrErrMsg)
                            Return arrstr
                        ElseIf arrstr(0) <> "0" Then
                            ' The pending XML is nested: the first cell of the outer dataset holds
                            ' the screen XML of the pending change, so it is parsed twice.
                            dsunauth = objTheDll.FnXMLToDS(arrstr(1), "")
                            dsnew = objTheDll.FnXMLToDS(dsunauth.Tables(0).Rows(0)(0), "")
                            If dsnew.Tables(0).Rows.Count > 0 Then
                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "N", "N")
                                Dim dssnd As New DataSet
                                ' When FnFetchRecStat returns "1", the first row's SendToEdit,
                                ' LstModBy and LstModDt overwrite the three modification entity
                                ' values; otherwise the values set by FnReturnRecStatusEnt stay.
                                StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                                If StrLclRet(0) = "1" Then
                                    dssnd = objTheDll.FnXMLToDS(StrLclRet(1), "")
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dssnd.Tables(0).Rows(0)("SendToEdit"))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dssnd.Tables(0).Rows(0)("LstModBy"))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dssnd.Tables(0).Rows(0)("LstModDt"))
                                End If
                                FnAssignDescrFlds(dsnew)
                                ' arrstr(0) still holds the code returned by FnFetchFrmUnAuth, and
                                ' that code is what the caller receives.
                                arrstr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, StrErrMsg)
                                Return arrstr
                            End If
                        Else
                            ' No pending entry exists, so the current record is read from the live
                            ' data by branch, account and product.
                            Dim strstringxml As String() = objdal.FnGetData(strUnqID, Strbrid, stracctid, strprdid)
                            Dim dsbytxn As New System.Data.DataSet
                            Dim dttable As New System.Data.DataTable
                            dsbytxn = objTheDll.FnXMLToDS(strstringxml(1), "")
                            If strstringxml(0) = "1" Then
                                ' The fetched table is renamed and copied into dsobj in place of
                                ' the request's LON_tInstEnt. A DataTable can belong to only one
                                ' DataSet, which is why a copy is added and not the table itself.
                                ' The other request tables, such as TBLCONTROL, are kept.
                                dsbytxn.Tables(0).TableName = "LON_tInstEnt"
                                dttable = dsbytxn.Tables(0).Copy
                                dsobj.Tables.Remove("LON_tInstEnt")
                                dsobj.Tables.Add(dttable)
                                ' Keeps the stored Freezed value and FreezedDt in TBLCONTROL so
                                ' that FnCallFrmUIEvent can put the old date back when the
                                ' checkbox returns to its original state.
                                dsobj.Tables("TBLCONTROL").Rows(0)("PrevStatus") = dsbytxn.Tables("LON_tInstEnt").Rows(0)("Freezed")
                                dsobj.Tables("TBLCONTROL").Rows(0)("PrevDate") = dsbytxn.Tables("LON_tInstEnt").Rows(0)("FreezedDt")
                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")
                                Dim dsSend As New DataSet
                                StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                                If StrLclRet(0) = "1" Then
                                    dsSend = objTheDll.FnXMLToDS(StrLclRet(1), "")
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsSend.Tables(0).Rows(0)("SendToEdit"))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsSend.Tables(0).Rows(0)("LstModBy"))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsSend.Tables(0).Rows(0)("LstModDt"))
                                End If
                                FnAssignDescrFlds(dsobj)
                                arrstr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                                ' A "-1" tells the caller that the record was loaded from the live
                                ' table.
                                arrstr(0) = "-1"
                                Return arrstr
                            Else
                                ' The record was not found: message V017 with status "1".
                                arrstr(0) = "1"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", "en-US", "MSG"), "")
                                arrstr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, StrErrMsg)
                                Return arrstr
                            End If
                        End If
                    Else
                        ' Validation returned something other than "1" or "-1", so its second
                        ' element is used as the whole message block.
                        StrErrMsg = StrLclRet(1)
                        arrstr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, StrErrMsg)
                        Return arrstr
                    End If

                Case "U"
                    ' A pending entry is addressed by the HDU_PK_ID that the screen carries in
                    ' TBLCONTROLDEF.
                    strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim strstringxml As String() = objuna.FnGETUnAuth(strUnqID, strPkid)
                    dsobj = objTheDll.FnXMLToDS(strstringxml(1), "")
                    Dim dsbytxn As New System.Data.DataSet
                    ' The first cell of the fetched row holds the pending screen XML. dsobj is
                    ' replaced by the outer dataset and dsbytxn holds the inner one.
                    dsbytxn = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "N", "N")
                    ' Keys are taken from the pending record and replace those from the request,
                    ' so FnFetchRecStat below reads the status of the record under review.
                    Strbrid = dsbytxn.Tables(0).Rows(0)("BrID")
                    stracctid = dsbytxn.Tables(0).Rows(0)("AcctID")
                    strprdid = dsbytxn.Tables(0).Rows(0)("PrdID")
                    Dim dssnd As New DataSet
                    StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                    If StrLclRet(0) = "1" Then
                        dssnd = objTheDll.FnXMLToDS(StrLclRet(1), "")
                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dssnd.Tables(0).Rows(0)("SendToEdit"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dssnd.Tables(0).Rows(0)("LstModBy"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dssnd.Tables(0).Rows(0)("LstModDt"))
                    End If
                    Dim strxmlout As String = objXMLMsg.FuncSetXMLString(ColnEntVar, dsbytxn, StrErrMsg)
                    arrstr(0) = "-1"
                    arrstr(1) = strxmlout
                    Return arrstr

                Case "V"

                    Dim dsdraft As New System.Data.DataSet
                    Dim dtdraft As New System.Data.DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Validation runs on XML rebuilt from the entity collection and dsobj; any
                    ' result other than "1" is returned with status "1" and the validator's
                    ' message.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg), struserrole)
                    If StrLclRet(0) <> "1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' FnGetData returns "1" when the live record exists; its XML becomes the
                    ' response dataset.
                    Dim strstringxml As String() = objdal.FnGetData(strUnqID, Strbrid, stracctid, strprdid)
                    If strstringxml(0) = "1" Then
                        dsdraft = objTheDll.FnXMLToDS(strstringxml(1), "")
                        objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")
                        Dim dsedit As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                        If StrLclRet(0) = "1" Then
                            dsedit = objTheDll.FnXMLToDS(StrLclRet(1), "")
                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsedit.Tables(0).Rows(0)("SendToEdit"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsedit.Tables(0).Rows(0)("LstModBy"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsedit.Tables(0).Rows(0)("LstModDt"))
                        End If
                        arrstr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, StrErrMsg)
                        ' The Integer -1 is stored in a String element, so Visual Basic converts
                        ' it to "-1".
                        arrstr(0) = -1
                        Return arrstr
                    Else
                        arrstr(0) = "1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", "en-US", "MSG"), "")
                        ' This response is built from the class-level ds and not from the request
                        ' dataset.
                        arrstr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        Return arrstr
                    End If
                Case "H"
                    Dim dshist As New System.Data.DataSet
                    Dim dthist As New System.Data.DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg), struserrole)
                    If StrLclRet(0) <> "1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' History is looked up by the pending-key HDU_PK_ID. A "1" means rows were
                    ' returned.
                    strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim strstringxml As String() = objdal.FnGetHist(strUnqID, strPkid)
                    If strstringxml(0) = "1" Then
                        dshist = objTheDll.FnXMLToDS(strstringxml(1), "")
                        ' A copy of TBLCONTROLDEF is added because a table already owned by dsobj
                        ' cannot be added to a second DataSet.
                        dthist = dsobj.Tables("TBLCONTROLDEF").Copy
                        dshist.Tables.Add(dthist)
                        objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")
                        Dim dsedit As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                        If StrLclRet(0) = "1" Then
                            dsedit = objTheDll.FnXMLToDS(StrLclRet(1), "")
                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsedit.Tables(0).Rows(0)("SendToEdit"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsedit.Tables(0).Rows(0)("LstModBy"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsedit.Tables(0).Rows(0)("LstModDt"))
                        End If
                        arrstr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dshist, StrErrMsg)
                        arrstr(0) = -1
                        Return arrstr
                    Else
                        arrstr(0) = "1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", "en-US", "MSG"), "")
                        arrstr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        Return arrstr
                    End If
            End Select
        Catch ex As Exception
            Throw
        Finally
            ' Runs on every exit, including the early Returns and a rethrown exception.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Writes changes for tag "MC" (maker save), "A" (authorise) and "R" (reject), each inside one
    ''' ReadCommitted transaction. The response status is "-1" when the work was committed.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Try
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Dim dsOtherInfoOut As New System.Data.DataSet
            Dim dsScreenDataOut As New System.Data.DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, dsScreenDataOut, dsOtherInfoOut, StrErrMsg)
            ' The role is read from the raw request; the connection is already open from the line
            ' above.
            struserrole = dsScreenDataOut.Tables(0).Rows(0)("evJobRole")
            Select Case strOPRTN
                Case "MC"
                    Dim intcntrl, istatus As Integer
                    Dim strstatus, strretval, strappstatus, strXML As String
                    Dim arrstring As String()
                    ' strappstatus starts at "-1" (success); any step that fails sets it to "0",
                    ' which leads to a rollback below.
                    intcntrl = 0
                    strstatus = "Y"
                    strappstatus = "-1"
                    Dim dschgaccstatus As New System.Data.DataSet
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    dschgaccstatus = objTheDll.FnXMLToDS(strscreenxml, "")
                    ' BusnsDt is added and set to the business date before validation and saving.
                    ' Columns.Add throws if the screen data already has a column with that name.
                    dschgaccstatus.Tables("LON_tInstEnt").Columns.Add("BusnsDt")
                    dschgaccstatus.Tables("LON_tInstEnt").Rows(0)("BusnsDt") = strbusndate
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dschgaccstatus, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    arrstring = objbl.FnRecValdtn(strUnqID, XMLStr, struserrole)
                    ' Only a validation result of "1" proceeds; otherwise the message is returned
                    ' and the open transaction is rolled back by the Finally block, because
                    ' TxnFlag is still True.
                    If arrstring(0) = "1" Then
                        strConn = objsys.GetCnStr
                        ' When FnChkApprv returns "0", the change is written straight to the
                        ' record; any other code sends it through the unauthorised queue below.
                        arrstring = objuna.FnChkApprv(strUnqID, strMnuID)
                        ' From here XMLStr is the plain dataset XML, including BusnsDt, and no
                        ' longer the entity message.
                        XMLStr = objTheDll.FnDSToXML(dschgaccstatus)
                        If arrstring(0) = "0" Then
                            ' FnupdInstEnt signals success with "-1"; any other code marks the
                            ' save as failed.
                            StrLclRet = objdal.FnupdInstEnt(strMnuID, strUnqID, XMLStr, strDtTime, strUsrID, strstatus, intcntrl, strOPRTN, strLang, AllowOverride, _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)
                            If StrLclRet(0) <> "-1" Then
                                strappstatus = "0"
                            End If
                        Else
                            ' A "0" means no pending entry exists yet. The record is updated with
                            ' status "Y" and then a pending entry is inserted.
                            Dim arrstring1 As String() = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                            If arrstring1(0) = "0" Then
                                StrLclRet = objdal.FnupdInstEnt(strMnuID, strUnqID, XMLStr, strDtTime, strUsrID, strstatus, intcntrl, strOPRTN, strLang, AllowOverride, _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)
                                If StrLclRet(0) <> "-1" Then
                                    strappstatus = "0"
                                End If
                                If StrLclRet(0) = "-1" Then
                                    ' With a parent menu set, the parent's pending entry is
                                    ' created first from _ParentXML when it is missing. For
                                    ' example: parent lookup "0", parent insert "-1", then this
                                    ' screen's insert "-1", and the save commits. If the parent
                                    ' insert fails, strappstatus becomes "0" and nothing is kept.
                                    ' If the parent entry already exists, only this screen's entry
                                    ' is inserted.
                                    If _ParentMnuId <> "" Then
                                        StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, stropbrid)
                                        If StrLclRet(0) = "0" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                            If StrLclRet(0) = "-1" Then
                                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                                If StrLclRet(0) <> "-1" Then
                                                    strappstatus = "0"
                                                End If
                                            Else
                                                strappstatus = "0"
                                            End If
                                        Else
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                            If StrLclRet(0) <> "-1" Then
                                                strappstatus = "0"
                                            End If
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            strappstatus = "0"
                                        End If
                                    End If
                                End If
                            Else
                                ' A pending entry already exists. The business-rule check must
                                ' return -1 before that entry is overwritten with the new screen
                                ' XML. Otherwise its message is returned and the work is rolled
                                ' back.
                                StrLclRet = objbr.FnBrValidation(strMnuID, strscreenxml, strOPRTN, strUnqID, strLang, AllowOverride, _ScrXmlCaption, strDtTime, strUsrID, strMnuID, stropbrid)
                                If StrLclRet(0) = -1 Then
                                    StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                                    If StrLclRet(0) <> "-1" Then
                                        strappstatus = "0"
                                    End If
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    strappstatus = "0"
                                End If
                            End If
                        End If
                        ' A commit adds P001 to the existing messages; a rollback replaces the
                        ' messages with the failing step's message.
                        If strappstatus = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", "en-US", "MSG"), "")
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            StrErrMsg = StrLclRet(1)
                        End If
                    Else
                        StrErrMsg = arrstring(1)
                        strappstatus = "0"
                    End If
                    ' The response status is strappstatus itself: "-1" when committed, "0" when
                    ' not.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    StrLclRet(0) = strappstatus
                    Return StrLclRet

                Case "A"
                    Dim lonGRp As New System.Data.DataSet
                    Dim dsobjtxn As New System.Data.DataSet
                    Dim dtobjtxn As New System.Data.DataSet
                    Dim dselect As New DataSet
                    Dim strstatus As String = "N", intcntrl As Integer = 1
                    Dim strretval As String
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    Dim aprvstaus As String()
                    ' FnApprove code "1" means approved; codes "2" to "5" are mapped below to
                    ' their messages.
                    aprvstaus = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    ' Preset to "0" so that every approval code other than "1" ends in a rollback.
                    StrLclRet = New String(2) {"0", "", ""}
                    If aprvstaus(0) = "1" Then
                        lonGRp = objTheDll.FnXMLToDS(aprvstaus(1), "")
                        ' The first column of the approval row holds the pending screen XML.
                        ' Columns 1 onward hold extra values that FnAssignToDS copies into every
                        ' row of its first table, which is why the loop starts at 1.
                        dsobjtxn = objTheDll.FnXMLToDS(lonGRp.Tables(0).Rows(0)(0), "")
                        dtobjtxn = dsobjtxn.Copy
                        For i As Integer = 1 To lonGRp.Tables(0).Columns.Count - 1
                            FnAssignToDS(dtobjtxn, lonGRp.Tables(0).Columns(i).ToString, lonGRp.Tables(0).Rows(0)(i))
                        Next
                        dtobjtxn.Tables("LON_tInstEnt").Columns.Add("BusnsDt")
                        dtobjtxn.Tables("LON_tInstEnt").Rows(0)("BusnsDt") = strbusndate
                        strXML = objTheDll.FnDSToXML(dtobjtxn)
                        ' The approved change is written with status "N" and counter 1, unlike the
                        ' maker save, which uses "Y" and 0.
                        StrLclRet = objdal.FnupdInstEnt(strMnuID, strUnqID, strXML, strDtTime, strUsrID, strstatus, intcntrl, strOPRTN, strLang, AllowOverride, _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)
                        ' The pending entry is deleted only after the record update succeeds, and
                        ' P003 is chosen only when both steps return "-1".
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                        End If
                        If StrLclRet(0) = "-1" Then
                            strretval = "P003" 'Authorised successfully
                        End If
                    ElseIf aprvstaus(0) = "2" Then
                        strretval = "P014" 'Record is Rejected so cannot be authorised
                    ElseIf aprvstaus(0) = "3" Then
                        strretval = "P007" 'Record Changed
                    ElseIf aprvstaus(0) = "4" Then
                        strretval = "V040"
                    ElseIf aprvstaus(0) = "5" Then
                        strretval = "P008" 'Record already authorised
                    End If
                    ' Codes "2" to "5" add their message here; P003 is added only after a commit.
                    ' Any other code leaves strretval unset, so no message is added for it.
                    If strretval = "P014" Or strretval = "P007" Or strretval = "V040" Or strretval = "P008" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strretval, "PROCESS", objTheDll.FNReadResource(strretval, "en-US", "MSG"), "")
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strretval, "PROCESS", objTheDll.FNReadResource(strretval, "en-US", "MSG"), "")
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                        ' On rollback the messages are replaced only when the failing call
                        ' returned text.
                        If StrLclRet(1) <> "" Then
                            StrErrMsg = StrLclRet(1)
                        End If
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                Case "R"
                    ' Rejection writes status "R" with counter 0.
                    Dim strstatus As String = "R", intcntrl As Integer = 0
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' The pending entry is rejected first; the record is updated with the
                    ' request's screen XML only when that step returns "-1".
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnupdInstEnt(strMnuID, strUnqID, strscreenxml, strDtTime, strUsrID, strstatus, intcntrl, strOPRTN, strLang, AllowOverride, _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)

                    End If
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    Else
                        ' The E001 text is read in the user's browser language (strLang), while
                        ' P004 is read in "en-US".
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTheDll.FNReadResource("E001", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    End If
                    ' The commit decision uses the same status element that chose the message
                    ' above, so P004 always goes with a commit.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                        StrLclRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
            End Select
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back a transaction left open by an exception or by a return taken before the
            ' commit or rollback.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Recalculates fields after a screen control event; only "CHKFreezed" changes anything and
    ''' every other control returns the data unchanged with "-1". For example, a record loaded with
    ''' Freezed "N" that the user ticks to "Y" differs from PrevStatus, so FreezedDt becomes the
    ''' business date; unticking back to "N" matches PrevStatus and restores PrevDate.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal AllowOverride As Boolean)
        Try
            ' Fills the class-level ds; FnAssgnEvToStr must follow because it sets strbusndate,
            ' which is read below.
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            FnAssgnEvToStr(xmlstr, ColnEntVar, dsobj)
            If ctrlname = "CHKFreezed" Then
                ' A blank PrevStatus counts as "N", so a record with no stored flag compares as
                ' unfrozen.
                If ds.Tables("TBLCONTROL").Rows(0)("PrevStatus") = "" Then
                    ds.Tables("TBLCONTROL").Rows(0)("PrevStatus") = "N"
                End If
                If ds.Tables("LON_tInstEnt").Rows(0)("Freezed") = "Y" Then
                    If ds.Tables("LON_tInstEnt").Rows(0)("Freezed") = ds.Tables("TBLCONTROL").Rows(0)("PrevStatus") Then
                        ' Writes to ds.Tables(0), which the code takes to be the LON_tInstEnt
                        ' table.
                        ds.Tables(0).Rows(0)("FreezedDt") = ds.Tables("TBLCONTROL").Rows(0)("PrevDate")
                    Else
                        ds.Tables(0).Rows(0)("FreezedDt") = strbusndate
                    End If
                Else
                    If ds.Tables("LON_tInstEnt").Rows(0)("Freezed") = ds.Tables("TBLCONTROL").Rows(0)("PrevStatus") Then
                        ds.Tables(0).Rows(0)("FreezedDt") = ds.Tables("TBLCONTROL").Rows(0)("PrevDate")
                    Else
                        ds.Tables(0).Rows(0)("FreezedDt") = strbusndate
                    End If
                End If
            End If
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Deletes the record for tag "D": its pending entries are removed first, then the record
    ''' itself, in one transaction. Any other tag does no database work and returns "-1" with the
    ''' request data.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            ' Preset to "-1"; it is overwritten only when the delete is rolled back.
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Dim dsdelete As New System.Data.DataSet
            dsdelete = objTheDll.FnXMLToDS(strscreenxml, "")
            Dim strrenwalbrid, strrenwalprdid, strrenwalacctid As Object
            ' The keys are read from LON_tInstEnt of the request as Object values and passed
            ' through to FnDelchgAccStat.
            strrenwalbrid = dsdelete.Tables("LON_tInstEnt").Rows(0)("BrID")
            strrenwalprdid = dsdelete.Tables("LON_tInstEnt").Rows(0)("PrdID")
            strrenwalacctid = dsdelete.Tables("LON_tInstEnt").Rows(0)("AcctID")
            strXML = objTheDll.FnDSToXML(dsdelete)
            Select Case strOPRTN
                Case "D"
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                    ' The record is deleted only when clearing pending entries returned "-1". If
                    ' that step fails, its code is returned and the message block is left as it
                    ' was.
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnDelchgAccStat(strUnqID, strMnuID, strXML, strOPRTN, strrenwalbrid, strrenwalprdid, strrenwalacctid, strLang)
                        If StrLclRet(0) = "-1" Then

                            ' P002 is read in the user's language; success returns "-1" and a
                            ' failure returns "0" with the callee's message.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg

                        Else
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(0) = "0"
                        End If

                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                        StrRet(0) = StrLclRet(0)
                    End If
            End Select
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            ' The array returned is the class-level StrRet, with the XML copied from StrLclRet.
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
    ''' Adds the branch, product and account names as DBrID, DPrdID and DAcctID on the first
    ''' LON_tInstEnt row, using the class keys set by FnAssgnEvToStr. A FnGetDesc result other than
    ''' "-1" leaves the dataset unchanged.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As System.Data.DataSet)
        Try
            Dim strdesc() As String
            Dim dsdesc As New System.Data.DataSet
            strdesc = objdal.FnGetDesc(strUnqID, Strbrid, strprdid, stracctid)
            If strdesc(0) = "-1" Then
                dsdesc = objTheDll.FnXMLToDS(strdesc(1), "")
                ' The three columns are added together, so the presence of DBrID stands for all of
                ' them and a second call does not add them twice.
                If Not ds.Tables("LON_tInstEnt").Columns.Contains("DBrID") Then
                    ds.Tables("LON_tInstEnt").Columns.Add("DBrID")
                    ds.Tables("LON_tInstEnt").Columns.Add("DPrdID")
                    ds.Tables("LON_tInstEnt").Columns.Add("DAcctID")
                End If
                ds.Tables("LON_tInstEnt").Rows(0)("DBrID") = dsdesc.Tables(0).Rows(0)("BrName")
                ds.Tables("LON_tInstEnt").Rows(0)("DPrdID") = dsdesc.Tables(0).Rows(0)("Prddesc")
                ds.Tables("LON_tInstEnt").Rows(0)("DAcctID") = dsdesc.Tables(0).Rows(0)("AccountName")

            End If
        Catch ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Prepares a blank screen without opening a connection: it tags the task as "DisFrezdDt" and
    ''' copies the operator's branch and menu into the control and record tables.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, ByVal blnAllowOverride As Boolean) As String()
        Try
            Dim dsinit As System.Data.DataSet = New System.Data.DataSet
            Dim arrstr(2) As String
            ' The name is set before parsing so the resulting dataset carries "DETAIL" as its
            ' name.
            dsinit.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsinit, StrErrMsg, _ScrXmlSchema)
            objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "DisFrezdDt")
            dsinit.Tables("TBLCONTROL").Rows(0)("OpBrid") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsinit.Tables("LON_tInstEnt").Rows(0)("BrID") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsinit.Tables("TBLCONTROL").Rows(0)("MnuId") = objBSGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            arrstr(0) = "-1"
            arrstr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsinit, StrErrMsg)
            Return arrstr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns list items for strPurpose as dataset XML, reading only the header fields it needs.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Dim dsInput As New System.Data.DataSet
        Dim dsOutput As New System.Data.DataSet
        Dim ColItems, ColTypes As New Collection
        objXMLMsg.FuncGetXMLString(strxml, dsInput, dsOutput, StrErrMsg)
        strScrID = dsInput.Tables(0).Rows(0)("evScrId")
        strUsrID = dsInput.Tables(0).Rows(0)("evUsrId")
        strDtTime = dsInput.Tables(0).Rows(0)("evDateTime")
        ' Unlike FnAssgnEvToStr, this key keeps any spaces in the date-time, so the two methods
        ' can produce different strUnqID values for the same request.
        strUnqID = strUsrID & strScrID & strDtTime
        Try
            dsOutput = objsys.FnRtnListItem(strUnqID, strPurpose, ColItems, ColTypes)
            FnRtnListItem = objTheDll.FnDSToXML(dsOutput)
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Parses the request and loads the class fields that every other method reads. Needs a header
    ''' row with the ev fields, a first table with BrID, AcctID and PrdID, a LON_tInstEnt table with
    ''' MemLName and a TBLCONTROLDEF table with HDU_PK_ID; a missing one throws.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As System.Data.DataSet)
        Dim dsScreenDataOut As New System.Data.DataSet
        Try
            DS = New System.Data.DataSet
            dsScreenDataOut = New System.Data.DataSet
            ' The first parse fills the entity collection and DS against the screen schema; the
            ' second puts the ev header row into dsScreenDataOut.
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXML, dsScreenDataOut, DS, StrErrMsg)
            strScrID = dsScreenDataOut.Tables(0).Rows(0)("evScrId")
            strUsrID = dsScreenDataOut.Tables(0).Rows(0)("evUsrId")
            strOPRTN = dsScreenDataOut.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dsScreenDataOut.Tables(0).Rows(0)("evMnuId")
            strLang = dsScreenDataOut.Tables(0).Rows(0)("evUsrBrwLang")
            strDtTime = dsScreenDataOut.Tables(0).Rows(0)("evDateTime")
            strTblName = DS.Tables(0).TableName
            strUnqID = strUsrID & strScrID & strDtTime
            ' Spaces are removed from the key built from user, screen and date-time; for example
            ' "U1", "S2" and "10 30" give "U1S21030".
            strUnqID = Replace(strUnqID, " ", "")
            strConn = objBConfg.GetCnStr
            Strbrid = DS.Tables(0).Rows(0)("BrID")
            stracctid = DS.Tables(0).Rows(0)("AcctID")
            strprdid = DS.Tables(0).Rows(0)("PrdID")
            strbusndate = dsScreenDataOut.Tables(0).Rows(0)("evBusnsDt")
            stropbrid = dsScreenDataOut.Tables(0).Rows(0)("evBrId")
            strdispfld = DS.Tables("LON_tInstEnt").Rows(0)("MemLName")
            ' The record key for the queue: for example branch "01", product "LN" and account
            ' "000123" give "01|LN|000123".
            strScrMVal = Strbrid & "|" & strprdid & "|" & stracctid
            strPkid = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' A snapshot of the parsed dataset that later steps rebuild or save instead of
            ' reparsing the request.
            strscreenxml = objTheDll.FnDSToXML(DS)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets ItmVal in column ItmName on every row of the first table, first adding that column as
    ''' String when it is missing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As System.Data.DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim blnFound As Boolean = False
        Dim dcol As New System.Data.DataColumn
        Dim intCntr As Integer
        Try
            For intCntr = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(intCntr).ColumnName = ItmName Then
                    blnFound = True
                    Exit For
                End If
            Next

            If blnFound = False Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If

            For intCntr = 0 To DSet.Tables(0).Rows.Count - 1
                ' An empty column name skips the assignment.
                If Not ItmName = "" Then
                    DSet.Tables(0).Rows(intCntr)(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
