' Deletes a loan account entry inside one database transaction, and offers helpers for list
' lookups, appraiser fees, checks for unapproved child records, approval status and deposit
' product lookup. The methods share class fields. Each request is parsed by
' objXMLMsg.FuncGetXMLString into ds and ColnEntVar, and strUnqID is built from user, screen and
' timestamp; that key names the connection and transaction in objTxn. Results travel as string
' arrays in which element 0 equal to "-1" means success and element 1 carries XML. FnDeleteFrmDB
' picks its path from the screen's group ID. Each path removes unauthorised records before
' deleting the account master, then commits or rolls back.
Imports System
Imports System.Data

Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Exception
Imports System.Object
Imports WELNONO.DAL_Loans
Imports WELNONO.BL_Loans
Imports DAL_Reports
Imports OM_Reports
Imports WELNONOFRW.FRW.TTXMLMessage

Partial Public Class OM_AcctCreation

    ''' <summary>
    ''' Returns a pair: element 0 is "-1" when the delete was committed and "0" when it was rolled
    ''' back, and element 1 is the message XML built from ds and the collected strErrMsg.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverRide As Boolean = False) As String()
        Try
            ' New String(2) gives three slots, but only slots 0 and 1 are ever filled or returned.
            Dim retArr As String() = New String(2) {}
            Dim FinalArr As String() = New String(2) {}
            Dim dsParent As New DataSet
            Dim dsChild As New DataSet
            Dim strdsChild, EntryChrgMstChk, strMsg As String
            Dim dsParentEntCols As DataSet
            Dim mapDSFlds As New DataSet
            Dim i As Integer

            ' "-1" is the success code throughout this file, so both arrays start as success and
            ' each step overwrites slot 0 when it reports otherwise.
            retArr(0) = "-1"
            FinalArr(0) = "-1"

            ' Fills the shared ds and ColnEntVar from the request; every later lookup reads these
            ' fields, so this call must come first.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strErrMsg, XMLSchema)
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strUID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Joining user, screen and timestamp, e.g. "U01" & "LS11" & "T1" gives "U01LS11T1";
            ' the same key is passed to every DAL call so they all run under this connection and
            ' transaction.
            strUnqID = strUID & strScrID & strLogDt
            strConn = objBbkConfig.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.READ_COMMITTED)
            ' "Y" tells the Finally block that a transaction is still open; every commit or
            ' rollback below resets it to "N".
            strTxnFlg = "Y"

            ' strGroupID(1) holds XML whose first row carries the GroupID that selects the delete
            ' path below.
            strGroupID = objDAL.FnFetchGroupID(strUnqID, strScrID)
            dsParent = objTDll.FnXMLToDS(strGroupID(1), "")
            If dsParent.Tables(0).Rows(0)("GroupID") = "JL" Then
                ' Works on a copy so that removing TBLOMTASK and overriding AcctID leave the
                ' shared ds, which later builds the response XML, unchanged.
                dsParentEntCols = ds.Copy()
                dsParentEntCols.Tables.Remove("TBLOMTASK")
                ' The renewal screens delete the new account and its pending entry, as FnJLApprove reads it.
                If strScrID = "LS11" Or strScrID = "LS14" Or strScrID = "LS15" Then
                    dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("AcctID") = dsParentEntCols.Tables("TBLCONTROL").Rows(0)("NewAccountID")
                End If
                strBrID = dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("BrID")
                strPrdID = dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("PrdID")
                strAcctID = dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("AcctID")
                ' strScrMVal is BrID, PrdID and AcctID joined by "|", e.g. "001|HL|123", and
                ' identifies the record for FnDelUnAuthRecs.
                strScrMVal = dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("BrID") + "|"

                strScrMVal = strScrMVal + dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("PrdID") + "|"

                strScrMVal = strScrMVal + dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("AcctID")

                strdsChild = objTDll.FnDSToXML(dsParentEntCols)

                objBL.ScrXmlSchema = XMLSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' If record validation returns "-1", the delete goes ahead at once; otherwise
                ' FnSendToEditChk must still return "-1" for it to proceed, else the V099 message
                ' is raised.
                retArr = objBL.FnRecValdtn(strUnqID, XMLStr)
                If retArr(0) = "-1" Then
                    ' Pending unauthorised entries go before the account master, and each step
                    ' runs only if the previous one returned "-1".
                    retArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
                    If retArr(0) = "-1" Then
                        retArr = objDAL.FnLnJLDelAcctMst(strUnqID, strMnuID, strdsChild, strOPRTN, strBrID, strPrdID, strAcctID, "LON", strlang)
                        If retArr(0) = "-1" Then
                            ' On success the P002 message is appended; on failure the DAL's own
                            ' message in retArr(1) becomes the error text and slot 0 is forced to
                            ' "0".
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            retArr(1) = strErrMsg
                        Else
                            strErrMsg = retArr(1)
                            retArr(0) = "0"
                        End If
                    Else
                        strErrMsg = retArr(1)
                    End If
                Else
                    retArr(0) = objDAL.FnSendToEditChk(strUnqID, strBrID, strPrdID, strAcctID)
                    If retArr(0) = "-1" Then
                        retArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
                        If retArr(0) = "-1" Then

                            retArr = objDAL.FnLnJLDelAcctMst(strUnqID, strMnuID, strdsChild, strOPRTN, strBrID, strPrdID, strAcctID, "LON", strlang)
                            If retArr(0) = "-1" Then
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                                retArr(1) = strErrMsg
                            Else
                                strErrMsg = retArr(1)
                                retArr(0) = "0"
                            End If
                        Else
                            strErrMsg = retArr(1)
                        End If
                    Else
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V099", "Validation", objTDll.FNReadResource("V099", strlang, "MSG"), "")
                        retArr(1) = strErrMsg
                    End If
                End If

                ' Commits only when the whole chain ended on "-1"; any other value rolls back
                ' everything done under strUnqID, including the unauthorised-record deletion.
                If retArr(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUnqID)
                    strTxnFlg = "N"
                    retArr(0) = "-1"
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strTxnFlg = "N"
                    retArr(0) = "0"
                End If
            ElseIf dsParent.Tables(0).Rows(0)("GroupID") = "DL" Or dsParent.Tables(0).Rows(0)(0) = "CCR" Then
                ' The child check runs only when FnLnDLAcctMstAppChk returns "-1"; with any other
                ' result the deletes run without it.
                EntryChrgMstChk = "-1"
                dsParentEntCols = ds.Copy()
                dsParentEntCols.Tables.Remove("TBLOMTASK")
                strBrID = dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("BrID")
                strPrdID = dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("PrdID")
                strAcctID = dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("AcctID")
                strScrMVal = dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("BrID") + "|"

                strScrMVal = strScrMVal + dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("PrdID") + "|"

                strScrMVal = strScrMVal + dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("AcctID")

                strdsChild = objTDll.FnDSToXML(dsParentEntCols)

                ' The XML round trip yields an editable DataSet in which TBLCONTROL's MnuID and
                ' ScrMVal are set before the XML is passed to the delete call.
                mapDSFlds = objTDll.FnXMLToDS(strdsChild, "")
                mapDSFlds.Tables("TBLCONTROL").Rows(0)("MnuID") = strMnuID
                mapDSFlds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMVal

                strdsChild = objTDll.FnDSToXML(mapDSFlds)

                EntryChrgMstChk = objDAL.FnLnDLAcctMstAppChk(strUnqID, strBrID, strPrdID, strAcctID)
                If EntryChrgMstChk = "-1" Then
                    ' A result other than "-1" means child records exist, and retArr(1) then
                    ' carries rows of ERRORNO and VALUE.
                    retArr = objDAL.FnLnDLChkChildexist(strUnqID, strBrID, strPrdID, strAcctID)
                    If retArr(0) <> "-1" Then
                        dsChild = objTDll.FnXMLToDS(retArr(1), "")
                        ' The Return inside the loop leaves after the first row, so only that
                        ' row's message is reported. The flag is still "Y", so the Finally block
                        ' rolls the transaction back and closes the connection.
                        For i = 0 To dsChild.Tables(0).Rows.Count - 1
                            ' ERRORNO picks a resource text in the user's language, and VALUE
                            ' fills that text's parameters.
                            strerrmsg1 = objTDll.FNReadResource(dsChild.Tables(0).Rows(i)("ERRORNO"), strlang, "MSG")
                            strMsg = clsXMLMessage.FnAssgnMsgParam(dsChild.Tables(0).Rows(i)("VALUE"), strerrmsg1)
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, dsChild.Tables(0).Rows(i)("ERRORNO"), "VALIDATION", strMsg, "")
                            retArr(0) = "0"
                            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            '' If the child exists we should revert from m
                            Return retArr
                        Next
                    Else
                        retArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
                        If retArr(0) = "-1" Then
                            retArr = objDAL.FnLnDLDelAcctMst(strUnqID, strMnuID, strdsChild, strOPRTN, strBrID, strPrdID, strAcctID, "LON", strScrMVal, strlang)
                            If retArr(0) = "-1" Then
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                                retArr(0) = "-1"
                                ' Slot 1 is set to response XML here, but the shared exit at the
                                ' end of the method rebuilds it from strErrMsg anyway.
                                retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            Else
                                strErrMsg = retArr(1)
                                retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            End If
                        Else
                            strErrMsg = retArr(1)
                        End If
                    End If
                Else
                    ' When the approval check returns anything other than "-1", the child check is
                    ' skipped and the same two deletes run.
                    retArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
                    If retArr(0) = "-1" Then
                        retArr = objDAL.FnLnDLDelAcctMst(strUnqID, strMnuID, strdsChild, strOPRTN, strBrID, strPrdID, strAcctID, "LON", strScrMVal, strlang)
                        If retArr(0) = "-1" Then
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            retArr(0) = "-1"
                            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        Else
                            strErrMsg = retArr(1)
                            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        End If
                    Else
                        strErrMsg = retArr(1)
                    End If
                End If

                ' The same commit rule as the JL path: "-1" commits, anything else rolls back and
                ' reports "0".
                If retArr(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUnqID)
                    strTxnFlg = "N"
                    retArr(0) = "-1"
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strTxnFlg = "N"
                    retArr(0) = "0"
                End If
            ElseIf dsParent.Tables(0).Rows(0)("GroupID") = "LOD" Then
                EntryChrgMstChk = "-1"
                dsParentEntCols = ds.Copy()
                dsParentEntCols.Tables.Remove("TBLOMTASK")
                strBrID = dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("BrID")
                strPrdID = dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("PrdID")
                strAcctID = dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("AcctID")
                strScrMVal = dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("BrID") + "|"

                strScrMVal = strScrMVal + dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("PrdID") + "|"

                strScrMVal = strScrMVal + dsParentEntCols.Tables("LON_tInstEnt").Rows(0)("AcctID")

                strdsChild = objTDll.FnDSToXML(dsParentEntCols)

                mapDSFlds = objTDll.FnXMLToDS(strdsChild, "")
                mapDSFlds.Tables("TBLCONTROL").Rows(0)("MnuID") = strMnuID
                mapDSFlds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMVal

                strdsChild = objTDll.FnDSToXML(mapDSFlds)

                EntryChrgMstChk = objDAL.FnLnDLAcctMstAppChk(strUnqID, strBrID, strPrdID, strAcctID)
                If EntryChrgMstChk = "-1" Then
                    retArr = objDAL.FnLnDLChkChildexist(strUnqID, strBrID, strPrdID, strAcctID)
                    If retArr(0) <> "-1" Then
                        dsChild = objTDll.FnXMLToDS(retArr(1), "")
                        For i = 0 To dsChild.Tables(0).Rows.Count - 1
                            strerrmsg1 = objTDll.FNReadResource(dsChild.Tables(0).Rows(i)("ERRORNO"), strlang, "MSG")
                            strMsg = clsXMLMessage.FnAssgnMsgParam(dsChild.Tables(0).Rows(i)("VALUE"), strerrmsg1)
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, dsChild.Tables(0).Rows(i)("ERRORNO"), "VALIDATION", strMsg, "")
                            retArr(0) = "0"
                            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            '' If the child exists we should revert from m
                            Return retArr
                        Next
                    Else
                        retArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
                        If retArr(0) = "-1" Then
                            ' Runs only after the unauthorised records were removed with "-1"; its
                            ' message becomes strErrMsg either way.
                            retArr = objDAL.FnLCCDelAcctMst(strUnqID, strMnuID, strdsChild, strOPRTN, strBrID, strPrdID, strAcctID, "LON", strScrMVal, strlang)
                            If retArr(0) = "-1" Then
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                                retArr(0) = "-1"
                                retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            Else
                                strErrMsg = retArr(1)
                                retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            End If
                        Else
                            strErrMsg = retArr(1)
                        End If
                    End If
                Else
                    ' Reached when FnLnDLAcctMstAppChk returns anything other than "-1", so no
                    ' child records are looked for.
                    retArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
                    If retArr(0) = "-1" Then
                        retArr = objDAL.FnLCCDelAcctMst(strUnqID, strMnuID, strdsChild, strOPRTN, strBrID, strPrdID, strAcctID, "LON", strScrMVal, strlang)
                        If retArr(0) = "-1" Then
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            retArr(0) = "-1"
                            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        Else
                            strErrMsg = retArr(1)
                            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        End If
                    Else
                        strErrMsg = retArr(1)
                    End If
                End If

                If retArr(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUnqID)
                    strTxnFlg = "N"
                    retArr(0) = "-1"
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strTxnFlg = "N"
                    retArr(0) = "0"
                End If
            End If

            ' If the GroupID matches none of the branches, nothing is deleted, slot 0 stays "-1",
            ' and the Finally block rolls the open transaction back. Whatever branch ran, slot 1
            ' is rebuilt here from ds and strErrMsg.
            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            FinalArr(0) = retArr(0)
            FinalArr(1) = retArr(1)
            Return FinalArr

        Catch ex As Exception
            Throw
        Finally
            ' Runs on normal exit, early Return and exception alike; the flag is still "Y" only
            ' when no branch committed or rolled back.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            dsGroupID = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns list-item XML for strPurpose. The purposes SplRt and AChrg are filtered by the
    ''' request's product ID, and all other purposes are fetched with no parameters.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strXml As String) As String
        Dim dsResult As New DataSet
        Try
            Dim objPrdID As String

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Builds the same kind of key as the delete path, from the fields just read.
            strUnqID = strUID & strScrID & strLogDt

            ' A null PrdID becomes an empty string, so the check below treats it as missing.
            If IsDBNull(ds.Tables(0).Rows(0).Item("PrdID")) = True Then
                objPrdID = ""
            Else
                objPrdID = ds.Tables(0).Rows(0).Item("PrdID")
            End If

            ' The two collections are parallel: the name at each position matches the value at the
            ' same position.
            colParamName = New Collection
            colparam = New Collection

            colParamName.Add("@p_PrdID")
            colparam.Add(objPrdID)

            If strPurpose = "SplRt" Or strPurpose = "AChrg" Then
                If objPrdID <> "" Then
                    ' FuncInitComp is called before each FnRtnListItem call on ObjWELNONO.
                    ObjWELNONO.FuncInitComp()
                    dsResult = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colparam, colParamName)
                    Return objTDll.FnDSToXML(dsResult)
                Else
                    ' With no product ID, no lookup is made and the XML of the empty DataSet
                    ' created above is returned.
                    Return objTDll.FnDSToXML(dsResult)
                End If
            Else

                ObjWELNONO.FuncInitComp()
                dsResult = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, Nothing, Nothing)
                Return objTDll.FnDSToXML(dsResult)
            End If
        Catch ex As Exception
            Throw
        Finally
            dsResult = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the ChrgAmt of the first row when FnFetchAppraiserFee returns "-1", otherwise the
    ''' text "0.00"; strUnqID is passed through unchanged to the DAL call.
    ''' </summary>
    Public Function FnAppraiserFeeCalc(ByVal strUnqID As String, ByVal StrPrdId As String, ByVal StrChrgId As String, ByVal DblSanctionAmt As Double) As String
        Dim strChrgAmt As String
        Try
            Dim dsObj As DataSet
            Dim retArr As String() = New String(2) {}
            retArr = objDAL.FnFetchAppraiserFee(strUnqID, StrPrdId, StrChrgId, DblSanctionAmt)
            If retArr(0) = "-1" Then
                dsObj = objTDll.FnXMLToDS(retArr(1), "")
                strChrgAmt = dsObj.Tables(0).Rows(0)("ChrgAmt")
            Else
                strChrgAmt = "0.00"
            End If
            Return strChrgAmt
        Catch ex As Exception
            Throw
        Finally
            dsObj = Nothing
        End Try
    End Function
    ''code added for appraiser fee ends

    ''code added begins for checking unapproved child records during approval

    Private Function FnChkBOChildApprl(ByVal XMLStr As String) As String()
        ' This local ds holds the DAL's child list, while Me.ds is the shared request DataSet; the
        ' Me qualifier keeps the two apart.
        Dim ds As New DataSet
        Dim i As Integer
        Dim strMsg As String
        Try
            Dim retArr As String() = New String(2) {}
            retArr(0) = "-1"
            ' Parses into the shared Me.ds and ColnEntVar; the account key is then read from its
            ' LON_tInstEnt row.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, Me.ds, strErrMsg, XMLSchema)
            strUID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strBusnDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strUnqID = strUID & strScrID & strLogDt
            strBrID = Me.ds.Tables("LON_tInstEnt").Rows(0)("BrID")
            strPrdID = Me.ds.Tables("LON_tInstEnt").Rows(0)("PrdID")
            strAcctID = Me.ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
            strConn = objBbkConfig.GetCnStr
            ' Opens a connection under strUnqID without starting a transaction; the Finally block
            ' closes it.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            retArr = objDAL.FnLnChkBOChildApproval(strUnqID, strBrID, strPrdID, strAcctID, strBusnDt)
            ' "0" signals unapproved child records. Each row's ERRORNO selects a resource message
            ' in strlang, which this method reads from the class field without setting it.
            If retArr(0) = "0" Then
                ds = objTDll.FnXMLToDS(retArr(1), "")
                Dim intCnt As Integer = ds.Tables(0).Rows.Count - 1
                For i = 0 To intCnt
                    strerrmsg1 = objTDll.FNReadResource(ds.Tables(0).Rows(i)("ERRORNO"), strlang, "MSG")
                    strMsg = clsXMLMessage.FnAssgnMsgParam(ds.Tables(0).Rows(i)("VALUE"), strerrmsg1)
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, ds.Tables(0).Rows(i)("ERRORNO"), "VALIDATION", strMsg, "")
                    retArr(0) = "0"

                Next
            End If
            ' Slot 0 is "0" when children were found and otherwise keeps the DAL's code; slot 1
            ' becomes the message XML built from Me.ds.
            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Me.ds, strErrMsg)
            Return retArr
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)

            ds = Nothing
        End Try
    End Function

    ''code added ends for checking unapproved child records during approval

    ''code added for checking another approval

    Private Function FnChkApprl(ByVal dsFlds As DataSet, ByVal strUnqID As String, ByVal strOPRTN As String) As String
        Try
            ' BrId, PrdId and AcctId are class fields, so this call overwrites them for any later
            ' reader.
            BrId = dsFlds.Tables("LON_tInstEnt").Rows(0)("BrID")
            PrdId = dsFlds.Tables("LON_tInstEnt").Rows(0)("PrdID")
            AcctId = dsFlds.Tables("LON_tInstEnt").Rows(0)("AcctID")
            Dim objSAMCmn As New DAL_SAMCommon()
            Dim isApproved As Boolean
            ' The result is set through the function name: "0" when not approved, "1" when
            ' approved, and "2" when approved and strOPRTN is "M". For example, an approved
            ' account with "M" first gets "1" and then "2".
            isApproved = objSAMCmn.FnIsApprovedAcct(strUnqID, BrId, PrdId, AcctId)
            If (isApproved = True) Then
                FnChkApprl = "1"
                If strOPRTN = "M" Then
                    FnChkApprl = "2"
                End If
            Else
                FnChkApprl = "0"
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''code added for checking another ends

    Private Function FnDepPrdIDFetch(ByVal dsFields As DataSet, ByRef strDepPrdID As String, ByRef StrPrdDesc As String)
        Try
            Dim strErrCodes(2) As String
            Dim strPrdIDLN As String
            ' The loan product comes from LON_tInstEnt and the starting deposit product from
            ' SAM_tLienRefDet, so strDepPrdID is assigned even if the lookup below fails.
            strPrdIDLN = dsFields.Tables("LON_tInstEnt").Rows(0)("PrdID")
            strDepPrdID = dsFields.Tables("SAM_tLienRefDet").Rows(0)("PrdID_SAM_tLienRefDet")
            ' strUnqID here is the class field, so it must already name the current request's
            ' connection.
            strErrCodes = objDAL.FnDepPrdIdFetch(strUnqID, strPrdIDLN, strDepPrdID)
            If strErrCodes(0) = "-1" Then
                Dim dsDepPrdID As New DataSet
                dsDepPrdID = objTDll.FnXMLToDS(strErrCodes(1), "")
                If dsDepPrdID.Tables.Count > 0 Then
                    ' Only a result of exactly one row replaces strDepPrdID and sets StrPrdDesc;
                    ' zero or several rows leave StrPrdDesc unchanged. The method declares no
                    ' return type, so its results come back only through the ByRef parameters.
                    If dsDepPrdID.Tables(0).Rows.Count = 1 Then
                        strDepPrdID = dsDepPrdID.Tables(0).Rows(0)("PrdID")
                        StrPrdDesc = dsDepPrdID.Tables(0).Rows(0)("PrdDesc")
                    End If
                End If
            End If

        Catch ex As Exception
            Throw
        End Try


    End Function

End Class
