' Holds one Cisco firewall log event as a document for NEST to index. Each property is written
' under the dotted field name in its PropertyName attribute rather than under its VB name.
' Elasticsearch expands those dotted keys into nested objects, so agent.name ends up under agent.
' Only agenttype and EventModule start with values, and the caller fills in the rest.
Imports Nest

Public Class filebeat


#Region "Properties"

    <PropertyName("@timestamp")>
    Public Property timestamp As Date

    <PropertyName("agent.name")>
    Public Property agentname As String

    ''' <summary>
    ''' Defaults to filebeat so that documents read as if a filebeat agent had shipped them, unless
    ''' the caller overwrites the value.
    ''' </summary>
    <PropertyName("agent.type")>
    Public Property agenttype As String = "filebeat"

    <PropertyName("event.ingested")>
    Public Property EventIngested As Date

    <PropertyName("event.end")>
    Public Property EventEnd As Date

    <PropertyName("event.timezone")>
    Public Property EventTimeZone As String

    ''' <summary>
    ''' Integer cannot be Nothing, so an unset facility, severity or port holds 0 rather than being
    ''' absent.
    ''' </summary>
    <PropertyName("syslog.facility")>
    Public Property SyslogFacility As Integer

    <PropertyName("event.severity")>
    Public Property EventSeverity As Integer

    <PropertyName("event.action")>
    Public Property EventAction As String

    <PropertyName("event.module")>
    Public Property EventModule As String = "cisco"

    <PropertyName("event.original")>
    Public Property EventOriginal As String

    <PropertyName("event.code")>
    Public Property EventCode As String

    <PropertyName("event.dataset")>
    Public Property EventDataset As String

    <PropertyName("event.outcome")>
    Public Property EventOutcome As String

    <PropertyName("event.type")>
    Public Property EventType As String

    <PropertyName("input.type")>
    Public Property InputType As String

    <PropertyName("cisco.ftd.message_id")>
    Public Property CiscoFTDMessageID As String

    <PropertyName("cisco.ftd.source_interface")>
    Public Property CiscoFTDSourceInterface As String

    <PropertyName("cisco.ftd.destination_interface")>
    Public Property CiscoFTDDestinationInterface As String

    <PropertyName("cisco.asa.rule_name")>
    Public Property CiscoASARuleName As String

    <PropertyName("source.address")>
    Public Property SourceAddress As String

    <PropertyName("destination.address")>
    Public Property DestinationAddress As String

    <PropertyName("source.ip")>
    Public Property SourceIP As String

    <PropertyName("source.port")>
    Public Property SourcePort As Integer

    <PropertyName("destination.ip")>
    Public Property DestinationIP As String

    <PropertyName("destination.port")>
    Public Property DestinationPort As Integer

    ''' <summary>
    ''' This is Long rather than Integer because AS numbers run up to 4294967295, which is above
    ''' Integer's maximum.
    ''' </summary>
    <PropertyName("destination.as.number")>
    Public Property DestinationASNumber As Long

    <PropertyName("destination.geo.continent_name")>
    Public Property DestinationGeoContinentName As String

    <PropertyName("destination.geo.country_iso_code")>
    Public Property DestinationGeoCountryISOCode As String

    <PropertyName("destination.geo.country_name")>
    Public Property DestinationGeoCountryName As String

    <PropertyName("network.direction")>
    Public Property NetworkDirection As String

    <PropertyName("network.transport")>
    Public Property NetworkTransport As String

    <PropertyName("log.level")>
    Public Property LogLevel As String

#End Region

End Class
