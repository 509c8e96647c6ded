Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTSeqCreator

Namespace DAL_Loans
    ''' <summary>
    ''' The claims of the host-to-host cheque screen (OM_LoanChqH2H): listed for a period, checked,
    ''' exported to a file or recorded as printed; a new pay file (PayFileType "New") takes the
    ''' claims not exported yet, another one those exported already.
    ''' </summary>
    Public Class DAL_LoanChqH2H
        Inherits DAL_ClaimPrint

        ''' <summary>Every claim of the filter with whether it was exported: {"-1", "", rows}.</summary>
        Public Function FnLngetClaimMst(ByVal strUnqID As String, ByVal strBrID As String, ByVal strFromDate As String, ByVal strToDate As String, ByVal strTxnType As String,
                                        ByVal strNoOfTxns As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnPendingClaims(strUnqID, strBrID, strFromDate, strToDate, strTxnType, strPrdID, strAcctID, strNoOfTxns, "")
        End Function

        ''' <summary>"1" with the reason when claims of the filter were exported already, else "-1".</summary>
        Public Overloads Function FnValidChqprint(ByVal strUnqID As String, ByVal strBrID As String, ByVal strFromDate As String, ByVal strToDate As String, ByVal strTxnType As String,
                                                  ByVal strCBObank As String, ByVal strPayDate As String, ByVal strNoOfTxns As String, ByVal strPrdID As String, ByVal strAcctID As String,
                                                  ByVal strReprintReason As String, ByVal strPayFile As String, ByVal strPayFileType As String, ByVal strRefSquID As String, ByVal strProcDt As String) As String()
            Return FnValidNotExported(strUnqID, strBrID, strFromDate, strToDate, strTxnType, strPrdID, strAcctID)
        End Function

        ''' <summary>The claims of the pay file, at most strNoOfTxns: those not exported yet for a new file, else those exported already (a reprint).</summary>
        Public Function FnFetchChqprint(ByVal strUnqID As String, ByVal strBrID As String, ByVal strFromDate As String, ByVal strToDate As String, ByVal strTxnType As String,
                                        ByVal strNoOfTxns As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strCBObank As String, ByVal strPayDate As String,
                                        ByVal strReprintReason As String, ByVal strPayFile As String, ByVal strPayFileType As String, ByVal strRefSquID As String, ByVal strProcDt As String) As String()
            Return FnPendingClaims(strUnqID, strBrID, strFromDate, strToDate, strTxnType, strPrdID, strAcctID, strNoOfTxns, If(strPayFileType = "New", "P", "E"))
        End Function

        ''' <summary>Writes the claims still to export to a CSV file named after strSpType and marks them exported; under the tag "ErrorExport" or "CalcExport" (in strUsrID) the error or calculation file, marking none (see FnExportClaims).</summary>
        Public Function FnExport(ByVal strUnqID As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String, ByVal strSpType As String) As String()
            Return FnExportClaims(strUnqID, strXML, strUsrID, strDtTime, strSpType)
        End Function

        ''' <summary>Records the claims still to export as printed: "-1" with their number.</summary>
        Public Function FnSaveChqprint(ByVal strUnqID As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
            Return FnPrintClaims(strUnqID, strXML, strUsrID, strDtTime)
        End Function

        ''' <summary>The next number of the sequence strPurpose at strLocation: with strMode "G" only read, else issued.</summary>
        Public Function FnSequence(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strLocation As String, ByVal strMode As String, ByVal strCurVal As String) As String
            Dim seq As New DAComCon_SeqCreator
            Dim strNext As String = New StrManip().FnXMLToDS(seq.GetNextValue(strUnqID, strPurpose, strLocation)).Tables(0).Rows(0)("Value")
            If strMode = "G" Then Return strNext
            Return New StrManip().FnXMLToDS(seq.SetNextValue(strUnqID, strNext, strPurpose, "", strLocation)).Tables(0).Rows(0)("Value")
        End Function
    End Class
End Namespace
