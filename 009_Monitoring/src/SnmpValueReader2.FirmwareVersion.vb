' Reads a device's firmware or version text over SNMP and classifies a device as a develop or
' release build. GetMibValue starts from a generic value, may narrow the model through
' configuration flags and a tree walk, then lets the model pick a more specific lookup before one
' shared post-processing step. It may set the class field _bulkEnabled as a side effect.
' EvaluateStatus layers several independent checks and turns the final flag into one of two fixed
' strings.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports Support

Partial Friend Class SnmpValueReader2 : Implements IDisposable

    Public Function GetMibValue(ByVal ipAddress As String, ByVal modelName As String, _
                                 ByVal community As String, ByVal snmpVersion As Integer) As String

        Dim result As String

        Try

            ' The first query's text feeds every later step: the model check, the per-model cases
            ' and the final split check.
            result = SnmpClient.GetMIBValue(ipAddress, "1.3.6.1.2.1.2.2.1.3.1", community, snmpVersion, , True, True, True)

            ' A trimmed answer of zero or one character counts as missing, so a second OID is
            ' tried before any model logic runs.
            If result.Trim.Length <= 1 Then

                result = SnmpClient.GetMIBValue(ipAddress, "1.3.6.1.4.1.4299.2.4.1.10.1.28", community, snmpVersion, , True, True, True)

            End If

            If modelName = "IXMEBEX2" And result.ToUpper.Contains("EXYNOS") Then

                modelName = "EXYNOS"

            End If

            ' Both configuration entries must be present before the tree walk runs.
            If Config.Entries.Contains("EXYNOS_PrA") Then
                If Config.Entries.Contains("ENB") Then

                    Dim isOnlyBasic As Boolean = True

                    ' isOnlyBasic stays True only if no value in the walked subtree contains
                    ' "CHECKING", compared after trimming and upper-casing.
                    For Each treeEntry In SnmpClient.SNMP_GetAllTreeValues(ipAddress, "1.3.6.1.4.1.4299.2.4.1.10.2", community, snmpVersion, EmbeddedResource.ReadInt32(3568) <> 0, EmbeddedResource.ReadInt32(3572) <> 0)

                        If treeEntry.Value.Trim.ToUpper.Contains("CHECKING") Then

                            isOnlyBasic = False

                        End If
                    Next

                    If isOnlyBasic Then

                        ' This sets shared state on the instance, so later calls on the same
                        ' reader can see the flag even though this method returns only a string.
                        _bulkEnabled = True

                        result = New ValueResult(SnmpClient.GetMIBValue(ipAddress, "1.3.6.1.4.1.4299.2.4.1.10.2.1.11", community, snmpVersion, , True, True, True)).MaxValue

                        ' Clearing the model name means the Select below no longer matches
                        ' SHANNON, CRADLE or EXYNOS, so the MaxValue result is kept for those
                        ' models.
                        modelName = ""

                    End If

                End If

            End If

            ' The name is trimmed and upper-cased, so each literal case label must be upper case
            ' to match, and only the first matching case runs.
            Select Case modelName.Trim.ToUpper

                Case "SHANNON"
                    Dim shannonValue As String = SnmpClient.GetMIBValue(ipAddress, "1.3.6.1.2.1.47.1.1.1.1.17", community, snmpVersion, , True, True, True)

                    ' The model-specific value replaces the earlier result only when it is longer
                    ' than the configured length. Otherwise the generic value is kept.
                    If shannonValue.Length > EmbeddedResource.ReadInt32(3640) Then
                        result = shannonValue
                    End If

                Case "CRADLE"
                    Dim cradleValue As String = SnmpClient.GetMIBValue(ipAddress, "1.3.6.1.2.1.47.1.1.1.1.17.1", community, snmpVersion, , True, True, True)

                    If cradleValue.Length > EmbeddedResource.ReadInt32(3660) Then
                        result = cradleValue
                    End If

                Case StringTable.ReadString(11124)
                    Dim modelValue As String = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(12802), community, snmpVersion, , True, True, True)

                    If modelValue.Length > EmbeddedResource.ReadInt32(3680) Then
                        result = modelValue
                    End If

                Case "EXYNOS"
                    Dim exynosValue As String = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(12885), community, snmpVersion, , True, True, True)

                    If exynosValue.Length > EmbeddedResource.ReadInt32(3700) Then
                        result = exynosValue
                    End If

                Case StringTable.ReadString(10763)
                    ' The page text is parsed only when the current result is blank or equals a
                    ' specific table string. Any other result is kept and only stripped.
                    If result.Trim = "" Or result.Trim = StringTable.ReadString(11121) Then

                        Dim pageText As String = SnmpClient.GetMIBValue(ipAddress, "1.3.6.1.4.1.4299.2.4.1.10.2.1.11", community, snmpVersion, , True, True, True)

                        If TextHelper.FindPosition(pageText.ToUpper, StringTable.ReadString(12952)) > EmbeddedResource.ReadInt32(3736) OrElse _
                           TextHelper.FindPosition(pageText.ToUpper, StringTable.ReadString(12963)) > EmbeddedResource.ReadInt32(3740) Then

                            ' The start position is searched in an upper-cased copy, but the
                            ' delimiter is then searched in the original text from that start.
                            Dim startIndex As Short = CShort(TextHelper.FindPosition(pageText.ToUpper, StringTable.ReadString(12974)))

                            If startIndex > EmbeddedResource.ReadInt32(3744) Then

                                Dim endIndex As Integer = pageText.IndexOf(StringTable.ReadString(4647), startIndex)

                                If endIndex > EmbeddedResource.ReadInt32(3748) Then

                                    ' The slice is taken between the start marker and the
                                    ' delimiter, with configured offsets. For example, a start of
                                    ' 10 and a delimiter at 30 give a slice near those 20
                                    ' characters.
                                    result = pageText.Substring(startIndex + EmbeddedResource.ReadInt32(3752), endIndex - startIndex - EmbeddedResource.ReadInt32(3756))

                                End If
                            End If

                        ElseIf pageText.ToUpper.Contains(StringTable.ReadString(12983)) Then

                            Dim markerIndex As Short = CShort(TextHelper.FindPosition(pageText.ToUpper, StringTable.ReadString(13002)))

                            If markerIndex > EmbeddedResource.ReadInt32(3760) Then

                                Dim endIndex As Integer = pageText.IndexOf(StringTable.ReadString(3675), markerIndex)

                                If endIndex > EmbeddedResource.ReadInt32(3764) Then

                                    result = pageText.Substring(markerIndex + EmbeddedResource.ReadInt32(3768), endIndex - markerIndex - EmbeddedResource.ReadInt32(3772))

                                End If
                            End If

                        End If
                    End If

                    ' Stripping runs on this branch whether or not a value was cut from the page
                    ' text.
                    result = StripUnwantedChars(result, "-", EmbeddedResource.ReadInt32(3776) <> 0)

                Case StringTable.ReadString(4353)
                    If Not String.IsNullOrEmpty(result) Then
                        If result.ToUpper.StartsWith(StringTable.ReadString(13015)) Then

                            ' The number of characters dropped comes from the length of a second
                            ' table string, not from the prefix that was tested.
                            result = result.Substring(StringTable.ReadString(13060).Length).Trim

                            ' Exit Select skips the dictionary lookup but still lets the shared
                            ' check below run.
                            Exit Select

                        End If
                    End If

                    Dim firmwareValues As Dictionary(Of String, String) = New PrinterQueryBase.TextValueQuery(ipAddress, community, snmpVersion, SnmpClient).ResultCache

                    ' The first non-empty cached value wins in dictionary enumeration order. If
                    ' every value is empty, the result is left as it was.
                    For Each firmwareValue In firmwareValues

                        If Not String.IsNullOrEmpty(firmwareValue.Value) Then

                            result = firmwareValue.Value

                            Exit For

                        End If

                    Next

                Case Else

            End Select

            ' This check applies to the result of every branch, including Case Else. A match swaps
            ' the result for one field of a freshly queried value.
            If TextHelper.FindPosition(result.ToUpper, "IXMEBEX2_5G") > EmbeddedResource.ReadInt32(3780) Then

                Dim splitSource As String = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(13103), community, snmpVersion, , True, True, True)

                If splitSource.Length > EmbeddedResource.ReadInt32(3800) Then

                    Dim pickIndex As Short = CShort(EmbeddedResource.ReadInt32(3804))

                    result = SplitAndPick(splitSource, pickIndex, StringTable.ReadString(4647))

                End If
            End If

        Catch ex As Exception
            ' Any exception, including a failed query or a bad substring range, makes the method
            ' return an empty string instead of throwing.
            result = ""
        End Try

        Return result

    End Function

    Public Function EvaluateStatus(ipAddress As String, _
                                   edgeType As String, modelName As String, _
                                   community As String, ByVal snmpVersion As Integer) As String

        ' Null or empty inputs become an empty string, so the later Contains and equality checks
        ' never see Nothing.
        edgeType = If(Not String.IsNullOrEmpty(edgeType), edgeType.Trim.ToUpper, "")
        modelName = If(Not String.IsNullOrEmpty(modelName), modelName.Trim.ToUpper, "")

        Dim isEnabled As Boolean

        Try

            isEnabled = ValidateMibValue(ipAddress, community, snmpVersion)

            If Not isEnabled Then
                ' When the MIB check fails, a model name containing TA_ENABLE still enables the
                ' device.
                If modelName.Contains("TA_ENABLE") Then

                    isEnabled = True

                End If
            End If

            If isEnabled Then

                ' AndAlso binds tighter than OrElse, so this reads as (IXMEBEX2_5G and classified
                ' text) or (table type and keyword match).
                If edgeType = "IXMEBEX2_5G" AndAlso TextClassifier.ClassifyText(modelName) OrElse edgeType = StringTable.ReadString(11124) AndAlso KnownNameChecks.ContainsKeyword(modelName) Then

                    isEnabled = True

                End If
            End If

            If Not isEnabled Then

                ' The same precedence applies here: (IXMEBEX2 and valid IP format) or (table type and
                ' skipped host).
                If edgeType = "IXMEBEX2" AndAlso IpFormatChecker.IsValid(modelName) OrElse edgeType = StringTable.ReadString(10763) AndAlso HostChecks.ShouldSkipHost(modelName) Then

                    isEnabled = True

                End If
            End If

        Catch
            ' Any exception during the checks counts as enabled, so a failure reports IS_RELEASE.
            isEnabled = True
        End Try

        If Not isEnabled Then

            ' Only a device that fails every check above is reported as IS_DEVELOP.
            Return "IS_DEVELOP"

        End If

        Return "IS_RELEASE"

    End Function

End Class
