' Processes a multi-item approval screen whose state travels as an XML message with a header of
' "ev" fields and detail tables. FnAssgnEvToStr parses that message into shared fields (connection
' key, mode, language, table names), which FnFetchFrmDB, FnDeleteFrmDB and FnCallFrmUIEvent rely
' on before opening a connection keyed by strunqid. FnFetchFrmDB validates and loads cheque-print
' rows for modes "N" and "M", FnSetToDB runs business-rule validation and then saves an approval,
' and FnDeleteFrmDB deletes inside a transaction. Each public method rebuilds the screen XML with
' the accumulated messages and returns it in element 1 of a status array.
#Region " Imports... "
Imports System.Data.SqlClient
Imports ProcsCommon
Imports TTClassParamLst
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW
Imports TTXMLMessage
Imports TTConfigConstant.FRW.TTConstant
Imports TTClassForm.TTForms
Imports TCLogging
Imports DAL_WELNONO
Imports DAL_Loans
Imports BL_Loans
Imports System.XML
Imports System.Xml.XPath
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.CBS_Config
Imports BRValidation
Imports WELNONOFRW.FRW.TTSeqCreator
#End Region
Public Class OM_Mult_DEP_Approval
#Region "Defined Variables...."
    ''' <summary>
    ''' Message accumulator passed to every FuncAppendMessage call; as a field it is not reset
    ''' between calls on the same instance, so messages from one call remain in the next.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' strunqid is the key under which objDATxn holds the connection and transaction; strconn and
    ''' strscreenxml are also filled by FnAssgnEvToStr.
    ''' </summary>
    Private strscreenxml, strconn, strunqid, StrRet(2) As String, strdraft As String
    Private strstatus As String, StrLclRet(2), StrLclBR(2), strmode, strCrtdBy, strDtTime, strScrChangXML As String
    Private strScrMVal, strScrID, strUsrID, strKyFlds, strPKID, strTblName As String
    Dim strid As String
    Dim strMsgID, strlinkid, stropbrid As String
    Dim strdispfld As String = ""

    Dim strtxnflag, strMnuID, strxml, strxml2, strScrMnVal, strlogtime As String
    ''' <summary>
    ''' colnEntVar holds the header entries parsed from the request, and dsobj holds the request's
    ''' tables as parsed by FnAssgnEvToStr; both are reused when the reply XML is built.
    ''' </summary>
    Dim colnEntVar() As Collection, dsnew, dsobj, dsapp, dsby, dsdraft As New DataSet, ds As New DataSet
    Dim dsHis, dssel, dsun As New DataSet, dt As New DataTable
    ''' <summary>
    ''' Set to True while FnDeleteFrmDB has an open transaction; its Finally block rolls back
    ''' whenever this is still True.
    ''' </summary>
    Private TxnFlag As Boolean
    Private StrMsgParam As String
    Private strerrmsg1 As String
    Private strBrID As String
    Private strPrdID As String
    Private strAcctID As String
    Private strmsgparam1 As String
    Private strmsgparam2 As String
    Private strerrmsgBR As String
    ''' <summary>
    ''' Language used for resource messages until a request header overwrites it with evUsrBrwLang.
    ''' </summary>
    Private strLang As String = "en-US" '@001
    Private strtxnflg As String = "N"
    Private StrRptCode As String
    Private StrOption As String
    Private StrCtdBy As String
    Private StrCtdDt As String
    Private Operation As String
    Private UniqueId As String
    Private ConStr As String
    Dim objdal As New DAL_Loans.DAL_Mult_DEP_Approval
    Dim objxmlmsg As New TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objtheysdll As New StrManip
    Dim objdraft As New DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objthedll As New StrManip
    Private objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objbl As New BL_Loans.BL_Mult_DEP_Approval
    Dim objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
    Private objbr As New BRValidation.ClsBRValidation
    Private objReports As New DAL_Reports.DAL_Report
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Header collection and detail tables used only by FnSetToDB, which parses into them itself
    ''' rather than through FnAssgnEvToStr.
    ''' </summary>
    Private HeaderCol() As Collection
    Private DetailDs As New DataSet
