' Fills the inherited ResultCache with readings for one SNMP device, keyed by name strings, and
' then derives sum entries from them. The constructor first stores four scalar readings fetched
' one OID at a time, then calls OIDInFixed to walk two parallel tables, turning each numeric code
' in the first table into a name through GetPrinterPortResult and storing the paired value from
' the second table. Table rows are added only when their name is absent, so scalar readings win
' over table rows for the same name, and earlier rows win over later ones. AccumulateResult1 runs
' last so its sums see what the table walk stored.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Friend Class SnmpDeviceScan
    Inherits SnmpScanner

    ''' <summary>
    ''' Starts from an embedded flag and is then replaced by the result of OIDInFixed, so it ends
    ''' True only when both table reads finished without an exception; if a scalar read throws
    ''' first, the embedded flag value stays.
    ''' </summary>
    Public IsEnabled As Boolean

    ''' <summary>
    ''' The IP, port and version are passed to each scalar GetMIBValue call, and the same client
    ''' instance is given to the base class and used for both the scalar and the table reads.
    ''' </summary>
    Sub New(ByVal FallbackIP As String, ByVal FallbackPort As String, ByVal FallbackSnmpVersion As Integer, ByRef FixedSnmp As ISnmpClient)
        MyBase.New(FixedSnmp)
        'Note to support rare V1 SNMP versions in rare customer sites,  instead of updating MIBS with table values, we try getting the scalar '
        'values for a model

        IsEnabled = EmbeddedResource.ReadInt32(30288) <> 0


        ' Every step below shares this one Try with an empty Catch, so the first exception
        ' silently skips all later steps: a failed scalar read leaves the table walk and both sums
        ' undone.
        Try
            ' Each scalar read takes its four boolean options from consecutive embedded values.
            ' These Add calls come before the table walk, so their names are already present when
            ' OIDInFixed checks ContainsKey, and table rows for the same names are dropped.
            ResultCache.Add(StringTable.ReadString(88), FixedSnmp.GetMIBValue(FallbackIP, StringTable.ReadString(100117), FallbackPort, FallbackSnmpVersion, EmbeddedResource.ReadInt32(30292) <> 0, EmbeddedResource.ReadInt32(30296) <> 0, EmbeddedResource.ReadInt32(30300) <> 0, EmbeddedResource.ReadInt32(30304) <> 0))
            ResultCache.Add(StringTable.ReadString(44557), FixedSnmp.GetMIBValue(FallbackIP, StringTable.ReadString(100178), FallbackPort, FallbackSnmpVersion, EmbeddedResource.ReadInt32(30308) <> 0, EmbeddedResource.ReadInt32(30312) <> 0, EmbeddedResource.ReadInt32(30316) <> 0, EmbeddedResource.ReadInt32(30320) <> 0))
            ResultCache.Add(StringTable.ReadString(49053), FixedSnmp.GetMIBValue(FallbackIP, StringTable.ReadString(25488), FallbackPort, FallbackSnmpVersion, EmbeddedResource.ReadInt32(30324) <> 0, EmbeddedResource.ReadInt32(30328) <> 0, EmbeddedResource.ReadInt32(30332) <> 0, EmbeddedResource.ReadInt32(30336) <> 0))
            ResultCache.Add(StringTable.ReadString(49070), FixedSnmp.GetMIBValue(FallbackIP, StringTable.ReadString(100239), FallbackPort, FallbackSnmpVersion, EmbeddedResource.ReadInt32(30340) <> 0, EmbeddedResource.ReadInt32(30344) <> 0, EmbeddedResource.ReadInt32(30348) <> 0, EmbeddedResource.ReadInt32(30352) <> 0))

            ' Overwrites the embedded flag read above; OIDInFixed yields False when its table
            ' reads throw.
            IsEnabled = OIDInFixed(FallbackIP, FallbackPort, FallbackSnmpVersion, FixedSnmp)

            ' Must follow OIDInFixed because the summed names are among those the table walk
            ' stores. The first argument is the key that receives the sum, and the rest are its
            ' parts.
            AccumulateResult1(StringTable.ReadString(107), StringTable.ReadString(27833), StringTable.ReadString(27814), StringTable.ReadString(27799), StringTable.ReadString(99942))
            ' Same rule with five parts. A part missing from the cache adds nothing, so the sum
            ' covers only the parts that were reported.
            AccumulateResult1(StringTable.ReadString(134), StringTable.ReadString(71603), StringTable.ReadString(98894), StringTable.ReadString(98849), StringTable.ReadString(98775), StringTable.ReadString(98822))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds the cached values of the named parts to an embedded start value s. It stores the total
    ''' under x1 only when the total exceeds an embedded threshold. For example, with two parts
    ''' present whose values TextHelper converts to 3 and 5, the total is s + 8.
    ''' </summary>
    Private Sub AccumulateResult1(ByVal x1 As String, ByVal ParamArray y1y() As String)
        Dim total As Integer = EmbeddedResource.ReadInt32(30200)
        For Each ty In y1y
            If ResultCache.ContainsKey(ty) Then
                total += Support.TextHelper.DirtyIntegerConversion(ResultCache(ty))
            End If
        Next
        ' Below or at the threshold nothing is written, so any x1 entry stored earlier keeps its
        ' old value.
        If total > EmbeddedResource.ReadInt32(30212) Then
            ' Unlike the constructor's Add calls, this path overwrites, so a sum replaces any
            ' earlier value under x1.
            If ResultCache.ContainsKey(x1) Then
                ResultCache(x1) = total.ToString
            Else
                ResultCache.Add(x1, total.ToString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads two tables with bulk requests and pairs their rows by the index that follows each
    ''' table's base OID. It returns True once every row has been handled; if a read or lookup
    ''' throws, it prints the message and returns False.
    ''' </summary>
    Private Function OIDInFixed(FallbackIP As String, ByVal Fallbackport As String, ByVal FallbackSnmpVersion As Integer, ByRef FixedSnmp As ISnmpClient) As Boolean

        Try

            ' Obtain the Alt 1 MIB Results and Alt 2 MIB Results
            Dim AltMibResults As IXMEBEX.Fallback.PELRARIO.Common.ScanData.MibResults = FixedSnmp.GetBulk(StringTable.ReadString(98645), StringTable.ReadString(64), EmbeddedResource.ReadInt32(30216) <> 0)
            ' Both walks use the same second argument and differ only in base OID and flag; the
            ' first table supplies the codes and the second supplies the stored values.
            Dim Alt2MibResults As IXMEBEX.Fallback.PELRARIO.Common.ScanData.MibResults = FixedSnmp.GetBulk(StringTable.ReadString(98710), StringTable.ReadString(64), EmbeddedResource.ReadInt32(30220) <> 0)

            For Each item As IXMEBEX.Fallback.PELRARIO.Common.ScanData.MibResult In AltMibResults
                ' Removing the first base OID leaves the row index. For example, a row at base &
                ' ".3" leaves ".3", which is appended to the second base to find the paired row.
                ' Replace removes every occurrence of the base, not only the leading one.
                Dim OID1 As String = item.OidString.Replace(StringTable.ReadString(98645), "")
                ' A row with no partner in the second table pairs with an empty string, which is
                ' still stored below.
                Dim Alt2MibValue As String = Alt2MibResults.ValueIfPresent(StringTable.ReadString(98710) & OID1, String.Empty)

                ' A null value becomes empty. A row whose code is empty or non-numeric is skipped,
                ' and the remaining rows are still read.
                Dim sData As String = If(item.ReturnedValue, String.Empty)

                Dim PrinterPort As Integer
                Try
                    ' CInt accepts numeric text and rounds fractional text rather than failing, so
                    ' "7.6" becomes 8. Text such as "abc" or "" throws, and that row is skipped.
                    PrinterPort = CInt(sData)
                Catch
                    Continue For
                End Try

                Dim ResultStringResult As String = Me.GetPrinterPortResult(PrinterPort)

                ' Codes with no mapping come back empty, and this check keeps them out of the
                ' cache.
                If ResultStringResult.Trim <> "" Then
                    ' Keeps the first value for each name. Scalar entries from the constructor,
                    ' and earlier rows whose code maps to the same name, are never overwritten.
                    If Not ResultCache.ContainsKey(ResultStringResult) Then
                        ResultCache(ResultStringResult) = Alt2MibValue
                    End If
                End If
            Next
            ' Reached only after the whole loop; an exception in either GetBulk call or in the
            ' loop goes to the Catch instead.
            Return True

        Catch ex As System.Exception
            ' The message is written without a newline, and the function then reaches its end with
            ' no Return, which in VB yields False for a Boolean function.
            System.Console.Write(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the Printer Port string
    ''' </summary>
    ''' <param name="IntPrinterPortVal">The port value.</param>
    ''' <returns>Text of port.</returns>
    Private Function GetPrinterPortResult(ByVal IntPrinterPortVal As Integer) As String

        ' Returned unchanged when the code matches no case.
        Dim PrinterPort As String = ""

        ' Labels are embedded base values plus fixed offsets, compared in order, and the first
        ' equal label wins. Several codes share one name; for example, offsets 5 and 20 from one
        ' base and offset 1 from another all give the same string.
        Select Case IntPrinterPortVal
            ' Each label reads its base again on every call; if two base-plus-offset labels
            ' coincide, only the earlier case can be reached.
            Case EmbeddedResource.ReadInt32(30236)
                PrinterPort = StringTable.ReadString(88)
            Case EmbeddedResource.ReadInt32(30240)
                PrinterPort = StringTable.ReadString(49070)
            Case EmbeddedResource.ReadInt32(30240) + 1
                PrinterPort = StringTable.ReadString(27833)
            Case EmbeddedResource.ReadInt32(30240) + 2
                PrinterPort = StringTable.ReadString(98775)
            Case EmbeddedResource.ReadInt32(30240) + 3
                PrinterPort = StringTable.ReadString(71603)
            Case EmbeddedResource.ReadInt32(30244)
                PrinterPort = StringTable.ReadString(49053)
            Case EmbeddedResource.ReadInt32(30244) + 1
                PrinterPort = StringTable.ReadString(27799)
            Case EmbeddedResource.ReadInt32(30244) + 2
                PrinterPort = StringTable.ReadString(98822)
            Case EmbeddedResource.ReadInt32(30248)
                PrinterPort = StringTable.ReadString(44557)
            Case EmbeddedResource.ReadInt32(30248) + 1
                PrinterPort = StringTable.ReadString(27814)
            Case EmbeddedResource.ReadInt32(30248) + 2
                PrinterPort = StringTable.ReadString(98849)
            Case EmbeddedResource.ReadInt32(30248) + 3
                PrinterPort = StringTable.ReadString(98894)
            Case EmbeddedResource.ReadInt32(30252)
                PrinterPort = StringTable.ReadString(27893)
            Case EmbeddedResource.ReadInt32(30252) + 1
                PrinterPort = StringTable.ReadString(98925)
            Case EmbeddedResource.ReadInt32(30252) + 2
                PrinterPort = StringTable.ReadString(98956)
            Case EmbeddedResource.ReadInt32(30252) + 3
                PrinterPort = StringTable.ReadString(98991)
            Case EmbeddedResource.ReadInt32(30252) + 4
                PrinterPort = StringTable.ReadString(27382)
            Case EmbeddedResource.ReadInt32(30252) + 5
                PrinterPort = StringTable.ReadString(27833)
            Case EmbeddedResource.ReadInt32(30252) + 6
                PrinterPort = StringTable.ReadString(27271)
            Case EmbeddedResource.ReadInt32(30252) + 7
                PrinterPort = StringTable.ReadString(27814)
            Case EmbeddedResource.ReadInt32(30252) + 8
                PrinterPort = StringTable.ReadString(99024)
            Case EmbeddedResource.ReadInt32(30252) + 9
                PrinterPort = StringTable.ReadString(99061)
            Case EmbeddedResource.ReadInt32(30252) + 10
                PrinterPort = StringTable.ReadString(99096)
            Case EmbeddedResource.ReadInt32(30252) + 11
                PrinterPort = StringTable.ReadString(99135)
            Case EmbeddedResource.ReadInt32(30252) + 12
                PrinterPort = StringTable.ReadString(98894)
            Case EmbeddedResource.ReadInt32(30252) + 13
                PrinterPort = StringTable.ReadString(99196)
            Case EmbeddedResource.ReadInt32(30252) + 14
                PrinterPort = StringTable.ReadString(99243)
            Case EmbeddedResource.ReadInt32(30252) + 20
                PrinterPort = StringTable.ReadString(27833)
            Case EmbeddedResource.ReadInt32(30252) + 21
                PrinterPort = StringTable.ReadString(99284)
            Case EmbeddedResource.ReadInt32(30252) + 22
                PrinterPort = StringTable.ReadString(99317)
            Case EmbeddedResource.ReadInt32(30252) + 23
                PrinterPort = StringTable.ReadString(71603)
            Case EmbeddedResource.ReadInt32(30252) + 30
                PrinterPort = StringTable.ReadString(27799)
            Case EmbeddedResource.ReadInt32(30252) + 31
                PrinterPort = StringTable.ReadString(98822)
            Case EmbeddedResource.ReadInt32(30252) + 40
                PrinterPort = StringTable.ReadString(27814)
            Case EmbeddedResource.ReadInt32(30252) + 41
                PrinterPort = StringTable.ReadString(98849)
            Case EmbeddedResource.ReadInt32(30252) + 42
                PrinterPort = StringTable.ReadString(98894)
            Case EmbeddedResource.ReadInt32(30252) + 50
                PrinterPort = StringTable.ReadString(99348)
            Case EmbeddedResource.ReadInt32(30252) + 51
                PrinterPort = StringTable.ReadString(99383)
            Case EmbeddedResource.ReadInt32(30252) + 52
                PrinterPort = StringTable.ReadString(99430)
            Case EmbeddedResource.ReadInt32(30252) + 53
                PrinterPort = StringTable.ReadString(99475)
            Case EmbeddedResource.ReadInt32(30256)
                PrinterPort = StringTable.ReadString(99522)
            Case EmbeddedResource.ReadInt32(30256) + 1
                PrinterPort = StringTable.ReadString(65914)
            Case EmbeddedResource.ReadInt32(30256) + 2
                PrinterPort = StringTable.ReadString(99533)
            Case EmbeddedResource.ReadInt32(30256) + 3
                PrinterPort = StringTable.ReadString(99548)
            Case EmbeddedResource.ReadInt32(30264)
                PrinterPort = StringTable.ReadString(99636)
            Case EmbeddedResource.ReadInt32(30268)
                PrinterPort = StringTable.ReadString(99667)
            Case EmbeddedResource.ReadInt32(30272)
                PrinterPort = StringTable.ReadString(99696)
            Case EmbeddedResource.ReadInt32(30272) + 1
                PrinterPort = StringTable.ReadString(99729)
            Case EmbeddedResource.ReadInt32(30272) + 2
                PrinterPort = StringTable.ReadString(99762)
            Case EmbeddedResource.ReadInt32(30276)
                PrinterPort = StringTable.ReadString(35209)
            Case EmbeddedResource.ReadInt32(30276) + 1
                PrinterPort = StringTable.ReadString(99557)
            ' This label has no assignment, so the code returns the empty default and OIDInFixed
            ' drops its rows.
            Case EmbeddedResource.ReadInt32(30276) + 2
            Case EmbeddedResource.ReadInt32(30276) + 3
                PrinterPort = StringTable.ReadString(99576)
            Case EmbeddedResource.ReadInt32(30276) + 4
                PrinterPort = StringTable.ReadString(99607)
            Case EmbeddedResource.ReadInt32(30280)
                PrinterPort = StringTable.ReadString(99795)
            Case EmbeddedResource.ReadInt32(30280) + 1
                PrinterPort = StringTable.ReadString(99822)
            Case EmbeddedResource.ReadInt32(30280) + 2
                PrinterPort = StringTable.ReadString(99855)
            Case EmbeddedResource.ReadInt32(30280) + 3
                PrinterPort = StringTable.ReadString(99882)
            Case EmbeddedResource.ReadInt32(30280) + 4
                PrinterPort = StringTable.ReadString(99913)
            Case EmbeddedResource.ReadInt32(30280) + 5
                PrinterPort = StringTable.ReadString(99942)
            Case EmbeddedResource.ReadInt32(30280) + 6
                PrinterPort = StringTable.ReadString(99987)
            Case EmbeddedResource.ReadInt32(30284)
                PrinterPort = StringTable.ReadString(100018)
            Case EmbeddedResource.ReadInt32(30284) + 1
                PrinterPort = StringTable.ReadString(100051)
            Case EmbeddedResource.ReadInt32(30284) + 2
                PrinterPort = StringTable.ReadString(100084)
        End Select

        Return PrinterPort
    End Function

End Class
