' Builds a plain-text list of meters whose value is above zero and whose state is Bad, one
' "name(BAD): value" line each. BuildReport creates a MeterScanner from the stored settings, runs
' Initialize and then Scan, and appends lines from the scanner, its interpreted meters and its
' named meters in that order. FormatBadMeters applies the filter and formatting to one dictionary.
' Any exception is logged and gives an empty string instead of a partial report.
Imports IXMEBEX.Edge.Common.Helpers
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports IXMEBEX.Fallback.PELRARIO.Common.ScanData
Imports IXMEBEX.Fallback.PELRARIO.Common.XmlModels
Imports Support
Imports IXMEBEX.Fallback.PELRARIO.Common.Helpers

Friend Class SnmpMeterReport
    Private ReadOnly isGprs As Boolean
    Private ReadOnly snmpClient As ISnmpClient
    Private ReadOnly community As String
    Private ReadOnly ipAddress As String
    Private ReadOnly extendedScan As Boolean
    Private Shared ReadOnly DiagnosticLog As AppendedLogger = AppendedLogger.GetLogger(StringTable.ReadString(98596))

    ''' <summary>
    ''' When the caller leaves community out, "public" is used.
    ''' </summary>
    Public Sub New(
            isGprs As Boolean,
            ipAddress As String,
            extendedScan As Boolean,
            snmpClient As ISnmpClient,
            Optional community As String = "public")
        Me.isGprs = isGprs
        Me.snmpClient = snmpClient
        Me.community = community
        Me.ipAddress = ipAddress
        Me.extendedScan = extendedScan
    End Sub

    Public Function BuildReport() As String
        Dim report As String = ""

        Try


            Dim scanner = New MeterScanner(ipAddress, extendedScan, snmpClient, community)

            ' Initialize runs before Scan, and the meter collections read below are read only
            ' after both calls.
            scanner.Initialize()
            scanner.Scan()

            report &= FormatBadMeters(scanner)

            ' On GPRS each interpreted-meter line gets the "Interpretation Not possible for GPRS"
            ' prefix; otherwise the prefix is empty.
            report &= FormatBadMeters(scanner.InterpretedMeters, If(isGprs, "Interpretation Not possible for GPRS", ""))

            For Each namedEntry In scanner.NamedMeters
                ' Entries with a blank name or no meter object add nothing.
                If HelperExtensions.IsNullOrWhiteSpace(namedEntry.Key) OrElse namedEntry.Value Is Nothing Then
                    Continue For
                End If

                With namedEntry.Value
                    If .Value > 0 AndAlso .State = BarState.Bad Then
                        report &= namedEntry.Key & "(BAD): " & .Value & vbNewLine
                    End If
                End With
            Next

        Catch ex As Exception
            DiagnosticLog.Error("FrequencyScan Generation Exception: ", ex.Message)
            If DiagnosticLog.IsTraceEnabled Then DiagnosticLog.Trace(ex.StackTrace)
            ' Lines already gathered are dropped, so callers see either the whole report or "".
            Return ""
        End Try

        Return report

    End Function

    Private Shared Function FormatBadMeters(meters As Dictionary(Of MeterKey, MeterEntry), Optional prefix As String = "") As String
        Dim report As String = String.Empty

        For Each meterPair In meters
            Dim entry = meterPair.Value
            If entry IsNot Nothing Then
                Select Case True
                    ' A value of 3 in state Bad adds "prefix + display name(BAD): 3"; a value of 0
                    ' or a state other than Bad adds nothing.
                    Case entry.Value > 0 AndAlso entry.State = BarState.Bad
                        report &= prefix & KeyNames.ToDisplayName(meterPair.Key) & "(BAD): " & entry.Value & vbNewLine
                End Select
            End If
        Next

        Return report
    End Function

End Class
