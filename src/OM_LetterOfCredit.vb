' Serves one letter-of-credit screen on the server. Each public entry point takes the screen's XML
' and unpacks it into the dataset ds and the event collection ColnEntVar. It then opens a
' connection keyed by strUnqID, acts on the operation tag from evOprtnTag, and returns a string
' array: element 0 is "-1" on success and element 1 is the screen XML rebuilt with any messages.
' New and changed records pass through a pending-approval queue keyed by strScrMVal, which joins
' the branch, product and account with "|", and approval copies the queued snapshot into the
' letter table. Customer and beneficiary addresses travel as XML in hidden TBLCONTROL fields and
' are saved as ITEMDET tables beside the letter, while the remaining functions build client
' scripts, control-state rows and sequence numbers.
#Region "Imports............"
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports BusinessLogic
Imports DataAccess
Imports Operations
Imports BL_Loans
Imports DAL_Loans
Imports DAL_WELNONO
Imports WELNONOFRW.FRW
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.CBS_Config
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTErrorLogWriter
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.DAL_Address
Imports WELNONOFRW.FRW.TTUnAuthorized

#End Region

''' <summary>
''' All request state lives in fields that every entry point overwrites, so calls on one instance
''' share ds, the key strings and the message buffer; two calls running at once on the same instance
''' would overwrite each other's values.
''' </summary>
Public Class OM_LetterOfCredit

#Region " Private Declarations "

    Private strXML As String
    Private strMode As String

    ''' <summary>
    ''' FnSetToDB declares locals named dsAddrs and dsBenAddrs, so the address tables it builds go
    ''' into those locals, not into these fields.
    ''' </summary>
    Private dsAddrs As New DataSet
    Private dsBenAddrs As New DataSet

    Private strScrID As String
    Private strUsrID As String
    Private strOPRTN As String
    Private strTempLink As String
    Private strBusnDt As String
    Private strlang As String
    Private strMnuID As String
    Private strLogDt As String
    Private strLogDate As String
    ''' <summary>
    ''' evDateTime with its spaces removed; FnAssgnEvToStr and FnRtnListItem append it to the user
    ''' and menu IDs to form strUnqID.
    ''' </summary>
    Private strunqdt As String
    Private strKeyID As String
    ''' <summary>
    ''' The screen dataset serialized by FnAssgnEvToStr after BusinessDt is stamped; the create path
    ''' and FnDeleteFrmDB rebuild their working dataset from it rather than from the raw request.
    ''' </summary>
    Private StringXml As String
    Private strKyFlds As String
    Private strScrMVal As String
    Private strTblName As String
    Private strCusID As String
    Private strCusBrID As String
    Private strConn As String
    ''' <summary>
    ''' Key passed to the data-access calls to name the connection and transaction they share, so
    ''' opening, committing and closing must use the same value. Most entry points rebuild it from
    ''' user ID, screen ID and the raw timestamp, while FnAssgnEvToStr and FnRtnListItem use user
    ''' ID, menu ID and the timestamp without spaces; FnDeleteFrmDB relies on FnAssgnEvToStr alone
    ''' and so uses the latter form.
    ''' </summary>
    Private strUnqID As String
    Private strpkid As String
    Private intretval As Integer
    Private colParam As Collection
    ''' <summary>
    ''' Event variables of the request, one Collection per variable with NAME and INNERTEXT entries
    ''' as FnChangeColValues reads them; filled by FuncGetXMLString and read through
    ''' FnRtnEntColValue.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private dsobj As DataSet = New DataSet
    Private retval() As String
    Private tranmode1 As Boolean
    Private tranmode2 As Boolean
    ''' <summary>
    ''' Each is declared with upper bound 2, so it has three slots; slot 0 holds the status, where
    ''' "-1" means success, and slot 1 the XML. StrRet is the array the public methods return.
    ''' </summary>
    Private StrRet(2), strRetLcl(2), strRetLcl1(2) As String
    Private dsrow As DataRow
    Private objAdds As New DAL_Address
    Private StrLclRet(2) As String
    Private strscreenxml As String
    ''' <summary>
    ''' True while a transaction may be open. FnSetToDB and FnDeleteFrmDB roll back in their Finally
    ''' blocks when it is still set, so each commit or rollback path clears it, and a path that
    ''' leaves it True is rolled back on exit.
    ''' </summary>
    Private TxnFlag As Boolean = False
    Private StrOprBrID As String

    Private strDispFlds As String
    Private _ScrXmlCaption As String
    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Starts as an empty ERRMSG element; FuncAppendMessage adds coded messages to it and
    ''' FuncSetXMLString embeds it in each response. Some paths replace it with a callee's message
    ''' text instead of appending.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema, _ParentMnuId, _ParentScrId, _ParentXML As String
    Private objBL As New BL_Loans.BL_LetterOfCredit
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objDAL As New DAL_Loans.DAL_LetterOfCredit
    ''' <summary>
    ''' objthedll converts between XML and datasets and reads message texts by code and language for
    ''' the whole class.
    ''' </summary>
    Private objthedll As New TTDeveloper.StrManip
    ''' <summary>
    ''' Holds the connections and transactions, each looked up by strUnqID.
    ''' </summary>
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objDraft As New TTDraft.DAL_Draft
    Private objXMLMsg As New TTXMLMessage.clsXMLMessage
    Private objDALBS As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Issues and checks account numbers through GetNextValue and SetNextValue.
    ''' </summary>
    Private objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
    Private objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' Every pending-queue step goes through objuna: checking whether a menu needs approval,
    ''' inserting, approving, rejecting and deleting queued snapshots.
    ''' </summary>
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Private objtll As New TTDeveloper.StrManip
    Private objsys As New DAL_WELNONO.clsWELNONO

    Private dsnew As New DataSet
    Private strlnkid As String
    Private ds As New DataSet
    Private dsun As New DataSet
    Private str1(), strauth() As String
    Private dsmod As New DataSet
    Private dt As New DataTable
    Private retstr As String

    Private dssel As New DataSet
    Private dsGroupID As New DataSet

    Private strsel() As String
    Private strhis() As String
    Private dshis As DataSet
    Private brid As String
    Private acctid As String
    Private prdid As String

    Private strdrft() As String
    Private dsdrft As New DataSet
    Private dsdrftest As New DataSet
    Private dsTmp As New DataSet
    Private retvalhis(), retvalun(), retvaldr() As String
    Private strretval, app, sedit, str As String
    Private inthist As Integer
    Private collid As String
    Private i As Integer
    Private strchkapp() As String
    Private dscollatdetl As New DataSet
    Private strdoc As String
    Private dscollatdoc As New DataSet
    Private strunauth As String
    Private dsdoc As New DataSet
    Private dtdoc As DataTable
    Private strdet As String
    Private dstest As New DataSet
    Private strun As String
    Private dsmodun As New DataSet
    Private j As Integer
    Private drflds As DataRow
    Private dsOM As New DataSet
    Private ds1 As New DataSet
    Private strapp As String
    Private strtest() As String
    Private dsapp As New DataSet
    Private msgid As String
    Private intcnt As Integer
    Private dschkapp As New DataSet
    Private dr As DataRow
    Private dstemp As New DataSet

    Private dscoln As New DataSet
    Private ctrlname As String
    Private dsRetVal As New DataSet
    Private dsRetVal1 As New DataSet
    Private dsAddrstmp As New DataSet
    Private Ret(2) As String
    ''' <summary>
    ''' strAcctID here is the field; the modify fetch and FnChkRtnDS declare locals of the same name
    ''' that hide it.
    ''' </summary>
    Private strUID, strBrID, strPrdID, strAcctID, XMLSchema As String
    Private strGroupID(2) As String
#End Region

#Region " Fetch Procedure "

    ''' <summary>
    ''' Loads what the screen shows before an edit. N checks the key and issues a new account
    ''' number, M merges the stored letter and its addresses into the screen, and U returns the
    ''' snapshot waiting in the pending queue.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverRide As Boolean = False) As String()
        Try
            Dim dsImportfile As DataSet = New DataSet
            ' Fills ds, ColnEntVar, dscoln and most key fields; the lines below read several of
            ' them again from the event collection.
            FnAssgnEvToStr(XMLStr, ColnEntVar, ds)

            ' strlnkid takes the screen's HDU_PK_ID, the same column the pending view uses to find
            ' the queued snapshot.
            strlnkid = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            objBL.ScrXmlSchema = _ScrXmlSchema
            objBL.ScrXmlCaption = _ScrXmlCaption
            ' Parses the request again with _ScrXmlSchema; objBL receives the same schema and
            ' caption just above, before FnKeyFieldValdtion runs.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            StrOprBrID = ds.Tables("TBLCONTROL").Rows(0)("OprBrid")
            strBrID = ds.Tables("LON_tLCCreation").Rows(0)("BrID")
            strPrdID = ds.Tables("LON_tLCCreation").Rows(0)("PrdID")
            ' Here strUnqID joins user, screen and evDateTime with spaces kept, replacing the form
            ' FnAssgnEvToStr set; the connection opened below and closed in Finally both use this
            ' value.
            strUnqID = strUID & strScrID & strLogDt

            ' Record key used for addresses and the pending queue: BrID "01", PrdID "LC" and
            ' AcctID "123" give "01|LC|123".
            strScrMVal = ((ds.Tables("LON_tLCCreation").Rows(0)("BrID")) + ("|"))
            strScrMVal = strScrMVal & (ds.Tables("LON_tLCCreation").Rows(0)("PrdID")) & "|"
            strScrMVal = strScrMVal & (ds.Tables("LON_tLCCreation").Rows(0)("AcctID"))
            strConn = objBbkConfig.GetCnStr
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            ' No transaction is begun in FnFetchFrmDB; its Finally closes the connection without
            ' reading this flag.
            TxnFlag = True
            Select Case strOPRTN
                ' New letter: any status from FnKeyFieldValdtion other than "-1" becomes a "0"
                ' response carrying its message, while "-1" issues an account number and fills
                ' default values.
                Case "N"

                    StrRet = objBL.FnKeyFieldValdtion(strUnqID, XMLStr)
                    ' The validation's XML refills ds and ColnEntVar before either branch edits
                    ' them.
                    objXMLMsg.FuncGetXMLString(StrRet(1), ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

                    If (StrRet(0) <> "-1") Then
                        Me.StrErrMsg = StrRet(1)
                        ' BusinessDt comes from dscoln, which FnAssgnEvToStr filled from the same
                        ' request.
                        ds.Tables("TBLCONTROL").Rows(0)("BusinessDt") = dscoln.Tables(0).Rows(0)("evBusnsDt")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        StrRet(0) = "0"
                    Else
                        ' FnGenID asks objSeqGen for the next value, passing the product ID as
                        ' purpose together with the branch.
                        ds.Tables("LON_tLCCreation").Rows(0)("AcctID") = FnGenID(strUnqID, strPrdID, strBrID)
                        ' A new letter is dated with the business date, not the log timestamp.
                        ds.Tables("LON_tLCCreation").Rows(0)("DateofIssue") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                        ' Customer address starts read-only and beneficiary address editable;
                        ' these flags reach the address dialog through the scripts built in
                        ' FnCallFrmUIEvent.
                        ds.Tables("TBLCONTROL").Rows(0)("CusAddressRdOnly") = "Y"
                        ds.Tables("TBLCONTROL").Rows(0)("BenAddressRdOnly") = "N"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    End If
                    Return StrRet

                ' Modify view: loads the stored letter, copies its fields over the screen's, then
                ' loads the addresses that belong with it.
                Case "M"
                    strMode = "Modify"
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    objBL.ScrXmlSchema = _ScrXmlSchema

                    Dim strAcctID As String = ds.Tables("LON_tLCCreation").Rows(0)("AcctID")
                    ' Status "0" means nothing was found for the branch, product and account; the
                    ' response is then "1" with V017.
                    StrLclRet = objDAL.FnLCFetchRec(strUnqID, strBrID, strPrdID, strAcctID)

                    If (StrLclRet(0) = "0") Then
                        ' The message text is read for "en-US" here, while the save paths pass
                        ' strlang.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", "en-US", "MSG"), "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    Else
                        StrLclRet(0) = "-1"

                        Try
                            Dim cusDskLcl As New DataSet
                            Dim cusDSLcl As New DataSet
                            ' The first table of the fetched XML is renamed to LON_tLCCreation so
                            ' the named reads below find it; if the XML yields no table, Tables(0)
                            ' on the empty cusDSLcl throws and the Catch rethrows.
                            cusDskLcl = objthedll.FnXMLToDS(StrLclRet(1), "")
                            If cusDskLcl.Tables.Count > 0 Then
                                cusDSLcl = cusDskLcl.Copy
                            End If
                            cusDSLcl.Tables(0).TableName = "LON_tLCCreation"

                            ' Only the listed fields are copied; other columns of the screen row
                            ' keep the request's values.
                            ds.Tables("LON_tLCCreation").Rows(0)("CustName") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("CustName")
                            ds.Tables("LON_tLCCreation").Rows(0)("CustomerID") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("CustomerID")
                            ds.Tables("LON_tLCCreation").Rows(0)("BenName") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("BenName")
                            ds.Tables("LON_tLCCreation").Rows(0)("BenCharges") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("BenCharges")
                            ds.Tables("LON_tLCCreation").Rows(0)("BenBankCredit") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("BenBankCredit")
                            ds.Tables("LON_tLCCreation").Rows(0)("TypeOfLC") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("TypeOfLC")
                            ds.Tables("LON_tLCCreation").Rows(0)("DateofIssue") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("DateofIssue")
                            ds.Tables("LON_tLCCreation").Rows(0)("ExpiryDate") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("ExpiryDate")
                            ds.Tables("LON_tLCCreation").Rows(0)("Place") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("Place")
                            ds.Tables("LON_tLCCreation").Rows(0)("Country") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("Country")
                            ds.Tables("LON_tLCCreation").Rows(0)("Amount") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("Amount")
                            ds.Tables("LON_tLCCreation").Rows(0)("Variation") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("Variation")
                            ds.Tables("LON_tLCCreation").Rows(0)("Creditavailwith") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("Creditavailwith")
                            ds.Tables("LON_tLCCreation").Rows(0)("Creditavailby") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("Creditavailby")
                            ds.Tables("LON_tLCCreation").Rows(0)("Usance") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("Usance")
                            ds.Tables("LON_tLCCreation").Rows(0)("DraftsToBeDrawn") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("DraftsToBeDrawn")
                            ds.Tables("LON_tLCCreation").Rows(0)("Deferredpayment") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("Deferredpayment")
                            ds.Tables("LON_tLCCreation").Rows(0)("Partialshipment") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("Partialshipment")
                            ds.Tables("LON_tLCCreation").Rows(0)("Transshipments") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("Transshipments")
                            ds.Tables("LON_tLCCreation").Rows(0)("Shipmentfrom") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("Shipmentfrom")
                            ds.Tables("LON_tLCCreation").Rows(0)("Shipmentto") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("Shipmentto")
                            ds.Tables("LON_tLCCreation").Rows(0)("LatestShipDt") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("LatestShipDt")
                            ds.Tables("LON_tLCCreation").Rows(0)("GoodsDescription") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("GoodsDescription")
                            ds.Tables("LON_tLCCreation").Rows(0)("Documents") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("Documents")
                            ds.Tables("LON_tLCCreation").Rows(0)("Conditions") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("Conditions")
                            ds.Tables("LON_tLCCreation").Rows(0)("PresentedDoc") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("PresentedDoc")
                            ds.Tables("LON_tLCCreation").Rows(0)("Instruction") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("Instruction")
                            ' AcctLevelAdd is taken from the stored letter, so the address choice
                            ' below follows what was saved, not the request.
                            ds.Tables("TBLCONTROL").Rows(0)("AcctLevelAdd") = cusDSLcl.Tables("LON_tLCCreation").Rows(0)("AcctLevelAdd")

                            ' "Y" means the customer address is stored against this letter under
                            ' purpose LCR and key strScrMVal and stays read-only; otherwise the
                            ' customer's own address, purpose CUS keyed by CustomerID, is shown
                            ' editable.
                            If ds.Tables("TBLCONTROL").Rows(0)("AcctLevelAdd") = "Y" Then
                                ds.Tables("TBLCONTROL").Rows(0)("CusAddressRdOnly") = "Y"
                                strRetLcl1 = objAdds.FuncFetchAddDetail(strUnqID, strScrMVal, "LCR", "")
                                If strRetLcl1(0) = "-1" Then
                                    dsRetVal1 = New DataSet
                                    dsRetVal1 = objthedll.FnXMLToDS(strRetLcl1(1), "")
                                    ' FnXMLInAttrFrmt turns the fetched dataset into the attribute
                                    ' XML string kept in the hidden field; a fetch not returning
                                    ' "-1" leaves the field as the request sent it.
                                    ds.Tables("TBLCONTROL").Rows(0)("CusAddressHdn") = objthedll.FnXMLInAttrFrmt(dsRetVal1)
                                End If
                            Else
                                ds.Tables("TBLCONTROL").Rows(0)("CusAddressRdOnly") = "N"
                                Dim dtCus As DataTable = New DataTable("SAM_tAddDetl")
                                ' ds.Tables(0) is the letter table, as FnAssgnEvToStr also assumes
                                ' when it reads BrID, PrdID and AcctID from it.
                                strRetLcl = objAdds.FuncFetchAddDetail(strUnqID, ds.Tables(0).Rows(0)("CustomerID"), "CUS", "")
                                If strRetLcl(0) = "-1" Then
                                    dsRetVal = New DataSet
                                    dsRetVal = objthedll.FnXMLToDS(strRetLcl(1), "")
                                    ' Builds a one-row, one-column SAM_tAddDetl table holding the
                                    ' formatted address and swaps it in; Tables.Remove throws if
                                    ' the request carried no SAM_tAddDetl table.
                                    dtCus = New DataTable
                                    dtCus.Columns.Add("ADDRESS", System.Type.GetType("System.String"))
                                    dsrow = dtCus.NewRow
                                    dtCus.Rows.Add(dsrow)
                                    dtCus.Rows(0)("ADDRESS") = objthedll.FnXMLInAttrFrmt(dsRetVal)
                                    dtCus.TableName = "SAM_tAddDetl"
                                    ds.Tables.Remove("SAM_tAddDetl")
                                    ds.Tables.Add(dtCus)
                                    ds.Tables("TBLCONTROL").Rows(0)("CusAddressHdn") = objthedll.FnXMLInAttrFrmt(dsRetVal)
                                Else
                                    StrRet(0) = "-1"
                                End If
                            End If

                            ' The beneficiary address is always read from the letter-level key
                            ' with purpose BEN, whatever AcctLevelAdd holds.
                            strRetLcl1 = objAdds.FuncFetchAddDetail(strUnqID, strScrMVal, "BEN", "")
                            If strRetLcl1(0) = "-1" Then
                                dsRetVal = New DataSet
                                dsRetVal = objthedll.FnXMLToDS(strRetLcl1(1), "")
                                ds.Tables("TBLCONTROL").Rows(0)("BenAddressHdn") = objthedll.FnXMLInAttrFrmt(dsRetVal)
                            End If

                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                            ' Returns "-1" with the merged screen; on an exception the inner Catch
                            ' rethrows and the outer Finally still runs.
                            Return StrLclRet
                        Catch
                            Throw
                        End Try

                    End If

                ' Pending view: FnGETUnAuth looks the queued entry up by HDU_PK_ID, and the first
                ' cell of its first row holds the whole screen XML stored when it was queued.
                Case "U"

                    strpkid = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strauth = objuna.FnGETUnAuth(strUnqID, strpkid)
                    dsobj = objthedll.FnXMLToDS(strauth(1), "")
                    Dim dsauth As New DataSet

                    dsauth = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                    ' Both address flags are set read-only on the queued snapshot before it is
                    ' returned.
                    dsauth.Tables("TBLCONTROL").Rows(0)("CusAddressRdOnly") = "Y"
                    dsauth.Tables("TBLCONTROL").Rows(0)("BenAddressRdOnly") = "Y"
                    objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strMode, strBrID, "N", "N")

                    Dim dsCollatAM As New DataSet
                    Dim strAM_BrID, strAM_PrdID, strAM_AcctID As String
                    strAM_BrID = dsauth.Tables("LON_tLCCreation").Rows(0)("BrID")
                    strAM_AcctID = dsauth.Tables("LON_tLCCreation").Rows(0)("AcctID")
                    strAM_PrdID = dsauth.Tables("LON_tLCCreation").Rows(0)("PrdID")

                    Dim xmlauth As String
                    ' The response is built from dsauth, the stored snapshot, so the screen shows
                    ' the queued values rather than the request's.
                    xmlauth = objXMLMsg.FuncSetXMLString(ColnEntVar, dsauth, StrErrMsg)

                    StrRet(0) = "-1"
                    StrRet(1) = xmlauth
            End Select
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' FuncCloseConnection runs on every exit from the method, including an exception.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

#End Region

#Region "Insert and Update"

    ''' <summary>
    ''' Saves the screen according to the tag. NC inserts the letter and addresses, MC only queues
    ''' the edited snapshot, A writes the queued snapshot to the letter table and clears its queue
    ''' entry, and R rejects the queued entry; each runs inside one serializable transaction, with
    ''' the Finally as a last rollback.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()

        Dim strRetLcl(), strscrerr As String
        Dim intcnt As Integer
        Dim dsAddrs As New DataSet
        Dim dsBenAddrs As New DataSet
        Dim dsApprove As New DataSet
        Dim inti, intC As Integer
        Dim AMPurpose As String

        Try
            'Retrieving Values from Collection into DataSet

            FnAssgnEvToStr(XMLStr, ColnEntVar, ds)

            strlnkid = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            objBL.ScrXmlSchema = _ScrXmlSchema
            objBL.ScrXmlCaption = _ScrXmlCaption
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ' Defaults to success; each branch sets StrRet(0) to "0" on the paths it treats as
            ' failure.
            strretval = "-1"
            StrRet(0) = "-1"
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            StrOprBrID = ds.Tables("TBLCONTROL").Rows(0)("OprBrid")
            strBrID = ds.Tables("LON_tLCCreation").Rows(0)("BrID")
            strPrdID = ds.Tables("LON_tLCCreation").Rows(0)("PrdID")
            ' Same key form as FnFetchFrmDB, replacing the one FnAssgnEvToStr built; every
            ' transaction call below uses this value.
            strUnqID = strUID & strScrID & strLogDt
            strAcctID = ds.Tables("LON_tLCCreation").Rows(0)("AcctID")
            strScrMVal = ((ds.Tables("LON_tLCCreation").Rows(0)("BrID")) + ("|"))
            strScrMVal = strScrMVal & (ds.Tables("LON_tLCCreation").Rows(0)("PrdID")) & "|"
            strScrMVal = strScrMVal & (ds.Tables("LON_tLCCreation").Rows(0)("AcctID"))
            strConn = objBbkConfig.GetCnStr
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            TxnFlag = True

            Select Case strOPRTN

                ' Create: stamp audit columns, issue the account number, insert the letter, save
                ' addresses, queue the snapshot, then commit or roll back as one unit.
                Case "NC"

                    app = "N"

                    sedit = "Y"

                    inthist = 0

                    ' Rebuilds ds from StringXml, the request as FnAssgnEvToStr serialized it with
                    ' BusinessDt stamped, so the schema parse done above is set aside on this
                    ' path.
                    ds = New DataSet
                    ds = objthedll.FnXMLToDS(StringXml, "")

                    ' The insert, address saves and queue insert below all run on the connection
                    ' named by strUnqID inside this serializable transaction.
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                    TxnFlag = True
                    ' Status "0" from FnChkApprv means the menu needs no approver, so the record
                    ' is stamped as approved by "Auto"; any other status leaves only the creator
                    ' stamp.
                    strchkapp = objuna.FnChkApprv(strUnqID, strMnuID)

                    If strchkapp(0) = "0" Then
                        ' FnAssignToDS adds each name as a new column on the first table with the
                        ' value as its default, so none of these columns may already exist there.
                        FnAssignToDS(ds, "LstApprvdBy", "Auto")
                        FnAssignToDS(ds, "LstApprvdDt", strLogDt)
                        FnAssignToDS(ds, "ApprvdBy", "Auto")
                        FnAssignToDS(ds, "ApprvdDt", strLogDt)
                        FnAssignToDS(ds, "Approve", "Y")
                        FnAssignToDS(ds, "Reject", "N")
                        FnAssignToDS(ds, "SendToEdit", "N")
                        FnAssignToDS(ds, "CrtdBy", strUID)
                        FnAssignToDS(ds, "CrtdDt", strLogDt)
                    Else
                        FnAssignToDS(ds, "CrtdBy", strUID)
                        FnAssignToDS(ds, "CrtdDt", strLogDt)
                    End If

                    ' This XML is taken before the account number is replaced below, so the
                    ' snapshot passed to FnInsLCDetl carries the request's AcctID and the issued
                    ' number reaches it as the separate argument.
                    strretval = objthedll.FnDSToXML(ds)

                    ' The product ID is passed as the sequence purpose, as FnGenID gets it
                    ' when a new key is issued. The letter, its addresses and its queue entry
                    ' take the number issued.
                    strAcctID = FuncGenCodeChk(strUnqID, ds.Tables("LON_tLCCreation").Rows(0)("AcctID"), strPrdID, strBrID)
                    ds.Tables("LON_tLCCreation").Rows(0)("AcctID") = strAcctID
                    ' Rebuilt so the address keys and the queue key use the issued number, e.g.
                    ' "01|LC|124" in place of the request's "01|LC|123".
                    strScrMVal = strBrID & "|" & strPrdID & "|" & strAcctID
                    StrLclRet = objDAL.FnInsLCDetl(strUnqID, strBrID, strPrdID, strAcctID, strretval, strlang)
                    ' Keeps the insert's result, since StrLclRet is reused by the address saves
                    ' below.
                    strRetLcl = StrLclRet
                    If StrLclRet(0) = "-1" Then
                        ' The account-level customer address is saved only when AcctLevelAdd is
                        ' "Y" and the hidden field holds XML; otherwise no customer address is
                        ' saved here.
                        If ds.Tables("TBLCONTROL").Rows(0)("AcctLevelAdd") = "Y" Then
                            If ds.Tables("TBLCONTROL").Rows(0)("CusAddressHdn") <> "" Then
                                ' Builds an ITEMDET table keyed by strScrMVal, sub ID 1 and
                                ' purpose LCR, stamped with creator and approval columns as
                                ' FnChkApprv decides.
                                FnAssignAddsToDS1(dsAddrs, "LCR", strScrMVal, 1, ds.Tables("TBLCONTROL").Rows(0)("CusAddressHdn"), strLogDt, strUID, strOPRTN)
                                ' The copy keeps every row for the hidden field, while the
                                ' filtered dsAddrs is what gets saved.
                                dsAddrstmp = dsAddrs.Copy()
                                If strOPRTN = "NC" Then
                                    intC = dsAddrs.Tables("ITEMDET").Rows.Count - 1
                                    For inti = intC To 0 Step -1
                                        If dsAddrs.Tables("ITEMDET").Rows(inti).Item("Status") = "U" Then
                                            dsAddrs.Tables("ITEMDET").Rows.RemoveAt(inti)
                                        End If
                                    Next
                                End If

                                ' inthist 0 is passed as the third argument here; the approval
                                ' path passes AMPurpose "Y" in the same position.
                                StrLclRet = objAdds.FuncSetToDB(strUnqID, objthedll.FnXMLInAttrFrmt(dsAddrs), inthist, "")
                                ds.Tables("TBLCONTROL").Rows(0)("CusAddressHdn") = objthedll.FnXMLInAttrFrmt(dsAddrstmp)
                                If StrLclRet(0) = "0" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                                End If
                            End If

                        End If
                        ' The beneficiary address is saved whenever its hidden field holds XML,
                        ' whatever AcctLevelAdd is, but only after the letter insert returned
                        ' "-1".
                        If ds.Tables("TBLCONTROL").Rows(0)("BenAddressHdn") <> "" Then
                            ' FnAssignAddsToDS marks every BEN row with Status "I" on a create
                            ' before the filter below sees them.
                            FnAssignAddsToDS(dsBenAddrs, "BEN", strScrMVal, 1, ds.Tables("TBLCONTROL").Rows(0)("BenAddressHdn"), strLogDt, strUID, strOPRTN)
                            dsAddrstmp = dsBenAddrs.Copy()
                            If strOPRTN = "NC" Then
                                intC = dsBenAddrs.Tables("ITEMDET").Rows.Count - 1
                                For inti = intC To 0 Step -1
                                    If dsBenAddrs.Tables("ITEMDET").Rows(inti).Item("Status") = "U" Then
                                        dsBenAddrs.Tables("ITEMDET").Rows.RemoveAt(inti)
                                    End If
                                Next
                            End If

                            StrLclRet = objAdds.FuncSetToDB(strUnqID, objthedll.FnXMLInAttrFrmt(dsBenAddrs), inthist, "")
                            ds.Tables("TBLCONTROL").Rows(0)("BenAddressHdn") = objthedll.FnXMLInAttrFrmt(dsAddrstmp)
                            If StrLclRet(0) = "0" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                            End If
                        End If
                    End If
                    ' Serialized again after the hidden address fields were rewritten, so the
                    ' queued snapshot carries the issued account number and the unfiltered
                    ' addresses.
                    strretval = objthedll.FnDSToXML(ds)

                    ' Every created record goes into the pending queue under strScrMVal,
                    ' auto-approved ones included. A letter the insert refused is not queued.
                    If strRetLcl(0) = "-1" Then StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strBrID, strAcctID, strUsrID, strLogDt, strretval)

                    ' Commit or rollback here follows the LC insert and FnInsertUnAuth. An
                    ' address save returning "0" only appends V017 to the message.
                    If StrLclRet(0) = "-1" Then
                        StrRet(0) = "-1"

                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        StrRet(0) = "0"
                        StrErrMsg = StrLclRet(1)
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False

                    End If

                    ' P020 reports an auto-approved create and P006 one left for approval. A
                    ' rolled-back create answers the failure's message instead.
                    If StrRet(0) = "0" Then
                    ElseIf strchkapp(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objthedll.FNReadResource("P006", strlang, "MSG"), "")
                    End If


                ' Modify: the edited screen is not written to the letter table here; it is only
                ' queued with modifier stamps, and approval later applies it.
                Case "MC"

                    intcnt = 0
                    app = "Y"

                    strretval = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                    TxnFlag = True

                    ' LstModBy and LstModDt are added to the letter table so the queued snapshot
                    ' records who changed it and when.
                    FnAssignToDS(ds, "LstModBy", strUID)
                    FnAssignToDS(ds, "LstModDt", strLogDt)

                    strchkapp = objuna.FnChkApprv(strUnqID, strMnuID)

                    strretval = objthedll.FnDSToXML(ds)

                    ' Both branches queue the same snapshot under strScrMVal; the answer from
                    ' FnChkApprv does not change what this path writes.
                    If strchkapp(0) = "0" Then
                        strretval = objthedll.FnDSToXML(ds)
                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strBrID, strAcctID, strUsrID, strLogDt, strretval)
                        If Not StrLclRet(0) = "-1" Then
                            strretval = "0"
                        End If

                    Else
                        strretval = objthedll.FnDSToXML(ds)
                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strBrID, strAcctID, strUsrID, strLogDt, strretval)
                        If Not StrLclRet(0) = "-1" Then
                            strretval = "0"
                        End If

                    End If

                    ' The status from FnInsertUnAuth alone decides commit or rollback.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        'RollBack
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False

                    End If
                    ' P001 is appended after either outcome.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang, "MSG"), "")
                    StrLclRet(1) = StrErrMsg


                ' Approve: FnApprove returns the queued snapshot, which is merged with the queue's
                ' own columns, stamped as approved, written to the letter table with its
                ' addresses, and removed from the queue in one transaction.
                Case "A"

                    inti = 1
                    AMPurpose = "Y"
                    app = "Y"

                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                    TxnFlag = True

                    ' Status "1" means the entry can be approved; "2" to "5" each map to their own
                    ' message code below.
                    strchkapp = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, strBrID, strUsrID, strLogDt)
                    If strchkapp(0) = "1" Then

                        ' Column 0 of the queue row holds the stored screen XML; the remaining
                        ' columns hold queue data that the loop below copies into the snapshot.
                        dsOM = objthedll.FnXMLToDS(strchkapp(1), "")
                        ds1 = objthedll.FnXMLToDS(dsOM.Tables(0).Rows(0)(0), "")
                        ds = ds1.Copy()
                        ' Starts at 1 to skip the XML column; each other queue column becomes a
                        ' new column on the letter table with that row's value, so a name already
                        ' present there, or a DBNull value that cannot convert to the String
                        ' argument, throws.
                        For inti = 1 To dsOM.Tables(0).Columns.Count - 1

                            FnAssignToDS(ds, dsOM.Tables(0).Columns(inti).ToString, dsOM.Tables(0).Rows(0)(inti))
                        Next
                        ''Assigning values for approval

                        FnAssignToDS(ds, "LstApprvdBy", strUID)
                        ' Approver and approval time come from the current user and request
                        ' timestamp, replacing the "Auto" stamps a create may have written.
                        FnAssignToDS(ds, "LstApprvdDt", strLogDt)
                        FnAssignToDS(ds, "ApprvdBy", strUID)
                        FnAssignToDS(ds, "ApprvdDt", strLogDt)
                        FnAssignToDS(ds, "Approve", "Y")
                        FnAssignToDS(ds, "Reject", "N")
                        FnAssignToDS(ds, "SendToEdit", "N")
                        objBL.ScrXmlCaption = _ScrXmlCaption
                        objDAL.ScrXmlSchema = _ScrXmlSchema

                        strretval = objthedll.FnDSToXML(ds)

                        ' Branch, product and account come from the request, not from the
                        ' snapshot; the snapshot XML goes in strretval.
                        StrLclRet = objDAL.FnUpdLCDetl(strUnqID, strBrID, strPrdID, strAcctID, strretval, strlang)
                        If StrLclRet(0) = "-1" Then
                            If ds.Tables("TBLCONTROL").Rows(0)("AcctLevelAdd") = "Y" Then
                                ' During approval an account-level customer address is flagged
                                ' editable in the stored screen, and any other is flagged
                                ' read-only.
                                ds.Tables("TBLCONTROL").Rows(0)("CusAddressRdOnly") = "N"
                                If ds.Tables("TBLCONTROL").Rows(0)("CusAddressHdn") <> "" Then
                                    FnAssignAddsToDS1(dsAddrs, "LCR", strScrMVal, 1, ds.Tables("TBLCONTROL").Rows(0)("CusAddressHdn"), strLogDt, strUID, strOPRTN)
                                    dsAddrstmp = dsAddrs.Copy()
                                    ' The tag is "A" in this branch, so this check skips the
                                    ' filter on the customer address, while the matching check for
                                    ' the beneficiary address below removes its "U" rows.
                                    If strOPRTN = "NC" Then
                                        intC = dsAddrs.Tables("ITEMDET").Rows.Count - 1
                                        For inti = intC To 0 Step -1
                                            If dsAddrs.Tables("ITEMDET").Rows(inti).Item("Status") = "U" Then
                                                dsAddrs.Tables("ITEMDET").Rows.RemoveAt(inti)
                                            End If
                                        Next
                                    End If

                                    ' AMPurpose "Y" goes where the create passes inthist.
                                    StrLclRet = objAdds.FuncSetToDB(strUnqID, objthedll.FnXMLInAttrFrmt(dsAddrs), AMPurpose, "")
                                    ds.Tables("TBLCONTROL").Rows(0)("CusAddressHdn") = objthedll.FnXMLInAttrFrmt(dsAddrstmp)
                                    If StrLclRet(0) = "0" Then
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                                    End If
                                End If
                            Else
                                ds.Tables("TBLCONTROL").Rows(0)("CusAddressRdOnly") = "Y"
                            End If

                            If ds.Tables("TBLCONTROL").Rows(0)("BenAddressHdn") <> "" Then
                                FnAssignAddsToDS(dsBenAddrs, "BEN", strScrMVal, 1, ds.Tables("TBLCONTROL").Rows(0)("BenAddressHdn"), strLogDt, strUID, strOPRTN)
                                dsAddrstmp = dsBenAddrs.Copy()
                                If strOPRTN = "A" Then
                                    intC = dsBenAddrs.Tables("ITEMDET").Rows.Count - 1
                                    For inti = intC To 0 Step -1
                                        If dsBenAddrs.Tables("ITEMDET").Rows(inti).Item("Status") = "U" Then
                                            dsBenAddrs.Tables("ITEMDET").Rows.RemoveAt(inti)
                                        End If
                                    Next
                                End If

                                StrLclRet = objAdds.FuncSetToDB(strUnqID, objthedll.FnXMLInAttrFrmt(dsBenAddrs), AMPurpose, "")
                                ds.Tables("TBLCONTROL").Rows(0)("BenAddressHdn") = objthedll.FnXMLInAttrFrmt(dsAddrstmp)
                                If StrLclRet(0) = "0" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                                End If
                            End If
                        End If


                        ' Deleting the queue entry shares the transaction, so a rollback below
                        ' restores it.
                        retvalun = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strBrID)

                        ' StrLclRet holds the last result written to it: the beneficiary save if
                        ' one ran, else the customer address save, else FnUpdLCDetl. A failed
                        ' address save therefore rolls back the whole approval here, unlike the
                        ' create path.
                        If StrLclRet(0) = "-1" And retvalun(0) = "-1" Then
                            strscrerr = "P003"
                        Else
                            strscrerr = "E001"
                        End If

                        'commit or rollback
                        If StrLclRet(0) = "-1" And retvalun(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If


                    ElseIf strchkapp(0) = "2" Then
                        strscrerr = "P014"
                    ElseIf strchkapp(0) = "3" Then
                        strscrerr = "P007"
                    ElseIf strchkapp(0) = "4" Then
                        strscrerr = "V040"
                    ElseIf strchkapp(0) = "5" Then
                        strscrerr = "P008"
                    End If
                    ' Codes "2" to "5" approve nothing.
                    If strchkapp(0) <> "1" Then StrRet(0) = "0"

                    ' The chosen code's text is read in the user's language and added to the
                    ' response.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strscrerr, "PROCESS", objthedll.FNReadResource(strscrerr, strlang, "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                ' Reject: FnReject acts on the queued entry under strScrMVal; the letter table is
                ' not touched.
                Case "R"
                    'Reject the record

                    strscrerr = "R"
                    intcnt = 0


                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, strBrID)

                    strscreenxml = objthedll.FnDSToXML(ds)

                    ds = objthedll.FnXMLToDS(strscreenxml, "")

                    objDAL.ScrXmlSchema = _ScrXmlSchema

                    strretval = objthedll.FnDSToXML(ds)

                    If StrLclRet(0) = "-1" Then

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strlang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg

                        ' The P004 XML is built from dsobj, the request dataset FnAssgnEvToStr
                        ' filled, though the final response below is rebuilt from ds.
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrLclRet(0) = "-1"

                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If

                    Else
                        ' On failure the transaction is neither committed nor rolled back here;
                        ' TxnFlag is still True, so the Finally rolls it back.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", strlang, "MSG"), "")
                        StrRet(0) = "0"
                    End If

            End Select

            ' Every tag ends here: the response is rebuilt from ds with the collected messages,
            ' replacing any XML placed in StrLclRet(1) above, and StrRet(0) carries the status.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Rolls back any transaction a branch left open, whether through an exception or a
            ' path that did not reach commit or rollback.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
