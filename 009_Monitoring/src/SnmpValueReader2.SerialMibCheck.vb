' Reads values from a device over SNMP and turns them into results for callers. The results are a
' yes/no check that tries one OID and then a second one, a character filter for the returned text,
' a lookup of an OID held in settings for a series, a key/value text built from several counters
' plus derived sums, and a single value read with a fallback source. All device reads go through
' SnmpClient.GetMIBValue, and each call passes the same community and wait time. Four of the five
' methods catch every exception and return a default or partial value, so a failure can look like
' an empty reply.
Imports IXMEBEX.Edge.Common.Helpers
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Partial Friend Class SnmpValueReader2
    Implements IDisposable

    ''' <summary>
    ''' check the serial number mibs of the device
    ''' </summary>
    ''' <param name="strIPAddress"></param>
    ''' <param name="strCommunity"></param>
    ''' <param name="iWaitTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckDeviceStatus(ByRef strIPAddress As String,
                                      Optional ByVal strCommunity As String = "public",
                                      Optional ByVal iWaitTime As Integer = 50) As Boolean

        Dim strModel As String
        Dim bRet As Boolean = False

        Try
            ' The first OID's reply is accepted only when it is non-blank and differs from a
            ' marker string in the table.
            strModel = SnmpClient.GetMIBValue(strIPAddress, StringTable.ReadString(24859), strCommunity, iWaitTime)
            If strModel.Trim <> "" And strModel.Trim <> StringTable.ReadString(11121) Then
                bRet = True
            Else
                ' try again with the other sn mib 
                strModel = SnmpClient.GetMIBValue(strIPAddress, StringTable.ReadString(24914), strCommunity, iWaitTime)
                If Not (strModel.Trim = "") Then
                    ' Removes every occurrence of one table string before matching, so the match
                    ' runs on the reduced text.
                    Dim str = strModel.Replace(StringTable.ReadString(77), "")
                    Dim i As Boolean = CBool("HXD|F19A")
                    ' Only a reply containing one of the listed table strings counts as success; a
                    ' non-blank reply without them leaves the result False.
                    If str.ContainsAny(i, StringTable.ReadString(24978), StringTable.ReadString(24987)) Then
                        bRet = True
                    End If
                End If
            End If

        Catch ex As Exception
            ' A failure in either SNMP read, or in the matching, ends up here and reports the
            ' device as not passing.
            bRet = False
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' validate the string that is returned from the snmp calls 
    ''' </summary>
    ''' <param name="strInput"></param>
    ''' <param name="strfilter"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StripUnwantedChars(ByVal strInput As String,
                                       Optional ByVal strfilter As String = " !""#$%&'()*+-./0123456789:;<=>?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[\]^_`abcdefghijklmnopqrstuvwxyz{|}~",
                                       Optional ByVal bIncludeSpace As Boolean = False) As String
        If (bIncludeSpace) Then
            ' With bIncludeSpace set, one more table string is added to the allowed set before
            ' filtering.
            strfilter = strfilter & StringTable.ReadString(4619)
        End If

        Dim strTemp As String
        Dim strTempValue As String

        Try
            strTempValue = strInput

            If Not (strTempValue Is Nothing) Then
                If Not (strTempValue.Trim = "") Then
                    ' Walks character codes 0 through 255 and deletes each one not in the filter.
                    ' For example, with the default filter, "A" & tab & "B" loses the tab (code 9)
                    ' and becomes "AB". Characters above code 255 are never removed.
                    For i As Integer = 0 To 255 Step 1
                        strTemp = Convert.ToChar(i)
                        If strfilter.IndexOf(strTemp) <= -1 Then
                            strTempValue = strTempValue.Replace(strTemp, "")
                        End If
                    Next

                Else
                    ' if it has spaces, just trim it
                    If strfilter.IndexOf(StringTable.ReadString(77)) < 0 Then
                        ' Whitespace-only input is trimmed to empty only when the filter lacks
                        ' that table string; otherwise it comes back unchanged.
                        strTempValue = strTempValue.Trim
                    End If
                End If
            Else
                ' Nothing input yields an empty string rather than Nothing, so callers can call
                ' string methods on the result.
                strTempValue = ""
            End If

            Return strTempValue
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' find the first configured oid of the series that has a value
    ''' </summary>
    ''' <param name="strSeries"></param>
    ''' <param name="strCommunity"></param>
    ''' <param name="strDetail"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReadFirstNonEmptyOid(ByVal strSeries As String,
                                          ByVal strCommunity As String,
                                          Optional ByRef strDetail As String = Nothing) As String

        Dim strMibOid As String = ""
        ' Two setting suffixes, tried in the order they are added.
        Dim aryMIB As New List(Of String) ' array of MIBS and labels for additional info

        aryMIB.Add(StringTable.ReadString(24996))
        aryMIB.Add(StringTable.ReadString(25057))

        Dim strParameter As String
        Dim logHelper As New FieldParser(_mibTimeout)

        For Each MIBITEM As String In aryMIB
            ' The setting key is a table prefix, then the series, then the suffix.
            strParameter = logHelper.readINIEx(StringTable.ReadString(10967) & strSeries & MIBITEM)
            If strParameter.Trim <> "" Then
                Dim strPattern As String = StringTable.ReadString(25110)
                ' strMibOid stays empty unless ExtractQuantities fills it through its argument;
                ' strDetail is passed on to the caller the same way.
                logHelper.ExtractQuantities(strParameter, strPattern, CShort(EmbeddedResource.ReadInt32(8736)), strMibOid, strDetail)
                ' The first non-blank setting wins, and later suffixes are not read.
                Exit For
            End If
        Next

        ' Returns an empty string when no suffix has a non-blank setting.
        Return strMibOid
    End Function

    '-----------------------------------------------------------
    ' collect the counters of the device as name/value pairs
    '-----------------------------------------------------------
    Private Function BuildDeviceInfo(ByVal strIPAddress As String,
                                     ByVal strCommunity As String,
                                     ByVal iWaitTime As Integer,
                                     ByVal strHeader As String,
                                     ByVal bExtended As Boolean) As String

        Dim strResult As String = ""
        Dim dictResults As New Support.KeyedValues(Of String)
        ' The prefix on the derived sum keys depends on _enableLogging.
        Dim strPrefix As String = If(_enableLogging, StringTable.ReadString(25396), StringTable.ReadString(10550))
        Dim strValue1, strValue2, strValue3, strValue4, strValue5, strMib As String

        Try
            strMib = StringTable.ReadString(25419)
            ' Five sequential reads, each using the wait time. Any exception skips the rest, and
            ' because strResult is only built at the end, the method then returns an empty string.
            strValue1 = SnmpClient.GetMIBValue(strIPAddress, strMib, strCommunity, iWaitTime)
            strMib = StringTable.ReadString(25488)
            strValue2 = SnmpClient.GetMIBValue(strIPAddress, strMib, strCommunity, iWaitTime)
            strMib = StringTable.ReadString(25549)
            strValue3 = SnmpClient.GetMIBValue(strIPAddress, strMib, strCommunity, iWaitTime)
            strMib = StringTable.ReadString(25618)
            strValue4 = SnmpClient.GetMIBValue(strIPAddress, strMib, strCommunity, iWaitTime)
            strMib = StringTable.ReadString(25687)
            strValue5 = SnmpClient.GetMIBValue(strIPAddress, strMib, strCommunity, iWaitTime)

            dictResults.Entry(StringTable.ReadString(5807)) = strValue1
            dictResults.Entry(StringTable.ReadString(25756)) = strValue2
            dictResults.Entry(StringTable.ReadString(5840)) = strValue3
            dictResults.Entry(StringTable.ReadString(5875)) = strValue4
            dictResults.Entry(StringTable.ReadString(5906)) = strValue5

            If Not String.IsNullOrEmpty(strValue1) AndAlso
                    Not String.IsNullOrEmpty(strValue4) AndAlso
                    Not String.IsNullOrEmpty(strValue2) Then
                ' The sum is added only when all three inputs are non-empty. For example, values
                ' "10", "3" and "5" in positions 1, 4 and 2 give "18".
                dictResults.Entry(strPrefix & StringTable.ReadString(107)) = CStr(Support.TextHelper.ParseInt(strValue1) + Support.TextHelper.ParseInt(strValue4) + Support.TextHelper.ParseInt(strValue2))
            End If

            If Not String.IsNullOrEmpty(strValue3) AndAlso
                    Not String.IsNullOrEmpty(strValue5) Then
                ' Second derived sum, from values 3 and 5, under the same non-empty rule.
                dictResults.Entry(strPrefix & StringTable.ReadString(134)) = CStr(Support.TextHelper.ParseInt(strValue3) + Support.TextHelper.ParseInt(strValue5))
            End If

            strMib = StringTable.ReadString(10598)
            ' Unlike the five values above, this reading is stored after ParseInt and CStr, not as
            ' raw text.
            dictResults.Entry(StringTable.ReadString(5696)) = CStr(Support.TextHelper.ParseInt(SnmpClient.GetMIBValue(strIPAddress, strMib, strCommunity, iWaitTime)))

            For Each kvp As KeyValuePair(Of String, String) In dictResults
                If kvp.Value <> "" Then
                    ' Entries that are empty or equal to the marker string are left out of the
                    ' output.
                    If kvp.Value <> StringTable.ReadString(11121) Then
                        ' Each kept pair is appended as key, separator, value, terminator, all
                        ' from the table.
                        strResult = strResult & kvp.Key & StringTable.ReadString(4609) & kvp.Value & StringTable.ReadString(4647)
                    End If
                End If
            Next
        Catch ex As Exception
        End Try

        Return strResult
    End Function

    '-----------------------------------------------------------
    ' read a value from the device, or the stored one if empty
    '-----------------------------------------------------------
    Private Function ReadOidValue(ByVal strIPAddress As String,
                                  ByRef strCommunity As String,
                                  ByRef iWaitTime As Integer) As String

        Dim strResults As String = ""

        Try
            strResults = SnmpClient.GetMIBValue(strIPAddress, StringTable.ReadString(14796), strCommunity, iWaitTime)
            If strResults <> "" Then
                ' Swaps one table string for another in the device reply.
                strResults = strResults.Replace(StringTable.ReadString(28063), StringTable.ReadString(77))
            End If

            If strResults.Trim = "" Then
                ' On a blank reply, strResults is handed to the fallback reader and is used only
                ' if that call sets it.
                _formatter.ReadFallbackValue(strIPAddress, strResults)
                If strResults <> "" Then
                    ' The same swap is applied to the fallback value, so both sources return text
                    ' in the same form.
                    strResults = strResults.Replace(StringTable.ReadString(28063), StringTable.ReadString(77))
                End If
            End If
        Catch ex As Exception
        End Try

        ' Errors are swallowed, and whatever strResults held at that point is returned.
        Return strResults
    End Function

End Class
