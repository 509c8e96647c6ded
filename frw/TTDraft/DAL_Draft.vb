Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace WELNONOFRW.FRW.TTDraft
    ''' <summary>Drafts: screen XML saved by a user to be finished later, each under its own key (HDU_PK_ID).</summary>
    Public Class DAL_Draft
        ''' <summary>Saves a draft; "-1" with its key.</summary>
        Public Function FnInsertDraft(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String, ByVal strDispFlds As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
            ' Runs inside the key's open transaction when one exists; with no open connection for
            ' the key, the insert runs on a connection of its own.
            DataAccess.FnExecute(strUnqID, "INSERT INTO FRW_tDraft (MnuID, ScrMVal, BrID, DispFlds, ScrXml, CrtdBy, CrtdDt) VALUES (@m, @k, @b, @d, @x, @u, @t)",
                "@m", strMnuID, "@k", strScrMVal, "@b", strBrID, "@d", strDispFlds, "@x", strXML, "@u", strUsrID, "@t", strDtTime)
            ' The key is SQLite's last_insert_rowid on the connection this query runs on, returned
            ' as text.
            Return New String() {"-1", DataAccess.FnScalar(strUnqID, "SELECT last_insert_rowid()")}
        End Function

        ''' <summary>A draft by key: "-1" with a row whose first cell is the screen XML, "0" when none.</summary>
        Public Function FnGetDraft(ByVal strUnqID As String, ByVal strPkID As String) As String()
            ' Every value comes back as text, and ScrXml is selected first, which makes it the
            ' row's first cell.
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT ScrXml, PkID, MnuID, ScrMVal, BrID, CrtdBy, CrtdDt FROM FRW_tDraft WHERE PkID = @p", "@p", strPkID)
            ' With no match the XML is an empty NewDataSet root. A match gives one Table element
            ' holding ScrXml, PkID and the other columns in select order.
            Return New String() {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), New StrManip().FnDSToXML(ds)}
        End Function

        Public Function FnUpdateDraft(ByVal strUnqID As String, ByVal strPkID As String, ByVal strDispFlds As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
            ' The update rewrites the author and time as well as the XML; FnExecute returns the
            ' number of rows changed.
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "UPDATE FRW_tDraft SET DispFlds = @d, ScrXml = @x, CrtdBy = @u, CrtdDt = @t WHERE PkID = @p",
                "@d", strDispFlds, "@x", strXML, "@u", strUsrID, "@t", strDtTime, "@p", strPkID)
            ' "0" means no draft has that key; the empty second cell keeps the two-element reply
            ' shape.
            Return New String() {If(n > 0, "-1", "0"), ""}
        End Function

        Public Function FnDeleteDraft(ByVal strUnqID As String, ByVal strPkID As String) As String()
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "DELETE FROM FRW_tDraft WHERE PkID = @p", "@p", strPkID)
            ' "-1" only when a row with that key was deleted.
            Return New String() {If(n > 0, "-1", "0"), ""}
        End Function
    End Class
End Namespace
