' Moves one Lon_tNachmandate screen record between the XML that the screen sends and the database.
' The value of the operation tag in that XML picks the branch: fetch (M, U, V, H), save (MC, A, R)
' or delete (D). The fetch, save and delete entry points first call FnAssgnEvToStr, which fills
' the shared class fields (keys, user, menu, connection key, screen XML) that every later step
' reads. So these fields hold per-call state, and they must be set before any database call.
' Writes run inside one objDATxn transaction per call, and TxnFlag tracks it so that Finally can
' roll back. Replies are arrays whose element 0 is a status code and whose element 1 is the screen
' XML rebuilt with messages.
Imports WELNONO.DAL_Loans
Imports WELNONO.BL_Loans
Imports System.Data.OleDb
Imports WELNONOFRW
Imports TTDataAccess.FRW.TTDataAccess


Public Class OM_NachAccStatus
    ''' <summary>
    ''' Both arrays have three elements (indexes 0 to 2). Element 0 carries a status code and
    ''' element 1 carries XML or a message. Most BL, DAL and objuna calls replace StrLclRet
    ''' wholesale, so a value read from it is only valid until the next such call. The spelling
    ''' strLclRet used in the fetch paths is this same field, because Visual Basic names are
    ''' case-insensitive.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2) As String 'Declaring String variables to catch the return values from BL
    ''' <summary>
    ''' strOPRTN is filled from evOprtnTag in FnAssgnEvToStr, and it is the value that every Select
    ''' Case in this class branches on.
    ''' </summary>
    Dim strXML, strScrID, strUsrID, strOPRTN, strMnuID, strKeyID As String 'Declaring String variables to set and Get the XML string.
    Dim StringXml As String
    Dim strKyFlds, strScrMVal, strTblName As String
    Dim strConn As String
    ''' <summary>
    ''' Built from user id, screen id and event date-time, with spaces removed in FnAssgnEvToStr. It
    ''' is the key under which objDATxn opens the connection and transaction, and it is passed as
    ''' the first argument to every DAL, BL and objuna call.
    ''' </summary>
    Dim strUnqID As String
    Dim strPkid As String
    Dim intretval As Integer
    Dim strDtTime As String
    Dim strbusndate As String
    Dim stropbrid As String
    Dim strdispfld As String
    ''' <summary>
    ''' strscreenxml holds the whole parsed request serialized back to XML by FnAssgnEvToStr. It is
    ''' the payload for unauthorised-store inserts and updates, for business-rule validation and for
    ''' the reject update. struserrole is read from evJobRole and passed to FnRecValdtn.
    ''' </summary>
    Dim strscreenxml As String, struserrole As String
    Dim BlnRes As Boolean = False
    Dim dsOM As DataSet 'Dataset object to get the XML string from pageload
    Dim colParam As Collection 'collection object to get the properties of all the controls in the screen
    Dim ColnEntVar() As Collection 'collection object to get the properties of the control for each Operation
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''' <summary>
    ''' Starts as an empty ERRMSG element, and FuncAppendMessage adds entries to it. Several paths
    ''' replace it outright with a message returned by a lower layer. Nothing in this class resets
    ''' it between calls, so appended messages stay in it for later calls on the same instance.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    '-Declares Dataset Variables Used in this Screen
    Dim dss As DataSet
    ''' <summary>
    ''' dsobj receives the parsed request, because FnAssgnEvToStr replaces it through its ByRef
    ''' parameter. The fetch paths then swap tables in it or rebuild replies from it.
    ''' </summary>
    Dim dsnew, dsobj, objds1 As New DataSet
    ''' <summary>
    ''' ds is filled by FnCallFrmUIEvent. The V and H failure replies also build from it.
    ''' </summary>
    Dim dsapp, dsby, dsdraft, ds, dsHis, dssel As New DataSet
    Dim strLang As String
    ''' <summary>
    ''' True from FuncBeginTransaction until a commit or rollback in the body. The Finally blocks of
    ''' FnSetToDB and FnDeleteFrmDB roll back whenever it is still True, which covers exceptions and
    ''' paths that leave the transaction open.
    ''' </summary>
    Dim TxnFlag As Boolean
    '-Allocate Memory for the BackOffice Layer Class Objects
    Dim Strbrid, strprdid, stracctid, struniqueid As String
    ''' <summary>
    ''' When this is not empty, the MC save path makes sure a pending record exists under this menu
    ''' before it inserts the screen's own pending record.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    ''' <summary>
    ''' The XML stored as the parent pending record in the MC save path.
    ''' </summary>
    Dim _ParentXML As String
    ''' <summary>
    ''' Helper objects created once per instance and shared by all methods. In this class, objTheDll
    ''' converts between XML and DataSet and reads message text by code. objXMLMsg parses requests
    ''' into the entity collection and datasets, and builds replies. objuna reads and writes the
    ''' unauthorised-record store, and objDATxn owns the connection and the transaction.
    ''' </summary>
    Dim objTheDll As New FRW.TTDeveloper.StrManip
    Dim objDraft As New FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
    Dim objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objdal As New DAL_NachAccStatus
    Dim objBSGen As New WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New FRW.CBS_Config.CBS_Config()
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objbl As New BL_NachAccStatus
    Dim objadd As New DAL_Address
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objbr As New BRValidation.ClsBRValidation 'Class object to call FnBrValidation function
    'End of Declaration

    Public Property ScrXmlSchema() As String
        Get
            ' The schema is passed to FuncGetXMLString when requests are parsed, and it is copied
            ' into objbl before each FnRecValdtn call.
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' The caption is copied into objbl before validation and passed to FnupdInstEnt and
    ''' FnBrValidation on save.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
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
    ''' Read only by the MC save path, to decide whether a parent pending record must be inserted
    ''' first.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    'Function Name 	: FnFetchFrmDB
    'Detail	                : Fetching record from the database by implementing unauthorised modification of existing record
    'Input		                : Xml , flag to detect the over rider action
    'Output		            : Xml in the String format
    Function FnFetchFrmDB(ByVal XMLStr As String, ByVal blnAllowOverride As Boolean) As String()
        ' For a record it finds, this returns "-1" in element 0 and the screen XML filled from
        ' storage in element 1. On a validation or lookup failure, element 0 is "1" and the reply
        ' carries the message. M looks for a pending change before the main table, U loads a
        ' pending record by its primary key, V reads the main record and H reads history.
        Try
            Dim dsunauth, dsunauthxml, dsunauthtbl As DataSet
            Dim dscopy, dscommon, dsinsext, dschgext, dsnewchgacctnt As DataSet
            Dim dtrow As DataRow
            Dim dtcopy, dtcommon, dtinsext, dtchgext, dtnewchgacctnt As DataTable
            Dim strtbname As String
            Dim i, intretval As Integer
            Dim ss As DataColumn
            Dim strXMLUnauth, stringxml, strXMLVal As String
            Dim strFetchStr(), strtempXml As String
            Dim dsfetch, dsfetchxml, dslastmodinfo As DataSet
            Dim strlastmodinfo As String
            Dim strKyFlds As String

            '-Declares Dataset Variables Used in this Screen
            Dim dsdetail As DataSet

            ' strFetchStr is declared without a size, so the paths that assign its elements
            ' directly need this three-element allocation.
            ReDim strFetchStr(2)
            dscommon = New DataSet()
            dsunauthxml = New DataSet()

            ' Only the event table is used here. evJobRole from its first row is the role that
            ' FnRecValdtn checks against.
            objXMLMsg.FuncGetXMLString(XMLStr, dsunauthxml, dscommon, StrErrMsg)
            struserrole = dsunauthxml.Tables(0).Rows(0)("evJobRole")
            ' Must come before FuncCreateConnection, because it sets strUnqID and strConn, which
            ' the connection call reads.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            ' Opened under strUnqID and closed in Finally, whatever branch returns.
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            '-Process Flow of Record Verification Begins Here
            Select Case strOPRTN

                Case "M" 'Flow of Modification of record begins here
                    dsunauth = New DataSet()
                    dsfetchxml = New DataSet()

                    ' Built from the request so that every early error reply echoes what the user
                    ' sent.
                    dsunauth = objTheDll.FnXMLToDS(strscreenxml, "")

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsunauth, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    'Backoffice Validation of the Business logic
                    StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr, struserrole)
                    ' A validator result of "-1" is reported as V017 and turned into "1", so the
                    ' caller sees a failure with a message. Only "1" continues, and any other code
                    ' returns the validator's own message further down.
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", "en-US", "MSG"), "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsunauth, StrErrMsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "1" Then
                        Dim dsunauthRole As String
                        dslastmodinfo = New DataSet()
                        'Code to fetch record from Record_UnAuth Table
                        strFetchStr = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                        ' "6" is answered with P009 and the request is echoed. "0" means no
                        ' pending record and falls to the main-table read. Any other value carries
                        ' the pending record.
                        If strFetchStr(0) = "6" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objTheDll.FNReadResource("P009", "en-US", "MSG"), "")
                            strFetchStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsunauth, StrErrMsg)
                            Return strFetchStr
                        ElseIf strFetchStr(0) <> "0" Then
                            ' The stored reply is nested: the first cell of its first row holds
                            ' the record XML, which is parsed a second time.
                            dsunauthxml = objTheDll.FnXMLToDS(strFetchStr(1), "")
                            dsunauth = objTheDll.FnXMLToDS(dsunauthxml.Tables(0).Rows(0)(0), "")
                            If dsunauth.Tables(0).Rows.Count > 0 Then
                                'Code to check whether the record is made up for modification or deletion
                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "N", "N")
                                dslastmodinfo = New DataSet()
                                ' When this returns "1", LstModBy and LstModDt from its first row
                                ' become evModifiedBy and evModifiedDate, so the screen shows the
                                ' last modifier. Any other result leaves those entries unchanged.
                                strLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, strdispfld)
                                If strLclRet(0) = "1" Then
                                    dslastmodinfo = objTheDll.FnXMLToDS(strLclRet(1), "")
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dslastmodinfo.Tables(0).Rows(0)("LstModBy"))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dslastmodinfo.Tables(0).Rows(0)("LstModDt"))
                                End If
                                ' The status returned here is the one FnFetchFrmUnAuth gave, "-1".
                                Return strFetchStr
                            End If
                        Else
                            Dim dscustdet() As String
                            Dim dscust As DataSet
                            Dim dtab As DataTable
                            Dim sps As String
                            Dim dssp As DataSet
                            ' Reads the committed record. dscustdet(1) is parsed before its status
                            ' is checked.
                            dscustdet = objdal.FnGetData(strUnqID, Strbrid, strdispfld, strprdid)
                            dscust = New DataSet()
                            dtab = New DataTable()
                            dscust = objTheDll.FnXMLToDS(dscustdet(1), "")
                            If dscustdet(0) = "1" Then
                                ' The table is renamed and swapped into dsobj so that the reply
                                ' carries database values under the table name the screen uses.
                                ' Copy is needed because a DataTable can belong to only one
                                ' DataSet, and Add would throw for a table still owned by dscust.
                                dscust.Tables(0).TableName = "Lon_tNachmandate"
                                dtab = dscust.Tables(0).Copy()
                                dsobj.Tables.Remove("Lon_tNachmandate")
                                dsobj.Tables.Add(dtab)
                                'Code to check whether the record is made up for modification or deletion
                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")

                                dslastmodinfo = New DataSet()
                                strLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, strdispfld)
                                If strLclRet(0) = "1" Then
                                    dslastmodinfo = objTheDll.FnXMLToDS(strLclRet(1), "")
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dslastmodinfo.Tables(0).Rows(0)("LstModBy"))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dslastmodinfo.Tables(0).Rows(0)("LstModDt"))
                                End If
                                'ASSIGN DESCRIPTION FIELDS.
                                FnAssignDescrFlds(dsobj)
                                strFetchStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                                strFetchStr(0) = "-1"
                                'End of ASSIGN DESCRIPTION FIELDS.
                                Return strFetchStr
                            Else
                                strFetchStr(0) = "1"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", "en-US", "MSG"), "")
                                strFetchStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsunauth, StrErrMsg)
                                Return strFetchStr
                            End If
                        End If

                    Else
                        ' The validator's message replaces StrErrMsg entirely instead of being
                        ' appended.
                        StrErrMsg = StrLclRet(1)
                        strFetchStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsunauth, StrErrMsg)
                        Return strFetchStr
                    End If
                    'End of code

                    '-Flow of Modification of record ends here
                Case "U" 'Flow of Un Authorized modification of existing records begins here
                    ' Loads a pending record by its HDU_PK_ID without running validation. This
                    ' path returns "-1" and the pending values.
                    Dim dsunauthxmlnor, dschecknew As DataSet
                    Dim strUnAuthRet() As String
                    Dim strXMLFetch As String
                    strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strUnAuthRet = objuna.FnGETUnAuth(strUnqID, strPkid)
                    ' dsobj is replaced by the outer reply, and its first cell holds the record
                    ' XML parsed into dscopy.
                    dsobj = objTheDll.FnXMLToDS(strUnAuthRet(1), "")
                    dscopy = New DataSet()
                    dscopy = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")

                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "N", "N")
                    ' The key fields are taken from the pending record, so FnFetchRecStat below
                    ' reads the status of that record rather than the one in the request.
                    Strbrid = dscopy.Tables(0).Rows(0)("BrID")
                    stracctid = dscopy.Tables(0).Rows(0)("AcctID")
                    struniqueid = dscopy.Tables(0).Rows(0)("Uniqueid")
                    Dim dslastmodinfos As New DataSet()
                    strLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, struniqueid)
                    If strLclRet(0) = "1" Then
                        dslastmodinfos = objTheDll.FnXMLToDS(strLclRet(1), "")
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dslastmodinfos.Tables(0).Rows(0)("LstModBy"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dslastmodinfos.Tables(0).Rows(0)("LstModDt"))
                    End If
                    stringxml = objXMLMsg.FuncSetXMLString(ColnEntVar, dscopy, StrErrMsg)
                    strFetchStr(0) = "-1"
                    strFetchStr(1) = stringxml
                    Return strFetchStr
                    '-Flow of Un Authorized modification of existing records ends here

                Case "V" 'Flow of Verification of Record Begins Here
                    ' The request must first pass FnRecValdtn. Then the main record for the
                    ' branch, account and product is read, and its status and last-modifier values
                    ' are added.
                    Dim dsverexistingrec As New DataSet()
                    Dim dtcheckavab As New DataTable
                    Dim strDataRet() As String
                    'Backoffice Validation of the Business logic
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg), struserrole)
                    ' Any result other than "1" is returned as "1", with the validator's message
                    ' as the whole message block.
                    If StrLclRet(0) <> "1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    strDataRet = objdal.FnGetData(strUnqID, Strbrid, stracctid, strprdid)

                    If strDataRet(0) = "1" Then
                        dsverexistingrec = objTheDll.FnXMLToDS(strDataRet(1), "")
                        objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")
                        Dim dsana As New DataSet()
                        strLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                        If strLclRet(0) = "1" Then
                            dsana = objTheDll.FnXMLToDS(strLclRet(1), "")
                            ' Only this path also copies SendToEdit into evRecModifiedStatus.
                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsana.Tables(0).Rows(0)("SendToEdit"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsana.Tables(0).Rows(0)("LstModBy"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsana.Tables(0).Rows(0)("LstModDt"))
                        End If
                        strFetchStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsverexistingrec, StrErrMsg)
                        ' The integer -1 is stored in a String element, so the caller receives the
                        ' text "-1".
                        strFetchStr(0) = -1
                        Return strFetchStr
                    Else
                        strFetchStr(0) = "1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", "en-US", "MSG"), "")
                        ' The reply is built from the field ds rather than dsobj, so no request
                        ' table is echoed unless an earlier FnCallFrmUIEvent on this instance
                        ' filled ds.
                        strFetchStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        Return strFetchStr
                    End If
                    '-Verification of record processing ends here

                Case "H" 'Flow of History Details of record Begin Here
                    ' Validates like V. It then reads history rows by the record's HDU_PK_ID and
                    ' returns them together with the request's control table.
                    Dim dshisexistingrec As New DataSet()
                    Dim dthisgrid As New DataTable
                    Dim strHistRet() As String
                    'Backoffice Validation of the Business logic
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg), struserrole)
                    If StrLclRet(0) <> "1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strHistRet = objdal.FnGetHist(strUnqID, strPkid)
                    If strHistRet(0) = "1" Then
                        dshisexistingrec = objTheDll.FnXMLToDS(strHistRet(1), "")
                        ' A copy is added because TBLCONTROLDEF still belongs to dsobj, and a
                        ' DataTable cannot be in two DataSets.
                        dthisgrid = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dshisexistingrec.Tables.Add(dthisgrid)

                        objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")
                        Dim dsanalysis As New DataSet()

                        strLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                        If strLclRet(0) = "1" Then
                            dsanalysis = objTheDll.FnXMLToDS(strLclRet(1), "")
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsanalysis.Tables(0).Rows(0)("LstModBy"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsanalysis.Tables(0).Rows(0)("LstModDt"))
                        End If
                        strFetchStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dshisexistingrec, StrErrMsg)
                        strFetchStr(0) = -1
                        Return strFetchStr
                    Else
                        strFetchStr(0) = "1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", "en-US", "MSG"), "")
                        strFetchStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        Return strFetchStr
                    End If
                    '-History Flow ends here
            End Select

            '- Fetching of records from the database ends here
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Handles the save tags: MC for modification, A for authorise and R for reject. Each runs in
    ''' one ReadCommitted transaction that is committed only when the final status is "-1".
    ''' Otherwise it is rolled back, either in the body or by Finally while TxnFlag is still True.
    ''' Element 1 of the reply is always rebuilt from dsobj with the current StrErrMsg.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Try
            Dim strStatus As String, strEventFlg As String
            Dim strMessage As String
            Dim intFinYr As Integer
            Dim VeriArray(), AuthArray() As String
            Dim i As Integer
            Dim strDelCd, strAccNo, strSchmID, strFinType, strFinNm As String
            Dim lngTxnAlwd, lngTxnCtr As Integer
            Dim strUniqueIDName, strTblEntFlds, strTblEntVals As String
            Dim dsOpr() As String
            Dim dsuser As DataSet


            Dim stringxml, stringxmlone, stringxml1, strorder As String
            Dim strxml1one As String

            Dim dscom As DataSet


            ' Sets strUnqID, strConn, strOPRTN and the key fields, so it must run before the
            ' connection is opened and before the Select.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strUnqID, strConn)


            dscom = New DataSet()
            dsuser = New DataSet()
            objXMLMsg.FuncGetXMLString(XMLStr, dsuser, dscom, StrErrMsg)
            struserrole = dsuser.Tables(0).Rows(0)("evJobRole")

            '-Processing for Save Operation
            Select Case strOPRTN
                Case "MC"

                    ' The values passed to FnupdInstEnt differ by tag: MC sends status "Y" with 0,
                    ' A sends "N" with 1, and R sends "R" with 0.
                    lngTxnAlwd = 0
                    strStatus = "Y"
                    ' Starts at "-1" and drops to "0" at the first failing step. It decides commit
                    ' or rollback and becomes element 0 of the reply.
                    strEventFlg = "-1"

                    '-Begin Transaction
                    Dim dschk As New DataSet()
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    '-Processing for Modification of record begins here
                    dschk = objTheDll.FnXMLToDS(strscreenxml, "")
                    ' Validation sees the request rebuilt with the entity collection.
                    stringxmlone = objXMLMsg.FuncSetXMLString(ColnEntVar, dschk, StrErrMsg)

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    VeriArray = objbl.FnRecValdtn(strUnqID, stringxmlone, struserrole)

                    If VeriArray(0) = "1" Then
                        strConn = objsys.GetCnStr
                        '-Checking for Authorization to Modify an Authorised record 
                        AuthArray = objuna.FnChkApprv(strUnqID, strMnuID)
                        ' The XML is regenerated from the dataset alone, and this form is what
                        ' FnupdInstEnt receives on both write paths below.
                        stringxmlone = objTheDll.FnDSToXML(dschk)

                        If AuthArray(0) = "0" Then '-No Need to Verify 

                            StrLclRet = objdal.FnupdInstEnt(strMnuID, strUnqID, stringxmlone, strDtTime, strUsrID, strStatus, lngTxnAlwd, strOPRTN, strLang, AllowOverride, _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)

                            If StrLclRet(0) <> "-1" Then
                                strEventFlg = "0"
                            End If
                        Else '-Need to find the Authorisation Activity to modify
                            'THE BELOW ARRAY IS CREATED TO CHECK WHETHER THERE IS AN ACTIVE ACTIVITY IN PROCESS OFF

                            dsOpr = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)

                            ' "0" means no pending record exists. The main table is written first,
                            ' and only if that returns "-1" is a pending copy inserted.
                            If dsOpr(0) = "0" Then

                                'RECORD IS NOT ALREADY IN UNAUTHORIZED STATE. IT IS IN AUTHORIZED STATE
                                StrLclRet = objdal.FnupdInstEnt(strMnuID, strUnqID, stringxmlone, strDtTime, strUsrID, strStatus, lngTxnAlwd, strOPRTN, strLang, AllowOverride, _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)

                                If StrLclRet(0) <> "-1" Then
                                    strEventFlg = "0"
                                End If

                                'NO RECORD IS FOUND SO INSERTING THE RECORD IN UNAUTHORIZED STATE UNDER THE PARENT MENU ID

                                If StrLclRet(0) = "-1" Then

                                    ' With a parent menu, the parent pending record is inserted
                                    ' from _ParentXML when none exists, and only then is the
                                    ' screen's own record inserted. If the parent already has one,
                                    ' only the screen's record is inserted.
                                    If _ParentMnuId <> "" Then

                                        StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, stropbrid)
                                        If StrLclRet(0) = "0" Then

                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)

                                            ' A failing parent insert sets the flag to "0" and
                                            ' skips the child insert.
                                            If StrLclRet(0) = "-1" Then

                                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)

                                                If StrLclRet(0) <> "-1" Then
                                                    strEventFlg = "0"
                                                End If
                                            Else

                                                'INDICATE ERROR MESSAGE
                                                strEventFlg = "0"
                                            End If
                                        Else
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)

                                            If StrLclRet(0) <> "-1" Then
                                                strEventFlg = "0"
                                            End If

                                        End If
                                    Else

                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)

                                        If StrLclRet(0) <> "-1" Then
                                            strEventFlg = "0"
                                        End If
                                    End If

                                End If

                            Else

                                '-Update UnAuth Table with new values
                                StrLclRet = objbr.FnBrValidation(strMnuID, strscreenxml, strOPRTN, strUnqID, strLang, AllowOverride, _ScrXmlCaption, strDtTime, strUsrID, strMnuID, stropbrid)
                                ' Under implicit conversion, the String element is compared
                                ' numerically with -1, so "-1" matches.
                                If StrLclRet(0) = -1 Then
                                    StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                                    If StrLclRet(0) <> "-1" Then
                                        strEventFlg = "0"
                                    End If

                                Else

                                    StrErrMsg = StrLclRet(1)
                                    strEventFlg = "0"
                                End If

                            End If
                        End If
                        '-Modification of record ends here

                        If strEventFlg = "-1" Then
                            '-Commiting the trasaction if success flow
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", "en-US", "MSG"), "")
                        Else
                            '-Rollback trasaction if failure flow
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            ' On failure, the message returned by the last step replaces
                            ' StrErrMsg.
                            StrErrMsg = StrLclRet(1)
                        End If
                    Else
                        StrErrMsg = VeriArray(1)
                        strEventFlg = "0"
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    StrLclRet(0) = strEventFlg
                    Return StrLclRet       'Returns the value to calling function
                    ' Backoffice Modification Routine Ends Here

                Case "A" 'Code for saving after authorising begin here

                    ' Authorise: FnApprove must return "1" along with the pending record. The
                    ' record is written to the main table and then removed from the pending store,
                    ' and both steps must return "-1" for a commit.
                    Dim dsauthmain, dsauth, dsauthcase, dsauthtbl, dsauthxml As DataSet
                    Dim dsauthnormal, dsauthacct As DataSet
                    Dim strstatusauth As String
                    Dim tblncol As DataColumn
                    Dim l, intstatusauth As Integer
                    Dim dtl As DataRow
                    dsauthmain = New DataSet()
                    dsauth = New DataSet()
                    dsauthcase = New DataSet()
                    dsauthnormal = New DataSet()

                    strstatusauth = "N"
                    intstatusauth = 1

                    '-Begin Transaction
                    Dim strMsg As String
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    'Call method of Common Class To Check Whether user is not Authorising his own Record
                    StrLclRet(0) = "0"
                    StrLclRet(1) = ""
                    AuthArray = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If AuthArray(0) = "1" Then
                        'Code to insert a record in Authorized_MainTable
                        dsauthmain = objTheDll.FnXMLToDS(AuthArray(1), "")
                        'The below code is inclusion of Add flow incase of authorization.
                        dsauth = objTheDll.FnXMLToDS(dsauthmain.Tables(0).Rows(0)(0), "")
                        dsauthnormal = dsauth.Copy()
                        'goes to the mainTable that holds data xml.
                        'NEED TO ALTER THE XML WHETHER FOR ADDITION OR MODIFICATION OR DELETION.
                        'SINCE ONLY XML IS COMPARED NOT OPRTN FOR ADD/MODIFY/DELETE......
                        For i = 1 To dsauthmain.Tables(0).Columns.Count() - 1
                            FnAssignToDS(dsauthnormal, dsauthmain.Tables(0).Columns(i).ToString(), dsauthmain.Tables(0).Rows(0)(i))
                        Next
                        strXML = objTheDll.FnDSToXML(dsauthnormal)
                        'Below code is used to identify whether the request is to save and freeze a record or save an unfreeze record
                        StrLclRet = objdal.FnupdInstEnt(strMnuID, strUnqID, strXML, strDtTime, strUsrID, strstatusauth, intstatusauth, strOPRTN, strLang, AllowOverride, _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                        End If
                        If StrLclRet(0) = "-1" Then
                            strMsg = "P003"
                        End If
                    Else
                        ' Refusal codes 2 to 5 are mapped to message codes. A code outside that
                        ' set leaves strMsg empty, and no message is added.
                        If AuthArray(0) = "2" Then
                            strMsg = "P014"
                        ElseIf AuthArray(0) = "3" Then
                            strMsg = "P007"
                        ElseIf AuthArray(0) = "4" Then
                            strMsg = "V040"
                        ElseIf AuthArray(0) = "5" Then
                            strMsg = "P008"
                        End If
                    End If
                    If strMsg = "P014" Or strMsg = "P007" Or strMsg = "V040" Or strMsg = "P008" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsg, "PROCESS", objTheDll.FNReadResource(strMsg, "en-US", "MSG"), "")
                    End If
                    ' This is reachable only through AuthArray "1" with both steps returning "-1",
                    ' so strMsg is P003 here.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsg, "PROCESS", objTheDll.FNReadResource(strMsg, "en-US", "MSG"), "")
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                        ' The returned message replaces StrErrMsg only when the failing step
                        ' supplied text.
                        If StrLclRet(1) <> "" Then
                            StrErrMsg = StrLclRet(1)
                        End If
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                    'End of code

                    ' Backoffice Rejection Routine Begins Here
                Case "R"
                    ' Reject: FnReject runs on the pending record first. Only on "-1" is the main
                    ' table updated with the request's screen XML, using status "R" and 0.
                    Dim dsrejmain, dsrej, dsrejxml, dsrejtbl As DataSet
                    Dim dsrejcase, dsrejnormal As DataSet
                    Dim strstatusrej As String
                    Dim m, intstatusrej As Integer
                    Dim tblncol As DataColumn
                    Dim dtrej As DataRow
                    strstatusrej = "R"
                    intstatusrej = 0
                    'Begin Transaction
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    'Call method of Common Class To insert record into Main Table
                    'The below code is inclusion of Add flow incase of Rejection.
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnupdInstEnt(strMnuID, strUnqID, strscreenxml, strDtTime, strUsrID, strstatusrej, intstatusrej, strOPRTN, strLang, AllowOverride, _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)
                    End If
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    Else
                        ' This failure text is read in the user's language strLang, while the
                        ' other messages here are read in "en-US".
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTheDll.FNReadResource("E001", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    End If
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
                    'End of code
                Case Else
            End Select
        Catch ex As Exception
            Throw
        Finally
            ' Any transaction still open after an exception or an unfinished path is rolled back
            ' before the connection closes.
            If TxnFlag = True Then objDATxn.FuncRollbackTransaction(strUnqID)
            objDATxn.FuncCloseConnection(strUnqID)

        End Try

    End Function


    '*******************************************************************************************************************************************
    'Function Name 	: FnCallFrmUIEvent
    'Detail	            : For addition
    'Input		        : Xml
    'Output		        : Same Xml with the Default Value set
    '********************************************************************************************************************************************
    Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal AllowOverride As Boolean)
        ' Parses the request into ds and the entity collection. FnAssgnEvToStr supplies
        ' strbusndate, and the only control that changes data is CHKFreezed. The reply status is
        ' always "-1".
        Try
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            FnAssgnEvToStr(xmlstr, ColnEntVar, dsobj)

            ' FreezedDt follows the freeze checkbox. When Freezed equals PrevStatus (empty
            ' PrevStatus counts as "N"), the earlier PrevDate is restored; otherwise the business
            ' date is used. For example, with PrevStatus empty, Freezed "Y" gets strbusndate and
            ' Freezed "N" gets PrevDate.
            If ctrlname = "CHKFreezed" Then

                'code to freez the record or un freeze the record based on the previous status
                If ds.Tables("TBLCONTROL").Rows(0)("PrevStatus") = "" Then
                    ds.Tables("TBLCONTROL").Rows(0)("PrevStatus") = "N"
                End If
                If ds.Tables("LON_tInstEnt").Rows(0)("Freezed") = "Y" Then
                    If ds.Tables("LON_tInstEnt").Rows(0)("Freezed") = ds.Tables("TBLCONTROL").Rows(0)("PrevStatus") Then
                        ' The date is written to the first table of ds, while Freezed is read from
                        ' LON_tInstEnt.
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
            'End of Code

            StrRet(0) = "-1"

            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return StrRet

        Catch ex As Exception

            Throw

        End Try

    End Function

    'End of Function

    '*******************************************************************************************************************************************
    'Function Name 	: FnDeleteFrmDB
    'Detail	            : To delete the record from the database
    'Input		        : XML string
    'Output		        : XML string with the boolean success message or failure message
    '********************************************************************************************************************************************

    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        '+************************************************************************************************************************+
        'Declaration of Variable
        Try
            ' Deletes in one transaction: first the pending records for this menu and key, then
            ' the record itself through FnDelchgAccStat. The commit happens only when both return
            ' "-1". A tag other than "D" deletes nothing and still replies "-1" with the request
            ' echoed.
            Dim dsdeltxt As DataSet
            Dim oprid, prdid, accid As Object

            ' Element 0 of the reply is "-1" unless the delete fails, when it takes the failure's code.
            StrRet(0) = "-1"
            'Assign the xml string to collection variables
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)

            'Create the connection
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            dsdeltxt = New DataSet()
            ' Branch, product and account are read from the first LON_tInstEnt row of the request
            ' and passed to the delete.
            dsdeltxt = objTheDll.FnXMLToDS(strscreenxml, "")
            oprid = dsdeltxt.Tables("LON_tInstEnt").Rows(0)("BrID")
            prdid = dsdeltxt.Tables("LON_tInstEnt").Rows(0)("PrdID")
            accid = dsdeltxt.Tables("LON_tInstEnt").Rows(0)("AcctID")
            strXML = objTheDll.FnDSToXML(dsdeltxt)


            'Traps the operation
            Select Case strOPRTN
                Case "D" 'Delete

                    'Begin Transaction
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)

                    ' A failing FnDelUnAuthRecs keeps its own code and leaves StrErrMsg unchanged.
                    ' A failing FnDelchgAccStat is forced to "0" and its message replaces
                    ' StrErrMsg.
                    If StrLclRet(0) = "-1" Then

                        StrLclRet = objdal.FnDelchgAccStat(strUnqID, strMnuID, strXML, strOPRTN, oprid, prdid, accid, strLang)

                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg
                        Else
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(0) = "0"
                        End If
                    End If

                    If StrLclRet(0) = "-1" Then
                        'Commiting the trasaction if success flow
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False

                    Else
                        'Rollback trasaction if failure flow
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                        ' On failure, the caller receives the failing step's code in element 0.
                        StrRet(0) = StrLclRet(0)
                    End If

            End Select
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)

            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Rolls back a transaction left open by an exception.
            If TxnFlag = True Then objDATxn.FuncRollbackTransaction(strUnqID)
            'If any error encountered in the transaction, rollback will happen

            objDATxn.FuncCloseConnection(strUnqID)
            'End of Code
        End Try

    End Function
    ''' <summary>
    ''' Calls FnGetDesc with branch, product and Uniqueid. When it returns "-1", BrID and AcctID
    ''' from its first row are written into the first row of the dataset's Lon_tNachmandate table,
    ''' and both columns are added when BrID is absent. The DataSet is passed by value, but it is a
    ''' reference, so the caller's dsobj sees the change.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Dim dscustdet() As String
        Dim dscust As DataSet
        Try
            dscust = New DataSet()
            dscustdet = objdal.FnGetDesc(strUnqID, Strbrid, strprdid, strdispfld)
            If dscustdet(0) = "-1" Then
                dscust = objTheDll.FnXMLToDS(dscustdet(1), "")
                If Not ds.Tables("Lon_tNachmandate").Columns.Contains("BrID") Then
                    ds.Tables("Lon_tNachmandate").Columns.Add("BrID")
                    ds.Tables("Lon_tNachmandate").Columns.Add("AcctID")
                End If
                ds.Tables("Lon_tNachmandate").Rows(0)("BrID") = dscust.Tables(0).Rows(0)("BrID")
                ds.Tables("Lon_tNachmandate").Rows(0)("AcctID") = dscust.Tables(0).Rows(0)("AcctID")

            End If
        Catch ex As Exception
            Throw
        End Try

    End Function

    '*******************************************************************************************************************************************
    'Function Name 	: FnInitPage
    'Detail	            : To Initialize Frequently Used Dataset
    'Input		        : XML
    'Output		        : XML
    '********************************************************************************************************************************************
    Public Function FnInitPage(ByVal strxml As String, ByVal blnAllowOverride As Boolean) As String()
        ' Prepares an empty screen without touching the database. It sets evTASKNAME to DisFrezdDt
        ' and copies evBrId into TBLCONTROL.OpBrid and Lon_tNachmandate.BrID, and evMnuId into
        ' TBLCONTROL.MnuId. The status is always "-1".
        Try
            Dim dsinit As New DataSet()
            Dim strInitretval(2) As String

            dsinit.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsinit, StrErrMsg, _ScrXmlSchema)
            objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "DisFrezdDt")
            dsinit.Tables("TBLCONTROL").Rows(0)("OpBrid") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsinit.Tables("Lon_tNachmandate").Rows(0)("BrID") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsinit.Tables("TBLCONTROL").Rows(0)("MnuId") = objBSGen.FnRtnEntColValue(ColnEntVar, "evMnuId")

            strInitretval(0) = "-1"
            strInitretval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsinit, StrErrMsg)
            Return strInitretval

        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' The local ColnEntVar shadows the class field, so the list lookup gets fresh, empty
    ''' collections. This method does not open the connection itself.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim dssys As New DataSet
        Dim dsScr As New DataSet
        Dim ColnEntVar As Collection = New Collection()

        Dim ColnExtVar As Collection = New Collection()

        Try
            objXMLMsg.FuncGetXMLString(strxml, dsScr, dssys, StrErrMsg)
            strScrID = dsScr.Tables(0).Rows(0)("evScrId")
            strUsrID = dsScr.Tables(0).Rows(0)("evUsrId")
            strDtTime = dsScr.Tables(0).Rows(0)("evDateTime")
            ' Unlike FnAssgnEvToStr, spaces are not removed here. User "U1", screen "S9" and time
            ' "A B" give "U1S9A B" here but "U1S9AB" there.
            strUnqID = strUsrID & strScrID & strDtTime
            dssys = objsys.FnRtnListItem(strUnqID, strPurpose, ColnEntVar, ColnExtVar)
            Return objTheDll.FnDSToXML(dssys)
        Catch ex As Exception
            Throw
        End Try

    End Function
    '-Assigns Event FILE_INFO of XML String to everal String Variables and a Collection
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim dsinfo As DataSet
            DS = New DataSet()
            dsinfo = New DataSet()

            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            ' The second parse is needed because the event fields are read from the first table of
            ' dsinfo.
            objXMLMsg.FuncGetXMLString(strXML, dsinfo, DS, StrErrMsg)
            strScrID = dsinfo.Tables(0).Rows(0)("evScrId")
            strUsrID = dsinfo.Tables(0).Rows(0)("evUsrId")
            strOPRTN = dsinfo.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dsinfo.Tables(0).Rows(0)("evMnuId")
            strLang = dsinfo.Tables(0).Rows(0)("evUsrBrwLang")
            strDtTime = dsinfo.Tables(0).Rows(0)("evDateTime")
            strTblName = DS.Tables(0).TableName
            strUnqID = strUsrID & strScrID & strDtTime

            ' Spaces in the date-time part are removed, so the key contains no blanks.
            strUnqID = Replace(strUnqID, " ", "")
            strConn = objBConfg.GetCnStr
            ' The key fields come from the first row of the first data table, and Uniqueid is
            ' stored as strdispfld.
            Strbrid = DS.Tables(0).Rows(0)("BrID")
            stracctid = DS.Tables(0).Rows(0)("Acctid")
            strbusndate = dsinfo.Tables(0).Rows(0)("evBusnsDt")
            stropbrid = dsinfo.Tables(0).Rows(0)("evBrId")
            strdispfld = DS.Tables(0).Rows(0)("Uniqueid")
            ' The pending-record key joins the three values with "|". For example, BrID "101",
            ' AcctID "A7" and Uniqueid "9" give "101|A7|9".
            strScrMVal = Strbrid & "|" & stracctid & "|" & strdispfld
            strPkid = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Serialized after parsing, so strscreenxml reflects the request as the schema read
            ' it.
            strscreenxml = objTheDll.FnDSToXML(DS)
        Catch ex As Exception
            Throw
        End Try

    End Function
    'Function Name 	: fnAssignToDS
    'Detail	            : Used to Assign key fields and Data fields to respective Data sets
    'Input		        : XML String,Data set variable
    'Output		        : Data set
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        '+************************************************************************************************************************+
        Dim i As Integer
        ' Used by the authorise path to set a value on every row of the first table. A column of
        ' type String is added first when no column has exactly that name.
        Dim BlnAvailFlag As Boolean = False
        Dim dccol As New DataColumn
        Try
            'Used to Copy a Value from the CollType to the respective DataColumn in the DataSet 
            For i = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                    BlnAvailFlag = True
                    Exit For
                End If
            Next

            If Not BlnAvailFlag Then
                ' The column is added only when the name is not found, so a second call with the
                ' same name reuses the column.
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If

            For i = 0 To DSet.Tables(0).Rows.Count - 1
                ' An empty name skips the assignment on every row.
                If ItmName <> "" Then
                    DSet.Tables(0).Rows(i)(ItmName) = ItmVal.ToString()
                End If
            Next

        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
