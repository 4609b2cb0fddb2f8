' Reads one SNMP value and wraps it in a PFDataValue: a non-empty reply is parsed as a Long and
' scaled to text, Nothing means not accessible, and an empty reply means not OK.
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Friend Class SnmpValueReader5
    Public Shared Function ReadValue(address As String, community As String, timeout As Integer, ByRef snmp As ISnmpClient) As PFDataValue
        Dim r0Value As String = snmp.GetMIBValue(address, StringTable.ReadString(98550), community, timeout, False, False, True, False)
        If Not String.IsNullOrEmpty(r0Value) Then Return PFDataValue.Create(PFValueState.Enum.OK, ValueFormatter2.ToScaledText(CLng(r0Value)))
        ' Reached only for Nothing or an empty string, so an empty reply falls through to NOT_OK.
        If r0Value Is Nothing Then Return PFDataValue.Create(PFValueState.Enum.NOT_ACCESSIBLE, Nothing)
        Return PFDataValue.Create(PFValueState.Enum.NOT_OK, StringTable.ReadString(1856))
    End Function

End Class
