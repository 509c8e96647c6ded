Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace BL_Loans
    ''' <summary>The rules of an asset's maintenance contract: the asset (branch and account) must be given and be in the register (LON_tFAMAsset).</summary>
    Public Class BL_FAM_AMC
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        Private Shared ReadOnly Keys() As String = {"BrID", "AcctID"}

        ''' <summary>The state of the asset's contract by operation (see AcctRules.FnOpState).</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnOpState(strUnqID, strXML, ScrXmlCaption, "LON_tFAMAMC", "LON_tFAMAsset", Keys)
        End Function

        ''' <summary>"-1" with the asset's name, purchase date (Datofpur) and cost (OCP) when the asset is in the register, else "0" with message V017 or V023.</summary>
        Public Function FnRecValdtn1(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim reply() As String = FnChkAcct(strUnqID, strXML, ScrXmlCaption, "LON_tFAMAsset", Keys)
            If reply(0) <> "-1" Then Return reply
            Dim env As DataRow = Nothing, row As DataRow = Nothing
            FnParse(strXML, env, row)
            Return New String() {"-1", New StrManip().FnDSToXML(DataAccess.FnGetDataSet(strUnqID, "LON_tFAMAsset", "SELECT Assetname, Dateofpurchase AS Datofpur, OCP FROM LON_tFAMAsset " &
                "WHERE BrID = @b AND AcctID = @a", "@b", FnVal(row, "BrID"), "@a", FnVal(row, "AcctID")))}
        End Function
    End Class
End Namespace
