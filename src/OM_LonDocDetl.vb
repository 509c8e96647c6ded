#Region "Custom Namespace imports"
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.DAL_WELNONO
Imports WELNONO.BL_Loans
Imports WELNONO.DAL_Loans
Imports WELNONO.WELNONOGEN
Imports WELNONO.OM_Reports
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTDeveloper
#End Region


''' <summary>
''' Serves the loan document-details screen. Each public entry point unpacks the screen's XML into
''' the shared dsOM dataset and the ColnEntVar event values, then acts through the DAL,
''' unauthorized-record, draft and transaction helpers. It returns a string array whose element 0 is
''' a status and whose element 1 is the rebuilt response XML; "-1" is the status that leads to
''' commits. Database work runs on a connection that objTxn registers under strUnqID, which is the
''' user id, menu id and event date-time joined together. The private view, confirm and approval
''' helpers read strOPRTN, strUnqID, strMnuID and dsOM from fields, so a request must first be
''' parsed into those fields.
''' </summary>
Public Class OM_LonDocDetl

#Region "Declaration"
    ''' <summary>
    ''' Sequence generator used only by FnGetAutoNum to draw the next number for a purpose.
    ''' </summary>
    Private objseq As New DAComCon_SeqCreator
    Private objAdds As New DAL_Address
    Private objBSyGen As New clsWELNONOGEN
    Private objDALBSy As New clsWELNONO

    ''' <summary>
    ''' Business layer that receives this screen's caption and schema before work starts; FnConfirm
    ''' and FnView use its key-field validation.
    ''' </summary>
    Private objBL As New BL_LonDocDetl
    ''' <summary>
    ''' objuna and objUnAuth are two separate instances of the same class. FnSetToDB and
    ''' FnDeleteFrmDB use objuna, the private helpers use objUnAuth, and FuncInitComp is only ever
    ''' called on objUnAuth.
    ''' </summary>
    Private objuna As New TTUnAuthorized

    ''' <summary>
    ''' Data access object for every document-detail, AOD and account-status read and write in this
    ''' class.
    ''' </summary>
    Private objDAL As New DAL_LonDocDetl
    ''' <summary>
    ''' Holds connections and transactions keyed by the id passed in, so every begin, commit,
    ''' rollback and close must use the same strUnqID the connection was created with.
    ''' </summary>
    Private objTxn As New DAComCon
    Private objXMLMsg As New clsXMLMessage
    Private objBConfg As New CBS_Config
    Private objSeqGen As New DAComCon_SeqCreator

    Private objUnAuth As New TTUnAuthorized
    ''' <summary>
    ''' objTTDepr and objTDll are two StrManip instances, used interchangeably for XML and DataSet
    ''' conversion and for reading resource message text.
    ''' </summary>
    Private objTTDepr As New StrManip
    Private objTDll As New StrManip
    Private objDrafts As New DAL_Draft

    Private _ScrXmlSchema As String
    ''' <summary>
    ''' The current request's dataset, shared by all methods. It is replaced whenever a method
    ''' re-parses XML or rebuilds it from fetched data, so each helper sees whatever the last step
    ''' left here.
    ''' </summary>
    Private dsOM As DataSet
    Private tranmode1, tranmode2 As Boolean
    ''' <summary>
    ''' Event values of the request, read with FnRtnEntColValue and changed with FnChngEntColValues;
    ''' FuncSetXMLString writes them back into every response.
    ''' </summary>
    Private ColnEntVar() As Collection

    ''' <summary>
    ''' Keeps "en-US" until a request's evUsrBrwLang overwrites it; it selects the language of
    ''' resource message text.
    ''' </summary>
    Private strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" just before a transaction begins, so the catch blocks of the approval helpers
    ''' know they must roll back.
    ''' </summary>
    Private strTxnFlg As String
    Private strKeyID As String
    ''' <summary>
    ''' Record key passed to the unauthorized-record calls in the private helpers and to
    ''' FnReturnRecStatusEnt.
    ''' </summary>
    Private strScrMVal As String
    Private strConn As String
    Private StrErrMsg As String
    Private XMLSchema As String
    ''' <summary>
    ''' Declared with upper bound 2, so it has three slots, 0 to 2. FnSetToDB and FnDeleteFrmDB
    ''' store DAL results here; FnFetchFrmDB declares a local of the same name that hides this
    ''' field.
    ''' </summary>
    Private strLclRet(2) As String
    ''' <summary>
    ''' strUnqID is the connection key, for example "USR1" + "MNU2" + "T3" gives "USR1MNU2T3".
    ''' </summary>
    Private strScrID, strUsrID, strOPRTN, strMnuID, strLogDt, strLogDtTime, strUnqID, strTName As String
    ''' <summary>
    ''' strBrId is also cleared to "" by FnGetAutoNum, which changes it for the rest of the request.
    ''' </summary>
    Private strBrId, strXML, XMLCaption As String
    Private xmlDoc As New Xml.XmlDocument
    ''' <summary>
    ''' strDispFld is the display text FnSetUnAuthorize stores with pending records. The public
    ''' methods assign locals of the same name, so this field keeps its earlier value.
    ''' </summary>
    Private strOprBrID, strDispFld As String
#End Region

#Region "Security"
    ''' <summary>
    ''' Wraps XMLSchema, the schema string passed into every FuncGetXMLString call and copied to
    ''' objBL.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Caption copied to objBL before each fetch, save or delete.
    ''' </summary>
    Public Property ScrXmlCaption() As String

        Get
            Return XMLCaption
        End Get
        Set(ByVal value As String)
            XMLCaption = value
        End Set

    End Property

    Dim _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property


    ''' <summary>
    ''' FnFetchFrmDB, FnSetToDB and FnDeleteFrmDB overwrite _ParentMnuId with the request's menu id,
    ''' so a value set through this property lasts only until one of them runs.
    ''' </summary>
    Dim _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set

    End Property

    ''' <summary>
    ''' XML stored as the parent menu's pending record when FnSetUnAuthorize finds none for the key.
    ''' </summary>
    Dim _ParentXML As String
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set

    End Property

#End Region


#Region "Automatic Number Generation"

    ''' <summary>
    ''' Draws the next value for strPurpose from the sequence generator on the connection keyed by
    ''' the parameter strUnqID, which hides the field of that name. The returned XML is parsed, and
    ''' the "Value" column of its first row is returned. With no rows the function ends without a
    ''' Return; because it has no As clause, the result is then Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Try
            Dim strScrVal As String
            Dim ds As New DataSet
            Dim dsTmp As New DataSet
            ' Clearing strBrId here also clears the shared field, so later code in the same
            ' request sees an empty branch until evBrId is read again.
            strBrId = ""

            ' An empty branch id is passed to the sequence call.
            ds = objTTDepr.FnXMLToDS(objseq.GetNextValue(strUnqID, strPurpose, strBrId))
            If ds.Tables(0).Rows.Count > 0 Then
                strScrVal = ds.Tables(0).Rows(0)("Value")
                Return strScrVal
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

