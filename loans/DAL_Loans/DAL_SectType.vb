Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Loans
    ''' <summary>
    ''' The sector types (LON_tSectorType): a sector may sit under a higher-level one (HighLevel).
    ''' A row is Approved "Y" once a checker passed it; SendToEdit is "Y" while a change waits for
    ''' approval and "R" after one was rejected.
    ''' </summary>
    Public Class DAL_SectType
        Public Property ScrXmlSchema As String

        Private Const SelRow As String = "SELECT s.SectorCode, s.SectorName, s.HighLevel, h.SectorName AS DHighLevel, s.LowLevel FROM {0} s " &
            "LEFT JOIN LON_tSectorType h ON h.SectorCode = s.HighLevel WHERE {1}"

        ''' <summary>The top of the hierarchy, offered as a new sector's high level: the first approved sector without one.</summary>
        Public Function FnFetchHighLevel(ByVal strUnqID As String, ByVal strLang As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tSectorType", "SELECT SectorCode AS HighLevel, SectorName AS DHighLevel FROM LON_tSectorType " &
                "WHERE Approved = 'Y' AND COALESCE(HighLevel, '') = '' ORDER BY SectorCode LIMIT 1"), strLang)
        End Function

        ''' <summary>The row to modify.</summary>
        Public Function Fngetdata(ByVal strScrID As String, ByVal strUnqID As String, ByVal strSectorCode As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tSectorType", String.Format(SelRow, "LON_tSectorType", "s.SectorCode = @c"), "@c", strSectorCode), "")
        End Function

        ''' <summary>The row to view; "0" with message V023 when there is none.</summary>
        Public Function FnViewdata(ByVal strScrID As String, ByVal strUnqID As String, ByVal strSectorCode As String, ByVal strLang As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tSectorType", String.Format(SelRow, "LON_tSectorType", "s.SectorCode = @c"), "@c", strSectorCode), strLang)
        End Function

        ''' <summary>A copy from the history by its key.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tSectorType", String.Format(SelRow, "LON_tSectorType_H", "s.HistID = @h"), "@h", strHistID), "")
        End Function

        Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strSectorCode As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tSectorType", "SELECT SendToEdit, LstModBy, LstModDt FROM LON_tSectorType WHERE SectorCode = @c", "@c", strSectorCode), "")
        End Function

        ''' <summary>Inserts the sector of strXML with the approval flags given; "0" with message E002 when the code exists.</summary>
        Public Function FnInsSectorType(ByVal strUnqID As String, ByVal strScrID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String, ByVal strApp As String, ByVal strSendToEdit As String, ByVal intHist As Integer,
                                        ByVal strUnqID2 As String, ByVal AllowOverride As String, ByVal strMnuID As String, ByVal strOprtn As String, ByVal strLang As String, ByVal strChkApp As String) As String()
            Dim row As DataRow = FnFirstRow(strXML, "LON_tSectorType")
            Dim code As String = FnVal(row, "SectorCode")
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tSectorType WHERE SectorCode = @c", "@c", code) IsNot Nothing Then Return FnMsgReply("0", "E002", strLang, "")
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tSectorType (SectorCode, SectorName, HighLevel, LowLevel, Approved, SendToEdit, LstModBy, LstModDt) VALUES (@c, @n, @h, @l, @a, @s, @u, @t)",
                "@c", code, "@n", FnVal(row, "SectorName"), "@h", FnVal(row, "HighLevel"), "@l", FnVal(row, "LowLevel"), "@a", strApp, "@s", strSendToEdit, "@u", strUsrID, "@t", strLogDt)
            FnHist(strUnqID, code, intHist)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Writes a change. With SendToEdit "N" the values of strXML are written and the row is
        ''' approved; with "Y" (a change queued for approval) or "R" (a change rejected) only the
        ''' flag and the stamp are written.
        ''' </summary>
        Public Function FnUPDSectorType(ByVal strScrID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String, ByVal AllowOverride As String,
                                        ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMnuID As String, ByVal strOprtn As String, ByVal strLang As String, ByVal strChkApp As String) As String()
            Dim row As DataRow = FnFirstRow(strXML, "LON_tSectorType")
            Dim code As String = FnVal(row, "SectorCode")
            Dim n As Integer
            If strSendToEdit = "N" Then
                n = DataAccess.FnExecute(strUnqID, "UPDATE LON_tSectorType SET SectorName = @n, HighLevel = @h, LowLevel = COALESCE(NULLIF(@l, ''), LowLevel), Approved = 'Y', SendToEdit = 'N', " &
                    "LstModBy = @u, LstModDt = @t WHERE SectorCode = @c", "@c", code, "@n", FnVal(row, "SectorName"), "@h", FnVal(row, "HighLevel"), "@l", FnVal(row, "LowLevel"), "@u", strUsrID, "@t", strLogDt)
            Else
                n = DataAccess.FnExecute(strUnqID, "UPDATE LON_tSectorType SET SendToEdit = @s, LstModBy = @u, LstModDt = @t WHERE SectorCode = @c", "@c", code, "@s", strSendToEdit, "@u", strUsrID, "@t", strLogDt)
            End If
            If n = 0 Then Return FnMsgReply("0", "V023", strLang, "Record")
            FnHist(strUnqID, code, intHist)
            Return New String() {"-1", ""}
        End Function

        Private Sub FnHist(ByVal strUnqID As String, ByVal strCode As String, ByVal intHist As Integer)
            If intHist <> 1 Then Return
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tSectorType_H (SectorCode, SectorName, HighLevel, LowLevel, Approved, SendToEdit, LstModBy, LstModDt) " &
                "SELECT SectorCode, SectorName, HighLevel, LowLevel, Approved, SendToEdit, LstModBy, LstModDt FROM LON_tSectorType WHERE SectorCode = @c", "@c", strCode)
        End Sub
    End Class
End Namespace
