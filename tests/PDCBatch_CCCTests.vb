Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>The CCC batch screen runs the jobs of the batch screen (PDCBatchJobs) over a range of branches.</summary>
Public Class PDCBatch_CCCTests
    Inherits PDCBatchJobs

    ''' <summary>
    ''' Each call builds a new OM_PDCBatch_CCC, so nothing carries between calls except what is in
    ''' the database.
    ''' </summary>
    Protected Overrides Function Screen() As Object
        Return New OM_PDCBatch_CCC With {.ScrXmlSchema = "SAM_tPDCBatch_CCC.xml", .ScrXmlCaption = "SAM_tPDC_Caption.xml"}
    End Function

    ''' <summary>
    ''' Extra control fields for the inherited jobs' requests, setting this screen's branch range to
    ''' 001 through 003.
    ''' </summary>
    Protected Overrides ReadOnly Property ExtraCtl As String() = {"FrmBrID=001", "ToBrID=003"}

    <Fact>
    Public Sub ModifyTakesChequesOfTheBranchRange()
        ' Branch 003 is inside the range and branch 004 is just outside it. Both cheques are open,
        ' approved and dated inside the January 2027 window.
        Sql("INSERT INTO SAM_tPDC (BrID, PrdID, AcctID, ChequeNo, ChequeDt, ChequeAmt, Status, Approved) VALUES ('003', 'HL', '5', '1', '10/01/2027', '700', 'O', 'Y'), " &
            "('004', 'HL', '6', '2', '10/01/2027', '900', 'O', 'Y')")
        Dim xml = Req("evLogTime=10:00;evOprtnTag=M", {"TBLCONTROL", "BrID=001", "FrmBrID=001", "ToBrID=003", "FromChqDt=01/01/2027", "ToChqDt=31/01/2027",
            "ProcessDt=15/12/2026", "Type=", "DataGrid1="}, {"BRS_tBillsReceivDet", "BRSPrdId=CL", "BRSAcctId=900", "TotalChequeAmount=", "ToChequeNo="}, {"TBLCONTROLDEF", "HDU_PK_ID="})
        Dim m = Screen().FnFetchFrmDB(xml)
        ' Only the branch 003 cheque is counted, so the total is 700 rather than 1600, and
        ' ToChequeNo carries the count, 1.
        Assert.Equal("700", Field(m(1), "TotalChequeAmount"))
        Assert.Equal("1", Field(m(1), "ToChequeNo"))
    End Sub
End Class
