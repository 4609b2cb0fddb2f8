' Builds a text report for one device from SNMP reads, selected by a function code. Most branches
' either append labelled lines to strReturn directly or collect key/value pairs in dicReturn.
' Collected pairs are appended to strReturn after the Try block. The table-reading and device-info
' branches also record a value state per key in ValueStates under the same key used in dicReturn.
' Any exception inside the Try logs the error and returns an empty report, so callers never see
' partial output from a failed read.
#Region "Imports statements"

Imports IXMEBEX.Fallback.PELRARIO.Common
Imports System.Globalization
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

#End Region
Partial Friend Class SnmpValueReader2

#Region "Function: BuildReport()"

#Region "Parameter descriptions"
    'strDeviceAddress - The device address which the request is intended for
    'strFunctionCode - The function code selecting what is read
    'nodeID - The node identifier passed on to the SNMP client
#End Region

    ''' <summary>
    ''' intSetting is passed unchanged to every SNMP call. intTableMode is used only by the
    ''' table-reader branch, where it becomes a Boolean by comparison with a resource constant.
    ''' </summary>
    Public Function BuildReport(ByVal strDeviceAddress As String,
                                ByVal strFunctionCode As String,
                                ByVal nodeID As String,
                                ByVal intSetting As Integer,
                                ByVal intTableMode As Integer) As String
        ' Starts empty, so a function code that matches no Case returns "" with nothing logged.
        Dim strReturn As String = ""
        Dim strTemp As String = ""
        Dim dicReturn As Dictionary(Of String, String) = Nothing

        Try
            ' The code is upper-cased and trimmed before matching. A Nothing code throws here,
            ' which the Catch turns into an empty report.
            Select Case strFunctionCode.ToUpper.Trim
                Case StringTable.ReadString(10763)
                    Dim strResult As String = ""
                    ' Each of the four flags is a resource integer turned into a Boolean by "<>
                    ' 0". Each value is read separately, and an empty result just omits that line,
                    ' so the report can hold any subset of the four lines.
                    strResult = SnmpClient.GetMIBValue(strDeviceAddress, StringTable.ReadString(11166), nodeID, intSetting, EmbeddedResource.ReadInt32(3176) <> 0, EmbeddedResource.ReadInt32(3180) <> 0, EmbeddedResource.ReadInt32(3184) <> 0, EmbeddedResource.ReadInt32(3188) <> 0)
                    If strResult <> "" Then
                        ' The raw hex result is converted by HexToRoundedSingle, whose second
                        ' argument is read from the resource. The number is formatted with a fixed
                        ' culture from the string table, so the decimal separator does not follow
                        ' the thread's current culture.
                        strReturn = strReturn & StringTable.ReadString(11249) & HexToRoundedSingle(strResult, EmbeddedResource.ReadInt32(3196)).ToString(New CultureInfo(StringTable.ReadString(4625))) & StringTable.ReadString(11280)
                    End If

                    strResult = SnmpClient.GetMIBValue(strDeviceAddress, StringTable.ReadString(11285), nodeID, intSetting, EmbeddedResource.ReadInt32(3200) <> 0, EmbeddedResource.ReadInt32(3204) <> 0, EmbeddedResource.ReadInt32(3208) <> 0, EmbeddedResource.ReadInt32(3212) <> 0)
                    If strResult <> "" Then
                        strReturn = strReturn & StringTable.ReadString(11368) & HexToRoundedSingle(strResult, EmbeddedResource.ReadInt32(3220)).ToString(New CultureInfo(StringTable.ReadString(4625))) & StringTable.ReadString(11280)
                    End If

                    strResult = SnmpClient.GetMIBValue(strDeviceAddress, StringTable.ReadString(11397), nodeID, intSetting, EmbeddedResource.ReadInt32(3224) <> 0, EmbeddedResource.ReadInt32(3228) <> 0, EmbeddedResource.ReadInt32(3232) <> 0, EmbeddedResource.ReadInt32(3236) <> 0)
                    If strResult <> "" Then
                        strReturn = strReturn & StringTable.ReadString(11480) & HexToRoundedSingle(strResult, EmbeddedResource.ReadInt32(3244)).ToString(New CultureInfo(StringTable.ReadString(4625))) & StringTable.ReadString(11280)
                    End If

                    strResult = SnmpClient.GetMIBValue(strDeviceAddress, StringTable.ReadString(11515), nodeID, intSetting, EmbeddedResource.ReadInt32(3248) <> 0, EmbeddedResource.ReadInt32(3252) <> 0, EmbeddedResource.ReadInt32(3256) <> 0, EmbeddedResource.ReadInt32(3260) <> 0)
                    If strResult <> "" Then
                        strReturn = strReturn & StringTable.ReadString(11598) & HexToRoundedSingle(strResult, EmbeddedResource.ReadInt32(3268)).ToString(New CultureInfo(StringTable.ReadString(4625))) & StringTable.ReadString(11280)
                    End If

                ' Two function codes share this branch. It reuses the four labels and line
                ' terminator of the first branch but appends the raw results without converting
                ' them.
                Case StringTable.ReadString(10768), StringTable.ReadString(10779)
                    Dim strResult As String = SnmpClient.GetMIBValue(strDeviceAddress, StringTable.ReadString(11631), nodeID, intSetting, EmbeddedResource.ReadInt32(3272) <> 0, EmbeddedResource.ReadInt32(3276) <> 0, EmbeddedResource.ReadInt32(3280) <> 0, EmbeddedResource.ReadInt32(3284) <> 0)
                    If strResult <> "" Then
                        strReturn = strReturn & StringTable.ReadString(11249) & strResult & StringTable.ReadString(11280)
                    End If

                    strResult = SnmpClient.GetMIBValue(strDeviceAddress, StringTable.ReadString(11712), nodeID, intSetting, EmbeddedResource.ReadInt32(3292) <> 0, EmbeddedResource.ReadInt32(3296) <> 0, EmbeddedResource.ReadInt32(3300) <> 0, EmbeddedResource.ReadInt32(3304) <> 0)
                    If strResult <> "" Then
                        strReturn = strReturn & StringTable.ReadString(11368) & strResult & StringTable.ReadString(11280)
                    End If

                    strResult = SnmpClient.GetMIBValue(strDeviceAddress, StringTable.ReadString(11793), nodeID, intSetting, EmbeddedResource.ReadInt32(3312) <> 0, EmbeddedResource.ReadInt32(3316) <> 0, EmbeddedResource.ReadInt32(3320) <> 0, EmbeddedResource.ReadInt32(3324) <> 0)
                    If strResult <> "" Then
                        strReturn = strReturn & StringTable.ReadString(11480) & strResult & StringTable.ReadString(11280)
                    End If

                    strResult = SnmpClient.GetMIBValue(strDeviceAddress, StringTable.ReadString(11874), nodeID, intSetting, EmbeddedResource.ReadInt32(3332) <> 0, EmbeddedResource.ReadInt32(3336) <> 0, EmbeddedResource.ReadInt32(3340) <> 0, EmbeddedResource.ReadInt32(3344) <> 0)
                    If strResult <> "" Then
                        strReturn = strReturn & StringTable.ReadString(11598) & strResult & StringTable.ReadString(11280)
                    End If

                Case StringTable.ReadString(4293)
                    dicReturn = New Dictionary(Of String, String)
                    If _mibDefinitions IsNot Nothing Then
                        If _mibDefinitions.DeviceInfo IsNot Nothing Then
                            ' Entries are taken only when the dictionary holds more than the
                            ' resource threshold. Each value is the first non-empty string of its
                            ' list, wrapped in a PFDataValue and converted to a string.
                            If _mibDefinitions.DeviceInfo.Count > EmbeddedResource.ReadInt32(3352) Then
                                For Each myItem As KeyValuePair(Of String, List(Of String)) In _mibDefinitions.DeviceInfo
                                    If Not dicReturn.ContainsKey(myItem.Key) Then
                                        dicReturn.Add(myItem.Key, CStr(PFDataValue.Create(CType(EmbeddedResource.ReadInt32(3356), PFValueState.Enum), FirstNonEmpty(myItem.Value))))
                                    Else
                                        dicReturn.Item(myItem.Key) = CStr(PFDataValue.Create(CType(EmbeddedResource.ReadInt32(3360), PFValueState.Enum), FirstNonEmpty(myItem.Value)))
                                    End If
                                    ' ValueStates.Add throws if the key is already present from an
                                    ' earlier call, and the Catch then empties the whole report.
                                    ValueStates.Add(myItem.Key, CType(EmbeddedResource.ReadInt32(3364), PFValueState.Enum))
                                Next
                            End If
                        End If
                    End If
                    ' The formatter fallback runs only when no device-info entries were collected.
                    ' Each lookup path is a shared prefix, the device address and a per-item
                    ' suffix, and a blank lookup result skips that formatter call.
                    If dicReturn.Count = 0 Then
                        strTemp = _formatter.ReadPathValue(StringTable.ReadString(10967) & strDeviceAddress & StringTable.ReadString(10982))
                        If strTemp.Trim <> "" Then
                            ' strReturn is handed to the formatter. In this branch any report text
                            ' comes only through these two calls, because dicReturn stays empty.
                            _formatter.ProcessLicenseLimit(strTemp, Nothing, Nothing, strReturn)
                        End If

                        strTemp = _formatter.ReadPathValue(StringTable.ReadString(10967) & strDeviceAddress & StringTable.ReadString(11089))
                        If strTemp.Trim <> "" Then
                            _formatter.ProcessOverallStatus(strTemp, Nothing, Nothing, strReturn)
                        End If
                    End If

                Case StringTable.ReadString(11124)
                    ' Uses the same path prefix as the fallback above, with another suffix. This
                    ' branch never fills dicReturn.
                    strTemp = _formatter.ReadPathValue(StringTable.ReadString(10967) & strDeviceAddress & StringTable.ReadString(11955))
                    If strTemp.Trim <> "" Then
                        _formatter.ProcessNodeStatus(strTemp, strReturn)
                    End If

                Case StringTable.ReadString(11153)
                    dicReturn = New Dictionary(Of String, String)
                    ' The reader is built and enumerated in one expression. Each key gets a fixed
                    ' string prefix, so two reader keys that match after prefixing make Add throw
                    ' and empty the report.
                    For Each myValue As KeyValuePair(Of String, PFDataValue) In New SnmpTableReader(strDeviceAddress, nodeID, intSetting, intTableMode <> EmbeddedResource.ReadInt32(3380), SnmpClient).Values
                        dicReturn.Add(StringTable.ReadString(6593) & myValue.Key, CStr(myValue.Value.value & StringTable.ReadString(4636)))
                        ValueStates.Add(StringTable.ReadString(6593) & myValue.Key, myValue.Value.valuestate)
                    Next

                Case StringTable.ReadString(4572)
                    Dim strResult As String = SnmpClient.GetMIBValue(strDeviceAddress, StringTable.ReadString(11980), nodeID, intSetting, EmbeddedResource.ReadInt32(3384) <> 0, EmbeddedResource.ReadInt32(3388) <> 0, EmbeddedResource.ReadInt32(3392) <> 0, EmbeddedResource.ReadInt32(3396) <> 0)
                    ' A missing result, or one equal to a particular string-table value, selects
                    ' the first OID. Any other result selects the second.
                    Dim strOid As String = If(strResult Is Nothing OrElse strResult.Trim() = StringTable.ReadString(12059), StringTable.ReadString(12064), StringTable.ReadString(12141))
                    ' Walks the SNMP tree under the chosen OID and returns a dictionary keyed by
                    ' full OID. A Nothing result simply yields no lines.
                    Dim lngetAllTableValuesTemp As Dictionary(Of String, String) = SnmpClient.SNMP_GetAllTreeValuesStartingAt(strDeviceAddress, strOid, "", nodeID, intSetting, EmbeddedResource.ReadInt32(3404) <> 0, EmbeddedResource.ReadInt32(3408) <> 0)

                    If lngetAllTableValuesTemp IsNot Nothing Then
                        ' The per-level sums are produced only when a particular child of the
                        ' chosen OID exists and is not the same marker value tested above.
                        If lngetAllTableValuesTemp.ContainsKey(strOid & StringTable.ReadString(12216)) Then
                            If lngetAllTableValuesTemp.Item(strOid & StringTable.ReadString(12216)).Trim() <> StringTable.ReadString(12059) Then
                                Dim decTempMajor As Decimal
                                Dim decTempTotal As Decimal
                                decTempTotal = 0
                                decTempMajor = 0

                                Dim sevLevel As String() = {StringTable.ReadString(1856), StringTable.ReadString(1867), StringTable.ReadString(1891), StringTable.ReadString(1876)}
                                ' Loop bounds and step come from the resource. Each j addresses
                                ' one child OID and, after subtracting an offset, one of the four
                                ' entries of sevLevel.
                                For j As Integer = EmbeddedResource.ReadInt32(3436) To EmbeddedResource.ReadInt32(3488) Step EmbeddedResource.ReadInt32(3484)
                                    If lngetAllTableValuesTemp.ContainsKey(strOid & StringTable.ReadString(4622) & j) Then
                                        Dim decTemp As Decimal
                                        ' Double.Parse uses the invariant culture, and a value
                                        ' that is not numeric throws, which empties the report.
                                        ' The floor is taken before the division: a raw 7.9
                                        ' becomes 7 first, though the quotient may still carry a
                                        ' fraction.
                                        decTemp = CDec(Math.Floor(Double.Parse(lngetAllTableValuesTemp(strOid & StringTable.ReadString(4622) & j), CultureInfo.InvariantCulture)) / EmbeddedResource.ReadDouble(3440))
                                        ' Only levels above the resource threshold count toward
                                        ' the major sum, while every level present counts toward
                                        ' the total. For example, with per-level values 2, 0.5 and
                                        ' 1, of which only the last two lie above the threshold,
                                        ' the major sum is 1.5 and the total is 3.5.
                                        If j > EmbeddedResource.ReadInt32(3448) Then
                                            decTempMajor = decTempMajor + decTemp
                                        End If
                                        decTempTotal = decTempTotal + decTemp
                                        ' The index into sevLevel must fall between 0 and 3. An
                                        ' index outside that range throws, and the report is
                                        ' emptied. Levels whose OID is absent add no line and
                                        ' contribute zero to both sums.
                                        strReturn = strReturn & StringTable.ReadString(6593) & sevLevel(j - EmbeddedResource.ReadInt32(3468)) & StringTable.ReadString(12221) & decTemp.ToString(New CultureInfo(StringTable.ReadString(4625))) & StringTable.ReadString(11280)
                                    End If
                                Next j
                                ' The major sum and the total are appended even when no level was
                                ' present, and then both read 0.
                                strReturn = strReturn & StringTable.ReadString(12242) & decTempMajor.ToString(New CultureInfo(StringTable.ReadString(4625))) & StringTable.ReadString(11280)
                                strReturn = strReturn & StringTable.ReadString(12305) & decTempTotal.ToString(New CultureInfo(StringTable.ReadString(4625))) & StringTable.ReadString(11280)
                            End If
                        End If
                    End If

            End Select

        Catch ex As Exception
            ' Only the message is logged at error level. The stack trace is logged only when debug
            ' logging is enabled.
            _logger.Error(StringTable.ReadString(12358) & ex.Message)
            If _logger.IsDebugEnabled Then
                _logger.Debug(ex.StackTrace)
            End If
            ' Clearing both results means a failure anywhere in a branch discards all text already
            ' built, and the caller gets "".
            strReturn = ""
            dicReturn = Nothing
        End Try
        ' This block runs outside the Try. Dictionary entries collected before an exception were
        ' dropped in the Catch. An exception thrown while appending them is
        ' not caught here.
        If dicReturn IsNot Nothing Then
            ' Entries are appended only when their count exceeds the resource threshold.
            If dicReturn.Count > EmbeddedResource.ReadInt32(3492) Then
                For Each objItem As KeyValuePair(Of String, String) In dicReturn
                    ' Each pair is written as key, separator, value and terminator, after any text
                    ' already in strReturn. The pairs appear in the dictionary's enumeration
                    ' order.
                    strReturn = strReturn & objItem.Key & StringTable.ReadString(4609) & objItem.Value & StringTable.ReadString(4647)
                Next
            End If
        End If

        ' An unmatched code, a failure, or a branch whose reads all came back empty each produce
        ' "".
        Return strReturn
    End Function
#End Region

End Class
