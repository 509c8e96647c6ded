#Region "Imports"
Imports System
Imports WELNONOFRW.FRW.TTDeveloper
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.DAL_WELNONO
Imports WELNONO.BL_Loans
Imports WELNONO.DAL_Loans

#End Region

Partial Public Class OM_AcctSchDetl

#Region "Variable Declaration"

#End Region


#Region "Object Creation"
#End Region

#Region "Handling Special Task/Group Task"
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''   This function is written for place the code for To Enble/Disabled Controls,to Make Control as visibale/Invisible
    ''' <summary>
    ''' For Common Methods and General purpose methods, This function is required
    ''' </summary>
    ''' <param name="ds">Data Set Object with Control Details (TblOMtask)</param>
    ''' <remarks>After Initial, To Enable/Disable or Visible/Invisible the Display controls, this function is re-facted for more functionality</remarks>
    '''  
    Private Function FNHideTsk(ByVal ds As DataSet)
        'While Initiating EV (Process Start), after completion of Initial function control as you wish.
        If (ds.Tables("LON_tAcctSchDetl").Rows(0).Item("PurPose") = "Foreclosure" Or ds.Tables("LON_tAcctSchDetl").Rows(0).Item("PurPose") = "Regularise") Then

            ' Arguments are in the order enable, visible, read-only, row-hide, clear and
            ' focus. For these two purposes the two buttons are shown but disabled and
            ' read-only, and the revision fields below are enabled but hidden along with their
            ' rows. Any other purpose adds no rows. Row 0 of LON_tAcctSchDetl must exist.
            FnTaskGroup(ds, "BTNRepSch", "n", "y", "y", "n", "n", "", True)
            FnTaskGroup(ds, "BTNRepayCalc", "n", "y", "y", "n", "n", "", True)

            FnTaskGroup(ds, "LBLRevLnAmt", "y", "n", "n", "y", "n", "", True)
            FnTaskGroup(ds, "LBLTmpRevDays", "y", "n", "n", "y", "n", "", True)
            FnTaskGroup(ds, "LBLTmpRevMon", "y", "n", "n", "y", "n", "", True)
            FnTaskGroup(ds, "LBLRevExpDate", "y", "n", "n", "y", "n", "", True)
            FnTaskGroup(ds, "CBORevIntVariance", "y", "n", "n", "y", "n", "", True)
            FnTaskGroup(ds, "TTNRevIntVarRate", "y", "n", "n", "y", "n", "", True)
            FnTaskGroup(ds, "TTNExtendAmt", "y", "n", "n", "y", "n", "", True)
            FnTaskGroup(ds, "TTNExtendedDays", "y", "n", "n", "y", "n", "", True)
            FnTaskGroup(ds, "TTNExtendedMonths", "y", "n", "n", "y", "n", "", True)

        ElseIf (ds.Tables("LON_tAcctSchDetl").Rows(0).Item("PurPose") = "ROIChange") Then
            FnTaskGroup(ds, "LBLRevLnAmt", "y", "n", "n", "y", "n", "", True)
            FnTaskGroup(ds, "LBLTmpRevDays", "y", "n", "n", "y", "n", "", True)
            FnTaskGroup(ds, "LBLTmpRevMon", "y", "n", "n", "y", "n", "", True)
            FnTaskGroup(ds, "LBLRevExpDate", "y", "n", "n", "y", "n", "", True)
            FnTaskGroup(ds, "TTNExtendAmt", "y", "n", "n", "y", "n", "", True)
            FnTaskGroup(ds, "TTNExtendedDays", "y", "n", "n", "y", "n", "", True)
            FnTaskGroup(ds, "TTNExtendedMonths", "y", "n", "n", "y", "n", "", True)
            ' This branch differs from the one above in three ways: CHKEmiRevision is also
            ' hidden, CBORevIntVariance and TTNRevIntVarRate get no row, and the buttons are
            ' not read-only.
            FnTaskGroup(ds, "CHKEmiRevision", "y", "n", "n", "y", "n", "", True)
            FnTaskGroup(ds, "BTNRepSch", "n", "y", "n", "n", "n", "", True)
            FnTaskGroup(ds, "BTNRepayCalc", "n", "y", "n", "n", "n", "", True)
        End If
    End Function
    ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

#End Region

