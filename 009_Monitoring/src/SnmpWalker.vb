''' <summary>
''' What StartPoller reads once per scan about a device, from its standard MIB values: the system
''' description (CopierText, whose words are Models), the Host Resources device descriptions
''' (Entries) and the Printer MIB interpreter descriptions (Features).
''' </summary>
Friend Class SnmpWalker
    Private Const SysDescrOid As String = "1.3.6.1.2.1.1.1.0"
    Private Const HrDeviceDescrOid As String = "1.3.6.1.2.1.25.3.2.1.3"
    Private Const PrtInterpreterDescriptionOid As String = "1.3.6.1.2.1.43.15.1.1.5"

    Public ReadOnly Entries As New List(Of String)
    Public ReadOnly Models As New List(Of String)
    Public ReadOnly Features As New List(Of String)
    ''' <summary>The OID the device's name is read from.</summary>
    Public ReadOnly RawText As String = "1.3.6.1.2.1.1.5.0"
    Public ReadOnly CopierText As String = ""

    Public Sub New(address As Net.IPAddress, community As String, port As Integer, client As ISnmpClient)
        Dim host As String = address.ToString()
        CopierText = If(client.GetMIBValue(host, SysDescrOid, community, port), "").ToUpper()
        Models.AddRange(CopierText.Split(New Char() {" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries))
        Entries.AddRange(ReadColumn(client, host, HrDeviceDescrOid, community, port))
        Features.AddRange(ReadColumn(client, host, PrtInterpreterDescriptionOid, community, port))
    End Sub

    ''' <summary>"True" when the device reports a LAN boot, as the status report writes it.</summary>
    Public ReadOnly Property HasBoot As String
        Get
            Return Models.Contains("LANBOOT").ToString()
        End Get
    End Property

    Private Shared Function ReadColumn(client As ISnmpClient, host As String, oid As String, community As String, port As Integer) As IEnumerable(Of String)
        Dim values = client.SNMP_GetAllTreeValues(host, oid, community, port)
        If values Is Nothing Then Return New List(Of String)
        Return values.Values.Where(Function(v) Not String.IsNullOrEmpty(v)).Select(Function(v) v.Trim().ToUpper())
    End Function
End Class
