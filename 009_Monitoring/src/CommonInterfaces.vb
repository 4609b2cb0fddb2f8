' Merges SNMP readings into a caller's dictionary, builds usage readings from four SNMP table
' walks lined up by position, and decodes byte payloads read from a stream. SnmpValueMerger
' queries one set of MIB values through ISnmpClient and folds them into the dictionary passed by
' reference. When the new data holds keys matching any of three marker strings, it first drops the
' existing keys that match them. SnmpTableReader3 turns each position of its tables into a Reading
' with used, total and percent values. PayloadDecoder reads a four-byte header, then may
' DES-decrypt and deflate-inflate the rest, using two shared buffers behind one lock.
Imports Support
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Friend Class SnmpValueMerger
    ''' <summary>
    ''' Changes readings in place. New values replace or add entries, and stale marker-matching
    ''' entries are removed first.
    ''' </summary>
    Public Shared Sub MergeSnmpValues(ByRef readings As MergeableDictionary(Of String, Reading), ByVal host As String, ByVal community As String, ByVal port As Integer, ByRef snmp As ISnmpClient)
        Dim collected = New MergeableDictionary(Of String, Reading)
        ' Each found flag starts from the low byte of an embedded setting. The loop may set it
        ' again from a different setting.
        Dim foundFirst As Boolean = ((EmbeddedResource.ReadInt32(1812) And &HFF) <> 0)
        Dim foundSecond As Boolean = ((EmbeddedResource.ReadInt32(1816) And &HFF) <> 0)
        Dim foundThird As Boolean = ((EmbeddedResource.ReadInt32(1820) And &HFF) <> 0)
        ' The raw MIB result is wrapped in SyllableTable, and its Entries are copied pair by pair
        ' into collected.
        For Each pair As KeyValuePair(Of String, Reading) In (New SyllableTable(snmp.GetMIBValue(host, StringTable.ReadString(2967), community, port, (EmbeddedResource.ReadInt32(1824) <> 0), (EmbeddedResource.ReadInt32(1828) <> 0), (EmbeddedResource.ReadInt32(1832) <> 0), (EmbeddedResource.ReadInt32(1836) <> 0)))).Entries
            collected.AddPair(pair)
            ' Only the key is upper-cased. The table string is compared as it is read, so whether
            ' a match depends on case rests on that string.
            If pair.Key.ToUpper.Contains(StringTable.ReadString(3040)) Then
                foundFirst = ((EmbeddedResource.ReadInt32(1840) And &HFF) <> 0)
            End If
            If pair.Key.ToUpper.Contains(StringTable.ReadString(3049)) Then
                foundSecond = ((EmbeddedResource.ReadInt32(1844) And &HFF) <> 0)
            End If
            If pair.Key.ToUpper.Contains(StringTable.ReadString(3058)) Then
                foundThird = ((EmbeddedResource.ReadInt32(1848) And &HFF) <> 0)
            End If
        Next
        ' The purge runs when any flag is set, whether by a found key or by the starting settings.
        ' It clears matching keys before the new values arrive, so keys missing from this query
        ' don't stay behind.
        If (foundFirst OrElse foundSecond OrElse foundThird) Then
            ' Keys are copied into their own list first, so readings.Remove never runs while
            ' readings itself is being enumerated.
            Dim keys As List(Of String) = New IndexedDictionary(Of String, Reading)(readings).GetKeys
            For Each key As String In keys
                If (key.ToUpper.Contains(StringTable.ReadString(3040)) OrElse key.ToUpper.Contains(StringTable.ReadString(3049)) OrElse key.ToUpper.Contains(StringTable.ReadString(3058))) Then
                    readings.Remove(key)
                End If
            Next
        End If
        If (collected IsNot Nothing) Then
            ' New values are merged only when more entries than the embedded threshold came back.
            ' If the query returned too few, readings keeps its old values but may already have
            ' lost purged keys.
            If collected.Count > EmbeddedResource.ReadInt32(1852) Then
                For Each pair As KeyValuePair(Of String, Reading) In collected
                    ' Existing keys are overwritten rather than added, so a repeated key updates
                    ' its value in place.
                    If readings.ContainsKey(pair.Key) Then
                        readings(pair.Key) = pair.Value
                    Else
                        readings.AddPair(pair)
                    End If
                Next
            End If
        End If
    End Sub
