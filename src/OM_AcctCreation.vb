' Builds the opening screen data for creating an account. FnInitPage parses the incoming XML into
' entity variables and a DataSet, and copies the branch and business date onto the first
' LON_tInstEnt row. It opens a connection keyed by a unique ID, and the screen's group ID and the
' menu's product decide which control, lien, rate and task fields it fills. It then serializes the
' DataSet back into a result array whose first element "-1" marks success, and the Finally block
' closes the connection once it is open. The properties hold the schema list, the caption and the
' parent screen details, and the caption setter also pushes its value into the data and business
' layer objects.
Imports System.Data
Imports TT.BuisnessLayer
Imports TT.DataAccessLayer
Imports System.Collections.ObjectModel
Imports WELNONOFRW.FRW
Imports System.Math
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.DateAndTime
Partial Public Class OM_AcctCreation

#Region "Class level Variables"

    Dim ObjApprptn As New WELNONO.DALAppropriation.clsDALAppropriation
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDalComm As New WELNONO.DALCommon.ClsDAL_RepayCalc
    Dim ObjRepayCalc As New WELNONO.DALCommon.ClsDAL_RepayCalc
    Dim objAdds As New DAL_Address
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objDAL As New WELNONO.DAL_Loans.DAL_AcctCreation
    Dim objBL As New WELNONO.BL_Loans.BL_AcctCreation
    Dim objDB As TTDataAccess.FRW.TTDataAccess.DataAccess
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objSch As New WELNONO.DAL_Loans.LnRephasement
    Dim ObjIntParam As New clsintparam
    Dim ObjDepAccInt As New clsIRC_IntRoutine
    Dim objparam As New clsintparam
    Dim objbr As New WELNONO.BRValidation.ClsBRValidation
    Dim ObjAutoRen As New clsAutoRenewal
    ''' <summary>
    ''' Filled by FuncGetXMLString, read through FnRtnEntColValue and handed back to
    ''' FuncSetXMLString, so it carries the entity variables from parsing to serialization.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim colparam As New Collection
    Dim colParamName As Collection
    ''' <summary>
    ''' ds holds the parsed screen tables that FnInitPage edits in place and then serializes.
    ''' </summary>
    Dim ds, dsJlDetl, DSOM, dsObj As DataSet
    Dim dsGroupID, dsparam, DSINT As New DataSet
    Dim dt As New DataTable
    Dim StrtblNm, StrFldNm, StrMsgParam, strerrmsg1, strret1 As String
    Dim strTxnFlg, strlang, Strds, strdisplayFlds As String
    Dim strModes, strOPRTN, strBrID, strPrdID, stroldAcctID, strCusID As String
    Dim strAcctID, strScrID, HDNROI, StrGridVal As String
    Dim strUID, strMnuID, strStatus As String
    Dim strScrMVal, strKyFlds As String
    Dim strLogDt, strBusnDt As String
    Dim strConn, strUnqID As String
    Dim strPurpose(2), strtblName As String
    Dim strLclRet(2) As String
    Dim strSchRet(2) As String
    Dim strErrMsg As String
    Dim strKeyID, strSMValAddrs As String
    Dim XMLstr As String
    Dim strTenure(2), strIntDiv(2), strIntDivVal(2) As String
    Dim StrRepayTmp(2) As String
    Dim strGroupID(2), strChargeID(2) As String
    Dim strAccparam(2) As String
    ''' <summary>
    ''' Upper bound 2 gives three slots; FnInitPage uses index 0 for the status and index 1 for the
    ''' XML.
    ''' </summary>
    Dim strRet(2) As String
    Dim _ScrXmlCaption As String
    Dim StringXml As String
    Dim XMLSchema, strparam, strOprBrID As String
    Dim _ParentMnuId, _ParentScrId, _ParentXML As String
    Dim intval, intretval As Integer
    Dim BlnRes As Boolean = False
    Dim BlnSenModify As Boolean = False
    Dim BrId, PrdId, AcctId, StrRptCode, StrCtdBy, StrCtdDt As String
    Dim ConStr As String
    Dim objReports As New WELNONO.DAL_Reports.DAL_ViewReport
    Dim HeaderCol() As Collection
    Dim objViewReport As New WELNONO.OM_Reports.Report
    Dim strcollid As String
    Dim i As Integer

#End Region

