Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.Json.Nodes
Imports Stubs
Imports Xunit

' The import, alias reuse and the sample event against the Elasticsearch stand-in on 127.0.0.1, and the error paths.
Public Class ImportTests

    ''' <summary>
    ''' Month and day are not zero-padded, so this name must match the importer's daily index name
    ''' exactly.
    ''' </summary>
    Private Shared ReadOnly TodaysIndex As String = "filebeat-7.12.0-" & Date.Now.Year & "-" & Date.Now.Month & "-" & Date.Now.Day

    ''' <summary>
    ''' Binding port 0 lets the operating system choose a free port, which is read back and then
    ''' released. The error-path test relies on nothing listening there, so the connection is
    ''' refused.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Private Shared Function StartStandIn(ByRef url As String) As ElasticStandIn
        Dim port = FreePort()
        StartStandIn = New ElasticStandIn
        StartStandIn.Start(port)
        ' The URL is handed back through the ByRef argument, with no trailing slash.
        url = "http://127.0.0.1:" & port
    End Function

    ''' <summary>Runs the built program as a user does and returns what it printed.</summary>
    Private Shared Function RunImporter(ParamArray args As String()) As String
        Dim info As New ProcessStartInfo("dotnet")
        info.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "NSElasticImporter.dll"))
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        info.RedirectStandardOutput = True
        Using importer = Process.Start(info)
            RunImporter = importer.StandardOutput.ReadToEnd()
            importer.WaitForExit()
            Assert.Equal(0, importer.ExitCode)
        End Using
    End Function

    ''' <summary>A log of TCP and ICMP lines; line 500 does not parse.</summary>
    Private Shared Function WriteLog(lineCount As Integer) As String
        Dim logfile = Path.GetTempFileName()
        Using writer As New StreamWriter(logfile)
            For i = 1 To lineCount
                writer.WriteLine(If(i = 500, "a line that does not parse", If(i Mod 2 = 0, ConvertToFilebeatTests.IcmpLine, ConvertToFilebeatTests.TcpLine)))
            Next
        End Using
        Return logfile
    End Function

    <Fact>
    Public Sub ImportsLogFileInBatches()
        Dim url As String = ""
        Dim server = StartStandIn(url)
        Dim output = RunImporter(url, WriteLog(1200))
        ' The total printed counts every line read, including the unparsed one, so it says 1200
        ' while 1199 documents are stored.
        Assert.Contains("Lines count: 1000" & Environment.NewLine, output)
        Assert.Contains("Imported 1200", output)
        Assert.Equal(TodaysIndex, server.Aliases("filebeat-7.12.0"))
        Dim docs = server.Indices(TodaysIndex)
        Assert.Equal(1199, docs.Count)
        Dim first = JsonNode.Parse(docs(0))
        ' Fields are flat top-level keys with dotted names, not nested objects.
        Assert.Equal("2021-04-20T14:05:09", first("@timestamp").ToString())
        Assert.Equal("203.0.113.5", first("source.ip").ToString())
        Assert.Equal(443, first("destination.port").GetValue(Of Integer)())
        Assert.Equal("106023", first("cisco.ftd.message_id").ToString())
        Assert.Equal("cisco", first("event.module").ToString())
        Assert.Equal("icmp", JsonNode.Parse(docs(1))("network.transport").ToString())
    End Sub

    <Fact>
    Public Sub SecondRunReusesIndexBehindAlias()
        Dim url As String = ""
        Dim server = StartStandIn(url)
        Dim logfile = WriteLog(3)
        RunImporter(url, logfile)
        RunImporter(url, logfile)
        ' The second run finds the alias and writes into the same dated index, so there is one
        ' index holding 3 + 3 documents.
        Assert.Equal(TodaysIndex, Assert.Single(server.Indices.Keys))
        Assert.Equal(6, server.Indices(TodaysIndex).Count)
    End Sub

    <Fact>
    Public Sub ErrorPathsPrintAndExitWithoutCrash()
        Assert.Contains("Commandline Args to small", RunImporter("http://127.0.0.1:" & FreePort()))
        Assert.Contains("Cannot find logfile", RunImporter("http://127.0.0.1:" & FreePort(), Path.Combine(Path.GetTempPath(), "no-such-logfile.log")))
        ' With nothing listening, indexing fails and is reported, yet the run still counts 3 lines
        ' and exits normally.
        Dim output = RunImporter("http://127.0.0.1:" & FreePort(), WriteLog(3))
        Assert.Contains("Failed to index", output)
        Assert.Contains("Imported 3", output)
        Assert.Contains("Error in InitelasticConnection Invalid URI", RunImporter("not-a-url", WriteLog(3)))
    End Sub

    <Fact>
    Public Sub ConnectToElasticIndexesSampleEvent()
        Dim url As String = ""
        Dim server = StartStandIn(url)
        ' This sets the shared server field directly and calls ConnectToElastic in-process. That
        ' call stores one sample event, with message id 302020, in the index behind the alias.
        Program.ElasticServer = url
        Program.ConnectToElastic()
        Dim doc = JsonNode.Parse(Assert.Single(server.Indices(server.Aliases("filebeat-7.12.0"))))
        Assert.Equal("302020", doc("cisco.ftd.message_id").ToString())
    End Sub

End Class
