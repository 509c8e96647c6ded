' Turns screen XML into ADO.NET DataSets, stamps approval, audit and status values onto them, and
' passes the result to objUnAuth so it is stored as a pending record. FnAssignToDS writes one
' string value into every row of a table, and FnAssignAddsToDS calls it repeatedly to decorate
' parsed address XML before adding it as a new table of the caller's DataSet. FnSetUnAuthorize
' re-parses the screen XML, marks grid and address rows "U", serializes it back, and then inserts
' or updates the pending record, sometimes for a parent menu first. Both routines read and
' overwrite class fields such as ds, dsGroupID, strLclRet, strScrMVal, strdisplayFlds and
' strOprBrID, so their values after a call reflect the last record processed.
Imports System.Data.SqlClient
Imports WELNONOFRW.FRW
Imports WELNONOFRW
Imports WELNONO.DAL_Loans
Imports System.Math
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports

Partial Public Class OM_AcctCreation

    ''' <summary>
    ''' Works only on the first table and returns Nothing, since no Return is reached. A column that
    ''' is missing is added as a String column, so later calls can rely on the column existing even
    ''' when no value was written.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String)
        Dim lenclmns As Integer
        Dim RwInd As Integer
        Dim clminFnd As Boolean = False

        Try
            ' Linear scan by column name, so the Add below runs only when no column of that exact
            ' name was found.
            For lenclmns = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(lenclmns).ColumnName = strItmName Then
                    clminFnd = True
                    Exit For
                End If
            Next

            If Not (clminFnd) Then
                DSet.Tables(0).Columns.Add(strItmName, Type.GetType("System.String"))
            End If

            'setting the value in every row of the column
            For RwInd = 0 To DSet.Tables(0).Rows.Count - 1
                ' In VB a Nothing string also equals "", so both leave the cells untouched.
                ' Example: with 3 rows, passing "REJECT" and "" to a table without that column
                ' adds REJECT and leaves all three cells DBNull, while an existing column would
                ' keep its old values.
                If Not (strItmVal = "") Then
                    DSet.Tables(0).Rows(RwInd)(strItmName) = strItmVal.ToString
                End If
            Next

        Catch
            Throw
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Same stamping as the overload above, but on a table picked by name and with no check for an
    ''' existing column.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal strTName As String, ByVal strItmName As String, ByVal strItmVal As String)
        Dim RwInd As Integer

        Try
            ' The column must not already exist in strTName, because DataColumnCollection.Add
            ' raises an error for a duplicate name; the Catch below simply rethrows it.
            DSet.Tables(strTName).Columns.Add(strItmName, Type.GetType("System.String"))
            For RwInd = 0 To DSet.Tables(strTName).Rows.Count - 1
                If Not (strItmVal = "") Then
                    DSet.Tables(strTName).Rows(RwInd)(strItmName) = strItmVal.ToString
                End If
            Next
        Catch
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Parses strAddsXml, adds approval and audit columns chosen by strOprtn plus key columns, and
    ''' appends a copy of the first table to dsAdds. The result comes back through dsAdds, because
    ''' the function itself returns Nothing.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByRef dsAdds As DataSet, ByVal strPurp As String, ByVal strKeyFldID As String, ByVal strSubID As String, ByVal strAddsXml As String _
                                    , ByVal strAccessdDt As String, ByVal strAccessdBy As String, ByVal strOprtn As String, Optional ByVal IsAcctLvl As String = "")
        Dim DsAddress As New DataSet
        Dim RowCntr As Integer
        Dim dtTbl As New DataTable
        Dim strLclRet(2) As String
        Try

            ' Everything below works on the first table of this parsed set, so the address XML
            ' must yield at least one table.
            DsAddress = objTDll.FnXMLToDS(strAddsXml, "")

            ' "NC" and "GC" share one path. FnChkApprv is asked with the screen's strUnqID and
            ' strMnuID whether this menu's records can be approved directly.
            If strOprtn = "NC" Or strOprtn = "GC" Then
                strLclRet = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                ' A first element of "0" stamps the row as approved by "Auto" at strAccessdDt. Any
                ' other value leaves approval pending with SENDTOEDIT "Y".
                If strLclRet(0) = "0" Then
                    Me.FnAssignToDS(DsAddress, "LSTAPPRVDBY", "Auto")
                    Me.FnAssignToDS(DsAddress, "LSTAPPRVDDT", strAccessdDt)

                    Me.FnAssignToDS(DsAddress, "APPROVE", "Y")
                    Me.FnAssignToDS(DsAddress, "REJECT", "N")
                    Me.FnAssignToDS(DsAddress, "SENDTOEDIT", "N")
                Else
                    ' Empty values only make sure the columns exist; their cells are left unset,
                    ' as FnAssignToDS skips empty strings.
                    Me.FnAssignToDS(DsAddress, "LSTAPPRVDBY", "")
                    Me.FnAssignToDS(DsAddress, "LSTAPPRVDDT", "")

                    Me.FnAssignToDS(DsAddress, "APPROVE", "N")
                    Me.FnAssignToDS(DsAddress, "REJECT", "")
                    Me.FnAssignToDS(DsAddress, "SENDTOEDIT", "Y")
                End If

                Me.FnAssignToDS(DsAddress, "CRTDBY", strAccessdBy)
                Me.FnAssignToDS(DsAddress, "CRTDDT", strAccessdDt)


            ElseIf strOprtn = "MC" Then
                ' "MC" stamps both creation and modification fields with the same user and date,
                ' and it always leaves approval pending.
                Me.FnAssignToDS(DsAddress, "CRTDBY", strAccessdBy)
                Me.FnAssignToDS(DsAddress, "CRTDDT", strAccessdDt)

                Me.FnAssignToDS(DsAddress, "LSTMODBY", strAccessdBy)
                Me.FnAssignToDS(DsAddress, "LSTMODDT", strAccessdDt)

                Me.FnAssignToDS(DsAddress, "APPROVE", "N")
                Me.FnAssignToDS(DsAddress, "REJECT", "")
                Me.FnAssignToDS(DsAddress, "SENDTOEDIT", "Y")
            End If

            ' Any operation other than "R" gets purpose and key columns; "R" keeps only what the
            ' branches above added, which for "R" is nothing.
            If Not strOprtn = "R" Then
                Me.FnAssignToDS(DsAddress, "PURPOSE", strPurp)
                Me.FnAssignToDS(DsAddress, "ID", strKeyFldID)   'checking backward compatilibity (instead of AcctId I've seen MemID used for Mem screen ....)
                Me.FnAssignToDS(DsAddress, "SUBID", strSubID)

                ' Loan addresses get extra handling. For "NC" every row's STATUS is set to "I",
                ' which needs a STATUS column in the address XML.
                If strPurp = "LON" Then
                    If strOprtn = "NC" Then
                        For RowCntr = 0 To DsAddress.Tables(0).Rows.Count - 1
                            DsAddress.Tables(0).Rows(RowCntr).Item("STATUS") = "I"
                        Next
                        ' Both loan paths rename the table to ITEMDET, so callers can find it by
                        ' that name in dsAdds.
                        DsAddress.Tables(0).TableName = "ITEMDET"
                    Else
                        DsAddress.Tables(0).TableName = "ITEMDET"
                    End If
                End If
            End If
            ' A copy is added because a DataTable that already belongs to DsAddress cannot be
            ' added to a second DataSet. dsAdds must not already hold a table with the same name,
            ' or Tables.Add raises an error.
            dtTbl = DsAddress.Tables(0).Copy
            dsAdds.Tables.Add(dtTbl)
        Catch ex As Exception
            Throw
        Finally
            DsAddress = Nothing
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the string array from the last objUnAuth call. On the insert paths every first
    ''' element other than "-1" is rewritten to "0", so the caller sees only "0" or "-1" there,
    ''' while the update path passes FnUpdateUnAuth's result through unchanged.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal strXml As String, ByVal strUnqID As String, ByVal strOprtn As String _
                                      , Optional ByVal strModDt As String = "", Optional ByVal strModBy As String = "") As String()
        Dim objTTUnAuth As TTUnAuthorized.TTUnAuthorized
        Dim rtnval(2) As String
        Dim parRtnval(2) As String
        Dim aCnt As Integer
        Dim ds1 As New DataSet
        Try
            ' The screen id chooses between the two branches below. LS11, LS14 and LS15 add
            ' account-number handling for joint loans and build their own key for the pending
            ' record.
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            If strScrID = "LS11" Or strScrID = "LS14" Or strScrID = "LS15" Then
                Dim dsJLDetlFlxGrid, dsJLDetlGrid As DataSet
                ds = objTDll.FnXMLToDS(strXml, "")
                dsGroupID = objTDll.FnXMLToDS(strGroupID(1), "")
                ' Only the first row of the parsed strGroupID(1) is read. A GroupID of "JL" means
                ' the joint-loan grid stored as XML inside TBLCONTROL must be rewritten.
                If (dsGroupID.Tables(0).Rows(0).Item("GroupID") = "JL") Then
                    dsJLDetlGrid = New DataSet
                    dsJLDetlGrid = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("JLDetlGrid_GrdXml"), "")
                    For aCnt = 0 To dsJLDetlGrid.Tables(0).Rows.Count - 1
                        dsJLDetlGrid.Tables(0).Rows(aCnt).Item("GrdRecStatus") = "U"
                    Next
                    ds.Tables("TBLCONTROL").Rows(0).Item("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(dsJLDetlGrid)

                    ' The new account id from TBLCONTROL is copied into both AcctID and
                    ' AlterAcctID before it is used to look up CyID.
                    ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID") = ds.Tables("TBLCONTROL").Rows(0).Item("NewAccountID")
                    ds.Tables("LON_tInstEnt").Rows(0).Item("AlterAcctID") = ds.Tables("TBLCONTROL").Rows(0).Item("NewAccountID")
                    strAcctID = ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")
                    ' strAcctID has to be set on the line above first, because FnGetOldCyID
                    ' receives it together with strBrID and strPrdID.
                    ds.Tables("LON_tInstEnt").Rows(0).Item("CyID") = objDAL.FnGetOldCyID(strUnqID, strBrID, strPrdID, strAcctID)
                    ' Serializing back here means the re-parses of strXml below start from XML
                    ' that already holds the grid status and account changes.
                    strXml = objTDll.FnDSToXML(ds)
                End If

                ' MemLName becomes the display text passed with the pending record, and OprBrID
                ' becomes the branch id used in every objUnAuth call below.
                If (ds.Tables("LON_tInstEnt").Rows(0).Item("MemLName") <> "") Then
                    strdisplayFlds = ds.Tables("LON_tInstEnt").Rows(0).Item("MemLName")
                Else
                    strdisplayFlds = ""
                End If
                strOprBrID = ds.Tables("LON_tInstEnt").Rows(0).Item("OprBrID")
                objTTUnAuth = objUnAuth
                ' With "MC" the code first asks whether a pending record exists under strMnuID and
                ' strScrMVal. A "0" result leads to an insert, and any other result leads to an
                ' update of the existing record.
                If strOprtn = "MC" Then
                    strLclRet = objTTUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strLclRet(0) = "0" Then
                        ds = objTDll.FnXMLToDS(strXml, "")
                        ' The address list is XML held in TBLCONTROL.AddressHdn. Every address row
                        ' is marked "U", and the result is written to both SAM_tAddDetl.Address
                        ' and AddressHdn so the two copies stay the same.
                        ds1 = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn"), "")
                        For aCnt = 0 To ds1.Tables(0).Rows.Count - 1
                            ds1.Tables(0).Rows(aCnt).Item("STATUS") = "U"
                        Next
                        ds.Tables("SAM_tAddDetl").Rows(0).Item("Address") = objTDll.FnXMLInAttrFrmt(ds1)
                        ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn") = objTDll.FnXMLInAttrFrmt(ds1)
                        strXml = objTDll.FnDSToXML(ds)   'saving back to XML.
                        ' When a parent menu is set, its own pending record from _ParentXML is
                        ' handled first, so _ParentXML must be set by then.
                        If Not _ParentMnuId = "" Then
                            parRtnval = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID)
                            If parRtnval(0) = "0" Then
                                parRtnval = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID, strdisplayFlds, strUID, strLogDt, _ParentXML)
                                ' This screen's record is inserted only if the parent insert
                                ' returned "-1", or if no parent record was fetched with "0".
                                If parRtnval(0) = "-1" Then
                                    parRtnval = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strUID, strLogDt, strXml)
                                    If Not parRtnval(0) = "-1" Then parRtnval(0) = "0"
                                Else
                                    ' The parent insert did not return "-1", so this screen's
                                    ' record is not inserted and the result is reported as "0".
                                    parRtnval(0) = "0"
                                End If
                            Else
                                parRtnval = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strUID, strLogDt, strXml)
                                If Not parRtnval(0) = "-1" Then parRtnval(0) = "0"
                            End If
                        Else
                            parRtnval = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strUID, strLogDt, strXml)
                            If Not parRtnval(0) = "-1" Then parRtnval(0) = "0"
                        End If
                    Else
                        ds = objTDll.FnXMLToDS(strXml, "")
                        ds1 = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn"), "")
                        For aCnt = 0 To ds1.Tables(0).Rows.Count - 1
                            ds1.Tables(0).Rows(aCnt).Item("STATUS") = "U"
                        Next
                        ds.Tables("SAM_tAddDetl").Rows(0).Item("Address") = objTDll.FnXMLInAttrFrmt(ds1)
                        ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn") = objTDll.FnXMLInAttrFrmt(ds1)
                        strXml = objTDll.FnDSToXML(ds)   'saving back to XML.
                        ' The update passes strModBy and strModDt, which default to "" when the
                        ' caller leaves them out.
                        parRtnval = objUnAuth.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strXml, strModBy, strModDt)
                    End If
                Else
                    'This Else is for MessageCenter function which will be authorized 
                    'This Else is for MEMA01 function which will be authorized directly withou going for unAuthorization.
                    ds = objTDll.FnXMLToDS(strXml, "")
                    ' Operations other than "MC" always insert and never update, after the same
                    ' address status rewrite.
                    ds1 = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn"), "")
                    For aCnt = 0 To ds1.Tables(0).Rows.Count - 1
                        ds1.Tables(0).Rows(aCnt).Item("STATUS") = "U"
                    Next
                    ds.Tables("SAM_tAddDetl").Rows(0).Item("Address") = objTDll.FnXMLInAttrFrmt(ds1)
                    ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn") = objTDll.FnXMLInAttrFrmt(ds1)
                    strXml = objTDll.FnDSToXML(ds)   'saving back to XML.
                    If Not _ParentMnuId = "" Then
                        parRtnval = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID)
                        If parRtnval(0) = "0" Then
                            parRtnval = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID, strdisplayFlds, strUID, strLogDt, _ParentXML)
                            If parRtnval(0) = "-1" Then
                                parRtnval = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strUID, strLogDt, strXml)
                                If Not parRtnval(0) = "-1" Then parRtnval(0) = "0"
                            Else
                                parRtnval(0) = "0"
                            End If
                        Else
                            If strScrID = "LS11" Or strScrID = "LS14" Or strScrID = "LS15" Then
                                ' For these screens the key becomes branch, product and new
                                ' account id joined by "|". For example, BrID "01", PrdID "LN" and
                                ' NewAccountID "123" give "01|LN|123".
                                strScrMVal = ds.Tables("LON_tInstEnt").Rows(0).Item("BrID") + "|"
                                strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID") + "|"
                                strScrMVal = strScrMVal + ds.Tables("TBLCONTROL").Rows(0).Item("NewAccountID")
                            End If

                            ' Without the rebuilt key above, the insert uses whatever strScrMVal
                            ' already held.
                            parRtnval = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strUID, strLogDt, strXml)
                            If Not parRtnval(0) = "-1" Then parRtnval(0) = "0"
                        End If
                    Else
                        parRtnval = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strUID, strLogDt, strXml)
                        If Not parRtnval(0) = "-1" Then parRtnval(0) = "0"
                    End If
                End If
                objTTUnAuth = Nothing
                ' objTTUnAuth is only another reference to objUnAuth, so setting it to Nothing
                ' leaves objUnAuth in place.
                Return parRtnval
            Else
                Dim DsJL, dsAdds As DataSet
                ' Other screens take the same steps, except that the joint-loan grid is the only
                ' thing changed before serializing, with no account id or CyID update.
                ds = objTDll.FnXMLToDS(strXml, "")
                dsGroupID = objTDll.FnXMLToDS(strGroupID(1), "")
                If (dsGroupID.Tables(0).Rows(0).Item("GroupID") = "JL") Then
                    DsJL = New DataSet
                    DsJL = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("JLDetlGrid_GrdXml"), "")
                    For aCnt = 0 To DsJL.Tables(0).Rows.Count - 1
                        DsJL.Tables(0).Rows(aCnt).Item("GrdRecStatus") = "U"
                    Next
                    ds.Tables("TBLCONTROL").Rows(0).Item("JLDetlGrid_GrdXml") = objTDll.FnXMLInAttrFrmt(DsJL)
                    strXml = objTDll.FnDSToXML(ds)
                End If

                ' The display text and operating branch come from LON_tInstEnt here as well, so
                ' that table must exist for every screen id.
                If (ds.Tables("LON_tInstEnt").Rows(0).Item("MemLName") <> "") Then
                    strdisplayFlds = ds.Tables("LON_tInstEnt").Rows(0).Item("MemLName")
                Else
                    strdisplayFlds = ""
                End If

                strOprBrID = ds.Tables("LON_tInstEnt").Rows(0).Item("OprBrID")
                objTTUnAuth = objUnAuth
                ' Same "MC" fetch, insert-or-update logic as the first branch, using the
                ' strScrMVal the caller already set.
                If strOprtn = "MC" Then
                    strLclRet = objTTUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strLclRet(0) = "0" Then
                        ds = objTDll.FnXMLToDS(strXml, "")
                        ds1 = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn"), "")
                        For aCnt = 0 To ds1.Tables(0).Rows.Count - 1
                            ds1.Tables(0).Rows(aCnt).Item("STATUS") = "U"
                        Next
                        ds.Tables("SAM_tAddDetl").Rows(0).Item("Address") = objTDll.FnXMLInAttrFrmt(ds1)
                        ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn") = objTDll.FnXMLInAttrFrmt(ds1)
                        strXml = objTDll.FnDSToXML(ds)   'saving back to XML.
                        If Not _ParentMnuId = "" Then
                            parRtnval = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID)
                            If parRtnval(0) = "0" Then
                                parRtnval = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID, strdisplayFlds, strUID, strLogDt, _ParentXML)
                                If parRtnval(0) = "-1" Then
                                    parRtnval = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strUID, strLogDt, strXml)
                                    If Not parRtnval(0) = "-1" Then parRtnval(0) = "0"
                                Else
                                    parRtnval(0) = "0"
                                End If
                            Else
                                parRtnval = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strUID, strLogDt, strXml)
                                If Not parRtnval(0) = "-1" Then parRtnval(0) = "0"
                            End If
                        Else
                            parRtnval = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strUID, strLogDt, strXml)
                            If Not parRtnval(0) = "-1" Then parRtnval(0) = "0"
                        End If
                    Else
                        ' The fetch did not return "0", so the stored pending record is updated
                        ' with the rewritten address XML.
                        ds = objTDll.FnXMLToDS(strXml, "")
                        ds1 = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn"), "")
                        For aCnt = 0 To ds1.Tables(0).Rows.Count - 1
                            ds1.Tables(0).Rows(aCnt).Item("STATUS") = "U"
                        Next
                        ds.Tables("SAM_tAddDetl").Rows(0).Item("Address") = objTDll.FnXMLInAttrFrmt(ds1)
                        ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn") = objTDll.FnXMLInAttrFrmt(ds1)
                        strXml = objTDll.FnDSToXML(ds)   'saving back to XML.

                        parRtnval = objUnAuth.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strXml, strModBy, strModDt)
                    End If
                Else
                    'This Else is for MessageCenter function which will be authorized 
                    'This Else is for MEMA01 function which will be authorized directly withou going for unAuthorization.
                    ds = objTDll.FnXMLToDS(strXml, "")
                    ' Other operations insert without rebuilding strScrMVal, unlike the
                    ' LS11/LS14/LS15 path.
                    ds1 = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn"), "")
                    For aCnt = 0 To ds1.Tables(0).Rows.Count - 1
                        ds1.Tables(0).Rows(aCnt).Item("STATUS") = "U"
                    Next
                    ds.Tables("SAM_tAddDetl").Rows(0).Item("Address") = objTDll.FnXMLInAttrFrmt(ds1)
                    ds.Tables("TBLCONTROL").Rows(0).Item("AddressHdn") = objTDll.FnXMLInAttrFrmt(ds1)
                    strXml = objTDll.FnDSToXML(ds)   'saving to XML.
                    ' The parent handling is the same as above: this screen's record is inserted
                    ' only when the parent step returns "-1" or the parent fetch does not return
                    ' "0".
                    If Not _ParentMnuId = "" Then
                        parRtnval = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID)
                        If parRtnval(0) = "0" Then
                            parRtnval = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID, strdisplayFlds, strUID, strLogDt, _ParentXML)
                            If parRtnval(0) = "-1" Then
                                parRtnval = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strUID, strLogDt, strXml)
                                If Not parRtnval(0) = "-1" Then parRtnval(0) = "0"
                            Else
                                parRtnval(0) = "0"
                            End If
                        Else
                            parRtnval = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strUID, strLogDt, strXml)
                            If Not parRtnval(0) = "-1" Then parRtnval(0) = "0"
                        End If
                    Else
                        parRtnval = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, strdisplayFlds, strUID, strLogDt, strXml)
                        If Not parRtnval(0) = "-1" Then parRtnval(0) = "0"
                    End If
                End If
                objTTUnAuth = Nothing
                ' The returned array is the one from the last insert or update that ran, after the
                ' "0" rewrite on the insert paths.
                Return parRtnval

            End If
        Catch
            Throw
        Finally
            ' Only ds1 is cleared. ds and dsGroupID are class fields and still hold the parsed
            ' screen data after the call.
            ds1 = Nothing
        End Try
    End Function
End Class
