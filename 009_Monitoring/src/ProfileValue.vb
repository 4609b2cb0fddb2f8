' Turns one raw text value into a state, a numeric code and a description drawn from fixed tables:
' the constructor classifies the input and looks up the description, and Entries exposes code and
' description under two fixed keys. State codes and recognised values come from EmbeddedResource,
' texts from StringTable.
Imports Support
Imports IXMEBEX.Fallback.PELRARIO.Common

Friend Class ProfileValue
    Inherits DeviceAlertBase
    Public ReadOnly Property Entries As Dictionary(Of String, String)
        Get
            ' A new dictionary is built on each call; it stays empty for null or blank input,
            ' since both leave _code Nothing or empty.
            Dim result = New Dictionary(Of String, String)()
            If Not String.IsNullOrEmpty(_code) Then
                result.Add(StringTable.ReadString(2169), _code)
                result.Add(StringTable.ReadString(2178), _description)
            End If

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Holds at most one entry, the parsed code mapped to its description, filled only for
    ''' non-blank input.
    ''' </summary>
    Public Names As Dictionary(Of Integer, String)

    Private _code As String
    Private _description As String
    Public ReadOnly State As PFValueState.Enum

    Public Sub New(rawValue As String)

        Names = New Dictionary(Of Integer, String)()
        _code = Nothing
        _description = Nothing

        ' Every path below overwrites this starting state with one read from a different offset
        ' for null, blank or present input.
        State = CType(EmbeddedResource.ReadInt32(1680), PFValueState.Enum)
        If rawValue Is Nothing Then
            State = CType(EmbeddedResource.ReadInt32(1684), PFValueState.Enum)
            Return
        End If
        ' Whitespace-only text counts as blank, so "  " sets code and description to empty strings
        ' rather than Nothing.
        If rawValue.Trim() = "" Then
            State = CType(EmbeddedResource.ReadInt32(1692), PFValueState.Enum)
            _code = ""
            _description = ""
            Return
        End If

        State = CType(EmbeddedResource.ReadInt32(1696), PFValueState.Enum)
        ' _code keeps the raw text while the lookups use CInt of it; non-numeric text throws
        ' InvalidCastException, and a fraction is rounded to even, so "2.5" is looked up as 2.
        _code = rawValue
        _description = GetDescription(CInt(rawValue))
        Names.Add(CInt(rawValue), _description)
    End Sub

    Private Function GetDescription(code As Integer) As String
        ' Cases are tried top to bottom against integers from the byte table, so if two offsets
        ' hold the same value the earlier wins; three cases use the value at offset 1652 and that
        ' value plus 1 and plus 3.
        Dim result = ""
        Select Case code
            Case EmbeddedResource.ReadInt32(1576)
                result = StringTable.ReadString(2201)
            Case EmbeddedResource.ReadInt32(1580)
                result = StringTable.ReadString(2220)
            Case EmbeddedResource.ReadInt32(1584)
                result = StringTable.ReadString(2237)
            Case EmbeddedResource.ReadInt32(1588)
                result = StringTable.ReadString(2286)
            Case EmbeddedResource.ReadInt32(1604)
                result = StringTable.ReadString(2313)
            Case EmbeddedResource.ReadInt32(1592)
                result = StringTable.ReadString(2362)
            Case EmbeddedResource.ReadInt32(1600)
                result = StringTable.ReadString(2387)
            Case EmbeddedResource.ReadInt32(1608)
                result = StringTable.ReadString(2416)
            Case EmbeddedResource.ReadInt32(1612)
                result = StringTable.ReadString(2427)
            Case EmbeddedResource.ReadInt32(1616)
                result = StringTable.ReadString(2438)
            Case EmbeddedResource.ReadInt32(1628)
                result = StringTable.ReadString(2461)
            Case EmbeddedResource.ReadInt32(1632)
                result = StringTable.ReadString(2488)
            Case EmbeddedResource.ReadInt32(1636)
                result = StringTable.ReadString(2519)
            Case EmbeddedResource.ReadInt32(1640)
                result = StringTable.ReadString(2542)
            Case EmbeddedResource.ReadInt32(1644)
                result = StringTable.ReadString(2575)
            Case EmbeddedResource.ReadInt32(1652)
                result = StringTable.ReadString(2606)
            Case EmbeddedResource.ReadInt32(1652) + 1
                result = StringTable.ReadString(2629)
            Case EmbeddedResource.ReadInt32(1652) + 3
                result = StringTable.ReadString(2648)
            Case EmbeddedResource.ReadInt32(1660)
                result = StringTable.ReadString(2667)
            Case EmbeddedResource.ReadInt32(1664)
                result = StringTable.ReadString(2686)
            Case EmbeddedResource.ReadInt32(1668)
                result = StringTable.ReadString(2707)
            Case EmbeddedResource.ReadInt32(1672)
                result = StringTable.ReadString(2724)
            Case EmbeddedResource.ReadInt32(1676)
                result = StringTable.ReadString(2743)
            Case Else
                ' An unknown code, say 42, yields the fixed prefix followed by "42".
                result = StringTable.ReadString(2782) & CStr(code)
        End Select

        Return result
    End Function
End Class
