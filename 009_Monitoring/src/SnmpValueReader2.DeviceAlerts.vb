' Reads a network device's status over SNMP and returns it as one string that joins model-specific
' readings with alert text from a PrinterAlertReader. The model string, remapped first in one
' case, picks a Select Case branch. Each branch builds up sSNMPValues and records detail
' dictionaries in Errors with a state; some branches also add to or rewrite the reader's alert
' entries. After the branch the reader's alert text is built and its state is merged into
' ValueStates. Any exception is logged and yields an empty result.
Imports System.Runtime.CompilerServices
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Edge.Common.ApplicationGlobals
Imports IXMEBEX.Edge.Common.Helpers
Partial Friend Class SnmpValueReader2
    Implements IDisposable

#Region " Methods "

    ''' <summary>
    ''' Returns either the alert text alone or a prefix, the model readings, a separator and the
    ''' alert text. An empty string is returned instead of throwing when any step fails.
    ''' </summary>
    Public Function ReadDeviceStatus(deviceIPAddress As String, v4Model As String, password As String, sysDesc As String, snmpVersion As Integer) As String
        Dim returnVal As String = ""
        Dim alertText As String = ""
        Dim sSNMPValues As String = ""
        Try
            ' AndAlso and OrElse short-circuit, so the names are upper-cased only when the first
            ' test passes. A Nothing sysDesc is treated as empty text here. The remap must
            ' precede the Select Case, because it decides which branch runs.
            If v4Model = StringTable.ReadString(10763) AndAlso (If(sysDesc, "").ToUpper().IndexOf(StringTable.ReadString(15034)) > EmbeddedResource.ReadInt32(14956) OrElse v4Model.ToUpper().IndexOf(StringTable.ReadString(15034)) > EmbeddedResource.ReadInt32(14960)) Then
                v4Model = StringTable.ReadString(15034)
            End If

            ' Created before the Select Case because several branches read, add to or rewrite
            ' alertReader.Values. Its state goes into Errors at once, before any branch adds more.
            Dim alertReader As New PrinterAlertReader(deviceIPAddress, password, snmpVersion, v4Model, SnmpClient)
            Errors.UpdateState(alertReader.ValueState)

            Select Case v4Model
                Case StringTable.ReadString(10763)
                    ' Each of the four Boolean arguments is true when its embedded integer is
                    ' nonzero.
                    Dim statusValue As String = SnmpClient.GetMIBValue(deviceIPAddress, StringTable.ReadString(10598), password, snmpVersion, EmbeddedResource.ReadInt32(15056) <> 0, EmbeddedResource.ReadInt32(15060) <> 0, EmbeddedResource.ReadInt32(15064) <> 0, EmbeddedResource.ReadInt32(15068) <> 0)
                    ' The collector runs only when the status value has visible text. Otherwise
                    ' this branch's readings come only from the error code below, if any.
                    If Not String.IsNullOrWhiteSpace(statusValue) Then
                        Dim collector As New SnmpValueCollector2(deviceIPAddress.ToString(), password, snmpVersion, SnmpClient)
                        sSNMPValues = collector(statusValue)
                        Errors.AddIfNotNull(StringTable.ReadString(50033), collector.ValueDetails(statusValue), collector.State)
                    End If
                    ' The error code is appended after the collector's readings. The separator is
                    ' inserted only when there is already non-blank text, so an empty sSNMPValues
                    ' followed by a code gives just the trimmed code, with no leading separator.
                    If MatchesKnownPrefix(sysDesc) Then
                        Dim statusReader As New PrinterStatusReader2(deviceIPAddress, _mibTimeout)
                        Dim errorCode As String = statusReader.FindErrorCode()
                        ' Together with the Trim test below, this skips codes that are Nothing,
                        ' empty or whitespace only.
                        If Not String.IsNullOrEmpty(errorCode) Then
                            If errorCode.Trim() <> "" Then
                                sSNMPValues = sSNMPValues & If(sSNMPValues.Trim() <> "", StringTable.ReadString(50050), "") & errorCode.Trim()
                                Errors.AddIfNotNull(StringTable.ReadString(50055), statusReader.Details, CType(EmbeddedResource.ReadInt32(15080), PFValueState.[Enum]))
                            End If
                        End If
                    End If
                    sSNMPValues = sSNMPValues.TrimEnd(ChrW(EmbeddedResource.ReadInt32(15092)))

                Case StringTable.ReadString(15034)
                    Dim profile As New ProfileValue(SnmpClient.GetMIBValue(deviceIPAddress, StringTable.ReadString(50084), password, snmpVersion, EmbeddedResource.ReadInt32(15096) <> 0, EmbeddedResource.ReadInt32(15100) <> 0, EmbeddedResource.ReadInt32(15104) <> 0, EmbeddedResource.ReadInt32(15108) <> 0))
                    ' Each profile name is written as its key, a joiner, the name and a
                    ' terminator. Errors.AddIfNotNull runs once per entry with the same
                    ' profile.Details and State.
                    For Each profileEntry As KeyValuePair(Of Integer, String) In profile.Names
                        sSNMPValues = sSNMPValues & CStr(profileEntry.Key) & StringTable.ReadString(4622) & profileEntry.Value & StringTable.ReadString(4619)
                        Errors.AddIfNotNull(StringTable.ReadString(50157), profile.Details, profile.State)
                    Next

                Case StringTable.ReadString(4293)
                    ' An upper-cased text match on sysDesc chooses between one combined MIB value
                    ' stored under a single key and a walk over the device's alert list.
                    If sysDesc.ToUpper().Contains(StringTable.ReadString(4326)) Then
                        sSNMPValues = GetCombinedMibValue(deviceIPAddress.ToString(), password, snmpVersion)
                        Dim combinedValues As New Dictionary(Of String, String)
                        combinedValues.Add(StringTable.ReadString(2169), sSNMPValues)
                        Errors.AddIfNotNull(StringTable.ReadString(50198), combinedValues, CType(EmbeddedResource.ReadInt32(15136), PFValueState.[Enum]))
                    Else
                        Dim alertList As New DeviceAlertList()
                        alertList.LoadFromSnmp(deviceIPAddress, password, snmpVersion, SnmpClient)
                        For Each alertRecord As DeviceAlertRecord In alertList
                            Dim codeDescription As String = alertRecord.DescribeAlertCode()
                            ' A record with no code description is logged in Errors and shown as
                            ' display text. A record that has one becomes an alert entry instead.
                            If String.IsNullOrEmpty(codeDescription) Then
                                Errors.AddIfNotNull(StringTable.ReadString(50207), alertRecord.Details, CType(EmbeddedResource.ReadInt32(15140), PFValueState.[Enum]))
                                sSNMPValues &= alertRecord.BuildDisplayText()
                            Else
                                Dim severity As String = Support.SeverityConverter.ToAlertSeverity(alertRecord.NormalizeSeverity())
                                If alertReader IsNot Nothing Then
                                    ' The ContainsAlert check means records repeating the same
                                    ' severity, code description and device description add only
                                    ' one entry to the reader.
                                    If Not alertReader.ContainsAlert(severity, codeDescription, alertRecord.DeviceAlertDescription) Then
                                        Dim newEntry As New PrinterAlertReader.AlertEntry(severity, alertRecord.DeviceAlertCode & StringTable.ReadString(77) & alertRecord.DeviceAlertDescription, codeDescription, New Nullable(Of Integer)(EmbeddedResource.ReadInt32(15144)), New Nullable(Of Integer)(EmbeddedResource.ReadInt32(15148)), New Nullable(Of Integer)(EmbeddedResource.ReadInt32(15152)))
                                        alertReader.Values.Add(newEntry)
                                    End If
                                End If
                            End If
                            ' This clears only the loop's local reference. The list itself still
                            ' holds the record.
                            alertRecord = Nothing
                        Next
                    End If

                Case StringTable.ReadString(4557)
                    ' Each meter reading is appended as key, joiner, value and separator, and also
                    ' recorded alone in Errors under a fixed key.
                    For Each meterEntry As KeyValuePair(Of String, String) In New SnmpMeterReader2(deviceIPAddress, password, snmpVersion, SnmpClient).Values
                        sSNMPValues = sSNMPValues & meterEntry.Key & StringTable.ReadString(77) & meterEntry.Value & StringTable.ReadString(50050)
                        Dim meterValues As New Dictionary(Of String, String)
                        meterValues.Add(StringTable.ReadString(2178), meterEntry.Key & StringTable.ReadString(77) & meterEntry.Value)
                        Errors.AddIfNotNull(StringTable.ReadString(50244), meterValues, CType(EmbeddedResource.ReadInt32(15180), PFValueState.[Enum]))
                    Next
                    ' TrimEnd with a character array removes every trailing character that appears
                    ' in the separator, in any order and count, not just one copy of the separator
                    ' string.
                    sSNMPValues = sSNMPValues.TrimEnd(StringTable.ReadString(50050).ToCharArray())

                Case StringTable.ReadString(4572)
                    ' Each decoded status pair is appended and also recorded in Errors as its own
                    ' one-entry dictionary.
                    For Each statusEntry As KeyValuePair(Of String, String) In New PrinterStatusDecoder(deviceIPAddress, password, snmpVersion, SnmpClient).Values
                        sSNMPValues = sSNMPValues & statusEntry.Key & StringTable.ReadString(50050) & statusEntry.Value & StringTable.ReadString(4619)
                        Dim statusValues As New Dictionary(Of String, String)
                        statusValues.Add(statusEntry.Key, statusEntry.Value)
                        Errors.AddIfNotNull(StringTable.ReadString(50267), statusValues, CType(EmbeddedResource.ReadInt32(15208), PFValueState.[Enum]))
                    Next
                    sSNMPValues = sSNMPValues.TrimEnd(StringTable.ReadString(50050).ToCharArray())

                Case StringTable.ReadString(4353)
                    ' The same pattern as the branch above, with a different joiner between key
                    ' and value.
                    For Each printerEntry As KeyValuePair(Of String, String) In New PrinterStatusReader(deviceIPAddress, password, snmpVersion, SnmpClient).Values
                        sSNMPValues = sSNMPValues & printerEntry.Key & StringTable.ReadString(4609) & printerEntry.Value & StringTable.ReadString(4619)
                        Dim printerValues As New Dictionary(Of String, String)
                        printerValues.Add(printerEntry.Key, printerEntry.Value)
                        Errors.AddIfNotNull(StringTable.ReadString(50288), printerValues, CType(EmbeddedResource.ReadInt32(15236), PFValueState.[Enum]))
                    Next
                    sSNMPValues = sSNMPValues.TrimEnd(StringTable.ReadString(50050).ToCharArray())

                ' For these two models, only alert entries with one specific code and a location
                ' add to the readings. Each adds a single character of the location's text, at an
                ' index parsed from a string-table value. If that index is beyond the text's
                ' length, the exception reaches the Catch and the whole result becomes empty.
                Case StringTable.ReadString(35466), StringTable.ReadString(11124)
                    For Each entry As PrinterAlertReader.AlertEntry In alertReader.Values
                        If entry.prtAlertCode = StringTable.ReadString(3988) Then
                            If entry.prtAlertLocation.HasValue Then
                                sSNMPValues = sSNMPValues & CStr(entry.prtAlertLocation.ToString()(CInt(StringTable.ReadString(1853)))) & StringTable.ReadString(50050)
                            End If
                        End If
                    Next
                    ' The trailing separator is trimmed only when some location was appended.
                    If Not String.IsNullOrEmpty(sSNMPValues) Then
                        sSNMPValues = sSNMPValues.TrimEnd(StringTable.ReadString(50050).ToCharArray())
                    End If

                ' Rewrites the code and description of each entry whose description parses to a
                ' value, before BuildAlertText reads the entries. Entries that give an empty
                ' ParsedValue keep their original fields.
                Case StringTable.ReadString(12527), StringTable.ReadString(15458)
                    For Each entry As PrinterAlertReader.AlertEntry In alertReader.Values
                        Dim parser As New CodeParser(entry.prtAlertDescription)
                        If Not String.IsNullOrEmpty(parser.ParsedValue) Then
                            entry.prtAlertCode = parser.GetCodeNumber()
                            entry.prtAlertDescription = parser.ParsedValue & StringTable.ReadString(77) & parser.GetDescription()
                        End If
                    Next
            End Select

            ' Built after the branch so that entries added or rewritten above are included.
            ' FilterCharacters runs only on non-empty text.
            alertText = alertReader.BuildAlertText()
            If Not String.IsNullOrEmpty(alertText) Then
                alertText = FilterCharacters(alertText)
            End If
            ValueStates.Add(StringTable.ReadString(6541), alertReader.ValueState)
            If alertReader.Values IsNot Nothing Then
                For Each entry As PrinterAlertReader.AlertEntry In alertReader.Values
                    ' Every entry's details are recorded with the reader's overall state, not a
                    ' state of their own.
                    Errors.AddIfNotNull(StringTable.ReadString(50317), entry.Details, alertReader.ValueState)
                Next
            End If
            ' Runs after all Errors additions, so the combined state covers the reader, the branch
            ' and each alert entry.
            Support.ValueStateHelper.UpdateState(ValueStates, StringTable.ReadString(6657), Errors.ValueState)

            If Not String.IsNullOrEmpty(sSNMPValues) Then
                returnVal = StringTable.ReadString(15397) & sSNMPValues & StringTable.ReadString(50344) & alertText
                ' Trimming a trailing character here can shorten the end of the alert text itself,
                ' because the alert text comes last.
                returnVal = returnVal.TrimEnd(ChrW(EmbeddedResource.ReadInt32(15252)))
            Else
                returnVal = alertText
            End If
        Catch ex As Exception
            ' Logs the message and the device address. The stack trace is written only when trace
            ' logging is enabled.
            _logger.Error(StringTable.ReadString(50349), ex.Message, deviceIPAddress)
            If _logger.IsTraceEnabled Then
                _logger.Trace(ex.StackTrace)
            End If
            returnVal = ""
        End Try

        Return returnVal
    End Function

#End Region

End Class
