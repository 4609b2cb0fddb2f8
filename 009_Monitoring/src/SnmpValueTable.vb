''' <summary>
''' Builds a per-feature table from one device by walking eight SNMP subtrees in the constructor and
''' pairing their values by position. Each index becomes a Reading with a 1-based Priority, plus
''' optional description, alias and decoded-value entries keyed by feature name. _state records
''' whether the walks returned nulls or uneven lengths, or whether any row failed.
''' </summary>
Friend Class SnmpValueTable

    ''' <summary>
    ''' Stays OK unless the constructor downgrades it, and later assignments overwrite earlier ones.
    ''' </summary>
    Public ReadOnly _state As IXMEBEX.Fallback.PELRARIO.Common.PFValueState.[Enum] = IXMEBEX.Fallback.PELRARIO.Common.PFValueState.[Enum].OK
    Public ReadOnly _descriptions As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Public ReadOnly _aliases As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Public ReadOnly _encodedValues As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Public ReadOnly _counts As Dictionary(Of String, Decimal?) = New Dictionary(Of String, Decimal?)
    Public ReadOnly _rows As List(Of Reading) = New List(Of Reading)

    Public Sub New(ByVal deviceESCL_name As String, ByVal deviceSNMP_community As String, ByVal deviceSNMP_port As Integer, ByRef deviceSNMP_DDH As ISnmpClient)

        Dim list_FeatureName As New List(Of String)
        Dim list_pjl As New List(Of String)
        Dim list_maxValue As New List(Of String)
        Dim list_Value As New List(Of String)
        Dim list_MinV1 As New List(Of String)
        Dim list_MaxV1 As New List(Of String)
        Dim list_MinV2 As New List(Of String)
        Dim list_MaxV2 As New List(Of String)

        ' Each walk fills one list in returned order, and index i in every list is taken to
        ' describe the same feature.
        For Each row In deviceSNMP_DDH.SNMP_GetAllTreeValues(deviceESCL_name, Support.ScanLib.const_oid_Feature_Name, deviceSNMP_community, deviceSNMP_port, True, True)
            list_FeatureName.Add(row.Value)
        Next
        For Each row In deviceSNMP_DDH.SNMP_GetAllTreeValues(deviceESCL_name, Support.ScanLib.const_oid_Feature_PJL, deviceSNMP_community, deviceSNMP_port, True, True)
            list_pjl.Add(row.Value)
        Next
        For Each row In deviceSNMP_DDH.SNMP_GetAllTreeValues(deviceESCL_name, Support.ScanLib.const_oid_Feature_maxValue, deviceSNMP_community, deviceSNMP_port, True, True)
            list_maxValue.Add(row.Value)
        Next
        For Each row In deviceSNMP_DDH.SNMP_GetAllTreeValues(deviceESCL_name, Support.ScanLib.const_oid_Feature_Value, deviceSNMP_community, deviceSNMP_port, True, True)
            list_Value.Add(row.Value)
        Next
        For Each row In deviceSNMP_DDH.SNMP_GetAllTreeValues(deviceESCL_name, Support.ScanLib.const_oid_Feature_MinV1, deviceSNMP_community, deviceSNMP_port, True, True)
            list_MinV1.Add(row.Value)
        Next
        For Each row In deviceSNMP_DDH.SNMP_GetAllTreeValues(deviceESCL_name, Support.ScanLib.const_oid_Feature_MaxV1, deviceSNMP_community, deviceSNMP_port, True, True)
            list_MaxV1.Add(row.Value)
        Next
        For Each row In deviceSNMP_DDH.SNMP_GetAllTreeValues(deviceESCL_name, Support.ScanLib.const_oid_Feature_MinV2, deviceSNMP_community, deviceSNMP_port, True, True)
            list_MinV2.Add(row.Value)
        Next
        For Each row In deviceSNMP_DDH.SNMP_GetAllTreeValues(deviceESCL_name, Support.ScanLib.const_oid_Feature_MaxV2, deviceSNMP_community, deviceSNMP_port, True, True)
            list_MaxV2.Add(row.Value)
        Next

        ' Null values are checked first, so they win over a length mismatch, and neither check
        ' stops the rows below from being built.
        If list_FeatureName.Contains(Nothing) OrElse list_pjl.Contains(Nothing) OrElse list_maxValue.Contains(Nothing) OrElse
                list_Value.Contains(Nothing) OrElse list_MinV1.Contains(Nothing) OrElse list_MaxV1.Contains(Nothing) OrElse
                list_MinV2.Contains(Nothing) OrElse list_MaxV2.Contains(Nothing) Then
            _state = IXMEBEX.Fallback.PELRARIO.Common.PFValueState.[Enum].SNMP_ERROR
        ElseIf list_FeatureName.Count <> list_pjl.Count OrElse list_FeatureName.Count <> list_maxValue.Count OrElse list_FeatureName.Count <> list_Value.Count OrElse
            list_FeatureName.Count <> list_MinV1.Count OrElse list_FeatureName.Count <> list_MaxV1.Count OrElse list_FeatureName.Count <> list_MinV2.Count OrElse
            list_FeatureName.Count <> list_MaxV2.Count Then
            _state = IXMEBEX.Fallback.PELRARIO.Common.PFValueState.[Enum].SUBTREEERROR
        End If

        ' Rows run to the feature-name count; if another list is shorter, its index throws, is
        ' caught below and sets SNMP_ERROR in place of SUBTREEERROR.
        For i = 0 To list_FeatureName.Count - 1 Step 1
            Try
                Dim tempFn = list_FeatureName(i)
                Dim tempDesc = list_pjl(i)
                Dim tempAlias = list_maxValue(i)
                ' The raw value is turned into bytes with the localization encoding chosen by that
                ' constant and then decoded by TextHelper.
                Dim tempEncoded = Support.TextHelper.Decode_SNMP_Value(deviceSNMP_DDH.GeneralCurrentLocalization.Encoding(IXMEBEX.Fallback.PELRARIO.NORVEVO.cls_Printer.const_immer_utf8_Sprache).GetBytes(list_Value(i)))
                Dim tempMinV1 = list_MinV1(i)
                Dim tempMaxV2 = list_MaxV2(i)

                Dim value1 As Integer? = Nothing
                ' Only text that parses as an Integer becomes a limit: "12" gives 12, while "" or
                ' "n/a" leaves Nothing.
                If Integer.TryParse(list_MaxV1(i), Nothing) Then value1 = CInt(list_MaxV1(i))
                Dim value2 As Integer? = Nothing
                If Integer.TryParse(list_MinV2(i), Nothing) Then value2 = CInt(list_MinV2(i))

                ' Dictionary.Add throws on a repeated feature name; the catch then sets SNMP_ERROR
                ' and that row is skipped.
                If Not tempDesc Is Nothing AndAlso tempDesc <> "" Then Me._descriptions.Add(tempFn, tempDesc)
                If Not tempAlias Is Nothing AndAlso tempAlias <> "" Then Me._aliases.Add(tempFn, tempAlias)

                ' MaxV1 goes in as the first limit and MinV2 as the second.
                Dim tsd As New Reading(tempFn, value1, value2)
                ' Priority follows walk order: the third feature (i = 2) gets 3.
                tsd.Priority = i + 1
                _rows.Add(tsd)
                ' Added after the row, so a duplicate key here still leaves the Reading in _rows.
                If Not String.IsNullOrEmpty(tempEncoded) Then Me._encodedValues.Add(tempFn, tempEncoded)

            Catch ex As Exception

                ' A failing row only marks the table, and the loop continues with the next index.
                _state = IXMEBEX.Fallback.PELRARIO.Common.PFValueState.[Enum].SNMP_ERROR

            End Try
        Next
    End Sub
End Class
