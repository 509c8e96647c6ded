Namespace DAL_Loans
    ''' <summary>The SARFAESI screen's view of a loan account's suit and SARFAESI entry (LON_tSuitDetl, see DAL_LoanSuit).</summary>
    Public Class DAL_LoanSarfaesi
        Inherits DAL_LoanSuit

        ''' <summary>Writes the approved entry, as FnUpdLONAct.</summary>
        Public Function FnSarfaesiApp(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As Object,
                                      ByVal strApprLimit As String, ByVal intMode As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            Return FnUpdLONAct(strMnuID, strUnqID, strXML, strDtTime, strUsrID, AllowOverride, strApprLimit, intMode, strMode, strLang)
        End Function
    End Class
End Namespace
