Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Loans
    ''' <summary>The insurance policy of a loan account (LON_tInsurance), shown in the screen table SAM_tERT.</summary>
    Public Class DAL_LON_Insurance
        Inherits DAL_AcctDetail

        ''' <summary>
        ''' The stored table LON_tInsurance and the screen table SAM_tERT are handed to
        ''' DAL_AcctDetail, which this class builds on for its other members.
        ''' </summary>
        Public Sub New()
            MyBase.New("LON_tInsurance", "SAM_tERT")
        End Sub

        ''' <summary>The account's stored policy under the names the modify screen reads: "-1" with the row, "0" when it has none.</summary>
        Public Overrides Function FnLngetSecValdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            ' Each stored column is renamed to the name the modify screen reads (Polino becomes
            ' Policyno, Loanroi becomes ROI), and only the row of the given branch, product and
            ' account is asked for, with all three passed as parameters rather than joined into
            ' the query text.
            Dim r() As String = FnFoundReply(DataAccess.FnGetDataSet(strUnqID, Tbl, "SELECT cusid, Acctname AS Accountholdername, Accstatus AS Acctstat, Sancdate AS Loansanctiondate, " &
                "Disbstat AS Loandisstat, Lontenure AS Loantenure, Expdate AS LoExpdate, Insuexecby AS Insurexecby, Comminu AS Communidetails, Loanroi AS ROI, Loanemi AS EMI, " &
                "Policynatur AS Policynature, Policover AS Policycovetype, Insurtype AS Insutype, Polino AS Policyno, policer AS Policycertino, Polibene AS Policybene, " &
                "Policostdt AS Policystdate, Policoendt AS Policyenddate, Poliprstdt AS Policyprstdate, Poliprendt AS Policyprenddate, Lstprpaidt AS Lstpredate, " &
                "Lstnxtdudt AS Nxtpredate, Preamt AS Premiumamt, Gsttax AS GSTTaxes, Toprem AS Totalpre, Prpayfr AS Prepayment, Polinomi, Popapar AS Policpaypar, " &
                "Addicovdet AS Addicovedeta, Addrdetail AS Addressdetails, Processedby, ID, contdet AS Contactdetl FROM " & Tbl & " WHERE BrID = @b AND PrdID = @p AND AcctID = @a",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID))
            ' Any reply from FnFoundReply other than "-1" becomes "0" with an empty string, so the
            ' screen sees just two outcomes and any text the other reply carried is dropped.
            Return If(r(0) = "-1", r, New String() {"0", ""})
        End Function
    End Class
End Namespace
