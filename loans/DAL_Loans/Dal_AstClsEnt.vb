Namespace DAL_Loans
    ''' <summary>The asset classes (LON_tAssetClass): a description and, when SecAmtChk is "Y", the bounds of the security percentage.</summary>
    Public Class Dal_AstClsEnt
        Inherits MstDal

        Public Sub New()
            MyBase.New(New MstTable("LON_tAssetClass", "AssetCode", "AssetDesc", "SecAmtChk", "SecPercentLBound", "SecPercentUBound"), "LON_tAssetClass")
        End Sub

        ''' <summary>Inserts the asset class of strXML with the approval flags given (see MstDal.FnIns).</summary>
        Public Function FnInsertAstMst(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strApp As String,
                                       ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strOprtn As String, ByVal strLang As String, ByVal AllowOverride As String) As String()
            Return FnIns(strUnqID, strXML, strApp, strSendToEdit, strUsrID, strDtTime, intHist, strLang)
        End Function

        ''' <summary>Writes a change to the asset class by its SendToEdit (see MstDal.FnUpd).</summary>
        Public Function FnUpdAstMSt(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As String,
                                    ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strOprtn As String, ByVal strLang As String) As String()
            Return FnUpd(strUnqID, strMnuID, strXML, strSendToEdit, strUsrID, strDtTime, intHist, strLang)
        End Function

        ''' <summary>Deletes the asset class (see MstDal.FnDel).</summary>
        Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strAssetCode As String, ByVal strDel As String, ByVal blnDelete As Boolean) As String()
            Return FnDel(strUnqID, strAssetCode)
        End Function
    End Class
End Namespace
