Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace DAL_Loans
    ''' <summary>
    ''' The jewel-loan market rates (LON_tJLRate): a rate per business date and product, kept under
    ''' maker-checker (Approved "Y" once passed; SendToEdit "Y" while a change waits, "R" after a
    ''' rejection), with a history copy in LON_tJLRate_H. The writes take the whole screen XML.
    ''' </summary>
    Public Class DAL_LONJlMktRt
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        Private Const Cols As String = "PrdID, BusnsDt, JLMrktRate, IgnoreRate"
        Private Const AllCols As String = Cols & ", Approved, SendToEdit, LstModBy, LstModDt"

        ''' <summary>The environment row and the rate row of a screen XML.</summary>
        Private Shared Sub FnScreen(ByVal strXml As String, ByRef env As DataRow, ByRef row As DataRow)
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing, strErr As String = ""
            Call New clsXMLMessage().FuncGetXMLString(strXml, dsEnv, ds, strErr)
            env = dsEnv.Tables(0).Rows(0)
            row = If(ds.Tables("LON_tJLRate") Is Nothing OrElse ds.Tables("LON_tJLRate").Rows.Count = 0, Nothing, ds.Tables("LON_tJLRate").Rows(0))
        End Sub

        Private Shared Function FnRows(ByVal strUnqID As String, ByVal strSql As String, ByVal ParamArray prms() As Object) As String
            Return New StrManip().FnDSToXML(DataAccess.FnGetDataSet(strUnqID, "LON_tJLRate", strSql, prms))
        End Function

        ''' <summary>
        ''' Inserts the rate of the screen: approved at once when strApprove is "0", else waiting
        ''' for a checker. "-1" with message P020 or P006; "0" with E002 when the date and product
        ''' have a rate already.
        ''' </summary>
        Public Function FuncLON_sInsJwlMktRtVal(ByVal strUnqID As String, ByVal strXml As String, ByVal strApprove As String, ByVal strMode As String, ByVal AllowOverride As String) As String()
            Dim env As DataRow = Nothing, row As DataRow = Nothing
            FnScreen(strXml, env, row)
            Dim lang As String = FnVal(env, "evUsrBrwLang")
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tJLRate WHERE BusnsDt = @d AND PrdID = @p", "@d", FnVal(row, "BusnsDt"), "@p", FnVal(row, "PrdID")) IsNot Nothing Then
                Return FnMsgReply("0", "E002", lang, "")
            End If
            Dim direct As Boolean = strApprove = "0"
            DataAccess.FnExecute(strUnqID, $"INSERT INTO LON_tJLRate ({AllCols}) VALUES (@p, @d, @r, @i, @a, @s, @u, @t)", "@p", FnVal(row, "PrdID"), "@d", FnVal(row, "BusnsDt"),
                "@r", FnVal(row, "JLMrktRate"), "@i", FnVal(row, "IgnoreRate"), "@a", If(direct, "Y", "N"), "@s", If(direct, "N", "Y"), "@u", FnVal(env, "evUsrId"), "@t", FnVal(env, "evDateTime"))
            If direct Then FnHist(strUnqID, row)
            Return FnMsgReply("-1", If(direct, "P020", "P006"), lang, "")
        End Function

        ''' <summary>
        ''' Writes a change by strMode: "N" (an approval) writes the screen's rate and approves it;
        ''' "Y" (a modify) writes it on a menu that writes at once, else only marks the rate as
        ''' waiting; "R" marks it rejected. "0" with V023 when the date and product have no rate.
        ''' </summary>
        Public Function FuncLON_sUpdJwlMktRtVal(ByVal strUnqID As String, ByVal strMode As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim env As DataRow = Nothing, row As DataRow = Nothing
            FnScreen(strXml, env, row)
            Dim values As Boolean = strMode = "N" OrElse (strMode = "Y" AndAlso MstTable.FnDirect(strUnqID, FnVal(env, "evMnuId")))
            Dim sets As String = If(values, "JLMrktRate = @r, IgnoreRate = @i, Approved = 'Y', ", "")
            Dim n As Integer = DataAccess.FnExecute(strUnqID, $"UPDATE LON_tJLRate SET {sets}SendToEdit = @s, LstModBy = @u, LstModDt = @t WHERE BusnsDt = @d AND PrdID = @p",
                "@r", FnVal(row, "JLMrktRate"), "@i", FnVal(row, "IgnoreRate"), "@s", If(values, "N", strMode), "@u", FnVal(env, "evUsrId"), "@t", FnVal(env, "evDateTime"),
                "@d", FnVal(row, "BusnsDt"), "@p", FnVal(row, "PrdID"))
            If n = 0 Then Return FnMsgReply("0", "V023", FnVal(env, "evUsrBrwLang"), "Record")
            If values Then FnHist(strUnqID, row)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>The approved rate of the date and product (a DataSet's XML, without rows when there is none).</summary>
        Public Function FuncLON_sSelJwlMktRtVal(ByVal strUnqID As String, ByVal strBusnsDt As String, ByVal strPrdID As String) As String
            Return FnRows(strUnqID, $"SELECT {Cols} FROM LON_tJLRate WHERE BusnsDt = @d AND PrdID = @p AND Approved = 'Y'", "@d", strBusnsDt, "@p", strPrdID)
        End Function

        ''' <summary>The rate of the date and product as stored, approved or not.</summary>
        Public Function FuncLON_sViewJwlMktRtVal(ByVal strUnqID As String, ByVal strBusnsDt As String, ByVal strPrdID As String) As String
            Return FnRows(strUnqID, $"SELECT {Cols} FROM LON_tJLRate WHERE BusnsDt = @d AND PrdID = @p", "@d", strBusnsDt, "@p", strPrdID)
        End Function

        ''' <summary>A copy from the history by its HistID.</summary>
        Public Function FuncLON_sSelJwlMktRtVal_H(ByVal strUnqID As String, ByVal strHistID As String) As String
            Return FnRows(strUnqID, $"SELECT {Cols} FROM LON_tJLRate_H WHERE HistID = @h", "@h", strHistID)
        End Function

        Private Shared Sub FnHist(ByVal strUnqID As String, ByVal row As DataRow)
            DataAccess.FnExecute(strUnqID, $"INSERT INTO LON_tJLRate_H ({AllCols}) SELECT {AllCols} FROM LON_tJLRate WHERE BusnsDt = @d AND PrdID = @p",
                "@d", FnVal(row, "BusnsDt"), "@p", FnVal(row, "PrdID"))
        End Sub
    End Class
End Namespace
