' Approves a pending loan account entry and carries it through the account save, interest
' parameter update, rate detail insert, an optional address save and removal of the pending entry;
' a helper writes one row of control flags into a task table. FnLODApprove reads the posted XML
' into the shared ds, fetches the pending record through objUnAuth, and then runs each later step
' only after the step before it returned "-1". The identifiers read at the top, along with the
' shared strScrMVal, strBusnDt and ds, feed every later call. The result pairs a status with XML
' built from ds and the accumulated messages.
Imports System.Data.SqlClient
Imports System.Math
Imports System.ComponentModel
Imports WELNONOFRW
Imports WELNONO.WELNONOGEN


Partial Public Class OM_AcctCreation

    ''' <summary>
    ''' Returns a three-element array: index 0 is "-1" or "0", index 1 is the XML of ds with
    ''' messages, and index 2 is never set.
    ''' </summary>
    Private Function FnLODApprove(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim strRem As String
        Dim nTtlROI, dTotROI As Double
        Dim drNew As DataRow
        Dim dsReturn, dsFrq, dsAcct As New DataSet
        Dim dsTmp, dsTmpSplRate As New DataSet
        Dim dsSplRate, dsLeanDet As New DataSet
        Dim dsIntParam, dsITemDtls As New DataSet
        Dim dtChg, dtRefSam As New DataTable
        Dim strXMLFrmt As String
        Dim intRw, i, j, k, iCnt As Integer
        Dim strProcess As String = "Process"
        Dim strChargeID, strNxtDueDt, strReFrq, strCyID, strAcctLvl, strLmtID, strXMLIntParam As String
        Dim strFinCyclDay, strPenalChrID, strChrgID, strGenLdgrID, strValueDt, strAmt, strChrgeApplID As String
        Dim strIntVariance, strIntVarRate, strSpRateID, strIntRateType, strXMLChrg As String
        Dim strSndr() As String = New String(2) {}
        Dim strRetVal() As String = New String(2) {}

        Dim strTranType, strReqID, strLienID, strXMLSep, strLienKey As String
        Dim SplitWord() As String

        Try
            ' Fills the shared ds from strXml; the reads below assume LON_tInstEnt and TBLCONTROL
            ' each have a row 0, otherwise the exception is rethrown.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrID = ds.Tables("LON_tInstEnt").Rows(0).Item("BrID")
            strPrdID = ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID")
            strAcctID = ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")
            strOprBrID = ds.Tables("LON_tInstEnt").Rows(0).Item("OprBrID")
            strValueDt = ds.Tables("LON_tInstEnt").Rows(0).Item("ValueDt")
            strCyID = ds.Tables("LON_tInstEnt").Rows(0).Item("CyID")
            strIntVariance = ds.Tables("LON_tInstEnt").Rows(0).Item("IntVariance")
            strIntVarRate = ds.Tables("LON_tInstEnt").Rows(0).Item("IntVarRate")
            strSpRateID = ds.Tables("LON_tInstEnt").Rows(0).Item("SplRateID")
            ' strScrMVal is the key that the pending entry is approved and deleted by; for example
            ' BrID 01, PrdID LN and AcctID 123 give "01|LN|123".
            strScrMVal = ds.Tables("LON_tInstEnt").Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")
            strChargeID = ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn")
            strLienKey = FuncGenLienID(strUnqID, "LienID")

            strBusnDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' A result of "1" carries the pending data in strSndr(1); codes "2" to "5" are mapped
            ' to message codes further down.
            strSndr = objUnAuth.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUID, strLogDt)

            If strSndr(0) = "1" Then
                dsTmp = objTDll.FnXMLToDS(strSndr(1))
                ' The first cell holds the stored screen XML; the remaining columns of dsTmp are
                ' stamp values that are copied below.
                dsReturn = objTDll.FnXMLToDS(dsTmp.Tables(0).Rows(0).Item(0))
                ds = dsReturn.Copy
                dsAcct = dsReturn.Copy
                ' Drops these tables only from the copy sent to FnLONUpdAcctMst; ds keeps them, so
                ' LON_tAcctCharges can still be read from ds later.
                dsAcct.Tables.Remove("TBLOMTASK")
                dsAcct.Tables.Remove("SAM_tAddDetl")
                dsAcct.Tables.Remove("LON_tAcctCharges")
                dsAcct.Tables.Remove("SAM_tLienRefDet")
                dsAcct.Tables.Remove("DEP_tDepAcctMst")
                Strds = dsAcct.Tables("TBLCONTROL").Rows(0).Item("LODGrid_GrdXml")
                dsFrq = objTDll.FnXMLToDS(Strds)
                ' Every grid row gets the business date as its lien mark date.
                FnAssignToDS(dsFrq, "LienMrkDt", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt"))
                ' Starts at column 1 because column 0 is the XML already parsed; each other column
                ' is assigned to both the account set and the grid set.
                For intRw = 1 To dsTmp.Tables(0).Columns.Count - 1
                    FnAssignToDS(dsAcct, dsTmp.Tables(0).Columns(intRw).ToString, dsTmp.Tables(0).Rows(0).Item(intRw))
                    FnAssignToDS(dsFrq, dsTmp.Tables(0).Columns(intRw).ToString, dsTmp.Tables(0).Rows(0).Item(intRw))
                Next
                ' Writes the stamped grid back so the saved grid XML carries the same values.
                dsAcct.Tables("TBLCONTROL").Rows(0).Item("LODGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsFrq)
                strLienID = ds.Tables("LON_tAcctCharges").Rows(0).Item("ChargeID")
                ' ChargeID is pipe-separated; for example "C1|C2" gives two rows, each stamped
                ' with strLogDt and strUID.
                SplitWord = Split(strLienID, "|", -1)
                With dtRefSam.Columns
                    .Add("ChargeID", System.Type.GetType("System.String"))
                    .Add("LSTAPPRVDDT", System.Type.GetType("System.String"))
                    .Add("LSTAPPRVDBY", System.Type.GetType("System.String"))
                End With
                For iCnt = 0 To SplitWord.Length - 1
                    drNew = dtRefSam.NewRow()
                    dtRefSam.Rows.Add(drNew)
                    With dtRefSam.Rows(iCnt)
                        .Item("ChargeID") = SplitWord(iCnt)
                        .Item("LSTAPPRVDDT") = strLogDt
                        .Item("LSTAPPRVDBY") = strUID
                    End With
                Next

                ' Takes the name of the table removed earlier, so these per-charge rows replace it
                ' in dsAcct.
                dtRefSam.TableName = "LON_tAcctCharges"
                dsAcct.Tables.Add(dtRefSam)
                strSndr = objDAL.FnLONUpdAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsAcct, strErrMsg), AllowOverride, strLienKey)
                ' The message is kept even on failure so that it reaches the caller.
                strErrMsg = strSndr(1)
                ' If the save does not return "-1", strRem stays unset, no message is appended and
                ' the status returned is "0".
                If strSndr(0) = "-1" Then
                    dtChg = ds.Tables("TBLCONTROL").Copy
                    dsFrq.Tables.Add(dtChg)
                    strXMLChrg = dsFrq.Tables("TBLCONTROL").Rows(0).Item("IntParam")
                    ' The IntParam XML replaces dsFrq; the TBLCONTROL copy added just before is
                    ' only used to read that value.
                    dsFrq = objTDll.FnXMLToDS(strXMLChrg)
                    For intRw = 1 To dsTmp.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsFrq, dsTmp.Tables(0).Columns(intRw).ToString, dsTmp.Tables(0).Rows(0).Item(intRw))
                    Next
                    strXMLIntParam = objTDll.FnXMLInEltFrmt(dsFrq)
                    strSndr = objparam.FnGetPrdIntParam(strUnqID, strPrdID, strAcctID)
                    dsIntParam = objTDll.FnXMLToDS((strSndr(1)))
                    ' Passes the product parameters through CallIntParam before they are
                    ' serialised and sent along with the account's own parameters.
                    CallIntParam(dsIntParam)
                    strIntRateType = dsIntParam.Tables("ITEMDET").Rows(0).Item("IntRateType")
                    strXMLSep = objTDll.FnDSToXML(dsIntParam)

                    strSndr = objparam.FnUpdActIntParam(strUnqID, strBrID, strPrdID, strXMLIntParam, strXMLSep, strAcctID, strOPRTN, "Y")
                    If strSndr(0) = "-1" Then
                        ' ds is replaced by the result of FnROIForLOD, so the XML returned at the
                        ' end reflects that result.
                        ds = FnROIForLOD(strUnqID, strOPRTN, ds)
                        ' The ROI cell holds XML; it is parsed three times, and each parse reads
                        ' one value from its first row: EffDate, GrossROI and NETROI.
                        strNxtDueDt = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("ROI")).Tables(0).Rows(0).Item("EffDate")
                        dTotROI = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("ROI")).Tables(0).Rows(0).Item("GrossROI")
                        nTtlROI = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("ROI")).Tables(0).Rows(0).Item("NETROI")
                        strSndr = objDAL.FnInsIntRateDetl(strUnqID, strBrID, strPrdID, strAcctID, strNxtDueDt, dTotROI, nTtlROI, strBusnDt, strUID)
                    End If

                    ' The address is saved only after the rate steps succeeded. If no address
                    ' is saved, the check below tests whatever the rate steps returned last.
                    ' The pending entry is deleted only when the last step before that check
                    ' returned "-1".
                    If strSndr(0) = "-1" AndAlso dsAcct.Tables("LON_tInstEnt").Rows(0).Item("AcctLevelAdd") = "Y" Then
                        FnAssignAddsToDS(dsTmp, "LON", strScrMVal, 1, strOprBrID, strLogDt, strUID, strOPRTN)
                        For i = 1 To dsTmp.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsTmp, dsTmp.Tables(0).Columns(i).ToString, dsTmp.Tables(0).Rows(0).Item(i))
                        Next
                        strSndr = objAdds.FuncSetToDB(strUnqID, objTDll.FnXMLInAttrFrmt(dsTmp), "N", "A")
                    End If

                    If strSndr(0) = "-1" Then
                        strSndr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        ' P003 is set only when the pending entry was deleted; a failed delete
                        ' gives E002.
                        If strSndr(0) = "-1" Then strRem = "P003" Else strRem = "E002"
                    Else
                        strRem = "E002"
                    End If

                End If
            ElseIf strSndr(0) = "2" Then
                ' Codes 2 to 5 each set their own message and force the status to "-1"; any other
                ' code leaves strRem unset and the status at "0".
                strRem = "P014"
                strSndr(0) = "-1"
            ElseIf strSndr(0) = "3" Then
                strRem = "P007"
                strSndr(0) = "-1"
            ElseIf strSndr(0) = "4" Then
                strRem = "V040"
                strSndr(0) = "-1"
            ElseIf strSndr(0) = "5" Then
                strRem = "P008"
                strSndr(0) = "-1"
            End If
            ' strRem can still be Nothing here; VB string comparison treats Nothing as equal to
            ' "", so no message is appended in that case.
            If strRem <> "" Then
                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, strRem, strProcess, objTDll.FNReadResource(strRem, strlang, "MSG"), "")
            End If

            If strSndr(0) = "-1" Then strRetVal(0) = "-1" Else strRetVal(0) = "0"

            ' On the rate path ds is the set returned by FnROIForLOD; otherwise it is the pending
            ' copy, or the parsed input if approval did not return "1".
            strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            Return strRetVal
        Catch ex As Exception
            ' The exception is rethrown unchanged, and the Finally block still clears the data
            ' sets.
            Throw
        Finally
            dsAcct = Nothing
            dsTmp = Nothing
            dsReturn = Nothing
            ' ds is shared, so it is cleared only after the return XML is built; later members
            ' cannot read it.
            ds = Nothing
            dsFrq = Nothing
            dsITemDtls = Nothing
            dsIntParam = Nothing
            dsSplRate = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes one control's flags into TBLOMTASK; it declares no return value, so its result is
    ''' always Nothing. For example, FnTaskGroup(ds, "txtA", "Y"c, , , , , , True) appends a row
    ''' with CTLID txtA, ENABLE Y and every other flag "".
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, _
                             ByVal CtlID As String, _
                             Optional ByVal yRnEnable As Char = Nothing, _
                             Optional ByVal yRnVisible As Char = Nothing, _
                             Optional ByVal yRnReadOnly As Char = Nothing, _
                             Optional ByVal yRnRowHide As Char = Nothing, _
                             Optional ByVal yRnClearCtl As Char = Nothing, _
                             Optional ByVal FocusToCtlID As String = Nothing, _
                             Optional ByVal IsNewDataRow As Boolean = Nothing)
        Try
            ' Without IsNewDataRow the last existing row is overwritten; on an empty table CurRow
            ' is -1 and the row access throws.
            Dim CurRow As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim CurDataRow As DataRow
            If IsNewDataRow = True Then
                CurRow = CurRow + 1
                ' After the increment CurRow equals the row count, so this test always passes and
                ' a row is always appended.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= CurRow Then
                    CurDataRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(CurDataRow)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("CTLID") = CtlID

            ' An omitted Char equals Chr(0), so passing Chr(0) also writes ""; each flag left out
            ' clears its column.
            If yRnEnable <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("ENABLE") = yRnEnable Else dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("ENABLE") = ""
            If yRnVisible <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("VISIBLE") = yRnVisible Else dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("VISIBLE") = ""
            If yRnReadOnly <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("READONLY") = yRnReadOnly Else dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("READONLY") = ""
            If yRnRowHide <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("ROWHIDE") = yRnRowHide Else dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("ROWHIDE") = ""
            If yRnClearCtl <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("CLEARCTL") = yRnClearCtl Else dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("CLEARCTL") = ""
            ' VB string comparison treats Nothing and "" alike, so an empty string and an omitted
            ' argument both write "".
            If FocusToCtlID <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("FOCUSTOCTRL") = FocusToCtlID Else dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("FOCUSTOCTRL") = ""
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

End Class
