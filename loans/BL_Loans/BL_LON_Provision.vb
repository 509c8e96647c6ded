Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.BRValidation

Namespace BL_Loans
    ''' <summary>The rules of a post-sanction inspection: the account must be given and exist (LON_tInstEnt).</summary>
    Public Class BL_LON_Provision
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>The state of the account's inspection by operation (see AcctRules.FnOpState).</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnOpState(strUnqID, strXML, ScrXmlCaption, "LON_tProvision", "LON_tInstEnt")
        End Function

        ''' <summary>
        ''' "-1" with the valuer (valuername) and legal officer (legalofficer) of the account's latest
        ''' inspection, blank for its first, when the account is given and exists; else "0" with
        ''' message V017 or V023.
        ''' </summary>
        Public Function FnRecValdtn1(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim reply() As String = FnChkAcct(strUnqID, strXML, ScrXmlCaption)
            If reply(0) <> "-1" Then Return reply
            Dim env As DataRow = Nothing, row As DataRow = Nothing
            FnParse(strXML, env, row)
            Const Latest As String = " FROM LON_tProvision_H WHERE BrID = @b AND PrdID = @p AND AcctID = @a ORDER BY rowid DESC LIMIT 1), '')"
            Return New String() {"-1", New StrManip().FnDSToXML(DataAccess.FnGetDataSet(strUnqID, "LON_tProvision", "SELECT COALESCE((SELECT TXTNameProp" & Latest &
                " AS valuername, COALESCE((SELECT TXTNameLegal" & Latest & " AS legalofficer", "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID")))}
        End Function

        ''' <summary>The business rules (LON_tBRRule) of the screen's tables for its operation: "-1", or "0" with the broken rules' messages.</summary>
        Public Function FnRecValdtn2(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim env As DataRow = Nothing, row As DataRow = Nothing
            FnParse(strXML, env, row)
            Return New ClsBRValidation().FnBrValidation(FnVal(env, "evMnuId"), New StrManip().FnDSToXML(row.Table.DataSet), FnVal(env, "evOprtnTag"), strUnqID, FnVal(env, "evUsrBrwLang"))
        End Function
    End Class
End Namespace
