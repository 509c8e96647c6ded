Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>The rules of the defaulters list: the customer must exist, and each default kept in the grid needs its account and date.</summary>
    Public Class BL_DefaultersLst
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' "1" when the customer of the screen XML is on the list, "-1" when he exists but is not on
        ''' it yet; "0" with V017 when CusID is blank, with V023 when there is no such customer.
        ''' </summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim strLang As String = "", row As DataRow = FnScreenRow(strXML, "LON_tDefaultersList", strLang)
            Dim cusID As String = FnVal(row, "CusID")
            If cusID = "" Then Return FnMsgReply("0", "V017", strLang, FnCaption("LON_tDefaultersList", "CusID"))
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM CUS_tCusMst WHERE CusID = @c", "@c", cusID) Is Nothing Then Return FnMsgReply("0", "V023", strLang, FnCaption("LON_tDefaultersList", "CusID"))
            Return New String() {If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tDefaultersList WHERE CusID = @c", "@c", cusID) Is Nothing, "-1", "1"), ""}
        End Function

        ''' <summary>"-1" when the grid keeps at least one default and each default kept has its AcctID and DefaultDt; else "0" with V017.</summary>
        Public Function FnChkDefaulterlst(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim strLang As String = "", ctl As DataRow = FnScreenRow(strXML, "TBLCONTROL", strLang)
            Dim kept As Integer = 0
            For Each dt As DataTable In New StrManip().FnXMLToDS(FnVal(ctl, "GDefaulterLst_GrdXml")).Tables
                For Each g As DataRow In dt.Rows
                    If FnVal(g, "GrdRecStatus") = "D" Then Continue For
                    For Each col As String In {"AcctID", "DefaultDt"}
                        If FnVal(g, col) = "" Then Return FnMsgReply("0", "V017", strLang, FnCaption("ITEMDET", col))
                    Next
                    kept += 1
                Next
            Next
            Return If(kept = 0, FnMsgReply("0", "V017", strLang, FnCaption("ITEMDET", "AcctID")), New String() {"-1", ""})
        End Function

        Private Function FnCaption(ByVal strTable As String, ByVal strCol As String) As String
            Return clsXMLMessage.FnReadCaption(ScrXmlCaption, strTable, strCol)
        End Function
    End Class
End Namespace
