Imports TTDataAccess.FRW.TTDataAccess

Namespace BL_Loans
    ''' <summary>The rules of a product change: the account must exist.</summary>
    Public Class BL_LON_Prdchange
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"1" when the account of the screen XML has a product change request waiting for approval, "-1" when it has none; "0" with V017 when a key field is blank, V023 when there is no such account.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim r() As String = BL_ChgAccStatus.FnAcctValdtn(strUnqID, strXML, "Lon_tprdchange", ScrXmlCaption)
            If r(0) <> "1" Then Return New String() {"0", r(1)}
            Dim row As DataRow = FnScreenRow(strXML, "Lon_tprdchange", "")
            Return New String() {If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tPrdChange WHERE BrID = @b AND PrdID = @p AND AcctID = @a AND Status = 'P'",
                "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID")) Is Nothing, "-1", "1"), ""}
        End Function
    End Class
End Namespace
