' Reads SNMP data from one device to decide whether the device or an alert qualifies.
' CollectTreeValues walks an SNMP tree and fills eight caller-supplied slots with the index keys
' whose values match fixed groups of words. IsEligibleDevice judges an alert text and the device
' address without any network call. ValidateMibValue reads one MIB value and either settles the
' answer from its range or hands off to CheckDeviceStatus. Both Boolean methods fall back to a
' configured value on any exception, so callers never see an exception from them.
Imports System.Text.RegularExpressions
Imports IXMEBEX.Edge.Common.Helpers
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports Support

Partial Friend Class SnmpValueReader2
    Implements IDisposable
#Region "Private Methods"

    ''' <summary>
    ''' The eight keys are ByRef outputs. Callers read them afterwards and need no prior value,
    ''' because each one is reset first.
    ''' </summary>
    Private Sub CollectTreeValues(ByVal deviceIp As String, ByRef slot1Key As String, ByRef slot2Key As String, ByRef slot3Key As String, ByRef slot4Key As String, ByRef slot5Key As String, ByRef slot6Key As String, ByRef slot7Key As String, ByRef slot8Key As String, Optional ByVal community As String = "public", Optional ByVal timeout As Int32 = 50)
        Try
            ' Every slot starts from the same text. The later checks compare against that text to
            ' tell whether a slot is still unfilled.
            slot1Key = StringTable.ReadString(23301)
            slot2Key = StringTable.ReadString(23301)
            slot3Key = StringTable.ReadString(23301)
            slot4Key = StringTable.ReadString(23301)
            slot5Key = StringTable.ReadString(23301)
            slot6Key = StringTable.ReadString(23301)
            slot7Key = StringTable.ReadString(23301)
            slot8Key = StringTable.ReadString(23301)
            ' The returned dictionary is enumerated in its own order, so that order decides which
            ' matching entry fills a slot.
            Dim treeValues As Dictionary(Of String, String) = Me.SnmpClient.SNMP_GetAllTreeValues(deviceIp, StringTable.ReadString(23312), community, timeout, EmbeddedResource.ReadInt32(8256) <> 0, EmbeddedResource.ReadInt32(8260) <> 0)
            Dim keyPattern As New Regex(StringTable.ReadString(23371))
            For Each entry In treeValues
                ' The index key is the entry key with one fixed substring removed. Only keys that
                ' then match the regex are considered.
                Dim indexKey As String = entry.Key.Replace(StringTable.ReadString(23408), "")
                If (keyPattern.IsMatch(indexKey)) Then
                    ' Values are trimmed and upper-cased before matching, so spacing and letter
                    ' case in the device reply do not matter.
                    Select Case (entry.Value.Trim().ToUpper())
                        Case StringTable.ReadString(23469), StringTable.ReadString(23504), StringTable.ReadString(23535)
                            ' A slot is filled only while it still holds the initial text. If
                            ' several entries match the same group, the first one enumerated wins.
                            If (slot1Key = StringTable.ReadString(23301)) Then
                                slot1Key = indexKey
                            End If
                        Case StringTable.ReadString(23588), StringTable.ReadString(23623)
                            If (slot2Key = StringTable.ReadString(23301)) Then
                                slot2Key = indexKey
                            End If
                        Case StringTable.ReadString(23686), StringTable.ReadString(23721)
                            If (slot3Key = StringTable.ReadString(23301)) Then
                                slot3Key = indexKey
                            End If
                        Case StringTable.ReadString(23768), StringTable.ReadString(23819), StringTable.ReadString(23886), StringTable.ReadString(23927)
                            If (slot4Key = StringTable.ReadString(23301)) Then
                                slot4Key = indexKey
                            End If
                        Case StringTable.ReadString(23988), StringTable.ReadString(24039)
                            If (slot5Key = StringTable.ReadString(23301)) Then
                                slot5Key = indexKey
                            End If
                        Case StringTable.ReadString(24090), StringTable.ReadString(24139), StringTable.ReadString(24204)
                            If (slot6Key = StringTable.ReadString(23301)) Then
                                slot6Key = indexKey
                            End If
                        Case StringTable.ReadString(24263), StringTable.ReadString(24312)
                            If (slot7Key = StringTable.ReadString(23301)) Then
                                slot7Key = indexKey
                            End If
                        Case StringTable.ReadString(24361), StringTable.ReadString(24420), StringTable.ReadString(24469), StringTable.ReadString(24516), StringTable.ReadString(24553)
                            If (slot8Key = StringTable.ReadString(23301)) Then
                                slot8Key = indexKey
                            End If
                    End Select
                End If
            Next
        Catch exp As Exception
            ' A failure is logged with the device address. Slots already filled keep their values,
            ' and the rest stay at the initial text.
            _logger.[Error](StringTable.ReadString(24592), exp.Message, deviceIp)
            If _logger.IsTraceEnabled Then _logger.Trace(exp.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Decides eligibility from the alert text and one segment of the address. Later checks
    ''' overwrite earlier ones, and the final nested check returns directly.
    ''' </summary>
    Public Function IsEligibleDevice(ByVal deviceIp As String, ByVal alert As String) As Boolean
        Dim result As Boolean = EmbeddedResource.ReadInt32(8520) <> 0
        Try
            If alert.ContainsAny(CBool(StringTable.ReadString(24695)), StringTable.ReadString(24708), StringTable.ReadString(24723), StringTable.ReadString(24736), StringTable.ReadString(24753), StringTable.ReadString(24766), StringTable.ReadString(24777)) Then
                result = EmbeddedResource.ReadInt32(8552) <> 0
            End If
            ' This address-segment test runs after the alert-word test, so when it matches, its
            ' value replaces the earlier one.
            If SplitAndPick(deviceIp, CShort(EmbeddedResource.ReadInt32(8556)), StringTable.ReadString(4622)) = StringTable.ReadString(24788) Then
                result = EmbeddedResource.ReadInt32(8564) <> 0
            End If
            ' Both IndexOf results are compared with configured bounds. When both hold, the method
            ' returns at once and ignores the result built so far.
            If alert.ToUpper().IndexOf(StringTable.ReadString(15480)) > EmbeddedResource.ReadInt32(8568) Then
                If alert.ToUpper().IndexOf(StringTable.ReadString(24795)) < EmbeddedResource.ReadInt32(8572) Then
                    Return EmbeddedResource.ReadInt32(8576) <> 0
                End If
            End If
        Catch
            ' Any exception, for example a Nothing alert, yields the configured fallback.
            result = EmbeddedResource.ReadInt32(8580) <> 0
        End Try
        Return result
    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns a configured default unless the MIB value parses into one of the cases below.
    ''' </summary>
    Public Function ValidateMibValue(ByVal deviceIp As String, Optional ByVal community As String = "public", Optional ByVal timeout As Int32 = 50) As Boolean
        Dim result As Boolean = EmbeddedResource.ReadInt32(8584) <> 0
        Try
            Dim drawerState As Integer = TextHelper.ParseInt(SnmpClient.GetMIBValue(deviceIp, StringTable.ReadString(24804), community, timeout, EmbeddedResource.ReadInt32(8588) <> 0, EmbeddedResource.ReadInt32(8592) <> 0, EmbeddedResource.ReadInt32(8596) <> 0, EmbeddedResource.ReadInt32(8600) <> 0).Trim())
            ' Select Case takes the first matching branch. Zero and one configured value both
            ' defer to CheckDeviceStatus, ahead of the range tests.
            Select Case drawerState
                Case 0
                    result = CheckDeviceStatus(deviceIp, community, timeout)
                Case EmbeddedResource.ReadInt32(8604)
                    result = CheckDeviceStatus(deviceIp, community, timeout)
                ' A value that fits no case leaves the default result in place.
                Case Is < EmbeddedResource.ReadInt32(8608)
                    result = EmbeddedResource.ReadInt32(8612) <> 0
                Case Is >= EmbeddedResource.ReadInt32(8616)
                    result = EmbeddedResource.ReadInt32(8620) <> 0
            End Select
        Catch
            ' A failed read or parse, or an exception from CheckDeviceStatus, yields the
            ' configured fallback.
            result = EmbeddedResource.ReadInt32(8624) <> 0
        End Try
        Return result
    End Function
#End Region

End Class
