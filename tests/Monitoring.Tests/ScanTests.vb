Imports System.IO
Imports System.Net
Imports System.Threading
Imports IXMEBEX.Edge.Common.Communication
Imports IXMEBEX.Edge.Common.Models
Imports IXMEBEX.Edge.Engine.Communication
Imports IXMEBEX.Edge.Engine.Configuration
Imports IXMEBEX.Edge.Engine.Models
Imports IXMEBEX.Edge.Engine.Scanning
Imports Xunit

''' <summary>Runs stubs/snmpd/start.sh (snmpd on udp:127.0.0.1:161, needs root) and the engine's SNMP queue as EdgeEngine builds it.</summary>
Public Class SnmpdStandIn
    Public Sub New()
        Dim dir As New DirectoryInfo(Path.GetDirectoryName(GetType(SnmpdStandIn).Assembly.Location))
        While Not File.Exists(Path.Combine(dir.FullName, "stubs", "snmpd", "start.sh"))
            dir = dir.Parent
        End While
        Using process As Process = Process.Start(New ProcessStartInfo("sh", """" & Path.Combine(dir.FullName, "stubs", "snmpd", "start.sh") & """ start") With {.UseShellExecute = False})
            process.WaitForExit()
            Assert.True(process.ExitCode = 0, "snmpd stand-in did not start (stubs/snmpd/start.sh needs root and the snmpd package)")
        End Using
        Snmp = New AsyncSnmp(New EffectiveIxmebexConfig(New IxmebexConfig With {.SnmpTimeout = 1000, .SnmpRetries = 1}, DefaultIxmebexConfig.Default))
    End Sub

    Public ReadOnly Property Snmp As AsyncSnmp

    ''' <summary>The scan runners the engine finds with these extra assemblies.</summary>
    Public Function Scans(ParamArray extraAssemblies As Reflection.Assembly()) As ScanRunnerFactory
        Return New ScanRunnerFactory(Snmp, WebRequest.DefaultWebProxy, extraAssemblies)
    End Function

    Public Shared Function Device() As SnmpDevice
        Return New SnmpDevice(SnmpEndpoint.CreateFromProperties(New IPEndPoint(IPAddress.Loopback, 161), New SnmpProperties With {.Version = SnmpVersion.V1, .V1Community = "public"}))
    End Function
End Class

''' <summary>Scans through this library as the engine reaches it, against the snmpd stand-in.</summary>
Public Class ScanTests
    Implements IClassFixture(Of SnmpdStandIn)

    Private ReadOnly _snmpd As SnmpdStandIn

    Public Sub New(snmpd As SnmpdStandIn)
        _snmpd = snmpd
    End Sub

    <Fact>
    Public Sub PelrarioScanFailsWhereScanIpReadsTheHiddenStringTable()
        ' The scan runner comes from the join assembly the console passes; Scan_IP's reader needs the
        ' hidden string table, whose exception reaches Ixmebex4Scan's Catch: a failed scan (Nothing).
        Dim log As New NLog.Targets.MemoryTarget With {.Layout = "${logger}|${exception:format=ToString}"}
        NLog.Config.SimpleConfigurator.ConfigureForTargetLogging(log, NLog.LogLevel.Error)
        Dim runner = _snmpd.Scans(GetType(Ixmebex4ScanFactory).Assembly).GetScanRunner("pelrario;127.0.0.1")
        Assert.IsType(Of Ixmebex4Scan)(runner)
        Assert.Null(runner.Execute(SnmpdStandIn.Device(), CancellationToken.None).Result)
        Dim failure = Assert.Single(log.Logs)
        Assert.StartsWith("Ixmebex4ScanRunner|System.TypeInitializationException", failure)
        Assert.Contains("The type initializer for 'Monitoring.StringTable' threw", failure)
        Assert.Contains("cls_ScanController.Scan_IP", failure)
    End Sub

    <Fact>
    Public Sub FacadeInstructionFindsThisLibrarysRunner()
        Dim scans = _snmpd.Scans(GetType(SnmpScanRunnerFactory).Assembly)
        Assert.IsType(Of SnmpScanRunner)(scans.GetScanRunner("IXMEBEX_Facade_SNMP"))
        Assert.Null(scans.GetScanRunner("pelrario;127.0.0.1"))
    End Sub
End Class
