' STAND-IN for the remote servers the service syncs from: the JSON API (api.catalog-sync.example), the
' data, logos and files server (data.catalog-sync.example) and the "LanleVel" S3 bucket's listing. It
' serves one folder on 127.0.0.1 with HttpListener:
'   GET or HEAD of a path returns that file with its Content-Length (the query string is ignored);
'   GET /<bucket>?list-type=2&prefix=&delimiter=&max-keys=&continuation-token= answers S3's
'   ListObjectsV2 from the folder's tree (the folder is the bucket).
' Usage: CatalogSyncServer.exe <folder> [port]
Imports System.IO
Imports System.Net
Imports System.Threading

Public Module CatalogSyncServer
    Private ReadOnly S3 As XNamespace = "http://s3.amazonaws.com/doc/2006-03-01/"

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 1, CInt(args(1)), 8731)
        Start(args(0), port).Join()
    End Sub

    ''' <summary>Serves the folder on http://127.0.0.1:port/ from a background thread.</summary>
    Public Function Start(folder As String, port As Integer) As Thread
        Dim root As String = Path.GetFullPath(folder)
        Dim listener As New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"Serving {root} on http://127.0.0.1:{port}/")
        Dim server As New Thread(
            Sub()
                While True
                    Dim context As HttpListenerContext = listener.GetContext()
                    Try
                        Serve(context, root)
                    Catch ex As Exception
                        Console.Error.WriteLine(ex.Message)
                        ' A client that went away after the answer began: its status can no longer change.
                        Try
                            context.Response.StatusCode = 500
                        Catch
                        End Try
                    End Try
                    context.Response.Close()
                End While
            End Sub) With {.IsBackground = True}
        server.Start()
        Return server
    End Function

    Private Sub Serve(context As HttpListenerContext, root As String)
        Dim request As HttpListenerRequest = context.Request
        Dim response As HttpListenerResponse = context.Response
        Console.WriteLine($"{request.HttpMethod} {request.Url.PathAndQuery}")
        Dim body As Byte()
        If request.QueryString("list-type") = "2" Then
            body = Text.Encoding.UTF8.GetBytes(ListObjectsV2(root, request.Url.AbsolutePath.Trim("/"c), request.QueryString).ToString)
            response.ContentType = "application/xml"
        Else
            Dim file As String = Path.GetFullPath(Path.Combine(root, Uri.UnescapeDataString(request.Url.AbsolutePath).TrimStart("/"c)))
            If Not file.StartsWith(root & Path.DirectorySeparatorChar) OrElse Not IO.File.Exists(file) Then
                response.StatusCode = 404
                Return
            End If
            body = IO.File.ReadAllBytes(file)
        End If
        response.ContentLength64 = body.Length
        If request.HttpMethod <> "HEAD" Then response.OutputStream.Write(body, 0, body.Length)
    End Sub

    ''' <summary>
    ''' The keys under the prefix, in order; with a delimiter, the keys that go on past it are rolled
    ''' up into one common prefix. A page holds max-keys entries and the continuation token is the
    ''' last entry of the page before.
    ''' </summary>
    Private Function ListObjectsV2(root As String, bucket As String, query As Specialized.NameValueCollection) As XDocument
        Dim prefix As String = If(query("prefix"), "")
        Dim delimiter As String = If(query("delimiter"), "")
        Dim maxKeys As Integer = If(query("max-keys") Is Nothing, 1000, CInt(query("max-keys")))
        Dim after As String = If(query("continuation-token"), "")
        Dim entries As New SortedSet(Of String)(StringComparer.Ordinal)
        For Each file As String In Directory.GetFiles(root, "*", SearchOption.AllDirectories)
            Dim key As String = file.Substring(root.Length + 1).Replace(Path.DirectorySeparatorChar, "/"c)
            If Not key.StartsWith(prefix, StringComparison.Ordinal) Then Continue For
            Dim cut As Integer = If(delimiter = "", -1, key.IndexOf(delimiter, prefix.Length, StringComparison.Ordinal))
            entries.Add(If(cut < 0, key, key.Substring(0, cut + delimiter.Length)))
        Next
        Dim rest As List(Of String) = entries.Where(Function(e) String.CompareOrdinal(e, after) > 0).ToList
        Dim page As List(Of String) = rest.Take(maxKeys).ToList
        Dim truncated As Boolean = rest.Count > page.Count
        Dim result As New XElement(S3 + "ListBucketResult",
            New XElement(S3 + "Name", bucket),
            New XElement(S3 + "Prefix", prefix),
            New XElement(S3 + "Delimiter", delimiter),
            New XElement(S3 + "MaxKeys", maxKeys),
            New XElement(S3 + "KeyCount", page.Count),
            New XElement(S3 + "IsTruncated", truncated.ToString.ToLowerInvariant),
            page.Where(Function(e) delimiter = "" OrElse Not e.EndsWith(delimiter)).Select(
                Function(e) New XElement(S3 + "Contents", New XElement(S3 + "Key", e), New XElement(S3 + "Size", New FileInfo(Path.Combine(root, e)).Length))),
            page.Where(Function(e) delimiter <> "" AndAlso e.EndsWith(delimiter)).Select(
                Function(e) New XElement(S3 + "CommonPrefixes", New XElement(S3 + "Prefix", e))))
        If truncated Then result.Add(New XElement(S3 + "NextContinuationToken", page.Last))
        Return New XDocument(result)
    End Function
End Module
