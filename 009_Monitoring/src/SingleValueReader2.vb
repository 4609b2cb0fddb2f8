''' <summary>
''' Reads one SNMP value from the given address with the caller's community and timeout and stores
''' it in the inherited ResultCache under a single fixed key.
''' </summary>
Friend Class SingleValueReader2
    Inherits SnmpScanner

    Public Sub New(ByVal ipAddress As String, ByVal community As String, ByVal timeout As Integer, ByRef client As ISnmpClient)
        MyBase.New(client)


        ResultCache.Add(StringTable.ReadString(88), client.GetMIBValue(ipAddress, StringTable.ReadString(103457), community, timeout, EmbeddedResource.ReadInt32(31204) <> 0, EmbeddedResource.ReadInt32(31208) <> 0, EmbeddedResource.ReadInt32(31212) <> 0, EmbeddedResource.ReadInt32(31216) <> 0))

    End Sub

End Class
