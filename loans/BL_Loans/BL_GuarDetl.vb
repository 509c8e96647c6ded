Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>The rules of an account's guarantors: the account must be given and exist, and the grid must name a guarantor.</summary>
    Public Class BL_GuarDetl
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' "0" with V017 when the account's key is incomplete or V023 when the account does not
        ''' exist; else "1" when the account has guarantors, "-1" when it has none.
        ''' </summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String, ByVal strProc As String) As String()
            Dim reply() As String = FnChkAcct(strUnqID, strXML, ScrXmlCaption, strTable:="Lon_tguaracctlink")
            If reply(0) <> "-1" Then Return reply
            Dim ds As DataSet = Nothing
            FnRead(strXML, ds)
            Return New String() {If(FnHas(strUnqID, "LON_tGuarAcctLink", FnFirstRow(ds.Tables("Lon_tguaracctlink"))), "1", "-1"), ""}
        End Function

        ''' <summary>"-1" when the guarantor grid has a row with a guarantor id, else "0" with message V017.</summary>
        Public Function FnRecordValidation(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim ds As DataSet = Nothing, strLang As String = FnRead(strXML, ds)
            Dim grid As DataSet = New StrManip().FnXMLToDS(FnVal(FnFirstRow(ds.Tables("TBLCONTROL")), "GrdGuarDetl_GrdXml"))
            If grid.Tables.Count = 0 OrElse Not grid.Tables(0).Rows.Cast(Of DataRow)().Any(Function(r) FnVal(r, "GuarID") <> "") Then
                Return FnMsgReply("0", "V017", strLang, clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tGuarDetl", "GuarID"))
            End If
            Return New String() {"-1", ""}
        End Function

        ''' <summary>The data of a screen XML; returns its language.</summary>
        Private Function FnRead(ByVal strXML As String, ByRef ds As DataSet) As String
            Dim dsEnv As DataSet = Nothing, strErr As String = ""
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, strErr)
            Return FnVal(dsEnv.Tables(0).Rows(0), "evUsrBrwLang")
        End Function
    End Class
End Namespace
