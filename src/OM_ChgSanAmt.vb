' Serves the Change Sanction Amount screen's back end. Each public entry point takes screen XML
' and usually unpacks the event parameters and screen data into shared fields through
' FnAssgnEvToStr. It then hands back a string array whose first element is a status ("-1" where
' the code treats the step as succeeded, "0" otherwise) and whose second is the screen XML rebuilt
' with messages. FnFetchFrmDB loads data for display by operation tag, running business-rule
' validation and merging stored values, the pending unauthorized entry or history into the
' LON_tInstEnt data. FnSetToDB writes changes inside one transaction per call, either directly or
' through the unauthorized entries handled by objuna, and commits only when the outcome it tracks
' is "-1". Because the fields carry IDs, the connection key and the operation tag between steps,
' FnAssgnEvToStr must run before they are read, and the connection keyed by strUnqID is closed in
' each Finally.
Imports WELNONOFRW
Imports WELNONO.DAL_Loans
Imports WELNONO.BL_Loans
Imports WELNONO.WELNONOGEN

''' <summary>
''' This class handles the operations of the Change Sanction Amount screen
''' </summary>
''' <remarks></remarks>
Public Class OM_ChgSanAmt
    ''' <summary>
    ''' Status/result pairs reused across calls: element 0 carries the status code returned by the
    ''' called layer and element 1 its XML payload or message XML.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrLclRet(2) As String
    ''' <summary>
    ''' Holds the rebuilt record XML produced during approval before it is written back.
    ''' </summary>
    Dim strXML As String
    Dim strScrID As String
    Dim strUsrID As String
    ''' <summary>
    ''' Operation tag read from evOprtnTag; it picks the branch in FnFetchFrmDB (M, U, V, H) and in
    ''' FnSetToDB (MC, A, R).
    ''' </summary>
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim StringXml As String
    ''' <summary>
    ''' Key of the record in the unauthorized store, built as BrID|PrdID|AcctID by FnAssgnEvToStr.
    ''' </summary>
    Dim strScrMVal As String
    Dim strConn As String
    ''' <summary>
    ''' Connection and transaction key passed to every objDATxn call; built from user, screen and
    ''' date-time, so a different user, screen or time stamp gives a different key.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Primary key of the pending entry, read from the HDU_PK_ID column of TBLCONTROLDEF.
    ''' </summary>
    Dim strPkid As String
    Dim strDtTime As String
    ''' <summary>
    ''' Operator branch taken from evBrId, passed to the unauthorized-store and update calls
    ''' alongside the record's own branch Strbrid.
    ''' </summary>
    Dim stropbrid As String
    ''' <summary>
    ''' Display field text passed to FnInsertUnAuth and FnUpdateUnAuth; nothing in this class
    ''' changes it from empty.
    ''' </summary>
    Dim strdispfld As String = ""
    ''' <summary>
    ''' Screen data as XML, captured at the end of FnAssgnEvToStr; the M, V, H and MC paths rebuild
    ''' their working data set from it, and the R path writes it as is.
    ''' </summary>
    Dim strscreenxml As String
    ''' <summary>
    ''' Entity variable collections filled by the framework parser; FuncSetXMLString serializes them
    ''' back into every response, and FnChngEntColValues updates the record status entries in them.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Message XML seed. FuncAppendMessage adds entries to it and responses embed it. strErrMsg
    ''' names this same field because VB identifiers are case-insensitive, so messages build up
    ''' across calls on one instance unless the field is reassigned.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Full parsed screen data set from FnAssgnEvToStr, including TBLCONTROLDEF; the U path
    ''' replaces it with the outer data set of the unauthorized entry.
    ''' </summary>
    Dim dsobj As New DataSet
    ''' <summary>
    ''' Working data set for FnSetToDB; FnFetchFrmDB declares its own local ds, which hides this
    ''' field there.
    ''' </summary>
    Dim ds As New DataSet
    Dim strLang As String
    ''' <summary>
    ''' Branch, product and account IDs of the record, read from the first table of the screen data
    ''' and used as the lookup key for FnGetData, FnGetDesc and FnFetchRecStat.
    ''' </summary>
    Dim Strbrid As String
    Dim strprdid As String
    Dim stracctid As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Dim objTheDll As New FRW.TTDeveloper.StrManip
    Dim objDraft As New FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objdal As New DAL_ChgSanAmt
    Dim objBSGen As New WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New FRW.CBS_Config.CBS_Config
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objbl As New BL_ChgSanAmt
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objbr As New BRValidation.ClsBRValidation

    ''' <summary>
    ''' Schema XML handed to the framework parser so incoming XML is shaped into the expected
    ''' tables; copied onto objbl before each validation.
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
    ''' Caption data copied onto objbl and passed to every FnupdInstEnt call.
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
    ''' <summary>
    ''' This Function will return a string array containing the required values 
    ''' To the UI layer. Before returning the array, the data is checked against the business rules
    ''' </summary>
    ''' <param name="XMLStr">string</param>
    ''' <param name="blnAllowOverride">boolean variable, not used</param>
    ''' <returns>string array</returns>
    ''' <remarks></remarks>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal blnAllowOverride As Boolean) As String()
        Try
            Dim arrString(2) As String
            Dim dsParams As New DataSet
            Dim dsXML As New DataSet
            Dim ds As New DataSet
            ' Parses XMLStr into the local dsXML and dsParams; the values used later come from
            ' FnAssgnEvToStr instead.
            objXMLMsg.FuncGetXMLString(XMLStr, dsXML, dsParams, StrErrMsg)
            ' Fills the shared fields that every branch below reads, including the operation tag
            ' and IDs; it must run before the connection is opened because strUnqID and strConn
            ' come from it.
            Call FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            ' Opens the connection registered under strUnqID; the Finally closes it whichever
            ' branch returns or throws.
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN
                Case "M"
                    ' Rebuilds a fresh data set from the screen XML, so validation and the copies
                    ' below change a working set rather than dsobj.
                    ds = objTheDll.FnXMLToDS(strscreenxml)
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    ' In this function, validation runs in mode "M" for the M, V and H paths
                    ' alike; "-1" lets the fetch go on, and anything else returns "0" with the
                    ' validation message.
                    arrString = objbr.FnBrValidation(strMnuID, objTheDll.FnDSToXML(ds), "M", strUnqID, strLang, False)
                    If arrString(0) = "-1" Then
                        ' Adds the branch, product and account names before the stored values are
                        ' merged.
                        FnAssignDescrFlds(ds)
                        ' Reads the stored record by branch, account and product; when this lookup
                        ' does not return "-1", the screen values stay as sent and the lookup's
                        ' status is returned as element 0.
                        arrString = objdal.FnGetData(strUnqID, Strbrid, stracctid, strprdid)
                        If arrString(0) = "-1" Then
                            Dim dsColl As New DataSet
                            dsColl = objTheDll.FnXMLToDS(arrString(1))
                            ' Copies stored dates, amounts, document and request IDs and remarks
                            ' over the first LON_tInstEnt row; both data sets need that table with
                            ' at least one row, otherwise the indexer throws.
                            ds.Tables("LON_tInstEnt").Rows(0)("OpeningDt") = dsColl.Tables("LON_tInstEnt").Rows(0)("OpeningDt")
                            ds.Tables("LON_tInstEnt").Rows(0)("ExpiryDt") = dsColl.Tables("LON_tInstEnt").Rows(0)("ExpiryDt")
                            ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt") = dsColl.Tables("LON_tInstEnt").Rows(0)("SanctionAmt")
                            ds.Tables("LON_tInstEnt").Rows(0)("LstApprvdDt") = dsColl.Tables("LON_tInstEnt").Rows(0)("LstApprvdDt")
                            ds.Tables("LON_tInstEnt").Rows(0)("TXTmatamt") = dsColl.Tables("LON_tInstEnt").Rows(0)("TXTmatamt")
                            ds.Tables("LON_tInstEnt").Rows(0)("TXTCLSAMT") = dsColl.Tables("LON_tInstEnt").Rows(0)("TXTCLSAMT")
                            ds.Tables("LON_tInstEnt").Rows(0)("TXTINTAMT") = dsColl.Tables("LON_tInstEnt").Rows(0)("TXTINTAMT")
                            ds.Tables("LON_tInstEnt").Rows(0)("TXTTDSAMT") = dsColl.Tables("LON_tInstEnt").Rows(0)("TXTTDSAMT")
                            ds.Tables("LON_tInstEnt").Rows(0)("LBLDOCID") = dsColl.Tables("LON_tInstEnt").Rows(0)("LBLDOCID")
                            ds.Tables("LON_tInstEnt").Rows(0)("LBLREQID") = dsColl.Tables("LON_tInstEnt").Rows(0)("LBLREQID")
                            ds.Tables("LON_tInstEnt").Rows(0)("Remarks") = dsColl.Tables("LON_tInstEnt").Rows(0)("Remarks")
                        End If
                        ' The response carries the merged row plus the entity values, with
                        ' whatever message StrErrMsg holds at this point.
                        arrString(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        Return arrString
                    Else
                        arrString(0) = "0"
                        ' On failed validation, element 1 carries the validator's message, which
                        ' becomes the message embedded in the returned screen XML.
                        strErrMsg = arrString(1)
                        arrString(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        Return arrString
                    End If
                Case "U"
                    ' The U path reads the pending entry key from the control table parsed
                    ' earlier.
                    strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim StrFetUna(2) As String

                    ' StrFetUna(1) is XML whose first table's first cell holds a second, nested
                    ' XML document with the pending screen data, hence the two conversions below.
                    StrFetUna = objuna.FnGETUnAuth(strUnqID, strPkid)
                    dsobj = objTheDll.FnXMLToDS(StrFetUna(1))
                    ds = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0))
                    ' The last argument is "N" here and "Y" in the V and H paths.
                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "N")
                    ' The pending record's IDs replace those taken from the screen, so the status
                    ' lookup targets the record awaiting authorization.
                    Strbrid = ds.Tables(0).Rows(0)("BrID")
                    stracctid = ds.Tables(0).Rows(0)("AcctID")
                    strprdid = ds.Tables(0).Rows(0)("PrdID")
                    ' The record's modified status, last user and last modification time are
                    ' copied into the entity variables; if the lookup fails, they keep what
                    ' FnReturnRecStatusEnt left.
                    StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                    If StrLclRet(0) = "-1" Then
                        Dim dStatus As New DataSet
                        dStatus = objTheDll.FnXMLToDS(StrLclRet(1))
                        Call objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dStatus.Tables(0).Rows(0)("SendToEdit"))
                        Call objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dStatus.Tables(0).Rows(0)("LstModBy"))
                        Call objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dStatus.Tables(0).Rows(0)("LstModDt"))
                    End If
                    ' The U path reports "-1" even when the status lookup did not succeed.
                    arrString(0) = "-1"
                    arrString(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    Return arrString

                ' The V path runs the same validation and merge as M but copies only the two
                ' dates, the sanction amount and the last-approved date, then loads the record
                ' status.
                Case "V"
                    ds = objTheDll.FnXMLToDS(strscreenxml)
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    'Call the Business Rule validation and take the result in StrLclRet
                    StrLclRet = objbr.FnBrValidation(strMnuID, objTheDll.FnDSToXML(ds), "M", strUnqID, strLang, False)
                    If StrLclRet(0) = "-1" Then
                        FnAssignDescrFlds(ds)
                        Dim strCollERes(2) As String
                        strCollERes = objdal.FnGetData(strUnqID, Strbrid, stracctid, strprdid)
                        If strCollERes(0) = "-1" Then
                            Dim dsColl As New DataSet
                            dsColl = objTheDll.FnXMLToDS(strCollERes(1))
                            ds.Tables("LON_tInstEnt").Rows(0)("OpeningDt") = dsColl.Tables("LON_tInstEnt").Rows(0)("OpeningDt")
                            ds.Tables("LON_tInstEnt").Rows(0)("ExpiryDt") = dsColl.Tables("LON_tInstEnt").Rows(0)("ExpiryDt")
                            ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt") = dsColl.Tables("LON_tInstEnt").Rows(0)("SanctionAmt")
                            ds.Tables("LON_tInstEnt").Rows(0)("LstApprvdDt") = dsColl.Tables("LON_tInstEnt").Rows(0)("LstApprvdDt")

                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y")

                            StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                            If StrLclRet(0) = "-1" Then
                                Dim dStatus As New DataSet
                                dStatus = objTheDll.FnXMLToDS(StrLclRet(1))
                                Call objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dStatus.Tables(0).Rows(0)("SendToEdit"))
                                Call objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dStatus.Tables(0).Rows(0)("LstModBy"))
                                Call objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dStatus.Tables(0).Rows(0)("LstModDt"))
                            End If
                            arrString(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            ' The integer -1 is stored as the string "-1" by implicit conversion.
                            arrString(0) = -1
                            Return arrString
                        Else
                            ' When the stored record cannot be read, the P019 resource message is
                            ' appended and "0" is returned with the screen data.
                            arrString(0) = "0"
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", strLang, "MSG"))
                            arrString(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            Return arrString
                        End If
                    Else
                        ' On validation failure, the validator's array is reused as the response,
                        ' with its message moved into the screen XML.
                        strErrMsg = StrLclRet(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        Return StrLclRet
                    End If
                ' After validation, the H path returns history rows fetched by HDU_PK_ID instead
                ' of the screen data.
                Case "H"
                    ds = objTheDll.FnXMLToDS(strscreenxml)
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbr.FnBrValidation(strMnuID, objTheDll.FnDSToXML(ds), "M", strUnqID, strLang, False)
                    If StrLclRet(0) = "-1" Then
                        strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                        Dim StrFetHist(2) As String
                        StrFetHist = objdal.FnGetHist(strUnqID, strPkid)
                        If StrFetHist(0) = "-1" Then
                            Dim dsHist As New DataSet
                            Dim HtDt As New DataTable
                            dsHist = objTheDll.FnXMLToDS(StrFetHist(1))
                            ' A copy is added because a DataTable can belong to only one DataSet;
                            ' adding dsobj's own table would throw.
                            HtDt = dsobj.Tables("TBLCONTROLDEF").Copy
                            dsHist.Tables.Add(HtDt)
                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y")
                            Dim dStatus As New DataSet
                            StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                            If StrLclRet(0) = "-1" Then
                                dStatus = objTheDll.FnXMLToDS(StrLclRet(1))
                                Call objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dStatus.Tables(0).Rows(0)("SendToEdit"))
                                Call objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dStatus.Tables(0).Rows(0)("LstModBy"))
                                Call objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dStatus.Tables(0).Rows(0)("LstModDt"))
                            End If
                            ' The response is built from the history set with the control table
                            ' attached, not from ds.
                            arrString(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsHist, strErrMsg)
                            arrString(0) = -1
                            Return arrString
                        Else
                            arrString(0) = "0"
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", strLang, "MSG"))
                            arrString(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            Return arrString
                        End If
                    Else
                        strErrMsg = StrLclRet(1)
                        StrLclRet(0) = "0"
                        ' This failure response is built from dsobj rather than from the working
                        ' set ds.
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, strErrMsg)
                        Return StrLclRet
                    End If
            End Select
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Performs the modification, authorization and rejection 
    ''' operations through the data access layer
    ''' </summary>
    ''' <param name="XMLStr">string</param>
    ''' <param name="AllowOverride">Repesents the warning message override</param>
    ''' <returns>String array</returns>
    ''' <remarks></remarks>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        ' Set once a transaction begins and cleared after each explicit commit or rollback, so the
        ' Finally rolls back only a transaction left open by an exception.
        Dim blnBgnTran As Boolean
        Try
            ' Fills the shared fields before the connection is opened, which needs strUnqID and
            ' strConn.
            Call FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Dim dsparams As New DataSet
            Dim dsXML As New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, dsXML, dsparams, StrErrMsg)
            ' History flag returned for this screen and menu; compared with "Y" below.
            Dim strHistStatus As String = objdal.FnIsHistoryReq(strUnqID, strScrID, strMnuID)
            Dim StrFetAuth(2) As String
            ' Approval setting for the menu: any status other than "0" sends MC through the
            ' unauthorized store, and "-1" also turns a history flag of "Y" into "N".
            StrFetAuth = objuna.FnChkApprv(strUnqID, strMnuID)
            If StrFetAuth(0) = "-1" And strHistStatus = "Y" Then
                strHistStatus = "N"
            End If
            Select Case strOPRTN
                Case "MC"
                    ' "Y" is the record status passed on direct and first-time updates; approval
                    ' passes "N" and rejection passes "R".
                    Dim strRecStatus As String = "Y"
                    Dim strOpResult As String = "-1"
                    Dim strUpdXML As String
                    ' The transaction begins before validation, so any later exception is rolled
                    ' back in the Finally.
                    objDATxn.FuncBeginTransaction(strUnqID)
                    blnBgnTran = True
                    ds = objTheDll.FnXMLToDS(strscreenxml)
                    strUpdXML = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Validation in mode "M"; failure skips every write and returns "0" with its
                    ' message.
                    StrRet = objbr.FnBrValidation(strMnuID, objTheDll.FnDSToXML(ds), "M", strUnqID, strLang, False)
                    If StrRet(0) = "-1" Then
                        strConn = objsys.GetCnStr
                        ' The update XML is the validated data set, replacing the message-wrapped
                        ' XML built above.
                        strUpdXML = objTheDll.FnDSToXML(ds)
                        If StrFetAuth(0) = "0" Then
                            ' AllowOverride arrives as a string and is converted; text VB cannot
                            ' read as a Boolean, such as "yes", throws InvalidCastException, and
                            ' the Finally then rolls back.
                            StrRet = objdal.FnupdInstEnt(strMnuID, strUnqID, strUpdXML, strDtTime, strUsrID, strRecStatus, strHistStatus, strOPRTN, strLang, CType(AllowOverride, Boolean), _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)
                            If StrRet(0) <> "-1" Then
                                strOpResult = "0"
                            End If
                        Else
                            Dim strfetchunaut(1) As String
                            ' A "0" from this lookup leads to a record update plus a new
                            ' unauthorized entry; any other status leads to re-validation with the
                            ' real operation tag and an update of the existing entry.
                            strfetchunaut = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                            If strfetchunaut(0) = "0" Then
                                ' The record itself is updated before the pending entry is
                                ' inserted, both within the same transaction.
                                StrRet = objdal.FnupdInstEnt(strMnuID, strUnqID, strUpdXML, strDtTime, strUsrID, strRecStatus, strHistStatus, strOPRTN, strLang, CType(AllowOverride, Boolean), _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)
                                If StrRet(0) <> "-1" Then
                                    strOpResult = "0"
                                End If
                                If StrRet(0) = "-1" Then
                                    StrRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strUpdXML)
                                    If StrRet(0) <> "-1" Then
                                        strOpResult = "0"
                                    End If
                                End If

                            Else
                                ' This second validation uses the MC tag and the override flag,
                                ' unlike the mode "M" check above.
                                StrRet = objbr.FnBrValidation(strMnuID, strUpdXML, strOPRTN, strUnqID, strLang, CType(AllowOverride, Boolean), _ScrXmlCaption, strDtTime, strUsrID, strMnuID, stropbrid)
                                If StrRet(0) = -1 Then
                                    StrRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUpdXML, strUsrID, strDtTime)
                                    If StrRet(0) <> "-1" Then
                                        strOpResult = "0"
                                    End If
                                Else
                                    strErrMsg = StrRet(1)
                                    strOpResult = "0"
                                End If
                            End If

                        End If
                        ' strOpResult starts at "-1" and is set to "0" by any failing step, so one
                        ' failure rolls back everything written in this call.
                        If strOpResult = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            blnBgnTran = False
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strLang, "MSG"))
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            blnBgnTran = False
                            ' On rollback, the message is taken from the last call's result.
                            strErrMsg = StrRet(1)
                        End If
                    Else
                        StrRet(0) = "0"
                        strOpResult = "0"
                        strErrMsg = StrRet(1)
                    End If
                    ' The response echoes dsparams, the parameter set, with the message; element 0
                    ' becomes the tracked outcome.
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsparams, strErrMsg)
                    StrRet(0) = strOpResult
                    Return StrRet
                ' The A path approves the pending entry, rebuilds the record from it, writes it
                ' with status "N", then deletes the entry.
                Case "A"
                    Dim strRStatus As String
                    Dim dsauth As New DataSet
                    Dim dsauthto As New DataSet
                    Dim strcpyds As New DataSet
                    Dim stopresult As String = "N"
                    objDATxn.FuncBeginTransaction(strUnqID)
                    blnBgnTran = True
                    Dim StrFetAuthApp(2) As String
                    ' FnApprove signals success with "1", not "-1"; codes 2 to 5 map to the
                    ' resource message keys below.
                    StrFetAuthApp = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If StrFetAuthApp(0) = "1" Then
                        dsauth = objTheDll.FnXMLToDS(StrFetAuthApp(1))
                        ' The first cell of the approval result holds the nested pending screen
                        ' XML.
                        dsauthto = objTheDll.FnXMLToDS(dsauth.Tables(0).Rows(0)(0))
                        strcpyds = dsauthto.Copy
                        ' Columns from index 1 onward are written into every row of the rebuilt
                        ' set, skipping column 0, which held the nested XML; a result with columns
                        ' (xml, A, B) adds or overwrites A and B.
                        For i As Integer = 1 To dsauth.Tables(0).Columns.Count - 1
                            Call FnAssignToDS(strcpyds, dsauth.Tables(0).Columns(i).ToString, dsauth.Tables(0).Rows(0)(i))
                        Next
                        strXML = objTheDll.FnDSToXML(strcpyds)
                        StrLclRet = objdal.FnupdInstEnt(strMnuID, strUnqID, strXML, strDtTime, strUsrID, stopresult, strHistStatus, strOPRTN, strLang, CType(AllowOverride, Boolean), _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)
                        If StrLclRet(0) = "-1" Then
                            ' The pending entry is deleted only after the record update returned
                            ' "-1".
                            StrLclRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                        End If
                        If StrLclRet(0) = "-1" Then
                            strRStatus = "P003"
                        End If
                    Else
                        ' On a result other than "1", status "0" with an empty message is set so
                        ' the rollback branch runs.
                        StrLclRet = New String(2) {"0", "", ""}
                        If StrFetAuthApp(0) = "2" Then
                            strRStatus = "P014"
                        ElseIf StrFetAuthApp(0) = "3" Then
                            strRStatus = "P007"
                        ElseIf StrFetAuthApp(0) = "4" Then
                            strRStatus = "V040"
                        ElseIf StrFetAuthApp(0) = "5" Then
                            strRStatus = "P008"
                        End If
                    End If
                    ' The failure codes are appended here; on success, the commit branch appends
                    ' strRStatus instead.
                    If strRStatus = "P014" Or strRStatus = "P007" Or strRStatus = "V040" Or strRStatus = "P008" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, strRStatus, "PROCESS", objTheDll.FNReadResource(strRStatus, strLang, "MSG"))
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        blnBgnTran = False
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, strRStatus, "PROCESS", objTheDll.FNReadResource(strRStatus, strLang, "MSG"))
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        blnBgnTran = False
                        ' Keeps the accumulated message when the failing call returned an empty
                        ' one.
                        If StrLclRet(1) <> "" Then
                            strErrMsg = StrLclRet(1)
                        End If
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsparams, strErrMsg)
                    Return StrLclRet

                ' The R path rejects the pending entry, then writes the screen XML with status
                ' "R"; the update runs only when the rejection returned "-1".
                Case "R"
                    Dim strRStatus As String = "R"
                    objDATxn.FuncBeginTransaction(strUnqID)
                    blnBgnTran = True
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnupdInstEnt(strMnuID, strUnqID, strscreenxml, strDtTime, strUsrID, strRStatus, strHistStatus, strOPRTN, strLang, CType(AllowOverride, Boolean), _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)
                    End If
                    If StrLclRet(0) = "-1" Then
                        ' P004 is appended on success and E001 on failure; element 1 is
                        ' overwritten again at the end with the parameter-based XML.
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"))
                        StrLclRet(1) = strErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    Else
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "E001", "ERROR", objTheDll.FNReadResource("E001", strLang, "MSG"))
                        StrLclRet(1) = strErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        blnBgnTran = False
                        StrLclRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        blnBgnTran = False
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsparams, strErrMsg)
                    Return StrLclRet
            End Select
        Catch ex As Exception
            Throw
        Finally
            ' Also reached after every return; only an exception between the begin and the commit
            ' or rollback leaves blnBgnTran true.
            If blnBgnTran Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Returns the screen data back to the UI unchanged
    ''' </summary>
    ''' <param name="xmlstr">string</param>
    ''' <param name="ctrlname">string</param>
    ''' <param name="Eventname">string</param>
    ''' <param name="AllowOverride">boolean</param>
    ''' <returns>Object</returns>
    ''' <remarks></remarks>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal AllowOverride As Boolean) As Object
        Try
            Dim dsForXML As New DataSet
            Dim arr(2) As String
            ' Parses with the schema straight into ColnEntVar and a fresh set, then serializes the
            ' same data back with status "-1".
            Call objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsForXML, StrErrMsg, _ScrXmlSchema)
            arr(0) = "-1"
            arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsForXML, StrErrMsg)
            Return arr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Delete is not supported on this screen; the screen data is returned unchanged
    ''' </summary>
    ''' <param name="XMLStr">string</param>
    ''' <param name="AllowOverride">boolean</param>
    ''' <returns>String array</returns>
    ''' <remarks></remarks>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim dsForXML As New DataSet
            Dim arr(2) As String
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsForXML, StrErrMsg, _ScrXmlSchema)
            ' "-1" is reported although nothing is written.
            arr(0) = "-1"
            arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsForXML, StrErrMsg)
            Return arr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fills DBrID, DPrdID and DAcctID on the first LON_tInstEnt row with the branch name, product
    ''' description and account name looked up by the shared IDs; it does nothing when the lookup
    ''' fails.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try
            Dim dsDesc As New DataSet
            Dim strRet(2) As String


            strRet = objdal.FnGetDesc(strUnqID, Strbrid, strprdid, stracctid)
            If strRet(0) = "-1" Then
                dsDesc = objTheDll.FnXMLToDS(strRet(1))
                ' Only DBrID is checked, and all three columns are added together when it is
                ' absent.
                If Not ds.Tables("LON_tInstEnt").Columns.Contains("DBrID") Then
                    ds.Tables("LON_tInstEnt").Columns.Add("DBrID")
                    ds.Tables("LON_tInstEnt").Columns.Add("DPrdID")
                    ds.Tables("LON_tInstEnt").Columns.Add("DAcctID")
                End If
                ds.Tables("LON_tInstEnt").Rows(0)("DBrID") = dsDesc.Tables(0).Rows(0)("BrName")
                ds.Tables("LON_tInstEnt").Rows(0)("DPrdID") = dsDesc.Tables(0).Rows(0)("Prddesc")
                ds.Tables("LON_tInstEnt").Rows(0)("DAcctID") = dsDesc.Tables(0).Rows(0)("AccountName")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prepares a new screen: parses with the schema and stamps the operator branch from evBrId
    ''' into TBLCONTROL.OprBrID and into the record's BrID; both tables need a first row.
    ''' FnAssgnEvToStr is not called, so the shared fields are left as they were.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, ByVal blnAllowOverride As Boolean) As String()


        Try
            Dim DSet As New DataSet
            Dim arr(2) As String
            DSet.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, DSet, StrErrMsg, _ScrXmlSchema)
            DSet.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            DSet.Tables("LON_tInstEnt").Rows(0)("BrID") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            arr(0) = "-1"
            arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSet, strErrMsg)
            Return arr
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns list items for strPurpose as XML; it builds its own key from evScrId, evUsrId and
    ''' evDateTime without removing spaces, unlike FnAssgnEvToStr, and opens no connection here.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Dim dsForXML As New DataSet
        Dim dsparam As New DataSet
        Dim strColn As New Collection
        Dim strEntItm As New Collection
        Try
            objXMLMsg.FuncGetXMLString(strxml, dsparam, dsForXML, StrErrMsg)
            strScrID = dsparam.Tables(0).Rows(0)("evScrId")
            strUsrID = dsparam.Tables(0).Rows(0)("evUsrId")
            strDtTime = dsparam.Tables(0).Rows(0)("evDateTime")
            strUnqID = String.Concat(strUsrID, strScrID, strDtTime)
            dsForXML = objsys.FnRtnListItem(strUnqID, strPurpose, strColn, strEntItm)
            Return objTheDll.FnDSToXML(dsForXML)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The first parse fills Coln and DS using the schema; the second fills DSet, whose first table
    ''' holds the event parameters. Every field below is then read from the first row of these
    ''' tables, so a missing column or row throws and the caller's Try rethrows.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)

        Dim DSet As DataSet
        Try
            DS = New DataSet
            DSet = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXML, DSet, DS, StrErrMsg)


            strScrID = DSet.Tables(0).Rows(0)("evScrId")
            strUsrID = DSet.Tables(0).Rows(0)("evUsrId")
            strOPRTN = DSet.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = DSet.Tables(0).Rows(0)("evMnuId")
            strLang = DSet.Tables(0).Rows(0)("evUsrBrwLang")
            ' Falls back to the branch default language when the browser language is empty.
            If strLang = "" Then strLang = DSet.Tables(0).Rows(0)("evBrDefLangId")
            strDtTime = DSet.Tables(0).Rows(0)("evDateTime")
            strUnqID = String.Concat(strUsrID, strScrID, strDtTime)
            ' For example, user "U1", screen "S2" and time "10 30 00" concatenate to "U1S210 30
            ' 00", and removing the spaces gives "U1S2103000".
            strUnqID = Replace(strUnqID, " ", "")
            strConn = objBConfg.GetCnStr()
            Strbrid = DS.Tables(0).Rows(0)("BrID")
            stracctid = DS.Tables(0).Rows(0)("AcctID")
            strprdid = DS.Tables(0).Rows(0)("PrdID")
            stropbrid = DSet.Tables(0).Rows(0)("evBrId")
            ' For example, BrID "01", PrdID "LN" and AcctID "1001" give "01|LN|1001".
            strScrMVal = Strbrid & "|" & strprdid & "|" & stracctid
            strPkid = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Snapshot of the parsed screen data as XML, reread by the later branches.
            strscreenxml = objTheDll.FnDSToXML(DS)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Ensures a string column named ItmName exists in the first table, then writes ItmVal into
    ''' every row of that table; with no rows, only the column is added.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim blnItmFound As Boolean = False
        Dim dc As New DataColumn
        Try
            For Count As Integer = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(Count).ColumnName = ItmName Then
                    blnItmFound = True
                    Exit For
                End If
            Next
            If blnItmFound = False Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            For Count As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                ' An empty name skips the write.
                If ItmName <> "" Then
                    DSet.Tables(0).Rows(Count)(ItmName) = CType(ItmVal, String).ToString()
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
