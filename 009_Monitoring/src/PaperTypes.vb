#Region "Imports"


Imports IXMEBEX.Edge.Common
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.PaperTray
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

#End Region

''' <summary>
''' Media type codes read from a printer, with readable names for display.
''' </summary>
Friend Class PaperTypes

    ''' <summary>
    ''' Returns Nothing for any code not listed below, including values outside the Enum.
    ''' </summary>
    Friend Shared Function DescribePaperKind(paperKind As PaperTypes.Enum) As String
        ' Every branch of the Select below assigns this, Case Else included, so it always holds
        ' either a name or Nothing by the time it is returned.
        Dim description As String
        ' Select Case on a Boolean picks the first Case whose comparison equals the selector.
        ' If two constants match the same code, order decides which name is returned.
        Select Case EmbeddedResource.ReadInt32(25360) <> 0
            ' Each Case reads its code from the embedded resource at run time and, on a match,
            ' loads the name from the string table. The codes themselves are not written in this
            ' source, so the pairing of Enum member to name can be checked only against those
            ' resources.
            Case paperKind = EmbeddedResource.ReadInt32(25364)
                description = StringTable.ReadString(23204)
            Case paperKind = EmbeddedResource.ReadInt32(25368)
                description = StringTable.ReadString(23193)
            Case paperKind = EmbeddedResource.ReadInt32(25372)
                description = StringTable.ReadString(82499)
            Case paperKind = EmbeddedResource.ReadInt32(25376)
                description = StringTable.ReadString(82510)
            Case paperKind = EmbeddedResource.ReadInt32(25380)
                description = StringTable.ReadString(82529)
            Case paperKind = EmbeddedResource.ReadInt32(25384)
                description = StringTable.ReadString(82554)
            Case paperKind = EmbeddedResource.ReadInt32(25388)
                description = StringTable.ReadString(82571)
            Case paperKind = EmbeddedResource.ReadInt32(25392)
                description = StringTable.ReadString(82584)
            Case paperKind = EmbeddedResource.ReadInt32(25396)
                description = StringTable.ReadString(82609)
            Case paperKind = EmbeddedResource.ReadInt32(25400)
                description = StringTable.ReadString(82618)
            Case paperKind = EmbeddedResource.ReadInt32(25404)
                description = StringTable.ReadString(82639)
            Case paperKind = EmbeddedResource.ReadInt32(25408)
                description = StringTable.ReadString(82662)
            Case paperKind = EmbeddedResource.ReadInt32(25412)
                description = StringTable.ReadString(82677)
            Case paperKind = EmbeddedResource.ReadInt32(25416)
                description = StringTable.ReadString(82688)
            Case paperKind = EmbeddedResource.ReadInt32(25420)
                description = StringTable.ReadString(82699)
            Case paperKind = EmbeddedResource.ReadInt32(25424)
                description = StringTable.ReadString(82730)
            Case paperKind = EmbeddedResource.ReadInt32(25428)
                description = StringTable.ReadString(82747)
            Case paperKind = EmbeddedResource.ReadInt32(25432)
                description = StringTable.ReadString(82774)
            Case paperKind = EmbeddedResource.ReadInt32(25436)
                description = StringTable.ReadString(82801)
            Case paperKind = EmbeddedResource.ReadInt32(25440)
                description = StringTable.ReadString(82828)
            Case paperKind = EmbeddedResource.ReadInt32(25444)
                description = StringTable.ReadString(82855)
            ' This is the last of twenty-two Cases, the same count as the Enum's members. Adding a
            ' code means adding a Case with its own resource offset and string id, placed where
            ' its position in the order gives the intended priority.
            Case paperKind = EmbeddedResource.ReadInt32(25448)
                description = StringTable.ReadString(82882)
            ' Reached when no Case matched, so callers must handle Nothing before showing the
            ' result.
            Case Else
                description = Nothing
        End Select
        ' Nothing is cached, so every call reads the selector and then one code per Case tried. A
        ' match on the last Case therefore costs twenty-three resource reads.
        Return description
    End Function

    ''' <summary>
    ''' Codes 17 to 31 are not defined; the custom types start at 32.
    ''' </summary>
    Friend Enum [Enum] As Integer
        ''' <summary>
        ''' No member has value 0, so a variable of this type left at its default equals none of the
        ''' named codes.
        ''' </summary>
        unknown = 1
        other = 2
        plain = 3
        cardstock = 4
        transparancy = 5
        recycled = 6
        labels = 7
        vinylLabels = 8
        bond = 9
        letterhead = 10
        preprinted = 11
        colored = 12
        light = 13
        heavy = 14
        roughOrCotton = 15
        envelope = 16
        ''' <summary>
        ''' Custom types run consecutively from 32 to 37. An integer such as 20 still converts to
        ''' this type without error but names no member.
        ''' </summary>
        customtype1 = 32
        customtype2 = 33
        customtype3 = 34
        customtype4 = 35
        customtype5 = 36
        customtype6 = 37
    End Enum
End Class
