' Walks an SNMP table through the given client and totals a per-row counter into the ResultCache
' dictionary, grouped by a composite key. The constructor does all the work. One bulk request
' lists the rows, each row's index suffix is cut from its OID, and five single-value requests for
' that suffix are turned into labels by the private lookup functions. The row's own returned value
' is parsed as an integer, doubled for some label combinations, and added to the cache entry for
' its size, mode, type and option key. Totals are ready only once New returns, and any exception
' leaves the cache empty.
Imports IXMEBEX.Fallback.PELRARIO.Common.Helpers
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports IXMEBEX.Fallback.PELRARIO.Common.ScanData
''' <summary>
''' Callers read ResultCache after construction, because no other member fills it.
''' </summary>
Friend Class InterfaceTableReader
    Inherits SnmpScanner
    Public Sub New(mib_ As String, com_ As String, ver_ As Integer, ByRef snmp_ As ISnmpClient)
        ' The base constructor gets the client before any request is made.
        MyBase.New(snmp_)
        Dim tableRows As MibResults = Nothing
        Try
            ' One bulk request lists every row. Each result carries both the OID that names the
            ' row and the counter value used further down.
            tableRows = snmp_.GetBulk(StringTable.ReadString(104305), StringTable.ReadString(64), EmbeddedResource.ReadInt32(31724) <> 0)
            For Each kvp As MibResult In tableRows
                ' Removing the two fixed substrings from the OID leaves only the row's index
                ' suffix, which is then appended to each per-column OID prefix below.
                Dim replyPath As String = kvp.OidString.Replace(StringTable.ReadString(104380), "").Replace(StringTable.ReadString(43643), "")
                ' Exit For ends the whole walk at the first row whose suffix is empty or
                ' whitespace, not just that row. Totals from earlier rows are kept, and later rows
                ' are never read.
                If HelperExtensions.IsNullOrWhiteSpace(replyPath) Then Exit For
                Select Case True
                    Case True
                        ' Each of the five lookups sends its own fixed OID prefix plus the row
                        ' suffix, using the same mib, community and version, with four flags read
                        ' per call. A failure in any one of them reaches the Catch and drops every
                        ' row's total.
                        Dim siz As String = getSizes(snmp_.GetMIBValue(mib_, StringTable.ReadString(104457) & replyPath, com_, ver_, EmbeddedResource.ReadInt32(31728) <> 0, EmbeddedResource.ReadInt32(31732) <> 0, EmbeddedResource.ReadInt32(31736) <> 0, EmbeddedResource.ReadInt32(31740) <> 0))
                        Dim tp As String = getTypes(snmp_.GetMIBValue(mib_, StringTable.ReadString(104534) & replyPath, com_, ver_, EmbeddedResource.ReadInt32(31744) <> 0, EmbeddedResource.ReadInt32(31748) <> 0, EmbeddedResource.ReadInt32(31752) <> 0, EmbeddedResource.ReadInt32(31756) <> 0))
                        Dim stat As String = getStatus(snmp_.GetMIBValue(mib_, StringTable.ReadString(104611) & replyPath, com_, ver_, EmbeddedResource.ReadInt32(31760) <> 0, EmbeddedResource.ReadInt32(31764) <> 0, EmbeddedResource.ReadInt32(31768) <> 0, EmbeddedResource.ReadInt32(31772) <> 0))
                        ' getOptionName and getModeName return an empty string for an unknown
                        ' code, so such rows are dropped by the emptiness checks below.
                        Dim opt As String = getOptionName(snmp_.GetMIBValue(mib_, StringTable.ReadString(104688) & replyPath, com_, ver_, EmbeddedResource.ReadInt32(31776) <> 0, EmbeddedResource.ReadInt32(31780) <> 0, EmbeddedResource.ReadInt32(31784) <> 0, EmbeddedResource.ReadInt32(31788) <> 0))
                        Dim mode As String = getModeName(snmp_.GetMIBValue(mib_, StringTable.ReadString(104765) & replyPath, com_, ver_, EmbeddedResource.ReadInt32(31792) <> 0, EmbeddedResource.ReadInt32(31796) <> 0, EmbeddedResource.ReadInt32(31800) <> 0, EmbeddedResource.ReadInt32(31804) <> 0))
                        ' A Nothing value is treated as empty and skips the row. Otherwise one
                        ' fixed substring is replaced before parsing.
                        Dim ret As String = If(kvp.ReturnedValue, String.Empty).Replace(StringTable.ReadString(77), StringTable.ReadString(80))
                        If Not String.IsNullOrEmpty(ret) Then
                            Dim dp As Integer
                            ' A value that is not a whole number fails TryParse and the row is
                            ' skipped with no entry.
                            If Integer.TryParse(ret, dp) Then
                                ' The compared label is the one getStatus returns for one of its
                                ' codes. The option prefix is the label getOptionName returns for
                                ' its second code.
                                If stat.Equals(StringTable.ReadString(103981)) Then
                                    ' dp += dp doubles the count. With ret "3", a matching status
                                    ' and option give 6.
                                    If opt.StartsWith(StringTable.ReadString(65914)) Then dp += dp
                                End If
                                ' Both prefixes are labels that getTypes can return. A match
                                ' doubles again, so the 6 above becomes 12, four times the
                                ' reported value.
                                If tp.StartsWith(StringTable.ReadString(2159)) OrElse tp.StartsWith(StringTable.ReadString(103647)) Then dp += dp
                                ' Size, mode, type and option must all be non-empty before a row
                                ' is counted. Status only affects the doubling and is not part of
                                ' the key.
                                If String.IsNullOrEmpty(siz) = False Then
                                    If String.IsNullOrEmpty(mode) = False Then
                                        If String.IsNullOrEmpty(tp) = False Then
                                            If String.IsNullOrEmpty(opt) = False Then
                                                ' The array length and the position of each slot
                                                ' come from resource values. Two slots hold the same
                                                ' fixed string from the table, which keeps the four
                                                ' labels apart in the joined key.
                                                Dim keyParts(EmbeddedResource.ReadInt32(31808) - 1) As String
                                                keyParts(EmbeddedResource.ReadInt32(31812)) = siz
                                                keyParts(EmbeddedResource.ReadInt32(31816)) = mode
                                                keyParts(EmbeddedResource.ReadInt32(31820)) = StringTable.ReadString(80)
                                                keyParts(EmbeddedResource.ReadInt32(31824)) = tp
                                                keyParts(EmbeddedResource.ReadInt32(31828)) = StringTable.ReadString(80)
                                                keyParts(EmbeddedResource.ReadInt32(31832)) = opt
                                                ' Two rows with the same size, mode, type and option
                                                ' give the same key, and their counts are summed.
                                                Dim rowKey As String = String.Concat(keyParts)
                                                If ResultCache.ContainsKey(rowKey) Then
                                                    ' Existing entries were written by CStr of an
                                                    ' Integer, so Integer.Parse reads them back. With 12
                                                    ' stored and dp 5, the entry becomes "17".
                                                    ResultCache(rowKey) = CStr(Integer.Parse(ResultCache(rowKey)) + dp)
                                                Else
                                                    ResultCache.Add(rowKey, CStr(dp))
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                End Select
            Next kvp
        Catch
            ' Any exception, including one from GetBulk or a row fetch,
            ' replaces the cache with an empty one, so rows already added are discarded too.
            ResultCache = New Dictionary(Of String, String)
        End Try
    End Sub
    ''' <summary>
    ''' Maps a raw size code to its label by comparing the text with the decimal form of each
    ''' resource integer. For example, if the value at 31220 is read as some number n, the input
    ''' CStr(n) gets the first label.
    ''' </summary>
    Private Function getSizes(inGVal As String) As String
        Dim oputStr As String = ""
        Select Case inGVal
            Case CStr(EmbeddedResource.ReadInt32(31220))
                oputStr = StringTable.ReadString(47925)
            Case CStr(EmbeddedResource.ReadInt32(31228))
                oputStr = StringTable.ReadString(47912)
            Case CStr(EmbeddedResource.ReadInt32(31236))
                oputStr = StringTable.ReadString(21991)
            Case CStr(EmbeddedResource.ReadInt32(31244))
                oputStr = StringTable.ReadString(103518)
            Case CStr(EmbeddedResource.ReadInt32(31252))
                oputStr = StringTable.ReadString(27956)
            Case CStr(EmbeddedResource.ReadInt32(31260))
                oputStr = StringTable.ReadString(103531)
            Case CStr(EmbeddedResource.ReadInt32(31268))
                oputStr = StringTable.ReadString(103544)
            Case CStr(EmbeddedResource.ReadInt32(31276))
                oputStr = StringTable.ReadString(103567)
            Case CStr(EmbeddedResource.ReadInt32(31284))
                oputStr = StringTable.ReadString(103596)
            Case Else
                ' An unknown size code gives a fixed prefix followed by the raw text, so the row
                ' is still counted and keeps its original code in the key.
                oputStr = String.Concat(StringTable.ReadString(103621), inGVal)
        End Select
        Return oputStr
    End Function
    ''' <summary>
    ''' Maps a raw type code to its label in the same way as getSizes. Two of these labels are the
    ''' prefixes that trigger doubling in the constructor.
    ''' </summary>
    Private Function getTypes(inGVal As String) As String
        Dim oputStr As String = ""
        Select Case inGVal
            Case CStr(EmbeddedResource.ReadInt32(31292))
                oputStr = StringTable.ReadString(103636)
            Case CStr(EmbeddedResource.ReadInt32(31300))
                oputStr = StringTable.ReadString(103647)
            Case CStr(EmbeddedResource.ReadInt32(31308))
                oputStr = StringTable.ReadString(25817)
            Case CStr(EmbeddedResource.ReadInt32(31316))
                oputStr = StringTable.ReadString(25806)
            Case CStr(EmbeddedResource.ReadInt32(31324))
                oputStr = StringTable.ReadString(2164)
            Case CStr(EmbeddedResource.ReadInt32(31332))
                oputStr = StringTable.ReadString(103658)
            Case CStr(EmbeddedResource.ReadInt32(31340))
                oputStr = StringTable.ReadString(45111)
            Case CStr(EmbeddedResource.ReadInt32(31348))
                oputStr = StringTable.ReadString(45234)
            Case CStr(EmbeddedResource.ReadInt32(31356))
                oputStr = StringTable.ReadString(103677)
            Case CStr(EmbeddedResource.ReadInt32(31364))
                oputStr = StringTable.ReadString(103688)
            Case CStr(EmbeddedResource.ReadInt32(31372))
                oputStr = StringTable.ReadString(47415)
            Case CStr(EmbeddedResource.ReadInt32(31380))
                oputStr = StringTable.ReadString(46910)
            Case CStr(EmbeddedResource.ReadInt32(31388))
                oputStr = StringTable.ReadString(103703)
            Case CStr(EmbeddedResource.ReadInt32(31396))
                oputStr = StringTable.ReadString(88030)
            Case CStr(EmbeddedResource.ReadInt32(31404))
                oputStr = StringTable.ReadString(25795)
            Case CStr(EmbeddedResource.ReadInt32(31412))
                oputStr = StringTable.ReadString(25785)
            Case CStr(EmbeddedResource.ReadInt32(31420))
                oputStr = StringTable.ReadString(25830)
            Case CStr(EmbeddedResource.ReadInt32(31428))
                oputStr = StringTable.ReadString(46895)
            Case CStr(EmbeddedResource.ReadInt32(31436))
                oputStr = StringTable.ReadString(59398)
            Case CStr(EmbeddedResource.ReadInt32(31444))
                oputStr = StringTable.ReadString(2159)
            Case CStr(EmbeddedResource.ReadInt32(31452))
                oputStr = StringTable.ReadString(45122)
            Case CStr(EmbeddedResource.ReadInt32(31460))
                oputStr = StringTable.ReadString(103716)
            Case CStr(EmbeddedResource.ReadInt32(31468))
                oputStr = StringTable.ReadString(103727)
            Case CStr(EmbeddedResource.ReadInt32(31476))
                oputStr = StringTable.ReadString(103740)
            Case CStr(EmbeddedResource.ReadInt32(31484))
                oputStr = StringTable.ReadString(103753)
            Case CStr(EmbeddedResource.ReadInt32(31492))
                oputStr = StringTable.ReadString(103768)
            Case CStr(EmbeddedResource.ReadInt32(31500))
                oputStr = StringTable.ReadString(103775)
            Case CStr(EmbeddedResource.ReadInt32(31508))
                oputStr = StringTable.ReadString(103788)
            Case CStr(EmbeddedResource.ReadInt32(31516))
                oputStr = StringTable.ReadString(103795)
            Case CStr(EmbeddedResource.ReadInt32(31524))
                oputStr = StringTable.ReadString(103816)
            Case CStr(EmbeddedResource.ReadInt32(31532))
                oputStr = StringTable.ReadString(103837)
            Case CStr(EmbeddedResource.ReadInt32(31540))
                oputStr = StringTable.ReadString(103850)
            Case Else
                ' Unknown type codes keep their raw text behind a fixed prefix, so such rows still
                ' get a key.
                oputStr = String.Concat(StringTable.ReadString(103871), inGVal)
        End Select
        Return oputStr
    End Function
    ''' <summary>
    ''' Maps a raw status code to its label. Only the label returned for the code at 31588 takes
    ''' part in the doubling test.
    ''' </summary>
    Private Function getStatus(inGVal As String) As String
        Dim oputstr As String = ""
        Select Case inGVal
            Case CStr(EmbeddedResource.ReadInt32(31548))
                oputstr = StringTable.ReadString(52397)
            Case CStr(EmbeddedResource.ReadInt32(31556))
                oputstr = StringTable.ReadString(19567)
            Case CStr(EmbeddedResource.ReadInt32(31564))
                oputstr = StringTable.ReadString(103890)
            Case CStr(EmbeddedResource.ReadInt32(31572))
                oputstr = StringTable.ReadString(103935)
            Case CStr(EmbeddedResource.ReadInt32(31580))
                oputstr = StringTable.ReadString(103958)
            Case CStr(EmbeddedResource.ReadInt32(31588))
                oputstr = StringTable.ReadString(103981)
            Case CStr(EmbeddedResource.ReadInt32(31596))
                oputstr = StringTable.ReadString(103994)
            Case CStr(EmbeddedResource.ReadInt32(31604))
                oputstr = StringTable.ReadString(104005)
            Case CStr(EmbeddedResource.ReadInt32(31612))
                oputstr = StringTable.ReadString(104044)
            Case CStr(EmbeddedResource.ReadInt32(31620))
                oputstr = StringTable.ReadString(104071)
            Case CStr(EmbeddedResource.ReadInt32(31628))
                oputstr = StringTable.ReadString(104116)
            Case CStr(EmbeddedResource.ReadInt32(31636))
                oputstr = StringTable.ReadString(104155)
            Case CStr(EmbeddedResource.ReadInt32(31644))
                oputstr = StringTable.ReadString(67929)
            Case CStr(EmbeddedResource.ReadInt32(31652))
                oputstr = StringTable.ReadString(104164)
            Case CStr(EmbeddedResource.ReadInt32(31660))
                oputstr = StringTable.ReadString(104175)
            Case CStr(EmbeddedResource.ReadInt32(31668))
                oputstr = StringTable.ReadString(104190)
            Case Else
                ' An unknown status becomes a prefix plus the raw code, so it never equals the
                ' label compared in the constructor.
                oputstr = String.Concat(StringTable.ReadString(104233), inGVal)
        End Select
        Return oputstr
    End Function
    ''' <summary>
    ''' Maps a raw option code to one of three labels. Unlike the first three lookups it has no Case
    ''' Else, so any other code returns an empty string and excludes the row.
    ''' </summary>
    Private Function getOptionName(inGVal As String) As String
        Dim oputstr As String = ""
        Select Case inGVal
            Case CStr(EmbeddedResource.ReadInt32(31676))
                oputstr = StringTable.ReadString(104242)
            Case CStr(EmbeddedResource.ReadInt32(31684))
                oputstr = StringTable.ReadString(65914)
            Case CStr(EmbeddedResource.ReadInt32(31692))
                oputstr = StringTable.ReadString(104257)
        End Select
        Return oputstr
    End Function
    ''' <summary>
    ''' Maps a raw mode code to one of three labels. An unmatched code leaves the empty default, and
    ''' the constructor then skips the row.
    ''' </summary>
    Private Function getModeName(inGVal As String) As String
        Dim oputstr As String = ""
        Select Case inGVal
            Case CStr(EmbeddedResource.ReadInt32(31700))
                oputstr = StringTable.ReadString(13138)
            Case CStr(EmbeddedResource.ReadInt32(31708))
                oputstr = StringTable.ReadString(104282)
            Case CStr(EmbeddedResource.ReadInt32(31716))
                oputstr = StringTable.ReadString(47945)
        End Select
        Return oputstr
    End Function
End Class
