Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Loans
    ''' <summary>The inspection heads (LON_tInsHead): a low-level head sits under a top-level one (TopLvl), whose category a read adds as DHighLevel.</summary>
    Public Class DAL_InsMst
        Inherits MstDal

        Public Sub New()
            MyBase.New(New MstTable("LON_tInsHead", "InsCode", "InsCatg", "TopLvl", "LowLevel") With {
                .ExtraCols = ", (SELECT h.InsCatg FROM LON_tInsHead h WHERE h.InsCode = t.TopLvl) AS DHighLevel"}, "LON_tInsHead")
        End Sub

        ''' <summary>The top of the hierarchy, offered as a new head's top level: the first approved head without one ("" when none).</summary>
        Public Function FuncFetchHlvl(ByVal strUnqID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT InsCode FROM LON_tInsHead WHERE Approved = 'Y' AND COALESCE(TopLvl, '') = '' ORDER BY InsCode LIMIT 1"), "")
        End Function

        ''' <summary>Inserts the inspection head of strXML with the approval flags given (see MstDal.FnIns).</summary>
        Public Function FnInsertInspecMst(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strApp As String,
                                          ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal AllowOverride As Boolean, ByVal strOprtn As String, ByVal strLang As String) As String()
            Return FnIns(strUnqID, strXML, strApp, strSendToEdit, strUsrID, strDtTime, intHist, strLang)
        End Function

        ''' <summary>Writes a change to the inspection head by its SendToEdit (see MstDal.FnUpd).</summary>
        Public Function FnUpdInspecMst(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As Boolean,
                                       ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strOprtn As String, ByVal strLang As String) As String()
            Return FnUpd(strUnqID, strMnuID, strXML, strSendToEdit, strUsrID, strDtTime, intHist, strLang)
        End Function
    End Class
End Namespace
