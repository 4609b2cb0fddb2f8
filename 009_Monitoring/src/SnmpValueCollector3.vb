''' <summary>
''' Gathers thirteen SNMP values from one device in its constructor, calling the client once per
''' entry, one after another, and keeps each reply in the public Values dictionary under a key read
''' from StringTable. Unlike SnmpRequestReader, replies are stored as returned, with no
''' normalization, so callers read the dictionary directly once construction finishes.
''' </summary>
Friend Class SnmpValueCollector3

    ''' <summary>
    ''' Filled only by the constructor; being public and mutable, it can be replaced or edited by
    ''' callers afterward.
    ''' </summary>
    Public Values As Dictionary(Of String, String)

    Public Sub New(ipAddress As String, community As String, timeout As Integer, ByRef client As ISnmpClient)

        ' Created fresh per instance, so two collectors never share entries even when they poll
        ' the same address.
        Values = New Dictionary(Of String, String)

        ' Dictionary.Add throws ArgumentException on a repeated key, so the thirteen StringTable
        ' keys must be distinct or the constructor stops partway and no instance is returned. The
        ' four flags come from EmbeddedResource integers at offsets four apart, each True when
        ' nonzero: 28780, 28784, 28788 and 28792 here.
        Values.Add(StringTable.ReadString(5966), client.GetMIBValue(ipAddress, StringTable.ReadString(93143), community, timeout, EmbeddedResource.ReadInt32(28780) <> 0, EmbeddedResource.ReadInt32(28784) <> 0, EmbeddedResource.ReadInt32(28788) <> 0, EmbeddedResource.ReadInt32(28792) <> 0))
        ' Each entry shifts its flag block by sixteen: 28780 plus 16 gives 28796 to 28808 for this
        ' query.
        Values.Add(StringTable.ReadString(42967), client.GetMIBValue(ipAddress, StringTable.ReadString(93210), community, timeout, EmbeddedResource.ReadInt32(28796) <> 0, EmbeddedResource.ReadInt32(28800) <> 0, EmbeddedResource.ReadInt32(28804) <> 0, EmbeddedResource.ReadInt32(28808) <> 0))
        Values.Add(StringTable.ReadString(93277), client.GetMIBValue(ipAddress, StringTable.ReadString(93322), community, timeout, EmbeddedResource.ReadInt32(28812) <> 0, EmbeddedResource.ReadInt32(28816) <> 0, EmbeddedResource.ReadInt32(28820) <> 0, EmbeddedResource.ReadInt32(28824) <> 0))
        Values.Add(StringTable.ReadString(93389), client.GetMIBValue(ipAddress, StringTable.ReadString(93432), community, timeout, EmbeddedResource.ReadInt32(28828) <> 0, EmbeddedResource.ReadInt32(28832) <> 0, EmbeddedResource.ReadInt32(28836) <> 0, EmbeddedResource.ReadInt32(28840) <> 0))
        Values.Add(StringTable.ReadString(93499), client.GetMIBValue(ipAddress, StringTable.ReadString(93542), community, timeout, EmbeddedResource.ReadInt32(28844) <> 0, EmbeddedResource.ReadInt32(28848) <> 0, EmbeddedResource.ReadInt32(28852) <> 0, EmbeddedResource.ReadInt32(28856) <> 0))
        Values.Add(StringTable.ReadString(93609), client.GetMIBValue(ipAddress, StringTable.ReadString(93650), community, timeout, EmbeddedResource.ReadInt32(28860) <> 0, EmbeddedResource.ReadInt32(28864) <> 0, EmbeddedResource.ReadInt32(28868) <> 0, EmbeddedResource.ReadInt32(28872) <> 0))
        Values.Add(StringTable.ReadString(93717), client.GetMIBValue(ipAddress, StringTable.ReadString(93764), community, timeout, EmbeddedResource.ReadInt32(28876) <> 0, EmbeddedResource.ReadInt32(28880) <> 0, EmbeddedResource.ReadInt32(28884) <> 0, EmbeddedResource.ReadInt32(28888) <> 0))
        Values.Add(StringTable.ReadString(93831), client.GetMIBValue(ipAddress, StringTable.ReadString(93876), community, timeout, EmbeddedResource.ReadInt32(28892) <> 0, EmbeddedResource.ReadInt32(28896) <> 0, EmbeddedResource.ReadInt32(28900) <> 0, EmbeddedResource.ReadInt32(28904) <> 0))
        Values.Add(StringTable.ReadString(93943), client.GetMIBValue(ipAddress, StringTable.ReadString(93990), community, timeout, EmbeddedResource.ReadInt32(28908) <> 0, EmbeddedResource.ReadInt32(28912) <> 0, EmbeddedResource.ReadInt32(28916) <> 0, EmbeddedResource.ReadInt32(28920) <> 0))
        Values.Add(StringTable.ReadString(94057), client.GetMIBValue(ipAddress, StringTable.ReadString(94102), community, timeout, EmbeddedResource.ReadInt32(28924) <> 0, EmbeddedResource.ReadInt32(28928) <> 0, EmbeddedResource.ReadInt32(28932) <> 0, EmbeddedResource.ReadInt32(28936) <> 0))
        ' An exception thrown inside GetMIBValue also ends the constructor, leaving the later
        ' entries unread.
        Values.Add(StringTable.ReadString(27700), client.GetMIBValue(ipAddress, StringTable.ReadString(94169), community, timeout, EmbeddedResource.ReadInt32(28940) <> 0, EmbeddedResource.ReadInt32(28944) <> 0, EmbeddedResource.ReadInt32(28948) <> 0, EmbeddedResource.ReadInt32(28952) <> 0))
        Values.Add(StringTable.ReadString(94236), client.GetMIBValue(ipAddress, StringTable.ReadString(94263), community, timeout, EmbeddedResource.ReadInt32(28956) <> 0, EmbeddedResource.ReadInt32(28960) <> 0, EmbeddedResource.ReadInt32(28964) <> 0, EmbeddedResource.ReadInt32(28968) <> 0))
        ' Last of the thirteen entries: 28780 plus 12 times 16 gives 28972, so the flag block ends
        ' at 28984.
        Values.Add(StringTable.ReadString(5939), client.GetMIBValue(ipAddress, StringTable.ReadString(94330), community, timeout, EmbeddedResource.ReadInt32(28972) <> 0, EmbeddedResource.ReadInt32(28976) <> 0, EmbeddedResource.ReadInt32(28980) <> 0, EmbeddedResource.ReadInt32(28984) <> 0))

    End Sub


End Class
