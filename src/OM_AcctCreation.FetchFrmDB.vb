' Loads an account-entry screen for one of several operation tags and returns it as XML with
' derived fields, rates, task names and control flags filled in. The request is parsed into the
' shared ds dataset and the ColnEntVar session collection, a connection keyed by a per-request ID
' is opened, and the product group, tenure and interest-deviation settings are fetched first.
' Screens LS11, LS14 and LS15 go through their own Select on the operation tag and return early;
' every other screen goes through a second, similar Select. On the "-1" status both paths add
' record-status and description values; both then restore the control key and serialize ds, and
' Finally closes the connection on every exit.
#Region " Namespaces used "
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Math
Imports System.Data.Sql
Imports System.Object
Imports System.ValueType
Imports System.Xml.Serialization
Imports System.DateTime
Imports System.Globalization.CultureInfo
Imports System.Runtime.InteropServices
Imports WELNONO
Imports WELNONOFRW
Imports BL_LOANS
Imports DAL_LOANS
Imports DAL_BRS
#End Region
Partial Public Class OM_AcctCreation

    ''' <summary>
    ''' Returns a string array whose element 1 holds the rebuilt screen XML and whose element 0
    ''' holds the status. That status is "0" when the last validation did not return "-1". Otherwise
    ''' it is "-1", or, for tags that fetch description fields, whatever FnGetDescFld returned.
    ''' Values such as strScrID, strUID, strPrdID and strUnqID are stored in class-level fields
    ''' rather than locals, so they stay set after the call returns.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverRide As Boolean = False) As String()
        Dim dsPrd As DataSet
        Dim dsTenor As DataSet
        Dim dscharge As DataSet
        Dim dsAppr As DataSet
        Dim dsDescFld As DataSet
        Dim dsPurpose As DataSet
        Dim dsIntDevParamRet As DataSet
        ' FltLODIntDev and FltLocalusrrate are the two addends of the LOD net-rate sum, and they
        ' are assigned only on LOD branches. The date locals are used only to build the expiry
        ' date of a new record.
        Dim FltLODIntDev As Double
        Dim FltLocalusrrate As Double
        Dim dtMonthDt As Date
        Dim dtDayDt As Date
        Dim dtexpirydt As Date
        Dim strGetLIEN As String()
        Dim strIntParam As String
        Dim strInst As String
        Dim stringPrm As String

        Dim RatOfIntAll As String()
        Dim LODIntDevPer As String()
        Dim FnNETROI As String()

        Dim ds1 As DataSet
        Dim Dsgrid As DataSet
        Dim dstemp As DataSet
        Dim j As Integer

        ' Each result array has three slots (upper bound 2), and this method reads or writes only
        ' indices 0 and 1. If the operation tag matches no Case, strGetLIEN keeps these empty
        ' slots, and the Nothing in element 0 compares unequal to "-1", so the call ends with
        ' status "0".
        strGetLIEN = New String(2) {}
        RatOfIntAll = New String(2) {}
        LODIntDevPer = New String(2) {}
        FnNETROI = New String(2) {}

        ' Every dataset starts empty so the Finally block can clear them all. dsTenor.Tables(0) is
        ' read only under JL, DL or CCR tests, the same groups for which it is loaded below. The
        ' LOD group therefore never touches the empty tenure dataset.
        dsTenor = New DataSet()
        dsPrd = New DataSet()
        dsIntDevParamRet = New DataSet()
        dscharge = New DataSet()
        dsPurpose = New DataSet()
        dstemp = New DataSet()
        dsDescFld = New DataSet()
        dsAppr = New DataSet()
        Dsgrid = New DataSet()

        Try
            ' Parses the request into ds (the screen tables) and ColnEntVar (the session values)
            ' against XMLSchema, and every read below depends on it running first. The same call
            ' is repeated after each validation and FnView, so ds then holds the reply rather than
            ' the raw request.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
            ' The business date stays local: it is passed to every rate lookup and becomes the
            ' default sanction, value and processing date for a new record.
            Dim strBusnsDt As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("OprBrID"))
            strBrID = CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("BrID"))
            strPrdID = CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID"))
            ' Joins user, screen and log timestamp into the per-request key. This key opens the
            ' connection, is the first argument of every data-access call, and must be the value
            ' that reaches FuncCloseConnection in Finally.
            strUnqID = strUID + strScrID + strLogDt
            ' Builds the record key as branch, product and account joined by pipes. For example,
            ' branch B1, product P1 and account A1 give "B1|P1|A1". This key is passed to the
            ' unauthorised-record and record-status calls and is written into TBLCONTROL for DL
            ' and CCR products.
            strScrMVal = ds.Tables("LON_tInstEnt").Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID") + "|"
            strScrMVal += ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")
            ' The control key is captured here, before any validation reply refills ds. It is
            ' written back just before serialization on both result branches.
            strKeyID = CStr(ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
            'Retriving Connection string from application configuration
            strConn = objBbkConfig.GetCnStr
            'Creating Connection
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' The auto-generation purpose reply is fetched up front but parsed only where a new
            ' account number is generated; its first table must carry an AutoGenPurp column.
            strPurpose = objDAL.FunGetAutoGenPurp(strUnqID, strPrdID)
            strGroupID = objDAL.FnFetchGroupID(strUnqID, strScrID)
            ' The first row of this group reply decides the whole flow. Its GroupID (JL, DL, CCR
            ' or LOD) selects which tasks, rate lookups, label flags and task names apply.
            dsPrd = objTDll.FnXMLToDS(strGroupID(1), "")
            ' Tenure settings are loaded only for JL, DL and CCR. Their PerdAllowOverride flag and
            ' loan-period values are read later under the same group tests.
            If dsPrd.Tables(0).Rows(0).Item("GroupID") = "JL" Or dsPrd.Tables(0).Rows(0).Item("GroupID") = "DL" Or dsPrd.Tables(0).Rows(0).Item("GroupID") = "CCR" Then
                strTenure = objDAL.FnTenure(strUnqID, strPrdID)
                dsTenor = objTDll.FnXMLToDS(strTenure(1), "")
            End If
            ' The IsIntDev flag from this reply is combined with the group, and for JL, DL and CCR
            ' also with PerdAllowOverride, to choose the evTaskName written into the session.
            strIntDiv = objDAL.FnIntDiv(strUnqID, strPrdID)
            dsIntDevParamRet = objTDll.FnXMLToDS(strIntDiv(1), "")
            ' For DL and CCR, the pipe-joined record key and the menu ID are put into the control
            ' table so they travel back with the serialized screen.
            If dsPrd.Tables(0).Rows(0).Item("GroupID") = "DL" Or dsPrd.Tables(0).Rows(0).Item("GroupID") = "CCR" Then
                'Adding ScrMVal to Control Table
                ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMVal
                'Adding MnuID to Control Table
                ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = strMnuID
            End If
            ' LS11, LS14 and LS15 take a separate path that ends with its own Return, so the
            ' Select after this If runs only for other screens. Within this path, only the tags N,
            ' M, G, V, U and H trigger validation.
            If strScrID = "LS11" Or strScrID = "LS14" Or strScrID = "LS15" Then
                Select Case strOPRTN
                    Case "N"
                        ' Key-field validation runs first and its reply is merged into ds. Only a
                        ' "-1" status lets the record be loaded through FnView, and only a second
                        ' "-1" from FnView lets the derived fields be filled.
                        strGetLIEN = objBL.FnKeyFieldValdtion(strUnqID, strXml)
                        objXMLMsg.FuncGetXMLString(strGetLIEN(1), ColnEntVar, ds, strErrMsg, XMLSchema)

                        If strGetLIEN(0) = "-1" Then
                            'Cheking the validation based the accNo, BrId and PrdId
                            strGetLIEN = FnView(strUnqID, strXml)
                            ' FnView's reply replaces ds again. The tests below therefore read the
                            ' loaded record's values, such as JLOptionChg and IntParam, not the
                            ' request's.
                            objXMLMsg.FuncGetXMLString(strGetLIEN(1), ColnEntVar, ds, strErrMsg, XMLSchema)
                            If strGetLIEN(0) = "-1" Then
                                ' The purpose reply is parsed here so its AutoGenPurp value can
                                ' drive FuncGenCode for the branch in strBrID.
                                dsPurpose = objTDll.FnXMLToDS(strPurpose(1), "")
                                ' The generated number goes to TBLCONTROL.NewAccountID, and AcctID
                                ' is left untouched; the opened account becomes OldAcctID.
                                ds.Tables("TBLCONTROL").Rows(0).Item("NewAccountID") = FuncGenCode(strUnqID, CStr(dsPurpose.Tables(0).Rows(0).Item("AutoGenPurp")), strBrID)
                                ds.Tables("LON_tInstEnt").Rows(0).Item("OldAcctID") = ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")
                                ' JL records pick their task set from JLOptionChg. Any value other
                                ' than Indi or Cons assigns nothing. The group is read here by
                                ' column position 0, while other tests read the GroupID column by
                                ' name; the two agree only when GroupID is the reply's first
                                ' column.
                                If dsPrd.Tables(0).Rows(0)(0) = "JL" Then
                                    If ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Indi" Then
                                        FnAssignTask(ds, "Indi")
                                    ElseIf ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Cons" Then
                                        FnAssignTask(ds, "Cons")
                                    End If
                                End If
                                ' For DL and CCR, the repayment type is read from the IntParam
                                ' string. When it is EFIFR, the installment label gets flags
                                ' y,n,y,y,n and the first-month and rest-month labels get
                                ' y,y,y,n,n. For any other type, the second and fourth flags are
                                ' swapped on all three labels. An empty IntParam skips every call
                                ' and leaves the labels as received.
                                If (dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR") Then
                                    strIntParam = ds.Tables("TBLCONTROL").Rows(0).Item("IntParam")
                                    If strIntParam <> "" Then
                                        strInst = ObjIntParam.FnGetFldValue(strIntParam, "IntRepayType")
                                        If strInst = "EFIFR" Then
                                            FnTaskGroup(ds, "LBLInstallmentAmount", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                            FnTaskGroup(ds, "LBLFirstMonInst", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                            FnTaskGroup(ds, "LBLRestMonthInst", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                        Else
                                            FnTaskGroup(ds, "LBLInstallmentAmount", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                            FnTaskGroup(ds, "LBLFirstMonInst", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                            FnTaskGroup(ds, "LBLRestMonthInst", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                        End If
                                    End If

                                End If

                                ' ROI is written for all four groups. JL, DL and CCR get a rate
                                ' from FnGetROI, driven by the record's tenure months and days,
                                ' sanction amount, variance type, variance rate and special-rate
                                ' ID, with "0" as the fourth argument. LOD gets a net rate from
                                ' the branch below.
                                If dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Or dsPrd.Tables(0).Rows(0)(0) = "JL" Then
                                    RatOfIntAll = ObjIntParam.FnGetROI(strUnqID, strPrdID, strBusnsDt, "0", CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("TenureMonths")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("TenureDays")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionAmt")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVariance")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVarRate")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("SplRateID")))
                                    ' The string status is compared with the integer -1, so Visual
                                    ' Basic converts it to a number first. A non-numeric status
                                    ' would raise a cast exception, which propagates through the
                                    ' Catch. Any numeric status other than -1 stores "0.00".
                                    If RatOfIntAll(0) = -1 Then
                                        dstemp = objTDll.FnXMLToDS(RatOfIntAll(1), "")
                                        If dstemp.Tables.Count > 0 Then
                                            ' ROI receives the whole reply dataset as formatted by
                                            ' FnXMLInAttrFrmt, not a single number. An empty reply
                                            ' with no tables stores the text "0.00" instead.
                                            ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = objTDll.FnXMLInAttrFrmt(dstemp)
                                        Else
                                            ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                        End If
                                    Else
                                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                    End If
                                ElseIf dsPrd.Tables(0).Rows(0)(0) = "LOD" Then
                                    LODIntDevPer = objDAL.FnGetLODIntDev(strUnqID, strPrdID)
                                    If LODIntDevPer(0) = -1 Then
                                        dstemp = objTDll.FnXMLToDS(LODIntDevPer(1), "")
                                        If dstemp.Tables.Count > 0 Then
                                            ' CDbl raises an exception if LODIntDev is DBNull or
                                            ' not numeric, and that exception leaves the method
                                            ' after the connection is closed.
                                            FltLODIntDev = CDbl(dstemp.Tables(0).Rows(0).Item("LODIntDev"))
                                            If ds.Tables("TBLCONTROL").Rows(0).Item("LODGrid_GrdXml") <> "" Then
                                                ds1 = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("LODGrid_GrdXml"), "")
                                                If ds1.Tables.Count > 0 Then
                                                    FltLocalusrrate = CDbl(ds1.Tables(0).Rows(0).Item("DepInterestRate"))
                                                Else
                                                    ' CDbl("0.00") yields 0, so without a grid the net
                                                    ' rate equals the product deviation alone.
                                                    FltLocalusrrate = CDbl("0.00")
                                                End If
                                            Else
                                                FltLocalusrrate = CDbl("0.00")
                                            End If
                                            Dim FloatNETROI As Double
                                            FloatNETROI = FltLODIntDev + FltLocalusrrate
                                            If FloatNETROI > 0.0 Then
                                                ' The variance rate is converted with CDbl here,
                                                ' while FnGetROI receives it as a string. A blank
                                                ' IntVarRate therefore raises a cast exception only
                                                ' on this LOD path.
                                                FnNETROI = objDAL.FnGetNETROI(strUnqID, strPrdID, strBusnsDt, FloatNETROI, CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVariance")), CDbl(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVarRate")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("SplRateID")))
                                                If FnNETROI(0) = -1 Then
                                                    Dsgrid = objTDll.FnXMLToDS(FnNETROI(1), "")
                                                    If Dsgrid.Tables.Count > 0 Then
                                                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = objTDll.FnXMLInAttrFrmt(Dsgrid)
                                                    Else
                                                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                                    End If
                                                Else
                                                    ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                                End If
                                            Else
                                                ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                            End If
                                        Else
                                            ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                        End If
                                    Else
                                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                    End If
                                End If
                                ' For JL, DL and CCR, the task name is a two-by-two choice on
                                ' PerdAllowOverride and IsIntDev, giving four names. A value other
                                ' than Y or N in either flag leaves evTaskName unchanged.
                                If dsPrd.Tables(0).Rows(0)(0) = "JL" Or dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Then
                                    If dsTenor.Tables(0).Rows(0)("PerdAllowOverride") = "Y" Then
                                        If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAOYINTDIVY")
                                        ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAOYINTDIVN")
                                        End If
                                    ElseIf dsTenor.Tables(0).Rows(0)("PerdAllowOverride") = "N" Then
                                        If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAONINTDIVY")
                                        ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAONINTDIVN")
                                        End If
                                    End If
                                End If

                                ' LOD has no tenure settings, so its task name depends on IsIntDev
                                ' alone, and again only Y or N change it.
                                If dsPrd.Tables(0).Rows(0)("GroupID") = "LOD" Then
                                    If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDINTDIVY")
                                    ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDINTDIVN")
                                    End If
                                End If

                            End If
                        End If

                        'Approval check
                        Dim app As String
                        ' The approval check runs whether or not validation succeeded. When
                        ' FnChkApprl returns "1" or "2" and the tag is not V or G, it sets
                        ' BlnSenModify, disables the whole screen, clears the task name chosen
                        ' above and assigns a group-specific task. This block must stay after the
                        ' task-name selection, or its cleared name would be overwritten. In this N
                        ' case the inner tag test always passes.
                        app = FnChkApprl(ds, strUnqID, strOPRTN)
                        If app = "1" Or app = "2" Then
                            If strOPRTN <> "V" And strOPRTN <> "G" Then
                                BlnSenModify = True
                                If dsPrd.Tables(0).Rows(0)("GroupID") = "JL" Then
                                    ds.Tables("TBLCONTROLDEF").Rows(0)("DisableAll") = "Y"
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "")
                                    FnAssignTask(ds, "JLSenModify")

                                ElseIf dsPrd.Tables(0).Rows(0)("GroupID") = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Then
                                    ds.Tables("TBLCONTROLDEF").Rows(0)("DisableAll") = "Y"
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "")
                                    FnAssignTask(ds, "DLSenModify")
                                ElseIf dsPrd.Tables(0).Rows(0)("GroupID") = "LOD" Then
                                    ds.Tables("TBLCONTROLDEF").Rows(0)("DisableAll") = "Y"
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "")
                                    FnAssignTask(ds, "LODSenModify")
                                End If
                            End If
                        End If
                    ' Modify and G reuse the new-record steps but neither generate an account
                    ' number nor copy OldAcctID. The approval block at the end of this case
                    ' changes the screen only for M, because its inner test excludes G.
                    Case "M", "G"
                        strGetLIEN = objBL.FnKeyFieldValdtion(strUnqID, strXml)
                        ' As for N, the validator's reply is merged into ds before its status is
                        ' checked. A failed validation therefore still returns the validator's
                        ' messages in the serialized screen.
                        objXMLMsg.FuncGetXMLString(strGetLIEN(1), ColnEntVar, ds, strErrMsg, XMLSchema)

                        If strGetLIEN(0) = "-1" Then
                            'Cheking the validation based the accNo, BrId and PrdId
                            strGetLIEN = FnView(strUnqID, strXml)
                            objXMLMsg.FuncGetXMLString(strGetLIEN(1), ColnEntVar, ds, strErrMsg, XMLSchema)
                            If strGetLIEN(0) = "-1" Then
                                ' The JL task assignment is identical to the new-record path and
                                ' depends only on the JLOptionChg value carried by the loaded
                                ' record.
                                If dsPrd.Tables(0).Rows(0)(0) = "JL" Then
                                    If ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Indi" Then
                                        FnAssignTask(ds, "Indi")
                                    ElseIf ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Cons" Then
                                        FnAssignTask(ds, "Cons")
                                    End If
                                End If

                                ' The repayment-label flag sets are the same as for new records:
                                ' modify and G keep y as the first flag on all three labels.
                                If (dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR") Then
                                    strIntParam = ds.Tables("TBLCONTROL").Rows(0).Item("IntParam")
                                    If strIntParam <> "" Then
                                        strInst = ObjIntParam.FnGetFldValue(strIntParam, "IntRepayType")
                                        If strInst = "EFIFR" Then
                                            FnTaskGroup(ds, "LBLInstallmentAmount", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                            FnTaskGroup(ds, "LBLFirstMonInst", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                            FnTaskGroup(ds, "LBLRestMonthInst", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                        Else
                                            FnTaskGroup(ds, "LBLInstallmentAmount", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                            FnTaskGroup(ds, "LBLFirstMonInst", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                            FnTaskGroup(ds, "LBLRestMonthInst", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                        End If
                                    End If

                                End If

                                ' The rate is looked up again on every modify or G fetch. ROI in
                                ' the returned screen therefore comes from this lookup for the
                                ' business date and overwrites any ROI the reply carried.
                                If dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Or dsPrd.Tables(0).Rows(0)(0) = "JL" Then
                                    RatOfIntAll = ObjIntParam.FnGetROI(strUnqID, strPrdID, strBusnsDt, "0", CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("TenureMonths")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("TenureDays")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionAmt")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVariance")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVarRate")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("SplRateID")))
                                    If RatOfIntAll(0) = -1 Then
                                        dstemp = objTDll.FnXMLToDS(RatOfIntAll(1), "")
                                        If dstemp.Tables.Count > 0 Then
                                            ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = objTDll.FnXMLInAttrFrmt(dstemp)
                                        Else
                                            ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                        End If
                                    Else
                                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                    End If
                                ElseIf dsPrd.Tables(0).Rows(0)(0) = "LOD" Then
                                    ' Only row 0 of the LOD grid is read. When the grid holds
                                    ' several deposit rows, the rates of the other rows do not
                                    ' affect the net rate.
                                    LODIntDevPer = objDAL.FnGetLODIntDev(strUnqID, strPrdID)
                                    If LODIntDevPer(0) = -1 Then
                                        dstemp = objTDll.FnXMLToDS(LODIntDevPer(1), "")
                                        If dstemp.Tables.Count > 0 Then
                                            FltLODIntDev = CDbl(dstemp.Tables(0).Rows(0).Item("LODIntDev"))

                                            If ds.Tables("TBLCONTROL").Rows(0).Item("LODGrid_GrdXml") <> "" Then
                                                ds1 = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("LODGrid_GrdXml"), "")
                                                If ds1.Tables.Count > 0 Then
                                                    FltLocalusrrate = CDbl(ds1.Tables(0).Rows(0).Item("DepInterestRate"))
                                                Else
                                                    FltLocalusrrate = CDbl("0.00")
                                                End If
                                            Else
                                                FltLocalusrrate = CDbl("0.00")
                                            End If
                                            Dim FloatNETROI As Double
                                            FloatNETROI = FltLODIntDev + FltLocalusrrate
                                            ' The sum must be strictly positive; a total of
                                            ' exactly 0 skips FnGetNETROI and stores "0.00".
                                            If FloatNETROI > 0.0 Then
                                                FnNETROI = objDAL.FnGetNETROI(strUnqID, strPrdID, strBusnsDt, FloatNETROI, CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVariance")), CDbl(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVarRate")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("SplRateID")))
                                                If FnNETROI(0) = -1 Then
                                                    Dsgrid = objTDll.FnXMLToDS(FnNETROI(1), "")
                                                    If Dsgrid.Tables.Count > 0 Then
                                                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = objTDll.FnXMLInAttrFrmt(Dsgrid)
                                                    Else
                                                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                                    End If
                                                Else
                                                    ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                                End If
                                            Else
                                                ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                            End If

                                        Else
                                            ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                        End If

                                    Else
                                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                    End If
                                End If
                                ' Modify and G use the same four task names as new records, chosen
                                ' by the same override and deviation flags.
                                If dsPrd.Tables(0).Rows(0)(0) = "JL" Or dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Then
                                    If dsTenor.Tables(0).Rows(0)("PerdAllowOverride") = "Y" Then
                                        If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAOYINTDIVY")
                                        ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAOYINTDIVN")
                                        End If
                                    ElseIf dsTenor.Tables(0).Rows(0)("PerdAllowOverride") = "N" Then
                                        If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAONINTDIVY")
                                        ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAONINTDIVN")
                                        End If
                                    End If
                                End If

                                If dsPrd.Tables(0).Rows(0)("GroupID") = "LOD" Then
                                    If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDINTDIVY")
                                    ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDINTDIVN")
                                    End If
                                End If

                            End If
                        End If

                        'Approval check
                        Dim app As String
                        ' Here G is filtered out by the inner tag test. Only M can switch the
                        ' screen into the disabled state with BlnSenModify set.
                        app = FnChkApprl(ds, strUnqID, strOPRTN)
                        If app = "1" Or app = "2" Then
                            If strOPRTN <> "V" And strOPRTN <> "G" Then
                                BlnSenModify = True
                                If dsPrd.Tables(0).Rows(0)("GroupID") = "JL" Then
                                    ds.Tables("TBLCONTROLDEF").Rows(0)("DisableAll") = "Y"
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "")
                                    FnAssignTask(ds, "JLSenModify")

                                ElseIf dsPrd.Tables(0).Rows(0)("GroupID") = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Then
                                    ds.Tables("TBLCONTROLDEF").Rows(0)("DisableAll") = "Y"
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "")
                                    FnAssignTask(ds, "DLSenModify")
                                ElseIf dsPrd.Tables(0).Rows(0)("GroupID") = "LOD" Then
                                    ds.Tables("TBLCONTROLDEF").Rows(0)("DisableAll") = "Y"
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "")
                                    FnAssignTask(ds, "LODSenModify")
                                End If
                            End If
                        End If
                    ' View, U and H share one path. JL records get a view-specific or H/U-specific
                    ' task by JLOptionChg, the DL/CCR repayment labels are set only for U, and
                    ' task names come from the set with the VUH prefix. No rate lookup runs here,
                    ' so ROI is whatever the FnView reply put into ds.
                    Case "V", "U", "H"
                        strGetLIEN = objBL.FnKeyFieldValdtion(strUnqID, strXml)
                        objXMLMsg.FuncGetXMLString(strGetLIEN(1), ColnEntVar, ds, strErrMsg, XMLSchema)

                        If strGetLIEN(0) = "-1" Then
                            'Cheking the validation based the accNo, BrId and PrdId
                            strGetLIEN = FnView(strUnqID, strXml)
                            objXMLMsg.FuncGetXMLString(strGetLIEN(1), ColnEntVar, ds, strErrMsg, XMLSchema)
                            If strGetLIEN(0) = "-1" Then
                                If dsPrd.Tables(0).Rows(0)(0) = "JL" Then
                                    ' U and H assign IndiHU or ConsHU, and V assigns IndiView or
                                    ' ConsView. Any other JLOptionChg value assigns nothing for
                                    ' either.
                                    If strOPRTN = "U" Or strOPRTN = "H" Then
                                        If ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Indi" Then
                                            FnAssignTask(ds, "IndiHU")
                                        ElseIf ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Cons" Then
                                            FnAssignTask(ds, "ConsHU")

                                        End If
                                    End If

                                    If strOPRTN = "V" Then
                                        If ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Indi" Then
                                            FnAssignTask(ds, "IndiView")
                                        ElseIf ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Cons" Then
                                            FnAssignTask(ds, "ConsView")
                                        End If
                                        ' DynTlBrChange is set to "P|Y" only for a JL view, and it
                                        ' is set whatever JLOptionChg holds.
                                        ds.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "P|Y"
                                    End If

                                End If

                                ' For U, the three repayment labels get the same patterns as for
                                ' new records, except that the first flag is n instead of y. A
                                ' view changes only the repayment-calculation button, with flags
                                ' n,y,y,n,n, and only for DL and CCR. H changes no labels.
                                If strOPRTN = "U" Then
                                    If dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Then
                                        strIntParam = ds.Tables("TBLCONTROL").Rows(0).Item("IntParam")
                                        If strIntParam <> "" Then
                                            strInst = ObjIntParam.FnGetFldValue(strIntParam, "IntRepayType")
                                            If strInst = "EFIFR" Then
                                                FnTaskGroup(ds, "LBLInstallmentAmount", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                                FnTaskGroup(ds, "LBLFirstMonInst", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                                FnTaskGroup(ds, "LBLRestMonthInst", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                            Else
                                                FnTaskGroup(ds, "LBLInstallmentAmount", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                                FnTaskGroup(ds, "LBLFirstMonInst", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                                FnTaskGroup(ds, "LBLRestMonthInst", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                            End If
                                        End If

                                    End If
                                ElseIf strOPRTN = "V" Then
                                    If dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Then
                                        FnTaskGroup(ds, "BTNRepaymentCalc", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                    End If
                                End If

                                ' Task names here follow the same two-by-two choice as above, but
                                ' with the VUH-prefixed set, so view, U and H screens get a
                                ' different task family from N, M and G.
                                If dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Or dsPrd.Tables(0).Rows(0)(0) = "JL" Then
                                    If dsTenor.Tables(0).Rows(0)("PerdAllowOverride") = "Y" Then
                                        If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "VUHPAOYINTDIVY")
                                        ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "VUHPAOYINTDIVN")
                                        End If
                                    ElseIf dsTenor.Tables(0).Rows(0)("PerdAllowOverride") = "N" Then
                                        If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "VUHPAONINTDIVY")
                                        ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "VUHPAONINTDIVN")
                                        End If
                                    End If
                                End If

                                ' LOD view, U and H screens again choose their task name from
                                ' IsIntDev alone.
                                If dsPrd.Tables(0).Rows(0)("GroupID") = "LOD" Then
                                    If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "VUHINTDIVY")
                                    ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "VUHINTDIVN")
                                    End If
                                End If
                            End If
                        End If
                End Select
                ' On the "-1" status, record-status and modification values are fetched into the
                ' session per tag, and description columns are merged for tags other than N, G and
                ' U. Element 1 then receives the serialized screen.
                If strGetLIEN(0) = "-1" Then
                    strGetLIEN(0) = "-1"
                    If strOPRTN = "NC" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    End If
                    If strOPRTN = "U" Then
                        ' For U, the record-status entry is called with both trailing flags N. The
                        ' last-modified status, user and date are then copied into the session,
                        ' but only when FnFetchRecStatus returns "1"; this call uses "1" as its
                        ' success status, not "-1".
                        ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                        strLclRet = objDAL.FnFetchRecStatus(strUnqID, CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("BrID")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")))
                        If strLclRet(0) = "1" Then
                            dsAppr = objTDll.FnXMLToDS(strLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsAppr.Tables(0).Rows(0).Item("SendToEdit")))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsAppr.Tables(0).Rows(0).Item("LstModBy")))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsAppr.Tables(0).Rows(0).Item("LstModDt")))
                        End If
                        If strScrID = "LS11" Or strScrID = "LS14" Or strScrID = "LS15" Then
                            ' AcctID is replaced with the account that FnGetOldAcctID returns for
                            ' the same branch and product, after the status lookup above has used
                            ' the received AcctID. The returned screen therefore shows that
                            ' account.
                            ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID") = objDAL.FnGetOldAcctID(strUnqID, CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("BrID")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")))
                        End If
                    ElseIf strOPRTN = "M" Then
                        ' For M, the unauthorised-record lookup decides the third flag passed to
                        ' FnReturnRecStatusEnt: "N" when it returns "-1" or "6", and "Y" for any
                        ' other status.
                        strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strLclRet(0) = "-1" Or strLclRet(0) = "6" Then
                            ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                        Else
                            ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        End If
                        strLclRet = objDAL.FnFetchRecStatus(strUnqID, CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("BrID")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")))
                        If strLclRet(0) = "1" Then
                            dsAppr = objTDll.FnXMLToDS(strLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsAppr.Tables(0).Rows(0).Item("SendToEdit")))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsAppr.Tables(0).Rows(0).Item("LstModBy")))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsAppr.Tables(0).Rows(0).Item("LstModDt")))

                        End If
                    ElseIf strOPRTN = "H" Or strOPRTN = "V" Then
                        ' H and V pass "Y" as the third flag without consulting the
                        ' unauthorised-record store, then read the same modification audit values
                        ' as U and M.
                        ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        strLclRet = objDAL.FnFetchRecStatus(strUnqID, CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("BrID")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")))
                        If strLclRet(0) = "1" Then
                            dsAppr = objTDll.FnXMLToDS(strLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsAppr.Tables(0).Rows(0).Item("SendToEdit")))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsAppr.Tables(0).Rows(0).Item("LstModBy")))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsAppr.Tables(0).Rows(0).Item("LstModDt")))
                        End If
                    End If
                    ' Description fields are merged for every tag except N, G and U. Because
                    ' strGetLIEN is reused for this call, element 0 from here on holds
                    ' FnGetDescFld's status, and a value other than "-1" skips the merge.
                    If strOPRTN <> "N" And strOPRTN <> "G" And strOPRTN <> "U" Then
                        strGetLIEN = objDAL.FnGetDescFld(strUnqID, strBrID, strPrdID, strAcctID)

                        If strGetLIEN(0) = "-1" Then
                            dsDescFld = objTDll.FnXMLToDS(strGetLIEN(1), "")
                            ' The reply's first table is renamed to LON_tInstEnt, and its BrName,
                            ' PrdDesc and AccountName columns to DBrID, DPrdID and DAcctID. This
                            ' makes its names line up with the columns they are copied into.
                            dsDescFld.Tables(0).TableName = "LON_tInstEnt"
                            dsDescFld.Tables("LON_tInstEnt").Columns("BrName").ColumnName = "DBrID"
                            dsDescFld.Tables("LON_tInstEnt").Columns("PrdDesc").ColumnName = "DPrdID"
                            dsDescFld.Tables("LON_tInstEnt").Columns("AccountName").ColumnName = "DAcctID"
                            ' Missing description columns are added to ds before the copy, so
                            ' assigning into them cannot fail. The branch name is also copied into
                            ' DCusBrID.
                            If Not ds.Tables("LON_tInstEnt").Columns.Contains("DBrID") Then
                                ds.Tables("LON_tInstEnt").Columns.Add("DBrID")
                            End If
                            If Not ds.Tables("LON_tInstEnt").Columns.Contains("DPrdID") Then
                                ds.Tables("LON_tInstEnt").Columns.Add("DPrdID")
                            End If
                            If Not ds.Tables("LON_tInstEnt").Columns.Contains("DAcctID") Then
                                ds.Tables("LON_tInstEnt").Columns.Add("DAcctID")
                            End If
                            ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsDescFld.Tables("LON_tInstEnt").Rows(0).Item("DBrID")
                            ds.Tables("LON_tInstEnt").Rows(0).Item("DPrdID") = dsDescFld.Tables("LON_tInstEnt").Rows(0).Item("DPrdID")
                            ds.Tables("LON_tInstEnt").Rows(0).Item("DAcctID") = dsDescFld.Tables("LON_tInstEnt").Rows(0).Item("DAcctID")
                            ds.Tables("LON_tInstEnt").Rows(0).Item("DCusBrID") = dsDescFld.Tables("LON_tInstEnt").Rows(0).Item("DBrID")
                        End If
                    End If


                    ' HDU_PK_ID is written back from the value read at entry, because ds has been
                    ' refilled by the validation and view replies since then.
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID

                    ' FuncSetXMLString serializes the session values, ds and any accumulated
                    ' messages into element 1, which is what the caller receives.
                    strGetLIEN(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                Else
                    ' Any status other than "-1" is reported as "0". The screen is still
                    ' serialized, so the caller receives the validator's reply and its messages.
                    strGetLIEN(0) = "0"
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID

                    strGetLIEN(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                End If

                ' Returning here still runs the Finally block, so the connection opened above is
                ' closed for these screens too.
                Return strGetLIEN
            End If

            ' General path for all other screens. It has the same three tag groups, but the
            ' new-record case can also create an account with default values.
            Select Case strOPRTN
                Case "N"
                    ' For N, the first check uses FnKeyFieldValdtion1. A "-1" from it leads to
                    ' loading the record through FnView and preparing it like a modify. Any other
                    ' status falls to the Else, where FnKeyFieldValdtion runs and a "-1" from it
                    ' fills a new account with defaults.
                    strGetLIEN = objBL.FnKeyFieldValdtion1(strUnqID, strXml)
                    objXMLMsg.FuncGetXMLString(strGetLIEN(1), ColnEntVar, ds, strErrMsg, XMLSchema)

                    If strGetLIEN(0) = "-1" Then
                        'Cheking the validation based the accNo, BrId and PrdId
                        strGetLIEN = FnView(strUnqID, strXml)
                        ' As on the LS screens, FnView's reply replaces ds, and only a "-1" status
                        ' continues to the task, label and rate steps.
                        objXMLMsg.FuncGetXMLString(strGetLIEN(1), ColnEntVar, ds, strErrMsg, XMLSchema)
                        If strGetLIEN(0) = "-1" Then
                            ' These steps match the LS new-record path except that no account
                            ' number is generated and OldAcctID is not touched.
                            If dsPrd.Tables(0).Rows(0)(0) = "JL" Then
                                If ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Indi" Then
                                    FnAssignTask(ds, "Indi")
                                ElseIf ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Cons" Then
                                    FnAssignTask(ds, "Cons")
                                End If
                            End If

                            ' For DL and CCR, the repayment-type flags match the LS new-record
                            ' path, and an empty IntParam again skips them.
                            If (dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR") Then
                                strIntParam = ds.Tables("TBLCONTROL").Rows(0).Item("IntParam")
                                If strIntParam <> "" Then
                                    strInst = ObjIntParam.FnGetFldValue(strIntParam, "IntRepayType")
                                    If strInst = "EFIFR" Then
                                        FnTaskGroup(ds, "LBLInstallmentAmount", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                        FnTaskGroup(ds, "LBLFirstMonInst", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                        FnTaskGroup(ds, "LBLRestMonthInst", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                    Else
                                        FnTaskGroup(ds, "LBLInstallmentAmount", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                        FnTaskGroup(ds, "LBLFirstMonInst", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                        FnTaskGroup(ds, "LBLRestMonthInst", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                    End If
                                End If

                            End If

                            ' Rate handling is identical to the LS paths: the rate is set from
                            ' FnGetROI for JL, DL and CCR, the net rate is used for LOD, and
                            ' "0.00" is stored on any missing or non-"-1" reply.
                            If dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Or dsPrd.Tables(0).Rows(0)(0) = "JL" Then
                                RatOfIntAll = ObjIntParam.FnGetROI(strUnqID, strPrdID, strBusnsDt, "0", CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("TenureMonths")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("TenureDays")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionAmt")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVariance")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVarRate")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("SplRateID")))
                                If RatOfIntAll(0) = -1 Then
                                    dstemp = objTDll.FnXMLToDS(RatOfIntAll(1), "")
                                    If dstemp.Tables.Count > 0 Then
                                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = objTDll.FnXMLInAttrFrmt(dstemp)
                                    Else
                                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                    End If
                                Else
                                    ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                End If
                            ElseIf dsPrd.Tables(0).Rows(0)(0) = "LOD" Then
                                LODIntDevPer = objDAL.FnGetLODIntDev(strUnqID, strPrdID)
                                ' The LOD deviation is fetched per product, while the deposit rate
                                ' comes from grid XML already in the request. An empty grid leaves
                                ' the net rate equal to the deviation, for example 2.0 plus 0
                                ' gives 2.0.
                                If LODIntDevPer(0) = -1 Then
                                    dstemp = objTDll.FnXMLToDS(LODIntDevPer(1), "")
                                    If dstemp.Tables.Count > 0 Then
                                        FltLODIntDev = CDbl(dstemp.Tables(0).Rows(0).Item("LODIntDev"))
                                        If ds.Tables("TBLCONTROL").Rows(0).Item("LODGrid_GrdXml") <> "" Then
                                            ds1 = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("LODGrid_GrdXml"), "")
                                            If ds1.Tables.Count > 0 Then
                                                FltLocalusrrate = CDbl(ds1.Tables(0).Rows(0).Item("DepInterestRate"))
                                            Else
                                                FltLocalusrrate = CDbl("0.00")
                                            End If
                                        Else
                                            FltLocalusrrate = CDbl("0.00")
                                        End If
                                        Dim FloatNETROI As Double
                                        FloatNETROI = FltLODIntDev + FltLocalusrrate
                                        If FloatNETROI > 0.0 Then
                                            FnNETROI = objDAL.FnGetNETROI(strUnqID, strPrdID, strBusnsDt, FloatNETROI, CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVariance")), CDbl(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVarRate")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("SplRateID")))
                                            If FnNETROI(0) = -1 Then
                                                Dsgrid = objTDll.FnXMLToDS(FnNETROI(1), "")
                                                If Dsgrid.Tables.Count > 0 Then
                                                    ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = objTDll.FnXMLInAttrFrmt(Dsgrid)
                                                Else
                                                    ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                                End If
                                            Else
                                                ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                            End If
                                        Else
                                            ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                        End If
                                    Else
                                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                    End If
                                Else
                                    ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                End If
                            End If
                            ' The task-name choice comes after ROI is set, and the approval check
                            ' below may still clear it.
                            If dsPrd.Tables(0).Rows(0)(0) = "JL" Or dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Then
                                If dsTenor.Tables(0).Rows(0)("PerdAllowOverride") = "Y" Then
                                    If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAOYINTDIVY")
                                    ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAOYINTDIVN")
                                    End If
                                ElseIf dsTenor.Tables(0).Rows(0)("PerdAllowOverride") = "N" Then
                                    If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAONINTDIVY")
                                    ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAONINTDIVN")
                                    End If
                                End If
                            End If

                            If dsPrd.Tables(0).Rows(0)("GroupID") = "LOD" Then
                                If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDINTDIVY")
                                ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDINTDIVN")
                                End If
                            End If
                        End If
                    Else
                        ' This branch writes the session branch into the branch, operating-branch
                        ' and customer-branch columns, and the business date into the sanction,
                        ' value and processing dates, before anything reads them.
                        strGetLIEN = objBL.FnKeyFieldValdtion(strUnqID, strXml)
                        objXMLMsg.FuncGetXMLString(strGetLIEN(1), ColnEntVar, ds, strErrMsg, XMLSchema)
                        If strGetLIEN(0) = "-1" Then
                            ds.Tables("LON_tInstEnt").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                            ds.Tables("LON_tInstEnt").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                            ds.Tables("LON_tInstEnt").Rows(0).Item("CusBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                            ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                            ds.Tables("LON_tInstEnt").Rows(0).Item("ValueDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                            ds.Tables("LON_tInstEnt").Rows(0).Item("ProcessingDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                            ' New records get the address block marked read-only in the control
                            ' table.
                            ds.Tables("TBLCONTROL").Rows(0).Item("AddressRdOnly") = "Y"
                            dsPurpose = objTDll.FnXMLToDS(strPurpose(1), "")
                            ' Unlike the LS screens, the generated number goes straight into
                            ' AcctID here, and nothing is written to OldAcctID or NewAccountID.
                            ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID") = FuncGenCode(strUnqID, CStr(dsPurpose.Tables(0).Rows(0).Item("AutoGenPurp")), strBrID)
                            If dsPrd.Tables(0).Rows(0).Item("GroupID") = "JL" Then
                                ' One collateral ID is generated per call and stamped on every JL
                                ' detail row, so all rows share it. An empty detail table consumes
                                ' a generated ID but stores it nowhere.
                                strcollid = FuncGenCode(strUnqID, "COLT", strBrID)
                                For i = 0 To ds.Tables("LON_tJLDetl").Rows.Count - 1
                                    ds.Tables("LON_tJLDetl").Rows(i).Item("Coll_ID") = strcollid
                                Next
                            End If
                            If dsPrd.Tables(0).Rows(0).Item("GroupID") = "JL" Or dsPrd.Tables(0).Rows(0).Item("GroupID") = "DL" Or dsPrd.Tables(0).Rows(0).Item("GroupID") = "CCR" Then
                                ' Tenure years, months and days are copied from the product tenure
                                ' before the expiry date and the rate lookup read them. Moving
                                ' these lines later would make both use the request's tenure
                                ' instead.
                                ds.Tables("LON_tInstEnt").Rows(0).Item("TenureYears") = dsTenor.Tables(0).Rows(0).Item("LnPeriodYrs")
                                ds.Tables("LON_tInstEnt").Rows(0).Item("TenureMonths") = dsTenor.Tables(0).Rows(0).Item("LnPeriodMns")
                                ds.Tables("LON_tInstEnt").Rows(0).Item("TenureDays") = dsTenor.Tables(0).Rows(0).Item("LnPeriodDays")
                            End If
                            ' Expiry is the opening date plus tenure months, plus tenure days,
                            ' minus one day, written as dd-MM-yyyy. For example, opening on the
                            ' 10th with 12 months and 5 days reaches the 10th a year later, then
                            ' the 15th, so expiry is the 14th. Month addition clamps to the last
                            ' day of a shorter month. The step is skipped when OpeningDt is empty.
                            If ds.Tables("LON_tInstEnt").Rows(0).Item("OpeningDt") <> "" Then
                                If dsPrd.Tables(0).Rows(0).Item("GroupID") = "JL" Or dsPrd.Tables(0).Rows(0).Item("GroupID") = "DL" Or dsPrd.Tables(0).Rows(0).Item("GroupID") = "CCR" Then
                                    dtMonthDt = DateAdd(DateInterval.Month, CDbl(ds.Tables("LON_tInstEnt").Rows(0).Item("TenureMonths")), CDate(ds.Tables("LON_tInstEnt").Rows(0).Item("OpeningDt")))
                                    dtDayDt = DateAdd(DateInterval.Day, CDbl(ds.Tables("LON_tInstEnt").Rows(0).Item("TenureDays")), dtMonthDt)
                                    dtexpirydt = DateAdd(DateInterval.Day, -1, dtDayDt)
                                    ds.Tables("LON_tInstEnt").Rows(0).Item("ExpiryDt") = dtexpirydt.ToString("dd-MM-yyyy")
                                End If
                            End If
                            ' The product's charge IDs are appended to ChargeId on the first
                            ' charges row, joined by pipes with no trailing pipe. For example,
                            ' rows C1, C2 and C3 add "C1|C2|C3". The += appends to whatever the
                            ' column already held instead of replacing it.
                            strChargeID = objDAL.FnFetchChrgeID(strUnqID, strPrdID)
                            If strChargeID(0) = -1 Then
                                dscharge = objTDll.FnXMLToDS(strChargeID(1), "")
                                For j = 0 To dscharge.Tables(0).Rows.Count - 1
                                    If dscharge.Tables(0).Rows.Count - 1 = j Or dscharge.Tables(0).Rows.Count = 1 Then
                                        ds.Tables("LON_tAcctCharges").Rows(0).Item("ChargeId") += dscharge.Tables(0).Rows(j).Item("ChargeID")
                                    Else
                                        ds.Tables("LON_tAcctCharges").Rows(0).Item("ChargeId") += dscharge.Tables(0).Rows(j).Item("ChargeID") + "|"
                                    End If
                                Next
                            End If
                            ' A null sanction amount is set to "0" so that the CStr in the rate
                            ' lookup below receives a value.
                            If ds.Tables("LON_tInstEnt").Rows(0).IsNull("SanctionAmt") Then
                                ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionAmt") = "0"
                            End If
                            If dsPrd.Tables(0).Rows(0).Item("GroupID") = "JL" Or dsPrd.Tables(0).Rows(0).Item("GroupID") = "DL" Or dsPrd.Tables(0).Rows(0).Item("GroupID") = "CCR" Then
                                If dsTenor.Tables(0).Rows(0)("PerdAllowOverride") = "Y" Then
                                    If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAOYINTDIVY")
                                    ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAOYINTDIVN")
                                    End If
                                ElseIf dsTenor.Tables(0).Rows(0)("PerdAllowOverride") = "N" Then
                                    If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAONINTDIVY")
                                    ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAONINTDIVN")
                                    End If
                                End If
                            End If
                            ' For LOD, the deposit product details are fetched from the first
                            ' lien-reference row through FnDepPrdIDFetch before the task name is
                            ' set, so a new LOD record needs at least one such row.
                            If dsPrd.Tables(0).Rows(0)("GroupID") = "LOD" Then
                                FnDepPrdIDFetch(ds, ds.Tables("SAM_tLienRefDet").Rows(0).Item("PrdID_SAM_tLienRefDet"), ds.Tables("SAM_tLienRefDet").Rows(0).Item("DPrdID_SAM_tLienRefDet"))
                                If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDINTDIVY")
                                ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDINTDIVN")
                                End If
                            End If
                            ' The variance type is forced to LT for every new record, and the JL
                            ' option to Cons. That Cons value is what later makes the JL step
                            ' assign the Cons task.
                            ds.Tables("LON_tInstEnt").Rows(0).Item("IntVariance") = "LT"
                            If dsPrd.Tables(0).Rows(0)("GroupID") = "JL" Then
                                ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Cons"
                            End If
                            ' The currency is taken from the session's branch currency rather than
                            ' from the request.
                            ds.Tables("LON_tInstEnt").Rows(0).Item("CyID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrCyId")
                            ' This rate lookup runs after the tenure, sanction-amount and variance
                            ' defaults above. For a new record, FnGetROI therefore sees the
                            ' product tenure, an amount of at least "0" and LT as the variance
                            ' type.
                            If dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Or dsPrd.Tables(0).Rows(0)(0) = "JL" Then
                                RatOfIntAll = ObjIntParam.FnGetROI(strUnqID, strPrdID, strBusnsDt, "0", CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("TenureMonths")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("TenureDays")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionAmt")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVariance")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVarRate")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("SplRateID")))
                                If RatOfIntAll(0) = -1 Then
                                    dstemp = objTDll.FnXMLToDS(RatOfIntAll(1), "")
                                    If dstemp.Tables.Count > 0 Then
                                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = objTDll.FnXMLInAttrFrmt(dstemp)
                                    Else
                                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                    End If
                                Else
                                    ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                End If
                            ElseIf dsPrd.Tables(0).Rows(0)(0) = "LOD" Then
                                LODIntDevPer = objDAL.FnGetLODIntDev(strUnqID, strPrdID)
                                If LODIntDevPer(0) = -1 Then
                                    dstemp = objTDll.FnXMLToDS(LODIntDevPer(1), "")
                                    If dstemp.Tables.Count > 0 Then
                                        FltLODIntDev = CDbl(dstemp.Tables(0).Rows(0).Item("LODIntDev"))
                                        If ds.Tables("TBLCONTROL").Rows(0).Item("LODGrid_GrdXml") <> "" Then
                                            ds1 = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("LODGrid_GrdXml"), "")
                                            If ds1.Tables.Count > 0 Then
                                                FltLocalusrrate = CDbl(ds1.Tables(0).Rows(0).Item("DepInterestRate"))
                                            Else
                                                FltLocalusrrate = CDbl("0.00")
                                            End If
                                        Else
                                            FltLocalusrrate = CDbl("0.00")
                                        End If
                                        Dim FloatNETROI As Double
                                        FloatNETROI = FltLODIntDev + FltLocalusrrate
                                        If FloatNETROI > 0.0 Then
                                            FnNETROI = objDAL.FnGetNETROI(strUnqID, strPrdID, strBusnsDt, FloatNETROI, CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVariance")), CDbl(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVarRate")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("SplRateID")))
                                            If FnNETROI(0) = -1 Then
                                                Dsgrid = objTDll.FnXMLToDS(FnNETROI(1), "")
                                                If Dsgrid.Tables.Count > 0 Then
                                                    ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = objTDll.FnXMLInAttrFrmt(Dsgrid)
                                                Else
                                                    ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                                End If
                                            Else
                                                ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                            End If
                                        Else
                                            ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                        End If
                                    Else
                                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                    End If
                                Else
                                    ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                End If
                            End If
                            If dsPrd.Tables(0).Rows(0)(0) = "JL" Then
                                If ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Cons" Then
                                    FnAssignTask(ds, "Cons")
                                End If
                            End If
                            ' Interest parameters for the product and strAcctID are fetched and
                            ' passed through CallIntParam. They are then serialized in element
                            ' form into IntParam, the column that the DL/CCR branches read with
                            ' FnGetFldValue.
                            strAccparam = objparam.FnGetPrdIntParam(strUnqID, strPrdID, strAcctID, "")
                            DSINT = objTDll.FnXMLToDS(strAccparam(1), "")
                            CallIntParam(DSINT)
                            stringPrm = objTDll.FnXMLInEltFrmt(DSINT)
                            ds.Tables("TBLCONTROL").Rows(0).Item("IntParam") = stringPrm
                        End If
                    End If

                    'Approval check
                    Dim app As String
                    ' The approval check runs after both the existing-record and new-record
                    ' branches, and also when validation failed. In this N case the inner test
                    ' always passes, so "1" or "2" disables the screen and replaces the task.
                    app = FnChkApprl(ds, strUnqID, strOPRTN)
                    If app = "1" Or app = "2" Then
                        If strOPRTN <> "V" And strOPRTN <> "G" Then
                            BlnSenModify = True
                            If dsPrd.Tables(0).Rows(0)("GroupID") = "JL" Then
                                ds.Tables("TBLCONTROLDEF").Rows(0)("DisableAll") = "Y"
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "")
                                FnAssignTask(ds, "JLSenModify")

                            ElseIf dsPrd.Tables(0).Rows(0)("GroupID") = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Then
                                ds.Tables("TBLCONTROLDEF").Rows(0)("DisableAll") = "Y"
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "")
                                FnAssignTask(ds, "DLSenModify")
                            ElseIf dsPrd.Tables(0).Rows(0)("GroupID") = "LOD" Then
                                ds.Tables("TBLCONTROLDEF").Rows(0)("DisableAll") = "Y"
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "")
                                FnAssignTask(ds, "LODSenModify")
                            End If
                        End If
                    End If
                Case "M", "G"
                    ' Modify and G on general screens follow the LS modify steps, and DL and CCR
                    ' additionally unpack the security and document fields from IntParam.
                    strGetLIEN = objBL.FnKeyFieldValdtion(strUnqID, strXml)
                    objXMLMsg.FuncGetXMLString(strGetLIEN(1), ColnEntVar, ds, strErrMsg, XMLSchema)

                    If strGetLIEN(0) = "-1" Then
                        'Cheking the validation based the accNo, BrId and PrdId
                        strGetLIEN = FnView(strUnqID, strXml)
                        objXMLMsg.FuncGetXMLString(strGetLIEN(1), ColnEntVar, ds, strErrMsg, XMLSchema)
                        If strGetLIEN(0) = "-1" Then
                            If dsPrd.Tables(0).Rows(0)(0) = "JL" Then
                                If ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Indi" Then
                                    FnAssignTask(ds, "Indi")
                                ElseIf ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Cons" Then
                                    FnAssignTask(ds, "Cons")
                                End If
                            End If

                            If (dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR") Then
                                strIntParam = ds.Tables("TBLCONTROL").Rows(0).Item("IntParam")
                                ' For DL and CCR, seventeen named values, MortBy through SecVal,
                                ' are copied out of the IntParam string into TBLCONTROL columns
                                ' with one FnGetFldValue call each. These copies run even when
                                ' IntParam is empty, while the repayment-type label flags below
                                ' run only when it is not.
                                ds.Tables("TBLCONTROL").Rows(0).Item("MortBy") = ObjIntParam.FnGetFldValue(strIntParam, "MortBy")
                                ds.Tables("TBLCONTROL").Rows(0).Item("DODeedDt") = ObjIntParam.FnGetFldValue(strIntParam, "DODeedDt")
                                ds.Tables("TBLCONTROL").Rows(0).Item("DOCDt") = ObjIntParam.FnGetFldValue(strIntParam, "DOCDt")
                                ds.Tables("TBLCONTROL").Rows(0).Item("DOMDt") = ObjIntParam.FnGetFldValue(strIntParam, "DOMDt")
                                ds.Tables("TBLCONTROL").Rows(0).Item("EcumFrmDt") = ObjIntParam.FnGetFldValue(strIntParam, "EcumFrmDt")
                                ds.Tables("TBLCONTROL").Rows(0).Item("EcumToDt") = ObjIntParam.FnGetFldValue(strIntParam, "EcumToDt")
                                ds.Tables("TBLCONTROL").Rows(0).Item("FurEcumFrmDt") = ObjIntParam.FnGetFldValue(strIntParam, "FurEcumFrmDt")
                                ds.Tables("TBLCONTROL").Rows(0).Item("FurEcumToDt") = ObjIntParam.FnGetFldValue(strIntParam, "FurEcumToDt")
                                ds.Tables("TBLCONTROL").Rows(0).Item("Pincode") = ObjIntParam.FnGetFldValue(strIntParam, "Pincode")
                                ds.Tables("TBLCONTROL").Rows(0).Item("DocType") = ObjIntParam.FnGetFldValue(strIntParam, "DocType")
                                ds.Tables("TBLCONTROL").Rows(0).Item("SubReg") = ObjIntParam.FnGetFldValue(strIntParam, "SubReg")
                                ds.Tables("TBLCONTROL").Rows(0).Item("DocNum") = ObjIntParam.FnGetFldValue(strIntParam, "DocNum")
                                ds.Tables("TBLCONTROL").Rows(0).Item("District") = ObjIntParam.FnGetFldValue(strIntParam, "District")
                                ds.Tables("TBLCONTROL").Rows(0).Item("Taluka") = ObjIntParam.FnGetFldValue(strIntParam, "Taluka")
                                ds.Tables("TBLCONTROL").Rows(0).Item("SecId") = ObjIntParam.FnGetFldValue(strIntParam, "SecId")
                                ds.Tables("TBLCONTROL").Rows(0).Item("PropId") = ObjIntParam.FnGetFldValue(strIntParam, "PropId")
                                ds.Tables("TBLCONTROL").Rows(0).Item("SecVal") = ObjIntParam.FnGetFldValue(strIntParam, "SecVal")
                                If strIntParam <> "" Then
                                    strInst = ObjIntParam.FnGetFldValue(strIntParam, "IntRepayType")
                                    If strInst = "EFIFR" Then
                                        FnTaskGroup(ds, "LBLInstallmentAmount", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                        FnTaskGroup(ds, "LBLFirstMonInst", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                        FnTaskGroup(ds, "LBLRestMonthInst", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                    Else
                                        FnTaskGroup(ds, "LBLInstallmentAmount", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                        FnTaskGroup(ds, "LBLFirstMonInst", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                        FnTaskGroup(ds, "LBLRestMonthInst", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                    End If
                                End If

                            End If

                            ' The rate is recomputed on every modify or G fetch, as on the LS
                            ' screens, so ROI reflects this lookup rather than the reply.
                            If dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Or dsPrd.Tables(0).Rows(0)(0) = "JL" Then
                                RatOfIntAll = ObjIntParam.FnGetROI(strUnqID, strPrdID, strBusnsDt, "0", CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("TenureMonths")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("TenureDays")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionAmt")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVariance")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVarRate")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("SplRateID")))
                                If RatOfIntAll(0) = -1 Then
                                    dstemp = objTDll.FnXMLToDS(RatOfIntAll(1), "")
                                    If dstemp.Tables.Count > 0 Then
                                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = objTDll.FnXMLInAttrFrmt(dstemp)
                                    Else
                                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                    End If
                                Else
                                    ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                End If
                            ElseIf dsPrd.Tables(0).Rows(0)(0) = "LOD" Then
                                LODIntDevPer = objDAL.FnGetLODIntDev(strUnqID, strPrdID)
                                If LODIntDevPer(0) = -1 Then
                                    dstemp = objTDll.FnXMLToDS(LODIntDevPer(1), "")
                                    If dstemp.Tables.Count > 0 Then
                                        FltLODIntDev = CDbl(dstemp.Tables(0).Rows(0).Item("LODIntDev"))

                                        ' An empty grid string skips parsing entirely. A grid that
                                        ' parses to no tables also gives a deposit rate of 0.
                                        If ds.Tables("TBLCONTROL").Rows(0).Item("LODGrid_GrdXml") <> "" Then
                                            ds1 = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("LODGrid_GrdXml"), "")
                                            If ds1.Tables.Count > 0 Then
                                                FltLocalusrrate = CDbl(ds1.Tables(0).Rows(0).Item("DepInterestRate"))
                                            Else
                                                FltLocalusrrate = CDbl("0.00")
                                            End If
                                        Else
                                            FltLocalusrrate = CDbl("0.00")
                                        End If
                                        Dim FloatNETROI As Double
                                        FloatNETROI = FltLODIntDev + FltLocalusrrate
                                        If FloatNETROI > 0.0 Then
                                            FnNETROI = objDAL.FnGetNETROI(strUnqID, strPrdID, strBusnsDt, FloatNETROI, CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVariance")), CDbl(ds.Tables("LON_tInstEnt").Rows(0).Item("IntVarRate")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("SplRateID")))
                                            If FnNETROI(0) = -1 Then
                                                Dsgrid = objTDll.FnXMLToDS(FnNETROI(1), "")
                                                If Dsgrid.Tables.Count > 0 Then
                                                    ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = objTDll.FnXMLInAttrFrmt(Dsgrid)
                                                Else
                                                    ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                                End If
                                            Else
                                                ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                            End If
                                        Else
                                            ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                        End If

                                    Else
                                        ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                    End If

                                Else
                                    ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                End If
                            End If
                            ' Modify and G keep the new-record task names. Only the approval block
                            ' below, and only for M, can clear them.
                            If dsPrd.Tables(0).Rows(0)(0) = "JL" Or dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Then
                                If dsTenor.Tables(0).Rows(0)("PerdAllowOverride") = "Y" Then
                                    If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAOYINTDIVY")
                                    ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAOYINTDIVN")
                                    End If
                                ElseIf dsTenor.Tables(0).Rows(0)("PerdAllowOverride") = "N" Then
                                    If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAONINTDIVY")
                                    ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDPAONINTDIVN")
                                    End If
                                End If
                            End If

                            If dsPrd.Tables(0).Rows(0)("GroupID") = "LOD" Then
                                If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDINTDIVY")
                                ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "NMDINTDIVN")
                                End If
                            End If

                        End If
                    End If

                    'Approval check
                    Dim app As String
                    ' G is excluded by the inner test, so only M with approval status "1" or "2"
                    ' disables the screen.
                    app = FnChkApprl(ds, strUnqID, strOPRTN)
                    If app = "1" Or app = "2" Then
                        If strOPRTN <> "V" And strOPRTN <> "G" Then
                            BlnSenModify = True
                            If dsPrd.Tables(0).Rows(0)("GroupID") = "JL" Then
                                ds.Tables("TBLCONTROLDEF").Rows(0)("DisableAll") = "Y"
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "")
                                FnAssignTask(ds, "JLSenModify")

                            ElseIf dsPrd.Tables(0).Rows(0)("GroupID") = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Then
                                ds.Tables("TBLCONTROLDEF").Rows(0)("DisableAll") = "Y"
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "")
                                FnAssignTask(ds, "DLSenModify")
                            ElseIf dsPrd.Tables(0).Rows(0)("GroupID") = "LOD" Then
                                ds.Tables("TBLCONTROLDEF").Rows(0)("DisableAll") = "Y"
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "")
                                FnAssignTask(ds, "LODSenModify")
                            End If
                        End If
                    End If
                ' View, U and H on general screens mirror the LS path, but U also checks the
                ' product flag from FnGetPrdNatstus.
                Case "V", "U", "H"
                    strGetLIEN = objBL.FnKeyFieldValdtion(strUnqID, strXml)
                    objXMLMsg.FuncGetXMLString(strGetLIEN(1), ColnEntVar, ds, strErrMsg, XMLSchema)

                    If strGetLIEN(0) = "-1" Then
                        'Cheking the validation based the accNo, BrId and PrdId
                        strGetLIEN = FnView(strUnqID, strXml)
                        objXMLMsg.FuncGetXMLString(strGetLIEN(1), ColnEntVar, ds, strErrMsg, XMLSchema)
                        If strGetLIEN(0) = "-1" Then
                            ' JL task selection matches the LS path: the HU tasks apply for U and
                            ' H, the View tasks apply for V, and V also sets DynTlBrChange.
                            If dsPrd.Tables(0).Rows(0)(0) = "JL" Then
                                If strOPRTN = "U" Or strOPRTN = "H" Then
                                    If ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Indi" Then
                                        FnAssignTask(ds, "IndiHU")
                                    ElseIf ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Cons" Then
                                        FnAssignTask(ds, "ConsHU")

                                    End If
                                End If

                                If strOPRTN = "V" Then
                                    If ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Indi" Then
                                        FnAssignTask(ds, "IndiView")
                                    ElseIf ds.Tables("LON_tInstEnt").Rows(0).Item("JLOptionChg") = "Cons" Then
                                        FnAssignTask(ds, "ConsView")
                                    End If
                                    ds.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "P|Y"
                                End If

                            End If

                            ' U sets the DL/CCR repayment labels with n as the first flag, the
                            ' same patterns as on the LS screens.
                            If strOPRTN = "U" Then
                                If dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Then
                                    strIntParam = ds.Tables("TBLCONTROL").Rows(0).Item("IntParam")
                                    If strIntParam <> "" Then
                                        strInst = ObjIntParam.FnGetFldValue(strIntParam, "IntRepayType")
                                        If strInst = "EFIFR" Then
                                            FnTaskGroup(ds, "LBLInstallmentAmount", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                            FnTaskGroup(ds, "LBLFirstMonInst", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                            FnTaskGroup(ds, "LBLRestMonthInst", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                        Else
                                            FnTaskGroup(ds, "LBLInstallmentAmount", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                            FnTaskGroup(ds, "LBLFirstMonInst", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                            FnTaskGroup(ds, "LBLRestMonthInst", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                                        End If
                                    End If

                                End If
                                ' For U, every product group also checks the Flag from
                                ' FnGetPrdNatstus. When it is Y, the moratorium-month,
                                ' balance-days, repayment-calculation and repayment-schedule
                                ' controls all get flags y,n,n,y,n. A status other than "-1", or a
                                ' reply with no tables, leaves them unchanged.
                                Dim dsPrdNat As DataSet = New DataSet()
                                Dim strNatPrdID As String = CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID"))
                                Dim strPrdNatRet As String() = objDAL.FnGetPrdNatstus(strUnqID, strNatPrdID)
                                If strPrdNatRet(0) = "-1" Then
                                    dsPrdNat = objTDll.FnXMLToDS(strPrdNatRet(1), "")
                                    If dsPrdNat.Tables.Count > 0 Then
                                        Dim strNatFlag As String = CStr(dsPrdNat.Tables(0).Rows(0).Item("Flag"))
                                        If strNatFlag = "Y" Then
                                            FnTaskGroup(ds, "TTNMoratoriumMonth", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                            FnTaskGroup(ds, "TTNBalanceDays", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                            FnTaskGroup(ds, "BTNRepaymentCalc", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                            FnTaskGroup(ds, "BTNRepaymentSch", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                        End If
                                    End If
                                End If
                            ElseIf strOPRTN = "V" Then
                                ' A view of DL or CCR changes only the repayment-calculation
                                ' button, with flags n,y,y,n,n.
                                If dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Then
                                    FnTaskGroup(ds, "BTNRepaymentCalc", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                End If
                            End If

                            ' Task names again come from the VUH-prefixed set, chosen by the
                            ' two-by-two override and deviation test.
                            If dsPrd.Tables(0).Rows(0)(0) = "DL" Or dsPrd.Tables(0).Rows(0)(0) = "CCR" Or dsPrd.Tables(0).Rows(0)(0) = "JL" Then
                                If dsTenor.Tables(0).Rows(0)("PerdAllowOverride") = "Y" Then
                                    If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "VUHPAOYINTDIVY")
                                    ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "VUHPAOYINTDIVN")
                                    End If
                                ElseIf dsTenor.Tables(0).Rows(0)("PerdAllowOverride") = "N" Then
                                    If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "VUHPAONINTDIVY")
                                    ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "VUHPAONINTDIVN")
                                    End If
                                End If
                            End If

                            ' The LOD view, U and H task name depends only on IsIntDev.
                            If dsPrd.Tables(0).Rows(0)("GroupID") = "LOD" Then
                                If dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "Y" Then
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "VUHINTDIVY")
                                ElseIf dsIntDevParamRet.Tables(0).Rows(0)("IsIntDev") = "N" Then
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "VUHINTDIVN")
                                End If
                            End If
                        End If
                    End If
            End Select
            ' This post-processing matches the LS screens except that U does not replace AcctID
            ' with an old account number.
            If strGetLIEN(0) = "-1" Then
                strGetLIEN(0) = "-1"
                If strOPRTN = "NC" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                End If
                ' For U, both trailing flags are N. The modification audit values are copied only
                ' when FnFetchRecStatus returns "1".
                If strOPRTN = "U" Then
                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                    strLclRet = objDAL.FnFetchRecStatus(strUnqID, CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("BrID")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")))
                    If strLclRet(0) = "1" Then
                        dsAppr = objTDll.FnXMLToDS(strLclRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsAppr.Tables(0).Rows(0).Item("SendToEdit")))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsAppr.Tables(0).Rows(0).Item("LstModBy")))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsAppr.Tables(0).Rows(0).Item("LstModDt")))
                    End If
                ElseIf strOPRTN = "M" Then
                    ' M passes "N" as the third flag when the unauthorised lookup returns "-1" or
                    ' "6", and "Y" otherwise.
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strLclRet(0) = "-1" Or strLclRet(0) = "6" Then
                        ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                    Else
                        ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    End If
                    strLclRet = objDAL.FnFetchRecStatus(strUnqID, CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("BrID")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")))
                    If strLclRet(0) = "1" Then
                        dsAppr = objTDll.FnXMLToDS(strLclRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsAppr.Tables(0).Rows(0).Item("SendToEdit")))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsAppr.Tables(0).Rows(0).Item("LstModBy")))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsAppr.Tables(0).Rows(0).Item("LstModDt")))

                    End If
                ElseIf strOPRTN = "H" Or strOPRTN = "V" Then
                    ' H and V always pass "Y" as the third flag.
                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    strLclRet = objDAL.FnFetchRecStatus(strUnqID, CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("BrID")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID")), CStr(ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID")))
                    If strLclRet(0) = "1" Then
                        dsAppr = objTDll.FnXMLToDS(strLclRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsAppr.Tables(0).Rows(0).Item("SendToEdit")))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsAppr.Tables(0).Rows(0).Item("LstModBy")))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsAppr.Tables(0).Rows(0).Item("LstModDt")))
                    End If
                End If
                ' Description columns are merged for M, V, H and any other tag except N, G and U.
                ' Element 0 then carries FnGetDescFld's status.
                If strOPRTN <> "N" And strOPRTN <> "G" And strOPRTN <> "U" Then
                    strGetLIEN = objDAL.FnGetDescFld(strUnqID, strBrID, strPrdID, strAcctID)

                    If strGetLIEN(0) = "-1" Then
                        dsDescFld = objTDll.FnXMLToDS(strGetLIEN(1), "")
                        ' Renaming the reply's table and columns lets each value be copied by the
                        ' same name it has in ds. The branch name also fills DCusBrID.
                        dsDescFld.Tables(0).TableName = "LON_tInstEnt"
                        dsDescFld.Tables("LON_tInstEnt").Columns("BrName").ColumnName = "DBrID"
                        dsDescFld.Tables("LON_tInstEnt").Columns("PrdDesc").ColumnName = "DPrdID"
                        dsDescFld.Tables("LON_tInstEnt").Columns("AccountName").ColumnName = "DAcctID"
                        If Not ds.Tables("LON_tInstEnt").Columns.Contains("DBrID") Then
                            ds.Tables("LON_tInstEnt").Columns.Add("DBrID")
                        End If
                        If Not ds.Tables("LON_tInstEnt").Columns.Contains("DPrdID") Then
                            ds.Tables("LON_tInstEnt").Columns.Add("DPrdID")
                        End If
                        If Not ds.Tables("LON_tInstEnt").Columns.Contains("DAcctID") Then
                            ds.Tables("LON_tInstEnt").Columns.Add("DAcctID")
                        End If
                        ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsDescFld.Tables("LON_tInstEnt").Rows(0).Item("DBrID")
                        ds.Tables("LON_tInstEnt").Rows(0).Item("DPrdID") = dsDescFld.Tables("LON_tInstEnt").Rows(0).Item("DPrdID")
                        ds.Tables("LON_tInstEnt").Rows(0).Item("DAcctID") = dsDescFld.Tables("LON_tInstEnt").Rows(0).Item("DAcctID")
                        ds.Tables("LON_tInstEnt").Rows(0).Item("DCusBrID") = dsDescFld.Tables("LON_tInstEnt").Rows(0).Item("DBrID")
                    End If
                End If


                ' The entry-time control key is restored after all the reply merges, so the
                ' returned screen carries the key the request arrived with.
                ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID

                ' Element 1 receives the serialized session, ds and messages.
                strGetLIEN(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            Else
                ' A non-"-1" status becomes "0", but the screen is still serialized so the caller
                ' sees the validator's messages.
                strGetLIEN(0) = "0"
                ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID

                strGetLIEN(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            End If

            ' Element 0 holds "0" on failure, and otherwise the "-1" status or the description
            ' lookup's status.
            Return strGetLIEN

        Catch ex As Exception
            ' Throw without an argument rethrows the original exception with its stack trace, and
            ' the Finally block still runs.
            Throw
        Finally
            ' Closes the connection opened for strUnqID on every exit: the normal return, the
            ' early return for LS screens, or an exception.
            objTxn.FuncCloseConnection(strUnqID)
            ' Clearing these references drops only the locals. ds and ColnEntVar are class fields
            ' and keep their contents after the call.
            dsTenor = Nothing
            dsPrd = Nothing
            dsIntDevParamRet = Nothing
            dscharge = Nothing
            dsPurpose = Nothing
            dstemp = Nothing
            dsDescFld = Nothing
            dsAppr = Nothing
            Dsgrid = Nothing
            ds1 = Nothing
        End Try
    End Function

End Class
