' Reads a fixed set of thirteen meter values from one SNMP host when the object is constructed,
' and keeps them in a dictionary for later lookup. Each query goes through the supplied
' ISnmpClient with the caller's host, community and version passed unchanged. The query identifier
' comes from StringTable and the boolean options come from EmbeddedResource. Each raw result is
' converted to a PFDataValue and stored under its own StringTable key. No reads happen after
' construction, so the stored values reflect the host only at the moment the object was created.
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Friend Class SnmpMeterReader4

    ''' <summary>
    ''' Filled only by the constructor. ReadOnly stops the reference from being replaced, but
    ''' because the field is Public, callers can still add, remove or change entries. Lookups must
    ''' use the same StringTable strings that were used as keys.
    ''' </summary>
    Public ReadOnly _meterValues As Dictionary(Of String, PFDataValue)

    Public Sub New(ByVal host As String, ByVal community As String, ByVal version As Integer, ByRef snmpClient As ISnmpClient)

        ' Created before any query so that each Add below has a target. The queries run one after
        ' another in source order, and an exception from any of them ends construction without
        ' returning an object.
        _meterValues = New Dictionary(Of String, PFDataValue)
        ' Each entry uses five consecutive Int32 slots from EmbeddedResource, four bytes apart,
        ' and treats any nonzero value as True. Here 24932, 24936, 24940 and 24944 go to
        ' GetMIBValue, and 24948 goes to CreateMeterFromString, so the next entry starts at 24952.
        _meterValues.Add(StringTable.ReadString(88), PFDataValue.CreateMeterFromString(snmpClient.GetMIBValue(host, StringTable.ReadString(81299), community, version, EmbeddedResource.ReadInt32(24932) <> 0, EmbeddedResource.ReadInt32(24936) <> 0, EmbeddedResource.ReadInt32(24940) <> 0, EmbeddedResource.ReadInt32(24944) <> 0), EmbeddedResource.ReadInt32(24948) <> 0))
        ' Dictionary.Add throws ArgumentException when the key is already present, so every
        ' StringTable key read in this constructor must differ from the others.
        _meterValues.Add(StringTable.ReadString(107), PFDataValue.CreateMeterFromString(snmpClient.GetMIBValue(host, StringTable.ReadString(81350), community, version, EmbeddedResource.ReadInt32(24952) <> 0, EmbeddedResource.ReadInt32(24956) <> 0, EmbeddedResource.ReadInt32(24960) <> 0, EmbeddedResource.ReadInt32(24964) <> 0), EmbeddedResource.ReadInt32(24968) <> 0))
        _meterValues.Add(StringTable.ReadString(134), PFDataValue.CreateMeterFromString(snmpClient.GetMIBValue(host, StringTable.ReadString(52631), community, version, EmbeddedResource.ReadInt32(24972) <> 0, EmbeddedResource.ReadInt32(24976) <> 0, EmbeddedResource.ReadInt32(24980) <> 0, EmbeddedResource.ReadInt32(24984) <> 0), EmbeddedResource.ReadInt32(24988) <> 0))
        _meterValues.Add(StringTable.ReadString(49070), PFDataValue.CreateMeterFromString(snmpClient.GetMIBValue(host, StringTable.ReadString(81401), community, version, EmbeddedResource.ReadInt32(24992) <> 0, EmbeddedResource.ReadInt32(24996) <> 0, EmbeddedResource.ReadInt32(25000) <> 0, EmbeddedResource.ReadInt32(25004) <> 0), EmbeddedResource.ReadInt32(25008) <> 0))
        _meterValues.Add(StringTable.ReadString(49053), PFDataValue.CreateMeterFromString(snmpClient.GetMIBValue(host, StringTable.ReadString(81452), community, version, EmbeddedResource.ReadInt32(25012) <> 0, EmbeddedResource.ReadInt32(25016) <> 0, EmbeddedResource.ReadInt32(25020) <> 0, EmbeddedResource.ReadInt32(25024) <> 0), EmbeddedResource.ReadInt32(25028) <> 0))
        _meterValues.Add(StringTable.ReadString(27956), PFDataValue.CreateMeterFromString(snmpClient.GetMIBValue(host, StringTable.ReadString(81503), community, version, EmbeddedResource.ReadInt32(25032) <> 0, EmbeddedResource.ReadInt32(25036) <> 0, EmbeddedResource.ReadInt32(25040) <> 0, EmbeddedResource.ReadInt32(25044) <> 0), EmbeddedResource.ReadInt32(25048) <> 0))
        _meterValues.Add(StringTable.ReadString(27833), PFDataValue.CreateMeterFromString(snmpClient.GetMIBValue(host, StringTable.ReadString(81554), community, version, EmbeddedResource.ReadInt32(25052) <> 0, EmbeddedResource.ReadInt32(25056) <> 0, EmbeddedResource.ReadInt32(25060) <> 0, EmbeddedResource.ReadInt32(25064) <> 0), EmbeddedResource.ReadInt32(25068) <> 0))
        _meterValues.Add(StringTable.ReadString(27382), PFDataValue.CreateMeterFromString(snmpClient.GetMIBValue(host, StringTable.ReadString(81605), community, version, EmbeddedResource.ReadInt32(25072) <> 0, EmbeddedResource.ReadInt32(25076) <> 0, EmbeddedResource.ReadInt32(25080) <> 0, EmbeddedResource.ReadInt32(25084) <> 0), EmbeddedResource.ReadInt32(25088) <> 0))
        _meterValues.Add(StringTable.ReadString(27799), PFDataValue.CreateMeterFromString(snmpClient.GetMIBValue(host, StringTable.ReadString(81656), community, version, EmbeddedResource.ReadInt32(25092) <> 0, EmbeddedResource.ReadInt32(25096) <> 0, EmbeddedResource.ReadInt32(25100) <> 0, EmbeddedResource.ReadInt32(25104) <> 0), EmbeddedResource.ReadInt32(25108) <> 0))
        _meterValues.Add(StringTable.ReadString(27512), PFDataValue.CreateMeterFromString(snmpClient.GetMIBValue(host, StringTable.ReadString(81707), community, version, EmbeddedResource.ReadInt32(25112) <> 0, EmbeddedResource.ReadInt32(25116) <> 0, EmbeddedResource.ReadInt32(25120) <> 0, EmbeddedResource.ReadInt32(25124) <> 0), EmbeddedResource.ReadInt32(25128) <> 0))
        ' The slot block advances by 20 per entry, which gives 25132 through 25148 for this one.
        ' An entry that is added or moved must keep to that pattern.
        _meterValues.Add(StringTable.ReadString(81760), PFDataValue.CreateMeterFromString(snmpClient.GetMIBValue(host, StringTable.ReadString(81793), community, version, EmbeddedResource.ReadInt32(25132) <> 0, EmbeddedResource.ReadInt32(25136) <> 0, EmbeddedResource.ReadInt32(25140) <> 0, EmbeddedResource.ReadInt32(25144) <> 0), EmbeddedResource.ReadInt32(25148) <> 0))
        _meterValues.Add(StringTable.ReadString(81846), PFDataValue.CreateMeterFromString(snmpClient.GetMIBValue(host, StringTable.ReadString(81877), community, version, EmbeddedResource.ReadInt32(25152) <> 0, EmbeddedResource.ReadInt32(25156) <> 0, EmbeddedResource.ReadInt32(25160) <> 0, EmbeddedResource.ReadInt32(25164) <> 0), EmbeddedResource.ReadInt32(25168) <> 0))
        ' Last of the thirteen entries, reading flags 25172 through 25188. Once the constructor
        ' returns, the dictionary holds exactly these thirteen keys.
        _meterValues.Add(StringTable.ReadString(81930), PFDataValue.CreateMeterFromString(snmpClient.GetMIBValue(host, StringTable.ReadString(81955), community, version, EmbeddedResource.ReadInt32(25172) <> 0, EmbeddedResource.ReadInt32(25176) <> 0, EmbeddedResource.ReadInt32(25180) <> 0, EmbeddedResource.ReadInt32(25184) <> 0), EmbeddedResource.ReadInt32(25188) <> 0))

    End Sub

End Class
