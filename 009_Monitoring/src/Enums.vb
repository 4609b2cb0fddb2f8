''' <summary>
''' Maps two enumerations to display text: GetLabel turns a job type into a label, and
''' FormatAlertValue turns a counter plus a unit into a value string. Both take their comparison
''' constants from EmbeddedResource and their text from StringTable, so no enum member appears by
''' name in the branches. Each method returns Nothing when no branch matches, and callers can tell
''' that apart from the empty string some counters produce.
''' </summary>
Friend Class JobTypeLabels
    ''' <summary>
    ''' A Boolean Select Case compares the selector with each Case expression in order and takes the
    ''' first one that is equal, so each Case here is the outcome of comparing the job type's number
    ''' with a stored constant; later Cases are not evaluated once one matches.
    ''' </summary>
    Friend Shared Function GetLabel(ByVal jobType As [Enum]) As String
        Dim label As String
        Select Case EmbeddedResource.ReadInt32(25748) <> 0
            ' CInt on the enum gives its numeric value, which is what the stored constant is
            ' compared against; e.g. scanToNetFlatbed becomes 260.
            Case CInt(jobType) = EmbeddedResource.ReadInt32(25752)
                label = StringTable.ReadString(84232)
            Case CInt(jobType) = EmbeddedResource.ReadInt32(25756)
                label = StringTable.ReadString(84249)
            Case CInt(jobType) = EmbeddedResource.ReadInt32(25760)
                label = StringTable.ReadString(84264)
            Case CInt(jobType) = EmbeddedResource.ReadInt32(25764)
                label = StringTable.ReadString(84299)
            Case CInt(jobType) = EmbeddedResource.ReadInt32(25768)
                label = StringTable.ReadString(84330)
            Case CInt(jobType) = EmbeddedResource.ReadInt32(25772)
                label = StringTable.ReadString(84375)
            Case CInt(jobType) = EmbeddedResource.ReadInt32(25776)
                label = StringTable.ReadString(84400)
            Case CInt(jobType) = EmbeddedResource.ReadInt32(25780)
                label = StringTable.ReadString(84423)
            Case CInt(jobType) = EmbeddedResource.ReadInt32(25784)
                label = StringTable.ReadString(84466)
            Case CInt(jobType) = EmbeddedResource.ReadInt32(25788)
                label = StringTable.ReadString(84505)
            Case CInt(jobType) = EmbeddedResource.ReadInt32(25792)
                label = StringTable.ReadString(84558)
            Case CInt(jobType) = EmbeddedResource.ReadInt32(25796)
                label = StringTable.ReadString(84581)
            Case CInt(jobType) = EmbeddedResource.ReadInt32(25800)
                label = StringTable.ReadString(84602)
            Case CInt(jobType) = EmbeddedResource.ReadInt32(25804)
                label = StringTable.ReadString(84643)
            Case CInt(jobType) = EmbeddedResource.ReadInt32(25808)
                label = StringTable.ReadString(84680)
            ' Reached when none of the fifteen comparisons equals the selector, and the caller
            ' then receives Nothing rather than text.
            Case Else
                label = Nothing
        End Select

        Return label
    End Function

    ''' <summary>
    ''' Members form three blocks of five in the same order: 1–5, 257–261 and 769–773. Since 257 is
    ''' 256+1 and 769 is 3*256+1, the low byte gives the position in a block (1 to 5) and the high
    ''' byte gives the block (0, 1 or 3); e.g. faxDuplex is 770, low byte 2, high byte 3.
    ''' </summary>
    Friend Enum [Enum]
        [copyAdf] = 1
        [FaxAdf]
        [scanToEmailAdf]
        [scanToNetAdf]
        [scanToLocalHostAdf]

        [copyFlatbed] = 257
        [faxFlatbed]
        [scanToEmailFlatbed]
        [scanToNetFlatbed]
        [scanToLocalHostFlatbed]

        [copyDuplex] = 769
        [faxDuplex]
        [scanToEmailDuplex]
        [scanToNetDuplex]
        [scanToLocalHostDuplex]
    End Enum
End Class

Friend Class AlertValueFormatter
    ''' <summary>
    ''' counter is compared as an integer using CounterCatalog's enum, while unit uses the enum
    ''' nested in this class. The first Case whose result equals the selector decides the branch,
    ''' and most branches then test unit against one more constant to choose between a fixed string
    ''' and a composed one.
    ''' </summary>
    Friend Shared Function FormatAlertValue(ByVal counter As CounterCatalog.[Enum], ByVal unit As [Enum]) As String
        Dim result As String
        Select Case EmbeddedResource.ReadInt32(25812) <> 0
            Case CInt(counter) = EmbeddedResource.ReadInt32(25816)
                ' A composed result joins a branch-specific prefix, the unit's member name passed
                ' through Support.TextHelper.FormatName, and the shared suffix at 3678; e.g. unit
                ' 16 supplies the name "millimeters". Enum.GetName returns Nothing for a number
                ' with no member.
                result = StringTable.ReadString(84731) & Support.TextHelper.FormatName(System.Enum.GetName(GetType([Enum]), unit)) & StringTable.ReadString(3678)
            Case CInt(counter) = EmbeddedResource.ReadInt32(25820)
                ' When unit equals this branch's constant, a fixed string replaces the composed
                ' one; the counter branches below repeat this pattern, each with its own constant
                ' and strings.
                If CInt(unit) = EmbeddedResource.ReadInt32(25824) Then
                    result = StringTable.ReadString(88)
                Else
                    result = StringTable.ReadString(84760) & Support.TextHelper.FormatName(System.Enum.GetName(GetType([Enum]), unit)) & StringTable.ReadString(3678)
                End If
            Case CInt(counter) = EmbeddedResource.ReadInt32(25828)
                If CInt(unit) = EmbeddedResource.ReadInt32(25832) Then
                    result = StringTable.ReadString(107)
                Else
                    result = StringTable.ReadString(84775) & Support.TextHelper.FormatName(System.Enum.GetName(GetType([Enum]), unit)) & StringTable.ReadString(3678)
                End If
            Case CInt(counter) = EmbeddedResource.ReadInt32(25836)
                If CInt(unit) = EmbeddedResource.ReadInt32(25840) Then
                    result = StringTable.ReadString(134)
                Else
                    result = StringTable.ReadString(84800) & Support.TextHelper.FormatName(System.Enum.GetName(GetType([Enum]), unit)) & StringTable.ReadString(3678)
                End If
            Case CInt(counter) = EmbeddedResource.ReadInt32(25844)
                If CInt(unit) = EmbeddedResource.ReadInt32(25848) Then
                    result = StringTable.ReadString(44557)
                Else
                    result = StringTable.ReadString(84827) & Support.TextHelper.FormatName(System.Enum.GetName(GetType([Enum]), unit)) & StringTable.ReadString(3678)
                End If
            Case CInt(counter) = EmbeddedResource.ReadInt32(25852)
                If CInt(unit) = EmbeddedResource.ReadInt32(25856) Then
                    result = StringTable.ReadString(27814)
                Else
                    result = StringTable.ReadString(84854) & Support.TextHelper.FormatName(System.Enum.GetName(GetType([Enum]), unit)) & StringTable.ReadString(3678)
                End If
            Case CInt(counter) = EmbeddedResource.ReadInt32(25860)
                If CInt(unit) = EmbeddedResource.ReadInt32(25864) Then
                    result = StringTable.ReadString(27271)
                Else
                    result = StringTable.ReadString(84879) & Support.TextHelper.FormatName(System.Enum.GetName(GetType([Enum]), unit)) & StringTable.ReadString(3678)
                End If
            Case CInt(counter) = EmbeddedResource.ReadInt32(25868)
                If CInt(unit) = EmbeddedResource.ReadInt32(25872) Then
                    result = StringTable.ReadString(49070)
                Else
                    result = StringTable.ReadString(84906) & Support.TextHelper.FormatName(System.Enum.GetName(GetType([Enum]), unit)) & StringTable.ReadString(3678)
                End If
            Case CInt(counter) = EmbeddedResource.ReadInt32(25876)
                If CInt(unit) = EmbeddedResource.ReadInt32(25880) Then
                    result = StringTable.ReadString(27833)
                Else
                    result = StringTable.ReadString(84931) & Support.TextHelper.FormatName(System.Enum.GetName(GetType([Enum]), unit)) & StringTable.ReadString(3678)
                End If
            ' unit is not consulted here, so this counter yields the same fixed string for every
            ' unit.
            Case CInt(counter) = EmbeddedResource.ReadInt32(25884)
                result = StringTable.ReadString(27382)
            Case CInt(counter) = EmbeddedResource.ReadInt32(25888)
                If CInt(unit) = EmbeddedResource.ReadInt32(25892) Then
                    result = StringTable.ReadString(49053)
                Else
                    result = StringTable.ReadString(84954) & Support.TextHelper.FormatName(System.Enum.GetName(GetType([Enum]), unit)) & StringTable.ReadString(3678)
                End If
            Case CInt(counter) = EmbeddedResource.ReadInt32(25896)
                If CInt(unit) = EmbeddedResource.ReadInt32(25900) Then
                    result = StringTable.ReadString(27799)
                Else
                    result = StringTable.ReadString(84977) & Support.TextHelper.FormatName(System.Enum.GetName(GetType([Enum]), unit)) & StringTable.ReadString(3678)
                End If
            Case CInt(counter) = EmbeddedResource.ReadInt32(25904)
                If CInt(unit) = EmbeddedResource.ReadInt32(25908) Then
                    result = StringTable.ReadString(27512)
                Else
                    result = StringTable.ReadString(84998) & Support.TextHelper.FormatName(System.Enum.GetName(GetType([Enum]), unit)) & StringTable.ReadString(3678)
                End If
            ' The eight counters from here down yield an empty string, which is distinct from the
            ' Nothing returned when no Case matches.
            Case CInt(counter) = EmbeddedResource.ReadInt32(25912)
                result = ""
            Case CInt(counter) = EmbeddedResource.ReadInt32(25916)
                result = ""
            Case CInt(counter) = EmbeddedResource.ReadInt32(25920)
                result = ""
            Case CInt(counter) = EmbeddedResource.ReadInt32(25924)
                result = ""
            Case CInt(counter) = EmbeddedResource.ReadInt32(25928)
                result = ""
            Case CInt(counter) = EmbeddedResource.ReadInt32(25932)
                result = ""
            Case CInt(counter) = EmbeddedResource.ReadInt32(25936)
                result = ""
            Case CInt(counter) = EmbeddedResource.ReadInt32(25940)
                result = ""
            Case Else
                result = Nothing

        End Select
        Return result

    End Function

    ''' <summary>
    ''' Units sit in three numbered groups, 1–5, 16–22 and 32–41, and each implicit member counts up
    ''' by one from the group's explicit start; e.g. hours is 32+5 = 37 and ounces is 16+6 = 22.
    ''' Numbers in the gaps, such as 6–15, have no member.
    ''' </summary>
    Friend Enum [Enum]
        [unknown] = 1
        [other]
        [items]
        [sides]
        [sheets]
        [millimeters] = 16
        [centimeters]
        [meters]
        [inches]
        [feet]
        [grams]
        [ounces]
        [nanoseconds] = 32
        [microseconds]
        [milliseconds]
        [seconds]
        [minutes]
        [hours]
        [days]
        [weeks]
        [months]
        [years]
    End Enum
End Class