#Region "Initial Page Load processing"
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''   This function is written for setting the values to controls, based on parameters given in XML message to 
    ''   middle layer.
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' <summary>
    ''' This function is written for setting the values to controls, based on parameters given in XML message to
    ''' middle layer.
    ''' </summary>
    ''' <param name="XMLStr">String parameter which consists the calling methodname</param>
    ''' <returns>Returns XMLMessage for page initial to FrontEnd</returns>
    ''' <remarks>This is Default Constructor in WelnoNo for Process IntegratedEntry (Initial/Repeater &amp; action) 
    '''  function to be handle.  
    ''' </remarks>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrInit() As String                                           'Holds Return value of Init 
            StrInit = New String(2) {}

            '------ For initial PageLoad Data
            dsobj = New DataSet
            ' The first parse uses the screen schema and fills ColnEntVar and ds with the
            ' screen data. The second fills dscoln with the event values, such as evBrId and
            ' evBusnsDt, that are read below.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, dscoln, dsOM, StrErrMsg)

            'Note: To Assign value from webconfig to controls, then assign it with namespace with object name (InitPage())

            ds.Tables("TBLCONTROL").Rows(0).Item("BusnsDate") = dscoln.Tables(0).Rows(0).Item("evBusnsDt")
            ' The operating branch and the revision's branch both come from the event's
            ' branch, and the revision date defaults to the business date.
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = dscoln.Tables(0).Rows(0).Item("evBrId")
            ds.Tables("LON_tAcctSchDetl").Rows(0).Item("BrID") = dscoln.Tables(0).Rows(0).Item("evBrId")
            ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate") = dscoln.Tables(0).Rows(0).Item("evBusnsDt")

            'Note: To get the updated InnerText value from dataset, deparse it to XMLMessage using FuncSetXMLString()
            StrInit(0) = "-1"
            ' Only the first two of the three slots are filled. "-1" in slot 0 is the success
            ' flag used across this class, and slot 1 is the screen XML rebuilt from ds with
            ' the values set above.
            StrInit(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            '------ For initial PageLoad Data
            Return StrInit
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Other Basic Function"
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        ' This local ds hides the class field of the same name, so the parsed event values
        ' land here and not in the screen dataset.
        Dim ds As New DataSet
        Dim evds As DataSet
        Dim value As Collection = New Collection()
        Dim VCoLc As Collection
        VCoLc = New Collection()
        Try
            evds = New DataSet
            objXMLMsg.FuncGetXMLString(strxml, ds, evds, StrErrMsg)
            strUsrID = ds.Tables(0).Rows(0).Item("evUsrId")
            strScrID = ds.Tables(0).Rows(0).Item("evMnuId")
            strunqdt = ds.Tables(0).Rows(0).Item("evDateTime")
            strunqdt = Replace(strunqdt, " ", "")
            ' Built the same way as strUnqID in FnAssgnEvToStr: user id, then menu id (kept
            ' here in strScrID), then evDateTime with its spaces removed. This overwrites the
            ' shared strUsrID, strScrID, strunqdt and strUnqID fields.
            strUnqID = strUsrID + strScrID + strunqdt
            evds = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, value, VCoLc)
            Return objthedll.FnDSToXML(evds)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Application Specific function use for Method specific operation"

