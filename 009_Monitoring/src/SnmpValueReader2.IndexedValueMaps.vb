' Reads SNMP tables from a device and reduces them to name/value text or dictionaries.
' GetMatchingTreeValues, GetBulkValueMap and GetIndexedValueMap each fetch parallel tables, strip
' each row's base OID to get its index suffix, and join rows from different tables on that suffix.
' ReadMibValue reads one value and falls back to ResolveFirstOid and _formatter when the device
' returns nothing usable. DescribeCode maps an event id, and for two ids a supply count, to fixed
' text. The three table readers catch any exception and return an empty result rather than a
' partial one.
Imports System.Text.RegularExpressions
Imports IXMEBEX.Fallback.PELRARIO.Common.ScanData
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Imports IXMEBEX.Edge.Common

Partial Friend Class SnmpValueReader2

#Region "Theta Methods"

    ''' <summary>
    ''' Get theta for capabilities pages
    ''' </summary>
    Private Function GetMatchingTreeValues(ByVal PrinterIPAddress As String, ByVal OID As String, ByVal transportType As Integer) As String
        ' Accumulates one key, separator, value and terminator group per kept row; stays empty if
        ' nothing qualifies.
        Dim theta As String = ""
        Dim mergedOIDs As New Dictionary(Of String, String)

        Try
            ' The first walk's keys start with the 23312 prefix and supply the names; the second
            ' walk's keys start with the 48032 prefix and supply the values. Both walks cover the
            ' same OID tree.
            Dim returnedOIDs As Dictionary(Of String, String) = SnmpClient.SNMP_GetAllTreeValues(PrinterIPAddress, StringTable.ReadString(23312), OID, transportType, EmbeddedResource.ReadInt32(14244) <> 0, EmbeddedResource.ReadInt32(14248) <> 0)
            Dim returnedValues As Dictionary(Of String, String) = SnmpClient.SNMP_GetAllTreeValues(PrinterIPAddress, StringTable.ReadString(48032), OID, transportType, EmbeddedResource.ReadInt32(14252) <> 0, EmbeddedResource.ReadInt32(14256) <> 0)
            Dim newOID, OIDIndex As String

            ' Only index suffixes matching this pattern are joined; other rows are dropped
            ' silently.
            Dim r As Regex = New Regex(StringTable.ReadString(48091))

            'Create a merged collection that contains both returned lists.  This will be the final list
            For Each OIDValPair As KeyValuePair(Of String, String) In returnedOIDs

                ' Replace removes every occurrence of the prefix, not just a leading one. For
                ' example, a key of prefixA & "7" leaves "7", which is then looked up as prefixB &
                ' "7".
                newOID = OIDValPair.Key.Replace(StringTable.ReadString(23312), "")

                If r.IsMatch(newOID) Then
                    OIDIndex = StringTable.ReadString(48032) & newOID

                    ' A name row with no value row at the same suffix contributes nothing.
                    If returnedValues.ContainsKey(OIDIndex) Then
                        ' A repeated name keeps the value of its last occurrence.
                        mergedOIDs(StringTable.ReadString(10550) & OIDValPair.Value.Replace(StringTable.ReadString(77), StringTable.ReadString(80))) = returnedValues(OIDIndex)
                    End If
                End If
            Next

            For Each OIDValPair As KeyValuePair(Of String, String) In mergedOIDs
                ' Empty values and the 11121 sentinel value are both left out of the text.
                If OIDValPair.Value <> "" Then
                    If OIDValPair.Value <> StringTable.ReadString(11121) Then
                        theta &= OIDValPair.Key & StringTable.ReadString(4609) & OIDValPair.Value & StringTable.ReadString(4647)
                    End If
                End If
            Next

        Catch ex As Exception
            ' Any failure in either walk or in the join discards text already built.
            theta = ""
        End Try

        Return theta
    End Function

    ''' <summary>
    ''' Joins the DesObj and EnableObj bulk tables on index suffix. The description value, after
    ''' substitution, becomes the key, and the matching enable value, or an empty string, becomes
    ''' the value. A repeated description makes Add throw, which the catch turns into an empty map.
    ''' </summary>
    Private Function GetBulkValueMap(ByVal DesObj As String, ByVal EnableObj As String, ByVal IPAddr As String, ByVal theta As String, ByVal transportType As Integer) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        Dim mibResults, secondaryResults As MibResults

        Try
            mibResults = SnmpClient.GetBulk(DesObj, StringTable.ReadString(64), EmbeddedResource.ReadInt32(14292) <> 0)
            secondaryResults = SnmpClient.GetBulk(EnableObj, StringTable.ReadString(64), EmbeddedResource.ReadInt32(14296) <> 0)

            For Each mib As MibResult In mibResults
                Dim newOID As String = mib.OidString.Replace(DesObj, "")

                ' A Nothing description becomes an empty-string key, so two such rows also
                ' collide.
                result.Add(If(mib.ReturnedValue, String.Empty).Replace(StringTable.ReadString(77), StringTable.ReadString(80)), secondaryResults.ValueIfPresent(EnableObj & newOID, String.Empty))
            Next
        Catch
            ' Replaces any partly filled map so callers see all rows or none.
            result = New Dictionary(Of String, String)
        End Try

        Return result
    End Function


