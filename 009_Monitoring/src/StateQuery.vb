''' <summary>
''' Reads one device status value over SNMP and stores a readable description under "Print Status"
''' in ResultCache. The values "0", "1" and "2" map to fixed messages and anything else becomes
''' "Internal Error", so the description is never empty and the Add always runs once the read
''' returns.
''' </summary>
Friend Class StateQuery
    Inherits SnmpScanner
    
#Region " Instance Lifecycle "
    Public Sub New(ByVal host As String, ByVal community As String, ByVal port As Integer, _
                ByRef client As ISnmpClient)
        MyBase.New(client)
        Dim status = client _
                                    .GetMIBValue(host, "1.3.6.1.4.1.1.128.3.38.1.25.1", community, port, False, False, False, False) _
                                    :
        Select Case status
            Case CStr(0)
                status = "Device was idle with no errors."
            Case CStr(1)
                status = "Printer has reported a user error."
            Case CStr(2)
                status = "Printer has reported a Service Error (i.e. it will not be able to print until the problem is solved)"
            Case Else
                status = "Internal Error"
        End Select
        If Not String.IsNullOrEmpty(status) Then ResultCache.Add("Print Status", status)
    End Sub
#End Region
End Class
