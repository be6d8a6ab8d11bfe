Imports Xunit

' A syslog line turned into a filebeat event, and the rules ConvertToFilebeat rests on.
Public Class ConvertToFilebeatTests

    ''' <summary>
    ''' Counting space-separated tokens from the %FTD tag as token 0, the quoted rule name is token
    ''' 9 in the TCP line and token 13 in the ICMP line, because "(type 8, code 0)" adds four
    ''' tokens.
    ''' </summary>
    Public Const TcpLine As String = "2021-04-20 14.05.09 fw01 <164>Apr 20 2021 14:05:09: %FTD-4-106023: Deny tcp src outside:203.0.113.5/51515 dst inside:10.0.0.10/443 by access-group ""OUTSIDE_IN"" [0x0, 0x0]"
    Public Const IcmpLine As String = "2021-04-20 14.05.10 fw01 <164>Apr 20 2021 14:05:10: %FTD-4-106023: Deny icmp src outside:198.51.100.7 dst inside:10.0.0.10 (type 8, code 0) by access-group ""OUTSIDE_IN"" [0x0, 0x0]"

    <Fact>
    Public Sub TcpLineGivesEvent()
        Dim e = Program.ConvertToFilebeat(TcpLine)
        Assert.Equal(New Date(2021, 4, 20, 14, 5, 9), e.timestamp)
        ' These expectations follow syslog PRI arithmetic: facility is 164 / 8 = 20 and severity
        ' is 164 mod 8 = 4, which the short and long severity tables name warn and warning.
        Assert.Equal(20, e.SyslogFacility)
        Assert.Equal(4, e.EventSeverity)
        Assert.Equal("warn", e.EventType)
        Assert.Equal("warning", e.LogLevel)
        Assert.Equal("106023", e.CiscoFTDMessageID)
        Assert.Equal("outside", e.CiscoFTDSourceInterface)
        Assert.Equal("inside", e.CiscoFTDDestinationInterface)
        Assert.Equal("203.0.113.5", e.SourceIP)
        Assert.Equal(51515, e.SourcePort)
        Assert.Equal("10.0.0.10", e.DestinationIP)
        Assert.Equal(443, e.DestinationPort)
        Assert.Equal("tcp", e.NetworkTransport)
        Assert.Equal("deny", e.EventOutcome)
        ' The quoted access-group name is expected without its quotes and in lower case.
        Assert.Equal("outside_in", e.CiscoASARuleName)
        Assert.Equal(TcpLine, e.EventOriginal)
    End Sub

    <Fact>
    Public Sub IcmpLineHasNoPortsAndRuleNameAtToken13()
        Dim e = Program.ConvertToFilebeat(IcmpLine)
        Assert.Equal("198.51.100.7", e.SourceIP)
        ' ICMP addresses have no /port part, so both ports stay 0, just as getPort gives "0" for a
        ' token without a slash.
        Assert.Equal(0, e.SourcePort)
        Assert.Equal("10.0.0.10", e.DestinationIP)
        Assert.Equal(0, e.DestinationPort)
        Assert.Equal("icmp", e.NetworkTransport)
        Assert.Equal("outside_in", e.CiscoASARuleName)
    End Sub

    <Fact>
    Public Sub PriGivesFacilityAndSeverity()
        ' getPriFac returns the digits between < and >, and 134 = 16 * 8 + 6.
        Assert.Equal("134", Program.getPriFac("x <134>Apr"))
        Assert.Equal(16, Program.getFacilityByPri("134"))
        Assert.Equal(6, Program.getSeverityByPri("134"))
        ' Without a PRI, facility and severity both come out as 0, and severity 0 maps to emerg.
        Dim e = Program.ConvertToFilebeat(TcpLine.Replace("<164>", ""))
        Assert.Equal(0, e.SyslogFacility)
        Assert.Equal(0, e.EventSeverity)
        Assert.Equal("emerg", e.EventType)
    End Sub

    <Fact>
    Public Sub SeverityStrings()
        Assert.Equal("crit", Program.getShortSeverityString(2))
        Assert.Equal("critical", Program.getSeverityString(2))
        ' Severities outside 0 to 7, such as 9 and -1, fall back to debug in both tables.
        Assert.Equal("debug", Program.getShortSeverityString(9))
        Assert.Equal("debug", Program.getSeverityString(-1))
    End Sub

    <Fact>
    Public Sub TokenHelpersWithoutTheirSeparator()
        ' Each helper has a fallback when its separator is missing: no slash gives port "0", no
        ' colon gives a Nothing interface, and no colon gives the whole token as the IP.
        Assert.Equal("0", Program.getPort("inside:10.0.0.10"))
        Assert.Null(Program.getInterface("10.0.0.10/443"))
        Assert.Equal("10.0.0.10", Program.getIPAddress("10.0.0.10"))
        Assert.Equal("no percent sign", Program.getRawEvent("no percent sign"))
        ' The leading <164> is stripped, but a string with text before the < gives Nothing.
        Assert.Equal("Apr 20 text", Program.removePriFac("<164>Apr 20 text"))
        Assert.Null(Program.removePriFac("fw01 <164>Apr"))
    End Sub

    <Fact>
    Public Sub LineThatDoesNotFitGivesNothing()
        ' An empty line, a line cut off before src/dst, a non-numeric port and a line without a
        ' date all give Nothing instead of throwing.
        Assert.Null(Program.ConvertToFilebeat(""))
        Assert.Null(Program.ConvertToFilebeat("2021-04-20 14.05.09 fw01 <164>Apr 20 2021 14:05:09: %FTD-4-106023: Deny tcp"))
        Assert.Null(Program.ConvertToFilebeat(TcpLine.Replace("/51515", "/http")))
        Assert.Null(Program.ConvertToFilebeat("not a date at all"))
    End Sub

End Class
