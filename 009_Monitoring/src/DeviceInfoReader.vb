' Asks one device over SNMP for three single values, a model string and two serial numbers, and
' records each usable answer in the inherited ResultCache under its own key. The constructor does
' all the work. Every query uses the caller's address, community and timeout, plus four flags
' taken from embedded integers, where any non-zero integer means True. A reply is stored only when
' it is non-empty and differs from one shared sentinel string. The three queries share one Try, so
' an exception on any of them skips the queries after it but keeps results already added.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Friend Class DeviceInfoReader
    Inherits SnmpScanner

    Public Sub New(ByVal ipAddress As String, ByVal community As String, ByVal timeout As Integer, ByRef snmp As ISnmpClient)
        MyBase.New(snmp)

        Dim scannerModel As String
        Try
            scannerModel = snmp.GetMIBValue(ipAddress, StringTable.ReadString(100826), community, timeout, EmbeddedResource.ReadInt32(30592) <> 0, EmbeddedResource.ReadInt32(30596) <> 0, EmbeddedResource.ReadInt32(30600) <> 0, EmbeddedResource.ReadInt32(30604) <> 0)
            If Not String.IsNullOrEmpty(scannerModel) Then

                ' A Select Case with only Case Else always runs its body, so the sentinel
                ' comparison is the only filter after the empty check.
                Select Case scannerModel
                    Case Else
                        If (Not scannerModel.Equals(StringTable.ReadString(11121))) Then
                            ResultCache.Add(StringTable.ReadString(100899), scannerModel)
                        End If
                End Select
            End If


            Dim ADFScanSerialNumber As String
            ADFScanSerialNumber = snmp.GetMIBValue(ipAddress, StringTable.ReadString(100906), community, timeout, EmbeddedResource.ReadInt32(30608) <> 0, EmbeddedResource.ReadInt32(30612) <> 0, EmbeddedResource.ReadInt32(30616) <> 0, EmbeddedResource.ReadInt32(30620) <> 0)
            If Not String.IsNullOrEmpty(ADFScanSerialNumber) Then

                Select Case ADFScanSerialNumber
                    Case Else
                        If (Not ADFScanSerialNumber.Equals(StringTable.ReadString(11121))) Then
                            ResultCache.Add(StringTable.ReadString(59978), ADFScanSerialNumber)
                        End If
                End Select
            End If

            Dim flatbedScanSerialNumber As String
            flatbedScanSerialNumber = snmp.GetMIBValue(ipAddress, StringTable.ReadString(100979), community, timeout, EmbeddedResource.ReadInt32(30624) <> 0, EmbeddedResource.ReadInt32(30628) <> 0, EmbeddedResource.ReadInt32(30632) <> 0, EmbeddedResource.ReadInt32(30636) <> 0)
            If Not String.IsNullOrEmpty(flatbedScanSerialNumber) Then

                Select Case flatbedScanSerialNumber
                    Case Else
                        If (Not flatbedScanSerialNumber.Equals(StringTable.ReadString(11121))) Then
                            ResultCache.Add(StringTable.ReadString(21991), flatbedScanSerialNumber)
                        End If
                End Select
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