#Region " FnInitPage "

    ''---------------------------------------------------------------------------------------------------------------------------
    ''Parameters	    :	String containing user and screen input in a xml format
    ''-----------------------------------------------------------------------------------------------------------------------

    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverRide As Boolean = False) As String()

        ' Set only after FuncCreateConnection returns, so a failure during parsing or field
        ' stamping does not try to close a connection that was never created.
        Dim blnConnOpen As Boolean = False
        Try

            ' Replaces any value set through ScrXmlSchema before parsing, so that property reads
            ' back this list after the call.
            XMLSchema = "LON_tInstEnt.xml,LON_tAddress.xml,LON_tCustMsg.xml"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strBusnDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' Concatenates user, screen and log time, for example "U1", "S9" and "T" give "U1S9T";
            ' the same key opens the connection, goes to every DAL lookup and closes it.
            strUnqID = strUID & strScrID & strLogDt
            ' Only row 0 is written, so the parsed XML must supply at least one LON_tInstEnt row
            ' or this line throws; the booking, operating and customer branches all start as the
            ' user's branch.
            ds.Tables("LON_tInstEnt").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ds.Tables("LON_tInstEnt").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ds.Tables("LON_tInstEnt").Rows(0)("CusBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Sanction, value and processing dates all default to the business date.
            ds.Tables("LON_tInstEnt").Rows(0)("SanctionDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ds.Tables("LON_tInstEnt").Rows(0)("ValueDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ds.Tables("LON_tInstEnt").Rows(0)("ProcessingDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strConn = objBbkConfig.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            blnConnOpen = True
            ' The group code is read from the first column of the first row of the XML in index 1
            ' of the result.
            strGroupID = objDAL.FnFetchGroupID(strUnqID, strScrID)
            dsGroupID = objTDll.FnXMLToDS(strGroupID(1))
            ' Only the CCR group copies the group code into the control row.
            If dsGroupID.Tables(0).Rows(0).Item(0) = "CCR" Then
                ds.Tables("TBLCONTROL").Rows(0).Item("GroupID") = dsGroupID.Tables(0).Rows(0).Item(0)
            End If
            ' DL, CCR, JL and LOD get the business date on TBLCONTROL; other groups leave it as
            ' parsed.
            If dsGroupID.Tables(0).Rows(0).Item(0) = "DL" Or dsGroupID.Tables(0).Rows(0).Item(0) = "CCR" Or dsGroupID.Tables(0).Rows(0).Item(0) = "JL" Or dsGroupID.Tables(0).Rows(0).Item(0) = "LOD" Then
                ds.Tables("TBLCONTROL").Rows(0).Item("BusnsDate") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            End If
            ' LOD also stamps the user's branch on the lien reference row.
            If dsGroupID.Tables(0).Rows(0).Item(0) = "LOD" Then
                ds.Tables("SAM_tLienRefDet").Rows(0).Item("BrID_SAM_tLienRefDet") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            End If
            ' The product comes from the menu ID, and the JL rate and nature-status lookups below
            ' depend on it.
            strAccparam = objDAL.FnGetPrdID(strUnqID, strMnuID)
            ds.Tables("LON_tInstEnt").Rows(0)("PrdID") = objTDll.FnXMLToDS(strAccparam(1)).Tables(0).Rows(0).Item("PrdID")

            If dsGroupID.Tables(0).Rows(0).Item(0) = "JL" Then
                Dim StrMktRt() As String
                StrMktRt = objDAL.FnGetJLRate(strBusnDt, strUnqID, ds.Tables("LON_tInstEnt").Rows(0)("PrdID"))
                ' "-1" is treated as success here, as in this method's own result; on any other
                ' code the market rate and ignore percentage keep their parsed values.
                If StrMktRt(0) = "-1" Then
                    ds.Tables("LON_tJLRate").Rows(0).Item("JLMrktRate") = objTDll.FnXMLToDS(StrMktRt(1)).Tables(0).Rows(0).Item("JLMrktRate")
                    ds.Tables("LON_tJLRate").Rows(0).Item("IgnorePer") = objTDll.FnXMLToDS(StrMktRt(1)).Tables(0).Rows(0).Item("IgnorePer")
                End If
            End If
            Dim strPrdNatstus() As String
            Dim dsPrdNatstus As New DataSet
            Dim strNatst As String
            Dim PrdID As String = ds.Tables("LON_tInstEnt").Rows(0)("PrdID")
            strPrdNatstus = objDAL.FnGetPrdNatstus(strUnqID, PrdID)
            ' Flag "Y" sends the moratorium-month and balance-days fields and the repayment
            ' calculation and schedule buttons through FnTaskGroup; any other flag, a non-"-1"
            ' code or an empty result skips this.
            If strPrdNatstus(0) = "-1" Then
                dsPrdNatstus = objTDll.FnXMLToDS(strPrdNatstus(1))
                If dsPrdNatstus.Tables.Count > 0 Then
                    strNatst = dsPrdNatstus.Tables(0).Rows(0)("Flag")
                    If strNatst = "Y" Then
                        Call FnTaskGroup(ds, "TTNMoratoriumMonth", "y", "n", "n", "y", "n")
                        Call FnTaskGroup(ds, "TTNBalanceDays", "y", "n", "n", "y", "n")
                        Call FnTaskGroup(ds, "BTNRepaymentCalc")
                        Call FnTaskGroup(ds, "BTNRepaymentSch")
                    End If
                End If
            End If

            strRet(0) = "-1"
            ' Serializes ds together with the entity collection, so every field set above appears
            ' in the returned XML.
            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            Return strRet

        Catch ex As Exception
            ' Rethrows with the original stack, and the Finally block still runs.
            Throw
        Finally
            If blnConnOpen Then
                objTxn.FuncCloseConnection(strUnqID)
            End If
            ' dsGroupID is a class field, so it is cleared so that nothing from this call is
            ' carried into the next one.
            dsGroupID = Nothing
        End Try

    End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns whatever FnInitPage last assigned, since that method overwrites the field.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
            ' The data and business layer objects keep their own copy of the caption, so the
            ' setter updates them together with the local field.
            objDAL.ScrXmlCaption = value
            objBL.ScrXmlCaption = value
        End Set
    End Property

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

#End Region

End Class
