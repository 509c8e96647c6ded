Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DALCommon
Imports System.IO.Directory
Imports System.Xml.XPath
Imports System.Data.SqlClient

Partial Public Class OM_AcctSchDetl

#Region "UI EventCall"
    ''' <summary>
    ''' Handles a server event from the schedule revision screen and returns a three-slot string
    ''' array. Slot 0 carries the status ("-1" on the paths that build a result), slot 1 carries the
    ''' screen XML, and slot 2 is never set. The request must carry at least one row in
    ''' LON_tAcctSchDetl, TBLCONTROL and LON_tInstEnt, since the branches read Rows(0) of them.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        ' ds receives the screen's tables from the request XML. Every branch reads and writes
        ' Rows(0) of its tables, and FuncSetXMLString later serialises this same DataSet into the
        ' response, so any value written to ds here goes back to the screen.
        Dim ds As System.Data.DataSet = New System.Data.DataSet()
        ' StrRevDate later sets the start month of the Rephase schedule. With MatDt it also gives
        ' the DateDiff month count on the EFI Rephase path with Emidt.
        Dim StrRevDate, MatDt As Date
        ' New String(2) allocates indices 0 to 2.
        Dim retArr As String() = New String(2) {}
        Dim dtPrdMaster As DataTable = New DataTable()
        Dim dtInstlDetl As DataTable
        Try
            ' FuncGetXMLString fills ColnEntVar and ds from xmlstr using _ScrXmlSchema. StrErrMsg
            ' is passed along here and is serialised with every response built below.
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ' FnRtnEntColValue reads a named column from ColnEntVar. The ROI branch uses the same
            ' accessor for evUsrId, evMnuId and evDateTime.
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            ' Dates on this screen travel as dd-MM-yyyy text. ParseExact throws on any other form,
            ' and the exception leaves the method after the rollback in Finally.
            If ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate") = "" Then
                ' DirectCast needs a String in the cell, so a DBNull BusnsDate throws
                ' InvalidCastException before ParseExact is reached. The = test on RevDate above
                ' also throws on DBNull, because Visual Basic defines no equality between DBNull
                ' and String.
                StrRevDate = Date.ParseExact(DirectCast(ds.Tables("TBLCONTROL").Rows(0).Item("BusnsDate"), String), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture)
            Else
                ' The hyphens are literal in this pattern, so the culture's date separator plays
                ' no part. A day or month without its leading zero makes ParseExact throw
                ' FormatException.
                StrRevDate = Date.ParseExact(DirectCast(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate"), String), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture)
            End If
            ' RevExpDate is parsed for every event, before the control is checked, so it must
            ' always hold a date.
            MatDt = Date.ParseExact(DirectCast(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevExpDate"), String), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture)

            ' These TTNExtendAmt flags are set before any button is matched, so every response
            ' carries them. Only Rephase gets "n" as the first flag.
            If ds.Tables("LON_tAcctSchDetl").Rows(0).Item("PurPose") = "Rephase" Then
                ' FnTaskGroup takes a control name and five y/n flags. The two calls differ in the
                ' first flag (n for Rephase, y otherwise) and in the third (y for Rephase, n
                ' otherwise).
                FnTaskGroup(ds, "TTNExtendAmt", "n", "y", "y", "n", "n")
            Else
                FnTaskGroup(ds, "TTNExtendAmt", "y", "y", "n", "n", "n")
            End If


#Region "ROI"
            ' And evaluates both string comparisons. This region always returns from inside
            ' itself. Rephase returns early only when a repayment date exists, and the calculator
            ' always falls through to the common tail.
            If ctrlname = "BTNRateofInterest" And Eventname = "ServerClick" Then
                Dim dsout As New DataSet
                ' The key joins user ID, menu ID and request time with spaces removed. The ROI
                ' event opens a connection under it but begins no transaction.
                strUnqID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId") + objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId") + Replace(objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime"), " ", "")
                strConn = objBConfg.GetCnStr
                ' FuncCreateConnection is given the connection string from objBConfg.GetCnStr
                ' under strUnqID. The same key is the first argument of FnGetROI_Rephase or
                ' FnGetAcctROI below.
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                Dim strRoiStr() As String
                Dim RoiXml() As String
                Dim retRoiXml As String
                Dim s As String
                Dim RevDt, opnDate, EftDate, TmpDt As Date
                Dim StrIntFreq As String
                Dim strIntRepayType As String
                Dim RepayDt As String
                Dim RevMonths() As String
                Dim StrRepvMnt As String
                Dim RevMonths1 As String
                Dim StrRepvDay1 As String
                Dim RevMonths2 As String
                Dim ROImonths As Integer
                Dim dueDate As Date
                Dim StrRepvAmt As String
                Dim StrROIDays As String
                Dim ROIOptn As String
                Dim numRevMonths As Integer
                Dim numRevmonths1 As Integer
                Dim dsROI As DataSet

                ' Foreclosure and Regularise take the account's rate as of the opening date. Every
                ' other purpose asks for the rate using the revision values on the row.
                If (Not ds.Tables("LON_tAcctSchDetl").Rows(0).Item("PurPose") = "Foreclosure" And Not ds.Tables("LON_tAcctSchDetl").Rows(0).Item("PurPose") = "Regularise") Then
                    ReDim RevMonths(2)

                    If ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate") = "" Then
                        RevDt = Date.ParseExact(DirectCast(ds.Tables("TBLCONTROL").Rows(0).Item("BusnsDate"), String), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture)
                    Else
                        RevDt = Date.ParseExact(DirectCast(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate"), String), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture)
                    End If
                    ' OpeningDt must parse as dd-MM-yyyy on this path as well, although the rate
                    ' call below takes the revision fields from the row.
                    opnDate = Date.ParseExact(DirectCast(ds.Tables("LON_tInstEnt").Rows(0).Item("OpeningDt"), String), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture)

                    ' A blank Emidt skips the parse and leaves EftDate at its default. The same
                    ' blank test on Emidt then picks the branch in the EFI code below.
                    If Not ds.Tables("TBLCONTROL").Rows(0).Item("Emidt") = "" Then
                        EftDate = Date.ParseExact(DirectCast(ds.Tables("TBLCONTROL").Rows(0).Item("Emidt"), String), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture)
                    End If
                    ' The table is named TblControl here. A DataSet table lookup ignores case when
                    ' only one table matches, so this reaches the same table as TBLCONTROL.
                    TmpDt = Date.ParseExact(DirectCast(ds.Tables("TblControl").Rows(0).Item("BusnsDate"), String), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture)
                    ' DirectCast throws InvalidCastException if TmpRevMon is DBNull, so the row
                    ' must carry that column as text even when the purpose does not use it.
                    ROIOptn = DirectCast(ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon"), String)
                    ' Visual Basic names are case-insensitive, so ObjIntParam in the rate calls
                    ' below is this new instance.
                    objIntParam = New clsintparam
                    ' dsTmp is a member outside this method. The first row of its first table must
                    ' exist and hold IntRepayType as a String, or the next line throws.
                    dsTmp = objthedll.FnXMLToDS(DirectCast(ds.Tables("TBLCONTROL").Rows(0).Item("IntParam"), String), "")
                    StrIntFreq = DirectCast(dsTmp.Tables(0).Rows(0)("IntRepayType"), String)

                    ' EFI adjusts amount and months by purpose, and every other repayment type
                    ' goes to the DBM checks in the Else. Under EFI, purposes other than Rephase
                    ' and ROIChange change nothing on the row before the rate call.
                    If StrIntFreq = "EFI" Then
                        If ds.Tables("LON_tAcctSchDetl").Rows(0).Item("Purpose") = "Rephase" Then
                            If ds.Tables("TBLCONTROL").Rows(0).Item("Emidt") = "" Then
                                ' This path reads RevLnAmt from LON_tInstEnt, not from the
                                ' schedule row. StrRepvAmt is a String, so the CInt result is kept
                                ' as text.
                                StrRepvAmt = CInt(ds.Tables("LON_tInstEnt").Rows(0).Item("RevLnAmt"))
                                RevMonths1 = 0
                                StrRepvDay1 = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDays")
                                If ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate") = "" Then
                                    ' CStr of a Date uses the current culture's short date format
                                    ' and drops a midnight time. RepayDt here is therefore in the
                                    ' culture's form, not dd-MM-yyyy.
                                    RepayDt = CStr(Date.ParseExact(CStr(ds.Tables("TBLCONTROL").Rows(0).Item("BusnsDate")), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture))
                                Else
                                    RepayDt = CStr(Date.ParseExact(CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate")), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture))
                                End If

                            Else
                                StrRepvAmt = CInt(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                                RevMonths2 = ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon")
                                ' RevMonths on the row is overwritten with TmpRevMon here and in
                                ' the ROIChange branch below. FnGetROI_Rephase reads RevMonths
                                ' from the row, not from these locals.
                                ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevMonths") = RevMonths2
                                If ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate") = "" Then
                                    RepayDt = CStr(Date.ParseExact(CStr(ds.Tables("TBLCONTROL").Rows(0).Item("BusnsDate")), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture))
                                Else
                                    RepayDt = CStr(Date.ParseExact(CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate")), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture))
                                End If

                            End If
                            ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt") = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt")
                        ElseIf ds.Tables("LON_tAcctSchDetl").Rows(0).Item("Purpose") = "ROIChange" Then
                            If ds.Tables("TBLCONTROL").Rows(0).Item("Emidt") = "" Then
                                ' The ROIChange path without Emidt also takes the amount from
                                ' LON_tInstEnt rather than from the schedule row.
                                StrRepvAmt = CInt(ds.Tables("LON_tInstEnt").Rows(0).Item("RevLnAmt"))
                                RevMonths1 = 0
                                RevMonths2 = ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon")
                                StrRepvDay1 = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDays")
                                ' Here RepayDt takes the RevDate text unchanged, so it stays
                                ' dd-MM-yyyy or blank. The Rephase branch above instead reformats
                                ' a parsed date.
                                RepayDt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate")
                            Else
                                ' Tenure Revision and every other ReOptn value set the same four
                                ' things here. ReOptn reaches the rate only through the last
                                ' argument of FnGetROI_Rephase.
                                If ds.Tables("TBLCONTROL").Rows(0).Item("ReOptn") = "Tenure Revision" Then
                                    StrRepvAmt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt")
                                    RevMonths2 = ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon")
                                    ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevMonths") = RevMonths2
                                    RepayDt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate")
                                Else
                                    StrRepvAmt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt")
                                    RevMonths2 = ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon")
                                    ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevMonths") = RevMonths2
                                    RepayDt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate")
                                End If
                            End If
                            ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt") = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt")
                        End If
                    Else
                        ' On both DBM paths StrRepvAmt keeps the row text with its decimals, while
                        ' the row value itself is rounded.
                        If StrIntFreq = "DBM" And ds.Tables("LON_tAcctSchDetl").Rows(0).Item("Purpose") = "ROIChange" Then
                            StrRepvAmt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt")
                            ' The whole-number amount is stored back on the row before
                            ' FnGetROI_Rephase reads RevLnAmt. CInt rounds ties to even, so 1000.5
                            ' becomes 1000.
                            ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt") = CInt(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                        ElseIf StrIntFreq = "DBM" And ds.Tables("LON_tAcctSchDetl").Rows(0).Item("Purpose") = "Rephase" Then
                            StrRepvAmt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt")
                            ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt") = CInt(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                        Else
                            ' Other repayment types, and DBM with another purpose, leave RevLnAmt
                            ' unrounded on the row. FnGetROI_Rephase therefore receives it with
                            ' its decimals.
                            StrRepvAmt = CInt(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                        End If

                    End If
                    If ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate") = "" Then
                        ' A blank RevDate is defaulted to the business date on the row itself.
                        ' FnGetROI_Rephase therefore gets a date, and later events on this screen
                        ' see the field filled.
                        ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate") = ds.Tables("TblControl").Rows(0).Item("BusnsDate")
                    End If
                    ' The call receives RevDate (never blank after the step above), the literal
                    ' "0", RevMonths (possibly replaced by TmpRevMon above), RevDays, RevLnAmt
                    ' (rounded on the DBM paths), both variance fields, SplRate and ReOptn. Its
                    ' result is read as status in slot 0 and XML in slot 1.
                    RoiXml = ObjIntParam.FnGetROI_Rephase(strUnqID, CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("BrID")), CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("PrdID")), CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("AcctID")), ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate"), "0", ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevMonths"), ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDays"), ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"), ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevIntVariance"), ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevIntVarRate"), ds.Tables("TBLCONTROL").Rows(0).Item("SplRate"), ds.Tables("TBLCONTROL").Rows(0).Item("ReOptn"))

                Else
                    ' Foreclosure and Regularise pass the raw OpeningDt text. None of the row
                    ' changes above run for them, so RevDate may stay blank on the row.
                    RoiXml = ObjIntParam.FnGetAcctROI(strUnqID, CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("BrID")), CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("PrdID")), CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("AcctID")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("OpeningDt")))

                End If

                ' "-1" in the first slot marks success. On any other value, or on a result with no
                ' tables, ROI is set to "0.00".
                If RoiXml(0) = -1 Then
                    ' The test above compares slot 0 with the number -1, so the text is converted
                    ' to a number first. "-1" passes, and non-numeric text throws
                    ' InvalidCastException.
                    dsout = objthedll.FnXMLToDS(RoiXml(1), "")
                    ' On success ROI holds the XML text that FnXMLInAttrFrmt builds from the whole
                    ' result, not a single number. On failure it holds "0.00".
                    retRoiXml = objthedll.FnXMLInAttrFrmt(dsout)
                    If dsout.Tables.Count > 0 Then
                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = retRoiXml
                    Else
                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                    End If
                Else
                    ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                End If

                ' The script tags are held as &lt; and &gt; entity text in evOMSplValue. The
                ' dialog script passes the page's HDNROI value as its argument.
                s = "&lt;script language='javascript'&gt;" + "var objAdd=new Object(); " + "var argobject=new Object();" + "argobject.str=document.getElementById('HDNROI').value;" + "objAdd=window.showModalDialog('/Includes/UL_ROI.aspx',argobject,'dialogHeight:325px; dialogWidth:700px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');" + "&lt;/script&gt;"
                ' FnChngEntColValues stores the script in ColnEntVar under evOMSplValue.
                ' ColnEntVar is serialised with ds below, so the value is part of the response.
                objBSGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", s)

                ' dsout starts as an empty DataSet, so Rate changes only when the rate call
                ' succeeded and returned a row. Otherwise it keeps its earlier value.
                If dsout.Tables.Count > 0 Then
                    If dsout.Tables(0).Rows.Count > 0 Then
                        ' NETROI from the first result row becomes Rate, alongside the full XML
                        ' already stored in ROI.
                        ds.Tables("TBLCONTROL").Rows(0).Item("Rate") = dsout.Tables(0).Rows(0)("NETROI")
                    End If
                End If
                ' In this method FNHideTsk runs on ds just before each serialisation, so it sees
                ' every value written above.
                FNHideTsk(ds)

                ' Returning here skips the other button regions; the rollback in Finally still
                ' runs.
                retArr(0) = "-1"
                ' FuncSetXMLString builds the response text from ColnEntVar and ds, with StrErrMsg
                ' passed alongside.
                retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                Return retArr

            End If

#End Region

#Region "Rephase"

            ' The Rephase button builds a revised repayment schedule. It settles principal and
            ' tenure by repayment type and purpose, takes the rate from ProROI, calls
            ' FnRepaymentList and hands the result to a dialog script.
            If ctrlname = "BTNRepSch" And Eventname = "ServerClick" Then

                ' This local objIntParam hides the class member of the same name inside this
                ' region. The FnGetFldValue calls below therefore use the instance created a few
                ' lines down.
                Dim objIntParam As clsintparam
                Dim objDalRepayment As ClsDAL_RepayCalc

                objIntParam = New clsintparam
                ' In this region objDalRepayment is used only for FnRepaymentList, after its
                ' ScrXmlSchema is set from _ScrXmlSchema.
                objDalRepayment = New ClsDAL_RepayCalc
                Dim strRepayFreq As String
                Dim strIntRepayFrom() As String
                Dim strCapRepayFrom As String
                Dim strIntRepayType As String
                Dim strrepaytype As String
                Dim numOPrinOS As Double
                Dim numROI As String
                Dim numProcFee As Double
                Dim numTenureMths As Integer
                Dim numMoratoriumMths As Integer = 0
                Dim numTenureDays As Integer
                Dim strOpnDt, strNextInstDt As Date
                Dim dsRescheds As DataSet = New DataSet
                Dim dsresult, dsTmp As DataSet
                Dim strOpenDate, strRepayFirstDate, dtRevDate, strOutstandamt, StrIntFreq, stroldOpenDT, currentdt, reDt As Date
                Dim strROI As Double
                Dim oldEMI, oldEMI1 As Double
                Dim RevDt, EftDate, opnDate, TmpDt As Date
                Dim strEMI, strPrinCompAmt, strXML, strTenureTyp, strIntFree, StrRepvAmt, RepayDt, StrRepvDay1 As String
                Dim s As String

                Dim RevMonths, RevMonths1, RevMonths2, strRepaySchXml, ROImonths, StrAcctRepfreq, StrAcctNxtrepdt, ROIOptn, revMonths3 As String
                Dim numRevMonths, StrRepvDay, numRevDays, RepayMonths As Integer

                ' OpeningDt must parse on every Rephase click, whatever the purpose.
                strOpnDt = Date.ParseExact(DirectCast(ds.Tables("LON_tInstEnt").Rows(0).Item("OpeningDt"), String), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture)

                ' dtRevDate is the business date, not RevDate, so FngetRephTerm below gets the
                ' term as of that date.
                dtRevDate = Date.ParseExact(DirectCast(ds.Tables("TblControl").Rows(0).Item("BusnsDate"), String), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture)
                ' A blank RevDate falls back to the business date here, as at the top, and then
                ' ends in the repayment-date validation below. The ROI button writes the business
                ' date into a blank RevDate, so running it first fills this field.
                strNextInstDt = StrRevDate
                ' TenureMonths is the default tenure and is converted to Integer, so non-numeric
                ' text throws. It stays the value passed to FnRepaymentList wherever no branch
                ' below replaces it, such as an EFI purpose other than Rephase and ROIChange.
                numTenureMths = ds.Tables("LON_tInstEnt").Rows(0).Item("TenureMonths")
                dsresult = New DataSet
                ' The first row of the IntParam XML supplies IntRepayType, which decides how the
                ' amount and tenure are taken below.
                dsresult = objthedll.FnXMLToDS(DirectCast(ds.Tables("TBLCONTROL").Rows(0).Item("IntParam"), String), "")
                ' strrepaytype drives the principal and tenure branches here. The schedule branch
                ' further down switches on strIntRepayType, read from the same IntParam through
                ' FnGetFldValue.
                strrepaytype = dsresult.Tables(0).Rows(0)("IntRepayType")
                If Not ds.Tables("TBLCONTROL").Rows(0).Item("Emidt") = "" Then
                    EftDate = Date.ParseExact(DirectCast(ds.Tables("TBLCONTROL").Rows(0).Item("Emidt"), String), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture)
                End If

                If strrepaytype = "EFI" Then
                    If ds.Tables("LON_tAcctSchDetl").Rows(0).Item("Purpose") = "Rephase" Then
                        If ds.Tables("TBLCONTROL").Rows(0).Item("Emidt") = "" Then
                            ' CInt rounds RevLnAmt to a whole amount with ties to even, so 10000.5
                            ' gives 10000 and 10001.5 gives 10002. The Tenure Revision path below
                            ' keeps decimals through CDbl.
                            numOPrinOS = CInt(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                            numMoratoriumMths = 0
                            ' Decrease subtracts ExtendedMonths from the original tenure and any
                            ' other option adds them: 60 with 12 gives 48 or 72.
                            If ds.Tables("TBLCONTROL").Rows(0).Item("TenureOptn") = "Decrease" Then
                                ' This subtraction works on the cell objects directly, so numeric
                                ' text is converted at run time and non-numeric text throws. The
                                ' Else path uses Val instead.
                                numTenureMths = ds.Tables("LON_tInstEnt").Rows(0).Item("TenureMonths") - ds.Tables("TBLCONTROL").Rows(0).Item("ExtendedMonths")
                            Else
                                ' Val reads the leading number from the text and gives 0 for blank
                                ' or non-numeric text. A blank ExtendedMonths therefore keeps the
                                ' original tenure: 60 with blank gives 60.
                                numTenureMths = Val(ds.Tables("LON_tInstEnt").Rows(0).Item("TenureMonths")) + Val(ds.Tables("TBLCONTROL").Rows(0).Item("ExtendedMonths"))
                            End If

                            numTenureDays = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDays")
                            RepayDt = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate"))


                        Else
                            ' With Emidt the tenure becomes the month count from the revision date
                            ' to RevExpDate, and the original TenureMonths is not used.
                            numOPrinOS = CInt(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                            ' DateDiff with DateInterval.Month counts month boundaries crossed,
                            ' not whole months: the last day of one month to the first day of the
                            ' next gives 1.
                            numTenureMths = DateDiff(DateInterval.Month, StrRevDate, MatDt).ToString
                            numMoratoriumMths = numTenureMths
                            ' The month count is also written to RevMonths on the row, which goes
                            ' back to the screen.
                            ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevMonths") = numMoratoriumMths
                            RepayDt = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate"))
                        End If
                        ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt") = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt")
                    Else
                        If ds.Tables("LON_tAcctSchDetl").Rows(0).Item("Purpose") = "ROIChange" Then
                            If ds.Tables("TBLCONTROL").Rows(0).Item("Emidt") = "" Then
                                ' Without Emidt the ROIChange tenure is RevMonths exactly as the
                                ' screen sent it, converted to Integer.
                                numOPrinOS = CInt(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                                numMoratoriumMths = 0
                                numTenureMths = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevMonths")
                                numTenureDays = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDays")
                                RepayDt = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate"))
                            Else
                                ' For Tenure Revision the remaining term comes from FngetRephTerm,
                                ' as of the business date and with TmpRevMon, inside a
                                ' RepeatableRead transaction on a freshly built key.
                                If ds.Tables("TBLCONTROL").Rows(0).Item("ReOptn") = "Tenure Revision" Then
                                    ' CDbl keeps the decimals of RevLnAmt on every ROIChange path
                                    ' with Emidt, so 10000.5 stays 10000.5 here.
                                    numOPrinOS = CDbl(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                                    Dim strBrId, strprdId, strAcctId As String
                                    strBrId = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("BrID"))
                                    strprdId = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("PrdID"))
                                    strAcctId = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("AcctID"))
                                    Dim dsuser As DataSet = New DataSet()
                                    Dim dscoln As DataSet = New DataSet()
                                    Dim strPrinOs As Double
                                    Dim dsrepayTerm As DataSet
                                    Dim strrepayTerm As String
                                    ' xmlstr is parsed again into ColnEntVar and ds with the same
                                    ' arguments as at the start. The second overload then fills
                                    ' dsuser and dscoln, and the first table of dsuser supplies
                                    ' the user, menu and time fields for the key.
                                    objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                                    objXMLMsg.FuncGetXMLString(xmlstr, dsuser, dscoln, StrErrMsg)
                                    strUsrID = DirectCast(dsuser.Tables(0).Rows(0).Item("evUsrId"), String)
                                    strScrID = DirectCast(dsuser.Tables(0).Rows(0).Item("evMnuId"), String)
                                    strunqdt = DirectCast(dsuser.Tables(0).Rows(0).Item("evDateTime"), String)
                                    strunqdt = Replace(strunqdt, " ", "")
                                    ' The connection key is user ID, menu ID and request time with
                                    ' spaces removed, e.g. "U01" + "M10" + "10:30:15 AM" gives
                                    ' "U01M1010:30:15AM". The rollback in Finally uses whichever
                                    ' key was assigned last.
                                    strUnqID = strUsrID + strScrID + strunqdt
                                    strConn = objBConfg.GetCnStr
                                    ' A connection and a RepeatableRead transaction are started
                                    ' under the new key before FngetRephTerm, which receives that
                                    ' key as its first argument.
                                    objDATxn.FuncCreateConnection(strUnqID, strConn)
                                    ' RepeatableRead keeps shared locks on rows read through this
                                    ' connection until the rollback in Finally releases them.
                                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                                    numTenureMths = objDAL.FngetRephTerm(strUnqID, strBrId, strprdId, strAcctId, dtRevDate, ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon"))


                                    numMoratoriumMths = 0
                                    ' RepayDt takes RevDate unconverted here. The schedule test
                                    ' further down reads RevDate again anyway.
                                    RepayDt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate")
                                Else
                                    ' With a zero variance rate the original TenureMonths is kept.
                                    ' Otherwise the term is fetched the same way as on the Tenure
                                    ' Revision path.
                                    If ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevIntVarRate") = 0 Then
                                        ' RevIntVarRate is compared as a number above, so "0.00"
                                        ' also takes this branch, while blank text throws
                                        ' InvalidCastException.
                                        numOPrinOS = CDbl(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                                        numTenureMths = ds.Tables("LON_tInstEnt").Rows(0).Item("TenureMonths")
                                        RepayDt = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate"))

                                    Else
                                        numOPrinOS = CDbl(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                                        Dim strBrId, strprdId, strAcctId As String
                                        strBrId = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("BrID"))
                                        strprdId = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("PrdID"))
                                        strAcctId = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("AcctID"))
                                        Dim dsuser As DataSet = New DataSet()
                                        Dim dscoln As DataSet = New DataSet()
                                        Dim strPrinOs As Double
                                        Dim dsrepayTerm As DataSet
                                        Dim strrepayTerm As String
                                        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                                        objXMLMsg.FuncGetXMLString(xmlstr, dsuser, dscoln, StrErrMsg)
                                        strUsrID = DirectCast(dsuser.Tables(0).Rows(0).Item("evUsrId"), String)
                                        strScrID = DirectCast(dsuser.Tables(0).Rows(0).Item("evMnuId"), String)
                                        strunqdt = DirectCast(dsuser.Tables(0).Rows(0).Item("evDateTime"), String)
                                        strunqdt = Replace(strunqdt, " ", "")
                                        strUnqID = strUsrID + strScrID + strunqdt
                                        strConn = objBConfg.GetCnStr
                                        ' The EFI schedule branch below builds the same key from
                                        ' the same request fields and calls FuncCreateConnection
                                        ' and FuncBeginTransaction with it again.
                                        objDATxn.FuncCreateConnection(strUnqID, strConn)
                                        objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                                        numTenureMths = objDAL.FngetRephTerm(strUnqID, strBrId, strprdId, strAcctId, dtRevDate, ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon"))


                                        numMoratoriumMths = 0
                                        RepayDt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate")
                                    End If
                                    RepayDt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate")

                                End If


                            End If

                        End If
                    End If
                Else
                    ' On the DBM paths numOPrinOS takes RevLnAmt with its decimals, while the row
                    ' value is rounded to a whole number for the response.
                    If strrepaytype = "DBM" And ds.Tables("LON_tAcctSchDetl").Rows(0).Item("Purpose") = "ROIChange" Then
                        numOPrinOS = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt")
                        ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt") = CInt(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))

                    ElseIf strrepaytype = "DBM" And ds.Tables("LON_tAcctSchDetl").Rows(0).Item("Purpose") = "Rephase" Then
                        numOPrinOS = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt")
                        ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt") = CInt(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                    Else
                        ' Every other case rounds the principal with CInt. For DBM with a purpose
                        ' other than ROIChange and Rephase, this rounded amount is what
                        ' FnRepaymentList receives.
                        numOPrinOS = CInt(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                    End If

                End If
                ' Every schedule below is built with zero moratorium months. The moratorium values
                ' set in the purpose branches above do not reach FnRepaymentList.
                numMoratoriumMths = 0
                ' RevDays becomes the day count on every path, replacing any value set in the
                ' purpose branches above.
                numTenureDays = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDays")

                ' ProROI is copied as text. The checks below decide whether it becomes the rate or
                ' zero.
                numROI = ds.Tables("TBLCONTROL").Rows(0).Item("ProROI")

                ' Blank text and zero written as "0", "0.", "0.0" or "0.00" go straight to a zero
                ' rate. Other zero text such as "0.000" reaches the numeric test and becomes 0
                ' there. Non-numeric text throws on that test.
                If numROI <> "" And numROI <> "0.00" And numROI <> "0.0" And numROI <> "0" And numROI <> "0." Then
                    Dim dsCheck1 As New DataSet
                    Dim str1 As String
                    If ds.Tables("TBLCONTROL").Rows(0).Item("ProROI") <> "0.00" Then
                        str1 = ds.Tables("TBLCONTROL").Rows(0).Item("ProROI")
                    End If
                    ' The rate passed on is ProROI in every branch; RevIntVarRate does not change
                    ' it.
                    If numROI > 0 Then
                        If numROI > 0 Then
                            If (ds.Tables("TBLCONTROL").Rows(0).Item("ReOptn") = "Tenure Revision") Then
                                ' strROI is a Double, so the text converts on assignment: "12.5"
                                ' becomes 12.5, and the "0.00" assigned below becomes 0.
                                strROI = numROI
                            Else
                                If (ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevIntVarRate") = "0") Then
                                    strROI = numROI
                                Else
                                    Dim strRevIntVar As Double
                                    strRevIntVar = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevIntVarRate")
                                    strROI = numROI
                                    strRevIntVar = 0
                                End If
                            End If
                        Else
                            strROI = "0.00"
                        End If
                    Else
                        strROI = "0.00"
                    End If
                Else
                    strROI = "0.00"
                End If

                Dim IntParam As String
                ' DirectCast needs IntParam to be a String cell, so DBNull throws here rather than
                ' reaching the blank test below.
                IntParam = DirectCast(ds.Tables("TBLCONTROL").Rows(0).Item("IntParam"), String)
                ' With a blank IntParam both values stay Nothing, so neither the DBM nor the EFI
                ' branch below runs and evOMSplValue is set to Nothing.
                If Not IntParam = "" Then
                    ' strRepayFreq goes to FnRepaymentList as the frequency argument, and
                    ' strIntRepayType chooses between the DBM and EFI schedule branches.
                    strRepayFreq = objIntParam.FnGetFldValue(IntParam, "IntRepayFreq")
                    strIntRepayType = objIntParam.FnGetFldValue(IntParam, "IntRepayType")

                End If

                ' Any RepayDt set in the purpose branches is replaced here, so the test below
                ' depends only on RevDate in the request. CStr of a DBNull cell throws
                ' InvalidCastException.
                RepayDt = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate"))

                If Not RepayDt = "" Then
                    ' The three slots are replaced by the array that FnRepaymentList returns.
                    ReDim strIntRepayFrom(2)
                    Dim objRCal As New DataSet
                    Dim strRet() As String
                    Dim strRepayMonths As String
                    Dim dtM As Integer
                    Dim dty As Integer
                    ' dtM starts as the calendar month of RevDate, and only the DBM
                    ' Rephase/ROIChange path passes it on as that. The other paths start the
                    ' schedule in the month after RevDate.
                    dtM = Month(strNextInstDt)
                    ' dty stays the year of RevDate. For a December RevDate, the paths that add
                    ' one month pass dtM as 13 with that same year.
                    dty = Year(strNextInstDt)
                    ' ScrXmlSchema is set on the calculator object before any FnRepaymentList
                    ' call.
                    objDalRepayment.ScrXmlSchema = _ScrXmlSchema

                    If strIntRepayType = "DBM" Then


                        ' Or evaluates both purpose tests. ROIChange and Rephase share one call
                        ' here, and every other purpose takes the Else, which first opens a
                        ' transaction and calls FngetRephTerm.
                        If (ds.Tables("LON_tAcctSchDetl").Rows(0).Item("Purpose") = "ROIChange" Or ds.Tables("LON_tAcctSchDetl").Rows(0).Item("Purpose") = "Rephase") Then
                            If ds.Tables.Count > 0 Then

                                ' The principal here is the first column of LON_tInstEnt, not
                                ' RevLnAmt, so this depends on that table's column order. The
                                ' tenure comes from RevMonths.
                                numOPrinOS = ds.Tables("LON_tInstEnt").Rows(0).Item(0)
                                numTenureMths = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevMonths")
                                ' FnRepaymentList receives the type, principal, moratorium months
                                ' (0), tenure months, days, rate, frequency, year and month. Its
                                ' result is read as status, schedule XML and a second XML.
                                strIntRepayFrom = objDalRepayment.FnRepaymentList(strIntRepayType, numOPrinOS, numMoratoriumMths, numTenureMths, numTenureDays, strROI, strRepayFreq, dty, dtM)
                            End If
                        Else


                            ' When the IntParam row also gave DBM above, this path passes the
                            ' CInt-rounded RevLnAmt and the original TenureMonths, since no
                            ' earlier branch replaced either.
                            Dim rbrId, rprdId, rAcctID As String
                            rbrId = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("BrID"))
                            rprdId = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("PrdID"))
                            rAcctID = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("AcctID"))
                            Dim dsuser As DataSet = New DataSet()
                            Dim dscoln As DataSet = New DataSet()
                            Dim strPrinOs As Double
                            Dim dsrepayTerm As DataSet
                            Dim strrepayTerm As String
                            Dim result As String
                            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                            objXMLMsg.FuncGetXMLString(xmlstr, dsuser, dscoln, StrErrMsg)
                            strUsrID = DirectCast(dsuser.Tables(0).Rows(0).Item("evUsrId"), String)
                            strScrID = DirectCast(dsuser.Tables(0).Rows(0).Item("evMnuId"), String)
                            strunqdt = DirectCast(dsuser.Tables(0).Rows(0).Item("evDateTime"), String)
                            strunqdt = Replace(strunqdt, " ", "")
                            strUnqID = strUsrID + strScrID + strunqdt
                            strConn = objBConfg.GetCnStr
                            objDATxn.FuncCreateConnection(strUnqID, strConn)
                            objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                            If ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon") = "" Then

                                ' Both TmpRevMon cases make the same FngetRephTerm call with the
                                ' business date and TmpRevMon, and both move dtM to the month
                                ' after RevDate.
                                result = objDAL.FngetRephTerm(strUnqID, rbrId, rprdId, rAcctID, dtRevDate, ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon"))
                                dtM = Month(strNextInstDt) + 1

                            Else
                                result = objDAL.FngetRephTerm(strUnqID, rbrId, rprdId, rAcctID, dtRevDate, ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon"))
                                dtM = Month(strNextInstDt) + 1
                            End If
                            strIntRepayFrom = objDalRepayment.FnRepaymentList(strIntRepayType, numOPrinOS, numMoratoriumMths, numTenureMths, numTenureDays, strROI, strRepayFreq, dty, dtM)

                        End If

                        ' On any result other than "-1", s stays Nothing, RepaySch and RepayTemp
                        ' keep their earlier values, and evOMSplValue is set to Nothing.
                        If strIntRepayFrom(0) = "-1" Then
                            ' dsobj is a member outside this method. Slot 1 must yield a first
                            ' table whose first row holds ShowResult_GrdXml, and slot 2 is
                            ' converted separately into dsresult.
                            dsobj = objthedll.FnXMLToDS(strIntRepayFrom(1), "")
                            dsresult = objthedll.FnXMLToDS(strIntRepayFrom(2), "")
                            ' ShowResult_GrdXml fills RepaySch and the second result fills
                            ' RepayTemp. The dialog script reads the page fields HDNRepaySch and
                            ' HDNRepayTemp.
                            ds.Tables("TBLCONTROL").Rows(0).Item("RepaySch") = dsobj.Tables(0).Rows(0).Item("ShowResult_GrdXml")
                            strRepaySchXml = dsobj.Tables(0).Rows(0).Item("ShowResult_GrdXml")
                            ' RepayTemp holds dsresult serialised by FnXMLInEltFrmt, whereas the
                            ' ROI event stored its result through FnXMLInAttrFrmt.
                            ds.Tables("TBLCONTROL").Rows(0).Item("RepayTemp") = objthedll.FnXMLInEltFrmt(dsresult)
                            s = "&lt;script language='javascript'&gt;" + "var objAdd=new Object(); " + "var argobject=new Object();" + "argobject.strval=document.getElementById('HDNRepayTemp').value; argobject.str=document.getElementById('HDNRepaySch').value; " + " objAdd=window.showModalDialog('/Loans/UL_EMICalculator_MW_Add.aspx',argobject, 'dialogHeight:470px; dialogWidth:750px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');" + "&lt;/script&gt;"

                        End If
                    ElseIf strIntRepayType = "EFI" Then
                        ' For every purpose the EFI schedule branch repeats the key, connection
                        ' and transaction set-up, then calls FngetRephTerm before building the
                        ' schedule.
                        Dim rbrId, rprdId, rAcctID As String
                        rbrId = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("BrID"))
                        rprdId = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("PrdID"))
                        rAcctID = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("AcctID"))
                        Dim dsuser As DataSet = New DataSet()
                        Dim dscoln As DataSet = New DataSet()
                        Dim strPrinOs As Double
                        Dim dsrepayTerm As DataSet
                        Dim strrepayTerm As String
                        Dim result As String
                        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                        objXMLMsg.FuncGetXMLString(xmlstr, dsuser, dscoln, StrErrMsg)
                        strUsrID = DirectCast(dsuser.Tables(0).Rows(0).Item("evUsrId"), String)
                        strScrID = DirectCast(dsuser.Tables(0).Rows(0).Item("evMnuId"), String)
                        strunqdt = DirectCast(dsuser.Tables(0).Rows(0).Item("evDateTime"), String)
                        strunqdt = Replace(strunqdt, " ", "")
                        strUnqID = strUsrID + strScrID + strunqdt
                        strConn = objBConfg.GetCnStr
                        objDATxn.FuncCreateConnection(strUnqID, strConn)
                        objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                        If ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon") = "" Then
                            result = objDAL.FngetRephTerm(strUnqID, rbrId, rprdId, rAcctID, dtRevDate, ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon"))
                            dtM = Month(strNextInstDt) + 1
                        Else
                            result = objDAL.FngetRephTerm(strUnqID, rbrId, rprdId, rAcctID, dtRevDate, ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon"))
                            dtM = Month(strNextInstDt) + 1
                        End If
                        ' On this path the tenure comes from the purpose branches above, and dtM
                        ' is the month after RevDate.
                        strIntRepayFrom = objDalRepayment.FnRepaymentList(strIntRepayType, numOPrinOS, numMoratoriumMths, numTenureMths, numTenureDays, strROI, strRepayFreq, dty, dtM)

                        ' This is handled the same way as the DBM branch: only a "-1" status fills
                        ' RepaySch, RepayTemp and the dialog script.
                        If strIntRepayFrom(0) = "-1" Then
                            dsobj = objthedll.FnXMLToDS(strIntRepayFrom(1), "")
                            dsresult = objthedll.FnXMLToDS(strIntRepayFrom(2), "")
                            ds.Tables("TBLCONTROL").Rows(0).Item("RepaySch") = dsobj.Tables(0).Rows(0).Item("ShowResult_GrdXml")
                            strRepaySchXml = dsobj.Tables(0).Rows(0).Item("ShowResult_GrdXml")
                            ds.Tables("TBLCONTROL").Rows(0).Item("RepayTemp") = objthedll.FnXMLInEltFrmt(dsresult)

                            s = "&lt;script language='javascript'&gt;" + "var objAdd=new Object(); " + "var argobject=new Object();" + "argobject.strval=document.getElementById('HDNRepayTemp').value; argobject.str=document.getElementById('HDNRepaySch').value; " + " objAdd=window.showModalDialog('/Loans/UL_EMICalculator_MW_Add.aspx',argobject, 'dialogHeight:470px; dialogWidth:750px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');" + "&lt;/script&gt;"

                        End If
                    End If

                    ' s is Nothing unless a schedule call returned "-1". In that case evOMSplValue
                    ' is set to Nothing rather than keeping an earlier script.
                    objBSGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", s)


                    FNHideTsk(ds)
                    ' With a repayment date the Rephase event returns here with status "-1",
                    ' whatever the schedule call returned.
                    retArr(0) = "-1"
                    retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                    Return retArr
                Else

                    ' The caption of RepayStDt fills the V001 message parameter.
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, "LON_tInstEnt", "RepayStDt")
                    ' FNReadResource fetches the V001 text for strlang, and FnAssgnMsgParam
                    ' inserts the caption into it.
                    strret1 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, objthedll.FNReadResource("V001", strlang, "MSG"))
                    ' FuncAppendMessage adds the text to StrErrMsg as a VALIDATION message under
                    ' code V001, so it travels in the serialised response.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V001", "VALIDATION", strret1, "")
                    ' No Return follows, so control falls through to the common tail, which
                    ' serialises again and sets slot 0 to "-1". The message reaches the caller
                    ' through StrErrMsg in slot 1.
                    retArr(0) = "0"
                    retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                End If
            End If

#End Region

#Region "Repayment Calculator"


            ' The calculator works out instalment amounts or a revised tenure without building a
            ' schedule. It prepares amount, months and days by repayment type and purpose, reads
            ' the rate from ProROI, then switches on the IntRepayType field.
            If ctrlname = "BTNRepayCalc" And Eventname = "ServerClick" Then
                ' retArr1 receives the array from FnCalcRevTenure or FnCalcRepayments, and only
                ' its slots 0 and 1 are read.
                Dim retArr1 As String() = New String(2) {}
                Dim RepayDt As String
                Dim opnDate, EftDate, TmpDt As Date
                Dim RevDt As Date
                Dim StrRepvAmt As String
                Dim StrRepayfreq As String
                Dim StrRepvAmt1 As String
                Dim StrROI As String
                Dim StrROI1 As String
                Dim StrROI2 As String
                Dim retArr2 As String() = New String(2) {}
                Dim dsRepayment As DataSet
                Dim StrIntFreq As String
                Dim StrRepvDay1 As String
                Dim ROIOptn As String
                Dim numRevmonths1 As Integer
                Dim strACctRoi As String
                Dim StrIntRepayType As String
                Dim RevMonths() As String
                Dim StrRepvAmt2 As String
                Dim numProcFee As Double
                Dim ROImonths As String
                Dim StrRevDt As String
                retArr1 = New String(2) {}

                ' Unlike the other two events, RevDate is parsed with no business-date fallback,
                ' so a blank RevDate throws FormatException here. Clicking the ROI button first
                ' writes the business date into a blank RevDate.
                RevDt = Date.ParseExact(DirectCast(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate"), String), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture)
                opnDate = Date.ParseExact(DirectCast(ds.Tables("LON_tInstEnt").Rows(0).Item("OpeningDt"), String), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture)
                If Not ds.Tables("TBLCONTROL").Rows(0).Item("Emidt") = "" Then
                    EftDate = Date.ParseExact(DirectCast(ds.Tables("TBLCONTROL").Rows(0).Item("Emidt"), String), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture)
                End If
                TmpDt = Date.ParseExact(DirectCast(ds.Tables("TblControl").Rows(0).Item("BusnsDate"), String), "dd-MM-yyyy", System.Globalization.CultureInfo.CurrentCulture)
                ' StrRevDt holds the TmpRevMon text, a month count. It later becomes ROImonths,
                ' the months argument of FnCalcRepayments.
                StrRevDt = DirectCast(ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon"), String)
                dsTmp = objthedll.FnXMLToDS(DirectCast(ds.Tables("TBLCONTROL").Rows(0).Item("IntParam"), String), "")
                StrIntFreq = DirectCast(dsTmp.Tables(0).Rows(0)("IntRepayType"), String)
                If StrIntFreq = "EFI" Then
                    If ds.Tables("LON_tAcctSchDetl").Rows(0).Item("Purpose") = "Rephase" Then
                        If ds.Tables("TBLCONTROL").Rows(0).Item("Emidt") = "" Then
                            ' StrRepvAmt is text holding RevLnAmt rounded by CInt.
                            StrRepvAmt = CInt(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                            StrRepvDay1 = 0
                            StrRevDt = ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon")
                            ' On this path the day count travels in StrRepvAmt1, not in
                            ' StrRepvDay1.
                            StrRepvAmt1 = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDays")
                            RepayDt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate")
                        Else
                            StrRepvAmt = CInt(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                            StrRevDt = ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon")
                            ' This path also copies TmpRevMon into RevMonths on the row, so the
                            ' screen sees the month count used.
                            ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevMonths") = StrRevDt
                            RepayDt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate")
                        End If
                        ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt") = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt")
                    Else
                        ' EMIChange is handled entirely here. It asks for a revised tenure and
                        ' never sets RepayDt.
                        If ds.Tables("LON_tAcctSchDetl").Rows(0).Item("Purpose") = "EMIChange" Then
                            Dim EMI As Double
                            StrRepvAmt = CInt(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                            EMI = ds.Tables("TBLCONTROL").Rows(0).Item("ProROI")
                            ' The first slot of FnCalcRevTenure's result is "-1" on success, and
                            ' the second holds the revised tenure, which is copied to both
                            ' TmpRevMon and RevTenure. On failure only RevTenure is set, to
                            ' "0.00". The value passed as EMI is ProROI.
                            retArr1 = objDalComm.FnCalcRevTenure(strUnqID, StrRepvAmt, EMI, ds.Tables("LON_tAcctSchDetl").Rows(0).Item("EMiNew"))
                            If retArr1(0) <> "-1" Then
                                ds.Tables("TBLCONTROL").Rows(0).Item("RevTenure") = "0.00"
                            Else
                                ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon") = retArr1(1)
                                ds.Tables("TBLCONTROL").Rows(0).Item("RevTenure") = retArr1(1)
                                ' On success EFI shows the new instalment EmiNew next to the
                                ' revised tenure.
                                ds.Tables("TBLCONTROL").Rows(0).Item("EFI") = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("EmiNew")
                            End If

                        Else

                            If ds.Tables("LON_tAcctSchDetl").Rows(0).Item("Purpose") = "ROIChange" Then
                                If ds.Tables("TBLCONTROL").Rows(0).Item("Emidt") = "" Then
                                    StrRepvAmt = CInt(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                                    StrRepvDay1 = 0
                                    StrRevDt = ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon")
                                    StrRepvAmt1 = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDays")
                                    RepayDt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate")
                                Else
                                    ' Both ReOptn cases build the key, open a connection, begin a
                                    ' RepeatableRead transaction and set StrRevDt and RepayDt the
                                    ' same way. They differ only in where the amount comes from.
                                    If ds.Tables("TBLCONTROL").Rows(0).Item("ReOptn") = "Tenure Revision" Then
                                        ' Tenure Revision takes the amount from TotOS in
                                        ' LON_tAcctBaln rather than from RevLnAmt, so that table
                                        ' must carry a row.
                                        StrRepvAmt = ds.Tables("LON_tAcctBaln").Rows(0).Item("TotOS")
                                        Dim strBrId, strprdId, strAcctId As String
                                        strBrId = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("BrID"))
                                        strprdId = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("PrdID"))
                                        strAcctId = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("AcctID"))
                                        Dim dsuser As DataSet = New DataSet()
                                        Dim dscoln As DataSet = New DataSet()
                                        Dim strPrinOs As Double
                                        Dim dsrepayTerm As DataSet
                                        Dim strrepayTerm As String
                                        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                                        objXMLMsg.FuncGetXMLString(xmlstr, dsuser, dscoln, StrErrMsg)
                                        strUsrID = DirectCast(dsuser.Tables(0).Rows(0).Item("evUsrId"), String)
                                        strScrID = DirectCast(dsuser.Tables(0).Rows(0).Item("evMnuId"), String)
                                        strunqdt = DirectCast(dsuser.Tables(0).Rows(0).Item("evDateTime"), String)
                                        strunqdt = Replace(strunqdt, " ", "")
                                        strUnqID = strUsrID + strScrID + strunqdt
                                        strConn = objBConfg.GetCnStr
                                        objDATxn.FuncCreateConnection(strUnqID, strConn)
                                        objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                                        StrRevDt = ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon")
                                        RepayDt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate")
                                    Else
                                        ' Other ReOptn values take RevLnAmt as text with its
                                        ' decimals.
                                        StrRepvAmt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt")
                                        Dim strBrId, strprdId, strAcctId As String
                                        strBrId = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("BrID"))
                                        strprdId = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("PrdID"))
                                        strAcctId = CStr(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("AcctID"))
                                        Dim dsuser As DataSet = New DataSet()
                                        Dim dscoln As DataSet = New DataSet()
                                        Dim strPrinOs As Double
                                        Dim dsrepayTerm As DataSet
                                        Dim strrepayTerm As String
                                        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                                        objXMLMsg.FuncGetXMLString(xmlstr, dsuser, dscoln, StrErrMsg)
                                        strUsrID = DirectCast(dsuser.Tables(0).Rows(0).Item("evUsrId"), String)
                                        strScrID = DirectCast(dsuser.Tables(0).Rows(0).Item("evMnuId"), String)
                                        strunqdt = DirectCast(dsuser.Tables(0).Rows(0).Item("evDateTime"), String)
                                        strunqdt = Replace(strunqdt, " ", "")
                                        strUnqID = strUsrID + strScrID + strunqdt
                                        strConn = objBConfg.GetCnStr
                                        objDATxn.FuncCreateConnection(strUnqID, strConn)
                                        objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                                        StrRevDt = ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon")
                                        RepayDt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate")
                                    End If
                                End If

                            End If

                            ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt") = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt")

                        End If

                    End If
                Else
                    ' On the DBM paths StrRepvAmt keeps the decimals, while the row is rounded
                    ' with CInt, ties to even.
                    If StrIntFreq = "DBM" And ds.Tables("LON_tAcctSchDetl").Rows(0).Item("Purpose") = "ROIChange" Then
                        StrRepvAmt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt")
                        ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt") = CInt(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                        RepayDt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate")
                    ElseIf StrIntFreq = "DBM" And ds.Tables("LON_tAcctSchDetl").Rows(0).Item("Purpose") = "Rephase" Then
                        StrRepvAmt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt")
                        ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt") = CInt(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                        RepayDt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate")
                    Else
                        StrRepvAmt = CInt(ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevLnAmt"))
                    End If
                    ' Every non-EFI path ends with RepayDt equal to RevDate. The parse at the
                    ' start of this event already required RevDate to be filled, so these paths
                    ' always pass the test below.
                    RepayDt = ds.Tables("LON_tAcctSchDetl").Rows(0).Item("RevDate")

                End If

                ' StrROI1 ends as the ProROI text when the rate is positive and "0.00" otherwise.
                ' Both sides of the ReOptn test give the same value.
                StrROI = ds.Tables("TBLCONTROL").Rows(0).Item("ProROI")
                ' ProROI is compared as a number, so it must be numeric text. A blank value throws
                ' InvalidCastException here, while zero or a negative rate becomes "0.00".
                If StrROI > 0 Then
                    If StrROI > 0 Then
                        If (ds.Tables("TBLCONTROL").Rows(0).Item("ReOptn") = "Tenure Revision") Then
                            StrROI1 = StrROI
                        Else
                            StrROI1 = StrROI
                        End If
                    Else
                        StrROI1 = "0.00"
                    End If
                Else
                    StrROI1 = "0.00"
                End If

                Dim objDalRepayment As ClsDAL_RepayCalc
                ' StrIntRepayType receives the IntRepayFreq field and StrIntFreq receives the
                ' IntRepayType field. The branches below switch on StrIntFreq and pass
                ' StrIntRepayType last to FnCalcRepayments.
                StrIntRepayType = ObjIntParam.FnGetFldValue(DirectCast(ds.Tables("TBLCONTROL").Rows(0).Item("IntParam"), String), "IntRepayFreq")
                StrIntFreq = ObjIntParam.FnGetFldValue(DirectCast(ds.Tables("TBLCONTROL").Rows(0).Item("IntParam"), String), "IntRepayType")

                ' RepayDt is never assigned on the EFI EMIChange path. Nothing compares equal to "" in
                ' Visual Basic, so that purpose always ends in the EMIChange branch at the bottom
                ' without calling FnCalcRepayments.
                If Not RepayDt = "" Then
                    Dim dsrevTerm As DataSet = New DataSet()
                    Dim strBrId, strprdId, strAcctId As String
                    ROImonths = StrRevDt
                    ' EMIFR, EFI and DBM each split on conEMI. Any other IntRepayType skips all
                    ' three, so no calculation runs and the tail serialises ds as the steps above
                    ' left it.
                    If StrIntFreq = "EMIFR" Then
                        ' With conEMI "Y" the current instalment CurrEMI is kept and the tenure is
                        ' recalculated. Otherwise the instalments are recalculated over ROImonths.
                        If ds.Tables("LON_tAcctSchDetl").Rows(0).Item("conEMI") = "Y" Then

                            ' FnCalcRevTenure gets the key, the amount text, the rate text and
                            ' CurrEMI. On success the new tenure is copied into TmpRevMon and
                            ' RevTenure, and CurrEMI into EFI.
                            retArr1 = objDalComm.FnCalcRevTenure(strUnqID, StrRepvAmt, StrROI1, ds.Tables("TBLCONTROL").Rows(0).Item("CurrEMI"))
                            If retArr1(0) <> "-1" Then
                                ds.Tables("TBLCONTROL").Rows(0).Item("RevTenure") = "0.00"
                            Else
                                ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon") = retArr1(1)
                                ds.Tables("TBLCONTROL").Rows(0).Item("RevTenure") = retArr1(1)
                                ds.Tables("TBLCONTROL").Rows(0).Item("EFI") = ds.Tables("TBLCONTROL").Rows(0).Item("CurrEMI")
                            End If
                        Else

                            ' The third and fifth arguments hold 0 and RevDays on the EFI Rephase
                            ' and ROIChange paths without Emidt. On every other path both stay
                            ' Nothing.
                            retArr1 = objDalComm.FnCalcRepayments(StrIntFreq, StrRepvAmt, StrRepvDay1, ROImonths, StrRepvAmt1, StrROI1, StrIntRepayType)

                            ' The amounts are read from TBLRPYDET in slot 1's XML whatever slot 0
                            ' holds, so that table must come back with a first row.
                            dsRepayment = objthedll.FnXMLToDS(retArr1(1), "")

                            FnTaskGroup(ds, "LBLPrinRepayamt", "n", "n", "y", "y", "n")
                            FnTaskGroup(ds, "LBLEFI", "n", "n", "y", "y", "n")
                            FnTaskGroup(ds, "LBLFirstmonInstAmt", "y", "y", "y", "n", "n")
                            FnTaskGroup(ds, "LBLRestMonInstAmt", "y", "y", "y", "n", "n")
                            ' NaN or INF in the first TBLRPYDET column shows 0.00 in both amounts
                            ' instead of converting them. Math.Round to two places rounds ties to
                            ' even, so 0.125 becomes 0.12.
                            If dsRepayment.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" And dsRepayment.Tables("TBLRPYDET").Rows(0)(0) <> "INF" Then
                                ' Once the NaN and INF cases are excluded, IstRpyMntAmt and
                                ' RestRpyMntAmt must be numeric text, since CDbl throws on
                                ' anything else.
                                ds.Tables("TBLCONTROL").Rows(0).Item("FirstmonInstAmt") = Math.Round(CDbl(dsRepayment.Tables("TBLRPYDET").Rows(0)("IstRpyMntAmt")), 2)
                                ds.Tables("TBLCONTROL").Rows(0).Item("RestMonInstAmt") = Math.Round(CDbl(dsRepayment.Tables("TBLRPYDET").Rows(0)("RestRpyMntAmt")), 2)

                            Else
                                ds.Tables("TBLCONTROL").Rows(0).Item("FirstmonInstAmt") = "0.00"
                                ds.Tables("TBLCONTROL").Rows(0).Item("RestMonInstAmt") = "0.00"
                            End If

                            retArr(0) = "-1"
                            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        End If
                    ElseIf StrIntFreq = "EFI" Then
                        If ds.Tables("LON_tAcctSchDetl").Rows(0).Item("conEMI") = "Y" Then

                            ' The EFI case with conEMI "Y" makes the same revised-tenure call as
                            ' EMIFR and copies the results the same way.
                            retArr1 = objDalComm.FnCalcRevTenure(strUnqID, StrRepvAmt, StrROI1, ds.Tables("TBLCONTROL").Rows(0).Item("CurrEMI"))
                            If retArr1(0) <> "-1" Then
                                ds.Tables("TBLCONTROL").Rows(0).Item("RevTenure") = "0.00"
                            Else
                                ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon") = retArr1(1)

                                ds.Tables("TBLCONTROL").Rows(0).Item("RevTenure") = retArr1(1)

                                ds.Tables("TBLCONTROL").Rows(0).Item("EFI") = ds.Tables("TBLCONTROL").Rows(0).Item("CurrEMI")
                            End If
                        Else
                            retArr1 = objDalComm.FnCalcRepayments(StrIntFreq, StrRepvAmt, StrRepvDay1, ROImonths, StrRepvAmt1, StrROI1, StrIntRepayType)

                            dsRepayment = objthedll.FnXMLToDS(retArr1(1), "")

                            FnTaskGroup(ds, "LBLPrinRepayamt", "y", "y", "y", "y", "n")
                            FnTaskGroup(ds, "LBLFirstmonInstAmt", "n", "n", "y", "y", "n")
                            FnTaskGroup(ds, "LBLRestMonInstAmt", "n", "n", "y", "y", "n")
                            If dsRepayment.Tables("TBLRPYDET").Rows(0)(0) <> "INF" And dsRepayment.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" Then
                                ' EFI shows only the first-month amount, rounded to two places.
                                ' RestRpyMntAmt is not read on this path.
                                ds.Tables("TBLCONTROL").Rows(0).Item("EFI") = Math.Round(CDbl(dsRepayment.Tables("TBLRPYDET").Rows(0)("IstRpyMntAmt")), 2)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0).Item("EFI") = "0.00"
                            End If
                            retArr(0) = "-1"
                            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        End If
                    ElseIf StrIntFreq = "DBM" Then
                        If ds.Tables("LON_tAcctSchDetl").Rows(0).Item("conEMI") = "Y" Then
                            'Call Tenure decrease function
                            strUsrID = dscoln.Tables(0).Rows(0).Item("evUsrId")
                            strScrID = dscoln.Tables(0).Rows(0).Item("evMnuId")
                            strunqdt = dscoln.Tables(0).Rows(0).Item("evDateTime")
                            strunqdt = Replace(strunqdt, " ", "")
                            strUnqID = strUsrID + strScrID + strunqdt

                            retArr1 = objDalComm.FnCalcRevTenure(strUnqID, StrRepvAmt, StrROI1, ds.Tables("TBLCONTROL").Rows(0).Item("CurrEMI"))
                            If retArr1(0) <> "-1" Then
                                ds.Tables("TBLCONTROL").Rows(0).Item("RevTenure") = "0.00"
                            Else
                                ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon") = retArr1(1)
                                ds.Tables("TBLCONTROL").Rows(0).Item("RevTenure") = retArr1(1)
                                ds.Tables("TBLCONTROL").Rows(0).Item("EFI") = ds.Tables("TBLCONTROL").Rows(0).Item("CurrEMI")
                            End If

                        Else
                            StrRevDt = ds.Tables("TBLCONTROL").Rows(0).Item("TmpRevMon")
                            retArr1 = objDalComm.FnCalcRepayments(StrIntFreq, StrRepvAmt, StrRepvDay1, ROImonths, StrRepvAmt1, StrROI1, StrIntRepayType)

                            dsRepayment = objthedll.FnXMLToDS(retArr1(1), "")

                            FnTaskGroup(ds, "LBLEFI", "y", "y", "y", "y", "n")
                            FnTaskGroup(ds, "LBLFirstmonInstAmt", "y", "n", "y", "y", "n")
                            FnTaskGroup(ds, "LBLRestMonInstAmt", "y", "n", "y", "y", "n")
                            If dsRepayment.Tables("TBLRPYDET").Rows(0)(0) <> "INF" And dsRepayment.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" Then
                                ' For DBM the first-month amount becomes PrinRepayamt, rounded to
                                ' two places with ties to even, and NaN or INF gives "0.00".
                                ds.Tables("TBLCONTROL").Rows(0).Item("PrinRepayamt") = Math.Round(CDbl(dsRepayment.Tables("TBLRPYDET").Rows(0)("IstRpyMntAmt")), 2)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0).Item("PrinRepayamt") = "0.00"
                            End If
                            retArr(0) = "-1"
                            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        End If
                    End If
                Else
                    ' Besides EMIChange, EFI purposes other than Rephase, EMIChange and ROIChange
                    ' also leave RepayDt as Nothing and land here, where they get the V001
                    ' message. A blank RevDate never reaches this point, because the parse at the
                    ' start of the event throws first.
                    If ds.Tables("LON_tAcctSchDetl").Rows(0).Item("Purpose") = "EMIChange" Then
                        retArr(0) = "-1"
                        retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    Else
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, "LON_tInstEnt", "RepayStDt")
                        strret1 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, objthedll.FNReadResource("V001", strlang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V001", "VALIDATION", strret1, "")
                        ' As on the Rephase path, no Return follows. The tail below sets slot 0 to
                        ' "-1", and the V001 text travels in StrErrMsg.
                        retArr(0) = "0"
                        retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                    End If
                End If
            End If

#End Region

            ' Events other than the three buttons finish here, as do the calculator paths and the
            ' Rephase path without a repayment date.
            FNHideTsk(ds)
            ' This overwrites slot 0 on every path that reaches it, including those that set "0"
            ' above, and serialises ds again after FNHideTsk.
            retArr(0) = "-1"
            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return retArr
        Catch ex As Exception
            ' The rethrow keeps the original stack trace, and the rollback in Finally still runs
            ' before the exception leaves the method.
            Throw
        Finally
            ' This rollback runs on every exit, including the early Returns and the success paths,
            ' so nothing begun under strUnqID in this method is committed here; the handler only
            ' reads and recalculates.
            objDATxn.FuncRollbackTransaction(strUnqID)
        End Try

    End Function

#End Region


End Class
