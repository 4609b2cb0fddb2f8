Partial Friend Class SnmpValueReader2
    Implements IDisposable

    ''' <summary>
    ''' Fills the nine ByRef counters for one device and reports nothing back. An exception
    ''' anywhere ends in the Catch, which blanks every counter except totalCount and monoCount.
    ''' Those two keep whatever they held when the throw happened.
    ''' </summary>
    Public Sub ReadPrinterCounters(ByVal ipAddress As String, ByVal vendor As String, ByVal model As String, ByVal printerType As String, ByRef totalCount As String, ByRef monoCount As String, ByRef colorCount As String, ByRef monoPrintCount As String, ByRef colorPrintCount As String, ByRef monoCopyCount As String, ByRef colorCopyCount As String, ByRef faxCount As String, ByRef extraCount As String, ByVal community As String, ByVal snmpVersion As Integer)
        Try
            Dim co_lowerlimit$ = ""
            Dim co_upper$ = ""
            Dim co_lowerlimitOID$ = ""
            Dim co_upperlimit$ = ""
            Dim co_upperlimitOID$ = ""
            Dim co_printed$ = ""
            Dim co_printedOID$ = ""
            Dim co_fax$ = ""
            Dim ret$ = ""
            Dim ret2$ = ""
            Dim ret3$ = ""
            Dim ret4$ = ""
            Dim ret5$ = ""
            Dim ret6$ = ""
            Dim ret7$ = ""
            Dim ret8$ = ""
            ' pSR is used only as the last argument to _formatter.ReadCounters in the colour
            ' fallback.
            Dim pSR As Long = EmbeddedResource.ReadInt32(4804)
            ' isDoubleSidedFeeder comes from an Integer converted to Boolean, so any nonzero
            ' value means True. It decides whether colour counters are read and how monoCount
            ' is derived at the end.
            Dim isDoubleSidedFeeder As Boolean
            If printerType.Trim.ToUpper = StringTable.ReadString(13138) Then
                isDoubleSidedFeeder = EmbeddedResource.ReadInt32(4812)
            Else
                isDoubleSidedFeeder = EmbeddedResource.ReadInt32(4816)
            End If

            ' Blanking first means values the caller passed in never survive into the result.
            totalCount = ""
            monoCount = ""
            colorCount = ""
            monoPrintCount = ""
            colorPrintCount = ""
            monoCopyCount = ""
            colorCopyCount = ""
            faxCount = ""
            extraCount = ""
            ' The generic total is read before any vendor logic. Vendor branches replace it
            ' only with a value above their threshold, so a weak vendor-specific reading never
            ' hides a good generic one.
            totalCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(10598), community, snmpVersion, EmbeddedResource.ReadInt32(4820) <> 0, EmbeddedResource.ReadInt32(4824) <> 0, EmbeddedResource.ReadInt32(4828) <> 0, EmbeddedResource.ReadInt32(4832) <> 0).Trim

            ' And/Or do not short-circuit here, so model and vendor are both evaluated and
            ' must not be Nothing.
            If vendor = StringTable.ReadString(10763) And (model.ToUpper.IndexOf(StringTable.ReadString(15034)) > EmbeddedResource.ReadInt32(4844) Or vendor.ToUpper.IndexOf(StringTable.ReadString(15034)) > EmbeddedResource.ReadInt32(4848)) Then
                vendor = StringTable.ReadString(15034)
            End If

            If vendor = StringTable.ReadString(10768) And model.ToUpper.IndexOf(StringTable.ReadString(15449)) > EmbeddedResource.ReadInt32(4860) Then
                vendor = StringTable.ReadString(15449)
            End If

            If vendor = StringTable.ReadString(13186) And model.ToUpper.IndexOf(StringTable.ReadString(4293)) > EmbeddedResource.ReadInt32(4872) Then
                vendor = StringTable.ReadString(4293)
            End If

            If vendor.Trim.ToUpper = StringTable.ReadString(11124) AndAlso model.Trim.ToUpper.StartsWith(StringTable.ReadString(12527)) Then
                vendor = StringTable.ReadString(15458)
            End If

            If vendor.Trim.ToUpper = StringTable.ReadString(11124) AndAlso model.Trim.ToUpper.StartsWith(StringTable.ReadString(12527)) Then
                vendor = StringTable.ReadString(15458)
            End If

            ' The vendor rewrites run in order, and each one sees the vendor left by the ones
            ' before it. This feature flag overrides whatever was detected, and the next rule
            ' must stay after it so it can refine the forced vendor by model.
            If Config.Features.Contains(StringTable.ReadString(15471)) Then
                vendor = StringTable.ReadString(4587)
            End If

            If vendor = StringTable.ReadString(4587) And model.ToUpper.Contains(StringTable.ReadString(12527)) Then
                vendor = StringTable.ReadString(12527)
            End If

            ' The exception lists are matched against the trimmed model as a whole string, not
            ' a substring. A listed model is moved to a different counter set.
            If vendor = StringTable.ReadString(4594) And SnmpValueReader2.DeviceExceptions.ToshibaExceptions.Contains(model.Trim) Then
                vendor = StringTable.ReadString(4557)
            End If

            If vendor = StringTable.ReadString(13186) And SnmpValueReader2.DeviceExceptions.RicohExceptions.Contains(model.Trim) Then
                vendor = StringTable.ReadString(4557)
            End If

            ' The cases match the upper-cased, trimmed vendor. The earlier rewrites compare
            ' vendor as given, so a padded or lower-case vendor can skip them and still reach
            ' a case here.
            Select Case vendor.ToUpper.Trim
                ' These vendors blank every output, including the generic total read above, so
                ' the final derivation works only on empty values.
                Case StringTable.ReadString(10763), StringTable.ReadString(15034), StringTable.ReadString(4572), StringTable.ReadString(12527), StringTable.ReadString(13186), StringTable.ReadString(4557), StringTable.ReadString(11124), StringTable.ReadString(4587), StringTable.ReadString(3664), StringTable.ReadString(4353), StringTable.ReadString(4594), StringTable.ReadString(4293), StringTable.ReadString(15480), StringTable.ReadString(13240)
                    totalCount = ""
                    monoCount = ""
                    colorCount = ""
                    monoPrintCount = ""
                    colorPrintCount = ""
                    monoCopyCount = ""
                    colorCopyCount = ""
                    faxCount = ""
                    extraCount = ""

                ' Leaving here skips the mono derivation and the threshold blanking.
                ' totalCount keeps the raw generic read, untrimmed of low values, and every
                ' other counter stays empty.
                Case StringTable.ReadString(15458)
                    Exit Sub

                Case StringTable.ReadString(10768), StringTable.ReadString(10779)
                    If model.ToUpper.IndexOf(StringTable.ReadString(15487)) > EmbeddedResource.ReadInt32(5104) Then
                        co_upper = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15510), community, snmpVersion, EmbeddedResource.ReadInt32(5108) <> 0, EmbeddedResource.ReadInt32(5112) <> 0, EmbeddedResource.ReadInt32(5116) <> 0, EmbeddedResource.ReadInt32(5120) <> 0)
                        ' The model decides which OID group applies.
                        If Support.TextHelper.ToNumber(co_upper) > EmbeddedResource.ReadInt32(5124) Then totalCount = co_upper
                        monoCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15583), community, snmpVersion, EmbeddedResource.ReadInt32(5128) <> 0, EmbeddedResource.ReadInt32(5132) <> 0, EmbeddedResource.ReadInt32(5136) <> 0, EmbeddedResource.ReadInt32(5140) <> 0)
                        ' Low readings are replaced with the string table's sentinel value
                        ' instead of being left empty. The same sentinel is what the co_all
                        ' check below rejects.
                        If Support.TextHelper.ToNumber(monoCount) <= EmbeddedResource.ReadInt32(5144) Then monoCount = StringTable.ReadString(11121)
                        colorCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15658), community, snmpVersion, EmbeddedResource.ReadInt32(5148) <> 0, EmbeddedResource.ReadInt32(5152) <> 0, EmbeddedResource.ReadInt32(5156) <> 0, EmbeddedResource.ReadInt32(5160) <> 0)
                        If Support.TextHelper.ToNumber(colorCount) <= EmbeddedResource.ReadInt32(5164) Then colorCount = StringTable.ReadString(11121)
                    Else
                        If model.ToUpper.Contains(StringTable.ReadString(15733)) Then
                            co_upper = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15760), community, snmpVersion, EmbeddedResource.ReadInt32(5168) <> 0, EmbeddedResource.ReadInt32(5172) <> 0, EmbeddedResource.ReadInt32(5176) <> 0, EmbeddedResource.ReadInt32(5180) <> 0)
                            If Support.TextHelper.ToNumber(co_upper) > EmbeddedResource.ReadInt32(5184) Then totalCount = co_upper
                            monoCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15837), community, snmpVersion, EmbeddedResource.ReadInt32(5188) <> 0, EmbeddedResource.ReadInt32(5192) <> 0, EmbeddedResource.ReadInt32(5196) <> 0, EmbeddedResource.ReadInt32(5200) <> 0)
                            If Support.TextHelper.ToNumber(monoCount) <= EmbeddedResource.ReadInt32(5204) Then monoCount = StringTable.ReadString(11121)
                            colorCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15914), community, snmpVersion, EmbeddedResource.ReadInt32(5208) <> 0, EmbeddedResource.ReadInt32(5212) <> 0, EmbeddedResource.ReadInt32(5216) <> 0, EmbeddedResource.ReadInt32(5220) <> 0)
                            If Support.TextHelper.ToNumber(colorCount) <= EmbeddedResource.ReadInt32(5224) Then colorCount = StringTable.ReadString(11121)
                        Else
                            ' CollectTreeValues supplies the OID suffixes appended to one base
                            ' OID. ret is the total, ret2 mono, ret3 colour, ret4 mono copy,
                            ' ret5 colour copy, ret6 mono print, ret7 colour print and ret8
                            ' fax. A suffix left empty queries the bare base OID.
                            CollectTreeValues(ipAddress, ret, ret2, ret3, ret4, ret5, ret6, ret7, ret8, community, snmpVersion)
                            co_upper = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15991) & ret, community, snmpVersion, EmbeddedResource.ReadInt32(5228) <> 0, EmbeddedResource.ReadInt32(5232) <> 0, EmbeddedResource.ReadInt32(5236) <> 0, EmbeddedResource.ReadInt32(5240) <> 0)
                            If Support.TextHelper.ToNumber(co_upper) > EmbeddedResource.ReadInt32(5244) Then totalCount = co_upper
                            monoCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15991) & ret2, community, snmpVersion, EmbeddedResource.ReadInt32(5248) <> 0, EmbeddedResource.ReadInt32(5252) <> 0, EmbeddedResource.ReadInt32(5256) <> 0, EmbeddedResource.ReadInt32(5260) <> 0)
                            monoCopyCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15991) & ret4, community, snmpVersion, EmbeddedResource.ReadInt32(5264) <> 0, EmbeddedResource.ReadInt32(5268) <> 0, EmbeddedResource.ReadInt32(5272) <> 0, EmbeddedResource.ReadInt32(5276) <> 0)
                            monoPrintCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15991) & ret6, community, snmpVersion, EmbeddedResource.ReadInt32(5280) <> 0, EmbeddedResource.ReadInt32(5284) <> 0, EmbeddedResource.ReadInt32(5288) <> 0, EmbeddedResource.ReadInt32(5292) <> 0)
                            faxCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15991) & ret8, community, snmpVersion, EmbeddedResource.ReadInt32(5296) <> 0, EmbeddedResource.ReadInt32(5300) <> 0, EmbeddedResource.ReadInt32(5304) <> 0, EmbeddedResource.ReadInt32(5308) <> 0)
                            ' Colour counters are read only when isDoubleSidedFeeder is True.
                            ' Otherwise they stay empty.
                            If isDoubleSidedFeeder Then
                                colorCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15991) & ret3, community, snmpVersion, EmbeddedResource.ReadInt32(5312) <> 0, EmbeddedResource.ReadInt32(5316) <> 0, EmbeddedResource.ReadInt32(5320) <> 0, EmbeddedResource.ReadInt32(5324) <> 0)
                                colorCopyCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15991) & ret5, community, snmpVersion, EmbeddedResource.ReadInt32(5328) <> 0, EmbeddedResource.ReadInt32(5332) <> 0, EmbeddedResource.ReadInt32(5336) <> 0, EmbeddedResource.ReadInt32(5340) <> 0)
                                colorPrintCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15991) & ret7, community, snmpVersion, EmbeddedResource.ReadInt32(5344) <> 0, EmbeddedResource.ReadInt32(5348) <> 0, EmbeddedResource.ReadInt32(5352) <> 0, EmbeddedResource.ReadInt32(5356) <> 0)
                            End If
                            ' The IsTraceEnabled guard avoids building the argument arrays
                            ' when tracing is off.
                            If _logger.IsTraceEnabled Then _logger.Trace(StringTable.ReadString(16052), {monoCount, monoCopyCount, monoPrintCount, faxCount})
                            If _logger.IsTraceEnabled Then _logger.Trace(StringTable.ReadString(16208), {colorCount, colorCopyCount, colorPrintCount})
                            If _logger.IsTraceEnabled Then _logger.Trace(StringTable.ReadString(16350), {totalCount})
                        End If
                    End If

                    ' This is the fallback for this vendor group. It runs after any model
                    ' branch whenever colour did not come out above the threshold.
                    If isDoubleSidedFeeder AndAlso Support.TextHelper.ToNumber(colorCount) <= EmbeddedResource.ReadInt32(5404) Then
                        If _logger.IsTraceEnabled Then _logger.Trace(StringTable.ReadString(16421))

                        _formatter.ReadCounters(ipAddress, co_upper, co_lowerlimit, co_upperlimit, co_lowerlimitOID, co_upperlimitOID, co_printed, co_printedOID, co_fax, pSR)

                        ' The fallback's results are taken as a complete set, and only when
                        ' the colour value it returns is above the threshold. Otherwise every
                        ' value from the branch above is kept, so the two sources are never
                        ' mixed.
                        If Support.TextHelper.ToNumber(co_upperlimit) > EmbeddedResource.ReadInt32(5408) Then
                            If Support.TextHelper.ToNumber(co_upper) > EmbeddedResource.ReadInt32(5412) Then totalCount = co_upper
                            monoCount = co_lowerlimit
                            colorCount = co_upperlimit
                            monoPrintCount = co_lowerlimitOID
                            colorPrintCount = co_upperlimitOID
                            monoCopyCount = co_printed
                            colorCopyCount = co_printedOID
                            faxCount = co_fax

                            If _logger.IsTraceEnabled Then _logger.Trace(StringTable.ReadString(16546), {monoCount, monoCopyCount, monoPrintCount, faxCount})
                            If _logger.IsTraceEnabled Then _logger.Trace(StringTable.ReadString(16704), {colorCount, colorCopyCount, colorPrintCount})
                            If _logger.IsTraceEnabled Then _logger.Trace(StringTable.ReadString(16848), {totalCount})
                        End If
                    End If

                ' Each OID is tried only when the one before it gave nothing above the
                ' threshold. Mono has three sources and colour has three.
                Case StringTable.ReadString(13197)
                    monoCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(16921), community, snmpVersion, EmbeddedResource.ReadInt32(5460) <> 0, EmbeddedResource.ReadInt32(5464) <> 0, EmbeddedResource.ReadInt32(5468) <> 0, EmbeddedResource.ReadInt32(5472) <> 0)
                    If Support.TextHelper.ToNumber(monoCount) <= EmbeddedResource.ReadInt32(5476) Then monoCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(16984), community, snmpVersion, EmbeddedResource.ReadInt32(5480) <> 0, EmbeddedResource.ReadInt32(5484) <> 0, EmbeddedResource.ReadInt32(5488) <> 0, EmbeddedResource.ReadInt32(5492) <> 0)
                    If Support.TextHelper.ToNumber(monoCount) <= EmbeddedResource.ReadInt32(5496) Then monoCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15837), community, snmpVersion, EmbeddedResource.ReadInt32(5500) <> 0, EmbeddedResource.ReadInt32(5504) <> 0, EmbeddedResource.ReadInt32(5508) <> 0, EmbeddedResource.ReadInt32(5512) <> 0)
                    colorCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(17051), community, snmpVersion, EmbeddedResource.ReadInt32(5516) <> 0, EmbeddedResource.ReadInt32(5520) <> 0, EmbeddedResource.ReadInt32(5524) <> 0, EmbeddedResource.ReadInt32(5528) <> 0)
                    If Support.TextHelper.ToNumber(colorCount) <= EmbeddedResource.ReadInt32(5532) Then colorCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(17114), community, snmpVersion, EmbeddedResource.ReadInt32(5536) <> 0, EmbeddedResource.ReadInt32(5540) <> 0, EmbeddedResource.ReadInt32(5544) <> 0, EmbeddedResource.ReadInt32(5548) <> 0)

                    If Support.TextHelper.ToNumber(colorCount) <= EmbeddedResource.ReadInt32(5552) Then
                        colorCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15914), community, snmpVersion, EmbeddedResource.ReadInt32(5556) <> 0, EmbeddedResource.ReadInt32(5560) <> 0, EmbeddedResource.ReadInt32(5564) <> 0, EmbeddedResource.ReadInt32(5568) <> 0)
                    End If

                Case StringTable.ReadString(15449)
                    Dim co_all As String = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15510), community, snmpVersion, EmbeddedResource.ReadInt32(5572) <> 0, EmbeddedResource.ReadInt32(5576) <> 0, EmbeddedResource.ReadInt32(5580) <> 0, EmbeddedResource.ReadInt32(5584) <> 0)

                    ' An empty reading and the sentinel value both leave the generic total in
                    ' place.
                    If co_all <> "" Then
                        If co_all <> StringTable.ReadString(11121) Then totalCount = co_all
                    End If

                    monoCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15583), community, snmpVersion, EmbeddedResource.ReadInt32(5596) <> 0, EmbeddedResource.ReadInt32(5600) <> 0, EmbeddedResource.ReadInt32(5604) <> 0, EmbeddedResource.ReadInt32(5608) <> 0)
                    monoCopyCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(17181), community, snmpVersion, EmbeddedResource.ReadInt32(5612) <> 0, EmbeddedResource.ReadInt32(5616) <> 0, EmbeddedResource.ReadInt32(5620) <> 0, EmbeddedResource.ReadInt32(5624) <> 0)
                    monoPrintCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(17254), community, snmpVersion, EmbeddedResource.ReadInt32(5628) <> 0, EmbeddedResource.ReadInt32(5632) <> 0, EmbeddedResource.ReadInt32(5636) <> 0, EmbeddedResource.ReadInt32(5640) <> 0)
                    faxCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(17331), community, snmpVersion, EmbeddedResource.ReadInt32(5644) <> 0, EmbeddedResource.ReadInt32(5648) <> 0, EmbeddedResource.ReadInt32(5652) <> 0, EmbeddedResource.ReadInt32(5656) <> 0)

                    ' As in the tree-based branch, colour figures are read only for devices
                    ' where isDoubleSidedFeeder is True.
                    If isDoubleSidedFeeder Then
                        colorCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(17406), community, snmpVersion, EmbeddedResource.ReadInt32(5660) <> 0, EmbeddedResource.ReadInt32(5664) <> 0, EmbeddedResource.ReadInt32(5668) <> 0, EmbeddedResource.ReadInt32(5672) <> 0)
                        colorCopyCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(15658), community, snmpVersion, EmbeddedResource.ReadInt32(5676) <> 0, EmbeddedResource.ReadInt32(5680) <> 0, EmbeddedResource.ReadInt32(5684) <> 0, EmbeddedResource.ReadInt32(5688) <> 0)
                        colorPrintCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(17481), community, snmpVersion, EmbeddedResource.ReadInt32(5692) <> 0, EmbeddedResource.ReadInt32(5696) <> 0, EmbeddedResource.ReadInt32(5700) <> 0, EmbeddedResource.ReadInt32(5704) <> 0)
                    End If

                Case StringTable.ReadString(13216)
                    ' CDbl throws on a value CleanNumber cannot turn into a number, which
                    ' sends the whole read into the Catch. The copy count is the sum of two
                    ' OIDs, for example 1200 + 300 = 1500.
                    monoCopyCount = CStr(CDbl(Support.TextHelper.CleanNumber(SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(17560), community, snmpVersion, EmbeddedResource.ReadInt32(5708) <> 0, EmbeddedResource.ReadInt32(5712) <> 0, EmbeddedResource.ReadInt32(5716) <> 0, EmbeddedResource.ReadInt32(5720) <> 0))) + Support.TextHelper.ToNumber(SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(17611), community, snmpVersion, EmbeddedResource.ReadInt32(5724) <> 0, EmbeddedResource.ReadInt32(5728) <> 0, EmbeddedResource.ReadInt32(5732) <> 0, EmbeddedResource.ReadInt32(5736) <> 0)))
                    monoPrintCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(17662), community, snmpVersion, EmbeddedResource.ReadInt32(5740) <> 0, EmbeddedResource.ReadInt32(5744) <> 0, EmbeddedResource.ReadInt32(5748) <> 0, EmbeddedResource.ReadInt32(5752) <> 0)
                    faxCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(17713), community, snmpVersion, EmbeddedResource.ReadInt32(5756) <> 0, EmbeddedResource.ReadInt32(5760) <> 0, EmbeddedResource.ReadInt32(5764) <> 0, EmbeddedResource.ReadInt32(5768) <> 0)
                    extraCount = SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(17764), community, snmpVersion, EmbeddedResource.ReadInt32(5772) <> 0, EmbeddedResource.ReadInt32(5776) <> 0, EmbeddedResource.ReadInt32(5780) <> 0, EmbeddedResource.ReadInt32(5784) <> 0)

                Case StringTable.ReadString(13231)
                    ' CInt throws on an empty or non-numeric value, and so does an Integer sum
                    ' above 2,147,483,647. Either way the Catch blanks all the breakdown
                    ' counters. Each copy count is the sum of two OIDs.
                    colorCopyCount = CStr(CInt(SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(17813), community, snmpVersion, EmbeddedResource.ReadInt32(5788) <> 0, EmbeddedResource.ReadInt32(5792) <> 0, EmbeddedResource.ReadInt32(5796) <> 0, EmbeddedResource.ReadInt32(5800) <> 0)) + CInt(SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(17880), community, snmpVersion, EmbeddedResource.ReadInt32(5804) <> 0, EmbeddedResource.ReadInt32(5808) <> 0, EmbeddedResource.ReadInt32(5812) <> 0, EmbeddedResource.ReadInt32(5816) <> 0)))
                    monoCopyCount = CStr(CInt(SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(17947), community, snmpVersion, EmbeddedResource.ReadInt32(5820) <> 0, EmbeddedResource.ReadInt32(5824) <> 0, EmbeddedResource.ReadInt32(5828) <> 0, EmbeddedResource.ReadInt32(5832) <> 0)) + CInt(SnmpClient.GetMIBValue(ipAddress, StringTable.ReadString(18014), community, snmpVersion, EmbeddedResource.ReadInt32(5836) <> 0, EmbeddedResource.ReadInt32(5840) <> 0, EmbeddedResource.ReadInt32(5844) <> 0, EmbeddedResource.ReadInt32(5848) <> 0)))

                ' Unknown vendors keep only the generic total. monoCount is derived from it
                ' below.
                Case Else
                    colorCount = ""
                    monoPrintCount = ""
                    colorPrintCount = ""
                    monoCopyCount = ""
                    colorCopyCount = ""
                    faxCount = ""
                    extraCount = ""
            End Select

            ' monoCount is always recomputed here, so any mono value set by a branch or by the
            ' fallback is discarded. With isDoubleSidedFeeder True, mono is total minus
            ' colour, for example 12000 - 3000 = 9000. A zero colour count leaves mono empty
            ' rather than equal to the total. Otherwise mono is simply the total.
            If isDoubleSidedFeeder Then
                If Support.TextHelper.ToNumber(colorCount) = 0 Then
                    monoCount = ""
                Else
                    monoCount = CStr(Support.TextHelper.ToNumber(totalCount) - Support.TextHelper.ToNumber(colorCount))
                End If
            Else
                monoCount = totalCount
            End If
            ' Values at or below each floor become empty. This runs after the derivation, so a
            ' mono count that comes out negative because colour exceeds total is caught here
            ' too.
            If Support.TextHelper.ToNumber(totalCount) <= EmbeddedResource.ReadInt32(5852) Then totalCount = ""
            If Support.TextHelper.ToNumber(monoCount) <= EmbeddedResource.ReadInt32(5856) Then monoCount = ""
            If Support.TextHelper.ToNumber(colorCount) <= EmbeddedResource.ReadInt32(5860) Then colorCount = ""
            If Support.TextHelper.ToNumber(monoPrintCount) <= EmbeddedResource.ReadInt32(5864) Then monoPrintCount = ""
            If Support.TextHelper.ToNumber(colorPrintCount) <= EmbeddedResource.ReadInt32(5868) Then colorPrintCount = ""
            If Support.TextHelper.ToNumber(monoCopyCount) <= EmbeddedResource.ReadInt32(5872) Then monoCopyCount = ""
            If Support.TextHelper.ToNumber(colorCopyCount) <= EmbeddedResource.ReadInt32(5876) Then colorCopyCount = ""
            If Support.TextHelper.ToNumber(faxCount) <= EmbeddedResource.ReadInt32(5880) Then faxCount = ""
            If Support.TextHelper.ToNumber(extraCount) <= EmbeddedResource.ReadInt32(5884) Then extraCount = ""
        Catch
            colorCount = ""
            monoPrintCount = ""
            colorPrintCount = ""
            monoCopyCount = ""
            colorCopyCount = ""
            faxCount = ""
            extraCount = ""
        End Try
    End Sub
End Class
