Imports System.Reflection

''' <summary>
''' The host's part: creates an OM class by name, sets its properties, calls one method with a
''' request XML file and prints what it returns.
''' Usage: Class Method request.xml [--set Name=Value]... [--Property=Value]... [other arguments]
''' --set gives every element of that name in the request the value (e.g. evOprtnTag=NC);
''' --ScrXmlSchema=..., --ScrXmlCaption=..., --ParentMnuId=... set the class's properties. The
''' request fills the method's parameter whose name holds "xml"; the other arguments fill the
''' rest in order.
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: Class Method request.xml [--set Name=Value]... [--Property=Value]... [arguments]")
            Return 2
        End If
        ' as the web front end's server: dates read and written as dd/MM/yyyy
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Dim doc As New XmlDocument
        doc.Load(args(2))
        Dim props As New Dictionary(Of String, String)
        Dim rest As New List(Of String)
        Dim i As Integer = 3
        While i < args.Length
            If args(i) = "--set" AndAlso i + 1 < args.Length Then
                Dim kv() As String = args(i + 1).Split("="c, 2)
                For Each n As XmlNode In doc.GetElementsByTagName(kv(0))
                    n.InnerText = kv(1)
                Next
                i += 1
            ElseIf args(i).StartsWith("--") Then
                Dim kv() As String = args(i).Substring(2).Split("="c, 2)
                props(kv(0)) = kv(1)
            Else
                rest.Add(args(i))
            End If
            i += 1
        End While

        Dim asm As Assembly = GetType(WELNONO.OM_LOANS.OM_SectorType).Assembly
        Dim t As Type = asm.GetTypes().FirstOrDefault(Function(x) x.Name.Equals(args(0), StringComparison.OrdinalIgnoreCase))
        If t Is Nothing Then
            Console.Error.WriteLine("no screen class " & args(0))
            Return 2
        End If
        Dim om As Object = Activator.CreateInstance(t)
        For Each kv In props
            t.GetProperty(kv.Key, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase).SetValue(om, kv.Value)
        Next
        Dim m As MethodInfo = t.GetMethod(args(1), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
        Dim values As New List(Of Object)
        Dim k As Integer = 0
        For Each p As ParameterInfo In m.GetParameters()
            If p.Name.IndexOf("xml", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso Not values.Contains(doc.OuterXml) Then
                values.Add(doc.OuterXml)
            ElseIf k < rest.Count Then
                values.Add(rest(k))
                k += 1
            Else
                values.Add(If(p.HasDefaultValue, p.DefaultValue, ""))
            End If
        Next
        Dim ps() As ParameterInfo = m.GetParameters()
        Dim result As Object = m.Invoke(om, values.Select(Function(v, j) If(TypeOf v Is String AndAlso ps(j).ParameterType.IsValueType,
            If(CStr(v) = "", Activator.CreateInstance(ps(j).ParameterType), Convert.ChangeType(v, ps(j).ParameterType)), v)).ToArray())
        If TypeOf result Is String() Then
            For Each s As String In CType(result, String())
                If s IsNot Nothing Then Console.WriteLine(s)
            Next
        Else
            Console.WriteLine(Convert.ToString(result))
        End If
        Return 0
    End Function
End Module
