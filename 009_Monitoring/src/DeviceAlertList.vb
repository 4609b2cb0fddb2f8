''' <summary>
''' Rebuilds a list of alert records from a device by walking seven SNMP subtrees through the
''' supplied client and joining them on row index. The severity subtree decides which rows exist.
''' Every other column is looked up by its own prefix plus that row's index, and a column missing
''' for a row becomes an empty string via GetValueOrEmpty.
''' </summary>
Friend Class DeviceAlertList
    Inherits List(Of DeviceAlertRecord)

    Public Sub LoadFromSnmp(ByVal ipAddress As String, ByVal community As String, ByVal timeout As Integer, ByRef snmp As ISnmpClient)

        ' Clearing first means a second call to LoadFromSnmp leaves only that call's rows rather
        ' than appending to the earlier ones.
        Me.Clear()

        Dim severities As Dictionary(Of String, String) = snmp.SNMP_GetAllTreeValues(ipAddress, "iso.3.6.1.6.3.16.1.4.1.1.", community, timeout, False, True)
        Dim codes As Dictionary(Of String, String) = snmp.SNMP_GetAllTreeValues(ipAddress, "iso.3.6.1.6.3.16.1.4.1.2.", community, timeout, False, True)
        Dim descriptions As Dictionary(Of String, String) = snmp.SNMP_GetAllTreeValues(ipAddress, "iso.3.6.1.6.3.16.1.4.1.3.", community, timeout, False, True)
        Dim configNodes As Dictionary(Of String, String) = snmp.SNMP_GetAllTreeValues(ipAddress, "iso.3.6.1.6.3.16.1.4.1.5.", community, timeout, False, True)
        Dim configIndexes As Dictionary(Of String, String) = snmp.SNMP_GetAllTreeValues(ipAddress, "iso.3.6.1.6.3.16.1.4.1.8.", community, timeout, False, True)
        Dim alertData As Dictionary(Of String, String) = snmp.SNMP_GetAllTreeValues(ipAddress, StringTable.ReadString(85276), community, timeout, EmbeddedResource.ReadInt32(25984) <> 0, EmbeddedResource.ReadInt32(25988) <> 0)
        Dim alertTimes As Dictionary(Of String, String) = snmp.SNMP_GetAllTreeValues(ipAddress, StringTable.ReadString(85327), community, timeout, EmbeddedResource.ReadInt32(25992) <> 0, EmbeddedResource.ReadInt32(25996) <> 0)

        For Each entry As KeyValuePair(Of String, String) In severities
            ' The index is the key with the severity prefix removed, so key
            ' "iso.3.6.1.6.3.16.1.4.1.1.7" gives "7" and the code column is read at
            ' "iso.3.6.1.6.3.16.1.4.1.2.7"; rows present only in other subtrees are never added.
            Dim index As String = entry.Key.Replace("iso.3.6.1.6.3.16.1.4.1.1.", "")
            Dim record As New DeviceAlertRecord
            record.DeviceAlertSeverity = entry.Value
            record.DeviceAlertCode = GetValueOrEmpty(codes, "iso.3.6.1.6.3.16.1.4.1.2." & index)
            record.DeviceAlertDescription = GetValueOrEmpty(descriptions, "iso.3.6.1.6.3.16.1.4.1.3." & index)
            record.DeviceAlertConfigTableNode = GetValueOrEmpty(configNodes, "iso.3.6.1.6.3.16.1.4.1.5." & index)
            record.DeviceAlertConfigTableIndex = GetValueOrEmpty(configIndexes, "iso.3.6.1.6.3.16.1.4.1.8." & index)
            record.DeviceAlertData = GetValueOrEmpty(alertData, StringTable.ReadString(85276) & index)
            record.DeviceAlertTime = GetValueOrEmpty(alertTimes, StringTable.ReadString(85327) & index)
            MyBase.Add(record)
        Next
    End Sub

    ''' <summary>
    ''' Returns the value stored under key, or String.Empty when the key is absent, so a row with
    ''' gaps still yields a record; values itself must not be Nothing.
    ''' </summary>
    Private Shared Function GetValueOrEmpty(ByRef values As Dictionary(Of String, String), ByVal key As String) As String
        If values.ContainsKey(key) Then
            Return values(key)
        Else
            Return String.Empty
        End If
    End Function

End Class
