' Reads printer and device values over SNMP and turns each readable value into a text fragment of
' key, separator, value and terminator, recording each value's state in ValueStates as it goes.
' ConfigureSession, StartTrapListener and StartPoller build the helper objects that later calls
' read from, so CollectSessionValues needs ConfigureSession to have run first. The meter readers
' share one pattern: gather candidate values into a local dictionary, keep only those whose state
' and content pass a filter, then append them. Every reader catches any exception and returns an
' empty string, but ValueStates entries added before the failure remain.
Imports System.Net
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Partial Friend Class SnmpValueReader2
    Implements IDisposable


    Public Sub ConfigureSession(host As String, community As String, port As Integer)
        ' Replaces any earlier handler, so later calls to CollectSessionValues see only the
        ' aliases and state of the most recent host.
        _fallbackHandler = New SnmpValueTable(host, community, port, SnmpClient)
    End Sub

    Private Function CollectSessionValues(host As String, community As String, port As Integer) As String
        Dim result As String = ""
        Try
            ' If ConfigureSession was never called, _fallbackHandler is Nothing, and the resulting
            ' exception is caught below, so the method returns an empty string.
            For Each entry As KeyValuePair(Of String, String) In _fallbackHandler._aliases
                result = result & StringTable.ReadString(7138) & entry.Key & StringTable.ReadString(4609) & entry.Value & StringTable.ReadString(4647)
                ' Every alias is given the same state, the handler's single _state. The
                ' check-then-add-or-assign means a repeated call updates existing keys rather than
                ' adding duplicates.
                If Not ValueStates.ContainsKey(entry.Key) Then
                    ValueStates.Add(entry.Key, _fallbackHandler._state)
                Else
                    ValueStates(entry.Key) = _fallbackHandler._state
                End If
            Next
        Catch ex As Exception
            ' Text built before the failure is thrown away rather than returned in part.
            result = ""
        End Try
        Return result
    End Function

    Public Sub StartTrapListener(address As IPAddress, port As Integer)
        ' The encoding mode and the timeout in _mibTimeout are fixed when the client is created,
        ' and its LastReply is read straight away.
        Dim client As New PrinterClient(CType(EmbeddedResource.ReadInt32(17176), PrinterClient.EncodingMode), address.ToString(), _mibTimeout)
        ' A fresh set is built on each call, so definitions from an earlier address do not carry
        ' over.
        _mibDefinitions = New MibDefinitionSet()
        _mibDefinitions.Populate(client.LastReply)
    End Sub

    Private Function FirstNonEmpty(values As List(Of String)) As String
        Dim result As String = ""
        ' A Nothing entry counts as equal to String.Empty in a Visual Basic string comparison, so
        ' it is skipped the same way as an empty entry.
        For Each value As String In values
            If value <> String.Empty Then
                Return value
            End If
        Next
        ' This is reached only when no entry is non-empty. The trim then runs on the initial empty
        ' string, so the result is always empty.
        Return result.TrimEnd(ChrW(EmbeddedResource.ReadInt32(17192)))
    End Function

    Private Function ReadOidValue(host As String, valueName As String, community As String, port As Integer) As String
        Dim value As String = ""
        Try
            ' The name is trimmed and upper-cased before matching, so case and surrounding spaces
            ' do not matter. A name that matches neither case leaves value empty, and the method
            ' returns an empty string.
            Select Case valueName.Trim().ToUpper()
                Case StringTable.ReadString(11153)
                    Dim scalar As New SnmpScalarResult(host, community, port, SnmpClient)
                    ' The scalar's value is taken only when its state equals the configured code.
                    ' Otherwise value stays empty.
                    If CInt(scalar.ValueState) = EmbeddedResource.ReadInt32(17204) Then
                        value = scalar.Value
                        ValueStates.Add(StringTable.ReadString(52772), CType(EmbeddedResource.ReadInt32(17208), PFValueState.Enum))
                    End If
                Case StringTable.ReadString(13251)
                    Dim reply As String = SnmpClient.GetMIBValue(host, StringTable.ReadString(52825), community, port, EmbeddedResource.ReadInt32(17212) <> 0, EmbeddedResource.ReadInt32(17216) <> 0, EmbeddedResource.ReadInt32(17220) <> 0, EmbeddedResource.ReadInt32(17224) <> 0)
                    ' A null or empty reply adds nothing to ValueStates and produces an empty
                    ' result.
                    If Not String.IsNullOrEmpty(reply) Then
                        value = reply & StringTable.ReadString(52876)
                        ValueStates.Add(StringTable.ReadString(52772), CType(EmbeddedResource.ReadInt32(17228), PFValueState.Enum))
                    End If
            End Select
        Catch ex As Exception
            value = ""
        End Try
        ' Only a value with visible text gets the prefix and terminator. A value of only spaces
        ' falls through to the empty return.
        If value IsNot Nothing AndAlso value.Trim() <> "" Then
            Return StringTable.ReadString(52889) & value & StringTable.ReadString(4647)
        End If
        Return ""
    End Function

    Private Function ReadMeterValues(host As String, community As String, port As Integer, model As String) As String
        Dim result As String = ""
        Dim values As New Dictionary(Of String, PFDataValue)
        Try
            ' Both snapshots write into the same local dictionary under the same prefix. If both
            ' report the same key, Add throws and the catch returns an empty string.
            For Each entry As KeyValuePair(Of String, PFDataValue) In New ExtendedDeviceSnapshot(host, community, port, SnmpClient).ValueTable
                values.Add(StringTable.ReadString(10550) & entry.Key, entry.Value)
            Next
            For Each entry As KeyValuePair(Of String, PFDataValue) In New BasicDeviceSnapshot(host, community, port, SnmpClient).ValueTable
                values.Add(StringTable.ReadString(10550) & entry.Key, entry.Value)
            Next
            For Each entry As KeyValuePair(Of String, PFDataValue) In values
                Dim dataValue As PFDataValue = entry.Value
                ' The filter has three steps: the state must equal the configured code, the value
                ' must differ from the sentinel string, and it must be non-empty. Only entries
                ' that pass all three are recorded and appended.
                If CInt(dataValue.valuestate) = EmbeddedResource.ReadInt32(17236) Then
                    If dataValue.value <> StringTable.ReadString(11121) Then
                        If Not String.IsNullOrEmpty(CStr(dataValue.value)) Then
                            ValueStates.Add(entry.Key, dataValue.valuestate)
                            result &= entry.Key & StringTable.ReadString(4609) & dataValue.value & StringTable.ReadString(4647)
                        End If
                    End If
                End If
                ' Clearing the loop variable affects only this local reference. The dictionary
                ' entry itself is not changed.
                dataValue = Nothing
            Next
        Catch ex As Exception
            result = ""
        End Try
        Return result
    End Function

    Private Function ReadTreeValues(host As String, community As String, port As Integer) As String
        Dim result As String = ""
        Try
            ' Unlike the other meter readers, every indexed entry is appended and recorded
            ' whatever its state or content.
            For Each entry As KeyValuePair(Of String, PFDataValue) In New SnmpIndexedReader(host, community, port, SnmpClient).Values
                result &= StringTable.ReadString(52944) & entry.Key & StringTable.ReadString(4609) & entry.Value.value & StringTable.ReadString(4647)
                ValueStates.Add(StringTable.ReadString(52944) & entry.Key, entry.Value.valuestate)
            Next
        Catch ex As Exception
            result = ""
        End Try
        Return result
    End Function

    Private Function ReadAllTreeValues(host As String, community As String, port As Integer, model As String) As String
        Dim result As String = ""
        Dim values As New Dictionary(Of String, PFDataValue)
        Try
            ' The whole subtree is fetched, but only the entry whose key matches one specific name
            ' is kept, and it is stored under the meter key.
            For Each entry As KeyValuePair(Of String, String) In SnmpClient.SNMP_GetAllTreeValues(host, StringTable.ReadString(10653), community, port, EmbeddedResource.ReadInt32(17244) <> 0, EmbeddedResource.ReadInt32(17248) <> 0)
                If entry.Key = StringTable.ReadString(52993) Then
                    ' A second matching entry in the walk would make Add throw, which ends in an
                    ' empty result.
                    values.Add(StringTable.ReadString(5696), PFDataValue.CreateMeterFromString(entry.Value, EmbeddedResource.ReadInt32(17256) <> 0))
                End If
            Next
            For Each entry As KeyValuePair(Of String, PFDataValue) In values
                Dim dataValue As PFDataValue = entry.Value
                If CInt(dataValue.valuestate) = EmbeddedResource.ReadInt32(17260) Then
                    If dataValue.value <> StringTable.ReadString(11121) Then
                        If Not String.IsNullOrEmpty(CStr(dataValue.value)) Then
                            ValueStates.Add(entry.Key, dataValue.valuestate)
                            result &= entry.Key & StringTable.ReadString(4609) & dataValue.value & StringTable.ReadString(4647)
                        End If
                    End If
                End If
                dataValue = Nothing
            Next
        Catch ex As Exception
            result = ""
        End Try
        Return result
    End Function

    Private Function ReadSingleMeterValue(host As String, community As String, port As Integer) As String
        Dim result As String = ""
        Dim values As New Dictionary(Of String, PFDataValue)
        Try
            ' Meter entries are prefixed before the fallback check, and the check then looks up
            ' the unprefixed meter key.
            For Each entry As KeyValuePair(Of String, PFDataValue) In New SnmpMeterReader3(host, community, port, SnmpClient).MeterValues
                values.Add(StringTable.ReadString(10550) & entry.Key, entry.Value)
            Next
            ' OrElse short-circuits, so the indexer is read only when the key exists. A missing
            ' meter, an Unknown state, or a value at or below the threshold falls back to a direct
            ' GET.
            If Not values.ContainsKey(StringTable.ReadString(5696)) OrElse (values(StringTable.ReadString(5696)).valuestate = PFValueState.Enum.Unknown OrElse values(StringTable.ReadString(5696)).value <= EmbeddedResource.ReadInt32(17268)) Then
                ' Assigning through the indexer adds the key when it is missing and overwrites it
                ' otherwise, so the GET result always takes the meter's place. It still has to
                ' pass the same filter below.
                values(StringTable.ReadString(5696)) = PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(host, StringTable.ReadString(10598), community, port, EmbeddedResource.ReadInt32(17276) <> 0, EmbeddedResource.ReadInt32(17280) <> 0, EmbeddedResource.ReadInt32(17284) <> 0, EmbeddedResource.ReadInt32(17288) <> 0), EmbeddedResource.ReadInt32(17292) <> 0)
            End If
            For Each entry As KeyValuePair(Of String, PFDataValue) In values
                Dim dataValue As PFDataValue = entry.Value
                If CInt(dataValue.valuestate) = EmbeddedResource.ReadInt32(17296) Then
                    If dataValue.value <> StringTable.ReadString(11121) Then
                        If Not String.IsNullOrEmpty(CStr(dataValue.value)) Then
                            ValueStates.Add(entry.Key, dataValue.valuestate)
                            result &= entry.Key & StringTable.ReadString(4609) & dataValue.value & StringTable.ReadString(4647)
                        End If
                    End If
                End If
                dataValue = Nothing
            Next
        Catch ex As Exception
            result = ""
        End Try
        Return result
    End Function

    Private Function IsWithinBounds(meterReading As Reading) As Boolean
        ' Each comparison's Boolean result is matched against a configured flag, so the flags
        ' decide whether a reading must fall below, above or between the two usage limits.
        ' TotalAmount must also exceed its own configured limit.
        If ((meterReading.UsedAmount < EmbeddedResource.ReadInt32(17304)) = (EmbeddedResource.ReadInt32(17308) <> 0) AndAlso (meterReading.UsedAmount > EmbeddedResource.ReadInt32(17312)) = (EmbeddedResource.ReadInt32(17316) <> 0)) AndAlso meterReading.TotalAmount > EmbeddedResource.ReadInt32(17328) Then
            ' Both return values come from configured flags rather than literal True or False.
            Return EmbeddedResource.ReadInt32(17332) <> 0
        End If
        Return EmbeddedResource.ReadInt32(17336) <> 0
    End Function

    Public Sub StartPoller(address As IPAddress, community As String, port As Integer)
        ' This replaces Config with a walker for the given address, and the walker uses the shared
        ' SnmpClient.
        Config = New SnmpWalker(address, community, port, SnmpClient)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If SnmpClient IsNot Nothing Then
            ' DirectCast requires SnmpClient's runtime type to implement IDisposable.
            DirectCast(SnmpClient, IDisposable).Dispose()
            ' Setting the field to Nothing makes a second Dispose call do nothing, but any later
            ' reader that uses SnmpClient will fail and return its empty result.
            SnmpClient = Nothing
        End If
    End Sub

End Class
