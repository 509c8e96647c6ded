Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace WELNONOFRW.FRW.TTUnAuthorized
    ''' <summary>
    ''' The maker-checker queue: an entry per record (menu and key value) waiting for a checker, with
    ''' the screen XML it was made with. Status P is pending, A approved, R rejected.
    ''' </summary>
    Public Class TTUnAuthorized
        Private strConn As String = WELNONOFRW.FRW.CBS_Config.CBS_Config.GetCnStr()
        Private ReadOnly objStr As New StrManip

        Public Sub FuncInitComp()
            strConn = WELNONOFRW.FRW.CBS_Config.CBS_Config.GetCnStr()
        End Sub

        Private Function FnReply(ByVal code As String, Optional ByVal ds As DataSet = Nothing) As String()
            Return New String() {code, If(ds Is Nothing, "", objStr.FnDSToXML(ds))}
        End Function

        ''' <summary>The record's latest pending entry, in the branch given or in any.</summary>
        Private Function FnPending(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, Optional ByVal strBrID As String = Nothing) As DataSet
            Return DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT ScrXml, PkID, BrID, DispFlds, CrtdBy AS MkrID, CrtdDt AS MkrDt FROM FRW_tUnAuth " &
                "WHERE MnuID = @m AND ScrMVal = @k AND Status = 'P' AND (@b IS NULL OR BrID = @b) ORDER BY PkID DESC LIMIT 1", "@m", strMnuID, "@k", strScrMVal, "@b", strBrID)
        End Function

        ''' <summary>"0" when the menu writes at once, "-1" when a checker must approve.</summary>
        Public Function FnChkApprv(ByVal strUnqID As String, ByVal strMnuID As String) As String()
            Dim req As String = DataAccess.FnScalar(strUnqID, "SELECT AuthReq FROM FRW_tMenu WHERE MnuID = @m", "@m", strMnuID)
            Return FnReply(If(req = "N", "0", "-1"))
        End Function

        ''' <summary>
        ''' The record's pending entry: "0" none, "6" one made in another branch, else "-1" with a
        ''' row whose first cell is the screen XML.
        ''' </summary>
        Public Function FnFetchFrmUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String) As String()
            Dim ds As DataSet = FnPending(strUnqID, strMnuID, strScrMVal)
            If ds.Tables(0).Rows.Count = 0 Then Return FnReply("0")
            If Convert.ToString(ds.Tables(0).Rows(0)("BrID")) <> strBrID Then Return FnReply("6")
            Return FnReply("-1", ds)
        End Function

        ''' <summary>Queues a pending entry; "-1" with its key.</summary>
        Public Function FnInsertUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String, ByVal strDispFlds As String, ByVal strUsrID As String, ByVal strDtTime As String, ByVal strXML As String) As String()
            DataAccess.FnExecute(strUnqID, "INSERT INTO FRW_tUnAuth (MnuID, ScrMVal, BrID, DispFlds, ScrXml, CrtdBy, CrtdDt) VALUES (@m, @k, @b, @d, @x, @u, @t)",
                "@m", strMnuID, "@k", strScrMVal, "@b", strBrID, "@d", strDispFlds, "@x", strXML, "@u", strUsrID, "@t", strDtTime)
            Return New String() {"-1", DataAccess.FnScalar(strUnqID, "SELECT last_insert_rowid()")}
        End Function

        ''' <summary>Replaces the screen XML of the record's pending entry; "0" when there is none.</summary>
        Public Function FnUpdateUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String, ByVal strDispFlds As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "UPDATE FRW_tUnAuth SET DispFlds = @d, ScrXml = @x, CrtdBy = @u, CrtdDt = @t " &
                "WHERE MnuID = @m AND ScrMVal = @k AND BrID = @b AND Status = 'P'",
                "@m", strMnuID, "@k", strScrMVal, "@b", strBrID, "@d", strDispFlds, "@x", strXML, "@u", strUsrID, "@t", strDtTime)
            Return FnReply(If(n > 0, "-1", "0"))
        End Function

        ''' <summary>A pending entry by its key: "-1" with a row whose first cell is the screen XML, "0" when none.</summary>
        Public Function FnGETUnAuth(ByVal strUnqID As String, ByVal strPkID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT ScrXml, PkID, MnuID, ScrMVal, BrID, CrtdBy AS MkrID, CrtdDt AS MkrDt FROM FRW_tUnAuth WHERE PkID = @p AND Status = 'P'", "@p", strPkID)
            Return FnReply(If(ds.Tables(0).Rows.Count > 0, "-1", "0"), ds)
        End Function

        ''' <summary>
        ''' Approves the record's pending entry: "1" with a row whose first cell is the screen XML,
        ''' followed by the maker and the time; "2" nothing to approve, "4" the maker may not approve,
        ''' "5" the entry was rejected.
        ''' </summary>
        Public Function FnApprove(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
            Dim last As DataSet = DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT Status FROM FRW_tUnAuth WHERE MnuID = @m AND ScrMVal = @k AND BrID = @b ORDER BY PkID DESC LIMIT 1",
                "@m", strMnuID, "@k", strScrMVal, "@b", strBrID)
            If last.Tables(0).Rows.Count = 0 Then Return FnReply("2")
            If Convert.ToString(last.Tables(0).Rows(0)("Status")) = "R" Then Return FnReply("5")
            Dim ds As DataSet = FnPending(strUnqID, strMnuID, strScrMVal, strBrID)
            If ds.Tables(0).Rows.Count = 0 Then Return FnReply("2")
            Dim row As DataRow = ds.Tables(0).Rows(0)
            If Convert.ToString(row("MkrID")) = strUsrID Then Return FnReply("4")
            DataAccess.FnExecute(strUnqID, "UPDATE FRW_tUnAuth SET Status = 'A', ApprBy = @u, ApprDt = @t WHERE PkID = @p", "@u", strUsrID, "@t", strDtTime, "@p", row("PkID"))
            For Each c As String In {"PkID", "BrID", "DispFlds"}
                ds.Tables(0).Columns.Remove(c)
            Next
            Return FnReply("1", ds)
        End Function

        ''' <summary>Marks the record's pending entry rejected; "0" when there is none.</summary>
        Public Function FnReject(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String) As String()
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "UPDATE FRW_tUnAuth SET Status = 'R' WHERE MnuID = @m AND ScrMVal = @k AND BrID = @b AND Status = 'P'",
                "@m", strMnuID, "@k", strScrMVal, "@b", strBrID)
            Return FnReply(If(n > 0, "-1", "0"))
        End Function

        ''' <summary>Removes the record's approved or pending entries from the queue.</summary>
        Public Function FnDeleteUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String) As String()
            DataAccess.FnExecute(strUnqID, "DELETE FROM FRW_tUnAuth WHERE MnuID = @m AND ScrMVal = @k AND BrID = @b AND Status <> 'R'",
                "@m", strMnuID, "@k", strScrMVal, "@b", strBrID)
            Return FnReply("-1")
        End Function

        ''' <summary>Removes every pending entry of the record, in any branch, before the record is deleted.</summary>
        Public Function FnDelUnAuthRecs(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strLang As String) As String()
            DataAccess.FnExecute(strUnqID, "DELETE FROM FRW_tUnAuth WHERE MnuID = @m AND ScrMVal = @k AND Status = 'P'", "@m", strMnuID, "@k", strScrMVal)
            Return FnReply("-1")
        End Function
    End Class
End Namespace
