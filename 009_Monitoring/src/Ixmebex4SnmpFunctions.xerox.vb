''' <summary>
''' Reads four SNMP values through the shared client and stores them in ResultCache, all from the
''' constructor. The first value is converted to a decimal, divided twice, rounded and stored with a
''' suffix, but only when it passes the comparison. The other three are stored exactly as returned.
''' </summary>
Friend Class SnmpDecimalReader
    Inherits SnmpScanner

    Public Sub New(ByVal address As String, ByVal community As String, ByVal port As Integer, ByRef client As ISnmpClient)
        MyBase.New(client)
        Dim LEDGree As Decimal = Support.TextHelper.ConvertToDecimalCommon(client.GetMIBValue(address, StringTable.ReadString(101965), community, port, EmbeddedResource.ReadInt32(30848) <> 0, EmbeddedResource.ReadInt32(30852) <> 0, EmbeddedResource.ReadInt32(30856) <> 0, EmbeddedResource.ReadInt32(30860) <> 0))
        ' Decimal.Compare returns only -1, 0 or 1, so the embedded threshold alone decides this
        ' test. When the test fails, no entry is written under the converted value's key.
        If Decimal.Compare(LEDGree, Decimal.Zero) > EmbeddedResource.ReadInt32(30864) Then
            ' Both divisions run in Decimal, applying the embedded divisors one after the other
            ' before rounding.
            LEDGree = LEDGree / EmbeddedResource.ReadInt32(30868) / EmbeddedResource.ReadInt32(30872)
            LEDGree = Decimal.Round(LEDGree, EmbeddedResource.ReadInt32(30876))
            ResultCache.Add(StringTable.ReadString(102026), LEDGree & StringTable.ReadString(102041))
        End If

        ' Unlike the first value, these three are cached with no check on what GetMIBValue
        ' returns.
        ResultCache.Add(StringTable.ReadString(102046), client.GetMIBValue(address, StringTable.ReadString(102063), community, port, EmbeddedResource.ReadInt32(30880) <> 0, EmbeddedResource.ReadInt32(30884) <> 0, EmbeddedResource.ReadInt32(30888) <> 0, EmbeddedResource.ReadInt32(30892) <> 0))
        ResultCache.Add(StringTable.ReadString(102124), client.GetMIBValue(address, StringTable.ReadString(102143), community, port, EmbeddedResource.ReadInt32(30896) <> 0, EmbeddedResource.ReadInt32(30900) <> 0, EmbeddedResource.ReadInt32(30904) <> 0, EmbeddedResource.ReadInt32(30908) <> 0))
        ResultCache.Add(StringTable.ReadString(102206), client.GetMIBValue(address, StringTable.ReadString(102225), community, port, EmbeddedResource.ReadInt32(30912) <> 0, EmbeddedResource.ReadInt32(30916) <> 0, EmbeddedResource.ReadInt32(30920) <> 0, EmbeddedResource.ReadInt32(30924) <> 0))
    End Sub
End Class
