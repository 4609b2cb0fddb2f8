' Provides a shared base whose only job is to pass the SNMP client on to SnmpScanner. It also
' nests a reader that queries two values and caches them, joined by a separator string, as one
' entry.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Friend Class SnmpSessionBase
    Inherits SnmpScanner

    ''' <summary>
    ''' The constructor is Protected, so this class is only created through derived types such as
    ''' the nested ValuePairReader.
    ''' </summary>
    Protected Sub New(ByRef oIXMEBEX_snmp As ISnmpClient)
        MyBase.New(oIXMEBEX_snmp)
    End Sub

    ''' <summary>
    ''' Reads two values and stores them joined as one entry.
    ''' </summary>
    Friend Class ValuePairReader
        Inherits SnmpSessionBase

        Public Sub New(ByVal CAPI_IPAddress As String, ByVal CAPI_Community As String, ByVal CAPI_SNMP_Version As Integer, ByRef oIXMEBEX_snmp As ISnmpClient)
            MyBase.New(oIXMEBEX_snmp)

            Dim firstValue As String = oIXMEBEX_snmp.GetMIBValue(CAPI_IPAddress, StringTable.ReadString(132685), CAPI_Community, CAPI_SNMP_Version,
                                                             EmbeddedResource.ReadInt32(34952) <> 0, EmbeddedResource.ReadInt32(34956) <> 0,
                                                             EmbeddedResource.ReadInt32(34960) <> 0, EmbeddedResource.ReadInt32(34964) <> 0)
            Dim secondValue As String = oIXMEBEX_snmp.GetMIBValue(CAPI_IPAddress, StringTable.ReadString(132740), CAPI_Community, CAPI_SNMP_Version,
                                                              EmbeddedResource.ReadInt32(34968) <> 0, EmbeddedResource.ReadInt32(34972) <> 0,
                                                              EmbeddedResource.ReadInt32(34976) <> 0, EmbeddedResource.ReadInt32(34980) <> 0)

            ' The entry is written only when both replies are non-empty. With replies A and B the
            ' stored text is A, then the separator, then B; if either reply is empty, nothing is
            ' stored.
            If Not String.IsNullOrEmpty(firstValue) Then
                If Not String.IsNullOrEmpty(secondValue) Then
                    ResultCache.Add(StringTable.ReadString(59978), firstValue & StringTable.ReadString(77) & secondValue)
                End If
            End If
        End Sub

    End Class

End Class
