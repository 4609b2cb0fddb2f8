''' <summary>
''' Classifies a device by reading the standard SNMP system description object and maps the result
''' onto CanonDeviceType, either as a value or as its enum member name.
''' </summary>
Friend Class DeviceTypeDetector
    ''' <summary>
    ''' Enumerates the different generations of canon devices
    ''' </summary>
    Public Enum CanonDeviceType
        Canon
        CanonWithEFI
        Unknown
    End Enum
    Public Shared Function DetectDeviceType(ByVal IP_Address As String, ByVal CommunityString As String, ByVal SNMPVersion As Integer, ByRef IXMEBEX4SNMP As ISnmpClient) As CanonDeviceType
        Dim data As String = IXMEBEX4SNMP.GetMIBValue(IP_Address, "1.3.6.1.2.1.1.1.0", CommunityString, SNMPVersion, EmbeddedResource.ReadInt32(2132) <> 0, EmbeddedResource.ReadInt32(2136) <> 0, EmbeddedResource.ReadInt32(2140) <> 0, EmbeddedResource.ReadInt32(2144) <> 0)
        ' No reply gives Unknown, an empty reply gives Canon, the exact text "Canon.Inc" gives
        ' CanonWithEFI, and any other text also gives Unknown.
        Return If(data Is Nothing, CanonDeviceType.Unknown, If(data = String.Empty, CanonDeviceType.Canon, If(data = "Canon.Inc", CanonDeviceType.CanonWithEFI, CanonDeviceType.Unknown)))
    End Function
    Public Shared Function GetDeviceTypeName(ByVal IP_Address As String, ByVal CommunityString As String, ByVal SNMPVersion As Integer, ByRef IXMEBEX4SNMP As ISnmpClient) As String
        Return [Enum].GetName(GetType(CanonDeviceType), DetectDeviceType(IP_Address, CommunityString, SNMPVersion, IXMEBEX4SNMP))
    End Function
End Class
