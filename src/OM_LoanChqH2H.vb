' Server-side handler for a loan cheque-printing screen. It receives screen XML messages, unpacks
' the header event values and detail tables, opens a database connection keyed by an id built from
' screen, user and timestamp, hands the work to objdal, and packs the result back into screen XML
' with any messages. FnAssgnEvToStr fills shared fields (strmode, strunqid, strconn, strscreenxml,
' strScrMVal) that FnFetchFrmDB, FnDeleteFrmDB and FnCallFrmUIEvent read afterward. FnRtnListItem
' and FnSequence reuse strunqid from such an earlier call. The export methods and FnSetToDB use
' HeaderCol, DetailDs, UniqueId and ConStr instead. Public database methods close their connection
' in a Finally block and return a three-slot string array: slot 0 is a status code and slot 1 is
' the response XML.
Imports System.Linq
Imports System


''' <summary>
''' Most working values live in instance fields that one call sets and a later call reads, so
''' overlapping calls on the same instance would overwrite each other's ids, modes and datasets.
''' </summary>
Public Class OM_LoanChqH2H
    ''' <summary>
    ''' Message accumulator that starts as an empty ERRMSG element. FuncAppendMessage adds entries
    ''' to it, and this class never sets it back to the empty element, so messages from earlier
    ''' calls on the same instance stay in it.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Private strscreenxml As String
    Private strconn As String
    Private strunqid As String
    ''' <summary>
    ''' Three-slot result (indexes 0 to 2). Slot 0 holds the status code, slot 1 the response XML,
    ''' and slot 2 any data the data layer returns.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft As String
    Private strstatus As String
    ''' <summary>
    ''' Result from the business validation and delete calls. Slot 0 is "-1" when the call
    ''' succeeded.
    ''' </summary>
    Private StrLclRet(2) As String
    Private StrLclBR(2) As String
    Private strmode As String
    Private strCrtdBy As String
    Private strDtTime As String
    Private strScrChangXML As String
    Private strScrMVal As String
    Private strScrID As String
    Private strUsrID As String
    Private strKyFlds As String
    Private strPKID As String
    Private strTblName As String
    Private strid As String
    Private strMsgID As String
    Private strlinkid As String
    Private stropbrid As String
    Private strdispfld As String = ""
    Private strtxnflag As String
    Private strMnuID As String
    Private strxml As String
    Private strxml2 As String
    Private strScrMnVal As String
    Private strlogtime As String
    ''' <summary>
    ''' Header event collection filled when a message is parsed and passed back to FuncSetXMLString,
    ''' so the response carries the same header.
    ''' </summary>
    Private colnEntVar() As Collection
    Private dsnew As New DataSet
    Private dsobj As New DataSet
    Private dsapp As New DataSet
    Private dsby As New DataSet
    Private dsdraft As New DataSet
    Private ds As New DataSet
    Private dsHis As New DataSet
    Private dssel As New DataSet
    Private dsun As New DataSet
    Dim dt As New DataTable
    Private TxnFlag As Boolean
    Private StrMsgParam As String
    Private strerrmsg1 As String
    Private strBrID As String
    Private strPrdID As String
    Private strAcctID As String
    Private strmsgparam1 As String
    Private strmsgparam2 As String
    Private strerrmsgBR As String
    Private strLang As String = "en-US"
    Private StrTxnFlg As String = "N"
    Private StrRptCode As String
    Private StrOption As String
    Private StrCtdBy As String
    Private StrCtdDt As String
    Private Operation As String
    Private UniqueId As String
    Private ConStr As String
    Private objdal As New DAL_LOANS.DAL_LoanChqH2H
    Private objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objsys As New DAL_WELNONO.clsWELNONO
    Private objDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Private ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objbl As New BL_LOANS.BL_LoanChqH2H
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objbr As New BRValidation.ClsBRValidation
    Private objReports As New DAL_Reports.DAL_Report
    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Header and detail parsed by the export methods and FnSetToDB. These are separate from
    ''' colnEntVar and dsobj, which serve the fetch and delete paths.
    ''' </summary>
    Private HeaderCol() As Collection
    Private DetailDs As New DataSet

    ''' <summary>
    ''' Works only when evOprtnTag is "N". Any other mode returns the freshly declared array of
    ''' three Nothing elements. In mode "N", it runs record validation, reads the filter values,
    ''' optionally validates the cheque print, and then fetches the rows. Status "-1" means data was
    ''' returned, and "1" means a V017 validation message was returned.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()

        Dim arrStr(2) As String
        Try

            Dim strbrid As String
            Dim strfromdate As String
            Dim strtodate As String
            Dim strtxntype As String
            Dim StrnoofTxns As String
            Dim Strprdid As String
            Dim Straccno As String
            Dim Strcbobank As String
            Dim Strpaydate As String
            Dim strvalidate As String
            Dim StrReprintReason As String
            Dim Strpayfile As String
            Dim Strpayfiletype As String
            Dim RefSquID As String
            Dim Strprocodedt As String
            Dim StrTTrefSquID As String

            ' Must run first, because it sets strmode, strunqid, strconn and strscreenxml, which
            ' every later step reads.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' The connection opened here is closed in Finally, on the early return, the failure
            ' branches and exceptions alike.
            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode

                Case "N"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Slot 0 of "-1" means the record passed validation. Any other value leads to
                    ' the V017 branch at the end.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)


                    arrStr = StrLclRet
                    ' ds is parsed from the screen XML captured by FnAssgnEvToStr. The success
                    ' path builds its response from ds, while the failure branches use dsobj.
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    If StrLclRet(0) = "-1" Then
                        ' Every filter value comes from row 0 of SAM_tClaim, and the business date
                        ' comes from row 0 of TBLCONTROL. A missing table, row or column raises,
                        ' and the error is rethrown.
                        strbrid = ds.Tables("SAM_tClaim").Rows(0).Item("Brid").ToString
                        strfromdate = ds.Tables("SAM_tClaim").Rows(0).Item("Fromdate").ToString
                        strtodate = ds.Tables("SAM_tClaim").Rows(0).Item("Todate").ToString
                        strtxntype = ds.Tables("SAM_tClaim").Rows(0).Item("Txntype").ToString
                        StrnoofTxns = ds.Tables("SAM_tClaim").Rows(0).Item("TotNoPrint").ToString
                        Strprdid = ds.Tables("SAM_tClaim").Rows(0).Item("PRDID").ToString
                        Straccno = ds.Tables("SAM_tClaim").Rows(0).Item("AcctID").ToString
                        Strcbobank = ds.Tables("SAM_tClaim").Rows(0).Item("CBObank").ToString
                        Strpaydate = ds.Tables("SAM_tClaim").Rows(0).Item("PayDate").ToString
                        strvalidate = ds.Tables("SAM_tClaim").Rows(0).Item("Validate").ToString
                        StrReprintReason = ds.Tables("SAM_tClaim").Rows(0).Item("RPReason").ToString
                        Strpayfile = ds.Tables("SAM_tClaim").Rows(0).Item("payfile").ToString
                        Strpayfiletype = ds.Tables("SAM_tClaim").Rows(0).Item("PayFileType").ToString
                        RefSquID = ds.Tables("SAM_tClaim").Rows(0).Item("refsquid").ToString
                        Strprocodedt = ds.Tables("TBLCONTROL").Rows(0).Item("tdBusDt").ToString
                        StrTTrefSquID = ds.Tables("SAM_tClaim").Rows(0).Item("TTreferenceid").ToString
                        ' For "Batch" pay files, the TTreferenceid value replaces refsquid.
                        ' Validation and fetch then both receive it as RefSquID.
                        If Strpayfile = "Batch" Then
                            RefSquID = StrTTrefSquID
                        End If

                        arrStr = objdal.FnLngetClaimMst(strunqid, strbrid, strfromdate, strtodate, strtxntype, StrnoofTxns, Strprdid, Straccno)
                        ' The cheque print check runs only when Validate is "Y" and PayFileType is
                        ' "New". Every other combination sets status "0" so the fetch goes ahead.
                        If strvalidate = "Y" Then
                            If Strpayfiletype = "New" Then
                                arrStr = objdal.FnValidChqprint(strunqid, strbrid, strfromdate, strtodate, strtxntype, Strcbobank, Strpaydate, StrnoofTxns, Strprdid, Straccno, StrReprintReason, Strpayfile, Strpayfiletype, RefSquID, Strprocodedt)
                            Else : arrStr(0) = "0"
                            End If

                        Else
                            arrStr(0) = "0"
                        End If


                        ' Status "1" from FnValidChqprint rejects the request. Its slot 1 text
                        ' becomes a V017 VALIDATION message, and the method returns at once with
                        ' the screen rebuilt from ds.
                        If arrStr(0) = "1" Then
                            arrStr(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", arrStr(1), "")
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            arrStr(1) = XMLStr
                            Return arrStr

                        End If

                        ' The fetched cheque rows come back in slot 2 as XML. Slots 0 and 1 are
                        ' rewritten just below.
                        arrStr = objdal.FnFetchChqprint(strunqid, strbrid, strfromdate, strtodate, strtxntype, StrnoofTxns, Strprdid, Straccno, Strcbobank, Strpaydate, StrReprintReason, Strpayfile, Strpayfiletype, RefSquID, Strprocodedt)
                        arrStr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                        arrStr(0) = "-1"
                        ' Validate is cleared in both tables before the screen XML is rebuilt. A
                        ' resubmission of the returned screen therefore carries "N" and skips
                        ' FnValidChqprint.
                        ds.Tables("SAM_tClaim").Rows(0).Item("Validate") = "N"
                        ds.Tables("TBLCONTROL").Rows(0).Item("Validate") = "N"
                        arrStr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)


                        ' "<NewDataSet />" is how an empty result comes back. The method then
                        ' reports the V017 resource text with status "1", and slot 2 keeps the
                        ' empty XML.
                        If arrStr(2) = "<NewDataSet />" Then
                            strerrmsg1 = objthedll.FNReadResource("V017", strLang, "MSG")

                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", strerrmsg1, "")
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            arrStr(0) = "1"
                            arrStr(1) = XMLStr
                        End If
                    Else
                        ' When record validation fails, the response shows the V017 text read from
                        ' resources for the user's language, built on dsobj, with status "1".
                        strerrmsg1 = objthedll.FNReadResource("V017", strLang, "MSG")

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", strerrmsg1, "")
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        arrStr(0) = "1"
                        arrStr(1) = XMLStr
                    End If


            End Select
            ' Reached for every mode. For modes other than "N", the array still holds its initial
            ' Nothing slots.
            Return arrStr
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

    ''' <summary>
    ''' Reads the next value for a purpose and branch through GetNextValue only. FnSetAutoNum also
    ''' calls SetNextValue. It returns the Value column of the first row, or Nothing when the result
    ''' has no rows.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dt As New DataSet 'Keep it in a common place
            Dim dsSet As New DataSet
            Dim strCode As String

            With objSeqGen
                ' GetNextValue returns XML, which is parsed into a DataSet. The code assumes the
                ' result has a first table, and raises if it does not.
                dt = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dt.Tables(0).Rows.Count > 0 Then
                    strCode = dt.Tables(0).Rows(0).Item("Value")
                    Return strCode
                End If
            End With
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reads the next value and then passes it back to SetNextValue. If the Changed column of the
    ''' reply is not "0", the reply's Value is returned instead. For example, if the read gives
    ''' "105" and the reply has Changed "1" and Value "106", the method returns "106". With Changed
    ''' "0" it returns "105". It returns Nothing when the read gives no table or no row.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dt As New DataSet 'Keep it in a common place
            Dim dsSet As New DataSet
            Dim strCode As String

            With objSeqGen
                dt = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dt.Tables.Count > 0 Then
                    If dt.Tables(0).Rows.Count > 0 Then
                        strCode = dt.Tables(0).Rows(0).Item("Value")
                        dsSet = objthedll.FnXMLToDS(.SetNextValue(strUnqID, strCode, strPurpose, "", strBrID), "")
                        If dsSet.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strCode = dsSet.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strCode
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds UniqueId from screen id, user and date-time, in that order. FnAssgnEvToStr uses user,
    ''' screen and date-time, so the two ids differ for the same message. It passes the whole
    ''' message, wrapped in a ROOTNODE element, to objdal.FnExport with the given sptype and returns
    ''' the data layer's array unchanged.
    ''' </summary>
    Public Function FnExport(ByVal strxml As String, ByVal sptype As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsGeneric As New DataSet
        Dim dsmain As New DataSet
        Dim tablecount As Integer
        Dim strtablename As String
        Dim str As String

        Try
            objxmlmsg.FuncGetXMLString(strxml, HeaderCol, DetailDs, StrErrMsg, "")
            strScrID = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")

            UniqueId = strScrID & StrCtdBy & StrCtdDt

            ' Uses objBbkConfig and objDB, not objconfig and objDATxn, so this connection is
            ' tracked apart from the one the fetch and delete paths use.
            ConStr = objBbkConfig.GetCnStr
            objDB.FuncCreateConnection(UniqueId, ConStr)
            strxml = "<ROOTNODE>" & strxml & "</ROOTNODE>"
            StrRet = objdal.FnExport(UniqueId, strxml, StrCtdBy, StrCtdDt, sptype)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objDB.FuncCloseConnection(UniqueId)
        End Try


    End Function
    ''' <summary>
    ''' Same flow as FnExport, but the created-by argument sent to the data layer is the literal
    ''' "ErrorExport".
    ''' </summary>
    Public Function FnErrorExport(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsGeneric As New DataSet
        Dim dsmain As New DataSet
        Dim tablecount As Integer
        Dim strtablename As String
        Dim str As String
        Dim sptype As String

        Try
            objxmlmsg.FuncGetXMLString(strxml, HeaderCol, DetailDs, StrErrMsg, "")
            strScrID = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")

            UniqueId = strScrID & StrCtdBy & StrCtdDt

            ConStr = objBbkConfig.GetCnStr
            objDB.FuncCreateConnection(UniqueId, ConStr)
            strxml = "<ROOTNODE>" & strxml & "</ROOTNODE>"
            ' Replaced after UniqueId is built, so the connection id still holds the real user id.
            ' The StrCtdBy field keeps "ErrorExport" after the call.
            StrCtdBy = "ErrorExport"
            StrRet = objdal.FnExport(UniqueId, strxml, StrCtdBy, StrCtdDt, sptype)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objDB.FuncCloseConnection(UniqueId)
        End Try


    End Function

    ''' <summary>
    ''' Same flow as FnErrorExport, with the literal "CalcExport" sent as created-by.
    ''' </summary>
    Public Function FnCalcExport(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsGeneric As New DataSet
        Dim dsmain As New DataSet
        Dim tablecount As Integer
        Dim strtablename As String
        Dim str As String
        Dim sptype As String

        Try
            objxmlmsg.FuncGetXMLString(strxml, HeaderCol, DetailDs, StrErrMsg, "")
            strScrID = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")

            UniqueId = strScrID & StrCtdBy & StrCtdDt

            ConStr = objBbkConfig.GetCnStr
            objDB.FuncCreateConnection(UniqueId, ConStr)
            strxml = "<ROOTNODE>" & strxml & "</ROOTNODE>"
            StrCtdBy = "CalcExport"
            StrRet = objdal.FnExport(UniqueId, strxml, StrCtdBy, StrCtdDt, sptype)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objDB.FuncCloseConnection(UniqueId)
        End Try


    End Function

    ''' <summary>
    ''' Saves the cheque print batch. Only operation "E" does any work: it runs business-rule
    ''' validation and, if that passes, saves through FnSaveChqprint. In every other case, including
    ''' failed validation, Exit Function returns Nothing, so no validation message reaches the
    ''' caller.
    ''' </summary>
    Public Function FnSetToDB(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Const FnName = "FnSetToDB"
        Try
            Dim ds As New DataSet
            Dim tempds As New DataSet
            Dim layout As String = ""
            Dim intCount As Integer
            Dim StrMsgID As String
            Dim arrStrings(2) As String
            Dim strAuthRem As String
            Dim strAuthStatus As String
            Dim DraftCol As New Collection
            Dim EmpCol As New Collection
            Dim arrStrlockrecord(2) As String
            Dim arrStringsMain(3) As String
            Dim objReport As New OM_Reports.Report
            Dim dsUna As New DataSet
            Dim dsDraft As New DataSet


            objxmlmsg.FuncGetXMLString(strxml, HeaderCol, DetailDs, StrErrMsg, "")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            strLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            StrRptCode = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evRptCode")
            ' The report code handed to FnBrValidation is the menu id. It is replaced by the
            ' CBObank value from the first detail row unless that value equals the one bank code
            ' literal checked here.
            StrRptCode = strMnuID
            Dim strCBObank As String
            ' Requires the first detail table to have a row with a CBObank column, for every
            ' operation, before any connection is opened.
            strCBObank = DetailDs.Tables(0).Rows(0).Item("CBObank").ToString
            If strCBObank <> "HDFC" Then
                StrRptCode = strCBObank
            End If
            UniqueId = strScrID & StrCtdBy & StrCtdDt
            ConStr = objBbkConfig.GetCnStr
            objDB.FuncCreateConnection(UniqueId, ConStr)
            arrStringsMain(0) = "-1"

            If Operation = "E" Then
                strxml = "<ROOTNODE>" & strxml & "</ROOTNODE>"


                ' The XML passed here is the ROOTNODE-wrapped message. AllowOverride and the
                ' screen caption go to the rule engine, and slot 0 of "-1" means all rules passed.
                arrStringsMain = objbr.FnBrValidation(StrRptCode, strxml, "E", UniqueId, strLang, AllowOverride, _ScrXmlCaption, "", "", "", "")
                If arrStringsMain(0) = "-1" Then

                    ' Proceed to Set the XMLs to Set Procedures

                    arrStringsMain = objdal.FnSaveChqprint(UniqueId, strxml, StrCtdBy, StrCtdDt)
                    ' After the save, the caller sees status "0" with the P003 "Processed
                    ' Successfully" message, and the response is rebuilt from HeaderCol and
                    ' DetailDs.
                    arrStringsMain(0) = "0"
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P003", "PROCESS", "Processed Successfully", "")
                    arrStringsMain(1) = objxmlmsg.FuncSetXMLString(HeaderCol, DetailDs, StrErrMsg)
                    Return arrStringsMain

                End If
            End If

            Exit Function
        Catch ex As Exception
            Throw
        Finally

            objDB.FuncCloseConnection(UniqueId)
        End Try

    End Function

    ''' <summary>
    ''' Returns FieldName from row 0 of the first table whose name matches TableName. A value that
    ''' is blank after trimming, such as "   ", comes back as "". If no table matches, the loop ends
    ''' and the function returns Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String

        Const FnName = "FnGetFldValue"
        Try
            Dim Cnt As Integer
            Dim objVal As Object

            For Cnt = 0 To Ds.Tables.Count - 1
                If Ds.Tables(Cnt).TableName = TableName Then
                    objVal = Ds.Tables(Cnt).Rows(0).Item(FieldName)

                    If Len(Trim(objVal)) = 0 Then
                        objVal = ""
                    End If
                    Return objVal
                End If
            Next

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Deletes only in mode "D". It does the work inside a RepeatableRead transaction, passing the
    ''' "OprBrID|Brid" key from strScrMVal to FndeleteAst. On success it adds the P004 message and
    ''' commits; otherwise the data layer's slot 1 becomes the message. Slot 0 of the result is read
    ''' from the StrLclRet field, which this method sets only in mode "D".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False) As Object

        Const FnName = "FnDeleteFrmDB"
        Dim blnDelete As Boolean = False
        Dim StrRet(2) As String
        Dim StrAstCode As String


        Try
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            ' Reads AssetCode from row 0 of the detail table named by FnAssgnEvToStr, so that
            ' column must exist for every mode.
            StrAstCode = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")
            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                ' TxnFlag marks an open transaction. Finally rolls back while it is True, so every
                ' path that does not reach the commit, including a failed delete and any
                ' exception, ends in rollback.
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml, "")
                Dim strscrxml As String
                strscrxml = objthedll.FnDSToXML(ds)
                Dim strdelete As String
                objdal.ScrXmlSchema = _ScrXmlSchema
                strdelete = "Y"


                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strdelete, blnDelete)
                If StrLclRet(0) = "-1" Then
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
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
                    ' StrErrMsg is replaced by the data layer's slot 1. Later appends in this
                    ' instance build on that text, and the transaction is left for Finally to roll
                    ' back.
                    StrErrMsg = StrLclRet(1)
                End If


            End If
            ' The response is built from dsobj for success, failure and modes other than "D"
            ' alike.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            StrRet(0) = StrLclRet(0)
            Return StrRet
        Catch ex As Exception
            Throw


        Finally
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
                TxnFlag = False

            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to the first table and sets it on row 0. The column must
    ''' not already exist, because DataColumnCollection.Add rejects duplicate names. The table must
    ''' also have at least one row.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Schema handed to FuncGetXMLString, objbl and objdal. Set it before calling the fetch,
    ''' delete, init or UI-event methods so messages parse against it.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get

        Set(ByVal p_XmlSchema As String)
            _ScrXmlSchema = p_XmlSchema

        End Set

    End Property

    ''' <summary>
    ''' This and the other Parent properties are only stored. Nothing in this class reads them.
    ''' </summary>
    Private _ParentScrId As String

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal p_parentScrId As String)
            _ParentScrId = p_parentScrId
        End Set
    End Property

    Private _ParentMnuId As String

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal p_parentMnuId As String)
            _ParentMnuId = p_parentMnuId
        End Set
    End Property

    Private _ParentXML As String

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal p_parentXml As String)
            _ParentXML = p_parentXml
        End Set
    End Property

    ''' <summary>
    ''' Parses the message twice: first into colnEntVar and DS using the screen schema, then into a
    ''' dataset of header event values. DS is replaced by a new DataSet, so the caller's variable
    ''' receives the parsed detail. DS must contain at least two tables plus TBLCONTROLDEF. Table 0
    ''' needs Brid, table 1 needs OprBrID, and TBLCONTROLDEF needs HDU_PK_ID.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Const FnName = "FnAssgnEvToStr"


        Try

            DS = New DataSet
            Dim tblEVValue As New DataSet


            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, tblEVValue, DS, StrErrMsg)
            strScrID = tblEVValue.Tables(0).Rows(0).Item("evScrId")
            strUsrID = tblEVValue.Tables(0).Rows(0).Item("evUsrId")
            strmode = tblEVValue.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = tblEVValue.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = tblEVValue.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = tblEVValue.Tables(0).Rows(0).Item("evDateTime")
            strLang = tblEVValue.Tables(0).Rows(0).Item("evUsrBrwLang")
            ' Table 1's name becomes strTblName, the detail table that FnDeleteFrmDB reads.
            strTblName = DS.Tables(1).TableName
            Dim TableName As String
            TableName = DS.Tables(0).TableName
            ' Connection id is user, screen and date-time. For example, user "U1", screen "S9" and
            ' time "T" give "U1S9T".
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
            ' Key passed to the delete call. For example, OprBrID "001" and Brid "005" give
            ' "001|005".
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("OprBrID") + "|" + DS.Tables(TableName).Rows(0).Item("Brid")
            strscreenxml = objthedll.FnDSToXML(DS)
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            stropbrid = tblEVValue.Tables(0).Rows(0).Item("evBrId")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same reading as FnGetAutoNum, but it also returns Nothing when the result has no table at
    ''' all. The branch defaults to empty.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dt As New DataSet 'Keep it in a common place
            Dim dsSet As New DataSet
            Dim strCode As String
            Dim strScheme As String
            With objSeqGen
                dt = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID), "")
                If dt.Tables.Count > 0 Then
                    If dt.Tables(0).Rows.Count > 0 Then
                        strCode = dt.Tables(0).Rows(0).Item("Value")
                        Return strCode

                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses strunqid from an earlier parsing call and opens no connection of its own. It also
    ''' replaces the shared ds field with the list dataset before returning that dataset as XML.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Const FnName = "FnRtnListItem"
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
    ''' Sets the sequence for a purpose to strCurVal. If the reply's Changed is not "0", the reply's
    ''' Value is returned; otherwise strCurVal comes back. For example, strCurVal "200" with reply
    ''' Changed "1" and Value "201" returns "201".
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dt As New DataSet 'Keep it in a common place
            Dim dsSet As New DataSet
            Dim strCode As String
            With objSeqGen
                dsSet = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsSet.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strCode = dsSet.Tables(0).Rows(0).Item("Value")
                Else
                    strCode = strCurVal
                End If
                Return strCode
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnSequence(ByVal pupose As String, ByVal locn As String, ByVal mode As String, Optional ByVal curval As String = "") As String
        Const Fncname = "FnSequence"

        Dim dsseq As New DataSet
        Dim retval As String

        ' Runs on strunqid and strconn of an earlier call that ran FnAssgnEvToStr, else on the configured
        ' database. This method does not close the connection.
        objDATxn.FuncCreateConnection(strunqid, strconn)
        ' Returns the data layer's string unchanged.
        retval = objdal.FnSequence(strunqid, pupose, locn, mode, "")
        Return retval


    End Function

    ''' <summary>
    ''' Needs no database. It parses the message into a dataset named DETAIL and copies the header's
    ''' evBrId into row 0 of TBLCONTROL's OprBrID. It then returns status "-1" with the rebuilt
    ''' screen. TBLCONTROL must have a row and an OprBrID column.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try

            Dim objDsDtl As New DataSet
            Dim strRet(2) As String
            objDsDtl.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, objDsDtl, StrErrMsg, _ScrXmlSchema)
            objDsDtl.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strRet(0) = "-1"
            strRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, objDsDtl, StrErrMsg)
            Return strRet
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Handles server clicks on two claim buttons by sending the screen XML to the matching
    ''' data-layer fetch. Status "-1" is kept, and any other status becomes "0". For other controls
    ''' or events, no data-layer call is made and the StrRet field keeps what earlier calls left in
    ''' it.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)


        Try
            ' The message is parsed into the shared ds field, and evalxmlstring is serialized from
            ' it for the data layer.
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Dim dsTemp As New DataSet
            Dim tblEv_Control As New DataSet
            Dim tblDynamicTextBox_Control As New DataSet
            objdal.ScrXmlSchema = _ScrXmlSchema
            Dim evalxmlstring As String
            evalxmlstring = objthedll.FnDSToXML(ds)

            ' Must come before the connection is opened, because it sets strunqid.
            FnAssgnEvToStr(xmlstr, colnEntVar, dsobj)

            strconn = objconfig.GetCnStr

            objDATxn.FuncCreateConnection(strunqid, strconn)
            If ctrlname = "BTNClaimProcess" And Eventname = "ServerClick" Then
                StrRet = objdal.FnFetchClaimDetl(strunqid, evalxmlstring)
                If StrRet(0) = "-1" Then
                    StrRet(0) = "-1"
                Else
                    StrRet(0) = "0"
                End If
            End If
            If ctrlname = "BTNClaimProcess_new" And Eventname = "ServerClick" Then
                StrRet = objdal.FnFetchClaimDetl_new(strunqid, evalxmlstring)
                If StrRet(0) = "-1" Then
                    StrRet(0) = "-1"
                Else
                    StrRet(0) = "0"
                End If
            End If
            ' Slot 1 is always the screen rebuilt from ds, so any XML the data layer returned in
            ' slot 1 is replaced.
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet

        Catch ex As Exception

            Throw

        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
    ''' <summary>
    ''' Caption passed to objbl before record validation in FnFetchFrmDB and to FnBrValidation in
    ''' FnSetToDB.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get

        Set(ByVal p_XmlCaption As String)
            _ScrXmlCaption = p_XmlCaption

        End Set

    End Property
End Class
