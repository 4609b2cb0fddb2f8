' Reduces an address line to a normalized form by testing it against an ordered series of marker
' substrings and, for the first one found, cutting the text into delimiter-separated pieces,
' keeping selected pieces and rejoining them with a common separator. The branches are tested top
' to bottom and each one returns, so an earlier marker wins when an input holds several. Marker
' texts, delimiters, piece indexes, offsets and thresholds all come from StringTable and
' EmbeddedResource lookups, so the behaviour is set by those tables rather than by literals here.
' Several branches fall back to the untouched input when their result trims to empty, while the
' final branch can return an empty string.
Friend Partial Class SnmpValueReader2
    Implements IDisposable

    ''' <summary>
    ''' Returns either a trimmed, reassembled part of InputAddress or InputAddress itself.
    ''' ThoroughFareName and ReplaceCareOf are read only in the last fallback branches, and
    ''' NCOA_Address_LastEleventhDigitFlag drives three separate pass-through checks. InputAddress
    ''' is dereferenced at once, so a Nothing input throws before any branch is chosen.
    ''' </summary>
    Public Function NormalizeText(ByVal InputAddress As String, ByVal ThoroughFareName As String, Optional ByVal NCOA_Address_LastEleventhDigitFlag As Integer = 0, Optional ReplaceCareOf As String = "") As String
        Dim Pos As Integer
        Dim val As String
        Dim tmpPos As Integer
        ' Each branch condition compares a search position from InStrSafe with a table-supplied
        ' threshold, so what counts as a match is decided by that value.
        If Support.TextHelper.InStrSafe(InputAddress.ToUpper, StringTable.ReadString(19497)) > EmbeddedResource.ReadInt32(6684) Then
            ' Keeps one piece of the upper-cased input. From here on val is upper case, while the
            ' blank-result fallback below restores the original casing.
            val = SplitAndPick(InputAddress.ToUpper, CShort(EmbeddedResource.ReadInt32(6688)), StringTable.ReadString(19733)).Trim
            ' A further split happens only for the first of these three secondary markers that is
            ' present, narrowing val to one piece around it.
            If Support.TextHelper.InStrSafe(val.ToUpper, StringTable.ReadString(4647)) > EmbeddedResource.ReadInt32(6692) Then
                val = SplitAndPick(val.ToUpper, CShort(EmbeddedResource.ReadInt32(6696)), StringTable.ReadString(4647)).Trim
            ElseIf Support.TextHelper.InStrSafe(val.ToUpper, StringTable.ReadString(19748)) > EmbeddedResource.ReadInt32(6700) Then
                val = SplitAndPick(val.ToUpper, CShort(EmbeddedResource.ReadInt32(6704)), StringTable.ReadString(19748)).Trim
            ElseIf Support.TextHelper.InStrSafe(val.ToUpper, StringTable.ReadString(3675)) > EmbeddedResource.ReadInt32(6708) Then
                val = SplitAndPick(val.ToUpper, CShort(EmbeddedResource.ReadInt32(6712)), StringTable.ReadString(3675)).Trim
            End If
            ' If the selected piece equals a specific table value, val is rebuilt from two other
            ' pieces joined by the ReadString(77) separator, and the remaining pieces are left
            ' out.
            If SplitAndPick(val.ToUpper, CShort(EmbeddedResource.ReadInt32(6716)), StringTable.ReadString(77)) = StringTable.ReadString(10779) Then
                val = SplitAndPick(val.ToUpper, CShort(EmbeddedResource.ReadInt32(6724)), StringTable.ReadString(77)).Trim & StringTable.ReadString(77) & SplitAndPick(val.ToUpper, CShort(EmbeddedResource.ReadInt32(6728)), StringTable.ReadString(77)).Trim
            End If
            val = val.Replace(StringTable.ReadString(19755), StringTable.ReadString(19770))
            ' If the chosen piece was empty, nothing usable remains, so the original,
            ' non-uppercased input is returned.
            If val.Trim = "" Then
                val = InputAddress
            End If
            Return val
        ElseIf Support.TextHelper.InStrSafe(InputAddress.ToUpper, StringTable.ReadString(19785)) > EmbeddedResource.ReadInt32(6736) Or Support.TextHelper.InStrSafe(InputAddress.ToUpper, StringTable.ReadString(19804)) > EmbeddedResource.ReadInt32(6740) Then
            val = SplitAndPick(InputAddress.ToUpper, CShort(EmbeddedResource.ReadInt32(6752)), StringTable.ReadString(19823)).Trim
            ' Each picked piece is trimmed before joining, so spacing around the separator in the
            ' input does not reach the output.
            val = SplitAndPick(val.ToUpper, CShort(EmbeddedResource.ReadInt32(6756)), StringTable.ReadString(77)).Trim & StringTable.ReadString(77) & SplitAndPick(val.ToUpper, CShort(EmbeddedResource.ReadInt32(6760)), StringTable.ReadString(77)).Trim
            val = val.Replace(StringTable.ReadString(19834), StringTable.ReadString(19855))
            val = val.Replace(StringTable.ReadString(19876), StringTable.ReadString(19897))
            If val.Trim = "" Then
                val = InputAddress
            End If
            Return val
        ElseIf Support.TextHelper.InStrSafe(InputAddress.ToUpper, StringTable.ReadString(19918)) > EmbeddedResource.ReadInt32(6768) Then
            val = SplitAndPick(InputAddress.ToUpper, CShort(EmbeddedResource.ReadInt32(6772)), StringTable.ReadString(19949)).Trim
            ' Same reassembly as above, but with three pieces, so two separators appear in the
            ' result.
            val = SplitAndPick(val.ToUpper, CShort(EmbeddedResource.ReadInt32(6784)), StringTable.ReadString(77)).Trim & StringTable.ReadString(77) & SplitAndPick(val.ToUpper, CShort(EmbeddedResource.ReadInt32(6796)), StringTable.ReadString(77)).Trim & StringTable.ReadString(77) & SplitAndPick(val.ToUpper, CShort(EmbeddedResource.ReadInt32(6808)), StringTable.ReadString(77)).Trim
            ' The marker is removed, not replaced, so any occurrence left inside the kept pieces
            ' disappears from the output.
            val = val.Replace(StringTable.ReadString(4647), "")
            val = val.Replace(StringTable.ReadString(19982), StringTable.ReadString(20005))
            val = val.Replace(StringTable.ReadString(20028), StringTable.ReadString(20037))
            If val.Trim = "" Then
                val = InputAddress
            End If
            Return val
        ElseIf Support.TextHelper.InStrSafe(InputAddress.ToUpper, StringTable.ReadString(19982)) > EmbeddedResource.ReadInt32(6816) Then
            val = SplitAndPick(InputAddress.ToUpper, CShort(EmbeddedResource.ReadInt32(6820)), StringTable.ReadString(20046)).Trim
            val = SplitAndPick(val.ToUpper, CShort(EmbeddedResource.ReadInt32(6824)), StringTable.ReadString(77)).Trim & StringTable.ReadString(77) & SplitAndPick(val.ToUpper, CShort(EmbeddedResource.ReadInt32(6828)), StringTable.ReadString(77)).Trim
            val = val.Replace(StringTable.ReadString(4647), "")
            ' Shares this replacement pair with the branch above, so both paths produce the same
            ' substitution.
            val = val.Replace(StringTable.ReadString(19982), StringTable.ReadString(20005))
            If val.Trim = "" Then
                val = InputAddress
            End If
            Return val
        ElseIf Support.TextHelper.InStrSafe(InputAddress.ToUpper, StringTable.ReadString(20071)) > EmbeddedResource.ReadInt32(6836) Then
            val = SplitAndPick(InputAddress.ToUpper, CShort(EmbeddedResource.ReadInt32(6840)), StringTable.ReadString(20104)).Trim
            val = SplitAndPick(val.ToUpper, CShort(EmbeddedResource.ReadInt32(6852)), StringTable.ReadString(77)).Trim & StringTable.ReadString(77) & SplitAndPick(val.ToUpper, CShort(EmbeddedResource.ReadInt32(6864)), StringTable.ReadString(77)).Trim & StringTable.ReadString(77) & SplitAndPick(val.ToUpper, CShort(EmbeddedResource.ReadInt32(6876)), StringTable.ReadString(77)).Trim
            val = val.Replace(StringTable.ReadString(4647), "")
            val = val.Replace(StringTable.ReadString(20139), StringTable.ReadString(20158))
            val = val.Replace(StringTable.ReadString(20177), StringTable.ReadString(20192))
            If val.Trim = "" Then
                val = InputAddress
            End If
            Return val
        ElseIf Support.TextHelper.LeftSafe(InputAddress.Trim, EmbeddedResource.ReadInt32(6884)).ToUpper = StringTable.ReadString(19553) Then
            val = SplitAndPick(InputAddress.ToUpper, CShort(EmbeddedResource.ReadInt32(6892)), StringTable.ReadString(3678)).Trim
            If val.Trim = "" Then
                val = InputAddress
            End If
            ' Pos locates, inside val, the same table string used as a secondary marker in the
            ' first branch.
            Pos = CInt(Support.TextHelper.InStrSafe(val, StringTable.ReadString(3675)))
            If Pos > EmbeddedResource.ReadInt32(6900) Then
                ' This search runs over InputAddress, not val, starting at Pos. If Pos misses its
                ' threshold, tmpPos keeps its default of zero.
                tmpPos = CInt(Support.TextHelper.InStrSafe(Pos, InputAddress, StringTable.ReadString(3678)))
            End If
            ' Truncation happens only when both searches pass their thresholds. val then keeps a
            ' part of itself whose length is Pos minus a table offset.
            If Pos > EmbeddedResource.ReadInt32(6904) And tmpPos > EmbeddedResource.ReadInt32(6908) Then
                val = Support.TextHelper.GetPartOfString(val, EmbeddedResource.ReadInt32(6912), Pos - EmbeddedResource.ReadInt32(6916)).Trim
            End If
            Return val
        Else
            ' Pass-through cases: input holding either marker, or a flag equal to a table value,
            ' is returned untouched and not upper-cased.
            If Support.TextHelper.InStrSafe(InputAddress.Trim.ToUpper, StringTable.ReadString(19510)) > EmbeddedResource.ReadInt32(6920) Or Support.TextHelper.InStrSafe(InputAddress.Trim.ToUpper, StringTable.ReadString(19517)) > EmbeddedResource.ReadInt32(6924) Then
                val = InputAddress
                Return val
            ElseIf NCOA_Address_LastEleventhDigitFlag = EmbeddedResource.ReadInt32(6936) Then
                val = InputAddress
                Return val
            ElseIf Support.TextHelper.InStrSafe(InputAddress.Trim.ToUpper, StringTable.ReadString(19524)) > EmbeddedResource.ReadInt32(6940) Then
                ' Every occurrence of the marker is stripped from the upper-cased input. If
                ' nothing is left, the original input is returned.
                val = InputAddress.ToUpper.Replace(StringTable.ReadString(19524), "").Trim
                If val = "" Then
                    val = InputAddress
                End If
                Return val
            Else
                ' OrElse stops at the first hit. If a further string is then found, everything
                ' from a table offset past it to the end is returned untrimmed. Otherwise control
                ' falls through to the checks below.
                If Support.TextHelper.InStrSafe(InputAddress.Trim.ToUpper, StringTable.ReadString(19599)) > EmbeddedResource.ReadInt32(6948) OrElse Support.TextHelper.InStrSafe(InputAddress.Trim.ToUpper, StringTable.ReadString(19624)) > EmbeddedResource.ReadInt32(6952) Then
                    Pos = CInt(Support.TextHelper.InStrSafe(InputAddress, StringTable.ReadString(18259)))
                    If Pos > EmbeddedResource.ReadInt32(6956) Then
                        Return Support.TextHelper.GetPartOfString(InputAddress, Pos + EmbeddedResource.ReadInt32(6960), InputAddress.Length - Pos + EmbeddedResource.ReadInt32(6964))
                    End If
                End If
                ' These checks use String.IndexOf, which is zero-based and returns -1 when the
                ' text is absent, so the thresholds here compare against that scale. Splitting
                ' InputAddress directly keeps the caller's casing, unlike the branches above.
                If InputAddress.Trim.ToUpper.IndexOf(StringTable.ReadString(20207)) > EmbeddedResource.ReadInt32(6968) Then
                    val = SplitAndPick(InputAddress, CShort(EmbeddedResource.ReadInt32(6972)), StringTable.ReadString(77)).Trim
                    val = val & StringTable.ReadString(77) & SplitAndPick(InputAddress, CShort(EmbeddedResource.ReadInt32(6976)), StringTable.ReadString(77)).Trim
                    val = val & StringTable.ReadString(77) & SplitAndPick(InputAddress, CShort(EmbeddedResource.ReadInt32(6980)), StringTable.ReadString(77)).Trim
                    Return val
                ElseIf InputAddress.Trim.ToUpper.IndexOf(StringTable.ReadString(20246)) > EmbeddedResource.ReadInt32(6984) Or InputAddress.Trim.ToUpper.IndexOf(StringTable.ReadString(20265)) > EmbeddedResource.ReadInt32(6988) Or InputAddress.Trim.ToUpper.IndexOf(StringTable.ReadString(20284)) > EmbeddedResource.ReadInt32(6992) Or InputAddress.Trim.ToUpper.IndexOf(StringTable.ReadString(20303)) > EmbeddedResource.ReadInt32(6996) Or InputAddress.Trim.ToUpper.IndexOf(StringTable.ReadString(20322)) > EmbeddedResource.ReadInt32(7000) Then
                    ' Keeps one piece, then splits that piece again on a different delimiter and
                    ' keeps one sub-piece.
                    val = SplitAndPick(InputAddress, CShort(EmbeddedResource.ReadInt32(7004)), StringTable.ReadString(77)).Trim
                    val = SplitAndPick(val, CShort(EmbeddedResource.ReadInt32(7008)), StringTable.ReadString(11118)).Trim
                    Return val
                ElseIf InputAddress.Trim.ToUpper.IndexOf(StringTable.ReadString(20341)) > EmbeddedResource.ReadInt32(7012) Or InputAddress.Trim.ToUpper.IndexOf(StringTable.ReadString(20372)) > EmbeddedResource.ReadInt32(7016) Or InputAddress.Trim.ToUpper.IndexOf(StringTable.ReadString(20403)) > EmbeddedResource.ReadInt32(7020) Then
                    ' Rebuilds the result from two separator-delimited pieces of the original-case
                    ' input.
                    val = SplitAndPick(InputAddress, CShort(EmbeddedResource.ReadInt32(7024)), StringTable.ReadString(77)).Trim
                    val = val & StringTable.ReadString(77) & SplitAndPick(InputAddress, CShort(EmbeddedResource.ReadInt32(7028)), StringTable.ReadString(77)).Trim
                    Return val
                ElseIf InputAddress.Trim.ToUpper.IndexOf(StringTable.ReadString(20440)) > EmbeddedResource.ReadInt32(7032) Then
                    ' Rebuilds the result from three pieces, the same pattern as the first IndexOf
                    ' branch but with its own markers and indexes.
                    val = SplitAndPick(InputAddress, CShort(EmbeddedResource.ReadInt32(7036)), StringTable.ReadString(77)).Trim
                    val = val & StringTable.ReadString(77) & SplitAndPick(InputAddress, CShort(EmbeddedResource.ReadInt32(7040)), StringTable.ReadString(77)).Trim
                    val = val & StringTable.ReadString(77) & SplitAndPick(InputAddress, CShort(EmbeddedResource.ReadInt32(7044)), StringTable.ReadString(77)).Trim
                    Return val
                ElseIf NCOA_Address_LastEleventhDigitFlag = EmbeddedResource.ReadInt32(7048) Then
                    Return InputAddress
                Else
                    ' For a third flag value, the input is kept when ReplaceCareOf contains the
                    ' marker and InputAddress does not. And evaluates both sides.
                    If NCOA_Address_LastEleventhDigitFlag = EmbeddedResource.ReadInt32(7052) Then
                        If ReplaceCareOf.ToUpper.IndexOf(StringTable.ReadString(19659)) > EmbeddedResource.ReadInt32(7056) And InputAddress.ToUpper.IndexOf(StringTable.ReadString(19659)) < EmbeddedResource.ReadInt32(7060) Then
                            Return InputAddress
                        End If
                    End If
                    ' For this ThoroughFareName, an input lacking the separator is kept as is,
                    ' because IndexOf then yields -1.
                    If ThoroughFareName.Trim.ToUpper = StringTable.ReadString(4594) And InputAddress.Trim.IndexOf(StringTable.ReadString(77)) < EmbeddedResource.ReadInt32(7072) Then
                        Return InputAddress
                    ElseIf ThoroughFareName.Trim.ToUpper = StringTable.ReadString(10763) And InputAddress.ToUpper.Contains(StringTable.ReadString(12983)) Then
                        Return InputAddress
                    Else
                        ' Default: return the trimmed tail that follows the first separator. If
                        ' the separator misses its threshold, or the substring arithmetic throws,
                        ' the result is an empty string, not the input as in the branches above.
                        Try
                            val = ""
                            Pos = CInt(Support.TextHelper.InStrSafe(InputAddress, StringTable.ReadString(77)))
                            If Pos > EmbeddedResource.ReadInt32(7084) Then
                                ' Pos is shifted by a table offset to set where the extracted tail
                                ' starts. The length, InputAddress.Length minus Pos plus another
                                ' offset, then covers the rest of the text.
                                Pos = Pos + EmbeddedResource.ReadInt32(7088)
                                val = Support.TextHelper.GetPartOfString(InputAddress, Pos, InputAddress.Length - Pos + EmbeddedResource.ReadInt32(7092)).Trim
                            End If
                        Catch ex As Exception
                            val = ""
                        End Try
                        Return val
                    End If
                End If
            End If
        End If
    End Function
End Class