End Class

Friend Class SnmpTableReader3
    ''' <summary>
    ''' Four subtree walks are made, and their value lists are lined up by position. Entry i takes
    ''' the used, total and extra values from position i of each list. The result is keyed by label.
    ''' </summary>
    Public Shared Function ReadSnmpEntries(ByVal host As String, ByVal community As String, ByVal port As Integer, ByVal flag As Boolean, ByRef snmp As ISnmpClient) As MergeableDictionary(Of String, Reading)
        Dim entries = New MergeableDictionary(Of String, Reading)
        Dim readings As List(Of Reading) = New List(Of Reading)
        Dim totalTable = New IndexedDictionary(Of String, String)(snmp.SNMP_GetAllTreeValuesStartingAt(host, StringTable.ReadString(3069), StringTable.ReadString(3120), community, port, (EmbeddedResource.ReadInt32(1856) <> 0), (EmbeddedResource.ReadInt32(1860) <> 0)))
        Dim usedTable = New IndexedDictionary(Of String, String)(snmp.SNMP_GetAllTreeValuesStartingAt(host, StringTable.ReadString(3175), StringTable.ReadString(3226), community, port, (EmbeddedResource.ReadInt32(1864) <> 0), (EmbeddedResource.ReadInt32(1868) <> 0)))
        Dim indexTable = New IndexedDictionary(Of String, String)(snmp.SNMP_GetAllTreeValuesStartingAt(host, StringTable.ReadString(3281), StringTable.ReadString(3332), community, port, (EmbeddedResource.ReadInt32(1872) <> 0), (EmbeddedResource.ReadInt32(1876) <> 0)))
        Dim extraTable = New IndexedDictionary(Of String, String)(snmp.SNMP_GetAllTreeValuesStartingAt(host, StringTable.ReadString(3387), StringTable.ReadString(3438), community, port, (EmbeddedResource.ReadInt32(1880) <> 0), (EmbeddedResource.ReadInt32(1884) <> 0)))
        ' If the first index walk returned Nothing or too few rows, a second pair of start strings
        ' is tried. Its result replaces indexTable.
        If ((indexTable Is Nothing) OrElse indexTable.Count <= EmbeddedResource.ReadInt32(1888)) Then
            indexTable = New IndexedDictionary(Of String, String)(snmp.SNMP_GetAllTreeValuesStartingAt(host, StringTable.ReadString(3493), StringTable.ReadString(3544), community, port, (EmbeddedResource.ReadInt32(1892) <> 0), (EmbeddedResource.ReadInt32(1896) <> 0)))
        End If
        If (indexTable IsNot Nothing) Then
            If indexTable.Count > EmbeddedResource.ReadInt32(1900) Then
                Dim indexValues As List(Of String) = indexTable.GetValues
                Dim usedValues As List(Of String) = usedTable.GetValues
                Dim totalValues As List(Of String) = totalTable.GetValues
                Dim extraValues As List(Of String) = extraTable.GetValues
                ' The loop runs from the embedded start value to the index count minus an embedded
                ' offset. The index list alone sets how many entries are built.
                Dim lastIndex As Integer = indexValues.Count - EmbeddedResource.ReadInt32(1904)
                Dim index As Integer = EmbeddedResource.ReadInt32(1908)
                Do While (index <= lastIndex)
                    Dim entry As New Reading
                    If (indexValues.Count - EmbeddedResource.ReadInt32(1912)) >= index Then
                        Dim indexValue As String = indexValues(index)
                    End If
                    Dim usedText As String
                    ' A shorter used list doesn't stop the loop. Positions past its end get the
                    ' fallback text from the string table.
                    If (usedValues.Count - EmbeddedResource.ReadInt32(1916)) >= index Then
                        usedText = usedValues(index)
                    Else
                        usedText = StringTable.ReadString(3599)
                    End If
                    Dim totalText As String
                    If (totalValues.Count - EmbeddedResource.ReadInt32(1920)) >= index Then
                        totalText = totalValues(index)
                    Else
                        totalText = StringTable.ReadString(3599)
                    End If
                    Dim extraText As String
                    If (extraValues.Count - EmbeddedResource.ReadInt32(1924)) >= index Then
                        extraText = extraValues(index)
                    Else
                        ' A missing extra value becomes an empty string, which fails TryParse
                        ' below.
                        extraText = ""
                    End If
                    With entry
                        Dim usedInput As String = usedText
                        Dim parsed As Integer = EmbeddedResource.ReadInt32(1928)
                        ' TryParse serves only as a check. Its output is overwritten, and the text
                        ' is converted again with CType. Text that is empty, fractional or outside
                        ' Int32 range leaves UsedAmount unset.
                        If Integer.TryParse(usedInput, parsed) Then
                            .UsedAmount = CType(usedText, Integer)
                        End If
                        Dim totalInput As String = totalText
                        parsed = EmbeddedResource.ReadInt32(1932)
                        If Integer.TryParse(totalInput, parsed) Then
                            .TotalAmount = CType(totalText, Integer)
                        End If
                        Dim extraInput As String = extraText
                        parsed = EmbeddedResource.ReadInt32(1936)
                        If Integer.TryParse(extraInput, parsed) Then
                            Dim extraValue As Integer? = CType(extraText, Integer)
                        End If
                        If .UsedAmount.HasValue Then
                            If .TotalAmount.HasValue Then
                                ' VB's / on the nullable integers yields a Double, so used 512 and
                                ' total 2048 give 0.25 before the embedded factor is applied. A
                                ' zero total gives Infinity, or NaN when used is also zero, rather
                                ' than an exception.
                                entry.Percent = ((entry.UsedAmount / entry.TotalAmount).Value * EmbeddedResource.ReadDouble(1940))
                            End If
                        End If
                        ' Labels for indexes 0 to 3 come from the string table. Every later
                        ' index gets its own number as label, which becomes its key in entries.
                        .Label = InstanceName(index)
                    End With
                    ' The label is the key, so index 7, for example, is stored under "7".
                    entries.Add(entry.Label, entry)
                    index = (index + EmbeddedResource.ReadInt32(1948))
                Loop
            End If
        End If
        Return entries
    End Function
    ''' <summary>
    ''' Maps a position to its display label. Positions above 3 fall through to their decimal text.
    ''' </summary>
    Private Shared Function InstanceName(ByVal index As Integer) As String
        Select Case index
            Case 0
                Return StringTable.ReadString(1856)
            Case 1
                Return StringTable.ReadString(1867)
            Case 2
                Return StringTable.ReadString(1876)
            Case 3
                Return StringTable.ReadString(1891)
            Case Else
                Return index.ToString()
        End Select
    End Function
End Class

Friend Class PayloadDecoder

    ''' <summary>
    ''' A single lock object shared by all callers of ReadLocked. The two buffers below are also
    ''' shared, so concurrent decodes must go through it.
    ''' </summary>
    Private Shared ReadOnly syncRoot As Object
    Private Shared ReadOnly decryptBuffer As System.IO.MemoryStream = Nothing
    Private Shared ReadOnly inflateBuffer As System.IO.MemoryStream = Nothing
    Private Shared ReadOnly maxCapacity As Integer = Integer.MaxValue
    Private Shared ReadOnly minCapacity As Integer = Integer.MinValue
    Private Shared ReadOnly offsetMarker As Byte

    ''' <summary>
    ''' Runs once before first use, giving both buffers zero initial capacity and creating the lock.
    ''' </summary>
    Shared Sub New()
        decryptBuffer = New System.IO.MemoryStream(0)
        inflateBuffer = New System.IO.MemoryStream(0)
        syncRoot = New Object
    End Sub

    Private Shared Function AssemblyShortName(ByVal assembly As System.Reflection.Assembly) As String
        Dim name As String = assembly.FullName
        Dim commaIndex As Integer = name.IndexOf(","c)
        If (commaIndex >= 0) Then
            name = name.Substring(0, commaIndex)
        End If
        Return name
    End Function

    ''' <summary>
    ''' Returns the token's eight bytes in the order they appear as hex text. It returns Nothing
    ''' when there is no token, when the token is "null", or when parsing fails.
    ''' </summary>
    Private Shared Function GetPublicKeyToken(ByVal assembly As System.Reflection.Assembly) As Byte()
        Try
            Dim name As String = assembly.FullName
            Dim tokenIndex As Integer = name.IndexOf("PublicKeyToken=")
            If (tokenIndex < 0) Then
                tokenIndex = name.IndexOf("publickeytoken=")
            End If
            If (tokenIndex < 0) Then
                Return Nothing
            End If
            ' 15 is the length of "PublicKeyToken=", so tokenIndex now points at the first hex
            ' digit.
            tokenIndex = (tokenIndex + 15)
            If (name.Chars(tokenIndex) = "n"c) OrElse (name.Chars(tokenIndex) = "N"c) Then
                Return Nothing
            End If
            Dim tokenText As String = name.Substring(tokenIndex, 16)
            ' Sixteen hex digits fill a Long. With the top bit set, the value parses as negative
            ' but keeps its bits.
            Dim tokenValue As Long = Long.Parse(tokenText, System.Globalization.NumberStyles.HexNumber)
            Dim tokenBytes() As Byte = System.BitConverter.GetBytes(tokenValue)
            ' BitConverter gives the machine's byte order. Reversing on a little-endian machine
            ' turns "0123456789abcdef" into 01 23 45 67 89 AB CD EF.
            System.Array.Reverse(tokenBytes)
            Return tokenBytes
        Catch
        End Try
        Return Nothing
    End Function

    Friend Shared Function ReadLocked(ByVal stream As System.IO.Stream) As Byte()
        SyncLock syncRoot
            ' Holding syncRoot keeps two decodes from writing into the shared buffers at once.
            Return DecodeStream(97L, stream)
        End SyncLock
    End Function
    Friend Shared Function ReadWithFallback(ByVal offset As Long, ByVal stream As System.IO.Stream) As Byte()
        Try
            Return ReadLocked(stream)
        Catch ex As System.Security.HostProtectionException
            ' If the lock is refused by host protection, the decode runs without it.
            Return DecodeStream(97L, stream)
        End Try
    End Function
    Friend Shared Function DecodeStream(ByVal offset As Long, ByVal stream As System.IO.Stream) As Byte()
        Dim source As System.IO.Stream = stream
        Dim result As System.IO.MemoryStream = Nothing
        ' The first three bytes are read and discarded. Only the fourth byte carries flags.
        For skipIndex As Integer = 1 To 3
            Dim skipped As Integer = stream.ReadByte
        Next
        Dim flags As UShort = CUShort(stream.ReadByte And &HFFFF)
        ' The flag byte is stored inverted. For example, 0xF5 becomes 0xFF0A, which sets bit 2
        ' (decrypt) and bit 8 (inflate). At end of stream, ReadByte's -1 masks to 0xFFFF and
        ' inverts to zero, so neither step runs.
        flags = Not flags
        If ((flags And 2US) <> 0) Then
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider
            Dim iv(7) As Byte
            ' The 8-byte IV and then the 8-byte key follow the header directly in the stream.
            Dim ivRead As Integer = stream.Read(iv, 0, 8)
            des.IV = iv
            Dim key(7) As Byte
            Dim keyRead As Integer = stream.Read(key, 0, 8)
            Dim allZero As Boolean = True
            For Each keyByte As Byte In key
                If (keyByte <> 0) Then
                    allZero = False
                    Exit For
                End If
            Next
            ' When all eight key bytes read as zero, the key is taken from the executing
            ' assembly's public key token.
            If allZero Then
                key = GetPublicKeyToken(System.Reflection.Assembly.GetExecutingAssembly)
            End If
            des.Key = key
            If (decryptBuffer Is Nothing) Then
                If (maxCapacity = Integer.MaxValue) Then
                    decryptBuffer.Capacity = CInt(stream.Length)
                Else
                    decryptBuffer.Capacity = maxCapacity
                End If
            End If
            ' The shared buffer is rewound and overwritten, but it is not truncated.
            decryptBuffer.Position = 0
            Dim transform As System.Security.Cryptography.ICryptoTransform = des.CreateDecryptor
            Dim inputSize As Integer = transform.InputBlockSize
            Dim outputSize As Integer = transform.OutputBlockSize
            Dim outputBlock(transform.OutputBlockSize - 1) As Byte
            Dim inputBlock(transform.InputBlockSize - 1) As Byte
            Dim position As Integer = CInt(stream.Position)
            Dim written As Integer
            ' Whole blocks are transformed only while at least one more byte lies beyond them. The
            ' last 1 to 8 bytes always go through TransformFinalBlock, which handles the padding.
            While (position + inputSize) < stream.Length
                Dim blockRead As Integer = stream.Read(inputBlock, 0, inputSize)
                written = transform.TransformBlock(inputBlock, 0, inputSize, outputBlock, 0)
                decryptBuffer.Write(outputBlock, 0, written)
                position = (position + inputSize)
            End While
            Dim lastRead As Integer = stream.Read(inputBlock, 0, CInt((stream.Length - position)))
            Dim finalBlock() As Byte = transform.TransformFinalBlock(inputBlock, 0, CInt((stream.Length - position)))
            decryptBuffer.Write(finalBlock, 0, finalBlock.Length)
            ' Later steps read from the decrypted bytes, rewound to their start, instead of the
            ' raw stream.
            source = decryptBuffer
            source.Position = 0
            result = decryptBuffer
        End If
        If ((flags And 8US) <> 0) Then
            If (inflateBuffer Is Nothing) Then
                If (minCapacity = Integer.MinValue) Then
                    inflateBuffer.Capacity = (CInt(source.Length) * 2)
                Else
                    inflateBuffer.Capacity = minCapacity
                End If
            End If
            inflateBuffer.Position = 0
            ' Inflates either the decrypted buffer or, without the decrypt flag, the raw stream
            ' right after the flag byte.
            Dim inflater As New System.IO.Compression.DeflateStream(source, System.IO.Compression.CompressionMode.Decompress)
            Dim chunkSize As Integer = 1000
            Dim chunk(chunkSize - 1) As Byte
            Dim chunkRead As Integer
            Do
                chunkRead = inflater.Read(chunk, 0, chunkSize)
                If (chunkRead > 0) Then
                    inflateBuffer.Write(chunk, 0, chunkRead)
                End If
            Loop While (chunkRead >= chunkSize)
            result = inflateBuffer
        End If
        ' When both flags are set, the inflated bytes are returned. Otherwise the result is
        ' whichever buffer was filled.
        If (result IsNot Nothing) Then
            Return result.ToArray
        End If
        ' With neither flag set, the remaining bytes after the four-byte header are returned as
        ' they are.
        Dim remaining(CInt(stream.Length - stream.Position) - 1) As Byte
        Dim remainingRead As Integer = stream.Read(remaining, 0, remaining.Length)
        Return remaining
    End Function
End Class
