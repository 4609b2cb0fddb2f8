' Turns raw text into a short uppercase code and gathers SNMP readings from a device into keyed
' tables. ExtractCode normalizes line breaks, splits the text on Chr(11) and takes the first
' two-character alphanumeric field that is not OK or NA. If there is none, it takes the first
' single-character one. IsCharSuitable is the ASCII letter-or-digit test both passes use. Each
' snapshot class fills a case-insensitive dictionary of PFDataValue in its constructor, with one
' SNMP query per entry; query text, flags and states are read from StringTable and
' EmbeddedResource by numeric offset. ExtendedDeviceSnapshot also adds two entries computed from
' earlier ones, so its queries must run in the listed order.
Imports System
Imports System.Collections.Generic
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Friend Class CodeExtractor

    Public Shared Function ExtractCode(ByVal fileContents As String) As String
        Try
            Dim res As String
            ' Carriage returns are dropped, and line feeds and Chr(27) become spaces. A field
            ' containing any of them changes length or gains a space, so it fails the one- or
            ' two-character alphanumeric tests.
            res = fileContents.Replace(Chr(13), "")
            res = res.Replace(Chr(10), Chr(32))
            res = res.Replace(Chr(27), Chr(32))

            ' With Int16 counters, a split of more than 32767 fields overflows the loop, and the
            ' Catch returns an empty string.
            Dim i, IChr As Int16
            Dim res1 As String = ""
            Dim strCnts() As String = Nothing
            ' Chr(11) separates the fields. Text with no separator splits into a single element,
            ' so the Length > 1 check gives an empty result.
            strCnts = res.Split(Chr(11))
            If Not strCnts Is Nothing Then
                If strCnts.Length > 1 Then
                    For i = 0 To strCnts.GetUpperBound(0)
                        ' The first two-character alphanumeric field other than OK and NA ends
                        ' the loop, so later fields of another length or with a non-alphanumeric
                        ' character no longer clear it.
                        If strCnts(i).Length = 2 Then
                            If IsCharSuitable(strCnts(i)) Then
                                IChr = IChr + 1
                                If Not strCnts(i) = "OK" And Not strCnts(i) = "NA" Then
                                    res1 = strCnts(i)
                                    Exit For
                                End If
                            Else
                                res1 = ""
                            End If
                        Else
                            res1 = ""
                        End If
                    Next i
                    ' Uppercasing before the replacements also removes mixed- or lowercase forms
                    ' such as "ok" or "Na" that passed the case-sensitive test above, which sends
                    ' control to the single-character pass.
                    res1 = res1.ToUpper.Replace("OK", "")
                    res1 = res1.ToUpper.Replace("NA", "")
                    If res1 = "" Then
                        ' Fallback pass, run only when the two-character pass left nothing: the
                        ' first single-character letter or digit wins.
                        For i = 0 To strCnts.GetUpperBound(0)
                            If strCnts(i).Length = 1 Then
                                If IsCharSuitable(strCnts(i)) Then
                                    res1 = strCnts(i)
                                    Exit For
                                Else
                                    res1 = ""
                                End If
                            Else
                                res1 = ""
                            End If
                        Next i
                    End If
                Else
                    res1 = ""
                End If
            Else
                res1 = ""
            End If
            ' At this point the result holds one or two characters and cannot contain OK or NA, so
            ' these lines only change the case of a single-character result.
            res1 = res1.ToUpper.Replace("OK", "")
            res1 = res1.ToUpper.Replace("NA", "")

            Return res1
        Catch ex As Exception
            ' Any exception, including an OverflowException from IsCharSuitable, yields an empty
            ' code instead of propagating.
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns True only if every character is an ASCII digit or letter (codes 48-57, 65-90,
    ''' 97-122). And binds tighter than Or, so the test reads as three range checks joined by Or. An
    ''' empty string returns True, though callers pass only one or two characters.
    ''' </summary>
    Private Shared Function IsCharSuitable(ByVal strChar As String) As Boolean
        Dim blnRetVal As Boolean = True
        For i As Int16 = 1 To (strChar.Length)
            ' Mid is 1-based, hence the loop from 1. Convert.ToByte throws for character codes
            ' above 255.
            Dim pc As Byte = Convert.ToByte(AscW(Mid(strChar, i, 1)))
            If (pc < 48) = False And (pc > 57) = False Or (pc < 65) = False And (pc > 90) = False Or (pc < 97) = False And (pc > 122) = False Then
                blnRetVal = True
            Else
                blnRetVal = False
                Exit For
            End If
        Next i
        Return blnRetVal
    End Function
End Class

''' <summary>
''' Holds three values read from one device over SNMP; the constructor fills them.
''' </summary>
Friend Class BasicDeviceSnapshot
    Public ValueTable As Dictionary(Of String, PFDataValue)
    Public Sub New(ByVal IPAddress As String, ByVal communityString As String, ByVal snmpTimeoutms As Integer, ByRef objSNMP As ISnmpClient)
        ' Keys compare case-insensitively under the current culture, so lookups need not match the
        ' stored case. Add still throws on a key that differs only in case.
        ValueTable = New Dictionary(Of String, PFDataValue)(StringComparer.CurrentCultureIgnoreCase)

        ' For each entry, the key and the query text come from StringTable, and the four flags
        ' passed to GetMIBValue are resource integers read as True when nonzero.
        objAddItem(StringTable.ReadString(88560), objSNMP.GetMIBValue(IPAddress, StringTable.ReadString(88589), communityString, snmpTimeoutms, EmbeddedResource.ReadInt32(27816) <> 0, EmbeddedResource.ReadInt32(27820) <> 0, EmbeddedResource.ReadInt32(27824) <> 0, EmbeddedResource.ReadInt32(27828) <> 0))
        objAddItem(StringTable.ReadString(88652), objSNMP.GetMIBValue(IPAddress, StringTable.ReadString(88687), communityString, snmpTimeoutms, EmbeddedResource.ReadInt32(27832) <> 0, EmbeddedResource.ReadInt32(27836) <> 0, EmbeddedResource.ReadInt32(27840) <> 0, EmbeddedResource.ReadInt32(27844) <> 0))
        objAddItem(StringTable.ReadString(88750), objSNMP.GetMIBValue(IPAddress, StringTable.ReadString(88785), communityString, snmpTimeoutms, EmbeddedResource.ReadInt32(27848) <> 0, EmbeddedResource.ReadInt32(27852) <> 0, EmbeddedResource.ReadInt32(27856) <> 0, EmbeddedResource.ReadInt32(27860) <> 0))
    End Sub
    ''' <summary>
    ''' Both branches store state OK, so a query that returned Nothing is kept as an OK entry with a
    ''' null value.
    ''' </summary>
    Private Sub objAddItem(ByVal itemKey As String, ByVal itemValue As String)
        Dim pfData As PFDataValue
        If itemValue Is Nothing Then
            pfData = New PFDataValue(PFValueState.Enum.OK, itemValue)
        Else
            pfData = New PFDataValue(PFValueState.Enum.OK, itemValue)
        End If
        ValueTable.Add(itemKey, pfData)
    End Sub
End Class

''' <summary>
''' Reads ten SNMP values and may add up to two sums computed from them.
''' </summary>
Friend Class ExtendedDeviceSnapshot
    Public ValueTable As Dictionary(Of String, PFDataValue)
    Public Sub New(ByVal IPAddress As String, ByVal communityString As String, ByVal snmpTimeoutms As Integer, ByRef objSNMP As ISnmpClient)
        ValueTable = New Dictionary(Of String, PFDataValue)(StringComparer.CurrentCultureIgnoreCase)

        objAddItem(StringTable.ReadString(88848), objSNMP.GetMIBValue(IPAddress, StringTable.ReadString(88885), communityString, snmpTimeoutms, EmbeddedResource.ReadInt32(27872) <> 0, EmbeddedResource.ReadInt32(27876) <> 0, EmbeddedResource.ReadInt32(27880) <> 0, EmbeddedResource.ReadInt32(27884) <> 0))
        objAddItem(StringTable.ReadString(88944), objSNMP.GetMIBValue(IPAddress, StringTable.ReadString(88985), communityString, snmpTimeoutms, EmbeddedResource.ReadInt32(27888) <> 0, EmbeddedResource.ReadInt32(27892) <> 0, EmbeddedResource.ReadInt32(27896) <> 0, EmbeddedResource.ReadInt32(27900) <> 0))
        objAddItem(StringTable.ReadString(89044), objSNMP.GetMIBValue(IPAddress, StringTable.ReadString(89079), communityString, snmpTimeoutms, EmbeddedResource.ReadInt32(27904) <> 0, EmbeddedResource.ReadInt32(27908) <> 0, EmbeddedResource.ReadInt32(27912) <> 0, EmbeddedResource.ReadInt32(27916) <> 0))
        objAddItem(StringTable.ReadString(89138), objSNMP.GetMIBValue(IPAddress, StringTable.ReadString(89177), communityString, snmpTimeoutms, EmbeddedResource.ReadInt32(27920) <> 0, EmbeddedResource.ReadInt32(27924) <> 0, EmbeddedResource.ReadInt32(27928) <> 0, EmbeddedResource.ReadInt32(27932) <> 0))
        objAddItem(StringTable.ReadString(89236), objSNMP.GetMIBValue(IPAddress, StringTable.ReadString(89273), communityString, snmpTimeoutms, EmbeddedResource.ReadInt32(27936) <> 0, EmbeddedResource.ReadInt32(27940) <> 0, EmbeddedResource.ReadInt32(27944) <> 0, EmbeddedResource.ReadInt32(27948) <> 0))
        objAddItem(StringTable.ReadString(89332), objSNMP.GetMIBValue(IPAddress, StringTable.ReadString(89373), communityString, snmpTimeoutms, EmbeddedResource.ReadInt32(27952) <> 0, EmbeddedResource.ReadInt32(27956) <> 0, EmbeddedResource.ReadInt32(27960) <> 0, EmbeddedResource.ReadInt32(27964) <> 0))

        ' A sum entry is added only when both source entries carry the states given by the
        ' resource values; for example, "3" and "4" give a new entry "7". These lookups need the
        ' queries above to have run first. Integer.Parse throws on non-numeric or out-of-range
        ' text, and that exception ends the constructor.
        If CInt(ValueTable(StringTable.ReadString(89044)).valuestate) = EmbeddedResource.ReadInt32(27968) Then
            If CInt(ValueTable(StringTable.ReadString(89138)).valuestate) = EmbeddedResource.ReadInt32(27972) Then
                objAddItem(StringTable.ReadString(107), CStr(Integer.Parse(CStr(ValueTable(StringTable.ReadString(89044)))) + Integer.Parse(CStr(ValueTable(StringTable.ReadString(89138))))))
            End If
        End If
        ' The same rule applies to the second pair. If either state differs, that sum entry is
        ' absent from ValueTable.
        If CInt(ValueTable(StringTable.ReadString(89236)).valuestate) = EmbeddedResource.ReadInt32(27976) Then
            If CInt(ValueTable(StringTable.ReadString(89332)).valuestate) = EmbeddedResource.ReadInt32(27980) Then
                objAddItem(StringTable.ReadString(134), CStr(Integer.Parse(CStr(ValueTable(StringTable.ReadString(89236)))) + Integer.Parse(CStr(ValueTable(StringTable.ReadString(89332))))))
            End If
        End If

        ' The remaining queries are not read by the sums above.
        objAddItem(StringTable.ReadString(89432), objSNMP.GetMIBValue(IPAddress, StringTable.ReadString(89467), communityString, snmpTimeoutms, EmbeddedResource.ReadInt32(27984) <> 0, EmbeddedResource.ReadInt32(27988) <> 0, EmbeddedResource.ReadInt32(27992) <> 0, EmbeddedResource.ReadInt32(27996) <> 0))
        objAddItem(StringTable.ReadString(89526), objSNMP.GetMIBValue(IPAddress, StringTable.ReadString(89549), communityString, snmpTimeoutms, EmbeddedResource.ReadInt32(28000) <> 0, EmbeddedResource.ReadInt32(28004) <> 0, EmbeddedResource.ReadInt32(28008) <> 0, EmbeddedResource.ReadInt32(28012) <> 0))
        objAddItem(StringTable.ReadString(89608), objSNMP.GetMIBValue(IPAddress, StringTable.ReadString(89631), communityString, snmpTimeoutms, EmbeddedResource.ReadInt32(28016) <> 0, EmbeddedResource.ReadInt32(28020) <> 0, EmbeddedResource.ReadInt32(28024) <> 0, EmbeddedResource.ReadInt32(28028) <> 0))
        objAddItem(StringTable.ReadString(89690), objSNMP.GetMIBValue(IPAddress, StringTable.ReadString(89715), communityString, snmpTimeoutms, EmbeddedResource.ReadInt32(28032) <> 0, EmbeddedResource.ReadInt32(28036) <> 0, EmbeddedResource.ReadInt32(28040) <> 0, EmbeddedResource.ReadInt32(28044) <> 0))
    End Sub
    ''' <summary>
    ''' Unlike BasicDeviceSnapshot, the state depends on whether the query returned Nothing, with
    ''' one resource value for a missing reading and another for a present one. The sum checks above
    ''' compare against these states.
    ''' </summary>
    Private Sub objAddItem(ByVal itemKey As String, ByVal itemValue As String)
        Dim pfData As PFDataValue
        If itemValue Is Nothing Then
            pfData = New PFDataValue(CType(EmbeddedResource.ReadInt32(27864), PFValueState.Enum), itemValue)
        Else
            pfData = New PFDataValue(CType(EmbeddedResource.ReadInt32(27868), PFValueState.Enum), itemValue)
        End If
        ' Dictionary.Add throws ArgumentException on a key already present, including a derived
        ' key that matches a queried one, which aborts the constructor.
        ValueTable.Add(itemKey, pfData)
    End Sub
End Class
