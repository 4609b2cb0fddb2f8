' Reads per-row counters from SNMP tables into case-insensitive dictionaries of PFDataValue, and
' classifies names by substring. SnmpMeterReader3 walks several columns of one table and keeps the
' meters whose parsed state matches a stored state. It adds running totals once the walk reports
' completion. SnmpValueReader3 walks one column and stores every row's parsed value. Both readers
' do all their work in the constructor through the inherited WalkMultiColumns, so the public
' dictionary is filled when New returns.
Imports IXMEBEX.Fallback.PELRARIO.Common

#Region "Helper classes"
Friend Class SnmpMeterReader3
    Inherits SnmpScanner
    ''' <summary>
    ''' Keys are row keys, some with a suffix from StringTable, compared case-insensitively under
    ''' the current culture; keys differing only by case collide and make Add throw.
    ''' </summary>
    Public MeterValues As Dictionary(Of String, PFDataValue)

    Public Sub New(ipAddress As String, community As String, snmpVersion As Integer, ByRef client As ISnmpClient)
        MyBase.New(client)
        MeterValues = New Dictionary(Of String, PFDataValue)(StringComparer.CurrentCultureIgnoreCase)
        ' The array length and every slot position come from EmbeddedResource, so the seven writes
        ' below must hit distinct indices within that length.
        Dim columnOids As String() = New String(EmbeddedResource.ReadInt32(21796) - 1) {}
        columnOids(EmbeddedResource.ReadInt32(21800)) = StringTable.ReadString(62093)
        columnOids(EmbeddedResource.ReadInt32(21804)) = StringTable.ReadString(62158)
        columnOids(EmbeddedResource.ReadInt32(21808)) = StringTable.ReadString(62223)
        columnOids(EmbeddedResource.ReadInt32(21812)) = StringTable.ReadString(62288)
        columnOids(EmbeddedResource.ReadInt32(21816)) = StringTable.ReadString(62353)
        columnOids(EmbeddedResource.ReadInt32(21820)) = StringTable.ReadString(62418)
        columnOids(EmbeddedResource.ReadInt32(21824)) = StringTable.ReadString(62483)
        Dim columns As String() = columnOids
        ' Each row maps a row key to a list of strings, one per requested column, which the reads
        ' below index by position.
        Dim result As SnmpScanner.MultiValueScanResult = WalkMultiColumns(ipAddress, community, snmpVersion, StringTable.ReadString(62550), columns)
        Dim primaryTotal As Integer
        Dim secondaryTotal As Integer
        If result IsNot Nothing Then
            ' If the result is Nothing or has no more rows than the stored threshold, MeterValues
            ' stays empty and no totals are published.
            If result.Values.Count > EmbeddedResource.ReadInt32(21828) Then
                primaryTotal = EmbeddedResource.ReadInt32(21832)
                secondaryTotal = EmbeddedResource.ReadInt32(21836)
                For Each entry As KeyValuePair(Of String, List(Of String)) In result.Values
                    If entry.Key IsNot Nothing Then
                        ' Every meter column is parsed for the row, but only meters whose
                        ' valuestate equals the stored state reach the totals or the dictionary.
                        Dim indexMeter As PFDataValue = PFDataValue.CreateMeterFromString(entry.Value(EmbeddedResource.ReadInt32(21840)), EmbeddedResource.ReadInt32(21844) <> 0)
                        Dim primaryMeter As PFDataValue = PFDataValue.CreateMeterFromString(entry.Value(EmbeddedResource.ReadInt32(21848)), EmbeddedResource.ReadInt32(21852) <> 0)
                        Dim secondaryMeter As PFDataValue = PFDataValue.CreateMeterFromString(entry.Value(EmbeddedResource.ReadInt32(21856)), EmbeddedResource.ReadInt32(21860) <> 0)
                        Dim thirdMeter As PFDataValue = PFDataValue.CreateMeterFromString(entry.Value(EmbeddedResource.ReadInt32(21864)), EmbeddedResource.ReadInt32(21868) <> 0)
                        Dim fourthMeter As PFDataValue = PFDataValue.CreateMeterFromString(entry.Value(EmbeddedResource.ReadInt32(21872)), EmbeddedResource.ReadInt32(21876) <> 0)
                        Dim fifthMeter As PFDataValue = PFDataValue.CreateMeterFromString(entry.Value(EmbeddedResource.ReadInt32(21880)), EmbeddedResource.ReadInt32(21884) <> 0)
                        Dim lastMeter As PFDataValue = PFDataValue.CreateMeterFromString(entry.Value(EmbeddedResource.ReadInt32(21888)), EmbeddedResource.ReadInt32(21892) <> 0)
                        ' Totals accumulate across rows, so rows with primary values 1200 and 800
                        ' give a primaryTotal of 2000.
                        If primaryMeter.valuestate = EmbeddedResource.ReadInt32(21896) Then primaryTotal += primaryMeter.value
                        If secondaryMeter.valuestate = EmbeddedResource.ReadInt32(21900) Then secondaryTotal += secondaryMeter.value
                        If primaryMeter.valuestate = EmbeddedResource.ReadInt32(21904) Then MeterValues.Add(entry.Key, primaryMeter)
                        If secondaryMeter.valuestate = EmbeddedResource.ReadInt32(21908) Then MeterValues.Add(entry.Key + StringTable.ReadString(62615), secondaryMeter)
                        If thirdMeter.valuestate = EmbeddedResource.ReadInt32(21912) Then MeterValues.Add(entry.Key + StringTable.ReadString(62628), thirdMeter)
                        If fourthMeter.valuestate = EmbeddedResource.ReadInt32(21916) Then MeterValues.Add(entry.Key + StringTable.ReadString(62645), fourthMeter)
                        If fifthMeter.valuestate = EmbeddedResource.ReadInt32(21920) Then MeterValues.Add(entry.Key + StringTable.ReadString(62656), fifthMeter)
                    End If
                Next
                ' Totals are published only for a completed walk, so a partial walk never yields
                ' sums that miss rows.
                If result.Complete Then
                    MeterValues.Add(StringTable.ReadString(88), PFDataValue.CreateMeterFromString(CStr(primaryTotal), EmbeddedResource.ReadInt32(21924) <> 0))
                    MeterValues.Add(StringTable.ReadString(134), PFDataValue.CreateMeterFromString(CStr(secondaryTotal), EmbeddedResource.ReadInt32(21928) <> 0))
                    ' The third total is the difference: primaryTotal 2000 and secondaryTotal 500
                    ' give 1500, and it goes negative when secondary exceeds primary.
                    MeterValues.Add(StringTable.ReadString(107), PFDataValue.CreateMeterFromString(CStr(primaryTotal - secondaryTotal), EmbeddedResource.ReadInt32(21932) <> 0))
                End If
            End If
        End If
    End Sub
