Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>The rules of a risk assessment (BRS_tInstEnt): its branch and product are required.</summary>
    Public Class BL_RiskAssessment
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String
        Private strConn As String

        Public Sub FuncInitComp()
            strConn = WELNONOFRW.FRW.CBS_Config.CBS_Config.GetCnStr()
        End Sub

        ''' <summary>
        ''' The screen XML back with "-1" when the branch and product are given; else "0" with the
        ''' screen XML holding message V017 on the first that is missing.
        ''' </summary>
        Public Function FnKeyFieldValdtion(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnRequiredKeys(strXML, ScrXmlSchema, ScrXmlCaption, "BRS_tInstEnt", "BrID", "PrdID")
        End Function

        ''' <summary>"-1" when the assessment of the screen XML waits for approval, so that its pending entries go with it; else "0".</summary>
        Public Function FnChkDelBRSAcctCreation(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, "")
            Dim row As DataRow = ds.Tables("BRS_tInstEnt").Rows(0)
            Dim found As Object = DataAccess.FnScalar(strUnqID, "SELECT 1 FROM BRS_tInstEnt WHERE BrID = @b AND PrdID = @p AND AcctID = @a AND SendToEdit = 'Y'",
                "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnAcctID(row))
            Return New String() {If(found Is Nothing, "0", "-1"), ""}
        End Function

        ''' <summary>The account that a row of the screen stands for: its AcctID.</summary>
        Protected Overridable Function FnAcctID(ByVal row As DataRow) As String
            Return FnVal(row, "AcctID")
        End Function
    End Class
End Namespace
