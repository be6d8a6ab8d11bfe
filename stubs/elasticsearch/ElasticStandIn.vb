' Stand-in for an Elasticsearch 7 server, for runs and tests on this machine only: it keeps indices,
' aliases and documents in memory and answers just the requests NEST 7.17.5 sends for this
' program's calls. Start: dotnet run --project stubs/elasticsearch -- <port>
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Threading

''' <summary>
''' Answers HTTP requests one at a time on a background thread and keeps indices, aliases and raw
''' document JSON in memory. Unlike a real Elasticsearch server, it applies no mappings or settings,
''' and any route it does not handle gets a 400.
''' </summary>
Public Class ElasticStandIn

    ''' <summary>The documents of each index, as the JSON that arrived.</summary>
    Public ReadOnly Indices As New Dictionary(Of String, List(Of String))
    ''' <summary>The index each alias points to.</summary>
    Public ReadOnly Aliases As New Dictionary(Of String, String)
    Private ReadOnly Listener As New HttpListener
    Private LastId As Long

    Public Sub Start(Port As Integer)
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Listener.Start()
        Dim serving As New Thread(AddressOf Serve)
        serving.IsBackground = True
        serving.Start()
    End Sub

    Private Sub Serve()
        While Listener.IsListening
            Dim context = Listener.GetContext()
            SyncLock Me
                Answer(context)
            End SyncLock
        End While
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim request = context.Request
        Dim path = request.Url.AbsolutePath.Trim("/"c)
        Dim parts = path.Split("/"c)
        Dim body = New StreamReader(request.InputStream).ReadToEnd()
        Dim status = 200
        Dim reply As JsonNode = New JsonObject From {{"acknowledged", True}}
        Dim route = If(path = "" OrElse path = "_bulk", path, "{name}" & If(parts.Length > 1, "/" & parts(1), ""))
        Select Case request.HttpMethod & " " & route
            Case "GET "
                context.Response.AddHeader("X-Elastic-Product", "Elasticsearch")
                reply = New JsonObject From {{"name", "stand-in"}, {"cluster_name", "stand-in"},
                    {"version", New JsonObject From {{"number", "7.17.5"}, {"build_flavor", "default"}}},
                    {"tagline", "You Know, for Search"}}
            Case "HEAD {name}"
                status = If(Indices.ContainsKey(path) OrElse Aliases.ContainsKey(path), 200, 404)
                reply = Nothing
            Case "PUT {name}"
                ' Recreating an index that already exists silently empties it here, whereas
                ' Elasticsearch rejects the request with a resource_already_exists_exception.
                Indices(path) = New List(Of String)
                reply = New JsonObject From {{"acknowledged", True}, {"shards_acknowledged", True}, {"index", path}}
            Case "PUT {name}/_alias"
                ' This replaces the alias's single target, whereas Elasticsearch adds the index to
                ' the alias and keeps the indices it already had.
                Aliases(parts(2)) = parts(0)
            Case "GET {name}/_alias"
                If Aliases.ContainsKey(parts(2)) Then
                    reply = New JsonObject From {{Aliases(parts(2)), New JsonObject From {{"aliases", New JsonObject From {{parts(2), New JsonObject}}}}}}
                Else
                    status = 404
                    reply = New JsonObject From {{"error", "alias [" & parts(2) & "] missing"}, {"status", 404}}
                End If
            Case "POST _bulk"
                Dim items As New JsonArray
                Dim lines = body.Split(ChrW(10), StringSplitOptions.RemoveEmptyEntries)
                For i = 0 To lines.Length - 2 Step 2
                    Dim action = JsonNode.Parse(lines(i)).AsObject().First()
                    items.Add(New JsonObject From {{action.Key, Store(action.Value("_index").ToString(), lines(i + 1))}})
                Next
                reply = New JsonObject From {{"took", 1}, {"errors", False}, {"items", items}}
            Case "POST {name}/_doc"
                status = 201
                reply = Store(parts(0), body)
            Case Else
                status = 400
                reply = New JsonObject From {{"error", "not served by the stand-in: " & request.HttpMethod & " " & path}, {"status", 400}}
        End Select
        context.Response.StatusCode = status
        If reply IsNot Nothing Then
            Dim bytes = Encoding.UTF8.GetBytes(reply.ToJsonString())
            context.Response.ContentType = "application/json; charset=UTF-8"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        End If
        context.Response.Close()
    End Sub

    ''' <summary>Stores one document in the index (or the index behind the alias) and prints it.</summary>
    Private Function Store(index As String, json As String) As JsonObject
        If Aliases.ContainsKey(index) Then index = Aliases(index)
        If Not Indices.ContainsKey(index) Then Indices(index) = New List(Of String)
        Indices(index).Add(json)
        LastId += 1
        Console.WriteLine(index & " " & json)
        Return New JsonObject From {{"_index", index}, {"_type", "_doc"}, {"_id", LastId.ToString()}, {"_version", 1},
            {"result", "created"}, {"_shards", New JsonObject From {{"total", 1}, {"successful", 1}, {"failed", 0}}},
            {"_seq_no", Indices(index).Count - 1}, {"_primary_term", 1}, {"status", 201}}
    End Function

End Class

Module StandInProgram
    Sub Main(args As String())
        Dim server As New ElasticStandIn
        server.Start(CInt(args(0)))
        Console.WriteLine("Elasticsearch stand-in listening on http://127.0.0.1:" & args(0) & "/")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
