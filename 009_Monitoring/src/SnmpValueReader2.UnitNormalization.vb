' Derives a unit label for a reading from its text value, its reported unit, a numeric kind and a
' hint string. NormalizeUnit runs one If/ElseIf chain in which the first test that passes sets the
' label and the later tests are skipped. So a value matching several tests gets the label of the
' earliest one. When no test passes, the label is cut from the value's own text instead.
Partial Friend Class SnmpValueReader2
    Implements IDisposable

    Public Function NormalizeUnit(value As String, unit As String, Optional kind As Integer = 0, Optional hint As String = "") As String
        Dim result As String
        ' Each substring test here and below compares the IndexOf result with a threshold read
        ' from EmbeddedResource. The comparison mode also comes from EmbeddedResource, cast to
        ' StringComparison.
        If value.IndexOf(StringTable.ReadString(19497), CType(EmbeddedResource.ReadInt32(6532), StringComparison)) > EmbeddedResource.ReadInt32(6536) Then
            result = StringTable.ReadString(10768)
        ElseIf value.IndexOf(StringTable.ReadString(19510), CType(EmbeddedResource.ReadInt32(6540), StringComparison)) > EmbeddedResource.ReadInt32(6544) Or value.IndexOf(StringTable.ReadString(19517), CType(EmbeddedResource.ReadInt32(6548), StringComparison)) > EmbeddedResource.ReadInt32(6552) Then
            result = StringTable.ReadString(4557)
        ElseIf kind = EmbeddedResource.ReadInt32(6556) Then
            result = StringTable.ReadString(4557)
        ElseIf value.IndexOf(StringTable.ReadString(19524), CType(EmbeddedResource.ReadInt32(6560), StringComparison)) > EmbeddedResource.ReadInt32(6564) Then
            result = StringTable.ReadString(19524)
        ElseIf value.IndexOf(StringTable.ReadString(19553), CType(EmbeddedResource.ReadInt32(6568), StringComparison)) > EmbeddedResource.ReadInt32(6572) Then
            result = StringTable.ReadString(10763)
        ElseIf value.IndexOf(StringTable.ReadString(19562), CType(EmbeddedResource.ReadInt32(6576), StringComparison)) > EmbeddedResource.ReadInt32(6580) Then
            result = StringTable.ReadString(19567)
        ElseIf value.IndexOf(StringTable.ReadString(19582), CType(EmbeddedResource.ReadInt32(6584), StringComparison)) > EmbeddedResource.ReadInt32(6588) Then
            result = StringTable.ReadString(19567)
        ElseIf value.IndexOf(StringTable.ReadString(19599), CType(EmbeddedResource.ReadInt32(6592), StringComparison)) > EmbeddedResource.ReadInt32(6596) Or value.IndexOf(StringTable.ReadString(19624), CType(EmbeddedResource.ReadInt32(6600), StringComparison)) > EmbeddedResource.ReadInt32(6604) Then
            result = StringTable.ReadString(5195)
        ElseIf kind = EmbeddedResource.ReadInt32(6608) Then
            ' Hint is read only in this kind branch and the next. Here a hint match returns the
            ' searched text itself, and otherwise a fixed label.
            If (hint.IndexOf(StringTable.ReadString(4587), CType(EmbeddedResource.ReadInt32(6612), StringComparison)) > EmbeddedResource.ReadInt32(6616)) Then
                result = StringTable.ReadString(4587)
            Else
                result = StringTable.ReadString(12527)
            End If
        ElseIf kind = EmbeddedResource.ReadInt32(6620) Then
            ' The four hint tests run in order and the first match wins. Two of them return the
            ' text that was searched for.
            If (hint.IndexOf(StringTable.ReadString(19659), CType(EmbeddedResource.ReadInt32(6624), StringComparison)) > EmbeddedResource.ReadInt32(6628)) Then
                result = StringTable.ReadString(19668)
            ElseIf (hint.IndexOf(StringTable.ReadString(19675), CType(EmbeddedResource.ReadInt32(6632), StringComparison)) > EmbeddedResource.ReadInt32(6636)) Then
                result = StringTable.ReadString(19690)
            ElseIf (hint.IndexOf(StringTable.ReadString(19703), CType(EmbeddedResource.ReadInt32(6640), StringComparison)) > EmbeddedResource.ReadInt32(6644)) Then
                result = StringTable.ReadString(19703)
            ElseIf (hint.IndexOf(StringTable.ReadString(19722), CType(EmbeddedResource.ReadInt32(6648), StringComparison)) > EmbeddedResource.ReadInt32(6652)) Then
                result = StringTable.ReadString(19722)
            Else
                result = StringTable.ReadString(13186)
            End If
        ElseIf unit.Trim.ToUpper = StringTable.ReadString(4594) And value.Trim.IndexOf(StringTable.ReadString(77)) < EmbeddedResource.ReadInt32(6664) Then
            result = StringTable.ReadString(4594)

        ElseIf unit.Trim.ToUpper = StringTable.ReadString(10763) And value.ToUpper.Contains(StringTable.ReadString(12983)) Then
            result = StringTable.ReadString(10763)
        Else


            Dim unitPrefix As String
            Try
                unitPrefix = ""
                ' FindIndex's result is converted with CInt. Any exception from this or from the
                ' cut falls to the Catch.
                Dim position As Integer = CInt(Support.TextHelper.FindIndex(value, StringTable.ReadString(77)).Value)
                If position > EmbeddedResource.ReadInt32(6676) Then
                    ' The label is the part of value between a stored start offset and the found
                    ' position, trimmed and uppercased on the next line.
                    unitPrefix = Support.TextHelper.SafeSubstring(value, EmbeddedResource.ReadInt32(6680), position)
                End If
                unitPrefix = unitPrefix.Trim.ToUpper
            Catch ex As Exception
                ' On any failure the label is empty rather than an exception reaching the caller.
                unitPrefix = ""
            End Try
            result = unitPrefix
        End If

        Return result
    End Function


End Class
