''' <summary>
''' Builds a lookup from readable names to integer values. The base parser is given the source
''' first, and the constructor then walks the base's Counts pairs and renames each key through
''' GetName. Counts is read right after MyBase.New, so this lookup depends on what the base has
''' already read from source.
''' </summary>
Friend Class IntegerCodeTable
    Inherits LengthPrefixedParser

    Public IntegerEntries As Dictionary(Of String, Integer)
    Private Shared ReadOnly Logger As IXMEBEX.Edge.Common.Helpers.AppendedLogger = IXMEBEX.Edge.Common.Helpers.AppendedLogger.GetLogger(StringTable.ReadString(423))

    Public Sub New(source As String)
        ' The flag passed to the base is True exactly when the resource integer is nonzero.
        MyBase.New(source, EmbeddedResource.ReadInt32(264) <> 0)
        IntegerEntries = New Dictionary(Of String, Integer)
        For Each entry As KeyValuePair(Of String, Integer) In Counts
            ' Dictionary.Add throws if two keys resolve to the same name, for example two keys
            ' that both fail parsing and so both yield an empty name.
            IntegerEntries.Add(GetName(entry.Key), entry.Value)
        Next
    End Sub

    Private Function GetName(key As String) As String
        Dim name As String = ""
        Try
            Dim code As Long = Support.TextHelper.ParseLong(key)
            ' Cases are tested top to bottom and the first match wins, so if a resource-derived
            ' value equals 0, 1 or 2, the literal case takes it.
            Select Case code
                Case 0
                    name = StringTable.ReadString(88)
                Case 1
                    name = StringTable.ReadString(107)
                Case 2
                    name = StringTable.ReadString(134)
                ' The resource value is read again for each comparison, and the next four cases
                ' match its successors base+1 through base+4.
                Case EmbeddedResource.ReadInt32(252)
                    name = StringTable.ReadString(163)
                Case EmbeddedResource.ReadInt32(252) + 1
                    name = StringTable.ReadString(196)
                Case EmbeddedResource.ReadInt32(252) + 2
                    name = StringTable.ReadString(227)
                Case EmbeddedResource.ReadInt32(252) + 3
                    name = StringTable.ReadString(264)
                Case EmbeddedResource.ReadInt32(252) + 4
                    name = StringTable.ReadString(299)
                Case EmbeddedResource.ReadInt32(260)
                    name = StringTable.ReadString(332)
                Case Else
                    ' An unmatched code keeps its number: code 7, when no case matches it, becomes
                    ' the prefix string followed by "7".
                    name = StringTable.ReadString(363) & CStr(code)
            End Select
        Catch ex As Exception
            ' When parsing throws, the error is logged and name stays empty, so the caller still
            ' receives a value.
            Logger.Error(String.Format(StringTable.ReadString(372), ex.Message))
            If Logger.IsTraceEnabled Then
                Logger.Trace(ex.StackTrace)
            End If
        End Try
        Return name
    End Function
End Class
