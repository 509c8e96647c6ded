' Approves a pending loan account record and copies the approved data into the account master, its
' interest parameters and, optionally, its address. FnSECApprove parses the incoming XML into the
' shared ds field and runs branch validation. It then calls FnApprove to get the stored
' unauthorised data and rebuilds it into a dataset for the account update. The interest and
' address saves and the removal of the unauthorised record each run only when the step before them
' returned "-1". The class fields strBrID, strAcctID, strKeyID, strScrMVal and ds are written here
' and read across these steps.
Imports System.Data
Imports BL_LOANS
Imports DAL_Loans
Imports WELNONOFRW.FRW
Imports WELNONO.WELNONOGEN
Imports DAL_BRS

Partial Public Class OM_AcctCreation


#Region "DECLARATION"

#End Region


#Region "Aprove"
    ''' <summary>
    ''' Returns a three-slot array: slot 0 is "-1" when the final step reported "-1", otherwise "0",
    ''' and slot 1 is ds serialized with the accumulated messages. strTmp holds a message code, and
    ''' when it is never set VB compares it equal to "", so nothing is appended.
    ''' </summary>
    Private Function FnSECApprove(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim strTmp As String
        Dim arrTmp(2) As String
        Dim dsProc As DataSet
        Dim dsXML As DataSet
        Dim dsXML1 As DataSet
        Dim dsRes As DataSet
        Dim dsIntParam As DataSet
        Dim dsDc As DataSet
        Dim dt As DataTable
        Dim i As Integer
        Dim strEvent As String
        Dim arrUnAuth(2) As String
        Dim arrAIS(2) As String
        Dim dr As DataRow
        Dim strPrdID As String
        Dim strRepayStDt As String
        Dim strCurrency As String
        Dim strRisk As String

        Dim strHdnAddress As String
        Dim strClassCodeType As String

        Dim strCurrID As String

        Dim strCharge As String
        Dim arrCharge() As String

        Dim daLON_tAcctCharges As DataTable

        Dim strActIntPar As String
        Dim strINTPAR As String
        Dim dsActIntParam As DataSet
        Dim strIntRateType As String

        Dim dsTemp As DataSet
        Dim dsNewUpd As DataSet
        Dim dsAddress As DataSet

        strEvent = "Process"
        dsXML1 = New DataSet
        dsTemp = New DataSet
        dsAddress = New DataSet
        dsXML = New DataSet
        dsRes = New DataSet
        dsNewUpd = New DataSet
        dsActIntParam = New DataSet
        dsProc = New DataSet
        dsDc = New DataSet
        dsIntParam = New DataSet
        daLON_tAcctCharges = New DataTable
        dt = New DataTable
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' A null sanction amount is replaced before the Double conversion below, which would
            ' throw on DBNull; the tenure, date and currency columns get no such default and must
            ' be present.
            If ds.Tables("LON_tInstEnt").Rows(0).IsNull("SanctionAmt") Then
                ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt") = "0"
            End If

            strBrID = ds.Tables("LON_tInstEnt").Rows(0)("BrID")
            strPrdID = ds.Tables("LON_tInstEnt").Rows(0)("PrdID")
            strAcctID = ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
            strOprBrID = ds.Tables("LON_tInstEnt").Rows(0)("OprBrID")
            Dim dSanctionAmt As Double = ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt")
            Dim sTenureDays As Integer = ds.Tables("LON_tInstEnt").Rows(0)("TenureDays")
            Dim sTenureMonths As Integer = ds.Tables("LON_tInstEnt").Rows(0)("TenureMonths")
            Dim sTenureYears As Integer = ds.Tables("LON_tInstEnt").Rows(0)("TenureYears")
            Dim strDt As String = ds.Tables("LON_tInstEnt").Rows(0)("ValueDt")
            strRepayStDt = ds.Tables("LON_tInstEnt").Rows(0)("RepayStDt")
            strCurrency = ds.Tables("LON_tInstEnt").Rows(0)("CyID")
            strClassCodeType = ds.Tables("LON_tInstEnt").Rows(0)("IntVariance")
            strRisk = ds.Tables("LON_tInstEnt").Rows(0)("IntVarRate")
            strCurrID = ds.Tables("LON_tInstEnt").Rows(0)("SplRateID")
            ' The caller's key is kept here because ds is later replaced by the approved copy and
            ' the key is written back before returning.
            strKeyID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' The screen key joins branch, product and account with pipes, for example
            ' "001|HL|123"; FnApprove, the address save and FnDeleteUnAuth all locate the pending
            ' record by it.
            strScrMVal = ds.Tables("LON_tInstEnt").Rows(0)("BrID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("PrdID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
            strHdnAddress = ds.Tables("TBLCONTROL").Rows(0)("AddressHdn")


            With objUnAuth
                Dim dsXMLUnAuth As DataSet
                dsXMLUnAuth = ds.Copy()
                dsXMLUnAuth.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMVal
                dsXMLUnAuth.Tables("TBLCONTROL").Rows(0)("MnuID") = strMnuID
                ' Nested XML, as any user text, reaches validation as the text of its field.
                strXml = objTDll.FnDSToXML(dsXMLUnAuth)
                ' Only "-1" in slot 0 counts as passing validation; any other value sends slot 1
                ' into strErrMsg and skips the approval.
                arrAIS = objbr.FnBrValidation(strMnuID, strXml, strOPRTN, strUnqID, strlang, False, "", "", "", "", "")

                If arrAIS(0) = "-1" Then
                    ' A status of "1" means data came back; "2" to "5" are mapped to message codes
                    ' further down.
                    arrUnAuth = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUID, strLogDt)
                    If arrUnAuth(0) = "1" Then
                        ' The returned XML is parsed twice: the first cell of the outer row holds
                        ' the record's own XML, and the remaining columns hold values that are
                        ' pushed into later datasets.
                        dsTemp = objTDll.FnXMLToDS(arrUnAuth(1), "")
                        dsXML1 = objTDll.FnXMLToDS(dsTemp.Tables(0).Rows(0)(0), "")
                        ds = dsXML1.Copy()
                        dsRes = dsXML1.Copy()
                        ' The address and charge tables are dropped because the address is saved
                        ' separately and the charges table is rebuilt below in a different shape.
                        dsRes.Tables.Remove("SAM_tAddDetl")
                        dsRes.Tables.Remove("LON_tAcctCharges")
                        ' The loop starts at 1 so column 0, the nested record XML, is not assigned
                        ' as a field.
                        For i = 1 To dsTemp.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsRes, dsTemp.Tables(0).Columns(i).ToString(), dsTemp.Tables(0).Rows(0)(i))
                        Next

                        dsRes.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMVal
                        dsRes.Tables("TBLCONTROL").Rows(0)("MnuID") = strMnuID
                        ' Only the first charge row is read, and its ChargeID is taken as a
                        ' pipe-separated list.
                        strCharge = ds.Tables("LON_tAcctCharges").Rows(0)("ChargeID")
                        arrCharge = Split(strCharge, "|")
                        With daLON_tAcctCharges.Columns
                            .Add("ChargeID", System.Type.GetType("System.String"))
                            .Add("LSTAPPRVDDT", System.Type.GetType("System.String"))
                            .Add("LSTAPPRVDBY", System.Type.GetType("System.String"))
                        End With

                        ' Each split ID becomes its own row stamped with the approving user and
                        ' log date, so "C1|C2" yields two rows. Rows(i) matches the row just added
                        ' because the table starts empty.
                        For i = 0 To arrCharge.Length - 1
                            dr = daLON_tAcctCharges.NewRow()
                            daLON_tAcctCharges.Rows.Add(dr)
                            With daLON_tAcctCharges.Rows(i)
                                .Item("ChargeID") = arrCharge(i)
                                .Item("LSTAPPRVDDT") = strLogDt
                                .Item("LSTAPPRVDBY") = strUID
                            End With
                        Next
                        daLON_tAcctCharges.TableName = "LON_tAcctCharges"
                        dsRes.Tables.Add(daLON_tAcctCharges)

                        dsXML = dsRes.Copy()
                        ' The task table is removed from the copy before the account master
                        ' update.
                        dsXML.Tables.Remove("TBLOMTASK")
                        arrUnAuth = objDAL.FnLONUpdAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsXML, strErrMsg), AllowOverride, "")
                        ' The update's message is kept in strErrMsg, so a failed update still
                        ' reports its reason even though no code is set in strTmp.
                        strErrMsg = arrUnAuth(1)
                        If arrUnAuth(0) = "-1" Then
                            ' TBLCONTROL is copied only to read its IntParam XML, after which
                            ' dsNewUpd is replaced by that parsed XML.
                            dt = ds.Tables("TBLCONTROL").Copy
                            dsNewUpd.Tables.Add(dt)
                            strINTPAR = dsNewUpd.Tables("TBLCONTROL").Rows(0)("IntParam")
                            dsNewUpd = objTDll.FnXMLToDS(strINTPAR, "")
                            For i = 1 To dsTemp.Tables(0).Columns.Count - 1
                                FnAssignToDS(dsNewUpd, dsTemp.Tables(0).Columns(i).ToString(), dsTemp.Tables(0).Rows(0)(i))
                            Next
                            strINTPAR = objTDll.FnXMLInEltFrmt(dsNewUpd)
                            ' The product's interest parameters for this account are fetched,
                            ' passed through CallIntParam, and serialized as the account-level set
                            ' saved next to the edited parameters.
                            arrUnAuth = objparam.FnGetPrdIntParam(strUnqID, strPrdID, strAcctID, "")
                            dsActIntParam = objTDll.FnXMLToDS(arrUnAuth(1), "")
                            CallIntParam(dsActIntParam)
                            strIntRateType = dsActIntParam.Tables("ITEMDET").Rows(0)("IntRateType")
                            strActIntPar = objTDll.FnDSToXML(dsActIntParam)
                            arrUnAuth = objparam.FnUpdActIntParam(strUnqID, strBrID, strPrdID, strINTPAR, strActIntPar, strAcctID, strOPRTN, "Y")

                            ' The address is saved only after the interest update succeeded. When
                            ' it is not saved, the result of the interest update decides the check
                            ' below.
                            If arrUnAuth(0) = "-1" AndAlso dsRes.Tables("LON_tInstEnt").Rows(0)("AcctLevelAdd") = "Y" Then
                                FnAssignAddsToDS(dsAddress, "LON", strScrMVal, 1, strHdnAddress, strLogDt, strUID, strOPRTN, "")
                                For i = 1 To dsTemp.Tables(0).Columns.Count - 1
                                    FnAssignToDS(dsAddress, dsTemp.Tables(0).Columns(i).ToString(), dsTemp.Tables(0).Rows(0)(i))
                                Next
                                arrUnAuth = objAdds.FuncSetToDB(strUnqID, objTDll.FnXMLInAttrFrmt(dsAddress), "N", "A")
                            End If

                            ' arrUnAuth now holds either the interest result or the address
                            ' result, and only "-1" leads on to deleting the pending record.
                            If arrUnAuth(0) = "-1" Then
                                arrUnAuth = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                                If arrUnAuth(0) = "-1" Then
                                    ' P003 means every step succeeded; E002 covers a failed
                                    ' interest or address save and a failed delete alike.
                                    strTmp = "P003"
                                Else
                                    strTmp = "E002"
                                End If
                            Else
                                strTmp = "E002"
                            End If
                        End If
                    Else
                        ' These approval statuses are turned into message codes and their status
                        ' is set to "-1", so the caller gets "-1" in slot 0 with the message even
                        ' though nothing was saved.
                        If arrUnAuth(0) = "2" Then
                            strTmp = "P014"
                            arrUnAuth(0) = "-1"
                        ElseIf arrUnAuth(0) = "3" Then
                            strTmp = "P007"
                            arrUnAuth(0) = "-1"
                        ElseIf arrUnAuth(0) = "4" Then
                            strTmp = "V040"
                            arrUnAuth(0) = "-1"
                        ElseIf arrUnAuth(0) = "5" Then
                            strTmp = "P008"
                            arrUnAuth(0) = "-1"
                        End If
                    End If
                Else
                    ' With validation failed, arrUnAuth still has its empty initial slots, so slot
                    ' 0 of the result becomes "0".
                    strErrMsg = arrAIS(1)
                End If
            End With

            If strTmp <> "" Then
                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, strTmp, strEvent, objTDll.FNReadResource(strTmp, strlang, "MSG"), "")
            End If
            ' Slot 0 is decided by the last call's status only; an account update that failed
            ' after approval leaves that status in place, so the result is "0".
            If arrUnAuth(0) = "-1" Then
                arrTmp(0) = "-1"
            Else
                arrTmp(0) = "0"
            End If
            ' The original key is written back into ds, which may now hold the approved data
            ' instead of the input.
            ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
            arrTmp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            Return arrTmp
        Catch ex As Exception
            ' The exception is rethrown unchanged; the Finally block below still runs and only
            ' clears local references.
            Throw
        Finally
            dsXML1 = Nothing
            dsTemp = Nothing
            dsAddress = Nothing
            dsRes = Nothing
            dsNewUpd = Nothing
            dsActIntParam = Nothing
            dsDc = Nothing
            dsXML = Nothing
            dsProc = Nothing
            dsIntParam = Nothing
        End Try
    End Function
#End Region

End Class
