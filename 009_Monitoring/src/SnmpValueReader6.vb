''' <summary>
''' Reads one MIB value with a single GetMIBValue call in the constructor, passing a table-read path
''' and four stored flags. It keeps the result, and Value returns it unchanged.
''' </summary>
Friend Class SnmpValueReader6

  Private _value As String

  Public Sub New(ByVal host As String, ByVal community As String, ByVal port As Integer, ByRef snmpClient As ISnmpClient)

    Me._value = snmpClient.GetMIBValue(host, StringTable.ReadString(67623), community, port, EmbeddedResource.ReadInt32(22344) <> 0, EmbeddedResource.ReadInt32(22348) <> 0, EmbeddedResource.ReadInt32(22352) <> 0, EmbeddedResource.ReadInt32(22356) <> 0)
  End Sub

  Public ReadOnly Property Value() As String
    Get
      Return Me._value

    End Get
  End Property
End Class
