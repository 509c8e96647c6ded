Imports System.Globalization
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DALCommon
    ''' <summary>
    ''' Repayments of a loan, computed from the amount, the tenure, the yearly rate and the
    ''' frequency (M monthly, Q quarterly, H half-yearly, Y yearly). Repayment types: EFI an equal
    ''' installment over the whole tenure; EFIFR the same, with the interest of the broken days
    ''' added to the first; DBM equal principal parts, interest on the balance (the first
    ''' installment is the largest).
    ''' </summary>
    Public Class ClsDAL_RepayCalc
        Public Property ScrXmlSchema As String

        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        ''' <summary>Installments a year of a frequency.</summary>
        Private Shared Function FnPerYear(ByVal strFreq As String) As Integer
            Select Case UCase(Trim(Convert.ToString(strFreq)))
                Case "Q" : Return 4
                Case "H" : Return 2
                Case "Y" : Return 1
                Case Else : Return 12
            End Select
        End Function

        ''' <summary>The number of installments of a tenure.</summary>
        Private Shared Function FnCount(ByVal intYears As Integer, ByVal intMonths As Integer, ByVal strFreq As String) As Integer
            Return CInt(Math.Ceiling((intYears * 12 + intMonths) / (12.0 / FnPerYear(strFreq))))
        End Function

        ''' <summary>The equal installment that repays dblAmt in n installments at rate r an installment.</summary>
        Private Shared Function FnEMI(ByVal dblAmt As Double, ByVal r As Double, ByVal n As Integer) As Double
            If r = 0 Then Return dblAmt / n
            Return dblAmt * r / (1 - Math.Pow(1 + r, -n))
        End Function

        Private Shared Function FnText(ByVal d As Double) As String
            If Double.IsNaN(d) Then Return "NaN"
            If Double.IsInfinity(d) Then Return "INF"
            Return Math.Round(d, 2).ToString("0.00", Inv)
        End Function

        ''' <summary>The first and the later installments (TBLRPYDET: IstRpyMntAmt, RestRpyMntAmt); "NaN" or "INF" where the tenure holds no installment.</summary>
        Public Function FnCalcRepayments(ByVal strRepayType As String, ByVal dblAmt As Double, ByVal intYears As Integer, ByVal intMonths As Integer, ByVal intDays As Integer,
                                         ByVal dblROI As Double, ByVal strFreq As String) As String()
            Dim n As Integer = FnCount(intYears, intMonths, strFreq)
            Dim r As Double = dblROI / 100 / FnPerYear(strFreq)
            Dim first As Double, rest As Double
            If n <= 0 Then
                first = dblAmt / 0 : rest = first
            ElseIf strRepayType = "DBM" Then
                rest = dblAmt / n
                first = rest + dblAmt * r
            Else
                rest = FnEMI(dblAmt, r, n)
                first = rest
                If strRepayType = "EFIFR" Then first += dblAmt * dblROI / 100 * intDays / 365
            End If
            Dim ds As New DataSet("RPYDET")
            Dim dt As DataTable = ds.Tables.Add("TBLRPYDET")
            dt.Columns.Add("IstRpyMntAmt", GetType(String))
            dt.Columns.Add("RestRpyMntAmt", GetType(String))
            dt.Rows.Add(FnText(first), FnText(rest))
            Return New String() {"-1", New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' The schedule from the year and month of the first installment (a month past 12 falls in
        ''' the next year): slot 1 a row whose ShowResult_GrdXml holds the schedule in attribute
        ''' form, slot 2 the schedule (RPYLIST:
        ''' InstNo, DueDate, Installment, Principal, Interest, Balance). "0" with V001 where the
        ''' tenure holds no installment.
        ''' </summary>
        Public Function FnRepaymentList(ByVal strRepayType As String, ByVal dblAmt As Double, ByVal intYears As Integer, ByVal intMonths As Integer, ByVal intDays As Integer,
                                        ByVal dblROI As Double, ByVal strFreq As String, ByVal intYear As Integer, ByVal intMonth As Integer) As String()
            Dim n As Integer = FnCount(intYears, intMonths, strFreq)
            If n <= 0 Then Return FnMsgReply("0", "V001", "", "Tenure")
            Dim step1 As Integer = 12 \ FnPerYear(strFreq)
            Dim r As Double = dblROI / 100 / FnPerYear(strFreq)
            Dim emi As Double = FnEMI(dblAmt, r, n)
            Dim sched As New DataSet("NewDataSet")
            Dim dt As DataTable = sched.Tables.Add("RPYLIST")
            For Each c As String In {"InstNo", "DueDate", "Installment", "Principal", "Interest", "Balance"}
                dt.Columns.Add(c, GetType(String))
            Next
            Dim bal As Double = dblAmt
            Dim due As Date = DateSerial(intYear, intMonth, 1)
            For k As Integer = 1 To n
                Dim intr As Double = bal * r
                Dim prin As Double = If(strRepayType = "DBM", dblAmt / n, emi - intr)
                If k = n Then prin = bal
                If strRepayType = "EFIFR" AndAlso k = 1 Then intr += dblAmt * dblROI / 100 * intDays / 365
                bal -= prin
                dt.Rows.Add(k.ToString(Inv), due.ToString("dd/MM/yyyy", Inv), FnText(prin + intr), FnText(prin), FnText(intr), FnText(Math.Max(bal, 0)))
                due = due.AddMonths(step1)
            Next
            Dim res As New DataSet("NewDataSet")
            res.Tables.Add("Table").Columns.Add("ShowResult_GrdXml", GetType(String))
            res.Tables(0).Rows.Add(New StrManip().FnXMLInAttrFrmt(sched))
            Return New String() {"-1", New StrManip().FnDSToXML(res), New StrManip().FnXMLInEltFrmt(sched)}
        End Function

        ''' <summary>The months (rounded up) that an installment takes to repay an amount at a yearly rate; "0" with V001 when it never does.</summary>
        Public Function FnCalcRevTenure(ByVal strUnqID As String, ByVal dblAmt As Double, ByVal dblROI As Double, ByVal dblEMI As Double) As String()
            Dim r As Double = dblROI / 100 / 12
            Dim n As Double
            If dblEMI <= 0 OrElse dblEMI <= dblAmt * r Then Return FnMsgReply("0", "V001", "", "EMI")
            n = If(r = 0, dblAmt / dblEMI, -Math.Log(1 - dblAmt * r / dblEMI) / Math.Log(1 + r))
            Return New String() {"-1", Math.Ceiling(n).ToString(Inv)}
        End Function
    End Class
End Namespace
