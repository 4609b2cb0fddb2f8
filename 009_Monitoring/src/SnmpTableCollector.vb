''' <summary>
''' Fetches a whole SNMP tree at construction time, using a table-read path and two stored flags. If
''' the result has more entries than a stored threshold, it adds each value to ResultCache. The SNMP
''' keys are dropped; each cache key is a table prefix plus a Static counter that starts at a stored
''' value and steps by a stored amount.
''' </summary>
Friend Class SnmpTableCollector
  Inherits SnmpScanner

  Public Sub New(ByVal host As String, ByVal port As Integer, ByVal community As String, ByRef snmpClient As ISnmpClient)
    MyBase.New(snmpClient)
    Dim csFromSnmp As Dictionary(Of String, String) = snmpClient.SNMP_GetAllTreeValues(host, StringTable.ReadString(67769), community, port, EmbeddedResource.ReadInt32(22376) <> 0, EmbeddedResource.ReadInt32(22380) <> 0)
    If csFromSnmp IsNot Nothing AndAlso csFromSnmp.Count > EmbeddedResource.ReadInt32(22384) Then
      For Each kv As KeyValuePair(Of String, String) In csFromSnmp
        Static idx As Integer = EmbeddedResource.ReadInt32(22396)
        ResultCache.Add(StringTable.ReadString(67832) & CStr(idx), kv.Value)
        idx += EmbeddedResource.ReadInt32(22408)
      Next
    End If
  End Sub

End Class
