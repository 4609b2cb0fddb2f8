' Scans one SNMP device by its IP address via the inherited configuration handler and passes the
' controller's result to ScanLib.Scan; any failure is logged and returns Nothing rather than
' throwing.
Imports IXMEBEX.Edge.Common.Models

Public Class IpScanner
    Inherits Support.ConfigHandler

#Region "Constructor"
    Public Sub New(asyncSnmp As IXMEBEX.Edge.Engine.Communication.IAsyncSnmp, device As IXMEBEX.Edge.Engine.Models.SnmpDevice)
        MyBase.New(asyncSnmp, device)
    End Sub
#End Region


#Region "Scanning"

    Public Overrides Function Scan(cancellationToken As Threading.CancellationToken) As IEnumerable(Of ScannedData)
        Try

			Return Support.ScanLib.Scan(IXMEBEX.Fallback.PELRARIO.NORVEVO.cls_ScanController.Scan_IP(IPAddress, Me, New String() {Me._device.SnmpProperties.V1Community}))
		Catch ex As Exception
			Dim msg = String.Format("{0} | SCAN FAILED for {1}", ex.Message, Me.IPAddress)

			' With tracing on, the exception object is logged too; otherwise only the message line
			' is logged as an error.
			If _log.IsTraceEnabled Then
				_log.Trace(msg, ex)
			Else
				_log.[Error](msg)
			End If

			Return Nothing
		End Try

	End Function

#End Region

End Class