#Region "Delete Processing"
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''   This function is written for set deparse dataset objet(DSobject) to XML Message before delete operation in DB
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' <summary>
    ''' In business layer, set deparse dataset objet(DSobject) to XML Message before delete operation in DB
    ''' </summary>
    ''' <param name="strXmlMsg">Xml Message with method caption name</param>
    ''' <returns>Return as String array type , loacte index value of 1, contains Application Error/ Reference Messages </returns>
    ''' <remarks>In Busess layer, Xml Message are Deparsed to DataSet object to DataSets, call respective delete function,
    ''' with the DataSets objects passed as arguments and return the flag and string values(Array values).
    '''  </remarks>
    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            StrRet(0) = "-1"

            'Assign required event values(Key/User Defined) to String variables
            FnAssgnEvToStr(strXmlMsg, ColnEntVar, dsobj)

            'Open the Transaction
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            ' Set right after the transaction begins, so the Finally block rolls back if any
            ' later step throws.
            TxnFlag = True

            Dim dsLcl As New DataSet
            ' Key values are read from a copy rebuilt from StringXml, that is, row 0 of
            ' LON_tAcctSchDetl as parsed from the request.
            dsLcl = objthedll.FnXMLToDS(StringXml, "")

            Dim BrId, PrdId, AcctId, RevID As Object

            BrId = dsLcl.Tables("LON_tAcctSchDetl").Rows(0).Item("BrID")
            PrdId = dsLcl.Tables("LON_tAcctSchDetl").Rows(0).Item("PrdID")
            AcctId = dsLcl.Tables("LON_tAcctSchDetl").Rows(0).Item("AcctID")
            RevID = dsLcl.Tables("LON_tAcctSchDetl").Rows(0).Item("RevID")

            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLcl, StrErrMsg)

            'Call the Function based on operation tag (Switch Case)
            Select Case strOPRTN
                'If operator want to delete enter data          
                Case "D"
                    'Code added for checking whether Un-Authorised records are requested for modify or delete
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnRecValdtn(strXML)
                    If StrLclRet(0) = "-1" Then
                        ' Unauthorised records for this key are removed before the schedule
                        ' row itself. strScrMVal has the form BrID|PrdID|AcctID|RevID.
                        StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objDAL.FnDelAcctSchdetl(strUnqID, strMnuID, strXML, strOPRTN, BrId, PrdId, AcctId, RevID, strlang)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg
                            Else
                                StrErrMsg = StrLclRet(1)
                                ' The delete failed, so its message is kept and the flag is
                                ' forced to "0"; the transaction is then rolled back below.
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        'Checking has been given whether record beig attempted to modify or delete is the latest.
                        StrLclRet(0) = objDAL.FnAcctSchseditChk(strUnqID, BrId, PrdId, AcctId, RevID)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objDAL.FnDelAcctSchdetl(strUnqID, strMnuID, strXML, strOPRTN, BrId, PrdId, AcctId, RevID, strlang)
                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        Else
                            ' The record failed the up-to-date check, so nothing is deleted
                            ' and V099 is added to the messages.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objthedll.FNReadResource("V099", strlang, "MSG"), "")
                        End If
                    End If

                    'Rollback or Commit the transaction based in StrRet flag
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If
                    StrRet(0) = StrLclRet(0)

            End Select
            ' The reply is rebuilt from dsobj, the request data parsed by FnAssgnEvToStr,
            ' together with all messages gathered in StrErrMsg. This overwrites any text put
            ' in StrLclRet(1) above.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

            ' StrRet(0) is the delete's own result ("-1" when it was done).
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' TxnFlag is still True only when the transaction was begun but neither committed
            ' nor rolled back. That happens after an exception, or when strOPRTN is not "D",
            ' and the work is rolled back here. The connection is closed in every case.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#End Region

#Region "Set Task/Group Task"
    ''' <summary>
    ''' Fills one TBLOMTASK row that tells the screen how to treat control CtlID: the enable,
    ''' visible, read-only, row-hide and clear flags ("y" or "n"), and the control to focus.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Dim MaxCtlInd As Integer
        Dim dtrow As DataRow
        Try
            MaxCtlInd = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            ' With IsNewDataRow the target index equals the current row count, so the check
            ' below always holds and a new row is always appended and filled. Without it, the
            ' last existing row is overwritten, and an empty TBLOMTASK gives index -1 and
            ' fails.
            If IsNewDataRow Then
                MaxCtlInd = MaxCtlInd + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= MaxCtlInd Then
                    dtrow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dtrow)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(MaxCtlInd).Item("CTLID") = CtlID
            ' An omitted Char flag is Nothing, that is Chr(0), and is written as "" rather
            ' than left unchanged. For example, FnTaskGroup(ds, "X", "n") writes ENABLE "n"
            ' and "" to every other flag column.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(MaxCtlInd).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(MaxCtlInd).Item("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(MaxCtlInd).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(MaxCtlInd).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(MaxCtlInd).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(MaxCtlInd).Item("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(MaxCtlInd).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(MaxCtlInd).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(MaxCtlInd).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(MaxCtlInd).Item("CLEARCTL") = ""
            End If
            ' For strings Nothing equals "", so an omitted FocusToCtlID and an empty one both
            ' write "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(MaxCtlInd).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(MaxCtlInd).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        Finally
            'Nothing to do here
        End Try
    End Function
#End Region

