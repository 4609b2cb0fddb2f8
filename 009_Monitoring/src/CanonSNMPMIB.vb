' Reads supply counters from a printer over SNMP and turns them into labelled readings, and
' separately builds a name-to-value map from one walked table. ReadPageCounters walks four tables
' through the ISnmpClient and pairs their rows purely by position. For each row it parses the used
' and total amounts into a Reading and picks a label through VendorLookup, falling back to a
' single MIB query and then to a formatted column name. Rows whose label is already taken are
' renamed, and afterwards both sides of a collision get their Priority appended to the key.
' SnmpValueMap fills the inherited ResultCache once, in its constructor.
Imports Support

Friend Class SnmpCounterReader
    Public Shared Function ReadPageCounters(ByVal IP_Address As String, ByVal CommunityString As String, ByVal SNMPVersion As Integer, ByVal vendorFlag As Boolean, ByRef IXMEBEX4SNMP As ISnmpClient) As MergeableDictionary(Of String, Reading)
        Dim readings As New MergeableDictionary(Of String, Reading)()
        Dim duplicates As New List(Of Reading)()
        ' Each walk uses its own start and end strings and its own pair of flags from
        ' EmbeddedResource; row i of the total, used, description and type tables is treated as
        ' the same supply.
        Dim totalTable As New IndexedDictionary(Of String, String)(IXMEBEX4SNMP.SNMP_GetAllTreeValuesStartingAt(IP_Address, StringTable.ReadString(3069), StringTable.ReadString(3120), CommunityString, SNMPVersion, EmbeddedResource.ReadInt32(1952) <> 0, EmbeddedResource.ReadInt32(1956) <> 0))
        Dim usedTable As New IndexedDictionary(Of String, String)(IXMEBEX4SNMP.SNMP_GetAllTreeValuesStartingAt(IP_Address, StringTable.ReadString(3175), StringTable.ReadString(3226), CommunityString, SNMPVersion, EmbeddedResource.ReadInt32(1960) <> 0, EmbeddedResource.ReadInt32(1964) <> 0))
        Dim descriptionTable As New IndexedDictionary(Of String, String)(IXMEBEX4SNMP.SNMP_GetAllTreeValuesStartingAt(IP_Address, StringTable.ReadString(3281), StringTable.ReadString(3332), CommunityString, SNMPVersion, EmbeddedResource.ReadInt32(1968) <> 0, EmbeddedResource.ReadInt32(1972) <> 0))
        Dim typeTable As New IndexedDictionary(Of String, String)(IXMEBEX4SNMP.SNMP_GetAllTreeValuesStartingAt(IP_Address, StringTable.ReadString(3387), StringTable.ReadString(3438), CommunityString, SNMPVersion, EmbeddedResource.ReadInt32(1976) <> 0, EmbeddedResource.ReadInt32(1980) <> 0))
        ' When the first description walk returns too few rows, a second walk over another tree
        ' replaces it; the other three tables are kept as they are.
        If descriptionTable Is Nothing OrElse descriptionTable.Count <= EmbeddedResource.ReadInt32(1984) Then
            descriptionTable = New IndexedDictionary(Of String, String)(IXMEBEX4SNMP.SNMP_GetAllTreeValuesStartingAt(IP_Address, StringTable.ReadString(3493), StringTable.ReadString(3544), CommunityString, SNMPVersion, EmbeddedResource.ReadInt32(1988) <> 0, EmbeddedResource.ReadInt32(1992) <> 0))
        End If
        If descriptionTable IsNot Nothing Then
            If descriptionTable.Count > EmbeddedResource.ReadInt32(1996) Then
                Dim descriptions As List(Of String) = descriptionTable.ValueList()
                Dim usedValues As List(Of String) = usedTable.ValueList()
                Dim totalValues As List(Of String) = totalTable.ValueList()
                Dim typeCodes As List(Of String) = typeTable.ValueList()
                ' Start, end and step all come from EmbeddedResource, so the rows visited depend
                ' on those values as well as on descriptions.Count.
                For index As Integer = EmbeddedResource.ReadInt32(2004) To descriptions.Count - EmbeddedResource.ReadInt32(2000) Step EmbeddedResource.ReadInt32(2112)
                    Dim reading As New Reading()
                    Dim description As String
                    ' The other tables may be shorter than the description table; a missing row
                    ' gives an empty description or type code, or the StringTable default for
                    ' amounts.
                    If descriptions.Count - EmbeddedResource.ReadInt32(2008) >= index Then
                        description = descriptions(index)
                    Else
                        description = ""
                    End If
                    Dim used As String
                    If usedValues.Count - EmbeddedResource.ReadInt32(2012) >= index Then
                        used = usedValues(index)
                    Else
                        used = StringTable.ReadString(3599)
                    End If
                    Dim total As String
                    If totalValues.Count - EmbeddedResource.ReadInt32(2016) >= index Then
                        total = totalValues(index)
                    Else
                        total = StringTable.ReadString(3599)
                    End If
                    Dim code As String
                    If typeCodes.Count - EmbeddedResource.ReadInt32(2020) >= index Then
                        code = typeCodes(index)
                    Else
                        code = ""
                    End If
                    With reading
                        ' The parsed value goes into a temporary because the second argument is an
                        ' expression, so CInt converts the string a second time once TryParse
                        ' succeeds.
                        If Integer.TryParse(used, EmbeddedResource.ReadInt32(2024)) Then
                            .UsedAmount = CInt(used)
                        End If
                        If Integer.TryParse(total, EmbeddedResource.ReadInt32(2028)) Then
                            .TotalAmount = CInt(total)
                        End If
                        Dim typeCode As Integer? = Nothing
                        If Integer.TryParse(code, EmbeddedResource.ReadInt32(2032)) Then
                            typeCode = CInt(code)
                        End If
                        Dim separators As Char() = New Char(EmbeddedResource.ReadInt32(2036) - 1) {}
                        separators(EmbeddedResource.ReadInt32(2040)) = ChrW(EmbeddedResource.ReadInt32(2044))
                        ' The row key from the description table is split into its components;
                        ' Priority is taken from those components, not from any table value.
                        Dim parts As List(Of String) = New List(Of String)(descriptionTable.KeyList()(index).Split(separators))
                        ' Walks the key components from near the end, overwriting Priority each
                        ' time and stopping at the first component that differs from the
                        ' EmbeddedResource value; a non-numeric component makes CInt throw.
                        For position As Integer = parts.Count - EmbeddedResource.ReadInt32(2048) To EmbeddedResource.ReadInt32(2064) Step EmbeddedResource.ReadInt32(2060)
                            .Priority = CInt(parts(position))
                            If CDbl(parts(position)) <> EmbeddedResource.ReadDouble(2052) Then
                                Exit For
                            End If
                        Next
                        If .UsedAmount.HasValue Then
                            If .TotalAmount.HasValue Then
                                ' Integer? / Integer? yields a Double?, so used 50 and total 200
                                ' give 0.25 times the EmbeddedResource factor; a zero total gives
                                ' Infinity or NaN rather than an exception.
                                .Percent = (.UsedAmount / .TotalAmount).Value * EmbeddedResource.ReadDouble(2068)
                            End If
                        End If
                        ' A missing or unrecognised type code keeps the raw description as the
                        ' label.
                        If Not typeCode.HasValue OrElse Not VendorLookup.IsKnownCode(typeCode.Value, EmbeddedResource.ReadInt32(2076) <> 0) Then
                            .Label = description
                        Else
                            ' The fixed label is used only when the trimmed, upper-cased
                            ' description matches and the number of known codes across all rows
                            ' equals the configured count.
                            If description.Trim().ToUpper() = StringTable.ReadString(3604) AndAlso VendorLookup.CountKnownCodes(typeCodes, EmbeddedResource.ReadInt32(2084) <> 0) = EmbeddedResource.ReadInt32(2088) Then
                                .Label = StringTable.ReadString(1856)
                            Else
                                .Label = VendorLookup.FindVendorKey(description, vendorFlag)
                                If String.IsNullOrEmpty(.Label) Then
                                    ' When the description names no vendor key, the row's own MIB
                                    ' value, addressed by a prefix plus index and an offset, is
                                    ' queried and matched instead.
                                    Dim response As String = IXMEBEX4SNMP.GetMIBValue(IP_Address, StringTable.ReadString(3611) & CStr(index + EmbeddedResource.ReadInt32(2092)), CommunityString, SNMPVersion, EmbeddedResource.ReadInt32(2096) <> 0, EmbeddedResource.ReadInt32(2100) <> 0, EmbeddedResource.ReadInt32(2104) <> 0, EmbeddedResource.ReadInt32(2108) <> 0)
                                    .Label = VendorLookup.FindVendorKey(response, vendorFlag)
                                End If
                                If String.IsNullOrEmpty(.Label) Then
                                    .Label = VendorLookup.FormatColumn(StringTable.ReadString(3664), description, index, vendorFlag)
                                End If
                            End If
                        End If
                    End With
                    ' On a clash only the new reading is renamed and held back; the reading
                    ' already stored keeps its key until the pass below.
                    If readings.ContainsKey(reading.Label) Then
                        reading.Label = VendorLookup.FormatColumn(StringTable.ReadString(3664), description, index, vendorFlag)
                        duplicates.Add(reading)
                    Else
                        readings.Add(reading.Label, reading)
                    End If
                Next
                ' Each held-back reading is added with its Priority appended; if its renamed label
                ' again matches a stored one, the stored reading is re-keyed with its own Priority
                ' first.
                If duplicates IsNot Nothing Then
                    If duplicates.Count > EmbeddedResource.ReadInt32(2116) Then
                        For Each duplicate As Reading In duplicates
                            If readings.ContainsKey(duplicate.Label) Then
                                Dim existing As Reading = readings(duplicate.Label)
                                readings.Remove(duplicate.Label)
                                existing.Label &= StringTable.ReadString(3675) & CStr(existing.Priority.Value) & StringTable.ReadString(3678)
                                readings.Add(existing.Label, existing)
                            End If
                            duplicate.Label &= StringTable.ReadString(3675) & CStr(duplicate.Priority.Value) & StringTable.ReadString(3678)
                            readings.Add(duplicate.Label, duplicate)
                        Next
                    End If
                End If
            End If
        End If
        Return readings
    End Function
