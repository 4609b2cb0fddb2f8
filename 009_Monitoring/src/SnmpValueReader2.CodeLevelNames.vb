' Turns numeric codes into display text and reads SNMP values from a device into one formatted
' string. The two small lookups, DescribeCode and DescribeLevel, subtract a base read from
' EmbeddedResource so that their Case labels are offsets from that base. GetTypeName instead
' compares the full code against bases plus fixed offsets. All output text comes from StringTable
' entries. GetMibValues picks one of two SNMP read paths and turns each key/value pair into a line
' of text.
Option Strict Off
Option Explicit On

Partial Friend Class SnmpValueReader2

    ''' <summary>
    ''' kind is trimmed and upper-cased only for offsets 2 and 4, so a Nothing kind is harmless for
    ''' every other code.
    ''' </summary>
    Private Function DescribeCode(ByVal code As Integer, ByVal kind As String) As String
        Dim result As String = ""
        ' The code is shifted by the base read from resource 14636, so a code equal to that base
        ' plus 3 lands in Case 3.
        Select Case code - EmbeddedResource.ReadInt32(14636)
            Case 0
                result = StringTable.ReadString(44557)
            Case 1
                result = StringTable.ReadString(49053)
            Case 2
                If kind.Trim().ToUpper() = StringTable.ReadString(3604) Then
                    ' This is the same table entry that offset 8 returns, so offsets 2 and 8 give
                    ' the same text when kind matches.
                    result = StringTable.ReadString(27833)
                Else
                    result = StringTable.ReadString(49070)
                End If
            Case 3
                result = StringTable.ReadString(27382)
            Case 4
                If kind.Trim().ToUpper() = StringTable.ReadString(3604) Then
                    result = StringTable.ReadString(49093)
                Else
                    result = StringTable.ReadString(27271)
                End If
            Case 5
                result = StringTable.ReadString(27512)
            Case 6
                result = StringTable.ReadString(27814)
            Case 7
                result = StringTable.ReadString(27799)
            Case 8
                result = StringTable.ReadString(27833)
            Case Else
                ' Codes outside offsets 0 to 8 still return text: the entry read from 49114
                ' followed by the raw number, so a code of 42 ends with "42".
                result = StringTable.ReadString(49114) & CStr(code)
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Works like DescribeCode but needs no kind, and shares its fallback prefix entry for unknown
    ''' values.
    ''' </summary>
    Private Function DescribeLevel(ByVal level As Integer) As String
        Dim result As String = ""
        ' Only three offsets from the base read from resource 14648 have names. Any other level,
        ' including ones below the base, goes to Case Else.
        Select Case level - EmbeddedResource.ReadInt32(14648)
            Case 0
                result = StringTable.ReadString(49131)
            Case 1
                result = StringTable.ReadString(49138)
            Case 2
                result = StringTable.ReadString(49143)
            Case Else
                result = StringTable.ReadString(49114) & CStr(level)
        End Select
        Return result
    End Function

    ''' <summary>
    ''' The Case labels here are not constants, so VB compares typeCode against them in order and
    ''' the first match wins. If two bases plus offsets ever give the same value, only the earlier
    ''' branch can be reached.
    ''' </summary>
    Private Function GetTypeName(ByVal typeCode As Integer) As String
        Dim result As String = ""
        Select Case typeCode
            Case EmbeddedResource.ReadInt32(14660)
                result = StringTable.ReadString(44578)
            Case EmbeddedResource.ReadInt32(14660) + 1
                result = StringTable.ReadString(44597)
            Case EmbeddedResource.ReadInt32(14660) + 2
                result = StringTable.ReadString(44610)
            Case EmbeddedResource.ReadInt32(14664)
                result = StringTable.ReadString(46895)
            Case EmbeddedResource.ReadInt32(14664) + 1
                result = StringTable.ReadString(25785)
            Case EmbeddedResource.ReadInt32(14664) + 2
                result = StringTable.ReadString(2164)
            Case EmbeddedResource.ReadInt32(14664) + 3
                result = StringTable.ReadString(49154)
            Case EmbeddedResource.ReadInt32(14668)
                result = StringTable.ReadString(49165)
            Case EmbeddedResource.ReadInt32(14672)
                result = StringTable.ReadString(49176)
            Case EmbeddedResource.ReadInt32(14676)
                result = StringTable.ReadString(45552)
            Case EmbeddedResource.ReadInt32(14680)
                result = StringTable.ReadString(49187)
            Case EmbeddedResource.ReadInt32(14688)
                result = StringTable.ReadString(47415)
            Case EmbeddedResource.ReadInt32(14692)
                result = StringTable.ReadString(46910)
            Case EmbeddedResource.ReadInt32(14696)
                result = StringTable.ReadString(46905)
            Case EmbeddedResource.ReadInt32(14700)
                result = StringTable.ReadString(25790)
            Case EmbeddedResource.ReadInt32(14704)
                result = StringTable.ReadString(49198)
            Case EmbeddedResource.ReadInt32(14704) + 1
                result = StringTable.ReadString(49211)
            Case EmbeddedResource.ReadInt32(14704) + 2
                result = StringTable.ReadString(49224)
            Case EmbeddedResource.ReadInt32(14704) + 3
                result = StringTable.ReadString(49255)
            Case EmbeddedResource.ReadInt32(14704) + 4
                result = StringTable.ReadString(49278)
            Case EmbeddedResource.ReadInt32(14704) + 5
                result = StringTable.ReadString(49291)
            Case EmbeddedResource.ReadInt32(14704) + 6
                result = StringTable.ReadString(49328)
            Case EmbeddedResource.ReadInt32(14704) + 7
                result = StringTable.ReadString(45816)
            Case EmbeddedResource.ReadInt32(14704) + 8
                result = StringTable.ReadString(49357)
            Case EmbeddedResource.ReadInt32(14704) + 9
                result = StringTable.ReadString(49374)
            Case EmbeddedResource.ReadInt32(14704) + 10
                result = StringTable.ReadString(49397)
            Case EmbeddedResource.ReadInt32(14704) + 11
                result = StringTable.ReadString(49416)
            Case EmbeddedResource.ReadInt32(14704) + 12
                result = StringTable.ReadString(49423)
            Case EmbeddedResource.ReadInt32(14704) + 13
                result = StringTable.ReadString(44760)
            Case EmbeddedResource.ReadInt32(14704) + 14
                result = StringTable.ReadString(49440)
            Case EmbeddedResource.ReadInt32(14704) + 15
                result = StringTable.ReadString(49463)
            Case EmbeddedResource.ReadInt32(14704) + 16
                result = StringTable.ReadString(49486)
            Case EmbeddedResource.ReadInt32(14704) + 17
                result = StringTable.ReadString(49509)
            Case EmbeddedResource.ReadInt32(14704) + 18
                result = StringTable.ReadString(49532)
            Case EmbeddedResource.ReadInt32(14704) + 19
                result = StringTable.ReadString(49555)
            Case EmbeddedResource.ReadInt32(14704) + 20
                result = StringTable.ReadString(49578)
            Case EmbeddedResource.ReadInt32(14704) + 21
                result = StringTable.ReadString(49591)
            ' Offsets 22 through 29 from the 14704 base have no branch, so those codes fall to
            ' Case Else unless another base happens to equal them.
            Case EmbeddedResource.ReadInt32(14704) + 30
                result = StringTable.ReadString(49616)
            Case EmbeddedResource.ReadInt32(14704) + 31
                result = StringTable.ReadString(49635)
            Case EmbeddedResource.ReadInt32(14704) + 32
                result = StringTable.ReadString(49658)
            Case EmbeddedResource.ReadInt32(14708)
                result = StringTable.ReadString(49705)
            Case Else
                ' Unknown type codes get their own prefix entry, 49724, which is different from
                ' the one DescribeCode and DescribeLevel use, followed by the number.
                result = StringTable.ReadString(49724) & CStr(typeCode)
        End Select
        Return result
    End Function

    ''' <summary>
    ''' queryMode is compared exactly as passed, without the trimming and upper-casing applied to
    ''' kind above. A mode that matches neither case returns an empty string.
    ''' </summary>
    Public Function GetMibValues(ByVal deviceAddress As String, ByVal queryMode As String, ByVal community As String, ByVal label As String, ByVal timeout As Integer) As String
        Dim result As String = ""
        Try
            Select Case queryMode
                Case StringTable.ReadString(15034)
                    Dim table As StringCodeTable
                    ' The four flags passed to GetMIBValue are booleans that are True when the
                    ' matching resource integer is nonzero.
                    table = New StringCodeTable(SnmpClient.GetMIBValue(deviceAddress, StringTable.ReadString(49743), community, timeout, EmbeddedResource.ReadInt32(14720) <> 0, EmbeddedResource.ReadInt32(14724) <> 0, EmbeddedResource.ReadInt32(14728) <> 0, EmbeddedResource.ReadInt32(14732) <> 0))
                    ' Each pair becomes one line: a prefix, the key, a separator, the value and a
                    ' terminator. Result grows in the order StringEntries yields the pairs.
                    For Each entry As KeyValuePair(Of String, String) In table.StringEntries
                        result = result & StringTable.ReadString(49818) & entry.Key & StringTable.ReadString(4609) & entry.Value & StringTable.ReadString(4647)
                    Next
                Case StringTable.ReadString(11124)
                    ' A new SnmpPoller is built on every call with the same address, community,
                    ' timeout and client. Its SecondaryValues use a different line prefix but the
                    ' same separator and terminator as the first path.
                    For Each entry As KeyValuePair(Of String, String) In New SnmpPoller(deviceAddress, community, timeout, SnmpClient).SecondaryValues
                        result = result & StringTable.ReadString(7240) & entry.Key & StringTable.ReadString(4609) & entry.Value & StringTable.ReadString(4647)
                    Next
            End Select
        Catch ex As Exception
        End Try
        ' Any exception is caught without action, so the caller gets whatever lines were appended
        ' before the failure, and an empty string if none were.
        Return result
    End Function

End Class
