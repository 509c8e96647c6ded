' Serves one screen: it takes the XML request sent by the UI and splits it into event header
' values and a screen DataSet. It opens a database connection named by a key built from user,
' screen and time, and calls the BL_WARENTNASH and DAL_WARENTNASH objects to validate, fetch,
' delete or export. The result is wrapped back into screen XML together with an accumulated
' message block. FnAssgnEvToStr fills the shared fields (key, mode, screen XML, table names) that
' FnFetchFrmDB, FnDeleteFrmDB and FnCallFrmUIEvent read afterwards, so it must run first in each
' of them. Results come back as three-element string arrays: element 0 is a status, where "-1"
' marks success on these paths and "1" or "0" mark the other outcomes, and element 1 is the screen
' XML.
Imports System
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports WELNONO.BL_LOANS
Imports WELNONO.DAL_LOANS
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTResourceMgr
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.CBS_Config
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.WELNONOGEN
Imports WELNONO.BRValidation
Imports OM_Reports
Imports DAL_Reports
Imports WELNONO.DAL_Reports

Public Class OM_WARENTNASH
#Region "VariableDecleration"
    ''' <summary>
    ''' Message block shared by every method. FuncAppendMessage returns a new string and no method
    ''' here resets this field, so messages appended during one call stay in it for later calls on
    ''' the same instance.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    Dim strscreenxml As String
    Dim strconn As String
    Dim strunqid As String
    ''' <summary>
    ''' Upper bound 2 gives three slots (0 to 2). The DAL result arrays used here put the status in
    ''' 0, XML in 1 and, for the cheque fetch, data in 2.
    ''' </summary>
    Dim StrRet(2) As String
    Dim colnEntVar As Collection()
    Dim strdraft As String
    Dim strstatus As String
    Dim StrLclRet(2) As String
    Dim StrLclBR(2) As String
    Dim strmode As String
    Dim strCrtdBy As String
    Dim strDtTime As String
    Dim strScrChangXML As String
    Dim strScrMVal As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strKyFlds As String
    Dim strPKID As String
    Dim strTblName As String
    Dim strid As String
    Dim strMsgID As String
    Dim strlinkid As String
    Dim stropbrid As String
    Dim strdispfld As String = ""
    Dim strtxnflag As String
    Dim strMnuID As String
    Dim strxml As String
    Dim strxml2 As String
    Dim strScrMnVal As String
    Dim strlogtime As String
    Dim dsnew As New DataSet
    Dim dsobj As New DataSet
    Dim dsapp As New DataSet
    Dim dsby As New DataSet
    Dim dsdraft As New DataSet
    Dim ds As New DataSet
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim dsun As New DataSet
    Dim dt As New DataTable
    Dim TxnFlag As Boolean
    Dim StrMsgParam As String
    Dim strerrmsg1 As String
    Dim strBrID, strPrdID, strAcctID As String
    Dim strmsgparam1 As String
    Dim strmsgparam2 As String
    Dim strerrmsgBR As String
    Dim strLang As String = "en-US"
    Dim StrTxnFlg As String = "N"
    Dim StrRptCode As String
    Dim StrOption As String
    Dim StrCtdBy As String
    Dim StrCtdDt As String
    Dim Operation As String
    Dim UniqueId As String
    Dim ConStr As String
