Imports System.Text.RegularExpressions


Partial Friend Class FieldParser


#Region "   Private Methods "

  ''' <summary>
  ''' Only field2 and field3 are written on the normal path. The other six ByRef fields are set only
  ''' in the Catch, so otherwise they keep whatever the caller passed in.
  ''' </summary>
  Public Sub ParseFields(ByVal content As String, ByRef field1 As String, ByRef field2 As String, ByRef field3 As String, _
                                ByRef field4 As String, ByRef field5 As String, ByRef field6 As String, ByRef field7 As String, ByRef field8 As String)
    Try
      ' All markers are searched in an upper-cased copy with a case-sensitive IndexOf, so they
      ' only match if the stored text is upper case. Values cut from that copy come back
      ' upper-cased.
      Dim startMarker As String = StringTable.ReadString(57351)
      Dim endMarker As String = StringTable.ReadString(56702)
      Dim idMarker As String = StringTable.ReadString(57384)
      Dim idEndMarker As String = StringTable.ReadString(57395)
      Dim altStartMarker As String = StringTable.ReadString(57410)
      Dim recordMarker As String = StringTable.ReadString(57427)
      Dim recordEndMarker As String = StringTable.ReadString(55858)


      Dim startPos As Integer
      Dim endPos As Integer
      Dim upperContent As String = content.ToUpper()     'ALL CAPS FOR CASE-INSENSITIVE COMPARISONS


      startPos = upperContent.IndexOf(startMarker)
      Dim segment As String
      If startPos > EmbeddedResource.ReadInt32(19916) Then
        endPos = upperContent.IndexOf(endMarker, startPos)
        If endPos > EmbeddedResource.ReadInt32(19920) Then
          segment = Support.TextHelper.MidString(upperContent, startPos, endPos - startPos)
          startPos = segment.IndexOf(idMarker)
          If startPos > EmbeddedResource.ReadInt32(19924) Then
            startPos = segment.IndexOf(idMarker, startPos)
            If startPos < EmbeddedResource.ReadInt32(19928) Then Throw New System.Exception
            endPos = segment.IndexOf(idEndMarker, startPos)
            If endPos > EmbeddedResource.ReadInt32(19932) Then
              segment = Support.TextHelper.MidString(segment, startPos, endPos - startPos)
              ' Both branches use the same StringTable 55940 text, so each cuts the record at the
              ' same point before reading the values.
              startPos = segment.IndexOf(StringTable.ReadString(55940))
              If startPos > EmbeddedResource.ReadInt32(19936) Then
                startPos = startPos + EmbeddedResource.ReadInt32(19940)
                segment = Support.TextHelper.MidString(segment, startPos, segment.Length - startPos)
                ' Each value is passed through ToNumber and stored as its string form. The two
                ' lookups differ only in the name they match.
                field2 = CStr(Support.TextHelper.ToNumber(GetFieldValue(segment)))
                field3 = CStr(Support.TextHelper.ToNumber(GetSecondaryFieldValue(segment)))
              End If
            End If
          End If
        End If
      Else
        ' These removals happen only on the alternate path, and after the first search has already
        ' failed. The first branch always works on unchanged text.
        upperContent = upperContent.Replace(CStr(Convert.ToChar(EmbeddedResource.ReadInt32(19944))) & CStr(Convert.ToChar(EmbeddedResource.ReadInt32(19948))), "")
        upperContent = upperContent.Replace(CStr(Convert.ToChar(EmbeddedResource.ReadInt32(19952))), "")
        upperContent = upperContent.Replace(CStr(Convert.ToChar(EmbeddedResource.ReadInt32(19956))), "")
        startPos = upperContent.IndexOf(altStartMarker)
        If startPos > EmbeddedResource.ReadInt32(19960) Then
          endPos = upperContent.IndexOf(endMarker, startPos)
          If endPos > EmbeddedResource.ReadInt32(19964) Then
            segment = Support.TextHelper.MidString(upperContent, startPos, endPos - startPos)
            startPos = segment.IndexOf(recordMarker)
            If startPos > EmbeddedResource.ReadInt32(19968) Then
              startPos = segment.IndexOf(recordMarker, startPos + EmbeddedResource.ReadInt32(19972))   ' look for the second record
              If startPos < EmbeddedResource.ReadInt32(19976) Then Throw New System.Exception
              endPos = segment.IndexOf(recordEndMarker, startPos + EmbeddedResource.ReadInt32(19980))
              If endPos > EmbeddedResource.ReadInt32(19984) Then
                segment = Support.TextHelper.MidString(segment, startPos, endPos - startPos)
                startPos = segment.IndexOf(StringTable.ReadString(55940))
                If startPos > EmbeddedResource.ReadInt32(19988) Then
                  startPos = startPos + EmbeddedResource.ReadInt32(19992)
                  segment = Support.TextHelper.MidString(segment, startPos, segment.Length - startPos)
                  field2 = CStr(Support.TextHelper.ToNumber(GetFieldValue(segment)))
                  field3 = CStr(Support.TextHelper.ToNumber(GetSecondaryFieldValue(segment)))
                End If
              End If
            End If
          End If

        End If
      End If
    Catch
      ' Any failure gives all eight fields the same StringTable 11121 text, including values from
      ' an earlier successful step.
      field1 = StringTable.ReadString(11121)
      field2 = StringTable.ReadString(11121)
      field3 = StringTable.ReadString(11121)
      field4 = StringTable.ReadString(11121)
      field5 = StringTable.ReadString(11121)
      field6 = StringTable.ReadString(11121)
      field7 = StringTable.ReadString(11121)
      field8 = StringTable.ReadString(11121)
    End Try
  End Sub


  ''' <summary>
  ''' Splits the record into entries on 4619, then each entry into name and value on 11118. Names
  ''' are compared after ToUpper and Trim; the value is returned as split, untrimmed.
  ''' </summary>
  Private Function GetFieldValue(ByVal segment As String) As String
    Dim entries() As String = Nothing
    Dim parts() As String = Nothing
    Dim entryIndex As Integer
    Dim result As String = ""

    Try
      Dim source As String = segment
      Dim entrySeparators(EmbeddedResource.ReadInt32(19996) - 1) As String
      entrySeparators(EmbeddedResource.ReadInt32(20000)) = StringTable.ReadString(4619)
      entries = source.Split(entrySeparators, CType(EmbeddedResource.ReadInt32(20004), StringSplitOptions))
      Dim upperBound As Integer = entries.GetUpperBound(EmbeddedResource.ReadInt32(20008))
      entryIndex = EmbeddedResource.ReadInt32(20012)
      ' The first entry whose name matches wins. If none matches, the result is "".
      Do While entryIndex <= upperBound
        Dim entry As String = entries(entryIndex)
        Dim partSeparators(EmbeddedResource.ReadInt32(20016) - 1) As String
        partSeparators(EmbeddedResource.ReadInt32(20020)) = StringTable.ReadString(11118)
        parts = entry.Split(partSeparators, CType(EmbeddedResource.ReadInt32(20024), StringSplitOptions))

        Select Case parts(EmbeddedResource.ReadInt32(20028)).ToUpper.Trim
          Case StringTable.ReadString(57434)
            result = parts(EmbeddedResource.ReadInt32(20036))
            Exit Do
        End Select
        entryIndex += EmbeddedResource.ReadInt32(20040)
      Loop
    Catch
      result = ""
    End Try

    Return result
  End Function

  ''' <summary>
  ''' Same as GetFieldValue, but matches the StringTable 13138 name.
  ''' </summary>
  Private Function GetSecondaryFieldValue(ByVal segment As String) As String
    Dim entries() As String = Nothing
    Dim parts() As String = Nothing
    Dim entryIndex As Integer
    Dim result As String = ""

    Try
      Dim source As String = segment
      Dim entrySeparators(EmbeddedResource.ReadInt32(20044) - 1) As String
      entrySeparators(EmbeddedResource.ReadInt32(20048)) = StringTable.ReadString(4619)
      entries = source.Split(entrySeparators, CType(EmbeddedResource.ReadInt32(20052), StringSplitOptions))
      Dim upperBound As Integer = entries.GetUpperBound(EmbeddedResource.ReadInt32(20056))
      entryIndex = EmbeddedResource.ReadInt32(20060)
      Do While entryIndex <= upperBound
        Dim entry As String = entries(entryIndex)
        Dim partSeparators(EmbeddedResource.ReadInt32(20064) - 1) As String
        partSeparators(EmbeddedResource.ReadInt32(20068)) = StringTable.ReadString(11118)
        parts = entry.Split(partSeparators, CType(EmbeddedResource.ReadInt32(20072), StringSplitOptions))

        Select Case parts(EmbeddedResource.ReadInt32(20076)).ToUpper.Trim
          Case StringTable.ReadString(13138)
            result = parts(EmbeddedResource.ReadInt32(20084))
            Exit Do
        End Select
        entryIndex += EmbeddedResource.ReadInt32(20088)
      Loop
    Catch
      result = ""
    End Try

    Return result
  End Function

  Private Function ExtractTokenAfterMarker(ByVal content As String) As String
    Dim position As Integer
    ' The default result is also the text being searched for. When the comparisons fail, that text
    ' itself is returned.
    Dim token As String = StringTable.ReadString(4639)
    Dim marker As String = StringTable.ReadString(57461)

    position = content.IndexOf(marker)

    If position > EmbeddedResource.ReadInt32(20092) Then
      Dim markerLength As Integer = marker.Length
      position += markerLength
      position = content.IndexOf(token, position - EmbeddedResource.ReadInt32(20096))
      If position > EmbeddedResource.ReadInt32(20100) Then
        token = Support.TextHelper.MidString(content, position, content.Length - position + EmbeddedResource.ReadInt32(20104))
      End If
    End If

    Return token
  End Function

#End Region

#Region "   Public Methods  "

  Public Function ExtractSegment(ByVal identifier As String, Optional ByVal timeout As Integer = 5000) As String
    Dim result As String = ""
    Dim pageContent As String = ""
    ' The Regex is built outside the Try, so a bad pattern or option value throws to the caller
    ' instead of returning "".
    Dim segmentPattern As New Regex(StringTable.ReadString(57466), CType(EmbeddedResource.ReadInt32(20108), RegexOptions))

    Try
      ' The address is the identifier between two fixed pieces. The suffix differs from the one
      ' FetchAndParseFields uses.
      pageContent = FetchContent(StringTable.ReadString(10967) & identifier & StringTable.ReadString(57555))

      Dim matches As MatchCollection = segmentPattern.Matches(pageContent)
      If matches.Count = EmbeddedResource.ReadInt32(20112) Then
        Dim segment As String = matches(EmbeddedResource.ReadInt32(20116)).Value.ToUpper.Trim
        Dim charCode As Integer = EmbeddedResource.ReadInt32(20120)
        ' Do...Loop While runs at least once, so the starting character is always removed, even if
        ' it is past the upper bound.
        Do
          segment = segment.Replace(CStr(Convert.ToChar(charCode)), "")
          charCode += EmbeddedResource.ReadInt32(20124)
        Loop While charCode <= EmbeddedResource.ReadInt32(20128)

        Dim tagPos As Integer = segment.IndexOf(StringTable.ReadString(55774))
        If tagPos < EmbeddedResource.ReadInt32(20132) Then Throw New Exception
        ' Everything before the first tag is dropped, then every copy of both tag texts is removed
        ' from what is left.
        segment = segment.Substring(tagPos, segment.Length - tagPos)
        segment = segment.Replace(StringTable.ReadString(55774), "")
        segment = segment.Replace(StringTable.ReadString(55858), "")
        result = segment
      End If
    Catch
      result = ""
    End Try
    Return result
  End Function

  ''' <summary>
  ''' Same cleanup as ExtractSegment on text the caller supplies, without fetching and without the
  ''' character-range removal.
  ''' </summary>
  Public Function ExtractMatchedSegment(ByVal content As String) As String
    Dim result As String = ""
    Dim segmentPattern As New Regex(StringTable.ReadString(57582), CType(EmbeddedResource.ReadInt32(20136), RegexOptions))
    Try
      Dim matches As MatchCollection = segmentPattern.Matches(content)
      If matches.Count = EmbeddedResource.ReadInt32(20140) Then
        Dim segment As String = matches(EmbeddedResource.ReadInt32(20144)).Value.ToUpper.Trim
        Dim tagPos As Integer = segment.IndexOf(StringTable.ReadString(55774))
        If tagPos < EmbeddedResource.ReadInt32(20148) Then Throw New Exception
        segment = segment.Substring(tagPos, segment.Length - tagPos)
        segment = segment.Replace(StringTable.ReadString(55774), "")
        segment = segment.Replace(StringTable.ReadString(55858), "")

        result = segment
      End If
    Catch
      result = ""
    End Try

    Return result

  End Function

  Public Function FindMatchingIndex(ByVal targetId As Long, ByVal content As String) As Long
    Dim searchTag As String
    Dim tagPos As Integer
    Dim endPos As Integer
    Dim record As String
    Dim idText As String
    Dim fallbackValue As String = StringTable.ReadString(11121)
    Try
      tagPos = EmbeddedResource.ReadInt32(20152)
      endPos = EmbeddedResource.ReadInt32(20156)
      searchTag = (StringTable.ReadString(54683) & CStr(Convert.ToChar(EmbeddedResource.ReadInt32(20160)))).ToUpper
      Dim fieldIndex As Integer
      Dim recordId As Integer

      ' The loop ends only on a matching id. A missing tag or end marker throws, and the result
      ' becomes the fallback.
      Do While (True)
        ' Positions come from an upper-cased copy but are used to cut the original content. This
        ' only holds while upper-casing keeps the length unchanged. A new upper-cased copy is made
        ' on every pass.
        tagPos = content.ToUpper.IndexOf(searchTag, tagPos - EmbeddedResource.ReadInt32(20164))
        If tagPos < EmbeddedResource.ReadInt32(20168) Then
          Throw New Exception
        End If
        tagPos += searchTag.Length
        ' A tag at position 0 leaves tagPos equal to the tag length. That exits the Try and
        ' returns the fallback instead of reading the record.
        If tagPos > searchTag.Length Then
          endPos = content.ToUpper.IndexOf(StringTable.ReadString(3678), tagPos - EmbeddedResource.ReadInt32(20172))
          If endPos < EmbeddedResource.ReadInt32(20176) Then
            Throw New Exception
          End If
          If endPos > EmbeddedResource.ReadInt32(20180) Then
            record = Support.TextHelper.MidString(content, tagPos, endPos - tagPos)
            fieldIndex = EmbeddedResource.ReadInt32(20184)
            idText = CStr(Support.TextHelper.ToNumber(ReadNextField(record, fieldIndex, StringTable.ReadString(4619))))
            fieldIndex = EmbeddedResource.ReadInt32(20188)
            Dim secondValue As String = CStr(Support.TextHelper.ToNumber(ReadNextField(record, fieldIndex, StringTable.ReadString(4619))))

            If idText <> "" And idText <> StringTable.ReadString(11121) Then
              recordId = Support.TextHelper.ToNumber(idText.Trim)
              If recordId = targetId Then
                Exit Do
              End If
            End If
          End If
        Else
          Exit Try
        End If
      Loop

      Return recordId
    Catch
      fallbackValue = StringTable.ReadString(11121)
    End Try

    ' The fallback is the StringTable 11121 text passed through CLng. If that text is not numeric,
    ' CLng throws to the caller.
    Return CLng(fallbackValue)
  End Function


  Public Sub FetchAndParseFields(ByVal identifier As String, ByRef field1 As String, ByRef field2 As String, ByRef field3 As String, _
                ByRef field4 As String, ByRef field5 As String, ByRef field6 As String, ByRef field7 As String, ByRef field8 As String, Optional ByRef timeout As Integer = 5000)
    Try
      Dim address As String = StringTable.ReadString(10967) & identifier & StringTable.ReadString(11089)
      Dim pageContent As String = FetchContent(address)
      ' A blank or whitespace-only page fills all eight fields with the fallback text. Any
      ' exception is swallowed, which leaves the caller's values as they were.
      If pageContent.Trim <> "" Then
        ParseContentFields(pageContent, field1, field2, field3, field4, field5, field6, field7, field8)
      Else
        field1 = StringTable.ReadString(11121)
        field2 = StringTable.ReadString(11121)
        field3 = StringTable.ReadString(11121)
        field4 = StringTable.ReadString(11121)
        field5 = StringTable.ReadString(11121)
        field6 = StringTable.ReadString(11121)
        field7 = StringTable.ReadString(11121)
        field8 = StringTable.ReadString(11121)
      End If
    Catch
    End Try
  End Sub


#End Region

End Class
