Namespace BL_Loans
    ''' <summary>The rules of an account screen: the account must be given and exist; a new entry shows what the screen's query gives of the account.</summary>
    Public MustInherit Class BL_AcctDetail
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>The query of the account's details for a new entry, reading @b, @p and @a; the table the details are stored in.</summary>
        Private ReadOnly NewSql As String, Tbl As String

        ''' <summary>A new entry shows the account's key.</summary>
        Protected Sub New(ByVal strTable As String)
            Me.New(strTable, "SELECT BrID, PrdID, AcctID FROM LON_tInstEnt WHERE BrID = @b AND PrdID = @p AND AcctID = @a")
        End Sub

        Protected Sub New(ByVal strTable As String, ByVal strNewSql As String)
            Tbl = strTable
            NewSql = strNewSql
        End Sub

        ''' <summary>"0" with a message when the account is missing or unknown; else for a view "1" when its details are stored, otherwise "1" when a change waits for approval; "-1" when not.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnAcctValdtn(strUnqID, strXML, ScrXmlCaption, Tbl)
        End Function

        ''' <summary>For a new entry: "-1" with the account's details, "0" with message V023 when it does not exist.</summary>
        Public Function FnRecValdtn1(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnAcctDetails(strUnqID, strXML, NewSql)
        End Function
    End Class
End Namespace
