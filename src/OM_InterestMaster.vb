' Loads, validates and saves interest master records from an event XML message. The two main entry
' points, FnFetchFrmDB and FnSetToDB, branch on the message's operation tag. Each returns a string
' array whose element 0 is "-1" on success and whose element 1 is the screen XML rebuilt with any
' messages. Both start with FnAssgnEvToStr, which fills the shared string fields (user, menu,
' screen, unique ID, key value, connection string) that every later step reads, so it has to run
' first in each call. A connection keyed by the unique ID is opened per call and closed in
' Finally. Write branches run inside a transaction that is committed only while the running status
' stays "-1", and records go to objDAL directly or also into a pending queue through objuna, with
' drafts kept through objDraft.
Imports System.Xml
Imports System.Data
Imports System.Collections.ObjectModel
Imports System.Data.OleDb
Imports System.Math
Imports WELNONO.BL_Loans
Imports WELNONO.DAL_Loans
Imports WELNONOFRW.FRW
''' <summary>
''' Calls share state through the instance fields below. FnAssgnEvToStr overwrites the event fields
''' on every public entry, while fields it does not touch (app, sedit, inthist, msgid, ds) keep
''' whatever an earlier call on the same instance left in them.
''' </summary>
Public Class OM_InterestMaster
    Dim strXML As String
    Dim strMode As String
    Dim strScrID As String
    Dim strUsrID As String
    ''' <summary>
    ''' Operation tag taken from evOprtnTag; it selects the Select Case branch in FnFetchFrmDB and
    ''' FnSetToDB.
    ''' </summary>
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    Dim strLogDate As String
    ''' <summary>
    ''' evDateTime with every space removed; it forms the last part of strUnqID.
    ''' </summary>
    Dim strunqdt As String
    Dim strKeyID As String
    Dim StringXml As String
    Dim strKyFlds As String
    ''' <summary>
    ''' CODE value of the first record row. It is the record key passed to the pending-queue, draft
    ''' and status-entity calls.
    ''' </summary>
    Dim strScrMVal As String
    Dim strTblName As String
    Dim strConn As String
    ''' <summary>
    ''' Concatenation of user ID, menu ID and strunqdt. For user "U1", menu "M5" and evDateTime "d1
    ''' t1" it is "U1M5d1t1". It keys the connection and transaction held by objDATxn and is passed
    ''' to every data-layer call.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Pk_ID of the first record row. The "U" and "G" fetch branches replace it with HDU_PK_ID from
    ''' TBLCONTROLDEF.
    ''' </summary>
    Dim strpkid As String

    Dim intretval As Integer

    Dim colParam As Collection
    ''' <summary>
    ''' Entity collections parsed from the event XML, each keyed by "NAME" and "INNERTEXT". They are
    ''' rewritten by the status calls and serialized back into every reply.
    ''' </summary>
    Dim ColnEntVar() As Collection

    ''' <summary>
    ''' Screen data set from the last parse: the record table (strTblName) plus the TBLCONTROLDEF
    ''' control table. The "U" fetch branch replaces it with the pending-queue reply.
    ''' </summary>
    Dim dsobj As New DataSet
    Dim retval() As String

    Dim objBL As New BL_InterestMaster
    Dim objDAL As New DAL_InterestMaster

    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    ''' <summary>
    ''' Reply array of FnSetToDB. Element 0 is reset to "-1" at the start of each call and set to
    ''' "0" or a validator code on failure.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrLclRet(2) As String
    ''' <summary>
    ''' True from the moment a transaction begins until it is committed or rolled back. The Finally
    ''' block of FnSetToDB rolls back whenever it is still True, which covers exceptions and any
    ''' branch that leaves the transaction open.
    ''' </summary>
    Dim TxnFlag As Boolean = False
    Dim StrOprBrID As String
    Dim strDispFlds As String
    ''' <summary>
    ''' Message XML that starts as an empty ERRMSG element. FuncAppendMessage adds entries to it and
    ''' FuncSetXMLString embeds it in each reply.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    Private objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objDALBS As New DAL_WELNONO.clsWELNONO

    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objBSGen As New WELNONOGEN.clsWELNONOGEN
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private ObjWELNONO As New DAL_WELNONO.clsWELNONO
Private objtll As New WELNONOFRW.FRW.TTDeveloper.StrManip
Private objsys As New DAL_WELNONO.clsWELNONO
    Dim strlang As String


    Dim dsTmp As New DataSet

    Dim retvalhis(3) As String
    Dim retvalun(3) As String
    Dim retvaldr(3) As String
    ''' <summary>
    ''' Running status inside a FnSetToDB transaction. It starts at "-1", any failed step sets it to
    ''' "0", and it alone decides commit or rollback in the "NC", "GC" and "MC" branches.
    ''' </summary>
    Dim strretval As String
    ''' <summary>
    ''' inthist, app and sedit are passed as flags to FnInsIntMst and FnUPDIntMst. Each write branch
    ''' sets the ones it passes before the call.
    ''' </summary>
    Dim inthist As Integer = 0
    Dim app As String = "N"
    Dim sedit As String = "Y"
    Dim ds As New DataSet
    Dim code As String
    Dim dsmod As New DataSet
    Dim dsOM As New DataSet
    Dim ds1 As New DataSet
    Dim strsdxml As String
    Dim resbol() As String
    Dim strchkapp() As String
    Dim strapp As String
    Dim strtest() As String
    Dim dsapp As New DataSet
    Dim msgid As String

    Dim StrMsgParam As String

    Dim strerrmsg1 As String
#Region "Form Level Functions"
    ''' <summary>
    ''' FnAssgnEvToStr function used to assign the event xml to string variables that would be used to processing in the function
    ''' </summary>
    ''' <param name="strXML">XML String</param>
    ''' <param name="Coln">Collections</param>
    ''' <param name="DS">DataSet</param>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        ' These locals shadow the dsTmp and dsmod fields, so parsing the event leaves those fields
        ' untouched.
        Dim dsTmp, dsmod As DataSet
        Try
            DS = New DataSet
            dsmod = New DataSet
            dsTmp = New DataSet
            ' The first parse fills the entity collections and the record data set under the
            ' screen schema. The second fills dsTmp, whose first row carries the ev* event
            ' attributes read below.
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXML, dsTmp, dsmod, StrErrMsg)
            strUsrID = dsTmp.Tables(0).Rows(0)("evUsrId")
            strScrID = dsTmp.Tables(0).Rows(0)("evScrId")
            strOPRTN = dsTmp.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dsTmp.Tables(0).Rows(0)("evMnuId")
            strLogDt = dsTmp.Tables(0).Rows(0)("evDateTime")
            strLogDate = dsTmp.Tables(0).Rows(0)("evDateTime")
            strunqdt = dsTmp.Tables(0).Rows(0)("evDateTime")
            ' Example: evDateTime "d1 t1" becomes "d1t1".
            strunqdt = Replace(strunqdt, " ", "")
            strlang = dsTmp.Tables(0).Rows(0)("evUsrBrwLang")
            strTblName = DS.Tables(0).TableName
            ' This always yields "CODE". It throws when the first table has no CODE column,
            ' because the name lookup returns Nothing.
            strKyFlds = DS.Tables(0).Columns("CODE").ColumnName
            ' The record table needs at least one row. Rows(0) throws otherwise, and the exception
            ' is rethrown to the caller.
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("CODE")
            ' Snapshot of the parsed record as XML. Later steps rebuild working data sets from
            ' this string rather than reusing dsobj.
            StringXml = objthedll.FnDSToXML(DS)
            strConn = objBConfg.GetCnStr
            strUnqID = strUsrID + strMnuID + strunqdt
            strpkid = DS.Tables(strTblName).Rows(0).Item("Pk_ID")
            StrOprBrID = dsTmp.Tables(0).Rows(0)("evBrId")
            strDispFlds = DS.Tables(strTblName).Rows(0).Item("DESCR")
        Catch ex As Exception
            ' Rethrows with the original stack trace; no cleanup is needed here.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Scans every entity collection and rewrites INNERTEXT on each one whose NAME matches. A
    ''' Collection item cannot be assigned in place, so the item is removed and re-added under the
    ''' same key. With Uppend the old text is kept in front, so "ab" plus "c" gives "abc". When no
    ''' NAME matches, nothing changes.
    ''' </summary>
    Private Function FnChangeColValues(ByVal ItemName As String, ByVal ItemValue As String, Optional ByVal Uppend As Boolean = False)
        Try
            Dim Loopx As Integer
            Dim TT As Object
            For Loopx = 0 To UBound(ColnEntVar)
                If ColnEntVar(Loopx).Item("NAME") = ItemName Then
                    TT = ColnEntVar(Loopx).Item("INNERTEXT")
                    ColnEntVar(Loopx).Remove("INNERTEXT")
                    If Uppend Then
                        ColnEntVar(Loopx).Add(TT + ItemValue, "INNERTEXT")
                    Else
                        ColnEntVar(Loopx).Add(ItemValue, "INNERTEXT")
                    End If
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a new string column to the first table and sets it in the first row.
    ''' DataColumnCollection.Add throws DuplicateNameException if a column of that name already
    ''' exists, and the table must already have a row.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region
#Region "Form Level Methods"
    ''' <summary>
    ''' FnFetchFrmDB method is used to fetch the Data from the Proc and return as XML
    ''' </summary>
    ''' <param name="XMLStr">XML String Template</param>
    ''' <returns>String Array containing Error Status and the Result XML</returns>
    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()
        ' Read path. It parses the event, opens the connection, then each tag branch builds a data
        ' set and merges record status into the entities before serializing the reply.
        Try
            Dim retval() As String
            Dim retvaltmp() As String
            Dim strpk As String
            Dim primarykeyval As String
            Dim dsDB As DataSet
            Dim dstmp As DataSet
            Dim dtlob As DataTable
            ReDim retval(2)
            ' Fills the shared fields and dsobj, which every branch below reads.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            ' Control-table key, used only by the "H" history branch.
            primarykeyval = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Same CODE value as strScrMVal; the "M" and "V" branches pass it to the data-layer
            ' reads.
            strpk = dsobj.Tables(strTblName).Rows(0)("CODE")
            ' Opened before branching. The Finally block closes it even when a branch returns
            ' early.
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN
                ' Only validates the entered data and returns it with DCODE cleared; nothing is
                ' read from the database here.
                Case "N" ' New Mode Of Operation
                    Dim dsNC As New DataSet
                    ' Rebuilt from the StringXml snapshot, so the XML given to the validator does
                    ' not share rows with dsobj.
                    dsNC = objthedll.FnXMLToDS(StringXml)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsNC, StrErrMsg)

                    StrLclRet = objBL.FnRecValdtn(XMLStr)
                    ' Any status other than "-1" is a validation failure. The validator's text
                    ' becomes the message and its status code is returned as element 0.
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsNC, StrErrMsg)
                        Return StrLclRet
                    End If
                    dsobj.Tables(strTblName).Rows(0).Item("DCODE") = ""
                    retval(0) = "-1"
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    retval(1) = XMLStr


                ' Three outcomes of the pending-queue lookup. "6" only adds message P009, any
                ' other value except "0" loads the pending copy, and "0" reads the stored record.
                Case "M"
                    Dim dsFC As New DataSet
                    Dim dsFU As New DataSet
                    dsFC = objthedll.FnXMLToDS(StringXml)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsFC, StrErrMsg)
                    StrLclRet = objBL.FnRecValdtn(XMLStr)
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsFC, StrErrMsg)
                        Return StrLclRet
                    End If
                    retval = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                    ' Element 0 stays "6", so the caller sees that code rather than "-1".
                    If retval(0) = "6" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strlang), "")
                        retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsFC, StrErrMsg)
                    ElseIf retval(0) <> "0" Then
                        ' The queue reply's first cell holds the record XML itself, so a second
                        ' parse unwraps it into the record data set.
                        dsFU = objthedll.FnXMLToDS(retval(1))
                        dsFC = objthedll.FnXMLToDS(dsFU.Tables(0).Rows(0)(0))
                        ' With no rows, control falls through to the final Return and the queue
                        ' reply goes back unchanged.
                        If dsFC.Tables(0).Rows.Count > 0 Then
                            objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "N", "N")
                            dsDB = New DataSet
                            StrLclRet = objDAL.FnFetchRecStatus(strUnqID, strScrID, dsFC.Tables(strTblName).Rows(0).Item("CODE"))
                            If StrLclRet(0) = "-1" Then
                                dsDB = objthedll.FnXMLToDS(StrLclRet(1))
                                ' Copies SendToEdit, LstModBy and LstModDt into the matching
                                ' entity items. This happens only when FnFetchRecStatus returns
                                ' "-1"; otherwise the entities keep the values
                                ' FnReturnRecStatusEnt gave them.
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDB.Tables(0).Rows(0)("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDB.Tables(0).Rows(0)("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDB.Tables(0).Rows(0)("LstModDt"))
                            End If
                            retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsFC, StrErrMsg)
                            Return retval
                        End If
                    Else
                        ' Queue status "0" leads here: the record is read through Fngetdata by its
                        ' CODE.
                        retvaltmp = objDAL.Fngetdata(strScrID, strUnqID, strpk, strlang)
                        dsDB = New DataSet
                        dtlob = New DataTable
                        dsDB = objthedll.FnXMLToDS(retvaltmp(1))
                        ' Copied because a DataTable can belong to only one DataSet, and adding
                        ' the original from dsobj would throw.
                        dtlob = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsDB.Tables.Add(dtlob)
                        ' Passes "Y" as the first trailing flag, where the pending-copy path above
                        ' passes "N".
                        objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y", "N")
                        dstmp = New DataSet
                        StrLclRet = objDAL.FnFetchRecStatus(strUnqID, strScrID, dsDB.Tables(strTblName).Rows(0).Item("CODE"))
                        If StrLclRet(0) = "-1" Then
                            dstmp = objthedll.FnXMLToDS(StrLclRet(1))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dstmp.Tables(0).Rows(0)("SendToEdit"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dstmp.Tables(0).Rows(0)("LstModBy"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dstmp.Tables(0).Rows(0)("LstModDt"))
                        End If
                        retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDB, StrErrMsg)
                        retval(0) = "-1"
                        Return retval


                    End If


                ' Loads a pending queue entry by the control table's HDU_PK_ID, unwraps the record
                ' stored in its first cell and returns it with status fields merged.
                Case "U"
                    Dim dsUA As DataSet
                    Dim StrRetunaut() As String
                    strpkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    StrRetunaut = objuna.FnGETUnAuth(strUnqID, strpkid)

                    ' dsobj now holds the queue reply rather than the screen data for the rest of
                    ' this call.
                    dsobj = objthedll.FnXMLToDS(StrRetunaut(1))

                    dsUA = New DataSet
                    dsUA = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0))

                    objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "N", "N")

                    dstmp = New DataSet
                    ' Status is looked up by the CODE of the unwrapped record, not by the CODE in
                    ' the incoming event.
                    StrLclRet = objDAL.FnFetchRecStatus(strUnqID, strScrID, dsUA.Tables(strTblName).Rows(0).Item("CODE"))
                    If StrLclRet(0) = "-1" Then
                        dstmp = objthedll.FnXMLToDS(StrLclRet(1))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dstmp.Tables(0).Rows(0)("SendToEdit"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dstmp.Tables(0).Rows(0)("LstModBy"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dstmp.Tables(0).Rows(0)("LstModDt"))
                    End If
                    Dim strXmlMsg As String
                    strXmlMsg = objXMLMsg.FuncSetXMLString(ColnEntVar, dsUA, StrErrMsg)

                    retval(0) = "-1"
                    retval(1) = strXmlMsg

                ' Validates the entered key data first, then reads the record through Fnviewdata
                ' and returns it with the control table attached.
                Case "V"
                    Dim dsFV As New DataSet
                    Dim dtFV As New DataTable
                    Dim DsUnAuth As New DataSet
                    Dim dsReturnStatus As New DataSet
                    Dim retvaU() As String

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    StrLclRet = objBL.FnRecValdtn(objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    retvaU = objDAL.Fnviewdata(strScrID, strUnqID, strpk, strlang)
                    If retvaU(0) = "-1" Then

                        dsFV = objthedll.FnXMLToDS(retvaU(1))
                        dtFV = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsFV.Tables.Add(dtFV)

                        objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y", "N")

                        Dim dsrv As New DataSet
                        StrLclRet = objDAL.FnFetchRecStatus(strUnqID, strScrID, dsFV.Tables(strTblName).Rows(0).Item("CODE"))
                        If StrLclRet(0) = "-1" Then
                            dsrv = objthedll.FnXMLToDS(StrLclRet(1))

                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsrv.Tables(0).Rows(0)("SendToEdit"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsrv.Tables(0).Rows(0)("LstModBy"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsrv.Tables(0).Rows(0)("LstModDt"))
                        End If

                        retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsFV, StrErrMsg)
                        ' The integer -1 is converted implicitly to the string "-1".
                        retval(0) = -1
                        Return retval

                    Else
                        ' On a failed read, the data layer's element 1 becomes the message text
                        ' and status "0" is returned with the original screen data.
                        StrErrMsg = retvaU(1)
                        retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        retval(0) = "0"
                        Return retval

                    End If

                ' Reads history by the control table's HDU_PK_ID, not by CODE. The reply is parsed
                ' without checking element 0 of FnGetHist's result.
                Case "H"
                    Dim dsH As New DataSet
                    Dim dtH As New DataTable
                    Dim retvH() As String
                    retvH = objDAL.FnGetHist(strUnqID, strScrID, primarykeyval)

                    dsH = objthedll.FnXMLToDS(retvH(1))
                    dtH = dsobj.Tables("TBLCONTROLDEF").Copy
                    dsH.Tables.Add(dtH)

                    objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y", "N")

                    Dim dsrvh As New DataSet
                    StrLclRet = objDAL.FnFetchRecStatus(strUnqID, strScrID, dsH.Tables(strTblName).Rows(0).Item("CODE"))
                    If StrLclRet(0) = "-1" Then
                        dsrvh = objthedll.FnXMLToDS(StrLclRet(1))

                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsrvh.Tables(0).Rows(0)("SendToEdit"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsrvh.Tables(0).Rows(0)("LstModBy"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsrvh.Tables(0).Rows(0)("LstModDt"))
                    End If
                    retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsH, StrErrMsg)
                    retval(0) = -1
                    Return retval

                Case "G" 'Get from Draft
                    Dim dsD As New DataSet
                    Dim dtD As New DataSet
                    Dim retDrft() As String
                    Dim colIdx As Integer
                    ' The draft is looked up by HDU_PK_ID, and strpkid is overwritten with that
                    ' value for use below.
                    strpkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    retDrft = objDraft.FnGetDraft(strUnqID, strpkid)

                    dsD = objthedll.FnXMLToDS(retDrft(1))
                    ' The draft reply's first cell holds the saved screen XML, which this second
                    ' parse unwraps.
                    dtD = objthedll.FnXMLToDS(dsD.Tables(0).Rows(0)(0))

                    ' Copies by column position, so the draft's first table needs the same column
                    ' order and at least as many columns. strTblName is the first table's name, so
                    ' the loop bound and the target table refer to the same table.
                    For colIdx = 0 To dsobj.Tables(0).Columns.Count - 1
                        dsobj.Tables(strTblName).Rows(0).Item(colIdx) = dtD.Tables(0).Rows(0).Item(colIdx)
                    Next

                    ' The positional copy also overwrote Pk_ID, so it is reset to the draft key.
                    dsobj.Tables(strTblName).Rows(0).Item("Pk_ID") = strpkid
                    retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    retval(0) = -1
            End Select

            ' The "N", "U" and "G" branches end here. A tag matching no Case returns the
            ' three-element array from ReDim with every element Nothing.
            Return retval

        Catch ex As Exception
            Throw
        Finally

            ' Runs on every exit, including early returns and rethrown exceptions.
            objDATxn.FuncCloseConnection(strUnqID)

        End Try
    End Function
    ''' <summary>
    ''' Write path. Each tag branch validates and writes through objDAL, objuna or objDraft inside a
    ''' transaction. Element 1 of the reply is always rebuilt at the end from dsobj and the
    ''' accumulated StrErrMsg.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()

        Dim dsMsg As DataSet

        Try
            ' Both statuses are reset because they are fields and would otherwise carry a failure
            ' over from an earlier call.
            strretval = "-1"
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)

            objDATxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN
                ' "NC" inserts a new record. "GC" does the same and then deletes the draft it came
                ' from.
                Case "NC", "GC"
                    ds = objthedll.FnXMLToDS(StringXml)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                    StrLclRet = objBL.FnRecValdtn(XMLStr)
                    If StrLclRet(0) = "-1" Then
                        ' DCODE is dropped before the insert, so the data layer never receives
                        ' that column.
                        ds.Tables(0).Columns.Remove("DCODE")
                        dsMsg = New DataSet
                        dsMsg = ds.Copy
                        dsMsg.Tables.Remove("TBLCONTROLDEF")
                        strXML = objthedll.FnDSToXML(dsMsg)
                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                        ' An approval-check result of "0" inserts the record with app "Y", sedit
                        ' "N" and inthist 1. Any other result inserts it with app "N", sedit "Y"
                        ' and inthist 0 and also adds a pending queue entry.
                        strchkapp = objuna.FnChkApprv(strUnqID, strMnuID)
                        ' The transaction starts only after validation has passed, so a validation
                        ' failure leaves TxnFlag False and nothing to roll back.
                        objDATxn.FuncBeginTransaction(strUnqID, 4096)
                        TxnFlag = True
                        If strchkapp(0) = "0" Then
                            app = "Y"
                            sedit = "N"
                            inthist = 1
                            StrLclRet = objDAL.FnInsIntMst(strUnqID, strScrID, strXML, strLogDt, strUsrID, app, sedit, inthist, strUnqID, AllowOverride, strMnuID, strOPRTN, strlang, strchkapp(0))
                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                            Else
                                ' P020 is appended only when the insert returned "-1".
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strlang), "")
                            End If
                        Else
                            app = "N"
                            sedit = "Y"
                            inthist = 0
                            StrLclRet = objDAL.FnInsIntMst(strUnqID, strScrID, strXML, strLogDt, strUsrID, app, sedit, inthist, strUnqID, AllowOverride, strMnuID, strOPRTN, strlang, strchkapp(0))
                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strlang), "")
                            End If
                            ' If a parent menu is set and it has no pending entry yet ("0"), the
                            ' parent entry is queued first with _ParentXML and this screen's entry
                            ' only after that succeeds. If the parent already has an entry, only
                            ' this screen's entry is added. Any failed insert sets strretval to
                            ' "0", which forces the rollback below.
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                        If StrLclRet(0) <> "-1" Then
                                            strretval = "0"
                                        End If
                                    Else
                                        strretval = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                    If StrLclRet(0) <> "-1" Then
                                        strretval = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                End If

                            End If


                        End If
                        ' The draft is deleted by strpkid, the event's Pk_ID. A failure appends
                        ' P027 and forces rollback even when the insert succeeded.
                        If strOPRTN = "GC" Then
                            StrLclRet = objDraft.FnDeleteDraft(strUnqID, strpkid)
                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "VALIDATION", objthedll.FNReadResource("P027", strlang), "")
                            End If
                        End If
                        ' Example: the insert returns "-1" but a queue insert returns "0", so
                        ' strretval is "0", the work is rolled back and StrRet(0) becomes "0".
                        If strretval = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            StrRet(0) = "-1"
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            StrRet(0) = "0"
                            TxnFlag = False
                        End If
                    Else
                        ' Validation failed: the validator's status and text are passed on and no
                        ' transaction was opened.
                        StrErrMsg = StrLclRet(1)
                        StrRet(0) = StrLclRet(0)
                    End If

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                ' Updates an existing record, directly when the approval check returns "0",
                ' otherwise through the pending queue.
                Case "MC"
                    ds = objthedll.FnXMLToDS(StringXml)
                    strsdxml = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    resbol = objBL.FnRecValdtn(strsdxml)
                    If resbol(0) = "-1" Then
                        strConn = objBConfg.GetCnStr
                        strchkapp = objuna.FnChkApprv(strUnqID, strMnuID)
                        objDATxn.FuncBeginTransaction(strUnqID, 4096)
                        TxnFlag = True
                        If strchkapp(0) = "0" Then
                            sedit = "N"
                            inthist = 0
                            ' No approval needed: the record is updated with sedit "N".
                            StrLclRet = objDAL.FnUPDIntMst(strScrID, strUnqID, StringXml, strLogDt, strUsrID, AllowOverride, sedit, inthist, strMnuID, strOPRTN, strlang, strchkapp(0))
                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                            End If
                        Else
                            ' Approval needed. With no pending entry ("0") the record is updated
                            ' with sedit "Y" and queue entries are added using the same parent
                            ' rule as the insert branch. With an existing entry, only that entry
                            ' is rewritten through FnUpdateUnAuth and the record itself is not
                            ' updated.
                            retval = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                            If retval(0) = "0" Then
                                sedit = "Y"
                                inthist = 0
                                StrLclRet = objDAL.FnUPDIntMst(strScrID, strUnqID, StringXml, strLogDt, strUsrID, AllowOverride, sedit, inthist, strMnuID, strOPRTN, strlang, strchkapp(0))

                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                End If
                                If _ParentMnuId <> "" Then
                                    StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID)
                                    If StrLclRet(0) = "0" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, _ParentXML)
                                        If StrLclRet(0) = "-1" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                            If StrLclRet(0) <> "-1" Then
                                                strretval = "0"

                                            End If
                                        Else
                                            strretval = "0"
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                        If StrLclRet(0) <> "-1" Then
                                            strretval = "0"
                                        End If
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                    If StrLclRet(0) <> "-1" Then
                                        strretval = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, StringXml, strUsrID, strLogDate)
                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                End If
                            End If
                        End If
                        ' On commit StrRet(0) stays at the "-1" set at entry and message P001 is
                        ' appended.
                        If strretval = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang), "")
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            StrRet(0) = "0"
                            TxnFlag = False
                        End If

                        StrLclRet(1) = StrErrMsg
                    Else

                        ' Validation failed: no transaction is opened and the validator's code and
                        ' text are passed on.
                        StrRet(0) = resbol(0)
                        StrErrMsg = resbol(1)
                    End If
                ' Approves a pending entry: it moves the queued data into the record and removes
                ' the entry, inside one transaction.
                Case "A"
                    app = "Y"
                    sedit = "N"
                    inthist = 1

                    dsapp = objthedll.FnXMLToDS(StringXml)
                    dsapp.Tables(0).Rows(0).Item("Pk_ID") = strpkid
                    StringXml = objthedll.FnDSToXML(dsapp)

                    objDATxn.FuncBeginTransaction(strUnqID, 4096)
                    TxnFlag = True
                    ' The transaction is open before FnApprove, so the approval itself is undone
                    ' on rollback. A result of "1" carries the queue row as XML in element 1; "2"
                    ' to "5" select the failure messages below.
                    strchkapp = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrID, strUsrID, strLogDate)
                    If strchkapp(0) = "1" Then
                        dsOM = objthedll.FnXMLToDS(strchkapp(1))
                        ' The queue row's first cell holds the stored record XML.
                        ds1 = objthedll.FnXMLToDS(dsOM.Tables(0).Rows(0)(0))
                        ds = ds1.Copy
                        Dim j As Integer
                        ' Each queue column is added to the record's first row as a string column,
                        ' so the update receives record and queue fields in one row. A name shared
                        ' by both throws, and Finally then rolls back because TxnFlag is still
                        ' True.
                        For j = 0 To dsOM.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsOM.Tables(0).Columns(j).ToString(), dsOM.Tables(0).Rows(0).Item(j))
                        Next
                        ds.Tables(0).Columns.Remove("DCODE")
                        objDAL.ScrXmlSchema = _ScrXmlSchema

                        StringXml = objthedll.FnDSToXML(ds)
                        StrLclRet = objDAL.FnUPDIntMst(strScrID, strUnqID, StringXml, strLogDt, strUsrID, AllowOverride, sedit, inthist, strMnuID, strOPRTN, strlang, strchkapp(0))

                        ' The queue entry is deleted whatever the update returned. Commit needs
                        ' both calls to return "-1"; otherwise both are rolled back.
                        retvalun = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                        If StrLclRet(0) = "-1" And retvalun(0) = "-1" Then
                            msgid = "P003"
                        Else
                            msgid = "E001"
                        End If
                        If StrLclRet(0) = "-1" And retvalun(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            StrRet(0) = "0"
                            TxnFlag = False
                        End If
                    Else
                        ' No commit or rollback here. TxnFlag stays True, so the Finally block
                        ' rolls back the transaction opened above.
                        StrRet(0) = "0"
                        If strchkapp(0) = "2" Then

                            msgid = "P014"
                        ElseIf strchkapp(0) = "3" Then
                            msgid = "P007"

                        ElseIf strchkapp(0) = "4" Then
                            msgid = "V040"
                        ElseIf strchkapp(0) = "5" Then
                            msgid = "P008"

                        End If
                    End If
                    ' Runs on success and failure alike, using the message ID chosen above.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, msgid, "PROCESS", objthedll.FNReadResource(msgid, strlang), "")

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                Case "NF"
                    objDATxn.FuncBeginTransaction(strUnqID, 4096)
                    TxnFlag = True
                    ' Saves the screen as a new draft. StrRet becomes FnInsertDraft's own array,
                    ' and P005 is appended on "-1", P026 otherwise.
                    StrRet = objDraft.FnInsertDraft(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, StringXml, strUsrID, strLogDate)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strlang), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    End If
                    ' Commits only on "-1" from the draft call; either way TxnFlag is cleared, so
                    ' Finally does not roll back again.
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If
                Case "GF"

                    objDATxn.FuncBeginTransaction(strUnqID, 4096)
                    TxnFlag = True
                    ' Same as "NF" but rewrites the existing draft keyed by strpkid.
                    StrRet = objDraft.FnUpdateDraft(strUnqID, strpkid, strDispFlds, StringXml, strUsrID, strLogDate)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strlang), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If
                ' Rejects a pending entry: FnReject runs first, then the record is updated with
                ' sedit "R" and "R" in place of the approval result.
                Case "R"

                    strConn = objBConfg.GetCnStr
                    sedit = "R"
                    inthist = 0
                    objDATxn.FuncBeginTransaction(strUnqID, 4096)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrID)

                    If StrLclRet(0) = "-1" Then
                        ' Runs only after the reject returned "-1", so a failed reject skips the
                        ' update entirely.
                        StrLclRet = objDAL.FnUPDIntMst(strScrID, strUnqID, StringXml, strLogDt, strUsrID, AllowOverride, sedit, inthist, strMnuID, strOPRTN, strlang, "R")
                        If StrLclRet(0) = "-1" Then

                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strlang), "")
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                            If StrLclRet(0) = "-1" Then

                                objDATxn.FuncCommitTransaction(strUnqID)
                                TxnFlag = False
                            Else

                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang), "")
                                StrLclRet(1) = StrErrMsg
                                StrLclRet(0) = "0"
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                                objDATxn.FuncRollbackTransaction(strUnqID)
                                TxnFlag = False
                            End If

                        End If

                    End If
                    ' TxnFlag is still True when either call failed. For example, FnReject returns
                    ' "0", the update is skipped, status becomes "0", E001 is appended and Finally
                    ' rolls back.
                    If TxnFlag Then
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang), "")
                    End If


            End Select
            ' Every branch reaches this line, so messages appended anywhere in the branch reach
            ' the caller through StrErrMsg.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw

        Finally
            ' Rolls back on exceptions and on any branch that left the transaction open, such as a
            ' failed "A" approval or "R" rejection.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If

            objDATxn.FuncCloseConnection(strUnqID)

        End Try

    End Function

    ''' <summary>
    ''' Parses into a local dsobj that shadows the field and returns it re-serialized with status
    ''' "-1". There is no Try block, so parse errors propagate to the caller.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        Dim dsobj As New DataSet

        Dim retarray(2) As String
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
        retarray(0) = "-1"
        retarray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
        Return retarray


    End Function

    Public Function FnInitPage(ByVal XMLStr As String) As String()
        Try
            Dim retarray(2) As String
            Dim dsTmp As New DataSet
            Dim dsmod As New DataSet
            ' The dsobj field is replaced, so later calls on this instance start from the initial
            ' page data.
            dsobj = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, dsTmp, dsmod, StrErrMsg)

            ' Copies the event's branch ID into the first row of TBLCONTROL, which must exist with
            ' at least one row.
            dsobj.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = dsTmp.Tables(0).Rows(0)("evBrId")
            retarray(0) = "-1"
            retarray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            Return retarray
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Builds a unique ID of the same user + menu + date shape as FnAssgnEvToStr, storing the menu
    ''' ID in strScrID. It then returns the list items for strPurpose as XML. The strUsrID,
    ''' strScrID, strunqdt and strUnqID fields are overwritten.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Dim dstmp As New DataSet
        Dim dstmpmod As DataSet
        Try


            dstmpmod = New DataSet
            objXMLMsg.FuncGetXMLString(strxml, dstmp, dstmpmod, StrErrMsg)

            strUsrID = dstmp.Tables(0).Rows(0)("evUsrId")
            strScrID = dstmp.Tables(0).Rows(0)("evMnuId")
            strunqdt = dstmp.Tables(0).Rows(0)("evDateTime")
            strunqdt = Replace(strunqdt, " ", "")

            strUnqID = strUsrID + strScrID + strunqdt
            dstmpmod = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, Nothing, Nothing)

            Return objthedll.FnDSToXML(dstmpmod)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Function FuncGenCode is used to Get a Values from DB.
    ''' </summary>
    ''' <param name="strunqid">Unique ID</param>
    ''' <param name="strPurpose">Purpose for which value is fetched from the DB. It is sequence name in Table in TTSEQ_LSTVAL</param>
    ''' <returns>It returns a Value as a String.</returns>
    Public Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String) As String
        ' Only reads the next value and returns the Value column of the first row. With no table
        ' or no row it returns Nothing, the default of a String function. FuncSetCode below also
        ' writes the value back.
        Try
            Dim dsSeq, dsFin As DataSet

            dsSeq = New DataSet
            dsFin = New DataSet
            With objSeqGen
                dsSeq = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose))
                If dsSeq.Tables.Count > 0 Then
                    If dsSeq.Tables(0).Rows.Count > 0 Then
                        FuncGenCode = dsSeq.Tables(0).Rows(0)("Value")
                        ' Exit Try leaves the block once the value is set; the empty Finally adds
                        ' no work.
                        Exit Try
                    End If
                End If
            End With

        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Function FuncSetCode is used to Get and Set the value in the DB.
    ''' </summary>
    ''' <param name="strunqid">Unique ID</param>
    ''' <param name="strPurpose">Purpose for which value is fetched from the DB. It is sequence name in Table in TTSEQ_LSTVAL</param>
    ''' <returns>It returns a Value as a String.</returns>
    Public Function FuncSetCode(ByVal strunqid As String, ByVal strPurpose As String) As String
        ' Fetches the next value, passes it to SetNextValue, and returns the Value column from
        ' SetNextValue's reply rather than the fetched one. If the fetch yields no row,
        ' SetNextValue is never called and the result is Nothing.
        Try
            Dim strFetValue As String
            Dim dsSeq, dsFin As DataSet

            dsSeq = New DataSet
            dsFin = New DataSet
            With objSeqGen
                dsSeq = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose))
                If dsSeq.Tables.Count > 0 Then
                    If dsSeq.Tables(0).Rows.Count > 0 Then
                        strFetValue = dsSeq.Tables(0).Rows(0)("Value")
                        dsFin = objthedll.FnXMLToDS(.SetNextValue(strunqid, strFetValue, strPurpose))
                        FuncSetCode = dsFin.Tables(0).Rows(0)("Value")
                        Exit Try
                    End If
                End If
            End With

        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function
    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String) As String()
        Try
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "Form Level Properties"
    ''' <summary>
    ''' Copied into objBL before each validation in both FnFetchFrmDB and FnSetToDB.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    ''' <summary>
    ''' Passed to every schema-based parse of the event XML and copied into objBL and objDAL before
    ''' validating or writing.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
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
    ''' <summary>
    ''' When not empty, the "NC", "GC" and "MC" write paths queue an entry under this menu before
    ''' queuing this screen's own entry.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' XML stored as the parent menu's queue entry when ParentMnuId is set and that menu has no
    ''' pending entry yet.
    ''' </summary>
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
