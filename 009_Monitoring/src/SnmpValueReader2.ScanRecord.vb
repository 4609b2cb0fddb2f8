' Reads device data from one host over SNMP through the shared SnmpClient and turns it into text.
' BuildScanRecord gathers a page-usage figure, a status from IsWalkFinished, a scalar value and
' brand-specific reader results into one keyed collection, then flattens it into a single
' delimited string. ReadMetrics splits one queried value into serial number, sub-model and
' details, and queries again for some brands when a part is blank. HexToSingle and
' HexToRoundedSingle turn hex text into a Single. Every method catches its own exceptions, so
' callers get partial or default results rather than errors.
Imports System.Globalization
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports IXMEBEX.Fallback.PELRARIO.Common.ScanData

Partial Friend Class SnmpValueReader2 : Implements IDisposable

    ''' <summary>
    ''' All collection runs inside one Try, so an exception stops gathering but keeps the entries
    ''' already added; those entries are still formatted below.
    ''' </summary>
    Public Function BuildScanRecord(host As String, community As String, version As Integer, brand As String) As String
        Dim record As String = ""
        Dim values As Support.KeyedValues(Of String) = New Support.KeyedValues(Of String)
        Dim readings As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim pageUsage As Integer
        Dim scalarText As String
        Dim parsed As Double
        Dim brandUpper As String
        Dim matchFlag As Boolean
        Dim cleanedText As String
        Try

            ' Starts from a stored default and is replaced only when the SNMP reply parses as a
            ' Double. CInt rounds halves to even, and parsing uses the current culture.
            pageUsage = EmbeddedResource.ReadInt32(11656)

            Dim response As String = SnmpClient.GetMIBValue(host, StringTable.ReadString(35235), community, version, EmbeddedResource.ReadInt32(11660) <> 0, EmbeddedResource.ReadInt32(11664) <> 0, EmbeddedResource.ReadInt32(11668) <> 0, EmbeddedResource.ReadInt32(11672) <> 0)
            If Double.TryParse(response, parsed) Then
                pageUsage = CInt(parsed)
            End If

            If pageUsage > EmbeddedResource.ReadInt32(11676) Then
                values.Entry(StringTable.ReadString(35276)) = (pageUsage / EmbeddedResource.ReadDouble(11680)).ToString()
            End If

            values.Entry(StringTable.ReadString(35311)) = If(IsWalkFinished(host, community, version), StringTable.ReadString(35357), StringTable.ReadString(35346))
            scalarText = New SnmpScalar(host, community, version, SnmpClient).ScalarValue
            If Not String.IsNullOrEmpty(scalarText) Then
                values.Entry(StringTable.ReadString(35366)) = scalarText
            End If

            brandUpper = brand.ToUpper()
            matchFlag = EmbeddedResource.ReadInt32(11688) <> 0

            ' VB compares each Case expression to matchFlag in order and runs only the first one
            ' that is equal. The order of the brand tests therefore decides which reader wins when
            ' a brand string holds more than one marker.
            Select Case matchFlag

                Case brandUpper.Contains(StringTable.ReadString(10763))
                    readings = New StateQuery(host, community, version, SnmpClient).ResultCache
                    cleanedText = New CleanedValueReader(host, community, version, SnmpClient).CleanedValue

                    ' The second reader is only a fallback, queried only when the first yields
                    ' nothing.
                    If String.IsNullOrEmpty(cleanedText) Then

                        cleanedText = New SnmpValueReader6(host, community, version, SnmpClient).Value

                    End If

                    If Not String.IsNullOrEmpty(cleanedText) Then
                        values.Entry(StringTable.ReadString(35409)) = cleanedText

                    End If

                Case brandUpper.Contains(StringTable.ReadString(4572))
                    readings = New SnmpDecimalReader(host, community, version, SnmpClient).ResultCache
                Case brandUpper.Contains(StringTable.ReadString(4557))
                    readings = New SnmpThresholdCheck(host, community, version, SnmpClient).ResultCache

                Case brandUpper.Contains(StringTable.ReadString(4587))
                    readings = New SnmpRequestReader(host, community, version, SnmpClient).ResultCache

                Case brandUpper.Contains(StringTable.ReadString(13186))
                    ' The merged results are copied into a plain Dictionary so the shared loop
                    ' below can read every branch the same way.
                    Dim merged As New Support.MergeableDictionary(Of String, String)
                    merged.Merge(New SingleValueReader(host, community, version, SnmpClient).ResultCache)
                    If merged IsNot Nothing Then

                        readings = New Dictionary(Of String, String)(merged)
                    End If
                Case brandUpper.Contains(StringTable.ReadString(35466))
                    Dim merged As New Support.MergeableDictionary(Of String, String)
                    ' Two readers are merged into one set here, so both sets of keys reach the
                    ' record.
                    merged.Merge(New IntStateReader(host, community, version, SnmpClient).ResultCache)
                    merged.Merge(New FlagStatusReader(host, community, version, SnmpClient).ResultCache)
                    If merged IsNot Nothing Then

                        readings = New Dictionary(Of String, String)(merged)
                    End If

                Case brandUpper.Contains(StringTable.ReadString(4353))
                    Dim merged As New Support.MergeableDictionary(Of String, String)
                    merged.Merge(New ThermalMediaQueryBase.ThermalMediaInfoQuery(host, community, version, SnmpClient).ResultCache)
                    merged.Merge(New PrinterQueryBase.CeilingCountQuery(host, community, version, SnmpClient).ResultCache)
                    If merged IsNot Nothing Then

                        readings = New Dictionary(Of String, String)(merged)
                    End If
                Case brandUpper.Contains(StringTable.ReadString(13231))
                    If (values.ContainsKey(StringTable.ReadString(35276))) Then
                        Dim pageUsagePELRARIO As Double
                        Double.TryParse(values.Entry(StringTable.ReadString(35276)), pageUsagePELRARIO)

                        If (pageUsagePELRARIO > EmbeddedResource.ReadDouble(11692)) Then
                            values.Entry(StringTable.ReadString(35276)) = (pageUsagePELRARIO * EmbeddedResource.ReadDouble(11700)).ToString()
                        End If
                    End If
            End Select

            ' Reader keys get a fixed prefix so they stay apart from the top-level entries. Empty
            ' values are skipped so they never show up as blank fields.
            For Each reading As KeyValuePair(Of String, String) In readings
                If Not String.IsNullOrEmpty(reading.Value) Then
                    values.Entry(String.Concat(StringTable.ReadString(6593), reading.Key)) = reading.Value
                End If

            Next

            brandUpper = Nothing
        Catch ex As Exception
        End Try

        If Not values Is Nothing Then

            ' Nothing is returned unless the count passes the threshold. Each entry becomes key,
            ' separator, value, then a suffix only when the key holds a marker, then a terminator.
            If values.Count > EmbeddedResource.ReadInt32(11708) Then
                For Each entry In values
                    record = String.Concat(New String() {record, entry.Key, StringTable.ReadString(4609), entry.Value, If(entry.Key.Contains(StringTable.ReadString(35479)), StringTable.ReadString(35494), ""), StringTable.ReadString(4647)})
                Next
            End If
        End If

        Return record
    End Function

    ''' <summary>
    ''' host, community and version are not passed to GetBulk. The result starts at a stored default
    ''' and changes only when a normalized returned value equals one of two strings. An exception
    ''' gives a separate stored value instead.
    ''' </summary>
    Private Function IsWalkFinished(host As String, community As String, version As Integer) As Boolean
        Dim finished As Boolean = EmbeddedResource.ReadInt32(11740) <> 0
        Try
            Dim results As MibResults = SnmpClient.GetBulk(StringTable.ReadString(35501), StringTable.ReadString(64), EmbeddedResource.ReadInt32(11744) <> 0)

            For Each result As MibResult In results
                ' A Nothing ReturnedValue is replaced by an empty string before normalizing, so it
                ' never matches either marker.
                Dim returnedValue As String = CStr(Support.TextHelper.Normalize(If(result.ReturnedValue, String.Empty)))

                If returnedValue = StringTable.ReadString(23181) OrElse returnedValue = StringTable.ReadString(23184) Then
                    finished = EmbeddedResource.ReadInt32(11756) <> 0
                    Exit For
                End If
            Next
        Catch ex As Exception
            finished = EmbeddedResource.ReadInt32(11760) <> 0

        End Try
        Return finished
    End Function

    ''' <summary>
    ''' One query is built around the host. The loop stops at the first non-blank parse. If an
    ''' exception occurs, the value from the last successful parse is returned, or "" if none
    ''' succeeded.
    ''' </summary>
    Private Function ResolveFirstValue(host As String) As String
        Dim value As String = ""
        Dim queries As String() = New String() {StringTable.ReadString(10967) & host & StringTable.ReadString(35552)}
        Try

            For Each query As String In queries
                value = _formatter.Parse(query, EmbeddedResource.ReadInt32(11776) <> 0)
                If value.Trim() <> "" Then Exit For
            Next
        Catch ex As Exception
        End Try

        Return value
    End Function

    ''' <summary>
    ''' Each pair of hex characters becomes one byte, parsed with stored NumberStyles. The array is
    ''' reversed before BitConverter.ToSingle, so the byte order of the text is flipped relative to
    ''' the machine order BitConverter reads. Bytes not reached by the loop stay zero. Bad hex or an
    ''' index past the array returns 0.
    ''' </summary>
    Private Function HexToSingle(hex As String) As Single
        Try

            Dim index As Integer = EmbeddedResource.ReadInt32(11920)
            Dim byteIndex As Integer = EmbeddedResource.ReadInt32(11924)
            Dim bytes As Byte() = New Byte(EmbeddedResource.ReadInt32(11928) - 1) {}
            For index = EmbeddedResource.ReadInt32(11936) To hex.Length - EmbeddedResource.ReadInt32(11932) Step EmbeddedResource.ReadInt32(11952)
                bytes(byteIndex) = Byte.Parse(hex(index) & hex(index + EmbeddedResource.ReadInt32(11940)), CType(EmbeddedResource.ReadInt32(11944), NumberStyles))
                byteIndex += EmbeddedResource.ReadInt32(11948)

            Next
            Array.Reverse(bytes)
            Return BitConverter.ToSingle(bytes, EmbeddedResource.ReadInt32(11956))

        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Math.Round throws when digits is outside 0 to 15, and the catch then returns a stored
    ''' fallback. Rounding uses the default to-even rule on the value widened to Double.
    ''' </summary>
    Private Function HexToRoundedSingle(hex As String, Optional digits As Integer = 2) As Single
        Try
            Return CSng(Math.Round(HexToSingle(hex), digits))
        Catch ex As Exception
            Return Convert.ToSingle(EmbeddedResource.ReadInt32(11960))
        End Try
    End Function

    ''' <summary>
    ''' The three ByRef outputs come from one raw value. If QueryMibValue throws, they keep the
    ''' caller's values. A later failure keeps whatever was already assigned.
    ''' </summary>
    Public Sub ReadMetrics(host As String, community As String, version As Integer, brand As String, ByRef subModel As String, ByRef serialNumber As String, ByRef details As String)
        Dim rawValue As String = ""

        Try

            rawValue = Me.QueryMibValue(host, community, version)

            serialNumber = Me.StripMarkerA(rawValue)

            subModel = Me.StripAnyMarker(rawValue)

            details = Me.StripMarkerB(rawValue)

            ' Unlike BuildScanRecord, this compares the whole trimmed, upper-cased brand for
            ' equality rather than using Contains. A Nothing brand throws here and is swallowed,
            ' leaving the first three assignments in place.
            Select Case brand.Trim().ToUpper()

                Case StringTable.ReadString(4557)
                    ' The extra SNMP query runs only when splitting the raw value produced no
                    ' serial number.
                    If String.IsNullOrWhiteSpace(serialNumber) Then

                        serialNumber = Me.StripUnwantedChars(Me.SnmpClient.GetMIBValue(host, StringTable.ReadString(35959), community, version, EmbeddedResource.ReadInt32(11972) <> 0, EmbeddedResource.ReadInt32(11976) <> 0, EmbeddedResource.ReadInt32(11980) <> 0, EmbeddedResource.ReadInt32(11984) <> 0), StringTable.ReadString(4690), EmbeddedResource.ReadInt32(11988) <> 0)
                    End If

                Case StringTable.ReadString(10763)
                    If String.IsNullOrWhiteSpace(serialNumber) Then

                        serialNumber = Me.StripUnwantedChars(Me.SnmpClient.GetMIBValue(host, StringTable.ReadString(36020), community, version, EmbeddedResource.ReadInt32(11992) <> 0, EmbeddedResource.ReadInt32(11996) <> 0, EmbeddedResource.ReadInt32(12000) <> 0, EmbeddedResource.ReadInt32(12004) <> 0), StringTable.ReadString(4690), EmbeddedResource.ReadInt32(12008) <> 0)
                    End If

                    ' Only this brand also has a separate query for the sub-model when it is
                    ' blank.
                    If String.IsNullOrWhiteSpace(subModel) Then

                        subModel = Me.StripUnwantedChars(Me.SnmpClient.GetMIBValue(host, StringTable.ReadString(36091), community, version, EmbeddedResource.ReadInt32(12012) <> 0, EmbeddedResource.ReadInt32(12016) <> 0, EmbeddedResource.ReadInt32(12020) <> 0, EmbeddedResource.ReadInt32(12024) <> 0), StringTable.ReadString(4690), EmbeddedResource.ReadInt32(12028) <> 0)
                    End If

            End Select

        Catch ex As Exception
        End Try
    End Sub

End Class