#End Region

#Region "FncAssignadds to ds"

    ''' <summary>
    ''' Turns beneficiary address XML from a hidden field into a stamped ITEMDET table and adds a
    ''' copy to dsAdds. Only missing columns get PURPOSE, ID and SUBID, so values already in the
    ''' address XML win, and on a create every row is marked Status "I".
    ''' </summary>
    Private Function FnAssignAddsToDS(ByRef dsAdds As DataSet, ByVal strPurp As String, ByVal strKeyFldID As String, ByVal strSubID As String, ByVal strAddsXml As String, ByVal strAccessdDt As String, ByVal strAccessdBy As String, ByVal strOprtn As String, Optional ByVal IsAcctLvl As String = "")
        Dim dsL1 As New DataSet
        Dim intC As Integer
        Dim strStatus() As String = New String(2) {}
        Dim dtAdds As New DataTable

        Try
            ' The address XML must yield at least one table, since every stamp goes on Tables(0).
            dsL1 = objthedll.FnXMLToDS(strAddsXml, "")
            ' Create tags: approval stamps only when the menu needs no approver, creator stamps
            ' always; FnAssignToDS throws if the XML already has one of these column names.
            If strOprtn = "NC" Or strOprtn = "GC" Then
                strStatus = objuna.FnChkApprv(strUnqID, strMnuID)
                If strStatus(0) = "0" Then
                    FnAssignToDS(dsL1, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsL1, "LSTAPPRVDDT", strAccessdDt)
                    FnAssignToDS(dsL1, "APPROVE", "Y")
                    FnAssignToDS(dsL1, "REJECT", "N")
                    FnAssignToDS(dsL1, "SENDTOEDIT", "N")
                Else
                End If

                FnAssignToDS(dsL1, "CRTDBY", strAccessdBy)
                FnAssignToDS(dsL1, "CRTDDT", strAccessdDt)
            ElseIf strOprtn = "MC" Then
                FnAssignToDS(dsL1, "CRTDBY", strAccessdBy)
                FnAssignToDS(dsL1, "CRTDDT", strAccessdDt)
                FnAssignToDS(dsL1, "LSTMODBY", strAccessdBy)
                FnAssignToDS(dsL1, "LSTMODDT", strAccessdDt)
                FnAssignToDS(dsL1, "APPROVE", "N")
                FnAssignToDS(dsL1, "REJECT", "")
                FnAssignToDS(dsL1, "SENDTOEDIT", "Y")
            End If

            ' For a reject tag the table keeps its original name and no key columns are added.
            If strOprtn <> "R" Then

                If Not dsL1.Tables(0).Columns.Contains("PURPOSE") Then
                    FnAssignToDS(dsL1, "PURPOSE", strPurp)
                End If
                If Not dsL1.Tables(0).Columns.Contains("ID") Then
                    FnAssignToDS(dsL1, "ID", strKeyFldID)
                End If
                If Not dsL1.Tables(0).Columns.Contains("SUBID") Then
                    FnAssignToDS(dsL1, "SUBID", strSubID)
                End If
                If strPurp = "BEN" Then

                    If strOprtn = "NC" Then
                        For intC = 0 To dsL1.Tables(0).Rows.Count - 1
                            ' Needs a STATUS column in the address XML; without one the Item
                            ' lookup throws.
                            dsL1.Tables(0).Rows(intC).Item("STATUS") = "I"
                        Next
                        dsL1.Tables(0).TableName = "ITEMDET"
                    Else
                        dsL1.Tables(0).TableName = "ITEMDET"
                    End If
                Else
                    dsL1.Tables(0).TableName = "ITEMDET"
                End If
            End If
            ' dsAdds.Tables.Add throws if dsAdds already has a table of that name, so each call
            ' needs a fresh dataset.
            dtAdds = dsL1.Tables(0).Copy
            dsAdds.Tables.Add(dtAdds)
        Catch
            Throw
        Finally
            dsL1 = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as FnAssignAddsToDS but for the account-level customer address: ID and SUBID are always
    ''' replaced, and PURPOSE only when its first row reads "CUS". A customer address loaded from
    ''' the customer record, PURPOSE "CUS" with the customer ID, thus becomes PURPOSE "LCR" with ID
    ''' "01|LC|123" and SUBID "1" before it is saved against the letter.
    ''' </summary>
    Private Function FnAssignAddsToDS1(ByRef dsAdds As DataSet, ByVal strPurp As String, ByVal strKeyFldID As String, ByVal strSubID As String, ByVal strAddsXml As String, ByVal strAccessdDt As String, ByVal strAccessdBy As String, ByVal strOprtn As String, Optional ByVal IsAcctLvl As String = "")
        Dim dsL1 As New DataSet
        Dim intC As Integer
        Dim strStatus() As String = New String(2) {}
        Dim dtAdds As New DataTable

        Try
            dsL1 = objthedll.FnXMLToDS(strAddsXml, "")
            If strOprtn = "NC" Or strOprtn = "GC" Then
                strStatus = objuna.FnChkApprv(strUnqID, strMnuID)
                If strStatus(0) = "0" Then
                    FnAssignToDS(dsL1, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsL1, "LSTAPPRVDDT", strAccessdDt)
                    FnAssignToDS(dsL1, "APPROVE", "Y")
                    FnAssignToDS(dsL1, "REJECT", "N")
                    FnAssignToDS(dsL1, "SENDTOEDIT", "N")
                Else
                End If

                FnAssignToDS(dsL1, "CRTDBY", strAccessdBy)
                FnAssignToDS(dsL1, "CRTDDT", strAccessdDt)
            ElseIf strOprtn = "MC" Then
                FnAssignToDS(dsL1, "CRTDBY", strAccessdBy)
                FnAssignToDS(dsL1, "CRTDDT", strAccessdDt)
                FnAssignToDS(dsL1, "LSTMODBY", strAccessdBy)
                FnAssignToDS(dsL1, "LSTMODDT", strAccessdDt)
                FnAssignToDS(dsL1, "APPROVE", "N")
                FnAssignToDS(dsL1, "REJECT", "")
                FnAssignToDS(dsL1, "SENDTOEDIT", "Y")
            End If

            If strOprtn <> "R" Then
                If dsL1.Tables(0).Columns.Contains("PURPOSE") Then
                    ' Reads Rows(0), so an address table that has a PURPOSE column but no rows
                    ' throws here.
                    If (dsL1.Tables(0).Rows(0)("PURPOSE") = "CUS") Then
                        dsL1.Tables(0).Columns.Remove("PURPOSE")
                        FnAssignToDS(dsL1, "PURPOSE", strPurp)
                    End If
                Else
                    FnAssignToDS(dsL1, "PURPOSE", strPurp)
                End If
                If dsL1.Tables(0).Columns.Contains("ID") Then
                    dsL1.Tables(0).Columns.Remove("ID")
                    FnAssignToDS(dsL1, "ID", strKeyFldID)
                Else
                    FnAssignToDS(dsL1, "ID", strKeyFldID)
                End If
                If dsL1.Tables(0).Columns.Contains("SUBID") Then
                    dsL1.Tables(0).Columns.Remove("SUBID")
                    FnAssignToDS(dsL1, "SUBID", strSubID)
                Else
                    FnAssignToDS(dsL1, "SUBID", strSubID)
                End If

                ' Status "I" is set only for LCR on a create.
                If strPurp = "LCR" Then
                    If strOprtn = "NC" Then
                        For intC = 0 To dsL1.Tables(0).Rows.Count - 1
                            dsL1.Tables(0).Rows(intC).Item("STATUS") = "I"
                        Next
                        dsL1.Tables(0).TableName = "ITEMDET"
                    Else
                        dsL1.Tables(0).TableName = "ITEMDET"
                    End If
                Else
                    dsL1.Tables(0).TableName = "ITEMDET"
                End If
            End If
            dtAdds = dsL1.Tables(0).Copy
            dsAdds.Tables.Add(dtAdds)
        Catch
            Throw
        Finally
            dsL1 = Nothing
        End Try
    End Function


#End Region

#Region "Fn GenCodeChk"

    ''' <summary>
    ''' Lets the sequence confirm or replace an account number. SetNextValue gets the current value,
    ''' purpose and branch and answers with a row; when its Changed column is not "0" the row's
    ''' Value is returned, otherwise the current value is kept. With current value "123", Changed
    ''' "1" and Value "124" return "124", while Changed "0" returns "123".
    ''' </summary>
    Public Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsL1 As New DataSet
        Dim dsSeqChk As New DataSet
        Dim strCodeChk As String
        Try
            dsSeqChk = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If dsSeqChk.Tables(0).Rows(0)("Changed") <> "0" Then
                strCodeChk = (dsSeqChk.Tables(0).Rows(0)("Value"))
            Else
                strCodeChk = strCurVal
            End If
            Return strCodeChk

        Catch

            Throw
        Finally
            dsL1 = Nothing
            dsSeqChk = Nothing
        End Try
    End Function

#End Region

#Region "Delete from DB"

    ''' <summary>
    ''' Deletes the pending entries for the record under the D tag, inside a serializable
    ''' transaction. Unlike the other entry points it uses strUnqID and strConn exactly as
    ''' FnAssgnEvToStr set them.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String, Optional ByVal blnAllowOverride As Boolean = False) As String()

        Try
            StrRet(0) = "-1"
            FnAssgnEvToStr(strXmlMsg, ColnEntVar, dsobj)

            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Dim dsobjDel As New DataSet
            ' Rebuilds the working dataset from StringXml, which already carries the stamped
            ' BusinessDt.
            dsobjDel = objthedll.FnXMLToDS(StringXml, "")

            Dim vobjBrID, vobjPrdID, vobjCollID As Object

            vobjBrID = dsobjDel.Tables("LON_tLCCreation").Rows(0)("BrID")
            vobjPrdID = dsobjDel.Tables("LON_tLCCreation").Rows(0)("PrdID")
            vobjCollID = dsobjDel.Tables("LON_tLCCreation").Rows(0)("AcctID")
            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobjDel, StrErrMsg)
            Select Case strOPRTN
                Case "D"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                        TxnFlag = True
                        ' FnDelUnAuthRecs removes the queued entries stored under strScrMVal for
                        ' this menu; P002 is added when it returns "-1".
                        StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
                        If StrLclRet(0) = "-1" Then
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg
                            Else
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If

                        End If
                    Else
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                            TxnFlag = True
                            StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
                            If StrLclRet(0) = "-1" Then
                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        Else
                            ' In this branch no transaction is opened and V099 is added.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objthedll.FNReadResource("V099", strlang, "MSG"), "")
                        End If
                    End If

                    ' Commit follows only a "-1" from FnDelUnAuthRecs.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If
            End Select
            ' The response is built from dsobj, the request as FnAssgnEvToStr read it.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch
            Throw
        Finally
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

#End Region




#Region " UI Event "

    ''' <summary>
    ''' Handles server-side control events. The two address buttons each return a client script in
    ''' evOMSplValue that opens the address dialog, and a change of customer ID reloads that
    ''' customer's address into the screen. No transaction is opened; the connection is closed in
    ''' the Finally.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            TxnFlag = False
            ds = New DataSet
            Dim dsInput As New DataSet
            FnAssgnEvToStr(xmlstr, ColnEntVar, dsobj) 'Method for assigning T24 event details to Global Variables.

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema) 'called to get the dataset which contains current values fo screen controls
            ' The second parse fills dscoln, the one-row table of event values read below for
            ' BusinessDt.
            objXMLMsg.FuncGetXMLString(xmlstr, dscoln, dsInput, StrErrMsg) 'called to get the DATASET in which the Input details are sent through t24 event.

            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strBusnDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            strScrMVal = (ds.Tables("LON_tLCCreation").Rows(0)("BrID")) & "|"
            strScrMVal = strScrMVal & (ds.Tables("LON_tLCCreation").Rows(0)("PrdID")) & "|"
            strScrMVal = strScrMVal & (ds.Tables("LON_tLCCreation").Rows(0)("AcctID"))

            ' Screen-ID form of the key, replacing the menu-ID form FnAssgnEvToStr set; the
            ' connection and lookups below use it.
            strUnqID = strUID & strScrID & strLogDt
            strConn = objBbkConfig.GetCnStr
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            If ctrlname = "BTNADDRESS" And Eventname = "ServerClick" Then
                ' The script passes the read-only flag and the hidden address XML to a modal
                ' dialog and writes the dialog's result back into HDNCusAddressHdn; its markup is
                ' kept with &lt; and &gt; entities rather than raw angle brackets.
                strTempLink = "&lt;script language='javascript'&gt;var objAdd=new Object(); var argobject=new Object();argobject.strtag=document.getElementById('HDNCusAddressRdOnly').value; argobject.str=document.getElementById('HDNCusAddressHdn').value; objAdd=window.showModalDialog('/Includes/UL_Address.aspx',argobject, 'dialogHeight: 270px; dialogWidth: 600px;edge: Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');document.getElementById('HDNCusAddressHdn').value=objAdd.str;if (document.getElementById('BTNADDRESS').disabled == false){document.getElementById('BTNADDRESS').focus()};&lt;/script&gt;"
                ' Puts the script into evOMSplValue, which FuncSetXMLString then carries back in
                ' the response.
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evOMSplValue", strTempLink)
                StrRet(0) = "-1"

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            End If

            If ctrlname = "BTNBenAddr" And Eventname = "ServerClick" Then
                ' Same dialog for the beneficiary fields, HDNBenAddressRdOnly and
                ' HDNBenAddressHdn, with focus returned to BTNBenAddr.
                strTempLink = "&lt;script language='javascript'&gt;var objAdd=new Object(); var argobject=new Object();argobject.strtag=document.getElementById('HDNBenAddressRdOnly').value; argobject.str=document.getElementById('HDNBenAddressHdn').value; objAdd=window.showModalDialog('/Includes/UL_Address.aspx',argobject, 'dialogHeight: 270px; dialogWidth: 600px;edge: Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');document.getElementById('HDNBenAddressHdn').value=objAdd.str;if (document.getElementById('BTNBenAddr').disabled == false){document.getElementById('BTNBenAddr').focus()};&lt;/script&gt;"
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evOMSplValue", strTempLink)
                StrRet(0) = "-1"

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            End If

            ' A non-empty StrRet(1) from FnFetchCusDetl triggers the reload: the customer's
            ' address, purpose CUS keyed by customer ID, replaces SAM_tAddDetl and the hidden
            ' customer address.
            If ctrlname = "TXTCustomerID" And Eventname = "TextChanged" Then
                Dim dtCus As DataTable
                strCusID = ds.Tables("LON_tLCCreation").Rows(0)("CustomerID")
                strCusBrID = ds.Tables("LON_tLCCreation").Rows(0)("BrID")
                StrRet = objDAL.FnFetchCusDetl(strXML, strUnqID, strScrID, strCusID, strCusBrID)
                dtCus = New DataTable("SAM_tAddDetl")
                If StrRet(1) <> "" Then
                    strRetLcl = objAdds.FuncFetchAddDetail(strUnqID, strCusID, "CUS", "")
                    If strRetLcl(0) = "-1" Then
                        dsRetVal = New DataSet
                        dsRetVal = objthedll.FnXMLToDS(strRetLcl(1), "")
                        dtCus = New DataTable
                        dtCus.Columns.Add("ADDRESS", System.Type.GetType("System.String"))
                        dsrow = dtCus.NewRow
                        dtCus.Rows.Add(dsrow)
                        dtCus.Rows(0)("ADDRESS") = objthedll.FnXMLInAttrFrmt(dsRetVal)
                        dtCus.TableName = "SAM_tAddDetl"
                        ' Tables.Remove throws if the request has no SAM_tAddDetl table.
                        ds.Tables.Remove("SAM_tAddDetl")
                        ds.Tables.Add(dtCus)
                        ds.Tables("TBLCONTROL").Rows(0)("CusAddressHdn") = objthedll.FnXMLInAttrFrmt(dsRetVal)
                    Else
                        StrRet(0) = "-1"
                    End If
                End If
            End If

            ' Status is "-1" for every event, whether a control matched or not.
            StrRet(0) = "-1"

            ds.Tables("TBLCONTROL").Rows(0)("BusinessDt") = dscoln.Tables(0).Rows(0)("evBusnsDt")

            ' The response is built from ds, so it replaces whatever FnFetchCusDetl put in
            ' StrRet(1).
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