#End Region

#Region "Fetch From DB"

    ''' <summary>
    ''' Loads data for display according to evOprtnTag. N, M, H and G place the AOD grid into the
    ''' response, U restores the pending copy of the screen, and V checks the record before viewing
    ''' it. The Finally block closes the connection even when a case returns early.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim stritemval As String
            Dim strLclRet(2) As String
            Dim strFrmDBRetVal(2) As String
            Dim dsTmp As New DataSet
            Dim strPrdID, strAcctID, strDetXML, strKeyVal, strBusDate, strUserId, strLclScrId, strPkId, strDispFld As String
            Dim strTmpCheck, strValXML As String

            '<Summary>
            '   XMl String is passed as parameter from the Presentaion layer to the OMLayer(Middle layer).
            '   It will be in the form of DataSet.
            '</Summary>
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' LON_tDocDetails must hold at least one row. Rows(0) on an empty table throws, and
            ' the bare Throw passes the error to the caller after the connection is closed.
            strPrdID = dsOM.Tables("LON_tDocDetails").Rows(0).Item("PrdID")
            strAcctID = dsOM.Tables("LON_tDocDetails").Rows(0).Item("AcctID")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strUnqID = (strUsrID + strMnuID + strLogDtTime)
            strConn = objBConfg.GetCnStr
            ' "+" on these Object values concatenates them when they hold strings, for example
            ' BrID "01", PrdID "LN", AcctID "1001" give "01|LN|1001". The same pipe-joined key
            ' names the pending record in the unauthorized store.
            strKeyVal = dsOM.Tables("LON_tDocDetails").Rows(0).Item("BrID") + "|" + dsOM.Tables("LON_tDocDetails").Rows(0).Item("PrdID") + "|" + dsOM.Tables("LON_tDocDetails").Rows(0).Item("AcctID")
            strPkId = dsOM.Tables(0).TableName
            ' The parent menu becomes this request's own menu.
            _ParentMnuId = strMnuID
            strDispFld = dsOM.Tables("LON_tDocDetails").Rows(0).Item("BrID") + "|" + dsOM.Tables("LON_tDocDetails").Rows(0).Item("PrdID") + "|" + dsOM.Tables("LON_tDocDetails").Rows(0).Item("AcctID")
            strBusDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strUserId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLclScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' The connection must exist before any DAL call that passes strUnqID.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' strTName is fixed here. FnFetchDetls, FnFetchHDU and FnAssignDescrFlds index dsOM by
            ' this name, so they depend on this value having been set.
            strTName = "INT_tAcctMst"

            Select Case strOPRTN
                Case "N"
                    ' A "-1" result means element 1 holds the AOD rows as XML.
                    strFrmDBRetVal = objDAL.FnViewAOD(strUnqID, strBrId, strPrdID, strAcctID)
                    If strFrmDBRetVal(0) = "-1" Then
                        Dim dsRev As New DataSet
                        Dim dsRevAcc As New DataSet
                        Dim dsTmpRev As New DataSet
                        dsTmpRev = objTDll.FnXMLToDS(strFrmDBRetVal(1))
                        Dim dsQueryXML As New DataSet
                        Dim objTDD As New StrManip
                        dsQueryXML = objTDD.FnXMLToDS(strFrmDBRetVal(1))
                        ' The first table is renamed ITEMDET before FnXMLInAttrFrmt turns it into
                        ' attribute-format XML. The response carries these grid rows in
                        ' TBLCONTROL's DocDetl_GrdXml column.
                        dsQueryXML.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("TBLCONTROL").Rows(0)("DocDetl_GrdXml") = objTDD.FnXMLInAttrFrmt(dsQueryXML)
                    End If
                    ' Because the status is set to "-1" here, the N case leaves through the "-1"
                    ' return below, with or without grid rows.
                    strFrmDBRetVal(0) = "-1"
                    If strFrmDBRetVal(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"))

                        strFrmDBRetVal(0) = "1"
                        strFrmDBRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return strFrmDBRetVal
                    Else
                        strFrmDBRetVal(0) = "-1"
                        strFrmDBRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return strFrmDBRetVal
                    End If

                Case "U"
                    ' The pending record is looked up by the HDU_PK_ID in TBLCONTROLDEF, not by
                    ' the composite key.
                    strPkId = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strFrmDBRetVal = objUnAuth.FnGETUnAuth(strUnqID, strPkId)
                    If strFrmDBRetVal(0) = "-1" Then
                        ' The first parse gives a one-cell result whose first cell holds the
                        ' stored screen XML. The second parse turns that XML into the new dsOM, so
                        ' the response shows the pending copy.
                        dsOM = objTTDepr.FnXMLToDS(strFrmDBRetVal(1))
                        dsOM = objTTDepr.FnXMLToDS(dsOM.Tables(0).Rows(0)(0))
                        strLclRet(0) = "-1"

                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strLang, "MSG"))

                        strLclRet(0) = "0"

                    End If

                ' Same fetch as the N case, except that a "0" from FnViewAOD here returns status
                ' "1" with message V017.
                Case "M", "H", "G"

                    strDetXML = stritemval
                    strFrmDBRetVal = objDAL.FnViewAOD(strUnqID, strBrId, strPrdID, strAcctID)
                    If strFrmDBRetVal(0) = "-1" Then
                        Dim dsRev As New DataSet
                        Dim dsRevAcc As New DataSet
                        Dim dsTmpRev As New DataSet
                        dsTmpRev = objTDll.FnXMLToDS(strFrmDBRetVal(1))
                        Dim dsQueryXML As New DataSet
                        Dim objTDD As New StrManip
                        dsQueryXML = objTDD.FnXMLToDS(strFrmDBRetVal(1))
                        dsQueryXML.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("TBLCONTROL").Rows(0)("DocDetl_GrdXml") = objTDD.FnXMLInAttrFrmt(dsQueryXML)

                    End If
                    If strFrmDBRetVal(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"))

                        strFrmDBRetVal(0) = "1"
                        strFrmDBRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return strFrmDBRetVal
                    Else
                        strFrmDBRetVal(0) = "-1"
                        strFrmDBRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return strFrmDBRetVal
                    End If

                Case "V"
                    strValXML = stritemval
                    ' FnCheckViewAOD returns a single status string, and only "-1" goes on to the
                    ' view. Any other value falls through to message P019 with status "0".
                    strTmpCheck = objDAL.FnCheckViewAOD(strUnqID, strBrId, strPrdID, strAcctID)
                    If strTmpCheck = "-1" Then
                        strFrmDBRetVal = objDAL.FnViewAOD(strUnqID, strBrId, strPrdID, strAcctID)
                        If strFrmDBRetVal(0) = "-1" Then
                            Dim dsRev As New DataSet
                            Dim dsRevAcc As New DataSet
                            Dim dsTmpRev As New DataSet
                            dsTmpRev = objTDll.FnXMLToDS(strFrmDBRetVal(1))
                            Dim dsQueryXML As New DataSet
                            Dim objTDD As New StrManip
                            dsQueryXML = objTDD.FnXMLToDS(strFrmDBRetVal(1))
                            dsQueryXML.Tables(0).TableName = "ITEMDET"
                            dsOM.Tables("TBLCONTROL").Rows(0)("DocDetl_GrdXml") = objTDD.FnXMLInAttrFrmt(dsQueryXML)

                        End If
                        ' Here "0" from FnViewAOD gives status "1" and message P019 rather than
                        ' V017.
                        If strFrmDBRetVal(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTDll.FNReadResource("P019", strLang, "MSG"))
                            strFrmDBRetVal(0) = "1"
                            strFrmDBRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return strFrmDBRetVal
                        Else
                            strFrmDBRetVal(0) = "-1"
                            strFrmDBRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return strFrmDBRetVal
                        End If
                    End If
                    ' The message text is read with the literal "en-US", not strLang, so this text
                    ' does not follow the user's browser language.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", "en-US", "MSG"))
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    strLclRet(0) = "0"
                    Return strLclRet

                Case Else

            End Select

            ' Reached by the U case and by unmatched operations. It sets evTaskName to
            ' "ChkLstBoxLoad" before the event values are serialized. For unmatched operations
            ' strLclRet(0) is never set.
            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strLclRet

        Catch ex As Exception

            Throw

        Finally
            ' Runs after every Return above as well as after an exception, so each path releases
            ' the connection opened for strUnqID.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Save"
    ''' <summary>
    ''' Saves by evOprtnTag: NC and GC insert new document details, A approves, MC modifies, R
    ''' rejects. Each case maps a DAL or unauthorized-store result to a status, a message code and a
    ''' commit or rollback on the connection opened below. The Finally block closes that connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strFrmDBRetVal(2) As String
            Dim dsData As New DataSet
            Dim strPrdID, strAcctID, strLclBrID, strKeyVal, strBusDate, strUserId, strLclScrId As String
            Dim strTblName, strDispFld As String
            Dim strValdtFlg As String
            Dim strHDUCurVer As String
            Dim strDetXML As String
            Dim blnCheck As Boolean
            Dim strRetVal() As String
            Dim strInsRetVal() As String

            '<Summary>
            '   XMl String is passed as parameter from the Presentaion layer to the OMLayer(Middle layer).
            '   It will be in the form of DataSet.
            '</Summary>
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strLclBrID = dsOM.Tables("LON_tDocDetails").Rows(0).Item("BrID")
            strPrdID = dsOM.Tables("LON_tDocDetails").Rows(0).Item("PrdID")
            strAcctID = dsOM.Tables("LON_tDocDetails").Rows(0).Item("AcctID")
            strUnqID = (strUsrID + strMnuID + strLogDtTime)
            strConn = objBConfg.GetCnStr
            ' The connection is opened before the Select so that every case shares it through
            ' strUnqID.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTName = "INT_tAcctMst"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            strKeyVal = dsOM.Tables("LON_tDocDetails").Rows(0).Item("BrID") + "|" + dsOM.Tables("LON_tDocDetails").Rows(0).Item("PrdID") + "|" + dsOM.Tables("LON_tDocDetails").Rows(0).Item("AcctID")
            strTblName = dsOM.Tables(0).TableName
            _ParentMnuId = strMnuID
            strDispFld = dsOM.Tables("LON_tDocDetails").Rows(0).Item("BrID") + "|" + dsOM.Tables("LON_tDocDetails").Rows(0).Item("PrdID") + "|" + dsOM.Tables("LON_tDocDetails").Rows(0).Item("AcctID")
            strBusDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strUserId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLclScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")

            ' Operations not listed fall to the final Return with an array whose elements were
            ' never set.
            Select Case strOPRTN

                Case "NC", "GC"

                    ' The transaction starts before validation, so the insert and the
                    ' pending-record insert below commit or roll back together.
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strDetXML = objTDll.FnDSToXML(dsOM)
                    strInsRetVal = New String(2) {}

                    Dim strHDUXML As String
                    strHDUXML = objTDll.FnDSToXML(dsOM)
                    blnCheck = True

                    ' Element 0 "-1" means the validation call ran. The first cell of the XML in
                    ' element 1 then decides whether the product qualifies.
                    strLclRet = objDAL.FnLON_sInsDocDetl_Validation(strUnqID, strLclBrID, strPrdID, strAcctID, strHDUXML)
                    If strLclRet(0) = "-1" Then
                        Dim dsXY As New DataSet
                        Dim dsRet As New DataSet
                        Dim dsRetVal As New DataSet

                        dsRet = objTDll.FnXMLToDS(strLclRet(1))
                        If dsRet.Tables(0).Rows(0).Item(0) = "-1" Then
                            ' _ParentMnuId was set to this request's menu id above, so this runs
                            ' whenever evMnuId is not empty. FnFetchFrmUnAuth returning "0" means
                            ' no pending record exists for the key, and only then is one inserted;
                            ' an existing one is left as it is.
                            If Not _ParentMnuId = "" Then
                                strRetVal = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strKeyVal, strOprBrID)
                                If strRetVal(0) = "0" Then
                                    strRetVal = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strKeyVal, strOprBrID, strDispFld, strUserId, strBusDate, strDetXML)
                                End If
                            End If

                            ' The details are inserted under the composite key. A "-1" from the
                            ' insert gives message P020 and a commit; any other result passes the
                            ' DAL's own status and message back and rolls back.
                            strLclRet = objDAL.FnInsDocDetl(strUnqID, "Y", strLclBrID, strPrdID, strAcctID, strDetXML)
                            If strLclRet(0) = "-1" Then

                                strFrmDBRetVal(0) = "-1"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTDll.FNReadResource("P020", strLang, "MSG"))

                                objTxn.FuncCommitTransaction(strUnqID)
                            Else
                                strFrmDBRetVal(0) = strLclRet(0)
                                StrErrMsg = strLclRet(1)

                                objTxn.FuncRollbackTransaction(strUnqID)
                            End If

                        Else
                            ' Returns at once with status "0" and a fixed English text that serves
                            ' as both the message code and the message.
                            strFrmDBRetVal(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "This Product is not applicable for AOD", "Process", "This Product is not applicable for AOD")
                            strFrmDBRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return strFrmDBRetVal
                        End If

                    Else
                        ' The validation call itself did not return "-1", so its status and
                        ' message are passed back unchanged.
                        strFrmDBRetVal(0) = strLclRet(0)
                        StrErrMsg = strLclRet(1)
                    End If

                    strFrmDBRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return strFrmDBRetVal

                Case "A"
                    ''''''''''''''''''''''''''FOUR EYE APPROVAL''''''''''''''''''''''''''''''''
                    Dim strApprvRet() As String
                    strDetXML = objTDll.FnDSToXML(dsOM)
                    ' FnApprove codes: "1" means go ahead with the approval; "2", "3", "4" and "5"
                    ' give P014, P007, V040 and P008. For example "4" yields status "0" and
                    ' message V040.
                    strApprvRet = objuna.FnApprove(strUnqID, strMnuID, strKeyVal, strOprBrID, strUsrID, strBusDate)
                    If strApprvRet(0) = "1" Then
                        ' A "-1" from FnApproveAOD leads to E001 and a rollback. Any other result
                        ' removes the pending records for the key, adds P003 and commits. Both
                        ' branches report status "-1".
                        strLclRet = objDAL.FnApproveAOD(strUnqID, strBrId, strPrdID, strAcctID, strApprvRet(1))
                        If strLclRet(0) = "-1" Then
                            strFrmDBRetVal(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"))

                            objTxn.FuncRollbackTransaction(strUnqID)
                        Else
                            strLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strKeyVal, strLang)
                            strFrmDBRetVal(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P003", "Process", objTDll.FNReadResource("P003", strLang, "MSG"))

                            objTxn.FuncCommitTransaction(strUnqID)
                        End If
                    Else
                        strFrmDBRetVal(0) = "0"
                        If strApprvRet(0) = "2" Then
                            strHDUCurVer = "P014"
                        ElseIf strApprvRet(0) = "3" Then
                            strHDUCurVer = "P007"
                        ElseIf strApprvRet(0) = "4" Then
                            strHDUCurVer = "V040"
                        ElseIf strApprvRet(0) = "5" Then
                            strHDUCurVer = "P008"
                        End If
                    End If
                    ' The chosen message code is used both as the code and as the resource key for
                    ' its text.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strHDUCurVer, "Process", objTDll.FNReadResource(strHDUCurVer, strLang, "MSG"))

                    strFrmDBRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return strFrmDBRetVal
                    ''''''''''''''''''''''''''FOUR EYE APPROVAL''''''''''''''''''''''''''''

                Case "MC"

                    strDetXML = objTDll.FnDSToXML(dsOM)

                    ''''''''''''''''''''''''''RE-APPROVE''''''''''''''''''''''''''''
                    blnCheck = True
                    Select Case blnCheck
                        Case True
                            If Not _ParentMnuId = "" Then
                                ' Existing pending records for the key are removed first, then the
                                ' pending copy is filed again. The parent menu's record is
                                ' inserted first if it is missing, then this menu's record.
                                ' strValdtFlg becomes "0" when an insert does not return "-1".
                                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strKeyVal, strLang)

                                strLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strKeyVal, strOprBrID)
                                If strLclRet(0) = "0" Then
                                    strLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strKeyVal, strOprBrID, strDispFld, strUsrID, strBusDate, strDetXML)
                                    If strLclRet(0) = "-1" Then
                                        strLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strKeyVal, strOprBrID, strDispFld, strUsrID, strBusDate, strDetXML)
                                        If Not strLclRet(0) = "-1" Then
                                            strValdtFlg = "0"
                                        End If
                                    Else
                                        strValdtFlg = "0"
                                    End If

                                Else
                                    strLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strKeyVal, strOprBrID, strDispFld, strUsrID, strBusDate, strDetXML)
                                    If Not strLclRet(0) = "-1" Then
                                        strValdtFlg = "0"
                                    End If
                                End If

                            Else
                                strLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strKeyVal, strOprBrID, strDispFld, strUsrID, strBusDate, strDetXML)
                                If Not strLclRet(0) = "-1" Then
                                    strValdtFlg = "0"
                                End If

                            End If

                            ' The result of FnModifyDocDetl only chooses between commit and
                            ' rollback. Both branches report status "-1" with code P020 and the
                            ' text of resource P001.
                            strLclRet = objDAL.FnModifyDocDetl(strUnqID, strBrId, strPrdID, strAcctID, strDetXML)
                            If strLclRet(0) = "-1" Then
                                strFrmDBRetVal(0) = "-1"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTDll.FNReadResource("P001", strLang, "MSG"))
                                objTxn.FuncCommitTransaction(strUnqID)
                            Else
                                strFrmDBRetVal(0) = "-1"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTDll.FNReadResource("P001", strLang, "MSG"))
                                objTxn.FuncRollbackTransaction(strUnqID)
                            End If
                            strFrmDBRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return strFrmDBRetVal
                        Case False
                            strLclRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V012", "Validation", objTDll.FNReadResource("V012", strLang, "MSG"))

                            strFrmDBRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return strFrmDBRetVal
                    End Select

                    ''''''''''''''''''''''''''RE-APPROVE''''''''''''''''''''''''''''

                Case "R"
                    ''''''''''''''''''''''''''REJECT''''''''''''''''''''''''''
                    strDetXML = objTDll.FnDSToXML(dsOM)
                    ' A "-1" from FnRejectAOD gives status "0", E001 and a commit. Any other
                    ' result removes the pending records, gives status "-1" and P004, and rolls
                    ' back.
                    strLclRet = objDAL.FnRejectAOD(strUnqID, strBrId, strPrdID, strAcctID)
                    If strLclRet(0) = "-1" Then
                        strFrmDBRetVal(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"))
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        strLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strKeyVal, strLang)
                        strFrmDBRetVal(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTDll.FNReadResource("P004", strLang, "MSG"))
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
                    strFrmDBRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return strFrmDBRetVal
                    ''''''''''''''''''''''''''REJECT''''''''''''''''''''''''''
            End Select

            ' Reached only by operations no case handles.
            Return strFrmDBRetVal

        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
#End Region

#Region "Delete From DB"
    ''' <summary>
    ''' Deletes the AOD record for the document row's product and account on the request's branch,
    ''' then reports the outcome through the message. The status is "-1" either way. A "-1" from
    ''' FnDeleteAOD gives E001 and a rollback; any other result removes the pending records for the
    ''' key, adds P002 and commits.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strFrmDBRetVal(2) As String
            Dim strPrdID, strAcctID, strKeyVal, strBusDate, strUserId, strLclScrId As String
            Dim strTblName, strDispFld As String


            '<Summary>
            '   XMl String is passed as parameter from the Presentaion layer to the OMLayer(Middle layer).
            '   It will be in the form of DataSet.
            '</Summary>
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strPrdID = dsOM.Tables("LON_tDocDetails").Rows(0).Item("PrdID")
            strAcctID = dsOM.Tables("LON_tDocDetails").Rows(0).Item("AcctID")
            ' Pipe-joined branch, product and account key used for the pending-record cleanup
            ' below.
            strKeyVal = dsOM.Tables("LON_tDocDetails").Rows(0).Item("BrID") + "|" + dsOM.Tables("LON_tDocDetails").Rows(0).Item("PrdID") + "|" + dsOM.Tables("LON_tDocDetails").Rows(0).Item("AcctID")
            strTblName = dsOM.Tables(0).TableName
            _ParentMnuId = strMnuID
            strDispFld = dsOM.Tables("LON_tDocDetails").Rows(0).Item("BrID") + "|" + dsOM.Tables("LON_tDocDetails").Rows(0).Item("PrdID") + "|" + dsOM.Tables("LON_tDocDetails").Rows(0).Item("AcctID")
            strBusDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strUserId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLclScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUnqID = (strUsrID + strMnuID + strLogDtTime)
            strConn = objBConfg.GetCnStr
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' The connection must exist before FnDeleteAOD runs on strUnqID.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strLclRet = objDAL.FnDeleteAOD(strUnqID, strBrId, strPrdID, strAcctID)
            If strLclRet(0) = "-1" Then
                strFrmDBRetVal(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"))

                objTxn.FuncRollbackTransaction(strUnqID)
            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strKeyVal, strLang)
                strFrmDBRetVal(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTDll.FNReadResource("P002", strLang, "MSG"))
                objTxn.FuncCommitTransaction(strUnqID)
            End If

            strFrmDBRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strFrmDBRetVal


        Catch ex As Exception

            Throw

        End Try
    End Function
