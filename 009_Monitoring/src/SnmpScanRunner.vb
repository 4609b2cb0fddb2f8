' Runs SNMP scans: Execute accepts only an SnmpDevice, and ScanSnmpDevice builds an IpScanner with
' the shared IAsyncSnmp on a thread-pool task and returns its results.
Imports IXMEBEX.Edge.Common.Models
Imports IXMEBEX.Edge.Common.Scanning
Imports IXMEBEX.Edge.Engine.Communication
Imports IXMEBEX.Edge.Engine.Scanning
Imports IXMEBEX.Edge.Engine.Models
Imports System.Threading

Public Class SnmpScanRunner
	Implements IScanRunner
	Implements ISnmpScanRunner

	Private ReadOnly _asyncSnmp As IAsyncSnmp

	Public Sub New(asyncSnmp As IAsyncSnmp)
		' Runners start at low queue priority; callers may change it through the settable
		' property.
		Me.Priority = SnmpQueuePriority.Low
		_asyncSnmp = asyncSnmp
	End Sub

	Public Function Execute(device As IXMEBEX.Edge.Common.Models.Device, Optional cancellationToken As CancellationToken = Nothing) As Task(Of IEnumerable(Of ScannedData)) Implements IScanRunner.Execute
		' The exact type comparison rejects a subclass of SnmpDevice with ArgumentException
		' instead of scanning it.
		If device.[GetType]() Is GetType(IXMEBEX.Edge.Engine.Models.SnmpDevice) Then
			Return ScanSnmpDevice(CType(device, IXMEBEX.Edge.Engine.Models.SnmpDevice), cancellationToken)
		Else
			Throw New ArgumentException("Invalid device type for IXMEBEX facade device")
		End If
	End Function

	Public Function ScanSnmpDevice(device As IXMEBEX.Edge.Engine.Models.SnmpDevice, cancellationToken As CancellationToken) As Task(Of IEnumerable(Of ScannedData))
		Return Task.Run(Function()

			Dim Scanner As New IpScanner(Me._asyncSnmp, device)
			Return Scanner.Scan(cancellationToken)

		End Function)
	End Function

	Public Property Priority As SnmpQueuePriority Implements ISnmpScanRunner.Priority

End Class
