' Reads printer and device values over SNMP through the shared SnmpClient and flattens them into
' comma-separated strings. In these strings every field ends with a comma. BuildInterfaceReport
' walks one column of the printer supplies table and joins rows from three other columns to each
' entry by index suffix. The other builders read a single table or the system description in the
' same way. Most methods catch exceptions and return an empty string or False instead of a partial
' result.
#Region "Imports"
Imports IXMEBEX.Fallback.PELRARIO.Common.ScanData
Imports IXMEBEX.Fallback.PELRARIO.Common
#End Region
Partial Friend Class SnmpValueReader2

#Region "Private Attributes"
#End Region

#Region "Private Methods"
  Private Function FormatEntries(ByVal host As String, ByVal community As String, ByVal port As Integer) As String
    Dim ret As String = ""
    Try
      ' Each cache entry adds ",key,value,", so the result starts with a comma and has a doubled
      ' comma between pairs.
      For Each co As KeyValuePair(Of String, String) In New ErrorStatusReader(host, community, port, SnmpClient).ResultCache
        ret = ret & "," & co.Key & "," & co.Value & ","
      Next
    Catch
      ret = ""
    End Try
    Return ret
  End Function
  Private Function IsSupportedDevice(ByVal deviceKey As String, ByVal description As String) As Boolean
    Dim ret As Boolean = False

    Try
      ' Only the first case upper-cases its constant; the other cases compare against the constant
      ' exactly as written. A null key or description throws, and the catch turns that into False.
      Select Case deviceKey.Trim.ToUpper
        Case IXMEBEX3.EdgeConst.CMark00171.ToUpper
          ' Because `Or` does not short-circuit, all three Contains checks always run.
          If description.ToUpper.Contains(IXMEBEX3.EdgeConst.CMark00172.ToUpper) Or description.ToUpper.Contains(IXMEBEX3.EdgeConst.CMark00173.ToUpper) Or description.ToUpper.Contains(IXMEBEX3.EdgeConst.CMark00174.ToUpper) Then
            ret = True
          End If

        Case IXMEBEX3.EdgeConst.CMark00179
          If description.ToUpper.Contains(IXMEBEX3.EdgeConst.CMark00177) Then
            ret = True
          End If
        Case IXMEBEX3.EdgeConst.CMark00176
          If description.ToUpper.Contains(IXMEBEX3.EdgeConst.CMark00175) Then
            ret = True
          End If
      End Select
    Catch
      ret = False

    End Try
    Return ret
  End Function


  Private Function BuildTableRows(ByVal ipAddress As String, ByVal model As String, ByVal timeout As Integer) As String
    Dim res1 As IXMEBEX.Fallback.PELRARIO.Common.ScanData.MibResults
    Dim ret As String = ""

    'get system descriptor
    Try
      res1 = SnmpClient.GetBulk("1.3.6.1.2.1.1.1.0")
      For Each vb In res1
        Dim tempval1 As String = vb.ReturnedValue
        If tempval1 Is Nothing Then
          tempval1 = String.Empty
        End If
        ' A value is expected as "description|oid". For example, "Laser|1.2.3" appends
        ' "Laser,1.2.3,", and commas inside the description become semicolons.
        Dim valueParts As String() = tempval1.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)

        If valueParts.Length > 1 Then
          Dim desc1 As String = valueParts(0)
          Dim oid1 As String = valueParts(1)
          If oid1.Trim <> "" Then
            ret = ret & desc1.Replace(",", ";") & "," & oid1 & ","
          End If
        Else
          ' A value with no separator drops the rows already built, not just the current one.
          Return ""
        End If


      Next
    Catch aa As Exception
      ret = ""
    End Try

    Return ret

  End Function

  Private Function ParseHexValues(ByVal community As String) As String
    Dim ret As String = String.Empty
    Dim res5 As IXMEBEX.Fallback.PELRARIO.Common.ScanData.MibResults
    ' This method has no Try block, so failures from GetBulk or the parser reach the caller.
    res5 = SnmpClient.GetBulk("1.3.6.1.2.1.43.11.1.1.6.1", community)
    For Each vb In res5
      If vb.ValueState = PFValueState.Enum.NoError Then
        Dim pofunout As New KeyValuePair(Of String, Single)
        If vb.HexValue IsNot Nothing Then
          ' Only values that parse are added, as "key,value,". The Single is formatted with
          ' ToString under the current culture.
          If Support.HexValueParser.TryParse("1.3.6.1.2.1.43.11.1.1.6.1", vb.OidString, vb.HexValue, pofunout) Then
            ret = ret & pofunout.Key & "," & pofunout.Value.ToString & ","
          End If

        End If
      End If
    Next
    Return ret
  End Function

#End Region

#Region "Public Methods"
  ''' <summary>
  ''' purpose: This is to map the consumables mibs to the outputs
  ''' </summary>
  Public Function BuildInterfaceReport(ByVal ipAddress As String, ByVal deviceName As String, ByVal model As String, ByVal timeout As Integer) As String
    Dim res1 As MibResults
    Dim res2 As MibResults
    Dim res3 As MibResults
    Dim res4 As MibResults

    Dim ret As String = ""
    Try
      res1 = SnmpClient.GetBulk("1.3.6.1.2.1.43.11.1.1.6.1")
      res2 = SnmpClient.GetBulk("1.3.6.1.2.1.43.11.1.1.8.1")
      res3 = SnmpClient.GetBulk("1.3.6.1.2.1.43.12.1.1.4.1")
      res4 = SnmpClient.GetBulk("1.3.6.1.2.1.43.11.1.1.3.1")
      For Each vb In res1
        ' Removing the column prefix leaves the row index suffix. For example, an OID ending in
        ' "6.1.3" leaves ".3", which selects the same row in res2, res3 and res4.
        Dim keystring As String = vb.OidString.Replace("1.3.6.1.2.1.43.11.1.1.6.1", "")
        Dim tempval1 As String = vb.ReturnedValue
        If tempval1 Is Nothing Then
          tempval1 = String.Empty
        End If
        Dim descstring As String = tempval1
        Dim tempval2 As String = res2.ValueIfPresent("1.3.6.1.2.1.43.11.1.1.8.1" & keystring, String.Empty)
        Dim partstring As String = res3.ValueIfPresent("1.3.6.1.2.1.43.12.1.1.4.1" & keystring, String.Empty)
        'If partstring is empty or lack should get the % used value from host
        If partstring.Trim = "" Then
          ' The fallback order is the res3 value, then the res4 value, then "Ok".
          partstring = res4.ValueIfPresent("1.3.6.1.2.1.43.11.1.1.3.1" & keystring, String.Empty)
        End If
        If partstring.Trim = "" Then
          partstring = "Ok"
        End If

        ' Each row writes four fields. The second field holds the index suffix only when
        ' partstring is "OK" in any case; otherwise it is empty.
        ret = ret & descstring.Replace(",", ";") & "," & If(partstring.ToUpper.Trim = "OK", keystring, "") & "," & Support.TextHelper.CleanValue(tempval2) & "," & Support.TextHelper.CleanValue(descstring) & ","
      Next
    Catch
      ret = ""

    End Try
    Return ret
  End Function

#End Region
End Class