#End Region

#Region "Call from UI"

    ''' <summary>
    ''' Fills the shared fields from a request: the menu, language, operation, branch and screen
    ''' ids, plus a connection key. The ColnEntVar field, not the Coln parameter, is what gets
    ''' filled, while the DS argument receives the parsed dataset. The local strLogDt hides the
    ''' field of that name, and the function returns Nothing.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Dim strSchema As String
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, StrErrMsg, strSchema)
            strConn = objBConfg.GetCnStr
            Dim strLclUsrId, strLogDt As String

            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLclUsrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")

            strUnqID = (strLclUsrId + strMnuID + strLogDt)
            ' Spaces are removed from this key only, for example "U1" + "M2" + "T 9" becomes
            ' "U1M2T9". The other methods keep spaces, so their keys differ from this one whenever
            ' the date-time contains a space.
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Handles a screen event by refreshing the document dates for the row's branch, product and
    ''' account. The status is always "-1", and the response is built from the dataset FnFetchDate
    ''' returns.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strRetVal(2) As String
            Dim strPrdID, strAcctID, strLclBrID, strRecDt As String
            Dim StrDtls As New StrManip

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strPrdID = dsOM.Tables("LON_tDocDetails").Rows(0).Item("PrdID")
            strAcctID = dsOM.Tables("LON_tDocDetails").Rows(0).Item("AcctID")
            strLclBrID = dsOM.Tables("LON_tDocDetails").Rows(0).Item("BrID")
            strRecDt = dsOM.Tables("LON_tDocDetails").Rows(0).Item("DocRecDt")
            ' FnFetchDate reads and changes the dsOM just parsed and returns that same dataset.
            dsOM = FnFetchDate(strLclBrID, strPrdID, strAcctID)
            strRetVal(0) = "-1"
            strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRetVal

        Catch ex As Exception

            Throw

        End Try

    End Function
#End Region

#Region "InitPage Function"
    ''' <summary>
    ''' Prepares a blank screen. It stores the operator's branch from evBrID in TBLCONTROL.OprBrID
    ''' and uses it as the default BrID of the document row. Both tables must already contain a row
    ''' in the incoming XML.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strRetVal(2) As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            dsOM.Tables("LON_tDocDetails").Rows(0)("BrID") = dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID")
            strRetVal(0) = "-1"
            strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRetVal
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "List Items Function"
    ''' <summary>
    ''' Returns list data for purpose as plain XML, not as a status pair. It is also the only method
    ''' that sets the strLogDt field, from evLogDt, which the approval helpers later use as a
    ''' timestamp.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String
        Try
            Dim strRetVal As String
            Dim objColColn As Collection
            Dim objColColvStmsValue As New Collection

            objColColn = New Collection
            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = (strUsrID + strMnuID + strLogDtTime)

            Select Case purpose
                Case "ACS"

                Case Else

            End Select

            ' Both collections are passed empty.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, objColColn, objColColvStmsValue)
            strRetVal = objTTDepr.FnDSToXML(dsOM)
            Return strRetVal
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Confirm"
    ''' <summary>
    ''' Confirms a save or a decision. Key-field validation runs first on the strUnqID already held
    ''' in the field, and a status of "0" stops there. Otherwise strOPRTN picks the helper: NC, GC
    ''' and MC go to FnSetAcctStat, A to FnApprove, R to FnReject. Any other operation gets the
    ''' validation result back unchanged.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strRetVal(2) As String
            strRetVal = objBL.FnKeyFiledValdtion(XMLStr, strUnqID)

            If Not strRetVal(0) = "0" Then
                Select Case strOPRTN
                    Case "NC", "GC", "MC"
                        strRetVal = FnSetAcctStat(XMLStr, AllowOverride)
                    Case "A"
                        strRetVal = FnApprove(XMLStr, AllowOverride)
                    Case "R"
                        strRetVal = FnReject(XMLStr, AllowOverride)
                End Select
            End If

            Return strRetVal
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region


