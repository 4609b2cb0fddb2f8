''' <summary>
''' Gathers a fixed set of SNMP readings from one device into a string-keyed dictionary while the
''' object is being constructed, so callers only read Values afterwards. The constructor sends one
''' GetMIBValue request per entry, in sequence, and passes the same address, community and timeout
''' to each request. Two further entries are built in one of two ways, chosen by UsesCharacterStatus
''' for the device family. They are either read directly, or computed by comparing a start counter
''' with an end counter. Last, two of the collected readings are parsed as integers and combined
''' into a score, which is stored under one more key only when it passes a threshold.
''' </summary>
Friend Class SnmpValueCollector4
    Public Values As Dictionary(Of String, String)

    Public Sub New(ipAddress As String, community As String, timeout As Integer, ByRef snmp As ISnmpClient, deviceFamily As String)

        ' Values is replaced here, so each instance holds only the readings taken during its own
        ' construction. Dictionary.Add throws ArgumentException when a key repeats, so every key
        ' read from the string table below must be distinct.
        Values = New Dictionary(Of String, String)
        ' Each reading is stored exactly as GetMIBValue returns it. Each of the four trailing
        ' Boolean arguments is true when its resource integer is nonzero. Nothing here catches
        ' exceptions, so an exception from any call ends construction and leaves no object.
        Values.Add(StringTable.ReadString(90381), snmp.GetMIBValue(ipAddress, StringTable.ReadString(90436), community, timeout, EmbeddedResource.ReadInt32(28368) <> 0, EmbeddedResource.ReadInt32(28372) <> 0, EmbeddedResource.ReadInt32(28376) <> 0, EmbeddedResource.ReadInt32(28380) <> 0))
        Values.Add(StringTable.ReadString(90523), snmp.GetMIBValue(ipAddress, StringTable.ReadString(90576), community, timeout, EmbeddedResource.ReadInt32(28384) <> 0, EmbeddedResource.ReadInt32(28388) <> 0, EmbeddedResource.ReadInt32(28392) <> 0, EmbeddedResource.ReadInt32(28396) <> 0))
        Values.Add(StringTable.ReadString(90663), snmp.GetMIBValue(ipAddress, StringTable.ReadString(90716), community, timeout, EmbeddedResource.ReadInt32(28400) <> 0, EmbeddedResource.ReadInt32(28404) <> 0, EmbeddedResource.ReadInt32(28408) <> 0, EmbeddedResource.ReadInt32(28412) <> 0))
        Values.Add(StringTable.ReadString(90803), snmp.GetMIBValue(ipAddress, StringTable.ReadString(90854), community, timeout, EmbeddedResource.ReadInt32(28416) <> 0, EmbeddedResource.ReadInt32(28420) <> 0, EmbeddedResource.ReadInt32(28424) <> 0, EmbeddedResource.ReadInt32(28428) <> 0))
        Values.Add(StringTable.ReadString(90941), snmp.GetMIBValue(ipAddress, StringTable.ReadString(90994), community, timeout, EmbeddedResource.ReadInt32(28432) <> 0, EmbeddedResource.ReadInt32(28436) <> 0, EmbeddedResource.ReadInt32(28440) <> 0, EmbeddedResource.ReadInt32(28444) <> 0))
        Values.Add(StringTable.ReadString(91081), snmp.GetMIBValue(ipAddress, StringTable.ReadString(91132), community, timeout, EmbeddedResource.ReadInt32(28448) <> 0, EmbeddedResource.ReadInt32(28452) <> 0, EmbeddedResource.ReadInt32(28456) <> 0, EmbeddedResource.ReadInt32(28460) <> 0))
        Values.Add(StringTable.ReadString(91219), snmp.GetMIBValue(ipAddress, StringTable.ReadString(91270), community, timeout, EmbeddedResource.ReadInt32(28464) <> 0, EmbeddedResource.ReadInt32(28468) <> 0, EmbeddedResource.ReadInt32(28472) <> 0, EmbeddedResource.ReadInt32(28476) <> 0))
        Values.Add(StringTable.ReadString(91357), snmp.GetMIBValue(ipAddress, StringTable.ReadString(91406), community, timeout, EmbeddedResource.ReadInt32(28480) <> 0, EmbeddedResource.ReadInt32(28484) <> 0, EmbeddedResource.ReadInt32(28488) <> 0, EmbeddedResource.ReadInt32(28492) <> 0))
        Values.Add(StringTable.ReadString(91493), snmp.GetMIBValue(ipAddress, StringTable.ReadString(91540), community, timeout, EmbeddedResource.ReadInt32(28496) <> 0, EmbeddedResource.ReadInt32(28500) <> 0, EmbeddedResource.ReadInt32(28504) <> 0, EmbeddedResource.ReadInt32(28508) <> 0))
        Values.Add(StringTable.ReadString(91627), snmp.GetMIBValue(ipAddress, StringTable.ReadString(91672), community, timeout, EmbeddedResource.ReadInt32(28512) <> 0, EmbeddedResource.ReadInt32(28516) <> 0, EmbeddedResource.ReadInt32(28520) <> 0, EmbeddedResource.ReadInt32(28524) <> 0))
        Values.Add(StringTable.ReadString(91759), snmp.GetMIBValue(ipAddress, StringTable.ReadString(91834), community, timeout, EmbeddedResource.ReadInt32(28528) <> 0, EmbeddedResource.ReadInt32(28532) <> 0, EmbeddedResource.ReadInt32(28536) <> 0, EmbeddedResource.ReadInt32(28540) <> 0))
        Values.Add(StringTable.ReadString(91919), snmp.GetMIBValue(ipAddress, StringTable.ReadString(91992), community, timeout, EmbeddedResource.ReadInt32(28544) <> 0, EmbeddedResource.ReadInt32(28548) <> 0, EmbeddedResource.ReadInt32(28552) <> 0, EmbeddedResource.ReadInt32(28556) <> 0))
        Values.Add(StringTable.ReadString(92077), snmp.GetMIBValue(ipAddress, StringTable.ReadString(92150), community, timeout, EmbeddedResource.ReadInt32(28560) <> 0, EmbeddedResource.ReadInt32(28564) <> 0, EmbeddedResource.ReadInt32(28568) <> 0, EmbeddedResource.ReadInt32(28572) <> 0))
        Values.Add(StringTable.ReadString(92235), snmp.GetMIBValue(ipAddress, StringTable.ReadString(92306), community, timeout, EmbeddedResource.ReadInt32(28576) <> 0, EmbeddedResource.ReadInt32(28580) <> 0, EmbeddedResource.ReadInt32(28584) <> 0, EmbeddedResource.ReadInt32(28588) <> 0))

        ' Both derived entries start as empty strings. In the counter branch they stay empty when
        ' a counter is missing or is not an integer.
        Dim strmediaEWS As String = ""
        Dim streventEWS As String = ""

        ' The device family decides how the two derived entries are obtained: as two direct
        ' readings, or as comparisons of start and end counters.
        If Not Me.UsesCharacterStatus(deviceFamily) Then
            strmediaEWS = snmp.GetMIBValue(ipAddress, StringTable.ReadString(92391), community, timeout, EmbeddedResource.ReadInt32(28592) <> 0, EmbeddedResource.ReadInt32(28596) <> 0, EmbeddedResource.ReadInt32(28600) <> 0, EmbeddedResource.ReadInt32(28604) <> 0)
            streventEWS = snmp.GetMIBValue(ipAddress, StringTable.ReadString(92476), community, timeout, EmbeddedResource.ReadInt32(28608) <> 0, EmbeddedResource.ReadInt32(28612) <> 0, EmbeddedResource.ReadInt32(28616) <> 0, EmbeddedResource.ReadInt32(28620) <> 0)
        Else
            ' Start and end counters come back as strings. The derived value is set only when both
            ' are non-empty and both parse as integers.
            Dim startmedia As String = snmp.GetMIBValue(ipAddress, StringTable.ReadString(92561), community, timeout, EmbeddedResource.ReadInt32(28624) <> 0, EmbeddedResource.ReadInt32(28628) <> 0, EmbeddedResource.ReadInt32(28632) <> 0, EmbeddedResource.ReadInt32(28636) <> 0)
            Dim endmedia As String = snmp.GetMIBValue(ipAddress, StringTable.ReadString(92650), community, timeout, EmbeddedResource.ReadInt32(28640) <> 0, EmbeddedResource.ReadInt32(28644) <> 0, EmbeddedResource.ReadInt32(28648) <> 0, EmbeddedResource.ReadInt32(28652) <> 0)

            If Not String.IsNullOrEmpty(startmedia) Then
                If Not String.IsNullOrEmpty(endmedia) Then
                    ' Passing a function result ByRef hands TryParse a temporary copy, so the
                    ' parsed number is discarded. That is why Integer.Parse runs again on the next
                    ' line. It cannot throw there, because TryParse has just succeeded on the same
                    ' strings.
                    If Integer.TryParse(startmedia, EmbeddedResource.ReadInt32(28656)) AndAlso Integer.TryParse(endmedia, EmbeddedResource.ReadInt32(28660)) Then
                        ' CStr of the comparison stores "True" when the counters match, for
                        ' example start 12 and end 12. It stores "False" for start 12 and end 15.
                        strmediaEWS = CStr(Integer.Parse(startmedia) = Integer.Parse(endmedia))
                    End If
                End If
            End If

            ' The event pair follows the same rules as the media pair, but on its own, so one
            ' derived entry can be filled while the other stays empty.
            Dim startevent As String = snmp.GetMIBValue(ipAddress, StringTable.ReadString(92739), community, timeout, EmbeddedResource.ReadInt32(28664) <> 0, EmbeddedResource.ReadInt32(28668) <> 0, EmbeddedResource.ReadInt32(28672) <> 0, EmbeddedResource.ReadInt32(28676) <> 0)
            Dim endevent As String = snmp.GetMIBValue(ipAddress, StringTable.ReadString(92828), community, timeout, EmbeddedResource.ReadInt32(28680) <> 0, EmbeddedResource.ReadInt32(28684) <> 0, EmbeddedResource.ReadInt32(28688) <> 0, EmbeddedResource.ReadInt32(28692) <> 0)

            If Not String.IsNullOrEmpty(startevent) Then
                If Not String.IsNullOrEmpty(endevent) Then
                    If Integer.TryParse(startevent, EmbeddedResource.ReadInt32(28696)) AndAlso Integer.TryParse(endevent, EmbeddedResource.ReadInt32(28700)) Then
                        streventEWS = CStr(Integer.Parse(startevent) = Integer.Parse(endevent))
                    End If
                End If
            End If

        End If

        ' Both derived keys are always added, whichever branch ran, so readers can count on them
        ' being present even when their values are empty.
        Values.Add(StringTable.ReadString(50452), strmediaEWS)
        Values.Add(StringTable.ReadString(50541), streventEWS)

        ' Scoring goes ahead only when both source readings exist and are not Nothing.
        If Values.ContainsKey(StringTable.ReadString(91493)) Then
            If Values(StringTable.ReadString(91493)) IsNot Nothing Then
                If Values.ContainsKey(StringTable.ReadString(91627)) Then
                    If Values(StringTable.ReadString(91627)) IsNot Nothing Then
                        Dim nPercent = EmbeddedResource.ReadInt32(28704)
                        Dim nErrorCode As Integer = EmbeddedResource.ReadInt32(28708)
                        Dim erMajor As Integer = EmbeddedResource.ReadInt32(28712)

                        ' On failure TryParse writes 0 into its target and overwrites the initial
                        ' resource value, so an unparsable reading adds nothing to the score.
                        Dim canparseErr = Integer.TryParse(Values(StringTable.ReadString(91493)), nErrorCode)
                        Dim canparsemajor = Integer.TryParse(Values(StringTable.ReadString(91627)), erMajor)

                        ' The error code is weighted by a multiplier, but the other reading is
                        ' added as it is. For example, error code 3 and other reading 5, with both
                        ' above their thresholds, give base + 3 × multiplier + 5.
                        If (nErrorCode > EmbeddedResource.ReadInt32(28716)) Then
                            nPercent = nPercent + nErrorCode * EmbeddedResource.ReadInt32(28720)
                        End If

                        If (erMajor > EmbeddedResource.ReadInt32(28724)) Then
                            nPercent = nPercent + erMajor
                        End If

                        ' The score entry is added only when it passes the threshold. Otherwise
                        ' the key is absent, so readers must check with ContainsKey or TryGetValue
                        ' before indexing.
                        If (nPercent > EmbeddedResource.ReadInt32(28728)) Then
                            Values.Add(StringTable.ReadString(5939), CStr(nPercent))
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Decides whether a device family reports its status as counter pairs instead of direct
    ''' values, by matching the family against a short list.
    ''' </summary>
    Private Function UsesCharacterStatus(ByVal deviceFamily As String) As Boolean

        Dim stringList As List(Of String) = New List(Of String) From {StringTable.ReadString(90349), StringTable.ReadString(90360)}
        ' The family is upper-cased and trimmed before matching, so " abc " matches a list entry
        ' "ABC". A Nothing argument throws NullReferenceException here.
        If stringList.Contains(deviceFamily.ToUpper.Trim()) Then
            ' Both possible results come from resource integers and are true when that integer is
            ' nonzero.
            Return EmbeddedResource.ReadInt32(28360) <> 0
        Else
            Return EmbeddedResource.ReadInt32(28364) <> 0
        End If

    End Function

End Class
