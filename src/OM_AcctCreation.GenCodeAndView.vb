' Generates and checks sequence codes and dispatches account views for account creation.
' FuncGenCode and FuncGenCodeChk wrap objseq and read its XML reply as a DataSet. FnView parses
' the request XML into the shared ColnEntVar and ds fields, and fills the screen, user, operation,
' menu and date fields. It then chooses a fetch routine by operation tag and by the account scheme
' code from the group lookup. Finally it re-parses the fetched XML into that same shared state.
Imports System
Imports System.Data.SqlClient
Imports WELNONOFRW.FRW

Partial Public Class OM_AcctCreation

'Auto generation of codes for all the purpose.
  Public Function FuncGenCode(ByVal strUnqID As String, _
                              ByVal strPurpose As String, _
                              Optional ByVal strLocation As String = "") As String
    Dim rsTmp As DataSet = New DataSet
    Dim ds As DataSet = New DataSet
    Try
      ' Only the "Value" column of the first row is read; any other rows are ignored.
      rsTmp = objTDll.FnXMLToDS(objseq.GetNextValue(strUnqID, strPurpose, strLocation), "")
      ' With no table or no row, nothing is assigned, so the function returns Nothing.
      If rsTmp.Tables.Count > 0 Then
        If rsTmp.Tables(0).Rows.Count > 0 Then
          FuncGenCode = CStr(rsTmp.Tables(0).Rows(0)("Value"))
          Exit Function
        End If
      End If
    Catch ex As Exception
      ' Throw rethrows with the original stack; the Finally block still runs.
      Throw
    Finally
      rsTmp = Nothing
      ds = Nothing
    End Try
  End Function

'Display the auto-generated sequence code just before cancel button is pressed.
Public Function FuncGenCodeChk(ByVal strUniqueID As String, _
                              ByVal strCurVal As String, _
                              ByVal strPurpose As String, _
                              ByVal strBrID As String)

  Dim rsTmp As DataSet = New DataSet
  Dim rsTmp2 As DataSet = New DataSet

  Try
    ' Location is passed empty and the branch is passed. The reply needs at least one table and
    ' row, otherwise the indexing below throws.
    rsTmp2 = objTDll.FnXMLToDS(objseq.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
    ' Any "Changed" other than "0" returns the stored value. For example, current "A001" with
    ' Changed "1" and Value "A002" returns "A002", while Changed "0" returns "A001".
    If rsTmp2.Tables(0).Rows(0)("Changed") <> "0" Then
      Return CStr(rsTmp2.Tables(0).Rows(0)("Value"))
    Else
      Return strCurVal
    End If
  Catch ex As Exception
    Throw
  Finally
    rsTmp = Nothing
    rsTmp2 = Nothing
  End Try
End Function

  Private Function FnView(ByVal strUnqID As String, _
                          ByVal strXml As String) As String()
    ' Three elements, indices 0 to 2; index 1 carries the fetched XML that is parsed below.
    Dim strArr(2) As String
    Dim dsAcctClsSchm As DataSet = New DataSet

    Try
      ' This parse must come first, because the field reads below take their values from
      ' ColnEntVar.
      objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
      strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
      strUID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
      strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
      strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
      strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

      ' Element 1 holds XML; the first cell of its first row is the scheme code tested below
      ' ("JL", "DL", "CCR" or "LOD").
      strGroupID = objDAL.FnFetchGroupID(strUnqID, strScrID)
      dsAcctClsSchm = objTDll.FnXMLToDS(strGroupID(1), "")

      ' The Select here matches the one below, so these three screens get the same result and
      ' simply return early.
      If strScrID = "LS11" Or strScrID = "LS14" Or strScrID = "LS15" Then

        ' "V", "M" and "N" fetch details; "G", "U" and "H" fetch through the HDU routines. Any
        ' other tag returns the array unchanged.
        Select Case strOPRTN
          Case "V", "M", "N"
            If dsAcctClsSchm.Tables(0).Rows(0)(0) = "JL" Then
              strArr = FnFetchLONDetl(strUnqID, strXml)
            ElseIf dsAcctClsSchm.Tables(0).Rows(0)(0) = "DL" _
                Or dsAcctClsSchm.Tables(0).Rows(0)(0) = "CCR" Then
              strArr = FnFetchSECLnDetl(strUnqID, strXml)
            ElseIf dsAcctClsSchm.Tables(0).Rows(0)(0) = "LOD" Then
              strArr = FnFetchLODDetl(strUnqID, strXml)
            End If

            ' Re-parsing overwrites ColnEntVar and ds with the fetched record, so later reads see
            ' that record rather than the request.
            objXMLMsg.FuncGetXMLString(strArr(1), ColnEntVar, ds, strErrMsg, XMLSchema)

          Case "G", "U", "H"
            If dsAcctClsSchm.Tables(0).Rows(0)(0) = "JL" Then
              strArr = FnFetchHDU(strUnqID, strXml)
            ElseIf dsAcctClsSchm.Tables(0).Rows(0)(0) = "DL" _
                Or dsAcctClsSchm.Tables(0).Rows(0)(0) = "CCR" Then
              strArr = FnFetchSECLnHDU(strUnqID, strXml)
            ElseIf dsAcctClsSchm.Tables(0).Rows(0)(0) = "LOD" Then
              strArr = FnFetchLODHDU(strUnqID, strXml)
            End If

            objXMLMsg.FuncGetXMLString(strArr(1), ColnEntVar, ds, strErrMsg, XMLSchema)
        End Select
        Return strArr
      End If

      Select Case strOPRTN
        Case "V", "M", "N"
          If dsAcctClsSchm.Tables(0).Rows(0)(0) = "JL" Then
            strArr = FnFetchLONDetl(strUnqID, strXml)
          ElseIf dsAcctClsSchm.Tables(0).Rows(0)(0) = "DL" _
              Or dsAcctClsSchm.Tables(0).Rows(0)(0) = "CCR" Then
            strArr = FnFetchSECLnDetl(strUnqID, strXml)
          ElseIf dsAcctClsSchm.Tables(0).Rows(0)(0) = "LOD" Then
            strArr = FnFetchLODDetl(strUnqID, strXml)
          End If

          objXMLMsg.FuncGetXMLString(strArr(1), ColnEntVar, ds, strErrMsg, XMLSchema)

        Case "G", "U", "H"
          If dsAcctClsSchm.Tables(0).Rows(0)(0) = "JL" Then
            strArr = FnFetchHDU(strUnqID, strXml)
          ElseIf dsAcctClsSchm.Tables(0).Rows(0)(0) = "DL" _
              Or dsAcctClsSchm.Tables(0).Rows(0)(0) = "CCR" Then
            strArr = FnFetchSECLnHDU(strUnqID, strXml)
          ElseIf dsAcctClsSchm.Tables(0).Rows(0)(0) = "LOD" Then
            strArr = FnFetchLODHDU(strUnqID, strXml)
          End If

          objXMLMsg.FuncGetXMLString(strArr(1), ColnEntVar, ds, strErrMsg, XMLSchema)
      End Select
        ' The caller receives the array produced by the chosen fetch routine.
        Return strArr
    Catch ex As Exception
      Throw
    Finally
      dsAcctClsSchm = Nothing
    End Try

  End Function
End Class
