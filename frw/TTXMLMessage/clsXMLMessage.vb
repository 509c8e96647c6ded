Imports System.Text
Imports WELNONOFRW.FRW.TTDeveloper

Namespace WELNONOFRW.FRW.TTXMLMessage
    ''' <summary>
    ''' Reads and writes the screen XML: SCREEN holds ENVVAR (the environment), DATA (a row element
    ''' per table row) and ERRMSG (the messages, a MSG with CODE, TYPE and TEXT each).
    ''' </summary>
    Public Class clsXMLMessage
        Private Const EmptyErrMsg As String = "<ERRMSG></ERRMSG>"

        ''' <summary>
        ''' Each ENVVAR child becomes a Collection with items NAME and INNERTEXT; DATA becomes ds,
        ''' tables in document order, with the tables and columns that the schema files add; the
        ''' request's ERRMSG block becomes StrErrMsg.
        ''' </summary>
        Public Function FuncGetXMLString(ByVal strXML As String, ByRef ColnEntVar() As Collection, ByRef ds As DataSet, ByRef StrErrMsg As String, Optional ByVal strSchema As String = "") As Boolean
            Dim doc As XmlDocument = FnLoad(strXML, ds, StrErrMsg)
            Dim env As New List(Of Collection)
            Dim envNode As XmlNode = doc.DocumentElement.SelectSingleNode("ENVVAR")
            If envNode IsNot Nothing Then
                For Each el As XmlNode In envNode.ChildNodes
                    If el.NodeType <> XmlNodeType.Element Then Continue For
                    Dim c As New Collection
                    c.Add(el.Name, "NAME")
                    c.Add(el.InnerText, "INNERTEXT")
                    env.Add(c)
                Next
            End If
            ColnEntVar = env.ToArray()
            FnApplySchema(ds, strSchema)
            Return True
        End Function

        ''' <summary>As above, with the environment as the one row of the table ENVVAR in dsEnv.</summary>
        Public Function FuncGetXMLString(ByVal strXML As String, ByRef dsEnv As DataSet, ByRef ds As DataSet, ByRef StrErrMsg As String) As Boolean
            Dim doc As XmlDocument = FnLoad(strXML, ds, StrErrMsg)
            dsEnv = New DataSet("SCREEN")
            Dim dt As DataTable = dsEnv.Tables.Add("ENVVAR")
            Dim row As DataRow = dt.NewRow()
            Dim envNode As XmlNode = doc.DocumentElement.SelectSingleNode("ENVVAR")
            If envNode IsNot Nothing Then
                For Each el As XmlNode In envNode.ChildNodes
                    If el.NodeType <> XmlNodeType.Element Then Continue For
                    If Not dt.Columns.Contains(el.Name) Then dt.Columns.Add(el.Name, GetType(String))
                    row(el.Name) = el.InnerText
                Next
            End If
            dt.Rows.Add(row)
            Return True
        End Function

        Private Function FnLoad(ByVal strXML As String, ByRef ds As DataSet, ByRef StrErrMsg As String) As XmlDocument
            Dim doc As New XmlDocument
            doc.LoadXml(strXML)
            ds = New DataSet("DATA")
            Dim data = TryCast(doc.DocumentElement.SelectSingleNode("DATA"), XmlElement)
            If data IsNot Nothing Then StrManip.FnAddRows(ds, data)
            Dim err As XmlNode = doc.DocumentElement.SelectSingleNode("ERRMSG")
            StrErrMsg = If(err Is Nothing, EmptyErrMsg, err.OuterXml)
            Return doc
        End Function

        ''' <summary>
        ''' Adds the tables and columns of each schema file named in strSchema (comma-separated). A
        ''' schema file is a DATA element with an element per table holding an element per column.
        ''' </summary>
        Private Sub FnApplySchema(ByVal ds As DataSet, ByVal strSchema As String)
            If String.IsNullOrWhiteSpace(strSchema) Then Return
            For Each name As String In strSchema.Split(","c)
                Dim f As String = FnFindFile(name.Trim())
                If f Is Nothing Then Continue For
                Dim doc As New XmlDocument
                doc.Load(f)
                For Each tbl As XmlNode In doc.DocumentElement.ChildNodes
                    If tbl.NodeType <> XmlNodeType.Element Then Continue For
                    Dim dt As DataTable = If(ds.Tables(tbl.Name), ds.Tables.Add(tbl.Name))
                    For Each col As XmlNode In tbl.ChildNodes
                        If col.NodeType = XmlNodeType.Element AndAlso Not dt.Columns.Contains(col.Name) Then dt.Columns.Add(col.Name, GetType(String))
                    Next
                Next
            Next
        End Sub

        ''' <summary>A screen file by name: as given, or in the Screens folder beside the program.</summary>
        Public Shared Function FnFindFile(ByVal name As String) As String
            If String.IsNullOrEmpty(name) Then Return Nothing
            If File.Exists(name) Then Return name
            Dim f As String = Path.Combine(AppContext.BaseDirectory, "Screens", name)
            Return If(File.Exists(f), f, Nothing)
        End Function

        ''' <summary>Writes the environment, the data and the messages back as one screen XML.</summary>
        Public Function FuncSetXMLString(ByVal ColnEntVar() As Collection, ByVal ds As DataSet, ByVal StrErrMsg As String) As String
            Dim sb As New StringBuilder("<SCREEN><ENVVAR>")
            If ColnEntVar IsNot Nothing Then
                For Each c As Collection In ColnEntVar
                    Dim name As String = XmlConvert.EncodeLocalName(CStr(c("NAME")))
                    sb.Append("<" & name & ">" & Security.SecurityElement.Escape(Convert.ToString(c("INNERTEXT"))) & "</" & name & ">")
                Next
            End If
            sb.Append("</ENVVAR>")
            sb.Append(StrManip.FnTablesXML(ds, "DATA", False))
            sb.Append(FnErrBlock(StrErrMsg).OuterXml)
            sb.Append("</SCREEN>")
            Return sb.ToString()
        End Function

        ''' <summary>The ERRMSG element of a message block; other text becomes the text of one message.</summary>
        Private Function FnErrBlock(ByVal StrErrMsg As String) As XmlElement
            Dim doc As New XmlDocument
            If String.IsNullOrWhiteSpace(StrErrMsg) Then StrErrMsg = EmptyErrMsg
            Try
                doc.LoadXml(StrErrMsg)
                If doc.DocumentElement.Name = "ERRMSG" Then Return doc.DocumentElement
                Dim inner As XmlNode = doc.DocumentElement.SelectSingleNode("//ERRMSG")
                If inner IsNot Nothing Then Return CType(inner, XmlElement)
            Catch ex As XmlException
            End Try
            doc.LoadXml(FuncAppendMessage(EmptyErrMsg, "", "ERROR", StrErrMsg))
            Return doc.DocumentElement
        End Function

        ''' <summary>Adds one message to the ERRMSG block; strParam, if given, fills the text's parameters.</summary>
        Public Function FuncAppendMessage(ByVal StrErrMsg As String, ByVal strCode As String, ByVal strType As String, ByVal strText As String, Optional ByVal strParam As String = "") As String
            Dim doc As New XmlDocument
            doc.LoadXml(FnErrBlock(StrErrMsg).OuterXml)
            If Not String.IsNullOrEmpty(strParam) Then strText = FnAssgnMsgParam(strParam, strText)
            Dim msg As XmlElement = doc.CreateElement("MSG")
            For Each pair In {({"CODE", strCode}), ({"TYPE", strType}), ({"TEXT", strText})}
                msg.AppendChild(doc.CreateElement(pair(0))).InnerText = If(pair(1), "")
            Next
            doc.DocumentElement.AppendChild(msg)
            Return doc.DocumentElement.OuterXml
        End Function

        ''' <summary>The caption of a column from the caption file (its element table/column); else the column's name.</summary>
        Public Shared Function FnReadCaption(ByVal strCaptionFile As String, ByVal strTable As String, ByVal strColumn As String) As String
            Dim f As String = FnFindFile(strCaptionFile)
            If f IsNot Nothing Then
                Dim doc As New XmlDocument
                doc.Load(f)
                Dim n As XmlNode = doc.DocumentElement.SelectSingleNode(strTable & "/" & strColumn)
                If n IsNot Nothing Then Return n.InnerText
            End If
            Return strColumn
        End Function

        ''' <summary>Puts the "|"-separated parameters into the text's places {0}, {1}, ...</summary>
        Public Shared Function FnAssgnMsgParam(ByVal strParams As String, ByVal strText As String) As String
            Dim parts() As String = If(strParams, "").Split("|"c)
            For i As Integer = 0 To parts.Length - 1
                strText = Replace(strText, "{" & i & "}", parts(i))
            Next
            Return strText
        End Function
    End Class
End Namespace
