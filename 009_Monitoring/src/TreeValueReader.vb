' Walks two subtrees of the device and pairs their values by position. Each non-empty value of the
' first tree becomes a cache key, and its value is the integer form of the matching entry of the
' second tree.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports Support

''' <summary>
''' Walks two value trees and stores each entry of the first with the matching numeric value of the second.
''' </summary>
Friend Class TreeValueReader
    Inherits SnmpScanner

    Public Sub New(ByVal CAPI_IPAddress As String, ByVal CAPI_Community As String, ByVal CAPI_SNMP_Version As Integer, ByRef oIXMEBEX_snmp As ISnmpClient)
        MyBase.New(oIXMEBEX_snmp)

        Dim nameTree As IndexedDictionary(Of String, String) = New IndexedDictionary(Of String, String)(
            CType(oIXMEBEX_snmp.SNMP_GetAllTreeValues(CAPI_IPAddress, StringTable.ReadString(68708), CAPI_Community, CAPI_SNMP_Version,
                                                  EmbeddedResource.ReadInt32(22568) <> 0, EmbeddedResource.ReadInt32(22572) <> 0), IDictionary(Of String, String)))
        Dim valueTree As IndexedDictionary(Of String, String) = New IndexedDictionary(Of String, String)(
            CType(oIXMEBEX_snmp.SNMP_GetAllTreeValues(CAPI_IPAddress, StringTable.ReadString(68773), CAPI_Community, CAPI_SNMP_Version,
                                                  EmbeddedResource.ReadInt32(22576) <> 0, EmbeddedResource.ReadInt32(22580) <> 0), IDictionary(Of String, String)))

        If nameTree IsNot Nothing Then
            ' Pairing happens only when the first tree has more entries than the configured
            ' threshold and both trees have the same count; otherwise nothing is stored.
            If nameTree.Count > EmbeddedResource.ReadInt32(22584) AndAlso valueTree IsNot Nothing Then
                If valueTree.Count = nameTree.Count Then
                    Dim nameList As List(Of String) = nameTree.ToValueList()
                    Dim valueList As List(Of String) = valueTree.ToValueList()
                    For Each entryName As String In nameList
                        ' IndexOf returns the first position of the name, so a name repeated in
                        ' the first tree always takes the value at its first position. For names
                        ' a, b and values 10, 20, the cache gets a=10 and b=20. A non-numeric
                        ' value makes CInt throw.
                        Dim entryValue As Integer? = CInt(valueList(nameList.IndexOf(entryName)))
                        If Not String.IsNullOrEmpty(entryName) Then
                            If entryValue.HasValue Then
                                ResultCache.Add(entryName, CStr(entryValue.Value))
                            End If
                        End If
                    Next
                End If
            End If
        End If
    End Sub

End Class
