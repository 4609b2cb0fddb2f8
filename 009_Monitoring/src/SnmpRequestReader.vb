''' <summary>
''' Queries one device for two SNMP values while being constructed, passing the client on to
''' SnmpScanner, and stores each reply, folded to a canonical form by Status_Management, in the
''' inherited ResultCache under a key read from StringTable.
''' </summary>
Friend Class SnmpRequestReader
    Inherits SnmpScanner

    Public Sub New(ipAddress As String, community As String, timeout As Integer, ByRef client As ISnmpClient)

        MyBase.New(client)

        ' Each of the four Boolean arguments is True when its EmbeddedResource integer is nonzero;
        ' the second query reads the next four offsets, 28764 to 28776.
        ResultCache.Add(StringTable.ReadString(92931), Status_Management(client.GetMIBValue(ipAddress, StringTable.ReadString(92956), community, timeout, EmbeddedResource.ReadInt32(28748) <> 0, EmbeddedResource.ReadInt32(28752) <> 0, EmbeddedResource.ReadInt32(28756) <> 0, EmbeddedResource.ReadInt32(28760) <> 0)))
        ResultCache.Add(StringTable.ReadString(93033), Status_Management(client.GetMIBValue(ipAddress, StringTable.ReadString(93066), community, timeout, EmbeddedResource.ReadInt32(28764) <> 0, EmbeddedResource.ReadInt32(28768) <> 0, EmbeddedResource.ReadInt32(28772) <> 0, EmbeddedResource.ReadInt32(28776) <> 0)))

    End Sub

    ''' <summary>
    ''' Trims and upper-cases the reply, then folds four accepted spellings onto two canonical
    ''' results; Nothing, or any other text, gives Nothing, and that Nothing is still cached.
    ''' </summary>
    Private Function Status_Management(Value As String) As String
        If Value Is Nothing Then Return Nothing
        If Value.Trim.ToUpper = StringTable.ReadString(35357) Then Return StringTable.ReadString(35357)
        If Value.Trim.ToUpper = StringTable.ReadString(35346) Then Return StringTable.ReadString(35346)
        If Value.Trim.ToUpper = StringTable.ReadString(92919) Then Return StringTable.ReadString(35357)
        If Value.Trim.ToUpper = StringTable.ReadString(92926) Then Return StringTable.ReadString(35346)
        Return Nothing
    End Function

End Class
