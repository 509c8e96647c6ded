Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>The rules of an advocate: the branch is required, and a create or change needs the advocate's name.</summary>
    Public Class BL_AdvDetl
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"-1" when the screen XML passes, else "0" with message V017 in an ERRMSG block.</summary>
        Public Function FnRecValdtn(ByVal strXML As String, ByVal strUnqID As String) As String()
            Dim row As DataRow = Nothing, strLang As String = ""
            Dim strOprtn As String = FnRead(strXML, row, strLang)
            If FnVal(row, "BrID") = "" Then Return FnMsgReply("0", "V017", strLang, FnCaption("BrID"))
            If {"NC", "GC", "MC"}.Contains(strOprtn) AndAlso FnVal(row, "AdvLName") = "" Then Return FnMsgReply("0", "V017", strLang, FnCaption("AdvLName"))
            Return New String() {"-1", ""}
        End Function

        ''' <summary>"-1" when the advocate of the screen XML exists, else "0" with message V023.</summary>
        Public Function FnChkExists(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim row As DataRow = Nothing, strLang As String = ""
            FnRead(strXML, row, strLang)
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM SAM_tAdvDetl WHERE AdvId = @a", "@a", FnVal(row, "AdvId")) Is Nothing Then Return FnMsgReply("0", "V023", strLang, FnCaption("AdvId"))
            Return New String() {"-1", ""}
        End Function

        ''' <summary>The advocate row and the language of a screen XML; returns its operation tag.</summary>
        Private Function FnRead(ByVal strXML As String, ByRef row As DataRow, ByRef strLang As String) As String
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing, strErr As String = ""
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, strErr)
            Dim dt As DataTable = ds.Tables("SAM_tAdvDetl")
            row = If(dt Is Nothing OrElse dt.Rows.Count = 0, Nothing, dt.Rows(0))
            strLang = FnVal(dsEnv.Tables(0).Rows(0), "evUsrBrwLang")
            Return FnVal(dsEnv.Tables(0).Rows(0), "evOprtnTag")
        End Function

        Private Function FnCaption(ByVal strCol As String) As String
            Return clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tAdvDetl", strCol)
        End Function
    End Class
End Namespace
