' Meter values and the meter-session types SnmpMeterReader and SnmpMeterReport use.
Imports IXMEBEX.Fallback.PELRARIO.Common.ScanData

Namespace Global.Support
    ''' <summary>A value read from a device together with the raw text it was read from.</summary>
    Public Interface IValueHolder(Of T)
        Property Value As T
        Property RawValue As String
    End Interface

    ''' <summary>The name of a meter and the phase (reading pass) in which it was filled.</summary>
    Public Interface IMeterState
        ReadOnly Property Name As String
        ReadOnly Property Phase As Integer
        ReadOnly Property State As IXMEBEX.Fallback.PELRARIO.Common.PFValueState.Enum
    End Interface

    ''' <summary>Meters by key.</summary>
    Public Interface IMeterIndex(Of TKey, TMeter)
        ReadOnly Property MeterCollection As Dictionary(Of TKey, TMeter)
        ReadOnly Property Meter(key As TKey) As TMeter
    End Interface

    ''' <summary>A source of meters that also keeps the meters counted while no job ran.</summary>
    Public Interface IMeterSource
        ReadOnly Property StandingNoLoads As Dictionary(Of MeterKey, Global.Monitoring.MeterEntry)
    End Interface
End Namespace

''' <summary>Whether a meter reading could be taken as it is.</summary>
Friend Enum BarState
    Good
    Bad
End Enum

''' <summary>
''' One meter. Value stays below zero until a reading is parsed; RawValue holds the text it comes
''' from.
''' </summary>
Public Class MeterEntry
    Implements Support.IValueHolder(Of Decimal), Support.IMeterState

    Private _rawValue As String = ""

    Public Sub New(name As String, Optional phase As Integer = 0)
        Me.Name = name
        Me.Phase = phase
    End Sub

    Public ReadOnly Property Name As String Implements Support.IMeterState.Name
    Public Property Phase As Integer Implements Support.IMeterState.Phase
    Public Property Value As Decimal = -1D Implements Support.IValueHolder(Of Decimal).Value
    Friend Property State As BarState = BarState.Good
    Public Property ValueState As IXMEBEX.Fallback.PELRARIO.Common.PFValueState.Enum Implements Support.IMeterState.State

    Public Property RawValue As String Implements Support.IValueHolder(Of Decimal).RawValue
        Get
            Return _rawValue
        End Get
        Set(value As String)
            _rawValue = If(value, "")
        End Set
    End Property

    ''' <summary>Takes the raw text as the value; text that is no number marks the meter bad.</summary>
    Public Sub Parse()
        If _rawValue.Trim() = "" Then Return
        Dim parsed As Decimal
        If Decimal.TryParse(_rawValue.Trim(), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, parsed) Then
            Value = parsed
        Else
            State = BarState.Bad
        End If
    End Sub
End Class

