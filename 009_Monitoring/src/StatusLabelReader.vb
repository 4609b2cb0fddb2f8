' Queries a device for a status reply, maps that reply to one of a fixed set of labels, then
' queries a second value and stores it under a prefixed key ending in that label. All the work
' happens in the constructor after the base receives the SNMP client, so constructing the object
' performs both queries and fills ResultCache.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

''' <summary>
''' Reads a status value and stores it under a key built from the mapped status label.
''' </summary>
Friend Class StatusLabelReader
    Inherits SnmpScanner

    Public Sub New(address As String, community As String, version As Integer, ByRef objService As ISnmpClient)
        MyBase.New(objService)

        Dim statusLabel, statusValue As String

        statusLabel = objService.GetMIBValue(address, StringTable.ReadString(67847), community, version,
                                             EmbeddedResource.ReadInt32(22412) <> 0,
                                             EmbeddedResource.ReadInt32(22416) <> 0,
                                             EmbeddedResource.ReadInt32(22420) <> 0,
                                             EmbeddedResource.ReadInt32(22424) <> 0)

        ' Three recognized replies each pick a label, and the third of them maps to empty, which
        ' later prevents anything from being stored. Any other reply falls through to a default
        ' label.
        Select Case statusLabel
            Case StringTable.ReadString(3988)
                statusLabel = StringTable.ReadString(67916)
            Case StringTable.ReadString(23178)
                statusLabel = StringTable.ReadString(67929)
            Case StringTable.ReadString(11121)
                statusLabel = ""
            Case Else
                statusLabel = StringTable.ReadString(67942)
        End Select

        statusValue = objService.GetMIBValue(address, StringTable.ReadString(67967), community, version,
                                             EmbeddedResource.ReadInt32(22440) <> 0,
                                             EmbeddedResource.ReadInt32(22444) <> 0,
                                             EmbeddedResource.ReadInt32(22448) <> 0,
                                             EmbeddedResource.ReadInt32(22452) <> 0)

        ' Both the label and the value must be non-empty, so a status mapped to empty, or an empty
        ' second reply, adds nothing.
        If Not String.IsNullOrEmpty(statusLabel) Then
            If Not String.IsNullOrEmpty(statusValue) Then
                ResultCache.Add(StringTable.ReadString(46802) & statusLabel, statusValue)
            End If
        End If
    End Sub

End Class
