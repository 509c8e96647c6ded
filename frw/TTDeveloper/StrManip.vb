Imports System.Text

Namespace WELNONOFRW.FRW.TTDeveloper
    ''' <summary>
    ''' Turns XML into DataSets and back. A DataSet's XML has one element per row, named after its
    ''' table, under a root named after the DataSet; every value is text.
    ''' </summary>
    Public Class StrManip
        ''' <summary>
        ''' Reads rows from child elements and their values from attributes and child elements; a
        ''' value with elements inside keeps its inner XML. Blank input gives an empty DataSet.
        ''' </summary>
        Public Function FnXMLToDS(ByVal strXML As String, Optional ByVal strSchema As String = "") As DataSet
            Dim ds As New DataSet("NewDataSet")
            If String.IsNullOrWhiteSpace(strXML) Then Return ds
            Dim doc As New XmlDocument
            doc.LoadXml(strXML)
            ds.DataSetName = doc.DocumentElement.Name
            FnAddRows(ds, doc.DocumentElement)
            Return ds
        End Function

        ''' <summary>Adds each child element of parent as a row of the table of its name.</summary>
        Public Shared Sub FnAddRows(ByVal ds As DataSet, ByVal parent As XmlElement)
            For Each rowNode As XmlNode In parent.ChildNodes
                Dim el = TryCast(rowNode, XmlElement)
                If el Is Nothing Then Continue For
                Dim dt As DataTable = If(ds.Tables(el.Name), ds.Tables.Add(el.Name))
                Dim row As DataRow = dt.NewRow()
                For Each at As XmlAttribute In el.Attributes
                    FnSetValue(row, at.Name, at.Value)
                Next
                For Each colNode As XmlNode In el.ChildNodes
                    Dim col = TryCast(colNode, XmlElement)
                    If col Is Nothing Then Continue For
                    FnSetValue(row, col.Name, If(col.SelectSingleNode("*") Is Nothing, col.InnerText, col.InnerXml))
                Next
                dt.Rows.Add(row)
            Next
        End Sub

        Private Shared Sub FnSetValue(ByVal row As DataRow, ByVal name As String, ByVal value As String)
            If Not row.Table.Columns.Contains(name) Then row.Table.Columns.Add(name, GetType(String))
            row(name) = value
        End Sub

        ''' <summary>The DataSet in element form; a null value is written as an empty element.</summary>
        Public Function FnDSToXML(ByVal ds As DataSet) As String
            Return FnTablesXML(ds, If(String.IsNullOrEmpty(ds.DataSetName), "NewDataSet", ds.DataSetName), False)
        End Function

        Public Function FnXMLInEltFrmt(ByVal ds As DataSet) As String
            Return FnDSToXML(ds)
        End Function

        ''' <summary>The DataSet with each row's values as attributes.</summary>
        Public Function FnXMLInAttrFrmt(ByVal ds As DataSet) As String
            Return FnTablesXML(ds, If(String.IsNullOrEmpty(ds.DataSetName), "NewDataSet", ds.DataSetName), True)
        End Function

        Public Shared Function FnTablesXML(ByVal ds As DataSet, ByVal rootName As String, ByVal asAttributes As Boolean) As String
            Dim sb As New StringBuilder
            Using w As XmlWriter = XmlWriter.Create(sb, New XmlWriterSettings With {.OmitXmlDeclaration = True})
                w.WriteStartElement(XmlConvert.EncodeLocalName(rootName))
                If ds IsNot Nothing Then
                    For Each dt As DataTable In ds.Tables
                        For Each row As DataRow In dt.Rows
                            If row.RowState = DataRowState.Deleted Then Continue For
                            w.WriteStartElement(XmlConvert.EncodeLocalName(dt.TableName))
                            For Each col As DataColumn In dt.Columns
                                Dim v As String = If(row.IsNull(col), "", Convert.ToString(row(col), Globalization.CultureInfo.InvariantCulture))
                                If asAttributes Then
                                    w.WriteAttributeString(XmlConvert.EncodeLocalName(col.ColumnName), v)
                                Else
                                    w.WriteElementString(XmlConvert.EncodeLocalName(col.ColumnName), v)
                                End If
                            Next
                            w.WriteEndElement()
                        Next
                    Next
                End If
                w.WriteEndElement()
            End Using
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' The text of a code from the shipped file strType.txt ("CODE, a tab, the text" a line), or
        ''' from strType_LANG.txt where that file exists; the code itself when no file holds it.
        ''' </summary>
        Public Function FNReadResource(ByVal strCode As String, Optional ByVal strLang As String = "", Optional ByVal strType As String = "MSG") As String
            For Each name As String In {strType & "_" & strLang & ".txt", strType & ".txt"}
                Dim f As String = Path.Combine(AppContext.BaseDirectory, name)
                If String.IsNullOrEmpty(strLang) AndAlso name.Contains("_.") Then Continue For
                If Not File.Exists(f) Then Continue For
                For Each line As String In File.ReadLines(f)
                    Dim tab As Integer = line.IndexOf(ControlChars.Tab)
                    If tab > 0 AndAlso String.Equals(line.Substring(0, tab), strCode, StringComparison.OrdinalIgnoreCase) Then Return line.Substring(tab + 1)
                Next
            Next
            Return strCode
        End Function
    End Class
End Namespace
