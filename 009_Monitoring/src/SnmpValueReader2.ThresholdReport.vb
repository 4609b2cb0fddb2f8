' Queries one network device over SNMP for a set of meter readings, derives some combined totals
' from them, and returns a text report of the readings whose value exceeds a configured limit.
' BuildThresholdReport reads each reading with SnmpClient.GetMIBValue and wraps it with
' PFDataValue.CreateMeterFromString in a local dictionary keyed by table strings. It then walks
' that dictionary once to build the report. Keys, SNMP object identifiers, flags, state codes,
' factors and the limit all come from StringTable and EmbeddedResource at run time. Each reported
' key and its state is also added to the class-level ValueStates collection, so calling the method
' has effects beyond its return value.
Option Compare Binary
Option Explicit On
Option Infer Off
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter


Partial Class SnmpValueReader2
    Implements IDisposable
  ''' <summary>
  ''' Reads all readings for the device identified by hostAddress, community and port, and returns
  ''' the concatenated report lines. It returns an empty string both when nothing passes the filter
  ''' and when anything fails. alreadyCorrected matters only in the second device branch, where it
  ''' decides whether totals are copied under extra keys.
  ''' </summary>
  Private Function BuildThresholdReport(ByVal hostAddress As String, _
ByVal community As String, ByVal port As Integer, _
ByVal deviceType As String, ByVal alreadyCorrected As Boolean) As String
    ' Starts empty so that a device with no entry above the limit yields an empty string, the same
    ' as the failure path.
    Dim report As String = ""
    Try
      ' Holds raw readings and derived totals side by side under string keys. Dictionary.Add
      ' throws on a duplicate key, and the catch below turns that into an empty report. For that
      ' reason, later steps that may meet an existing key either check ContainsKey first or assign
      ' through Item.
      Dim meterValues As New Dictionary(Of String, IXMEBEX.Fallback.PELRARIO.Common.PFDataValue)
      ' Chooses between two fixed sets of readings. ToUpper makes the test ignore the case of
      ' deviceType only; the table string is matched as it is read. A null deviceType throws here
      ' and ends in an empty report.
      If deviceType.ToUpper.Contains(StringTable.ReadString(36929)) Then
        ' First branch: five readings and no derived totals. Each call passes the same host,
        ' community and port, plus four flags for GetMIBValue and a fifth flag for
        ' CreateMeterFromString, all read as integers and treated as true when non-zero.
        meterValues.Add(StringTable.ReadString(5696), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(36960)), community, port, EmbeddedResource.ReadInt32(12368) <> 0, EmbeddedResource.ReadInt32(12372) <> 0, EmbeddedResource.ReadInt32(12376) <> 0, EmbeddedResource.ReadInt32(12380) <> 0), EmbeddedResource.ReadInt32(12384) <> 0))
        meterValues.Add(StringTable.ReadString(37019), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(37060)), community, port, EmbeddedResource.ReadInt32(12388) <> 0, EmbeddedResource.ReadInt32(12392) <> 0, EmbeddedResource.ReadInt32(12396) <> 0, EmbeddedResource.ReadInt32(12400) <> 0), EmbeddedResource.ReadInt32(12404) <> 0))
        meterValues.Add(StringTable.ReadString(37123), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(37164)), community, port, EmbeddedResource.ReadInt32(12408) <> 0, EmbeddedResource.ReadInt32(12412) <> 0, EmbeddedResource.ReadInt32(12416) <> 0, EmbeddedResource.ReadInt32(12420) <> 0), EmbeddedResource.ReadInt32(12424) <> 0))
        meterValues.Add(StringTable.ReadString(37227), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(37266)), community, port, EmbeddedResource.ReadInt32(12428) <> 0, EmbeddedResource.ReadInt32(12432) <> 0, EmbeddedResource.ReadInt32(12436) <> 0, EmbeddedResource.ReadInt32(12440) <> 0), EmbeddedResource.ReadInt32(12444) <> 0))
        meterValues.Add(StringTable.ReadString(37329), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(37368)), community, port, EmbeddedResource.ReadInt32(12448) <> 0, EmbeddedResource.ReadInt32(12452) <> 0, EmbeddedResource.ReadInt32(12456) <> 0, EmbeddedResource.ReadInt32(12460) <> 0), EmbeddedResource.ReadInt32(12464) <> 0))
      Else
        ' Second branch: a longer list of readings. Several object identifiers read in the first
        ' branch are read again here but stored under different keys. For example, the identifier
        ' used for key 5696 in the first branch is stored under key 37431 here.
        meterValues.Add(StringTable.ReadString(5696), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(10598)), community, port, EmbeddedResource.ReadInt32(12468) <> 0, EmbeddedResource.ReadInt32(12472) <> 0, EmbeddedResource.ReadInt32(12476) <> 0, EmbeddedResource.ReadInt32(12480) <> 0), EmbeddedResource.ReadInt32(12484) <> 0))
        meterValues.Add(StringTable.ReadString(37431), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(36960)), community, port, EmbeddedResource.ReadInt32(12488) <> 0, EmbeddedResource.ReadInt32(12492) <> 0, EmbeddedResource.ReadInt32(12496) <> 0, EmbeddedResource.ReadInt32(12500) <> 0), EmbeddedResource.ReadInt32(12504) <> 0))
        meterValues.Add(StringTable.ReadString(37466), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(37060)), community, port, EmbeddedResource.ReadInt32(12508) <> 0, EmbeddedResource.ReadInt32(12512) <> 0, EmbeddedResource.ReadInt32(12516) <> 0, EmbeddedResource.ReadInt32(12520) <> 0), EmbeddedResource.ReadInt32(12524) <> 0))
        meterValues.Add(StringTable.ReadString(37515), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(37266)), community, port, EmbeddedResource.ReadInt32(12528) <> 0, EmbeddedResource.ReadInt32(12532) <> 0, EmbeddedResource.ReadInt32(12536) <> 0, EmbeddedResource.ReadInt32(12540) <> 0), EmbeddedResource.ReadInt32(12544) <> 0))
        meterValues.Add(StringTable.ReadString(37564), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(37164)), community, port, EmbeddedResource.ReadInt32(12548) <> 0, EmbeddedResource.ReadInt32(12552) <> 0, EmbeddedResource.ReadInt32(12556) <> 0, EmbeddedResource.ReadInt32(12560) <> 0), EmbeddedResource.ReadInt32(12564) <> 0))
        meterValues.Add(StringTable.ReadString(37611), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(37368)), community, port, EmbeddedResource.ReadInt32(12568) <> 0, EmbeddedResource.ReadInt32(12572) <> 0, EmbeddedResource.ReadInt32(12576) <> 0, EmbeddedResource.ReadInt32(12580) <> 0), EmbeddedResource.ReadInt32(12584) <> 0))
        meterValues.Add(StringTable.ReadString(37658), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(37709)), community, port, EmbeddedResource.ReadInt32(12588) <> 0, EmbeddedResource.ReadInt32(12592) <> 0, EmbeddedResource.ReadInt32(12596) <> 0, EmbeddedResource.ReadInt32(12600) <> 0), EmbeddedResource.ReadInt32(12604) <> 0))
        meterValues.Add(StringTable.ReadString(37772), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(37823)), community, port, EmbeddedResource.ReadInt32(12608) <> 0, EmbeddedResource.ReadInt32(12612) <> 0, EmbeddedResource.ReadInt32(12616) <> 0, EmbeddedResource.ReadInt32(12620) <> 0), EmbeddedResource.ReadInt32(12624) <> 0))
        meterValues.Add(StringTable.ReadString(37886), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(37935)), community, port, EmbeddedResource.ReadInt32(12628) <> 0, EmbeddedResource.ReadInt32(12632) <> 0, EmbeddedResource.ReadInt32(12636) <> 0, EmbeddedResource.ReadInt32(12640) <> 0), EmbeddedResource.ReadInt32(12644) <> 0))
        meterValues.Add(StringTable.ReadString(37998), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(38047)), community, port, EmbeddedResource.ReadInt32(12648) <> 0, EmbeddedResource.ReadInt32(12652) <> 0, EmbeddedResource.ReadInt32(12656) <> 0, EmbeddedResource.ReadInt32(12660) <> 0), EmbeddedResource.ReadInt32(12664) <> 0))
        meterValues.Add(StringTable.ReadString(38110), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(38157)), community, port, EmbeddedResource.ReadInt32(12668) <> 0, EmbeddedResource.ReadInt32(12672) <> 0, EmbeddedResource.ReadInt32(12676) <> 0, EmbeddedResource.ReadInt32(12680) <> 0), EmbeddedResource.ReadInt32(12684) <> 0))
        meterValues.Add(StringTable.ReadString(38220), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(38267)), community, port, EmbeddedResource.ReadInt32(12688) <> 0, EmbeddedResource.ReadInt32(12692) <> 0, EmbeddedResource.ReadInt32(12696) <> 0, EmbeddedResource.ReadInt32(12700) <> 0), EmbeddedResource.ReadInt32(12704) <> 0))
        meterValues.Add(StringTable.ReadString(38330), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(38375)), community, port, EmbeddedResource.ReadInt32(12708) <> 0, EmbeddedResource.ReadInt32(12712) <> 0, EmbeddedResource.ReadInt32(12716) <> 0, EmbeddedResource.ReadInt32(12720) <> 0), EmbeddedResource.ReadInt32(12724) <> 0))
        meterValues.Add(StringTable.ReadString(38438), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(38483)), community, port, EmbeddedResource.ReadInt32(12728) <> 0, EmbeddedResource.ReadInt32(12732) <> 0, EmbeddedResource.ReadInt32(12736) <> 0, EmbeddedResource.ReadInt32(12740) <> 0), EmbeddedResource.ReadInt32(12744) <> 0))
        meterValues.Add(StringTable.ReadString(38546), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(38579)), community, port, EmbeddedResource.ReadInt32(12748) <> 0, EmbeddedResource.ReadInt32(12752) <> 0, EmbeddedResource.ReadInt32(12756) <> 0, EmbeddedResource.ReadInt32(12760) <> 0), EmbeddedResource.ReadInt32(12764) <> 0))
        meterValues.Add(StringTable.ReadString(38642), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(38675)), community, port, EmbeddedResource.ReadInt32(12768) <> 0, EmbeddedResource.ReadInt32(12772) <> 0, EmbeddedResource.ReadInt32(12776) <> 0, EmbeddedResource.ReadInt32(12780) <> 0), EmbeddedResource.ReadInt32(12784) <> 0))
        meterValues.Add(StringTable.ReadString(38738), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(38773)), community, port, EmbeddedResource.ReadInt32(12788) <> 0, EmbeddedResource.ReadInt32(12792) <> 0, EmbeddedResource.ReadInt32(12796) <> 0, EmbeddedResource.ReadInt32(12800) <> 0), EmbeddedResource.ReadInt32(12804) <> 0))
        meterValues.Add(StringTable.ReadString(38836), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(38871)), community, port, EmbeddedResource.ReadInt32(12808) <> 0, EmbeddedResource.ReadInt32(12812) <> 0, EmbeddedResource.ReadInt32(12816) <> 0, EmbeddedResource.ReadInt32(12820) <> 0), EmbeddedResource.ReadInt32(12824) <> 0))
        meterValues.Add(StringTable.ReadString(38934), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(38979)), community, port, EmbeddedResource.ReadInt32(12828) <> 0, EmbeddedResource.ReadInt32(12832) <> 0, EmbeddedResource.ReadInt32(12836) <> 0, EmbeddedResource.ReadInt32(12840) <> 0), EmbeddedResource.ReadInt32(12844) <> 0))
        meterValues.Add(StringTable.ReadString(39032), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(39075)), community, port, EmbeddedResource.ReadInt32(12848) <> 0, EmbeddedResource.ReadInt32(12852) <> 0, EmbeddedResource.ReadInt32(12856) <> 0, EmbeddedResource.ReadInt32(12860) <> 0), EmbeddedResource.ReadInt32(12864) <> 0))
        meterValues.Add(StringTable.ReadString(39128), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(39173)), community, port, EmbeddedResource.ReadInt32(12868) <> 0, EmbeddedResource.ReadInt32(12872) <> 0, EmbeddedResource.ReadInt32(12876) <> 0, EmbeddedResource.ReadInt32(12880) <> 0), EmbeddedResource.ReadInt32(12884) <> 0))
        meterValues.Add(StringTable.ReadString(39226), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(39269)), community, port, EmbeddedResource.ReadInt32(12888) <> 0, EmbeddedResource.ReadInt32(12892) <> 0, EmbeddedResource.ReadInt32(12896) <> 0, EmbeddedResource.ReadInt32(12900) <> 0), EmbeddedResource.ReadInt32(12904) <> 0))
        meterValues.Add(StringTable.ReadString(39322), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(39365)), community, port, EmbeddedResource.ReadInt32(12908) <> 0, EmbeddedResource.ReadInt32(12912) <> 0, EmbeddedResource.ReadInt32(12916) <> 0, EmbeddedResource.ReadInt32(12920) <> 0), EmbeddedResource.ReadInt32(12924) <> 0))
        meterValues.Add(StringTable.ReadString(39418), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(39459)), community, port, EmbeddedResource.ReadInt32(12928) <> 0, EmbeddedResource.ReadInt32(12932) <> 0, EmbeddedResource.ReadInt32(12936) <> 0, EmbeddedResource.ReadInt32(12940) <> 0), EmbeddedResource.ReadInt32(12944) <> 0))
        meterValues.Add(StringTable.ReadString(39512), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(39555)), community, port, EmbeddedResource.ReadInt32(12948) <> 0, EmbeddedResource.ReadInt32(12952) <> 0, EmbeddedResource.ReadInt32(12956) <> 0, EmbeddedResource.ReadInt32(12960) <> 0), EmbeddedResource.ReadInt32(12964) <> 0))
        meterValues.Add(StringTable.ReadString(39610), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(39651)), community, port, EmbeddedResource.ReadInt32(12968) <> 0, EmbeddedResource.ReadInt32(12972) <> 0, EmbeddedResource.ReadInt32(12976) <> 0, EmbeddedResource.ReadInt32(12980) <> 0), EmbeddedResource.ReadInt32(12984) <> 0))
        meterValues.Add(StringTable.ReadString(39706), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(39733)), community, port, EmbeddedResource.ReadInt32(12988) <> 0, EmbeddedResource.ReadInt32(12992) <> 0, EmbeddedResource.ReadInt32(12996) <> 0, EmbeddedResource.ReadInt32(13000) <> 0), EmbeddedResource.ReadInt32(13004) <> 0))
        meterValues.Add(StringTable.ReadString(39788), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(39815)), community, port, EmbeddedResource.ReadInt32(13008) <> 0, EmbeddedResource.ReadInt32(13012) <> 0, EmbeddedResource.ReadInt32(13016) <> 0, EmbeddedResource.ReadInt32(13020) <> 0), EmbeddedResource.ReadInt32(13024) <> 0))
        meterValues.Add(StringTable.ReadString(39870), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(39897)), community, port, EmbeddedResource.ReadInt32(13028) <> 0, EmbeddedResource.ReadInt32(13032) <> 0, EmbeddedResource.ReadInt32(13036) <> 0, EmbeddedResource.ReadInt32(13040) <> 0), EmbeddedResource.ReadInt32(13044) <> 0))
        meterValues.Add(StringTable.ReadString(39964), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(40007)), community, port, EmbeddedResource.ReadInt32(13048) <> 0, EmbeddedResource.ReadInt32(13052) <> 0, EmbeddedResource.ReadInt32(13056) <> 0, EmbeddedResource.ReadInt32(13060) <> 0), EmbeddedResource.ReadInt32(13064) <> 0))

        ' This reading can be overwritten further down by a four-part total, so the value reported
        ' under this key depends on the states checked there.
        meterValues.Add(StringTable.ReadString(25969), PFDataValue.CreateMeterFromString(SnmpClient.GetMIBValue(hostAddress, (StringTable.ReadString(40074)), community, port, EmbeddedResource.ReadInt32(13068) <> 0, EmbeddedResource.ReadInt32(13072) <> 0, EmbeddedResource.ReadInt32(13076) <> 0, EmbeddedResource.ReadInt32(13080) <> 0), EmbeddedResource.ReadInt32(13084) <> 0))
        'Sum P
        If (CType(meterValues.Item(StringTable.ReadString(38110)).valuestate, _
          Integer) = EmbeddedResource.ReadInt32(13088)) Then
          ' All four component readings must carry their expected state codes before a total is
          ' built. If any one differs, the total key is never added. The copy steps further down
          ' therefore test for the key before relying on it.
          If (CType(meterValues.Item(StringTable.ReadString(38220)).valuestate, _
            Integer) = EmbeddedResource.ReadInt32(13092)) Then
            If (CType(meterValues.Item(StringTable.ReadString(38330)).valuestate, _
              Integer) = EmbeddedResource.ReadInt32(13096)) Then
              If (CType(meterValues.Item(StringTable.ReadString(38438)).valuestate, _
                Integer) = EmbeddedResource.ReadInt32(13100)) Then
                ' The total is the first component plus each of the other three times its own
                ' configured integer factor. The value strings are converted implicitly to numbers
                ' for the arithmetic, and the numeric result back to a string for
                ' CreateMeterFromString. For example, readings 10, 20, 30 and 40 with factors of 2
                ' each give 10 + 40 + 60 + 80 = 190. Non-numeric text throws and empties the whole
                ' report.
                meterValues.Add(StringTable.ReadString(5807), PFDataValue.CreateMeterFromString(meterValues.Item(StringTable.ReadString(38110)).value + meterValues.Item(StringTable.ReadString(38220)).value * EmbeddedResource.ReadInt32(13104) + meterValues.Item(StringTable.ReadString(38330)).value * EmbeddedResource.ReadInt32(13108) + meterValues.Item(StringTable.ReadString(38438)).value * EmbeddedResource.ReadInt32(13112), EmbeddedResource.ReadInt32(13116) <> 0))
              End If
            End If
          End If
        End If
        ' Sum Q
        If (CType(meterValues.Item(StringTable.ReadString(37466)).valuestate, _
          Integer) = EmbeddedResource.ReadInt32(13120)) Then
          If (CType(meterValues.Item(StringTable.ReadString(37515)).valuestate, _
            Integer) = EmbeddedResource.ReadInt32(13124)) Then
            If (CType(meterValues.Item(StringTable.ReadString(37564)).valuestate, _
              Integer) = EmbeddedResource.ReadInt32(13128)) Then
              If (CType(meterValues.Item(StringTable.ReadString(37611)).valuestate, _
                Integer) = EmbeddedResource.ReadInt32(13132)) Then
                ' Same four-part rule as above, applied to a different group of readings. A total
                ' added here is what the later copy step checks for before it copies the reading
                ' stored under key 25969.
                meterValues.Add(StringTable.ReadString(5875), PFDataValue.CreateMeterFromString(meterValues.Item(StringTable.ReadString(37466)).value + meterValues.Item(StringTable.ReadString(37515)).value * EmbeddedResource.ReadInt32(13136) + meterValues.Item(StringTable.ReadString(37564)).value * EmbeddedResource.ReadInt32(13140) + meterValues.Item(StringTable.ReadString(37611)).value * EmbeddedResource.ReadInt32(13144), EmbeddedResource.ReadInt32(13148) <> 0))
              End If
            End If
          End If
        End If
        'Sum Pg
        If (CType(meterValues.Item(StringTable.ReadString(37658)).valuestate, _
          Integer) = EmbeddedResource.ReadInt32(13152)) Then
          If (CType(meterValues.Item(StringTable.ReadString(37772)).valuestate, _
            Integer) = EmbeddedResource.ReadInt32(13156)) Then
            If (CType(meterValues.Item(StringTable.ReadString(37886)).valuestate, _
              Integer) = EmbeddedResource.ReadInt32(13160)) Then
              If (CType(meterValues.Item(StringTable.ReadString(37998)).valuestate, _
                Integer) = EmbeddedResource.ReadInt32(13164)) Then
                ' Same four-part rule as above, applied to another group of readings, with its own
                ' state codes and factors.
                meterValues.Add(StringTable.ReadString(5906), PFDataValue.CreateMeterFromString(meterValues.Item(StringTable.ReadString(37658)).value + meterValues.Item(StringTable.ReadString(37772)).value * EmbeddedResource.ReadInt32(13168) + meterValues.Item(StringTable.ReadString(37886)).value * EmbeddedResource.ReadInt32(13172) + meterValues.Item(StringTable.ReadString(37998)).value * EmbeddedResource.ReadInt32(13176), EmbeddedResource.ReadInt32(13180) <> 0))
              End If
            End If
          End If
        End If
        'Sum Qg
        If (CType(meterValues.Item(StringTable.ReadString(38934)).valuestate, _
          Integer) = EmbeddedResource.ReadInt32(13184)) Then
          If (CType(meterValues.Item(StringTable.ReadString(39032)).valuestate, _
            Integer) = EmbeddedResource.ReadInt32(13188)) Then
            If (CType(meterValues.Item(StringTable.ReadString(39128)).valuestate, _
              Integer) = EmbeddedResource.ReadInt32(13192)) Then
              If (CType(meterValues.Item(StringTable.ReadString(39226)).valuestate, _
                Integer) = EmbeddedResource.ReadInt32(13196)) Then
                ' The total stored under key 26071 is the source for the later copy to key 5807
                ' when alreadyCorrected is false.
                meterValues.Add(StringTable.ReadString(26071), PFDataValue.CreateMeterFromString(meterValues.Item(StringTable.ReadString(38934)).value + meterValues.Item(StringTable.ReadString(39032)).value * EmbeddedResource.ReadInt32(13200) + meterValues.Item(StringTable.ReadString(39128)).value * EmbeddedResource.ReadInt32(13204) + meterValues.Item(StringTable.ReadString(39226)).value * EmbeddedResource.ReadInt32(13208), EmbeddedResource.ReadInt32(13212) <> 0))
              End If
            End If
          End If
        End If
        'Sum Pg and Qg
        If (CType(meterValues.Item(StringTable.ReadString(39322)).valuestate, _
          Integer) = EmbeddedResource.ReadInt32(13216)) Then
          If (CType(meterValues.Item(StringTable.ReadString(39418)).valuestate, _
            Integer) = EmbeddedResource.ReadInt32(13220)) Then
            If (CType(meterValues.Item(StringTable.ReadString(39512)).valuestate, _
              Integer) = EmbeddedResource.ReadInt32(13224)) Then
              If (CType(meterValues.Item(StringTable.ReadString(39610)).valuestate, _
                Integer) = EmbeddedResource.ReadInt32(13228)) Then
                ' Assigns through Item rather than Add, so the reading stored earlier under this
                ' key is replaced instead of causing a duplicate-key exception. Later steps see
                ' the combined value only when all four states matched; otherwise they see the raw
                ' reading.
                meterValues.Item(StringTable.ReadString(25969)) = PFDataValue.CreateMeterFromString(meterValues.Item(StringTable.ReadString(39322)).value + meterValues.Item(StringTable.ReadString(39418)).value * EmbeddedResource.ReadInt32(13232) + meterValues.Item(StringTable.ReadString(39512)).value * EmbeddedResource.ReadInt32(13236) + meterValues.Item(StringTable.ReadString(39610)).value * EmbeddedResource.ReadInt32(13240), EmbeddedResource.ReadInt32(13244) <> 0)
              End If
            End If
          End If
        End If
        'Add S if not in CI (4c)
        If (CType(meterValues.Item(StringTable.ReadString(39706)).valuestate, _
          Integer) = EmbeddedResource.ReadInt32(13248)) Then
          If (CType(meterValues.Item(StringTable.ReadString(39788)).valuestate, _
            Integer) = EmbeddedResource.ReadInt32(13252)) Then
            ' A two-part total: the first reading plus the second reading times one configured
            ' factor. It is built only when both states match.
            meterValues.Add(StringTable.ReadString(5966), PFDataValue.CreateMeterFromString(meterValues.Item(StringTable.ReadString(39706)).value + meterValues.Item(StringTable.ReadString(39788)).value * EmbeddedResource.ReadInt32(13256), EmbeddedResource.ReadInt32(13260) <> 0))
          End If
        End If

        ' Only the false case does work. Callers that have already applied this step pass true so
        ' the totals are not stored a second time under the extra keys.
        If alreadyCorrected Then
          'Do not correct Var values of these three lines and add them, because it has been carried out earlier
        Else

          ' The state test runs only after ContainsKey succeeds, because AndAlso short-circuits.
          ' Without that order, Item would throw when the four-part total at key 26071 was never
          ' built.
          If meterValues.ContainsKey(StringTable.ReadString(26071)) AndAlso _
            CType(meterValues.Item(StringTable.ReadString(26071)).valuestate, _
            Integer) = EmbeddedResource.ReadInt32(13264) Then
            ' When key 5807 was already filled by the first four-part total, that value is kept.
            ' Otherwise the entry from key 26071 is also stored under 5807 and can appear twice in
            ' the report, once under each key.
            If Not meterValues.ContainsKey(StringTable.ReadString(5807)) Then
              meterValues.Add(StringTable.ReadString(5807), _
              meterValues.Item(StringTable.ReadString(26071)))

            End If
          End If

          ' Key 25969 always exists in this branch, holding either the raw reading or the combined
          ' value. The entry is copied only when its state matches the configured code.
          If meterValues.ContainsKey(StringTable.ReadString(25969)) AndAlso _
            CType(meterValues.Item(StringTable.ReadString(25969)).valuestate, _
            Integer) = EmbeddedResource.ReadInt32(13268) Then
            ' Same rule as the copy above: an existing total under key 5875 is kept, and the copy
            ' fills that key only when it is missing.
            If Not meterValues.ContainsKey(StringTable.ReadString(5875)) Then
              meterValues.Add(StringTable.ReadString(5875), _
                meterValues.Item(StringTable.ReadString(25969)))
            End If
          End If
        End If
      End If
      ' Visits every entry, raw readings and derived totals alike. The report lines follow the
      ' dictionary's enumeration order.
      For Each entry As KeyValuePair(Of String, PFDataValue) In meterValues
        Dim dataValue As PFDataValue = entry.Value

        ' Only entries with the configured state and a non-empty value are considered. AndAlso
        ' stops before Integer.Parse, so empty values never reach the parse.
        If (CType(dataValue.valuestate, Integer) = EmbeddedResource.ReadInt32(13272)) AndAlso Not (String.IsNullOrEmpty(dataValue.value) = True) Then
          ' Integer.Parse accepts only whole-number text within Int32 range. A reading such as
          ' 12.5, or a derived total with a fraction, throws. That discards the report built so
          ' far, while ValueStates keeps the entries already added. The comparison is strict: with
          ' a limit of 100, a value of 100 is left out and 101 is reported.
          If Integer.Parse(dataValue.value) > EmbeddedResource.ReadInt32(13276) Then
            ' Records each reported key with its state in the class-level ValueStates collection.
            ' A failure here also ends in an empty report.
            ValueStates.Add(entry.Key, dataValue.valuestate)
            ' Each report line is the key, a separator string, the value and a terminating string,
            ' appended in loop order.
            report &= entry.Key & StringTable.ReadString(4609) & _
              dataValue.value & StringTable.ReadString(4647)
          End If
        End If
        ' Clears only the local variable; the entry in meterValues is unchanged.
        dataValue = Nothing
      Next
    Catch ex As Exception
      ' Every exception, whether from SNMP access, parsing, arithmetic or a duplicate key, yields
      ' an empty string. Callers cannot tell a failure apart from a device with nothing above the
      ' limit.
      report = ""
    End Try
    ' Returns the accumulated lines, or an empty string when no entry qualified or an exception
    ' occurred.
    Return report
  End Function
End Class
