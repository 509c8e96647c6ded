' Gets the next revision value for a key and purpose from the sequence generator; each XML reply
' becomes a DataSet whose first row's Value column holds the result.
Imports System.DateTime
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTSeqCreator

Imports WELNONOFRW.FRW.TTConversions


Partial Public Class OM_AcctSchDetl

    ''' <summary>
    ''' Only reads the value; with no table or no rows the function ends without Return and yields
    ''' Nothing.
    ''' </summary>
    Public Function FnGenerateRevID(ByVal strunqid As String, ByVal strPurpose As String) As String

        Try
            Dim dslatest As New DataSet
            Dim dsrev As New DataSet
            dslatest = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, ""), "")
            If dslatest.Tables.Count > 0 Then
                If dslatest.Tables(0).Rows.Count > 0 Then
                    ' CStr throws InvalidCastException if Value is DBNull.
                    Dim strlatest As String = CStr(dslatest.Tables(0).Rows(0).Item("Value"))
                    Return strlatest
                End If
            End If

        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Function FnSetRevID(ByVal strunqid As String, ByVal strPurpose As String) As String

        Try
            Dim dslatest As New DataSet
            Dim dsrev As New DataSet
            dslatest = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, ""), "")
            If dslatest.Tables.Count > 0 Then
                If dslatest.Tables(0).Rows.Count > 0 Then
                    Dim strlatest As String = CStr(dslatest.Tables(0).Rows(0).Item("Value"))
                    ' Stores the value just read, returning what the generator reports back.
                    dsrev = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strunqid, strlatest, strPurpose, "", ""), "")
                    Return CStr(dsrev.Tables(0).Rows(0).Item("Value"))
                End If
            End If
        Catch ex As Exception
            ' Bare Throw keeps the original stack trace.
            Throw
        End Try

    End Function

End Class
