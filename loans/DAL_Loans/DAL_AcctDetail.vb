Namespace DAL_Loans
    ''' <summary>
    ''' The details that an account screen keeps a row per loan account in its table (with history
    ''' in the table's _H), written when a checker approves: what the screens' DALs share.
    ''' </summary>
    Public MustInherit Class DAL_AcctDetail
        Public Property ScrXmlSchema As String

        ''' <summary>The table of the details, and the screen table they are shown in.</summary>
        Protected ReadOnly Tbl As String, ScrTbl As String

        Protected Sub New(ByVal strTable As String, ByVal strScrTable As String)
            Tbl = strTable
            ScrTbl = strScrTable
        End Sub

        ''' <summary>The account's stored details as the screen table: "-1" with the row, "0" when it has none.</summary>
        Protected Function FnStored(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim r() As String = FnFoundReply(FnAcctRow(strUnqID, Tbl, ScrTbl, strBrID, strPrdID, strAcctID))
            Return If(r(0) = "-1", r, New String() {"0", ""})
        End Function

        ''' <summary>The account's stored details (SecId, PropId, RezVal, ...): "-1" with the row, "0" when it has none.</summary>
        Public Overridable Function FnLngetSecValdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnStored(strUnqID, strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>The account's details to view; "1" when it has none.</summary>
        Public Overridable Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnFoundReply(FnAcctRow(strUnqID, Tbl, ScrTbl, strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>A copy from the history by its key; "1" when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return FnHistRow(strUnqID, Tbl, strHistID)
        End Function

        ''' <summary>Writes the approved details of the account; with intVer 1 a copy goes to the history.</summary>
        Public Function FnUpdLONAct(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As Boolean,
                                    ByVal strTransWFTag As String, ByVal intVer As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            Return FnSaveAcct(strUnqID, Tbl, strXML, strUsrID, strDtTime, intVer)
        End Function

        ''' <summary>Deletes the details of the account strScrMVal (BrID|PrdID|AcctID); "0" when it has none.</summary>
        Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strScrMVal As String, ByVal strDel As String, ByVal blnNewRec As Object) As String()
            Return FnDeleteAcct(strUnqID, Tbl, strScrMVal)
        End Function
    End Class
End Namespace
