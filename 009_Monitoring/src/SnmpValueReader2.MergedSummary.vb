' Builds one text summary of a device's SNMP readings by merging the keyed values of four
' collectors into a single table. Two counts are picked out along the way, with direct MIB queries
' as fallbacks, and are combined into a total entry. Keys are then grouped by prefix into sums,
' and the table is written out as key/value text. SnmpClient is shared by every collector and
' query, and _enableLogging picks the prefix for the derived sum keys. Two small helpers test a
' model string against three substrings and insert or update an entry in ValueStates.
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Partial Friend Class SnmpValueReader2
    Implements IDisposable


    Public Function BuildSnmpSummary(ByVal ipAddress As String, ByVal community As String, ByVal port As Integer, ByVal model As String, ByVal addSecondary As Boolean) As String
        Dim result As String = ""
        Dim values As New DC.KeyedValues(Of String)
        ' The prefix only affects the keys of the group sums added near the end, not the keys
        ' copied from collectors.
        Dim keyPrefix As String = If(Me._enableLogging, StringTable.ReadString(25396), StringTable.ReadString(10550))
        Try
            Dim primaryCount As String = Nothing
            Dim secondaryCount As String = Nothing
            ' Source order matters: this collector and SnmpSnapshot2 overwrite existing keys,
            ' SnmpValueCollector3 only fills gaps, and SnmpSnapshot runs last and overwrites
            ' everything it returns.
            For Each pair In New SnmpValueCollector4(ipAddress, community, port, SnmpClient, model).Values
                ' Values that are empty or equal to either of the two table strings 11121 and
                ' 35230 are rejected throughout this method.
                If Not String.IsNullOrEmpty(pair.Value) AndAlso pair.Value <> StringTable.ReadString(11121) AndAlso pair.Value <> StringTable.ReadString(35230) Then
                    If pair.Key.Equals(StringTable.ReadString(50452)) Then
                        secondaryCount = pair.Value
                    End If
                    If pair.Key.Equals(StringTable.ReadString(50541)) Then
                        primaryCount = pair.Value
                    End If
                    values.Entry(pair.Key) = pair.Value
                End If
            Next
            ' Falls back to a direct MIB query only when the first collector gave no usable
            ' primary count; a rejected reply leaves it Nothing.
            If String.IsNullOrEmpty(primaryCount) Then
                Dim mibValue As String = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(50628), community, port, False, False, False, False)
                If Not String.IsNullOrEmpty(mibValue) Then
                    If Not mibValue.Equals(StringTable.ReadString(11121)) Then
                        If Not mibValue.Equals(StringTable.ReadString(35230)) Then
                            primaryCount = mibValue
                        End If
                    End If
                End If
            End If
            If String.IsNullOrEmpty(secondaryCount) Then
                Dim mibValue As String = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(50695), community, port, False, False, False, False)
                If Not String.IsNullOrEmpty(mibValue) Then
                    If Not mibValue.Equals(StringTable.ReadString(11121)) Then
                        If Not mibValue.Equals(StringTable.ReadString(35230)) Then
                            secondaryCount = mibValue
                        End If
                    End If
                End If
            End If
            For Each pair In New SnmpSnapshot2(ipAddress, community, port, SnmpClient).Values
                If Not String.IsNullOrEmpty(pair.Value) AndAlso pair.Value <> StringTable.ReadString(11121) AndAlso pair.Value <> StringTable.ReadString(35230) Then
                    ' The snapshot can supply either count, but only if both earlier attempts left
                    ' it empty or rejected.
                    If pair.Key.Equals(StringTable.ReadString(5727)) Then
                        If String.IsNullOrEmpty(primaryCount) OrElse primaryCount.Equals(StringTable.ReadString(11121)) OrElse primaryCount.Equals(StringTable.ReadString(35230)) Then
                            primaryCount = pair.Value
                        End If
                    End If
                    If pair.Key.Equals(StringTable.ReadString(5766)) Then
                        If String.IsNullOrEmpty(secondaryCount) OrElse secondaryCount.Equals(StringTable.ReadString(11121)) OrElse secondaryCount.Equals(StringTable.ReadString(35230)) Then
                            secondaryCount = pair.Value
                        End If
                    End If
                    values.Entry(pair.Key) = pair.Value
                End If
            Next
            For Each pair In New SnmpValueCollector3(ipAddress, community, port, SnmpClient).Values
                If Not String.IsNullOrEmpty(pair.Value) AndAlso pair.Value <> StringTable.ReadString(11121) AndAlso pair.Value <> StringTable.ReadString(35230) Then
                    ' Fills a key only when no earlier source stored a usable value for it.
                    If String.IsNullOrEmpty(values.Entry(pair.Key)) OrElse values.Entry(pair.Key) = StringTable.ReadString(11121) OrElse values.Entry(pair.Key) = StringTable.ReadString(35230) Then
                        values.Entry(pair.Key) = pair.Value
                    End If
                End If
            Next
            For Each pair In New SnmpSnapshot(ipAddress, community, port, SnmpClient).Values
                If Not String.IsNullOrEmpty(pair.Value) AndAlso pair.Value <> StringTable.ReadString(11121) AndAlso pair.Value <> StringTable.ReadString(35230) Then
                    values.Entry(pair.Key) = pair.Value
                End If
            Next
            ' Example: primary "12", secondary "3" and addSecondary True give 15. With primary
            ' "abc", the total starts at 0 and becomes 3. With addSecondary False, only the
            ' primary is used.
            Dim totalCount As Integer? = Nothing
            If Not String.IsNullOrEmpty(primaryCount) AndAlso Integer.TryParse(primaryCount, Nothing) Then
                totalCount = Integer.Parse(primaryCount)
            End If
            If addSecondary Then
                If Not String.IsNullOrEmpty(secondaryCount) AndAlso Integer.TryParse(secondaryCount, Nothing) Then
                    If Not totalCount.HasValue Then
                        totalCount = &H0
                    End If
                    totalCount += Integer.Parse(secondaryCount)
                End If
            End If
            If totalCount.HasValue Then
                ' When the secondary count is wanted but missing, the total built from the primary
                ' alone is not stored; the MIB value for 50762 is used instead.
                If addSecondary AndAlso String.IsNullOrEmpty(secondaryCount) Then
                    values.Entry(StringTable.ReadString(5696)) = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(50762), community, port, False, False, False, False)
                Else
                    values.Entry(StringTable.ReadString(5696)) = CStr(totalCount.Value)
                End If
            Else
                values.Entry(StringTable.ReadString(5696)) = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(50762), community, port, False, False, False, False)
            End If
            ' Last fallback: if the total entry is still empty, Nothing or rejected, a different
            ' MIB value is normalized and stored.
            If values.Entry(StringTable.ReadString(5696)) = "" OrElse values.Entry(StringTable.ReadString(5696)) Is Nothing OrElse values.Entry(StringTable.ReadString(5696)) = StringTable.ReadString(11121) OrElse values.Entry(StringTable.ReadString(5696)) = StringTable.ReadString(35230) Then
                values.Entry(StringTable.ReadString(5696)) = CStr(DC.TextHelper.NormalizeValue(SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(10598), community, port, False, False, False, False)))
            End If
            ' The chosen counts are written back under the snapshot's keys, replacing whatever the
            ' sources stored there, even with Nothing.
            values.Entry(StringTable.ReadString(5727)) = primaryCount
            values.Entry(StringTable.ReadString(5766)) = secondaryCount
            Dim sumA As Integer = &H0
            Dim sumB As Integer = &H0
            Dim sumC As Integer = &H0
            Dim sumD As Integer = &H0
            Dim otherSum As Integer = &H0
            ' When a key for 5939 exists, the catch-all sum below is skipped entirely.
            Dim hasTotalKey As Boolean = values.ContainsKey(StringTable.ReadString(5939))
            ' Values are strings added to Integers through implicit conversion. A non-numeric
            ' value throws here, and the Catch then returns an empty summary.
            For Each pair In values
                Dim upperKey As String = pair.Key.ToUpper.Trim
                ' Select Case True takes the first matching prefix, so a key counts toward at most
                ' one sum. Keys are compared uppercased and trimmed.
                Select Case True
                    Case upperKey.StartsWith(StringTable.ReadString(5875))
                        sumA += pair.Value
                    Case upperKey.StartsWith(StringTable.ReadString(5906))
                        sumB += pair.Value
                    Case upperKey.StartsWith(StringTable.ReadString(5807))
                        sumC += pair.Value
                    Case upperKey.StartsWith(StringTable.ReadString(5840))
                        sumD += pair.Value
                    Case Not upperKey.StartsWith(StringTable.ReadString(5939)) AndAlso Not hasTotalKey
                        otherSum += pair.Value
                End Select
            Next
            ' A sum is added as a new prefixed entry only when it is positive.
            If sumA > &H0 Then
                values.Add(keyPrefix & StringTable.ReadString(27814), sumA)
            End If
            If sumB > &H0 Then
                values.Add(keyPrefix & StringTable.ReadString(27271), sumB)
            End If
            If sumC > &H0 Then
                values.Add(keyPrefix & StringTable.ReadString(27833), sumC)
            End If
            If sumD > &H0 Then
                values.Add(keyPrefix & StringTable.ReadString(27382), sumD)
            End If
            If otherSum > &H0 AndAlso Not hasTotalKey Then
                values.Add(keyPrefix & StringTable.ReadString(27799), otherSum)
            End If
            ' Entries that are Nothing, empty or equal to table string 11121 are skipped. Values
            ' equal to 35230 are still written.
            For Each pair In values
                If pair.Value IsNot Nothing Then
                    If pair.Value <> "" AndAlso pair.Value <> StringTable.ReadString(11121) Then
                        result &= pair.Key & StringTable.ReadString(4609) & pair.Value & StringTable.ReadString(4647)
                    End If
                End If
            Next
        Catch
            ' Any exception discards the partly built text, so callers get either the full summary
            ' or an empty string.
            result = ""
        End Try
        Return result
    End Function

    Private Function MatchesKnownPrefix(ByVal model As String) As Boolean
        ' Returns True when the uppercased model contains any of the three table strings.
        If model.ToUpper.Contains(StringTable.ReadString(50843)) OrElse model.ToUpper.Contains(StringTable.ReadString(50862)) OrElse model.ToUpper.Contains(StringTable.ReadString(50893)) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub SetValueState(ByVal key As String, ByVal state As PFValueState.Enum)
        ' Inserts the state or replaces an existing one, so repeated calls for the same key keep
        ' only the latest state.
        If ValueStates.ContainsKey(key) Then
            ValueStates.Item(key) = state
        Else
            ValueStates.Add(key, state)
        End If
    End Sub

End Class
