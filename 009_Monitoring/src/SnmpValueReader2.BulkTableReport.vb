' Gathers many SNMP readings from one device into a single string-keyed dictionary and flattens
' the non-empty ones into one report string. BuildReport takes one of two paths, chosen by
' IsSupportedDevice. The first path walks a series of bulk tables and single MIB queries, and the
' second reads a smaller set. Later blocks repeat the same IsSupportedDevice test, so the fallback
' queries, the text parsing through _formatter and the derived differences and sums run only on
' the first path, and they read keys that path added earlier. Any exception, including a duplicate
' key passed to Dictionary.Add or a read of an absent key, turns the whole result into an empty
' string.
Imports Support

Partial Friend Class SnmpValueReader2
    Implements IDisposable

    ''' <summary>
    ''' Collects the values of the device over SNMP and returns them as one report string
    ''' </summary>
    ''' <param name="pastrDeviceIPAddress">IP Address from which the values need to be get</param>
    ''' <param name="pastrCommunityString">Community string of the Device</param>
    ''' <param name="pintSNMPRetries">The retry to be used for SNMP</param>
    ''' <param name="pastrIXMEBEX4Version">The version string of the device which is been monitored</param>
    ''' <returns>The collected values, or an empty string on error</returns>
    Private Function BuildReport(ByVal pastrDeviceIPAddress As String, _
                                 ByVal pastrCommunityString As String, _
                                 ByVal pintSNMPRetries As Integer, _
                                 ByVal pastrIXMEBEX4Version As String, _
                                 ByVal pbolIsUpdateON As Boolean) As String
        ' str collects the report text. It stays empty until the final loop, and the Catch resets
        ' it to "", so a partly built report is never returned.
        Dim str As String = ""
        Dim strCircuitAlias As String = ""
        ' This dictionary is the single store that every step reads and writes. Entries are added
        ' with Add, so a key produced twice raises an exception and the method returns "".
        Dim dicVPNParameterDetail As New Dictionary(Of String, String)
        ' strKeyPrefix is picked by _enableLogging. It is used only to build the keys of the
        ' derived values written near the end; bulk-table keys use the StringTable 10550 text
        ' directly instead.
        Dim strKeyPrefix As String = If(_enableLogging, StringTable.ReadString(25396), StringTable.ReadString(10550))

        Try
            Dim intTotalTraffic As Integer

            ' Path for devices IsSupportedDevice rejects. It adds the keys that the fallback and
            ' derivation blocks below read by indexer, so those blocks must stay in step with what
            ' is added here.
            If Not IsSupportedDevice(StringTable.ReadString(10763), pastrIXMEBEX4Version) Then

                ' Each GetBulkTable call walks one table and passes a SwitchState cast from an
                ' embedded integer. Rows with an empty key are dropped. The rest are stored as the
                ' 10550 text, the row key and a suffix that differs per table, so the same row key
                ' from two tables yields two distinct entries.
                For Each objVPNParameterDetail As KeyValuePair(Of String, String) In GetBulkTable(StringTable.ReadString(40141), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13280), SwitchState))
                    If objVPNParameterDetail.Key <> "" Then
                        dicVPNParameterDetail.Add(StringTable.ReadString(10550) & objVPNParameterDetail.Key & StringTable.ReadString(40216), objVPNParameterDetail.Value)
                    End If
                Next
                For Each objVPNParameterDetail As KeyValuePair(Of String, String) In GetBulkTable(StringTable.ReadString(40239), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13288), SwitchState))
                    If objVPNParameterDetail.Key <> "" Then
                        dicVPNParameterDetail.Add(StringTable.ReadString(10550) & objVPNParameterDetail.Key & StringTable.ReadString(40314), objVPNParameterDetail.Value)
                    End If
                Next
                For Each objVPNParameterDetail As KeyValuePair(Of String, String) In GetBulkTable(StringTable.ReadString(40335), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13296), SwitchState))
                    If objVPNParameterDetail.Key <> "" Then
                        dicVPNParameterDetail.Add(StringTable.ReadString(10550) & objVPNParameterDetail.Key & StringTable.ReadString(40412), objVPNParameterDetail.Value)
                    End If
                Next
                For Each objVPNParameterDetail As KeyValuePair(Of String, String) In GetBulkTable(StringTable.ReadString(40435), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13304), SwitchState))
                    If objVPNParameterDetail.Key <> "" Then
                        dicVPNParameterDetail.Add(StringTable.ReadString(10550) & objVPNParameterDetail.Key & StringTable.ReadString(40510), objVPNParameterDetail.Value)
                    End If
                Next
                For Each objVPNParameterDetail As KeyValuePair(Of String, String) In GetBulkTable(StringTable.ReadString(40535), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13312), SwitchState))
                    If objVPNParameterDetail.Key <> "" Then
                        dicVPNParameterDetail.Add(StringTable.ReadString(10550) & objVPNParameterDetail.Key & StringTable.ReadString(40610), objVPNParameterDetail.Value)
                    End If
                Next
                For Each objVPNParameterDetail As KeyValuePair(Of String, String) In GetBulkTable(StringTable.ReadString(40633), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13320), SwitchState))
                    If objVPNParameterDetail.Key <> "" Then
                        dicVPNParameterDetail.Add(StringTable.ReadString(10550) & objVPNParameterDetail.Key & StringTable.ReadString(40708), objVPNParameterDetail.Value)
                    End If
                Next

                ' Nine more tables are read only when IsDeviceMatch accepts the device. Their keys
                ' use a different prefix text per table and no suffix.
                If IsDeviceMatch(pastrIXMEBEX4Version, StringTable.ReadString(10763), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries) Then
                    For Each objVPNParameterDetail As KeyValuePair(Of String, String) In GetBulkTable(StringTable.ReadString(40733), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13328), SwitchState))
                        If objVPNParameterDetail.Key <> "" Then
                            dicVPNParameterDetail.Add(StringTable.ReadString(40814) & objVPNParameterDetail.Key, objVPNParameterDetail.Value)
                        End If
                    Next
                    For Each objVPNParameterDetail As KeyValuePair(Of String, String) In GetBulkTable(StringTable.ReadString(40873), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13336), SwitchState))
                        If objVPNParameterDetail.Key <> "" Then
                            dicVPNParameterDetail.Add(StringTable.ReadString(40954) & objVPNParameterDetail.Key, objVPNParameterDetail.Value)
                        End If
                    Next
                    For Each objVPNParameterDetail As KeyValuePair(Of String, String) In GetBulkTable(StringTable.ReadString(41011), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13344), SwitchState))
                        If objVPNParameterDetail.Key <> "" Then
                            dicVPNParameterDetail.Add(StringTable.ReadString(41092) & objVPNParameterDetail.Key, objVPNParameterDetail.Value)
                        End If
                    Next
                    For Each objVPNParameterDetail As KeyValuePair(Of String, String) In GetBulkTable(StringTable.ReadString(41151), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13352), SwitchState))
                        If objVPNParameterDetail.Key <> "" Then
                            dicVPNParameterDetail.Add(StringTable.ReadString(41232) & objVPNParameterDetail.Key, objVPNParameterDetail.Value)
                        End If
                    Next
                    For Each objVPNParameterDetail As KeyValuePair(Of String, String) In GetBulkTable(StringTable.ReadString(41303), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13360), SwitchState))
                        If objVPNParameterDetail.Key <> "" Then
                            dicVPNParameterDetail.Add(StringTable.ReadString(41384) & objVPNParameterDetail.Key, objVPNParameterDetail.Value)
                        End If
                    Next
                    For Each objVPNParameterDetail As KeyValuePair(Of String, String) In GetBulkTable(StringTable.ReadString(41453), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13368), SwitchState))
                        If objVPNParameterDetail.Key <> "" Then
                            dicVPNParameterDetail.Add(StringTable.ReadString(41534) & objVPNParameterDetail.Key, objVPNParameterDetail.Value)
                        End If
                    Next
                    For Each objVPNParameterDetail As KeyValuePair(Of String, String) In GetBulkTable(StringTable.ReadString(41605), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13376), SwitchState))
                        If objVPNParameterDetail.Key <> "" Then
                            dicVPNParameterDetail.Add(StringTable.ReadString(41686) & objVPNParameterDetail.Key, objVPNParameterDetail.Value)
                        End If
                    Next
                    For Each objVPNParameterDetail As KeyValuePair(Of String, String) In GetBulkTable(StringTable.ReadString(41735), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13384), SwitchState))
                        If objVPNParameterDetail.Key <> "" Then
                            dicVPNParameterDetail.Add(StringTable.ReadString(41816) & objVPNParameterDetail.Key, objVPNParameterDetail.Value)
                        End If
                    Next
                    For Each objVPNParameterDetail As KeyValuePair(Of String, String) In GetBulkTable(StringTable.ReadString(41863), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13392), SwitchState))
                        If objVPNParameterDetail.Key <> "" Then
                            dicVPNParameterDetail.Add(StringTable.ReadString(41944) & objVPNParameterDetail.Key, objVPNParameterDetail.Value)
                        End If
                    Next
                    For Each objVPNParameterDetail As KeyValuePair(Of String, String) In GetBulkTable(StringTable.ReadString(41993), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13400), SwitchState))
                        If objVPNParameterDetail.Key <> "" Then
                            dicVPNParameterDetail.Add(StringTable.ReadString(42074) & objVPNParameterDetail.Key, objVPNParameterDetail.Value)
                        End If
                    Next
                    For Each objVPNParameterDetail As KeyValuePair(Of String, String) In GetBulkTable(StringTable.ReadString(42135), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13408), SwitchState))
                        If objVPNParameterDetail.Key <> "" Then
                            dicVPNParameterDetail.Add(StringTable.ReadString(42216) & objVPNParameterDetail.Key, objVPNParameterDetail.Value)
                        End If
                    Next
                    For Each objVPNParameterDetail As KeyValuePair(Of String, String) In GetBulkTable(StringTable.ReadString(42275), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13416), SwitchState))
                        If objVPNParameterDetail.Key <> "" Then
                            dicVPNParameterDetail.Add(StringTable.ReadString(42356) & objVPNParameterDetail.Key, objVPNParameterDetail.Value)
                        End If
                    Next
                End If

                ' The total starts from an embedded integer. It adds each collected value whose
                ' TextHelper.StringToInteger result is above an embedded threshold; values at or
                ' below the threshold add nothing.
                intTotalTraffic = EmbeddedResource.ReadInt32(13424)
                For Each strOIDString As String In dicVPNParameterDetail.Values
                    If TextHelper.StringToInteger(strOIDString) > EmbeddedResource.ReadInt32(13428) Then
                        intTotalTraffic += TextHelper.StringToInteger(strOIDString)
                    End If
                Next

                ' The value is stored as the text returned by the query, so an empty or failed
                ' reply leaves this entry for the later steps to fill.
                Dim strCounterValue As String = SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(10598), pastrCommunityString, pintSNMPRetries, _
                    EmbeddedResource.ReadInt32(13432) <> 0, EmbeddedResource.ReadInt32(13436) <> 0, EmbeddedResource.ReadInt32(13440) <> 0, EmbeddedResource.ReadInt32(13444) <> 0)
                dicVPNParameterDetail.Add(StringTable.ReadString(5696), strCounterValue)

                ' Each single query passes four flags, each built as true when its embedded
                ' integer is nonzero. The reply is stored exactly as returned.
                dicVPNParameterDetail.Add(StringTable.ReadString(5727), SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(42417), pastrCommunityString, pintSNMPRetries, _
                    EmbeddedResource.ReadInt32(13448) <> 0, EmbeddedResource.ReadInt32(13452) <> 0, EmbeddedResource.ReadInt32(13456) <> 0, EmbeddedResource.ReadInt32(13460) <> 0))
                dicVPNParameterDetail.Add(StringTable.ReadString(5766), SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(42490), pastrCommunityString, pintSNMPRetries, _
                    EmbeddedResource.ReadInt32(13464) <> 0, EmbeddedResource.ReadInt32(13468) <> 0, EmbeddedResource.ReadInt32(13472) <> 0, EmbeddedResource.ReadInt32(13476) <> 0))
                ' These two keys are added as Nothing so that later indexer reads find them.
                ' String.IsNullOrEmpty treats Nothing as empty, and the final loop leaves these
                ' entries out of the report.
                dicVPNParameterDetail.Add(StringTable.ReadString(5875), Nothing)
                dicVPNParameterDetail.Add(StringTable.ReadString(5906), Nothing)
                dicVPNParameterDetail.Add(StringTable.ReadString(26071), SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(42563), pastrCommunityString, pintSNMPRetries, _
                    EmbeddedResource.ReadInt32(13480) <> 0, EmbeddedResource.ReadInt32(13484) <> 0, EmbeddedResource.ReadInt32(13488) <> 0, EmbeddedResource.ReadInt32(13492) <> 0))
                dicVPNParameterDetail.Add(StringTable.ReadString(5807), SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(42638), pastrCommunityString, pintSNMPRetries, _
                    EmbeddedResource.ReadInt32(13496) <> 0, EmbeddedResource.ReadInt32(13500) <> 0, EmbeddedResource.ReadInt32(13504) <> 0, EmbeddedResource.ReadInt32(13508) <> 0))

                ' With updates off, the key is still added, as Nothing, so that it exists in the
                ' dictionary. With updates on, it holds the query result that the update-only
                ' subtraction further down reads.
                If pbolIsUpdateON Then
                    dicVPNParameterDetail.Add(StringTable.ReadString(5840), SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(42709), pastrCommunityString, pintSNMPRetries, _
                        EmbeddedResource.ReadInt32(13512) <> 0, EmbeddedResource.ReadInt32(13516) <> 0, EmbeddedResource.ReadInt32(13520) <> 0, EmbeddedResource.ReadInt32(13524) <> 0))
                Else
                    dicVPNParameterDetail.Add(StringTable.ReadString(5840), Nothing)
                End If

                dicVPNParameterDetail.Add(StringTable.ReadString(5939), SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(42780), pastrCommunityString, pintSNMPRetries, _
                    EmbeddedResource.ReadInt32(13528) <> 0, EmbeddedResource.ReadInt32(13532) <> 0, EmbeddedResource.ReadInt32(13536) <> 0, EmbeddedResource.ReadInt32(13540) <> 0))
                ' Added as an empty string. The sum step near the end runs only while this entry
                ' equals "".
                dicVPNParameterDetail.Add(StringTable.ReadString(5966), "")
                ' The four values queried here feed the sum near the end. The first pair is added
                ' together, and the second pair is used when that sum comes out blank or equal to
                ' the StringTable 11121 text.
                dicVPNParameterDetail.Add(StringTable.ReadString(42855), SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(42892), pastrCommunityString, pintSNMPRetries, _
                    EmbeddedResource.ReadInt32(13544) <> 0, EmbeddedResource.ReadInt32(13548) <> 0, EmbeddedResource.ReadInt32(13552) <> 0, EmbeddedResource.ReadInt32(13556) <> 0))
                dicVPNParameterDetail.Add(StringTable.ReadString(42967), SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(42996), pastrCommunityString, pintSNMPRetries, _
                    EmbeddedResource.ReadInt32(13560) <> 0, EmbeddedResource.ReadInt32(13564) <> 0, EmbeddedResource.ReadInt32(13568) <> 0, EmbeddedResource.ReadInt32(13572) <> 0))
                dicVPNParameterDetail.Add(StringTable.ReadString(43071), SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(43108), pastrCommunityString, pintSNMPRetries, _
                    EmbeddedResource.ReadInt32(13576) <> 0, EmbeddedResource.ReadInt32(13580) <> 0, EmbeddedResource.ReadInt32(13584) <> 0, EmbeddedResource.ReadInt32(13588) <> 0))
                dicVPNParameterDetail.Add(StringTable.ReadString(43183), SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(43220), pastrCommunityString, pintSNMPRetries, _
                    EmbeddedResource.ReadInt32(13592) <> 0, EmbeddedResource.ReadInt32(13596) <> 0, EmbeddedResource.ReadInt32(13600) <> 0, EmbeddedResource.ReadInt32(13604) <> 0))

                ' When MatchesKnownPrefix accepts the version, a PrinterStatusReader2 built from
                ' the address and _mibTimeout contributes its status summary. Unlike the Add calls
                ' above, existing keys are overwritten here, so its values replace bulk-table
                ' values that have the same 10550-prefixed key.
                If MatchesKnownPrefix(pastrIXMEBEX4Version) Then
                    Dim objStatusReader As PrinterStatusReader2 = New PrinterStatusReader2(pastrDeviceIPAddress, _mibTimeout)
                    For Each actClassMapEntry As KeyValuePair(Of String, String) In objStatusReader.GetStatusSummary()
                        If dicVPNParameterDetail.ContainsKey(StringTable.ReadString(10550) & actClassMapEntry.Key) Then
                            dicVPNParameterDetail(StringTable.ReadString(10550) & actClassMapEntry.Key) = actClassMapEntry.Value
                        Else
                            dicVPNParameterDetail.Add(StringTable.ReadString(10550) & actClassMapEntry.Key, actClassMapEntry.Value)
                        End If
                    Next
                End If

            Else

                ' Path for devices IsSupportedDevice accepts. The version text is upper-cased
                ' before the two Contains checks, and a match on either one needs only one MIB
                ' value.
                If pastrIXMEBEX4Version.ToUpper().Contains(StringTable.ReadString(43295)) OrElse pastrIXMEBEX4Version.ToUpper().Contains(StringTable.ReadString(43318)) Then
                    dicVPNParameterDetail.Add(StringTable.ReadString(43341), SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(43370), pastrCommunityString, pintSNMPRetries, _
                        EmbeddedResource.ReadInt32(13608) <> 0, EmbeddedResource.ReadInt32(13612) <> 0, EmbeddedResource.ReadInt32(13616) <> 0, EmbeddedResource.ReadInt32(13620) <> 0))
                Else
                    ' Otherwise one bulk table is read, and its rows are stored under a header
                    ' text that ContainsPattern selects from the version.
                    Dim dicBulkValues As Dictionary(Of String, String) = GetBulkTable(StringTable.ReadString(43453), pastrDeviceIPAddress, pastrCommunityString, pintSNMPRetries, CType(EmbeddedResource.ReadInt32(13624), SwitchState))
                    Dim strKeyHeader As String
                    If ContainsPattern(pastrIXMEBEX4Version) Then
                        strKeyHeader = StringTable.ReadString(43528)
                    Else
                        strKeyHeader = StringTable.ReadString(43547)
                    End If

                    ' If the table returned at least the embedded minimum of rows, every row is
                    ' copied, including any row with an empty key. Otherwise the values are
                    ' queried one index at a time.
                    If dicBulkValues.Count >= EmbeddedResource.ReadInt32(13628) Then
                        For Each objVPNParameterDetail As KeyValuePair(Of String, String) In dicBulkValues
                            dicVPNParameterDetail.Add(strKeyHeader & objVPNParameterDetail.Key, objVPNParameterDetail.Value)
                        Next
                    Else
                        ' VB evaluates the start, end and step once, when the loop begins. Each
                        ' pass builds an OID around intCount, and the first blank reply ends the
                        ' loop, so no index after a gap is queried.
                        For intCount As Integer = EmbeddedResource.ReadInt32(13632) To EmbeddedResource.ReadInt32(13660) Step EmbeddedResource.ReadInt32(13656)
                            Dim strTrapValue As String = SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(43566) & CStr(intCount) & StringTable.ReadString(43643), pastrCommunityString, pintSNMPRetries, _
                                EmbeddedResource.ReadInt32(13636) <> 0, EmbeddedResource.ReadInt32(13640) <> 0, EmbeddedResource.ReadInt32(13644) <> 0, EmbeddedResource.ReadInt32(13648) <> 0)
                            If strTrapValue.Trim() = "" Then
                                Exit For
                            End If
                            ' The key joins the header, the StringTable 43648 text and the
                            ' upper-cased GetSimpleErrorMessage result. Two indexes that give the
                            ' same message would collide in Add and empty the whole report.
                            dicVPNParameterDetail.Add(strKeyHeader & StringTable.ReadString(43648) & GetSimpleErrorMessage(intCount).ToUpper(), strTrapValue)
                        Next
                    End If
                End If

                ' These four single values are read on this path whichever branch above ran.
                dicVPNParameterDetail.Add(StringTable.ReadString(43659), SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(43704), pastrCommunityString, pintSNMPRetries, _
                    EmbeddedResource.ReadInt32(13664) <> 0, EmbeddedResource.ReadInt32(13668) <> 0, EmbeddedResource.ReadInt32(13672) <> 0, EmbeddedResource.ReadInt32(13676) <> 0))
                dicVPNParameterDetail.Add(StringTable.ReadString(43781), SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(43826), pastrCommunityString, pintSNMPRetries, _
                    EmbeddedResource.ReadInt32(13680) <> 0, EmbeddedResource.ReadInt32(13684) <> 0, EmbeddedResource.ReadInt32(13688) <> 0, EmbeddedResource.ReadInt32(13692) <> 0))
                dicVPNParameterDetail.Add(StringTable.ReadString(43903), SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(43948), pastrCommunityString, pintSNMPRetries, _
                    EmbeddedResource.ReadInt32(13696) <> 0, EmbeddedResource.ReadInt32(13700) <> 0, EmbeddedResource.ReadInt32(13704) <> 0, EmbeddedResource.ReadInt32(13708) <> 0))
                dicVPNParameterDetail.Add(StringTable.ReadString(44025), SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(44070), pastrCommunityString, pintSNMPRetries, _
                    EmbeddedResource.ReadInt32(13712) <> 0, EmbeddedResource.ReadInt32(13716) <> 0, EmbeddedResource.ReadInt32(13720) <> 0, EmbeddedResource.ReadInt32(13724) <> 0))
            End If

            ' Fallback for the entry under StringTable 5696. If the first query left it empty or
            ' equal to the StringTable 11121 text, a second OID is tried, and a third only if the
            ' entry is still in that state. The VB = operator treats a Nothing string as equal to
            ' "", so a Nothing value also triggers the retry.
            If Not IsSupportedDevice(StringTable.ReadString(10763), pastrIXMEBEX4Version) Then
                If dicVPNParameterDetail(StringTable.ReadString(5696)) = "" OrElse dicVPNParameterDetail(StringTable.ReadString(5696)) = StringTable.ReadString(11121) Then
                    dicVPNParameterDetail(StringTable.ReadString(5696)) = SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(44147), pastrCommunityString, pintSNMPRetries, _
                        EmbeddedResource.ReadInt32(13736) <> 0, EmbeddedResource.ReadInt32(13740) <> 0, EmbeddedResource.ReadInt32(13744) <> 0, EmbeddedResource.ReadInt32(13748) <> 0)
                End If
                If dicVPNParameterDetail(StringTable.ReadString(5696)) = "" OrElse dicVPNParameterDetail(StringTable.ReadString(5696)) = StringTable.ReadString(11121) Then
                    dicVPNParameterDetail(StringTable.ReadString(5696)) = SnmpClient.GetMIBValue(pastrDeviceIPAddress, StringTable.ReadString(44222), pastrCommunityString, pintSNMPRetries, _
                        EmbeddedResource.ReadInt32(13760) <> 0, EmbeddedResource.ReadInt32(13764) <> 0, EmbeddedResource.ReadInt32(13768) <> 0, EmbeddedResource.ReadInt32(13772) <> 0)
                End If
            End If

            If Not IsSupportedDevice(StringTable.ReadString(10763), pastrIXMEBEX4Version) Then

                ' The two request texts share the StringTable 10967 text and the address and
                ' differ only in their suffix. Each slot below is parsed only while it is still
                ' blank, so the order of these texts decides which one is tried first.
                Dim strArray(0 To 1) As String
                strArray(0) = StringTable.ReadString(10967) & pastrDeviceIPAddress & StringTable.ReadString(15049)
                strArray(1) = StringTable.ReadString(10967) & pastrDeviceIPAddress & StringTable.ReadString(44295)

                For Each strOIDString As String In strArray
                    ' Each response text from _formatter.GetResponseText goes to ExtractDuration.
                    ' Each call targets a single slot and passes Nothing for the other four.
                    strCircuitAlias = _formatter.GetResponseText(strOIDString)

                    ' This slot is checked only for "", while the next check also accepts the
                    ' StringTable 11121 text. Blank response text is skipped, so ExtractDuration
                    ' never receives it.
                    If dicVPNParameterDetail(StringTable.ReadString(5696)) = "" Then
                        If strCircuitAlias.Trim() <> "" Then
                            _formatter.ExtractDuration(strCircuitAlias, dicVPNParameterDetail(StringTable.ReadString(5696)), Nothing, Nothing, Nothing)
                        End If
                    End If

                    ' Or evaluates both comparisons, but both are plain string tests, so the
                    ' outcome is the same as with OrElse.
                    If dicVPNParameterDetail(StringTable.ReadString(5727)) = "" Or dicVPNParameterDetail(StringTable.ReadString(5727)) = StringTable.ReadString(11121) Then
                        If strCircuitAlias.Trim() <> "" Then
                            _formatter.ExtractDuration(strCircuitAlias, Nothing, dicVPNParameterDetail(StringTable.ReadString(5727)), Nothing, Nothing)
                        End If
                    End If

                    ' The third slot is parsed only with updates on. This matches the update-only
                    ' subtraction further down that reads this entry.
                    If pbolIsUpdateON Then
                        If dicVPNParameterDetail(StringTable.ReadString(5766)) = "" OrElse dicVPNParameterDetail(StringTable.ReadString(5766)) Is Nothing Then
                            If strCircuitAlias.Trim() <> "" Then
                                _formatter.ExtractDuration(strCircuitAlias, Nothing, Nothing, dicVPNParameterDetail(StringTable.ReadString(5766)), Nothing)
                            End If
                        End If
                    End If
                Next

            End If

            If Not IsSupportedDevice(StringTable.ReadString(10763), pastrIXMEBEX4Version) Then
                ' These five keys are added empty so that the indexer reads below find them. Two
                ' of them serve as fallbacks for the base value and the reference value.
                dicVPNParameterDetail.Add(StringTable.ReadString(44350), "")
                dicVPNParameterDetail.Add(StringTable.ReadString(44399), "")
                dicVPNParameterDetail.Add(StringTable.ReadString(44440), "")
                dicVPNParameterDetail.Add(StringTable.ReadString(44483), "")
                dicVPNParameterDetail.Add(StringTable.ReadString(44526), "")

                ' With updates off, the 5727 entry is rewritten as the text of the integer form of
                ' the 5696 entry, so the arithmetic below reads plain integer text. If the 5807
                ' entry is empty, the 26071 entry is copied to a prefixed key.
                If Not pbolIsUpdateON Then
                    dicVPNParameterDetail(StringTable.ReadString(5727)) = CStr(TextHelper.StringToInteger(dicVPNParameterDetail(StringTable.ReadString(5696))))
                    If String.IsNullOrEmpty(dicVPNParameterDetail(StringTable.ReadString(5807))) Then
                        dicVPNParameterDetail(strKeyPrefix & StringTable.ReadString(27833)) = dicVPNParameterDetail(StringTable.ReadString(26071))
                    End If
                ElseIf dicVPNParameterDetail(StringTable.ReadString(5727)) = "" OrElse dicVPNParameterDetail(StringTable.ReadString(5727)) = StringTable.ReadString(11121) Then
                    If TextHelper.StringToInteger(dicVPNParameterDetail(StringTable.ReadString(5696))) > EmbeddedResource.ReadInt32(13840) Then
                        If Not String.IsNullOrEmpty(dicVPNParameterDetail(StringTable.ReadString(5766))) Then
                            dicVPNParameterDetail(strKeyPrefix & StringTable.ReadString(107)) = CStr(TextHelper.StringToInteger(dicVPNParameterDetail(StringTable.ReadString(5696))) - TextHelper.StringToInteger(dicVPNParameterDetail(StringTable.ReadString(5766))))
                        End If
                    End If
                End If

                ' intBaseValue prefers the 5727 entry when it holds a usable value. Otherwise it
                ' falls back to the empty 44350 placeholder added above.
                Dim intBaseValue As Integer = EmbeddedResource.ReadInt32(13844)
                If dicVPNParameterDetail(StringTable.ReadString(5727)) <> "" AndAlso dicVPNParameterDetail(StringTable.ReadString(5727)) <> StringTable.ReadString(11121) Then
                    intBaseValue = TextHelper.StringToInteger(dicVPNParameterDetail(StringTable.ReadString(5727)))
                Else
                    intBaseValue = TextHelper.StringToInteger(dicVPNParameterDetail(StringTable.ReadString(44350)))
                End If

                ' The reference stays Nothing when both candidate entries are empty, and a Nothing
                ' reference blocks the subtraction below.
                Dim strReferenceValue As String = Nothing
                If Not String.IsNullOrEmpty(dicVPNParameterDetail(StringTable.ReadString(5807))) Then
                    strReferenceValue = dicVPNParameterDetail(StringTable.ReadString(5807))
                ElseIf Not String.IsNullOrEmpty(dicVPNParameterDetail(StringTable.ReadString(44483))) Then
                    strReferenceValue = dicVPNParameterDetail(StringTable.ReadString(44483))
                End If

                ' Runs only while the 5875 entry is empty, which its Nothing placeholder
                ' satisfies. For example, base 1000, reference "300" and a 5939 entry of "50"
                ' store "650".
                If String.IsNullOrEmpty(dicVPNParameterDetail(StringTable.ReadString(5875))) AndAlso intBaseValue > EmbeddedResource.ReadInt32(13856) AndAlso strReferenceValue IsNot Nothing Then
                    dicVPNParameterDetail(strKeyPrefix & StringTable.ReadString(27814)) = CStr(intBaseValue - TextHelper.StringToInteger(strReferenceValue) - TextHelper.StringToInteger(dicVPNParameterDetail(StringTable.ReadString(5939))))
                End If

                ' The 5840 entry is subtracted from the 5766 entry only with updates on and both
                ' entries present. For example, "900" and "250" store "650".
                If pbolIsUpdateON Then
                    If dicVPNParameterDetail(StringTable.ReadString(5906)) IsNot Nothing OrElse dicVPNParameterDetail(StringTable.ReadString(5906)) = "" Then
                        If Not String.IsNullOrEmpty(dicVPNParameterDetail(StringTable.ReadString(5766))) Then
                            If Not String.IsNullOrEmpty(dicVPNParameterDetail(StringTable.ReadString(5840))) Then
                                dicVPNParameterDetail(strKeyPrefix & StringTable.ReadString(27271)) = CStr(TextHelper.StringToInteger(dicVPNParameterDetail(StringTable.ReadString(5766))) - TextHelper.StringToInteger(dicVPNParameterDetail(StringTable.ReadString(5840))))
                            End If
                        End If
                    End If
                End If

                ' Stored only when all three entries are non-empty. For example, "1000", "400" and
                ' "100" give "500".
                If Not String.IsNullOrEmpty(dicVPNParameterDetail(StringTable.ReadString(5696))) Then
                    If Not String.IsNullOrEmpty(dicVPNParameterDetail(StringTable.ReadString(26071))) Then
                        If Not String.IsNullOrEmpty(dicVPNParameterDetail(StringTable.ReadString(5939))) Then
                            dicVPNParameterDetail(strKeyPrefix & StringTable.ReadString(44557)) = CStr(TextHelper.StringToInteger(dicVPNParameterDetail(StringTable.ReadString(5696))) - TextHelper.StringToInteger(dicVPNParameterDetail(StringTable.ReadString(26071))) - TextHelper.StringToInteger(dicVPNParameterDetail(StringTable.ReadString(5939))))
                        End If
                    End If
                End If

                ' Adds the first pair of values queried earlier. The second pair replaces that sum
                ' only when the stored text is "" or equals the StringTable 11121 text.
                If dicVPNParameterDetail(StringTable.ReadString(5966)) = "" Then
                    dicVPNParameterDetail(strKeyPrefix & StringTable.ReadString(27956)) = CStr(TextHelper.StringToInteger(dicVPNParameterDetail(StringTable.ReadString(42855))) + TextHelper.StringToInteger(dicVPNParameterDetail(StringTable.ReadString(42967))))
                    If dicVPNParameterDetail(strKeyPrefix & StringTable.ReadString(27956)) = "" OrElse dicVPNParameterDetail(strKeyPrefix & StringTable.ReadString(27956)) = StringTable.ReadString(11121) Then
                        dicVPNParameterDetail(strKeyPrefix & StringTable.ReadString(27956)) = CStr(TextHelper.StringToInteger(dicVPNParameterDetail(StringTable.ReadString(43071))) + TextHelper.StringToInteger(dicVPNParameterDetail(StringTable.ReadString(43183))))
                    End If
                End If
            End If

            ' Flattens the dictionary. Entries whose value is Nothing, "" or the StringTable 11121
            ' text are skipped. Each remaining entry is written as its key, the 4609 text and its
            ' value, followed by the 4647 text.
            For Each objVPNParameterDetail As KeyValuePair(Of String, String) In dicVPNParameterDetail
                If objVPNParameterDetail.Value IsNot Nothing Then
                    If objVPNParameterDetail.Value <> "" Then
                        If objVPNParameterDetail.Value <> StringTable.ReadString(11121) Then
                            str = str & objVPNParameterDetail.Key & StringTable.ReadString(4609) & objVPNParameterDetail.Value & StringTable.ReadString(4647)
                        End If
                    End If
                End If
            Next

        Catch objException As Exception
            ' Any exception from any step, such as a duplicate key in Add, a missing key on an
            ' indexer read or a failure inside a called method, yields "" rather than a partial
            ' report.
            str = ""
        End Try
        Return str
    End Function

End Class
