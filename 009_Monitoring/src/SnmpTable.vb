' Builds a string dictionary from two SNMP subtree walks. The values from the first walk become
' keys and the values from the second become entries, paired by position.
Option Strict On

Friend Class SnmpTable

#Region "Entries"

    Public ReadOnly Entries As Dictionary(Of String, String)

    Public Sub New(ip As String, snmpReadCommunity As String, snmpRetries As Integer, ByRef snmpClient As ISnmpClient)

        Me.Entries = New Dictionary(Of String, String)

        Dim keysToBeAdded As New List(Of String)

        For Each value As KeyValuePair(Of String, String) In snmpClient.SNMP_GetAllTreeValues(ip, StringTable.ReadString(73641), snmpReadCommunity, snmpRetries, EmbeddedResource.ReadInt32(23176) <> 0, EmbeddedResource.ReadInt32(23180) <> 0)
            keysToBeAdded.Add(value.Value)
        Next

        Dim valueList As New List(Of String)
        For Each value As KeyValuePair(Of String, String) In snmpClient.SNMP_GetAllTreeValues(ip, StringTable.ReadString(73706), snmpReadCommunity, snmpRetries, EmbeddedResource.ReadInt32(23184) <> 0, EmbeddedResource.ReadInt32(23188) <> 0)
            valueList.Add(value.Value)
        Next

        ' The bound uses the shorter list, so trailing items from the longer walk are dropped; the
        ' start, end offset and step all come from embedded settings.
        For i As Integer = EmbeddedResource.ReadInt32(23196) To Math.Min(keysToBeAdded.Count, valueList.Count) - EmbeddedResource.ReadInt32(23192) Step EmbeddedResource.ReadInt32(23200)
            ' Add throws if the first walk returned a repeated value, and nothing here catches
            ' that.
            Me.Entries.Add(keysToBeAdded(i), valueList(i))
        Next

    End Sub

#End Region

End Class
'End of Namespace
