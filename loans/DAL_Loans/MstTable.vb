Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace DAL_Loans
    ''' <summary>
    ''' A master table kept under maker-checker: a key column, the value columns the screen sends,
    ''' Approved ("Y" once a checker passed the row), SendToEdit ("Y" while a change waits for
    ''' approval, "R" after one was rejected), the last change's stamp, and a history copy in the
    ''' table of the same name with "_H" (key HistID).
    ''' </summary>
    Friend Class MstTable
        Private ReadOnly strTbl As String
        Private ReadOnly strKey As String
        Private ReadOnly strCols() As String

        ''' <summary>Further columns that a read adds, e.g. a name looked up for a code (the row is "t").</summary>
        Friend Property ExtraCols As String = ""

        ''' <summary>The table, its key column and its value columns.</summary>
        Friend Sub New(ByVal strTable As String, ByVal strKeyCol As String, ByVal ParamArray strValueCols() As String)
            strTbl = strTable
            strKey = strKeyCol
            strCols = strValueCols
        End Sub

        Private ReadOnly Property ColList As String
            Get
                Return strKey & ", " & String.Join(", ", strCols)
            End Get
        End Property

        ''' <summary>The row of the key, as a DataSet with a table named after the master table.</summary>
        Friend Function FnRow(ByVal strUnqID As String, ByVal strKeyVal As String) As DataSet
            Return DataAccess.FnGetDataSet(strUnqID, strTbl, $"SELECT {ColList}{ExtraCols} FROM {strTbl} t WHERE {strKey} = @k", "@k", strKeyVal)
        End Function

        ''' <summary>A copy from the history by its HistID.</summary>
        Friend Function FnHistRow(ByVal strUnqID As String, ByVal strHistID As String) As DataSet
            Return DataAccess.FnGetDataSet(strUnqID, strTbl, $"SELECT {ColList}{ExtraCols} FROM {strTbl}_H t WHERE HistID = @h", "@h", strHistID)
        End Function

        ''' <summary>The row's SendToEdit, LstModBy and LstModDt.</summary>
        Friend Function FnStatus(ByVal strUnqID As String, ByVal strKeyVal As String) As DataSet
            Return DataAccess.FnGetDataSet(strUnqID, strTbl, $"SELECT SendToEdit, LstModBy, LstModDt FROM {strTbl} WHERE {strKey} = @k", "@k", strKeyVal)
        End Function

        Friend Function FnExists(ByVal strUnqID As String, ByVal strKeyVal As String) As Boolean
            Return DataAccess.FnScalar(strUnqID, $"SELECT 1 FROM {strTbl} WHERE {strKey} = @k", "@k", strKeyVal) IsNot Nothing
        End Function

        ''' <summary>The first row of a table in an XML that is either a whole screen (SCREEN with DATA) or a DataSet's XML.</summary>
        Friend Shared Function FnScreenRow(ByVal strXML As String, ByVal strTable As String) As DataRow
            If Not strXML.TrimStart().StartsWith("<SCREEN") Then Return FnFirstRow(strXML, strTable)
            Return LoansCommon.FnScreenRow(strXML, strTable, "")
        End Function

        ''' <summary>strOk with the DataSet's XML when it has rows, else strNone with message V023.</summary>
        Friend Shared Function FnReply(ByVal ds As DataSet, ByVal strOk As String, ByVal strNone As String, Optional ByVal strLang As String = "") As String()
            If ds.Tables(0).Rows.Count = 0 Then Return FnMsgReply(strNone, "V023", strLang, "Record")
            Return New String() {strOk, New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>Whether the menu writes at once (no checker's approval).</summary>
        Friend Shared Function FnDirect(ByVal strUnqID As String, ByVal strMnuID As String) As Boolean
            Return New TTUnAuthorized().FnChkApprv(strUnqID, strMnuID)(0) = "0"
        End Function

        Private Function FnPrms(ByVal row As DataRow, ByVal ParamArray extra() As Object) As Object()
            Dim prms As New List(Of Object) From {"@k", FnVal(row, strKey)}
            For i As Integer = 0 To strCols.Length - 1
                prms.Add("@v" & i)
                prms.Add(FnVal(row, strCols(i)))
            Next
            prms.AddRange(extra)
            Return prms.ToArray()
        End Function

        ''' <summary>Inserts the row with the approval flags and stamp given; False when the key exists.</summary>
        Friend Function FnInsert(ByVal strUnqID As String, ByVal row As DataRow, ByVal strApp As String, ByVal strSendToEdit As String, ByVal strUsrID As String, ByVal strDtTime As String, ByVal intHist As Integer) As Boolean
            If FnExists(strUnqID, FnVal(row, strKey)) Then Return False
            Dim vals As String = String.Join(", ", strCols.Select(Function(c, i) "@v" & i))
            DataAccess.FnExecute(strUnqID, $"INSERT INTO {strTbl} ({ColList}, Approved, SendToEdit, LstModBy, LstModDt) VALUES (@k, {vals}, @a, @s, @u, @t)",
                FnPrms(row, "@a", strApp, "@s", strSendToEdit, "@u", strUsrID, "@t", strDtTime))
            FnHist(strUnqID, FnVal(row, strKey), intHist)
            Return True
        End Function

        ''' <summary>
        ''' Writes a change: with blnValues the row's values and Approved "Y", else only the flag; the
        ''' stamp either way. False when there is no row of the key.
        ''' </summary>
        Friend Function FnUpdate(ByVal strUnqID As String, ByVal row As DataRow, ByVal strSendToEdit As String, ByVal strUsrID As String, ByVal strDtTime As String, ByVal intHist As Integer, ByVal blnValues As Boolean) As Boolean
            Dim sets As String = If(blnValues, String.Join(", ", strCols.Select(Function(c, i) $"{c} = @v{i}")) & ", Approved = 'Y', ", "")
            Dim n As Integer = DataAccess.FnExecute(strUnqID, $"UPDATE {strTbl} SET {sets}SendToEdit = @s, LstModBy = @u, LstModDt = @t WHERE {strKey} = @k",
                FnPrms(row, "@s", strSendToEdit, "@u", strUsrID, "@t", strDtTime))
            If n = 0 Then Return False
            FnHist(strUnqID, FnVal(row, strKey), intHist)
            Return True
        End Function

        ''' <summary>
        ''' Writes a change by its SendToEdit: "N" (an approval) writes the values; "Y" (a modify) writes
        ''' them with SendToEdit "N" on a menu that writes at once, else only marks the row as waiting;
        ''' "R" (a rejection) only marks the row. False when there is no row of the key.
        ''' </summary>
        Friend Function FnChange(ByVal strUnqID As String, ByVal strMnuID As String, ByVal row As DataRow, ByVal strSendToEdit As String, ByVal strUsrID As String, ByVal strDtTime As String, ByVal intHist As Integer) As Boolean
            If strSendToEdit = "Y" AndAlso FnDirect(strUnqID, strMnuID) Then Return FnUpdate(strUnqID, row, "N", strUsrID, strDtTime, intHist, True)
            Return FnUpdate(strUnqID, row, strSendToEdit, strUsrID, strDtTime, intHist, strSendToEdit = "N")
        End Function

        ''' <summary>Deletes the row of the key; False when there is none.</summary>
        Friend Function FnDelete(ByVal strUnqID As String, ByVal strKeyVal As String) As Boolean
            Return DataAccess.FnExecute(strUnqID, $"DELETE FROM {strTbl} WHERE {strKey} = @k", "@k", strKeyVal) > 0
        End Function

        ''' <summary>Copies the row into the history when intHist is 1.</summary>
        Private Sub FnHist(ByVal strUnqID As String, ByVal strKeyVal As String, ByVal intHist As Integer)
            If intHist <> 1 Then Return
            Dim all As String = ColList & ", Approved, SendToEdit, LstModBy, LstModDt"
            DataAccess.FnExecute(strUnqID, $"INSERT INTO {strTbl}_H ({all}) SELECT {all} FROM {strTbl} WHERE {strKey} = @k", "@k", strKeyVal)
        End Sub
    End Class
End Namespace
