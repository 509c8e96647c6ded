Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL_Loans
    ''' <summary>
    ''' The letters of credit (LON_tLCCreation) of a branch and product by account number, opened
    ''' for a customer (CUS_tCusMst). AcctLevelAdd "Y" says the letter keeps its own customer
    ''' address (purpose LCR) instead of the customer's. Approve is "Y" once a checker passed it.
    ''' </summary>
    Public Class DAL_LetterOfCredit
        Public Property ScrXmlSchema As String

        Private Const ValCols As String = "CustomerID, BenName, BenCharges, BenBankCredit, TypeOfLC, DateofIssue, ExpiryDate, Place, Country, Amount, Variation, " &
            "Creditavailwith, Creditavailby, Usance, DraftsToBeDrawn, Deferredpayment, Partialshipment, Transshipments, Shipmentfrom, Shipmentto, LatestShipDt, " &
            "GoodsDescription, Documents, Conditions, PresentedDoc, Instruction"
        Private Const StampCols As String = "Approve, Reject, SendToEdit, ApprvdBy, ApprvdDt, CrtdBy, CrtdDt, LstModBy, LstModDt"
        Private Const Key As String = " WHERE BrID = @b AND PrdID = @p AND AcctID = @a"

        ''' <summary>The letter to modify, with its customer's name (CustName) and AcctLevelAdd; "0" when there is none.</summary>
        Public Function FnLCFetchRec(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "LON_tLCCreation", "SELECT l.BrID, l.PrdID, l.AcctID, c.AccountName AS CustName, l." & ValCols.Replace(", ", ", l.") &
                ", l.AcctLevelAdd FROM LON_tLCCreation l LEFT JOIN CUS_tCusMst c ON c.CusID = l.CustomerID WHERE l.BrID = @b AND l.PrdID = @p AND l.AcctID = @a",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Return New String() {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' The customer, as CusID and CustName: "-1" with it, "0" and no XML when there is none. The
        ''' customer master keeps no branch, so the customer is found by its number alone.
        ''' </summary>
        Public Function FnFetchCusDetl(ByVal strXML As String, ByVal strUnqID As String, ByVal strScrID As String, ByVal strCusID As String, ByVal strBrID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "CUS_tCusMst", "SELECT CusID, AccountName AS CustName FROM CUS_tCusMst WHERE CusID = @c", "@c", strCusID)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>The group of products that the screen serves, as GroupID (as the account screens read it).</summary>
        Public Function FnFetchGroupID(ByVal strUnqID As String, ByVal strScrID As String) As String()
            Return New DAL_AcctCreation().FnFetchGroupID(strUnqID, strScrID)
        End Function

        ''' <summary>The product that a menu opens, as PrdID (as the account screens read it).</summary>
        Public Function FnGetPrdID(ByVal strUnqID As String, ByVal strMnuID As String) As String()
            Return New DAL_AcctCreation().FnGetPrdID(strUnqID, strMnuID)
        End Function

        ''' <summary>
        ''' Inserts the letter of strXML under the account number given, with the approval stamps
        ''' the XML carries (not approved and waiting when it carries none); "0" with message E002
        ''' when the number is taken.
        ''' </summary>
        Public Function FnInsLCDetl(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strXML As String, ByVal strLang As String) As String()
            Dim k() As Object = {"@b", strBrID, "@p", strPrdID, "@a", strAcctID}
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tLCCreation" & Key, k) IsNot Nothing Then Return FnMsgReply("0", "E002", strLang, "")
            Dim cols As String = ValCols & ", AcctLevelAdd, " & StampCols
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tLCCreation (BrID, PrdID, AcctID, " & cols & ") VALUES (@b, @p, @a, @" & cols.Replace(", ", ", @") & ")",
                k.Concat(FnValues(strXML, "N", "Y")).ToArray())
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Writes the values and approval stamps of strXML to the letter; "0" with message V023 when there is none.</summary>
        Public Function FnUpdLCDetl(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strXML As String, ByVal strLang As String) As String()
            Dim cols As String = ValCols & ", AcctLevelAdd, " & StampCols
            Dim sets As String = String.Join(", ", cols.Split({", "}, StringSplitOptions.None).Select(Function(c) c & " = COALESCE(@" & c & ", " & c & ")"))
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "UPDATE LON_tLCCreation SET " & sets & Key,
                New Object() {"@b", strBrID, "@p", strPrdID, "@a", strAcctID}.Concat(FnValues(strXML, Nothing, Nothing)).ToArray())
            If n = 0 Then Return FnMsgReply("0", "V023", strLang, "Record")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' The parameters of the letter's columns from the XML's LON_tLCCreation and TBLCONTROL rows;
        ''' a stamp the XML lacks is Nothing, and Approve and SendToEdit then take the defaults given.
        ''' </summary>
        Private Function FnValues(ByVal strXML As String, ByVal strApprove As String, ByVal strSendToEdit As String) As Object()
            Dim ds As DataSet = New StrManip().FnXMLToDS(strXML)
            Dim row As DataRow = ds.Tables("LON_tLCCreation").Rows(0)
            Dim ctl As DataTable = ds.Tables("TBLCONTROL")
            Dim prms As New List(Of Object)
            For Each c As String In ValCols.Split({", "}, StringSplitOptions.None)
                prms.AddRange({"@" & c, FnVal(row, c)})
            Next
            prms.AddRange({"@AcctLevelAdd", If(ctl Is Nothing OrElse ctl.Rows.Count = 0, "", FnVal(ctl.Rows(0), "AcctLevelAdd"))})
            For Each c As String In StampCols.Split({", "}, StringSplitOptions.None)
                Dim v As Object = If(row.Table.Columns.Contains(c), CObj(FnVal(row, c)), If(c = "Approve", strApprove, If(c = "SendToEdit", strSendToEdit, Nothing)))
                prms.AddRange({"@" & c, v})
            Next
            Return prms.ToArray()
        End Function
    End Class
End Namespace
