' Builds a text summary of SNMP values for one host. It first copies the tree read by
' SnmpTreeReader into a local dictionary. Depending on the device model, it then adds individual
' MIB lookups, and in some cases a fallback lookup. Where two related entries both exist with the
' expected states, it adds their clamped sum as an extra entry. Each key's state is then recorded
' in the shared ValueStates member, and the usable entries are joined into one string. Any
' exception discards the partial text and yields an empty string.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports Support

Partial Friend Class SnmpValueReader2 : Implements IDisposable

    ''' <summary>
    ''' Returns the joined key/value text, or an empty string when a step throws. Keys are added
    ''' with Dictionary.Add, so each lookup below first checks ContainsKey. A repeated key would
    ''' throw and empty the whole result.
    ''' </summary>
    Private Function BuildSummary(ByVal host As String, ByVal community As String, ByVal timeout As Integer, ByVal deviceModel As String) As String
Dim result As String = ""
' The prefix is chosen by _enableLogging and is used only for the key names of the summed entries
' added later.
Dim prefix = If(Me._enableLogging, StringTable.ReadString(25396), StringTable.ReadString(10550))
Dim values As Dictionary(Of String, PFDataValue) = New Dictionary(Of String, PFDataValue)()
Try
' Every tree key gets the same leading text, which is also the prefix's non-logging branch. The
' model-specific keys below are looked up under their own names.
For Each entry As KeyValuePair(Of String, PFDataValue) In New SnmpTreeReader(host, community, timeout, Me.SnmpClient).TreeValues
values.Add(StringTable.ReadString(10550) & entry.Key, entry.Value)
Next
' The upper-cased model name is tested by comparing the marker's IndexOf position with a stored
' threshold. The second model branch instead uses a plain Contains test.
If deviceModel.ToUpper.IndexOf(StringTable.ReadString(14258)) > EmbeddedResource.ReadInt32(11300) Then
If Not values.ContainsKey(StringTable.ReadString(5875)) Then
' GetMIBValue returns Nothing when no value comes back, and then nothing is stored. Each call
' reads its own four stored flags, so calls that look alike can behave differently.
Dim firstValue As String = Me.SnmpClient.GetMIBValue(host, StringTable.ReadString(34553), community, timeout, EmbeddedResource.ReadInt32(11304) <> 0, EmbeddedResource.ReadInt32(11308) <> 0, EmbeddedResource.ReadInt32(11312) <> 0, EmbeddedResource.ReadInt32(11316) <> 0)
If firstValue IsNot Nothing Then
values.Add(StringTable.ReadString(5875), PFDataValue.Create(EmbeddedResource.ReadInt32(11320), firstValue))
End If
End If
If Not values.ContainsKey(StringTable.ReadString(5807)) Then
Dim secondValue As String = Me.SnmpClient.GetMIBValue(host, StringTable.ReadString(34634), community, timeout, EmbeddedResource.ReadInt32(11324) <> 0, EmbeddedResource.ReadInt32(11328) <> 0, EmbeddedResource.ReadInt32(11332) <> 0, EmbeddedResource.ReadInt32(11336) <> 0)
If secondValue IsNot Nothing Then
values.Add(StringTable.ReadString(5807), PFDataValue.Create(EmbeddedResource.ReadInt32(11340), secondValue))
End If
End If
If Not values.ContainsKey(StringTable.ReadString(5696)) Then
' The total is derived here only when both parts were found, by the tree or by the two lookups
' above. A part that is still missing leaves the total for the fallback lookup further down.
If values.ContainsKey(StringTable.ReadString(5875)) And values.ContainsKey(StringTable.ReadString(5807)) Then
' Both stored values are turned into numbers by TextHelper.ToNumber and added, and the sum is
' stored as text. For example, parts of 40 and 2 give the total "42".
Dim combinedValue As String = CStr(TextHelper.ToNumber(CStr(values.Item(StringTable.ReadString(5875)))) + TextHelper.ToNumber(CStr(values.Item(StringTable.ReadString(5807)))))
If combinedValue IsNot Nothing Then
values.Add(StringTable.ReadString(5696), PFDataValue.Create(EmbeddedResource.ReadInt32(11344), combinedValue))
End If
End If
End If
End If
' This second model branch reads the total directly from the device instead of adding up the
' parts.
If deviceModel.ToUpper.Contains(StringTable.ReadString(21998)) Then
If Not values.ContainsKey(StringTable.ReadString(5875)) Then
Dim firstValue As String = Me.SnmpClient.GetMIBValue(host, StringTable.ReadString(34715), community, timeout, EmbeddedResource.ReadInt32(11348) <> 0, EmbeddedResource.ReadInt32(11352) <> 0, EmbeddedResource.ReadInt32(11356) <> 0, EmbeddedResource.ReadInt32(11360) <> 0)
If firstValue IsNot Nothing Then
values.Add(StringTable.ReadString(5875), PFDataValue.Create(EmbeddedResource.ReadInt32(11364), firstValue))
End If
End If
If Not values.ContainsKey(StringTable.ReadString(5807)) Then
Dim secondValue As String = Me.SnmpClient.GetMIBValue(host, StringTable.ReadString(34634), community, timeout, EmbeddedResource.ReadInt32(11368) <> 0, EmbeddedResource.ReadInt32(11372) <> 0, EmbeddedResource.ReadInt32(11376) <> 0, EmbeddedResource.ReadInt32(11380) <> 0)
If secondValue IsNot Nothing Then
values.Add(StringTable.ReadString(5807), PFDataValue.Create(EmbeddedResource.ReadInt32(11384), secondValue))
End If
End If
If Not values.ContainsKey(StringTable.ReadString(5966)) Then
Dim thirdValue As String = Me.SnmpClient.GetMIBValue(host, StringTable.ReadString(34796), community, timeout, EmbeddedResource.ReadInt32(11388) <> 0, EmbeddedResource.ReadInt32(11392) <> 0, EmbeddedResource.ReadInt32(11396) <> 0, EmbeddedResource.ReadInt32(11400) <> 0)
If thirdValue IsNot Nothing Then
values.Add(StringTable.ReadString(5966), PFDataValue.Create(EmbeddedResource.ReadInt32(11404), thirdValue))
End If
End If
If Not values.ContainsKey(StringTable.ReadString(5696)) Then
Dim totalValue As String = Me.SnmpClient.GetMIBValue(host, StringTable.ReadString(34877), community, timeout, EmbeddedResource.ReadInt32(11408) <> 0, EmbeddedResource.ReadInt32(11412) <> 0, EmbeddedResource.ReadInt32(11416) <> 0, EmbeddedResource.ReadInt32(11420) <> 0)
If totalValue IsNot Nothing Then
values.Add(StringTable.ReadString(5696), PFDataValue.Create(EmbeddedResource.ReadInt32(11424), totalValue))
End If
End If
' Unlike the lookups around it, this one is not guarded by ContainsKey. If its key already came
' from the tree, Add throws and the method returns an empty string.
Dim extraValue As String = Me.SnmpClient.GetMIBValue(host, StringTable.ReadString(34958), community, timeout, EmbeddedResource.ReadInt32(11428) <> 0, EmbeddedResource.ReadInt32(11432) <> 0, EmbeddedResource.ReadInt32(11436) <> 0, EmbeddedResource.ReadInt32(11440) <> 0)
If extraValue IsNot Nothing Then
values.Add(StringTable.ReadString(10438), PFDataValue.Create(EmbeddedResource.ReadInt32(11444), extraValue))
End If
End If
' This runs for every model, so a host whose total is still missing gets one more chance through a
' separate MIB lookup.
If Not values.ContainsKey(StringTable.ReadString(5696)) Then
Dim fallbackValue As String = Me.SnmpClient.GetMIBValue(host, StringTable.ReadString(10598), community, timeout, EmbeddedResource.ReadInt32(11448) <> 0, EmbeddedResource.ReadInt32(11452) <> 0, EmbeddedResource.ReadInt32(11456) <> 0, EmbeddedResource.ReadInt32(11460) <> 0)
If fallbackValue IsNot Nothing Then
values.Add(StringTable.ReadString(5696), PFDataValue.Create(EmbeddedResource.ReadInt32(11464), fallbackValue))
End If
End If
' The five blocks that follow share one pattern. Only when both source keys exist and each has its
' expected state is a combined entry added under the prefix.
If values.ContainsKey(StringTable.ReadString(27134)) Then
If values.ContainsKey(StringTable.ReadString(35039)) Then
If values.Item(StringTable.ReadString(27134)).valuestate = EmbeddedResource.ReadInt32(11468) Then
If values.Item(StringTable.ReadString(35039)).valuestate = EmbeddedResource.ReadInt32(11472) Then
Dim firstCount As Integer = EmbeddedResource.ReadInt32(11476)
Dim secondCount As Integer = EmbeddedResource.ReadInt32(11480)
' If the parse fails, Integer.TryParse writes zero into the count, so the starting value set above
' is replaced either way. The Boolean results are not used afterwards.
Dim firstParsed As Boolean = Integer.TryParse(CStr(values.Item(StringTable.ReadString(27134)).value), firstCount)
Dim secondParsed As Boolean = Integer.TryParse(CStr(values.Item(StringTable.ReadString(35039)).value), secondCount)
' A count below the stored floor is replaced before adding, so the sum never includes a value
' under that floor.
If firstCount < EmbeddedResource.ReadInt32(11484) Then firstCount = EmbeddedResource.ReadInt32(11488)
If secondCount < EmbeddedResource.ReadInt32(11492) Then secondCount = EmbeddedResource.ReadInt32(11496)
' The sum is computed with Integer arithmetic. For example, counts 3 and 4, both at or above the
' floor, store 7. A sum too large for Integer raises OverflowException, which empties the result.
values.Add(prefix & StringTable.ReadString(134), PFDataValue.Create(EmbeddedResource.ReadInt32(11500), CInt(firstCount + secondCount)))
End If
End If
End If
End If
If values.ContainsKey(StringTable.ReadString(27228)) Then
If values.ContainsKey(StringTable.ReadString(31964)) Then
If values.Item(StringTable.ReadString(27228)).valuestate = EmbeddedResource.ReadInt32(11504) Then
If values.Item(StringTable.ReadString(31964)).valuestate = EmbeddedResource.ReadInt32(11508) Then
Dim firstCount As Integer = EmbeddedResource.ReadInt32(11512)
Dim secondCount As Integer = EmbeddedResource.ReadInt32(11516)
Dim firstParsed As Boolean = Integer.TryParse(CStr(values.Item(StringTable.ReadString(27228)).value), firstCount)
Dim secondParsed As Boolean = Integer.TryParse(CStr(values.Item(StringTable.ReadString(31964)).value), secondCount)
If firstCount < EmbeddedResource.ReadInt32(11520) Then firstCount = EmbeddedResource.ReadInt32(11524)
If secondCount < EmbeddedResource.ReadInt32(11528) Then secondCount = EmbeddedResource.ReadInt32(11532)
values.Add(prefix & StringTable.ReadString(27271), PFDataValue.Create(EmbeddedResource.ReadInt32(11536), CInt(firstCount + secondCount)))
End If
End If
End If
End If
If values.ContainsKey(StringTable.ReadString(27337)) Then
If values.ContainsKey(StringTable.ReadString(31880)) Then
If values.Item(StringTable.ReadString(27337)).valuestate = EmbeddedResource.ReadInt32(11540) Then
If values.Item(StringTable.ReadString(31880)).valuestate = EmbeddedResource.ReadInt32(11544) Then
Dim firstCount As Integer = EmbeddedResource.ReadInt32(11548)
Dim secondCount As Integer = EmbeddedResource.ReadInt32(11552)
Dim firstParsed As Boolean = Integer.TryParse(CStr(values.Item(StringTable.ReadString(27337)).value), firstCount)
Dim secondParsed As Boolean = Integer.TryParse(CStr(values.Item(StringTable.ReadString(31880)).value), secondCount)
If firstCount < EmbeddedResource.ReadInt32(11556) Then firstCount = EmbeddedResource.ReadInt32(11560)
If secondCount < EmbeddedResource.ReadInt32(11564) Then secondCount = EmbeddedResource.ReadInt32(11568)
values.Add(prefix & StringTable.ReadString(27382), PFDataValue.Create(EmbeddedResource.ReadInt32(11572), CInt(firstCount + secondCount)))
End If
End If
End If
End If
If values.ContainsKey(StringTable.ReadString(27473)) Then
If values.ContainsKey(StringTable.ReadString(35088)) Then
If values.Item(StringTable.ReadString(27473)).valuestate = EmbeddedResource.ReadInt32(11576) Then
If values.Item(StringTable.ReadString(35088)).valuestate = EmbeddedResource.ReadInt32(11580) Then
Dim firstCount As Integer = EmbeddedResource.ReadInt32(11584)
Dim secondCount As Integer = EmbeddedResource.ReadInt32(11588)
Dim firstParsed As Boolean = Integer.TryParse(CStr(values.Item(StringTable.ReadString(27473)).value), firstCount)
Dim secondParsed As Boolean = Integer.TryParse(CStr(values.Item(StringTable.ReadString(35088)).value), secondCount)
If firstCount < EmbeddedResource.ReadInt32(11592) Then firstCount = EmbeddedResource.ReadInt32(11596)
If secondCount < EmbeddedResource.ReadInt32(11600) Then secondCount = EmbeddedResource.ReadInt32(11604)
values.Add(prefix & StringTable.ReadString(27512), PFDataValue.Create(EmbeddedResource.ReadInt32(11608), CInt(firstCount + secondCount)))
End If
End If
End If
End If
If values.ContainsKey(StringTable.ReadString(35125)) Then
If values.ContainsKey(StringTable.ReadString(35168)) Then
If values.Item(StringTable.ReadString(35125)).valuestate = EmbeddedResource.ReadInt32(11612) Then
If values.Item(StringTable.ReadString(35168)).valuestate = EmbeddedResource.ReadInt32(11616) Then
Dim firstCount As Integer = EmbeddedResource.ReadInt32(11620)
Dim secondCount As Integer = EmbeddedResource.ReadInt32(11624)
Dim firstParsed As Boolean = Integer.TryParse(CStr(values.Item(StringTable.ReadString(35125)).value), firstCount)
Dim secondParsed As Boolean = Integer.TryParse(CStr(values.Item(StringTable.ReadString(35168)).value), secondCount)
If firstCount < EmbeddedResource.ReadInt32(11628) Then firstCount = EmbeddedResource.ReadInt32(11632)
If secondCount < EmbeddedResource.ReadInt32(11636) Then secondCount = EmbeddedResource.ReadInt32(11640)
values.Add(prefix & StringTable.ReadString(35209), PFDataValue.Create(EmbeddedResource.ReadInt32(11644), CInt(firstCount + secondCount)))
End If
End If
End If
End If
' The loop goes through every collected entry, including the summed ones, and does two separate
' jobs: it records states and it builds text.
For Each entry As KeyValuePair(Of String, PFDataValue) In values
If Not String.IsNullOrEmpty(entry.Key) Then
' ValueStates lives outside this method. Entries recorded here stay even if a later step throws
' and the returned text is emptied.
ValueStates.Add(entry.Key, entry.Value.valuestate)
End If
' Entries with an empty value, or with either of the two excluded values, are left out of the text
' but still have their state recorded above.
If Not String.IsNullOrEmpty(CStr(entry.Value.value)) Then
If entry.Value.value <> StringTable.ReadString(11121) Then
If entry.Value.value <> StringTable.ReadString(35230) Then
' Each entry is written as its key, a separator, then the PFDataValue as text, followed by a
' terminator, all in dictionary order.
result = result & (entry.Key & StringTable.ReadString(4609) & entry.Value) & StringTable.ReadString(4647)
End If
End If
End If
Next
Catch ex As Exception
' Any failure, such as a duplicate key, an overflow or a lookup exception, throws away the partial
' text. Callers therefore cannot tell a failure apart from a host with no usable values.
result = ""
End Try
Return result
End Function
End Class
