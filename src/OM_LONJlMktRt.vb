' Handles saving and loading of one rate record, held in a LON_tJLRate table and keyed by business
' date and product ID. Every public method first parses the incoming screen XML into the ds
' dataset and the ColnEntVar session collection, and builds its reply XML from the same two
' objects. FnSetToDB writes the record directly, through a pending-approval queue, as a draft, or
' as a rejection or approval, and commits only when the final status is "-1". FnFetchFrmDB reads
' the record from the queue, the approved table, drafts, history or the view, chosen by the
' operation tag. Both open a connection and transaction keyed by struniqueid, and close it again
' in their Finally blocks.
Imports WELNONOFRW.FRW.TTXMLMessage

Public Class OM_LONJlMktRt

#Region "Object Creation"

    ''' <summary>
    ''' The helper objects are created once per instance and shared by every call. Each objtxn call
    ''' is given struniqueid, so the same string must reach connection creation, begin, commit or
    ''' rollback, and close.
    ''' </summary>
    Dim objBL As New WELNONO.BL_Loans.BL_LONJlMktRt
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objSys As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objdal As New WELNONO.DAL_Loans.DAL_LONJlMktRt
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBr As New WELNONO.BRValidation.ClsBRValidation

#End Region

#Region "decalration"

    Private mode As String
    Private Returnval As String
    Private strFetch As String
    ''' <summary>
    ''' FuncAppendMessage results are stored back into this field, so message text added in one call
    ''' remains in it for later calls on the same instance unless the parsing call replaces it.
    ''' </summary>
    Private strerrmsg As String = "<ErrMsg></ErrMsg>"
    Private _ScrXmlSchema As String
    Private strconn As String
    Private passval As String
    ''' <summary>
    ''' An array declared with upper bound 2 has three slots, 0 to 2. Index 0 carries the status
    ''' string and index 1 the reply XML or message.
    ''' </summary>
    Private StrRet(2) As String
    Private strScreen As String
    Private StrLclRet(2) As String
    Private StrLRet(2) As String
    Private strCrtdBy As String
    Private strCrtdDt As String
    Private struniqueid As String
    Private strScrMnVal As String
    Private strScrMnVal1 As String
    Private strmode As String
    Private strPrdID As String
    Private strtxnflag As String
    Private strBusnsDt As String
    Private strScrChangXML As String
    ''' <summary>
    ''' This value is passed to the rate insert. The NC/GC path sets it to "0" when the approval
    ''' check returns "0", and otherwise passes whatever value it already holds.
    ''' </summary>
    Private strapprove As String = "N"
    Private strPKID As String
    Private _ScrXmlCaption As String
    Private strscreenxml As String

    Private SD As String
    Private D As String
    Private strCrtdDtTm As String

    Private strlang As String
    Private strMsgID As String

    Private strmnuid As String
    ''' <summary>
    ''' These fields hold the results of creating the connection and beginning the transaction.
    ''' </summary>
    Private tranmode1 As Boolean
    Private tranmode2 As Boolean
    Private StrBrRet(2) As String
    Private strmsgparam1 As String
    Private strmsgparam2 As String
    Private strerrmsg1 As String
    Private stropbrid As String
    Private strDtTime As String
    ''' <summary>
    ''' dsby is a copy of ds that receives the LSTMODDT and LSTMODBY columns through FnAssignToDS.
    ''' Because it is a copy, ds itself never gains those columns.
    ''' </summary>
    Private dsby As New DataSet
    Dim ds1 As New DataSet
    Dim dss1 As New DataSet
    Dim dssupd As New DataSet
    Dim dsdraft As New DataSet
    Dim dss As New DataSet
    Dim dssnew As New DataSet
    Dim DsSel As New DataSet
    Dim Dsparam As New DataSet
    ''' <summary>
    ''' This field is declared without New. Each method relies on FuncGetXMLString to fill it before
    ''' the first ds.Tables access.
    ''' </summary>
    Dim ds As DataSet
    Dim dsreturn As DataSet
    ''' <summary>
    ''' This collection holds the session values read by key through FnRtnEntColValue, such as
    ''' evBrId and evUsrId. The reply XML is rebuilt from it.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim colparam As Collection
#End Region

#Region "Declarations"

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Parses the XML into a fresh dataset and stamps the operating branch and business date from
    ''' the session into it. It returns {"-1", reply XML} and leaves index 2 unset.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String) As String()
        Try
            Dim DSBook As DataSet : DSBook = New DataSet
            Dim StrBookRtn(2) As String
            ' The dataset is named DETAIL, which is the same name the fetch paths give to the
            ' datasets they assemble.
            DSBook.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DSBook, strerrmsg, _ScrXmlSchema)
            ' After parsing, TBLCONTROL must exist and have at least one row. Otherwise indexing
            ' row 0 throws before any reply is built.
            DSBook.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            DSBook.Tables("TBLCONTROL").Rows(0).Item("BusnsDate") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBookRtn(0) = "-1"
            StrBookRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSBook, strerrmsg)
            Return StrBookRtn
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves according to the evOprtnTag value: NC/GC for a new record, MC for a modification,
    ''' NF/GF for a new or updated draft, R for a rejection and A for an approval. allowoverride
    ''' goes unchanged to the data-layer insert and update calls. A tag matching none of these falls
    ''' through, and the function then returns Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, allowoverride As String) As String()
        Try
            'Store the details in DB and return the return dsetring
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

            ' The same session keys are read again on every call, so these fields always reflect
            ' the current request. strCrtdDtTm and strDtTime both come from evDateTime.
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strmnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            stropbrid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' HDU_PK_ID identifies the draft that GC deletes and GF updates.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' The ID is built from menu, user and timestamp with all spaces removed. For example,
            ' "MNU1", "op7" and "12 30 45" give "MNU1op7123045".
            struniqueid = strmnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")

            strBusnsDt = ds.Tables("LON_tJLRate").Rows(0).Item("BusnsDt")
            strPrdID = ds.Tables("LON_tJLRate").Rows(0).Item("PrdID")

            ' This is the record key used by the queue and draft calls. A business date of "D1"
            ' and a product of "JL01" give "D1|JL01".
            strScrMnVal = strBusnsDt & "|" & strPrdID

            ' This is the serialised form of the whole parsed dataset, which NF and GF store as
            ' the draft body.
            passval = objTDll.FnDSToXML(ds)
            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

            ' Every branch below ends in either a commit or a rollback under this RepeadableRead
            ' transaction.
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeadableRead)


            ' NC and GC follow the same steps. GC also deletes the draft it was opened from.
            If mode = "NC" Or mode = "GC" Then
                'Pass Query String for AddNew to DA

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                strtxnflag = "Y" : strmode = "Y"
                ' When the approval check returns "0", the rate is inserted with strapprove set to
                ' "0" and nothing is queued. For any other result, the rate is inserted and then
                ' an entry is added to the pending queue.
                StrLclRet = objuna.FnChkApprv(struniqueid, strmnuid)
                If StrLclRet(0) = "0" Then
                    strapprove = "0"
                    dsby = ds.Copy
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                    ' The insert receives the original request XML, not dsby.
                    StrLclRet = objdal.FuncLON_sInsJwlMktRtVal(struniqueid, strXml, strapprove, strmode, allowoverride)
                    strerrmsg = StrLclRet(1)
                Else

                    StrLclRet = objdal.FuncLON_sInsJwlMktRtVal(struniqueid, strXml, strapprove, strmode, allowoverride)
                    strerrmsg = StrLclRet(1)
                    ' This is the XML of the parsed dataset, stored as the body of the queue
                    ' entry.
                    strscreenxml = objTDll.FnDSToXML(ds)
                    ' Only a rate that was inserted is queued. When a parent menu is set and the
                    ' parent has no pending entry yet (status "0"), the parent XML is queued
                    ' first. This screen's entry is queued only if that insert returns "-1". In
                    ' every other case only this screen's entry is queued.
                    If StrLclRet(0) <> "-1" Then
                    ElseIf Not _ParentMnuId = "" Then

                        ' The parent and child queue entries share the strScrMnVal key, so both
                        ' refer to the same business date and product.
                        StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stropbrid)
                        If StrLclRet(0) = "0" Then
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, _ParentXML)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, strscreenxml)
                            End If
                        Else

                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, strscreenxml)
                        End If
                    Else

                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, strscreenxml)
                    End If
                End If

                If mode = "GC" Then
                    ' The result goes into StrRet rather than StrLclRet, so a failed draft delete
                    ' does not change the commit decision below.
                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                End If

                ' Only "-1" commits. Any other status, from any step, rolls back the insert and
                ' the queue entries together.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If

                ' The reply is built after the transaction has closed. Index 0 still carries the
                ' status that decided the commit.
                ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                ' The caller receives the status of the last call, as the commit above reads it.
                Return StrLclRet

            ElseIf mode = "MC" Then


                '----pass query string for Modify to DAL
                objdal.ScrXmlSchema = _ScrXmlSchema
                strtxnflag = "Y" : strmode = "Y"
                ' When the approval check returns "0", the rate is updated directly. Otherwise the
                ' queue is checked for an existing entry under this key.
                StrLclRet = objuna.FnChkApprv(struniqueid, strmnuid)
                If StrLclRet(0) = "0" Then
                    dsby = ds.Copy
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                    StrLclRet = objdal.FuncLON_sUpdJwlMktRtVal(struniqueid, strmode, strXml, allowoverride)
                Else
                    strscreenxml = objTDll.FnDSToXML(ds)
                    ' A fetch result of "0" means a new pending change: the rate is updated and
                    ' then queued. Any other result replaces the existing queue entry's XML, and
                    ' the rate itself is not updated.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid)
                    If StrRet(0) = "0" Then
                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objdal.FuncLON_sUpdJwlMktRtVal(struniqueid, strmode, strXml, allowoverride)
                        If StrLclRet(0) <> "-1" Then
                            ' The rate was not marked, so nothing is queued.
                        ElseIf Not _ParentMnuId = "" Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stropbrid)
                            If StrLclRet(0) = "0" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, _ParentXML)
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, strscreenxml)
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, strscreenxml)
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, strscreenxml)
                        End If
                    Else

                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strscreenxml, strCrtdBy, strCrtdDt)
                    End If
                End If
                ' The message code depends only on the final status: P001 for "-1" and E001
                ' otherwise. The resource text is read for "en-US" here rather than for strlang.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If
                Return StrLclRet

            ElseIf mode = "NF" Then


                'Save the details in DRAFT

                strtxnflag = "Y"
                ' A draft is stored under the menu and record key with the full serialised dataset
                ' as its body. Draft writes need no approval check.
                strscreenxml = passval
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If
                Return StrLclRet

            ElseIf mode = "GF" Then


                'Update the details in draft
                strtxnflag = "Y"
                strscreenxml = passval
                ' The draft is updated in place by HDU_PK_ID, so the request must carry the
                ' primary key that the G fetch restored.
                StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, "", strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If
                Return StrLclRet

            ElseIf mode = "R" Then


                ' strmode "R" is the mode the rate update receives after a successful rejection.
                strtxnflag = "Y"
                strmode = "R"
                ' A rejection that found a pending entry then updates the rate with mode "R". The
                ' commit decision uses the result of that update, or of the rejection.
                StrLclRet = objuna.FnReject(struniqueid, strmnuid, strScrMnVal, stropbrid)
                If StrLclRet(0) = "-1" Then StrLclRet = objdal.FuncLON_sUpdJwlMktRtVal(struniqueid, strmode, strXml, allowoverride)

                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTDll.FNReadResource("P004", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                Else

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    StrLclRet(0) = "-1"
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If
                Return StrLclRet

            ElseIf mode = "A" Then

                strtxnflag = "Y"
                ' Each status returned by the approval call selects one message. Status "1"
                ' applies the queued change. Status "2" is treated as success and committed, while
                ' statuses "3", "4" and "5" each get their own message and roll back. Any other
                ' status leaves strMsgID as it was.
                StrLclRet = objuna.FnApprove(struniqueid, strmnuid, strScrMnVal, stropbrid, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "1" Then
                    Dim Modmode As String = "N"
                    ' Index 1 of the approval result holds XML whose first table row 0 holds the
                    ' queued screen XML in column 0 and extra values in the later columns.
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1))
                    ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0))
                    ' The queued screen XML replaces the request dataset, so the approved values
                    ' come from the queue rather than from the approver's screen.
                    ds = ds1.Copy
                    Dim INV_AMTCol As Int32
                    ' The loop starts at 1 to skip the XML column. With three columns, indices 1
                    ' and 2 are each added to table 0 as a string column.
                    For INV_AMTCol = 1 To dssupd.Tables(0).Columns.Count - 1
                        FnAssignToDS(ds, dssupd.Tables(0).Columns(INV_AMTCol).ToString, dssupd.Tables(0).Rows(0)(INV_AMTCol))
                    Next
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' The update runs with mode "N" on XML rebuilt from the merged dataset, and
                    ' its status decides P003 or E001.
                    StrLclRet = objdal.FuncLON_sUpdJwlMktRtVal(struniqueid, Modmode, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride)
                    ' The return value of the queue delete is not read. The commit decision rests
                    ' only on the update status.
                    objuna.FnDeleteUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid)
                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E001"
                    End If
                ElseIf StrLclRet(0) = "2" Then
                    strMsgID = "P003"
                    StrLclRet(0) = "-1"
                ElseIf StrLclRet(0) = "3" Then
                    strMsgID = "P007"
                ElseIf StrLclRet(0) = "4" Then
                    strMsgID = "V040"
                ElseIf StrLclRet(0) = "5" Then
                    strMsgID = "P008"
                End If
                ' The same "PROCESS" type is used for every approval outcome, including the E001
                ' case.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objTDll.FNReadResource(strMsgID, "en-US", "MSG"), "")

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If
                ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet

            End If

        Catch
            ' On any exception the transaction is rolled back and the exception is rethrown
            ' unchanged. The Finally block then closes the connection, on normal returns as well,
            ' so close is called a second time after the branches' own close calls.
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    ''' <summary>
    ''' Loads the record for display according to the evOprtnTag value: M for modify, N for new, G
    ''' for draft, U for pending, H for history and V for view. A transaction is opened, but no
    ''' branch commits or rolls it back. The Finally block closes the connection.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String) As String()
        Dim strCalledFrom As String
        Dim dtr As System.Data.DataTable
        Dim dts As System.Data.DataTable
        Try

            colparam = New Collection
            dtr = New DataTable
            dts = New DataTable
            'get input details in to DataSets 
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

            strCalledFrom = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' HDU_PK_ID selects the draft for G, the queue entry for U and the history row for H.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strmnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            stropbrid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strmnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            strBusnsDt = ds.Tables("LON_tJLRate").Rows(0).Item("BusnsDt")
            strPrdID = ds.Tables("LON_tJLRate").Rows(0).Item("PrdID")
            strScrMnVal = strBusnsDt & "|" & strPrdID
            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeadableRead)

            ' This call runs before any branch, whatever the tag.
            objuna.FuncInitComp()
            If strCalledFrom = "M" Then

                objdal.ScrXmlSchema = _ScrXmlSchema
                objdal.ScrXmlCaption = _ScrXmlCaption
                '----pass query string to DAL
                Dim strds As String
                strds = objTDll.FnDSToXML(ds)
                ' Business-rule validation runs against the serialised dataset. Only a status of
                ' "-1" goes on to load data, and any other status returns the V035 message.
                StrBrRet = objBr.FnBrValidation(strmnuid, strds, strCalledFrom, struniqueid, strlang, False)
                If StrBrRet(0) = "-1" Then
                    ' A queue lookup happens only when approval is needed, meaning the check
                    ' returns something other than "0". Otherwise the approved table is read
                    ' directly.
                    StrLRet = objuna.FnChkApprv(struniqueid, strmnuid)
                    If Not Trim(StrLRet(0)) = "0" Then

                        StrLRet = objuna.FnFetchFrmUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid)
                        ' Status "6" returns the request data with the P010 message, without
                        ' reading the approved table.
                        If StrLRet(0) = "6" Then

                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Return StrLclRet

                        ElseIf Not StrLRet(0) = "0" Then
                            ' For any other non-"0" status, the queued screen XML sits in row 0,
                            ' column 0 of the first table of the returned XML.
                            dsreturn = objTDll.FnXMLToDS(StrLRet(1))
                            dss1 = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0)(0))
                            ' Only these four columns of table 0 are overwritten from the pending
                            ' entry. All other columns keep the values the screen sent.
                            ds.Tables(0).Rows(0).Item("PrdID") = dss1.Tables(0).Rows(0).Item("PrdID")
                            ds.Tables(0).Rows(0).Item("BusnsDt") = dss1.Tables(0).Rows(0).Item("BusnsDt")
                            ds.Tables(0).Rows(0).Item("JLMrktRate") = dss1.Tables(0).Rows(0).Item("JLMrktRate")
                            ds.Tables(0).Rows(0).Item("IgnoreRate") = dss1.Tables(0).Rows(0).Item("IgnoreRate")

                            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "-1"
                            Return StrLclRet
                        End If
                    End If


                    'Else we are going to the approved table.
                    DsSel = objTDll.FnXMLToDS(objdal.FuncLON_sSelJwlMktRtVal(struniqueid, strBusnsDt, strPrdID))

                    ' A dataset cannot hold a table that belongs to another dataset, so
                    ' TBLCONTROLDEF and TBLOMTASK are copied from the request before being added.
                    ' Table 0 is then renamed to LON_tJLRate and the dataset to DETAIL, so the
                    ' reply has the same shape as the request.
                    If DsSel.Tables.Count > 0 Then

                        dss = DsSel.Copy
                        dtr = ds.Tables("TBLCONTROLDEF").Copy
                        dss.Tables.Add(dtr)

                        dts = ds.Tables("TBLOMTASK").Copy
                        dss.Tables.Add(dts)
                        dss.DataSetName = "DETAIL"
                        dss.Tables(0).TableName = "LON_tJLRate"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                        StrLclRet(0) = "-1"
                        Return StrLclRet

                    Else

                        ' When no approved record is found, the request data is echoed back with
                        ' status "-1" and no message.
                        StrLclRet(0) = "-1"
                        ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If

                Else


                    ' The captions of JLMrktRate and BusnsDt, joined by "|", are filled into the
                    ' V035 message text. Index 0 keeps the validation status.
                    strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tJLRate", "JLMrktRate")
                    strmsgparam2 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tJLRate", "BusnsDt")
                    strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objTDll.FNReadResource("V035", strlang, "MSG"))

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V035", "PROCESS", strmsgparam1, "")
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                    StrBrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrBrRet
                End If

            ElseIf strCalledFrom = "N" Then


                ' The new-record path only validates and never reads the database. A failure
                ' returns V034, built the same way as V035 above.
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                Dim strds As String
                strds = objTDll.FnDSToXML(ds)
                'pass query string to BL
                StrBrRet = objBr.FnBrValidation(strmnuid, strds, strCalledFrom, struniqueid, strlang, False)
                If StrBrRet(0) = "-1" Then
                    StrLclRet(0) = "-1"
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else


                    strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tJLRate", "JLMrktRate")
                    strmsgparam2 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tJLRate", "BusnsDt")
                    strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objTDll.FNReadResource("V034", strlang, "MSG"))
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V034", "PROCESS", strmsgparam1, "")
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                    StrBrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrBrRet
                End If


            ElseIf strCalledFrom = "G" Then
                'get the data from Draft and send
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1))
                ' When the draft table has no rows, control falls through to the final return with
                ' the draft call's result.
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0))
                    ' The primary key is written back into the draft, so a later GF or GC save
                    ' targets this same draft.
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    dsdraft.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                    Return StrLclRet
                End If

            ElseIf strCalledFrom = "U" Then
                'get the data from UnAuth and send
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                ' Row 0, column 0 of the result holds the queued screen XML. The rows are not
                ' checked before they are indexed.
                dss = objTDll.FnXMLToDS(StrLclRet(1))
                dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0))
                ' This call receives ColnEntVar and runs before FuncSetXMLString builds the reply
                ' from that same collection.
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strCalledFrom, stropbrid, "Y", "N")
                dssnew.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)
                Return StrLclRet

            ElseIf strCalledFrom = "H" Then
                'get the data from History and send

                objBL.ScrXmlSchema = _ScrXmlSchema

                ' History is looked up by HDU_PK_ID rather than by date and product. When no
                ' tables come back, StrLclRet is returned as this field already holds it.
                DsSel = objTDll.FnXMLToDS(objdal.FuncLON_sSelJwlMktRtVal_H(struniqueid, strPKID))
                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy
                    dtr = ds.Tables("TBLCONTROLDEF").Copy
                    dss.Tables.Add(dtr)

                    dts = ds.Tables("TBLOMTASK").Copy
                    dss.Tables.Add(dts)
                    dss.DataSetName = "DETAIL"
                    dss.Tables(0).TableName = "LON_tJLRate"
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strCalledFrom, stropbrid, "Y", "N")
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                End If
                Return StrLclRet
            ElseIf strCalledFrom = "V" Then

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' The view path reads by business date and product. An empty result returns status
                ' "0" with the P019 message instead of "-1".
                DsSel = objTDll.FnXMLToDS(objdal.FuncLON_sViewJwlMktRtVal(struniqueid, strBusnsDt, strPrdID))
                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy
                    dtr = ds.Tables("TBLCONTROLDEF").Copy
                    dss.Tables.Add(dtr)

                    dts = ds.Tables("TBLOMTASK").Copy
                    dss.Tables.Add(dts)
                    dss.Tables(0).TableName = "LON_tJLRate"
                    dss.DataSetName = "DETAIL"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strCalledFrom, stropbrid, "Y", "N")
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                Else
                    StrLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                Return StrLclRet
            End If

        Catch

            Throw

        Finally
            ' This close runs on every exit, including the early returns inside the branches.
            objtxn.FuncCloseConnection(struniqueid)
        End Try
        ' This return is reached only for an unmatched tag, or for G when the draft has no rows.
        Return StrLclRet
    End Function

    ''' <summary>
    ''' The body is empty, so the function returns Nothing.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String) As String()
    End Function

    ''' <summary>
    ''' The body is empty, so the function returns Nothing.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String) As String

    End Function
#Region "UI Methods"

    ''' <summary>
    ''' Calling events in DB from UI
    ''' </summary>
    ''' <param name="xmlstr">Current UI values</param>
    ''' <param name="ctrlname">Control on which events is going to happen</param>
    ''' <param name="Eventname">Event at UI</param>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        ' ctrlname and Eventname are not read. Only the IsParent column of table 0 row 0 decides
        ' the evTASKNAME value.
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        If ds.Tables(0).Rows(0).Item("IsParent") = True Then
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
        Else

            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
        End If
        ' With no return type declared, the function returns Object, here the shared StrRet array
        ' holding "-1" and the reply XML.
        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrRet

    End Function

#End Region


#End Region

#Region "Properties Methods"

    ''' <summary>
    ''' The caption XML is read through this property when building V034 and V035 message
    ''' parameters, and is handed to objBL or objdal.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    ''' <summary>
    ''' The schema is passed to every FuncGetXMLString call and to the business and data layers.
    ''' </summary>
    Public Property ScrXmlSchema() As String

        Get
            Return _ScrXmlSchema
        End Get

        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set

    End Property

    Public Property ParentScrId() As String

        Get
            Return _ParentScrId
        End Get

        Set(ByVal value As String)
            _ParentScrId = value
        End Set

    End Property
    ''' <summary>
    ''' In Visual Basic, an unset value compares equal to "", so both Nothing and an empty string
    ''' skip parent queuing in FnSetToDB.
    ''' </summary>
    Public Property ParentMnuId() As String

        Get
            Return _ParentMnuId
        End Get

        Set(ByVal value As String)
            _ParentMnuId = value
        End Set

    End Property
    ''' <summary>
    ''' This XML is queued under ParentMnuId when the parent has no pending entry yet.
    ''' </summary>
    Public Property ParentXML() As String

        Get
            Return _ParentXML
        End Get

        Set(ByVal value As String)
            _ParentXML = value
        End Set

    End Property

#End Region

#Region "Private Methods"

    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String

    ''' <summary>
    ''' Adds ItmName to table 0 as a new string column and sets its value in row 0. The column must
    ''' not already exist, because DataColumnCollection.Add throws DuplicateNameException for a name
    ''' already present. The Catch block rethrows unchanged.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try

            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

        Catch
            Throw
        End Try
    End Function

#End Region

End Class
