Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports Support

''' <summary>
''' Class used to wrap a hex encoded Oid value read from a device
''' </summary>
''' <remarks></remarks>
Friend Class SnmpScalarResult
    ''' <summary>
    ''' Get value of OID of device
    ''' </summary>
    ''' <param name="primaryAddress"></param>
    ''' <param name="communityName"></param>
    ''' <param name="version"></param>
    ''' <param name="pelrario"></param>
    ''' <remarks></remarks>
    Public Sub New(primaryAddress As String, communityName As String, version As Integer, ByRef pelrario As ISnmpClient)
        Dim rawValue As String = pelrario.GetMIBValue(primaryAddress, StringTable.ReadString(90005), communityName, version, EmbeddedResource.ReadInt32(28184) <> 0, EmbeddedResource.ReadInt32(28188) <> 0, EmbeddedResource.ReadInt32(28192) <> 0, EmbeddedResource.ReadInt32(28196) <> 0)
        If rawValue IsNot Nothing Then
            ' Replies of this one length get a fixed string appended before they are hex
            ' decoded.
            If rawValue.Length = EmbeddedResource.ReadInt32(28200) Then
                rawValue &= StringTable.ReadString(480)
            End If

            '// This OID contains hex digits - convert to string
            Dim strValue As String = TextHelper.DecodeHexValue(rawValue)

            ' There are three outcomes: decoded text; String.Empty with its own state when
            ' decoding yields Nothing; and Nothing when the read itself failed.
            If strValue IsNot Nothing Then
                Me.Value = strValue
                Me.ValueState = CType(EmbeddedResource.ReadInt32(28204), PFValueState.Enum)
            Else
                Me.Value = String.Empty
                Me.ValueState = CType(EmbeddedResource.ReadInt32(28208), PFValueState.Enum)
            End If
        Else
            Me.Value = Nothing
            Me.ValueState = CType(EmbeddedResource.ReadInt32(28212), PFValueState.Enum)
        End If
    End Sub


    ''' <summary>
    ''' Use to set related value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Value() As String

    ''' <summary>
    ''' Use to set related value state
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ValueState() As PFValueState.Enum
End Class

''' <summary>
''' Class used to wrap supply levels read via index Oids of a device
''' </summary>
''' <remarks></remarks>
Friend Class SnmpIndexedReader
    ''' <summary>
    ''' Get values of OID tables of device
    ''' </summary>
    ''' <param name="primaryAddress"></param>
    ''' <param name="communityName"></param>
    ''' <param name="version"></param>
    ''' <param name="m_ixmebex4snmp"></param>
    ''' <remarks></remarks>
    Public Sub New(primaryAddress As String, communityName As String, version As Integer, ByRef m_ixmebex4snmp As ISnmpClient)
        Me.Values = New Dictionary(Of String, PFDataValue)(StringComparer.CurrentCultureIgnoreCase)
        Me.m_levelDivisor = EmbeddedResource.ReadInt32(28216)

        Dim markerOidsIndex As List(Of String) = New List(Of String)

        ' Only the values of the index table are kept. They are paired with the levels table
        ' by list position.
        Dim res As Dictionary(Of String, String) = m_ixmebex4snmp.SNMP_GetAllTreeValues(primaryAddress, StringTable.ReadString(90056), communityName, version, EmbeddedResource.ReadInt32(28220) <> 0, EmbeddedResource.ReadInt32(28224) <> 0)
        For Each marker As KeyValuePair(Of String, String) In res
            markerOidsIndex.Add(marker.Value)
        Next marker

        Dim markerLevels As List(Of String) = New List(Of String)

        res = m_ixmebex4snmp.SNMP_GetAllTreeValues(primaryAddress, StringTable.ReadString(90111), communityName, version, EmbeddedResource.ReadInt32(28228) <> 0, EmbeddedResource.ReadInt32(28232) <> 0)

        For Each marker As KeyValuePair(Of String, String) In res
            markerLevels.Add(marker.Value)
        Next marker

        ' Levels are stored as raw reply text, without the scaling and rounding that
        ' SnmpTableReader applies.
        For markerIndex As Integer = EmbeddedResource.ReadInt32(28240) To markerLevels.Count - EmbeddedResource.ReadInt32(28236) Step EmbeddedResource.ReadInt32(28284)
            Dim marker As String = markerLevels(markerIndex)
            Dim idx As String = Nothing

            ' A level is skipped entirely when the index table has no entry at the same
            ' position.
            If markerOidsIndex.Count - EmbeddedResource.ReadInt32(28244) >= markerIndex Then
                idx = markerOidsIndex(markerIndex)
            End If

            If idx IsNot Nothing Then
                ' The lookup has two steps. The index entry selects a description index, and
                ' that index selects the description text.
                Dim consumableDescIndexRead As String = m_ixmebex4snmp.GetMIBValue(primaryAddress, StringTable.ReadString(90166) & idx, communityName, version, EmbeddedResource.ReadInt32(28248) <> 0, EmbeddedResource.ReadInt32(28252) <> 0, EmbeddedResource.ReadInt32(28256) <> 0, EmbeddedResource.ReadInt32(28260) <> 0)
                Dim consumableDesc As String = m_ixmebex4snmp.GetMIBValue(primaryAddress, StringTable.ReadString(3611) & consumableDescIndexRead, communityName, version, EmbeddedResource.ReadInt32(28264) <> 0, EmbeddedResource.ReadInt32(28268) <> 0, EmbeddedResource.ReadInt32(28272) <> 0, EmbeddedResource.ReadInt32(28276) <> 0)

                ' The raw description is the key, with no vendor lookup. Of two markers that
                ' report the same description, the later one's level is kept.
                If consumableDescIndexRead IsNot Nothing AndAlso consumableDesc IsNot Nothing Then
                    Me.Values(consumableDesc) = PFDataValue.Create(CType(EmbeddedResource.ReadInt32(28280), PFValueState.Enum), marker)
                End If
            End If
        Next markerIndex
    End Sub


    Public Values As Dictionary(Of String, PFDataValue)

    Private m_levelDivisor As Integer
End Class

''' <summary>
''' Helper class
''' </summary>
''' <remarks></remarks>
Friend Class SnmpQuery
    ''' <summary>
    ''' Get value of OID of device
    ''' </summary>
    ''' <param name="primaryAddress"></param>
    ''' <param name="libraryCommunityName"></param>
    ''' <param name="version"></param>
    ''' <param name="m_ixmebex4snmp"></param>
    ''' <remarks></remarks>
    Public Shared Function QueryMibValue(primaryAddress As String, libraryCommunityName As String, version As Integer, ByRef m_ixmebex4snmp As ISnmpClient) As String
        ' No read state is attached, so callers get the raw reply and must judge it
        ' themselves.
        Return m_ixmebex4snmp.GetMIBValue(primaryAddress, StringTable.ReadString(90270), libraryCommunityName, version, EmbeddedResource.ReadInt32(28312) <> 0, EmbeddedResource.ReadInt32(28316) <> 0, EmbeddedResource.ReadInt32(28320) <> 0, EmbeddedResource.ReadInt32(28324) <> 0)
    End Function
End Class
