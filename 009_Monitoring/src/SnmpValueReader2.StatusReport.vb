' Builds a printer status fragment, made of XML-style elements, by querying a device over SNMP.
' BuildStatusReport first rewrites the caller's printerMode in a fixed sequence of rules that look
' at the model text, the add-on code and Config.Models; each later rule can override an earlier
' one. The final mode picks one mode-specific report builder, and a run of common sections is then
' appended for every mode. Per-value states are recorded in the shared ValueStates collection as
' values are found. Any exception logs the error and makes the whole result empty.
Imports IXMEBEX.Fallback.PELRARIO.Common

Partial Friend Class SnmpValueReader2
    Implements IDisposable
    ''' <summary>
    ''' Returns the concatenated elements, always starting with Line and HasBoot. A Nothing
    ''' fullScan, printerMode, model or addOnCode throws inside the Try, so the method logs and
    ''' returns an empty string instead of raising.
    ''' </summary>
    Public Function BuildStatusReport(ByVal ipAddress As String, ByVal printerMode As String, ByVal community As String, ByVal snmpPort As Integer, ByVal model As String, ByVal addOnCode As String, ByVal fullScan As String) As String
        Dim result As String = ""
        Dim isFullScan As Boolean = True
        Dim hasLanBoot As Boolean = True
        Dim isBwOnly As Boolean = False
        Try
            ' Only the text "yes", in any case and with surrounding spaces, turns on the full
            ' scan; any other value turns it off.
            If fullScan.ToUpper().Trim() = "YES" Then
                isFullScan = True
            Else
                isFullScan = False
            End If


            ' These first rules trim and uppercase before comparing. The rules from the AL- check
            ' onward compare printerMode exactly as it now stands, so their case and spacing
            ' matter.
            If printerMode.Trim().ToUpper() = "COLOR" Then
                If model.Trim().ToUpper().StartsWith("IR") Then
                    printerMode = "IR"
                End If
            End If

            If printerMode.Trim().ToUpper() = "TWO_COLOR" Then
                If model.Trim().ToUpper().StartsWith("BP") Then
                    printerMode = "BP COLOR"
                End If
            End If

            If printerMode.Trim().ToUpper() = "TWO_COLOR" Then
                If model.Trim().ToUpper().StartsWith("BP") Then
                    printerMode = "BP COLOR"
                End If
            End If

            ' IndexOf greater than zero requires the text to occur after the first character. For
            ' example, a model of "AL-2040" gives index 0 and does not match, while "SHARP
            ' AL-2040" gives 6 and does.
            If printerMode = "COLOR CAPABLE" And (model.ToUpper().IndexOf("AL-") > 0 Or printerMode.ToUpper().IndexOf("AL-") > 0) Then
                printerMode = "AL-"
            End If
            If printerMode = "DUPLEX" And DeviceExceptions.ToshibaExceptions.Contains(model.Trim()) Then
                printerMode = "NO"
            End If
            If printerMode = "PAPER_CUT" And DeviceExceptions.RicohExceptions.Contains(model.Trim()) Then
                printerMode = "NO"
            End If
            ' When Config.Models mentions LANBOOT, any model that fails the
            ' Support.IpFormatChecker match is routed to the NO_LANBOOT builder.
            If Config.Models.Contains("LANBOOT") Then
                If (Support.IpFormatChecker.IsMatch(model)) Then
                    hasLanBoot = True
                Else
                    printerMode = "NO_LANBOOT"
                End If
            End If
            ' This rule is applied after the earlier ones, so these model prefixes force TWO_COLOR
            ' whatever mode was passed in.
            If model.Trim().ToUpper().StartsWith("C750") OrElse model.Trim().ToUpper().StartsWith("BROTHER 9") Then
                printerMode = "TWO_COLOR"
            End If
            ' A NO_LANBOOT model containing BP moves on to the BP meter reader instead of the
            ' NO_LANBOOT summary.
            If printerMode = "NO_LANBOOT" And model.ToUpper().Contains("BP") Then
                printerMode = "BP"
            End If
            ' This rule can undo earlier remapping. For example, TWO_COLOR with model "BP-50C
            ' COLOR" first becomes "BP COLOR", but IndexOf("COLOR") is 7, so the mode ends as
            ' COLOR.
            If printerMode <> "COLOR" Then
                If model.ToUpper().IndexOf("COLOR") > 0 OrElse addOnCode.ToUpper().IndexOf("COLOR") > 0 Then
                    printerMode = "COLOR"
                End If
            End If
            ' isBwOnly is set only on this path, and it is passed on to CollectSnmpValues in the
            ' BW ONLY case.
            If printerMode = "PAPER_CUT" And model.ToUpper().IndexOf("BW ONLY") > 0 Then
                isBwOnly = True
                printerMode = "BW ONLY"
            End If
            If printerMode = "COLOR CAPABLE" Then
                If model.ToUpper().Contains("BROTHER") Then
                    If Config.Models.Contains("HL3170CDW") Then
                        printerMode = "AL-"
                    End If
                End If
            End If
            ' A TWO_COLOR mode, including one forced by the C750 or BROTHER 9 rule, becomes BW
            ' ONLY whenever Config.Models mentions CP1515.
            If printerMode = "TWO_COLOR" Then
                If Config.Models.Contains("CP1515") Then
                    printerMode = "BW ONLY"
                End If
            End If

            ' The Line value is read with the final mode. It is also handed to CollectSnmpReport
            ' in the AL- case, so it must be read before the dispatch.
            Dim lineValue As String = ReadNumericValue(ipAddress, community, snmpPort, printerMode)
            result += "<Line>" + lineValue.Trim() + "</Line>"

            result += "<HasBoot>" + Config.HasBoot + "</HasBoot>"

            ' This value is read once for every mode and is emitted near the end as IsmacLine. The
            ' LEVEL 4 case may read it again.
            Dim iSmacPrinterMode As String = SnmpClient.GetMIBValue(ipAddress, "1.3.6.1.4.1.641.17.6.5.1.2.1.33", community, snmpPort, True, True, False, False)

            ' A mode that matches no case gets no mode-specific section, but it still receives all
            ' the common sections that follow.
            Select Case printerMode.Trim().ToUpper()
                Case "COLOR CAPABLE"
                    result += BuildReport(ipAddress, community, snmpPort, model, isFullScan)
                    result += ParseHexValues(community)
                    result += BuildTableRows(ipAddress, community, snmpPort)
                Case "SAME_AS_SIM"

                    result += "<Duplex>" + ReadOidValue(ipAddress, community, snmpPort) + "</Duplex>"

                    result += CollectSnmpEntries(ipAddress, _mibTimeout, isFullScan, community, snmpPort)
                    result += " <Scanner>" + DeviceTypeDetector.GetDeviceTypeName(ipAddress, community, snmpPort, SnmpClient) + "</Scanner>"

                Case "CHECKBOX"
                    result += FormatSnmpValue(ipAddress, community, snmpPort)

                Case "NO"
                    result += BuildDefaultReport(ipAddress, community, snmpPort, model, isFullScan)

                Case "TWO_COLOR"

                    result += BuildMeterReport(ipAddress, community, snmpPort, model, isFullScan)
                    result += JoinTableEntries(ipAddress, community, snmpPort)

                ' Both spellings of the level-1 duplex mode share the same two builders.
                Case "HP LEVEL 1 DUPLEX", "LEVEL 1 DUPLEX"

                    result += ReadFirstNonEmptyOid(ipAddress, community, Nothing)
                    result += GetMatchingTreeValues(ipAddress, community, snmpPort)

                ' The PaperCut element is added only when the MIB read returns non-blank text.
                Case "IR"

                    Dim iSmacPaperCutPM As String = ReadMibValue(ipAddress, community, snmpPort)
                    If iSmacPaperCutPM.Trim() <> "" Then
                        result += "<PaperCut>" + iSmacPaperCutPM + "</PaperCut>"
                    End If

                    result += BuildPaperReport(ipAddress, community, snmpPort, model)

                Case "PAPER_CUT"

                    Dim meterReport As SnmpMeterReport
                    ' Models recognised by Support.InputValidator.IsMeterModel use the
                    ' SnmpMeterReport object; all others use BuildSnmpReport. FormatEntries is
                    ' appended in both cases.
                    If Support.InputValidator.IsMeterModel(model) Then
                        meterReport = New SnmpMeterReport(_enableLogging, model, isFullScan, SnmpClient, community)
                        result += meterReport.BuildReport()
                    Else
                        result += BuildSnmpReport(ipAddress, community, snmpPort, printerMode, model, isFullScan)
                    End If
                    result += FormatEntries(ipAddress, community, snmpPort)

                ' The BP and BP COLOR modes are served entirely by an SnmpMeterReader built from
                ' the logging flag, the formatter and the shared SnmpClient.
                Case "BP", "BP COLOR"

                    Dim reader As New SnmpMeterReader(_enableLogging, model, isFullScan, ipAddress, _formatter, SnmpClient, community)
                    result = String.Concat(result, reader.BuildReport())

                Case "DUPLEX"
                    result += BuildSummary(ipAddress, community, snmpPort, model)
                    If hasLanBoot Then
                        result += FormatMibValues(ipAddress, community, snmpPort, model, isFullScan)
                    End If

                Case "COLOR"
                    result += BuildPaperReport(ipAddress, community, snmpPort, model)

                Case "BROTHER"
                    result += BuildThresholdReport(ipAddress, community, snmpPort, model, isFullScan)

                ' Unlike the other cases, this builder also receives the Line value read before
                ' the dispatch.
                Case "AL-"
                    result += CollectSnmpReport(ipAddress, community, snmpPort, model, isFullScan, lineValue)

                Case "NO_LANBOOT"
                    result += BuildSnmpSummary(ipAddress, community, snmpPort, model, isFullScan)

                Case "LEVEL 2"
                    result += FormatSnmpTable(ipAddress, community, snmpPort, model)

                Case "LEVEL 3"
                    result += FormatCombinedTable(ipAddress, community, snmpPort, model)

                Case "BW ONLY"
                    result += CollectSnmpValues(ipAddress, community, snmpPort, model, isFullScan, isBwOnly)
                    result += CollectSessionValues(ipAddress, community, snmpPort)

                Case "LEVEL 6 FULL COLOR"
                    result += ReadMeterValues(ipAddress, community, snmpPort, model)
                    result += ReadTreeValues(ipAddress, community, snmpPort)
                    ' This OID differs from the IsmacLine OID only in its last arc. Its value is
                    ' emitted as PaperSize and marked Valid only when it is non-empty.
                    Dim LAN_SMAC As String = SnmpClient.GetMIBValue(ipAddress, "1.3.6.1.4.1.641.17.6.5.1.2.1.32", community, snmpPort, True, True, False, False)
                    If String.IsNullOrEmpty(LAN_SMAC) = False Then
                        result += "<PaperSize>" + LAN_SMAC + "</PaperSize>"
                        ValueStates.Add("18180211", PFValueState.Enum.Valid)
                    End If

                Case "LEVEL 8 FULL COLOR"
                    result += ReadAllTreeValues(ipAddress, community, snmpPort, model)

                Case "LEVEL 4"

                    result += ReadSingleMeterValue(ipAddress, community, snmpPort)
                    ' The read is repeated only when the first read returned nothing and
                    ' Support.ProtocolHelpers.NeedsModeLookup accepts the model.
                    If String.IsNullOrWhiteSpace(iSmacPrinterMode) Then
                        If Support.ProtocolHelpers.NeedsModeLookup(model) Then

                            iSmacPrinterMode = SnmpClient.GetMIBValue(ipAddress, "1.3.6.1.4.1.641.17.6.5.1.2.1.33", community, snmpPort, True, True, False, False)
                        End If
                    End If
                    Dim isWideFormat As Boolean = Support.ProtocolHelpers.IsWideFormat(model)
                    ' Items are emitted only for wide-format models or models with a tray table;
                    ' for any other model this case adds only the single meter value.
                    If (isWideFormat = False AndAlso Support.ProtocolHelpers.HasTrayTable(model) = False) Then
                    Else
                        Dim dp As Support.ItemSource = New Support.ItemSource(model, isWideFormat, SnmpClient, community)
                        For Each li As Support.ResultItem2 In dp.GetItems()
                            ' Each item writes its name followed by a PaperSize element whose
                            ' value sits in CDATA, so markup characters pass through. The same
                            ' name keys the item's state in ValueStates.
                            result = result + CType(li, Support.IMeterState).Name + "<PaperSize><![CDATA[" + DirectCast(li, Support.IValueHolder(Of String)).Value + "]]></PaperSize>"
                            ValueStates.Add(CType(li, Support.IMeterState).Name, CType(li, Support.IMeterState).State)
                        Next
                    End If

                Case "LEVEL 9 FULL COLOR"
                    result += CollectDataValues(ipAddress, community, snmpPort)

            End Select

            ' From here on, each common section receives the final printerMode and is appended
            ' only when it is not Nothing and not blank.
            Dim specialFeature As String = GetPrinterValue(ipAddress, printerMode, community, snmpPort)
            If specialFeature IsNot Nothing Then
                If specialFeature.Trim() <> "" Then
                    result += "<SpecialFeature>" + specialFeature + "</SpecialFeature>"
                End If
            End If

            Dim modeReport As String = BuildReport(ipAddress, printerMode, community, snmpPort, isFullScan)
            If modeReport IsNot Nothing Then
                If modeReport.Trim() <> "" Then
                    result += modeReport
                End If
            End If

            ' The IsmacLine value comes from the read before the dispatch, or from the LEVEL 4
            ' re-read.
            If iSmacPrinterMode IsNot Nothing Then
                If iSmacPrinterMode.Trim() <> "" Then
                    result += "<IsmacLine>" + iSmacPrinterMode.Trim() + "</IsmacLine>"
                End If

            End If
            ' The caller's add-on code is echoed back trimmed; it is omitted when blank.
            If addOnCode IsNot Nothing Then
                If addOnCode.Trim() <> "" Then
                    result += "<AddOnCode>" + addOnCode.Trim() + "</AddOnCode>"
                End If
            End If

            Dim firmwareLevel As String = GetSnmpValue(ipAddress, community, snmpPort, printerMode)
            If firmwareLevel IsNot Nothing Then
                If firmwareLevel.Trim() <> "" Then
                    result += "<CurrentFWLevel>" + firmwareLevel.Trim() + "</CurrentFWLevel>"
                End If
            End If

            Dim interfaceReport As String = BuildInterfaceReport(ipAddress, printerMode, community, snmpPort)
            If interfaceReport IsNot Nothing Then
                If interfaceReport.Trim() <> "" Then
                    result += interfaceReport
                End If
            End If

            Dim scanRecord As String = BuildScanRecord(ipAddress, community, snmpPort, printerMode)
            If scanRecord IsNot Nothing Then
                If scanRecord.Trim() <> "" Then
                    result += scanRecord
                End If
            End If

            Dim snmpValues As String = ReadSnmpValues(ipAddress, printerMode, isFullScan, community, model, snmpPort)
            If snmpValues IsNot Nothing Then
                If snmpValues.Trim() <> "" Then
                    result += snmpValues
                End If
            End If

            Dim mibValues As String = GetMibValues(ipAddress, printerMode, community, model, snmpPort)
            If mibValues IsNot Nothing Then
                If mibValues.Trim() <> "" Then
                    result += mibValues
                End If
            End If

            Dim formattedResult As String = FormatResult(ipAddress, printerMode, community, model, snmpPort)
            If formattedResult IsNot Nothing Then
                If formattedResult.Trim() <> "" Then
                    result += formattedResult
                End If
            End If

            Dim oidValue As String = ReadOidValue(ipAddress, printerMode, community, snmpPort)
            If oidValue IsNot Nothing Then
                If oidValue.Trim() <> "" Then
                    result += oidValue
                End If
            End If

            ' The e-mail configuration is added only when its string form is non-empty. Its state
            ' is then stored under the EMailState key.
            Dim emailValue As PFDataValue = SnmpValueReader5.ReadValue(ipAddress, community, snmpPort, SnmpClient)
            If Not String.IsNullOrEmpty(CStr(emailValue)) Then
                ValueStates.Add("EMailState", emailValue.valuestate)
                result = result + "<EmailConfiguration>" + emailValue.ToString() + "</EmailConfiguration>"
            End If
        Catch ex As Exception
            ' Any failure throws away the partially built text, so callers get either the whole
            ' fragment or an empty string, with the message and device address logged.
            _logger.Error("{0}, {1}", ex.Message, ipAddress)
            _logger.Error(ex.StackTrace)
            result = ""
        End Try

        Return result

    End Function

End Class
