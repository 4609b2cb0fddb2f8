' Reads single values from a device, either over SNMP through SnmpClient or through the gateway.
' Most methods turn any exception into an empty string or a fallback number instead of letting it
' escape. The marker helpers cut a value down with ExtractTrailingValue once a marker is found.
' LookupTreeValue and FetchValueWithState also record a PFValueState in the shared ValueStates
' collection. OIDs, thresholds and flags come from StringTable and EmbeddedResource lookups rather
' than literals.
Imports System.Net
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports Support

Partial Friend Class SnmpValueReader2

#Region "Declarations"


#End Region

#Region "Snmp"

    ''' <summary>
    ''' The cleaned status text is kept only when its integer form is above a threshold read from
    ''' EmbeddedResource. A value at or below that threshold, or any exception, gives an empty
    ''' string.
    ''' </summary>
    Public Function ReadLimitedValue(ByVal address As String) As String
        Dim result As String
        Try
            result = TextHelper.CleanText(_gateway.QueryStatus(address))
            If TextHelper.ToInteger(result) <= EmbeddedResource.ReadInt32(5888) Then
                result = ""
            End If
        Catch
            result = ""
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Passes the gateway's raw reading through unchanged; a failure gives an empty string.
    ''' </summary>
    Public Function GetRawValue(ByVal address As String) As String
        Dim result As String
        Try
            result = _gateway.ReadRaw(address)
        Catch
            result = ""
        End Try
        Return result
    End Function

    Public Function FetchDecodedValue(ByVal address As String) As String
        Dim result As String
        Try
            ' Reading and decoding are two separate gateway calls, and a failure in either one
            ' yields an empty string.
            Dim encoded As String = _gateway.ReadEncoded(address)
            result = _gateway.Decode(encoded)
        Catch
            result = ""
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Each boolean flag is true when its embedded integer is non-zero. There is no Try here, so
    ''' SnmpClient exceptions reach the caller.
    ''' </summary>
    Public Function QueryMibValue(ByVal address As String, ByVal community As String, ByVal timeout As Integer) As String
        Dim oid As String = StringTable.ReadString(18081)
        Return SnmpClient.GetMIBValue(address, oid, community, timeout, EmbeddedResource.ReadInt32(5892) <> 0, EmbeddedResource.ReadInt32(5896) <> 0, EmbeddedResource.ReadInt32(5900) <> 0, EmbeddedResource.ReadInt32(5904) <> 0)
    End Function

    ''' <summary>
    ''' A marker only counts when its index is above the embedded threshold. A Nothing value throws
    ''' in IndexOf, and the Catch turns that into an empty string.
    ''' </summary>
    Public Function StripMarkerA(ByVal value As String) As String
        Dim result As String
        Try
            If value.IndexOf(StringTable.ReadString(18116)) > EmbeddedResource.ReadInt32(5908) Then
                Dim marker As String = StringTable.ReadString(18116)
                result = ExtractTrailingValue(value, marker)
            Else
                result = ""
            End If
        Catch
            result = ""
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Works the same way as StripMarkerA but uses a different marker and threshold.
    ''' </summary>
    Public Function StripMarkerB(ByVal value As String) As String
        Dim result As String
        Try
            If value.IndexOf(StringTable.ReadString(18123)) > EmbeddedResource.ReadInt32(5912) Then
                Dim marker As String = StringTable.ReadString(18123)
                result = ExtractTrailingValue(value, marker)
            Else
                result = ""
            End If
        Catch
            result = ""
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Unlike the single-marker versions, input with no qualifying marker comes back unchanged
    ''' rather than empty.
    ''' </summary>
    Public Function StripAnyMarker(ByVal value As String) As String
        Dim result As String
        Try
            If value.IndexOf(StringTable.ReadString(18116)) > EmbeddedResource.ReadInt32(5916) Or value.IndexOf(StringTable.ReadString(18130)) > EmbeddedResource.ReadInt32(5920) Or value.IndexOf(StringTable.ReadString(18139)) > EmbeddedResource.ReadInt32(5924) Or value.IndexOf(StringTable.ReadString(18123)) > EmbeddedResource.ReadInt32(5928) Then
                Dim marker As String
                ' Markers are chosen in a different order from the test above: the second tested
                ' marker wins over the first, then the third. The fourth is used only when none of
                ' the others qualify. Each branch reuses the threshold from its own test, so the
                ' marker chosen always passed the combined check.
                If value.IndexOf(StringTable.ReadString(18130)) > EmbeddedResource.ReadInt32(5920) Then
                    marker = StringTable.ReadString(18130)
                ElseIf value.IndexOf(StringTable.ReadString(18116)) > EmbeddedResource.ReadInt32(5916) Then
                    marker = StringTable.ReadString(18116)
                ElseIf value.IndexOf(StringTable.ReadString(18139)) > EmbeddedResource.ReadInt32(5924) Then
                    marker = StringTable.ReadString(18139)
                Else
                    marker = StringTable.ReadString(18123)
                End If
                result = ExtractTrailingValue(value, marker)
            Else
                result = value
            End If
        Catch
            result = ""
        End Try
        Return result
    End Function

    Public Function LookupTreeValue(ByVal address As String, ByVal community As String, ByVal timeout As Integer, ByVal model As String) As String
        Dim result As String = ""
        Dim treeValues As Dictionary(Of String, String)
        Dim state As PFValueState.Enum = CType(EmbeddedResource.ReadInt32(5932), PFValueState.Enum)
        Dim candidate As String
        Dim ip As IPAddress
        Dim oid As String
        Try
            ' Only the uppercased model is matched below. A Nothing model throws here, so the
            ' state keeps its initial embedded value.
            model = model.ToUpper()
            oid = StringTable.ReadString(18148)
            treeValues = SnmpClient.SNMP_GetAllTreeValues(address, oid, community, timeout, EmbeddedResource.ReadInt32(5936) <> 0, EmbeddedResource.ReadInt32(5940) <> 0)
            If model.Contains(StringTable.ReadString(18187)) Then
                ' For models matching this check, one fixed key is read directly. A missing key
                ' throws KeyNotFoundException, which is logged, and the result stays the empty
                ' string from its initialisation.
                result = treeValues(StringTable.ReadString(18216)).Replace(StringTable.ReadString(77), StringTable.ReadString(18259)).Trim()
            Else
                result = String.Empty
                ' Entries are scanned in the dictionary's enumeration order, and the first
                ' candidate that passes IsSupportedFormat is taken. Models containing the second
                ' marker keep scanning, so for them the last supported candidate wins.
                For Each entry As KeyValuePair(Of String, String) In treeValues
                    If _logger.IsTraceEnabled Then
                        _logger.Trace(String.Format(StringTable.ReadString(18262), entry))
                    End If
                    candidate = entry.Value.Trim().Replace(StringTable.ReadString(77), StringTable.ReadString(18259))
                    If IsSupportedFormat(candidate) Then
                        result = candidate
                        state = CType(EmbeddedResource.ReadInt32(5944), PFValueState.Enum)
                        If Not model.Contains(StringTable.ReadString(18295)) Then
                            Exit For
                        End If
                    End If
                Next
            End If
            If _logger.IsTraceEnabled Then
                _logger.Trace(String.Format(StringTable.ReadString(18326), result))
            End If
            ip = Nothing
            ' The fallback runs when the result is empty or equals one table string. The
            ' comparison ignores case only when the embedded flag is non-zero.
            If String.Compare(result, StringTable.ReadString(18357), If(EmbeddedResource.ReadInt32(5948) <> 0, StringComparison.CurrentCultureIgnoreCase, StringComparison.Ordinal)) = 0 OrElse String.IsNullOrEmpty(result) Then
                ' Only a parsable address that IsLocalAddress accepts triggers the resolver
                ' retries. Other addresses keep the empty or matched result.
                If IPAddress.TryParse(address, ip) Then
                    If IXMEBEX.Fallback.PELRARIO.Common.Helpers.HelperExtensions.IsLocalAddress(ip) Then
                        state = CType(EmbeddedResource.ReadInt32(5952), PFValueState.Enum)
                        ' The attempt counter starts, steps and stops at embedded values, and
                        ' Do...Loop While always makes at least one call. For instance, with 1, 1
                        ' and 3 the resolver is called at most three times.
                        Dim attempt As Integer = EmbeddedResource.ReadInt32(5956)
                        Do
                            candidate = _resolver.ToHexString(address, StringTable.ReadString(18259))
                            If IsSupportedFormat(candidate) Then
                                result = candidate
                                state = CType(EmbeddedResource.ReadInt32(5960), PFValueState.Enum)
                                Exit Do
                            End If
                            attempt = attempt + EmbeddedResource.ReadInt32(5964)
                        Loop While attempt <= EmbeddedResource.ReadInt32(5968)
                    End If
                End If
            End If
        Catch ex As Exception
            ' The logger's argument array is sized and indexed from embedded values, carrying the
            ' exception message and the address.
            Dim args(EmbeddedResource.ReadInt32(5972) - 1) As String
            args(EmbeddedResource.ReadInt32(5976)) = ex.Message
            args(EmbeddedResource.ReadInt32(5980)) = address
            _logger.Error(StringTable.ReadString(18392), args)
            If _logger.IsTraceEnabled Then
                _logger.Trace(ex.StackTrace)
            End If
        End Try
        ' This sits outside the Try, so a state is recorded even when the lookup failed. In that
        ' case it holds whatever state was last assigned before the exception.
        ValueStates.Add(StringTable.ReadString(5346), state)
        Return result
    End Function

    Public Function FetchValueWithState(ByVal address As String, ByVal community As String) As String
        Dim state As PFValueState.Enum
        ' The OID is a table prefix with the address appended. The state variable is passed to
        ' GetMIBValue, and its value after the call is what gets recorded. No exception handling
        ' is done here.
        Dim oid As String = StringTable.ReadString(18477) & address
        Dim value As String = SnmpClient.GetMIBValue(address, oid, state, community, EmbeddedResource.ReadInt32(5984), EmbeddedResource.ReadInt32(5988) <> 0, EmbeddedResource.ReadInt32(5992) <> 0, EmbeddedResource.ReadInt32(5996) <> 0, EmbeddedResource.ReadInt32(6000) <> 0)
        ValueStates.Add(StringTable.ReadString(5389), state)
        Return value
    End Function

    Public Function NormalizeStatus(ByVal address As String, ByVal community As String, ByVal timeout As Integer) As String
        Dim result As String
        Try
            result = GetSnmpValue(address, Config.RawText, community, timeout)
            ' The two rewrites run in order, and the second comparison sees the output of the
            ' first. Each rewrite needs both its comparison to match the embedded value and
            ' Config.Entries to contain its key. Because And is not short-circuiting, both sides
            ' are always evaluated.
            If (String.Compare(result, StringTable.ReadString(18520), If(EmbeddedResource.ReadInt32(6004) <> 0, StringComparison.CurrentCultureIgnoreCase, StringComparison.Ordinal)) = EmbeddedResource.ReadInt32(6008)) And Config.Entries.Contains(CStr(EmbeddedResource.ReadInt32(6012))) Then
                result = StringTable.ReadString(13231)
            End If
            If (String.Compare(result, StringTable.ReadString(10763), If(EmbeddedResource.ReadInt32(6016) <> 0, StringComparison.CurrentCultureIgnoreCase, StringComparison.Ordinal)) = EmbeddedResource.ReadInt32(6020)) And Config.Entries.Contains(CStr(EmbeddedResource.ReadInt32(6024))) Then
                result = StringTable.ReadString(13251)
            End If
        Catch
            result = ""
        End Try
        Return result
    End Function

    Public Function GetIntegerValue(ByVal address As String, ByVal community As String, ByVal timeout As Integer) As Integer
        Dim value As Integer
        Try
            Dim response As String
            Dim oid As String = StringTable.ReadString(18537)
            response = SnmpClient.GetMIBValue(address, oid, community, timeout, EmbeddedResource.ReadInt32(6028) <> 0, EmbeddedResource.ReadInt32(6032) <> 0, EmbeddedResource.ReadInt32(6036) <> 0, EmbeddedResource.ReadInt32(6040) <> 0).Trim()
            ' ExtractMatchedValue picks the numeric part before conversion. A result below the
            ' embedded minimum triggers a second read through GetSnmpString.
            value = TextHelper.ToInteger(ExtractMatchedValue(response))
            If value < EmbeddedResource.ReadInt32(6044) Then
                response = GetSnmpString(address, community, timeout)
                value = TextHelper.ToInteger(ExtractMatchedValue(response))
            End If
        Catch
            ' Any failure returns an embedded default rather than zero.
            value = EmbeddedResource.ReadInt32(6048)
        End Try
        Return value
    End Function

    Public Function GetUpperMibValue(ByVal address As String, ByVal community As String, ByVal timeout As Integer, Optional ByRef useAlternate As Boolean = False) As String
        Dim result As String
        Try
            Dim oid As String = StringTable.ReadString(13103)
            ' The useAlternate argument is forwarded as the second flag, in place of an embedded
            ' setting.
            result = SnmpClient.GetMIBValue(address, oid, community, timeout, EmbeddedResource.ReadInt32(6052) <> 0, useAlternate, EmbeddedResource.ReadInt32(6056) <> 0, EmbeddedResource.ReadInt32(6060) <> 0)
            ' Trimming and uppercasing happen only for a non-Nothing reply, so Nothing can still
            ' be returned to the caller.
            If result IsNot Nothing Then
                result = result.Trim().ToUpper()
            End If
        Catch
            result = ""
        End Try
        Return result
    End Function

#End Region

End Class
