''' <summary>
''' Builds a lookup from readable names to the base parser's counts, stored as text. Each key of
''' Counts is checked against a fixed set of table strings and otherwise treated as a number that
''' gets a generic prefixed name. Each integer value is turned into text with CStr, so a count of 5
''' is stored as "5".
''' </summary>
Friend Class StringCodeTable
    Inherits LengthPrefixedParser

    Public StringEntries As Dictionary(Of String, String)
    Private Shared ReadOnly Logger As IXMEBEX.Edge.Common.Helpers.AppendedLogger = IXMEBEX.Edge.Common.Helpers.AppendedLogger.GetLogger(StringTable.ReadString(636))

    Public Sub New(source As String)
        ' The flag passed to the base is True exactly when the resource integer is nonzero.
        MyBase.New(source, EmbeddedResource.ReadInt32(352) <> 0)
        StringEntries = New Dictionary(Of String, String)
        For Each entry As KeyValuePair(Of String, Integer) In Counts
            ' Dictionary.Add throws when two keys map to the same name.
            StringEntries.Add(GetName(entry.Key), CStr(entry.Value))
        Next
    End Sub

    Private Function GetName(key As String) As String
        Dim number As Long
        Dim name As String = ""
        ' Keys are matched against table strings first, and only keys that match none of them are
        ' tried as numbers.
        Select Case key
            Case StringTable.ReadString(480)
                name = StringTable.ReadString(525)
            Case StringTable.ReadString(485)
                name = StringTable.ReadString(538)
            Case StringTable.ReadString(490)
                name = StringTable.ReadString(549)
            Case StringTable.ReadString(495)
                name = StringTable.ReadString(560)
            Case StringTable.ReadString(500)
                name = StringTable.ReadString(573)
            Case StringTable.ReadString(505)
                name = StringTable.ReadString(582)
            Case StringTable.ReadString(510)
                name = StringTable.ReadString(595)
            Case StringTable.ReadString(515)
                name = StringTable.ReadString(610)
            Case StringTable.ReadString(520)
                name = StringTable.ReadString(625)
            Case Else
                Try
                    ' If parsing throws, number keeps its default value of 0.
                    number = Support.TextHelper.ParseLong(key)
                Catch ex As Exception
                    Logger.Error(String.Format(StringTable.ReadString(372), ex.Message))
                    If Logger.IsTraceEnabled Then
                        Logger.Trace(ex.StackTrace)
                    End If
                End Try
                ' A parsable key such as "12" becomes prefix & "12". Every key that fails parsing
                ' becomes prefix & "0", so two such keys collide when they are added in the
                ' constructor.
                name = StringTable.ReadString(363) & CStr(number)
        End Select
        Return name
    End Function
End Class
