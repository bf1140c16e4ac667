Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Xml.Linq

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

' Calls the running service as its Windows client does: SOAP 1.1 envelopes over HTTP.
Public Module Soap
    Public Const Url As String = "http://127.0.0.1:8080/WovenService.asmx"
    Public ReadOnly Ns As XNamespace = "http://tempuri.org/"
    Public ReadOnly SrcDir As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../src"))
    Private ReadOnly Http As New HttpClient()

    ' Arguments come in name/value pairs. A value is sent as the client's proxy sends it: XElement
    ' (an XmlDocument argument) as XML without indentation (the service would read whitespace as columns), DataSet as schema plus diffgram, Byte() as base64, XML given
    ' as Raw(...) as it is, anything else as text.
    Public Function [Call](method As String, ParamArray args() As Object) As XElement
        Dim body As New StringBuilder()
        For i = 0 To args.Length - 1 Step 2
            body.Append("<" & args(i) & ">" & Encode(args(i + 1)) & "</" & args(i) & ">")
        Next
        Dim envelope = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" " &
            "xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema""><soap:Body>" &
            "<" & method & " xmlns=""http://tempuri.org/"">" & body.ToString() & "</" & method & "></soap:Body></soap:Envelope>"
        Dim request As New HttpRequestMessage(HttpMethod.Post, Url)
        request.Content = New StringContent(envelope, Encoding.UTF8, "text/xml")
        request.Headers.Add("SOAPAction", """http://tempuri.org/" & method & """")
        Dim response = Http.Send(request)
        Dim answer = XDocument.Parse(response.Content.ReadAsStringAsync().Result)
        Dim fault = answer.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "Fault")
        If fault IsNot Nothing Then Throw New Exception("SOAP fault: " & fault.ToString())
        Return answer.Descendants(Ns + (method & "Result")).FirstOrDefault()
    End Function

    ' The text that a method answers.
    Public Function Text(method As String, ParamArray args() As Object) As String
        Dim result = [Call](method, args)
        Return If(result Is Nothing, Nothing, result.Value)
    End Function

    Public Class Raw
        Public Xml As String
        Public Sub New(xml As String)
            Me.Xml = xml
        End Sub
    End Class

    Private Function Encode(value As Object) As String
        If TypeOf value Is XElement Then Return CType(value, XElement).ToString(SaveOptions.DisableFormatting)
        If TypeOf value Is Raw Then Return CType(value, Raw).Xml
        If TypeOf value Is Byte() Then Return Convert.ToBase64String(value)
        If TypeOf value Is DataSet Then
            Dim ds As DataSet = value
            Dim schema As New StringWriter(), diffgram As New StringWriter()
            ds.WriteXmlSchema(schema)
            ds.WriteXml(diffgram, XmlWriteMode.DiffGram)
            ' The data is in no namespace, as the schema says, not in the method's.
            Return XElement.Parse(schema.ToString()).ToString() & diffgram.ToString().Replace("<" & ds.DataSetName & ">", "<" & ds.DataSetName & " xmlns="""">")
        End If
        If TypeOf value Is Boolean Then Return If(value, "true", "false")
        Return System.Security.SecurityElement.Escape(Convert.ToString(value, CultureInfo.InvariantCulture))
    End Function

    ' An XmlDocument argument: <root><TableName><Column>value</Column>...</TableName>...</root>,
    ' rows given as (table name, column/value pairs).
    Public Function Doc(ParamArray rows() As Object) As XElement
        Dim root As New XElement("NewDataSet")
        For i = 0 To rows.Length - 1 Step 2
            Dim row As New XElement(CStr(rows(i)))
            Dim cells() As Object = rows(i + 1)
            For j = 0 To cells.Length - 1 Step 2
                row.Add(New XElement(CStr(cells(j)), Convert.ToString(cells(j + 1), CultureInfo.InvariantCulture)))
            Next
            root.Add(row)
        Next
        Return root
    End Function

    ' Rows of a query, read back through the service's own ExecuteQuery.
    Public Function Query(sql As String) As List(Of XElement)
        Dim result = [Call]("ExecuteQuery", "StrQry", sql)
        Return result.Descendants("Table").ToList()
    End Function

    ' The one row of a query, or Nothing.
    Public Function Row(sql As String) As XElement
        Return Query(sql).SingleOrDefault()
    End Function

    ' A numeric column of a row.
    Public Function Num(row As XElement, name As String) As Decimal
        Return Decimal.Parse(Col(row, name), CultureInfo.InvariantCulture)
    End Function

    ' Cells of a row written "Column=value|Column=value", for Doc; later pairs replace earlier ones.
    Public Function Cells(ParamArray specs() As String) As Object()
        Dim values As New Dictionary(Of String, String)
        For Each spec In specs
            For Each pair In spec.Split("|"c)
                Dim eq = pair.IndexOf("="c)
                values(pair.Substring(0, eq)) = pair.Substring(eq + 1)
            Next
        Next
        Return values.SelectMany(Function(kv) New Object() {kv.Key, kv.Value}).ToArray()
    End Function

    ' A text no other test run uses.
    Public Function Tag() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ' A number no other test run uses, for ids that the client chooses.
    Public Function Unique() As Integer
        Return Random.Shared.Next(100000000, Integer.MaxValue)
    End Function

    ' Runs a call ten times and checks that the service closed the connections it opened: each one
    ' left open stays in the database's count of connections.
    Public Sub ClosesItsConnections(action As Action)
        Const count = "select count(*) as n from pg_stat_activity where datname = 'TARGET'"
        Dim before = Num(Row(count), "n")
        For i = 1 To 10
            action()
        Next
        Xunit.Assert.True(Num(Row(count), "n") - before < 3, "connections left open")
    End Sub

    ' A column of a row, whatever the case of its name.
    Public Function Col(row As XElement, name As String) As String
        Dim cell = row.Elements().FirstOrDefault(Function(e) String.Equals(e.Name.LocalName, name, StringComparison.OrdinalIgnoreCase))
        Return If(cell Is Nothing, Nothing, cell.Value)
    End Function
End Module
