' Serves a screen keyed by branch, product and account: each entry point takes a request XML of
' event fields and screen tables and answers with a string array, status in element 0 and response
' XML with messages in element 1. FnFetchFrmDB reads by operation tag (current suit data, a queued
' record, history or a draft). FnSetToDB queues changes for approval, approves or rejects queued
' records and saves drafts, each inside a transaction. FnDeleteFrmDB deletes. FnAssgnEvToStr runs
' first in these three and fills the instance fields that every later step reads.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data.SqlClient

Public Class OM_LoanSuit

    ''' <summary>
    ''' Message accumulator passed to every FuncSetXMLString call. It starts as an empty ERRMSG
    ''' element; FuncAppendMessage returns it with one more coded message, and some branches replace
    ''' it outright with the message text returned by a validation or data-access call.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''' <summary>
    ''' strscreenxml holds the parsed screen tables serialised back to XML, strconn the configured
    ''' connection string, and strunqid the key under which objDATxn keeps this request's connection
    ''' and transaction; FnAssgnEvToStr sets all three.
    ''' </summary>
    Dim strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' Status and response pair: element 0 carries the status and element 1 the response XML;
    ''' element 2 is not read here. FnSetToDB and FnCallFrmUIEvent use this field, while
    ''' FnFetchFrmDB and FnDeleteFrmDB declare local arrays of the same name that shadow it.
    ''' </summary>
    Dim StrRet(2), strdraft, strstatus As String
    ''' <summary>
    ''' Receives the arrays returned by validation, queue, draft and data-access calls, and is then
    ''' reused to carry this class's own status and response in several branches.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim StrLclBR(2) As String
    ''' <summary>
    ''' strmode is the operation tag read from evOprtnTag; each entry point's Select Case chooses
    ''' its branch by it. strDtTime comes from evDateTime and forms part of strunqid.
    ''' </summary>
    Dim strmode, strCrtdBy, strDtTime, strScrChangXML As String
    ''' <summary>
    ''' strScrMVal is the "BrID|PrdID|AcctID" key passed to the approval queue and delete calls;
    ''' strPKID is HDU_PK_ID from TBLCONTROLDEF, used for history, queue and draft lookups;
    ''' strTblName is the name of the request's first screen table.
    ''' </summary>
    Dim strScrMVal, strScrID, strUsrID, strKyFlds, strPKID, strTblName, strid, strMsgID, strlinkid, stropbrid As String
    ''' <summary>
    ''' Passed as the display field to queue and draft inserts and draft updates; this class never
    ''' assigns it after this initialiser.
    ''' </summary>
    Dim strdispfld As String = ""
    Dim strtxnflag, strMnuID As String
    Dim strxml, strxml2 As String
    Dim strScrMnVal As String
    Dim strlogtime As String
    ''' <summary>
    ''' Entity collection filled when a request is parsed and handed to every FuncSetXMLString and
    ''' FnReturnRecStatusEnt call, so event values travel from request to response through it.
    ''' </summary>
    Dim colnEntVar() As Collection
    Dim dsnew As New DataSet
    ''' <summary>
    ''' Screen tables of the current request as parsed by FnAssgnEvToStr; responses that echo the
    ''' request, and the common tail of FnSetToDB, are built from it.
    ''' </summary>
    Dim dsobj As New DataSet
    Dim dsapp As New DataSet
    Dim dsby As New DataSet
    Dim dsdraft As New DataSet
    ''' <summary>
    ''' Working dataset shared by most branches. Depending on the branch it is rebuilt from
    ''' strscreenxml, replaced by fetched or queued XML, or emptied, so its content at any point
    ''' depends on which branch ran last.
    ''' </summary>
    Dim ds As New DataSet
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim dsun As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' Data access for stored suit data, history, the approved-record update and the delete.
    ''' </summary>
    Dim objdal As New WELNONO.DAL_Loans.DAL_LoanSuit()
    ''' <summary>
    ''' Parses requests into datasets and entity collections, and builds response XML and appended
    ''' messages.
    ''' </summary>
    Dim objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip()
    ''' <summary>
    ''' Draft store: insert, fetch, update and delete by HDU_PK_ID.
    ''' </summary>
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Approval queue: approval check, insert, fetch, approve, delete and reject.
    ''' </summary>
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Holds the connection and transaction under strunqid; every entry point that opens a
    ''' connection closes it in its Finally block.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' True from FuncBeginTransaction until a branch commits or rolls back; the Finally blocks roll
    ''' back while it is still True.
    ''' </summary>
    Dim TxnFlag As Boolean
    ''' <summary>
    ''' Validator used before reads and writes; ScrXmlSchema and ScrXmlCaption are copied onto it in
    ''' each branch right before its validation call.
    ''' </summary>
    Dim objbl As New BL_Loans.BL_LoanSuite
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim strLang As String
    Dim StrMsgParam As String
    Dim strerrmsg1 As String
    ''' <summary>
    ''' Key fields taken from row 0 of the request's first table, passed to the suit-data and view
    ''' lookups.
    ''' </summary>
    Dim strBrID, strPrdID, strAcctID As String
    Dim strmsgparam1 As String
    Dim strmsgparam2 As String
    Dim strerrmsgBR As String
    Private objbr As New BRValidation.ClsBRValidation
    ''' <summary>
    ''' Read side of the screen: parses the request, opens the connection under strunqid and
    ''' dispatches on strmode. The local result holds "-1" in element 0 when data was produced and
    ''' "1" when the response carries a validation or process message; a tag with no matching Case
    ''' returns the array with both elements Nothing. Exceptions are rethrown, and the Finally
    ''' closes the connection after every path, early returns included.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try

            ' Shadows the StrRet field, so results produced here never change the field that
            ' FnSetToDB uses.
            Dim StrRet(2) As String

            ' Must run before the connection is opened, because it sets strunqid, strconn and
            ' strmode.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "N"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Only this tag uses FnRecValdtn1; a status of "-1" is treated as passing and
                    ' yields a "-1" result.
                    StrLclRet = objbl.FnRecValdtn1(strunqid, XMLStr)
                    ' After this assignment StrRet and StrLclRet name the same array, so writes to
                    ' StrRet(1) also change StrLclRet(1) and the status tests below read the same
                    ' element.
                    StrRet = StrLclRet
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    ' First response carries the validator's own message text, built on the screen
                    ' tables rebuilt from strscreenxml.
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                    If StrLclRet(0) = "-1" Then
                        If StrRet(0) = "-1" Then
                            StrRet(0) = "-1"
                            ' Rebuilt from StrErrMsg, replacing the response that used the
                            ' validator's message.
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            ' Status "1" with message V023 whose parameter is "Record", built on
                            ' dsobj.
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim AssgnMsgParam As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", AssgnMsgParam)
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = "1"
                            StrRet(1) = XMLStr
                        End If
                    Else
                        ' Any validation status other than "-1" gives the same V023 response as
                        ' above.
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        Dim AssgnMsgParam As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", AssgnMsgParam)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "1"
                        StrRet(1) = XMLStr
                    End If
                    Return StrRet
                Case "M"
                    ' Rebuilt from strscreenxml so the stored values copied below land in a fresh
                    ' TBLCONTROL table rather than in dsobj.
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ' Only "-1" goes on to load stored data; any other status returns "1" with the
                    ' validator's message.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        Dim strSgtRs(2) As String
                        ' Stored suit data looked up by branch, product and account; element 1 is
                        ' parsed before element 0 is tested.
                        strSgtRs = objdal.FnLngetsuitdata(strunqid, strBrID, strPrdID, strAcctID)
                        Dim strget As DataSet = objthedll.FnXMLToDS(strSgtRs(1), "")
                        Dim tempSetDS As New DataSet
                        Dim tempTABLE As New DataTable

                        ' Copies row 0 of the fetched table onto TBLCONTROL row 0, screen column
                        ' on the left and stored column on the right. Every listed column must
                        ' exist on both sides and the fetched table needs a row, or the DataRow
                        ' indexer throws and the exception propagates; adding a field means adding
                        ' both names here.
                        If strSgtRs(0) = "-1" Then
                            ds.Tables("TBLCONTROL").Rows(0)("PRELIMIN") = strget.Tables(0).Rows(0)("PreliminDt")
                            ds.Tables("TBLCONTROL").Rows(0)("ttsfplintamt") = strget.Tables(0).Rows(0)("Decreeamt")
                            ds.Tables("TBLCONTROL").Rows(0)("Final") = strget.Tables(0).Rows(0)("FinalDecDt")
                            ds.Tables("TBLCONTROL").Rows(0)("FDP") = strget.Tables(0).Rows(0)("FDPAmt")
                            ds.Tables("TBLCONTROL").Rows(0)("EXEC") = strget.Tables(0).Rows(0)("ExecutionDt")
                            ds.Tables("TBLCONTROL").Rows(0)("Mulremark") = strget.Tables(0).Rows(0)("SuitRemarks")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTADD") = strget.Tables(0).Rows(0)("PropAddr")
                            ds.Tables("TBLCONTROL").Rows(0)("TTMeasure") = strget.Tables(0).Rows(0)("Measurements")
                            ds.Tables("TBLCONTROL").Rows(0)("TTBorder") = strget.Tables(0).Rows(0)("Border")
                            ds.Tables("TBLCONTROL").Rows(0)("TTEAST") = strget.Tables(0).Rows(0)("Eastby")
                            ds.Tables("TBLCONTROL").Rows(0)("TTWEST") = strget.Tables(0).Rows(0)("westby")
                            ds.Tables("TBLCONTROL").Rows(0)("TTSouth") = strget.Tables(0).Rows(0)("Southby")
                            ds.Tables("TBLCONTROL").Rows(0)("TTNORTH") = strget.Tables(0).Rows(0)("Northby")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDAOFNOTICEISSEDT") = strget.Tables(0).Rows(0)("DemandNoticedt")
                            ds.Tables("TBLCONTROL").Rows(0)("DN1") = strget.Tables(0).Rows(0)("DNdt1")
                            ds.Tables("TBLCONTROL").Rows(0)("DN2") = strget.Tables(0).Rows(0)("DNdt2")
                            ds.Tables("TBLCONTROL").Rows(0)("DN3") = strget.Tables(0).Rows(0)("DNdt3")
                            ds.Tables("TBLCONTROL").Rows(0)("DN4") = strget.Tables(0).Rows(0)("DNdt4")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDEM1") = strget.Tables(0).Rows(0)("DMDAMT1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDEM2") = strget.Tables(0).Rows(0)("DMDAMT2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDEM3") = strget.Tables(0).Rows(0)("DMDAMT3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDEM4") = strget.Tables(0).Rows(0)("DMDAMT4")
                            ds.Tables("TBLCONTROL").Rows(0)("TTpublicationdt") = strget.Tables(0).Rows(0)("PublicationDt")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDAOFPOSSIONDT") = strget.Tables(0).Rows(0)("PossesionDt")
                            ds.Tables("TBLCONTROL").Rows(0)("CBOFSARFAESIINITD") = strget.Tables(0).Rows(0)("Possesion")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDSYM") = strget.Tables(0).Rows(0)("SymPublicationDt")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDCJM") = strget.Tables(0).Rows(0)("Fillingdt")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDPublic") = strget.Tables(0).Rows(0)("PhyPossesionDT")
                            ds.Tables("TBLCONTROL").Rows(0)("TTVAL") = strget.Tables(0).Rows(0)("Valuationdt")
                            ds.Tables("TBLCONTROL").Rows(0)("Nature") = strget.Tables(0).Rows(0)("NatureofProp")
                            ds.Tables("TBLCONTROL").Rows(0)("ttsfVALOFPROPERTY") = strget.Tables(0).Rows(0)("Marketval")
                            ds.Tables("TBLCONTROL").Rows(0)("Forced") = strget.Tables(0).Rows(0)("DistressOrForced")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDRP1") = strget.Tables(0).Rows(0)("ReserveDt1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDAOFSALEDT") = strget.Tables(0).Rows(0)("SaleDt1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDSN1") = strget.Tables(0).Rows(0)("PublicationsaleDT1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDDA1") = strget.Tables(0).Rows(0)("AuctionDt1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTNO1") = strget.Tables(0).Rows(0)("NOofBidders1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTName1") = strget.Tables(0).Rows(0)("BidderName1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTBID1") = strget.Tables(0).Rows(0)("BidAmt1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDCERT1") = strget.Tables(0).Rows(0)("CertsaleDt1")
                            ds.Tables("TBLCONTROL").Rows(0)("Mulremark1") = strget.Tables(0).Rows(0)("SarfesiRemarks1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDRP2") = strget.Tables(0).Rows(0)("ReserveDt2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDSN2") = strget.Tables(0).Rows(0)("SaleDt2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDPublic2") = strget.Tables(0).Rows(0)("PublicationsaleDT2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDDA2") = strget.Tables(0).Rows(0)("AuctionDt2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTNO2") = strget.Tables(0).Rows(0)("NOofBidders2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTName2") = strget.Tables(0).Rows(0)("BidderName2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTBID2") = strget.Tables(0).Rows(0)("BidAmt2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDCERT2") = strget.Tables(0).Rows(0)("CertsaleDt2")
                            ds.Tables("TBLCONTROL").Rows(0)("Mulremark2") = strget.Tables(0).Rows(0)("SarfesiRemarks2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDRP3") = strget.Tables(0).Rows(0)("ReserveDt3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDSN3") = strget.Tables(0).Rows(0)("SaleDt3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDPublic3") = strget.Tables(0).Rows(0)("PublicationsaleDT3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDDA3") = strget.Tables(0).Rows(0)("AuctionDt3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTNO3") = strget.Tables(0).Rows(0)("NOofBidders3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTName3") = strget.Tables(0).Rows(0)("BidderName3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTBID3") = strget.Tables(0).Rows(0)("BidAmt3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDCERT3") = strget.Tables(0).Rows(0)("CertsaleDt3")
                            ds.Tables("TBLCONTROL").Rows(0)("Mulremark3") = strget.Tables(0).Rows(0)("SarfesiRemarks3")
                            ' Reserve prices for the three auction rounds, kept apart from the
                            ' per-round date and bidder columns above.
                            ds.Tables("TBLCONTROL").Rows(0)("TTRES1") = strget.Tables(0).Rows(0)("RerservePrice1")
                            ds.Tables("TBLCONTROL").Rows(0)("TTRES2") = strget.Tables(0).Rows(0)("RerservePrice2")
                            ds.Tables("TBLCONTROL").Rows(0)("TTRES3") = strget.Tables(0).Rows(0)("RerservePrice3")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDdateofsuit") = strget.Tables(0).Rows(0)("Dateofsiuit")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTPlaintAmt") = strget.Tables(0).Rows(0)("Plaintamt")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTappeal") = strget.Tables(0).Rows(0)("Appeal")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTfdpCaseno") = strget.Tables(0).Rows(0)("FDPNO")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTepfail") = strget.Tables(0).Rows(0)("EPFailed")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTNtrSuit") = strget.Tables(0).Rows(0)("Ntrofsuit")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTSuitno") = strget.Tables(0).Rows(0)("SuitNo")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTpnladvcate") = strget.Tables(0).Rows(0)("NamePanlAdvct")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTApealno") = strget.Tables(0).Rows(0)("AppealNo")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDjdgmntord") = strget.Tables(0).Rows(0)("DtOfJudgment")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDjdgmntep") = strget.Tables(0).Rows(0)("DtOfJudgmentEp")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDDtpostkn") = strget.Tables(0).Rows(0)("SymDtPosTkn")
                            ds.Tables("TBLCONTROL").Rows(0)("TTDDtPhyDtpostkn") = strget.Tables(0).Rows(0)("PhyDtPosTkn")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTNmEnfragncy") = strget.Tables(0).Rows(0)("NmeEnforagncy")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTLitigtion") = strget.Tables(0).Rows(0)("Litigation")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTNamecourt") = strget.Tables(0).Rows(0)("NameofCourt")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTcaseno") = strget.Tables(0).Rows(0)("CaseNO")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTOutcmcase") = strget.Tables(0).Rows(0)("Outcomeofcase")
                            ds.Tables("TBLCONTROL").Rows(0)("TXTvalrname") = strget.Tables(0).Rows(0)("NmeofpnlVlr")


                            ' Success: status "-1" with the populated screen tables and any
                            ' gathered messages.
                            StrRet(0) = "-1"
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)


                        Else
                            ' Lookup failed: status "1" with message V017 on the screen tables as
                            ' they stand.
                            StrRet(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrRet
                        End If
                        Return StrRet

                    Else
                        ' Validation did not pass: its element 1 becomes the message and the
                        ' result status is "1".
                        StrLclRet(0) = "0"
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet


                    End If
                ' Loads the pending queue entry for HDU_PK_ID. The queue response is XML whose
                ' first table's first cell holds the queued screen XML, so it is parsed twice to
                ' reach the screen tables in dsun.
                Case "U"
                    Dim strResponse() As String

                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strResponse = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(strResponse(1), "")
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0))
                    ' Runs before FuncSetXMLString so whatever it writes into colnEntVar reaches
                    ' the response; this mode passes stropbrid, "N" and "N".
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    Dim strGetResponse As String = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    ' No Return here; this Case ends at the shared Return StrRet after the Select.
                    StrRet(0) = "-1"
                    StrRet(1) = strGetResponse
                ' View by key. Validation on dsobj decides: "-1" returns V002 naming BrID, PrdID
                ' and AcctID, "0" returns the validator's message, and any other status goes on to
                ' the lookup.
                Case "V"

                    Dim dsget As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) = "-1" Then
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")

                        Dim AssgnMsgParam As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("BrID, PrdID, AcctID", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", AssgnMsgParam)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    Dim StrSrchRslts(2) As String


                    ' Any status other than "1" counts as found.
                    StrSrchRslts = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
                    If Not StrSrchRslts(0) = "1" Then
                        dssel = objthedll.FnXMLToDS(StrSrchRslts(1))
                        ' Copy is needed because a DataTable still owned by dsobj cannot be added
                        ' to another DataSet; Tables.Add would throw ArgumentException.
                        dsget = dsobj.Tables("TBLCONTROLDEF").Copy
                        dssel.Tables.Add(dsget)


                        ' This mode passes "Y" where the other modes pass stropbrid.
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                        ' Integer -1 is stored through implicit conversion as the string "-1".
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        ' Nothing found: status "1" with message P019, built on the request
                        ' tables.
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        Return StrRet

                    End If


                ' History of the record with this HDU_PK_ID; a status other than "1" counts as
                ' found, and P019 is returned otherwise.
                Case "H"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")




                    Dim StrSrchRsltsHis(2) As String

                    StrSrchRsltsHis = objdal.FnGetHist(strunqid, strPKID)
                    If Not StrSrchRsltsHis(0) = "1" Then
                        dsHis = objthedll.FnXMLToDS(StrSrchRsltsHis(1))
                        ' Renames the first history table to SAM_tERT before the TBLCONTROLDEF
                        ' copy is added, so the response carries the rows under that table name.
                        dsHis.Tables(0).TableName = "SAM_tERT"
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy

                        dsHis.Tables.Add(dt)
                        ' History passes stropbrid, "Y" and "N", unlike the "N", "N" of the queue
                        ' view.
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")

                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        StrRet(0) = -1
                        Return StrRet
                    Else

                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet

                    End If
                ' The local dsdraft shadows the field: Me.dsdraft receives the outer draft
                ' response and the local receives the screen XML held in its first cell.
                Case "G"
                    Dim dsdraft As New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim strsaccsrch(2) As String
                    strsaccsrch = objdraft.FnGetDraft(strunqid, strPKID)
                    Me.dsdraft = objthedll.FnXMLToDS(strsaccsrch(1), "")
                    dsdraft = objthedll.FnXMLToDS(Me.dsdraft.Tables(0).Rows(0)(0))
                    ' Overwrites the key in the loaded draft with the one it was fetched by, so
                    ' the response carries that key.
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdraft, StrErrMsg)
                    StrRet(0) = -1

            End Select

            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Runs after every return and exception, so each read closes its connection exactly
            ' here.
            objDATxn.FuncCloseConnection(strunqid)

        End Try

    End Function
    ''' <summary>
    ''' Write side: parses the request, opens the connection and dispatches on strmode. NC/GC and MC
    ''' validate and then queue the screen XML for approval; A applies the queued record and removes
    ''' it from the queue; R rejects it; NF inserts a draft and GF updates one. Each write runs in a
    ''' ReadCommitted transaction that is committed only when its calls return "-1". Apart from
    ''' NC/GC and MC's validation failure, the response comes from the common tail.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            Dim dssearch As New DataSet
            ' Stays "-1" until a queue insert or draft delete fails, then becomes "0"; NC/GC and
            ' MC commit only while it is "-1".
            Dim strDelResp As String = "-1"
            Dim StrBrchRs, StrLegterr, strresponsedr, Strchk, StrRes As String()
            Dim strMsgID As String
            Dim strdeptid, RespKey, StrTmpLien As String
            Dim strUpdXml As String
            Dim txtBrch, bSetCap As String
            StrRet(0) = "-1"

            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)


            Select Case strmode
                Case "NC", "GC"
                    Dim ValFlag As String = "N"
                    Dim xmlflg As String = "Y"

                    ' Validation runs on XML built from the screen tables and colnEntVar, not on
                    ' the raw request.
                    ds = objthedll.FnXMLToDS(strscreenxml, "")

                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    dsnew = ds.Copy()
                    strxml2 = objthedll.FnDSToXML(dsnew)

                    ' Refreshed from ds; this is the XML stored in the approval queue below.
                    strscreenxml = objthedll.FnDSToXML(ds)

                    If StrLclRet(0) = "-1" Then

                        ' The transaction begins only after validation passes, so a failed
                        ' validation never opens one.
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True

                        ' StrRet now refers to the array FnChkApprv returns; both its elements are
                        ' reassigned before this method returns.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)

                        ' Queues the screen XML under menu, key and operating branch, with user
                        ' and date-time; a non-"-1" status marks the write as failed.
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) <> "-1" Then strDelResp = "0"

                        ' P006 is appended only when the queue insert succeeded.
                        If strDelResp = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "-1"

                        ' The commit needs the queue insert and, for GC, the draft delete to have
                        ' returned "-1".
                        If strmode = "GC" Then
                            ' GC deletes the draft identified by HDU_PK_ID in the same
                            ' transaction, so queueing and draft removal commit or roll back
                            ' together.
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If Not StrLclRet(0) = "-1" Then
                                strDelResp = "0"
                            End If
                        End If
                        If strDelResp = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "-1"

                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                            StrLclRet(0) = "0"
                        End If
                    Else
                        ' Validation status "1" becomes message V023 with parameter "Record"; any
                        ' other status passes the validator's message through.
                        If StrLclRet(0) = "1" Then

                            StrMsgParam = "Record"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")

                            Dim AssgnMsgParam As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", AssgnMsgParam)
                            StrLclRet(0) = "1"
                        Else
                            StrErrMsg = StrLclRet(1)
                        End If

                    End If
                    ' Both outcomes return through StrLclRet, whose element 0 holds the validation
                    ' status, or "-1" committed and "0" rolled back.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet


                ' Modify-and-queue: like NC but always without a draft, and a failed validation
                ' returns at once with the validator's status and message, with no transaction
                ' begun.
                Case "MC"
                    Dim count As Integer = 0
                    Dim PDFgrnt As Boolean
                    Dim PDFgrnteachOther As Boolean
                    Dim strValapprlmst As String
                    Dim strchkval As String()
                    Dim StresultLoan As String
                    Dim chkflag As Boolean
                    Dim ValFlag As String = "Y"


                    ds = objthedll.FnXMLToDS(strscreenxml, "")

                    strValapprlmst = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    strchkval = objbl.FnRecValdtn(strunqid, strValapprlmst)


                    strscreenxml = objthedll.FnDSToXML(ds)
                    ' The outcome that decides this branch comes from validating the raw request
                    ' XML in XMLStr.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) <> "-1" Then strDelResp = "0"

                        If strDelResp = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"))
                        StrLclRet(1) = StrErrMsg ' Response XML passed to Base Class
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' Returns before any transaction, so the Finally has nothing to roll back.
                        Return StrLclRet
                    End If

                    If strmode = "GC" Then
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If Not StrLclRet(0) = "-1" Then
                            strDelResp = "0"
                        End If
                    End If
                    ' StrRet(0) reports the commit as "-1" or the rollback as "0"; the response
                    ' XML comes from the common tail.
                    If strDelResp = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If

                ' Approve: the queued record is applied with FnUpdLONAct and its queue entry
                ' deleted, both inside one transaction.
                Case "A"

                    Dim Stresult, StrValues As String
                    Dim rowcount As Integer = 1
                    Dim strResponse(2), strUnAuthresult(2), strMain As String
                    Dim dsunauth, dsmain As New DataSet
                    Dim retval As Boolean
                    Dim tablename As String
                    Dim Recstat As String
                    Dim strArrID As String = "N"

                    ' Working copy from the request; replaced by the queued record when FnApprove
                    ' returns "1".
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    dsnew = ds.Copy()
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    ' Begins before FnApprove so the approval, the update and the queue delete
                    ' share one transaction.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    ' FnApprove status "1" means a queued record is available to apply. Statuses
                    ' "2" to "5" choose the message (P003, P009, P010, P007), "3" to "5" also the
                    ' status "0", and leave the transaction open for the Finally rollback.
                    strResponse = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If strResponse(0) = "1" Then
                        dsunauth = objthedll.FnXMLToDS(strResponse(1))
                        ' The queue row's first cell holds the queued screen XML; the remaining
                        ' queue columns are added onto it below.
                        dsmain = objthedll.FnXMLToDS(dsunauth.Tables(0).Rows(0)(0))
                        ds = dsmain.Copy()
                        ' Starts at 1 to skip the column holding the screen XML: a queue row of 4
                        ' columns adds columns 1, 2 and 3 as string columns on row 0 of ds's first
                        ' table, through FnAssignToDS.
                        For cols As Integer = 1 To dsunauth.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsunauth.Tables(0).Columns(cols).ToString, dsunauth.Tables(0).Rows(0)(cols))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema

                        strUpdXml = objthedll.FnDSToXML(ds)
                        ' Applies the merged record with rowcount 1, strArrID "N" and the caller's
                        ' AllowOverride.
                        StrLclRet = objdal.FnUpdLONAct(strMnuID, strunqid, strUpdXml, strDtTime, strUsrID, AllowOverride, strArrID, rowcount, strmode, strLang)


                        ' The queue entry is deleted whether or not the update succeeded; the
                        ' commit requires both calls to return "-1".
                        strUnAuthresult = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If StrLclRet(0) = "-1" And strUnAuthresult(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            ' On commit StrRet(0) keeps the "-1" set at the start; only a rollback
                            ' reports "0".
                            StrRet(0) = "0"
                        End If
                        ' The message follows the commit: E014 also when the queue delete caused
                        ' the rollback.
                        If StrLclRet(0) = "-1" And strUnAuthresult(0) = "-1" Then
                            strMsgID = "P003"
                        Else
                            strMsgID = "E014"
                        End If
                    ElseIf strResponse(0) = "2" Then
                        strMsgID = "P003"
                    ElseIf strResponse(0) = "3" Then
                        strMsgID = "P009"
                        StrRet(0) = "0"
                    ElseIf strResponse(0) = "4" Then
                        strMsgID = "P010"
                        StrRet(0) = "0"
                    ElseIf strResponse(0) = "5" Then
                        strMsgID = "P007"
                        StrRet(0) = "0"
                    End If

                    ' Text is read by code and language from the resource store and appended under
                    ' the PROCESS category.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, strLang, "MSG"))

                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                Case "NF"
                    'Request by Requester that should be sent to next level for approval
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' StrRet now refers to FnInsertDraft's array; its status chooses between
                    ' message P005 and Err001 and decides the commit.
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        'Set Message Response
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(1) = StrErrMsg ' Response XML passed to Base Class
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        'Set Message Response
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "Err001", "validation", objthedll.FNReadResource("Err001", strLang, "MSG"))
                        StrRet(1) = StrErrMsg ' Response XML passed to Base Class
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    End If
                    ' Commit or rollback follows the draft insert status alone.
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                Case "GF"
                    'Request by Requester that should be sent to next level for approval
                    Dim prdType As String
                    Dim chlstsave As String
                    ' Emptied, so the response built in this branch carries no screen tables; the
                    ' common tail rebuilds it from dsobj.
                    ds = New DataSet



                    ' The draft to update is identified by HDU_PK_ID from the request.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")




                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' Replaces the stored draft content with the current screen XML and display
                    ' field; "-1" gives P005 and a commit, anything else E001 and a rollback.
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        'Set Message Response
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(1) = StrErrMsg ' Response XML passed to Base Class
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        'Set Message Response
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objthedll.FNReadResource("E001", strLang, "MSG"))
                        StrRet(1) = StrErrMsg ' Response XML passed to Base Class
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                ' Reject: removes the queue entry for menu, key and operating branch inside a
                ' transaction.
                Case "R"
                    Dim StrReject As String = "R"
                    Dim rowcount As Integer = 1


                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    'Unauth Reject
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    ds = objthedll.FnXMLToDS(strscreenxml, "")

                    strUpdXml = objthedll.FnDSToXML(ds)

                    objdal.ScrXmlSchema = _ScrXmlSchema
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))
                        StrLclRet(1) = StrErrMsg ' Response XML passed to Base Class
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)   ' Response XML passed to Base Class

                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrLclRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                    Else
                        ' The transaction stays open here and is rolled back in the Finally,
                        ' because TxnFlag is still True.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", strLang, "MSG"))
                        StrRet(0) = "0"
                    End If


            End Select


            ' Common tail for every mode. StrRet(1) is rebuilt from dsobj with all messages
            ' gathered in StrErrMsg, replacing any response built in a branch. StrRet(0) keeps the
            ' branch status, or the "-1" set at the start of the function.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back whatever a branch left open, whether through an exception or by design,
            ' as in the R failure path.
            If TxnFlag Then objDATxn.FuncRollbackTransaction(strunqid)
            objDATxn.FuncCloseConnection(strunqid)

        End Try
    End Function
    ''' <summary>
    ''' Deletes through objdal.FndeleteAst, and only when the operation tag is "D"; any other tag
    ''' does no database work. Returns an untyped value holding a three-element array with
    ''' StrLclRet(0) as status and the response XML built from dsobj in element 1.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Dim StrValues As String
        Try

            Dim StrAssetCode As String
            Dim blnAllowAdd As Boolean = False
            Dim strCurStat As String
            Dim strGetResponse As String
            Dim StrRet(2) As String

            FnAssgnEvToStr(strXML, colnEntVar, dsobj)

            ' Row 0 of the request's first table must have an AssetCode column, or this throws
            ' before any database work.
            StrAssetCode = dsobj.Tables(strTblName).Rows(0)("AssetCode")

            If Me.strmode = "D" Then

                ' The connection and transaction are opened only for "D".
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                TxnFlag = True

                ds = objthedll.FnXMLToDS(strscreenxml, "")

                strGetResponse = objthedll.FnDSToXML(ds)

                objdal.ScrXmlSchema = _ScrXmlSchema

                strCurStat = "Y"
                ' Deletes by screen ID and key with current status "Y" and blnAllowAdd False.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strCurStat, blnAllowAdd)

                ' Success appends P004 and commits.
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
                    ' Failure replaces the messages with the data-access message; the transaction
                    ' stays open and the Finally rolls it back.
                    StrErrMsg = StrLclRet(1)
                End If
            End If
            ' Built from dsobj for every tag, so the response echoes the request tables with the
            ' gathered messages.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            StrRet(0) = StrLclRet(0)
            Return StrRet

        Catch ex As Exception
            Throw

        Finally
            If TxnFlag Then objDATxn.FuncRollbackTransaction(strunqid)
            objDATxn.FuncCloseConnection(strunqid)

        End Try

    End Function

    ''' <summary>
    ''' Adds ItmName as a string column to the first table and stores ItmVal in row 0, which must
    ''' exist. Columns.Add throws DuplicateNameException when the table already has a column of that
    ''' name, and a DBNull argument cannot convert to the String parameter and throws at the call;
    ''' both propagate.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString()

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Schema text copied onto objbl and objdal before their calls and passed to FuncGetXMLString
    ''' when requests are parsed; set it before calling any entry point.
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
    ''' Stored through the Parent properties; nothing else in this class reads them.
    ''' </summary>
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
    ''' Fills the shared fields every entry point relies on. DS is ByRef, so the caller's dataset
    ''' (dsobj) is replaced by a new one holding the screen tables, and a second parse into dstemp
    ''' supplies the event header row. Requires that header row, a first screen table with BrID,
    ''' PrdID and AcctID in row 0, and TBLCONTROLDEF with HDU_PK_ID; a missing table, row or column
    ''' throws before any connection is opened.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try

            DS = New DataSet
            Dim dstemp As New DataSet
            strmode = ""
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dstemp, DS, StrErrMsg)
            strScrID = dstemp.Tables(0).Rows(0)("evScrId")
            strUsrID = dstemp.Tables(0).Rows(0)("evUsrId")
            strmode = dstemp.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dstemp.Tables(0).Rows(0)("evMnuId")
            strlogtime = dstemp.Tables(0).Rows(0)("evLogTime")

            strDtTime = dstemp.Tables(0).Rows(0)("evDateTime")

            strLang = dstemp.Tables(0).Rows(0)("evUsrBrwLang")
            strTblName = DS.Tables(0).TableName

            ' Plain concatenation: user "U7", screen "SCR1" and date-time "T9" give "U7SCR1T9".
            ' objDATxn keys the connection and transaction by it, so requests with the same three
            ' values share a key.
            strunqid = strUsrID & strScrID & strDtTime

            strconn = objconfig.GetCnStr

            ' Key string for queue and delete calls: BrID "01", PrdID "HL" and AcctID "1001" give
            ' "01|HL|1001".
            strScrMVal = DS.Tables(strTblName).Rows(0)("BrID") + "|" + DS.Tables(strTblName).Rows(0)("PrdID") + "|" + DS.Tables(strTblName).Rows(0)("AcctID")


            strBrID = DS.Tables(strTblName).Rows(0)("BrID")

            strPrdID = DS.Tables(strTblName).Rows(0)("PrdID")
            strAcctID = DS.Tables(strTblName).Rows(0)("AcctID")

            ' Snapshot of the parsed tables; branches reparse it into ds when they need a working
            ' copy without touching dsobj.
            strscreenxml = objthedll.FnDSToXML(DS)

            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            stropbrid = dstemp.Tables(0).Rows(0)("evBrId")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Asks the sequence generator for the next value for strPurpose and returns "Value" from its
    ''' first row; with no table or no row it returns Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Dim strCurVal As String
        Dim dsSeq As New DataSet
        Dim StrTmp As New DataSet
        Try
            dsSeq = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID))
            If dsSeq.Tables.Count > 0 Then
                If dsSeq.Tables(0).Rows.Count > 0 Then
                    strCurVal = dsSeq.Tables(0).Rows(0)("Value")
                    Return strCurVal
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Calls FuncInitComp before FnRtnListItem and returns the list dataset as XML; the strunqid
    ''' passed is the one left by the last request parsed on this instance.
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
    ''' Submits strCurVal to the sequence generator and keeps it unless the reply's "Changed" is not
    ''' "0": current "105" with Changed "1" and Value "106" returns "106", and with Changed "0"
    ''' returns "105".
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim StrTmp As New DataSet
            Dim dstmp As New DataSet
            Dim strNxtVal As String
            dstmp = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
            If dstmp.Tables(0).Rows(0)("Changed") <> "0" Then
                strNxtVal = dstmp.Tables(0).Rows(0)("Value")
            Else
                strNxtVal = strCurVal
            End If
            Return strNxtVal
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the opening screen without touching the database: parses into a dataset named DETAIL,
    ''' computes strunqid the same way as FnAssgnEvToStr, stamps BrID and OprBrID of LON_tInstEnt
    ''' row 0 with evBrId and MnuId with evMnuId, and returns "-1". The request must contain
    ''' LON_tInstEnt with a row.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim dsFinal As New DataSet
            Dim strSgtRs(2) As String
            dsFinal.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsFinal, StrErrMsg, _ScrXmlSchema)
            strScrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strunqid = strUsrID & strScrID & strDtTime
            dsFinal.Tables("LON_tInstEnt").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsFinal.Tables("LON_tInstEnt").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")

            dsFinal.Tables("LON_tInstEnt").Rows(0)("MnuId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            stropbrid = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strSgtRs(0) = "-1"

            strSgtRs(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsFinal, StrErrMsg)
            Return strSgtRs
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Screen event on the shared ds and StrRet field: SecAmtChk "Y" on row 0 sets evTASKNAME to
    ''' TSK_ENB; any other value sets TSK_DSB and zeroes SecPercentLBound and SecPercentUBound.
    ''' Always returns "-1" with the rebuilt XML.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)

        Try


            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            If ds.Tables(0).Rows(0)("SecAmtChk") = "Y" Then
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_ENB")
            Else
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_DSB")
                ds.Tables(0).Rows(0)("SecPercentLBound") = 0
                ds.Tables(0).Rows(0)("SecPercentUBound") = 0
            End If
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw
        End Try


    End Function
    ''' <summary>
    ''' Caption text copied onto objbl before each validation call; nothing else here reads it.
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