#End Region

    ''' <summary>
    ''' Returns an array whose element 0 is "-1" for success or "1" for a validation failure and
    ''' whose element 1 is the screen XML with messages. Modes "N" and "M" follow identical steps,
    ''' and any other mode returns the array with its elements unset. The connection opened here is
    ''' closed in Finally on every path, including exceptions.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim strRetarr(2) As String
            Dim Chqseqno As String
            Dim strbrid, strfrmdt, strtodt, strtxntyp, strchqprnt, strprdid, stracctid, strcbobank, stvalidat, tcbobank As String
            ' Must run first: it sets strunqid, strconn, strmode and strscreenxml, which the rest
            ' of this method uses.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "N"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Record-level validation through the business layer; it needs the schema and
                    ' caption set just above.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    strRetarr = StrLclRet
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    ' Filter values come from row 0 of SAM_tClaim, so a screen without that table
                    ' or row throws here.
                    If StrLclRet(0) = "-1" Then
                        strbrid = ds.Tables("SAM_tClaim").Rows(0)("Brid").ToString()
                        strfrmdt = ds.Tables("SAM_tClaim").Rows(0)("Fromdate").ToString()
                        strtodt = ds.Tables("SAM_tClaim").Rows(0)("Todate").ToString()
                        strtxntyp = ds.Tables("SAM_tClaim").Rows(0)("Txntype").ToString()
                        strchqprnt = ds.Tables("SAM_tClaim").Rows(0)("TotNoPrint").ToString()
                        strprdid = ds.Tables("SAM_tClaim").Rows(0)("PRDID").ToString()
                        stracctid = ds.Tables("SAM_tClaim").Rows(0)("AcctID").ToString()
                        tcbobank = ds.Tables("SAM_tClaim").Rows(0)("CBObank").ToString()
                        stvalidat = ds.Tables("SAM_tClaim").Rows(0)("Validate").ToString()
                        ' Only when the screen asks for validation ("Y") is FnValidChqprint
                        ' called; any other value counts as passed ("0") and goes straight to
                        ' fetching.
                        If (stvalidat = "Y") Then
                            strRetarr = objdal.FnValidChqprint(strunqid, strbrid, strfrmdt, strtodt, strtxntyp, strchqprnt, strprdid, stracctid, strmode)
                        Else
                            strRetarr(0) = "0"
                        End If
                        ' A "1" from FnValidChqprint means its element 1 holds the failure text,
                        ' which is added as message V017 and returned with the current screen
                        ' data.
                        If strRetarr(0) = "1" Then
                            strRetarr(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", strRetarr(1), "")
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            strRetarr(1) = XMLStr
                        Else
                            strRetarr = objdal.FnFetchChqprint(strunqid, strbrid, strfrmdt, strtodt, strtxntyp, strchqprnt, strprdid, stracctid, tcbobank, strmode)
                            strRetarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                            strRetarr(0) = "-1"
                            ' Validate is reset to "N" in both tables before the XML is rebuilt,
                            ' so the returned screen carries "N".
                            ds.Tables("SAM_tClaim").Rows(0)("Validate") = "N"
                            ds.Tables("TBLCONTROL").Rows(0)("Validate") = "N"
                            strRetarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            ' An empty serialized result in element 2 means no rows matched; the
                            ' V017 resource message is added and status "1" returned, built from
                            ' dsobj instead of ds.
                            If strRetarr(2) = "<NewDataSet />" Then
                                strerrmsg1 = objthedll.FNReadResource("V017", strLang, "MSG")
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", strerrmsg1, "")
                                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                strRetarr(0) = "1"
                                strRetarr(1) = XMLStr
                            End If
                        End If 'strRetarr(0) = "1"
                    Else
                        ' Record validation failed, so the localized V017 resource text is used in
                        ' place of the business layer's own message.
                        strerrmsg1 = objthedll.FNReadResource("V017", strLang, "MSG")
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", strerrmsg1, "")
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        strRetarr(0) = "1"
                        strRetarr(1) = XMLStr
                    End If
                ' Same sequence as mode "N"; the mode value is passed through to the data layer
                ' calls.
                Case "M"

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    strRetarr = StrLclRet
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    If StrLclRet(0) = "-1" Then
                        strbrid = ds.Tables("SAM_tClaim").Rows(0)("Brid").ToString()
                        strfrmdt = ds.Tables("SAM_tClaim").Rows(0)("Fromdate").ToString()
                        strtodt = ds.Tables("SAM_tClaim").Rows(0)("Todate").ToString()
                        strtxntyp = ds.Tables("SAM_tClaim").Rows(0)("Txntype").ToString()
                        strchqprnt = ds.Tables("SAM_tClaim").Rows(0)("TotNoPrint").ToString()
                        strprdid = ds.Tables("SAM_tClaim").Rows(0)("PRDID").ToString()
                        stracctid = ds.Tables("SAM_tClaim").Rows(0)("AcctID").ToString()
                        tcbobank = ds.Tables("SAM_tClaim").Rows(0)("CBObank").ToString()
                        stvalidat = ds.Tables("SAM_tClaim").Rows(0)("Validate").ToString()
                        If (stvalidat = "Y") Then
                            strRetarr = objdal.FnValidChqprint(strunqid, strbrid, strfrmdt, strtodt, strtxntyp, strchqprnt, strprdid, stracctid, strmode)
                        Else
                            strRetarr(0) = "0"
                        End If
                        If strRetarr(0) = "1" Then
                            strRetarr(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", strRetarr(1), "")
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            strRetarr(1) = XMLStr
                        Else
                            strRetarr = objdal.FnFetchChqprint(strunqid, strbrid, strfrmdt, strtodt, strtxntyp, strchqprnt, strprdid, stracctid, tcbobank, strmode)
                            strRetarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                            strRetarr(0) = "-1"
                            ds.Tables("SAM_tClaim").Rows(0)("Validate") = "N"
                            ds.Tables("TBLCONTROL").Rows(0)("Validate") = "N"
                            strRetarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            If strRetarr(2) = "<NewDataSet />" Then
                                strerrmsg1 = objthedll.FNReadResource("V017", strLang, "MSG")
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", strerrmsg1, "")
                                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                strRetarr(0) = "1"
                                strRetarr(1) = XMLStr
                            End If
                        End If 'strRetarr(0) = "1"
                    Else
                        strerrmsg1 = objthedll.FNReadResource("V017", strLang, "MSG")
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", strerrmsg1, "")
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        strRetarr(0) = "1"
                        strRetarr(1) = XMLStr

                    End If
            End Select
            Return strRetarr
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function


#Region "autonumber"
    ''' <summary>
    ''' Reads the next sequence value for strPurpose and branch without advancing it. The result is
    ''' the "Value" column of the first row, or Nothing when the sequence XML yields no rows.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsGetNextValue As New DataSet
        Dim dsGetNextValue1 As New DataSet
        Dim strVal As String
        Dim objDB As TTSeqCreator.DAComCon_SeqCreator
        Try
            objDB = objSeqGen
            dsGetNextValue = objthedll.FnXMLToDS(objDB.GetNextValue(strUnqID, strPurpose, strBrID), "")

            If dsGetNextValue.Tables(0).Rows.Count > 0 Then
                strVal = dsGetNextValue.Tables(0).Rows(0)("Value")
                Return strVal
            End If
            objDB = Nothing
        Catch
            Throw
        Finally
            dsGetNextValue = Nothing
            dsGetNextValue1 = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Reads the next sequence value, then commits it through SetNextValue. When the reply's
    ''' "Changed" column is not "0", the stored value differed and the returned "Value" is used
    ''' instead. Example: read gives "105", SetNextValue answers Changed "1" with Value "106", so
    ''' "106" is returned. With no table or no row, Nothing is returned.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsGetNextValue As New DataSet
        Dim dsGetNextValue1 As New DataSet
        Dim strVal As String
        Dim objDB As TTSeqCreator.DAComCon_SeqCreator
        Try
            objDB = objSeqGen
            dsGetNextValue = objthedll.FnXMLToDS(objDB.GetNextValue(strUnqID, strPurpose, strBrID), "")
            If dsGetNextValue.Tables.Count > 0 Then
                If dsGetNextValue.Tables(0).Rows.Count > 0 Then
                    strVal = dsGetNextValue.Tables(0).Rows(0)("Value")
                    dsGetNextValue1 = objthedll.FnXMLToDS(objDB.SetNextValue(strUnqID, strVal, strPurpose, "", strBrID), "")
                    If dsGetNextValue1.Tables(0).Rows(0)("Changed") <> "0" Then
                        strVal = dsGetNextValue1.Tables(0).Rows(0)("Value")
                    End If
                    Return strVal
                End If
            End If
            objDB = Nothing
        Catch
            Throw
        Finally
            dsGetNextValue = Nothing
            dsGetNextValue1 = Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Saves an approval for operations "C", "A", "R_1" and "R_2"; all three branches perform the
    ''' same steps, and the operation tag is passed on to validation and the save. Element 0 is "-1"
    ''' on success, "0" when the save fails, or the business-rule result when validation fails. Any
    ''' other operation returns the four-element array with element 1 filled and the rest unset.
    ''' </summary>
    Public Function FnSetToDB(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrRetArr(3) As String
            Dim StrArr(3) As String
            Dim Strval, StrRepfile As String
            Dim ReportBL As New WELNONO.OM_Reports.Report
            Dim RetArr(2) As String
            Dim dsRes As New DataSet
            Dim chqcol, chqdetcol As New Collection
            Dim StrTbl, strChBank As String
            Dim RetAuto As String = ""
            Dim StrTmpArr(3) As String
            Dim tCBObnk As String

            Dim DSTemp, DSTemp1 As New DataSet

            ' Parses the request into HeaderCol and DetailDs; the values below are read from these
            ' rather than from the fields filled by FnAssgnEvToStr.
            objxmlmsg.FuncGetXMLString(strxml, HeaderCol, DetailDs, StrErrMsg, "")

            ''
            '' to get the values used commonly in all the transactions
            ''
            strMnuID = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            strLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

            '' to get the value to be used to fetch report code from fields
            StrRptCode = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evRptCode")
            ' The menu id overwrites the evRptCode value, so the rule set is chosen by menu id
            ' unless the bank check below replaces it.
            StrRptCode = strMnuID

            ' Row 0 of the first detail table must have a CBObank column. Any bank value other
            ' than the one literal code makes that bank value the report code for business-rule
            ' validation.
            tCBObnk = DetailDs.Tables(0).Rows(0)("CBObank").ToString
            If (tCBObnk <> "HDFC") Then
                StrRptCode = tCBObnk
            End If

            ' Connection key is screen id, user and date-time joined in that order, unlike
            ' strunqid, which puts the user first.
            UniqueId = strScrID & StrCtdBy & StrCtdDt
            ConStr = objBbkConfig.GetCnStr
            objDB.FuncCreateConnection(UniqueId, ConStr)

            StrArr(0) = "-1"
            '*************************************
            '  to set the values of fields to variable
            '*************************************

            If Operation = "C" Then
                ' The message is wrapped in a single root element before it goes to validation and
                ' to the save.
                strxml = "<ROOTNODE>" & strxml & "</ROOTNODE>"
                StrRetArr = objbr.FnBrValidation(StrRptCode, strxml, Operation, UniqueId, strLang, AllowOverride, _ScrXmlCaption, "", "", "", "")
                ' The save happens only when every business rule passes ("-1"); otherwise the
                ' validation result is returned as it stands.
                If StrRetArr(0) = "-1" Then
                    StrRetArr = objdal.FnSave_Approvar_1(UniqueId, strxml, StrCtdBy, StrCtdDt, Operation)
                    If StrRetArr(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "PROCESS", StrRetArr(1), "")
                    Else
                        ' Any result other than "-1" from the save is reported as "0", and the
                        ' save's text is still added as message V002.
                        StrRetArr(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "PROCESS", StrRetArr(1), "")
                    End If
                End If
            ElseIf Operation = "A" Then
                strxml = "<ROOTNODE>" & strxml & "</ROOTNODE>"
                StrRetArr = objbr.FnBrValidation(StrRptCode, strxml, Operation, UniqueId, strLang, AllowOverride, _ScrXmlCaption, "", "", "", "")
                If StrRetArr(0) = "-1" Then
                    StrRetArr = objdal.FnSave_Approvar_1(UniqueId, strxml, StrCtdBy, StrCtdDt, Operation)
                    If StrRetArr(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "PROCESS", StrRetArr(1), "")
                    Else
                        StrRetArr(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "PROCESS", StrRetArr(1), "")
                    End If
                End If
            ElseIf Operation = "R_1" Or Operation = "R_2" Then
                strxml = "<ROOTNODE>" & strxml & "</ROOTNODE>"
                StrRetArr = objbr.FnBrValidation(StrRptCode, strxml, Operation, UniqueId, strLang, AllowOverride, _ScrXmlCaption, "", "", "", "")
                If StrRetArr(0) = "-1" Then
                    StrRetArr = objdal.FnSave_Approvar_1(UniqueId, strxml, StrCtdBy, StrCtdDt, Operation)
                    If StrRetArr(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "PROCESS", StrRetArr(1), "")
                    Else
                        StrRetArr(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "PROCESS", StrRetArr(1), "")
                    End If
                End If
            End If
            ''
            '' to set the value of string variable in XML string
            ''
            StrRetArr(1) = objxmlmsg.FuncSetXMLString(HeaderCol, DetailDs, StrErrMsg)
            Return StrRetArr
        Catch ex As Exception
            Throw
        Finally
            objDB.FuncCloseConnection(UniqueId)
        End Try
    End Function
    ''' <summary>
    ''' Returns the named field from row 0 of the first table whose name matches exactly. A value
    ''' that is empty or only spaces comes back as "". With no matching table, Nothing is returned;
    ''' a matching table with no rows throws.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Try
            Dim ReturnValue As Object, TabCounter As Integer
            For TabCounter = 0 To Ds.Tables.Count - 1
                If Ds.Tables(TabCounter).TableName = TableName Then
                    ReturnValue = Ds.Tables(TabCounter).Rows(0)(FieldName)
                    If Len(Trim(ReturnValue)) = 0 Then
                        ReturnValue = ""
                    End If
                    FnGetFldValues = ReturnValue
                    Exit Function
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Deletes only when the mode is "D", inside a read-committed transaction; for other modes
    ''' nothing is opened and the reply is built from the existing StrLclRet. Element 0 is "-1" when
    ''' the delete succeeds.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim strPostVal, strQuot, strFinalInString As String
            Dim strTempRetArr() As String, dsTmpDS As DataSet, strTempVal, strlinkid, stramcvalue As String, strDTime As String
            ReDim strTempRetArr(2)
            Dim brMsg As Boolean = False
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            Dim strBrid As String
            ' AssetCode is read before the mode check, so a detail table without that column
            ' throws for every mode.
            strBrid = dsobj.Tables(strTblName).Rows(0)("AssetCode")
            Dim StrDeleteIDCol As Collection
            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TTDConTranLevReadCommitted)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml, "")

                Dim strXMLstr As String

                strXMLstr = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema
                Dim attachCol As Collection
                Dim attachds As DataSet
                Dim strFlag As String

                strFlag = "Y"
                ' Deletion is keyed by screen id and the "OprBrID|Brid" value built in
                ' FnAssgnEvToStr; the last argument is the text "False".
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strFlag, CStr(brMsg))
                If StrLclRet(0) = "-1" Then
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    If StrLclRet(0) = "-1" Then
                        ' Commit happens only after a "-1" result; TxnFlag is cleared so that
                        ' Finally does not roll back a committed transaction.
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                Else
                    ' On failure the data layer's text replaces the message buffer, and TxnFlag
                    ' stays True, so Finally rolls the delete back.
                    StrErrMsg = StrLclRet(1)
                End If
            End If
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            strTempRetArr(1) = StrLclRet(1)
            strTempRetArr(0) = StrLclRet(0)
            Return strTempRetArr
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
    ''' Adds a string column to the first table and sets it on row 0. Adding a name that already
    ''' exists makes DataColumnCollection.Add throw, and a table with no rows throws on the
    ''' assignment.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Schema handed to FuncGetXMLString and to the business and data objects; it must be set
    ''' before the request methods are called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    Private _ParentScrId As String
    Private _ParentMnuId As String
    Private _ParentXML As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    ''' <summary>
    ''' Fills the shared fields from a request: colnEntVar and DS get the screen tables parsed
    ''' against the schema, while DS1 gets the header row of "ev" values. Table 0 of DS is taken as
    ''' the screen table and table 1 as the detail table. A missing header column or table throws.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim DS1 As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, DS1, DS, StrErrMsg)
            strScrID = DS1.Tables(0).Rows(0)("evScrId")
            strUsrID = DS1.Tables(0).Rows(0)("evUsrId")
            strmode = DS1.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = DS1.Tables(0).Rows(0)("evMnuId")
            strlogtime = DS1.Tables(0).Rows(0)("evLogTime")
            strDtTime = DS1.Tables(0).Rows(0)("evDateTime")
            strLang = DS1.Tables(0).Rows(0)("evUsrBrwLang")
            strTblName = DS.Tables(1).TableName
            Dim strscrtblname As String
            strscrtblname = DS.Tables(0).TableName
            ' Connection key is user, screen id and date-time concatenated, e.g. "U1" & "S9" &
            ' "2020..." gives one key per request.
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
            ' Example: OprBrID "001" and Brid "002" give "001|002", which FnDeleteFrmDB passes as
            ' the screen's main value.
            strScrMVal = DS.Tables(strTblName).Rows(0)("OprBrID") + "|" + DS.Tables(strscrtblname).Rows(0)("Brid")
            strscreenxml = objthedll.FnDSToXML(DS)
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            stropbrid = DS1.Tables(0).Rows(0)("evBrId")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the next sequence value without committing it, or Nothing when the reply has no
    ''' table or no row; the branch defaults to "".
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Dim dsGetNextValue As New DataSet
        Dim dsGetNextValue1 As New DataSet
        Dim strVal As String
        Dim objDB As TTSeqCreator.DAComCon_SeqCreator
        Try
            objDB = objSeqGen
            dsGetNextValue = objthedll.FnXMLToDS(objDB.GetNextValue(strunqid, strPurpose, strBrID), "")

            If dsGetNextValue.Tables.Count > 0 Then
                If dsGetNextValue.Tables(0).Rows.Count > 0 Then
                    strVal = dsGetNextValue.Tables(0).Rows(0)("Value")
                    Return strVal
                End If
            End If
            objDB = Nothing
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Uses strunqid from the most recent call that ran FnAssgnEvToStr, and strxml is not read. The
    ''' list comes back as serialized dataset XML.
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
    ''' Commits strCurVal as the sequence value. If the reply's "Changed" is "0", strCurVal is
    ''' returned; otherwise the reply's "Value" is returned. Example: strCurVal "20", Changed "1",
    ''' Value "21" returns "21".
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Dim dsGetNextValue As New DataSet
        Dim dsGetNextValue1 As New DataSet
        Dim strVal As String
        Dim objDB As TTSeqCreator.DAComCon_SeqCreator
        Try
            objDB = objSeqGen
            dsGetNextValue1 = objthedll.FnXMLToDS(objDB.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If dsGetNextValue1.Tables(0).Rows(0)("Changed") <> "0" Then
                strVal = dsGetNextValue1.Tables(0).Rows(0)("Value")
            Else
                strVal = strCurVal
            End If
            Return strVal
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Prepares a new screen: parses the request into a local "DETAIL" dataset, sets
    ''' TBLCONTROL.OprBrID to the user's branch from the header, and always returns "-1" without
    ''' touching the database.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim ds As New DataSet
            Dim StrRetArr(2) As String
            ds.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            StrRetArr(0) = "-1"
            StrRetArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRetArr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Handles server clicks on the two claim-process buttons by calling the matching data-layer
    ''' fetch with the screen XML. The result is "-1" on success and "0" otherwise. For other
    ''' controls or events StrRet keeps whatever the previous call on this instance left in it.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            ' Parses into the class-level ds, which is serialized for the data layer and then used
            ' to rebuild the reply.
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Dim strControlXML As String
            Dim dsGrid, dsLoan, DSTemp As New DataSet
            Dim strXMl As String

            objdal.ScrXmlSchema = _ScrXmlSchema
            strXMl = objthedll.FnDSToXML(ds)

            ' Runs after the serialization above; it fills strunqid, which the connection below
            ' needs.
            FnAssgnEvToStr(xmlstr, colnEntVar, dsobj)

            strconn = objconfig.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)
            If ctrlname = "BTNClaimProcess" And Eventname = "ServerClick" Then
                StrRet = objdal.FnFetchClaimDetl(strunqid, strXMl)

                If StrRet(0) = "-1" Then
                    StrRet(0) = "-1"
                Else
                    StrRet(0) = "0"
                End If
            End If

            If ctrlname = "BTNClaimProcess_new" And Eventname = "ServerClick" Then
                StrRet = objdal.FnFetchClaimDetl_new(strunqid, strXMl)

                If StrRet(0) = "-1" Then
                    StrRet(0) = "-1"
                Else
                    StrRet(0) = "0"
                End If
            End If

            ' Element 1 is rebuilt from ds plus messages, replacing the data layer's element 1.
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Caption passed to the business-rule validation and the business layer; set it before
    ''' FnSetToDB or FnFetchFrmDB.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

End Class
