' Builds a name-to-value cache from an SNMP table walk. The constructor hands the client to
' SnmpScanner, walks a table whose two identifiers come from StringTable, and stores each returned
' pair in ResultCache after TranslateKey has turned its key into a name from StringTable. Keys are
' resolved by an ordered chain of comparisons against numbers held in EmbeddedResource, and any
' key outside that list is kept with a fixed prefix, so no pair from the walk is dropped.
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports Microsoft.VisualBasic.CompilerServices

Friend Class SnmpDictionaryLoader
    Inherits SnmpScanner

    Public Sub New(ByVal address As String _
                    , ByVal community As String _
                    , ByVal port As Integer _
                    , ByRef client As ISnmpClient)

        ' This gives SnmpScanner the client first, because VB requires the base constructor call
        ' to come before any other statement.
        MyBase.New(client)
        ' Each pair from the walk is stored under its translated key, with the value kept as
        ' WalkTable returned it; all the work happens in the constructor, so the cache is filled
        ' by the time New returns.
        For Each entry As KeyValuePair(Of String, String) In WalkTable(StringTable.ReadString(77423) _
                                                                       , StringTable.ReadString(77478) _
                                                                       , address _
                                                                       , community _
                                                                       , port _
                                                                       , EmbeddedResource.ReadInt32(24140) <> 0 _
                                                                       )
            ResultCache.Add(TranslateKey(entry.Key), entry.Value)
        Next
    End Sub

    ''' <summary>
    ''' Maps a raw table key to a display key: each branch turns a number from EmbeddedResource into
    ''' text with CStr and compares it with the key, using the paired resource flag to choose text
    ''' or binary comparison.
    ''' </summary>
    Private Function TranslateKey(ByVal key As String) As String
        ' The empty start value is always overwritten, since every path through the chain,
        ' including the Else, assigns result.
        Dim result As String = ""
        ' The first matching branch wins, so if two entries held the same number only the earlier
        ' name would ever be used, and reordering the branches can change the results.
        If Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(23948)), EmbeddedResource.ReadInt32(23952) <> 0) = 0 Then
            result = StringTable.ReadString(76949)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(23956)), EmbeddedResource.ReadInt32(23960) <> 0) = 0 Then
            result = StringTable.ReadString(76958)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(23964)), EmbeddedResource.ReadInt32(23968) <> 0) = 0 Then
            result = StringTable.ReadString(76971)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(23972)), EmbeddedResource.ReadInt32(23976) <> 0) = 0 Then
            result = StringTable.ReadString(76982)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(23980)), EmbeddedResource.ReadInt32(23984) <> 0) = 0 Then
            result = StringTable.ReadString(76997)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(23988)), EmbeddedResource.ReadInt32(23992) <> 0) = 0 Then
            result = StringTable.ReadString(77016)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(23996)), EmbeddedResource.ReadInt32(24000) <> 0) = 0 Then
            result = StringTable.ReadString(77027)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(24004)), EmbeddedResource.ReadInt32(24008) <> 0) = 0 Then
            result = StringTable.ReadString(77038)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(24012)), EmbeddedResource.ReadInt32(24016) <> 0) = 0 Then
            result = StringTable.ReadString(77063)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(24020)), EmbeddedResource.ReadInt32(24024) <> 0) = 0 Then
            result = StringTable.ReadString(77096)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(24028)), EmbeddedResource.ReadInt32(24032) <> 0) = 0 Then
            result = StringTable.ReadString(77127)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(24036)), EmbeddedResource.ReadInt32(24040) <> 0) = 0 Then
            result = StringTable.ReadString(77142)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(24044)), EmbeddedResource.ReadInt32(24048) <> 0) = 0 Then
            result = StringTable.ReadString(77165)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(24052)), EmbeddedResource.ReadInt32(24056) <> 0) = 0 Then
            result = StringTable.ReadString(77186)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(24060)), EmbeddedResource.ReadInt32(24064) <> 0) = 0 Then
            result = StringTable.ReadString(77205)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(24068)), EmbeddedResource.ReadInt32(24072) <> 0) = 0 Then
            result = StringTable.ReadString(77224)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(24076)), EmbeddedResource.ReadInt32(24080) <> 0) = 0 Then
            result = StringTable.ReadString(77243)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(24084)), EmbeddedResource.ReadInt32(24088) <> 0) = 0 Then
            result = StringTable.ReadString(77262)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(24092)), EmbeddedResource.ReadInt32(24096) <> 0) = 0 Then
            result = StringTable.ReadString(77291)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(24100)), EmbeddedResource.ReadInt32(24104) <> 0) = 0 Then
            result = StringTable.ReadString(77310)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(24108)), EmbeddedResource.ReadInt32(24112) <> 0) = 0 Then
            result = StringTable.ReadString(77349)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(24116)), EmbeddedResource.ReadInt32(24120) <> 0) = 0 Then
            result = StringTable.ReadString(77370)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(24124)), EmbeddedResource.ReadInt32(24128) <> 0) = 0 Then
            result = StringTable.ReadString(77393)
        ElseIf Operators.CompareString(key, CStr(EmbeddedResource.ReadInt32(24132)), EmbeddedResource.ReadInt32(24136) <> 0) = 0 Then
            result = StringTable.ReadString(77400)
        Else
            ' This is the fallback for keys that are not in the list: for example a key "99" that
            ' matches no branch becomes the prefix from entry 363 followed by "99", which keeps
            ' different unknown keys distinct from each other.
            result = StringTable.ReadString(363) & key
        End If

        Return result
    End Function
End Class