End Class

''' <summary>
''' Loads one SNMP table at construction time and publishes it through ResultCache, with two known
''' keys renamed.
''' </summary>
Friend Class SnmpValueMap
    Inherits SnmpScanner

    Public Sub New(ByVal IP_Address As String, ByVal CommunityString As String, ByVal SNMPVersion As Integer, ByRef IXMEBEX4SNMP As ISnmpClient)
        MyBase.New(IXMEBEX4SNMP)
        Dim values As New MergeableDictionary(Of String, String)()
        ' Each walked key is normalised before insertion, so two source keys that normalise alike
        ' both go to the same Add call.
        For Each entry As KeyValuePair(Of String, String) In WalkTable(StringTable.ReadString(3799), StringTable.ReadString(3858), IP_Address, CommunityString, SNMPVersion, EmbeddedResource.ReadInt32(2128) <> 0)
            values.Add(NormalizeKey(entry.Key), entry.Value)
        Next
        ResultCache = values
    End Sub

    Private Function NormalizeKey(ByVal key As String) As String
        Dim result As String
        ' Matching ignores case and surrounding spaces, but an unmatched key is returned exactly
        ' as it came in, untrimmed.
        Select Case key.Trim().ToUpper()
            Case StringTable.ReadString(3681)
                result = StringTable.ReadString(107)
            Case StringTable.ReadString(3720)
                result = StringTable.ReadString(134)
            Case Else
                result = key
        End Select
        Return result
    End Function
End Class
