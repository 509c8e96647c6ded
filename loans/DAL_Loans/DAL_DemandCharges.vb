Namespace DAL_Loans
    ''' <summary>The demands of product charges on a loan account (OM_DemandCharges); the lines travel in TBLCONTROL.DemandCharges_GrdXml.</summary>
    Public Class DAL_DemandCharges
        Inherits DAL_DemandBase

        Private Const GridCol As String = "DemandCharges_GrdXml"
        Private Const KeyWhere As String = HdrKey

        ''' <summary>The demand's approval state: "1" with SendToEdit, LstModBy and LstModDt, or "0".</summary>
        Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strHdrID As String) As String()
            Return FnDemandRecStat(strUnqID, KeyWhere, "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@h", strHdrID)
        End Function

        ''' <summary>The product's charge with its option type: "1", or "-1" when the product has no such charge.</summary>
        Public Function Fngetchrgdetl(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strChargeID As String) As String()
            Return FnChargeDetl(strUnqID, strPrdID, strChargeID)
        End Function

        ''' <summary>Writes a new demand with the flags given (approved strApprove, waiting strAuthFlag); for an existing one only marks the change waiting.</summary>
        Public Function FnINSDmdChrg(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strApprove As String,
                                     ByVal strAuthFlag As String, ByVal strEligible As String, ByVal AllowOverride As String, ByVal strMode As String, ByVal strLang As String) As String()
            Return FnSaveDemand(strUnqID, strXML, GridCol, strUsrID, strDtTime, strApprove, strAuthFlag)
        End Function

        ''' <summary>Writes a change: with strSendToEdit "N" the values (approved), with "R" the rejection mark only.</summary>
        Public Function FnUPDDmdChrg(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strSendToEdit As String,
                                     ByVal strApprove As String, ByVal strMode As String, ByVal strLang As String) As String()
            Return FnWriteDemand(strUnqID, strXML, GridCol, strUsrID, strDtTime, strSendToEdit, strLang)
        End Function

        ''' <summary>"-1" when the demand was never approved (a pending new demand may be deleted), else "0".</summary>
        Public Function FnDmdChrgAppChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strHdrID As String) As String
            Return If(FnDemandIs(strUnqID, KeyWhere & " AND COALESCE(Approved, 'N') <> 'Y'", "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@h", strHdrID), "-1", "0")
        End Function

        ''' <summary>"-1" when no change of the demand waits for approval, else "0".</summary>
        Public Function FnDmdChrgseditChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strHdrID As String) As String
            Return If(FnDemandIs(strUnqID, KeyWhere & " AND SendToEdit = 'Y'", "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@h", strHdrID), "0", "-1")
        End Function

        ''' <summary>Deletes the demand and its lines: "-1", or "0" with message V023.</summary>
        Public Function FnDelProdChrg(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strHdrID As String, ByVal strLang As String) As String()
            Return FnDeleteDemand(strUnqID, strBrID, strPrdID, strAcctID, strHdrID, strLang)
        End Function
    End Class
End Namespace