#End Region

#Region " Task Group "

    ''' <summary>
    ''' Writes one TBLOMTASK row of control-state instructions for CtlID: enable, visible,
    ''' read-only, row-hide and clear flags plus a control to focus. Any argument left as Nothing is
    ''' written as an empty string, and "" for FocusToCtlID also writes "" because VB string
    ''' comparison treats Nothing and "" as equal.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim intc As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim drtask As DataRow
            ' With IsNewDataRow, intc becomes the row count, which the table never exceeds, so a
            ' new row is always appended and filled; without it the last row is overwritten, and
            ' an empty table makes Rows(-1) throw.
            If IsNewDataRow = True Then
                intc = intc + 1
                If Not dsTask.Tables("TBLOMTASK").Rows.Count > intc Then
                    drtask = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drtask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intc).Item("CTLID") = CtlID
            ' A Char left as Nothing is the null character, which is what each flag is compared
            ' against; callers pass strings such as "y", which convert to their first character.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intc).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intc).Item("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intc).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intc).Item("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intc).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intc).Item("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intc).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intc).Item("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intc).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intc).Item("CLEARCTL") = ""
            End If
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intc).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intc).Item("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Prepares an empty screen: fills the branch from evBrId into the letter row and TBLCONTROL
    ''' and the product ID from the first row FnGetPrdID returns for the menu, then answers "-1"
    ''' with the screen XML.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Dim strGUID, strtmp() As String
        Dim strBusnDt As String
        Dim dscoln As New DataSet
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strBusnDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' Screen-ID form of the key, used for the connection and both lookups below.
            strUnqID = strUID & strScrID & strLogDt

            ds.Tables("LON_tLCCreation").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ds.Tables("TBLCONTROL").Rows(0)("OprBrid") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBbkConfig.GetCnStr
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            ' The group ID result is parsed into dsGroupID, which the Finally sets to Nothing.
            strGroupID = objDAL.FnFetchGroupID(strUnqID, strScrID)
            dsGroupID = objthedll.FnXMLToDS(strGroupID(1), "")

            strtmp = objDAL.FnGetPrdID(strUnqID, strMnuID)
            ' Throws if FnGetPrdID returns no table or no row.
            ds.Tables("LON_tLCCreation").Rows(0)("PrdID") = objthedll.FnXMLToDS(strtmp(1), "").Tables(0).Rows(0)("PrdID")
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

            objDATxn.FuncCloseConnection(strUnqID)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            dsGroupID = Nothing
        End Try
    End Function

#Region "Common Code Selection"

    ''' <summary>
    ''' Returns the code list for strPurpose as XML. Only dscoln is read from the request, and
    ''' strUnqID is built from user ID, menu ID and the compact timestamp; strScrID receives the
    ''' menu ID here.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim strArCodList As New Collection
        Dim strArFldList As New Collection
        Dim dsCodeList As New DataSet
        Try
            ds = New DataSet

            objXMLMsg.FuncGetXMLString(strxml, dscoln, ds, StrErrMsg)
            strUsrID = dscoln.Tables(0).Rows(0)("evUsrId")
            strScrID = dscoln.Tables(0).Rows(0)("evMnuId")
            strunqdt = dscoln.Tables(0).Rows(0)("evDateTime")
            strunqdt = Replace(strunqdt, " ", "")
            strUnqID = strUsrID & strScrID & strunqdt
            dsCodeList = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, strArCodList, strArFldList)
            Return objthedll.FnDSToXML(dsCodeList)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Asks objSeqGen for the next value for the purpose and branch and returns the Value of the
    ''' first row. When the answer has no table or no row the function ends without a Return, so it
    ''' yields Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String

        Dim dsL1 As New DataSet
        Dim dsSeqChk As New DataSet
        Dim strCodeChk As String

        Try
            dsL1 = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strUniqueID, strPurpose, strBrID), "")
            If (dsL1.Tables.Count > 0) Then
                If (dsL1.Tables(0).Rows.Count > 0) Then
                    Dim strgenval As String
                    strgenval = (dsL1.Tables(0).Rows(0)("Value"))
                    Return strgenval
                End If
            End If
        Catch
            Throw

        End Try
    End Function
#End Region

#Region "Confirm"

    Public Function FnConfirm(ByVal strxml As String, ByVal AllowOverride As String) As String()
        Dim strreturn As String = "-1"
        dsnew = New DataSet
        dsnew = objthedll.FnXMLToDS(strxml, "")
        objDAL.ScrXmlSchema = _ScrXmlSchema


        strxml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, StrErrMsg)
        Return StrLclRet

    End Function
#End Region


#Region "Task Coll Type"

    ''' <summary>
    ''' Sets evTASKNAME from the collateral type, compared after UCase so "prop" and "PROP" both
    ''' give TSK_PROP; an unlisted type gives TSK_ShowALL and a DBNull type leaves evTASKNAME as it
    ''' was. Needs LON_tCollatDetl with at least one row.
    ''' </summary>
    Private Function FnTaskCollType(ByVal ds As DataSet)
        If Not IsDBNull(ds.Tables("LON_tCollatDetl").Rows(0)("CollType")) Then
            If UCase(ds.Tables("LON_tCollatDetl").Rows(0)("CollType")) = "PROP" Then
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_PROP")
            ElseIf UCase(ds.Tables("LON_tCollatDetl").Rows(0)("CollType")) = "AM" Then
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_AM")
            ElseIf UCase(ds.Tables("LON_tCollatDetl").Rows(0)("CollType")) = "PS" Then
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_PS")
            ElseIf UCase(ds.Tables("LON_tCollatDetl").Rows(0)("CollType")) = "CA" Then
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_CONSART")
            ElseIf UCase(ds.Tables("LON_tCollatDetl").Rows(0)("CollType")) = "FURN" Then
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_FURN")
            ElseIf UCase(ds.Tables("LON_tCollatDetl").Rows(0)("CollType")) = "STK" Then
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_STK")
            Else
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_ShowALL")
            End If
        End If
    End Function

