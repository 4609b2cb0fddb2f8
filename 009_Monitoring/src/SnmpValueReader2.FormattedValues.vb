' Queries a device over SNMP and renders the replies as one string of entries, each built as key,
' separator string, value and terminator string. FormatMibValues reads a fixed set of six OIDs,
' each under its own label. CollectDataValues walks the device tree through SnmpTreeCollector, may
' re-query one meter directly, and records each kept entry's state in the shared ValueStates
' collection. Both methods return an empty string on any exception, discarding whatever text was
' already built. IsSupportedFormat classifies a string with two regular expressions.
Imports System.Text.RegularExpressions
Imports IXMEBEX.Edge.Common
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports IXMEBEX.Edge.Engine
Imports Support

Friend Partial Class SnmpValueReader2
    Implements IDisposable



    Public Function FormatMibValues(ByVal ipaddress As String, ByVal RO_Community As String, ByVal SNMPVer As Int32, ByVal DevName As String, ByVal GetName As Boolean) As String

        Dim RetString As String = ""
        Dim dic As New KeyedValues(Of String)

        Try
            'OIDs with variable displayed values
            With dic
                ' Each OID query takes four boolean options, each built by testing whether an
                ' embedded resource integer is nonzero.
                .Item(StringTable.ReadString(50541)) = SnmpClient.GetMIBValue(ipaddress, StringTable.ReadString(53044), RO_Community, SNMPVer,
                    EmbeddedResource.ReadInt32(17340) <> 0, EmbeddedResource.ReadInt32(17344) <> 0, EmbeddedResource.ReadInt32(17348) <> 0, EmbeddedResource.ReadInt32(17352) <> 0)
                .Item(StringTable.ReadString(50452)) = SnmpClient.GetMIBValue(ipaddress, StringTable.ReadString(53121), RO_Community, SNMPVer,
                    EmbeddedResource.ReadInt32(17356) <> 0, EmbeddedResource.ReadInt32(17360) <> 0, EmbeddedResource.ReadInt32(17364) <> 0, EmbeddedResource.ReadInt32(17368) <> 0)
                .Item(StringTable.ReadString(53198)) = SnmpClient.GetMIBValue(ipaddress, StringTable.ReadString(53251), RO_Community, SNMPVer,
                    EmbeddedResource.ReadInt32(17372) <> 0, EmbeddedResource.ReadInt32(17376) <> 0, EmbeddedResource.ReadInt32(17380) <> 0, EmbeddedResource.ReadInt32(17384) <> 0)
                .Item(StringTable.ReadString(53328)) = SnmpClient.GetMIBValue(ipaddress, StringTable.ReadString(53405), RO_Community, SNMPVer,
                    EmbeddedResource.ReadInt32(17388) <> 0, EmbeddedResource.ReadInt32(17392) <> 0, EmbeddedResource.ReadInt32(17396) <> 0, EmbeddedResource.ReadInt32(17400) <> 0)
                .Item(StringTable.ReadString(53482)) = SnmpClient.GetMIBValue(ipaddress, StringTable.ReadString(53537), RO_Community, SNMPVer,
                    EmbeddedResource.ReadInt32(17404) <> 0, EmbeddedResource.ReadInt32(17408) <> 0, EmbeddedResource.ReadInt32(17412) <> 0, EmbeddedResource.ReadInt32(17416) <> 0)
                .Item(StringTable.ReadString(53614)) = SnmpClient.GetMIBValue(ipaddress, StringTable.ReadString(53693), RO_Community, SNMPVer,
                    EmbeddedResource.ReadInt32(17420) <> 0, EmbeddedResource.ReadInt32(17424) <> 0, EmbeddedResource.ReadInt32(17428) <> 0, EmbeddedResource.ReadInt32(17432) <> 0)
            End With

            For Each dEntry As KeyValuePair(Of String, String) In dic

                ' An entry is kept only when its value is non-null, non-empty and differs from one
                ' particular marker string.
                If (dEntry.Value IsNot Nothing) Then
                    If (dEntry.Value <> "") Then
                        If (dEntry.Value <> StringTable.ReadString(11121)) Then

                            RetString = RetString & dEntry.Key & StringTable.ReadString(4609) & dEntry.Value & StringTable.ReadString(4647)

                        End If
                    End If

                End If

            Next

        Catch ex As Exception
            ' A failure in any one of the six queries empties the whole result, not just that
            ' entry.
            RetString = ""
        End Try

        Return RetString

    End Function


    Private Function CollectDataValues(ipaddress As String, RO_Community As String, SNMPVer As Integer) As String
        Dim RetString As String = ""
        Dim dic As New Dictionary(Of String, PFDataValue)
        Dim entry As KeyValuePair(Of String, PFDataValue)

        Try
            For Each entry In New SnmpTreeCollector(ipaddress, RO_Community, SNMPVer, SnmpClient).Values
                ' Every collected key gets the same prefix. Dictionary.Add throws on a duplicate
                ' key, which lands in the Catch and yields an empty result.
                dic.Add(StringTable.ReadString(10550) & entry.Key, entry.Value)
            Next

            ' OrElse short-circuits, so the dictionary lookups run only when the key exists. The
            ' value is replaced when it is absent, in the Unknown state, or at or below a
            ' resource-supplied threshold.
            If Not dic.ContainsKey(StringTable.ReadString(5696)) OrElse (dic(StringTable.ReadString(5696)).valuestate = PFValueState.[Enum].Unknown OrElse dic(StringTable.ReadString(5696)).value <= EmbeddedResource.ReadInt32(17468)) Then
                ' Assigning through the indexer either adds the key or overwrites the
                ' tree-collected value with one parsed from a direct single-OID query.
                dic(StringTable.ReadString(5696)) = PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(ipaddress, StringTable.ReadString(10598), RO_Community, SNMPVer,
                    EmbeddedResource.ReadInt32(17476) <> 0, EmbeddedResource.ReadInt32(17480) <> 0, EmbeddedResource.ReadInt32(17484) <> 0, EmbeddedResource.ReadInt32(17488) <> 0), EmbeddedResource.ReadInt32(17492) <> 0)
            End If

            For Each dEntry As KeyValuePair(Of String, PFDataValue) In dic
                Dim dataValue As PFDataValue = dEntry.Value
                ' Only entries whose state equals a resource-configured state are written out.
                If dataValue.valuestate = EmbeddedResource.ReadInt32(17496) Then
                    If dataValue.value <> StringTable.ReadString(11121) Then
                        If Not String.IsNullOrEmpty(CStr(dataValue.value)) Then
                            ' The state is recorded before the text is appended, so ValueStates
                            ' also receives entries from a run that later fails and returns an
                            ' empty string.
                            ValueStates.Add(dEntry.Key, dataValue.valuestate)
                            RetString &= dEntry.Key & StringTable.ReadString(4609) & dataValue.value & StringTable.ReadString(4647)
                        End If
                    End If
                End If
                dataValue = Nothing
            Next

        Catch ex As Exception
            RetString = ""
        End Try

        Return RetString
    End Function


    Public Shared Function IsSupportedFormat(ByVal value As String) As Boolean
        If Not String.IsNullOrWhiteSpace(value) Then
            ' Upper-casing and trimming first keeps the patterns case-insensitive and lets them
            ' ignore surrounding whitespace.
            value = value.ToUpper().Trim()
            ' A value matching the first pattern is rejected even if it would match the second.
            If Not Regex.IsMatch(value, StringTable.ReadString(53770)) Then
                If Regex.IsMatch(value, StringTable.ReadString(53829)) Then
                    Return EmbeddedResource.ReadInt32(17504) <> 0
                End If
            End If
        End If
        ' Null, blank and non-matching input all reach this fallback result.
        Return EmbeddedResource.ReadInt32(17508) <> 0
    End Function

End Class
