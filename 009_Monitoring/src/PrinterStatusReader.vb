' Reads seven device values in a fixed order, and only then, in a separate pass, caches them under
' their own keys. The five numeric values are turned into names through the private enums, and
' each recognized name is cached; the two free-text values are cached as they are. Every query
' uses the same address, community and protocol version, but each has its own object identifier
' and four flags. Because nothing is stored until all seven reads have returned, an exception in
' any read or conversion leaves the cache without entries from this constructor.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

''' <summary>
''' Reads the system, thermal media, marker, printhead and status light states of the device.
''' </summary>
Friend Class PrinterStatusReader
    Inherits SnmpScanner

    ''' <summary>
    ''' The enum members carry the raw integers the device reports, and their names become the
    ''' cached text, so renaming a member changes stored output. Values outside a list, such as 0 or
    ''' 6 for this one, have no name and are dropped.
    ''' </summary>
    Private Enum bcpMPStatus As Integer
        NoError = 1
        UnknownError = 2
        MediaError = 3
        MarkerError = 4
        FinisherError = 5
    End Enum

    Private Enum bcpPHStatus As Integer
        Unknown = 1
        Close = 2
        Open = 3
        Hot = 4
    End Enum

    Private Enum bcpSysStatus As Integer
        Unknown = 1
        Other = 2
        Running = 3
        Idle = 4
        Warning = 5
        Testing = 6
        Down = 7
        Setup = 8
    End Enum

    Private Enum bcpThermMedStatus As Integer
        Unknown = 1
        MediaPresent = 2
        MediaOut = 3
        MediaLow = 4
        MediaFault = 5
    End Enum

    Private Enum itcSlNewState As Integer
        Off = 1
        Blink = 2
        [On] = 3
    End Enum

    Public Sub New(ByVal CAPI_IPAddress As String, ByVal CAPI_Community As String, ByVal CAPI_SNMP_Version As Integer, ByRef oIXMEBEX_snmp As ISnmpClient)
        MyBase.New(oIXMEBEX_snmp)

        ' CInt converts the reply string to Integer and throws on text it cannot convert, which
        ' stops the constructor before anything is cached.
        Dim sysStatusValue As Integer? = CInt(oIXMEBEX_snmp.GetMIBValue(CAPI_IPAddress, StringTable.ReadString(68036), CAPI_Community, CAPI_SNMP_Version,
                                                                     EmbeddedResource.ReadInt32(22456) <> 0, EmbeddedResource.ReadInt32(22460) <> 0,
                                                                     EmbeddedResource.ReadInt32(22464) <> 0, EmbeddedResource.ReadInt32(22468) <> 0))
        Dim thermMedValue As Integer? = CInt(oIXMEBEX_snmp.GetMIBValue(CAPI_IPAddress, StringTable.ReadString(68093), CAPI_Community, CAPI_SNMP_Version,
                                                                    EmbeddedResource.ReadInt32(22472) <> 0, EmbeddedResource.ReadInt32(22476) <> 0,
                                                                    EmbeddedResource.ReadInt32(22480) <> 0, EmbeddedResource.ReadInt32(22484) <> 0))
        ' The status message and the light message stay strings and are stored without conversion.
        Dim statusMessage As String = oIXMEBEX_snmp.GetMIBValue(CAPI_IPAddress, StringTable.ReadString(68166), CAPI_Community, CAPI_SNMP_Version,
                                                            EmbeddedResource.ReadInt32(22488) <> 0, EmbeddedResource.ReadInt32(22492) <> 0,
                                                            EmbeddedResource.ReadInt32(22496) <> 0, EmbeddedResource.ReadInt32(22500) <> 0)
        Dim mpStatusValue As Integer? = CInt(oIXMEBEX_snmp.GetMIBValue(CAPI_IPAddress, StringTable.ReadString(68233), CAPI_Community, CAPI_SNMP_Version,
                                                                    EmbeddedResource.ReadInt32(22504) <> 0, EmbeddedResource.ReadInt32(22508) <> 0,
                                                                    EmbeddedResource.ReadInt32(22512) <> 0, EmbeddedResource.ReadInt32(22516) <> 0))
        Dim lightStateValue As Integer? = CInt(oIXMEBEX_snmp.GetMIBValue(CAPI_IPAddress, StringTable.ReadString(68302), CAPI_Community, CAPI_SNMP_Version,
                                                                      EmbeddedResource.ReadInt32(22520) <> 0, EmbeddedResource.ReadInt32(22524) <> 0,
                                                                      EmbeddedResource.ReadInt32(22528) <> 0, EmbeddedResource.ReadInt32(22532) <> 0))
        Dim lightMessage As String = oIXMEBEX_snmp.GetMIBValue(CAPI_IPAddress, StringTable.ReadString(68365), CAPI_Community, CAPI_SNMP_Version,
                                                           EmbeddedResource.ReadInt32(22536) <> 0, EmbeddedResource.ReadInt32(22540) <> 0,
                                                           EmbeddedResource.ReadInt32(22544) <> 0, EmbeddedResource.ReadInt32(22548) <> 0)
        Dim phStatusValue As Integer? = CInt(oIXMEBEX_snmp.GetMIBValue(CAPI_IPAddress, StringTable.ReadString(68428), CAPI_Community, CAPI_SNMP_Version,
                                                                    EmbeddedResource.ReadInt32(22552) <> 0, EmbeddedResource.ReadInt32(22556) <> 0,
                                                                    EmbeddedResource.ReadInt32(22560) <> 0, EmbeddedResource.ReadInt32(22564) <> 0))

        ' Enum.GetName receives the boxed integer and returns Nothing when it matches no member.
        ' For example, a system status of 3 yields Running and is cached, while 9 yields Nothing
        ' and adds no entry.
        If sysStatusValue.HasValue Then
            Dim sysStateStr As String = System.Enum.GetName(GetType(bcpSysStatus), sysStatusValue)
            If Not String.IsNullOrEmpty(sysStateStr) Then
                ResultCache.Add(StringTable.ReadString(68501), sysStateStr)
            End If
        End If

        ' Entries reach ResultCache in a fixed order: bcpSysStatus, bcpPHStatus, bcpMPStatus,
        ' bcpThermMedStatus, then the status message, then the itcSlNewState name and the light
        ' message.
        If phStatusValue.HasValue Then
            Dim phStateStr As String = System.Enum.GetName(GetType(bcpPHStatus), phStatusValue)
            If Not String.IsNullOrEmpty(phStateStr) Then
                ResultCache.Add(StringTable.ReadString(68526), phStateStr)
            End If
        End If

        If mpStatusValue.HasValue Then
            Dim mpStateStr As String = System.Enum.GetName(GetType(bcpMPStatus), mpStatusValue)
            If Not String.IsNullOrEmpty(mpStateStr) Then
                ResultCache.Add(StringTable.ReadString(68557), mpStateStr)
            End If
        End If

        If thermMedValue.HasValue Then
            Dim thermMedStr As String = System.Enum.GetName(GetType(bcpThermMedStatus), thermMedValue)
            If Not String.IsNullOrEmpty(thermMedStr) Then
                ResultCache.Add(StringTable.ReadString(68588), thermMedStr)
            End If
        End If

        ' The status message is stored whenever it is non-empty, independent of every numeric
        ' state.
        If Not String.IsNullOrEmpty(statusMessage) Then
            ResultCache.Add(StringTable.ReadString(68625), statusMessage)
        End If

        If lightStateValue.HasValue Then
            Dim lightStateStr As String = System.Enum.GetName(GetType(itcSlNewState), lightStateValue)
            If Not String.IsNullOrEmpty(lightStateStr) Then
                ResultCache.Add(StringTable.ReadString(68658), lightStateStr)
            End If
            ' The light message sits under the light state check but not under its name check. It
            ' is therefore still cached when the light state number has no name in itcSlNewState.
            If Not String.IsNullOrEmpty(lightMessage) Then
                ResultCache.Add(StringTable.ReadString(68677), lightMessage)
            End If
        End If

    End Sub

End Class
