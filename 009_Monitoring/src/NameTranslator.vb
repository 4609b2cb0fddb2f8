' Builds a name-to-count map: the inherited parser reads the source, then each key in its Counts
' is renamed through a fixed table of string pairs held in StringTable and each count is stored as
' decimal text.
Imports Support

Friend Class NameTranslator
    Inherits LengthPrefixedParser
    Public Translations As Dictionary(Of String, String)

    Public Sub New(source As String)
        ' The second argument is true exactly when the integer at offset 1808 of the byte table is
        ' nonzero.
        MyBase.New(source, EmbeddedResource.ReadInt32(1808) <> 0)

        Translations = New Dictionary(Of String, String)()
        ' Dictionary.Add throws if two keys translate to the same name, so the renaming must stay
        ' one-to-one.
        For Each keyValuePair As KeyValuePair(Of String, Integer) In Counts
            Translations.Add(Translate(keyValuePair.Key), CStr(keyValuePair.Value))
        Next
    End Sub

    Private Function Translate(key As String) As String
        Dim result = ""
        Select Case key
            Case StringTable.ReadString(2059)
                result = StringTable.ReadString(1366)
            Case StringTable.ReadString(2079)
                result = StringTable.ReadString(1385)
            Case StringTable.ReadString(2084)
                result = StringTable.ReadString(1398)
            Case StringTable.ReadString(2134)
                result = StringTable.ReadString(1439)
            Case StringTable.ReadString(2791)
                result = StringTable.ReadString(2818)
            Case StringTable.ReadString(2796)
                result = StringTable.ReadString(2833)
            Case StringTable.ReadString(2801)
                result = StringTable.ReadString(1836)
            Case StringTable.ReadString(2806)
                result = StringTable.ReadString(2860)
            Case StringTable.ReadString(2813)
                result = StringTable.ReadString(2879)
            Case StringTable.ReadString(520)
                result = StringTable.ReadString(2900)
            Case StringTable.ReadString(2154)
                result = StringTable.ReadString(2919)
            Case StringTable.ReadString(2159)
                result = StringTable.ReadString(2944)
            Case Else
                ' Unmatched keys keep their text after a fixed prefix; cases are tried in order
                ' and the first equal string wins.
                result = StringTable.ReadString(363) & TextHelper.ToText(key)
        End Select

        Return result
    End Function
End Class
