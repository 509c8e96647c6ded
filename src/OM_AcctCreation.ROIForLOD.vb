' Works out an expected rate of interest for a loan and stores the resulting net ROI on the
' caller's dataset, and packs repayment-schedule inputs into XML. FnROIForLOD reads the product id
' into the class-level strPrdID. It asks objDAL for a deviation and adds a deposit rate, taken
' from grid XML or from the control table. If that sum is non-negative, it asks objDAL for a net
' ROI and writes it to TBLCONTROL.ROI, otherwise "0.00". FnFormRpyDataset builds a one-row RPYSCH
' dataset from its arguments and returns it as XML through objTDll.
Imports System.Data.SqlClient

Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports

Partial Public Class OM_AcctCreation

    ''' <summary>
    ''' Changes ds in place and returns that same object. Tables LON_tInstEnt and TBLCONTROL must
    ''' each have a first row, and LON_tAcctCharges must have one when AcctCharge is copied.
    ''' </summary>
    Public Function FnROIForLOD(ByVal StrUnqId As String, ByVal strOPRTN As String, ByVal ds As DataSet) As DataSet
        Dim LODIntDev, DepInterestRate, CurrInterestRate, ExpROI As Double
        Dim IntRtDs As DataSet
        Dim valsCal(2) As String
        Dim valsROI(2) As String
        Dim i As Integer
        Dim dsLODTmp, dsROITmp As DataSet
        Dim strAcctCharge As String

        Try
            strPrdID = ds.Tables("LON_tInstEnt").Rows(0)("PrdID")
            If strOPRTN = "V" Or strOPRTN = "H" Or strOPRTN = "U" Then
                strAcctCharge = ds.Tables("TBLCONTROL").Rows(0)("AcctCharge")
                If strAcctCharge <> "" Then
                    ds.Tables("LON_tAcctCharges").Rows(0)("ChargeId") = strAcctCharge
                End If
            End If
            ' The DAL result is an array whose first slot is a status and whose second slot
            ' carries the XML payload.
            valsCal = objDAL.FnGetLODIntDev(StrUnqId, strPrdID)
            If CDbl(valsCal(0)) = -1 Then 'Calculation succeeded
                dsLODTmp = objTDll.FnXMLToDS(valsCal(1), "")
                If dsLODTmp.Tables.Count > 0 Then
                    ' Only the first row of the deviation result is read.
                    LODIntDev = CDbl(dsLODTmp.Tables(0).Rows(0)("LODIntDev"))
                    If ds.Tables("TBLCONTROL").Rows(0)("LODGrid_GrdXml") <> "" Then
                        IntRtDs = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("LODGrid_GrdXml"), "")

                        If IntRtDs.Tables.Count > 0 Then
                            ' A grid table with zero rows matches neither branch, so
                            ' DepInterestRate keeps its default of 0.
                            If IntRtDs.Tables(0).Rows.Count = 1 Then
                                DepInterestRate = IntRtDs.Tables(0).Rows(0)("DepInterestRate")
                            ElseIf IntRtDs.Tables(0).Rows.Count > 1 Then
                                'Take the highest deposit interest rate of all rows
                                For i = 0 To IntRtDs.Tables(0).Rows.Count - 1
                                    CurrInterestRate = IntRtDs.Tables(0).Rows(i)("DepInterestRate")
                                    If CurrInterestRate > DepInterestRate Then
                                        DepInterestRate = CurrInterestRate
                                    End If
                                Next
                            End If
                        Else
                            ' Grid XML that yields no tables falls back to the control-table rate,
                            ' the same as an empty grid.
                            DepInterestRate = ds.Tables("TBLCONTROL").Rows(0)("DepInterestRate")
                        End If
                    Else
                        DepInterestRate = ds.Tables("TBLCONTROL").Rows(0)("DepInterestRate")
                    End If
                    ' For example, a deviation of 1.5 and a deposit rate of 7.25 give an ExpROI of
                    ' 8.75, which is then sent to FnGetNETROI.
                    ExpROI = LODIntDev + DepInterestRate
                    ' A negative sum skips the net-ROI lookup and records "0.00".
                    If ExpROI >= 0.0 Then
                        valsROI = objDAL.FnGetNETROI(StrUnqId, strPrdID, ds.Tables("LON_tInstEnt").Rows(0)("SanctionDt"), ExpROI, ds.Tables("LON_tInstEnt").Rows(0)("IntVariance"), ds.Tables("LON_tInstEnt").Rows(0)("IntVarRate"), ds.Tables("LON_tInstEnt").Rows(0)("SplRateID") _
                                 )
                        If CDbl(valsROI(0)) = -1 Then 'fn call n xml ready
                            dsROITmp = objTDll.FnXMLToDS(valsROI(1), "")
                            If dsROITmp.Tables.Count > 0 Then
                                ' ROI holds the formatted XML string from the lookup, not a
                                ' number, while every failure path writes the literal "0.00".
                                ds.Tables("TBLCONTROL").Rows(0)("ROI") = objTDll.FnXMLInAttrFrmt(dsROITmp)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                            End If
                        Else
                            ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                        End If
                    Else
                        ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                    End If
                Else
                    ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                End If
            Else
                ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
            End If
            Return ds

        Catch
            ' Rethrows the exception unchanged, so the caller sees the original stack.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Whole-number durations are widened into Double columns. StartDate and Freq pass through as
    ''' strings without validation.
    ''' </summary>
    Public Function FnFormRpyDataset(ByVal LoanAmt As Double, ByVal DurYr As Integer, ByVal DurMonth As Integer, ByVal DurDay As Integer, ByVal IntRate As Double, ByVal Freq As String, ByVal StartDate As String) As String
        Dim ColsRPYSCH As DataColumnCollection
        Dim drNewRowRPYSCH As DataRow
        Dim dsRPYSCH As New DataSet

        Try
            dsRPYSCH.DataSetName = "RPYSCH"
            dsRPYSCH.Tables.Add("TBLRPYSCH")
            'Form the Control Table : Columns
            drNewRowRPYSCH = dsRPYSCH.Tables("TBLRPYSCH").NewRow()
            ' The row is added before the columns exist, and each column added later gives it a
            ' DBNull cell until the assignments below fill them.
            dsRPYSCH.Tables("TBLRPYSCH").Rows.Add(drNewRowRPYSCH)
            ColsRPYSCH = dsRPYSCH.Tables("TBLRPYSCH").Columns
            With ColsRPYSCH
                .Add("LoanAmount", System.Type.GetType("System.Double"))
                .Add("DurYr", System.Type.GetType("System.Double"))
                .Add("DurMonth", System.Type.GetType("System.Double"))
                .Add("DurDay", System.Type.GetType("System.Double"))
                .Add("IntRate", System.Type.GetType("System.Double"))
                .Add("Freq", System.Type.GetType("System.String"))
                .Add("StartDate", System.Type.GetType("System.String"))
            End With

            'Form the Control Table: Row
            With dsRPYSCH.Tables("TBLRPYSCH").Rows(0)
                .Item("LoanAmount") = LoanAmt
                .Item("DurYr") = DurYr
                .Item("DurMonth") = DurMonth
                .Item("DurDay") = DurDay
                .Item("IntRate") = IntRate
                .Item("Freq") = Freq
                .Item("StartDate") = StartDate
            End With
            'Return Output
            Return objTDll.FnDSToXML(dsRPYSCH)
        Catch
            Throw
        Finally
            ' Only the local reference is cleared here, after the XML string has already been
            ' produced.
            dsRPYSCH = Nothing
        End Try
    End Function

End Class
