' Builds a text report for one SNMP host by using a normalized data key to pick which MIB reads or
' collector classes to run. Some branches write prefixed, terminated lines straight into the
' result string. Others fill a key/value dictionary that is rendered after the Select as key,
' separator, value and terminator lines. Several branches also record value states in the shared
' ValueStates collection under a prefixed key. An exception empties the string result, but a
' dictionary filled before the failure is still rendered.
Option Strict On
Imports IXMEBEX.Fallback.PELRARIO.Common

Partial Friend Class SnmpValueReader2 : Implements IDisposable


    ''' <summary>
    ''' Every SNMP read receives host, community and timeout. The exception is the status reader,
    ''' which takes the _mibTimeout field instead. sysDescription only steers branch choice and
    ''' vendor checks. The result is an empty string when the key is unknown, nothing non-blank was
    ''' found, or an exception occurred before any entries existed.
    ''' </summary>
    Public Function BuildSnmpReport(ByVal host As String, ByVal dataKey As String, ByVal community As String, ByVal sysDescription As String, ByVal timeout As Integer) As String
        Dim endIndex As Integer
        Dim result As String = ""
        Dim foundValue As String = ""
        Dim firstMatch As String = ""
        Dim emptyLabelMatch As String = ""
        Dim secondMatch As String = ""
        Dim thirdMatch As String = ""
        Dim fourthMatch As String = ""
        Dim fifthMatch As String = ""
        Dim labelList As String() = Nothing
        Dim valueList As String() = Nothing
        Dim index As Integer
        Dim mibValue As String = ""
        Dim useFallback As Boolean = EmbeddedResource.ReadInt32(7324) <> 0
        ' Stays Nothing in branches that build the result string directly. The rendering after the
        ' Try is skipped while it is Nothing.
        Dim entries As Dictionary(Of String, String) = Nothing

        Try
            result = ""

            If dataKey = StringTable.ReadString(13186) And sysDescription.ToUpper().IndexOf(StringTable.ReadString(4293)) > EmbeddedResource.ReadInt32(7336) Then
                useFallback = EmbeddedResource.ReadInt32(7340) <> 0
                dataKey = StringTable.ReadString(4293)
            End If

            ' The key is trimmed and upper-cased before comparison, so each Case label matches
            ' only that normalized form.
            Select Case dataKey.Trim().ToUpper()

                Case StringTable.ReadString(10763)

                    ' Primary read for this branch, with unwanted characters stripped before the
                    ' blank test below.
                    result = StripUnwantedChars(SnmpClient.GetMIBValue(host, StringTable.ReadString(21200), community, timeout, EmbeddedResource.ReadInt32(7476) <> 0, EmbeddedResource.ReadInt32(7480) <> 0, EmbeddedResource.ReadInt32(7484) <> 0, EmbeddedResource.ReadInt32(7488) <> 0), StringTable.ReadString(4690), EmbeddedResource.ReadInt32(7492) <> 0)

                    ' A non-blank value is wrapped in a prefix and the shared line terminator. The
                    ' ElseIf below runs only for an exactly empty string, so a whitespace-only
                    ' value gets neither path.
                    If result.Trim() <> "" Then

                        result = StringTable.ReadString(21269) & result & StringTable.ReadString(4647)

                    ElseIf result = "" Then

                        ' Secondary source, read only when the primary one returned nothing.
                        Dim rawValue As String = SnmpClient.GetMIBValue(host, StringTable.ReadString(12615), community, timeout, EmbeddedResource.ReadInt32(7504) <> 0, EmbeddedResource.ReadInt32(7508) <> 0, EmbeddedResource.ReadInt32(7512) <> 0, EmbeddedResource.ReadInt32(7516) <> 0)

                        ' The marker is searched in an upper-cased copy, but the position is used
                        ' on the original text. CShort throws on positions above 32767, and the
                        ' Catch handles that.
                        Dim startIndex As Short = CShort(Support.TextHelper.FindTextPosition(rawValue.ToUpper(), StringTable.ReadString(21284)))

                        If startIndex > EmbeddedResource.ReadInt32(7520) Then

                            ' Looks for the next terminator at or after the marker, so the
                            ' extracted value ends before it.
                            endIndex = rawValue.IndexOf(StringTable.ReadString(4647), startIndex)

                            If endIndex > EmbeddedResource.ReadInt32(7524) Then

                                ' Skips a resource-defined number of characters after the marker
                                ' and trims the length to match. For example, with startIndex 10
                                ' and endIndex 30 the substring starts at 10 plus the first
                                ' offset, and its length is 20 minus the second offset.
                                result = StringTable.ReadString(21269) & rawValue.Substring(startIndex + EmbeddedResource.ReadInt32(7528), endIndex - startIndex - EmbeddedResource.ReadInt32(7532)) & StringTable.ReadString(4647)

                            End If

                        End If

                    End If

                    ' Read now, but stripped and appended later so that its position in the report
                    ' follows the status line.
                    foundValue = FindMibValue(host, community, timeout)

                    ' labelList and valueList are treated as parallel arrays: valueList(i) belongs
                    ' to labelList(i). A shorter valueList throws and lands in the Catch.
                    labelList = GetMibValueList(host, community, timeout)

                    valueList = GetBulkValues(host, community, timeout)

                    ' Classifies each label by substring. The ElseIf order decides which bucket
                    ' wins when a label matches several markers. A later row overwrites an earlier
                    ' one in the same bucket, so the last match is kept.
                    For index = EmbeddedResource.ReadInt32(7540) To labelList.GetUpperBound(EmbeddedResource.ReadInt32(7536))

                        If labelList(index).ToUpper().IndexOf(StringTable.ReadString(21297)) > EmbeddedResource.ReadInt32(7544) Then

                            firstMatch = valueList(index).Trim()

                        ElseIf labelList(index).Trim() = "" Then

                            emptyLabelMatch = valueList(index).Trim()

                        ElseIf labelList(index).ToUpper().IndexOf(StringTable.ReadString(21310)) > EmbeddedResource.ReadInt32(7552) Then

                            secondMatch = valueList(index).Trim()

                        ElseIf labelList(index).ToUpper().IndexOf(StringTable.ReadString(21317)) > EmbeddedResource.ReadInt32(7556) Then

                            thirdMatch = valueList(index).Trim()

                        ElseIf labelList(index).ToUpper().IndexOf(StringTable.ReadString(21324)) > EmbeddedResource.ReadInt32(7560) Then

                            fourthMatch = valueList(index).Trim()

                        ElseIf labelList(index).ToUpper().IndexOf(StringTable.ReadString(21335)) > EmbeddedResource.ReadInt32(7564) Then

                            fifthMatch = valueList(index).Trim()

                        End If

                    Next

                    ' Only host descriptions with a recognized prefix get the extra status line,
                    ' and it is placed right after the primary value.
                    If MatchesKnownPrefix(sysDescription) Then

                        ' Uses the class field _mibTimeout, not the timeout argument.
                        Dim statusReader As New PrinterStatusReader2(host, _mibTimeout)

                        Dim stackValue As String = StripUnwantedChars(statusReader.ReadNodeValue(), StringTable.ReadString(4690), EmbeddedResource.ReadInt32(7572) <> 0)

                        If stackValue.Trim() <> "" Then

                            result = result & StringTable.ReadString(21346) & stackValue & StringTable.ReadString(4647)

                        End If

                    End If

                    ' Each collected value below follows the same pattern: strip, skip if blank,
                    ' otherwise append its own prefix plus the terminator. This keeps a fixed
                    ' section order in the report.
                    foundValue = StripUnwantedChars(foundValue, StringTable.ReadString(4690), EmbeddedResource.ReadInt32(7580) <> 0)

                    If foundValue.Trim() <> "" Then

                        result = result & StringTable.ReadString(21357) & foundValue & StringTable.ReadString(4647)

                    End If

                    firstMatch = StripUnwantedChars(firstMatch, StringTable.ReadString(4690), EmbeddedResource.ReadInt32(7588) <> 0)

                    If firstMatch.Trim() <> "" Then

                        result = result & StringTable.ReadString(21378) & firstMatch & StringTable.ReadString(4647)

                    End If

                    emptyLabelMatch = StripUnwantedChars(emptyLabelMatch, StringTable.ReadString(4690), EmbeddedResource.ReadInt32(7596) <> 0)

                    If emptyLabelMatch.Trim() <> "" Then

                        result = result & StringTable.ReadString(21393) & emptyLabelMatch & StringTable.ReadString(4647)

                    End If

                    secondMatch = StripUnwantedChars(secondMatch, StringTable.ReadString(4690), EmbeddedResource.ReadInt32(7604) <> 0)

                    If secondMatch.Trim() <> "" Then

                        result = result & StringTable.ReadString(21420) & secondMatch & StringTable.ReadString(4647)

                    End If

                    thirdMatch = StripUnwantedChars(thirdMatch, StringTable.ReadString(4690), EmbeddedResource.ReadInt32(7612) <> 0)

                    If thirdMatch.Trim() <> "" Then

                        result = result & StringTable.ReadString(21429) & thirdMatch & StringTable.ReadString(4647)

                    End If

                    fourthMatch = StripUnwantedChars(fourthMatch, StringTable.ReadString(4690), EmbeddedResource.ReadInt32(7620) <> 0)

                    If fourthMatch.Trim() <> "" Then

                        result = result & StringTable.ReadString(21438) & fourthMatch & StringTable.ReadString(4647)

                    End If

                    fifthMatch = StripUnwantedChars(fifthMatch, StringTable.ReadString(4690), EmbeddedResource.ReadInt32(7628) <> 0)

                    ' Exit Select here only skips the final append. Because entries is still
                    ' Nothing, nothing else is added afterwards.
                    If fifthMatch.Trim() = "" Then Exit Select

                    result = result & StringTable.ReadString(21451) & fifthMatch & StringTable.ReadString(4647)

                Case StringTable.ReadString(4293)

                    ' This branch only fills entries. The text comes from the rendering after the
                    ' Select.
                    entries = New SnmpLookupReader(host, community, timeout, SnmpClient).Lookup

                    Dim fieldValue As String = ""

                    If useFallback Then

                        If entries.ContainsKey(StringTable.ReadString(21464)) = True Then Exit Select

                        ' The blank test right after this call decides whether fieldValue is
                        ' added.
                        _formatter.ReadFieldValue(host, fieldValue, EmbeddedResource.ReadInt32(7636))

                        If fieldValue.Trim() = "" Then Exit Select

                        entries.Add(StringTable.ReadString(21464), fieldValue)

                        Exit Select

                    Else

                        ' Adds the MIB value only when the lookup did not already supply this key,
                        ' so lookup data takes precedence.
                        If entries.ContainsKey(StringTable.ReadString(21464)) = False Then

                            fieldValue = SnmpClient.GetMIBValue(host, StringTable.ReadString(21473), community, timeout, EmbeddedResource.ReadInt32(7644) <> 0, EmbeddedResource.ReadInt32(7648) <> 0, EmbeddedResource.ReadInt32(7652) <> 0, EmbeddedResource.ReadInt32(7656) <> 0)

                            If fieldValue.Trim() <> "" Then

                                entries.Add(StringTable.ReadString(21464), fieldValue)

                            End If

                        End If

                    End If

                    ' The same precedence applies to this second key: an existing entry stops the
                    ' branch before any read.
                    If entries.ContainsKey(StringTable.ReadString(5206)) = True Then Exit Select

                    fieldValue = SnmpClient.GetMIBValue(host, StringTable.ReadString(21528), community, timeout, EmbeddedResource.ReadInt32(7664) <> 0, EmbeddedResource.ReadInt32(7668) <> 0, EmbeddedResource.ReadInt32(7672) <> 0, EmbeddedResource.ReadInt32(7676) <> 0)

                    If fieldValue.Trim() = "" Then Exit Select

                    entries.Add(StringTable.ReadString(5206), fieldValue)

                Case StringTable.ReadString(3664)

                    ' A single read, wrapped with a prefix and the terminator only when it is
                    ' non-blank.
                    result = SnmpClient.GetMIBValue(host, StringTable.ReadString(21575), community, timeout, EmbeddedResource.ReadInt32(7684) <> 0, EmbeddedResource.ReadInt32(7688) <> 0, EmbeddedResource.ReadInt32(7692) <> 0, EmbeddedResource.ReadInt32(7696) <> 0)

                    If result.Trim() = "" Then Exit Select

                    result = StringTable.ReadString(21628) & result & StringTable.ReadString(4647)

                Case StringTable.ReadString(4557)

                    ' Case-insensitive, so the MIB reads below cannot add a key that differs from
                    ' a loader key only in case. Two loader keys that differ only in case would
                    ' make Add throw.
                    Dim statusValues As Dictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

                    For Each loadedPair As KeyValuePair(Of String, String) In New SnmpDictionaryLoader(host, community, timeout, SnmpClient).Values

                        ' Empty loader values are dropped, which lets the MIB reads below fill
                        ' those keys instead.
                        If Not String.IsNullOrEmpty(loadedPair.Value) Then

                            statusValues.Add(loadedPair.Key, loadedPair.Value)

                        End If

                    Next

                    ' Each of the five reads below is added only when it is non-blank and the key
                    ' is still absent. Loader values therefore win over direct reads.
                    mibValue = SnmpClient.GetMIBValue(host, StringTable.ReadString(21645), community, timeout, EmbeddedResource.ReadInt32(7704) <> 0, EmbeddedResource.ReadInt32(7708) <> 0, EmbeddedResource.ReadInt32(7712) <> 0, EmbeddedResource.ReadInt32(7716) <> 0)

                    If mibValue.Trim() <> "" Then

                        If Not statusValues.ContainsKey(StringTable.ReadString(21297)) Then

                            statusValues.Add(StringTable.ReadString(21297), mibValue)

                        End If

                    End If

                    mibValue = SnmpClient.GetMIBValue(host, StringTable.ReadString(21708), community, timeout, EmbeddedResource.ReadInt32(7724) <> 0, EmbeddedResource.ReadInt32(7728) <> 0, EmbeddedResource.ReadInt32(7732) <> 0, EmbeddedResource.ReadInt32(7736) <> 0)

                    If mibValue.Trim() <> "" Then

                        If Not statusValues.ContainsKey(StringTable.ReadString(21771)) Then

                            statusValues.Add(StringTable.ReadString(21771), mibValue)

                        End If

                    End If

                    mibValue = SnmpClient.GetMIBValue(host, StringTable.ReadString(21784), community, timeout, EmbeddedResource.ReadInt32(7744) <> 0, EmbeddedResource.ReadInt32(7748) <> 0, EmbeddedResource.ReadInt32(7752) <> 0, EmbeddedResource.ReadInt32(7756) <> 0)

                    If mibValue.Trim() <> "" Then

                        If Not statusValues.ContainsKey(StringTable.ReadString(21845)) Then

                            statusValues.Add(StringTable.ReadString(21845), mibValue)

                        End If

                    End If

                    mibValue = SnmpClient.GetMIBValue(host, StringTable.ReadString(21856), community, timeout, EmbeddedResource.ReadInt32(7764) <> 0, EmbeddedResource.ReadInt32(7768) <> 0, EmbeddedResource.ReadInt32(7772) <> 0, EmbeddedResource.ReadInt32(7776) <> 0)

                    If mibValue.Trim() <> "" Then

                        If Not statusValues.ContainsKey(StringTable.ReadString(21915)) Then

                            statusValues.Add(StringTable.ReadString(21915), mibValue)

                        End If

                    End If

                    mibValue = SnmpClient.GetMIBValue(host, StringTable.ReadString(21930), community, timeout, EmbeddedResource.ReadInt32(7784) <> 0, EmbeddedResource.ReadInt32(7788) <> 0, EmbeddedResource.ReadInt32(7792) <> 0, EmbeddedResource.ReadInt32(7796) <> 0)

                    If mibValue.Trim() <> "" Then

                        If Not statusValues.ContainsKey(StringTable.ReadString(21991)) Then

                            statusValues.Add(StringTable.ReadString(21991), mibValue)

                        End If

                    End If

                    ' Renders into result directly and leaves entries as Nothing, so no second
                    ' rendering happens later.
                    For Each statusPair As KeyValuePair(Of String, String) In statusValues

                        If Not String.IsNullOrEmpty(statusPair.Value) Then

                            result = result & statusPair.Key & StringTable.ReadString(4609) & statusPair.Value & StringTable.ReadString(4647)

                        End If

                    Next

                Case StringTable.ReadString(4594)

                    ' The description check picks between five direct reads appended as text and
                    ' the collector path that fills entries.
                    If sysDescription.ToUpper().Contains(StringTable.ReadString(21998)) Then

                        ' Each read is trimmed before it is appended. Blank reads are skipped, so
                        ' the order of the sections that do appear stays fixed.
                        mibValue = SnmpClient.GetMIBValue(host, StringTable.ReadString(22021), community, timeout, EmbeddedResource.ReadInt32(7828) <> 0, EmbeddedResource.ReadInt32(7832) <> 0, EmbeddedResource.ReadInt32(7836) <> 0, EmbeddedResource.ReadInt32(7840) <> 0)

                        If mibValue.Trim() <> "" Then

                            result = result & StringTable.ReadString(21269) & mibValue.Trim() & StringTable.ReadString(4647)

                        End If

                        mibValue = SnmpClient.GetMIBValue(host, StringTable.ReadString(22102), community, timeout, EmbeddedResource.ReadInt32(7848) <> 0, EmbeddedResource.ReadInt32(7852) <> 0, EmbeddedResource.ReadInt32(7856) <> 0, EmbeddedResource.ReadInt32(7860) <> 0)

                        If mibValue.Trim() <> "" Then

                            result = result & StringTable.ReadString(22183) & mibValue.Trim() & StringTable.ReadString(4647)

                        End If

                        mibValue = SnmpClient.GetMIBValue(host, StringTable.ReadString(22202), community, timeout, EmbeddedResource.ReadInt32(7868) <> 0, EmbeddedResource.ReadInt32(7872) <> 0, EmbeddedResource.ReadInt32(7876) <> 0, EmbeddedResource.ReadInt32(7880) <> 0)

                        If mibValue.Trim() <> "" Then

                            result = result & StringTable.ReadString(22283) & mibValue.Trim() & StringTable.ReadString(4647)

                        End If

                        mibValue = SnmpClient.GetMIBValue(host, StringTable.ReadString(22300), community, timeout, EmbeddedResource.ReadInt32(7888) <> 0, EmbeddedResource.ReadInt32(7892) <> 0, EmbeddedResource.ReadInt32(7896) <> 0, EmbeddedResource.ReadInt32(7900) <> 0)

                        If mibValue.Trim() <> "" Then

                            result = result & StringTable.ReadString(22381) & mibValue.Trim() & StringTable.ReadString(4647)

                        End If

                        mibValue = SnmpClient.GetMIBValue(host, StringTable.ReadString(22396), community, timeout, EmbeddedResource.ReadInt32(7908) <> 0, EmbeddedResource.ReadInt32(7912) <> 0, EmbeddedResource.ReadInt32(7916) <> 0, EmbeddedResource.ReadInt32(7920) <> 0)

                        If mibValue.Trim() <> "" Then

                            result = result & StringTable.ReadString(22477) & mibValue.Trim() & StringTable.ReadString(4647)

                        End If

                    Else

                        ' A new dictionary is needed here because this path has not assigned
                        ' entries yet.
                        entries = New Dictionary(Of String, String)()

                        For Each collectedPair As KeyValuePair(Of String, PFDataValue) In ValueCollector.CollectValidValues(host, community, timeout, SnmpClient)

                            ' entries and ValueStates use the same prefixed key, so the text and
                            ' its state can be matched. A duplicate key in ValueStates makes Add
                            ' throw, and the Catch takes over.
                            entries.Add(StringTable.ReadString(6616) & collectedPair.Key, CStr(collectedPair.Value.value))

                            ValueStates.Add(StringTable.ReadString(6616) & collectedPair.Key, collectedPair.Value.valuestate)

                        Next

                    End If

                Case StringTable.ReadString(4572)

                    ' The four branches below take a collector's dictionary as is and leave
                    ' rendering to the code after the Select.
                    entries = New PrinterDataCollector(sysDescription, host, community, timeout, SnmpClient).Values

                Case StringTable.ReadString(13186)

                    entries = New DeviceInfoReader(host, community, timeout, SnmpClient).Values

                Case StringTable.ReadString(13231)

                    entries = New SnmpTableReader2(host, community, timeout, SnmpClient).Values

                Case StringTable.ReadString(4587)

                    entries = New SnmpCollector(host, community, timeout, SnmpClient).Values

                Case StringTable.ReadString(11124)

                    ' Merges three sources into one dictionary. Add throws on a repeated key, so
                    ' overlap between sources ends in the Catch, and entries added before that
                    ' point are still rendered.
                    entries = New TreeValueReader(host, community, timeout, SnmpClient).Values

                    For Each comparedPair As KeyValuePair(Of String, String) In New TreeValueComparer(host, community, timeout, SnmpClient).Values
                        entries.Add(comparedPair.Key, comparedPair.Value)
                    Next

                    For Each tablePair As KeyValuePair(Of String, String) In New SnmpTable(host, community, timeout, SnmpClient).Entries
                        entries.Add(tablePair.Key, tablePair.Value)
                    Next

                    Dim extraValue As String

                    extraValue = SnmpClient.GetMIBValue(host, StringTable.ReadString(22500), community, timeout, EmbeddedResource.ReadInt32(7928) <> 0, EmbeddedResource.ReadInt32(7932) <> 0, EmbeddedResource.ReadInt32(7936) <> 0, EmbeddedResource.ReadInt32(7940) <> 0)

                    If String.IsNullOrEmpty(extraValue) = True Then Exit Select

                    entries.Add(StringTable.ReadString(5206), extraValue)

                Case StringTable.ReadString(4353)

                    entries = New SnmpSessionBase.ValuePairReader(host, community, timeout, SnmpClient).Values

                Case StringTable.ReadString(11153)

                    ' entries is created lazily, so a source with no values leaves it Nothing and
                    ' the result stays empty.
                    For Each monitorPair As KeyValuePair(Of String, PFDataValue) In New SnmpValueReader(host, community, timeout, SnmpClient).Values

                        If entries Is Nothing Then entries = New Dictionary(Of String, String)()

                        entries.Add(monitorPair.Key, CStr(monitorPair.Value.value))

                        ValueStates.Add(StringTable.ReadString(6616) & monitorPair.Key, monitorPair.Value.valuestate)

                    Next

                Case StringTable.ReadString(13240)

                    For Each parsedPair As KeyValuePair(Of String, PFDataValue) In New SnmpValueReader3(host, community, timeout, SnmpClient).ParsedValues

                        If entries Is Nothing Then entries = New Dictionary(Of String, String)()

                        entries.Add(parsedPair.Key, CStr(parsedPair.Value.value))

                        ValueStates.Add(StringTable.ReadString(6616) & parsedPair.Key, parsedPair.Value.valuestate)

                    Next

                Case StringTable.ReadString(13251)

                    ' Same pattern again, with values from a different collector.
                    For Each redundancyPair As KeyValuePair(Of String, PFDataValue) In New SnmpValueCollector(host, community, timeout, SnmpClient).Values

                        If entries Is Nothing Then entries = New Dictionary(Of String, String)()

                        entries.Add(redundancyPair.Key, CStr(redundancyPair.Value.value))

                        ValueStates.Add(StringTable.ReadString(6616) & redundancyPair.Key, redundancyPair.Value.valuestate)

                    Next

                ' An unrecognized key produces an empty result, because neither result nor entries
                ' is set.
                Case Else

            End Select

        Catch

            ' Only the string part is reset. Whatever entries held before the exception is still
            ' appended below.
            result = ""

        End Try


        If entries IsNot Nothing Then


            ' Renders only when the count exceeds a resource-defined threshold.
            If entries.Count > EmbeddedResource.ReadInt32(7944) Then

                For Each entryPair As KeyValuePair(Of String, String) In entries

                    ' Appended after anything already in result. In the dictionary branches result
                    ' is still empty here, so the output is just these lines.
                    result = result & entryPair.Key & StringTable.ReadString(4609) & entryPair.Value & StringTable.ReadString(4647)

                Next


            End If

        End If

        Return result

    End Function

End Class
