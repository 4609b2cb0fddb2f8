' Reads values from a network device over SNMP and turns them into text. ReadSnmpValues picks a
' reader by element type: a translated MIB value set, a report collector, a summary reader, or
' printer replacement counts. It writes each kept key and value between fixed separator strings.
' ReadNumericValue scans an SNMP tree for an integer and maps it to text through StateTextMapper.
' Both methods use the class's SnmpClient and swallow every exception, returning their partial or
' default text.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Edge.Common.Transition
Imports IXMEBEX.Edge.Engine

Partial Friend Class SnmpValueReader2
    Implements IDisposable



    Function ReadSnmpValues(ByVal host As String, ByVal elementType As String, ByVal includeDetails As Boolean, ByVal community As String, ByVal modelName As String, ByVal timeout As Integer) As String
        ' The text grows line by line, so after an exception the catch lets the lines already
        ' built be returned.
        Dim result As String = ""
        Try

            ' It was reported that it is a problem to see the real contents of a client which is under SAU too. It was to pre-SAU and SAU. So if the element selected is Pre-SAU, but the volume subscription is for pre-SAU + SAU, then we also want to collect data and show it to the user.
            ' This was reported as a release blocker on 16.10.2014 (IXMEBEX-536).
            If elementType = StringTable.ReadString(4594) Then
                ' The element type is swapped only when all three checks pass: the type matches,
                ' the upper-cased model name contains the marker, and the config entry exists. The
                ' call is then handled by the report-collector case below.
                If modelName.ToUpper().Contains(StringTable.ReadString(4587)) Then
                    If Config.Entries.Contains(StringTable.ReadString(15471)) Then
                        elementType = StringTable.ReadString(4587)
                    End If
                End If
            End If
            ' An element type matching no case leaves the result as an empty string.
            Select Case elementType
                Case StringTable.ReadString(15034)
                    For Each entry As KeyValuePair(Of String, String) In New NameTranslator(SnmpClient.GetMIBValue(host, StringTable.ReadString(49849), community, timeout, EmbeddedResource.ReadInt32(14812) <> 0, EmbeddedResource.ReadInt32(14816) <> 0, EmbeddedResource.ReadInt32(14820) <> 0, EmbeddedResource.ReadInt32(14824) <> 0)).Translations

                        ' Entries equal to the sentinel string or empty are dropped, so only real
                        ' readings reach the output.
                        If entry.Value = StringTable.ReadString(11121) OrElse entry.Value = "" Then Continue For
                        result += StringTable.ReadString(49924) + entry.Key + StringTable.ReadString(4609) + entry.Value + StringTable.ReadString(4647)
                    Next
                Case StringTable.ReadString(4587)
                    Dim collector As New SnmpReportCollector(_enableLogging, modelName, includeDetails, host, SnmpClient, community)
                    result += collector.BuildReport()
                Case StringTable.ReadString(4572)
                    For Each entry As KeyValuePair(Of String, String) In New SnmpSummaryReader(host, community, timeout, SnmpClient).Values
                        ' Values of Nothing are skipped before the sentinel and empty checks.
                        If entry.Value IsNot Nothing Then
                            If entry.Value = StringTable.ReadString(11121) OrElse entry.Value = "" Then Continue For
                            result += StringTable.ReadString(49924) + entry.Key + StringTable.ReadString(4609) + entry.Value + StringTable.ReadString(4647)
                        End If
                    Next
                Case StringTable.ReadString(10763)
                    ' Only models accepted by MatchesKnownPrefix get replacement counts. The
                    ' reader uses the _mibTimeout field, not the timeout argument.
                    If MatchesKnownPrefix(modelName) Then
                        Dim statusReader As New PrinterStatusReader2(host, _mibTimeout)
                        For Each count As KeyValuePair(Of String, String) In statusReader.GetReplacementCounts()
                            result += StringTable.ReadString(49924) + count.Key + StringTable.ReadString(4609) + count.Value + StringTable.ReadString(4647)
                        Next
                    End If
            End Select
        Catch ex As Exception
        End Try
        Return result
    End Function

    Function ReadNumericValue(ByVal host As String, ByVal community As String, ByVal timeout As Integer, ByVal elementType As String) As String

        Dim result As String = StringTable.ReadString(23204)
        Try
            Select Case elementType
                Case StringTable.ReadString(4353)
                    ' This element type returns a fixed string at once, with no SNMP query.
                    Return StringTable.ReadString(49971)
            End Select
            Dim value As Integer = EmbeddedResource.ReadInt32(14932)
            Dim values As Dictionary(Of String, String) = SnmpClient.SNMP_GetAllTreeValues(host, StringTable.ReadString(49986), community, timeout, EmbeddedResource.ReadInt32(14936) <> 0, EmbeddedResource.ReadInt32(14940) <> 0)
            ' The tree is scanned only when it holds more entries than the threshold. Otherwise
            ' value keeps its initial resource value.
            If values.Count > EmbeddedResource.ReadInt32(14944) Then
                For Each entry As KeyValuePair(Of String, String) In values
                    ' TryParse writes 0 into value on each failure. If no entry parses, value ends
                    ' as 0, not its initial value.
                    If Integer.TryParse(entry.Value, value) Then
                        Exit For
                    End If
                Next
            End If
            result = StateTextMapper.GetText(value)
        Catch ex As Exception
            ' Any failure falls back to the same default text set before the try.
            result = StringTable.ReadString(23204)
        End Try
        Return result

    End Function


End Class
