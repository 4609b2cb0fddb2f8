''' <summary>
''' Gathers printer details over SNMP into the inherited ResultCache, choosing one of two strategies
''' in the constructor. A first single-value query acts as a probe: when it returns text, a fixed
''' set of further single-value queries is made and each result is stored under its own key, with
''' the probe result stored too. When the probe returns nothing, the collector instead walks an SNMP
''' subtree and parses each returned value with three regular expressions, one of them built around
''' the model name, turning label-and-value text into key and value pairs. All queries go through
''' the ISnmpClient handed to the base class, with the caller's address, community and timeout.
''' </summary>
Friend Class PrinterDataCollector
    Inherits SnmpScanner

    Public Sub New(ByVal modelName As String, ByVal ipAddress As String, ByVal community As String, ByVal timeout As Integer, ByRef client As ISnmpClient)
        MyBase.New(client)


        ' Every GetMIBValue call takes four Boolean switches read from stored integers, each true
        ' when its integer is nonzero; each query reads its own set, at offsets four apart.
        Dim probeValue As String = client.GetMIBValue(ipAddress, StringTable.ReadString(102288), community, timeout, EmbeddedResource.ReadInt32(30928) <> 0, EmbeddedResource.ReadInt32(30932) <> 0, EmbeddedResource.ReadInt32(30936) <> 0, EmbeddedResource.ReadInt32(30940) <> 0)

        ' A null or empty probe result falls through to the subtree walk below; any other text
        ' selects the fixed query list.
        If Not String.IsNullOrEmpty(probeValue) Then
            ResultCache.Add(StringTable.ReadString(102351), client.GetMIBValue(ipAddress, StringTable.ReadString(102356), community, timeout, EmbeddedResource.ReadInt32(30944) <> 0, EmbeddedResource.ReadInt32(30948) <> 0, EmbeddedResource.ReadInt32(30952) <> 0, EmbeddedResource.ReadInt32(30956) <> 0))

            ResultCache.Add(StringTable.ReadString(102417), client.GetMIBValue(ipAddress, StringTable.ReadString(102424), community, timeout, EmbeddedResource.ReadInt32(30960) <> 0, EmbeddedResource.ReadInt32(30964) <> 0, EmbeddedResource.ReadInt32(30968) <> 0, EmbeddedResource.ReadInt32(30972) <> 0))

            ' The probe result is stored as it was first read, not queried a second time.
            ResultCache.Add(StringTable.ReadString(21297), probeValue)

            ResultCache.Add(StringTable.ReadString(102487), client.GetMIBValue(ipAddress, StringTable.ReadString(102494), community, timeout, EmbeddedResource.ReadInt32(30976) <> 0, EmbeddedResource.ReadInt32(30980) <> 0, EmbeddedResource.ReadInt32(30984) <> 0, EmbeddedResource.ReadInt32(30988) <> 0))

            ResultCache.Add(StringTable.ReadString(13240), client.GetMIBValue(ipAddress, StringTable.ReadString(102557), community, timeout, EmbeddedResource.ReadInt32(30992) <> 0, EmbeddedResource.ReadInt32(30996) <> 0, EmbeddedResource.ReadInt32(31000) <> 0, EmbeddedResource.ReadInt32(31004) <> 0))

            ResultCache.Add(StringTable.ReadString(94617), client.GetMIBValue(ipAddress, StringTable.ReadString(102620), community, timeout, EmbeddedResource.ReadInt32(31008) <> 0, EmbeddedResource.ReadInt32(31012) <> 0, EmbeddedResource.ReadInt32(31016) <> 0, EmbeddedResource.ReadInt32(31020) <> 0))

            ResultCache.Add(StringTable.ReadString(95155), client.GetMIBValue(ipAddress, StringTable.ReadString(102683), community, timeout, EmbeddedResource.ReadInt32(31024) <> 0, EmbeddedResource.ReadInt32(31028) <> 0, EmbeddedResource.ReadInt32(31032) <> 0, EmbeddedResource.ReadInt32(31036) <> 0))

            ResultCache.Add(StringTable.ReadString(27956), client.GetMIBValue(ipAddress, StringTable.ReadString(102746), community, timeout, EmbeddedResource.ReadInt32(31040) <> 0, EmbeddedResource.ReadInt32(31044) <> 0, EmbeddedResource.ReadInt32(31048) <> 0, EmbeddedResource.ReadInt32(31052) <> 0))

            ResultCache.Add(StringTable.ReadString(102809), client.GetMIBValue(ipAddress, StringTable.ReadString(102822), community, timeout, EmbeddedResource.ReadInt32(31056) <> 0, EmbeddedResource.ReadInt32(31060) <> 0, EmbeddedResource.ReadInt32(31064) <> 0, EmbeddedResource.ReadInt32(31068) <> 0))

            ResultCache.Add(StringTable.ReadString(95005), client.GetMIBValue(ipAddress, StringTable.ReadString(102885), community, timeout, EmbeddedResource.ReadInt32(31072) <> 0, EmbeddedResource.ReadInt32(31076) <> 0, EmbeddedResource.ReadInt32(31080) <> 0, EmbeddedResource.ReadInt32(31084) <> 0))

            ResultCache.Add(StringTable.ReadString(102948), client.GetMIBValue(ipAddress, StringTable.ReadString(102961), community, timeout, EmbeddedResource.ReadInt32(31088) <> 0, EmbeddedResource.ReadInt32(31092) <> 0, EmbeddedResource.ReadInt32(31096) <> 0, EmbeddedResource.ReadInt32(31100) <> 0))

            ResultCache.Add(StringTable.ReadString(103024), client.GetMIBValue(ipAddress, StringTable.ReadString(103045), community, timeout, EmbeddedResource.ReadInt32(31104) <> 0, EmbeddedResource.ReadInt32(31108) <> 0, EmbeddedResource.ReadInt32(31112) <> 0, EmbeddedResource.ReadInt32(31116) <> 0))

            ResultCache.Add(StringTable.ReadString(103108), client.GetMIBValue(ipAddress, StringTable.ReadString(103115), community, timeout, EmbeddedResource.ReadInt32(31120) <> 0, EmbeddedResource.ReadInt32(31124) <> 0, EmbeddedResource.ReadInt32(31128) <> 0, EmbeddedResource.ReadInt32(31132) <> 0))

            ResultCache.Add(StringTable.ReadString(103178), client.GetMIBValue(ipAddress, StringTable.ReadString(103191), community, timeout, EmbeddedResource.ReadInt32(31136) <> 0, EmbeddedResource.ReadInt32(31140) <> 0, EmbeddedResource.ReadInt32(31144) <> 0, EmbeddedResource.ReadInt32(31148) <> 0))
            ' Leaving here keeps the subtree walk from also running and adding more entries to the
            ' cache.
            Exit Sub
        End If

        Dim treeValues As Dictionary(Of String, String) = client.SNMP_GetAllTreeValuesStartingAt(ipAddress, StringTable.ReadString(103254), "", community, timeout, EmbeddedResource.ReadInt32(31152) <> 0, EmbeddedResource.ReadInt32(31156) <> 0)
        Dim key As String
        Dim text As String
        Dim valueMatch As System.Text.RegularExpressions.Match
        Dim prefixRegex As System.Text.RegularExpressions.Regex
        Dim valueRegex As System.Text.RegularExpressions.Regex
        Dim cleanupRegex As System.Text.RegularExpressions.Regex
        ' If the walk returns Nothing, the constructor ends with nothing added by this path.
        If (treeValues IsNot Nothing) Then
            ' Escaping the model name makes characters such as a dot or plus sign in it match
            ' literally instead of acting as pattern syntax.
            prefixRegex = New System.Text.RegularExpressions.Regex(StringTable.ReadString(103299) + System.Text.RegularExpressions.Regex.Escape(modelName) + StringTable.ReadString(103302), CType(EmbeddedResource.ReadInt32(31160), System.Text.RegularExpressions.RegexOptions))
            valueRegex = New System.Text.RegularExpressions.Regex(StringTable.ReadString(103309), CType(EmbeddedResource.ReadInt32(31164), System.Text.RegularExpressions.RegexOptions))
            cleanupRegex = New System.Text.RegularExpressions.Regex(StringTable.ReadString(103358), CType(EmbeddedResource.ReadInt32(31168), System.Text.RegularExpressions.RegexOptions))
            For Each entry In treeValues
                ' The model-name pattern is removed from each raw value and the rest is trimmed,
                ' so the value pattern and the index it reports apply to this shortened text.
                text = prefixRegex.Replace(entry.Value, "").Trim()
                valueMatch = valueRegex.Match(text)
                If (valueMatch.Success) Then
                    ' A match whose index is at or below a stored threshold adds nothing, so only
                    ' text with enough characters before the value yields a key.
                    If (valueMatch.Index > EmbeddedResource.ReadInt32(31172)) Then
                        ' The key is the text before the match, shortened by a stored count of
                        ' characters and then stripped by the cleanup pattern.
                        key = cleanupRegex.Replace(Support.TextHelper.Left(text, valueMatch.Index - EmbeddedResource.ReadInt32(31176)), "")

                        ' The value comes from one capture group of the same match; entries that
                        ' never match, or match too early, are skipped, so the number of keys
                        ' depends on the device's reply.
                        ResultCache.Add(key, valueMatch.Groups(EmbeddedResource.ReadInt32(31180)).ToString)
                    End If
                End If
            Next
        End If
    End Sub

End Class
