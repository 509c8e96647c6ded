' Sets up a loan screen's DataSet and reads values back from it. FnAssignTask picks a list of
' FnTaskGroup calls using the class field BlnSenModify and a task name. Each call passes one
' control name and a row of "y", "n" or Nothing flags. The DataSet is changed in place and the
' same object is returned. FnGetFldValues reads one field from the first row of a named table, and
' CallIntParam rewrites sixteen override columns of the first table's first row to 1 or 0.
' FnDateCheck returns the later of two date strings.
Imports System.Data.SqlClient
Imports TTDataAccess.DBAccess
Imports ConfigSettings
Imports TTSqlConnFactory
Partial Public Class OM_AcctCreation
    ''' <summary>
    ''' BlnSenModify decides which Select runs, and TaskName then picks the case. The three
    ''' SenModify names only act when the field is True, and the jewel and view names only act when
    ''' it is False. A name sent to the other branch matches no case, so ds comes back unchanged.
    ''' Most cases remove TBLOMTASK and add the table from FnClearTask before their calls, so the
    ''' previous TBLOMTASK is thrown away.
    ''' </summary>
    Private Function FnAssignTask(ByVal ds As DataSet, ByVal TaskName As String) As DataSet
        Try
            If BlnSenModify = True Then
                Select Case TaskName
                    ' Remove runs before Add so the old table has left the collection before
                    ' FnClearTask's table joins it, because a DataSet cannot hold two tables with
                    ' the same name. Remove throws ArgumentException when ds has no TBLOMTASK.
                    ' After the shared fields, JLOptionChg in row 0 of LON_tInstEnt picks one
                    ' extra group. "Indi" adds the consolidated-information control and the
                    ' totals, "Cons" adds the per-item fields, and any other value adds nothing. A
                    ' missing LON_tInstEnt throws NullReferenceException, and an empty one fails
                    ' on Rows(0).
                    Case "JLSenModify"
                        'DELETING TASK CREATED
                        ds.Tables.Remove("TBLOMTASK")
                        'CREATING TBLOMTASK
                        ds.Tables.Add(FnClearTask())
                        'FIRST COLUMNKEY
                        ''GROUP-CUSTOMER DETAILS
                        FnTaskGroup(ds, "BTNADDRESS", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        'PURPOSE OF LOAN
                        FnTaskGroup(ds, "TXTPurpofLn", "y", Nothing, Nothing, Nothing, Nothing, "TXTPurpofLn", True)
                        FnTaskGroup(ds, "TXTSectorCode", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "TTFTXTSectorCode", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "MULRemarks", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "CHKAcctLevelAdd", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        ''HIDING THE DAY AFTER INSERTION'
                        FnTaskGroup(ds, "TTDSanctionDt_TEXT", "n", Nothing, Nothing, Nothing, Nothing, Nothing, True)
                        ' These two date controls pass "n" as the first flag, while the controls
                        ' above pass "y".
                        FnTaskGroup(ds, "TTDOpeningDt_TEXT", "n", Nothing, Nothing, Nothing, Nothing, "", True)
                        ''CONSOLIDATED LEVEL MODIFY
                        If ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Indi" Then
                            ''INDIVIDUAL
                            FnTaskGroup(ds, "LTXTGN_JewelConsolitatedInformation", "y", "n", "n", "y", "n", Nothing, True)
                            ' The two TTN totals pass "n" as the first flag and the two LBL totals
                            ' pass "y". All four pass "y" in the second and fourth positions.
                            FnTaskGroup(ds, "TTNTotGrWt", "n", "y", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TTNTotIgnoreWt", "n", "y", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "LBLTotNetWt", "y", "y", "y", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "LBLTotJLValue", "y", "y", "y", "y", "n", Nothing, True)
                        ElseIf ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Cons" Then
                            ''ADDITIONAL PREVIEW FIELDS INCASE OF CONSOLIDATED
                            FnTaskGroup(ds, "TTNGrWt", "n", "y", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TTNIgnoreWt", "n", "y", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "LBLNetWt", "y", "y", "y", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "LBLJLValue", "y", "y", "y", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "LBLEligibleAmt", "y", "y", "y", "y", "n", Nothing, True)
                        End If
                    ' Same rebuild as JLSenModify, plus three lien reference controls that also
                    ' pass "y" in the third position. This case has no JLOptionChg branch, so
                    ' LON_tInstEnt is never read.
                    Case "LODSenModify"
                        'DELETING TASK CREATED
                        ds.Tables.Remove("TBLOMTASK")
                        'CREATING TBLOMTASK
                        ds.Tables.Add(FnClearTask())
                        'FIRST COLUMNKEY
                        ''GROUP-CUSTOMER DETAILS
                        'ADMISSIBLE & ADEQUATE FIELDS
                        FnTaskGroup(ds, "TXTBrID_SAM_tLienRefDet", "y", Nothing, "y", Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "TXTPrdID_SAM_tLienRefDet", "y", Nothing, "y", Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "TXTAcctID_SAM_tLienRefDet", "y", Nothing, "y", Nothing, Nothing, "", True)

                        'ADDRESS
                        FnTaskGroup(ds, "BTNADDRESS", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        'PURPOSE OF LOAN
                        FnTaskGroup(ds, "TXTPurpofLn", "y", Nothing, Nothing, Nothing, Nothing, "TXTPurpofLn", True)
                        FnTaskGroup(ds, "TXTSectorCode", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "TTFTXTSectorCode", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "MULRemarks", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        ''HIDING THE DAY AFTER INSERTION
                        FnTaskGroup(ds, "TTDSanctionDt_TEXT", "n", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "TTDOpeningDt_TEXT", "n", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "CHKAcctLevelAdd", "y", Nothing, Nothing, Nothing, Nothing, "", True)

                    ' Another rebuild. Compared with LODSenModify it leaves out the lien reference
                    ' controls and adds the sanction amount, a third date control
                    ' (TTDValueDt_TEXT) and six installment controls. All of these set only the
                    ' first flag.
                    Case "DLSenModify"
                        'DELETING TASK CREATED
                        ds.Tables.Remove("TBLOMTASK")
                        'CREATING TBLOMTASK
                        ds.Tables.Add(FnClearTask())
                        'FIRST COLUMNKEY
                        ''GROUP-CUSTOMER DETAILS
                        FnTaskGroup(ds, "BTNADDRESS", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        'PURPOSE OF LOAN
                        FnTaskGroup(ds, "TXTPurpofLn", "y", Nothing, Nothing, Nothing, Nothing, "TXTPurpofLn", True)
                        FnTaskGroup(ds, "TXTSectorCode", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "TTFTXTSectorCode", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "TTCSanctionAmt", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "MULRemarks", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "CHKAcctLevelAdd", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        ''HIDING THE DAY AFTER INSERTION
                        FnTaskGroup(ds, "TTDSanctionDt_TEXT", "n", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "TTDOpeningDt_TEXT", "n", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "TTDValueDt_TEXT", "n", Nothing, Nothing, Nothing, Nothing, "", True)
                        ''INSTALLMENT FIELDS IS VISIBLE ONLY FOR DL
                        FnTaskGroup(ds, "TTNMoratoriumMonth", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "TTNBalanceDays", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "TTDRepayStDt_TEXT", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "BTNRepaymentCalc", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "BTNRepaymentSch", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(ds, "LBLInstallmentAmount", "y", Nothing, Nothing, Nothing, Nothing, "", True)

                End Select
            Else
                ' Only reached when BlnSenModify is False. Here JLSenModify, LODSenModify and
                ' DLSenModify match nothing.
                Select Case TaskName
                    ' Cons and Indi register mostly the same controls but swap which group gets
                    ' "y" in the fourth position. In Cons the per-item controls get "y" there,
                    ' while the totals and the consolidated-information control get "n". Indi
                    ' mostly reverses this.
                    Case "Cons"
                        'DELETING TASK CREATED
                        ds.Tables.Remove("TBLOMTASK")
                        'CREATING TBLOMTASK
                        ds.Tables.Add(FnClearTask())
                        'TOTAL TEMP JEWEL VALUES - CONSOLIDATED
                        FnTaskGroup(ds, "TTNTotGrWt", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTNTotIgnoreWt", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLTotNetWt", "y", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLTotJLValue", "y", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLTotEligibleAmt", "y", "y", "y", "n", "n", Nothing, True)
                        'ADDITIONAL PREVIEW FIELDS INCASE OF CONSOLIDATED
                        FnTaskGroup(ds, "LTXTGN_JewelConsolitatedInformation", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTNGrWt", "y", "y", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTNIgnoreWt", "y", "y", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLNetWt", "y", "y", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLJLValue", "y", "y", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLEligibleAmt", "y", "y", "y", "y", "n", Nothing, True)
                    Case "Indi"

                        'DELETING TASK CREATED
                        ds.Tables.Remove("TBLOMTASK")
                        'CREATING TBLOMTASK
                        ds.Tables.Add(FnClearTask())
                        'INDIVIDUAL TEMP JEWEL VALUES
                        FnTaskGroup(ds, "TTNGrWt", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTNIgnoreWt", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLNetWt", "y", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLJLValue", "y", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLEligibleAmt", "y", "y", "y", "n", "n", Nothing, True)
                        ' ADDITIONAL PREVIEW FIELDS INCASE OF CONSOLIDATED
                        FnTaskGroup(ds, "LTXTGN_JewelConsolitatedInformation", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTNTotGrWt", "y", "y", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTNTotIgnoreWt", "y", "y", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLTotNetWt", "y", "y", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLTotJLValue", "y", "y", "y", "y", "n", Nothing, True)

                        FnTaskGroup(ds, "LBLTotEligibleAmt", "y", "y", "y", "n", "n", Nothing, True)
                    ' Same controls, in the same order and with the same flags as Cons, with one
                    ' difference. The four TTN weight controls (TTNTotGrWt, TTNTotIgnoreWt,
                    ' TTNGrWt, TTNIgnoreWt) pass "n" instead of "y" as the first flag.
                    Case "ConsHU"
                        'DELETING TASK CREATED
                        ds.Tables.Remove("TBLOMTASK")
                        'CREATING TBLOMTASK
                        ds.Tables.Add(FnClearTask())
                        'TOTAL TEMP JEWEL VALUES - CONSOLIDATED
                        FnTaskGroup(ds, "TTNTotGrWt", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTNTotIgnoreWt", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLTotNetWt", "y", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLTotJLValue", "y", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLTotEligibleAmt", "y", "y", "y", "n", "n", Nothing, True)
                        'ADDITIONAL PREVIEW FIELDS INCASE OF CONSOLIDATED
                        FnTaskGroup(ds, "LTXTGN_JewelConsolitatedInformation", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTNGrWt", "n", "y", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTNIgnoreWt", "n", "y", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLNetWt", "y", "y", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLJLValue", "y", "y", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLEligibleAmt", "y", "y", "y", "y", "n", Nothing, True)
                    ' Follows Indi, with the four TTN weight controls switched to "n" in the first
                    ' flag. LBLTotEligibleAmt also differs: it passes "y" in the fourth position,
                    ' where Indi passes "n".
                    Case "IndiHU"
                        'DELETING TASK CREATED
                        ds.Tables.Remove("TBLOMTASK")
                        'CREATING TBLOMTASK
                        ds.Tables.Add(FnClearTask())

                        'INDIVIDUAL TEMP JEWEL VALUES
                        FnTaskGroup(ds, "TTNGrWt", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTNIgnoreWt", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLNetWt", "y", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLJLValue", "y", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLEligibleAmt", "y", "y", "y", "n", "n", Nothing, True)
                        ' ADDITIONAL PREVIEW FIELDS INCASE OF CONSOLIDATED
                        FnTaskGroup(ds, "LTXTGN_JewelConsolitatedInformation", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTNTotGrWt", "n", "y", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTNTotIgnoreWt", "n", "y", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLTotNetWt", "y", "y", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLTotJLValue", "y", "y", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLTotEligibleAmt", "y", "y", "y", "y", "n", Nothing, True)
                    ' Registers only the five VLB totals, all with the same flags, plus the
                    ' consolidated-information control. No per-item controls are added.
                    Case "IndiView"
                        'DELETING TASK CREATED
                        ds.Tables.Remove("TBLOMTASK")
                        'CREATING TBLOMTASK
                        ds.Tables.Add(FnClearTask())
                        'INDIVIDUAL TEMP JEWEL VALUES
                        FnTaskGroup(ds, "VLBTotGrWt", "y", "y", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "VLBTotIgnoreWt", "y", "y", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "VLBTotNetWt", "y", "y", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "VLBTotJLValue", "y", "y", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "VLBTotEligibleAmt", "y", "y", "y", "y", "n", Nothing, True)
                        ' ADDITIONAL PREVIEW FIELDS INCASE OF CONSOLIDATED
                        FnTaskGroup(ds, "LTXTGN_JewelConsolitatedInformation", "y", "n", "n", "y", "n", Nothing, True)
                    ' The five VLB totals pass Nothing as the first flag instead of "y" or "n",
                    ' and FnTaskGroup decides what that means. Compared with IndiView, their
                    ' fourth flag goes from "y" to "n", and the consolidated-information control
                    ' goes from y,n,n,y to y,y,y,n.
                    Case "ConsView"
                        'DELETING TASK CREATED
                        ds.Tables.Remove("TBLOMTASK")
                        'CREATING TBLOMTASK
                        ds.Tables.Add(FnClearTask())
                        'TOTAL TEMP JEWEL VALUES - CONSOLIDATED
                        FnTaskGroup(ds, "VLBTotGrWt", Nothing, "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "VLBTotIgnoreWt", Nothing, "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "VLBTotNetWt", Nothing, "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "VLBTotJLValue", Nothing, "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "VLBTotEligibleAmt", Nothing, "y", "y", "n", "n", Nothing, True)
                        'ADDITIONAL PREVIEW FIELDS INCASE OF CONSOLIDATED
                        FnTaskGroup(ds, "LTXTGN_JewelConsolitatedInformation", "y", "y", "y", "n", "n", Nothing, True)

                    ' Unlike every case above, these do not remove and re-add TBLOMTASK before
                    ' their calls, so the table already in ds is kept. EFIView and DBMView share
                    ' one list.
                    Case "EFIView", "DBMView"
                        FnTaskGroup(ds, "VLBInstallmentAmount", "y", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "VLBFirstMonInst", "y", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "VLBRestMonthInst", "y", "n", "y", "y", "n", Nothing, True)

                    ' Differs from EFIView in the second flag. The installment amount gets "n",
                    ' and the first-month and rest-month controls get "y". All three pass "n" in
                    ' the fourth position, where EFIView passes n, y, y.
                    Case "EFIFRView"
                        FnTaskGroup(ds, "VLBInstallmentAmount", "y", "n", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "VLBFirstMonInst", "y", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "VLBRestMonthInst", "y", "y", "y", "n", "n", Nothing, True)

                End Select
            End If
            ' The same DataSet that came in, changed in place. Callers can use either the argument
            ' or the result.
            Return ds
        Catch
            ' Rethrows with the original stack. Nothing is rolled back, so a failure after the
            ' Remove leaves ds without TBLOMTASK or with only some of its calls applied.
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Returns the named field from row 0 of the first table whose name equals TableName. A
    ''' value that is a database null, empty or only spaces comes back as the string "Null", not
    ''' as Nothing: "  " gives "Null", while " 12" gives " 12" unchanged. When no table has that
    ''' name, the loop ends without a Return and the result is Nothing. A matching table with no
    ''' rows throws on Rows(0). Values that are not strings are converted to String on return.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim FieldValue As Object
        Try
            Dim DsCount As Integer = 0
            Dim Count As Integer = Ds.Tables.Count
            For i As Integer = DsCount To Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    FieldValue = Ds.Tables(i).Rows(0).Item(FieldName)
                    ' OrElse short-circuits, so Trim never receives a DBNull. Converting DBNull to
                    ' String for Trim would throw InvalidCastException.
                    If IsDBNull(FieldValue) OrElse Len(Trim(FieldValue)) = 0 Then
                        FieldValue = "Null"
                    End If
                    Return FieldValue
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Converts sixteen override columns in row 0 of the first table, in place: True becomes 1 and
    ''' anything else becomes 0. The same DataSet is returned. Only the first table and its first
    ''' row are touched. An empty table fails on Rows(0), and a missing column makes Item throw
    ''' ArgumentException. Columns are handled one at a time, so a failure part-way leaves the
    ''' earlier columns already converted. Example: IRTAllowOverride True and ICTAllowOverride False
    ''' are written as "1" and 0.
    ''' </summary>
    Private Function CallIntParam(ByVal DSINT As DataSet) As DataSet


        Try
            ' Each test is a late-bound comparison with True. Any value that does not equal True
            ' takes the Else branch and is written as 0.
            If DSINT.Tables(0).Rows(0).Item("IRTAllowOverride") = True Then
                ' Only this column is assigned the strings "1" and "0"; the other fifteen get the
                ' integers 1 and 0. When storing, the row converts the assigned value to the
                ' column's data type.
                DSINT.Tables(0).Rows(0).Item("IRTAllowOverride") = "1"
            Else
                DSINT.Tables(0).Rows(0).Item("IRTAllowOverride") = "0"
            End If
            If DSINT.Tables(0).Rows(0).Item("ICTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0).Item("ICTAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0).Item("ICTAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0).Item("ICmpFAllowOverride") = True Then
                DSINT.Tables(0).Rows(0).Item("ICmpFAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0).Item("ICmpFAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0).Item("ICmpFTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0).Item("ICmpFTAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0).Item("ICmpFTAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0).Item("ICFAllowOverride") = True Then
                DSINT.Tables(0).Rows(0).Item("ICFAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0).Item("ICFAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0).Item("ICFTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0).Item("ICFTAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0).Item("ICFTAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0).Item("PDCTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0).Item("PDCTAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0).Item("PDCTAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0).Item("IRFAllowOverride") = True Then
                DSINT.Tables(0).Rows(0).Item("IRFAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0).Item("IRFAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0).Item("IRFTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0).Item("IRFTAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0).Item("IRFTAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0).Item("IRepTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0).Item("IRepTAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0).Item("IRepTAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0).Item("ICapFAllowOverride") = True Then
                DSINT.Tables(0).Rows(0).Item("ICapFAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0).Item("ICapFAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0).Item("ICapFTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0).Item("ICapFTAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0).Item("ICapFTAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0).Item("IAFAllowOverride") = True Then
                DSINT.Tables(0).Rows(0).Item("IAFAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0).Item("IAFAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0).Item("IAFTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0).Item("IAFTAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0).Item("IAFTAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0).Item("IDFAllowOverride") = True Then
                DSINT.Tables(0).Rows(0).Item("IDFAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0).Item("IDFAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0).Item("IDFTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0).Item("IDFTAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0).Item("IDFTAllowOverride") = 0
            End If
            ' The same object as DSINT, now holding the rewritten values.
            Return DSINT
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Returns the later of the two dates as the caller's own string, without reformatting it. When
    ''' StrExpDt is empty, StrMatDt is returned without being parsed. Otherwise CDate parses both
    ''' strings using the current culture, so a StrMatDt that is empty or not a date throws
    ''' InvalidCastException. When the dates are equal, StrExpDt is returned.
    ''' </summary>
    Private Function FnDateCheck(ByVal StrExpDt As String, ByVal StrMatDt As String) As String
        Try
            If StrExpDt = "" Then
                Return StrMatDt
            ElseIf CDate(StrExpDt) < CDate(StrMatDt) Then
                Return StrMatDt
            Else
                Return StrExpDt
            End If
        Catch
            ' Parse failures from CDate reach the caller unchanged.
            Throw
        End Try
    End Function
End Class
