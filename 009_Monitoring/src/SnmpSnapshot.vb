''' <summary>
''' Reads five SNMP values from one device in its constructor and exposes them in the public Values
''' dictionary, each under a looked-up key. Unlike SnmpCollector, the replies are stored exactly as
''' GetMIBValue returns them, with no ExtractValue step, in a dictionary this class owns.
''' </summary>
Friend Class SnmpSnapshot

#Region "Variables and properties"
    ''' <summary>
    ''' Assigned in the constructor, so it is not Nothing after construction unless a caller later
    ''' reassigns this public field.
    ''' </summary>
    Public Values As Dictionary(Of String, String)
#End Region

#Region "Constructor"
    Public Sub New(ipAddress As String, community As String,
                   timeout As Int32, ByRef client As ISnmpClient)

        'Declare List to hold the OID 
        Values = New Dictionary(Of String, String)
        ' Dictionary.Add throws ArgumentException on a repeated key, so the five looked-up keys
        ' must differ. A failing query also aborts construction.
        Values.Add(StringTable.ReadString(95584), client.GetMIBValue(ipAddress, StringTable.ReadString(95607), community, timeout, EmbeddedResource.ReadInt32(29244) <> 0, _
                   EmbeddedResource.ReadInt32(29248) <> 0, EmbeddedResource.ReadInt32(29252) <> 0, EmbeddedResource.ReadInt32(29256) <> 0))
        Values.Add(StringTable.ReadString(95684), client.GetMIBValue(ipAddress, StringTable.ReadString(95709), community, timeout, EmbeddedResource.ReadInt32(29260) <> 0, _
                   EmbeddedResource.ReadInt32(29264) <> 0, EmbeddedResource.ReadInt32(29268) <> 0, EmbeddedResource.ReadInt32(29272) <> 0))
        Values.Add(StringTable.ReadString(95786), client.GetMIBValue(ipAddress, StringTable.ReadString(95809), community, timeout, EmbeddedResource.ReadInt32(29276) <> 0, _
                   EmbeddedResource.ReadInt32(29280) <> 0, EmbeddedResource.ReadInt32(29284) <> 0, EmbeddedResource.ReadInt32(29288) <> 0))
        Values.Add(StringTable.ReadString(95886), client.GetMIBValue(ipAddress, StringTable.ReadString(95909), community, timeout, EmbeddedResource.ReadInt32(29292) <> 0, _
                   EmbeddedResource.ReadInt32(29296) <> 0, EmbeddedResource.ReadInt32(29300) <> 0, EmbeddedResource.ReadInt32(29304) <> 0))
        Values.Add(StringTable.ReadString(95986), client.GetMIBValue(ipAddress, StringTable.ReadString(96009), community, timeout, EmbeddedResource.ReadInt32(29308) <> 0, _
                   EmbeddedResource.ReadInt32(29312) <> 0, EmbeddedResource.ReadInt32(29316) <> 0, EmbeddedResource.ReadInt32(29320) <> 0))
    End Sub
#End Region

End Class
