' Builds a text report of SNMP counter values for one device, driven by its manufacturer and
' model. When a model is given but IsSupportedDevice rejects it, an SnmpDeviceScan fills a keyed
' map. Nullable counters are then parsed from that map, and missing subtotals and a total are
' filled in by summing the parts that are present, each derived figure stored under a key built
' from keyPrefix. For supported models whose uppercased name matches one of three strings, four
' MIB values are queried directly instead and appended with labels. Every non-empty map entry is
' then appended to the result, and any exception is logged with the address and turns the whole
' result into an empty string.
Partial Friend Class SnmpValueReader2 : Implements IDisposable


    ''' <summary>
    ''' An empty model skips all SNMP work, so the method returns an empty string. skipExtra only
    ''' suppresses the single-key fallbacks for countA2 and countA1; every other derivation runs
    ''' regardless.
    ''' </summary>
    Private Function BuildSnmpReport(ByVal address As String, ByVal community As String, ByVal port As Integer, ByVal manufacturer As String, ByVal model As String, ByVal skipExtra As Boolean) As String

        ' Accumulates the report; the supported-device branch writes labelled lines here first,
        ' and the final loop appends map entries after them.
        Dim ret As String = ""
        ' Holds raw scan results plus the derived counters added below; the final loop emits every
        ' entry, so anything added here ends up in the report.
        Dim KeyValueMibs As New Support.KeyedValues(Of String)

        Dim keyPrefix = If(_enableLogging, StringTable.ReadString(25396), StringTable.ReadString(10550))
        Try
            If Not Support.InputValidator.IsEmpty(model) Then
                ' Unsupported devices take the generic scan-and-derive path; supported ones take
                ' the direct four-query path in the Else branch.
                If Not IsSupportedDevice(manufacturer, model) Then


                    ' The scan's ResultCache feeds the map, and its IsEnabled flag decides whether
                    ' any counters are derived.
                    Dim scan As New SnmpDeviceScan(address, community, port, SnmpClient)

                    For Each k In scan.ResultCache
                        ' Each cached result is stored under its scan key with a fixed prefix; the
                        ' lookups below read entries by full string-table keys, so those keys must
                        ' match this concatenated form.
                        KeyValueMibs.Value(String.Concat(StringTable.ReadString(10550), k.Key)) = k.Value
                    Next

                    ' When the scan left the total key absent or empty, that one value is fetched
                    ' directly; each of the four Boolean options comes from an embedded integer,
                    ' where nonzero means True.
                    If String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(5696))) Then
                        KeyValueMibs.Value(StringTable.ReadString(5696)) = SnmpClient.GetMIBValue(address, StringTable.ReadString(10598), community, port, EmbeddedResource.ReadInt32(10860) <> 0, EmbeddedResource.ReadInt32(10864) <> 0, EmbeddedResource.ReadInt32(10868) <> 0, EmbeddedResource.ReadInt32(10872) <> 0)
                    End If

                    ' With the scan disabled nothing is derived, but the raw scan entries are
                    ' still reported by the final loop.
                    If scan.IsEnabled Then
                        ' Each counter below follows the same rule: it stays Nothing unless its
                        ' key exists with non-empty text, and CInt throws on non-numeric text,
                        ' which the outer Catch turns into an empty report.
                        Dim totalCount As Integer? = Nothing
                        If KeyValueMibs.ContainsKey(StringTable.ReadString(5696)) Then
                            If Not String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(5696))) Then
                                totalCount = CInt(KeyValueMibs.Value(StringTable.ReadString(5696)))
                            End If
                        End If

                        ' countA is later rebuilt from countA1, countA2 and countA3 when the
                        ' device does not report it.
                        Dim countA As Integer? = Nothing
                        If KeyValueMibs.ContainsKey(StringTable.ReadString(5727)) Then
                            If Not String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(5727))) Then
                                countA = CInt(KeyValueMibs.Value(StringTable.ReadString(5727)))
                            End If
                        End If

                        ' countB is later rebuilt from countB1 and countB2 when the device does
                        ' not report it.
                        Dim countB As Integer? = Nothing
                        If KeyValueMibs.ContainsKey(StringTable.ReadString(5766)) Then
                            If Not String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(5766))) Then
                                countB = CInt(KeyValueMibs.Value(StringTable.ReadString(5766)))
                            End If
                        End If


                        Dim countB1 As Integer? = Nothing
                        If KeyValueMibs.ContainsKey(StringTable.ReadString(5906)) Then
                            If Not String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(5906))) Then
                                countB1 = CInt(KeyValueMibs.Value(StringTable.ReadString(5906)))
                            End If
                        End If
                        Dim countA1 As Integer? = Nothing
                        If KeyValueMibs.ContainsKey(StringTable.ReadString(5875)) Then
                            If Not String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(5875))) Then
                                countA1 = CInt(KeyValueMibs.Value(StringTable.ReadString(5875)))
                            End If
                        End If

                        Dim countB2 As Integer? = Nothing
                        If KeyValueMibs.ContainsKey(StringTable.ReadString(5840)) Then
                            If Not String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(5840))) Then
                                countB2 = CInt(KeyValueMibs.Value(StringTable.ReadString(5840)))
                            End If
                        End If


                        Dim countA2 As Integer? = Nothing
                        If KeyValueMibs.ContainsKey(StringTable.ReadString(5807)) Then
                            If Not String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(5807))) Then
                                countA2 = CInt(KeyValueMibs.Value(StringTable.ReadString(5807)))
                            End If
                        End If
                        Dim countA3 As Integer? = Nothing
                        If KeyValueMibs.ContainsKey(StringTable.ReadString(5939)) Then
                            If Not String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(5939))) Then
                                countA3 = CInt(KeyValueMibs.Value(StringTable.ReadString(5939)))
                            End If
                        End If

                        ' extraCount is only tested for presence; when it is missing, Offh plus
                        ' Offseth is reported instead.
                        Dim extraCount As Integer? = Nothing
                        If KeyValueMibs.ContainsKey(StringTable.ReadString(5966)) Then
                            If Not String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(5966))) Then
                                extraCount = CInt(KeyValueMibs.Value(StringTable.ReadString(5966)))
                            End If
                        End If
                        ' Offh and Offseth are only used together; if either is missing, their sum
                        ' is not reported.
                        Dim Offh As Integer? = Nothing
                        If KeyValueMibs.ContainsKey(StringTable.ReadString(33602)) Then
                            If Not String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(33602))) Then
                                Offh = CInt(KeyValueMibs.Value(StringTable.ReadString(33602)))
                            End If
                        End If

                        Dim Offseth As Integer? = Nothing
                        If KeyValueMibs.ContainsKey(StringTable.ReadString(33633)) Then
                            If Not String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(33633))) Then
                                Offseth = CInt(KeyValueMibs.Value(StringTable.ReadString(33633)))
                            End If
                        End If
                        ' countB2 is assembled from up to three other keys only when the device
                        ' did not report it directly. The first key that is present seeds the sum
                        ' from its own embedded constant, and later keys just add to it. For
                        ' example, if only the second and third keys hold "3" and "5", the result
                        ' is the second key's seed plus 3, plus 5.
                        If Not countB2.HasValue Then
                            If ((KeyValueMibs.ContainsKey(StringTable.ReadString(27292)) And Not String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(27292))))) Then
                                If (Not countB2.HasValue) Then countB2 = EmbeddedResource.ReadInt32(10876)
                                Dim current = countB2
                                ' Integer.Parse throws on non-numeric text, which aborts the whole
                                ' report through the outer Catch.
                                Dim addend = Integer.Parse(KeyValueMibs.Value(StringTable.ReadString(27292)))
                                ' After the seeding line, current always has a value, so this
                                ' always yields the running sum.
                                countB2 = If(Not current.HasValue, CType(Nothing, Integer?), CType(current.GetValueOrDefault + addend, Integer?))

                            End If
                            If ((KeyValueMibs.ContainsKey(StringTable.ReadString(31880)) And Not String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(31880))))) Then
                                If (Not countB2.HasValue) Then countB2 = EmbeddedResource.ReadInt32(10880)
                                Dim current = countB2
                                Dim addend = Integer.Parse(KeyValueMibs.Value(StringTable.ReadString(31880)))
                                countB2 = If(Not current.HasValue, CType(Nothing, Integer?), CType(current.GetValueOrDefault + addend, Integer?))

                            End If
                            If ((KeyValueMibs.ContainsKey(StringTable.ReadString(27337)) And Not String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(27337))))) Then
                                If (Not countB2.HasValue) Then countB2 = EmbeddedResource.ReadInt32(10884)
                                Dim current = countB2
                                Dim addend = Integer.Parse(KeyValueMibs.Value(StringTable.ReadString(27337)))
                                countB2 = If(Not current.HasValue, CType(Nothing, Integer?), CType(current.GetValueOrDefault + addend, Integer?))
                            End If
                            ' Stays Nothing, and adds no entry, when none of the three keys is
                            ' present.
                            If (countB2.HasValue) Then
                                KeyValueMibs.Add(String.Concat(keyPrefix, StringTable.ReadString(27382)), CStr(countB2.Value))
                            End If
                        End If

                        ' Same seed-then-add scheme as countB2, using three different keys and
                        ' their own seed constants.
                        If Not countB1.HasValue Then
                            If (KeyValueMibs.ContainsKey(StringTable.ReadString(27185)) And Not String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(27185)))) Then
                                If (Not countB1.HasValue) Then countB1 = EmbeddedResource.ReadInt32(10888)
                                Dim current = countB1
                                Dim addend = Integer.Parse(KeyValueMibs.Value(StringTable.ReadString(27185)))
                                countB1 = If(Not current.HasValue, CType(Nothing, Integer?), CType(current.GetValueOrDefault + addend, Integer?))

                            End If
                            If (KeyValueMibs.ContainsKey(StringTable.ReadString(31964)) And Not String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(31964)))) Then
                                If (Not countB1.HasValue) Then countB1 = EmbeddedResource.ReadInt32(10892)
                                Dim current = countB1
                                Dim addend = Integer.Parse(KeyValueMibs.Value(StringTable.ReadString(31964)))
                                countB1 = If(Not current.HasValue, CType(Nothing, Integer?), CType(current.GetValueOrDefault + addend, Integer?))
                            End If
                            If (KeyValueMibs.ContainsKey(StringTable.ReadString(27228)) And Not String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(27228)))) Then
                                If (Not countB1.HasValue) Then countB1 = EmbeddedResource.ReadInt32(10896)
                                Dim current = countB1
                                Dim addend = Integer.Parse(KeyValueMibs.Value(StringTable.ReadString(27228)))
                                countB1 = If(Not current.HasValue, CType(Nothing, Integer?), CType(current.GetValueOrDefault + addend, Integer?))

                            End If
                            If (countB1.HasValue) Then
                                KeyValueMibs.Add(String.Concat(keyPrefix, StringTable.ReadString(27271)), CStr(countB1.Value))
                            End If
                        End If

                        ' Must run after the countB1 and countB2 blocks so their derived values
                        ' count. For example, with countB1 = 4 and countB2 = 6, countB becomes the
                        ' first seed plus 4 plus 6.
                        If Not countB.HasValue Then
                            If (countB1.HasValue) Then
                                If (Not countB.HasValue) Then countB = EmbeddedResource.ReadInt32(10900)
                                countB = If(countB.HasValue And countB1.HasValue, CType(countB.GetValueOrDefault + countB1.GetValueOrDefault, Integer?), CType(Nothing, Integer?))
                            End If
                            If (countB2.HasValue) Then
                                If Not countB.HasValue Then countB = EmbeddedResource.ReadInt32(10904)
                                countB = If(countB.HasValue And countB2.HasValue, CType(countB.GetValueOrDefault + countB2.GetValueOrDefault, Integer?), CType(Nothing, Integer?))
                            End If
                            If (countB.HasValue) Then
                                KeyValueMibs.Add(String.Concat(keyPrefix, StringTable.ReadString(134)), CStr(countB.Value))
                            End If
                        End If

                        ' Single-key fallback for countA2, with no summing; it is skipped entirely
                        ' when skipExtra is True.
                        If Not countA2.HasValue AndAlso Not skipExtra Then
                            ' The emptiness test is turned into 1 or 0 and compared with an
                            ' embedded integer, so that value decides whether an empty or a
                            ' non-empty entry passes.
                            If (KeyValueMibs.ContainsKey(StringTable.ReadString(26071)) And (If(String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(26071))), 1, 0) = EmbeddedResource.ReadInt32(10908))) Then
                                countA2 = CInt(KeyValueMibs.Value(StringTable.ReadString(26071)))
                            End If
                            If (countA2.HasValue) Then
                                KeyValueMibs.Add(String.Concat(keyPrefix, StringTable.ReadString(27833)), CStr(countA2.Value))
                            End If
                        End If

                        ' Mirrors the countA2 fallback for countA1, with its own key and
                        ' comparison constant.
                        If Not countA1.HasValue AndAlso Not skipExtra Then
                            If (KeyValueMibs.ContainsKey(StringTable.ReadString(25969)) And (If(String.IsNullOrEmpty(KeyValueMibs.Value(StringTable.ReadString(25969))), 1, 0) = EmbeddedResource.ReadInt32(10912))) Then
                                countA1 = CInt(KeyValueMibs.Value(StringTable.ReadString(25969)))
                            End If
                            If (countA1.HasValue) Then
                                KeyValueMibs.Add(String.Concat(keyPrefix, StringTable.ReadString(27814)), CStr(countA1.Value))
                            End If
                        End If

                        ' countA is summed from whichever of countA1, countA2 and countA3 exist;
                        ' countA3 has no fallback, so only a value read from the map counts.
                        If Not countA.HasValue Then
                            If (countA1.HasValue) Then
                                If Not countA.HasValue Then countA = EmbeddedResource.ReadInt32(10916)
                                countA = If(countA.HasValue And countA1.HasValue, CType(countA.GetValueOrDefault + countA1.GetValueOrDefault, Integer?), CType(Nothing, Integer?))
                            End If
                            If (countA2.HasValue) Then
                                If Not countA.HasValue Then countA = EmbeddedResource.ReadInt32(10920)
                                countA = If(countA.HasValue And countA2.HasValue, CType(countA.GetValueOrDefault + countA2.GetValueOrDefault, Integer?), CType(Nothing, Integer?))
                            End If
                            If (countA3.HasValue) Then
                                If Not countA.HasValue Then countA = EmbeddedResource.ReadInt32(10924)
                                countA = If(countA.HasValue And countA3.HasValue, CType(countA.GetValueOrDefault + countA3.GetValueOrDefault, Integer?), CType(Nothing, Integer?))
                            End If
                            If (countA.HasValue) Then
                                KeyValueMibs.Add(String.Concat(keyPrefix, StringTable.ReadString(107)), CStr(countA.Value))
                            End If
                        End If

                        ' Without a reported total, the total is built as seed plus countA plus
                        ' countB. With a reported total, the Else branch reconciles countA against
                        ' it instead.
                        If Not totalCount.HasValue Then
                            If (countA.HasValue) Then
                                If Not totalCount.HasValue Then totalCount = EmbeddedResource.ReadInt32(10928)
                                totalCount = If(totalCount.HasValue And countA.HasValue, CType(totalCount.GetValueOrDefault + countA.GetValueOrDefault, Integer?), CType(Nothing, Integer?))
                            End If
                            If (countB.HasValue) Then
                                If Not totalCount.HasValue Then totalCount = EmbeddedResource.ReadInt32(10932)
                                totalCount = If(totalCount.HasValue And countB.HasValue, CType(totalCount.GetValueOrDefault + countB.GetValueOrDefault, Integer?), CType(Nothing, Integer?))
                            End If
                            If (totalCount.HasValue) Then
                                KeyValueMibs.Add(String.Concat(keyPrefix, StringTable.ReadString(88)), CStr(totalCount.Value))
                            End If
                        Else
                            ' Defaults countB to an embedded constant so the subtotal below can be
                            ' computed even when countB is absent.
                            If Not countB.HasValue Then countB = EmbeddedResource.ReadInt32(10936)
                            If (countA.HasValue) Then
                                Dim total = totalCount
                                Dim subtotal = If(countA.HasValue And countB.HasValue, CType(countA.GetValueOrDefault + countB.GetValueOrDefault, Integer?), CType(Nothing, Integer?))
                                ' If subtotal is Nothing, the lifted comparison yields Nothing,
                                ' which If treats as False, so nothing changes.
                                If (total > subtotal) Then
                                    ' countA absorbs the surplus. For example, total 100, countA
                                    ' 60 and countB 30 give subtotal 90, which is below 100, so
                                    ' countA becomes 100 - 30 = 70.
                                    Dim difference = If(totalCount.HasValue And countB.HasValue, CType(totalCount.GetValueOrDefault - countB.GetValueOrDefault, Integer?), CType(Nothing, Integer?))
                                    countA = difference
                                    ' Updates the derived entry if one was added above; otherwise
                                    ' it overwrites the raw scan entry that countA was first read
                                    ' from.
                                    If KeyValueMibs.ContainsKey(String.Concat(keyPrefix, StringTable.ReadString(107))) Then
                                        KeyValueMibs.Value(String.Concat(keyPrefix, StringTable.ReadString(107))) = CStr(countA.Value)

                                    Else
                                        KeyValueMibs.Value(StringTable.ReadString(5727)) = CStr(countA.Value)
                                    End If

                                End If
                            End If
                        End If

                        ' Reported only when extraCount is missing and both Offh and Offseth
                        ' exist, so the Value access here never meets Nothing.
                        If Not extraCount.HasValue Then
                            If Offh.HasValue Then
                                If Offseth.HasValue Then
                                    KeyValueMibs.Add(String.Concat(keyPrefix, StringTable.ReadString(27956)), CStr(If(Offh.HasValue And Offseth.HasValue, CType(Offh.GetValueOrDefault + Offseth.GetValueOrDefault, Integer?), CType(Nothing, Integer?)).Value))
                                End If
                            End If
                        End If
                    End If

                Else

                    ' Each value stays "" when the model matches none of the three strings, so
                    ' nothing is appended for it.
                    Dim firstValue As String = ""
                    Dim secondValue As String = ""
                    Dim thirdValue As String = ""
                    Dim fourthValue As String = ""

                    ' The model is uppercased before the substring tests, so matching depends on
                    ' how the three strings are cased.
                    If model.ToUpper().Contains(StringTable.ReadString(33666)) OrElse model.ToUpper().Contains(StringTable.ReadString(33709)) OrElse model.ToUpper().Contains(StringTable.ReadString(33734)) Then
                        firstValue = SnmpClient.GetMIBValue(address, StringTable.ReadString(33759), community, port, EmbeddedResource.ReadInt32(10940) <> 0, EmbeddedResource.ReadInt32(10944) <> 0, EmbeddedResource.ReadInt32(10948) <> 0, EmbeddedResource.ReadInt32(10952) <> 0)
                        thirdValue = SnmpClient.GetMIBValue(address, StringTable.ReadString(33830), community, port, EmbeddedResource.ReadInt32(10956) <> 0, EmbeddedResource.ReadInt32(10960) <> 0, EmbeddedResource.ReadInt32(10964) <> 0, EmbeddedResource.ReadInt32(10968) <> 0)
                        fourthValue = SnmpClient.GetMIBValue(address, StringTable.ReadString(33901), community, port, EmbeddedResource.ReadInt32(10972) <> 0, EmbeddedResource.ReadInt32(10976) <> 0, EmbeddedResource.ReadInt32(10980) <> 0, EmbeddedResource.ReadInt32(10984) <> 0)
                        ' The values are fetched in a different order from the order they are
                        ' appended below; only the appending order shapes the report.
                        secondValue = SnmpClient.GetMIBValue(address, StringTable.ReadString(33972), community, port, EmbeddedResource.ReadInt32(10988) <> 0, EmbeddedResource.ReadInt32(10992) <> 0, EmbeddedResource.ReadInt32(10996) <> 0, EmbeddedResource.ReadInt32(11000) <> 0)
                    End If

                    ' A value is appended only when its length exceeds an embedded threshold;
                    ' SafeLength is used because GetMIBValue's result may not be a usable string.
                    If Support.TextHelper.SafeLength(firstValue) > EmbeddedResource.ReadInt32(11004) Then
                        ret &= StringTable.ReadString(34043) & firstValue & StringTable.ReadString(4647)
                    End If

                    ' Same rule as above for the second value, with its own label and threshold;
                    ' every line ends with the terminator string.
                    If Support.TextHelper.SafeLength(secondValue) > EmbeddedResource.ReadInt32(11008) Then
                        ret &= StringTable.ReadString(34070) & secondValue & StringTable.ReadString(4647)
                    End If

                    If Support.TextHelper.SafeLength(thirdValue) > EmbeddedResource.ReadInt32(11012) Then
                        ret &= StringTable.ReadString(34105) & thirdValue & StringTable.ReadString(4647)
                    End If

                    If Support.TextHelper.SafeLength(fourthValue) > EmbeddedResource.ReadInt32(11016) Then
                        ret &= StringTable.ReadString(34142) & fourthValue & StringTable.ReadString(4647)
                    End If
                End If
            End If


            ' The map stays empty on the supported-device path, so this loop only adds output for
            ' scanned devices.
            For Each KVP In KeyValueMibs
                ' Entries that are Nothing, empty or equal to one specific string-table value are
                ' left out of the report.
                If Not KVP.Value Is Nothing AndAlso (Not KVP.Value = "" AndAlso KVP.Value <> StringTable.ReadString(11121)) Then
                    ' Slots are filled by embedded indices and concatenated in index order, so
                    ' those indices decide where ret, key, separator, value and terminator fall.
                    Dim parts(EmbeddedResource.ReadInt32(11028) - 1) As String
                    parts(EmbeddedResource.ReadInt32(11032)) = ret
                    parts(EmbeddedResource.ReadInt32(11036)) = KVP.Key
                    parts(EmbeddedResource.ReadInt32(11040)) = StringTable.ReadString(4609)
                    parts(EmbeddedResource.ReadInt32(11044)) = KVP.Value
                    parts(EmbeddedResource.ReadInt32(11048)) = StringTable.ReadString(4647)
                    ' Rebuilding ret on each pass appends one entry at a time after everything
                    ' built so far.
                    ret = String.Concat(parts)

                End If
            Next


        Catch ex As Exception
            ' The error message uses the same slot-and-concatenate scheme, combining the exception
            ' text with the device address.
            Dim messageParts(EmbeddedResource.ReadInt32(11052) - 1) As String
            messageParts(EmbeddedResource.ReadInt32(11056)) = StringTable.ReadString(34177)
            messageParts(EmbeddedResource.ReadInt32(11060)) = ex.Message
            messageParts(EmbeddedResource.ReadInt32(11064)) = StringTable.ReadString(34198)
            messageParts(EmbeddedResource.ReadInt32(11068)) = address
            messageParts(EmbeddedResource.ReadInt32(11072)) = StringTable.ReadString(3678)
            _logger.Error(String.Concat(messageParts))
            ' The stack trace is logged only when debug output is enabled.
            If _logger.IsDebugEnabled Then _logger.Debug(ex.StackTrace)
            ' Any failure discards the partial report, so callers see either a complete report or
            ' an empty string.
            ret = ""
        End Try

        Return ret
    End Function


End Class
