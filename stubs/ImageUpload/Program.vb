' A stand-in for the product image service, which can't be had here. ProductDetailsSave posts a product's
' photo to appSettings Url followed by the product id, as multipart/form-data (field Imagepath); this program
' takes that POST on 127.0.0.1, keeps the file's bytes as they came in <folder>/<product id>/<file name>
' (an earlier photo of that product is replaced) and answers 200.
' Usage: ImageUpload <folder> [prefix], prefix by default http://127.0.0.1:8091/ProductImage/
Imports System.IO
Imports System.Net
Imports System.Text

Module Program
    Sub Main(args As String())
        Dim folder = Path.GetFullPath(args(0))
        Dim prefix = If(args.Length > 1, args(1), "http://127.0.0.1:8091/ProductImage/")
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("Product image stand-in on " & prefix & ", storing in " & folder)
        Do
            Dim context = listener.GetContext()
            Try
                Handle(context, New Uri(prefix).AbsolutePath, folder)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Answer(context, 500, ex.Message)
            End Try
        Loop
    End Sub

    Private Sub Handle(context As HttpListenerContext, basePath As String, folder As String)
        Dim request = context.Request
        Dim id = request.Url.AbsolutePath.Substring(basePath.Length)
        Dim boundary As String = Nothing
        For Each part In If(request.ContentType, "").Split(";"c)
            If part.Trim().StartsWith("boundary=") Then boundary = part.Trim().Substring(9).Trim(""""c)
        Next
        If request.HttpMethod <> "POST" OrElse Not IsProductId(id) OrElse boundary Is Nothing Then
            Answer(context, 404, "Post multipart/form-data to " & basePath & "<product id>")
            Return
        End If
        Dim body As New MemoryStream()
        request.InputStream.CopyTo(body)
        Dim name As String = Nothing
        Dim image = FilePart(body.ToArray(), boundary, name)
        If image Is Nothing Then
            Answer(context, 400, "No file in the form")
            Return
        End If
        Dim productFolder = Path.Combine(folder, id)
        If Directory.Exists(productFolder) Then Directory.Delete(productFolder, True)
        Directory.CreateDirectory(productFolder)
        File.WriteAllBytes(Path.Combine(productFolder, name), image)
        Console.WriteLine("Stored " & image.Length & " bytes for product " & id)
        Answer(context, 200, "Stored " & id & "/" & name)
    End Sub

    Private Function IsProductId(id As String) As Boolean
        Return id.Length > 0 AndAlso id.Length < 10 AndAlso id.All(Function(c) Char.IsAsciiDigit(c))
    End Function

    ' The bytes of the first part that carries a file name, between its headers (which end with a
    ' blank line; the service ends its header lines with the server's newline, LF here, where the form
    ' asks for CRLF) and the CRLF before the next boundary.
    Private Function FilePart(body As Byte(), boundary As String, ByRef name As String) As Byte()
        Dim delimiter = Encoding.ASCII.GetBytes("--" & boundary)
        Dim start = IndexOf(body, delimiter, 0)
        While start >= 0
            Dim headersStart = start + delimiter.Length
            Dim headersEnd = headersStart
            Do
                headersEnd = Array.IndexOf(body, CByte(10), headersEnd + 1)
                If headersEnd < 0 Then Return Nothing
            Loop Until (headersEnd + 1 < body.Length AndAlso body(headersEnd + 1) = 10) OrElse
                (headersEnd + 2 < body.Length AndAlso body(headersEnd + 1) = 13 AndAlso body(headersEnd + 2) = 10)
            Dim dataStart = headersEnd + If(body(headersEnd + 1) = 10, 2, 3)
            Dim dataEnd = IndexOf(body, Encoding.ASCII.GetBytes(vbCrLf & "--" & boundary), dataStart)
            If dataEnd < 0 Then Return Nothing
            Dim headers = Encoding.UTF8.GetString(body, headersStart, headersEnd - headersStart)
            Dim found = Text.RegularExpressions.Regex.Match(headers, "filename=""([^""]*)""")
            If found.Success Then
                name = Path.GetFileName(found.Groups(1).Value)
                If name = "" Then name = "image"
                Return body.AsSpan(dataStart, dataEnd - dataStart).ToArray()
            End If
            start = dataEnd + 2
        End While
        Return Nothing
    End Function

    Private Function IndexOf(data As Byte(), pattern As Byte(), from As Integer) As Integer
        Dim at = data.AsSpan(from).IndexOf(pattern)
        Return If(at < 0, -1, from + at)
    End Function

    Private Sub Answer(context As HttpListenerContext, status As Integer, text As String)
        Dim bytes = Encoding.UTF8.GetBytes(text)
        context.Response.StatusCode = status
        context.Response.ContentType = "text/plain"
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub
End Module