''' <summary>
''' The meters of one device for one NORVEVO reading pass: meters named in the NORVEVO file
''' (lines "MeterKey=value", and "StandingNoLoad.MeterKey=value" for meters counted while no job
''' ran), filled later from the stored configuration, then parsed.
''' </summary>
Friend Class SnmpSession
    Inherits Dictionary(Of MeterKey, MeterEntry)
    Implements Support.IMeterIndex(Of MeterKey, MeterEntry), Support.IMeterSource

    Private Const StandingNoLoadPrefix As String = "StandingNoLoad."
    Private ReadOnly _norvevoFilesPath As String
    Private ReadOnly _isDeviceConfigurator As Boolean
    Private ReadOnly _standingNoLoads As New Dictionary(Of MeterKey, MeterEntry)

    Public Sub New(norvevoFilesPath As String, isDeviceConfigurator As Boolean, snmp As ISnmpClient, community As String)
        _norvevoFilesPath = norvevoFilesPath
        _isDeviceConfigurator = isDeviceConfigurator
    End Sub

    Public ReadOnly Property MeterCollection As Dictionary(Of MeterKey, MeterEntry) Implements Support.IMeterIndex(Of MeterKey, MeterEntry).MeterCollection
        Get
            Return Me
        End Get
    End Property

    ''' <summary>The meter for a key; a meter not yet known is added unread.</summary>
    Public ReadOnly Property Meter(key As MeterKey) As MeterEntry Implements Support.IMeterIndex(Of MeterKey, MeterEntry).Meter
        Get
            If Not ContainsKey(key) Then Add(key, New MeterEntry(key.ToString()))
            Return Item(key)
        End Get
    End Property

    Public ReadOnly Property StandingNoLoads As Dictionary(Of MeterKey, MeterEntry) Implements Support.IMeterSource.StandingNoLoads
        Get
            Return _standingNoLoads
        End Get
    End Property

    ''' <summary>Reads the NORVEVO file if there is one; a missing file leaves every meter unread.</summary>
    Public Sub LoadNorvevoFile()
        If String.IsNullOrEmpty(_norvevoFilesPath) OrElse Not IO.File.Exists(_norvevoFilesPath) Then Return
        For Each line As String In IO.File.ReadAllLines(_norvevoFilesPath)
            Dim separator As Integer = line.IndexOf("="c)
            If separator <= 0 Then Continue For
            Dim name As String = line.Substring(0, separator).Trim()
            Dim target As Dictionary(Of MeterKey, MeterEntry) = Me
            If name.StartsWith(StandingNoLoadPrefix, StringComparison.OrdinalIgnoreCase) Then
                name = name.Substring(StandingNoLoadPrefix.Length)
                target = _standingNoLoads
            End If
            Dim key As MeterKey
            If Not [Enum].TryParse(name, True, key) Then Continue For
            Dim entry As New MeterEntry(key.ToString(), If(_isDeviceConfigurator, 1, 0))
            entry.RawValue = line.Substring(separator + 1)
            target(key) = entry
        Next
    End Sub

    ''' <summary>Turns every meter's raw text into its value.</summary>
    Public Sub ParseData()
        For Each entry As MeterEntry In Values
            entry.Parse()
        Next
        For Each entry As MeterEntry In _standingNoLoads.Values
            entry.Parse()
        Next
    End Sub
End Class

''' <summary>
''' Reads a device's page meters from the Printer MIB's marker life counts (prtMarkerLifeCount,
''' 1.3.6.1.2.1.43.10.2.1.4). The first marker is the life count; every marker is also kept by name.
''' </summary>
Friend Class MeterScanner
    Inherits Dictionary(Of MeterKey, MeterEntry)

    Private Const MarkerLifeCountOid As String = "1.3.6.1.2.1.43.10.2.1.4"
    Private ReadOnly _snmp As ISnmpClient
    Private ReadOnly _community As String
    Private ReadOnly _extendedScan As Boolean
    Private _results As MibResults

    Public ReadOnly InterpretedMeters As New Dictionary(Of MeterKey, MeterEntry)
    Public ReadOnly NamedMeters As New Dictionary(Of String, MeterEntry)

    Public Sub New(ipAddress As String, extendedScan As Boolean, snmp As ISnmpClient, Optional community As String = "public")
        _snmp = snmp
        _community = community
        _extendedScan = extendedScan
    End Sub

    Public Sub Initialize()
        _results = _snmp.GetBulk(MarkerLifeCountOid, _community, _extendedScan)
    End Sub

    Public Sub Scan()
        If _results Is Nothing Then Return
        For Each result As MibResult In _results
            If result Is Nothing Then Continue For
            Dim entry As New MeterEntry("Marker " & result.OidString.Substring(result.OidString.LastIndexOf("."c) + 1))
            entry.RawValue = result.ReturnedValue
            entry.Parse()
            NamedMeters(entry.Name) = entry
            If Not ContainsKey(MeterKey.Lifecount) Then
                Add(MeterKey.Lifecount, entry)
                InterpretedMeters(MeterKey.Lifecount) = entry
            End If
        Next
    End Sub
End Class

''' <summary>Display forms of meter keys.</summary>
Friend NotInheritable Class KeyNames
    Public Shared Function ToDisplayName(key As MeterKey) As String
        Return Support.TextHelper.FormatName(key.ToString())
    End Function
End Class

''' <summary>Report forms of meter keys.</summary>
Friend NotInheritable Class OidFormatter
    Public Shared Function FormatKey(key As MeterKey) As String
        Return key.ToString()
    End Function
End Class
