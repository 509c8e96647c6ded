Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>The rules that the screens of an entry per loan account share: the account of the screen's first table must be given and exist.</summary>
    Friend Module AcctRules
        ''' <summary>The environment row and the first row of the first table of a screen XML, or of strTable where given (Nothing when it has none).</summary>
        Friend Sub FnParse(ByVal strXML As String, ByRef env As DataRow, ByRef row As DataRow, Optional ByVal strTable As String = Nothing)
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, "")
            env = dsEnv.Tables(0).Rows(0)
            row = FnFirstRow(If(strTable IsNot Nothing, ds.Tables(strTable), If(ds.Tables.Count = 0, Nothing, ds.Tables(0))))
        End Sub

        ''' <summary>"-1" when the screen's account (BrID, PrdID, AcctID of its first table, or of strTable where given) is given and exists in strMaster, else "0" with message V017 or V023.</summary>
        Friend Function FnChkAcct(ByVal strUnqID As String, ByVal strXML As String, ByVal strCaptionFile As String, Optional ByVal strMaster As String = "LON_tInstEnt",
                                  Optional ByVal keys() As String = Nothing, Optional ByVal strTable As String = Nothing) As String()
            Dim env As DataRow = Nothing, row As DataRow = Nothing
            FnParse(strXML, env, row, strTable)
            Dim strLang As String = FnVal(env, "evUsrBrwLang")
            Dim strCapTbl As String = If(strTable, If(row Is Nothing, "", row.Table.TableName))
            For Each col As String In If(keys, AcctKeys)
                If FnVal(row, col) = "" Then Return FnMsgReply("0", "V017", strLang, clsXMLMessage.FnReadCaption(strCaptionFile, strCapTbl, col))
            Next
            If Not FnHas(strUnqID, strMaster, row, keys) Then
                Return FnMsgReply("0", "V023", strLang, clsXMLMessage.FnReadCaption(strCaptionFile, strCapTbl, "AcctID"))
            End If
            Return New String() {"-1", ""}
        End Function

        ''' <summary>As FnChkAcct; then "1" when the account has an entry in strTable and "-1" when it has none.</summary>
        Friend Function FnEntryState(ByVal strUnqID As String, ByVal strXML As String, ByVal strCaptionFile As String, ByVal strTable As String, Optional ByVal strMaster As String = "LON_tInstEnt",
                                     Optional ByVal keys() As String = Nothing) As String()
            Dim reply() As String = FnChkAcct(strUnqID, strXML, strCaptionFile, strMaster, keys)
            If reply(0) <> "-1" Then Return reply
            Dim env As DataRow = Nothing, row As DataRow = Nothing
            FnParse(strXML, env, row)
            Return New String() {If(FnHas(strUnqID, strTable, row, keys), "1", "-1"), ""}
        End Function

        ''' <summary>The key columns of an account: branch, product and account.</summary>
        Friend ReadOnly AcctKeys() As String = {"BrID", "PrdID", "AcctID"}

        ''' <summary>True when strTable has a row with the row's values of the key columns (by default AcctKeys).</summary>
        Friend Function FnHas(ByVal strUnqID As String, ByVal strTable As String, ByVal row As DataRow, Optional ByVal keys() As String = Nothing) As Boolean
            keys = If(keys, AcctKeys)
            Return DataAccess.FnScalar(strUnqID, "SELECT 1 FROM " & strTable & " WHERE " & String.Join(" AND ", keys.Select(Function(k) k & " = @" & k)),
                keys.SelectMany(Function(k) New Object() {"@" & k, FnVal(row, k)}).ToArray()) IsNot Nothing
        End Function

        ''' <summary>
        ''' The state of the screen's entry by operation, for the screens that load a pending change
        ''' when modifying: "0" with the messages when the key is not given or not in strMaster. Else
        ''' a view (V) or create (NC, GC) gives "1" when there is an entry in strTable and "-1" when
        ''' there is none; a modify fetch (M) "1" when a change waits for approval, else "-1"; a
        ''' change (MC) "-1" when there is an entry, else "0" with message V023.
        ''' </summary>
        Friend Function FnOpState(ByVal strUnqID As String, ByVal strXML As String, ByVal strCaptionFile As String, ByVal strTable As String, ByVal strMaster As String,
                                  Optional ByVal keys() As String = Nothing) As String()
            Dim reply() As String = FnEntryState(strUnqID, strXML, strCaptionFile, strTable, strMaster, keys)
            If reply(0) = "0" Then Return reply
            Dim env As DataRow = Nothing, row As DataRow = Nothing
            FnParse(strXML, env, row)
            Select Case FnVal(env, "evOprtnTag")
                Case "M"
                    Return New String() {If(FnPending(strUnqID, env, row, keys), "1", "-1"), ""}
                Case "MC"
                    Return If(reply(0) = "1", New String() {"-1", ""}, FnMsgReply("0", "V023", FnVal(env, "evUsrBrwLang"), "Record"))
            End Select
            Return reply
        End Function

        ''' <summary>True when a change of the row's entry (the values of the key columns, by default AcctKeys, joined by "|") waits for approval in the menu's queue.</summary>
        Friend Function FnPending(ByVal strUnqID As String, ByVal env As DataRow, ByVal row As DataRow, Optional ByVal keys() As String = Nothing) As Boolean
            Return DataAccess.FnScalar(strUnqID, "SELECT 1 FROM FRW_tUnAuth WHERE MnuID = @m AND ScrMVal = @k AND Status = 'P'", "@m", FnVal(env, "evMnuId"),
                "@k", String.Join("|", If(keys, AcctKeys).Select(Function(k) FnVal(row, k)))) IsNot Nothing
        End Function
    End Module
End Namespace
