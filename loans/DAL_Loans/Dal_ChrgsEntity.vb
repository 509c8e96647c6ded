Namespace DAL_Loans
    ''' <summary>The charges (LON_tCharge): a charge's name under its id.</summary>
    Public Class Dal_ChrgsEntity
        Inherits MstDal

        Public Sub New()
            MyBase.New(New MstTable("LON_tCharge", "ChargeId", "ChargeName"), "LON_tCharge")
        End Sub

        ''' <summary>Inserts the charge of strXML with the approval flags given (see MstDal.FnIns).</summary>
        Public Function FnInsertCharge(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strApp As String,
                                       ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strOprtn As String, ByVal strLang As String, ByVal AllowOverride As String) As String()
            Return FnIns(strUnqID, strXML, strApp, strSendToEdit, strUsrID, strDtTime, intHist, strLang)
        End Function

        ''' <summary>Writes a change to the charge by its SendToEdit (see MstDal.FnUpd).</summary>
        Public Function FnUpdCharge(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As String,
                                    ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strOprtn As String, ByVal strLang As String) As String()
            Return FnUpd(strUnqID, strMnuID, strXML, strSendToEdit, strUsrID, strDtTime, intHist, strLang)
        End Function
    End Class
End Namespace
