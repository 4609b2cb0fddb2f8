' Reads one text value from a device over SNMP: a read-type code picks the MIB object or OID to
' query, and a chain of fallbacks runs while the value is still empty or "ERROR". The fallbacks
' run in order: sysLocation, the tail of sysDescr for serial-number requests, a MIB/OID read, a
' string read, then sysUpTime. Each stage runs only if the earlier ones left nothing usable, so an
' earlier source always wins. It uses the class fields _mibDefinitions, _formatter and
' _mibTimeout, adds to ValueStates, and returns a trimmed string, or "" on any exception.
Imports System.Text.RegularExpressions
Imports IXMEBEX.Fallback.PELRARIO.Common

Partial Friend Class SnmpValueReader2 : Implements IDisposable

    ''' <summary>
    ''' description does two jobs: it is the fallback source for some codes, and it picks branches
    ''' by case-insensitive substrings such as "SERIAL", "OID", "MIB", "STRING" and "DESCR".
    ''' instance and index are passed unchanged to every SNMP call.
    ''' </summary>
    Public Function ReadValue(ipAddress As String, readType As String, description As String, instance As String, index As Integer) As String

        ' Branches that assign nothing leave o empty, which lets the fallback chain below take
        ' over.
        Dim o As String = ""
        Try
            ' This read sits inside the Try, so a failure here returns "". The value is used only
            ' by the OID/MIB fallback.
            Dim u As Long = GetSnmpInt(ipAddress, instance, index)

            ' This test is case-sensitive and runs before trimming, so only the exact text
            ' "IFMACADDRESS" is redirected. Because And evaluates both sides, description.ToUpper
            ' always runs.
            If readType = "IFMACADDRESS" And description.ToUpper.Contains("GETMACADDRESS") Then readType = "GETMACADDRESS"

            ' The Select works on this normalized copy, so " u" matches "U". The later
            ' OID/MIB/STRING checks use readType itself, uppercased.
            Dim valueType As String = readType.Trim.ToUpper
            Select Case valueType
                Case "Y"
                    ' Info Collector : Physical location name
                    o = SnmpClient.GetMIBValue(ipAddress, "sysPhysicalLocationName", instance, index)
                Case "U"
                    ' Info Collector : Host Name
                    o = SnmpClient.GetMIBValue(ipAddress, "sysName", instance, index)
                    ' The sysName goes through StripUnwantedChars with the "SNMP_1.0.0.0.1_"
                    ' marker, the same as the Case Else default.
                    o = StripUnwantedChars(o, "SNMP_1.0.0.0.1_", True)
                Case "AMU"
                    ' Info Collector : Alarm monitoring Unit
                    Select Case GetSnmpInt(ipAddress, instance, index)
                        Case 1
                            ' Info Collector : AMU Board Serial Number
                            o = SnmpClient.GetMIBValue(ipAddress, "idxBrdID", instance, index)
                        Case 2
                            ' Info Collector : AMU Unit Serial Number
                            o = SnmpClient.GetMIBValue(ipAddress, "iduSerialNmb", instance, index)
                        Case Else
                            ' Info Collector : AMU Unit Serial Number
                            o = SnmpClient.GetMIBValue(ipAddress, "iduSerialNmb", instance, index)
                    End Select
                Case "CPXYZ"
                    ' Info collector : T1-Registration ID
                    o = SnmpClient.GetMIBValue(ipAddress, ".1.3.6.1.4.1.2346.10.2000.4.1.1.20", instance, index)
                    ' The serial-number OID is tried only when the registration read is blank,
                    ' including whitespace-only.
                    If o.Trim = "" Then
                        ' Info collector : T1-Serial Number
                        o = SnmpClient.GetMIBValue(ipAddress, ".1.3.6.1.4.1.2346.10.2000.4.1.1.22", instance, index)
                    End If

                    Dim l_sValue As String
                    ' Next comes the first non-empty value stored under "VALIDIEMESOUEST", then a
                    ' code extracted from description as the last resort.
                    If o.Trim = "" AndAlso _mibDefinitions IsNot Nothing Then
                        l_sValue = FirstNonEmpty(_mibDefinitions.AllValues("VALIDIEMESOUEST"))
                        If Not String.IsNullOrEmpty(l_sValue) Then
                            o = l_sValue
                        End If
                    End If

                    If o.Trim = "" Then
                        o = CodeExtractor.ExtractCode(description)
                    End If

                    ' Embedded NUL characters are removed so they don't survive into the returned
                    ' text.
                    o = o.Replace(Convert.ToChar(0), "")
                Case "DESC"
                    ' Info collector : ifAlias
                    If description.ToUpper.Contains("ICMP") _
                        OrElse description.ToUpper.Contains("TCP") _
                        OrElse description.ToUpper.Contains("ALETEK") _
                        OrElse description.ToUpper.Contains("DCOREPS") _
                        OrElse description.ToUpper.Contains("CRYSTALBATTERY") _
                        OrElse description.ToUpper.Contains("CRYSTALEV") _
                        OrElse description.ToUpper.Contains("CRYSTALAIRCON") _
                        OrElse description.ToUpper.Contains("CRYSTAL") _
                        OrElse description.ToUpper.Contains("ATOS") _
                        OrElse description.ToUpper.Contains("PWRPRS") _
                        OrElse description.ToUpper.Contains("EQMAN") _
                        OrElse description.ToUpper.Contains("HUAWEI") _
                        OrElse description.ToUpper.Contains("HPE") _
                        OrElse description.ToUpper.Contains("CISCO") _
                        OrElse description.ToUpper.Contains("FIRMWARE") _
                        OrElse description.ToUpper.Contains("URIEL") _
                        OrElse description.ToUpper.Contains("MONOBLOC") _
                        OrElse description.ToUpper.Contains("OPTIMEABATTERY") _
                        OrElse description.ToUpper.Contains("BSU") _
                        OrElse description.ToUpper.Contains("MRNS") _
                        OrElse description.ToUpper.Contains("MRFTBATTERY") _
                        OrElse description.ToUpper.Contains("LUMIBATTERY") _
                        Then
                        ' ifAlias is read only when description contains one of the listed
                        ' keywords. For any other description, segment 0 of the IP address from
                        ' _formatter is used.
                        o = SnmpClient.GetMIBValue(ipAddress, "ifAlias", instance, index)
                    Else
                        o = _formatter.ExtractSegment(ipAddress, 0)
                    End If
                Case "MAINSAMU"
                    ' Info Collector : MRNS Product ID
                    o = SnmpClient.GetMIBValue(ipAddress, "strProductID", instance, index)
                    ' When Config.Models contains "0", the board serial replaces the product ID
                    ' just read.
                    If Config.Models.Contains(CStr(0)) Then
                        ' Info Collector : MRNS Board Serial Number
                        o = SnmpClient.GetMIBValue(ipAddress, "idxBrdID", instance, index)
                    End If
                Case "MUXSERIAL"
                    ' Info collector : TX Equipement Serial Number
                    If description.ToUpper.IndexOf("RALL") > -1 Then
                        ' Info Collector : EriRaLMuxEquipementSerialNumber
                        o = SnmpClient.GetMIBValue(ipAddress, "EriRaLMuxEquipementSerialNumber", instance, index)
                        ' Only this branch trims here; the final Return trims every result anyway.
                        o = o.Trim
                    Else
                        ' Info Collector : EriIxMUXEquipementSerialNumber
                        o = SnmpClient.GetMIBValue(ipAddress, "EriIxMUXEquipementSerialNumber", instance, index)
                    End If
                Case "GETMACADDRESS"
                    ' Info Collector : Interface MAC address
                    Dim tmp As String = SnmpClient.GetMIBValue(ipAddress, "ifPhysAddress", instance, index)
                    ' Values of fewer than 17 characters are dropped and left to the fallbacks
                    ' below.
                    If tmp.Length >= 17 Then
                        ' For example, "00:1A:2B:3C:4D:5E" is exactly 17 characters, so it is
                        ' kept.
                        o = tmp
                    End If
                Case "TXSSN"
                    ' Info collector : TX Remote Serial Number
                    o = SnmpClient.GetMIBValue(ipAddress, "cirTopoCTNEsnFormatted", instance, index)
                Case "PEMNETBITZ"
                    ' Info Collector : netbitz probe serial number
                    o = SnmpClient.GetMIBValue(ipAddress, "probewhoamiserialnumber", instance, index)
                Case "PSS2K"
                    ' Info collector : PWS chassis Serial Number
                    o = SnmpClient.GetMIBValue(ipAddress, "topChasSerialNumber", instance, index)
                Case "I"
                    ' Info Collector : Location
                    o = SnmpClient.GetMIBValue(ipAddress, "sysLocation", instance, index)
                    ' sysLocation is tried first, then sysContact, then _formatter.ReadFallback,
                    ' each only while the value is still blank.
                    If String.IsNullOrEmpty(o.Trim) Then
                        o = SnmpClient.GetMIBValue(ipAddress, "sysContact", instance, index)
                    End If
                    If String.IsNullOrEmpty(o.Trim) Then
                        _formatter.ReadFallback(ipAddress, o)
                    End If
                    If String.IsNullOrEmpty(o.Trim) AndAlso description.ToUpper.IndexOf("DESCR") > -1 Then
                        ' The greedy pattern takes the text between the first "(" and the last
                        ' ")", so "Switch (AB12)" gives "AB12". With no match, Groups(1).Value is
                        ' "".
                        o = Regex.Match(SnmpClient.GetMIBValue(ipAddress, "entPhysicalDescr", instance, index), "\((.*)\)", RegexOptions.None).Groups(1).Value
                    End If
                Case "IFMACADDRESS"
                    ' Info Collector : Interface MAC address
                    o = SnmpClient.GetMIBValue(ipAddress, "ifPhysAddress", instance, index)
                Case "MWR1941" ' Get MW Radio slot Serial
                    Dim mo As New SnmpStatusResult(ipAddress, instance, index, SnmpClient)

                    ' Only a valid result is used, and it is also recorded as VALID_VALUE under
                    ' "VALIDIEMESOUEST" in ValueStates.
                    If mo.ValueState = PFValueState.[Enum].VALID_VALUE Then

                        o = mo.Value
                        ValueStates.Add("VALIDIEMESOUEST", PFValueState.[Enum].VALID_VALUE)
                    End If
                Case "MICROSOFTNLBA"
                    Dim keyValue As KeyValuePair(Of String, String)
                    ' Each entry overwrites o, so the last row's value is kept. An empty tree
                    ' leaves o as "".
                    For Each keyValue In SnmpClient.SNMP_GetAllTreeValues(ipAddress, "cacheEntryRowStatus", instance, index)
                        o = keyValue.Value
                    Next
                Case "TNET1000MIB"
                    o = SnmpClient.GetMIBValue(ipAddress, ".1.3.6.1.4.1.47390.500.1.0", instance, index)
                Case Else
                    ' Unknown codes fall back to the cleaned sysName, the same as "U".
                    o = SnmpClient.GetMIBValue(ipAddress, "sysName", instance, index)
                    o = StripUnwantedChars(o, "SNMP_1.0.0.0.1_", True)
            End Select

            ' First fallback: sysLocation replaces an empty value or the "ERROR" marker.
            If String.IsNullOrEmpty(o) Or (o = "ERROR") Then

                o = SnmpClient.GetMIBValue(ipAddress, "sysLocation", instance, index)
            End If

            ' Serial-number requests that still have no value, or have "N/A", take the text after
            ' the last colon of sysDescr with its parentheses removed. For example, "Model X: (SN
            ' 42)" gives "SN 42".
            If Support.TextHelper.FindPosition(description.ToUpper, "SERIAL") > 0 And (o = "" Or o = "N/A") Then
                Dim sysDescr As String = SnmpClient.GetMIBValue(ipAddress, "sysDescr", instance, index)
                If sysDescr.Trim.Length > 0 Then
                    ' With no colon, LastIndexOf returns -1, so the start passed is 0.
                    o = Support.TextHelper.SubstringRange(sysDescr, sysDescr.LastIndexOf(":") + 1, sysDescr.Length)
                    o = o.Replace(")", "")
                    o = o.Replace("(", "")
                    o = o.Trim
                End If
            End If

            If o = "" Or o = "ERROR" Then
                ' A match on "OID" or "MIB" in either description or readType triggers the MIB
                ' read.
                If description.ToUpper.IndexOf("OID") >= 0 Or description.ToUpper.IndexOf("MIB") > -1 Or readType.ToUpper.IndexOf("OID") > -1 Or readType.ToUpper.IndexOf("MIB") > -1 Then
                    ' u comes from the read made at the start of the Try.
                    o = ReadMibValue(description, u, ipAddress, instance, index)
                End If
            End If

            If o = "" Or o = "ERROR" Then
                If description.ToUpper.IndexOf("STRING") > -1 Or readType.ToUpper.IndexOf("STRING") > -1 Then
                    o = ReadStringValue(ipAddress, instance, index)
                End If
            End If

            ' This stage runs for any empty value, but for "ERROR" only when description contains
            ' "Uptime" or "UPTIME". o is passed to ExtractDuration as its last argument.
            If o = "" Or (o = "ERROR" And (description.IndexOf("Uptime") > -1 OrElse description.IndexOf("UPTIME") > -1)) Then
                Dim result As String
                Dim parser As New FieldParser(_mibTimeout)
                result = parser.Query("GET " & ipAddress & " sysUpTime")
                ' A blank query reply skips extraction, so o stays unchanged.
                If result.Trim <> "" Then
                    parser.ExtractDuration(result, "", "", "", o)
                End If
            End If

            If o = "ERROR" Then
                ' An "ERROR" that no fallback replaced is returned as "".
                o = ""
            End If

        Catch ex As Exception
            ' Any exception, including one from a fallback stage, discards whatever value was
            ' already found.
            o = ""
        End Try
        Return o.Trim()
    End Function

End Class