#End Region

#Region "Caps Page Theta"

    ''' <summary>
    ''' Returns the trimmed device value, or a fallback built from ResolveFirstOid when the device
    ''' answer is blank or equals the 11121 sentinel.
    ''' </summary>
    Private Function ReadMibValue(ByVal DesObj As String, ByVal IPAddr As String, ByVal transportType As Integer) As String
        Dim result As String = ""
        Dim u As String = ""

        result = SnmpClient.GetMIBValue(DesObj, StringTable.ReadString(15165), IPAddr, transportType, EmbeddedResource.ReadInt32(14300) <> 0, EmbeddedResource.ReadInt32(14304) <> 0, EmbeddedResource.ReadInt32(14308) <> 0, EmbeddedResource.ReadInt32(14312) <> 0).Trim

        If (result.Trim = "" OrElse result.Trim = StringTable.ReadString(11121)) Then
            ' Cleared first so that an empty-string result is returned when no fallback OID
            ' resolves.
            result = ""

            u = ResolveFirstOid(DesObj)
            If u.Trim <> "" Then
                Call _formatter.ParseValue(u, result)
            End If
        End If

        Return result
    End Function

        ''' <summary>
        ''' Joins three bulk tables on index suffix. The component value and drawer id pick the key,
        ''' and the tray id is stored as the value. For drawer 2, component 5 and tray 3, the first
        ''' creator branch gives GetDetailedErrorMessage(2).ToUpper() &amp; GetCategoryName(5)
        ''' mapped to "3".
        ''' </summary>
        Private Function GetIndexedValueMap(ByVal deviceComponentObject As String, ByVal deviceDrawerIdObject As String, ByVal deviceTrayIdObject As String, ByVal deviceIndexObject As String, ByVal ipAddress As String, ByVal transportType As Integer, ByVal creator As ByteOrder) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            Dim deviceComponents, drawerResults, trayResults As MibResults

            Try
                deviceComponents = SnmpClient.GetBulk(deviceComponentObject, StringTable.ReadString(64), EmbeddedResource.ReadInt32(14328) <> 0)
                drawerResults = SnmpClient.GetBulk(deviceDrawerIdObject, StringTable.ReadString(64), EmbeddedResource.ReadInt32(14332) <> 0)
                trayResults = SnmpClient.GetBulk(deviceTrayIdObject, StringTable.ReadString(64), EmbeddedResource.ReadInt32(14336) <> 0)

                For Each deviceComponentMib As MibResult In deviceComponents
                    Dim newOID As String = deviceComponentMib.OidString.Replace(deviceComponentObject, "")
                    Dim drawerIndex As Integer
                    Dim deviceComponentIndexString As String = drawerResults.ValueIfPresent(deviceDrawerIdObject & newOID, String.Empty)

                    ' A missing or non-integer drawer id skips the whole component.
                    If Not deviceComponentIndexString.IsNullOrEmpty() AndAlso Integer.TryParse(deviceComponentIndexString, drawerIndex) Then
                        Dim trayIndex, componentValue As Integer
                        Dim trayIndexString As String = trayResults.ValueIfPresent(deviceTrayIdObject & newOID, String.Empty)

                        ' A non-numeric or empty component value skips only that component.
                        If Not trayIndexString.IsNullOrEmpty() AndAlso Integer.TryParse(trayIndexString, trayIndex) AndAlso Integer.TryParse(If(deviceComponentMib.ReturnedValue, String.Empty), componentValue) Then
                            Dim componentEncoding As String

                            ' The creator decides both the order and the casing. This branch
                            ' leaves the category name in its own case, while the other branch
                            ' uppercases both parts.
                            If CInt(creator) = EmbeddedResource.ReadInt32(14340) Then
                                componentEncoding = GetDetailedErrorMessage(drawerIndex).ToUpper() & GetCategoryName(componentValue)
                            Else
                                componentEncoding = GetCategoryName(componentValue).ToUpper() & GetRangeMessage(drawerIndex).ToUpper()
                            End If

                            ' Unlike the tree merge above, a repeated key keeps its first tray
                            ' index.
                            If Not result.ContainsKey(componentEncoding) Then
                                result.Add(componentEncoding, CStr(trayIndex))
                            End If
                        End If
                    End If
                Next
            Catch
                ' Any exception, including one from the name lookups, yields an empty map.
                result = New Dictionary(Of String, String)
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Returns text for an event id, or an empty string when no case matches. The offsets +1
        ''' and +3 are handled but +2 is not. Select Case takes the first matching case, so if two
        ''' resource values were equal, the earlier case would win.
        ''' </summary>
        Private Function DescribeCode(ByVal eventId As Integer, ByVal maxSupplies As Integer) As String
            Dim result As String = ""
            Select Case eventId
                Case EmbeddedResource.ReadInt32(14352)
                    result = StringTable.ReadString(48132)
                Case EmbeddedResource.ReadInt32(14352) + 1
                    result = StringTable.ReadString(48141)
                Case EmbeddedResource.ReadInt32(14352) + 3
                    result = StringTable.ReadString(48156)
                Case EmbeddedResource.ReadInt32(14356)
                    result = StringTable.ReadString(48169)
                Case EmbeddedResource.ReadInt32(14360)
                    ' The threshold is inclusive: a maxSupplies equal to it takes the first text.
                    If maxSupplies <= EmbeddedResource.ReadInt32(14428) Then
                        result = StringTable.ReadString(48180)
                    Else
                        result = StringTable.ReadString(48199)
                    End If
                Case EmbeddedResource.ReadInt32(14368)
                    If maxSupplies <= EmbeddedResource.ReadInt32(14432) Then
                        result = StringTable.ReadString(48206)
                    Else
                        result = StringTable.ReadString(48231)
                    End If
                Case EmbeddedResource.ReadInt32(14372)
                    result = StringTable.ReadString(48242)
                Case EmbeddedResource.ReadInt32(14376)
                    ' Gives the same text as the at-or-below-threshold branch for 14360, without
                    ' checking maxSupplies.
                    result = StringTable.ReadString(48180)
                Case EmbeddedResource.ReadInt32(14380)
                    ' Gives the same text as the at-or-below-threshold branch for 14368, without
                    ' checking maxSupplies.
                    result = StringTable.ReadString(48206)
                Case EmbeddedResource.ReadInt32(14392)
                    result = StringTable.ReadString(48251)
                Case EmbeddedResource.ReadInt32(14396)
                    result = StringTable.ReadString(48264)
                Case EmbeddedResource.ReadInt32(14400)
                    result = StringTable.ReadString(48273)
                Case EmbeddedResource.ReadInt32(14404)
                    result = StringTable.ReadString(48292)
                Case EmbeddedResource.ReadInt32(14412)
                    result = StringTable.ReadString(48313)
                Case EmbeddedResource.ReadInt32(14416)
                    result = StringTable.ReadString(48334)
                Case EmbeddedResource.ReadInt32(14420)
                    result = StringTable.ReadString(48351)
                Case EmbeddedResource.ReadInt32(14424)
                    result = StringTable.ReadString(48378)
            End Select

            Return result
        End Function

#End Region

End Class
