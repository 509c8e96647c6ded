Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.DAL_Loans
Imports WELNONOFRW.FRW.TTDeveloper

''' <summary>
''' Interest parameters and rates. A product's parameters are an XML kept in LON_tPrdIntParam (a
''' row ITEMDET with IntRepayType, IntRepayFreq, IntRateType and the *AllowOverride flags); an
''' account's are the screen's XML of them, kept with the product's in LON_tActIntParam (history
''' LON_tActIntParam_H, linked to the account's history by LnkID). Rates come from the product's
''' slabs (LON_tIntSlab: from a date, for an amount and a tenure in months) and the special rates
''' (LON_tSplRate).
''' </summary>
Public Class clsintparam
    Private Const AcctKey As String = "BrID = @b AND PrdID = @p AND AcctID = @a"

    ''' <summary>The value of a field of a parameter XML: the first attribute or element of that name; "" when there is none.</summary>
    Public Function FnGetFldValue(ByVal strXML As String, ByVal strField As String) As String
        If String.IsNullOrWhiteSpace(strXML) Then Return ""
        Dim doc As New XmlDocument
        doc.LoadXml(strXML)
        Dim n As XmlNode = doc.SelectSingleNode("//@" & strField)
        If n Is Nothing Then n = doc.SelectSingleNode("//" & strField)
        Return If(n Is Nothing, "", n.InnerText)
    End Function

    ''' <summary>The product's interest parameters as stored (an XML with the row ITEMDET); "0" with V023 when the product has none.</summary>
    Public Function FnGetPrdIntParam(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strAcctID As String, Optional ByVal strFlag As String = "") As String()
        Dim xml As String = DataAccess.FnScalar(strUnqID, "SELECT ParamXml FROM LON_tPrdIntParam WHERE PrdID = @p", "@p", strPrdID)
        If xml Is Nothing Then Return FnMsgReply("0", "V023", "", "Record")
        Return New String() {"-1", xml}
    End Function

    ''' <summary>The account's interest parameters (the screen's XML of them); "" in slot 1 when it has none.</summary>
    Public Function FnGetActIntParam(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Dim xml As String = DataAccess.FnScalar(strUnqID, "SELECT ParamXml FROM LON_tActIntParam WHERE " & AcctKey, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
        Return New String() {If(xml Is Nothing, "0", "-1"), If(xml, "")}
    End Function

    ''' <summary>The account's interest parameters as they were in the history copy LnkID.</summary>
    Public Function FnGetHisAcctIntParam(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strLnkID As String, ByVal strAcctID As String) As String()
        Dim xml As String = DataAccess.FnScalar(strUnqID, "SELECT ParamXml FROM LON_tActIntParam_H WHERE " & AcctKey & " AND LnkID <= @l ORDER BY HistID DESC LIMIT 1",
            "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@l", strLnkID)
        Return New String() {If(xml Is Nothing, "0", "-1"), If(xml, "")}
    End Function

    ''' <summary>Keeps a new account's parameters (strParam) with the product's (strPrdParam); strApp "Y" when they are approved at once.</summary>
    Public Function FnInsActIntParam(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strParam As String, ByVal strPrdParam As String,
                                     ByVal strAcctID As String, ByVal strApp As String) As String()
        DataAccess.FnExecute(strUnqID, "INSERT OR REPLACE INTO LON_tActIntParam (BrID, PrdID, AcctID, ParamXml, PrdParamXml, Approved) VALUES (@b, @p, @a, @x, @y, @s)",
            "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@x", strParam, "@y", strPrdParam, "@s", strApp)
        FnHist(strUnqID, strBrID, strPrdID, strAcctID)
        Return New String() {"-1", ""}
    End Function

    ''' <summary>Writes a change of the account's parameters; strApp "Y" approves it, otherwise it waits. "0" with V023 when the account has none.</summary>
    Public Function FnUpdActIntParam(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strParam As String, ByVal strPrdParam As String,
                                     ByVal strAcctID As String, ByVal strOprtn As String, ByVal strApp As String) As String()
        Dim n As Integer = DataAccess.FnExecute(strUnqID, "UPDATE LON_tActIntParam SET ParamXml = @x, PrdParamXml = @y, Approved = @s WHERE " & AcctKey,
            "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@x", strParam, "@y", strPrdParam, "@s", strApp)
        If n = 0 Then Return FnInsActIntParam(strUnqID, strBrID, strPrdID, strParam, strPrdParam, strAcctID, strApp)
        FnHist(strUnqID, strBrID, strPrdID, strAcctID)
        Return New String() {"-1", ""}
    End Function

    ''' <summary>Copies the account's parameters into the history, linked to the account's latest history copy.</summary>
    Private Sub FnHist(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String)
        DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tActIntParam_H (BrID, PrdID, AcctID, ParamXml, PrdParamXml, Approved, LnkID) SELECT BrID, PrdID, AcctID, ParamXml, PrdParamXml, Approved, " &
            "COALESCE((SELECT MAX(HistID) FROM LON_tInstEnt_H WHERE " & AcctKey & "), 0) FROM LON_tActIntParam WHERE " & AcctKey, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
    End Sub

    ''' <summary>
    ''' The rate of the product's slab for the amount and tenure, in force on the date:
    ''' EffDate, GrossROI and NETROI (after the variance and the special rate). "0" with V023 when
    ''' no slab fits.
    ''' </summary>
    Public Function FnGetROI(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strDate As String, ByVal strFlag As String, ByVal strTenureMonths As String,
                             ByVal strTenureDays As String, ByVal strSanctionAmt As String, ByVal strIntVariance As String, ByVal strIntVarRate As String, ByVal strSplRateID As String) As String()
        Dim v As String = DataAccess.FnScalar(strUnqID, "SELECT ROI FROM LON_tIntSlab WHERE PrdID = @p AND EffDate <= @d AND @s BETWEEN FromAmt AND ToAmt AND @m BETWEEN FromMonths AND ToMonths " &
            "ORDER BY EffDate DESC LIMIT 1", "@p", strPrdID, "@d", FnDateIso(strDate), "@s", FnNum(strSanctionAmt), "@m", FnNum(strTenureMonths))
        If v Is Nothing Then Return FnMsgReply("0", "V023", "", "Record")
        Return New String() {"-1", New StrManip().FnDSToXML(FnRateDS(strUnqID, strDate, FnNum(v), strIntVariance, FnNum(strIntVarRate), strSplRateID))}
    End Function

    ''' <summary>The latest rate recorded for the account (LON_tIntRateDetl): EffDate (dd-MM-yyyy), GrossROI, NETROI; "0" with V023 when none is.</summary>
    Public Function FnGetAcctROI(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strDate As String) As String()
        Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT EffDate, GrossROI, NetROI AS NETROI FROM LON_tIntRateDetl WHERE " & AcctKey & " ORDER BY RowID DESC LIMIT 1",
            "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
        For Each r As DataRow In ds.Tables(0).Rows
            r("EffDate") = FnDateScr(r("EffDate"))
        Next
        Return FnRowsReply(ds, "")
    End Function

    ''' <summary>
    ''' A rate as the screen shows it: the gross rate, and the net one after the variance (IntVariance
    ''' "LT" lowers it by IntVarRate, "GT" raises it) and the special rate.
    ''' </summary>
    Friend Shared Function FnRateDS(ByVal strUnqID As String, ByVal strDate As String, ByVal dblGross As Double, ByVal strIntVariance As String, ByVal dblVarRate As Double, ByVal strSplRateID As String) As DataSet
        Dim net As Double = dblGross
        Dim sign As String = Convert.ToString(strIntVariance).Trim().ToUpperInvariant()
        If sign = "LT" Then
            net -= dblVarRate
        ElseIf sign = "GT" Then
            net += dblVarRate
        End If
        net += FnNum(DataAccess.FnScalar(strUnqID, "SELECT Rate FROM LON_tSplRate WHERE SplRateID = @s", "@s", Convert.ToString(strSplRateID)))
        Dim ds As New DataSet("NewDataSet")
        Dim dt As DataTable = ds.Tables.Add("Table")
        For Each c As String In {"EffDate", "GrossROI", "NETROI"}
            dt.Columns.Add(c, GetType(String))
        Next
        dt.Rows.Add(strDate, dblGross.ToString("0.00", Globalization.CultureInfo.InvariantCulture), net.ToString("0.00", Globalization.CultureInfo.InvariantCulture))
        Return ds
    End Function

    ''' <summary>The product's rate slabs in force on the date for a candidate and interest type: IRHDR (the header) and IRDET (the slabs).</summary>
    Public Function FnFetchIntDetl(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strCandidate As String, ByVal strIntType As String, ByVal strDate As String) As String()
        Dim eff As String = DataAccess.FnScalar(strUnqID, "SELECT MAX(EffDate) FROM LON_tIntSlab WHERE PrdID = @p AND EffDate <= @d", "@p", strPrdID, "@d", FnDateIso(strDate))
        Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "IRHDR", "SELECT @p AS PrdID, @c AS Candidate, @t AS IntType, @e AS EffDate", "@p", strPrdID, "@c", strCandidate, "@t", strIntType, "@e", eff)
        FnAddTable(ds, DataAccess.FnGetDataSet(strUnqID, "IRDET", "SELECT FromAmt, ToAmt, FromMonths, ToMonths, ROI FROM LON_tIntSlab WHERE PrdID = @p AND EffDate = @e ORDER BY FromAmt, FromMonths",
            "@p", strPrdID, "@e", eff))
        Return FnDSReply(ds)
    End Function

    ''' <summary>
    ''' Records the rate an account gets from its sanction date on: the slab of IRDET in strXML that
    ''' fits its sanctioned amount (else the first), with the special rate and the adjustment added.
    ''' </summary>
    Public Function FnINSRateDetl(ByVal strUnqID As String, ByVal strXML As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String,
                                  ByVal strCandidate As String, ByVal strSplRateID As String, ByVal strEffDate As String, ByVal strReasonCode As String, ByVal strRateType As String,
                                  ByVal strSanctionDt As String, ByVal strFlag As String, ByVal intRow As Object, ByVal intCol As Object, ByVal dblAdjAmt As Double,
                                  ByVal strLogDt As String, ByVal strUsrID As String) As String()
        Dim ds As DataSet = New StrManip().FnXMLToDS(strXML)
        If Not ds.Tables.Contains("IRDET") OrElse ds.Tables("IRDET").Rows.Count = 0 Then Return FnMsgReply("0", "V023", "", "Record")
        Dim amt As Double = FnNum(DataAccess.FnScalar(strUnqID, "SELECT SanctionAmt FROM LON_tInstEnt WHERE " & AcctKey, "@b", strBrID, "@p", strPrdID, "@a", strAcctID))
        Dim slab As DataRow = ds.Tables("IRDET").Rows.Cast(Of DataRow).FirstOrDefault(Function(r) amt >= FnNum(r("FromAmt")) AndAlso amt <= FnNum(r("ToAmt")))
        If slab Is Nothing Then slab = ds.Tables("IRDET").Rows(0)
        Dim gross As Double = FnNum(slab("ROI"))
        Dim rate As DataRow = FnRateDS(strUnqID, strSanctionDt, gross, "", 0, strSplRateID).Tables(0).Rows(0)
        DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tIntRateDetl (BrID, PrdID, AcctID, EffDate, GrossROI, NetROI, BusnsDt, CrtdBy) VALUES (@b, @p, @a, @e, @g, @n, @d, @u)",
            "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@e", strSanctionDt, "@g", gross, "@n", FnNum(rate("NETROI")) + dblAdjAmt, "@d", strLogDt, "@u", strUsrID)
        Return New String() {"-1", ""}
    End Function

    ''' <summary>
    ''' The rate of a revised schedule on the date (dd-MM-yyyy or another date form): the product's slab
    ''' for the revised amount and months, else the account's present gross rate, each with the revised
    ''' variance and the special rate (EffDate dd-MM-yyyy, GrossROI, NETROI); "0" with V023 when neither exists.
    ''' </summary>
    Public Function FnGetROI_Rephase(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strDate As String,
                                     ByVal strFlag As String, ByVal strRevMonths As String, ByVal strRevDays As String, ByVal strRevLnAmt As String, ByVal strIntVariance As String,
                                     ByVal strIntVarRate As String, ByVal strSplRateID As String, ByVal strReOptn As String) As String()
        Dim reply() As String = FnGetROI(strUnqID, strPrdID, FnDateScr(strDate), strFlag, strRevMonths, strRevDays, strRevLnAmt, strIntVariance, strIntVarRate, strSplRateID)
        If reply(0) = "-1" Then Return reply
        Dim gross As Object = DataAccess.FnScalar(strUnqID, "SELECT GrossROI FROM LON_tIntRateDetl WHERE " & AcctKey & " ORDER BY RowID DESC LIMIT 1", "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
        If gross Is Nothing Then Return reply
        Return New String() {"-1", New StrManip().FnDSToXML(FnRateDS(strUnqID, FnDateScr(strDate), FnNum(gross), strIntVariance, FnNum(strIntVarRate), strSplRateID))}
    End Function

    ''' <summary>The account's present rate record: its key (Irid), its source (Irsrc: SPL under a special rate, else SLAB) and NETROI; "0" with V023 when it has none.</summary>
    Public Function FNGetAcctREVSlabROI(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strDate As String) As String()
        Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT r.RowID AS Irid, CASE WHEN COALESCE(i.SplRateID, '') <> '' THEN 'SPL' ELSE 'SLAB' END AS Irsrc, " &
            "r.NetROI AS NETROI FROM LON_tIntRateDetl r LEFT JOIN LON_tInstEnt i ON i.BrID = r.BrID AND i.PrdID = r.PrdID AND i.AcctID = r.AcctID " &
            "WHERE r.BrID = @b AND r.PrdID = @p AND r.AcctID = @a ORDER BY r.RowID DESC LIMIT 1", "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
    End Function
End Class
