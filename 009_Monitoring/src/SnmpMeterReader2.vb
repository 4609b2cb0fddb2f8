''' <summary>
''' Reads two values from an SNMP agent by first learning a target index, then searching a table OID
''' for the row carrying that index and reusing that row's OID suffix on further OIDs. The
''' constructor fetches targetIndex and then calls ReadCombinedValue and ReadSingleValue. Both rely
''' on FindIndex and on the ip, port and retry fields, so those assignments must stay ahead of the
''' calls. A non-empty result is added to ResultCache under its own string key; an empty one, from a
''' failed lookup or a caught exception, is skipped.
''' </summary>
Friend Class SnmpMeterReader2
    Inherits SnmpScanner

    Private ip As String
    Private port As String
    Private retryCount As Integer
    Private snmpr As ISnmpClient
    Private targetIndex As Integer

    Public Sub New(ipAddress As String, snmpPort As String, retries As Integer, ByRef snmp As ISnmpClient)
        MyBase.New(snmp)
        ip = ipAddress
        port = snmpPort
        retryCount = retries
        snmpr = snmp

        ' If the reply does not convert to Integer, CInt throws, and with no handler here
        ' construction fails.
        targetIndex = CInt(snmp.GetMIBValue(ipAddress, StringTable.ReadString(10598), snmpPort, retries, CBool(EmbeddedResource.ReadInt32(23636)), CBool(EmbeddedResource.ReadInt32(23640)), CBool(EmbeddedResource.ReadInt32(23644)), CBool(EmbeddedResource.ReadInt32(23648))))

        Dim combinedValue As String = ReadCombinedValue()
        If Not String.IsNullOrEmpty(combinedValue) Then
            ResultCache.Add(StringTable.ReadString(74548), combinedValue)
        End If

        Dim singleValue As String = ReadSingleValue()
        If Not String.IsNullOrEmpty(singleValue) Then
            ResultCache.Add(StringTable.ReadString(74567), singleValue)
        End If
    End Sub

    ''' <summary>
    ''' Parses the reply element a resource count from the end, after splitting on one resource
    ''' character. On a match with targetIndex, it returns the index and passes back through
    ''' indexSuffix the matching element from the end of the OID, split on another character. The
    ''' value after the loop is a resource sentinel that callers compare against their threshold.
    ''' </summary>
    Private Function FindIndex(baseOid As String, ByRef indexSuffix As String) As Integer
        Dim oid As String = baseOid
        While oid.Contains(baseOid)
            Dim value As String = SnmpClient.GetMIBValue(ip, oid, port, retryCount, CBool(EmbeddedResource.ReadInt32(23528)), CBool(EmbeddedResource.ReadInt32(23532)), CBool(EmbeddedResource.ReadInt32(23536)), CBool(EmbeddedResource.ReadInt32(23540)))
            Dim valueSeparators(EmbeddedResource.ReadInt32(23544) - 1) As Char
            valueSeparators(EmbeddedResource.ReadInt32(23548)) = ChrW(EmbeddedResource.ReadInt32(23552))
            ' A null reply, or one with too few parts for the lookup below, throws; both callers
            ' catch this and return an empty string.
            Dim valueParts As New List(Of String)(value.Split(valueSeparators))
            Dim index As Integer
            If Integer.TryParse(valueParts(valueParts.Count - EmbeddedResource.ReadInt32(23556)), index) Then
                If index = targetIndex Then
                    Dim oidSeparators(EmbeddedResource.ReadInt32(23560) - 1) As Char
                    oidSeparators(EmbeddedResource.ReadInt32(23564)) = ChrW(EmbeddedResource.ReadInt32(23568))
                    Dim oidParts As New List(Of String)(oid.Split(oidSeparators))
                    indexSuffix = oidParts(oidParts.Count - EmbeddedResource.ReadInt32(23572))
                    Return index
                End If
            End If
        End While
        Return EmbeddedResource.ReadInt32(23576)
    End Function

    Private Function ReadCombinedValue() As String
        Try
            Dim indexSuffix As String = ""
            Dim index As Integer = FindIndex(StringTable.ReadString(74234), indexSuffix)
            Dim secondValue As String = ""
            If index > EmbeddedResource.ReadInt32(23580) Then
                Dim firstValue As String = SnmpClient.GetMIBValue(ip, StringTable.ReadString(74295) & indexSuffix, port, retryCount, CBool(EmbeddedResource.ReadInt32(23584)), CBool(EmbeddedResource.ReadInt32(23588)), CBool(EmbeddedResource.ReadInt32(23592)), CBool(EmbeddedResource.ReadInt32(23596)))
                secondValue = SnmpClient.GetMIBValue(ip, StringTable.ReadString(74358) & indexSuffix, port, retryCount, CBool(EmbeddedResource.ReadInt32(23600)), CBool(EmbeddedResource.ReadInt32(23604)), CBool(EmbeddedResource.ReadInt32(23608)), CBool(EmbeddedResource.ReadInt32(23612)))
                ' Both reads share the suffix FindIndex found, so the two halves come from the
                ' same table row and are joined with a table separator.
                Return firstValue & StringTable.ReadString(74421) & secondValue
            End If
        Catch ex As Exception
        End Try
        ' Reached on a failed lookup or any caught exception; the constructor treats the empty
        ' string as no value.
        Return ""
    End Function

    Private Function ReadSingleValue() As String
        Try
            Dim indexSuffix As String = ""
            Dim index As Integer = FindIndex(StringTable.ReadString(74424), indexSuffix)
            Dim value As String = ""
            ' An index at or below the threshold leaves value empty, so the constructor caches
            ' nothing for it.
            If index > EmbeddedResource.ReadInt32(23616) Then
                value = SnmpClient.GetMIBValue(ip, StringTable.ReadString(74485) & indexSuffix, port, retryCount, CBool(EmbeddedResource.ReadInt32(23620)), CBool(EmbeddedResource.ReadInt32(23624)), CBool(EmbeddedResource.ReadInt32(23628)), CBool(EmbeddedResource.ReadInt32(23632)))
            End If
            Return value
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
