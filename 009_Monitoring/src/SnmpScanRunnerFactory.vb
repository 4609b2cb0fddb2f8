' Hands out SNMP scan runners that share one IAsyncSnmp, for instructions carrying the facade SNMP
' prefix.
Imports IXMEBEX.Edge.Common.Scanning
Imports IXMEBEX.Edge.Engine.Communication
Imports IXMEBEX.Edge.Engine.Scanning

Public Class SnmpScanRunnerFactory
	Implements IScanRunnerFactory

	Private ReadOnly _asyncSnmp As IAsyncSnmp

	Public Sub New(asyncSnmp As IAsyncSnmp)
		_asyncSnmp = asyncSnmp
	End Sub

	Public Function TryParse(scanInstruction As String) As IScanRunner Implements IScanRunnerFactory.TryParse
		' StartsWith is case-sensitive under the current culture, and any other text yields
		' Nothing.
		Return CType(IIf(scanInstruction.StartsWith("IXMEBEX_Facade_SNMP"), New SnmpScanRunner(_asyncSnmp), Nothing), IScanRunner)
	End Function
End Class
