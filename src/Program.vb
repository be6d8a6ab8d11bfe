' Reads a firewall syslog file line by line, turns each line into a filebeat document and
' bulk-indexes the documents into Elasticsearch through the Nest client. Main takes the server URL
' and the log path from the command line and opens the client with InitelasticConnection. It then
' feeds every line through ConvertToFilebeat, which splits out the date, the PRI value and the
' text after "%" and passes the pieces to the small get helpers. Parsed documents collect in a
' list that IndexMany sends in batches, plus one final send for the remainder. The module-level
' Eclient must be set before any indexing call.
Imports Nest
Imports System.IO

Module Program
    Public AppPath As String = ""
    ''' <summary>
    ''' Default target only; Main overwrites it with the first command-line argument before
    ''' connecting.
    ''' </summary>
    Public ElasticServer As String = "http://10.1.101.29:9200"
    Public Logfile As String = ""
    ''' <summary>
    ''' Shared client used by Main and ConnectToElastic; it stays unset until InitelasticConnection
    ''' or ConnectToElastic constructs it.
    ''' </summary>
    Public Eclient As ElasticSearchClient
    ''' <summary>
    ''' Batch size: a bulk request is sent once this many lines have been read since the last send.
    ''' </summary>
    Public IndexManyObjects As Long = 1000
    ''' <summary>
    ''' Counts every line read, including blank or unparsable ones that produce no document, so the
    ''' final total is lines read rather than documents indexed.
    ''' </summary>
    Public LineCount As Long
    Sub Main(args As String())
        Try
            AppPath = AppDomain.CurrentDomain.BaseDirectory()
            Console.WriteLine("Starting Elastic Importer")
            ' GetCommandLineArgs puts the executable path at index 0, so more than two entries
            ' means both the server URL (index 1) and the log path (index 2) were given.
            Dim ArgsLength As Integer = Environment.GetCommandLineArgs.Count()
            If ArgsLength > 2 Then
                Console.WriteLine("Starting importing logfile")
                ElasticServer = Environment.GetCommandLineArgs(1)
                Logfile = Environment.GetCommandLineArgs(2)
                ' This runs before the file check, so a bad server argument stops the run even
                ' when the log file also exists.
                Call InitelasticConnection(ElasticServer)
                If File.Exists(Logfile) = False Then
                    Console.WriteLine("Cannot find logfile " & Logfile)
                    Exit Sub
                End If
                Dim FilebeatEvents As New ArrayList
                Dim AddedEvents As Long = 0
                Using reader As StreamReader = New StreamReader(Logfile)
                    While reader.EndOfStream = False
                        Dim newEvent As filebeat = ConvertToFilebeat(reader.ReadLine())
                        AddedEvents += 1
                        LineCount += 1
                        If IsNothing(newEvent) = True Then
                        Else
                            FilebeatEvents.Add(newEvent)
                            If AddedEvents >= IndexManyObjects Then
                                ' The array holds only parsed documents, so a batch can contain
                                ' fewer than IndexManyObjects entries.
                                Dim response As BulkResponse = Eclient.EClient.IndexMany(FilebeatEvents.ToArray())
                                If IsNothing(response) = False Then
                                    If response.IsValid = False Then
                                        Console.WriteLine("Failed to index " & response.ToString)
                                    Else
                                        Console.WriteLine("Lines count: " & LineCount)
                                    End If
                                Else
                                    Console.WriteLine("Failed to Index Doument")
                                End If
                                ' Both the counter and the list are reset together so the next
                                ' batch starts empty.
                                AddedEvents = 0
                                FilebeatEvents.Clear()
                            End If
                        End If
                    End While
                End Using
                ' This sends the final partial batch. InitelasticConnection rethrows construction
                ' errors, so Main has already stopped when Eclient is unset.
                If FilebeatEvents.Count > 0 AndAlso IsNothing(Eclient) = False Then
                    Dim lastResponse As BulkResponse = Eclient.EClient.IndexMany(FilebeatEvents.ToArray())
                    If IsNothing(lastResponse) = False Then
                        If lastResponse.IsValid = False Then
                            Console.WriteLine("Failed to index " & lastResponse.ToString)
                        End If
                    Else
                        Console.WriteLine("Failed to Index Doument")
                    End If
                    FilebeatEvents.Clear()
                End If
                Console.WriteLine("Imported " & LineCount & "lines to Elastic Server : " & ElasticServer)
            Else
                Console.WriteLine("Commandline Args to small")
            End If
        Catch ex As Exception
            Console.WriteLine("Error in Main " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Expects a line of the form "date h.m.s host &lt;pri&gt;...%ID: action proto ...
    ''' iface:ip/port ... iface:ip/port ...". It returns Nothing for an empty line or whenever any
    ''' parsing step throws, for example a missing field or a non-numeric time part.
    ''' </summary>
    Public Function ConvertToFilebeat(EventLine As String) As filebeat
        Dim ret As New filebeat
        Try
            If String.IsNullOrEmpty(EventLine) = True Then
                Return Nothing
            Else
                Dim EventParts = Split(EventLine, " ")
                ' DateTime.Parse reads only the date token. The time follows as dot-separated
                ' hours, minutes and seconds, so "10.15.30" adds 10 h, 15 min and 30 s.
                Dim EventDate As DateTime = DateTime.Parse(EventParts(0))
                Dim DateParts = Split(EventParts(1), ".")
                EventDate = EventDate.AddHours(CInt(DateParts(0)))
                EventDate = EventDate.AddMinutes(CInt(DateParts(1)))
                EventDate = EventDate.AddSeconds(CInt(DateParts(2)))
                Dim ServernameTmp As String = EventParts(2)
                Dim Pri As String = getPriFac(EventLine)
                Dim RawEvent As String = getRawEvent(EventLine)
                ret.timestamp = EventDate
                ret.EventOriginal = EventLine
                ret.EventEnd = EventDate
                ret.EventTimeZone = TimeZoneInfo.Local.ToString
                ret.EventAction = "firewall-rule"
                ret.SyslogFacility = getFacilityByPri(Pri)
                ret.EventSeverity = getSeverityByPri(Pri)
                ' The same severity number feeds both a short label and a long label, e.g. 6 gives
                ' "info" and "informational".
                ret.EventType = getShortSeverityString(ret.EventSeverity)
                ret.LogLevel = getSeverityString(ret.EventSeverity)

                ' Length greater than 1 means text was found after "%". When there is no "%",
                ' getRawEvent returns the whole line, and the fixed field indexes below may then
                ' fail and make the method return Nothing.
                If RawEvent.Length > 1 Then
                    ' Tokens are located by position after splitting on single spaces. Token 0 is
                    ' the message ID, 1 the outcome, 2 the protocol, and 4 and 6 are the source
                    ' and destination "iface:ip/port" tokens.
                    Dim rawparts = Split(RawEvent, " ")
                    ret.CiscoFTDMessageID = getMesasgeID(rawparts(0))
                    ret.CiscoFTDSourceInterface = getInterface(rawparts(4))
                    ret.CiscoFTDDestinationInterface = getInterface(rawparts(6))
                    ret.SourceIP = getIPAddress(rawparts(4))
                    ret.SourceAddress = ret.SourceIP
                    ret.SourcePort = CInt(getPort(rawparts(4)))
                    ret.DestinationIP = getIPAddress(rawparts(6))
                    ret.DestinationAddress = ret.DestinationIP
                    ret.DestinationPort = CInt(getPort(rawparts(6)))
                    ret.InputType = rawparts(2).ToLower
                    ret.NetworkTransport = ret.InputType
                    ret.EventOutcome = rawparts(1).ToLower
                    ' ICMP messages carry extra fields, so their quoted rule name sits at token 13
                    ' instead of token 9.
                    If ret.InputType = "icmp" Then
                        ret.CiscoASARuleName = rawparts(13).Replace("""", "").ToLower
                    Else
                        ret.CiscoASARuleName = rawparts(9).Replace("""", "").ToLower
                    End If
                End If
                Return ret
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps syslog severity 0–7 to short labels; any value outside that range falls back to
    ''' "debug".
    ''' </summary>
    Public Function getShortSeverityString(Severity As Integer) As String
        Dim sret As String = ""
        Try
            Select Case Severity
                Case 0
                    sret = "emerg"
                Case 1
                    sret = "alert"
                Case 2
                    sret = "crit"
                Case 3
                    sret = "error"
                Case 4
                    sret = "warn"
                Case 5
                    sret = "notice"
                Case 6
                    sret = "info"
                Case 7
                    sret = "debug"
                Case Else
                    sret = "debug"
            End Select
            Return sret
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Same mapping as getShortSeverityString but with long labels; out-of-range values also become
    ''' "debug".
    ''' </summary>
    Public Function getSeverityString(Severity As Integer) As String
        Dim sret As String = ""
        Try
            Select Case Severity
                Case 0
                    sret = "emergency"
                Case 1
                    sret = "alert"
                Case 2
                    sret = "critical"
                Case 3
                    sret = "error"
                Case 4
                    sret = "warning"
                Case 5
                    sret = "notice"
                Case 6
                    sret = "informational"
                Case 7
                    sret = "debug"
                Case Else
                    sret = "debug"
            End Select
            Return sret
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Takes a PRI string, with or without angle brackets, and returns PRI modulo 8. For "134", the
    ''' facility is 134 \ 8 = 16 and the severity is 134 − 128 = 6.
    ''' </summary>
    Public Function getSeverityByPri(Pri As String) As Integer
        Dim pn As Integer = 0
        Dim fc As Integer = 0
        Dim sv As Integer = 0
        Try
            If String.IsNullOrEmpty(Pri) = False Then
                Pri = Pri.Replace("<", "").Replace(">", "")
                pn = CInt(Pri)
                If Pri = 0 Then
                    fc = 0
                    sv = 0
                Else
                    fc = pn \ 8
                    sv = pn - (fc * 8)
                End If
            Else
                Return 0
            End If
            Return sv
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Returns PRI integer-divided by 8, so "&lt;134&gt;" gives 16. It returns 0 for an empty or
    ''' missing PRI.
    ''' </summary>
    Public Function getFacilityByPri(Pri As String) As Integer
        Dim pn As Integer = 0
        Dim fc As Integer = 0
        Dim sv As Integer = 0
        Try
            If String.IsNullOrEmpty(Pri) = False Then
                Pri = Pri.Replace("<", "").Replace(">", "")
                pn = CInt(Pri)
                If Pri = 0 Then
                    fc = 0
                    sv = 0
                Else
                    fc = pn \ 8
                    sv = pn - (fc * 8)
                End If
            Else
                Return 0
            End If
            Return fc
        Catch ex As Exception
            Return fc
        End Try
    End Function
    ''' <summary>
    ''' Returns the text before the first colon, e.g. "inside:host/443" gives "inside".
    ''' </summary>
    Public Function getInterface(EventLine As String) As String
        Try

            Dim Colon As Integer = InStr(EventLine, ":")
            Return EventLine.Remove(Colon - 1, EventLine.Length - (Colon - 1))
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Drops everything up to and including the first colon, then cuts at the first "/".
    ''' "inside:host/443" gives "host", and a token with no slash keeps the whole remainder.
    ''' </summary>
    Public Function getIPAddress(EventLine As String) As String
        Dim ret As String = ""
        Try
            Dim Colon As Integer = InStr(EventLine, ":")
            EventLine = EventLine.Remove(0, Colon)
            Colon = InStr(EventLine, "/")
            If Colon > 0 Then
                ret = EventLine.Remove(Colon - 1, EventLine.Length - (Colon - 1))
            Else
                ret = EventLine
            End If
            Return ret
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Returns the text after the first "/", or "0" when there is none, so the caller's CInt gets a
    ''' number for portless tokens such as ICMP ones.
    ''' </summary>
    Public Function getPort(EventLine As String) As String
        Dim ret As String = ""
        Try
            Dim Slash As Integer = InStr(EventLine, "/")
            If Slash > 0 Then
                ret = EventLine.Remove(0, Slash)
            Else
                ret = "0"
            End If
            Return ret
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Takes the last seven characters and drops the final one. "FTD-6-302020:" becomes "302020:"
    ''' and then "302020", so the token must end with the six-character ID followed by exactly one
    ''' character.
    ''' </summary>
    Public Function getMesasgeID(EventLine As String) As String
        Try
            Return Left(Right(EventLine, 7), 6)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the text after the first "%" (the "%" itself removed), or the unchanged line when no
    ''' "%" exists. It returns an empty string only if an exception occurs.
    ''' </summary>
    Public Function getRawEvent(EventLine As String) As String
        Try
            Dim pos As Integer = InStr(EventLine, "%")
            If pos >= 1 Then
                EventLine = EventLine.Remove(0, pos)
                Return EventLine
            Else
                Return EventLine
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Strips a leading "&lt;...&gt;" block only when the line starts with "&lt;" and the "&gt;"
    ''' falls within the first five characters; in every other case it returns Nothing.
    ''' </summary>
    Public Function removePriFac(inevent As String) As String
        Dim firstLess As Integer = InStr(inevent, "<")
        If firstLess = 1 Then
            Dim firstGreater As Integer = InStr(inevent, ">")
            If firstGreater < 6 Then
                inevent = inevent.Remove(firstLess - 1, firstGreater)
                Return inevent
            End If

        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Text before the first "&lt;" is discarded, then the digits between "&lt;" and "&gt;" are
    ''' returned, e.g. "&lt;134&gt;" gives "134". It returns Nothing when there is no "&lt;" or the
    ''' "&gt;" is missing or lies past position 5, and facility and severity then default to 0.
    ''' </summary>
    Public Function getPriFac(inevent As String) As String
        Dim firstLess As Integer = InStr(inevent, "<")
        If firstLess >= 1 Then
            ' Removing the text before "<" makes "<" the first character, so the position of ">"
            ' now measures the PRI length directly.
            inevent = inevent.Remove(0, firstLess - 1)
            Dim firstGreater As Integer = InStr(inevent, ">")
            ' A ">" before position 6 allows at most three digits between the brackets.
            If firstGreater > 0 AndAlso firstGreater < 6 Then
                Dim ret As String = Left(inevent, firstGreater - 1)
                ret = Right(ret, Len(ret) - 1)
                Return ret
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Rethrowing after logging sends the failure to Main's handler, which prints it and ends the
    ''' run without reading the file.
    ''' </summary>
    Public Sub InitelasticConnection(ElasticServer As String)
        Try
            ' All documents go to this fixed index name.
            Dim idxName As String = "filebeat-7.12.0"
            Eclient = New ElasticSearchClient(ElasticServer, idxName)
        Catch ex As Exception
            Console.WriteLine("Error in InitelasticConnection " & ex.Message)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Connectivity check: it builds a client from the module-level ElasticServer and indexes one
    ''' hand-built sample ICMP document. Failures are only printed, and the function returns Nothing
    ''' in every case.
    ''' </summary>
    Public Function ConnectToElastic()
        Try
            Dim idxName As String = "filebeat-7.12.0"
            Eclient = New ElasticSearchClient(ElasticServer, idxName)
            Dim fbeat As New filebeat
            fbeat.timestamp = DateTime.Now
            fbeat.EventEnd = DateTime.Now
            fbeat.EventTimeZone = TimeZoneInfo.Local.ToString
            fbeat.EventAction = "firewall-rule"
            fbeat.CiscoFTDDestinationInterface = "Outside"
            fbeat.CiscoFTDMessageID = "302020"
            fbeat.EventOriginal = "%FTD-6-302020: Built inbound ICMP connection for faddr 10.1.101.215/5 gaddr 172.16.1.20/0 laddr 172.16.1.20/0 type 8 code 0"
            fbeat.SourceIP = "10.1.101.215"
            fbeat.SourceAddress = "10.1.101.215"
            fbeat.SourcePort = 0
            fbeat.DestinationIP = "172.16.1.20"
            fbeat.DestinationAddress = "172.16.1.20"
            fbeat.DestinationPort = 0
            fbeat.InputType = "ICMP"


            ' IndexDocument sends a single document, unlike the IndexMany bulk calls used in Main.
            Eclient.EClient.IndexDocument(fbeat)
        Catch ex As Exception
            Console.WriteLine("Failed to Connect to Elastic Cluster " & ex.Message)
        End Try
        Return Nothing
    End Function
End Module
