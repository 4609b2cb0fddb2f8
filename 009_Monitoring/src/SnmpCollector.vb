''' <summary>
''' Queries fourteen SNMP values from one device during construction and caches each one in the base
''' class's ResultCache under a looked-up key. Each query sends the same address, community and
''' timeout to the supplied ISnmpClient, together with its own object identifier and four flags read
''' from stored integers. Every raw reply passes through ExtractValue before it is cached, so the
''' cache holds trimmed values rather than full replies. The queries run one after another in the
''' constructor, so an exception from any one of them propagates out and no object is created.
''' </summary>
Friend Class SnmpCollector : Inherits SnmpScanner

#Region "Constructor"
    Public Sub New(ipAddress As String, community As String,
                   timeout As Int32, ByRef client As ISnmpClient)

        ' VB requires MyBase.New to be the first statement, so the base class is set up with the
        ' client before any value is added to ResultCache. The client is passed ByRef but is only
        ' read here.
        MyBase.New(client)

        'Fill up the hash table with the OID and its Value
        ResultCache.Add(StringTable.ReadString(94397), ExtractValue( _
            client.GetMIBValue(ipAddress, StringTable.ReadString(94402), community, timeout, _
                               EmbeddedResource.ReadInt32(29004) <> 0, EmbeddedResource.ReadInt32(29008) <> 0, _
                               EmbeddedResource.ReadInt32(29012) <> 0, EmbeddedResource.ReadInt32(29016) <> 0)))
        ' Every Add uses a different looked-up key; a hash table Add rejects a key that is already
        ' present, so two equal keys would stop construction at the second one.
        ResultCache.Add(StringTable.ReadString(94469), ExtractValue( _
            client.GetMIBValue(ipAddress, StringTable.ReadString(94476), community, timeout, _
                               EmbeddedResource.ReadInt32(29020) <> 0, EmbeddedResource.ReadInt32(29024) <> 0, _
                               EmbeddedResource.ReadInt32(29028) <> 0, EmbeddedResource.ReadInt32(29032) <> 0)))
        ResultCache.Add(StringTable.ReadString(94543), ExtractValue( _
            client.GetMIBValue(ipAddress, StringTable.ReadString(94550), community, timeout, _
                               EmbeddedResource.ReadInt32(29036) <> 0, EmbeddedResource.ReadInt32(29040) <> 0, _
                               EmbeddedResource.ReadInt32(29044) <> 0, EmbeddedResource.ReadInt32(29048) <> 0)))
        ResultCache.Add(StringTable.ReadString(94617), ExtractValue( _
            client.GetMIBValue(ipAddress, StringTable.ReadString(94628), community, timeout, _
                               EmbeddedResource.ReadInt32(29052) <> 0, EmbeddedResource.ReadInt32(29056) <> 0, _
                               EmbeddedResource.ReadInt32(29060) <> 0, EmbeddedResource.ReadInt32(29064) <> 0)))
        ResultCache.Add(StringTable.ReadString(94695), ExtractValue( _
            client.GetMIBValue(ipAddress, StringTable.ReadString(94708), community, timeout, _
                               EmbeddedResource.ReadInt32(29068) <> 0, EmbeddedResource.ReadInt32(29072) <> 0, _
                               EmbeddedResource.ReadInt32(29076) <> 0, EmbeddedResource.ReadInt32(29080) <> 0)))
        ResultCache.Add(StringTable.ReadString(94775), ExtractValue( _
            client.GetMIBValue(ipAddress, StringTable.ReadString(94784), community, timeout, _
                               EmbeddedResource.ReadInt32(29084) <> 0, EmbeddedResource.ReadInt32(29088) <> 0, _
                               EmbeddedResource.ReadInt32(29092) <> 0, EmbeddedResource.ReadInt32(29096) <> 0)))
        ResultCache.Add(StringTable.ReadString(94851), ExtractValue( _
            client.GetMIBValue(ipAddress, StringTable.ReadString(94860), community, timeout, _
                               EmbeddedResource.ReadInt32(29100) <> 0, EmbeddedResource.ReadInt32(29104) <> 0, _
                               EmbeddedResource.ReadInt32(29108) <> 0, EmbeddedResource.ReadInt32(29112) <> 0)))
        ResultCache.Add(StringTable.ReadString(94927), ExtractValue( _
            client.GetMIBValue(ipAddress, StringTable.ReadString(94938), community, timeout, _
                               EmbeddedResource.ReadInt32(29116) <> 0, EmbeddedResource.ReadInt32(29120) <> 0, _
                               EmbeddedResource.ReadInt32(29124) <> 0, EmbeddedResource.ReadInt32(29128) <> 0)))
        ResultCache.Add(StringTable.ReadString(95005), ExtractValue( _
            client.GetMIBValue(ipAddress, StringTable.ReadString(95014), community, timeout, _
                               EmbeddedResource.ReadInt32(29132) <> 0, EmbeddedResource.ReadInt32(29136) <> 0, _
                               EmbeddedResource.ReadInt32(29140) <> 0, EmbeddedResource.ReadInt32(29144) <> 0)))
        ResultCache.Add(StringTable.ReadString(95081), ExtractValue( _
            client.GetMIBValue(ipAddress, StringTable.ReadString(95088), community, timeout, _
                               EmbeddedResource.ReadInt32(29148) <> 0, EmbeddedResource.ReadInt32(29152) <> 0, _
                               EmbeddedResource.ReadInt32(29156) <> 0, EmbeddedResource.ReadInt32(29160) <> 0)))
        ResultCache.Add(StringTable.ReadString(95155), ExtractValue( _
            client.GetMIBValue(ipAddress, StringTable.ReadString(95160), community, timeout, _
                               EmbeddedResource.ReadInt32(29164) <> 0, EmbeddedResource.ReadInt32(29168) <> 0, _
                               EmbeddedResource.ReadInt32(29172) <> 0, EmbeddedResource.ReadInt32(29176) <> 0)))
        ResultCache.Add(StringTable.ReadString(95227), ExtractValue( _
            client.GetMIBValue(ipAddress, StringTable.ReadString(95234), community, timeout, _
                               EmbeddedResource.ReadInt32(29180) <> 0, EmbeddedResource.ReadInt32(29184) <> 0, _
                               EmbeddedResource.ReadInt32(29188) <> 0, EmbeddedResource.ReadInt32(29192) <> 0)))
        ' The final two entries follow the same pattern: one GetMIBValue call per key, with its
        ' own four stored flags, then ExtractValue before caching.
        ResultCache.Add(StringTable.ReadString(21991), ExtractValue( _
            client.GetMIBValue(ipAddress, StringTable.ReadString(95293), community, timeout, _
                               EmbeddedResource.ReadInt32(29196) <> 0, EmbeddedResource.ReadInt32(29200) <> 0, _
                               EmbeddedResource.ReadInt32(29204) <> 0, EmbeddedResource.ReadInt32(29208) <> 0)))
        ResultCache.Add(StringTable.ReadString(21915), ExtractValue( _
            client.GetMIBValue(ipAddress, StringTable.ReadString(95370), community, timeout, _
                               EmbeddedResource.ReadInt32(29212) <> 0, EmbeddedResource.ReadInt32(29216) <> 0, _
                               EmbeddedResource.ReadInt32(29220) <> 0, EmbeddedResource.ReadInt32(29224) <> 0)))

    End Sub

    ''' <summary>
    ''' Returns the reply unchanged unless it contains a marker substring. Otherwise it splits the
    ''' reply on a single separator character, keeps one piece, and removes a second looked-up
    ''' substring from that piece. A Nothing reply would throw at Contains.
    ''' </summary>
    Private Function ExtractValue(value As String) As String

        'Check cvalue has garbadge info
        If Not value.Contains(StringTable.ReadString(4609)) Then Return value

        'Filter the garbadge info, getting only value
        Dim separators As Char() = New Char(EmbeddedResource.ReadInt32(28988) - 1) {}
        ' The array length and the slot that receives the separator both come from stored
        ' integers. A stored length of 1 gives a one-slot array, so the slot index must then be 0.
        ' Any slot left unset holds Chr(0), which Split also treats as a separator.
        separators(EmbeddedResource.ReadInt32(28992)) = ChrW(EmbeddedResource.ReadInt32(28996))
        ' The kept index must be smaller than the number of pieces Split returns; a reply with too
        ' few separators throws IndexOutOfRangeException back into the constructor. Replace
        ' removes every occurrence of the substring, not only the first.
        value = value.Split(separators)(EmbeddedResource.ReadInt32(29000)).Replace(StringTable.ReadString(56720), "")

        Return value
    End Function
#End Region

End Class
