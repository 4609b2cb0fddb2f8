''' <summary>
''' Answers a yes-or-no question about a model-version string by matching it against stored
''' substrings; RequestLimits falls back to it when its own substring group does not match.
''' </summary>
Friend Class DeviceCapabilities

#Region "Functions"
    Public Shared Function IsExtendedModel(modelVersion As String) As Boolean

        modelVersion = modelVersion.Trim().ToUpper

        ' The input is trimmed and upper-cased but Contains stays case-sensitive, so only
        ' upper-case substrings can match. Any match returns the first stored flag, otherwise the
        ' second.
        If modelVersion.Contains(StringTable.ReadString(96086)) _
        OrElse modelVersion.Contains(StringTable.ReadString(96097)) _
        OrElse modelVersion.Contains(StringTable.ReadString(96118)) _
        OrElse modelVersion.Contains(StringTable.ReadString(96137)) _
        OrElse modelVersion.Contains(StringTable.ReadString(96158)) Then
            Return EmbeddedResource.ReadInt32(29324) <> 0
        End If

        Return EmbeddedResource.ReadInt32(29328) <> 0
    End Function
#End Region

End Class
