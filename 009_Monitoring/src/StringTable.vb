' Holds a second byte table loaded the same way as EmbeddedResource's and turns entries at given
' offsets into interned strings for the other classes.
Imports System.IO
Imports System.Reflection
Imports System.Text

Friend Class StringTable
    Friend Shared ReadOnly Data As Byte()

    Shared Sub New()
        If Data Is Nothing Then
            Dim resourceName As String = "RENBLkZhbGxiYWNrLkRDQTQuTlNFJA=="
            Dim nameBytes As Byte() = Convert.FromBase64String(resourceName)
            resourceName = Encoding.UTF8.GetString(nameBytes, 0, nameBytes.Length)
            Dim stream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
            Data = PayloadDecoder.ReadWithFallback(97L, stream)
        End If
    End Sub

    Friend Shared Function ReadString(offset As Integer) As String
        Dim length As Integer = 0

        ' The same one-, two- or four-byte length prefix as EmbeddedResource.CopyBlock; the length
        ' counts bytes, not characters.
        If (Data(offset) And &H80) = 0 Then
            length = Data(offset)
            offset += 1

        ElseIf (Data(offset) And &H40) = 0 Then
            length = ((Data(offset) And &H7F) << 8)

            length = (length Or Data(offset + 1))
            offset += 2
        Else
            length = ((Data(offset) And &H3F) << 24)

            length = (length Or (CInt(Data(offset + 1)) << 16))

            length = (length Or (CInt(Data(offset + 2)) << 8))

            length = (length Or Data(offset + 3))
            offset += 4
        End If

        ' A zero length gives an empty string; otherwise the bytes are UTF-16 little-endian, so a
        ' length of 10 yields 5 characters, and interning returns one shared instance for equal
        ' texts.
        If length < 1 Then Return String.Empty
        Dim text As String = Encoding.Unicode.GetString(Data, offset, length)
        Return String.Intern(text)
    End Function
End Class
