' Three device readers each do all their work in the constructor, through a shared ISnmpClient,
' with OID strings and call flags taken from StringTable and EmbeddedResource. SnmpValueReader
' stores one OID reply in a dictionary. SnmpTableReader walks two OID trees, pairs names and
' levels by position, and turns each name into a description key through GetConsumableDescription.
' It then stores scaled levels and adds two totals built from four of its own entries.
' SnmpStatusResult keeps one reply plus a state that tells whether a reply came back.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports IXMEBEX.Fallback.PELRARIO.Common

''' <summary>
''' Class used to wrap a single Oid value read from a device
''' </summary>
''' <remarks></remarks>
Friend Class SnmpValueReader
    ''' <summary>
    ''' Get value of OID of device
    ''' </summary>
    ''' <param name="primaryAddress"></param>
    ''' <param name="libraryCommunityName"></param>
    ''' <param name="version"></param>
    ''' <param name="m_ixmebex4snmp"></param>
    ''' <remarks></remarks>
    Public Sub New(primaryAddress As String, libraryCommunityName As String, version As Integer, ByRef m_ixmebex4snmp As ISnmpClient)
        ' Keys compare case-insensitively under the current culture, so keys that differ only in
        ' case count as the same entry.
        Me.Values = New Dictionary(Of String, PFDataValue)(StringComparer.CurrentCultureIgnoreCase)

        ' A Nothing reply leaves Values empty, but an empty-string reply is still stored.
        Dim value As String = m_ixmebex4snmp.GetMIBValue(primaryAddress, StringTable.ReadString(89776), libraryCommunityName, version, EmbeddedResource.ReadInt32(28048) <> 0, EmbeddedResource.ReadInt32(28052) <> 0, EmbeddedResource.ReadInt32(28056) <> 0, EmbeddedResource.ReadInt32(28060) <> 0)
        If value IsNot Nothing Then
            Me.Values.Add(StringTable.ReadString(21771), New PFDataValue(CType(EmbeddedResource.ReadInt32(28064), PFValueState.Enum), value))
        End If
    End Sub


    Public Values As Dictionary(Of String, PFDataValue)
End Class

