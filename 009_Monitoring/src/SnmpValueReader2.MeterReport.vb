' Builds one text report of SNMP values for a single device address by gathering them into a keyed
' map and serialising the usable entries. It first reads single MIB values directly, then merges
' the maps produced by several reader objects, then retries selected keys from other OIDs while
' they are still empty or hold the sentinel string. The collected values are fed through a
' FallbackValueMap to produce derived meter values, which are written back under prefixed keys.
' Any failure outside that derived-value step discards the whole report and returns an empty
' string.
Imports IXMEBEX.Edge.Common.Helpers
Imports IXMEBEX.Edge.Common.Transition
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports IXMEBEX.Edge.Common

Partial Friend Class SnmpValueReader2
    Implements IDisposable

    ''' <summary>
    ''' Returns the serialised key/value text, or an empty string when the outer Try fails. The map
    ''' is filled in a fixed order, so later steps either overwrite earlier values or deliberately
    ''' fill only empty or sentinel slots.
    ''' </summary>
    Private Function BuildMeterReport(ByVal address As String, ByVal community As String, ByVal timeout As Integer, ByVal deviceId As String, ByVal extendedScan As Boolean) As String
        ' Starts empty, so a device that yields no qualifying values also produces an empty
        ' string.
        Dim result As String = ""
        Dim values As New Support.KeyedValues(Of String)()
        ' Chooses the prefix for the derived-value keys from _enableLogging. One of the two
        ' choices is the same prefix the merged reader results use, so in that mode derived values
        ' share their key space.
        Dim prefix As String = If(_enableLogging, StringTable.ReadString(25396), StringTable.ReadString(10550))

        Try
            ' Seeds these keys with Nothing so each is present before any retry test reads it.
            ' IsNullOrEmpty treats Nothing as empty, so an unseeded-but-unfilled slot still
            ' qualifies for a fallback read below.
            values(StringTable.ReadString(5840)) = Nothing
            values(StringTable.ReadString(27337)) = Nothing
            values(StringTable.ReadString(31837)) = Nothing
            values(StringTable.ReadString(31880)) = Nothing
            values(StringTable.ReadString(5807)) = Nothing
            values(StringTable.ReadString(5906)) = Nothing
            values(StringTable.ReadString(27228)) = Nothing
            values(StringTable.ReadString(31923)) = Nothing
            values(StringTable.ReadString(31964)) = Nothing
            values(StringTable.ReadString(5875)) = Nothing
            values(StringTable.ReadString(32005)) = Nothing
            values(StringTable.ReadString(5966)) = Nothing
            values(StringTable.ReadString(27854)) = Nothing
            values(StringTable.ReadString(27893)) = Nothing

            ' Seeds the prefixed slots that the derived-value step may fill later.
            values(prefix & StringTable.ReadString(27382)) = Nothing
            values(prefix & StringTable.ReadString(134)) = Nothing
            values(prefix & StringTable.ReadString(107)) = Nothing

            ' Each direct read passes four flags taken from embedded integers, where any nonzero
            ' value becomes True. The result goes straight into the slot and may be empty or the
            ' sentinel, which the retries further down check for.
            values(StringTable.ReadString(5696)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(32038), community, timeout, EmbeddedResource.ReadInt32(10340) <> 0, EmbeddedResource.ReadInt32(10344) <> 0, EmbeddedResource.ReadInt32(10348) <> 0, EmbeddedResource.ReadInt32(10352) <> 0)

            values(StringTable.ReadString(5727)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(32109), community, timeout, EmbeddedResource.ReadInt32(10356) <> 0, EmbeddedResource.ReadInt32(10360) <> 0, EmbeddedResource.ReadInt32(10364) <> 0, EmbeddedResource.ReadInt32(10368) <> 0)

            values(StringTable.ReadString(5766)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(32180), community, timeout, EmbeddedResource.ReadInt32(10372) <> 0, EmbeddedResource.ReadInt32(10376) <> 0, EmbeddedResource.ReadInt32(10380) <> 0, EmbeddedResource.ReadInt32(10384) <> 0)

            values(StringTable.ReadString(5939)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(32251), community, timeout, EmbeddedResource.ReadInt32(10388) <> 0, EmbeddedResource.ReadInt32(10392) <> 0, EmbeddedResource.ReadInt32(10396) <> 0, EmbeddedResource.ReadInt32(10400) <> 0)

            ' Merges each reader's map under the shared prefix. A plain assignment is used, so a
            ' key returned by a later reader replaces the value an earlier reader stored.
            For Each pair In New SnmpPoller(address, community, timeout, SnmpClient).PrimaryValues
                values(StringTable.ReadString(10550) & pair.Key) = pair.Value
            Next

            ' Kept in a variable, unlike the other readers, because its PfState is passed to
            ' FallbackValueMap further down.
            Dim statusReader = New PfStatusReader(address, community, timeout, SnmpClient)
            For Each pair In statusReader.ResultCache
                values(StringTable.ReadString(10550) & pair.Key) = pair.Value
            Next

            For Each pair In New SnmpTreeReader2(address, community, timeout, SnmpClient).ResultCache
                values(StringTable.ReadString(10550) & pair.Key) = pair.Value
            Next

            ' The indexed map is read using three OID strings and a ByteOrder cast from an
            ' embedded integer. Its keys join the same prefixed namespace as the readers above.
            For Each pair In GetIndexedValueMap(StringTable.ReadString(32326), StringTable.ReadString(32397), StringTable.ReadString(32468), address, community, timeout, CType(EmbeddedResource.ReadInt32(10404), ByteOrder))
                values(StringTable.ReadString(10550) & pair.Key) = pair.Value
            Next

            values(StringTable.ReadString(9749)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(32539), community, timeout, EmbeddedResource.ReadInt32(10408) <> 0, EmbeddedResource.ReadInt32(10412) <> 0, EmbeddedResource.ReadInt32(10416) <> 0, EmbeddedResource.ReadInt32(10420) <> 0)

            values(StringTable.ReadString(9851)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(32618), community, timeout, EmbeddedResource.ReadInt32(10424) <> 0, EmbeddedResource.ReadInt32(10428) <> 0, EmbeddedResource.ReadInt32(10432) <> 0, EmbeddedResource.ReadInt32(10436) <> 0)

            values(StringTable.ReadString(9722)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(32697), community, timeout, EmbeddedResource.ReadInt32(10440) <> 0, EmbeddedResource.ReadInt32(10444) <> 0, EmbeddedResource.ReadInt32(10448) <> 0, EmbeddedResource.ReadInt32(10452) <> 0)

            values(StringTable.ReadString(9826)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(32776), community, timeout, EmbeddedResource.ReadInt32(10456) <> 0, EmbeddedResource.ReadInt32(10460) <> 0, EmbeddedResource.ReadInt32(10464) <> 0, EmbeddedResource.ReadInt32(10468) <> 0)

            ' Unlike the earlier merges, this reader only fills slots that are still empty or hold
            ' the sentinel. Values already set by the poller, status or tree readers therefore win
            ' over this reader.
            For Each pair In New PrinterConfigReader(address, community, timeout, SnmpClient, extendedScan).ResultCache
                If String.IsNullOrEmpty(values(StringTable.ReadString(10550) & pair.Key)) _
                OrElse values(StringTable.ReadString(10550) & pair.Key).Equals(StringTable.ReadString(11121)) Then
                    values(StringTable.ReadString(10550) & pair.Key) = pair.Value
                End If
            Next

            ' These two reads reuse the OIDs from the earlier 5766 and 5727 reads, but with
            ' different flag offsets. They unconditionally replace whatever the seeding put in
            ' these keys.
            values(StringTable.ReadString(27893)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(32180), community, timeout, EmbeddedResource.ReadInt32(10472) <> 0, EmbeddedResource.ReadInt32(10476) <> 0, EmbeddedResource.ReadInt32(10480) <> 0, EmbeddedResource.ReadInt32(10484) <> 0)

            values(StringTable.ReadString(27854)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(32109), community, timeout, EmbeddedResource.ReadInt32(10488) <> 0, EmbeddedResource.ReadInt32(10492) <> 0, EmbeddedResource.ReadInt32(10496) <> 0, EmbeddedResource.ReadInt32(10500) <> 0)

            ' Three-step fallback chain for key 5696. Each later read runs only if the previous
            ' one left the slot empty or equal to the sentinel, so at most the first successful
            ' source is kept.
            If String.IsNullOrEmpty(values(StringTable.ReadString(5696))) _
            OrElse values(StringTable.ReadString(5696)) = StringTable.ReadString(11121) Then
                values(StringTable.ReadString(5696)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(32855), community, timeout, EmbeddedResource.ReadInt32(10508) <> 0, EmbeddedResource.ReadInt32(10512) <> 0, EmbeddedResource.ReadInt32(10516) <> 0, EmbeddedResource.ReadInt32(10520) <> 0)
            End If

            If String.IsNullOrEmpty(values(StringTable.ReadString(5696))) _
            OrElse values(StringTable.ReadString(5696)) = StringTable.ReadString(11121) Then
                ' Repeats the OID from the first 5696 read but with different flags. It is reached
                ' only when both that read and the previous fallback failed to give a usable
                ' value.
                values(StringTable.ReadString(5696)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(32038), community, timeout, EmbeddedResource.ReadInt32(10528) <> 0, EmbeddedResource.ReadInt32(10532) <> 0, EmbeddedResource.ReadInt32(10536) <> 0, EmbeddedResource.ReadInt32(10540) <> 0)
            End If

            If String.IsNullOrEmpty(values(StringTable.ReadString(5696))) _
            OrElse values(StringTable.ReadString(5696)) = StringTable.ReadString(11121) Then
                values(StringTable.ReadString(5696)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(10598), community, timeout, EmbeddedResource.ReadInt32(10548) <> 0, EmbeddedResource.ReadInt32(10552) <> 0, EmbeddedResource.ReadInt32(10556) <> 0, EmbeddedResource.ReadInt32(10560) <> 0)
            End If

            ' Each of the following blocks gives one key a single alternative OID, tried only when
            ' the slot is still empty or the sentinel.
            If String.IsNullOrEmpty(values(StringTable.ReadString(5875))) _
            OrElse values(StringTable.ReadString(5875)) = StringTable.ReadString(11121) Then
                values(StringTable.ReadString(5875)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(32926), community, timeout, EmbeddedResource.ReadInt32(10568) <> 0, EmbeddedResource.ReadInt32(10572) <> 0, EmbeddedResource.ReadInt32(10576) <> 0, EmbeddedResource.ReadInt32(10580) <> 0)
            End If

            If String.IsNullOrEmpty(values(StringTable.ReadString(5906))) _
            OrElse values(StringTable.ReadString(5906)) = StringTable.ReadString(11121) Then
                values(StringTable.ReadString(5906)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(32995), community, timeout, EmbeddedResource.ReadInt32(10588) <> 0, EmbeddedResource.ReadInt32(10592) <> 0, EmbeddedResource.ReadInt32(10596) <> 0, EmbeddedResource.ReadInt32(10600) <> 0)
            End If

            If String.IsNullOrEmpty(values(StringTable.ReadString(5807))) _
            OrElse values(StringTable.ReadString(5807)) = StringTable.ReadString(11121) Then
                values(StringTable.ReadString(5807)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(33064), community, timeout, EmbeddedResource.ReadInt32(10608) <> 0, EmbeddedResource.ReadInt32(10612) <> 0, EmbeddedResource.ReadInt32(10616) <> 0, EmbeddedResource.ReadInt32(10620) <> 0)
            End If

            If String.IsNullOrEmpty(values(StringTable.ReadString(27337))) _
            OrElse values(StringTable.ReadString(27337)) = StringTable.ReadString(11121) Then
                values(StringTable.ReadString(27337)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(33131), community, timeout, EmbeddedResource.ReadInt32(10628) <> 0, EmbeddedResource.ReadInt32(10632) <> 0, EmbeddedResource.ReadInt32(10636) <> 0, EmbeddedResource.ReadInt32(10640) <> 0)
            End If

            If String.IsNullOrEmpty(values(StringTable.ReadString(31837))) _
            OrElse values(StringTable.ReadString(31837)) = StringTable.ReadString(11121) Then
                values(StringTable.ReadString(31837)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(33198), community, timeout, EmbeddedResource.ReadInt32(10648) <> 0, EmbeddedResource.ReadInt32(10652) <> 0, EmbeddedResource.ReadInt32(10656) <> 0, EmbeddedResource.ReadInt32(10660) <> 0)
            End If

            If String.IsNullOrEmpty(values(StringTable.ReadString(5966))) _
            OrElse values(StringTable.ReadString(5966)) = StringTable.ReadString(11121) Then
                values(StringTable.ReadString(5966)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(33265), community, timeout, EmbeddedResource.ReadInt32(10668) <> 0, EmbeddedResource.ReadInt32(10672) <> 0, EmbeddedResource.ReadInt32(10676) <> 0, EmbeddedResource.ReadInt32(10680) <> 0)
            End If

            ' The inner Try isolates the derived-value step. If it fails, the error is logged and
            ' the values already gathered are still serialised instead of being lost.
            Try
                ' Maps collected slots onto MeterKey values cast from embedded integers. The
                ' collection initializer calls Dictionary.Add, so two integers resolving to the
                ' same MeterKey throw and end up in the inner Catch.
                Dim meterValues As New System.Collections.Generic.Dictionary(Of IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey, String) From {
                    {CType(EmbeddedResource.ReadInt32(10684), ScanData.MeterKey), values(StringTable.ReadString(5840))},
                    {CType(EmbeddedResource.ReadInt32(10688), ScanData.MeterKey), values(StringTable.ReadString(27337))},
                    {CType(EmbeddedResource.ReadInt32(10692), ScanData.MeterKey), values(StringTable.ReadString(31880))},
                    {CType(EmbeddedResource.ReadInt32(10696), ScanData.MeterKey), values(StringTable.ReadString(31837))},
                    {CType(EmbeddedResource.ReadInt32(10700), ScanData.MeterKey), values(StringTable.ReadString(5807))},
                    {CType(EmbeddedResource.ReadInt32(10704), ScanData.MeterKey), values(StringTable.ReadString(33332))},
                    {CType(EmbeddedResource.ReadInt32(10708), ScanData.MeterKey), values(StringTable.ReadString(5939))},
                    {CType(EmbeddedResource.ReadInt32(10712), ScanData.MeterKey), values(StringTable.ReadString(5906))},
                    {CType(EmbeddedResource.ReadInt32(10716), ScanData.MeterKey), values(StringTable.ReadString(27228))},
                    {CType(EmbeddedResource.ReadInt32(10720), ScanData.MeterKey), values(StringTable.ReadString(31964))},
                    {CType(EmbeddedResource.ReadInt32(10724), ScanData.MeterKey), values(StringTable.ReadString(31923))},
                    {CType(EmbeddedResource.ReadInt32(10728), ScanData.MeterKey), values(StringTable.ReadString(5875))},
                    {CType(EmbeddedResource.ReadInt32(10732), ScanData.MeterKey), values(StringTable.ReadString(33379))},
                    {CType(EmbeddedResource.ReadInt32(10736), ScanData.MeterKey), values(StringTable.ReadString(32005))},
                    {CType(EmbeddedResource.ReadInt32(10740), ScanData.MeterKey), values(StringTable.ReadString(33424))},
                    {CType(EmbeddedResource.ReadInt32(10744), ScanData.MeterKey), values(StringTable.ReadString(33465))},
                    {CType(EmbeddedResource.ReadInt32(10748), ScanData.MeterKey), values(StringTable.ReadString(5766))},
                    {CType(EmbeddedResource.ReadInt32(10752), ScanData.MeterKey), values(StringTable.ReadString(27893))},
                    {CType(EmbeddedResource.ReadInt32(10756), ScanData.MeterKey), values(StringTable.ReadString(27854))},
                    {CType(EmbeddedResource.ReadInt32(10760), ScanData.MeterKey), values(StringTable.ReadString(107))},
                    {CType(EmbeddedResource.ReadInt32(10764), ScanData.MeterKey), values(StringTable.ReadString(5696))}
                }
                ' The fallback map receives the raw meter values together with the device id, the
                ' extendedScan flag and the status reader's PfState. AddDerivedValues must run
                ' before the ContainsKey checks below, or they would only see the raw inputs.
                Dim fallbackMap = New FallbackValueMap(deviceId, extendedScan, meterValues, statusReader.PfState)
                fallbackMap.AddDerivedValues()

                ' Each block copies a derived value into its prefixed slot only when the map holds
                ' the tested key. Otherwise the slot keeps its earlier content, which for the
                ' seeded ones is Nothing and is skipped at output.
                If fallbackMap.ContainsKey(CType(EmbeddedResource.ReadInt32(10768), ScanData.MeterKey)) Then
                    values(prefix & StringTable.ReadString(27382)) = CStr(fallbackMap(CType(EmbeddedResource.ReadInt32(10772), ScanData.MeterKey)))
                End If
                If fallbackMap.ContainsKey(CType(EmbeddedResource.ReadInt32(10776), ScanData.MeterKey)) Then
                    ' This prefixed key was not seeded above, so it only appears in the map when
                    ' this branch runs.
                    values(prefix & StringTable.ReadString(27271)) = CStr(fallbackMap(CType(EmbeddedResource.ReadInt32(10780), ScanData.MeterKey)))
                End If
                If fallbackMap.ContainsKey(CType(EmbeddedResource.ReadInt32(10784), ScanData.MeterKey)) Then
                    values(prefix & StringTable.ReadString(107)) = CStr(fallbackMap(CType(EmbeddedResource.ReadInt32(10788), ScanData.MeterKey)))
                End If
                If fallbackMap.ContainsKey(CType(EmbeddedResource.ReadInt32(10792), ScanData.MeterKey)) Then
                    values(prefix & StringTable.ReadString(134)) = CStr(fallbackMap(CType(EmbeddedResource.ReadInt32(10796), ScanData.MeterKey)))
                End If

            Catch ex As Exception
                ' Logs with the device id and address and then falls through to serialisation with
                ' whatever values are present.
                _logger.Error(StringTable.ReadString(33508) & deviceId & StringTable.ReadString(33583) & address & StringTable.ReadString(3678), ex)
            End Try

            ' Serialises every entry that passes three filters: not empty, not the sentinel, and
            ' longer than the embedded length threshold.
            For Each pair In values
                ' VB's string <> treats Nothing as equal to "", so slots still holding their
                ' seeded Nothing are dropped here as well.
                If pair.Value <> "" Then
                    If pair.Value <> StringTable.ReadString(11121) Then
                        ' The test is strictly greater, so a value whose length exactly equals the
                        ' threshold is omitted from the report.
                        If Support.TextHelper.GetLength(pair.Value) > EmbeddedResource.ReadInt32(10832) Then
                            ' Each kept entry is appended as key, separator, value and terminator,
                            ' in the map's enumeration order.
                            result &= pair.Key & StringTable.ReadString(4609) & pair.Value & StringTable.ReadString(4647)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any failure outside the inner Try lands here. The partly built text is thrown away
            ' so callers never receive a truncated report.
            _logger.Error(StringTable.ReadString(33508) & deviceId & StringTable.ReadString(33583) & address & StringTable.ReadString(3678), ex)
            result = ""
        End Try

        ' Either the full filtered report or an empty string; no exception escapes from the outer
        ' Try.
        Return result

    End Function

End Class
