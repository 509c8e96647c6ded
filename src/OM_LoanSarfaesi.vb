' Handles one screen whose record is keyed by branch, product and account IDs. Each request XML
' becomes datasets, is routed by its evOprtnTag mode to validation, data-access, draft or
' unauthorised-queue components, and goes back as a string array of status in (0) and reply XML in
' (1). FnFetchFrmDB, FnSetToDB and FnDeleteFrmDB first call FnAssgnEvToStr, which fills the
' instance fields the rest of the call reads: mode, user, menu, record key, strunqid and the
' connection string. They then open a connection under strunqid and close it in Finally, and
' writes run in a ReadCommitted transaction tracked by TxnFlag so Finally can roll back anything
' left open. Status "-1" marks success, while "0", "1" and other codes report rollbacks,
' validation messages or missing data. Calls on one instance read and overwrite the same fields,
' so they must not overlap.
#Region " OM_LoansSarfaesi Class- Object Manager Component"
Imports System
Imports DAL_LoansSarfaesi = WELNONO.DAL_Loans.DAL_LoanSarfaesi
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports WELNONO.DAL_WELNONO.clsWELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper.StrManip
Imports BL_LoanSarfaesi = WELNONO.BL_Loans.BL_LoanSarfaesi
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.BRValidation

Public  Class OM_LoanSarfaesi

