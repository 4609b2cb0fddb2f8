Friend Class SnmpCounterLoader
    Inherits SnmpScanner
    Public Sub New(ByVal hostAddress As String, ByVal community As String, ByVal port As Integer, ByVal timeout As Integer, ByRef client As ISnmpClient)
        MyBase.New(client)

        Dim results As New Support.MergeableDictionary(Of String, String)

        ' OCSw 1
        results.Add(WalkTable(StringTable.ReadString(4004), StringTable.ReadString(4063), hostAddress, community, port, CBool(EmbeddedResource.ReadInt32(2236))))

        ' OCSw 2
        Try
            ' A conflict from the second table is resolved key by key, so the first table's
            ' readings stay unless overridden.
            results.Add(WalkTable(StringTable.ReadString(4122), StringTable.ReadString(4181), hostAddress, community, port, CBool(EmbeddedResource.ReadInt32(2240))))
        Catch ex As Support.MergeableDictionary(Of String, String).MergeConflictException
            Merge(results, ex.ConflictingDictionary, CBool(EmbeddedResource.ReadInt32(2244)))
        End Try

        ' extract entitlements
        Try
            results.Add(Me.GetEntitlements(New FieldParser(timeout).Parse(hostAddress)))
        Catch ex As Support.MergeableDictionary(Of String, String).MergeConflictException
            Merge(results, ex.ConflictingDictionary, CBool(EmbeddedResource.ReadInt32(2248)))
        End Try

        ' ResultCache is assigned only after all three sources are read. If the first walk throws,
        ' the constructor fails and nothing is cached.
        ResultCache = results
    End Sub

    ''' <summary>
    ''' Every key in source must already be in target. The value becomes an integer held as text,
    ''' and text that does not parse as an integer never replaces anything.
    ''' </summary>
    Private Sub Merge(ByRef target As Dictionary(Of String, String), ByRef source As Dictionary(Of String, String), Optional force As Boolean = False)
        For Each pair As KeyValuePair(Of String, String) In source
            ' Key is always a string in this case
            Dim key As String = pair.Key
            ' get the current entitlement value from IXMEBEX (will throw an exception if the key doesn't exist; would indicate a bug).
            Dim currentText As String = target(key)
            ' convert that to a nullable int
            Dim parsedValue As Integer = EmbeddedResource.ReadInt32(2176)
            ' TryParse overwrites parsedValue, so the value read just before it has no effect on
            ' the result.
            Dim currentValue As Integer? = If(Integer.TryParse(currentText, parsedValue), CInt(target(key)), New Nullable(Of Integer))
            ' do the same for the new entitlement value for the key
            Dim newText As String = pair.Value
            parsedValue = EmbeddedResource.ReadInt32(2180)
            Dim newValue As Integer? = If(Integer.TryParse(newText, parsedValue), CInt(pair.Value), New Nullable(Of Integer))
            ' only if the new value is not null
            If newValue IsNot Nothing Then
                ' A current value that is not an integer is replaced by any integer new value,
                ' even without force.
                If currentValue Is Nothing Then
                    ' if the current IXMEBEX value is null, set it to the new value
                    target(key) = CStr(newValue.Value)
                Else
                    If currentValue IsNot Nothing Then
                        ' if the current IXMEBEX value is not null then:

                        If force Then
                            ' if we are forcing an update for this key then set it unconditionally
                            target(key) = CStr(newValue.Value)
                        Else
                            ' else we will find the highest value for the key max(IXMEBEX value, new value) and set that if the max isn't already present as the IXMEBEX value.
                            If newValue > currentValue Then
                                ' Without force the larger value wins. For example, current "120"
                                ' and new "95" keeps "120", while new "130" stores "130".
                                target(key) = CStr(newValue.Value)
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    Private Function GetEntitlements(ByVal pageText As String) As Dictionary(Of String, String)
        Dim entitlements As New Dictionary(Of String, String)

        ' A null or empty page gives an empty dictionary.
        If String.IsNullOrEmpty(pageText) Then
            Return entitlements
        End If

        Dim entrySeparators(EmbeddedResource.ReadInt32(2184) - 1) As Char
        entrySeparators(EmbeddedResource.ReadInt32(2188)) = ChrW(EmbeddedResource.ReadInt32(2192))
        Dim entries As String() = pageText.Split(entrySeparators)
        For index As Integer = EmbeddedResource.ReadInt32(2196) To entries.Length - 1 Step EmbeddedResource.ReadInt32(2232)
            Dim entry As String = entries(index)
            ' An entry that does not split into enough parts, or repeats a key, makes Add or the
            ' indexer throw and is skipped. The first occurrence of a key is kept.
            Try
                Dim keySeparators(EmbeddedResource.ReadInt32(2200) - 1) As Char
                keySeparators(EmbeddedResource.ReadInt32(2204)) = ChrW(EmbeddedResource.ReadInt32(2208))
                Dim key As String = entry.Split(keySeparators)(EmbeddedResource.ReadInt32(2212)).Replace(StringTable.ReadString(3991), "")
                Dim valueSeparators(EmbeddedResource.ReadInt32(2216) - 1) As Char
                valueSeparators(EmbeddedResource.ReadInt32(2220)) = ChrW(EmbeddedResource.ReadInt32(2224))
                entitlements.Add(key, entry.Split(valueSeparators)(EmbeddedResource.ReadInt32(2228)))
            Catch
            End Try
        Next
        Return entitlements
    End Function
End Class
