' Loads a byte table once from a manifest resource of the running assembly and reads numbers or
' length-prefixed byte blocks from it at offsets the callers fix; NameTranslator and ProfileValue
' take their flags, states and codes from it.
Imports System.IO
Imports System.Reflection
Imports System.Text

Friend Class EmbeddedResource
    Friend Shared ReadOnly Data As Byte()
    Friend ReadOnly BaseOffset As Integer

    Shared Sub New()
        If Data Is Nothing Then
            Dim resourceName As String = "RENBLkZhbGxiYWNrLkRDQTQuTlNFJQ=="
            Dim nameBytes As Byte() = Convert.FromBase64String(resourceName)
            resourceName = Encoding.UTF8.GetString(nameBytes, 0, nameBytes.Length)
            ' The resource name is Base64-decoded into UTF-8 text, and the stream goes to
            ' PayloadDecoder.ReadWithFallback, whose result serves every later read.
            Dim stream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
            Data = PayloadDecoder.ReadWithFallback(97L, stream)
        End If
    End Sub

    ''' <summary>
    ''' Each reader uses BitConverter, so the bytes are taken in the machine's byte order.
    ''' </summary>
    Friend Shared Function ReadInt32(offset As Integer) As Integer
        Return BitConverter.ToInt32(Data, offset)
    End Function

    Friend Shared Function ReadInt64(offset As Integer) As Long
        Return BitConverter.ToInt64(Data, offset)
    End Function

    Friend Shared Function ReadSingle(offset As Integer) As Single
        Return BitConverter.ToSingle(Data, offset)
    End Function

    Friend Shared Function ReadDouble(offset As Integer) As Double
        Return BitConverter.ToDouble(Data, offset)
    End Function

    Friend Shared Sub CopyBlock(target As Array, offset As Integer)
        Dim length As Integer = 0

        ' The length prefix is one byte when below 0x80, two bytes when the top bits are 10 (0x81
        ' 0x02 gives 258), else four bytes; the block starts right after it and is copied into
        ' target from index 0.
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

        If length < 1 Then Return
        Buffer.BlockCopy(Data, offset, target, 0, length)
    End Sub
End Class
