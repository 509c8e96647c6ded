' Holds per-instance state for a partial class: strings for screen, user, mode, key and connection
' context, DataSets and string arrays for intermediate results, and business-layer, data-access
' and framework helper objects. Every field declared with New is created when an instance is
' built, while plain arrays and collections start as Nothing until assigned.
Imports System.Data
Imports System.Data.SqlClient
Imports System
Imports TTDataAccess
Imports WELNONO.BL_Loans
Imports WELNONO.DAL_Loans
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Partial Public Class OM_AcctSchDetl

    Dim strXML As String
    Dim strMode As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    Dim strLogDate As String
    Dim strunqdt As String
    Dim strKeyID As String
    Dim StringXml As String
    Dim strKyFlds As String
    Dim strScrMVal As String
    Dim strTblName As String
    Dim strConn As String
    Dim strUnqID As String
    Dim strpkid As String
    Dim intretval As Integer

    ''' <summary>
    ''' colParam and the ColnEntVar array are Nothing until assigned, so they must be created or
    ''' dimensioned with ReDim before use.
    ''' </summary>
    Dim colParam As Collection
    Dim ColnEntVar() As Collection
    Dim dsobj As New DataSet
    Dim retval() As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    ''' <summary>
    ''' A bound of 2 gives three elements, indices 0 through 2, each starting as Nothing.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrLclRet(2) As String
    Dim StrLclRet1(2) As String
    Dim TxnFlag As Boolean = False

    Dim strprdid As String
    Dim stracctid As String
    Dim strpurpose As String

    ''' <summary>
    ''' Starts as an empty ERRMSG element.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"

    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    Dim strlang As String
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String

    Dim ObjIntParam As New clsintparam
    Dim objDalComm As New DALCommon.ClsDAL_RepayCalc
    Dim StrMsgParam As String
    Dim strret1 As String


    Dim objBL As New BL_AcctSchDetl
    Dim objDAL As New DAL_AcctSchDetl
    ''' <summary>
    ''' objthedll and objtll are separate StrManip instances, just as ObjIntParam and objparam are
    ''' separate clsintparam instances.
    ''' </summary>
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As New clsXMLMessage
    Dim objDALBS As New DAL_WELNONO.clsWELNONO
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objBSGen As New clsWELNONOGEN
    Dim objBConfg As New CBS_Config
    Dim objuna As New TTUnAuthorized
    Dim ObjWELNONO As New clsWELNONO
    Dim objtll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objparam As New clsintparam
    Dim StrOprBrID As String
    Dim strDispFlds As String
    Dim strhispkid As String
    ''' <summary>
    ''' In VB.NET each name in this list gets its own New DataSet, not one shared object.
    ''' </summary>
    Dim ds, dscoln, dsrev, dsun, dsmod As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' Only str is a plain String; strrev, strauth and str1 are arrays left as Nothing.
    ''' </summary>
    Dim strrev(), strauth(), str, str1() As String
    Dim dstest As New DataSet
    Dim retstr As String
    Dim dssel As New DataSet
    Dim strsel(), strhis(), strdrft() As String
    Dim dshis, dsdrft As New DataSet
    Dim objsys As New clsWELNONO
    Dim dsTmp As New DataSet
    ''' <summary>
    ''' Only retvalun is sized, with three elements; retvalhis and retvaldr stay Nothing until
    ''' assigned.
    ''' </summary>
    Dim retvalhis(), retvalun(2), strretval, retvaldr() As String
    Dim app, sedit As String
    Dim inthist As Integer
    Dim revid As String
    Dim dsnew As New DataSet
    Dim strchkapp(), resbol() As String
    Dim strsdxml As String
    Dim dsOM, ds1, dsapp As New DataSet
    Dim strapp As String
    Dim strtest() As String
    Dim msgid, strbrid, strUserID As String
    Dim intcnt As Integer
    Dim OBJTEST As New DAL_Loans.LnRephasement
    Dim objWELNONOGEN As New clsWELNONOGEN

End Class
