Namespace DAL_Loans
    ''' <summary>The batch of post-dated cheques for the CCC screen: a batch may take the cheques of a range of branches.</summary>
    Public Class DAL_PDCBatch_CCC
        Inherits DAL_PDCBatch

        ''' <summary>
        ''' The open approved cheques of the branches strFrmBrID to strToBrID (strBrID where
        ''' either is empty) due from strFromChqDt to strToChqDt, as in the batch screen's FnGetBatch.
        ''' </summary>
        Public Overloads Function FnGetBatch(ByVal strUnqID As String, ByVal strBrID As String, ByVal strFrmBrID As String, ByVal strToBrID As String,
                                             ByVal strFromChqDt As String, ByVal strToChqDt As String, ByVal strType As String) As String()
            Return FnBatchReply(strUnqID, "BrID BETWEEN COALESCE(NULLIF(@fb, ''), @b) AND COALESCE(NULLIF(@tb, ''), @b)", strFromChqDt, strToChqDt, strType,
                "@b", strBrID, "@fb", If(strFrmBrID, ""), "@tb", If(strToBrID, ""))
        End Function
    End Class
End Namespace
