Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTUnAuthorized

Namespace DAL_Loans
    ''' <summary>The demands raised by hand on a loan account (OM_ManualLoanDemand); the lines travel in TBLCONTROL.Grd_Details_GrdXml.</summary>
    Public Class DAL_ManualLoanDemand
        Inherits DAL_DemandBase

        Private Const GridCol As String = "Grd_Details_GrdXml"

        ''' <summary>The demand's approval state by its header number: "1" with SendToEdit, LstModBy and LstModDt, or "0".</summary>
        Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strHdrID As String) As String()
            Return FnDemandRecStat(strUnqID, "DemandHdrID = @h", "@h", strHdrID)
        End Function

        ''' <summary>The names of the branch, the product and the account: "-1" with BrName, PrdDesc and AccountName, or "0" when the account does not exist.</summary>
        Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT b.BrName, p.PrdDesc, c.AccountName FROM LON_tInstEnt i LEFT JOIN SAM_tBrMst b ON b.BrID = i.BrID " &
                "LEFT JOIN LON_tPrdMst p ON p.PrdID = i.PrdID LEFT JOIN CUS_tCusMst c ON c.CusID = i.CusID WHERE i.BrID = @b AND i.PrdID = @p AND i.AcctID = @a",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Return New String() {If(ds.Tables(0).Rows.Count = 0, "0", "-1"), New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>A charge with its option type: "1", or "-1" when there is none.</summary>
        Public Function Fngetchrgdetl(ByVal strUnqID As String, ByVal strChargeID As String) As String()
            Return FnChargeDetl(strUnqID, "", strChargeID)
        End Function

        ''' <summary>An option type of the product: "1" with its description (as OptnType), or "0" when the product has no such type.</summary>
        Public Function FngetOptionID(ByVal strUnqID As String, ByVal strOptnType As String, ByVal strPrdID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "LON_tDmdOptn", "SELECT OptnDesc AS OptnType FROM LON_tDmdOptn WHERE PrdID = @p AND OptnType = @o", "@p", strPrdID, "@o", strOptnType)
            Return New String() {If(ds.Tables(0).Rows.Count = 0, "0", "1"), New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' Writes a new demand, or marks a change of an existing one waiting. Through a menu that
        ''' writes at once (no approval) the new demand is approved at once; else it is written with
        ''' the flags given (approved strApprove, waiting strSendToEdit). "-1" with the messages of
        ''' strXML and P020 created, or P006 sent for approval.
        ''' </summary>
        Public Function FnINSDmdDet(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strApprove As String,
                                    ByVal strSendToEdit As String, ByVal strUpdFlag As String, ByVal AllowOverride As String, ByVal strMode As String, ByVal strLang As String) As String()
            Dim direct As Boolean = New TTUnAuthorized().FnChkApprv(strUnqID, strMnuID)(0) = "0"
            Dim ret() As String = FnSaveDemand(strUnqID, strXML, GridCol, strUsrID, strDtTime, If(direct, "Y", strApprove), If(direct, "N", strSendToEdit))
            If ret(0) <> "-1" Then Return ret
            Dim strCode As String = If(direct, "P020", "P006")
            Return New String() {"-1", New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncAppendMessage(strXML, strCode, "PROCESS", New StrManip().FNReadResource(strCode, strLang, "MSG"))}
        End Function

        ''' <summary>Writes a change: with strSendToEdit "N" the values (approved), with "R" the rejection mark only.</summary>
        Public Function FnUPDDmdDet(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strSendToEdit As String,
                                    ByVal strUpdFlag As String, ByVal strMode As String, ByVal strLang As String) As String()
            Return FnWriteDemand(strUnqID, strXML, GridCol, strUsrID, strDtTime, strSendToEdit, strLang)
        End Function

        ''' <summary>"-1" when no demand of the account waits for approval, else "0".</summary>
        Public Function FnManualDemdSEChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return If(FnDemandIs(strUnqID, "BrID = @b AND PrdID = @p AND AcctID = @a AND SendToEdit = 'Y'", "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "0", "-1")
        End Function

        ''' <summary>Deletes the demand and its lines: "-1", or "0" with message V023.</summary>
        Public Function FnDelManualDmd(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strMode As String, ByVal strBrID As String, ByVal strPrdID As String,
                                       ByVal strAcctID As String, ByVal strHdrID As String, ByVal strLang As String) As String()
            Return FnDeleteDemand(strUnqID, strBrID, strPrdID, strAcctID, strHdrID, strLang)
        End Function
    End Class
End Namespace