''' <summary>
''' Class used to wrap marker levels and names read from Oid tables of a device
''' </summary>
''' <remarks></remarks>
Friend Class SnmpTableReader
    ''' <summary>
    ''' Get values of OID tables of device
    ''' </summary>
    ''' <param name="primaryAddress"></param>
    ''' <param name="libraryCommunityName"></param>
    ''' <param name="version"></param>
    ''' <param name="doAddLccNameWhenExists"></param>
    ''' <param name="m_ixmebex4snmp"></param>
    ''' <remarks></remarks>
    Public Sub New(primaryAddress As String, libraryCommunityName As String, version As Integer, doAddLccNameWhenExists As Boolean, ByRef m_ixmebex4snmp As ISnmpClient)
        ' The same case-insensitive comparer matters later: two descriptions that differ only in
        ' case collide in Add.
        Me.Values = New Dictionary(Of String, PFDataValue)(StringComparer.CurrentCultureIgnoreCase)

        Dim res As Dictionary(Of String, String)
        ' Kept in a field only for the scaling at the level step inside the loop below.
        Me.m_levelDivisor = EmbeddedResource.ReadInt32(28084)
        Dim markerNames As List(Of String) = New List(Of String)
        Dim markerLevels As List(Of String) = New List(Of String)
        ' The OID keys are dropped and only the values are kept in enumeration order, so a name
        ' and a level are paired purely by their position in the two walks.
        res = m_ixmebex4snmp.SNMP_GetAllTreeValues(primaryAddress, StringTable.ReadString(89827), libraryCommunityName, version, EmbeddedResource.ReadInt32(28088) <> 0, EmbeddedResource.ReadInt32(28092) <> 0)
        For Each marker As KeyValuePair(Of String, String) In res
            markerNames.Add(marker.Value)
        Next marker

        res = m_ixmebex4snmp.SNMP_GetAllTreeValues(primaryAddress, StringTable.ReadString(89882), libraryCommunityName, version, EmbeddedResource.ReadInt32(28096) <> 0, EmbeddedResource.ReadInt32(28100) <> 0)
        For Each marker As KeyValuePair(Of String, String) In res
            markerLevels.Add(marker.Value)
        Next marker

        ' The upper bound comes from the level count, so the names list may be shorter, which the
        ' check on markerNames below allows for.
        Dim maxMarkerCounter As Integer = markerLevels.Count - EmbeddedResource.ReadInt32(28104)
        For counter As Integer = EmbeddedResource.ReadInt32(28108) To maxMarkerCounter Step EmbeddedResource.ReadInt32(28144)
            Dim idx As String = markerLevels(counter)
            If (String.IsNullOrEmpty(idx) = False) Then
                ' VB's / is floating-point division, so fractions survive, and CStr formats the
                ' result under the current culture. Example: raw 150, divisor 2 and factor 1 give
                ' "75". Non-numeric text makes Integer.Parse throw.
                idx = CStr(Integer.Parse(idx) / Me.m_levelDivisor * EmbeddedResource.ReadDouble(28112))
            End If

            ' Stays Nothing when there is no name at this position, and GetConsumableDescription
            ' then returns Nothing.
            Dim indexOidMarkerName As Object = Nothing

            ' Guards against reading past the end of the shorter names list.
            If ((markerNames.Count - EmbeddedResource.ReadInt32(28120)) >= counter) Then
                indexOidMarkerName = markerNames(counter)
            End If

            'get the marker name ( or color, known only via index oid)

            Dim consumableDescription As String = Me.GetConsumableDescription(CStr(indexOidMarkerName), primaryAddress, libraryCommunityName, version, doAddLccNameWhenExists, m_ixmebex4snmp)
            ' A level without a description has no key and is not stored. Only a Nothing or
            ' empty level is stored without a value. Any other level is parsed and rounded.
            If (consumableDescription Is Nothing) Then
                ' No key to store this level under.
            ElseIf (String.IsNullOrEmpty(idx)) Then
                Me.Values.Add(consumableDescription, PFDataValue.Create(CType(EmbeddedResource.ReadInt32(28124), PFValueState.Enum), Nothing))
            Else
                ' Decimal.Parse reads back text that CStr wrote in the same culture. Math.Round on
                ' a Decimal rounds midpoints to even. Add throws if an earlier marker already
                ' produced this description.
                Me.Values.Add(consumableDescription, PFDataValue.Create(CType(EmbeddedResource.ReadInt32(28136), PFValueState.Enum), Math.Round(Decimal.Parse(idx), EmbeddedResource.ReadInt32(28140))))
            End If
        Next counter

        Dim oidValue As Decimal = 0
        Dim oidTotalValue As Decimal = 0

        ' Only the low byte of the stored setting decides the starting flag.
        Dim memberFieldsRead As Boolean = (EmbeddedResource.ReadInt32(28148) And &HFF) <> 0

        ' Each of the three entries below adds its parsed string form to oidValue when present and
        ' non-empty. A missing or empty entry replaces the flag with another stored setting, so
        ' the last such miss decides whether the sum is stored.
        If (Me.Values.ContainsKey(StringTable.ReadString(7047))) Then
            If (String.IsNullOrEmpty(CStr(Me.Values(StringTable.ReadString(7047))))) = False Then
                oidValue = oidValue + Decimal.Parse(CStr(Me.Values(StringTable.ReadString(7047))))
            Else
                memberFieldsRead = (EmbeddedResource.ReadInt32(28152) And &HFF) <> 0
            End If
        Else
            memberFieldsRead = (EmbeddedResource.ReadInt32(28152) And &HFF) <> 0
        End If

        If (Me.Values.ContainsKey(StringTable.ReadString(7074))) Then
            If (String.IsNullOrEmpty(CStr(Me.Values(StringTable.ReadString(7074))))) = False Then
                oidValue = oidValue + Decimal.Parse(CStr(Me.Values(StringTable.ReadString(7074))))
            Else
                memberFieldsRead = (EmbeddedResource.ReadInt32(28156) And &HFF) <> 0
            End If
        Else
            memberFieldsRead = (EmbeddedResource.ReadInt32(28156) And &HFF) <> 0
        End If

        If (Me.Values.ContainsKey(StringTable.ReadString(7107))) Then
            If (String.IsNullOrEmpty(CStr(Me.Values(StringTable.ReadString(7107))))) = False Then
                oidValue = oidValue + Decimal.Parse(CStr(Me.Values(StringTable.ReadString(7107))))
            Else
                memberFieldsRead = (EmbeddedResource.ReadInt32(28160) And &HFF) <> 0
            End If
        Else
            memberFieldsRead = (EmbeddedResource.ReadInt32(28160) And &HFF) <> 0
        End If

        If memberFieldsRead Then
            ' Example: entries of 10, 20 and 30 give a stored sum of 60.
            Me.Values.Add(StringTable.ReadString(89937), PFDataValue.Create(CType(EmbeddedResource.ReadInt32(28164), PFValueState.Enum), Math.Round(oidValue, EmbeddedResource.ReadInt32(28168))))
        End If

        ' The fourth entry is added only while the flag still holds. Otherwise oidTotalValue stays
        ' 0, and 0 is what gets stored if a later setting turns the flag on. Example: 60 plus 40
        ' gives 100.
        If (Me.Values.ContainsKey(StringTable.ReadString(7018))) Then
            If (String.IsNullOrEmpty(CStr(Me.Values(StringTable.ReadString(7018))))) = False Then
                If memberFieldsRead Then
                    oidTotalValue = oidValue + Decimal.Parse(CStr(Me.Values(StringTable.ReadString(7018))))
                End If
            Else
                memberFieldsRead = (EmbeddedResource.ReadInt32(28172) And &HFF) <> 0
            End If
        Else
            memberFieldsRead = (EmbeddedResource.ReadInt32(28172) And &HFF) <> 0
        End If

        If memberFieldsRead Then
            ' This uses the same Add, so a description key equal to this derived key makes it
            ' throw.
            Me.Values.Add(StringTable.ReadString(89976), PFDataValue.Create(CType(EmbeddedResource.ReadInt32(28176), PFValueState.Enum), Math.Round(oidTotalValue, EmbeddedResource.ReadInt32(28180))))
        End If
    End Sub

    ''' <summary>
    ''' Get the consumable description for a marker index
    ''' </summary>
    ''' <param name="markerIndex"></param>
    ''' <param name="primaryAddress"></param>
    ''' <param name="libraryCommunityName"></param>
    ''' <param name="version"></param>
    ''' <param name="doAddLccNameWhenExists"></param>
    ''' <param name="m_ixmebex4snmp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetConsumableDescription(markerIndex As String, primaryAddress As String, libraryCommunityName As String, version As Integer, doAddLccNameWhenExists As Boolean, ByRef m_ixmebex4snmp As ISnmpClient) As String
        ' Returns Nothing for an empty index or an empty reply, so the caller skips that level.
        ' Otherwise it returns the vendor key for the reply with a fixed suffix appended. The OID
        ' is a fixed prefix joined to the index text.
        Dim description As String = Nothing
        If Not String.IsNullOrEmpty(markerIndex) Then
            description = m_ixmebex4snmp.GetMIBValue(primaryAddress, StringTable.ReadString(3611) & markerIndex, libraryCommunityName, version, EmbeddedResource.ReadInt32(28068) <> 0, EmbeddedResource.ReadInt32(28072) <> 0, EmbeddedResource.ReadInt32(28076) <> 0, EmbeddedResource.ReadInt32(28080) <> 0)
            If Not String.IsNullOrEmpty(description) Then
                description = VendorLookup.FindVendorKey(description, doAddLccNameWhenExists) & StringTable.ReadString(87815)
            Else
                description = Nothing
            End If
        End If
        Return description
    End Function


    Public Values As Dictionary(Of String, PFDataValue)

    ''' <summary>
    ''' Set and read only in the constructor.
    ''' </summary>
    Private m_levelDivisor As Integer
End Class

''' <summary>
''' Class used to wrap an Oid value and its read state
''' </summary>
''' <remarks></remarks>
Friend Class SnmpStatusResult
    Public Sub New(primaryAddress As String, libraryCommunityName As String, version As Integer, ByRef m_ixmebex4snmp As ISnmpClient)
        Dim result1 As String = m_ixmebex4snmp.GetMIBValue(primaryAddress, StringTable.ReadString(90219), libraryCommunityName, version, EmbeddedResource.ReadInt32(28288) <> 0, EmbeddedResource.ReadInt32(28292) <> 0, EmbeddedResource.ReadInt32(28296) <> 0, EmbeddedResource.ReadInt32(28300) <> 0)
        ' Only Nothing counts as no reply; an empty string is kept as a value with the read state.
        If result1 IsNot Nothing Then
            Value = result1
            ValueState = CType(EmbeddedResource.ReadInt32(28304), PFValueState.Enum)
        Else
            ' Value is cleared and a separate state is set, so callers can check ValueState
            ' instead of testing Value for Nothing.
            Value = Nothing
            ValueState = CType(EmbeddedResource.ReadInt32(28308), PFValueState.Enum)
        End If
    End Sub


    Public Property Value() As String

    Public Property ValueState() As PFValueState.Enum
End Class
