Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Partial Friend Class SnmpValueReader2
    Implements IDisposable

    ''' <summary>
    ''' Get the MIB values for the Logging section to be added to the MIB
    ''' </summary>
    ''' <param name="Device_IP">The device's IP address</param>
    ''' <param name="Device_Community">The device's SNMP Community</param>
    ''' <param name="Device_Version">The device's SNMP Version</param>
    ''' <param name="DeviceState">Device state information</param>
    ''' <returns>A string containing the Logging MIB values as a string.</returns>
    Public Function FormatSnmpTable(ByVal Device_IP As String,
                                    ByVal Device_Community As String,
                                    ByVal Device_Version As Integer,
                                    ByVal DeviceState As String) As String
        ' The string that will contain the result
        Dim DWNLMibs As String = ""

        Dim LoggingDataDic As New Support.KeyedValues(Of String)
        ' Get the Logging from the MIB
        For Each AKVP As KeyValuePair(Of String, String) In New PaperTypeReader(Device_IP, Device_Community, Device_Version, SnmpClient).ResultCache
            ' Add the Logging items to the dictionary
            LoggingDataDic("LoggingData_" & AKVP.Key) = AKVP.Value
        Next

        ' Logging Status
        If String.IsNullOrEmpty(LoggingDataDic("LoggingData_isGERFallback")) OrElse LoggingDataDic("LoggingData_isGERFallback") = "NotApplicable" Then
            Dim FallbackValue As Integer
            ' If the query result does not parse as an integer, TryParse leaves FallbackValue at
            ' 0. Each flag is True only when the matching OID string is non-empty.
            Integer.TryParse(SnmpClient.GetMIBValue(Device_IP, LogsMIB.isGERFallback_OID, Device_Community, Device_Version, Not String.IsNullOrEmpty(LogsMIB.isGERFallback_OID), Not String.IsNullOrEmpty(LogsMIB.isGERFallback_Table_OID), Not String.IsNullOrEmpty(LogsMIB.isGERFallback_TableEntry_OID), Not String.IsNullOrEmpty(LogsMIB.isGERFallback_Column_OID)), FallbackValue)
            ' Stored as text, for example "1". A failed parse stores "0", which is neither empty
            ' nor "NotApplicable", so this key is always written out.
            LoggingDataDic("LoggingData_isGERFallback") = CStr(FallbackValue)
        End If

        ' Build the MIB string from the dictionary
        For Each AnItem As KeyValuePair(Of String, String) In LoggingDataDic
            ' If the value is not Nothing
            If Not String.IsNullOrEmpty(AnItem.Value) Then
                ' The comparison is case-sensitive, so only the exact text "NotApplicable" is
                ' dropped.
                If Not AnItem.Value.Equals("NotApplicable") Then
                    ' Each entry becomes one line, for example "LoggingData_isGERFallback = 1",
                    ' and every line ends with a newline, the last one too.
                    DWNLMibs &= AnItem.Key & " = " & AnItem.Value & Environment.NewLine
                End If
            End If
        Next

        ' Returns an empty string when no entry passes the filters.
        Return DWNLMibs
    End Function

    ''' <summary>
    ''' Get the MIB values of the status labels and the thermal counters
    ''' </summary>
    ''' <param name="Device_IP">The device's IP address</param>
    ''' <param name="Device_Community">The device's SNMP Community</param>
    ''' <param name="Device_Version">The device's SNMP Version</param>
    ''' <param name="DeviceState">Device state information</param>
    ''' <returns>A string containing the MIB values as a string.</returns>
    Private Function FormatCombinedTable(ByVal Device_IP As String,
                                         ByVal Device_Community As String,
                                         ByVal Device_Version As Integer,
                                         ByVal DeviceState As String) As String
        ' The string that will contain the result
        Dim DWNLMibs As String = ""

        Dim CombinedDataDic As New Support.KeyedValues(Of String)
        ' Get the status labels from the MIB
        For Each AKVP As KeyValuePair(Of String, String) In New StatusLabelReader(Device_IP, Device_Community, Device_Version, SnmpClient).ResultCache
            If Not String.IsNullOrEmpty(AKVP.Value) Then
                CombinedDataDic("LoggingData_" & AKVP.Key) = AKVP.Value
            End If
        Next

        ' Get the thermal counters from the MIB
        For Each AKVP As KeyValuePair(Of String, String) In New ThermalMediaQueryBase.ThermalCounterQuery(Device_IP, Device_Community, Device_Version, SnmpClient).ResultCache
            If Not String.IsNullOrEmpty(AKVP.Value) Then
                ' Status labels and thermal counters share the "LoggingData_" prefix, so a key
                ' found by both readers maps to the same entry.
                CombinedDataDic("LoggingData_" & AKVP.Key) = AKVP.Value
            End If
        Next

        ' Build the MIB string from the dictionary
        For Each AnItem As KeyValuePair(Of String, String) In CombinedDataDic
            ' If the value is not Nothing
            If Not String.IsNullOrEmpty(AnItem.Value) Then
                ' Only empty values are skipped here, so "NotApplicable" values are written out.
                DWNLMibs &= AnItem.Key & " = " & AnItem.Value & Environment.NewLine
            End If
        Next

        Return DWNLMibs
    End Function
End Class
