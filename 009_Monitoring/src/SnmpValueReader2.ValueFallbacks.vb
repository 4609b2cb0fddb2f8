' Reads device values over SNMP through the shared SnmpClient and turns them into strings,
' returning an empty string whenever a step throws. ReadMibValue either cuts a trailing identifier
' out of a description with ExtractTrailingId or queries a MIB path chosen by kind.
' ReadStringValue fetches a value and hands it to SplitAndPick at the first character outside a
' byte range. GetTreeValuesJoined walks an SNMP tree, falls back to vendor-specific sources when
' that walk is empty, and joins the values. ReadNumericValue builds an integer from the raw bytes
' of a Get result and records the result state in ValueStates.
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports Support

Partial Friend Class SnmpValueReader2
    Implements IDisposable

    Private Function ReadMibValue(ByVal description As String, ByVal kind As Long, ByVal ipAddress As String, ByVal community As String, ByVal timeout As Integer) As String
        Dim result As String = ""
        Try
            ' The description test runs before the kind checks, so a description containing the
            ' marker text, compared upper-cased, wins regardless of kind; if no branch matches,
            ' the result stays empty.
            If ((description.ToUpper().IndexOf(StringTable.ReadString(10779)) > EmbeddedResource.ReadInt32(4600))) Then
                result = ExtractTrailingId(description)

            ElseIf ((kind = EmbeddedResource.ReadInt32(4604))) Then
                result = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15104), community, timeout, (EmbeddedResource.ReadInt32(4608) <> 0), (EmbeddedResource.ReadInt32(4612) <> 0), (EmbeddedResource.ReadInt32(4616) <> 0), (EmbeddedResource.ReadInt32(4620) <> 0))

            ElseIf ((kind = EmbeddedResource.ReadInt32(4624))) Then
                result = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15165), community, timeout, (EmbeddedResource.ReadInt32(4628) <> 0), (EmbeddedResource.ReadInt32(4632) <> 0), (EmbeddedResource.ReadInt32(4636) <> 0), (EmbeddedResource.ReadInt32(4640) <> 0))

            ElseIf ((kind = EmbeddedResource.ReadInt32(4644))) Then
                ' Uses the same path as the previous branch; only the four flag arguments, read
                ' from separate table slots, can differ.
                result = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15165), community, timeout, (EmbeddedResource.ReadInt32(4648) <> 0), (EmbeddedResource.ReadInt32(4652) <> 0), (EmbeddedResource.ReadInt32(4656) <> 0), (EmbeddedResource.ReadInt32(4660) <> 0))
            End If

        Catch
            ' Any exception, including a null description, gives an empty string instead of
            ' propagating.
            result = ""
        End Try
        Return result

    End Function
    Private Function ReadStringValue(ByVal ipAddress As String, ByVal community As String, ByVal timeout As Integer) As String
        Dim result As String = ""
        Try
            result = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15226), community, timeout, (EmbeddedResource.ReadInt32(4664) <> 0), (EmbeddedResource.ReadInt32(4668) <> 0), (EmbeddedResource.ReadInt32(4672) <> 0), (EmbeddedResource.ReadInt32(4676) <> 0))
            ' The bounds and step come from the resource table, and Exit For below means at most
            ' one split happens.
            For index As Integer = EmbeddedResource.ReadInt32(4684) To result.Length - EmbeddedResource.ReadInt32(4680) Step EmbeddedResource.ReadInt32(4708)
                ' Each character is converted to its byte value and tested against an upper and a
                ' lower bound; Convert.ToByte throws for a character above 255, and the Catch then
                ' returns an empty string.
                If ((If(Convert.ToByte(result(index)) > EmbeddedResource.ReadInt32(4688), 1, 0) = EmbeddedResource.ReadInt32(4692)) Or (If(Convert.ToByte(result(index)) < EmbeddedResource.ReadInt32(4696), 1, 0) = EmbeddedResource.ReadInt32(4700))) Then
                    Dim position As Short = CShort(EmbeddedResource.ReadInt32(4704))
                    Dim character As String = CStr(result(index))
                    ' The whole string is replaced by whatever SplitAndPick returns for the table
                    ' position and the matched character.
                    result = SplitAndPick(result, position, character)
                    Exit For
                End If
            Next

        Catch
            result = ""
        End Try
        Return result

    End Function
    Private Function ExtractTrailingId(ByVal description As String) As String
        Dim result As String = ""
        Try
            description = description.Trim()

            ' LastIndexOf finds the final separator, so only the text after it counts as the
            ' identifier.
            Dim position As Integer = description.LastIndexOf(StringTable.ReadString(4619))
            If ((position > EmbeddedResource.ReadInt32(4712))) Then
                position = (position + EmbeddedResource.ReadInt32(4716))
                ' Length minus position takes everything to the end; a position past the end
                ' throws and is caught as an empty result.
                result = description.Substring(position, (description.Length - position))
                result = result.Trim.ToUpper

            End If

        Catch
            result = ""
        End Try
        Return result

    End Function
    Public Function GetTreeValuesJoined(ByVal host As String, ByVal vendor As String, ByVal community As String, ByVal timeout As Integer) As String
        Dim result As String = ""
        Try
            Dim values = New MergeableDictionary(Of String, String)(SnmpClient.SNMP_GetAllTreeValues(host, StringTable.ReadString(15299), community, timeout, (EmbeddedResource.ReadInt32(4720) <> 0), (EmbeddedResource.ReadInt32(4724) <> 0)))
            ' The fallback runs only when the first walk returned nothing, and it starts from a
            ' fresh empty dictionary; a vendor matching neither case leaves it empty.
            If (values Is Nothing OrElse values.Count() = 0) Then
                values = New MergeableDictionary(Of String, String)()
                Select Case (vendor.ToUpper())
                    Case StringTable.ReadString(13186)
                        values.Merge(SnmpClient.SNMP_GetAllTreeValues(host, StringTable.ReadString(15350), community, timeout, (EmbeddedResource.ReadInt32(4736) <> 0), (EmbeddedResource.ReadInt32(4740) <> 0)))
                        ' Iterating over a copy is required because assigning to values while
                        ' enumerating it would invalidate the enumerator.
                        Dim snapshot = New Dictionary(Of String, String)(values)
                        For Each entry As KeyValuePair(Of String, String) In snapshot
                            If (entry.Value.Contains(StringTable.ReadString(15397))) Then
                                ' Each value is cut at the first occurrence of the marker text and
                                ' trimmed.
                                values(entry.Key) = entry.Value.Remove(entry.Value.IndexOf(StringTable.ReadString(15397))).Trim()
                            End If
                        Next
                    Case StringTable.ReadString(4353)
                        values.Merge(New SnmpTableCollector(host, timeout, community, SnmpClient).ResultCache)
                End Select
            End If
            If (Not values Is Nothing) Then
                ' Values are joined only when their count is above a threshold from the table.
                If (values.Count > EmbeddedResource.ReadInt32(4744)) Then
                    For Each item As KeyValuePair(Of String, String) In values
                        If (Not String.IsNullOrEmpty(item.Value.Trim())) Then
                            ' Separator text is removed from each value before it is appended with
                            ' a trailing separator, so a value cannot add extra splits; a null
                            ' value makes Trim throw, which resets the result to empty.
                            result = String.Concat(result, item.Value.Replace(StringTable.ReadString(4647), "").Replace(StringTable.ReadString(4619), ""), StringTable.ReadString(4647))
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            result = ""
        End Try
        ' This runs after the Try, so TrimEnd also applies when the result was reset to empty.
        Dim trimChars(EmbeddedResource.ReadInt32(4748) - 1) As Char
        trimChars(EmbeddedResource.ReadInt32(4752)) = ChrW(EmbeddedResource.ReadInt32(4756))
        Return result.TrimEnd(trimChars)

    End Function
    Public Function ReadNumericValue(ByVal byteOrder As String, ByVal address As String) As String
        Dim result As String
        Try
            Dim mibResult As ScanData.MibResult = SnmpClient.Get(StringTable.ReadString(15400), address, (EmbeddedResource.ReadInt32(4760) <> 0))
            Dim total As Long = EmbeddedResource.ReadInt32(4764)

            Dim bytes As Byte() = mibResult.HexValue
            Select Case (mibResult.ValueState)
                ' Only this state decodes bytes; for any other state the total keeps its initial
                ' value, yet the state is still recorded and the total is returned as text.
                Case Is = EmbeddedResource.ReadInt32(4768)
                    If ((Not bytes Is Nothing AndAlso bytes.Length > EmbeddedResource.ReadInt32(4772))) Then
                        If (byteOrder.Trim().ToUpper() = StringTable.ReadString(13251)) Then
                            ' Array.Reverse flips the bytes in place, so the loop below weights
                            ' them in the opposite order.
                            Array.Reverse(bytes)
                        End If
                        For index As Integer = EmbeddedResource.ReadInt32(4784) To (bytes.Length() - EmbeddedResource.ReadInt32(4780)) Step EmbeddedResource.ReadInt32(4796)
                            ' Each byte is weighted by the base raised to its index, so index 0 is
                            ' least significant; with base b, the bytes {1, 2} give 1 + 2·b. CLng
                            ' rounds the Double that Math.Pow produces.
                            total = CLng(total + (bytes(index) * Math.Pow(EmbeddedResource.ReadDouble(4788), index)))
                        Next

                    End If

            End Select
            ValueStates.Add(StringTable.ReadString(6508), mibResult.ValueState)
            result = CStr(total)

        Catch ex As Exception
            ' On failure, a state taken from the table is recorded under the same key, and the
            ' caller receives an empty string.
            ValueStates.Add(StringTable.ReadString(6508), CType(EmbeddedResource.ReadInt32(4800), PFValueState.[Enum]))
            result = ""
        End Try
        Return result

    End Function
End Class