#Region "Data Area"
    ''' <summary>
    ''' Message accumulator wrapped into every reply by FuncSetXMLString. Each FuncAppendMessage
    ''' call builds on its current value, and some branches replace it with a validator's message
    ''' text. Messages added during one call therefore remain for later calls on the same instance.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String

    ''' <summary>
    ''' strscreenxml holds the request's screen dataset serialised by FnAssgnEvToStr. strconn comes
    ''' from CBS_Config. strunqid is the first argument to every connection and transaction call on
    ''' objDATxn.
    ''' </summary>
    Dim strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' StrRet and StrLclRet start with upper bound 2, giving three elements, though only (0) status
    ''' and (1) reply XML are read. Component calls often replace them with the array the component
    ''' returns, so after such a call the field refers to that component's array.
    ''' </summary>
    Dim StrRet(2), strdraft, strstatus As String, StrLclRet(2), StrLclBR(2), strmode As String, strCrtdBy As String
    Dim strDtTime As String
    'Entcol variables  for XMl string parameter
    Dim strScrChangXML, strScrMVal, strScrID, strUsrID, strKyFlds As String, strPKID As String, strTblName As String
    Dim strid As String, strMsgID As String, strlinkid As String, stropbrid As String
    Dim strdispfld As String = ""
    Dim strtxnflag As String, strMnuID As String
    Dim strxmlval As String, strxml2 As String, strScrMnVal As String
    Dim strlogtime As String

    ''' <summary>
    ''' Entity collection filled from the request's environment values by FuncGetXMLString. It is
    ''' passed to every FuncSetXMLString so replies carry those values back, and
    ''' FnReturnRecStatusEnt and FnChngEntColValues alter it before some replies.
    ''' </summary>
    Dim colnEntVar() As Collection
    ''' <summary>
    ''' These datasets are instance fields reused across methods. For example, ds is reassigned by
    ''' FnFetchFrmDB, FnSetToDB, FnDeleteFrmDB, FnRtnListItem and FnCallFrmUIEvent, so its content
    ''' depends on the last method that set it.
    ''' </summary>
    Dim dsnew As New DataSet, dsobj As New DataSet, dsapp As New DataSet
    Dim dsby As New DataSet, dsdraft As New DataSet, ds As New DataSet
    Dim dsHis As New DataSet, dssel As New DataSet, dsun As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' True only between FuncBeginTransaction and the matching commit or rollback. Both FnSetToDB
    ''' and FnDeleteFrmDB roll back in Finally while it is True, which covers exceptions and
    ''' branches that never end the transaction.
    ''' </summary>
    Dim TxnFlag As Boolean

    Dim StrMsgParam, strerrmsg1 As String
    Dim strBrID, strPrdID, strAcctID As String
    Dim strmsgparam1 As String
    Dim strmsgparam2 As String
    Dim strerrmsgBR As String
    
    Dim objdal As New DAL_LoansSarfaesi

    Dim objxmlmsg As New WELNONOFRW.frw.ttxmlmessage.clsxmlmessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New clsWELNONOGEN
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objtheysdll As New StrManip
    Dim objdraft As New DAL_Draft
    Dim objuna As New TTUnAuthorized
    ''' <summary>
    ''' Owns the connection and transaction for this instance. All calls on it use strunqid, so
    ''' strunqid must be set by FnAssgnEvToStr before FuncCreateConnection.
    ''' </summary>
    Dim objDATxn As New DAComCon
    Dim objthedll As New StrManip
    Dim objconfig As New CBS_Config
    Dim objbl As New BL_LoanSarfaesi
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim strLang As String
    Dim objbr As New ClsBRValidation

#End Region

#Region "Fetch From DB"

    ''' <summary>
    ''' Returns screen data for the read-side modes: N and M validate, with M also loading stored
    ''' case data. U, H and G load a queued record, its history or a draft by HDU_PK_ID, and V loads
    ''' by branch, product and account. Exceptions are rethrown unchanged, and Finally closes the
    ''' connection on every path.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()

        Dim strOprRetVal() As String, strqueryid As String
        Dim dslocal, dssuit As DataSet
        Dim dtsuit As DataTable
        Dim strreturn, strlclmsgid As String, strretval() As String
        Dim objdscrtn As DataSet
        Dim strOthers As String
        Dim strparam As String
        Dim strparams As String
        Dim strsuitretval() As String

        Try

            ' ReDim leaves all three elements as Nothing. A mode that matches no Case falls
            ' through to the final Return with (0) and (1) still Nothing.
            ReDim strretval(2)
            ' Must run before the connection is opened, because it sets strunqid and strconn as
            ' well as strmode, strPKID and the record key fields read below.
            Call FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode
                Case "N"

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    'Business validations on the ds 
                    StrLclRet = objbl.FnRecValdtn1(strunqid, XMLStr)
                    ' Arrays are reference types, so from here strretval and StrLclRet are the
                    ' same array. Writing strretval(1) on the next lines also changes
                    ' StrLclRet(1).
                    strretval = StrLclRet
                    ds = objthedll.FnXMLToDS(strscreenxml)

                    strretval(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))

                    ' A "-1" from FnRecValdtn1 returns "-1" with the screen XML rebuilt from ds.
                    ' Any other code returns "1" with a V023 validation message naming "Record",
                    ' built over dsobj.
                    If StrLclRet(0) = "-1" Then
                        If strretval(0) = "-1" Then
                            strretval(0) = "-1"
                            strretval(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            strparam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strparam)
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            strretval(0) = "1"
                            strretval(1) = XMLStr
                        End If
                    Else
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        strparams = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strparams)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        strretval(0) = "1"
                        strretval(1) = XMLStr
                    End If

                Case "M"
                    ' Mode M validates the screen and, on success, overlays the stored case data
                    ' for the account onto TBLCONTROL before returning it.
                    ds = objthedll.FnXMLToDS(strscreenxml)

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ' Only a "-1" from FnRecValdtn continues to the lookup. Any other code returns
                    ' "1", with the validator's (1) text used as the message XML.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        ' The lookup uses the branch, product and account IDs read by
                        ' FnAssgnEvToStr, and its (1) is parsed before (0) is checked.
                        strsuitretval = objdal.FnLngetsuitdata(strunqid, strBrID, strPrdID, strAcctID)

                        dssuit = objthedll.FnXMLToDS(strsuitretval(1))
                        dslocal = New DataSet
                        dtsuit = New DataTable

                        If strsuitretval(0) = "-1" Then

                            ' Copies row 0 of the first returned table into row 0 of TBLCONTROL,
                            ' one screen column per stored column. Both names must exist in their
                            ' tables, or ADO.NET throws and the exception leaves through the
                            ' Catch. Only the first stored row is used.
                            ds.Tables("TBLCONTROL").Rows(0)("PRELIMIN") = dssuit.Tables(0).Rows(0)("PreliminDt")
                            ds.Tables("TBLCONTROL").Rows(0)("ttsfplintamt") = dssuit.Tables(0).Rows(0)("Decreeamt")
                            ds.Tables("TBLCONTROL").Rows(0)("Final") = dssuit.Tables(0).Rows(0)("FinalDecDt")
                            ds.Tables("TBLCONTROL").Rows(0)("FDP") = dssuit.Tables(0).Rows(0)("FDPAmt")
                            ds.Tables("TBLCONTROL").Rows(0)("EXEC") = dssuit.Tables(0).Rows(0)("ExecutionDt")
                            ds.Tables("TBLCONTROL").Rows(0)("Mulremark") = dssuit.Tables(0).Rows(0)("SuitRemarks")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTADD") = dssuit.Tables(0).Rows(0)("PropAddr")
                            ds.Tables("TBLCONTROL").Rows(0)("TTMeasure") = dssuit.Tables(0).Rows(0)("Measurements")
                            ds.Tables("TBLCONTROL").Rows(0)("TTBorder") = dssuit.Tables(0).Rows(0)("Border")
                            ds.Tables("TBLCONTROL").Rows(0)("TTEAST") = dssuit.Tables(0).Rows(0)("Eastby")
                            ds.Tables("TBLCONTROL").Rows(0)("TTWEST") = dssuit.Tables(0).Rows(0)("westby")
                            ds.Tables("TBLCONTROL").Rows(0)("TTSouth") = dssuit.Tables(0).Rows(0)("Southby")
                            ds.Tables("TBLCONTROL").Rows(0)("TTNORTH") = dssuit.Tables(0).Rows(0)("Northby")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDAOFNOTICEISSEDT") = dssuit.Tables(0).Rows(0)("DemandNoticedt")
                            ds.Tables("TBLCONTROL").Rows(0)("DN1") = dssuit.Tables(0).Rows(0)("DNdt1")
                            ds.Tables("TBLCONTROL").Rows(0)("DN2") = dssuit.Tables(0).Rows(0)("DNdt2")
                            ds.Tables("TBLCONTROL").Rows(0)("DN3") = dssuit.Tables(0).Rows(0)("DNdt3")
                            ds.Tables("TBLCONTROL").Rows(0)("DN4") = dssuit.Tables(0).Rows(0)("DNdt4")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDEM1") = dssuit.Tables(0).Rows(0)("DMDAMT1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDEM2") = dssuit.Tables(0).Rows(0)("DMDAMT2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDEM3") = dssuit.Tables(0).Rows(0)("DMDAMT3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDEM4") = dssuit.Tables(0).Rows(0)("DMDAMT4")
                            ds.Tables("TBLCONTROL").Rows(0)("TTpublicationdt") = dssuit.Tables(0).Rows(0)("PublicationDt")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDAOFPOSSIONDT") = dssuit.Tables(0).Rows(0)("PossesionDt")
                            ds.Tables("TBLCONTROL").Rows(0)("CBOFSARFAESIINITD") = dssuit.Tables(0).Rows(0)("Possesion")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDSYM") = dssuit.Tables(0).Rows(0)("SymPublicationDt")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDCJM") = dssuit.Tables(0).Rows(0)("Fillingdt")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDPublic") = dssuit.Tables(0).Rows(0)("PhyPossesionDT")
                            ds.Tables("TBLCONTROL").Rows(0)("TTVAL") = dssuit.Tables(0).Rows(0)("Valuationdt")
                            ds.Tables("TBLCONTROL").Rows(0)("Nature") = dssuit.Tables(0).Rows(0)("NatureofProp")
                            ds.Tables("TBLCONTROL").Rows(0)("ttsfVALOFPROPERTY") = dssuit.Tables(0).Rows(0)("Marketval")
                            ds.Tables("TBLCONTROL").Rows(0)("Forced") = dssuit.Tables(0).Rows(0)("DistressOrForced")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDRP1") = dssuit.Tables(0).Rows(0)("ReserveDt1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDAOFSALEDT") = dssuit.Tables(0).Rows(0)("SaleDt1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDSN1") = dssuit.Tables(0).Rows(0)("PublicationsaleDT1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDDA1") = dssuit.Tables(0).Rows(0)("AuctionDt1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTNO1") = dssuit.Tables(0).Rows(0)("NOofBidders1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTName1") = dssuit.Tables(0).Rows(0)("BidderName1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTBID1") = dssuit.Tables(0).Rows(0)("BidAmt1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDCERT1") = dssuit.Tables(0).Rows(0)("CertsaleDt1")
                            ds.Tables("TBLCONTROL").Rows(0)("Mulremark1") = dssuit.Tables(0).Rows(0)("SarfesiRemarks1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDRP2") = dssuit.Tables(0).Rows(0)("ReserveDt2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDSN2") = dssuit.Tables(0).Rows(0)("SaleDt2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDPublic2") = dssuit.Tables(0).Rows(0)("PublicationsaleDT2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDDA2") = dssuit.Tables(0).Rows(0)("AuctionDt2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTNO2") = dssuit.Tables(0).Rows(0)("NOofBidders2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTName2") = dssuit.Tables(0).Rows(0)("BidderName2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTBID2") = dssuit.Tables(0).Rows(0)("BidAmt2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDCERT2") = dssuit.Tables(0).Rows(0)("CertsaleDt2")
                            ds.Tables("TBLCONTROL").Rows(0)("Mulremark2") = dssuit.Tables(0).Rows(0)("SarfesiRemarks2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDRP3") = dssuit.Tables(0).Rows(0)("ReserveDt3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDSN3") = dssuit.Tables(0).Rows(0)("SaleDt3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDPublic3") = dssuit.Tables(0).Rows(0)("PublicationsaleDT3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDDA3") = dssuit.Tables(0).Rows(0)("AuctionDt3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTNO3") = dssuit.Tables(0).Rows(0)("NOofBidders3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTName3") = dssuit.Tables(0).Rows(0)("BidderName3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTBID3") = dssuit.Tables(0).Rows(0)("BidAmt3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDCERT3") = dssuit.Tables(0).Rows(0)("CertsaleDt3")
                            ds.Tables("TBLCONTROL").Rows(0)("Mulremark3") = dssuit.Tables(0).Rows(0)("SarfesiRemarks3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTRES1") = dssuit.Tables(0).Rows(0)("RerservePrice1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTRES2") = dssuit.Tables(0).Rows(0)("RerservePrice2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTRES3") = dssuit.Tables(0).Rows(0)("RerservePrice3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDdateofsuit") = dssuit.Tables(0).Rows(0)("Dateofsiuit")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTPlaintAmt") = dssuit.Tables(0).Rows(0)("Plaintamt")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTappeal") = dssuit.Tables(0).Rows(0)("Appeal")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTfdpCaseno") = dssuit.Tables(0).Rows(0)("FDPNO")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTepfail") = dssuit.Tables(0).Rows(0)("EPFailed")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTNtrSuit") = dssuit.Tables(0).Rows(0)("Ntrofsuit")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTSuitno") = dssuit.Tables(0).Rows(0)("SuitNo")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTpnladvcate") = dssuit.Tables(0).Rows(0)("NamePanlAdvct")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTApealno") = dssuit.Tables(0).Rows(0)("AppealNo")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDjdgmntord") = dssuit.Tables(0).Rows(0)("DtOfJudgment")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDjdgmntep") = dssuit.Tables(0).Rows(0)("DtOfJudgmentEp")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDDtpostkn") = dssuit.Tables(0).Rows(0)("SymDtPosTkn")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDDtPhyDtpostkn") = dssuit.Tables(0).Rows(0)("PhyDtPosTkn")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTNmEnfragncy") = dssuit.Tables(0).Rows(0)("NmeEnforagncy")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTLitigtion") = dssuit.Tables(0).Rows(0)("Litigation")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTNamecourt") = dssuit.Tables(0).Rows(0)("NameofCourt")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTcaseno") = dssuit.Tables(0).Rows(0)("CaseNO")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTOutcmcase") = dssuit.Tables(0).Rows(0)("Outcomeofcase")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTvalrname") = dssuit.Tables(0).Rows(0)("NmeofpnlVlr")

                            ' Success returns "-1" with the filled TBLCONTROL. A lookup status
                            ' other than "-1" returns "1" with V017 over the unchanged screen
                            ' dataset.
                            strretval(0) = "-1"
                            strretval(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                        Else
                            strretval(0) = "1" 'no data found for the account
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                            strretval(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return strretval
                        End If
                        Return strretval

                    Else
                        ' The validator's (1) becomes the message XML, and the returned array is
                        ' the validator's own array with (0) set to "1".
                        StrLclRet(0) = "0"
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If

                Case "U"

                    ' Mode U loads the queued unauthorised record whose key is HDU_PK_ID in the
                    ' incoming TBLCONTROLDEF.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strOprRetVal = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(strOprRetVal(1))
                    ' The queue reply is nested: its first table's first cell holds the stored
                    ' screen XML, which is parsed again to get the record's datasets.
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0))

                    ' Runs before the reply is built, so the reply carries whatever status entries
                    ' this call sets in colnEntVar.
                    Call objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    strreturn = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    strretval(0) = "-1"
                    strretval(1) = strreturn

                Case "V"
                    'for verify fetch data
                    Dim dverifetch As New DataTable
                    
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Validation runs on the incoming screen XML rebuilt from dsobj, not on
                    ' strscreenxml.
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    ' In mode V a "-1" stops the fetch with V002 naming BrID, PrdID and AcctID,
                    ' and a "0" stops it with the validator's message. Only other codes reach the
                    ' lookup below.
                    If StrLclRet(0) = "-1" Then

                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        strparam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("BrID, PrdID, AcctID", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strparam)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        Return StrLclRet

                    ElseIf StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    'Query data to verify and fetch after keyfields
                    strsuitretval = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)

                    ' Any lookup status except "1" counts as found. A "1" returns "1" with P019.
                    If strsuitretval(0) <> "1" Then

                        dssel = objthedll.FnXMLToDS(strsuitretval(1))

                        ' A DataTable can belong to only one DataSet, so TBLCONTROLDEF is copied
                        ' before being added to the result. Adding the original would throw
                        ' because it already belongs to dsobj.
                        dverifetch = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dssel.Tables.Add(dverifetch)
                        Call objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                        strretval(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                        ' The integer -1 is converted to the string "-1" on assignment to the
                        ' String array element.
                        strretval(0) = -1
                        Return strretval

                    Else
                        strretval(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        strretval(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return strretval

                    End If

                Case "H"

                   
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' Mode H loads the history rows for the HDU_PK_ID in the incoming control
                    ' table.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strOprRetVal = objdal.FnGetHist(strunqid, strPKID)

                    If strOprRetVal(0) <> "1" Then

                        dsHis = objthedll.FnXMLToDS(strOprRetVal(1))

                        ' The first history table is renamed so the reply presents it as SAM_tERT,
                        ' whatever name the history XML carried.
                        dsHis.Tables(0).TableName = "SAM_tERT"

                        ' Copied for the same reason as in mode V: TBLCONTROLDEF already belongs
                        ' to dsobj.
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dsHis.Tables.Add(dt)
                        Call objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        strretval(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        strretval(0) = -1
                        Return strretval

                    Else
                        strretval(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        strretval(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return strretval
                    End If

                Case "G"
                    Dim ddraft As New DataSet

                    ' Mode G loads a saved draft by HDU_PK_ID and, like mode U, unwraps XML nested
                    ' in the first cell of the first table.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strOprRetVal = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(strOprRetVal(1))
                    ddraft = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0))

                    'added for draft delete when auth goes for amend.
                    ddraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID

                    ' The key is written back because FnSetToDB mode GC deletes the draft by the
                    ' strPKID it reads from the submitted TBLCONTROLDEF. The reply must therefore
                    ' carry the key the draft was loaded under.
                    strretval(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ddraft, StrErrMsg)
                    strretval(0) = -1

            End Select

            ' Reached by N, U and G, and by any unmatched mode. M, V and H return from inside
            ' their branches.
            Return strretval

        Catch ex As Exception
            ' A bare Throw keeps the original stack trace; Finally still closes the connection
            ' first.
            Throw
        Finally
            Call objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

#End Region

#Region "Business/Update"

    ''' <summary>
    ''' Dispatches on evOprtnTag. NC and GC queue a new record for approval, and GC also deletes its
    ''' draft. MC queues a modification, A approves and posts, NF saves a new draft, GF updates a
    ''' draft and R rejects. Each writing mode opens its own ReadCommitted transaction on the
    ''' strunqid connection. An exception is passed on to the caller after the Finally rolls back any
    ''' open transaction.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim DScommit As New DataSet
            Dim StrErrCode As String, strmsgvl, strScrChangXML, strErrDesc As String, strOprRetVal() As String, strxml As String, strmode1 As String, strqueryid As String, strlocal As String = "-1"
            Dim strmsgcode As String, strapprret() As String, dsnewDB, dsoldDB As DataSet
            Dim strstatneed, strstatchg, stridxval As String
            Dim strkeyfields As String
            Dim txnTrue As Boolean
            ' Default status for modes that end at the shared Return StrRet. It stays "-1" unless
            ' a branch sets "0" or replaces the array.
            StrRet(0) = "-1"
            Dim strdtfld As String
            Dim strmsg As String
            ' Parsing must come before the connection opens, because it computes strunqid and
            ' strconn.
            Call FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode

                ' NC saves a new record to the unauthorised queue. GC does the same and then
                ' deletes the draft it came from, both in one transaction.
                Case "NC", "GC"
                    Dim stracheck, strstatinserted, strlocalacheck, straxmlfinal As String
                    Dim strvalparam As String
                    Dim strlocal9 As String
                    Dim strfields As String
                    Dim strcolname(1), strcolval(1), strcolname1(1), strcolval1(1) As String

                    stracheck = "N"
                    strstatinserted = "Y"
                    ' The screen dataset is rebuilt from strscreenxml so the validator and the
                    ' queue see the same serialised content.
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    dsnew = ds.Copy
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    strscreenxml = objthedll.FnDSToXML(ds)
                    ' The transaction opens only after validation returns "-1", so a validation
                    ' failure writes nothing.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        ' FnChkApprv replaces the StrRet array. This branch returns StrLclRet, so
                        ' StrRet's contents do not reach the caller here.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID) 'Only for Changing the STATUS(Checker,Maker)
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        ' strlocal starts as "-1", and any failing step sets it to "0". The commit
                        ' below happens only if it is still "-1", and P006 is appended only after
                        ' a successful insert.
                        If StrLclRet(0) <> "-1" Then strlocal = "0"
                        If strlocal = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        ' Status is forced to "-1" after the insert. In GC it is then replaced by
                        ' the draft delete's own result array.
                        StrLclRet(0) = "-1"

                        ' Example: insert "-1" and draft delete "-1" commit, returning (0) "-1". A
                        ' delete returning "0" sets strlocal "0" and rolls back, returning (0)
                        ' "0".
                        If strmode = "GC" Then
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                strlocal = "0"
                            End If
                        End If
                        If strlocal = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                            StrLclRet(0) = "0"
                        End If
                    ElseIf StrLclRet(0) = "1" Then
                        ' A validator status of "1" becomes V023 naming "Record". Any other status
                        ' keeps the validator's code, and its (1) text becomes the message.
                        StrMsgParam = "Record"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        strvalparam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strvalparam)
                        StrLclRet(0) = "1"
                    Else
                        StrErrMsg = StrLclRet(1)
                    End If
                    ' Every NC and GC reply is rebuilt here from the submitted screen (dsobj),
                    ' replacing the (1) values set above.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                ' MC queues a modified record like NC, but on success it returns through the
                ' shared tail. The caller then gets StrRet, with "-1" after a commit and "0" after
                ' a rollback.
                Case "MC"
                    Dim stracheck, strstatinserted, strlocalacheck, straxmlfinal As String
                    Dim strvalparam As String
                    Dim i As Integer = 0
                    Dim strlocal9 As String
                    Dim strfields As String
                    Dim strcolname(1), strcolval(1), strcolname1(1), strcolval1(1) As String


                    strstatinserted = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    straxmlfinal = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, straxmlfinal)
                    strscreenxml = objthedll.FnDSToXML(ds)
                    ' This second validation, on the raw request XML, decides the branch; the
                    ' first call's result is overwritten before it is read.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID) 'Only for Changing the STATUS(Checker,Maker)
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) <> "-1" Then strlocal = "0"
                        If strlocal = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    If strmode = "GC" Then
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If StrLclRet(0) <> "-1" Then
                            strlocal = "0"
                        End If
                    End If
                    ' Commit requires that the insert succeeded; TxnFlag is cleared on both paths
                    ' so Finally does not roll back again.
                    If strlocal = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If


                Case "A"
                    Dim dsaApp As New DataSet

                    Dim dsval As New DataSet
                    Dim Sreturnvalue As String, strapprlimit As String = "N", stralmode As Integer = 1, stratuh As String
                    ' Mode A approves the queued record: FnApprove runs inside the transaction,
                    ' and its status decides whether anything is posted.
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    dsnew = ds.Copy
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    strapprret = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    ' Only status "1" posts the record. For "2" to "5" just a message code is
                    ' chosen, and for "3" to "5" the status "0". The transaction is neither
                    ' committed nor rolled back here, so TxnFlag stays True and the Finally block
                    ' rolls back whatever FnApprove wrote.
                    If strapprret(0) = "1" Then
                        ' For status "1", the approval reply's first cell holds the queued screen
                        ' XML. Columns 1 onward of that same row carry extra values to post with
                        ' it.
                        dsaApp = objthedll.FnXMLToDS(strapprret(1))
                        dsval = objthedll.FnXMLToDS(dsaApp.Tables(0).Rows(0).Item(0))
                        ds = dsval.Copy
                        Dim j As Integer
                        ' Starts at 1 to skip the XML cell. Example: reply columns (xml, c1, c2)
                        ' add string columns c1 and c2 to ds's first table with row 0's values. A
                        ' name already in that table makes Columns.Add throw, and Finally then
                        ' rolls back.
                        For j = 1 To dsaApp.Tables(0).Columns.Count - 1
                            Call FnAssignToDS(ds, dsaApp.Tables(0).Columns(j).ToString, dsaApp.Tables(0).Rows(0).Item(j))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strxml = objthedll.FnDSToXML(ds)
                        ' Posting receives the combined XML, with the approval-limit flag "N" and
                        ' mode value 1, plus AllowOverride from the caller.
                        StrLclRet = objdal.FnSarfaesiApp(strMnuID, strunqid, strxml, strDtTime, strUsrID, AllowOverride, strapprlimit, stralmode, strmode, strLang)

                        ' Removes the record from the unauthorised queue in the same transaction,
                        ' so posting and removal commit or roll back together.
                        strOprRetVal = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If StrLclRet(0) = "-1" And strOprRetVal(0) = "-1" Then

                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                        ' The message follows the commit: P003 when posting and the queue delete
                        ' both succeeded, E014 otherwise.
                        If StrLclRet(0) = "-1" And strOprRetVal(0) = "-1" Then
                            strmsgcode = "P003"
                        Else
                            strmsgcode = "E014"
                        End If

                    Else
                        If strapprret(0) = "2" Then

                            strmsgcode = "P003"
                        ElseIf strapprret(0) = "3" Then

                            strmsgcode = "P009"
                            StrRet(0) = "0"
                        ElseIf strapprret(0) = "4" Then

                            strmsgcode = "P010"
                            StrRet(0) = "0"
                        ElseIf strapprret(0) = "5" Then

                            strmsgcode = "P007"
                            StrRet(0) = "0"
                        End If
                    End If
                    ' The message is chosen by code and appended once for every approval outcome,
                    ' then the reply is built over ds.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strmsgcode, "PROCESS", objthedll.FNReadResource(strmsgcode, strLang, "MSG"))
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                ' NF stores the screen XML as a new draft under the record key and display field,
                ' committing only when the insert returns "-1".
                Case "NF"
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' FnInsertDraft's array replaces StrRet, so the status returned from the
                    ' shared tail is the draft insert's status.
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "Err001", "validation", objthedll.FNReadResource("Err001", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    End If
                    ' Rollback on failure keeps a failed draft insert from leaving partial rows;
                    ' the Err001 message is still returned.
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                ' GF overwrites the existing draft identified by HDU_PK_ID in the submitted
                ' control table with the current screen XML.
                Case "GF"
                    ds = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' As in NF, the update's own array becomes StrRet, so its (0) is the status
                    ' the caller sees.
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objthedll.FNReadResource("E001", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                ' R rejects the queued record and removes it from the queue in one transaction.
                Case "R"
                    Dim strstatneed1, strstatchg1 As String
                    Dim istrans As Integer
                    strstatneed1 = "R"
                    istrans = 1
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' Commit depends on FnReject's status alone; the queue delete's result in
                    ' strOprRetVal is not part of the decision.
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    strOprRetVal = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    strxml = objthedll.FnDSToXML(ds)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' P004 is appended only after a successful reject. The commit then follows,
                    ' and StrLclRet(1) is rebuilt at the shared tail anyway.
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))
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
                        ' On a failed reject the transaction is left open with TxnFlag True, so
                        ' Finally rolls back both the reject and the queue delete.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", strLang, "MSG"))
                        StrRet(0) = "0"
                    End If
            End Select
            ' Shared tail for MC, A, NF, GF and R: the reply is always rebuilt from the submitted
            ' screen and the accumulated messages, replacing any (1) set in the branch.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw


        Finally
            ' TxnFlag still True means a branch or an exception left the transaction open, so it
            ' is rolled back before the connection closes.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            Call objDATxn.FuncCloseConnection(strunqid)

        End Try
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Only mode D deletes; (0) carries the delete's status and (1) the reply. Exceptions are passed on to the caller: the Finally rolls
    ''' back and closes first.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)

        ' Passed to FndeleteAst as False; its value after the call is not read here.
        Dim del As Boolean = False
        Dim strlinkcodes, strdel As String, strDelParam, strvalid, straxmlfinal As String
        Dim strdelret(2) As String
        Dim stridxval1, strcusttype As String
        Dim strmode1 As String
        
        Try

            ' After parsing, the AssetCode column is read from the screen table for every mode, so
            ' a request lacking that column throws even when no delete is attempted.
            Call FnAssgnEvToStr(strXML, colnEntVar, dsobj)

            ''for getting the keyfields and validate key fields are blank
            strvalid = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")

            ' Only mode D opens a connection and deletes. Other modes skip to the reply, whose (0)
            ' is whatever the StrLclRet field last held.
            If strmode = "D" Then
            
                objDATxn.FuncCreateConnection(strunqid, strconn)

                objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                TxnFlag = True
                ''Checking Screen level XML and timestamp before UPDATE/DELETE/UNATH/
                ds = objthedll.FnXMLToDS(strscreenxml)
                straxmlfinal = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema
                strdel = "Y"
                ' The delete is identified by screen ID and the branch|product|account key in
                ' strScrMVal, with the flag "Y".
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strdel, del)

                ' On success P004 is appended and the transaction commits. On failure the
                ' validator-style message in (1) becomes StrErrMsg and the open transaction is
                ' left to Finally's rollback.
                If StrLclRet(0) = "-1" Then

                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))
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
                    StrErrMsg = StrLclRet(1)
                End If
            End If

            ' The reply is rebuilt over the submitted screen, and (0) is copied from StrLclRet
            ' into a fresh array so the caller does not receive the shared field array.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            strdelret(1) = StrLclRet(1)
            strdelret(0) = StrLclRet(0)
            Return strdelret
        Catch ex As Exception
            Throw

        Finally
            ' Same rule as FnSetToDB: a transaction still flagged open is rolled back before the
            ' connection closes.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            Call objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

#End Region

#Region "Private Functions & Subs"

    ''' <summary>
    ''' Adds a string column named ItmName to the first table and sets it on row 0 only. The table
    ''' must have at least one row, and ItmName must not already be a column, or ADO.NET throws.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Schema used by FnAssgnEvToStr, FnInitPage and FnCallFrmUIEvent when parsing request XML, and
    ''' handed to the validation and data-access components. It must be set before those calls.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Backing fields for the parent screen properties, which the shown code only stores and
    ''' returns.
    ''' </summary>
    Private _ParentScrId, _ParentMnuId, _ParentXML As String
    Public Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    Public Property ParentMnuId() As String
        Get
            ParentMnuId = _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    ''' <summary>
    ''' Parses the request XML twice: once with schema validation into colnEntVar and dsScreen, and
    ''' once into a plain environment table. It then fills the instance fields every later step
    ''' reads. The Coln parameter is not used; colnEntVar is written directly.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsScreen As DataSet)

        Try
            'Get the data from the screen and xml data set 

            dsScreen = New DataSet
            Dim dsTemp As New DataSet
            ' Cleared first so that, if parsing throws, no earlier request's mode remains in
            ' strmode.
            strmode = ""

            'validating schema
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, dsScreen, StrErrMsg, _ScrXmlSchema)

            ' Fills dsTemp with the ev fields of the request as one row, read by column name
            ' below.
            objxmlmsg.FuncGetXMLString(strXML, dsTemp, dsScreen, StrErrMsg)

            ' Each environment column must be present; reading a missing column throws, and the
            ' exception is rethrown to the public entry point.
            strScrID = dsTemp.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsTemp.Tables(0).Rows(0).Item("evUsrId")
            strmode = dsTemp.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsTemp.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = dsTemp.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = dsTemp.Tables(0).Rows(0).Item("evDateTime")
            strLang = dsTemp.Tables(0).Rows(0).Item("evUsrBrwLang")
            ' The first screen table is taken as the record table, and its row 0 must hold BrID,
            ' PrdID and AcctID.
            strTblName = dsScreen.Tables(0).TableName
            ' Plain concatenation, for example user "U1", screen "S2" and date-time "T3" give
            ' "U1S2T3". Two requests with the same user, screen and date-time share one key.
            strunqid = strUsrID & strScrID & strDtTime
            ''creating connection string

            strconn = objconfig.GetCnStr

            ' Builds the record key passed to the queue, draft and delete calls, for example BrID
            ' "01", PrdID "LN" and AcctID "9" give "01|LN|9".
            strScrMVal = dsScreen.Tables(strTblName).Rows(0).Item("BrID") + "|" + dsScreen.Tables(strTblName).Rows(0).Item("PrdID") + "|" + dsScreen.Tables(strTblName).Rows(0).Item("AcctID")
            strBrID = dsScreen.Tables(strTblName).Rows(0).Item("BrID")
            strPrdID = dsScreen.Tables(strTblName).Rows(0).Item("PrdID")
            strAcctID = dsScreen.Tables(strTblName).Rows(0).Item("AcctID")
            ' Serialises the validated screen so later steps can re-parse a fresh copy instead of
            ' editing dsobj.
            strscreenxml = objthedll.FnDSToXML(dsScreen)
            ' TBLCONTROLDEF with an HDU_PK_ID column must be present in every request this class
            ' parses here.
            strPKID = dsScreen.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            stropbrid = dsTemp.Tables(0).Rows(0).Item("evBrId")

        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Asks the sequence creator for the next value of strPurpose, optionally per branch. If the
    ''' reply has no table or no rows, the function ends without Return and yields Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        ''function to get code for field

        Dim tmpDS, dstemp As New DataSet
        Dim strcurValue As String

        Try

            tmpDS = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID))

            ' Both checks guard the Rows(0) read, so an empty reply gives Nothing instead of an
            ' exception.
            If tmpDS.Tables.Count > 0 Then
                If tmpDS.Tables(0).Rows.Count > 0 Then

                    strcurValue = tmpDS.Tables(0).Rows(0).Item("Value")
                    Return strcurValue
                End If
            End If

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the list items for strPurpose as XML. It passes the strunqid field, which holds
    ''' whatever an earlier call on this instance set, and replaces the shared ds field.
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
    ''' Offers strCurVal to the sequence creator and returns its replacement when the reply's
    ''' Changed is not "0". Example: passing "105" with Changed "1" and Value "106" returns "106";
    ''' with Changed "0" it returns "105".
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        ''function to check and get next value

        Try

            Dim tmpDS, dsTemp As New DataSet, strRetCurValue As String

            dsTemp = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
            ' Assumes the reply has a first table with at least one row; otherwise the Rows(0)
            ' access throws and is rethrown.
            If dsTemp.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strRetCurValue = dsTemp.Tables(0).Rows(0).Item("Value")
            Else
                strRetCurValue = strCurVal
            End If

            Return strRetCurValue

        Catch
            Throw

        End Try

    End Function

