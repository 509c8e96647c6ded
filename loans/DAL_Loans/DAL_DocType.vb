Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Loans
    ''' <summary>The document types (LON_tDocumentType): a low-level type sits under a higher-level one (HighLevel), whose name a read adds as DHighLevel.</summary>
    Public Class DAL_DocType
        Inherits MstDal

        Public Sub New()
            MyBase.New(New MstTable("LON_tDocumentType", "DocCode", "DocName", "HighLevel", "LowLevel") With {
                .ExtraCols = ", (SELECT h.DocName FROM LON_tDocumentType h WHERE h.DocCode = t.HighLevel) AS DHighLevel"}, "LON_tDocumentType")
        End Sub

        ''' <summary>The top of the hierarchy, offered as a new type's high level: the first approved type without one ("" when none).</summary>
        Public Function FuncFetchHlvl(ByVal strUnqID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT DocCode FROM LON_tDocumentType WHERE Approved = 'Y' AND COALESCE(HighLevel, '') = '' ORDER BY DocCode LIMIT 1"), "")
        End Function

        ''' <summary>Inserts the document type of strXML with the approval flags given (see MstDal.FnIns).</summary>
        Public Function FnInsertDocType(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strApp As String,
                                        ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal AllowOverride As String, ByVal strOprtn As String, ByVal strLang As String) As String()
            Return FnIns(strUnqID, strXML, strApp, strSendToEdit, strUsrID, strDtTime, intHist, strLang)
        End Function

        ''' <summary>Writes a change to the document type by its SendToEdit (see MstDal.FnUpd).</summary>
        Public Function FnUpdDocType(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As String,
                                     ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strOprtn As String, ByVal strLang As String) As String()
            Return FnUpd(strUnqID, strMnuID, strXML, strSendToEdit, strUsrID, strDtTime, intHist, strLang)
        End Function
    End Class
End Namespace
