Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Loans
    ''' <summary>The special rates (SAM_tSplRateMst): a rate may sit under a higher-level one (HighLevel), whose name a read adds as DHighLevel.</summary>
    Public Class DAL_SplRateEnt
        Inherits MstDal

        Public Sub New()
            MyBase.New(New MstTable("SAM_tSplRateMst", "SplRateID", "SplRateName", "HighLevel") With {
                .ExtraCols = ", (SELECT h.SplRateName FROM SAM_tSplRateMst h WHERE h.SplRateID = t.HighLevel) AS DHighLevel"}, "SAM_tSplRateMst")
        End Sub

        ''' <summary>The top of the hierarchy, offered as a new rate's high level: the first approved rate without one ("" when none).</summary>
        Public Function FuncFetchHlvl(ByVal strUnqID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT SplRateID FROM SAM_tSplRateMst WHERE Approved = 'Y' AND COALESCE(HighLevel, '') = '' ORDER BY SplRateID LIMIT 1"), "")
        End Function

        ''' <summary>Inserts the special rate of strXML with the approval flags given (see MstDal.FnIns).</summary>
        Public Function FnInsRateMst(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strApp As String,
                                     ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal AllowOverride As String, ByVal strOprtn As String, ByVal strLang As String) As String()
            Return FnIns(strUnqID, strXML, strApp, strSendToEdit, strUsrID, strDtTime, intHist, strLang)
        End Function

        ''' <summary>Writes a change to the special rate by its SendToEdit (see MstDal.FnUpd).</summary>
        Public Function FnUpdRateMSt(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As String,
                                     ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strOprtn As String, ByVal strLang As String) As String()
            Return FnUpd(strUnqID, strMnuID, strXML, strSendToEdit, strUsrID, strDtTime, intHist, strLang)
        End Function
    End Class
End Namespace
