Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL_Loans
    ''' <summary>
    ''' The revision of a loan account's EMI, rate of interest and tenure (SAM_tERT, one row per
    ''' account): the revised figures beside the existing ones (ExEMI, ExROI, ExTenr).
    ''' </summary>
    Public Class DAL_LON_ERT
        Inherits DAL_AcctEntry

        Public Sub New()
            MyBase.New("SAM_tERT")
        End Sub

        ''' <summary>The account's present figures (LON_tInstEnt): sanctioned and loan amount, EMI, rate and tenure; "1" when it does not exist.</summary>
        Public Function FnLngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnAcctRow(strUnqID, "LON_tInstEnt", "SanctionAmt AS SancAmt, LnAmt, EMI, ROI, Tenure", strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>
        ''' A change to the account's revision. Stamped by the OM with LSTMODBY (a menu that writes at
        ''' once), the figures are written; else the revision is marked SendToEdit strNxtStg while the
        ''' change waits for approval. "0" with message V023 when the account has no revision.
        ''' </summary>
        Public Function FnUpdPDC(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As Object,
                                 ByVal strNxtStg As String, ByVal intChngCrd As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            Dim row As DataRow = New StrManip().FnXMLToDS(strXML).Tables(0).Rows(0)
            If Not FnMark(strUnqID, row, strNxtStg) Then Return FnMsgReply("0", "V023", strLang, "Record")
            If row.Table.Columns.Contains("LSTMODBY") Then FnWrite(strUnqID, row, strUsrID, strDtTime)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Writes the approved revision and applies its EMI, rate and tenure (Tenr) to the loan account (LON_tInstEnt).</summary>
        Public Overrides Function FnUpdLONAct(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As Object,
                                              ByVal strNxtStg As String, ByVal intLevel As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            Dim row As DataRow = New StrManip().FnXMLToDS(strXML).Tables(0).Rows(0)
            DataAccess.FnExecute(strUnqID, "UPDATE LON_tInstEnt SET EMI = @e, ROI = @r, Tenure = @t WHERE BrID = @b AND PrdID = @p AND AcctID = @a",
                "@e", FnVal(row, "EMI"), "@r", FnVal(row, "ROI"), "@t", FnVal(row, "Tenr"), "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID"))
            Return MyBase.FnUpdLONAct(strMnuID, strUnqID, strXML, strDtTime, strUsrID, AllowOverride, strNxtStg, intLevel, strMode, strLang)
        End Function
    End Class
End Namespace
