''' <summary>
''' Adjusts a requested maximum response time for a firmware version. Versions in either of two
''' groups have a value below a group-specific stored threshold replaced by a stored substitute, and
''' every other value is returned unchanged. The second group is decided by
''' DeviceCapabilities.IsExtendedModel.
''' </summary>
Friend Class RequestLimits

#Region "Variables and properties"
    Private Shared responseLimit As Int32
#End Region

#Region "Functions"

    '-----------------------------------------------------------------------
    ' DESCRIPTION : This method return max time tp be awaited SNMP response to be receive
    ' INPUT       : ModelVersion - Firmware Version
    '             : MaxResponseTime  -  maximum max time to be set
    '-----------------------------------------------------------------------
    Public Shared Function ClampRequestSize(modelVersion As String, ByVal maxResponseTime As Int32) As Int32

        modelVersion = modelVersion.Trim().ToUpper

        ' The seven substrings are tested first, and the extended-model test runs only when none
        ' of them match, so a version in both groups gets the first group's limits.
        If modelVersion.Contains(StringTable.ReadString(95447)) _
        OrElse modelVersion.Contains(StringTable.ReadString(95468)) _
        OrElse modelVersion.Contains(StringTable.ReadString(95489)) _
        OrElse modelVersion.Contains(StringTable.ReadString(95510)) _
        OrElse modelVersion.Contains(StringTable.ReadString(95531)) _
        OrElse modelVersion.Contains(StringTable.ReadString(95552)) _
        OrElse modelVersion.Contains(StringTable.ReadString(95573)) Then
            ' Only values strictly below the threshold are replaced; equal or larger values fall
            ' through to the final Return unchanged.
            If maxResponseTime < EmbeddedResource.ReadInt32(29228) Then
                Return EmbeddedResource.ReadInt32(29232)
            End If
        ElseIf DeviceCapabilities.IsExtendedModel(modelVersion) Then
            If maxResponseTime < EmbeddedResource.ReadInt32(29236) Then
                Return EmbeddedResource.ReadInt32(29240)
            End If
        End If

        Return maxResponseTime
    End Function

#End Region

End Class
