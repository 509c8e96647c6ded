' Serves one cheque-entry screen. Each public entry method unpacks the incoming screen XML into
' the class-level DataSet dsobj and the per-request string fields through FnAssgnEvToStr. It then
' branches on the operation tag held in strmode and calls the data-access, pending-queue, draft
' and business-rule objects. Reads in FnFetchFrmDB return a rebuilt screen XML. Writes in
' FnSetToDB and FnDeleteFrmDB open a connection keyed by strunqid, wrap their DAL calls in a
' ReadCommitted transaction tracked by TxnFlag, and close the connection in Finally, rolling back
' when TxnFlag is still True. Replies are three-slot string arrays: slot 0 is a status code, with
' "-1" on the successful paths, and slot 1 is the screen XML with the collected StrErrMsg
' messages; because every step writes instance fields, one instance handles one request at a time.
Imports System.Data
Imports System.text

Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW
Imports WELNONO.BRS_DAL
Imports WELNONO.BRS_BL
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTXMLMessage
Imports System.Xml.Serialization
Public Class OM_PDCScreen_EMP
	''' <summary>
	''' StrErrMsg starts as an empty ERRMSG element and every FuncAppendMessage result is assigned
	''' back to it, so messages build up across calls made on the same instance; nothing shown
	''' resets it.
	''' </summary>
	Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
	Dim _ScrXmlSchema As String
	Dim _ScrXmlCaption As String
	Dim strscreenxml As String
	Dim strconn As String
	Dim strunqid As String
	''' <summary>
	''' Reply array of FnSetToDB: Dim (2) gives slots 0 to 2, with slot 0 the status code and slot 1
	''' the XML; as a field it keeps its values between calls, which is why FnSetToDB resets slot 0
	''' before branching.
	''' </summary>
	Dim StrRet(2) As String
	Dim strdraft As String
	Dim strstatus As String
	''' <summary>
	''' StrLclRet holds the latest result of a business, DAL or queue call; several branches return
	''' it directly, so its slot 0 is whatever the last call produced.
	''' </summary>
	Dim StrLclRet(2) As String
	''' <summary>
	''' Result of FnBrValidation; "0" in slot 0 ends NC, GC and A with the V007 message before any
	''' transaction starts.
	''' </summary>
	Dim StrLclBR(2) As String
	Dim strmode As String
	Dim strCrtdBy As String
	Dim strDtTime As String
	Dim strScrChangXML As String
	Dim strScrMVal As String
	Dim strScrID As String
	Dim strUsrID As String
	Dim strKyFlds As String
	''' <summary>
	''' HDU_PK_ID from TBLCONTROLDEF, set by FnAssgnEvToStr and read again by the U, H, G and GF
	''' branches; GC deletes its draft with this value.
	''' </summary>
	Dim strPKID As String
	Dim strTblName As String
	Dim strid As String
	Dim strMsgID As String
	Dim strlinkid As String
	Dim stropbrid As String
	Dim strdispfld As String = ""
	Dim strtxnflag As String
	Dim strMnuID As String
	Dim strxml, strxml2 As String
	Dim strlogtime As String
	''' <summary>
	''' Entity-variable collections filled by FuncGetXMLString and passed back into every
	''' FuncSetXMLString call that builds a reply.
	''' </summary>
	Dim colnEntVar() As Collection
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
	''' <summary>
	''' True between FuncBeginTransaction and the explicit commit or rollback; the Finally blocks of
	''' FnSetToDB and FnDeleteFrmDB roll back while it is still True, so a return or exception
	''' inside a transaction undoes the work.
	''' </summary>
	Dim TxnFlag As Boolean
	Dim StrMsgParam As String
	Dim strerrmsg1 As String
    Dim strBrID, strPrdID, strAcctID As String
	Dim strmsgparam1 As String
	Dim strmsgparam2 As String
	Dim strerrmsgBR As String
	Dim objdal As New WELNONO.DAL_Loans.DAL_PDCScreen_EMP
	Dim objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
	Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
	Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
	Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
	Dim objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
	Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
	Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
	Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
	Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
	Dim objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
	Dim objbl As New WELNONO.BL_Loans.BL_PDCScreen_EMP
	Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
	Dim strLang As String
    Dim objbr As New WELNONO.BRValidation.ClsBRValidation
	''' <summary>
	''' Set through the properties below; in approval mode a non-empty _ParentMnuId makes NC and GC
	''' queue _ParentXML under the parent menu as well.
	''' </summary>
	Dim _ParentMnuId As String
	Dim _ParentScrId As String
	Dim _ParentXML As String

	''' <summary>
	''' Read side of the screen: it loads the request, opens the connection and answers by strmode.
	''' N validates, M loads a cheque batch or a pending record, U a pending record by key, V a bill
	''' view, H the history and G a draft. Each branch sets slot 0 and builds slot 1 with
	''' FuncSetXMLString. An unknown mode returns the array with no slot set. The connection closes
	''' in Finally even on the early returns.
	''' </summary>
	Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
		Dim strswitchcase As String
		Dim strRetArr(2) As String
		Try
			FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
			objDATxn.FuncCreateConnection(strunqid, strconn)
			' Clearing DataGrid1 keeps the grid sent in out of replies built from dsobj; only the
			' V branch writes a new grid back into it.
			dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
			' Record key for the pending-queue calls: BrID, Instrno, ProcessDt and CMPID joined by
			' "|". For example, 01, B7, P and C3 give "01|B7|P|C3".
			strScrMVal = dsobj.Tables(strTblName).Rows(0).Item("BrID") & "|" _
						& dsobj.Tables(strTblName).Rows(0).Item("Instrno") & "|" _
						& dsobj.Tables(strTblName).Rows(0).Item("ProcessDt") & "|" _
                        & dsobj.Tables(strTblName).Rows(0).Item("CMPID")


			Select Case strmode
				Case "N"
					Dim strMsgPrm As String
					objbl.ScrXmlSchema = _ScrXmlSchema
					objbl.ScrXmlCaption = _ScrXmlCaption
					' FnRecValdtn needs the schema and caption set just above. Its slot 0 picks
					' the reply: "-1" echoes the request, "1" adds V023, and any other code is
					' returned with slot 1 rebuilt from strscreenxml.
					StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
					' Arrays are reference types, so strRetArr and StrLclRet now name the same
					' array. Writing strRetArr(1) below also changes StrLclRet(1), while the tests
					' read slot 0, which stays as validation returned it.
					strRetArr = StrLclRet
					ds = objthedll.FnXMLToDS(strscreenxml, "")
					strRetArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
					If StrLclRet(0) = "-1" Then
						XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
						strRetArr(0) = "-1"
						strRetArr(1) = XMLStr
					ElseIf StrLclRet(0) = "1" Then
						' The V023 text is read in the user's language and filled with the
						' parameter "Record" before being appended as a VALIDATION message.
						strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
						strMsgPrm = clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
						StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strMsgPrm, "")
						XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
						strRetArr(0) = "1"
						strRetArr(1) = XMLStr
					End If

				Case "M"
					' M rebuilds ds from the XML saved by FnAssgnEvToStr, so the batch grid is
					' assembled on a fresh copy while dsobj keeps the request as received.
					ds = objthedll.FnXMLToDS(strscreenxml, "")
					objbl.ScrXmlSchema = _ScrXmlSchema
					objbl.ScrXmlCaption = _ScrXmlCaption
					XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
					Dim strbranchid, strbatch As String
					Dim strdraweebnk As String
					Dim strbrnme As String
					Dim straccid As String
					Dim strccmpid, strdcmpid, strprcssdt, strmicr As String
					Dim strstaffno As String
					Dim strmicrno As String
					Dim strchqtype As String
					' Header fields come from the first table of ds, while account, company,
					' staff, MICR and cheque type come from dsobj. strstaffno is taken from AcctNo
					' and strmicr from StaffNo, and these reach FnGetBatch in that order.
					strbranchid = ds.Tables(0).Rows(0).Item("BrID")
					strbatch = ds.Tables(0).Rows(0).Item("Instrno")
					strdraweebnk = ds.Tables(0).Rows(0).Item("DraweeBank")
					strbrnme = ds.Tables(0).Rows(0).Item("BranchName")
					strprcssdt = ds.Tables(0).Rows(0).Item("ProcessDt")
					straccid = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctId")
					strccmpid = dsobj.Tables(0).Rows(0).Item("CMPID")
					strdcmpid = dsobj.Tables(0).Rows(0).Item("DCMPID")
					strstaffno = dsobj.Tables(0).Rows(0).Item("AcctNo")
					strmicr = dsobj.Tables(0).Rows(0).Item("StaffNo")
					strmicrno = dsobj.Tables(0).Rows(0).Item("MICRNo")
					strchqtype = dsobj.Tables(0).Rows(0).Item("ChequeType")
					' FnGetBatch's code picks the branch: "-1" rebuilds TBLCONTROL and returns it,
					' "0" returns V017 with code "1", and only any other code reaches the
					' pending-queue lookup below.
					StrLclRet = objdal.FnGetBatch(strunqid, strbranchid, strbatch, strdraweebnk, strbrnme, straccid, strccmpid, strprcssdt, strstaffno, strmicr)
					If StrLclRet(0) = "-1" Then
						Dim dschequeno As New DataSet
						' In a "-1" result, the first table gives the grid rows, and the table
						' named Table gives TotalChequeNo from its first row and its row count for
						' ToChequeNo.
						dschequeno = objthedll.FnXMLToDS(StrLclRet(1), "")
						' The new TBLCONTROL has a single row. DataGrid1 holds the cheque rows as
						' attribute-format XML of an ITEMDET table inside NewDataSet, and the
						' header columns are refilled from the values read above so the screen
						' keeps them.
						Dim DtBatch As New DataTable
						DtBatch = New DataTable
						DtBatch.Columns.Add("DataGrid1", Type.GetType("System.String"))
						Dim drBatch As DataRow
						drBatch = DtBatch.NewRow()
						DtBatch.Rows.Add(drBatch)

						Dim LdtItemDet As New DataTable
						Dim dsbatch As New DataSet
						' A copy is needed because a DataTable can belong to only one DataSet;
						' adding dschequeno's own table would throw.
						LdtItemDet = dschequeno.Tables(0).Copy()
						dsbatch.Tables.Add(LdtItemDet)
						dsbatch.Tables(0).TableName = "ITEMDET"
						dsbatch.DataSetName = "NewDataSet"
						DtBatch.Rows(0).Item("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsbatch)
						DtBatch.Columns.Add("BrID", Type.GetType("System.String"))
						DtBatch.Columns.Add("ProcessDt", Type.GetType("System.String"))
						DtBatch.Columns.Add("Instrno", Type.GetType("System.String"))
						DtBatch.Columns.Add("DraweeBank", Type.GetType("System.String"))
						DtBatch.Columns.Add("BranchName", Type.GetType("System.String"))
						DtBatch.Columns.Add("CMPID", Type.GetType("System.String"))
						DtBatch.Columns.Add("MICRNo", Type.GetType("System.String"))
						DtBatch.Columns.Add("ChequeType", Type.GetType("System.String"))
						DtBatch.Columns.Add("TotalChequeNo", Type.GetType("System.String"))
						DtBatch.Rows(0).Item("BrID") = strbranchid
						DtBatch.Rows(0).Item("ProcessDt") = strprcssdt
						DtBatch.Rows(0).Item("Instrno") = strbatch
						DtBatch.Rows(0).Item("DraweeBank") = strdraweebnk
						DtBatch.Rows(0).Item("BranchName") = strbrnme
						DtBatch.Rows(0).Item("CMPID") = strccmpid
						DtBatch.Rows(0).Item("MICRNo") = strmicrno
						DtBatch.Rows(0).Item("ChequeType") = strchqtype
						DtBatch.Rows(0).Item("TotalChequeNo") = dschequeno.Tables("Table").Rows(0).Item("TotalChequeNo")
						DtBatch.TableName = "TBLCONTROL"
						' Remove comes before Add because a DataSet cannot hold two tables named
						' TBLCONTROL. Remove throws if ds has none, so the screen XML must contain
						' one.
						ds.Tables.Remove("TBLCONTROL")
						ds.Tables.Add(DtBatch)
						' ToChequeNo becomes the number of cheque rows, so 12 rows give 12, while
						' TotalChequeNo keeps the figure the DAL returned.
						ds.Tables("BRS_tBillsReceivDet").Rows(0).Item("ToChequeNo") = dschequeno.Tables("Table").Rows.Count


					End If

					If StrLclRet(0) = "0" Then
						StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
						' A "0" from FnGetBatch is reported with V017 and code "1", the same code
						' the N branch uses for validation failures.
						StrLclRet(0) = "1"
						StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
						Return StrLclRet
					End If

					If StrLclRet(0) = "-1" Then
						StrLclRet(0) = "-1"
						StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
						Return StrLclRet
					End If
					' FnFetchFrmUnAuth looks up a pending record under the four-part key. "6" adds
					' P009 and returns the current screen with slot 0 still "6", "0" falls to
					' Fngetdata, and any other code unpacks the stored XML.
					strRetArr = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
					If strRetArr(0) = "6" Then
						StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
						strRetArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
					ElseIf strRetArr(0) <> "0" Then
						' The pending record is nested: the first cell of its first table holds
						' the screen XML, so it is parsed twice. When that inner XML has no rows,
						' control falls through and returns the queue's own array unchanged.
						dsun = objthedll.FnXMLToDS(strRetArr(1), "")
						ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0), "")
						If ds.Tables(0).Rows.Count > 0 Then
							objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
							strRetArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
							Return strRetArr
						End If
					Else
						Dim arschq() As String
						' Fngetdata uses the class fields strBrID, strPrdID and strAcctID. A
						' result other than "1" becomes the screen with a copy of TBLCONTROLDEF
						' attached and code "-1", while "1" gives V017 with code "1".
						arschq = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
						Dim dsschq As New DataSet
						Dim dtschq As New DataTable
						If arschq(0) <> "1" Then
							dsschq = objthedll.FnXMLToDS(arschq(1), "")
							' TBLCONTROLDEF is copied from dsobj so the reply still carries
							' HDU_PK_ID and the other control values; the copy is needed because
							' the table already belongs to dsobj.
							dtschq = dsobj.Tables("TBLCONTROLDEF").Copy
							dsschq.Tables.Add(dtschq)
							objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
							strRetArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsschq, StrErrMsg)
							strRetArr(0) = "-1"
							Return strRetArr
						Else
							strRetArr(0) = "1"
							StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
							strRetArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
							Return strRetArr
						End If
					End If
				Case "U"
					' U reads the pending record by its primary key rather than by strScrMVal.
					' dsobj is replaced by the queue's wrapper, and its first cell is parsed again
					' to get the stored screen, which is returned with code "-1" whatever
					' FnGETUnAuth returned.
					strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
					Dim arrState() As String = objuna.FnGETUnAuth(strunqid, strPKID)
					dsobj = objthedll.FnXMLToDS(arrState(1), "")
					dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
					objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
					strRetArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
					strRetArr(0) = "-1"
				Case "V"
					Dim dthis As New DataTable
					Dim dsgrid As New DataSet
					Dim ds1 As New DataSet
					objbl.ScrXmlSchema = _ScrXmlSchema
					objbl.ScrXmlCaption = _ScrXmlCaption
					Dim ds3 As New DataSet
					objbl.ScrXmlSchema = _ScrXmlSchema
					Dim strbranch As String
					Dim strproduct As String
					Dim stracct As String
					Dim sfromdt As String
					Dim sprcsdt As String
					Dim stodt As String
					' V reads its filters from TBLCONTROL. stracct takes BRSPrdId and strproduct
					' takes BRSAcctId, and FnBRS_sSelBillsView receives branch, ToChqDt, stracct
					' and strproduct in that order.
					strbranch = dsobj.Tables("TBLCONTROL").Rows(0).Item("BrID")
					sprcsdt = dsobj.Tables("TBLCONTROL").Rows(0).Item("ProcessDt")
					sfromdt = dsobj.Tables("TBLCONTROL").Rows(0).Item("FromChqDt")
					stodt = dsobj.Tables("TBLCONTROL").Rows(0).Item("ToChqDt")
					stracct = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId")
					strproduct = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctId")
					Dim arHisAuth() As String
					arHisAuth = objdal.FnBRS_sSelBillsView(strunqid, strbranch, stodt, stracct, strproduct)

					' "0" means no bills: P019 with code "1" and the request echoed. Otherwise the
					' first result table becomes the ITEMDET grid.
					If arHisAuth(0) = "0" Then
						strRetArr(0) = "1"
						StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
						strRetArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
						Return strRetArr
					Else
						dsHis = objthedll.FnXMLToDS(arHisAuth(1), "")
						dthis = dsHis.Tables(0).Copy
						dsgrid.Tables.Add(dthis)
						dsgrid.Tables(0).TableName = "ITEMDET"
						' The grid is written only when the first table has rows, so an empty
						' result leaves DataGrid1 as cleared at the top of the method.
						If dsgrid.Tables.Count > 0 Then
							If dsgrid.Tables(0).Rows.Count > 0 Then
								dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = dsgrid.GetXml
							End If
						End If
						' Table1's first row gives the total amount, so the result must hold a
						' Table1 with at least one row even when the grid is empty. ToChequeNo is
						' the grid's row count.
						dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("TotalChequeAmount") = dsHis.Tables("Table1").Rows(0).Item("Amount")
						dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("ToChequeNo") = dsgrid.Tables(0).Rows.Count
						strRetArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
						' (-1) is an Integer that is converted to the string "-1" on assignment to
						' the String array.
						strRetArr(0) = (-1)


						Return strRetArr
					End If
				Case "H"
					objbl.ScrXmlSchema = _ScrXmlSchema
					' H fetches history by HDU_PK_ID. Any result other than "1" is treated as
					' data: its first table is renamed SAM_tPDC and a copy of TBLCONTROLDEF is
					' appended. "1" gives P019 with code "1".
					strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
					Dim ar1() As String = objdal.FnGetHist(strunqid, strPKID)
					If ar1(0) <> "1" Then
						dsHis = objthedll.FnXMLToDS(ar1(1), "")
						dsHis.Tables(0).TableName = "SAM_tPDC"
						dt = dsobj.Tables("TBLCONTROLDEF").Copy
						dsHis.Tables.Add(dt)
						objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
						strRetArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
						strRetArr(0) = -1
						Return strRetArr
					Else
						strRetArr(0) = "1"
						StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
						strRetArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
						Return strRetArr
					End If
				Case "G"
					Dim ardraft() As String
					Dim dsrd As New DataSet


					' G reloads a saved draft: the draft wrapper's first cell holds the screen
					' XML. HDU_PK_ID is written back into its TBLCONTROLDEF so a later GF save
					' addresses the same draft, and the code is "-1" whatever FnGetDraft returned.
					strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
					ardraft = objdraft.FnGetDraft(strunqid, strPKID)
					dsdraft = objthedll.FnXMLToDS(ardraft(1), "")
					dsrd = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
					dsrd.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
					strRetArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsrd, StrErrMsg)
					strRetArr(0) = -1
				Case Else
			End Select
			Return strRetArr
		Catch ex As Exception
			' Throw rethrows with the original stack trace, and the Finally block still closes the
			' connection.
			Throw
		Finally
			objDATxn.FuncCloseConnection(strunqid)
		End Try
	End Function


	''' <summary>
	''' Write side of the screen, chosen by strmode. NC and GC save a new record, with GC also
	''' removing the draft; MC submits cheques to the pending queue; A approves; R rejects; NF and
	''' GF save drafts. Most branches fall through to the shared ending, which rebuilds slot 1 from
	''' dsobj and StrErrMsg and returns StrRet. NC and GC, and the early failures, return StrLclRet
	''' instead.
	''' </summary>
	Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
		Try
			Dim strswitchcase As String
			Dim strdsxml As String

			Dim dsdraft As New DataSet
			Dim strstatus As String = "-1"
			' StrRet is a field, so slot 0 is reset to "-1" here. Paths that fall through to the
			' end return this "-1" unless a branch set "0" or replaced the array.
			StrRet(0) = "-1"
			FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
			objDATxn.FuncCreateConnection(strunqid, strconn)

			' This key has a fifth part, TotalChequeAmount, so "01|B7|P|C3|500" is an example. The
			' queue calls and FnInsertDraft in this method all use it.
			strScrMVal = dsobj.Tables(strTblName).Rows(0).Item("BrID") & "|" _
						& dsobj.Tables(strTblName).Rows(0).Item("Instrno") & "|" _
						& dsobj.Tables(strTblName).Rows(0).Item("ProcessDt") & "|" _
                        & dsobj.Tables(strTblName).Rows(0).Item("CMPID") & "|" _
						& dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("TotalChequeAmount")

			Select Case strmode
                Case "NC", "GC"

                    Dim strsts As String
                    Dim strFlag As String = "N"
                    Dim strRdFlag As String = "Y"
                    Dim strMsgPrm As String
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Record validation runs first, but its result is acted on only after the
                    ' business-rule check below, so a rule failure takes precedence over a
                    ' validation failure.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    dsnew = ds.Copy
                    ' TBLCONTROLDEF and TBLOMTASK are dropped so only the screen's data tables
                    ' reach the rule engine; Remove throws if either table is missing.
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang, False, "", "", "", "", "")


                    If StrLclBR(0) = "0" Then
                        ' The V007 message joins the ChequeDt caption and the fixed text with "|"
                        ' as two parameters, and the reply code is the "0" from the rule check.
                        strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    If StrLclRet(0) = "-1" Then

                        ' The transaction starts only after both checks pass, so the failures
                        ' above leave nothing to roll back.
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True

                        ' FnChkApprv returning "0" takes the direct path: the record is inserted
                        ' already approved, with LSTAPPRVDBY "Auto", flags "Y" and "N", and 1. Any
                        ' other code is approval mode, which inserts with "N", "Y" and 0 and
                        ' queues the screen.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        If StrRet(0) = "0" Then

                            dsnew = ds.Copy
                            dsnew.Tables.Remove("TBLCONTROLDEF")
                            dsnew.Tables.Remove("TBLOMTASK")
                            strxml = objthedll.FnDSToXML(dsnew)

                            ' These columns are added to ds after dsnew was copied, so strxml
                            ' lacks them and strdsxml, built from ds, carries them. FnAssignToDS
                            ' fails if ds's first table already has such a column.
                            Call FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                            Call FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)

                            strdsxml = objthedll.FnDSToXML(ds)

                            StrLclRet = objdal.FnInsertPDC(strunqid, strMnuID, strdsxml, strDtTime, strUsrID, "Y", "N", 1, strmode, strLang, AllowOverride)

                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"), "")
                            End If

                            ' strstatus stays "-1" only while every step succeeds; any DAL or
                            ' queue result other than "-1" sets it to "0", and the commit below
                            ' tests it.
                            If StrLclRet(0) <> "-1" Then
                                strstatus = "0"
                            End If
                        Else
                            'When Approval Mode is Active
                            dsnew = ds.Copy
                            dsnew.Tables.Remove("TBLCONTROLDEF")
                            dsnew.Tables.Remove("TBLOMTASK")
                            strxml = objthedll.FnDSToXML(dsnew)
                            strdsxml = objthedll.FnDSToXML(dsnew)
                            StrLclRet = objdal.FnInsertPDC(strunqid, strMnuID, strdsxml, strDtTime, strUsrID, strFlag, strRdFlag, 0, strmode, strLang, AllowOverride)

                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                            End If

                            If StrLclRet(0) <> "-1" Then
                                strstatus = "0"
                            End If
                            ' With a parent menu, the parent's pending record is checked first. If
                            ' none exists ("0"), the parent XML is queued and then this screen,
                            ' but a failed parent insert skips this screen and marks failure. If
                            ' one exists, only this screen is queued.
                            If _ParentMnuId <> "" Then

                                StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)

                                        If StrLclRet(0) <> "-1" Then
                                            strstatus = "0"
                                        End If
                                    Else
                                        strstatus = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        strstatus = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    strstatus = "0"
                                End If
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strstatus = "0"

                            End If
                        End If
                        ' GC deletes the draft identified by strPKID inside the same transaction
                        ' as the save, so the delete is only committed together with it.
                        If strmode = "GC" Then
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                strstatus = "0"
                            End If
                        End If
                        ' Commit or rollback clears TxnFlag so the Finally block does not roll
                        ' back again. StrRet(0) records the outcome, but this branch returns
                        ' StrLclRet, whose slot 0 is the code of the last DAL or queue call.
                        If strstatus = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                    ElseIf StrLclRet(0) = "1" Then
                        StrMsgParam = "Record"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        strMsgPrm = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strMsgPrm, "")
                        StrLclRet(0) = "1"
                    Else
                        ' For any other validation code, the validator's slot 1 replaces StrErrMsg
                        ' entirely.
                        StrErrMsg = StrLclRet(1)
                    End If
                    ' The reply is built from dsobj, the request as received, not from ds with the
                    ' added audit columns.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                Case "MC"
                    Dim i As Int32 = 0
                    Dim strFlag As String = "Y"


                    Dim strupstring As String
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    ' The audit columns are added before the copy, so strxml2 carries them.
                    ' strscreenxml is rebuilt from ds below, so the later reparse sees them too.
                    Call FnAssignToDS(ds, "CrtdDt", strDtTime)
                    Call FnAssignToDS(ds, "CRTDBY", strUsrID)
                    Call FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                    Call FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                    dsnew = ds.Copy
                    Dim sbrid As String
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    ' strxml2 keeps DataGrid1, as every field, as escaped text; the DAL reads
                    ' that text as the grid.

                    strupstring = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    sbrid = ds.Tables(0).Rows(0).Item("BrID")
                    strscreenxml = objthedll.FnDSToXML(ds)


                    ' PDC_sChequeInsertEMP runs before the transaction begins. A "0" returns its
                    ' slot 1 text as a message with an empty code and reply code "0".
                    StrLclRet = objdal.PDC_sChequeInsertEMP(strunqid, strxml2)
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "", "Process", StrLclRet(1), "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    Dim ds1 As New DataSet
                    Dim dsitem As New DataSet
                    ds1 = objthedll.FnXMLToDS(strscreenxml, "")
                    ' The grid comes from the DataGrid1 cell of the reparsed screen's TBLCONTROL,
                    ' and its first table holds the cheque rows.
                    dsitem = objthedll.FnXMLToDS(ds1.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"), "")
                    Dim dsview As DataView
                    dsview = New DataView(dsitem.Tables(0))
                    ' The filter is set on the table's DefaultView rather than on dsview itself,
                    ' and the loop reads that DefaultView, so only rows whose Chequesubmission is
                    ' 'Yes' are copied.
                    dsview.Table.DefaultView.RowFilter = "Chequesubmission='Yes'"
                    Dim dsnew1 As New DataSet
                    Dim NewRow As DataRow

                    ' The table is created as ITEMDET and looked up as ItemDet below;
                    ' DataTableCollection falls back to a case-insensitive match when only one
                    ' table fits.
                    dsnew1.Tables.Add("ITEMDET")
                    ' Each pass appends one row, copies every column, then writes the whole grid
                    ' so far to the queue. With rows A, B and C where only A and C are 'Yes', pass
                    ' 0 stores A and pass 1 stores A and C. No matching rows means no queue write,
                    ' a commit and P001.
                    For irow As Int32 = 0 To dsview.Table.DefaultView.Count - 1
                        NewRow = dsnew1.Tables("ITEMDET").NewRow()
                        dsnew1.Tables("ItemDet").Rows.Add(NewRow)
                        For icol As Integer = 0 To dsview.Table.Columns.Count - 1
                            ' FnAssignToDS1 adds any missing column as String and fills row irow,
                            ' the row just added. A DBNull cell cannot convert to its String
                            ' parameter and raises an exception.
                            Call FnAssignToDS1(dsnew1, dsview.Table.Columns(icol).ColumnName, dsview.Table.DefaultView(irow).Item(icol), irow)
                        Next
                        ds1.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
                        ds1.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsnew1)
                        strscreenxml = objthedll.FnDSToXML(ds1)
                        ' A queue result other than "-1" leads to an insert, and "-1" leads to an
                        ' update; both use the key strScrMVal and the branch from BrID.
                        Dim arUnAuth() As String = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, sbrid)
                        If arUnAuth(0) <> "-1" Then
                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, sbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        Else
                            StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, sbrid, "", strscreenxml, strUsrID, strDtTime)
                        End If
                        If StrLclRet(0) <> "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                            StrLclRet(0) = "0"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If
                    Next
                    ' An insert or update inside the loop that does not return "-1" ends with E001
                    ' before this commit, and the Finally block rolls the transaction back.
                    objDATxn.FuncCommitTransaction(strunqid)
                    TxnFlag = False
                    ' On success only the P001 message is set here. The shared ending rebuilds
                    ' slot 1 and returns StrRet, with slot 0 still "-1" from the top of the
                    ' method.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                    StrLclRet(1) = StrErrMsg

                ' A stamps the user as creator and approver, and runs the same rule check as NC on
                ' the screen without control tables before any transaction starts.
                Case "A"
                    Dim strsts As String
                    Dim strconnection As String
                    Dim dsnew1 As New DataSet
                    Dim dsGrid As New DataSet
                    Dim strAllowFlg As String = "N"
                    Dim striVFlag As Integer = 1
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    Call FnAssignToDS(ds, "CrtdDt", strDtTime)
                    Call FnAssignToDS(ds, "CRTDBY", strUsrID)
                    Call FnAssignToDS(ds, "LSTAPPRVDBY", strUsrID)
                    Call FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)


                    Dim arAuth() As String
                    Dim sucrstr As String
                    Dim sbrid As String
                    sbrid = ds.Tables(0).Rows(0).Item("BrID")
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang, False, "", "", "", "", "")

                    If StrLclBR(0) = "0" Then
                        strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' FnApprove returning "1" leads to the record update. Any other code returns
                    ' E001, read in en-US whatever strLang is, with code "0", and the Finally
                    ' block rolls the transaction back.
                    arAuth = objuna.FnApprove(strunqid, strMnuID, strScrMVal, sbrid, strUsrID, strDtTime)
                    If arAuth(0) = "1" Then
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strdsxml = objthedll.FnDSToXML(ds)
                        ' FnUpdate gets the full ds, and FnUpdPDC below gets strxml2 without the
                        ' control tables; both, plus the pending-record delete, must return "-1"
                        ' for a commit.
                        StrLclRet = objdal.FnUpdate(strunqid, sbrid, strdsxml, strLang)
                        Dim arUnAuth() As String
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnUpdPDC(strMnuID, strunqid, strxml2, strDtTime, strUsrID, AllowOverride, strAllowFlg, striVFlag, strmode, strLang)
                            arUnAuth = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, sbrid)
                            If StrLclRet(0) = "-1" And arUnAuth(0) = "-1" Then
                                Dim obdal1, obdal2 As New BRS_DAL.DAL_BillsEnty
                                Dim strfromdt, strtodt, strbrid, strchkacct, strupstring, strrefno As String
                                strbrid = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                                Dim strclgDt As String = dsobj.Tables("TBLCONTROL").Rows(0).Item("ProcessDt")

                                objDATxn.FuncCommitTransaction(strunqid)
                                TxnFlag = False
                            Else
                                objDATxn.FuncRollbackTransaction(strunqid)
                                TxnFlag = False
                                StrRet(0) = "0"
                            End If
                            ' The message follows the commit: P003 only when FnUpdPDC and the
                            ' pending delete both succeeded.
                            If StrLclRet(0) = "-1" And arUnAuth(0) = "-1" Then
                                strsts = "P003"
                            Else
                                strsts = "E014"
                            End If

                        ElseIf arAuth(0) = "2" Then
                            strsts = "P003"
                        ElseIf arAuth(0) = "3" Then
                            strsts = "P009"
                        ElseIf arAuth(0) = "4" Then
                            strsts = "P010"
                        ElseIf arAuth(0) = "5" Then
                            strsts = "P007"
                        Else
                            strsts = "E014"
                            StrRet(0) = "0"
                        End If
                        ' The chosen code is appended as a PROCESS message in the user's language
                        ' and slot 1 is built from ds, though the shared ending rebuilds it from
                        ' dsobj before returning.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strsts, "PROCESS", objthedll.FNReadResource(strsts, strLang, "MSG"), "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", "en-US", "MSG"), "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If
                Case "NF"
                    ' NF stores the request as a new draft under the five-part key. "-1" appends
                    ' P005 and commits, any other code appends Err001 and rolls back, and StrRet
                    ' keeps the draft call's slot 0 as the reply code.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "Err001", "validation", objthedll.FNReadResource("Err001", strLang, "MSG"), "")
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
                Case "GF"
                    ds = New DataSet
                    ' GF updates the draft found by HDU_PK_ID instead of inserting, and a failure
                    ' appends E001. ds is reset to an empty DataSet, and the slot 1 built from it
                    ' is replaced by the shared ending.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)

                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objthedll.FNReadResource("E001", strLang, "MSG"), "")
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
                Case "R"
                    ' R rejects the pending record, then passes the screen to FnUpdPDC with the
                    ' flag "R" where A passes "N".
                    Dim strRFlag As String = "R"
                    Dim striVFlag As Integer = 1
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)

                    ' strdsxml is parsed and serialised again from strscreenxml, so it still
                    ' includes TBLCONTROLDEF and TBLOMTASK, unlike the strxml2 sent by A.
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strdsxml = objthedll.FnDSToXML(ds)


                    objdal.ScrXmlSchema = _ScrXmlSchema
                    objdal.FnUpdPDC(strMnuID, strunqid, strdsxml, strDtTime, strUsrID, AllowOverride, strRFlag, striVFlag, strmode, strLang)

                    ' The transaction is committed only when FnReject returns "-1", and the
                    ' FnUpdPDC result above does not affect this. On any other result the reply code
                    ' is "0", TxnFlag stays True, and the Finally block rolls the reject back.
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
                        StrRet(0) = "0"
                    End If
            End Select
            ' Shared ending: slot 1 comes from dsobj and StrErrMsg, so any ds-based text set in
            ' NF, GF or A is replaced here.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

            StrRet(1) = StrLclRet(1)

            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' The branches clear TxnFlag when they commit or roll back, so this rollback runs only
            ' when a branch returned or threw with the transaction still open.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Deletes by key, and only in mode "D", inside a transaction. With no As clause it returns
    ''' Object, here the two-code array. The screen's main table must have an AssetCode column,
    ''' because reading it throws otherwise.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim strRetArr(2) As String
            Dim blnChkDeps As Boolean = False
            Dim pstrAssetCode, pstrAllow, sbuffer1 As String
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)

            pstrAssetCode = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")
            If strmode = "D" Then
                ' The connection opens only for "D". For any other mode no database call is made
                ' and the reply reuses whatever StrLclRet held.
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml, "")
                sbuffer1 = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema
                pstrAllow = "Y"
                ' FndeleteAst gets the screen id, the four-part key and the allow flag "Y" with
                ' dependency checking off. Only "-1" appends P004 and commits; any other code
                ' leaves TxnFlag True for the Finally rollback.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, pstrAllow, blnChkDeps)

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
                End If
            End If

            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            strRetArr(1) = StrLclRet(1)
            strRetArr(0) = StrLclRet(0)
            Return strRetArr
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
    ''' Adds a String column to the first table and sets it on row 0. Columns.Add throws if the name
    ''' already exists, so each column can be added once per DataSet, and row 0 must exist. With no
    ''' As clause it returns Nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets one cell on any row, adding the column only when the scan finds no column with that
    ''' name, so repeated calls for the same column across rows are allowed. RowID must index an
    ''' existing row.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer) As Object

        Dim bFlag As Boolean = False
        Dim ldtcol As New DataColumn
        Try
            For icount As Integer = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(icount).ColumnName = ItmName Then
                    bFlag = True
                    Exit For
                End If
            Next
            If bFlag = False Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Must be set before any entry method: FnAssgnEvToStr, FnInitPage and FnCallFrmUIEvent pass it
    ''' to FuncGetXMLString, and it is copied onto objbl and objdal.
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
    ''' <summary>
    ''' A non-empty value makes the approval-mode path of NC and GC queue ParentXML under this menu
    ''' too.
    ''' </summary>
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
    ''' Loads one request into instance state and must run first in each entry method that uses it.
    ''' DS is ByRef and callers pass dsobj, so the New DataSet here replaces dsobj itself; that is
    ''' why the key line below can read dsobj.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet) As Object
        Try
            DS = New DataSet
            Dim dsTaskEvents As New DataSet
            ' The first call fills colnEntVar and DS against the screen schema, and the second
            ' fills dsTaskEvents, whose first row holds the ev fields read next.
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsTaskEvents, DS, StrErrMsg)
            strScrID = dsTaskEvents.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsTaskEvents.Tables(0).Rows(0).Item("evUsrId")
            strmode = dsTaskEvents.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsTaskEvents.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = dsTaskEvents.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = dsTaskEvents.Tables(0).Rows(0).Item("evDateTime")
            strLang = dsTaskEvents.Tables(0).Rows(0).Item("evUsrBrwLang")
            ' The first table's name becomes strTblName, the table every entry method reads BrID,
            ' Instrno, ProcessDt and CMPID from.
            strTblName = DS.Tables(0).TableName
            ' strunqid joins user, screen and event time, so "U1", "S2" and time T give "U1S2T".
            ' It names the connection and transaction in every DAComCon call.
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
            strScrMVal = dsobj.Tables(strTblName).Rows(0).Item("BrID") & "|" _
                    & dsobj.Tables(strTblName).Rows(0).Item("Instrno") & "|" _
                    & dsobj.Tables(strTblName).Rows(0).Item("ProcessDt") & "|" _
                     & dsobj.Tables(strTblName).Rows(0).Item("CMPID")

            strBrID = DS.Tables(strTblName).Rows(0).Item("BrID")

            ' Serialised copy of the loaded request, which later branches reparse when they need
            ' an editable copy.
            strscreenxml = objthedll.FnDSToXML(DS)

            ' The request must contain TBLCONTROLDEF with HDU_PK_ID and an event row with evBrId;
            ' missing columns or rows throw and reach the caller through Throw.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")


            stropbrid = dsTaskEvents.Tables(0).Rows(0).Item("evBrId")
        Catch ex As Exception
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Returns the Value column from the first row of the sequence generator's next value for a
    ''' purpose and branch. With no table or no row it falls out of the With block and returns
    ''' Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsNextVal As New DataSet
            Dim dsSeqNo As New DataSet
            Dim strNextVal As String
            With objSeqGen
                dsNextVal = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID), "")
                If dsNextVal.Tables.Count > 0 Then
                    If dsNextVal.Tables(0).Rows.Count > 0 Then
                        strNextVal = dsNextVal.Tables(0).Rows(0).Item("Value")
                        Return strNextVal
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Uses strunqid from the last FnAssgnEvToStr call, so it relies on an earlier request on this
    ''' instance; it also replaces the field ds.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim strListXml As String
            ds = New DataSet
            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            strListXml = objthedll.FnDSToXML(ds)
            Return strListXml
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' SetNextValue checks strCurVal. If Changed is anything but "0", the returned Value replaces
    ''' it; otherwise strCurVal comes back. Current "105" with Changed "1" and Value "106" gives
    ''' "106", and with Changed "0" gives "105".
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As Object

        Try
            Dim dsNextVal As New DataSet
            Dim dsSeqNo As New DataSet
            Dim strSeqNo As String
            With objSeqGen
                dsSeqNo = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsSeqNo.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strSeqNo = dsSeqNo.Tables(0).Rows(0).Item("Value")
                Else
                    strSeqNo = strCurVal
                End If
                Return strSeqNo
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Works without FnAssgnEvToStr or a connection. It parses the request into a local DETAIL
    ''' dataset, sets TBLCONTROL's ProcessDt to the evBusnsDt entity value and returns it with code
    ''' "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim ds As New DataSet
            Dim strRetArray(2) As String
            ds.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            ds.Tables("TBLCONTROL").Rows(0).Item("ProcessDt") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            strRetArray(0) = "-1"
            strRetArray(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return strRetArray
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Parses into the field ds and sets the task event from SecAmtChk; "Y" sets evTASKNAME to
    ''' TSK_ENB and leaves the data unchanged. With no As clause it returns Object, the StrRet field
    ''' array.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ' Only the "N" path zeroes both percent bounds.
            If ds.Tables(0).Rows(0).Item("SecAmtChk") = "Y" Then
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_ENB")
                StrRet(0) = "-1"
                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                Return StrRet
            Else
                ' Any SecAmtChk value other than "Y" takes this branch: the task is disabled and
                ' both bounds are set to 0, so bounds 10 and 40 become 0 and 0.
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_DSB")
                ds.Tables(0).Rows(0).Item("SecPercentLBound") = 0
                ds.Tables(0).Rows(0).Item("SecPercentUBound") = 0
                StrRet(0) = "-1"
                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                Return StrRet
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
	''' <summary>
	''' Read by objbl through the copies made in each branch, and by FnReadCaption for the ChequeDt
	''' caption inside the V007 message.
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