#End Region

    ''' <summary>
    ''' Unwraps a queued screen: the first cell of dsOM holds the stored screen XML, which replaces
    ''' ds after its hidden address fields are normalized. The current request's HDU_PK_ID is put
    ''' back into the result, and the status is "-1" with the rebuilt XML; when dsOM has no table or
    ''' no row, the returned array keeps its Nothing elements.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal dsOM As DataSet, ByVal strXML As String, Optional ByVal strOprtn As String = "") As String()
        Dim inti As Integer
        Dim dsAddrstmp As DataSet
        Dim strAcctID As String
        Dim strTmpRes(2) As String
        Dim dsBrnDtl As New DataSet
        Try
            ' Parsed with the XMLSchema field, not _ScrXmlSchema.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, ds, StrErrMsg, XMLSchema)
            strAcctID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            If dsOM.Tables.Count > 0 Then
                If dsOM.Tables(0).Rows.Count > 0 Then
                    Dim tmpstr As String
                    tmpstr = dsOM.Tables(0).Rows(0)(0)
                    dsOM = New DataSet
                    dsOM = objthedll.FnXMLToDS(tmpstr, "")
                    ' Each hidden address is parsed and reformatted through FnXMLInAttrFrmt unless
                    ' it is empty or the tag is "G", in which case it stays as stored.
                    If dsOM.Tables("TBLCONTROL").Rows(0)("CusAddressHdn") <> "" And strOprtn <> "G" Then
                        dsAddrstmp = objthedll.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("CusAddressHdn"), "")
                        dsOM.Tables("TBLCONTROL").Rows(0)("CusAddressHdn") = objthedll.FnXMLInAttrFrmt(dsAddrstmp)
                    End If

                    If dsOM.Tables("TBLCONTROL").Rows(0)("BenAddressHdn") <> "" And strOprtn <> "G" Then
                        dsAddrstmp = objthedll.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("BenAddressHdn"), "")
                        dsOM.Tables("TBLCONTROL").Rows(0)("BenAddressHdn") = objthedll.FnXMLInAttrFrmt(dsAddrstmp)
                    End If

                    If dsOM.Tables.Count > 0 Then
                        If dsOM.Tables(0).Rows.Count > 0 Then

                            ds = New DataSet
                            ds = dsOM.Copy()

                            ' Puts the current request's key over the one stored in the snapshot.
                            ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strAcctID
                            strTmpRes(0) = "-1"

                            strTmpRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                        Else

                            strTmpRes(0) = "0"
                            strTmpRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                        End If
                    Else
                        strTmpRes(0) = "0"
                        strTmpRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                    End If
                End If
            End If
            Return strTmpRes
        Catch
            Throw
        Finally
            dsAddrstmp = Nothing
        End Try
    End Function


#Region "Event Argument to String"

    ''' <summary>
    ''' Central unpacking step for the fetch, save, delete and UI paths. It replaces DS with a new
    ''' dataset filled from the request, fills dscoln with the event values and sets the user,
    ''' screen, menu, tag, time, key, connection and language fields from them. The request must
    ''' hold at least three tables, and Tables(0) must be the letter row with BrID, PrdID, AcctID
    ''' and DAcctID, or a lookup throws.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Dim strFromDt, strToDt As String
        Try
            ' DS is ByRef, so the caller's variable now points to this new dataset.
            DS = New DataSet
            Dim dsRev As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXML, dscoln, dsRev, StrErrMsg)
            strUsrID = dscoln.Tables(0).Rows(0)("evUsrId")
            strScrID = dscoln.Tables(0).Rows(0)("evScrId")
            strOPRTN = dscoln.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dscoln.Tables(0).Rows(0)("evMnuId")
            strLogDt = dscoln.Tables(0).Rows(0)("evDateTime")
            strunqdt = dscoln.Tables(0).Rows(0)("evDateTime")
            ' Removes spaces from the timestamp, so a value "10 15" becomes "1015" before it joins
            ' strUnqID.
            strunqdt = Replace(strunqdt, " ", "")
            strLogDate = dscoln.Tables(0).Rows(0)("evDateTime")
            ' Reads the third table's name; a request with fewer than three tables throws here.
            strTblName = DS.Tables(2).TableName

            ' Joins the column names, giving "BrID|PrdID|AcctID" in the columns' own casing.
            Me.strKyFlds = DS.Tables(0).Columns("BrID").ColumnName & "|" & DS.Tables(0).Columns("PrdID").ColumnName & "|" & DS.Tables(0).Columns("AcctID").ColumnName

            strScrMVal = DS.Tables(0).Rows(0)("BrID") & "|" & DS.Tables(0).Rows(0)("PrdID") & "|" & DS.Tables(0).Rows(0)("AcctID")

            brid = DS.Tables(0).Rows(0)("BrID")
            prdid = DS.Tables(0).Rows(0)("PrdID")
            acctid = DS.Tables(0).Rows(0)("AcctID")

            ' BusinessDt is stamped before serializing, so StringXml carries it.
            DS.Tables("TBLCONTROL").Rows(0)("BusinessDt") = dscoln.Tables(0).Rows(0)("evBusnsDt")
            StringXml = objthedll.FnDSToXML(DS)
            strConn = objBbkConfig.GetCnStr
            ' Menu-ID form of the key: user "U1", menu "M2" and time "10 15" give "U1M21015".
            strUnqID = strUsrID & strMnuID & strunqdt
            strpkid = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strlang = dscoln.Tables(0).Rows(0)("evUsrBrwLang")
            StrOprBrID = dscoln.Tables(0).Rows(0)("evBrId")
            strDispFlds = DS.Tables(0).Rows(0)("DAcctID")

        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Change Col Value"

    ''' <summary>
    ''' For every event variable whose NAME equals ItemName, replaces its INNERTEXT with ItemValue,
    ''' or appends ItemValue when Uppend is True, so "AB" plus "C" gives "ABC". The item is removed
    ''' and added again because a Collection item cannot be assigned through its key; several
    ''' matches are all updated, and no match changes nothing.
    ''' </summary>
    Private Function FnChangeColValues(ByVal ItemName As String, ByVal ItemValue As String, Optional ByVal Uppend As Boolean = False)
        Dim i As Integer
        Dim strItmVal As Object
        Try
            ' With ColnEntVar still Nothing, UBound throws.
            For i = 0 To UBound(ColnEntVar)
                If ColnEntVar(i)("NAME") = ItemName Then
                    strItmVal = ColnEntVar(i)("INNERTEXT")
                    ColnEntVar(i).Remove("INNERTEXT")
                    If Uppend Then
                        ColnEntVar(i).Add((strItmVal + ItemValue), "INNERTEXT")
                    Else
                        ColnEntVar(i).Add(ItemValue, "INNERTEXT")
                    End If
                End If
            Next
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Assigning to Dataset"

    ''' <summary>
    ''' Adds ItmName as a new String column on the first table with ItmVal as its default, which
    ''' puts that value into every existing row and into rows added later. A column that already
    ''' exists makes Columns.Add throw, and a Nothing ItmVal throws at ToString.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim dcXMLData As New DataColumn

            dcXMLData.ColumnName = ItmName
            dcXMLData.DataType = System.Type.GetType("System.String")
            dcXMLData.DefaultValue = ItmVal.ToString()
            DSet.Tables(0).Columns.Add(dcXMLData)
        Catch ex As Exception
            Throw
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
    ''' Schema handed to the FuncGetXMLString calls and to objBL and objDAL; the entry points read
    ''' it, so it is set before they run.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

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

#End Region

#Region " Tasks "


#Region "Insurance"

    ''' <summary>
    ''' Appends one TBLOMTASK row per insurance control with enable, visible and read-only off,
    ''' row-hide on and no focus.
    ''' </summary>
    Private Function FnInsurTaskHide(ByVal ds As DataSet)
        FnTaskGroup(ds, "TXTInsurNo", "n", "n", "n", "y", "n", "", True)
        FnTaskGroup(ds, "CBOStatus", "n", "n", "n", "y", "n", "", True)
        FnTaskGroup(ds, "TTDInsurFrm_TEXT", "n", "n", "n", "y", "n", "", True)
        FnTaskGroup(ds, "TTDInsurTo_TEXT", "n", "n", "n", "y", "n", "", True)
        FnTaskGroup(ds, "TTCInsurAmt", "n", "n", "n", "y", "n", "", True)
        FnTaskGroup(ds, "TTCInsurPremAmt", "n", "n", "n", "y", "n", "", True)
        FnTaskGroup(ds, "TXTInsurCoName", "n", "n", "n", "y", "n", "", True)
        FnTaskGroup(ds, "MULInsurDesc", "n", "n", "n", "y", "n", "", True)
    End Function

    ''' <summary>
    ''' Appends one row per insurance control that enables and shows it, with focus moved to
    ''' TXTInsurNo.
    ''' </summary>
    Private Function FnInsurTaskShow(ByVal ds As DataSet)
        FnTaskGroup(ds, "TXTInsurNo", "y", "y", "n", "n", "n", "TXTInsurNo", True)
        FnTaskGroup(ds, "CBOStatus", "y", "y", "n", "n", "n", "TXTInsurNo", True)
        FnTaskGroup(ds, "TTDInsurFrm_TEXT", "y", "y", "n", "n", "n", "TXTInsurNo", True)
        FnTaskGroup(ds, "TTDInsurTo_TEXT", "y", "y", "n", "n", "n", "TXTInsurNo", True)
        FnTaskGroup(ds, "TTCInsurAmt", "y", "y", "n", "n", "n", "TXTInsurNo", True)
        FnTaskGroup(ds, "TTCInsurPremAmt", "y", "y", "n", "n", "n", "TXTInsurNo", True)
        FnTaskGroup(ds, "TXTInsurCoName", "y", "y", "n", "n", "n", "TXTInsurNo", True)
        FnTaskGroup(ds, "MULInsurDesc", "y", "y", "n", "n", "n", "TXTInsurNo", True)
    End Function

#End Region
    ''' <summary>
    ''' Builds control-state rows for the collateral panels and returns the same dataset it changed.
    ''' CollExt "Y" opens the collateral ID fields, otherwise they are shown read-only; the RC-book,
    ''' previous-owner and income rules run only when strOPRTN is not empty, then the insurance
    ''' fields follow InsurReq and FnTaskCollType sets the task name.
    ''' </summary>
    Private Function FnAssignTask(ByVal ds As DataSet) As DataSet
        If ds.Tables("TBLCONTROL").Rows(0)("CollExt") = "Y" Then
            FnTaskGroup(ds, "TXTColl_ID", "y", "y", "n", "n", "n", "CHKCollExt", True)
            FnTaskGroup(ds, "TTFTXTColl_ID", "y", "y", "n", "n", "n", "CHKCollExt", True)
        Else
            If strOPRTN <> "" Then
                FnTaskGroup(ds, "TXTColl_ID", "n", "y", "y", "n", "n", "CHKCollExt", True)
                FnTaskGroup(ds, "TTFTXTColl_ID", "n", "y", "y", "n", "n", "CHKCollExt", True)
            Else
                FnTaskGroup(ds, "TXTColl_ID", "n", "y", "y", "n", "n", "", True)
                FnTaskGroup(ds, "TTFTXTColl_ID", "n", "y", "y", "n", "n", "", True)
            End If
        End If

        If strOPRTN <> "" Then
            ' RtOfRCBook and New_or_Old pick the pair: Y with Old shows both fields, Y otherwise
            ' shows only TXTRCBookNo, N with Old shows only TTNNoOfPrevOwners, and N otherwise
            ' hides both. A RtOfRCBook other than Y or N adds no rows.
            If ds.Tables("LON_tCollatAMDetl").Rows(0)("RtOfRCBook") = "Y" And ds.Tables("LON_tCollatAMDetl").Rows(0)("New_or_Old") = "Old" Then
                FnTaskGroup(ds, "TXTRCBookNo", "y", "y", "n", "n", Nothing, "TXTRCBookNo", True)
                FnTaskGroup(ds, "TTNNoOfPrevOwners", "y", "y", "n", "n", Nothing, "CBONew_or_Old", True)
            ElseIf ds.Tables("LON_tCollatAMDetl").Rows(0)("RtOfRCBook") = "Y" And ds.Tables("LON_tCollatAMDetl").Rows(0)("New_or_Old") <> "Old" Then
                FnTaskGroup(ds, "TXTRCBookNo", "y", "y", "n", "n", Nothing, "TXTRCBookNo", True)
                FnTaskGroup(ds, "TTNNoOfPrevOwners", "n", "n", "y", "y", Nothing, "", True)
            ElseIf ds.Tables("LON_tCollatAMDetl").Rows(0)("RtOfRCBook") = "N" And ds.Tables("LON_tCollatAMDetl").Rows(0)("New_or_Old") <> "Old" Then
                FnTaskGroup(ds, "TXTRCBookNo", "n", "n", "y", "y", Nothing, "", True)
                FnTaskGroup(ds, "TTNNoOfPrevOwners", "n", "n", "y", "y", Nothing, "", True)
            ElseIf ds.Tables("LON_tCollatAMDetl").Rows(0)("RtOfRCBook") = "N" And ds.Tables("LON_tCollatAMDetl").Rows(0)("New_or_Old") = "Old" Then
                FnTaskGroup(ds, "TXTRCBookNo", "n", "n", "y", "y", Nothing, "", True)
                FnTaskGroup(ds, "TTNNoOfPrevOwners", "y", "y", "n", "n", Nothing, "CBONew_or_Old", True)
            End If

            ' Income fields open only when IncomeEarned is "Y"; any other value hides them and
            ' makes them read-only.
            If ds.Tables("LON_tCollatProp").Rows(0)("IncomeEarned") = "Y" Then
                FnTaskGroup(ds, "CBOIncomePeriod", "y", "y", "n", "n", Nothing, "CBOIncomePeriod", True)
                FnTaskGroup(ds, "TTCIncome", "y", "y", "n", "n", Nothing, "CBOIncomePeriod", True)
            Else
                FnTaskGroup(ds, "CBOIncomePeriod", "n", "n", "y", "y", Nothing, "", True)
                FnTaskGroup(ds, "TTCIncome", "n", "n", "y", "y", Nothing, "", True)
            End If
        End If

        ' InsurReq "Y" shows the insurance fields; any other value hides them.
        If ds.Tables("LON_tCollatDetl").Rows(0)("InsurReq") = "Y" Then
            FnInsurTaskShow(ds)
        Else
            FnInsurTaskHide(ds)
        End If
        FnTaskCollType(ds)
        Return ds
    End Function

#End Region

End Class
