' Scans one networked printer over SNMP and turns what it reads into a dictionary of labelled
' values. Scan_IP finds the first community string that answers, then uses a single
' SnmpValueReader2 for identity, meters, supplies and status text, changing the SNMP version along
' the way for certain sysObject values. The strings are collected in a SCAN_STRUC, optionally
' passed through StripUnwantedChars, and handed to CreateScanDict. CreateScanDict adds the fixed
' fields and parses four semicolon-separated lists into extra entries, with getPrefix and
' getValueStateForKey supplying label prefixes and value states.
Option Explicit On

Imports Monitoring
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports Support

Namespace Global.IXMEBEX.Fallback.PELRARIO.NORVEVO
''' <summary>
''' The only field is the Shared logger. Scan_IP and its helpers are Shared and read no instance
''' state, so no instance is needed to run a scan.
''' </summary>
Public Class cls_ScanController


    Implements IDisposable
    ''' <summary>
    ''' One logger shared by every call of Scan_IP. Trace output is written only when trace is
    ''' enabled, and Cleanup runs on it after each scan that completes.
    ''' </summary>
    Private Shared _log As Edge.Common.Helpers.AppendedLogger = Edge.Common.Helpers.AppendedLogger.GetLogger("SCAN")

    ''' <summary>
    ''' Carries one scan's results from Scan_IP to CreateScanDict. Text fields stay Nothing until
    ''' assigned, and CreateScanDict skips Nothing or empty ones. The MAC address, scan date, IP
    ''' address, HP flag and Errors always produce an entry. Because it is a Structure,
    ''' CreateScanDict receives a copy.
    ''' </summary>
    Private Structure SCAN_STRUC

        Dim sScanDatetime As String
        ''' <summary>
        ''' Set when the scan starts and set again after the Catch has replaced the structure with a
        ''' fresh one.
        ''' </summary>
        Dim Const_IPAddress As String

        Dim sIPAddress As String
        Dim sMACAddress As String
        Dim sSubnetMask As String
        Dim sDeviceDescr As String
        Dim sManufacturer As String
        Dim sISColor As String
        Dim sSerialNo As String
        ''' <summary>
        ''' Filled from GetLanguage only when IsEncodingConfigured is true. Otherwise it stays
        ''' Nothing, and no LocalizedEncoding entry is produced.
        ''' </summary>
        Dim sLocalizedEncoding As String

        Dim sMeterTotal As String
        Dim sMeterTotalMono As String
        Dim sMeterTotalColor As String
        Dim sMeterCopierMono As String
        Dim sMeterCopierColor As String
        Dim sMeterPrintMono As String
        Dim sMeterPrintColor As String
        Dim sMeterFaxMono As String
        Dim sMeterScan As String

        Dim sDisplayLine As String
        Dim sTonerLevel_Black As String
        Dim sTonerLevel_Cyan As String
        Dim sTonerLevel_Magenta As String
        Dim sTonerLevel_Yellow As String
        Dim sTonerCapacity_Black As String
        Dim sTonerCapacity_Cyan As String
        Dim sTonerCapacity_Magenta As String
        Dim sTonerCapacity_Yellow As String
        Dim sLocation As String
        Dim sAssetNo As String
        Dim sErrorState As String

        Dim sVendorServiceCodes As String
        ''' <summary>
        ''' Holds "Label: value" segments separated by semicolons. CreateScanDict prefixes each
        ''' label with the result of getPrefix, and a later segment overwrites an entry with the
        ''' same label.
        ''' </summary>
        Dim sMiscData As String
        Dim sModelName As String
        ''' <summary>
        ''' Built in Scan_IP from supply readings as "Label: text;" segments. Each becomes a "Maint
        ''' Kit &lt;label&gt;" entry, and the first segment with a given label wins.
        ''' </summary>
        Dim sMaintKits As String
        ''' <summary>
        ''' Each segment's label gets "Meta " in front unless it already starts with it.
        ''' </summary>
        Dim sTonerSerials As String
        ''' <summary>
        ''' Each segment becomes a "Firmware &lt;label&gt;" entry, with no colon after Firmware.
        ''' These keys therefore never clash with the "Firmware: &lt;label&gt;" keys produced from
        ''' sMiscData.
        ''' </summary>
        Dim sFirmware As String

        ''' <summary>
        ''' Maps output labels to value states. A label that is missing here, or a Nothing
        ''' dictionary, yields Invalid.
        ''' </summary>
        Dim ValueStates As Dictionary(Of String, PFValueState.Enum)
        ''' <summary>
        ''' Decides the IsHP value, whether an HPVendorOverride entry is added, and whether the MAC
        ''' address and subnet mask are read at all.
        ''' </summary>
        Dim IsHPSNMPProxy As Boolean

        ''' <summary>
        ''' Copied from the reader's Errors.Values at the end of a successful scan and written out
        ''' as the Errors entry after all other entries.
        ''' </summary>
        Dim Errors As List(Of Pair(Of String, String))


    End Structure

    ''' <summary>
    ''' Creates an instance with no state; scanning never uses it.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Scans a printer by IP address over SNMP.
    ''' </summary>
    ''' <param name="IPAddress">IP Address</param>
    ''' <param name="snmp">Injected instance of SNMP Drivers</param>
    ''' <param name="snmpCommunities">Array of SNMP Strings</param>
    ''' <returns>Datavalue Dictionary</returns>
    Public Shared Function Scan_IP(IPAddress As System.Net.IPAddress, snmp As ISnmpClient, snmpCommunities As String()) As Dictionary(Of String, PFDataValue)


        Dim bExclude As Boolean
        Dim bSuccess As Boolean
        ' This becomes 2 on the first step of the Try. GetPointValue, ClampToMinimum or
        ' ClampRequestSize may replace it later, and every read from GetUpperMibValue onward uses
        ' the adjusted value.
        Dim iSNMPVersion As Integer = 0
        ' One reader carries the session for the whole scan, and every later step goes through it.
        ' The Finally closes its PJL client and disposes it whatever the outcome.
        Dim sscanData As New SnmpValueReader2(False, snmp, 0)
        Dim myScanStruc As New SCAN_STRUC
        myScanStruc.Const_IPAddress = IPAddress.ToString()
        Dim sScanDatetime As System.DateTime
        Dim LoopCommunity As Integer


        Dim sCommunity As String = ""
        Dim sSerialNumber As String = ""
        Dim sModeNum As String = ""
        Dim sScanDate As String = ""
        Dim sMACAddress As String = ""
        Dim sSubnetMask As String = ""
        Dim sDeviceDescr As String = ""
        Dim sSysObject As String = ""
        Dim sISColor As String = ""
        Dim sSerialNumberICU As String = ""
        Dim sTotalMeters As String = ""
        Dim sTotalMonoMeters As String = ""
        Dim sTotalColorMeters As String = ""
        Dim sCopierMonoMeters As String = ""
        Dim sCopierColorMeters As String = ""
        Dim sPrintMonoMeters As String = ""
        Dim sPrintColorMeters As String = ""
        Dim sFaxMonoMeters As String = ""
        Dim sScanMeters As String = ""
        Dim sDisplayLine As String = ""

        Dim sTonerLevel_BLK As String = ""
        Dim sTonerLevel_CYN As String = ""
        Dim sTonerLevel_MAG As String = ""
        Dim sTonerLevel_YLW As String = ""

        Dim sTonerCapacity_BLK As String = ""
        Dim sTonerCapacity_CYN As String = ""
        Dim sTonerCapacity_MAG As String = ""
        Dim sTonerCapacity_YLW As String = ""

        Dim sLocation As String = ""
        Dim sTonerReplaceable As String = ""
        Dim sErrorState As String = ""
        Dim VendorServiceCodes As String = ""
        Dim MiscData As String = ""
        Dim sManufacturer As String = ""
        Dim sModelName As String = ""
        Dim sMaintKits As String = ""
        Dim sTonerSerials As String = ""
        Dim iSysClass As Integer
        Dim sFirmware As String = ""


        Try

            If _log.IsTraceEnabled Then _log.Trace($"[ScanController.Scan_IP] Enter {IPAddress}")

            'Temp value until DB is populated
            If iSNMPVersion = 0 Then
                iSNMPVersion = 2
            End If

            ' Communities are tried in array order, and the loop stops at the first one that
            ' reports success. If none succeed, sCommunity keeps the last entry and the scan
            ' carries on with it. An empty array skips the loop and leaves sCommunity as "". A
            ' Nothing array throws here, which the Catch rethrows.
            For LoopCommunity = 0 To snmpCommunities.GetUpperBound(0)
                sCommunity = snmpCommunities(LoopCommunity)
                sscanData.ReadPrinterStatus(IPAddress.ToString, bSuccess, bExclude, sCommunity, 3, iSNMPVersion)
                If (bSuccess) Then
                    Exit For
                End If
            Next

            ' Read before the poller starts. The value is only used at the end, by NormalizeUnit
            ' and NormalizeText, to derive the manufacturer and model.
            iSysClass = sscanData.GetIntegerValue(IPAddress.ToString, sCommunity, iSNMPVersion)

            sscanData.StartPoller(IPAddress, sCommunity, iSNMPVersion)

            ' The normalized sysObject drives most later branches: the session setup check, the
            ' version adjustments, and the arguments of nearly every read. It must therefore be
            ' obtained before any of them.
            sSysObject = sscanData.NormalizeStatus(IPAddress.ToString(), sCommunity, iSNMPVersion)


            ' The device description is read using the sysObject just obtained. It feeds
            ' exclusion, the extended-model check, the version adjustments and the manufacturer
            ' and model names.
            sDeviceDescr = sscanData.GetMibValue(IPAddress.ToString(), sSysObject, sCommunity, iSNMPVersion)

            ' Runs after both the sysObject and the description are known, and before the
            ' condition below reads the reader's Config.
            sscanData.ApplyLocalization(IPAddress.ToString(), sCommunity, iSNMPVersion, sSysObject, sDeviceDescr)

            ' AndAlso binds tighter than OrElse. The session is therefore configured, and a trap
            ' listener started on port 162, when the sysObject is exactly "1.3.160", or when
            ' CopierText contains both "MIT" and "PFM".
            If sSysObject.Equals("1.3.160") OrElse sscanData.Config.CopierText.Contains("MIT") AndAlso sscanData.Config.CopierText.Contains("PFM") Then
                sscanData.ConfigureSession(IPAddress.ToString, sCommunity, iSNMPVersion)
                sscanData.StartTrapListener(IPAddress, 162)
            End If
            ' Copies the reader's proxy flag into the structure. The flag decides below whether
            ' the MAC address and subnet mask are read.
            If sscanData.IsHPSNMPProxy Then
                myScanStruc.IsHPSNMPProxy = True
            Else
                myScanStruc.IsHPSNMPProxy = False
            End If

            ' The device is kept in the detailed read path if its description is a meter
            ' identifier, contains "JETDIRECT" in any letter case, or if the sysObject equals the
            ' given OID. Nothing here ever sets bExclude to True.
            If MeterNameHelper.IsMeterIdentifier(sDeviceDescr) OrElse (sDeviceDescr.ToUpper.Contains("JETDIRECT") OrElse sSysObject.Equals("1.3.6.1.4.1.11.2.3.9.12")) Then
                bExclude = False
            End If

            If DeviceCapabilities.IsExtendedModel(sDeviceDescr) Then
                ' For extended models a PJL command string framed with ESC and CR LF is sent to
                ' port 9100 with a 5000 timeout. The thread then pauses one second before the SNMP
                ' reads continue.
                Dim sPjlResponse As String = New PjlConnector().SendCommand(IPAddress, Convert.ToChar(27) & "PJL_HEADER" & Convert.ToChar(13) & Convert.ToChar(10) & "PJL_COMMAND" & Convert.ToChar(13) & Convert.ToChar(10) & Convert.ToChar(27) & "PJL_TRAILER" & Convert.ToChar(13) & Convert.ToChar(10), 9100, 5000)
                Threading.Thread.Sleep(1000)
            End If


            ' All three checks compare the trimmed, upper-cased sysObject. A value of ".0" lets
            ' GetPointValue pick the version instead of the default 2.
            If sSysObject.Trim.ToUpper() = ".0" Then
                iSNMPVersion = sscanData.GetPointValue(IPAddress.ToString, sCommunity, iSNMPVersion)
            End If

            ' The version is clamped only when the sysObject is literally "SYSOBJECT_ID" and the
            ' description contains blocked text.
            If sSysObject.Trim.ToUpper() = "SYSOBJECT_ID" Then
                If InputRules.ContainsBlockedText(sDeviceDescr) Then
                    iSNMPVersion = InputRules.ClampToMinimum(iSNMPVersion)
                End If
            End If

            ' Exactly two OIDs lead to a request-size clamp. Surrounding spaces are ignored, so "
            ' 1.3.6.1.4.1.2011.1.3 " also matches.
            If sSysObject.Trim.ToUpper = "1.3.6.1.4.1.2011.1.3" OrElse sSysObject.Trim.ToUpper = "1.3.6.1.4.1.2011.1.12" Then
                iSNMPVersion = RequestLimits.ClampRequestSize(sDeviceDescr, iSNMPVersion)
            End If

            sModeNum = sscanData.GetUpperMibValue(IPAddress.ToString, sCommunity, iSNMPVersion, False)

            ' For an SNMP proxy, neither value is read, and both remain "".
            If Not myScanStruc.IsHPSNMPProxy Then
                sMACAddress = sscanData.LookupTreeValue(IPAddress.ToString, sCommunity, iSNMPVersion, sDeviceDescr)
                sSubnetMask = sscanData.FetchValueWithState(IPAddress.ToString, sCommunity)
            End If

            ' Location, the value later stored as AssetNo, and the serial number all come back
            ' through this call's arguments, not through a return value.
            sscanData.ReadMetrics(IPAddress.ToString, sCommunity, iSNMPVersion, sSysObject, sLocation, sTonerReplaceable, sSerialNumber)

            ' sSerialNumberICU has not been assigned since its initialization, so the serial from
            ' ReadMetrics always becomes the first candidate here. Later steps may still replace
            ' it.
            If sSerialNumberICU.Trim = "" Then
                sSerialNumberICU = sSerialNumber
            End If

            ' These three reads run whether or not the device is excluded. The colour result is
            ' passed into the status report, the counters and the supply readings.
            sFirmware = sscanData.BuildSnmpReport(IPAddress.ToString, sSysObject, sCommunity, sDeviceDescr, iSNMPVersion)
            sISColor = sscanData.EvaluateStatus(IPAddress.ToString, sSysObject, sDeviceDescr, sCommunity, iSNMPVersion)
            MiscData = sscanData.BuildStatusReport(IPAddress.ToString, sSysObject, sCommunity, iSNMPVersion, sDeviceDescr, sModeNum, sISColor)

            If Not bExclude Then
                ' In the detailed path, the serial from ReadValue replaces the earlier candidate.
                ' The check after the branch can still override it with sSerialNumber.
                sSerialNumberICU = sscanData.ReadValue(IPAddress.ToString, sSysObject, sDeviceDescr, sCommunity, iSNMPVersion)
                sDisplayLine = sscanData.GetTreeValuesJoined(IPAddress.ToString, sSysObject, sCommunity, iSNMPVersion)
                sErrorState = sscanData.ReadNumericValue(sSysObject, sCommunity)
                ' All nine meter strings are filled through arguments, and the colour flag is
                ' passed in.
                sscanData.ReadPrinterCounters(IPAddress.ToString, sSysObject, sDeviceDescr, sISColor, sTotalMeters, sTotalMonoMeters, sTotalColorMeters, sCopierMonoMeters, sCopierColorMeters, sPrintMonoMeters, sPrintColorMeters, sFaxMonoMeters, sScanMeters, sCommunity, iSNMPVersion)
                sTonerSerials = sscanData.BuildReport(IPAddress.ToString, sSysObject, sCommunity, iSNMPVersion)

                ' The four toner levels and capacities are filled through the arguments, while the
                ' returned readings are folded into sMaintKits.
                For Each supply As Reading In sscanData.GetSupplyReadings(IPAddress.ToString, sSysObject, sDeviceDescr, sISColor, sCommunity, iSNMPVersion, sTonerLevel_BLK, sTonerLevel_CYN, sTonerLevel_MAG, sTonerLevel_YLW, sTonerCapacity_BLK, sTonerCapacity_CYN, sTonerCapacity_MAG, sTonerCapacity_YLW)
                    ' A reading with no Note becomes "Label: 46% (4560/10000);". For Percent 45.6,
                    ' "0" formatting gives the whole number 46. A reading with a Note becomes
                    ' "Label: note;". CreateScanDict later turns the example into a "Maint Kit
                    ' Label" entry with the value " 46% (4560/10000)".
                    sMaintKits = sMaintKits & supply.Label & ": "
                    If supply.Note Is Nothing Then
                        sMaintKits = sMaintKits & If(supply Is Nothing, "", supply.Percent.ToString("0").Replace(",", ".").ToString(New System.Globalization.CultureInfo("en-US")) & "%") & " (" & supply.UsedAmount & "/" & supply.TotalAmount & ");"
                    Else
                        sMaintKits = sMaintKits & supply.Note & ";"
                    End If
                Next

                VendorServiceCodes = sscanData.ReadDeviceStatus(IPAddress.ToString, sSysObject, sCommunity, sDeviceDescr, iSNMPVersion)
            Else
                ' Excluded devices get only a fresh description from ReadMibString, read with the
                ' model number. Colour, total meter, serial, error state and display line are
                ' blanked. The other meters, the toner values and the maintenance kits keep their
                ' empty initial values.
                sDeviceDescr = sscanData.ReadMibString(sModeNum, IPAddress.ToString, sCommunity, iSNMPVersion)
                sISColor = ""
                sTotalMeters = ""
                sSerialNumberICU = ""
                sErrorState = ""
                sDisplayLine = ""
            End If

            ' A VB String compared with = to Nothing also matches "", so this only turns a Nothing
            ' serial into "" before Trim is called.
            If sSerialNumber = Nothing Then
                sSerialNumber = ""
            End If

            ' A serial longer than two characters after trimming wins over any other candidate, in
            ' both branches. With "AB", the earlier candidate stays; with "ABC12", it is replaced.
            If sSerialNumber.Trim.Length > 2 Then
                sSerialNumberICU = sSerialNumber
            End If

            ' The cleaned description is what gets stored and what NormalizeUnit and NormalizeText
            ' read, together with the sysObject, the system class and the model number.
            sDeviceDescr = TextHelper.CleanDescription(sDeviceDescr)
            sManufacturer = sscanData.NormalizeUnit(sDeviceDescr, sSysObject, iSysClass, sModeNum)
            sModelName = sscanData.NormalizeText(sDeviceDescr, sSysObject, iSysClass, sModeNum)

            ' Builds a 16-character stamp of the form yyyyMMddTHHmmssZ from DateTime.UtcNow.
            sScanDatetime = System.DateTime.UtcNow
            sScanDate = sScanDatetime.ToString("yyyy") & sScanDatetime.ToString("MM") & sScanDatetime.ToString("dd") & "T" & sScanDatetime.ToString("HH") & sScanDatetime.ToString("mm") & sScanDatetime.ToString("ss") & "Z"


            ' The same check selects raw copies or StripUnwantedChars for all three groups of
            ' fields. Only the raw branch sets sLocalizedEncoding.
            If sscanData.IsEncodingConfigured() Then

                myScanStruc.sScanDatetime = sScanDate
                myScanStruc.sIPAddress = IPAddress.ToString
                myScanStruc.sMACAddress = sMACAddress
                myScanStruc.sSubnetMask = sSubnetMask
                myScanStruc.sDeviceDescr = sDeviceDescr
                myScanStruc.sManufacturer = sManufacturer
                myScanStruc.sModelName = sModelName
                myScanStruc.sISColor = sISColor
                myScanStruc.sSerialNo = sSerialNumberICU
                myScanStruc.sLocalizedEncoding = sscanData.GetLanguage()
                myScanStruc.sMeterTotal = sTotalMeters
                myScanStruc.sMeterTotalMono = sTotalMonoMeters
                myScanStruc.sMeterTotalColor = sTotalColorMeters
                myScanStruc.sMeterCopierMono = sCopierMonoMeters
                myScanStruc.sMeterCopierColor = sCopierColorMeters
                myScanStruc.sMeterPrintMono = sPrintMonoMeters
                myScanStruc.sMeterPrintColor = sPrintColorMeters
                myScanStruc.sMeterFaxMono = sFaxMonoMeters
                myScanStruc.sMeterScan = sScanMeters
            Else
                ' Every value, including the scan date and the IP address, goes through
                ' StripUnwantedChars with the same "" and False arguments.
                myScanStruc.sScanDatetime = sscanData.StripUnwantedChars(sScanDate, "", False)
                myScanStruc.sIPAddress = sscanData.StripUnwantedChars(IPAddress.ToString, "", False)
                myScanStruc.sMACAddress = sscanData.StripUnwantedChars(sMACAddress, "", False)
                myScanStruc.sSubnetMask = sscanData.StripUnwantedChars(sSubnetMask, "", False)
                myScanStruc.sDeviceDescr = sscanData.StripUnwantedChars(sDeviceDescr, "", False)
                myScanStruc.sManufacturer = sscanData.StripUnwantedChars(sManufacturer, "", False)
                myScanStruc.sModelName = sscanData.StripUnwantedChars(sModelName, "", False)
                myScanStruc.sISColor = sscanData.StripUnwantedChars(sISColor, "", False)
                myScanStruc.sSerialNo = sscanData.StripUnwantedChars(sSerialNumberICU, "", False)
                myScanStruc.sMeterTotal = sscanData.StripUnwantedChars(sTotalMeters, "", False)
                myScanStruc.sMeterTotalMono = sscanData.StripUnwantedChars(sTotalMonoMeters, "", False)
                myScanStruc.sMeterTotalColor = sscanData.StripUnwantedChars(sTotalColorMeters, "", False)
                myScanStruc.sMeterCopierMono = sscanData.StripUnwantedChars(sCopierMonoMeters, "", False)
                myScanStruc.sMeterCopierColor = sscanData.StripUnwantedChars(sCopierColorMeters, "", False)
                myScanStruc.sMeterPrintMono = sscanData.StripUnwantedChars(sPrintMonoMeters, "", False)
                myScanStruc.sMeterPrintColor = sscanData.StripUnwantedChars(sPrintColorMeters, "", False)
                myScanStruc.sMeterFaxMono = sscanData.StripUnwantedChars(sFaxMonoMeters, "", False)
                myScanStruc.sMeterScan = sscanData.StripUnwantedChars(sScanMeters, "", False)

            End If

            If sscanData.IsEncodingConfigured() Then
                myScanStruc.sDisplayLine = sDisplayLine
                myScanStruc.sTonerLevel_Black = sTonerLevel_BLK
                myScanStruc.sTonerLevel_Cyan = sTonerLevel_CYN
                myScanStruc.sTonerLevel_Magenta = sTonerLevel_MAG
                myScanStruc.sTonerLevel_Yellow = sTonerLevel_YLW
                myScanStruc.sTonerCapacity_Black = sTonerCapacity_BLK
                myScanStruc.sTonerCapacity_Cyan = sTonerCapacity_CYN
                myScanStruc.sTonerCapacity_Magenta = sTonerCapacity_MAG
                myScanStruc.sTonerCapacity_Yellow = sTonerCapacity_YLW
                myScanStruc.sLocation = sLocation
                ' The AssetNo field receives the value that ReadMetrics wrote into
                ' sTonerReplaceable.
                myScanStruc.sAssetNo = sTonerReplaceable
                myScanStruc.sErrorState = sErrorState
            Else
                myScanStruc.sDisplayLine = sscanData.StripUnwantedChars(sDisplayLine, "", False)
                myScanStruc.sTonerLevel_Black = sscanData.StripUnwantedChars(sTonerLevel_BLK, "", False)
                myScanStruc.sTonerLevel_Cyan = sscanData.StripUnwantedChars(sTonerLevel_CYN, "", False)
                myScanStruc.sTonerLevel_Magenta = sscanData.StripUnwantedChars(sTonerLevel_MAG, "", False)
                myScanStruc.sTonerLevel_Yellow = sscanData.StripUnwantedChars(sTonerLevel_YLW, "", False)
                myScanStruc.sTonerCapacity_Black = sscanData.StripUnwantedChars(sTonerCapacity_BLK, "", False)
                myScanStruc.sTonerCapacity_Cyan = sscanData.StripUnwantedChars(sTonerCapacity_CYN, "", False)
                myScanStruc.sTonerCapacity_Magenta = sscanData.StripUnwantedChars(sTonerCapacity_MAG, "", False)
                myScanStruc.sTonerCapacity_Yellow = sscanData.StripUnwantedChars(sTonerCapacity_YLW, "", False)
                myScanStruc.sLocation = sscanData.StripUnwantedChars(sLocation, "", False)
                myScanStruc.sAssetNo = sscanData.StripUnwantedChars(sTonerReplaceable, "", False)
                myScanStruc.sErrorState = sscanData.StripUnwantedChars(sErrorState, "", False)
            End If

            If sscanData.IsEncodingConfigured() Then
                myScanStruc.sVendorServiceCodes = VendorServiceCodes
                myScanStruc.sMiscData = MiscData
                myScanStruc.sMaintKits = sMaintKits
                myScanStruc.sTonerSerials = sTonerSerials
                myScanStruc.sFirmware = sFirmware
            Else
                myScanStruc.sVendorServiceCodes = sscanData.StripUnwantedChars(VendorServiceCodes, "", False)
                myScanStruc.sMiscData = sscanData.StripUnwantedChars(MiscData, "", False)
                myScanStruc.sMaintKits = sscanData.StripUnwantedChars(sMaintKits, "", False)
                myScanStruc.sTonerSerials = sscanData.StripUnwantedChars(sTonerSerials, "", False)
                myScanStruc.sFirmware = sscanData.StripUnwantedChars(sFirmware, "", False)
            End If

            ' These are assigned last. A failure at any earlier step skips them, and the structure
            ' is discarded in the Catch anyway.
            myScanStruc.Errors = sscanData.Errors.Values
            myScanStruc.ValueStates = sscanData.ValueStates

        Catch excError As Exception
            ' The exception is logged only when trace is enabled. Otherwise it reaches the caller
            ' unlogged.
            If _log.IsTraceEnabled Then _log.Trace("SCAN ERROR", excError)

            ' Any failure discards every value read so far and reaches the caller as the
            ' exception, after the Finally below.
            myScanStruc = New SCAN_STRUC
            myScanStruc.Const_IPAddress = IPAddress.ToString()
            Throw

        Finally

            ' Runs on success and on failure, and closes a PJL connection left open by the reader
            ' before the reader itself is disposed.
            If (sscanData.PjlClient IsNot Nothing) Then
                _log.Info("[ScanController.Scan_IP] Closing open PJL connection as part of doing inventory of " & IPAddress.ToString())
                sscanData.PjlClient.Close()
            End If

            ' Disposal happens after the PJL client is closed. No reader call may follow this
            ' point.
            sscanData.Dispose()
        End Try

        If _log.IsTraceEnabled Then _log.Trace($"[ScanController.Scan_IP] Scanned IP - Complete => {IPAddress}")
        ' The dictionary is built after the Try, which only a scan without failure reaches.
        Dim scanDict As Dictionary(Of String, PFDataValue) = CreateScanDict(myScanStruc)
        ' Cleanup runs only on the success path, after the dictionary has been built.
        _log.Cleanup()
        Return scanDict

    End Function

    ''' <summary>
    ''' Returns whether the current local time converts to a positive file time. It reads no scan
    ''' state.
    ''' </summary>
    Public Shared Function EnsureLibraryLoads() As Boolean
        Return Date.Now.ToFileTime() > 0
    End Function

    ''' <summary>
    ''' Only suppresses finalization. The class holds no resources of its own, because the reader is
    ''' disposed inside Scan_IP.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Skips Nothing or empty values. Dictionary.Add throws on a duplicate label, and
    ''' CreateScanDict's Catch then returns the dictionary with only the entries added before the
    ''' duplicate.
    ''' </summary>
    Private Shared Sub AddToDictionary(scanStrucItem As String, dataLabel As String, scanDictionary As Dictionary(Of String, PFDataValue), valuestates As Dictionary(Of String, PFValueState.Enum))
        If Not String.IsNullOrEmpty(scanStrucItem) Then
            scanDictionary.Add(dataLabel, PFDataValue.Create(getValueStateForKey(valuestates, dataLabel), scanStrucItem))
        End If
    End Sub

    ''' <summary>
    ''' Builds the result in a fixed order. First come the MAC address, scan date, HP flag and IP
    ''' address, then the plain fields, then the parsed lists, and Errors last. Misc data can
    ''' overwrite an existing entry, but the maintenance kit, toner serial and firmware lists only
    ''' add missing labels. Any exception stops filling, is logged, and the partial dictionary is
    ''' still returned.
    ''' </summary>
    Private Shared Function CreateScanDict(myScanStruc As SCAN_STRUC) As Dictionary(Of String, PFDataValue)

        If _log.IsTraceEnabled Then _log.Trace("[ScanController.Scan_IP] Enter Dictionary Builder")

        Const firmwareLabel As String = "Firmware"

        Dim scanDictionary As New Dictionary(Of String, PFDataValue)

        Try

            ' Scan_IP starts the MAC address as "". The Invalid branch is therefore taken only if
            ' a reader call or StripUnwantedChars yields Nothing. A non-Nothing value is filtered
            ' to printable characters before RawMAC converts it.
            If (myScanStruc.sMACAddress IsNot Nothing) Then
                scanDictionary.Add("MACAddress", PFDataValue.Create(getValueStateForKey(myScanStruc.ValueStates, "MACAddress"), PFTranslator.RawMAC(TextHelper.FilterPrintableChars(myScanStruc.sMACAddress))))
            Else
                scanDictionary.Add("MACAddress", PFDataValue.Create(PFValueState.Enum.Invalid, Nothing))
            End If

            ' These entries are always Valid and are added even when the value is empty.
            scanDictionary.Add("ScanDate", PFDataValue.Create(PFValueState.Enum.Valid, myScanStruc.sScanDatetime))
            scanDictionary.Add("IsHP", PFDataValue.Create(PFValueState.Enum.Valid, If(myScanStruc.IsHPSNMPProxy, "Y", "N")))
            scanDictionary.Add("IPAddress", PFDataValue.Create(PFValueState.Enum.Valid, myScanStruc.sIPAddress))
            ' Only SNMP proxies get this extra entry.
            If (myScanStruc.IsHPSNMPProxy) Then
                scanDictionary.Add("HPVendorOverride", PFDataValue.Create(PFValueState.Enum.Valid, "SNMP Proxy"))
            End If
            ' The unconverted MAC address is kept under its own label, next to the converted
            ' MACAddress entry.
            AddToDictionary(myScanStruc.sMACAddress, "MACAddressOriginal", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sSubnetMask, "SubnetMask", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sDeviceDescr, "DeviceDescr", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sManufacturer, "Manufacturer", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sModelName, "Model", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sISColor, "IsColor", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sSerialNo, "SerialNo", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sLocalizedEncoding, "LocalizedEncoding", scanDictionary, myScanStruc.ValueStates)

            AddToDictionary(myScanStruc.sMeterTotal, "TotalMeter", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sMeterTotalMono, "TotalMeterMono", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sMeterTotalColor, "TotalMeterColor", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sMeterCopierMono, "CopierMonoMeter", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sMeterCopierColor, "CopierColorMeter", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sMeterPrintMono, "PrinterMonoMeter", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sMeterPrintColor, "PrinterColorMeter", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sMeterFaxMono, "FaxMonoMeter", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sMeterScan, "ScanAdfMeter", scanDictionary, myScanStruc.ValueStates)

            AddToDictionary(myScanStruc.sDisplayLine, "DisplayLine", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sTonerLevel_Black, "TonerLevelBlack", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sTonerLevel_Cyan, "TonerLevelCyan", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sTonerLevel_Magenta, "TonerLevelMagenta", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sTonerLevel_Yellow, "TonerLevelYellow", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sTonerCapacity_Black, "TonerCapacityBlack", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sTonerCapacity_Cyan, "TonerCapacityCyan", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sTonerCapacity_Magenta, "TonerCapacityMagenta", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sTonerCapacity_Yellow, "TonerCapacityYellow", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sLocation, "Location", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sAssetNo, "AssetNo", scanDictionary, myScanStruc.ValueStates)
            AddToDictionary(myScanStruc.sErrorState, "ErrorState", scanDictionary, myScanStruc.ValueStates)

            AddToDictionary(myScanStruc.sVendorServiceCodes, "ServiceTag", scanDictionary, myScanStruc.ValueStates)

            If myScanStruc.sMiscData IsNot Nothing Then

                ' Each segment must contain ": " to be used. The label is the getPrefix result
                ' plus the text before the first colon. For example, "Form Factor: Desktop" gives
                ' the label "Meta Form Factor" with the value " Desktop". "Build Time: 10:32"
                ' gives "Firmware: Build Time".
                Dim myMisc() As String = myScanStruc.sMiscData.Split(";"c)
                Dim LoopMisc As Integer = Nothing
                Dim sVal As String = Nothing
                Dim sLabel As String = Nothing
                Dim sPrefix As String = Nothing
                Dim sValue As String = Nothing

                For LoopMisc = 0 To myMisc.Length - 1
                    sVal = myMisc(LoopMisc)
                    If sVal.Contains(": ") Then
                        sPrefix = getPrefix(sVal)
                        sLabel = sPrefix & sVal.Split(":"c)(0)
                        ' Everything after the first colon is kept, so "Build Time: 10:32"
                        ' stores " 10:32".
                        sValue = sVal.Split(New Char() {":"c}, 2)(1)
                        ' Whitespace-only values are dropped. An existing label, including a fixed
                        ' field such as Location, is overwritten, so the last segment wins.
                        If sValue.Trim <> "" Then
                            If Not scanDictionary.ContainsKey(sLabel) Then
                                scanDictionary.Add(sLabel, PFDataValue.Create(getValueStateForKey(myScanStruc.ValueStates, sLabel), sValue))
                            Else
                                scanDictionary(sLabel) = PFDataValue.Create(getValueStateForKey(myScanStruc.ValueStates, sLabel), sValue)
                            End If
                        End If
                    End If
                Next

            End If

            If myScanStruc.sMaintKits IsNot Nothing Then
                Dim misc() As String = myScanStruc.sMaintKits.Split(";"c)
                Dim LoopMisc As Integer = Nothing
                Dim sVal As String = Nothing
                Dim sLabel As String = Nothing
                Dim sValue As String = Nothing

                For LoopMisc = 0 To misc.Length - 1
                    sVal = misc(LoopMisc)
                    If sVal.Contains(": ") Then
                        ' "Fuser: 46% (4560/10000)" becomes "Maint Kit Fuser". Blank values are
                        ' dropped, and a repeated label keeps its first value.
                        sLabel = "Maint Kit " & sVal.Split(":"c)(0)
                        sValue = sVal.Split(New Char() {":"c}, 2)(1)
                        If sValue.Trim <> "" Then
                            If Not scanDictionary.ContainsKey(sLabel) Then
                                scanDictionary.Add(sLabel, PFDataValue.Create(getValueStateForKey(myScanStruc.ValueStates, sLabel), sValue))
                            End If
                        End If
                    End If
                Next
            End If

            If myScanStruc.sTonerSerials IsNot Nothing Then

                Dim myMisc() As String = myScanStruc.sTonerSerials.Split(";"c)
                Dim LoopMisc As Integer = Nothing
                Dim sVal As String = Nothing
                Dim oLabel As String = Nothing
                Dim sLabel As String = Nothing
                Dim sValue As String = Nothing

                For LoopMisc = 0 To myMisc.Length - 1
                    sVal = myMisc(LoopMisc)
                    If sVal.Contains(": ") Then
                        oLabel = sVal.Split(":"c)(0)
                        ' "Drum: X1" becomes "Meta Drum", while "Meta Drum: X1" keeps its label.
                        If oLabel Is Nothing OrElse oLabel.StartsWith("Meta ") Then
                            sLabel = oLabel
                        Else
                            sLabel = "Meta " & oLabel
                        End If
                        sValue = sVal.Split(New Char() {":"c}, 2)(1)
                        ' Unlike the other lists, only an empty value is dropped. A segment such
                        ' as "Drum: " keeps its single-space value.
                        If Not String.IsNullOrEmpty(sValue) Then
                            If Not scanDictionary.ContainsKey(sLabel) Then
                                scanDictionary.Add(sLabel, PFDataValue.Create(getValueStateForKey(myScanStruc.ValueStates, sLabel), sValue))
                            End If
                        End If
                    End If
                Next
            End If

            If myScanStruc.sFirmware IsNot Nothing Then
                Dim misc() As String = myScanStruc.sFirmware.Split(";"c)
                Dim LoopMisc As Integer = Nothing
                Dim sVal As String = Nothing
                Dim sLabel As String = Nothing
                Dim sValue As String = Nothing

                For LoopMisc = 0 To misc.Length - 1
                    sVal = misc(LoopMisc)
                    If sVal.Contains(": ") Then
                        ' "Engine: 2.1" becomes "Firmware Engine" with the value " 2.1". Blank
                        ' values are dropped, and the first occurrence wins.
                        sLabel = firmwareLabel & " " & sVal.Split(":"c)(0)
                        sValue = sVal.Split(New Char() {":"c}, 2)(1)
                        If sValue.Trim <> "" Then
                            If Not scanDictionary.ContainsKey(sLabel) Then
                                scanDictionary.Add(sLabel, PFDataValue.Create(getValueStateForKey(myScanStruc.ValueStates, sLabel), sValue))
                            End If
                        End If
                    End If
                Next
            End If

            ' Added after every parsed list. If an earlier step throws, this entry is missing from
            ' the returned dictionary.
            scanDictionary.Add("Errors", New PFDataValueErrors(getValueStateForKey(myScanStruc.ValueStates, "Errors"), myScanStruc.Errors.ToArray))

            If _log.IsTraceEnabled Then _log.Trace("[ScanController.Scan_IP] leaving xmlwriter section")


        Catch exc2 As Exception
            ' Only the message is logged as an error. The stack trace is passed as a function, so
            ' it is produced only if the logger evaluates it at trace level.
            _log.Error($"[ScanController.Scan_IP] Error => {exc2.Message}")
            _log.Trace(Function() exc2.StackTrace)
        End Try
        Return scanDictionary

    End Function

    ''' <summary>
    ''' Checks the whole segment, value included, against three groups in order, and returns the
    ''' prefix of the first group that matches. Matching uses String.StartsWith, which is
    ''' case-sensitive. Entries ending in a space need more text after them: "FW Version: 3" matches
    ''' "FW ", but "FW: 3" does not.
    ''' </summary>
    Private Shared Function getPrefix(Datalabel As String) As String
        Try
            If Datalabel.StartsWith("Adhered Power Cords") _
                OrElse Datalabel.StartsWith("Cover Type") _
                OrElse Datalabel.StartsWith("Detachable Power Cords") _
                OrElse Datalabel.StartsWith("Enclosure") _
                OrElse Datalabel.StartsWith("Form Factor") _
                OrElse Datalabel.StartsWith("OS Version") _
                OrElse Datalabel.StartsWith("Power Cords") _
                OrElse Datalabel.StartsWith("Ship Qty") _
                OrElse Datalabel.StartsWith("Ship UPC") _
                OrElse Datalabel.StartsWith("SKU Base") _
                OrElse Datalabel.StartsWith("SKU Modifier") _
                OrElse Datalabel.StartsWith("Supports Windows 7") _
                OrElse Datalabel.StartsWith("Supports Windows 8") _
                OrElse Datalabel.StartsWith("Supports Windows 10") _
                         Then
                ' Labels in this group are stored as "Meta <label>".
                Return "Meta "

            ElseIf Datalabel.StartsWith("Region") Then
                ' A segment starting with "Region" gets "Region " added in front of its own label.
                Return "Region "

            ElseIf Datalabel.StartsWith("DNS Name") _
                OrElse Datalabel.StartsWith("Asset Name") _
                OrElse Datalabel.StartsWith("Assigned to") _
                OrElse Datalabel.StartsWith("Base Print Speed") _
                OrElse Datalabel.StartsWith("Base Ship Qty") _
                OrElse Datalabel.StartsWith("Bootloader Version") _
                OrElse Datalabel.StartsWith("Build Date") _
                OrElse Datalabel.StartsWith("Build Day") _
                OrElse Datalabel.StartsWith("Build SKU") _
                OrElse Datalabel.StartsWith("Build Time") _
                OrElse Datalabel.StartsWith("Card Cage Info") _
                OrElse Datalabel.StartsWith("Card Cage Part Number") _
                OrElse Datalabel.StartsWith("Container Size") _
                OrElse Datalabel.StartsWith("Device Vendor") _
                OrElse Datalabel.StartsWith("Email Address") _
                OrElse Datalabel.StartsWith("Flash Version") _
                OrElse Datalabel.StartsWith("Formatter Config") _
                OrElse Datalabel.StartsWith("Formatter Speed") _
                OrElse Datalabel.StartsWith("Graffiti Status") _
                OrElse Datalabel.StartsWith("Last Service Date") _
                OrElse Datalabel.StartsWith("MIO Part Number") _
                OrElse Datalabel.StartsWith("Mio Total Capacity") _
                OrElse Datalabel.StartsWith("MIO Type") _
                OrElse Datalabel.StartsWith("Model Bit Map") _
                OrElse Datalabel.StartsWith("Mono or Color") _
                OrElse Datalabel.StartsWith("Paper Handling Accessories") _
                OrElse Datalabel.StartsWith("Part Number") _
                OrElse Datalabel.StartsWith("Printer Configuration") _
                OrElse Datalabel.StartsWith("Printer Language") _
                OrElse Datalabel.StartsWith("Printer Model") _
                OrElse Datalabel.StartsWith("Product Number") _
                OrElse Datalabel.StartsWith("Rimage Slots Installed") _
                OrElse Datalabel.StartsWith("Scanner Status") _
                OrElse Datalabel.StartsWith("Secure Erase Status") _
                OrElse Datalabel.StartsWith("Series Number") _
                OrElse Datalabel.StartsWith("Target Vendor") _
                OrElse Datalabel.StartsWith("Toner Part Numbers") _
                OrElse Datalabel.StartsWith("Vendor Error Code History") _
                OrElse Datalabel.StartsWith("Vendor Error Code History Date") _
                OrElse Datalabel.StartsWith("Vendor Error Code") _
                OrElse Datalabel.StartsWith("Vendor Model") _
                OrElse Datalabel.StartsWith("Wireless Certificate") _
                OrElse Datalabel.StartsWith("Accessory ") _
                OrElse Datalabel.StartsWith("Input Tray Capacity ") _
                OrElse Datalabel.StartsWith("Main Tray Sensor ") _
                OrElse Datalabel.StartsWith("Paper Supply ") _
                OrElse Datalabel.StartsWith("Media Source ") _
                OrElse Datalabel.StartsWith("Media Tray ") _
                OrElse Datalabel.StartsWith("Media Tray Pick ") _
                OrElse Datalabel.StartsWith("Media Tray Type ") _
                OrElse Datalabel.StartsWith("FW ") _
                OrElse Datalabel.StartsWith("Printer Name ") _
                OrElse Datalabel.StartsWith("ES ") _
                OrElse Datalabel.StartsWith("RIP ") _
                OrElse Datalabel.StartsWith("AP ") _
                OrElse Datalabel.StartsWith("CSI ") _
                OrElse Datalabel.StartsWith("ENG ") _
                OrElse Datalabel.StartsWith("Bootbar ") _
                OrElse Datalabel.StartsWith("CIS ") _
                OrElse Datalabel.StartsWith("CIU ") _
                OrElse Datalabel.StartsWith("Controller ") _
                OrElse Datalabel.StartsWith("Software CD Version ") _
                OrElse Datalabel.StartsWith("Drivers ") _
                OrElse Datalabel.StartsWith("Average Usage RX ") _
                OrElse Datalabel.StartsWith("Bandwidth TX ") _
                OrElse Datalabel.StartsWith("Bandwidth Peak RX ") _
                OrElse Datalabel.StartsWith("Bandwidth Peak TX ") _
                OrElse Datalabel.StartsWith("Up Time ") _
                OrElse Datalabel.StartsWith("Window Update ") _
                OrElse Datalabel.StartsWith("Card Cage ") _
                OrElse Datalabel.StartsWith("MIO ") _
                OrElse Datalabel.StartsWith("Finisher ") _
                OrElse Datalabel.StartsWith("Engine ") _
                OrElse Datalabel.StartsWith("Firmware ") _
                OrElse Datalabel.StartsWith("Bootcode ") _
                OrElse Datalabel.StartsWith("GDI ") _
                OrElse Datalabel.StartsWith("System ") _
                OrElse Datalabel.StartsWith("System Box ") _
                OrElse Datalabel.StartsWith("System Box Variant ") _
                OrElse Datalabel.StartsWith("MAC ") _
                OrElse Datalabel.StartsWith("Scanner System ") _
                OrElse Datalabel.StartsWith("Service ") _
                         Then
                ' This prefix ends in a colon and a space, so these keys look like "Firmware:
                ' Build Date".
                Return "Firmware: "

            End If
            ' Labels that match no group are stored without a prefix.
            Return ""
        Catch ex As Exception
            ' Any exception, for example from a Nothing label, yields an empty prefix.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the state stored for the exact key. It falls back to Invalid when the dictionary is
    ''' Nothing or the key is missing.
    ''' </summary>
    Private Shared Function getValueStateForKey(valueStateDict As Dictionary(Of String, PFValueState.Enum), key As String) As PFValueState.Enum
        Dim value As PFValueState.Enum = PFValueState.Enum.Invalid
        If valueStateDict IsNot Nothing Then
            If valueStateDict.ContainsKey(key) Then
                value = valueStateDict(key)
            End If
        End If
        Return value
    End Function

End Class




End Namespace
