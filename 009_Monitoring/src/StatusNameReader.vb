' Reads two integer status codes from a device over SNMP, both under one OID base. Each code is
' translated into a name through a code-to-name table that FillStatusNames builds before either
' read. A translated name is stored in the inherited ResultCache under its own key. Codes absent
' from the table are skipped, and any exception clears the cache.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Friend Class StatusNameReader
    Inherits SnmpScanner

    Private Shared statusCode1 As Integer
    Private Shared statusCode2 As Integer
    Private Shared statusCode3 As Integer
    Private Shared statusCode4 As Integer
    Private Shared statusCode5 As Integer
    Private Shared statusCode6 As Integer
    Private Shared statusCode7 As Integer
    Private Shared statusCode8 As Integer
    Private Shared statusCode9 As Integer
    Private Shared statusCode10 As Integer
    Private Shared statusCode11 As Integer

    Private statusNames As Dictionary(Of Integer, String)

    Public Sub New(ip As String, snmpReadCommunity As String, snmpRetries As Integer, ByRef client As ISnmpClient)
        MyBase.New(client)

        Try
            FillStatusNames()

            Dim firstCode, secondCode As Integer
            Dim oidBase As String = StringTable.ReadString(74045)

            ' If TryParse fails, firstCode is left at 0, so the lookup below still runs; a name is
            ' stored only when 0 is one of the table's codes.
            Dim firstParsed As Boolean = Integer.TryParse(client.GetMIBValue(ip, oidBase & StringTable.ReadString(12216), snmpReadCommunity, snmpRetries, EmbeddedResource.ReadInt32(23312) <> 0, EmbeddedResource.ReadInt32(23316) <> 0, EmbeddedResource.ReadInt32(23320) <> 0, EmbeddedResource.ReadInt32(23324) <> 0), firstCode)
            If statusNames.ContainsKey(firstCode) Then
                ResultCache.Add(StringTable.ReadString(74112), statusNames(firstCode))
            End If

            ' This second read is independent of the first, so an unmatched first code does not
            ' prevent storing a second name.
            Dim secondParsed As Boolean = Integer.TryParse(client.GetMIBValue(ip, oidBase & StringTable.ReadString(63551), snmpReadCommunity, snmpRetries, EmbeddedResource.ReadInt32(23328) <> 0, EmbeddedResource.ReadInt32(23332) <> 0, EmbeddedResource.ReadInt32(23336) <> 0, EmbeddedResource.ReadInt32(23340) <> 0), secondCode)
            If statusNames.ContainsKey(secondCode) Then
                ResultCache.Add(StringTable.ReadString(74141), statusNames(secondCode))
            End If
        Catch ex As Exception
            ' Replacing the cache also discards a first name already stored when the second read
            ' or its Add fails.
            ResultCache = New Dictionary(Of String, String)
        End Try

    End Sub

    Private Sub FillStatusNames()
        ' The table is recreated per instance. Add throws if two configured codes are equal, and
        ' the constructor's Catch turns that into an empty cache.
        statusNames = New Dictionary(Of Integer, String)
        statusNames.Add(EmbeddedResource.ReadInt32(23268), StringTable.ReadString(73886))
        statusNames.Add(EmbeddedResource.ReadInt32(23272), StringTable.ReadString(73897))
        statusNames.Add(EmbeddedResource.ReadInt32(23276), StringTable.ReadString(73908))
        statusNames.Add(EmbeddedResource.ReadInt32(23280), StringTable.ReadString(73923))
        statusNames.Add(EmbeddedResource.ReadInt32(23284), StringTable.ReadString(73940))
        statusNames.Add(EmbeddedResource.ReadInt32(23288), StringTable.ReadString(73951))
        statusNames.Add(EmbeddedResource.ReadInt32(23292), StringTable.ReadString(73968))
        statusNames.Add(EmbeddedResource.ReadInt32(23296), StringTable.ReadString(73985))
        statusNames.Add(EmbeddedResource.ReadInt32(23300), StringTable.ReadString(74000))
        statusNames.Add(EmbeddedResource.ReadInt32(23304), StringTable.ReadString(74019))
        statusNames.Add(EmbeddedResource.ReadInt32(23308), StringTable.ReadString(74034))
    End Sub

End Class
