''' <summary>
''' Offers two shared tests on a version string. IsKnownName trims and upper-cases its input and
''' looks it up in a private shared list that nothing in this class fills, so non-empty input
''' returns False. ContainsKeyword picks one of two configured results by substring match on the
''' trimmed upper-case text, with a separate result for Nothing.
''' </summary>
Friend Class KnownNameChecks


#Region "Public Methods"

#Region "IsKnownName"

    Public Shared Function IsKnownName(ByVal sBiosVersion As String) As Boolean

        If String.IsNullOrEmpty(sBiosVersion) Then
            Return EmbeddedResource.ReadInt32(23204) <> 0
        End If

        Dim bRetVal As Boolean

        bRetVal = listOfBiosVersionsHasRev.Contains(sBiosVersion.Trim().ToUpper())

        Return bRetVal

    End Function
#End Region

#Region "ContainsKeyword"

    Public Shared Function ContainsKeyword(ByVal sBiosVersion As String) As Boolean

        If sBiosVersion Is Nothing Then
            Return EmbeddedResource.ReadInt32(23208) <> 0
        End If

        sBiosVersion = sBiosVersion.Trim().ToUpper()

        If sBiosVersion.Contains(StringTable.ReadString(13947)) Then
            Return EmbeddedResource.ReadInt32(23212) <> 0
        Else
            Return EmbeddedResource.ReadInt32(23216) <> 0
        End If

    End Function

#End Region


#End Region


#Region "Member Vars"

    Private Shared listOfBiosVersionsHasRev As List(Of String) = New List(Of String)

#End Region

End Class
