' Queries one device value and parses it as an integer. If the number equals either of two
' configured numbers, the text tied to that number is cached under a fixed key. Any other number
' stores nothing.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

''' <summary>
''' Reads a numeric state and stores the text that belongs to it.
''' </summary>
Friend Class IntStateReader
    Inherits SnmpScanner

    Public Sub New(ByVal CAPI_IPAddress As String, ByVal CAPI_Community As String, ByVal CAPI_SNMP_Version As Integer, ByRef oIXMEBEX_snmp As ISnmpClient)
        MyBase.New(oIXMEBEX_snmp)

        Dim stateValue As Integer
        Dim stateText As String
        ' TryParse leaves stateValue at 0 when the reply is not an integer, so an unparsable reply
        ' is compared against the configured numbers like any other value.
        Dim parsed As Boolean = Integer.TryParse(oIXMEBEX_snmp.GetMIBValue(CAPI_IPAddress, StringTable.ReadString(68838), CAPI_Community, CAPI_SNMP_Version,
                                                                       EmbeddedResource.ReadInt32(22588) <> 0, EmbeddedResource.ReadInt32(22592) <> 0,
                                                                       EmbeddedResource.ReadInt32(22596) <> 0, EmbeddedResource.ReadInt32(22600) <> 0), stateValue)
        stateText = ""

        ' The first matching branch wins, so if both configured numbers were equal only the first
        ' text could ever be stored.
        If stateValue = EmbeddedResource.ReadInt32(22604) Then
            stateText = StringTable.ReadString(68905)
        ElseIf stateValue = EmbeddedResource.ReadInt32(22608) Then
            stateText = StringTable.ReadString(68918)
        End If

        If Not String.IsNullOrEmpty(stateText) Then
            ResultCache.Add(StringTable.ReadString(68931), stateText)
        End If
    End Sub

End Class