#End Region

#Region "InitPage"
    ''' <summary>
    ''' Prepares the screen's initial reply. It parses the request with schema validation, fills
    ''' environment fields, stamps branch, operating branch and menu into LON_tInstEnt, and returns
    ''' "-1" with the resulting XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            ' This local ds hides the ds field, so page initialisation leaves the shared dataset
            ' unchanged.
            Dim ds As New DataSet
            Dim strInitRet(2) As String
            Dim objUserColl As Object
            Dim strScrChangXML As String
            Dim strTodayDate As Date
            Dim strthedate As String = ""
            Dim strlanguage As String
            Dim strlinkcodes As String
            Dim strstatus As String
            ds.DataSetName = "DETAIL"
            ' The schema must define the LON_tInstEnt table with one row, because the lines below
            ' write to Rows(0).
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            strScrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            ' Unlike FnAssgnEvToStr, the key is built from colnEntVar values, with the same user,
            ' screen and date-time concatenation.
            strunqid = strUsrID & strScrID & strDtTime
            ' Both BrID and OprBrID receive evBrId, so a new entry starts with the operating
            ' branch as its own branch.
            ds.Tables("LON_tInstEnt").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ds.Tables("LON_tInstEnt").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ds.Tables("LON_tInstEnt").Rows(0)("MnuId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            stropbrid = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strInitRet(0) = "-1"
            strInitRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return strInitRet
        Catch
            Throw
        End Try
    End Function
#End Region

#Region "Combo fill/Event based dwn fill"
    ''' <summary>
    ''' Handles a UI event by toggling the task name in colnEntVar on the SecAmtChk flag and
    ''' returning the screen. It parses into the shared ds field and returns the shared StrRet
    ''' array.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try

            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ' Only "Y" enables the task. Any other value disables it and resets both percentage
            ' bounds to 0, so disabled screens never carry stale bounds.
            If ds.Tables(0).Rows(0).Item("SecAmtChk") = "Y" Then
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_ENB")

            Else
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_DSB")
                ds.Tables(0).Rows(0).Item("SecPercentLBound") = 0
                ds.Tables(0).Rows(0).Item("SecPercentUBound") = 0
            End If
            ' The returned array is the StrRet field itself, so a later call on this instance that
            ' writes StrRet changes what the caller holds.
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try

    End Function


#End Region

    ''' <summary>
    ''' Caption XML handed to the validation component with the schema before each validation call.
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

#End Region
