' Reads printer details over SNMP through the injected ISnmpClient and can open a PJL TCP
' connection through the PjlConnector. ReadPrinterStatus fetches a description first and uses its
' prefix to decide whether to try ConnectPjlIfEnabled. It then sets its validity and reachability
' outputs from further MIB reads. GetPrinterValue dispatches on a trimmed, upper-cased value name
' to one of three read-and-reformat paths and records in the shared ValueStates dictionary where a
' value came from. When the live read is empty it falls back to _mibDefinitions and then to the
' FieldParser that the constructor builds with the given timeout.
Partial Friend Class SnmpValueReader2
    Implements IDisposable
    Private _enableLogging As Boolean
    Private _mibTimeout As Integer
    Public SnmpClient As ISnmpClient
    Private _formatter As FieldParser
    Private _gateway As PjlConnector = New PjlConnector()
    Private _resolver As AddressFormatter = New AddressFormatter()
    Private _fallbackHandler As SnmpValueTable
    Private _mibDefinitions As MibDefinitionSet

    ' temp quick fix for "proxy mode connection" in NORVEVO provider
    Private _bulkEnabled As Boolean = (EmbeddedResource.ReadInt32(18012) <> 0)
    Public Property IsHPSNMPProxy() As Boolean
        Get
            Return _bulkEnabled
        End Get
        Set(value As Boolean)
            _bulkEnabled = value
        End Set
    End Property

    Private _pjlClient As System.Net.Sockets.TcpClient
    ''' <summary>
    ''' GetPrinterValue writes entries here through the indexer, never Add, so a key holds only its
    ''' latest state. Nothing in this class clears it, so entries outlive a single call.
    ''' </summary>
    Public ValueStates As Dictionary(Of String, IXMEBEX.Fallback.PELRARIO.Common.PFValueState.Enum) = New Dictionary(Of String, IXMEBEX.Fallback.PELRARIO.Common.PFValueState.Enum)()

    ''' <summary>
    ''' The Pjl Tcp client
    ''' </summary>
    Public Property PjlClient() As System.Net.Sockets.TcpClient
        Get
            Return _pjlClient
        End Get
        Set(value As System.Net.Sockets.TcpClient)
            _pjlClient = value
        End Set
    End Property

    Public Config As SnmpWalker

    Private _errors As Support.ErrorLog = New Support.ErrorLog()
    Public Property Errors() As Support.ErrorLog
        Get
            Return _errors
        End Get
        Set(value As Support.ErrorLog)
            _errors = value
        End Set
    End Property

    ''' <summary>
    ''' Shared by every instance; the logger name comes from the string table.
    ''' </summary>
    Private Shared ReadOnly _logger As IXMEBEX.Edge.Common.Helpers.AppendedLogger = IXMEBEX.Edge.Common.Helpers.AppendedLogger.GetLogger(StringTable.ReadString(54116))

    ''' <summary>
    ''' The timeout is handed to the FieldParser here, so changing _mibTimeout later does not affect
    ''' that parser.
    ''' </summary>
    Public Sub New(ByVal enableLogging As Boolean, ByVal client As ISnmpClient, ByVal timeout As Integer)
        Me._enableLogging = enableLogging
        Me._mibTimeout = timeout
        Me._formatter = New FieldParser(Me._mibTimeout)
        Me.SnmpClient = client
    End Sub

    ''' <summary>
    ''' isValid and isReachable are first set to resource defaults and change again only on the
    ''' early-exit path or after the eligibility check passes. pjlState changes only when
    ''' ConnectPjlIfEnabled actually connects.
    ''' </summary>
    Public Sub ReadPrinterStatus(ByVal host As String, ByRef isValid As Boolean, ByRef isReachable As Boolean, ByVal community As String, ByVal timeout As Integer, ByRef pjlState As Integer)
        Dim address As String = host
        Dim snmpCommunity As String = community
        Dim snmpTimeout As Integer = timeout
        Dim useUpperCase As Boolean = (EmbeddedResource.ReadInt32(2844) <> 0)
        Dim description As String = Me.GetUpperMibValue(address, snmpCommunity, snmpTimeout, useUpperCase)
        isValid = (EmbeddedResource.ReadInt32(2848) <> 0)
        isReachable = (EmbeddedResource.ReadInt32(2852) <> 0)

        ' A Nothing description leaves both outputs at their defaults and skips every further SNMP
        ' read.
        If (description IsNot Nothing) Then
            If description.StartsWith(StringTable.ReadString(4587)) Then
                Me.ConnectPjlIfEnabled(host, community, timeout, pjlState)
            End If

            Dim mibValue As String = Me.SnmpClient.GetMIBValue(host, StringTable.ReadString(10598), community, timeout, EmbeddedResource.ReadInt32(2856) <> 0, EmbeddedResource.ReadInt32(2860) <> 0, EmbeddedResource.ReadInt32(2864) <> 0, EmbeddedResource.ReadInt32(2868) <> 0).Trim

            ' OrElse short-circuits, so the tree walk runs only when the first value is no longer
            ' than the resource threshold. Either condition sets the outputs and exits before
            ' IsEligibleDevice is consulted.
            If mibValue.Length > EmbeddedResource.ReadInt32(2872) OrElse Me.SnmpClient.SNMP_GetAllTreeValues(host, StringTable.ReadString(10653), community, timeout, EmbeddedResource.ReadInt32(2876) <> 0, EmbeddedResource.ReadInt32(2880) <> 0).Count > EmbeddedResource.ReadInt32(2884) Then
                mibValue = CStr(Support.TextHelper.ToDisplayValue(mibValue))
                isValid = (EmbeddedResource.ReadInt32(2888) <> 0)
                isReachable = (EmbeddedResource.ReadInt32(2892) <> 0)
                Exit Sub
            End If

            ' Both flags are updated only when the device is eligible and the trimmed string read
            ' for it is non-empty.
            If Me.IsEligibleDevice(host, description) Then

                If ReadMibString(description, host, community, timeout).Trim <> "" Then
                    isValid = (EmbeddedResource.ReadInt32(2900) <> 0)
                    isReachable = (EmbeddedResource.ReadInt32(2904) <> 0)
                End If

            End If
        End If
    End Sub

    Private Sub ConnectPjlIfEnabled(ByVal host As String, ByVal community As String, ByVal timeout As Integer, ByRef pjlState As Integer)
        Dim pjlSetting As Integer = EmbeddedResource.ReadInt32(2908)
        Dim pjlValue As String = Me.SnmpClient.GetMIBValue(host, StringTable.ReadString(10700), community, timeout, EmbeddedResource.ReadInt32(2912) <> 0, EmbeddedResource.ReadInt32(2916) <> 0, EmbeddedResource.ReadInt32(2920) <> 0, EmbeddedResource.ReadInt32(2924) <> 0)

        ' TryParse overwrites the resource default in pjlSetting, and a Nothing or non-numeric
        ' reply makes it return False. In that case no connection is attempted and pjlState is
        ' left untouched.
        If Integer.TryParse(pjlValue, pjlSetting) Then
            If pjlSetting = EmbeddedResource.ReadInt32(2928) Then
                Me.PjlClient = Me._gateway.Connect(host.ToString)
                pjlState = EmbeddedResource.ReadInt32(2932)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The whole body runs inside Try, so any exception, including the deliberate Throw in the date
    ''' branch, yields an empty string. A name matching no Case also returns an empty string.
    ''' </summary>
    Public Function GetPrinterValue(ByVal host As String, ByVal valueName As String, ByVal community As String, ByVal timeout As Integer) As String
        Dim result As String = ""

        Dim rawValue As String = ""
        Try
            Select Case valueName.Trim.ToUpper
                Case StringTable.ReadString(10763)
                    rawValue = Me.SnmpClient.GetMIBValue(host, StringTable.ReadString(10798), community, timeout, EmbeddedResource.ReadInt32(2952) <> 0, EmbeddedResource.ReadInt32(2956) <> 0, EmbeddedResource.ReadInt32(2960) <> 0, EmbeddedResource.ReadInt32(2964) <> 0)
                    ' VB array bounds are upper bounds, so New Char(n - 1) creates exactly n
                    ' elements for Split.
                    Dim separators As Char() = New Char(EmbeddedResource.ReadInt32(2968) - 1) {}
                    separators(EmbeddedResource.ReadInt32(2972)) = ChrW(EmbeddedResource.ReadInt32(2976))
                    Dim parts As String() = rawValue.Split(separators)

                    ' With more parts than the threshold, each part is decoded through HexToText
                    ' and concatenated; otherwise the raw reply is used unchanged.
                    If parts.Length > EmbeddedResource.ReadInt32(2980) Then

                        For Each part As String In parts
                            result &= Support.TextHelper.HexToText(part)
                        Next

                    Else
                        result = rawValue
                    End If

                    ' Remove and Insert throw if the text is shorter than the resource offsets.
                    ' The Catch below then turns that into an empty result.
                    If result <> "" Then
                        result = result.Remove(EmbeddedResource.ReadInt32(2996), EmbeddedResource.ReadInt32(3000))
                        result = result.Insert(EmbeddedResource.ReadInt32(3004), StringTable.ReadString(4669))
                        result &= StringTable.ReadString(4687)
                    End If

                ' Sources are tried in order: the live SNMP read, then stored MIB definitions,
                ' then two text formats read through the FieldParser. Each later source runs only
                ' while result is still null or empty.
                Case StringTable.ReadString(4293)
                    Dim valueKey As String = StringTable.ReadString(10867)
                    Dim snmpValue As String = Support.TextHelper.NormalizeValue(Me.SnmpClient.GetMIBValue(host, StringTable.ReadString(10912), community, timeout, EmbeddedResource.ReadInt32(3008) <> 0, EmbeddedResource.ReadInt32(3012) <> 0, EmbeddedResource.ReadInt32(3016) <> 0, EmbeddedResource.ReadInt32(3020) <> 0))

                    If snmpValue IsNot Nothing Then
                        result = snmpValue
                        ' The indexer replaces any state already stored for valueKey, so a repeated
                        ' read on the same instance keeps the value.
                        Me.ValueStates(valueKey) = CType(EmbeddedResource.ReadInt32(3024), IXMEBEX.Fallback.PELRARIO.Common.PFValueState.Enum)
                    End If

                    ' A normalized value that is empty but not Nothing still records the first
                    ' state. That state is replaced only if a stored value is found below.
                    If String.IsNullOrEmpty(result) AndAlso Me._mibDefinitions IsNot Nothing Then

                        If Me._mibDefinitions.AllValues.ContainsKey(valueKey) Then
                            ' Only a non-empty stored value replaces result and records the second
                            ' state.
                            Dim storedValue As String = Me.FirstNonEmpty(Me._mibDefinitions.AllValues(valueKey))

                            If Not String.IsNullOrEmpty(storedValue) Then
                                result = storedValue
                                Me.ValueStates(valueKey) = CType(EmbeddedResource.ReadInt32(3028), IXMEBEX.Fallback.PELRARIO.Common.PFValueState.Enum)
                            End If

                        End If
                    End If

                    If String.IsNullOrEmpty(result) Then
                        ' The lookup key is the host wrapped between two string-table pieces. Only
                        ' a non-blank line is handed to the first parser, and ValueStates is not
                        ' updated on either FieldParser path.
                        Dim firstLine As String = Me._formatter.ReadField(StringTable.ReadString(10967) & host & StringTable.ReadString(10982))

                        If firstLine.Trim <> "" Then
                            Me._formatter.ParseFirstFormat(firstLine, result, Nothing, Nothing)
                        End If

                    End If

                    If String.IsNullOrEmpty(result) Then
                        Dim secondLine As String = Me._formatter.ReadField(StringTable.ReadString(10967) & host & StringTable.ReadString(11089))

                        If secondLine.Trim <> "" Then
                            Me._formatter.ParseSecondFormat(secondLine, result, Nothing, Nothing)
                        End If
                    End If

                ' Both names share this branch, and the first matching Case wins. result comes
                ' from ReadFirstNonEmptyOid before a fixed-length prefix is removed from it.
                Case StringTable.ReadString(10768), StringTable.ReadString(10779)
                    Me.ReadFirstNonEmptyOid(host, community, result)
                    result = result.Remove(EmbeddedResource.ReadInt32(3040), EmbeddedResource.ReadInt32(3044))
                    Dim timeIndex As Integer = result.IndexOf(StringTable.ReadString(11118))

                    ' A marker found at too low an index cannot supply the text taken before it,
                    ' so the branch throws and the caller gets an empty string.
                    If timeIndex < EmbeddedResource.ReadInt32(3048) Then
                        Throw New Exception
                    End If

                    ' The time text is cut from a window that starts before the marker. The marker
                    ' is then stripped from that text, and the window is removed from result so
                    ' that only the date part reaches Date.Parse.
                    Dim timePart As String = result.Substring(timeIndex - EmbeddedResource.ReadInt32(3052), EmbeddedResource.ReadInt32(3056))
                    timePart = timePart.Replace(StringTable.ReadString(11118), "")
                    timePart = timePart.Remove(EmbeddedResource.ReadInt32(3060), EmbeddedResource.ReadInt32(3064))
                    result = result.Remove(timeIndex - EmbeddedResource.ReadInt32(3068), EmbeddedResource.ReadInt32(3072))
                    ' Date.Parse without a provider uses the current culture, and a
                    ' FormatException here also ends in an empty result.
                    Dim parsedDate As Date = Date.Parse(result)
                    ' Month and day each get a string-table prefix when below their thresholds.
                    ' The time part, enclosed in the same two pieces used by the first branch,
                    ' follows them.
                    result = parsedDate.Year.ToString & If(parsedDate.Month < EmbeddedResource.ReadInt32(3088), StringTable.ReadString(11121) & parsedDate.Month.ToString, parsedDate.Month.ToString) & If(parsedDate.Day < EmbeddedResource.ReadInt32(3096), StringTable.ReadString(11121) & parsedDate.Day.ToString, parsedDate.Day.ToString) & StringTable.ReadString(4669) & timePart & StringTable.ReadString(4687)
            End Select
        Catch ex As Exception
            ' Every exception is swallowed here, so callers cannot tell a failed read from an
            ' empty value.
            result = ""
        End Try

        Return result
    End Function

End Class
