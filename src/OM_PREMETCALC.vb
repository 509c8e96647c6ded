' Serves a claim-processing screen, including cheque-print validation and fetch, asset deletion
' and claim-detail button events. Each request arrives as an XML envelope, is unpacked into
' DataSets and event fields, runs the business or data-access object that matches the operation,
' and is packed back into reply XML. FnAssgnEvToStr, or FuncGetXMLString directly, must run first
' in each entry point, because later steps read the instance fields it fills: mode, table name,
' connection key, connection string and screen XML. Results are string arrays whose element 0 is a
' status ("-1" on the success paths, "1" or "0" otherwise) and element 1 is the reply XML.
' Connections opened in a method are closed in its Finally block.
Imports System
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.WELNONOGEN
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.BRValidation
Imports WELNONO.BL_LOANS
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.DAL_Reports
Imports WELNONOFRW.FRW.TTDeveloper


Public Class OM_PREMETCALC
    ''' <summary>
    ''' Starts as an empty ERRMSG element; coded messages such as V017 and P004 are appended to it
    ''' and embedded in the reply XML.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' strunqid is the per-request connection key built in FnAssgnEvToStr, and StrRet holds three
    ''' elements (indexes 0 to 2).
    ''' </summary>
    Dim _ScrXmlSchema, _ScrXmlCaption, strscreenxml, strconn, strunqid, StrRet(2), strdraft, strstatus As String
    Dim StrLclRet(2), StrLclBR(2) As String
    Dim strmode As String
    Dim strCrtdBy As String
    Dim strDtTime As String
    Dim strScrChangXML As String
    Dim strScrMVal, strScrID, strUsrID, strKyFlds As String
    Dim strPKID, strTblName As String, strid, strMsgID, strlinkid As String, stropbrid As String, strdispfld As String = ""
    Dim strtxnflag, strMnuID As String
    Dim strxml, strxml2, strScrMnVal As String
    Dim strlogtime As String
    Dim colnEntVar() As Collection
    Dim dsnew As New DataSet, dsobj As New DataSet, dsapp As New DataSet, dsby As New DataSet, dsdraft As New DataSet
    Dim ds As New DataSet, dsHis As New DataSet, dssel As New DataSet, dsun As New DataSet
    Dim dt As New DataTable
    Dim TxnFlag As Boolean
    Dim StrMsgParam As String
    Dim strerrmsg1 As String
    Dim strBrID As String, strPrdID As String, strAcctID As String, strmsgparam1, strmsgparam2 As String
    Dim strerrmsgBR As String
    ''' <summary>
    ''' Default language for resource lookups until FnAssgnEvToStr overwrites it with the browser
    ''' language from the event header.
    ''' </summary>
    Dim strLang As String = "en-US"
    Dim StrTxnFlg As String = "N"
    Dim StrRptCode As String, StrOption As String
    Dim StrCtdBy As String, StrCtdDt As String
    Dim Operation As String, UniqueId As String, ConStr As String

    Dim objdal As New DAL_LOANS.DAL_PREMETCALC
    Dim objxmlmsg As New FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' objDB and objDATxn are separate connection managers: FnExport opens its connection on objDB
    ''' under UniqueId, while the other methods use objDATxn under strunqid.
    ''' </summary>
    Dim objDB As New DAComCon
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objtheysdll As New FRW.TTDeveloper.StrManip
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New DAComCon
    Dim objthedll As New FRW.TTDeveloper.StrManip
    Dim objconfig As New FRW.CBS_Config.CBS_Config
    Dim objbl As New BL_LOANS.BL_PREMETCALC
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objbr As New BRValidation.ClsBRValidation
    Dim objReports As New DAL_Reports.DAL_Report
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' HeaderCol and DetailDs are filled only by FnExport, which parses the request without a
    ''' screen schema.
    ''' </summary>
    Dim HeaderCol() As Collection
    Dim DetailDs As New DataSet

    ''' <summary>
    ''' Handles only mode "N" (new); any other mode returns an array of three unset elements.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Dim strBrId, strFromDate, StrBatchNo As String
        Dim strprdid, stracctid, strvalidate As String
        Dim strtodate, strtxntype, strtxnpostdate, strTot As String

        Dim Str(2), StrLcl(2) As String
        Try
            Str = New String(2) {}
            ' Must run before the connection is opened, since it sets strunqid, strconn, strmode
            ' and strscreenxml.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "N"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Business-level record validation; "-1" in element 0 means the record passed
                    ' and the cheque-print checks may proceed.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    Str = StrLclRet
                    ' Rebuilds a working DataSet from the screen XML so SAM_tClaim and TBLCONTROL
                    ' can be read and edited without touching dsobj.
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    If StrLclRet(0) = "-1" Then
                        strBrId = ds.Tables("SAM_tClaim").Rows(0).Item("Brid").ToString
                        strFromDate = ds.Tables("SAM_tClaim").Rows(0).Item("Fromdate").ToString
                        strtodate = ds.Tables("SAM_tClaim").Rows(0).Item("Todate").ToString
                        strtxntype = ds.Tables("SAM_tClaim").Rows(0).Item("Txntype").ToString
                        strTot = ds.Tables("SAM_tClaim").Rows(0).Item("TotNoPrint").ToString
                        strprdid = ds.Tables("SAM_tClaim").Rows(0).Item("PRDID").ToString
                        stracctid = ds.Tables("SAM_tClaim").Rows(0).Item("AcctID").ToString
                        strvalidate = ds.Tables("SAM_tClaim").Rows(0).Item("Validate").ToString
                        ' The Validate flag decides whether the cheque-print pre-check runs;
                        ' otherwise status "0" is forced so control goes straight to the fetch.
                        If strvalidate = "Y" Then
                            Str = objdal.FnValidChqprint(strunqid, strBrId, strFromDate, strtodate, strtxntype, strTot, strprdid, stracctid)
                        Else
                            Str(0) = "0"
                        End If
                        ' A "1" from FnValidChqprint is a validation failure: its text in element
                        ' 1 becomes a V017 message, and the reply is built from ds.
                        If Str(0) = "1" Then
                            Str(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", Str(1))
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Str(1) = XMLStr
                        Else
                            ' Fetches the cheque-print data; element 2 of the result carries the
                            ' fetched rows as XML and is inspected below.
                            Str = objdal.FnFetchChqprint(strunqid, strBrId, strFromDate, strtodate, strtxntype, strTot, strprdid, stracctid, strtxnpostdate)
                            Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                            Str(0) = "-1"
                            ' Validate is reset to "N" in both tables, so the reply sent back
                            ' carries "N" and a resubmission skips the pre-check unless the screen
                            ' sets it again.
                            ds.Tables("SAM_tClaim").Rows(0).Item("Validate") = "N"
                            ds.Tables("TBLCONTROL").Rows(0).Item("Validate") = "N"

                            Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            ' An empty fetch result ("<NewDataSet />") turns the success into
                            ' failure status "1" with the V017 message, and the reply is built
                            ' from dsobj instead of ds.
                            If Str(2) = "<NewDataSet />" Then
                                strerrmsg1 = objthedll.FNReadResource("V017", strLang, "MSG")
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", strerrmsg1)
                                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Str(0) = "1"
                                Str(1) = XMLStr
                            End If
                        End If
                    Else
                        ' Business validation failed, so the V017 resource text is reported and
                        ' status "1" is returned.
                        strerrmsg1 = objthedll.FNReadResource("V017", strLang, "MSG")
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", strerrmsg1)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Str(0) = "1"
                        Str(1) = XMLStr
                    End If
            End Select
            Return Str
        Catch ex As Exception
            Throw
        Finally
            ' Runs on success and on a rethrown exception alike, so the connection under strunqid
            ' is always released.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value for the purpose and branch without calling SetNextValue; if
    ''' the first table has no rows it falls through and returns Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim ds1, ds As New DataSet
        Try
            Dim strcode As String

            With objSeqGen
                ds1 = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))

                If ds1.Tables(0).Rows.Count > 0 Then
                    strcode = ds1.Tables(0).Rows(0).Item("Value")
                    Return strcode
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value and then records it with SetNextValue. If the store answers
    ''' Changed other than "0", its Value wins: a read of "105" answered with Changed "1" and Value
    ''' "106" returns "106", while Changed "0" keeps "105". Nothing is returned when no table or row
    ''' comes back.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim ds1, ds As New DataSet
        Try
            Dim strcode As String

            With objSeqGen
                ds1 = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))

                If ds1.Tables.Count > 0 Then
                    If ds1.Tables(0).Rows.Count > 0 Then
                        strcode = ds1.Tables(0).Rows(0).Item("Value")
                        ds = objthedll.FnXMLToDS(.SetNextValue(strUnqID, strcode, strPurpose, "", strBrID))
                        If ds.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strcode = ds.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strcode
                    End If
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Scans the tables for the first one whose name matches and returns the field from its first
    ''' row. A value of all spaces, e.g. "   ", becomes "", and the method returns Nothing when no
    ''' table has that name.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim ColVal As Object, I As Integer
        Try

            For I = 0 To Ds.Tables.Count - 1
                If Ds.Tables(I).TableName = TableName Then

                    ColVal = Ds.Tables(I).Rows(0).Item(FieldName)
                    'See if the string is having let's say a empty spaces then trim it abd
                    'Check again for length
                    If Len(Trim(ColVal)) = 0 Then ColVal = ""
                    Return ColVal
                End If
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes an asset inside a ReadCommitted transaction when the mode is "D"; the reply is
    ''' always rebuilt from dsobj with the current message.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Dim dscntr As DataSet, StrDrft As Boolean = False
        Dim strBrId, strAcctCode, strprdid, stracctid As String
        Dim Str(2) As String, strvalidate, strAssetCode, strModNum, strxmls As String
        Try
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            ' Reads AssetCode from the main table's first row, so a request without that column
            ' throws before any connection is opened.
            strAssetCode = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")
            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                ' TxnFlag is raised right after the transaction begins, so the Finally block rolls
                ' back if anything throws before the commit.
                objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml)


                strxmls = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema

                strvalidate = "Y"
                ' strScrMVal is passed in its "OprBrID|Brid" form, with validation fixed to "Y"
                ' and the draft flag False.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strvalidate, StrDrft)
                If StrLclRet(0) = "-1" Then
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' On success the transaction is committed and TxnFlag cleared, which stops the
                    ' Finally block from also rolling back.
                    If StrLclRet(0) = "-1" Then objDATxn.FuncCommitTransaction(strunqid) : TxnFlag = False : StrLclRet(0) = "-1" Else : objDATxn.FuncRollbackTransaction(strunqid) : TxnFlag = False
                Else
                    ' On failure the data layer's message replaces the error XML; TxnFlag stays
                    ' True, so the Finally block rolls the delete back.
                    StrErrMsg = StrLclRet(1)
                End If
            End If
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Str(1) = StrLclRet(1)
            Str(0) = StrLclRet(0)
            Return Str
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag Then objDATxn.FuncRollbackTransaction(strunqid) : TxnFlag = False
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column to the first table and sets it on row 0; DataColumnCollection.Add
    ''' throws if a column with that name already exists, and the exception is rethrown.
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
    ''' The schema is passed to the XML parser and copied to objbl and objdal, so it should be set
    ''' before calling the public methods.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    Private _ParentScrId, _ParentMnuId, _ParentXML As String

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
    ''' Parses the envelope twice: once against the screen schema into colnEntVar and DS, and once
    ''' into dsTrace, whose first table holds the event header fields.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim dsTrace As New DataSet

            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsTrace, DS, StrErrMsg)

            strScrID = dsTrace.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsTrace.Tables(0).Rows(0).Item("evUsrId")
            strmode = dsTrace.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsTrace.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = dsTrace.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = dsTrace.Tables(0).Rows(0).Item("evDateTime")
            strLang = dsTrace.Tables(0).Rows(0).Item("evUsrBrwLang")

            ' Relies on table order: table 1 names the main table that carries OprBrID, and table
            ' 0 supplies Brid.
            strTblName = DS.Tables(1).TableName
            Dim strTblNme1 As String = DS.Tables(0).TableName
            ' Connection key, e.g. user "U1", screen "S9" and timestamp "T" give "U1S9T"; every
            ' method that opens a connection on objDATxn closes it with this same key.
            strunqid = strUsrID + strScrID + strDtTime
            strconn = objconfig.GetCnStr
            ' Composite value, e.g. OprBrID "001" and Brid "002" give "001|002"; FndeleteAst
            ' receives it in this form.
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("OprBrID") + "|" + DS.Tables(strTblNme1).Rows(0).Item("Brid")
            ' Snapshot of the parsed DataSet that FnFetchFrmDB and FnDeleteFrmDB later turn back
            ' into ds.
            strscreenxml = objthedll.FnDSToXML(DS)
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            stropbrid = dsTrace.Tables(0).Rows(0).Item("evBrId")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same read as FnGetAutoNum, but it also checks that a table came back; strBrID defaults to
    ''' "".
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Dim ds1, ds As New DataSet
        Try
            Dim strcode As String

            With objSeqGen
                ds1 = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID))

                If ds1.Tables.Count > 0 Then
                    If ds1.Tables(0).Rows.Count > 0 Then
                        strcode = ds1.Tables(0).Rows(0).Item("Value")
                        Return strcode
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' strxml is not read; the list is looked up by strPurpose under strunqid as left by the most
    ''' recently parsed request.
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
    ''' Records strCurVal with SetNextValue and returns the store's Value when Changed is not "0",
    ''' otherwise strCurVal itself: "200" with Changed "0" returns "200".
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim ds1, ds As New DataSet
            Dim strcode As String

            With objSeqGen

                ds = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))

                If ds.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strcode = ds.Tables(0).Rows(0).Item("Value")
                Else
                    strcode = strCurVal
                End If

                Return strcode
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prepares a blank screen by setting TBLCONTROL.OprBrID to the caller's branch from the event
    ''' header, and always returns status "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim Ds As New DataSet, Str(2) As String

            ' The DataSet is named DETAIL before parsing, so the reply XML is serialized under
            ' that root name.
            Ds.DataSetName = "DETAIL"

            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, Ds, StrErrMsg, _ScrXmlSchema)

            Ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")

            Str(0) = "-1"
            Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, Ds, StrErrMsg)

            Return Str
        Catch
            Throw
        End Try

    End Function

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)

        Try
            ' The shared ds is filled first and serialized into XmlStrChg before FnAssgnEvToStr
            ' runs; that call replaces only dsobj, so ds stays as parsed here.
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            Dim Dsset As New DataSet, Dssett As New DataSet, dsGrid As New DataSet, dsTrace As New DataSet
            Dim xmlstrdraft, xmlstr1 As String

            objdal.ScrXmlSchema = _ScrXmlSchema

            Dim XmlStrChg As String
            XmlStrChg = objthedll.FnDSToXML(ds)

            FnAssgnEvToStr(xmlstr, colnEntVar, dsobj)

            strconn = objconfig.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)

            ' Each claim-process button routes to its own data-layer fetch, and any status other
            ' than "-1" is reduced to "0".
            If ctrlname = "BTNClaimProcess" And Eventname = "ServerClick" Then
                StrRet = objdal.FnFetchClaimDetl(strunqid, XmlStrChg)
                If StrRet(0) = "-1" Then
                    StrRet(0) = "-1"
                Else
                    StrRet(0) = "0"
                End If
            End If
            If ctrlname = "BTNClaimProcess_new" And Eventname = "ServerClick" Then
                StrRet = objdal.FnFetchClaimDetl_new(strunqid, XmlStrChg)
                If StrRet(0) = "-1" Then
                    StrRet(0) = "-1"
                Else
                    StrRet(0) = "0"
                End If
            End If
            ' Element 1 from the data layer is replaced by a reply built from ds and StrErrMsg,
            ' while element 2 passes through as returned.
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet

        Catch ex As Exception

            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property



    ''' <summary>
    ''' Export path using its own header collection and connection manager; its key concatenates
    ''' screen, user and date time, an order different from strunqid.
    ''' </summary>
    Public Function FnExport(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dswww As New DataSet
        Try
            objxmlmsg.FuncGetXMLString(strxml, HeaderCol, DetailDs, StrErrMsg, "")
            strScrID = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            UniqueId = strScrID & StrCtdBy & StrCtdDt
            ConStr = objBbkConfig.GetCnStr
            objDB.FuncCreateConnection(UniqueId, ConStr)
            ' Wraps the request in ROOTNODE so the data layer receives a document with a single
            ' root around the envelope.
            strxml = "<ROOTNODE>" & strxml & "</ROOTNODE>"
            StrRet = objdal.FnExport(UniqueId, strxml, StrCtdBy, StrCtdDt)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Closes the objDB connection under UniqueId, the same key used to open it above.
            objDB.FuncCloseConnection(UniqueId)
        End Try

    End Function

End Class
