' Connects a NEST client to an Elasticsearch node and resolves the alias to a concrete index,
' reusing the first index behind the alias or else creating a date-stamped one and aliasing it.
Imports Nest
Imports Elasticsearch.Net

Public Class ElasticSearchClient

    Private _Alias As String
    Private _IndexName As String

    Sub New(ByVal URL As String, ByVal AliasName As String)

        Try

            _Alias = AliasName

            Dim Node = New Uri(URL)
            Dim settings = New ConnectionSettings(Node)

            ' Buffers request and response bodies so they can be read after each call, and indents
            ' the JSON that is sent.
            settings.DisableDirectStreaming()
            settings.PrettyJson()

            EClient = New ElasticClient(settings)

            If EClient.Indices.Exists(_Alias).Exists Then
                Dim CurrentIndices = EClient.GetIndicesPointingToAlias(_Alias)
                _IndexName = CurrentIndices.First
            Else
                ' Month and day are not zero-padded, so month 3, day 5 gives a name ending in
                ' -3-5.
                _IndexName = _Alias & "-" & DateTime.Now.Year & "-" & DateTime.Now.Month & "-" & DateTime.Now.Day
                EClient.Indices.Create(_IndexName)
                Dim putAlias As New PutAliasRequest(_IndexName, _Alias)
                EClient.Indices.PutAlias(putAlias)
            End If

            settings.DefaultIndex(_IndexName)

        Catch ex As Exception
            Throw
        End Try

    End Sub

    Public EClient As ElasticClient

End Class
