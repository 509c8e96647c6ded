Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>The rules of an account's collaterals: the account must be given and exist, and a security code given must exist.</summary>
    Public Class BL_CollDetl
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' "0" with V017 when the account's key is incomplete, V023 when the account or the security
        ''' (SecCode of LON_tCollatDetl) does not exist; else "-1", with the security's name and its
        ''' type and margin (a second table) where a security code is given.
        ''' </summary>
        Public Function FnRecValdtn(ByVal strXML As String) As String()
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing, strErr As String = ""
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, strErr)
            Dim strLang As String = FnVal(dsEnv.Tables(0).Rows(0), "evUsrBrwLang"), strUnqID As String = FnUnqID(dsEnv)
            Dim reply() As String = FnChkAcct(strUnqID, strXML, ScrXmlCaption, strTable:="LON_tCollatAcctLink")
            If reply(0) <> "-1" Then Return reply
            Dim strSec As String = FnVal(FnFirstRow(ds.Tables("LON_tCollatDetl")), "SecCode")
            If strSec = "" Then Return New String() {"-1", ""}
            Dim sec As DataSet = DataAccess.FnGetDataSet(strUnqID, "Security", "SELECT SecCode, SecName FROM LON_tSecMaster WHERE SecCode = @s", "@s", strSec)
            If sec.Tables(0).Rows.Count = 0 Then Return FnMsgReply("0", "V023", strLang, FnCaption("LON_tCollatDetl", "SecCode"))
            sec.Tables.Add(DataAccess.FnGetDataSet(strUnqID, "TypeMargin", "SELECT SecType AS secType, Margin FROM LON_tSecMaster WHERE SecCode = @s", "@s", strSec).Tables(0).Copy())
            Return New String() {"-1", New StrManip().FnDSToXML(sec)}
        End Function

        Private Function FnCaption(ByVal strTable As String, ByVal strCol As String) As String
            Return clsXMLMessage.FnReadCaption(ScrXmlCaption, strTable, strCol)
        End Function
    End Class
End Namespace
