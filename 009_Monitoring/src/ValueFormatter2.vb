Imports Support

Friend Class ValueFormatter2
    ''' <summary>
    ''' Bytes to gigabytes
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Public Shared Function ToScaledText(value As Long) As String
        ' The value is multiplied by a factor read from the embedded resource before ScaledNumber
        ' formats it.
        Return New ScaledNumber(value * EmbeddedResource.ReadInt32(30120)).Text
    End Function

End Class
