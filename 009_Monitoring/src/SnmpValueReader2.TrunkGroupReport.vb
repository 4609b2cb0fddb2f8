' Builds a text report for one device by reading several tables and single values over SNMP, using
' the same host, community and port for every query. The collected entries go into one keyed
' collection. Missing free and used counts for three groups, and their totals, are then worked out
' from what was read, with strictMode and regionPath choosing the formula. All collection must
' finish before the derivations, because they read their inputs back from that collection.
' _enableLogging chooses the prefix for derived keys, and the method returns either every
' non-empty entry joined as key, separator, value or an empty string.
Imports Support

Partial Class SnmpValueReader2
    Implements IDisposable

#Region "Declarations"


#End Region

#Region "Function CollectSnmpReport"
    ''' <summary>
    ''' targetName is not read anywhere in this body. regionPath is used twice: DescribeCode
    ''' receives it, and the derivations compare it, trimmed and upper-cased, against a fixed
    ''' string.
    ''' </summary>
    Private Function CollectSnmpReport(ByVal host As String, ByVal community As String, ByVal port As Integer, ByVal targetName As String, ByVal strictMode As Boolean, ByVal regionPath As String) As String

        Dim result As String = ""

        Dim values As New KeyedValues(Of String)

        Dim keyPrefix As String

        ' This prefix goes only on derived entries. Collected entries use fixed prefixes, so the
        ' two kinds can land under different keys.
        If _enableLogging = True Then

            keyPrefix = StringTable.ReadString(25396)

        Else

            keyPrefix = StringTable.ReadString(10550)

        End If

        ' The starting value comes from a resource and grows by each parsed code count below.
        ' Later it is subtracted from the cic value.
        Dim codeTotal As Integer = EmbeddedResource.ReadInt32(14436)

        Try

            For Each codeEntry As KeyValuePair(Of String, String) In GetBulkValueMap(StringTable.ReadString(48391), StringTable.ReadString(48476), host, community, port)
                ' CInt throws on a non-numeric key, and the outer Catch then turns the whole
                ' report into an empty string.
                values(StringTable.ReadString(10550) + DescribeCode(CInt((codeEntry.Key)), regionPath)) = codeEntry.Value
                ' Entries "3" and "5" add 8 to the running total.
                codeTotal += TextHelper.ParseInt(codeEntry.Value)
            Next

            Dim levelTotal As Integer = EmbeddedResource.ReadInt32(14440)
            ' CInt rounds half to even, so if the start plus the entries comes to 2.5, the stored
            ' total is 2.
            Dim levelSum As Double = levelTotal
            For Each levelEntry As KeyValuePair(Of String, String) In GetBulkValueMap(StringTable.ReadString(48561), StringTable.ReadString(48648), host, community, port)
                values(StringTable.ReadString(48735) + DescribeLevel(CInt((levelEntry.Key)))) = levelEntry.Value
                ' The sum is kept unrounded and converted to an integer once, after the loop.
                levelSum += CDbl(levelEntry.Value)
            Next
            levelTotal = CInt(levelSum)

            For Each typeEntry As KeyValuePair(Of String, String) In GetBulkValueMap(StringTable.ReadString(48758), StringTable.ReadString(48841), host, community, port)
                ' Entries whose value equals one particular string are dropped. Upper-casing keeps
                ' the casing of these keys the same whatever GetTypeName returns.
                If typeEntry.Value <> StringTable.ReadString(11121) Then values(StringTable.ReadString(10550) + GetTypeName(CInt((typeEntry.Key))).ToUpper) = typeEntry.Value
            Next

            values(StringTable.ReadString(5966)) = CStr(levelTotal)

            Dim codeTable As IntegerCodeTable

            ' The four resource flags set query options for this single MIB read. Assigning
            ' through the indexer replaces any earlier entry that has the same key.
            codeTable = New IntegerCodeTable(SnmpClient.GetMIBValue(host, StringTable.ReadString(48924), community, port, EmbeddedResource.ReadInt32(14448) <> 0, EmbeddedResource.ReadInt32(14452) <> 0, EmbeddedResource.ReadInt32(14456) <> 0, EmbeddedResource.ReadInt32(14460) <> 0))
            For Each codeValue As KeyValuePair(Of String, Integer) In codeTable.IntegerEntries
                values(StringTable.ReadString(10550) + codeValue.Key) = CStr(codeValue.Value)
            Next
            ' The fallback query runs only when the earlier collections left this entry empty.
            If values(StringTable.ReadString(5696)) = "" OrElse values(StringTable.ReadString(5696)) Is Nothing Then
                values(StringTable.ReadString(5696)) = CStr(TextHelper.ParseInt(SnmpClient.GetMIBValue(host, StringTable.ReadString(10598), community, port, EmbeddedResource.ReadInt32(14468) <> 0, EmbeddedResource.ReadInt32(14472) <> 0, EmbeddedResource.ReadInt32(14476) <> 0, EmbeddedResource.ReadInt32(14480) <> 0)))
            End If

            ' These local copies drive every derivation below, so each newly derived free value is
            ' also written back to its local for the totals to use.
            Dim cic As String = values(StringTable.ReadString(5696))
            Dim freeTotal As String = values(StringTable.ReadString(5727))
            Dim usedTotal As String = values(StringTable.ReadString(5766))
            Dim secondTotal As String = values(StringTable.ReadString(25969))
            Dim secondFree As String = values(StringTable.ReadString(5875))
            Dim secondUsed As String = values(StringTable.ReadString(5906))
            Dim t1Pairs As String = values(StringTable.ReadString(48999))
            Dim thirdTotal As String = values(StringTable.ReadString(26071))
            Dim thirdFree As String = values(StringTable.ReadString(5807))
            Dim thirdUsed As String = values(StringTable.ReadString(5840))
            Dim firstTotal As String = values(StringTable.ReadString(25756))
            Dim firstFree As String = values(StringTable.ReadString(5939))
            Dim firstUsed As String = values(StringTable.ReadString(27405))

            ' When the used count is known, free is total minus used, e.g. 30 − 12 = 18. Unlike
            ' the second and third groups, this group always stores a value once free was empty,
            ' even in strict mode with no total.
            If firstFree = "" Then
                If (strictMode = False OrElse firstTotal <> "") And firstUsed <> "" Then
                    firstFree = CStr(TextHelper.ParseInt(firstTotal) - TextHelper.ParseInt(firstUsed))
                    values(keyPrefix & StringTable.ReadString(27799)) = firstFree
                ElseIf strictMode = False AndAlso firstTotal <> "" Then
                    firstFree = CStr(TextHelper.ParseInt(firstTotal))
                    values(keyPrefix & StringTable.ReadString(27799)) = firstFree
                Else
                    firstFree = CStr(TextHelper.ParseInt(firstTotal))
                    values(keyPrefix & StringTable.ReadString(27799)) = firstFree
                End If
            End If
            If secondFree = "" Then
                ' When neither condition holds, nothing is stored and the free value stays empty.
                If (strictMode = False OrElse secondTotal <> "") And secondUsed <> "" Then
                    secondFree = CStr(TextHelper.ParseInt(secondTotal) - TextHelper.ParseInt(secondUsed))
                    values(keyPrefix & StringTable.ReadString(27814)) = secondFree
                ElseIf strictMode = False AndAlso secondTotal <> "" Then
                    secondFree = CStr(TextHelper.ParseInt(secondTotal))
                    values(keyPrefix & StringTable.ReadString(27814)) = secondFree
                End If
            End If
            If thirdFree = "" Then
                If (strictMode = False OrElse thirdTotal <> "") And thirdUsed <> "" Then
                    thirdFree = CStr(TextHelper.ParseInt(thirdTotal) - TextHelper.ParseInt(thirdUsed))
                    values(keyPrefix & StringTable.ReadString(27833)) = thirdFree
                ElseIf strictMode = False AndAlso thirdTotal <> "" Then
                    thirdFree = CStr(TextHelper.ParseInt(thirdTotal))
                    values(keyPrefix & StringTable.ReadString(27833)) = thirdFree
                End If
            End If
            ' An empty string passes the IsNot Nothing checks, so totals are still built from
            ' empty parts. Outside the matching region the sum is the three free values, e.g.
            ' 18+5+7 = 30. In that region, non-strict mode also adds the three totals, and strict
            ' mode adds only the third and first free values.
            If freeTotal = "" AndAlso thirdFree IsNot Nothing AndAlso secondFree IsNot Nothing AndAlso firstFree IsNot Nothing Then
                If regionPath.ToUpper.Trim <> StringTable.ReadString(3604) Then
                    freeTotal = CStr(TextHelper.ParseInt(thirdFree) + TextHelper.ParseInt(secondFree) + TextHelper.ParseInt(firstFree))
                ElseIf regionPath.ToUpper.Trim = StringTable.ReadString(3604) AndAlso strictMode = False Then
                    freeTotal = CStr(TextHelper.ParseInt(thirdFree) + TextHelper.ParseInt(thirdTotal) + TextHelper.ParseInt(secondFree) + TextHelper.ParseInt(secondTotal) + TextHelper.ParseInt(firstFree) + TextHelper.ParseInt(firstTotal))
                ElseIf regionPath.ToUpper.Trim = StringTable.ReadString(3604) Then
                    If strictMode = True Then
                        freeTotal = CStr(TextHelper.ParseInt(thirdFree) + TextHelper.ParseInt(firstFree))
                    End If
                End If
                values(keyPrefix & StringTable.ReadString(107)) = freeTotal
            End If
            ' In the matching region without strict mode, usedTotal stays empty. The output loop
            ' then drops it.
            If usedTotal = "" AndAlso thirdUsed IsNot Nothing AndAlso secondUsed IsNot Nothing AndAlso firstUsed IsNot Nothing Then
                If regionPath.ToUpper.Trim <> StringTable.ReadString(3604) Then
                    usedTotal = CStr(TextHelper.ParseInt(thirdUsed) + TextHelper.ParseInt(secondUsed) + TextHelper.ParseInt(firstUsed))
                ElseIf regionPath.ToUpper.Trim = StringTable.ReadString(3604) Then
                    If strictMode = True Then
                        usedTotal = CStr(TextHelper.ParseInt(thirdUsed) + TextHelper.ParseInt(secondUsed) + TextHelper.ParseInt(t1Pairs) + TextHelper.ParseInt(secondTotal) + TextHelper.ParseInt(firstUsed))
                    End If
                End If
                values(keyPrefix & StringTable.ReadString(134)) = usedTotal
            End If
            ' This runs only for the matching region, e.g. cic "100" with a code total of 40 gives
            ' "60". The result is skipped when it equals one particular string.
            If cic IsNot Nothing Then
                If regionPath.ToUpper.Trim = StringTable.ReadString(3604) Then
                    Dim cicReturnValue As String = CStr(TextHelper.ParseInt(cic) - codeTotal)
                    If cicReturnValue <> StringTable.ReadString(11121) Then
                        If cicReturnValue <> "" Then
                            values(keyPrefix & StringTable.ReadString(49032)) = cicReturnValue
                        End If
                    End If
                End If
            End If

            ' DirectCast needs KeyedValues to be a Dictionary(Of String, String). Output order
            ' follows the dictionary's enumeration.
            For Each oDatapoint As KeyValuePair(Of String, String) In DirectCast(values, Dictionary(Of String, String))
                If oDatapoint.Value <> "" Then
                    result &= oDatapoint.Key & StringTable.ReadString(4609) & oDatapoint.Value & StringTable.ReadString(4647)
                End If
            Next
        Catch
            ' Any failure discards the whole partial report rather than returning part of it.
            result = ""
        End Try

        Return result
    End Function
#End Region

End Class
