' Reads one integer from a device over SNMP through the supplied client and, for each named bit
' mask, stores one of two result strings in the inherited ResultCache. The choice depends on
' whether the masked value exceeds a configured threshold. FillFlagBits must build the mask table
' before the loop reads it, and any exception leaves the cache empty.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Friend Class FlagStatusReader
    Inherits SnmpScanner

    Private Shared flagValue1 As Integer
    Private Shared flagValue2 As Integer
    Private Shared flagValue3 As Integer
    Private Shared flagValue4 As Integer
    Private Shared flagValue5 As Integer
    Private Shared flagValue6 As Integer
    Private Shared flagValue7 As Integer

    Private flagBits As Dictionary(Of String, Integer)

    Public Sub New(ip As String, snmpReadCommunity As String, snmpRetries As Integer, ByRef client As ISnmpClient)
        MyBase.New(client)

        Try
            Dim rawValue As Integer
            ' If the reply does not parse as an integer, no entries are added and the mask table
            ' is not built.
            If Integer.TryParse(client.GetMIBValue(ip, StringTable.ReadString(73804), snmpReadCommunity, snmpRetries, EmbeddedResource.ReadInt32(23248) <> 0, EmbeddedResource.ReadInt32(23252) <> 0, EmbeddedResource.ReadInt32(23256) <> 0, EmbeddedResource.ReadInt32(23260) <> 0), rawValue) Then

                FillFlagBits()

                For Each flag As KeyValuePair(Of String, Integer) In flagBits
                    ' Both sides are widened to Long and masked with &HFFFFFFFF, so the comparison
                    ' treats 32-bit values as unsigned: a masked result of &H80000000 compares as
                    ' 2147483648, not as a negative number.
                    ResultCache.Add(StringTable.ReadString(73867) & flag.Key, If((CLng(flag.Value And rawValue) And &HFFFFFFFFL) > (CLng(EmbeddedResource.ReadInt32(23264)) And &HFFFFFFFFL), StringTable.ReadString(35357), StringTable.ReadString(35346)))
                Next

            End If
        Catch ex As Exception
            ' Any failure, including a duplicate key in Add, discards partial results by replacing
            ' the cache with an empty dictionary.
            ResultCache = New Dictionary(Of String, String)
        End Try

    End Sub

    Private Sub FillFlagBits()
        ' The table is rebuilt per instance, and Add throws if two names read back equal.
        flagBits = New Dictionary(Of String, Integer)
        flagBits.Add(StringTable.ReadString(59978), EmbeddedResource.ReadInt32(23220))
        flagBits.Add(StringTable.ReadString(73771), EmbeddedResource.ReadInt32(23224))
        flagBits.Add(StringTable.ReadString(27956), EmbeddedResource.ReadInt32(23228))
        flagBits.Add(StringTable.ReadString(21991), EmbeddedResource.ReadInt32(23232))
        flagBits.Add(StringTable.ReadString(47936), EmbeddedResource.ReadInt32(23236))
        flagBits.Add(StringTable.ReadString(73780), EmbeddedResource.ReadInt32(23240))
        flagBits.Add(StringTable.ReadString(73793), EmbeddedResource.ReadInt32(23244))
    End Sub

End Class