End Class
Friend Class SnmpValueReader3
    Inherits SnmpScanner
    Public ParsedValues As Dictionary(Of String, PFDataValue)

    ''' <summary>
    ''' Requests one column of the table OID from StringTable and stores each row's value from
    ''' CreateValueFromString, with no state filtering.
    ''' </summary>
    Public Sub New(ipAddress As String, community As String, snmpVersion As Integer, ByRef client As ISnmpClient)
        MyBase.New(client)
        ParsedValues = New Dictionary(Of String, PFDataValue)(StringComparer.CurrentCultureIgnoreCase)
        Dim tableOid As String = StringTable.ReadString(62685)
        Dim columns As String() = New String(EmbeddedResource.ReadInt32(21936) - 1) {}
        columns(EmbeddedResource.ReadInt32(21940)) = StringTable.ReadString(62750)
        ' Every returned row is added under its key, so two keys equal under the case-insensitive
        ' comparer make Add throw.
        For Each entry As KeyValuePair(Of String, List(Of String)) In WalkMultiColumns(ipAddress, community, snmpVersion, tableOid, columns).Values
            Dim value As String = entry.Value(EmbeddedResource.ReadInt32(21944))
            ParsedValues.Add(entry.Key, PFDataValue.CreateValueFromString(value))
        Next
    End Sub
End Class
Friend Class MeterNameHelper
    ''' <summary>
    ''' Upper-cases the name and tests it for any of nine fragments from StringTable; a match
    ''' returns one stored flag, otherwise another. A Nothing name fails at ToUpper.
    ''' </summary>
    Public Shared Function IsMeterIdentifier(meterName As String) As Boolean
        meterName = meterName.ToUpper()
        If meterName.Contains(StringTable.ReadString(62815)) OrElse meterName.Contains(StringTable.ReadString(62862)) OrElse meterName.Contains(StringTable.ReadString(62897)) OrElse meterName.Contains(StringTable.ReadString(12983)) OrElse meterName.Contains(StringTable.ReadString(62946)) OrElse meterName.Contains(StringTable.ReadString(62999)) OrElse meterName.Contains(StringTable.ReadString(63052)) OrElse meterName.Contains(StringTable.ReadString(63105)) OrElse meterName.Contains(StringTable.ReadString(63168)) Then
            Return EmbeddedResource.ReadInt32(21948) <> 0
        End If
        Return EmbeddedResource.ReadInt32(21952) <> 0
    End Function
End Class
#End Region