#Region "Database Null Check"
    Public Function FnChkDBNull(ByVal strValue, ByVal StrType)
        Try
            ' The type name is matched ignoring case and surrounding spaces. DBNull becomes ""
            ' for String and 0 for the listed numeric types; other type names get no
            ' substitute.
            Select Case UCase(Trim(StrType))
                Case UCase("String")
                    If IsDBNull(strValue) Then
                        strValue = ""
                    End If
                Case UCase("Int16"), UCase("Int32"), UCase("Int64"), UCase("Double")
                    If IsDBNull(strValue) Then
                        strValue = 0
                    End If
            End Select

            ' Line breaks are removed and the result is trimmed, so the value always comes
            ' back as text. For example, "  12" & vbCrLf gives "12", and DBNull with "int32"
            ' gives "0".
            strValue = Replace(strValue, vbCrLf, "")
            strValue = Replace(strValue, vbCr, "")
            strValue = Replace(strValue, vbLf, "")
            strValue = Trim(strValue)
            Return (strValue)
        Catch
            Throw
        End Try

    End Function
#End Region

#Region "Private Functions - Use for specific method"
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''   This function is written for FnAssgnEvToStr common basic calling process use in application specific method
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' <summary>
    ''' Common basic calling process use in application specific method
    ''' </summary>
    ''' <param name="strXML">String parameter which consists the calling methodname</param>
    ''' <returns></returns>
    ''' <remarks>This is called from publicMethod in this current class of methodname (ex. AddtoDB, fetchfromDB,etc.), 
    ''' that contains commonly used codes (Esp next two statement initialisation)
    ''' and can be modified to individual method 
    ''' </remarks>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            ' DS is passed ByRef, so the caller's variable is replaced with a fresh dataset
            ' filled here.
            DS = New DataSet
            Dim dsev As New DataSet
            Dim dsOM As New DataSet

            'Note: Parse the XML Message object to DataSet Object using FuncGetXMLString()
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXML, dsev, dsOM, StrErrMsg)

            'Note: Pass dataset Event datas to String value by name
            strUsrID = dsev.Tables(0).Rows(0).Item("evUsrId")
            strScrID = dsev.Tables(0).Rows(0).Item("evScrId")
            strOPRTN = dsev.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsev.Tables(0).Rows(0).Item("evMnuId")
            ' Both log-date fields hold the event date-time as day-month-year, and CDate
            ' throws if evDateTime is not a valid date.
            strLogDt = Format(CDate(dsev.Tables(0).Rows(0).Item("evDateTime")), "dd-MM-yyyy")  'convert the event datetime into dd-MM-yyyy
            strLogDate = Format(CDate(dsev.Tables(0).Rows(0).Item("evDateTime")), "dd-MM-yyyy")  'convert the event datetime into dd-MM-yyyy
            strunqdt = dsev.Tables(0).Rows(0).Item("evDateTime")
            strunqdt = Replace(strunqdt, " ", "")

            'Note: Event Key and User Defined value, filling into dataset and String Xml variables
            strTblName = DS.Tables(0).TableName
            ' This fails if the first table has no RevID column; otherwise strKyFlds holds
            ' just "RevID".
            strKyFlds = DS.Tables(0).Columns("RevID").ColumnName
            ' This key has the form BrID|PrdID|AcctID|RevID and is taken from row 0; it is
            ' used to find unauthorised records. The first table, TBLCONTROLDEF and TBLCONTROL
            ' must each hold at least one row.
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("PrdID") + "|" + DS.Tables(strTblName).Rows(0).Item("AcctID") + "|" + DS.Tables(strTblName).Rows(0).Item("RevID")
            strprdid = DS.Tables(strTblName).Rows(0).Item("PrdID")
            stracctid = DS.Tables(strTblName).Rows(0).Item("AcctID")
            revid = DS.Tables(strTblName).Rows(0).Item("RevID")
            strbrid = DS.Tables(strTblName).Rows(0).Item("BrID")
            strpurpose = DS.Tables(strTblName).Rows(0).Item("PurPose")
            ' StringXml is a snapshot of DS at this point, and FnDeleteFrmDB reads its key
            ' values back from it.
            StringXml = objthedll.FnDSToXML(DS)
            strConn = objBConfg.GetCnStr
            ' Identifies this request's connection and transaction in the DAComCon calls. For
            ' example, user "U1" and menu "M9" give "U1M9" followed by the date-time without
            ' spaces.
            strUnqID = strUsrID + strMnuID + strunqdt
            strpkid = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strlang = dsev.Tables(0).Rows(0).Item("evUsrBrwLang")
            StrOprBrID = dsev.Tables(0).Rows(0).Item("evBrId")
            strDispFlds = DS.Tables("TBLCONTROL").Rows(0).Item("AcctName")

        Catch ex As Exception
            Throw
        End Try
    End Function
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''   This function is written for setting the controls value from table. Tis function is used to either update
    ''   value in dataset or change InnerText value in collection so that while Deparse, XML will contain the new 
    ''   values.
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' <summary>
    ''' This function is written for setting the controls value from table. Tis function is used to either update
    ''' value in dataset or change InnerText value in collection so that while Deparse, XML will contain the new 
    ''' values.
    ''' </summary>
    ''' <param name="ItemName">Item Name to be changed</param>
    ''' <param name="ItemValue">New value of ItemName</param>
    ''' <param name="Uppend">True - If the ItemValue is appended to old value, 
    ''' False - If old value is to be replaced by ItemValue</param>
    ''' <remarks>In the collection object, if the collection item's name is ItemName then the innertext value of the item is 
    ''' appended with ItemValue if Uppend is true otherwise the value is replaced.
    ''' </remarks>
    Private Function FnChangeColValues(ByVal ItemName As String, ByVal ItemValue As String, Optional ByVal Uppend As Boolean = False)
        Dim Cnt As Integer
        Dim KeepVal As Object
        Try
            ' Every entry whose NAME matches is changed, not only the first.
            For Cnt = 0 To UBound(ColnEntVar)
                If ColnEntVar(Cnt).Item("NAME") = ItemName Then
                    KeepVal = ColnEntVar(Cnt).Item("INNERTEXT")
                    ' A Collection item cannot be reassigned in place, so INNERTEXT is removed
                    ' and re-added under the same key. With Uppend, an old text value "A" and
                    ' an ItemValue of "B" give "AB".
                    ColnEntVar(Cnt).Remove("INNERTEXT")
                    If Uppend Then
                        ColnEntVar(Cnt).Add((KeepVal + ItemValue), "INNERTEXT")
                    Else
                        ColnEntVar(Cnt).Add(ItemValue, "INNERTEXT")
                    End If
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''   This function is written for adding anf setting value to Dataset
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' <summary>
    ''' This function is written for adding anf setting value to Dataset
    ''' </summary>
    ''' <param name="DSet">Dataset to be added</param>
    ''' <param name="ItmName">Name of the item</param>
    ''' <param name="ItmVal">Value to be added for the item</param>
    ''' <remarks>This function is help in adding new column with name of ItmName and value of ItmVal. After adding new 
    ''' column, value(ItmVal) is set to the new column for row 0 of first table in the data set.
    ''' </remarks>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            ' Columns.Add throws if a column of this name already exists, so each name can be
            ' added only once per table. Row 0 must already exist.
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Property - Use to retrieve or set value"
    ''' <summary>
    ''' ScrXmlCaption is storing xml String, while initialising.
    ''' </summary>
    ''' <value>ScrXmlCaption</value>
    ''' <returns>ScrXmlCaption is a string varible</returns>
    ''' <remarks>ScrXmlCaption is stores string temporary value, that is available as long as the object of 
    ''' that class exists.
    ''' </remarks>  
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    ''' <summary>
    ''' ScrXmlSchema is storing xml schema, while initialising.
    ''' </summary>
    ''' <value>ScrXmlSchema</value>
    ''' <returns>ScrXmlSchema is a string varible</returns>
    ''' <remarks>ScrXmlSchema stores string temporary value, that is available as long as the object of
    ''' that class exists.
    ''' </remarks>   
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            ' This schema is passed to FuncGetXMLString in FnInitPage and FnAssgnEvToStr and
            ' to the business layer before validation, so it must be set before those calls.
            _ScrXmlSchema = value
        End Set
    End Property
    ''' <summary>
    ''' Parent Screen ID for current page
    ''' </summary>
    ''' <value>ParentScrId</value>
    ''' <returns>ParentScrId is a string varible</returns>
    ''' <remarks>ParentScrId stores string temporary value, that is available as long as the object of
    ''' that class exists.
    ''' </remarks>   
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' Parent Menu ID for current page
    ''' </summary>
    ''' <value>ParentMnuId</value>
    ''' <returns>ParentMnuId is a string varible</returns>
    ''' <remarks>ParentMnuId stores string temporary value, that is available as long as the object of
    ''' that class exists.
    ''' </remarks>   
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' Parent screen xml data
    ''' </summary>
    ''' <value>ParentXML</value>
    ''' <returns>ParentXML is a string varible</returns>
    ''' <remarks>ParentXML stores string temporary value, that is available as long as the object of
    ''' that class exists.
    ''' </remarks>   
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(value As String)
            _ParentXML = value
        End Set
    End Property
#End Region

End Class
