''' <summary>
''' Reads two SNMP values through the shared client at construction and stores each under its own
''' ResultCache key. Nothing is checked or caught, so any exception from GetMIBValue reaches the
''' caller.
''' </summary>
Friend Class SnmpSummaryReader
    Inherits SnmpScanner

    Public Sub New(ByVal address As String, ByVal community As String, ByVal port As Integer, ByRef client As ISnmpClient)
        MyBase.New(client)

        ' Each embedded flag becomes True for any nonzero stored integer, through the <> 0 test.
        ResultCache.Add(StringTable.ReadString(56691), client.GetMIBValue(address, StringTable.ReadString(101851), community, port, EmbeddedResource.ReadInt32(30816) <> 0, EmbeddedResource.ReadInt32(30820) <> 0, EmbeddedResource.ReadInt32(30824) <> 0, EmbeddedResource.ReadInt32(30828) <> 0))
        ResultCache.Add(StringTable.ReadString(3040), client.GetMIBValue(address, StringTable.ReadString(101908), community, port, EmbeddedResource.ReadInt32(30832) <> 0, EmbeddedResource.ReadInt32(30836) <> 0, EmbeddedResource.ReadInt32(30840) <> 0, EmbeddedResource.ReadInt32(30844) <> 0))
    End Sub
End Class
