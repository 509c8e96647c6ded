Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

''' <summary>
''' The addresses of customers, accounts and other records (SAM_tAddDetl). An owner is a PURPOSE
''' (CUS a customer, LON a loan account, BRS, LCR, BEN, AdvId, LNAPP ...) with its ID and SUBID,
''' and has one row per address type (ADDTYPE). The screens carry an owner's addresses as rows of
''' ITEMDET whose STATUS says what to do with each: "D" removes the row, any other writes it.
''' </summary>
Public Class DAL_Address
    Private Shared ReadOnly KeyCols() As String = {"PURPOSE", "ID", "SUBID", "ADDTYPE"}

    ''' <summary>The owner's addresses as rows of ITEMDET marked STATUS "U" (stored); "0" with V023 when it has none.</summary>
    Public Function FuncFetchAddDetail(ByVal strUnqID As String, ByVal strID As String, ByVal strPurpose As String, Optional ByVal strSubID As String = "") As String()
        Return FnRowsReply(FnSelect(strUnqID, "SAM_tAddDetl", "", strID, strPurpose, strSubID), "")
    End Function

    ''' <summary>The owner's approved addresses, to be shown; "0" with V023 when it has none.</summary>
    Public Function FuncViewAddDetail(ByVal strUnqID As String, ByVal strID As String, ByVal strPurpose As String, Optional ByVal strSubID As String = "") As String()
        Return FnRowsReply(FnSelect(strUnqID, "SAM_tAddDetl", " AND APPROVE = 'Y'", strID, strPurpose, strSubID), "")
    End Function

    ''' <summary>The owner's addresses as the last copy in the history kept them; "0" with V023 when there is none.</summary>
    Public Function FuncFetchAddDetail_H(ByVal strUnqID As String, ByVal strID As String, ByVal strPurpose As String, Optional ByVal strSubID As String = "") As String()
        Return FnRowsReply(FnSelect(strUnqID, "SAM_tAddDetl_H", " AND HISTNO = (SELECT MAX(HISTNO) FROM SAM_tAddDetl_H WHERE PURPOSE = @p AND ID = @i AND (@s = '' OR SUBID = @s))", strID, strPurpose, strSubID), "")
    End Function

    ''' <summary>
    ''' Writes the address rows of strXML: a row of STATUS "D" is removed, any other is updated, or
    ''' inserted where its owner has no address of its type. strOprtn "A" then marks every address
    ''' of the owners approved, "R" rejected; strHist "Y" keeps a copy of the owners' addresses in
    ''' the history. "0" with V017 when a row lacks its PURPOSE or ID.
    ''' </summary>
    Public Function FuncSetToDB(ByVal strUnqID As String, ByVal strXML As String, ByVal strHist As String, Optional ByVal strOprtn As String = "") As String()
        Dim ds As DataSet = New StrManip().FnXMLToDS(strXML)
        Dim cols As List(Of String) = FnColumns(strUnqID, "SAM_tAddDetl")
        Dim owners As New List(Of Object())
        For Each dt As DataTable In ds.Tables
            For Each row As DataRow In dt.Rows
                For Each col As String In {"PURPOSE", "ID"}
                    If FnVal(row, col) = "" Then Return FnMsgReply("0", "V017", "", col)
                Next
                Dim owner() As Object = {"@p", FnVal(row, "PURPOSE"), "@i", FnVal(row, "ID"), "@s", FnVal(row, "SUBID")}
                If Not owners.Exists(Function(o) o(1) = owner(1) AndAlso o(3) = owner(3) AndAlso o(5) = owner(5)) Then owners.Add(owner)
                FnWriteRow(strUnqID, row, cols, owner.Concat({"@t", FnVal(row, "ADDTYPE")}).ToArray())
            Next
        Next
        For Each owner() As Object In owners
            Dim strOwner As String = " WHERE PURPOSE = @p AND ID = @i AND SUBID = @s"
            If strOprtn = "A" Then DataAccess.FnExecute(strUnqID, "UPDATE SAM_tAddDetl SET APPROVE = 'Y', REJECT = 'N', SENDTOEDIT = 'N'" & strOwner, owner)
            If strOprtn = "R" Then DataAccess.FnExecute(strUnqID, "UPDATE SAM_tAddDetl SET REJECT = 'Y', SENDTOEDIT = 'N'" & strOwner, owner)
            If strHist <> "Y" Then Continue For
            Dim list As String = String.Join(", ", cols)
            DataAccess.FnExecute(strUnqID, "INSERT INTO SAM_tAddDetl_H (HISTNO, " & list & ") SELECT (SELECT COALESCE(MAX(HISTNO), 0) + 1 FROM SAM_tAddDetl_H " &
                "WHERE PURPOSE = @p AND ID = @i), " & list & " FROM SAM_tAddDetl" & strOwner, owner)
        Next
        Return New String() {"-1", ""}
    End Function

    ''' <summary>Removes, updates or inserts one address row by its key (owner and ADDTYPE), writing the table's columns that the row carries.</summary>
    Private Sub FnWriteRow(ByVal strUnqID As String, ByVal row As DataRow, ByVal cols As List(Of String), ByVal key() As Object)
        Dim strKey As String = " WHERE PURPOSE = @p AND ID = @i AND SUBID = @s AND ADDTYPE = @t"
        If FnVal(row, "STATUS").ToUpperInvariant() = "D" Then
            DataAccess.FnExecute(strUnqID, "DELETE FROM SAM_tAddDetl" & strKey, key)
            Return
        End If
        Dim given As List(Of String) = cols.Where(Function(c) Not KeyCols.Contains(c) AndAlso row.Table.Columns.Contains(c)).ToList()
        Dim prms As New List(Of Object)(key)
        For Each c As String In given
            prms.Add("@" & c)
            prms.Add(FnVal(row, c))
        Next
        Dim n As Integer = If(given.Count = 0, CInt(If(DataAccess.FnScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tAddDetl" & strKey, key), "0")),
            DataAccess.FnExecute(strUnqID, "UPDATE SAM_tAddDetl SET " & String.Join(", ", given.Select(Function(c) c & " = @" & c)) & strKey, prms.ToArray()))
        If n > 0 Then Return
        DataAccess.FnExecute(strUnqID, "INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, ADDTYPE" & String.Concat(given.Select(Function(c) ", " & c)) & ") VALUES (@p, @i, @s, @t" &
            String.Concat(given.Select(Function(c) ", @" & c)) & ")", prms.ToArray())
    End Sub

    ''' <summary>The owner's rows of a table (SUBID matched only when given), with STATUS "U", as ITEMDET.</summary>
    Private Function FnSelect(ByVal strUnqID As String, ByVal strTable As String, ByVal strWhere As String, ByVal strID As String, ByVal strPurpose As String, ByVal strSubID As String) As DataSet
        Return DataAccess.FnGetDataSet(strUnqID, "ITEMDET", "SELECT " & String.Join(", ", FnColumns(strUnqID, "SAM_tAddDetl")) & ", 'U' AS STATUS FROM " & strTable &
            " WHERE PURPOSE = @p AND ID = @i AND (@s = '' OR SUBID = @s)" & strWhere & " ORDER BY SUBID, ADDTYPE", "@p", strPurpose, "@i", strID, "@s", If(strSubID, ""))
    End Function
End Class
