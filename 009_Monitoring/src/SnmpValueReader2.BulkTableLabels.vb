' Reads a table of SNMP values with one bulk request through SnmpClient and returns it as a
' dictionary from an upper-cased label to the returned value. GetBulkTable strips the base OID and
' ".0" from each returned OID, parses what is left as an integer index, and gets the label from
' LookupLabel or GetSimpleErrorMessage depending on the mode. LookupLabel maps an index to a
' string from StringTable by comparing it against integers read from EmbeddedResource, most of
' them as offsets from a few base values. Any exception during the read or the build replaces the
' whole result with a single placeholder entry.
Partial Friend Class SnmpValueReader2
  Implements IDisposable

  ''' <summary>
  ''' The result is built by one pass over whatever GetBulk returns for baseOid. A row is added only
  ''' when its OID reduces to a plain integer. Success with no matching rows gives an empty
  ''' dictionary, while any exception gives the one-entry placeholder built in the Catch block. A
  ''' duplicate key makes Dictionary.Add throw, so two rows that map to the same upper-cased label
  ''' also end in the placeholder rather than a partial table.
  ''' </summary>
  Private Function GetBulkTable(ByVal baseOid As String, ByVal ipAddress As String, ByVal community As String, ByVal timeout As Integer, Optional ByVal mode As SwitchState = SwitchState.Off) As Dictionary(Of String, String)
    Dim returnval As New Dictionary(Of String, String)
    Try
      ' Only this one call's results are read here. The loop below neither follows up with further
      ' requests nor checks that a row belongs under baseOid before parsing it.
      Dim results = Me.SnmpClient.GetBulk(baseOid, 64, False)
      Dim index As Integer
      For Each result In results
        ' For example, with baseOid "1.2.3" the OID "1.2.3.5.0" becomes "5.0" and then "5", so the
        ' index is 5. Replace removes ".0" anywhere in the text, not just at the end.
        ' "1.2.3.2.0.1" becomes "2.1", which fails TryParse, so that row is skipped without error.
        ' An OID that does not contain the prefix is left with its dots and is skipped the same
        ' way.
        If Integer.TryParse(result.OidString.Replace(baseOid & ".", "").Replace(".0", ""), index) Then
          ' Off and On are the only cases. Any other mode value parses the index but adds nothing,
          ' so the result stays empty unless an exception occurs.
          Select Case mode
            Case SwitchState.Off
              ' Upper-casing makes lookups case-insensitive in practice. Labels that differ only
              ' in case now collide, and the Add throws into the Catch below.
              returnval.Add(Me.LookupLabel(index).ToUpper, result.ReturnedValue)
            Case SwitchState.On
              ' Same key shape as the Off branch, but the label text comes from
              ' GetSimpleErrorMessage instead of LookupLabel. The two modes can therefore produce
              ' different keys for the same index.
              returnval.Add(Me.GetSimpleErrorMessage(index).ToUpper, result.ReturnedValue)
          End Select
        End If
      Next
    Catch ex As Exception
      ' Rows added before the failure are discarded. The caller gets exactly one entry, with an
      ' empty-string key and a Nothing value. This distinguishes failure from a successful read
      ' that matched no rows, which returns an empty dictionary.
      returnval = New Dictionary(Of String, String)
      returnval.Add("", Nothing)
    End Try
    ' On success the entries follow the order of the rows GetBulk returned, minus those skipped by
    ' the parse.
    Return returnval
  End Function
  ''' <summary>
  ''' VB evaluates the Case expressions from the top and stops at the first match, so
  ''' EmbeddedResource.ReadInt32 is called again for each Case tried. A high index therefore costs
  ''' many reads before it is matched. If two Case expressions ever yield the same integer, the one
  ''' listed first wins and the later label can never be returned.
  ''' </summary>
  Private Function LookupLabel(ByVal mibIndex As Integer) As String
    Dim returnstring As String = ""
    Select Case mibIndex
      ' The first group runs from the base value read here up to base + 125. It skips offsets
      ' 35–36, 50–58, 78, 83–87, 93–98, 102–106 and 114–116. For example, with a base of B, index
      ' B + 37 returns the string read at 45026, while B + 35 falls through every Case to Case
      ' Else.
      Case EmbeddedResource.ReadInt32(13928)
        returnstring = StringTable.ReadString(44578)
      Case EmbeddedResource.ReadInt32(13928) + 1
        returnstring = StringTable.ReadString(44597)
      Case EmbeddedResource.ReadInt32(13928) + 2
        returnstring = StringTable.ReadString(44610)
      Case EmbeddedResource.ReadInt32(13928) + 3
        returnstring = StringTable.ReadString(44621)
      Case EmbeddedResource.ReadInt32(13928) + 4
        returnstring = StringTable.ReadString(44632)
      Case EmbeddedResource.ReadInt32(13928) + 5
        returnstring = StringTable.ReadString(44655)
      Case EmbeddedResource.ReadInt32(13928) + 6
        returnstring = StringTable.ReadString(44688)
      Case EmbeddedResource.ReadInt32(13928) + 7
        returnstring = StringTable.ReadString(44725)
      Case EmbeddedResource.ReadInt32(13928) + 8
        returnstring = StringTable.ReadString(44760)
      Case EmbeddedResource.ReadInt32(13928) + 9
        returnstring = StringTable.ReadString(44771)
      Case EmbeddedResource.ReadInt32(13928) + 10
        returnstring = StringTable.ReadString(44788)
      Case EmbeddedResource.ReadInt32(13928) + 11
        returnstring = StringTable.ReadString(44799)
      Case EmbeddedResource.ReadInt32(13928) + 12
        returnstring = StringTable.ReadString(44810)
      Case EmbeddedResource.ReadInt32(13928) + 13
        returnstring = StringTable.ReadString(44821)
      Case EmbeddedResource.ReadInt32(13928) + 14
        returnstring = StringTable.ReadString(44832)
      Case EmbeddedResource.ReadInt32(13928) + 15
        returnstring = StringTable.ReadString(44851)
      Case EmbeddedResource.ReadInt32(13928) + 16
        returnstring = StringTable.ReadString(44864)
      Case EmbeddedResource.ReadInt32(13928) + 17
        returnstring = StringTable.ReadString(44877)
      Case EmbeddedResource.ReadInt32(13928) + 18
        returnstring = StringTable.ReadString(44902)
      Case EmbeddedResource.ReadInt32(13928) + 19
        returnstring = StringTable.ReadString(44913)
      Case EmbeddedResource.ReadInt32(13928) + 20
        returnstring = StringTable.ReadString(44920)
      Case EmbeddedResource.ReadInt32(13928) + 21
        returnstring = StringTable.ReadString(44925)
      Case EmbeddedResource.ReadInt32(13928) + 22
        returnstring = StringTable.ReadString(44930)
      ' Offsets 23 through 29 read their strings from positions outside the rising sequence used
      ' by the rest of this group. Changing any of those positions affects only that single label.
      Case EmbeddedResource.ReadInt32(13928) + 23
        returnstring = StringTable.ReadString(23190)
      Case EmbeddedResource.ReadInt32(13928) + 24
        returnstring = StringTable.ReadString(25785)
      Case EmbeddedResource.ReadInt32(13928) + 25
        returnstring = StringTable.ReadString(2164)
      Case EmbeddedResource.ReadInt32(13928) + 26
        returnstring = StringTable.ReadString(2159)
      Case EmbeddedResource.ReadInt32(13928) + 27
        returnstring = StringTable.ReadString(2154)
      Case EmbeddedResource.ReadInt32(13928) + 28
        returnstring = StringTable.ReadString(520)
      Case EmbeddedResource.ReadInt32(13928) + 29
        returnstring = StringTable.ReadString(2813)
      Case EmbeddedResource.ReadInt32(13928) + 30
        returnstring = StringTable.ReadString(44935)
      Case EmbeddedResource.ReadInt32(13928) + 31
        returnstring = StringTable.ReadString(44942)
      Case EmbeddedResource.ReadInt32(13928) + 32
        returnstring = StringTable.ReadString(44949)
      Case EmbeddedResource.ReadInt32(13928) + 33
        returnstring = StringTable.ReadString(44974)
      Case EmbeddedResource.ReadInt32(13928) + 34
        returnstring = StringTable.ReadString(45001)
      Case EmbeddedResource.ReadInt32(13928) + 37
        returnstring = StringTable.ReadString(45026)
      Case EmbeddedResource.ReadInt32(13928) + 38
        returnstring = StringTable.ReadString(45041)
      Case EmbeddedResource.ReadInt32(13928) + 39
        returnstring = StringTable.ReadString(45054)
      Case EmbeddedResource.ReadInt32(13928) + 40
        returnstring = StringTable.ReadString(45067)
      Case EmbeddedResource.ReadInt32(13928) + 41
        returnstring = StringTable.ReadString(45078)
      Case EmbeddedResource.ReadInt32(13928) + 42
        returnstring = StringTable.ReadString(45089)
      Case EmbeddedResource.ReadInt32(13928) + 43
        returnstring = StringTable.ReadString(45100)
      Case EmbeddedResource.ReadInt32(13928) + 44
        returnstring = StringTable.ReadString(45111)
      Case EmbeddedResource.ReadInt32(13928) + 45
        returnstring = StringTable.ReadString(45122)
      Case EmbeddedResource.ReadInt32(13928) + 46
        returnstring = StringTable.ReadString(45133)
      Case EmbeddedResource.ReadInt32(13928) + 47
        returnstring = StringTable.ReadString(45144)
      Case EmbeddedResource.ReadInt32(13928) + 48
        returnstring = StringTable.ReadString(45155)
      Case EmbeddedResource.ReadInt32(13928) + 49
        returnstring = StringTable.ReadString(45166)
      Case EmbeddedResource.ReadInt32(13928) + 59
        returnstring = StringTable.ReadString(45177)
      Case EmbeddedResource.ReadInt32(13928) + 60
        returnstring = StringTable.ReadString(45190)
      Case EmbeddedResource.ReadInt32(13928) + 61
        returnstring = StringTable.ReadString(45201)
      Case EmbeddedResource.ReadInt32(13928) + 62
        returnstring = StringTable.ReadString(45212)
      Case EmbeddedResource.ReadInt32(13928) + 63
        returnstring = StringTable.ReadString(45223)
      Case EmbeddedResource.ReadInt32(13928) + 64
        returnstring = StringTable.ReadString(45234)
      Case EmbeddedResource.ReadInt32(13928) + 65
        returnstring = StringTable.ReadString(45245)
      Case EmbeddedResource.ReadInt32(13928) + 66
        returnstring = StringTable.ReadString(45256)
      Case EmbeddedResource.ReadInt32(13928) + 67
        returnstring = StringTable.ReadString(45267)
      Case EmbeddedResource.ReadInt32(13928) + 68
        returnstring = StringTable.ReadString(45278)
      Case EmbeddedResource.ReadInt32(13928) + 69
        returnstring = StringTable.ReadString(45289)
      Case EmbeddedResource.ReadInt32(13928) + 70
        returnstring = StringTable.ReadString(45300)
      Case EmbeddedResource.ReadInt32(13928) + 71
        returnstring = StringTable.ReadString(45343)
      Case EmbeddedResource.ReadInt32(13928) + 72
        returnstring = StringTable.ReadString(45386)
      Case EmbeddedResource.ReadInt32(13928) + 73
        returnstring = StringTable.ReadString(45413)
      Case EmbeddedResource.ReadInt32(13928) + 74
        returnstring = StringTable.ReadString(45438)
      Case EmbeddedResource.ReadInt32(13928) + 75
        returnstring = StringTable.ReadString(45463)
      Case EmbeddedResource.ReadInt32(13928) + 76
        returnstring = StringTable.ReadString(45480)
      Case EmbeddedResource.ReadInt32(13928) + 77
        returnstring = StringTable.ReadString(45527)
      Case EmbeddedResource.ReadInt32(13928) + 79
        returnstring = StringTable.ReadString(45552)
      Case EmbeddedResource.ReadInt32(13928) + 80
        returnstring = StringTable.ReadString(45567)
      Case EmbeddedResource.ReadInt32(13928) + 81
        returnstring = StringTable.ReadString(45592)
      Case EmbeddedResource.ReadInt32(13928) + 82
        returnstring = StringTable.ReadString(45609)
      Case EmbeddedResource.ReadInt32(13928) + 88
        returnstring = StringTable.ReadString(45634)
      Case EmbeddedResource.ReadInt32(13928) + 89
        returnstring = StringTable.ReadString(45661)
      Case EmbeddedResource.ReadInt32(13928) + 90
        returnstring = StringTable.ReadString(45692)
      Case EmbeddedResource.ReadInt32(13928) + 91
        returnstring = StringTable.ReadString(45723)
      Case EmbeddedResource.ReadInt32(13928) + 92
        returnstring = StringTable.ReadString(45754)
      Case EmbeddedResource.ReadInt32(13928) + 99
        returnstring = StringTable.ReadString(45785)
      Case EmbeddedResource.ReadInt32(13928) + 100
        returnstring = StringTable.ReadString(45816)
      Case EmbeddedResource.ReadInt32(13928) + 101
        returnstring = StringTable.ReadString(45829)
      Case EmbeddedResource.ReadInt32(13928) + 107
        returnstring = StringTable.ReadString(45848)
      Case EmbeddedResource.ReadInt32(13928) + 108
        returnstring = StringTable.ReadString(45869)
      Case EmbeddedResource.ReadInt32(13928) + 109
        returnstring = StringTable.ReadString(45894)
      Case EmbeddedResource.ReadInt32(13928) + 110
        returnstring = StringTable.ReadString(45925)
      Case EmbeddedResource.ReadInt32(13928) + 111
        returnstring = StringTable.ReadString(45956)
      Case EmbeddedResource.ReadInt32(13928) + 112
        returnstring = StringTable.ReadString(45979)
      Case EmbeddedResource.ReadInt32(13928) + 113
        returnstring = StringTable.ReadString(46004)
      Case EmbeddedResource.ReadInt32(13928) + 117
        returnstring = StringTable.ReadString(46031)
      Case EmbeddedResource.ReadInt32(13928) + 118
        returnstring = StringTable.ReadString(46052)
      Case EmbeddedResource.ReadInt32(13928) + 119
        returnstring = StringTable.ReadString(46077)
      Case EmbeddedResource.ReadInt32(13928) + 120
        returnstring = StringTable.ReadString(46102)
      Case EmbeddedResource.ReadInt32(13928) + 121
        returnstring = StringTable.ReadString(46131)
      Case EmbeddedResource.ReadInt32(13928) + 122
        returnstring = StringTable.ReadString(46156)
      Case EmbeddedResource.ReadInt32(13928) + 123
        returnstring = StringTable.ReadString(46185)
      Case EmbeddedResource.ReadInt32(13928) + 124
        returnstring = StringTable.ReadString(46216)
      Case EmbeddedResource.ReadInt32(13928) + 125
        returnstring = StringTable.ReadString(46247)
      ' From here each Case compares against its own value read from EmbeddedResource rather than
      ' an offset from the first base. Because these come after the first group, any index that
      ' also falls inside base..base + 125 is answered by the first group.
      Case EmbeddedResource.ReadInt32(13932)
        returnstring = StringTable.ReadString(46278)
      Case EmbeddedResource.ReadInt32(13936)
        returnstring = StringTable.ReadString(46303)
      Case EmbeddedResource.ReadInt32(13940)
        returnstring = StringTable.ReadString(46322)
      ' Short runs of consecutive indexes follow single base values: +1 and +2 here and under
      ' 13952 and 14000, and +1 to +3 under 13956. Indexes just past the end of a run go to Case
      ' Else unless another Case matches them.
      Case EmbeddedResource.ReadInt32(13948)
        returnstring = StringTable.ReadString(46337)
      Case EmbeddedResource.ReadInt32(13948) + 1
        returnstring = StringTable.ReadString(46362)
      Case EmbeddedResource.ReadInt32(13948) + 2
        returnstring = StringTable.ReadString(46387)
      Case EmbeddedResource.ReadInt32(13952)
        returnstring = StringTable.ReadString(46412)
      Case EmbeddedResource.ReadInt32(13952) + 1
        returnstring = StringTable.ReadString(46427)
      Case EmbeddedResource.ReadInt32(13952) + 2
        returnstring = StringTable.ReadString(46440)
      Case EmbeddedResource.ReadInt32(13956)
        returnstring = StringTable.ReadString(46461)
      Case EmbeddedResource.ReadInt32(13956) + 1
        returnstring = StringTable.ReadString(46488)
      Case EmbeddedResource.ReadInt32(13956) + 2
        returnstring = StringTable.ReadString(46503)
      Case EmbeddedResource.ReadInt32(13956) + 3
        returnstring = StringTable.ReadString(23204)
      Case EmbeddedResource.ReadInt32(13960)
        returnstring = StringTable.ReadString(46524)
      Case EmbeddedResource.ReadInt32(13964)
        returnstring = StringTable.ReadString(46547)
      Case EmbeddedResource.ReadInt32(13976)
        returnstring = StringTable.ReadString(46562)
      Case EmbeddedResource.ReadInt32(13980)
        returnstring = StringTable.ReadString(46589)
      Case EmbeddedResource.ReadInt32(13984)
        returnstring = StringTable.ReadString(46616)
      Case EmbeddedResource.ReadInt32(13988)
        returnstring = StringTable.ReadString(46637)
      Case EmbeddedResource.ReadInt32(13996)
        returnstring = StringTable.ReadString(46650)
      Case EmbeddedResource.ReadInt32(14000)
        returnstring = StringTable.ReadString(46663)
      Case EmbeddedResource.ReadInt32(14000) + 1
        returnstring = StringTable.ReadString(46688)
      Case EmbeddedResource.ReadInt32(14000) + 2
        returnstring = StringTable.ReadString(46713)
      Case EmbeddedResource.ReadInt32(14004)
        returnstring = StringTable.ReadString(46738)
      Case EmbeddedResource.ReadInt32(14008)
        returnstring = StringTable.ReadString(46759)
      Case EmbeddedResource.ReadInt32(14012)
        returnstring = StringTable.ReadString(46774)
      Case Else
        ' The index is appended so that unlisted indexes still give distinct keys in GetBulkTable.
        ' For example, index 999 becomes "Unknown PELRARIO MIB 999", and "UNKNOWN PELRARIO MIB 999" after
        ' ToUpper.
        returnstring = "Unknown PELRARIO MIB " & mibIndex
    End Select
    ' Only Case Else builds its text here, with the index included. Every other branch returns
    ' exactly what StringTable.ReadString gave for its position. GetBulkTable upper-cases that
    ' text, so a Nothing from ReadString would throw there and send the whole table to the
    ' placeholder result.
    Return returnstring
  End Function
End Class
