' Builds a table of counter readings for one device by walking four SNMP subtrees and pairing
' their values by position. Each walk copies its values into a list in the order the client
' returns them, and row i takes the description, type and count at index i. The pairing therefore
' holds only if every subtree lists its rows in the same order. Each row's description, refined by
' its type when one is present, becomes a normalized name through one of the two
' NormalizeErrorName overloads, and the first reading per name is kept in Entries.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Friend Class SnmpPageCollector
    Inherits SnmpScanner

    ''' <summary>
    ''' Keyed by normalized name and filled by the constructor.
    ''' </summary>
    Public Entries As Dictionary(Of String, Reading)

    Public Sub New(ByVal ipAddress As String, ByVal community As String, ByVal timeout As Integer, ByRef snmp As ISnmpClient)
        MyBase.New(snmp)
        Entries = New Dictionary(Of String, Reading)
        Dim names As List(Of String), codes As List(Of String)
        Dim types As List(Of String)
        Dim counts As List(Of String)
        names = New List(Of String)
        codes = New List(Of String)
        types = New List(Of String)
        counts = New List(Of String)

        ' Only values are kept and the walk's keys are dropped, so list position is the sole link
        ' between the four lists.
        For Each entry As KeyValuePair(Of String, String) In snmp.SNMP_GetAllTreeValues(ipAddress, StringTable.ReadString(100566), community, timeout, EmbeddedResource.ReadInt32(30528) <> 0, EmbeddedResource.ReadInt32(30532) <> 0)
            names.Add(entry.Value)
        Next

        For Each entry As KeyValuePair(Of String, String) In snmp.SNMP_GetAllTreeValues(ipAddress, StringTable.ReadString(100631), community, timeout, EmbeddedResource.ReadInt32(30536) <> 0, EmbeddedResource.ReadInt32(30540) <> 0)
            codes.Add(entry.Value)
        Next

        For Each entry As KeyValuePair(Of String, String) In snmp.SNMP_GetAllTreeValues(ipAddress, StringTable.ReadString(100696), community, timeout, EmbeddedResource.ReadInt32(30544) <> 0, EmbeddedResource.ReadInt32(30548) <> 0)
            types.Add(entry.Value)
        Next

        For Each entry As KeyValuePair(Of String, String) In snmp.SNMP_GetAllTreeValues(ipAddress, StringTable.ReadString(100761), community, timeout, EmbeddedResource.ReadInt32(30552) <> 0, EmbeddedResource.ReadInt32(30556) <> 0)
            counts.Add(entry.Value)
        Next

        ' Start, step and the offsets subtracted from each Count come from embedded integers. The
        ' counts list alone sets the upper bound, so rows past its end are never read, while a
        ' shorter names or types list gives Nothing for the rows it lacks.
        For i As Integer = EmbeddedResource.ReadInt32(30564) To counts.Count - EmbeddedResource.ReadInt32(30560) Step EmbeddedResource.ReadInt32(30588)
            Dim description As String
            If names.Count - EmbeddedResource.ReadInt32(30568) >= i Then
                description = names(i)
            Else
                description = Nothing
            End If

            Dim errorType As String
            If types.Count - EmbeddedResource.ReadInt32(30576) >= i Then
                errorType = types(i)
            Else
                errorType = Nothing
            End If

            Dim count As String
            If counts.Count - EmbeddedResource.ReadInt32(30580) >= i Then
                count = counts(i)
            Else
                count = Nothing
            End If

            Dim errorName As String = ""

            ' A missing description leaves errorName empty whatever the type, so that row is
            ' dropped below.
            If Not String.IsNullOrEmpty(errorType) Then
                If Not String.IsNullOrEmpty(description) Then
                    errorName = NormalizeErrorName(description, errorType)
                End If
            Else
                If Not String.IsNullOrEmpty(description) Then
                    errorName = NormalizeErrorName(description)
                End If
            End If
            ' CInt throws on count text it cannot convert. This constructor has no Try, so the
            ' exception reaches the caller and Entries keeps only the rows added before it.
            If Not String.IsNullOrEmpty(errorName) AndAlso Not Entries.ContainsKey(errorName) Then
                ' Each normalized name is stored only once; a later row with the same name
                ' keeps the first reading.
                Entries.Add(errorName, New Reading(errorName, CType(CInt(count), Integer?), CType(EmbeddedResource.ReadInt32(30584), Integer?)))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Select Case on a Boolean runs the first Case whose test equals it, so the cases form an
    ''' ordered list. Each case compares the type using a compare mode and an expected result taken
    ''' from embedded integers. The first three cases test the same type string, and the first two
    ''' also need a token in the upper-cased description. Those two must stay ahead of the third,
    ''' which takes every other description of that type.
    ''' </summary>
    Private Function NormalizeErrorName(ByVal description As String, ByVal errorType As String) As String
        Select Case EmbeddedResource.ReadInt32(30448) <> 0
            Case StrComp(errorType, StringTable.ReadString(23181), If(EmbeddedResource.ReadInt32(30452) <> 0, CompareMethod.Text, CompareMethod.Binary)) = EmbeddedResource.ReadInt32(30456) And description.ToUpper().Contains(StringTable.ReadString(100483))
                Return StringTable.ReadString(100494)
            Case StrComp(errorType, StringTable.ReadString(23181), If(EmbeddedResource.ReadInt32(30460) <> 0, CompareMethod.Text, CompareMethod.Binary)) = EmbeddedResource.ReadInt32(30464) And description.ToUpper().Contains(StringTable.ReadString(100521))
                Return StringTable.ReadString(100532)
            Case StrComp(errorType, StringTable.ReadString(23181), If(EmbeddedResource.ReadInt32(30468) <> 0, CompareMethod.Text, CompareMethod.Binary)) = EmbeddedResource.ReadInt32(30472)
                Return StringTable.ReadString(1856)
            Case StrComp(errorType, StringTable.ReadString(23184), If(EmbeddedResource.ReadInt32(30476) <> 0, CompareMethod.Text, CompareMethod.Binary)) = EmbeddedResource.ReadInt32(30480)
                Return StringTable.ReadString(48199)
            Case StrComp(errorType, StringTable.ReadString(28231), If(EmbeddedResource.ReadInt32(30484) <> 0, CompareMethod.Text, CompareMethod.Binary)) = EmbeddedResource.ReadInt32(30488)
                Return StringTable.ReadString(1867)
            Case StrComp(errorType, StringTable.ReadString(1904), If(EmbeddedResource.ReadInt32(30492) <> 0, CompareMethod.Text, CompareMethod.Binary)) = EmbeddedResource.ReadInt32(30496)
                Return StringTable.ReadString(1876)
            Case StrComp(errorType, StringTable.ReadString(28236), If(EmbeddedResource.ReadInt32(30500) <> 0, CompareMethod.Text, CompareMethod.Binary)) = EmbeddedResource.ReadInt32(30504)
                Return StringTable.ReadString(1891)
            ' This type yields the same name as the third case, so rows of both types share one
            ' Entries key and only the first survives.
            Case StrComp(errorType, StringTable.ReadString(28241), If(EmbeddedResource.ReadInt32(30508) <> 0, CompareMethod.Text, CompareMethod.Binary)) = EmbeddedResource.ReadInt32(30512)
                Return StringTable.ReadString(1856)
            Case Else
                Return description
        End Select
    End Function

    ''' <summary>
    ''' Uses the same ordered pattern on the description alone, so when two tokens occur the earlier
    ''' case wins. Four cases return the token they find, and the others map a token or one exact
    ''' match to another name. Every name here is also a result of the type-aware overload, so rows
    ''' with and without a type land on the same keys.
    ''' </summary>
    Private Function NormalizeErrorName(ByVal description As String) As String
        Select Case EmbeddedResource.ReadInt32(30516) <> 0
            Case description.ToUpper().Contains(StringTable.ReadString(1856))
                Return StringTable.ReadString(1856)
            Case description.ToUpper().Contains(StringTable.ReadString(1867))
                Return StringTable.ReadString(1867)
            Case description.ToUpper().Contains(StringTable.ReadString(1876))
                Return StringTable.ReadString(1876)
            Case description.ToUpper().Contains(StringTable.ReadString(1891))
                Return StringTable.ReadString(1891)
            Case description.ToUpper().Contains(StringTable.ReadString(100559))
                Return StringTable.ReadString(48199)
            Case StrComp(description.ToUpper(), StringTable.ReadString(56691), If(EmbeddedResource.ReadInt32(30520) <> 0, CompareMethod.Text, CompareMethod.Binary)) = EmbeddedResource.ReadInt32(30524)
                Return StringTable.ReadString(1856)
            Case description.ToUpper().Contains(StringTable.ReadString(100483))
                Return StringTable.ReadString(100494)
            Case description.ToUpper().Contains(StringTable.ReadString(100521))
                Return StringTable.ReadString(100532)
            Case Else
                Return description
        End Select
    End Function
End Class
