''' <summary>
''' Answers two yes/no questions about a host, each decided by integer values read from an embedded
''' resource, where any nonzero value means True. ShouldSkipHost returns one stored flag for a
''' Nothing name; otherwise it trims and uppercases the name and picks one of two other flags,
''' depending on whether the name contains a table string. IsExcludedPlatform does a
''' case-insensitive check of the description against three table strings and returns a stored flag
''' on the first match, or False when none match.
''' </summary>
Friend Class HostChecks

  Public Shared Function ShouldSkipHost(ByVal hostName As String) As Boolean
    If hostName Is Nothing Then
      Return EmbeddedResource.ReadInt32(22360) <> 0
    End If
    hostName = hostName.Trim.ToUpper
    If hostName.Contains(StringTable.ReadString(62897)) Then
      Return EmbeddedResource.ReadInt32(22364) <> 0
    Else
      Return EmbeddedResource.ReadInt32(22368) <> 0
    End If
  End Function

  Public Shared Function IsExcludedPlatform(ByVal description As String) As Boolean
    Dim platforms As New List(Of String)
    platforms.Add(StringTable.ReadString(67678))
    platforms.Add(StringTable.ReadString(67709))
    platforms.Add(StringTable.ReadString(67738))
    For Each platform As String In platforms
      If description.ToUpper.Contains(platform.ToUpper) Then
        Return EmbeddedResource.ReadInt32(22372) <> 0
      End If
    Next
    Return False
  End Function

End Class
