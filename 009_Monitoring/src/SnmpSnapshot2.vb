' Reads two MIB values from one device through the given SNMP client when constructed, storing
' each in Values under a key from the string table.
Imports IXMEBEX.Edge.Engine
Friend Class SnmpSnapshot2
	''' <summary>
	''' Dictionary.Add throws ArgumentException if both string-table keys are equal.
	''' </summary>
	Public Values As New Dictionary(Of String, String)

	Sub New(ByVal ipAddress As String, ByVal community As String, ByVal port As Integer, ByRef snmp As ISnmpClient)
		' Each of the four flags is true when its stored integer is nonzero.
		Values.Add(StringTable.ReadString(5766), snmp.GetMIBValue(ipAddress, StringTable.ReadString(53121), community, port, EmbeddedResource.ReadInt32(28328) <> 0, EmbeddedResource.ReadInt32(28332) <> 0, EmbeddedResource.ReadInt32(28336) <> 0, EmbeddedResource.ReadInt32(28340) <> 0))
		Values.Add(StringTable.ReadString(5727), snmp.GetMIBValue(ipAddress, StringTable.ReadString(53044), community, port, EmbeddedResource.ReadInt32(28344) <> 0, EmbeddedResource.ReadInt32(28348) <> 0, EmbeddedResource.ReadInt32(28352) <> 0, EmbeddedResource.ReadInt32(28356) <> 0))
	End Sub
End Class