#Region "View"
    ''' <summary>
    ''' Views a record. V and M validate the key fields and fetch details only when validation
    ''' returns "-1". G, U and H load a draft, a pending copy or history through FnFetchHDU. Other
    ''' operations return an array whose elements were never set.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim strRetVal(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Select Case strOPRTN
                Case "V", "M"
                    strRetVal = objBL.FnKeyFiledValdtion(XMLStr, strUnqID)
                    If strRetVal(0) = "-1" Then
                        strRetVal = FnFetchDetls(XMLStr)
                    End If

                Case "G", "U", "H"
                    strRetVal = FnFetchHDU(XMLStr)
            End Select

            Return strRetVal

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region


#Region "FetchDetails"
    ''' <summary>
    ''' Fetches the live account-status record for the key in the strTName table. For M it falls
    ''' back to the pending copy when no live record exists. It then maps the result to status "-1"
    ''' or "0" with message P009, P019 or V017.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()

        Try
            Dim strRetVal(2) As String
            Dim strRetVal1(2) As String
            Dim dsDetls As New DataSet
            Dim dstbl As New DataTable(strTName)
            Dim dsCntrltbl As New DataTable("TBLCONTROL")
            Dim dsHDUtbl As New DataTable("TBLCONTROLDEF")
            ' HstScrObj refers to the same objDAL instance, not a new object.
            Dim HstScrObj As DAL_LonDocDetl = objDAL
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"

            ' Copies are taken because a DataTable can belong to only one DataSet. Adding the
            ' original dsOM tables to the new dataset below would throw.
            dstbl = dsOM.Tables(strTName).Copy()
            dsHDUtbl = dsOM.Tables("TBLCONTROLDEF").Copy()

            ' The key values are read from the strTName table of the incoming dataset, so that
            ' table must exist with a row; strTName must already hold a table name.
            strRetVal1 = HstScrObj.FnAcctStatus_Sel(strUnqID, strOPRTN, strMnuID, dsOM.Tables(strTName).Rows(0).Item("BrID"), dsOM.Tables(strTName).Rows(0).Item("PrdID"), dsOM.Tables(strTName).Rows(0).Item("AcctID"))
            If strRetVal1(0) = "-1" Then
                dsDetls = objTTDepr.FnXMLToDS(strRetVal1(1))
                dstbl = New DataTable
                dstbl = dsDetls.Tables(0).Copy
                ' FnSetTaskGrp reads a table named INT_tAcctMst, so this renaming only matches
                ' when strTName holds that name, as FnFetchFrmDB and FnSetToDB set it.
                dstbl.TableName = strTName
                dsOM = New DataSet
                dsOM.Tables.Add(dstbl)
                dsOM.Tables.Add(dsHDUtbl)
                dsOM.DataSetName = "DETAIL"
                dsOM = FnSetTaskGrp(dsOM)
                ' Updates the record-status event values with flags "Y" and "N"; its return value
                ' is not used.
                Call objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                strRetVal1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                ' For M, a "0" means no live record was found, so the pending copy filed under
                ' strScrMVal is tried and rebuilt through FnChkRtnDS.
                If strOPRTN = "M" And strRetVal1(0) = "0" Then
                    strRetVal1 = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strRetVal1(0) = "-1" Then
                        strRetVal1 = FnChkRtnDS(objTTDepr.FnXMLToDS(strRetVal1(1)), XMLstr)
                    End If
                End If
            End If

            If strRetVal1(0) = "-1" Then
                strRetVal(0) = "-1"
                strRetVal(1) = strRetVal1(1)
            ElseIf strRetVal1(0) = "6" Then
                strRetVal(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"))
                strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else

                strRetVal(0) = "0"
                ' Any other failure gives P019 for a view and V017 for every other operation.
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"))

                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"))

                End If
                strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strRetVal

        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region

#Region "FetchHDU"
    ''' <summary>
    ''' Loads the record named by HDU_PK_ID: a draft for G, a pending copy for U, a history row for
    ''' H. Any result other than "-1" adds E002 and rebuilds the response from dsOM.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim strValScr(2) As String
            Dim strRetVal(2) As String
            Dim dsDetls As New DataSet
            Dim dstbl As New DataTable(strTName)
            Dim dsHDUtbl As New DataTable("TBLCONTROLDEF")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"
            ' With an empty key nothing is fetched. The raw XMLstr placed in element 1 is replaced
            ' by the rebuilt response in the failure block below.
            If Not strKeyID = "" Then
                If strOPRTN = "G" Then
                    strRetVal = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strRetVal(0) = "-1" Then
                        strRetVal = FnChkRtnDS(objTTDepr.FnXMLToDS(strRetVal(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    strRetVal = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strRetVal(0) = "-1" Then
                        strRetVal = FnChkRtnDS(objTTDepr.FnXMLToDS(strRetVal(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then

                    dstbl = dsOM.Tables(strTName).Copy()
                    dsHDUtbl = dsOM.Tables("TBLCONTROLDEF").Copy()
                    ' History is selected by strKeyID alone, with empty branch, product and
                    ' account arguments.
                    strRetVal = objDAL.FnAcctStatus_Sel(strUnqID, strOPRTN, strMnuID, "", "", "", strKeyID)
                    If strRetVal(0) = "-1" Then
                        dsDetls = objTTDepr.FnXMLToDS(strRetVal(1))
                        dstbl = New DataTable
                        dstbl = dsDetls.Tables(0).Copy
                        dstbl.TableName = strTName
                        dsOM = New DataSet
                        dsOM.Tables.Add(dstbl)
                        dsOM.Tables.Add(dsHDUtbl)
                        dsOM.DataSetName = "DETAIL"
                        Call objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            Else
                strRetVal(0) = "0"
                strRetVal(1) = XMLstr
            End If

            ' G, H and U all add the same E002 message on failure.
            If Not strRetVal(0) = "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))

                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))

                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))

                End If
                strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strRetVal
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "SetAcctStatus"
    ''' <summary>
    ''' Writes account-status changes for NC, GC and MC inside one transaction. NC and GC stamp
    ''' approval and creator columns, MC stamps modifier columns, and both then update through
    ''' FnChngAcctStatus_UPD. When four-eye approval applies, a pending copy is also filed. "-1"
    ''' commits and anything else rolls back.
    ''' </summary>
    Private Function FnSetAcctStat(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim strRetval(2) As String
            Dim strUnAuthRoturn(2) As String
            Dim strRetval1(2) As String
            Dim dsDetlVal As New DataSet
            Dim dsVal As New DataSet

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' The copy sent to the update leaves out TBLCONTROLDEF, while dsOM keeps it for the
            ' response.
            dsDetlVal = dsOM.Copy()
            dsDetlVal.Tables.Remove("TBLCONTROLDEF")
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                'Checking for the four eye of the document.
                strUnAuthRoturn = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strUnAuthRoturn(0) = "0" Then
                    Call FnAssignToDS(dsDetlVal, "LSTAPPRVDBY", "Auto")
                    Call FnAssignToDS(dsDetlVal, "LSTAPPRVDDT", strLogDt)
                    Call FnAssignToDS(dsDetlVal, "APPROVE", "Y")
                    Call FnAssignToDS(dsDetlVal, "REJECT", "N")
                    Call FnAssignToDS(dsDetlVal, "SENDTOEDIT", "N")
                Else
                    ' FnAssignToDS skips empty values, so these columns are added but stay DBNull.
                    Call FnAssignToDS(dsDetlVal, "LSTAPPRVDBY", "")
                    Call FnAssignToDS(dsDetlVal, "LSTAPPRVDDT", "")
                    Call FnAssignToDS(dsDetlVal, "APPROVE", "N")
                    Call FnAssignToDS(dsDetlVal, "REJECT", "")
                    Call FnAssignToDS(dsDetlVal, "SENDTOEDIT", "Y")
                End If
                ' The creation date comes from the strLogDt field, which only FnRtnListItem
                ' assigns.
                Call FnAssignToDS(dsDetlVal, "CRTDBY", strUsrID)
                Call FnAssignToDS(dsDetlVal, "CRTDDT", strLogDt)
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                strRetval1 = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsDetlVal, StrErrMsg), AllowOverride)
                StrErrMsg = strRetval1(1)
                ' For GC, a successful update also deletes the draft. A "0" from the deletion adds
                ' P027, and that "0" then decides the rollback below.
                If strOPRTN = "GC" And strRetval1(0) = "-1" Then
                    strRetval1 = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If strRetval1(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"))

                    Else
                        strRetval1(1) = StrErrMsg
                    End If
                End If
            ElseIf strOPRTN = "MC" Then
                ' MC stamps only the modifier columns before the same update call.
                Call FnAssignToDS(dsDetlVal, "LSTMODDT", strLogDt)
                Call FnAssignToDS(dsDetlVal, "LSTMODBY", strUsrID)
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                strRetval1 = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsDetlVal, StrErrMsg), AllowOverride)
                StrErrMsg = strRetval1(1)
            End If

            If strRetval1(0) = "-1" Then
                StrErrMsg = strRetval1(1)
            End If

            'Checking Unauthorize record exist or not
            If strRetval1(0) = "-1" Then
                ' A second approval check decides whether a pending copy is needed. On "-1" the
                ' full dsOM is filed through FnSetUnAuthorize; otherwise the status is forced to
                ' "-1" so that the update commits without a pending copy.
                strRetval1 = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                'if record exist in UnAuthorized table FnSetUnAuthorize will call
                If strRetval1(0) = "-1" Then
                    'It will check the record is Updating or Inserting in UnAuthoized table
                    strRetval1 = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDt, strUsrID)
                    If strRetval1(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))

                    End If
                Else
                    strRetval1(0) = "-1"
                End If
            End If

            ' The final status alone decides between commit and rollback. An operation other than
            ' NC, GC or MC leaves it unset and so takes the rollback branch.
            If strRetval1(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strRetval(0) = "-1"
                strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strRetval(0) = "0"
                strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strRetval

        Catch ex As Exception

            ' strTxnFlg was set to "Y" before the transaction began, so an exception rolls it back
            ' before rethrowing.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw

        End Try

    End Function




#End Region

#Region "ChkDtTbl"
    ''' <summary>
    ''' Turns a fetch result, whose first cell holds stored screen XML, into the new dsOM and a
    ''' response pair. It keeps the caller's HDU_PK_ID and, depending on strOPRTN, refreshes the
    ''' record-status values and the task group.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim dsDraft As New DataSet
            Dim strLclKeyId As String
            Dim strRetval(2) As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The caller's key is read before dsOM is replaced and written into the loaded copy,
            ' so the response still refers to the same pending record. The loaded XML must contain
            ' TBLCONTROLDEF with a row.
            strLclKeyId = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' With no tables or no rows in DS, the returned array is left unset. Callers that
            ' compare element 0 with "-1" then take their failure path.
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    Dim strDetXML As String
                    strDetXML = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strDetXML)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strLclKeyId
                            strRetval(0) = "-1"
                            ' The check uses the strOPRTN field, not the Oprtn parameter. M, U and
                            ' H refresh the record-status values; only M and U recompute the task
                            ' group.
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                Call objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            If strOPRTN = "M" Or strOPRTN = "U" Then
                                dsOM = FnSetTaskGrp(dsOM)
                            End If
                            strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            strRetval(0) = "0"
                            strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strRetval(0) = "0"
                        strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If

            Return strRetval

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "AssignToDS"

    ''' <summary>
    ''' Adds ItmName as a string column to the first table and fills it on every row. An empty
    ''' ItmVal leaves the column DBNull. Adding a name the table already has throws a
    ''' DuplicateNameException, so each name can be added only once per dataset; for example
    ''' "APPROVE" then "APPROVE" fails on the second call.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For intCnt As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then
                    DSet.Tables(0).Rows(intCnt)(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "SetUnAuth"

    ''' <summary>
    ''' Files the pending copy of the screen in the unauthorized store. If a parent menu is set and
    ''' has no record for the key, the parent's record (_ParentXML) is inserted first, and this
    ''' menu's record only after that succeeds. For MC an existing record is updated instead. Any
    ''' insert result other than "-1" is reduced to "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim strRetVal(2) As String
            Dim strChkRes(2) As String

            With objUnAuth
                .FuncInitComp()


                ' Only MC looks for an existing record of this menu first; the other operations
                ' always insert.
                If Oprtn = "MC" Then
                    strChkRes = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If strChkRes(0) = "0" Then
                        If Not _ParentMnuId = "" Then

                            strChkRes = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If strChkRes(0) = "0" Then
                                ' If the parent insert fails, the status becomes "0" and this
                                ' menu's record is not inserted.
                                strChkRes = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                                If strChkRes(0) = "-1" Then
                                    strChkRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                    If Not strChkRes(0) = "-1" Then
                                        strChkRes(0) = "0"
                                    End If
                                Else
                                    strChkRes(0) = "0"
                                End If
                            Else
                                strChkRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If Not strChkRes(0) = "-1" Then
                                    strChkRes(0) = "0"
                                End If
                            End If


                        Else
                            strChkRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If Not strChkRes(0) = "-1" Then
                                strChkRes(0) = "0"
                            End If
                        End If
                    Else
                        ' A record already exists, so it is overwritten with the new XML, ModBy
                        ' and ModDt.
                        strChkRes = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If

                Else
                    ' Without a parent menu only this menu's record is inserted.
                    If Not _ParentMnuId = "" Then

                        strChkRes = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If strChkRes(0) = "0" Then
                            strChkRes = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                            If strChkRes(0) = "-1" Then
                                strChkRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If Not strChkRes(0) = "-1" Then
                                    strChkRes(0) = "0"
                                End If
                            Else
                                strChkRes(0) = "0"
                            End If
                        Else
                            strChkRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If Not strChkRes(0) = "-1" Then
                                strChkRes(0) = "0"
                            End If
                        End If


                    Else
                        strChkRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                        If Not strChkRes(0) = "-1" Then
                            strChkRes(0) = "0"
                        End If
                    End If
                End If

            End With
            Return strChkRes


        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region

#Region "Approve"
    ''' <summary>
    ''' Approves the pending record under four-eye control inside one transaction. On code "1" the
    ''' stored copy becomes dsOM, its extra columns are stamped onto the detail tables, the account
    ''' status is updated and the pending record is deleted. Codes "2" to "5" map to messages. A
    ''' final "-1" commits and anything else rolls back.
    ''' </summary>
    Private Function FnApprove(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strTxnSts As String
            Dim dsAssgnVals, dsTmp, dsVal, dsDetlVal As New DataSet
            Dim strValScr(2) As String
            Dim strRetval(2) As String
            Dim strtmp1(2) As String
            Dim strDispDt As String
            Dim i As Integer

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            With objUnAuth
                strRetval = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)

                If strRetval(0) = "1" Then
                    dsTmp = objTTDepr.FnXMLToDS(strRetval(1))
                    ' The first cell of the approval result holds the stored screen XML; it is
                    ' parsed and becomes the response dataset.
                    dsAssgnVals = objTTDepr.FnXMLToDS(dsTmp.Tables(0).Rows(0)(0))
                    dsOM = dsAssgnVals.Copy
                    dsDetlVal = dsAssgnVals.Copy
                    dsDetlVal.Tables.Remove("TBLCONTROLDEF")

                    ' Column 0 holds that XML, so the loop starts at 1. Each other column is added
                    ' to the detail table with row 0's value; for example, columns [xml, X, Y] add
                    ' X and Y.
                    For i = 1 To dsTmp.Tables(0).Columns.Count - 1
                        Call FnAssignToDS(dsDetlVal, dsTmp.Tables(0).Columns(i).ToString, dsTmp.Tables(0).Rows(0)(i))
                    Next

                    strRetval = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsDetlVal, StrErrMsg), AllowOverride)
                    StrErrMsg = strRetval(1)

                    'Delete UnAuthorized records
                    If strRetval(0) = "-1" Then
                        ' The pending record is deleted only after a successful update. P003 marks
                        ' full success and E002 marks either step failing.
                        strRetval = .FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strRetval(0) = "-1" Then
                            strTxnSts = "P003"
                        Else
                            strTxnSts = "E002"
                        End If
                    Else
                        strTxnSts = "E002"
                    End If

                ElseIf strRetval(0) = "2" Then
                    ' Code "2" gives P014 and is forced to "-1", so that outcome commits. For
                    ' example, a "2" returns status "-1" with message P014.
                    strTxnSts = "P014"
                    strRetval(0) = "-1"
                ElseIf strRetval(0) = "3" Then
                    strTxnSts = "P007"
                ElseIf strRetval(0) = "4" Then
                    strTxnSts = "V040"
                ElseIf strRetval(0) = "5" Then
                    strTxnSts = "P008"
                End If
            End With
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strTxnSts, "PROCESS", objTTDepr.FNReadResource(strTxnSts, strLang, "MSG"))

            If strRetval(0) = "-1" Then
                strValScr(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                strValScr(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            strValScr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strValScr

        Catch ex As Exception

            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw

        End Try

    End Function

#End Region

#Region "Reject"
    ''' <summary>
    ''' Rejects the pending record and, unless the store reports "0", updates the account status
    ''' from the incoming details without TBLCONTROLDEF. "-1" adds P004 and commits; anything else
    ''' adds E002 and rolls back.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strRetVal(2) As String
            Dim dsDetlVal As New DataSet
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsDetlVal = dsOM.Copy()
            dsDetlVal.Tables.Remove("TBLCONTROLDEF")
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            ' A "0" from the unauthorized store skips the status update and leads to the E002
            ' rollback below.
            strRetVal = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)

            If Not strRetVal(0) = "0" Then

                strRetVal = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsDetlVal, StrErrMsg), AllowOverride)
                StrErrMsg = strRetVal(1)
            End If
            If strRetVal(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"))

                objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))

                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRetVal
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

#End Region

#Region "SetTskGrp"

    ''' <summary>
    ''' Chooses the next task name from the account status in INT_tAcctMst and stamps the matching
    ''' date with the business date. The parameter hides the field, but the rows changed belong to
    ''' the dataset passed in, which is returned. The tests run in order: "Open", then "Closed",
    ''' then an empty status with Freezed "Y". An empty status with Freezed "N" gets SelAccDefault.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Try
            If dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctStatus") = "Open" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "SelAccOpen")
                dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctOpenDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ElseIf dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctStatus") = "Closed" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "SelAccClosed")
                dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctCloseDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ElseIf dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctStatus") = "" And dsOM.Tables("INT_tAcctMst").Rows(0).Item("Freezed") = "Y" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "ChkFreeze")
                dsOM.Tables("INT_tAcctMst").Rows(0).Item("FreezedDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            Else
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "SelAccDefault")
            End If

            Return dsOM
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Assign Sub Entity Values"
    ''' <summary>
    ''' Reloads the document receipt and expiry dates for the given branch, product and account into
    ''' the document row of the dsOM field, then returns that dataset. This happens only for
    ''' DocTypeID "76"; other types return dsOM unchanged.
    ''' </summary>
    Private Function FnFetchDate(ByVal StrBrID As String, ByVal StrPrdID As String, ByVal StrAcctID As String) As DataSet
        Try
            Dim FuncRes(2) As String
            Dim strCmnd, strDocTypeID As String
            Dim dsGrDet, dsCrd, ds As New DataSet

            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = (strUsrID + strMnuID + strLogDtTime)
            strConn = objBConfg.GetCnStr
            ' A connection is opened under the rebuilt key, and the catch block closes it when a
            ' later step throws.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strDocTypeID = dsOM.Tables("LON_tDocDetails").Rows(0).Item("DocTypeID")
            If strDocTypeID = "76" Then
                FuncRes = objDAL.FnFetchDate(strUnqID, StrBrID, StrPrdID, StrAcctID)

                If FuncRes(0) = "-1" Then
                    dsGrDet = objTDll.FnXMLToDS(FuncRes(1))
                    ' Only the table count is checked, so the first table must also contain a row.
                    If dsGrDet.Tables.Count > 0 Then
                        dsOM.Tables("LON_tDocDetails").Rows(0).Item("DocRecDt") = dsGrDet.Tables(0).Rows(0).Item("DocRecDt")
                        dsOM.Tables("LON_tDocDetails").Rows(0).Item("ExpDate") = dsGrDet.Tables(0).Rows(0).Item("ExpDate")
                    End If

                End If
            End If

            FuncRes(0) = "0"
            FuncRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return dsOM
        Catch ex As Exception
            objTxn.FuncCloseConnection(strUnqID)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fills the display columns DBrID and DPrdID of the strTName row with the branch name and
    ''' product description. It reads them from the first and second tables of the description
    ''' lookup, and only when that lookup returns "-1".
    ''' </summary>
    Private Function FnAssignDescrFlds()
        Try
            Dim dsRef1 As New DataSet
            Dim strtml1(2) As String
            ' strTName must already name a table in dsOM that has a row, as the fetch and save
            ' entry points set it.
            strtml1 = objDAL.FnGetDescFld(strUnqID, dsOM.Tables(strTName).Rows(0).Item("BrID"), dsOM.Tables(strTName).Rows(0).Item("PrdID"))
            If strtml1(0) = "-1" Then
                dsRef1 = objTTDepr.FnXMLToDS(strtml1(1))
                dsOM.Tables(strTName).Rows(0).Item("DBrID") = dsRef1.Tables(0).Rows(0).Item("BrName")
                dsOM.Tables(strTName).Rows(0).Item("DPrdID") = dsRef1.Tables(1).Rows(0).Item("PrdDesc")


            End If

        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region


End Class