#End Region
    ''' <summary>
    ''' Data and business objects are created once per instance and reused across calls.
    ''' </summary>
    Dim objdal As New DAL_LOANS.DAL_WARENTNASH
    Dim objbl As New BL_LOANS.BL_WARENTNASH
    Dim objxmlmsg As New clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objDB As New DAComCon
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objtheysdll As New StrManip
    Dim objdraft As New DAL_Draft
    Dim objuna As New TTUnAuthorized
    ''' <summary>
    ''' Opens, closes and runs transactions on connections named by strunqid. FnExport uses objDB
    ''' with its own key instead.
    ''' </summary>
    Dim objDATxn As New DAComCon
    Dim objthedll As New StrManip
    Dim objconfig As New CBS_Config
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objbr As New BRValidation.ClsBRValidation
    Dim objReports As New DAL_Report
    Dim objGarranixConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim HeaderCol() As Collection
    Dim DetailDs As New DataSet

#Region " Validate"
    ''' <summary>
    ''' Acts only when the operation tag is "N". For any other mode it returns the array as first
    ''' declared, with all three elements Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim strStDt, strToDt, strTxnCode, strPrdCode, strAccNum, strBrID As String
            Dim i As Integer
            Dim StrResult(2) As String
            Dim strNoOfPrint As String
            Dim strValidate As String
            Dim strResultvalu, strUId As String

            ' Must run before anything else here, because it sets strunqid, strconn, strmode and
            ' strscreenxml from the request.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            ' The connection is named by strunqid, and the Finally block closes it even when an
            ' exception is rethrown.
            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode

                Case "N"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' "-1" from the record validation means the record passed, and only then are
                    ' the claim fields read.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    ' StrResult now refers to the same array as StrLclRet, so writes to StrResult
                    ' below also change StrLclRet.
                    StrResult = StrLclRet
                    ' Rebuilt from the screen XML saved by FnAssgnEvToStr. It must contain the
                    ' SAM_tClaim and TBLCONTROL tables with a row 0.
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    If StrLclRet(0) = "-1" Then
                        strBrID = ds.Tables("SAM_tClaim").Rows(0).Item("Brid").ToString()
                        strStDt = ds.Tables("SAM_tClaim").Rows(0).Item("Fromdate").ToString()
                        strToDt = ds.Tables("SAM_tClaim").Rows(0).Item("Todate").ToString()
                        strTxnCode = ds.Tables("SAM_tClaim").Rows(0).Item("Txntype").ToString()
                        strNoOfPrint = ds.Tables("SAM_tClaim").Rows(0).Item("TotNoPrint").ToString()
                        strPrdCode = ds.Tables("SAM_tClaim").Rows(0).Item("PRDID").ToString()
                        strAccNum = ds.Tables("SAM_tClaim").Rows(0).Item("AcctID").ToString()
                        strValidate = ds.Tables("SAM_tClaim").Rows(0).Item("Validate").ToString()
                        strResultvalu = strTxnCode
                        ' With Validate = "Y" the DAL check runs first. Any other value forces
                        ' status "0", which goes straight to the fetch branch.
                        If strValidate = "Y" Then
                            StrResult = objdal.FnValidChqprint(strunqid, strBrID, strStDt, strToDt, strTxnCode, strNoOfPrint, strPrdCode, strAccNum)
                        Else
                            StrResult(0) = "0"
                        End If
                        ' "1" from the check means it failed. The DAL's text in element 1 becomes
                        ' the V017 message, and the screen is returned unchanged.
                        If StrResult(0) = "1" Then
                            StrResult(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", StrResult(1), "")
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            StrResult(1) = XMLStr
                        Else
                            ' The fetch replaces the whole array. Element 2 carries the fetched
                            ' rows as XML, and elements 0 and 1 are overwritten just below.
                            StrResult = objdal.FnFetchChqprint(strunqid, strBrID, strStDt, strToDt, strTxnCode, strNoOfPrint, strPrdCode, strAccNum, strUId, strResultvalu)
                            StrResult(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                            StrResult(0) = "-1"
                            ' The flag is reset in both tables, so the returned screen carries
                            ' Validate = N. Submitting that screen again skips the check branch.
                            ds.Tables("SAM_tClaim").Rows(0).Item("Validate") = "N"
                            ds.Tables("TBLCONTROL").Rows(0).Item("Validate") = "N"
                            StrResult(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                            ' An empty DataSet document means nothing matched. The result is then
                            ' turned into a V017 message with status "1", built from dsobj rather
                            ' than the modified ds.
                            If StrResult(2) = "<NewDataSet />" Then
                                strerrmsg1 = objthedll.FNReadResource("V017", strLang, "MSG")
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", strerrmsg1, "")
                                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                StrResult(0) = "1"
                                StrResult(1) = XMLStr

                            End If

                        End If
                    Else
                        ' Failed record validation: the V017 text is read in the user's language
                        ' and returned with status "1".
                        strerrmsg1 = objthedll.FNReadResource("V017", strLang, "MSG")
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", strerrmsg1, "")
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrResult(0) = "1"
                        StrResult(1) = XMLStr
                    End If

            End Select

            Return StrResult
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Reads the sequence's next value without advancing it. The declared return type is Object,
    ''' and it returns Nothing when the result table has no rows.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsChqSeq As New DataSet
            Dim dsNewChqSeq As New DataSet
            Dim StrRetAuto As String
            dsChqSeq = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID))
            If dsChqSeq.Tables(0).Rows.Count > 0 Then
                StrRetAuto = dsChqSeq.Tables(0).Rows(0).Item("Value")
                Return StrRetAuto
            End If
            Exit Function
        Catch
            Throw
        Finally


        End Try
    End Function
#Region "fnsetautonum"
    ''' <summary>
    ''' Reads the next value, then asks the sequence to store it. For example, if GetNextValue gives
    ''' "105" and SetNextValue reports Changed "1" with Value "106", "106" is returned. If Changed
    ''' is "0", "105" is returned.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dstest As New DataSet
            Dim dsnewtest As New DataSet
            Dim strretest As String
            dstest = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID))
            If dstest.Tables.Count > 0 Then
                If dstest.Tables(0).Rows.Count > 0 Then
                    strretest = dstest.Tables(0).Rows(0).Item("Value")
                    dsnewtest = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, strretest, strPurpose, , strBrID))
                    If dsnewtest.Tables(0).Rows(0).Item("Changed") <> "0" Then
                        strretest = dsnewtest.Tables(0).Rows(0).Item("Value")
                    End If
                    Return strretest
                End If
            End If
        Catch
            Throw
        Finally
        End Try
    End Function
#End Region

#Region "Functions"

    ''' <summary>
    ''' Scans tables by name and reads the field from row 0 of the first match. A value that is
    ''' blank after trimming is returned as "". Nothing is returned when no table matches.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Try
            Dim i As Integer
            Dim Newvalue As Object

            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    Newvalue = Ds.Tables(i).Rows(0).Item(FieldName)

                    If Len(Trim(Newvalue)) = 0 Then
                        Newvalue = ""
                    End If
                    Return Newvalue
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region " Others "
    ''' <summary>
    ''' The AssetCode read below runs before the mode check, so the record table must have that
    ''' column in every mode. Only mode "D" opens a connection and transaction.
    ''' </summary>
    Public Overloads Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim StrRes(2) As String
            Dim valuecode As Boolean = False
            Dim strxmlstr As String
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            Dim strdeclcode As String = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")
            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                ' TxnFlag stays True until a commit or rollback. The Finally block rolls back
                ' whenever it is still set, which covers both exceptions and a DAL failure that
                ' returns a status other than "-1".
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml)
                strxmlstr = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema
                Dim strIsactv As String = "Y"
                ' strScrMVal carries "OprBrID|Brid", and the active flag is passed as "Y".
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strIsactv, valuecode)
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
                    ' On failure the DAL's returned text replaces the whole message block, and the
                    ' transaction is left for the Finally rollback.
                    StrErrMsg = StrLclRet(1)
                End If
            End If
            ' Rebuilds the screen XML on every path, replacing the XML set inside the success
            ' branch.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRes(1) = StrLclRet(1)
            StrRes(0) = StrLclRet(0)

            Return StrRes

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
    ''' Adds a string column to the first table and sets it in row 0. Columns.Add throws if a column
    ''' with that name already exists.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try

            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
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
    ''' Parses the request twice: once against the screen schema into the entity collections and DS,
    ''' and once into dsEvent to read the event header row.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try

            DS = New DataSet
            Dim dsEvent As New DataSet

            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsEvent, DS, StrErrMsg)

            strScrID = dsEvent.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsEvent.Tables(0).Rows(0).Item("evUsrId")
            ' The operation tag drives the branching in the callers: "N" in FnFetchFrmDB and "D"
            ' in FnDeleteFrmDB.
            strmode = dsEvent.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsEvent.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = dsEvent.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = dsEvent.Tables(0).Rows(0).Item("evDateTime")
            strLang = dsEvent.Tables(0).Rows(0).Item("evUsrBrwLang")
            ' The second table is treated as the record table and the first as the screen table.
            ' The order of tables in the request matters.
            strTblName = DS.Tables(1).TableName
            Dim strscrtblname As String = DS.Tables(0).TableName
            ' The connection key is user, then screen, then date-time concatenated. For example,
            ' "U1", "S9" and "T" give "U1S9T".
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr

            ' The operator branch from the record table and the branch from the screen table are
            ' joined with a pipe, for example "001|002".
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("OprBrID") + "|" + DS.Tables(strscrtblname).Rows(0).Item("Brid")
            strscreenxml = objthedll.FnDSToXML(DS)
            ' Requires a TBLCONTROLDEF table whose row 0 has HDU_PK_ID.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            stropbrid = dsEvent.Tables(0).Rows(0).Item("evBrId")
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region " Auto Gen Reference Code Function "
    ''' <summary>
    ''' Like FnGetAutoNum, but it checks that a table exists before reading. It returns Nothing when
    ''' there is no table or no row.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsCode As New DataSet
            Dim dsNewCode As New DataSet
            Dim StrRetAutoCode As String
            dsCode = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID))
            If dsCode.Tables.Count > 0 Then
                If dsCode.Tables(0).Rows.Count > 0 Then
                    StrRetAutoCode = dsCode.Tables(0).Rows(0).Item("Value")
                    Return StrRetAutoCode
                End If
            End If
        Catch
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' The list is looked up with strunqid as set by the last FnAssgnEvToStr call, and the result
    ''' replaces the shared ds field.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            ds = New DataSet
            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose)
            Return objthedll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Stores the caller's value in the sequence. It returns the value reported by the sequence
    ''' when Changed is not "0", and otherwise returns the caller's value unchanged.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsChkval As New DataSet
            Dim dsNewChkval As New DataSet
            Dim StrRetAutoChkval As String
            dsNewChkval = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, , strBrID))
            If dsNewChkval.Tables(0).Rows(0).Item("Changed") <> "0" Then
                StrRetAutoChkval = dsNewChkval.Tables(0).Rows(0).Item("Value")
            Else
                StrRetAutoChkval = strCurVal
            End If
            Return StrRetAutoChkval

        Catch
            Throw
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Parses the request without calling FnAssgnEvToStr, so no shared key or mode is set. It only
    ''' copies the event's branch into TBLCONTROL.OprBrID and always reports "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim dsTemp As New DataSet
            Dim ArrRet(2) As String

            dsTemp.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsTemp, StrErrMsg, _ScrXmlSchema)
            dsTemp.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ArrRet(0) = "-1"
            ArrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsTemp, StrErrMsg)

            Return ArrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            ' The first parse fills the shared ds. The local screen XML below is built from it
            ' before FnAssgnEvToStr replaces dsobj.
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Dim dsTemp As New DataSet
            Dim ds1 As New DataSet
            Dim dsrul As New DataSet()
            objdal.ScrXmlSchema = _ScrXmlSchema
            ' This local value hides the field of the same name.
            Dim strscreenxml As String = objthedll.FnDSToXML(ds)
            FnAssgnEvToStr(xmlstr, colnEntVar, dsobj)
            strconn = objconfig.GetCnStr

            objDATxn.FuncCreateConnection(strunqid, strconn)

            ' Only the two named button clicks reach the DAL. For those, any status other than
            ' "-1" is returned as "0".
            If ctrlname = "BTNClaimProcess" And Eventname = "ServerClick" Then
                StrRet = objdal.FnFetchClaimDetl(strunqid, strscreenxml)
                If StrRet(0) = "-1" Then
                    StrRet(0) = "-1"
                Else
                    StrRet(0) = "0"
                End If
            End If
            If ctrlname = "BTNClaimProcess_new" And Eventname = "ServerClick" Then
                StrRet = objdal.FnFetchClaimDetl_new(strunqid, strscreenxml)
                If StrRet(0) = "-1" Then
                    StrRet(0) = "-1"
                Else
                    StrRet(0) = "0"
                End If
            End If

            ' For any other control, StrRet keeps whatever earlier calls left in it, and only
            ' element 1 is rebuilt from ds here.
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
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Uses its own header collection and DataSet, and a key built as screen, then user, then
    ''' date-time, which is a different order from FnAssgnEvToStr. The connection is opened and
    ''' closed through objDB.
    ''' </summary>
    Public Function FnExport(ByVal strxml As String, ByVal type As String, Optional ByVal AllowOverride As Boolean = False) As String()


        Dim ds As New DataSet
        Try
            Dim i As Integer
            Dim strOPBrID As String
            objxmlmsg.FuncGetXMLString(strxml, HeaderCol, DetailDs, StrErrMsg)
            strScrID = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")

            UniqueId = strScrID + StrCtdBy + StrCtdDt
            ConStr = objGarranixConfig.GetCnStr
            objDB.FuncCreateConnection(UniqueId, ConStr)
            ' The request is wrapped in a ROOTNODE element before being passed to the DAL, and the
            ' DAL's array is returned as it is.
            strxml = "<ROOTNODE>" & strxml & "</ROOTNODE>"
            StrRet = objdal.FnExport(UniqueId, strxml, StrCtdBy, StrCtdDt, type)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objDB.FuncCloseConnection(UniqueId)
        End Try
    End Function

End Class
