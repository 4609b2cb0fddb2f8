' Reads three SNMP subtrees from one host and builds a map from alert names to numeric unit
' values. The component, counter-type and unit values are gathered into lists and matched by
' position. Nulls or unequal lengths set _state before the mapping runs. Each row is turned into
' enum values and formatted into an alert name by AlertValueFormatter. Any failure in a row also
' sets _state, and the loop goes on to the next row.
Imports IXMEBEX.Edge.Common.Helpers
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Friend Class SnmpValueReader4
    Inherits SnmpScanner
    Private Shared ReadOnly Log As AppendedLogger = AppendedLogger.GetLogger(StringTable.ReadString(80143))

    ''' <summary>
    ''' Starts at a default value. Although it is ReadOnly, the constructor overwrites it when a
    ''' check fails.
    ''' </summary>
    Public ReadOnly _state As PFValueState.[Enum] = CType(EmbeddedResource.ReadInt32(24748), PFValueState.[Enum])
    Public ReadOnly ValuesByName As New Dictionary(Of String, Integer?)
    Sub New(ByVal host As String, ByVal community As String, ByVal timeout As Integer, ByRef client As ISnmpClient)
        MyBase.New(client)
        Dim components As New List(Of String)  'Components of Performance counter (ex.: bytes, pages...)
        Dim counterTypes As New List(Of String)  'Types of Performance Counter (color / color less / total...)
        Dim units As New List(Of String)  'Measurement of Performance Counter counter (k, M,mm...)
        ' The three walks must return values in the same order, because rows are paired only by
        ' index.
        For Each line As KeyValuePair(Of String, String) In client.SNMP_GetAllTreeValues(host, StringTable.ReadString(80216), community, timeout, CBool(EmbeddedResource.ReadInt32(24752)), CBool(EmbeddedResource.ReadInt32(24756)))
            Dim value = line.Value
            components.Add(value)
        Next
        For Each line As KeyValuePair(Of String, String) In client.SNMP_GetAllTreeValues(host, StringTable.ReadString(80275), community, timeout, CBool(EmbeddedResource.ReadInt32(24760)), CBool(EmbeddedResource.ReadInt32(24764)))
            Dim value = line.Value
            counterTypes.Add(value)
        Next
        For Each line As KeyValuePair(Of String, String) In client.SNMP_GetAllTreeValues(host, StringTable.ReadString(80334), community, timeout, CBool(EmbeddedResource.ReadInt32(24768)), CBool(EmbeddedResource.ReadInt32(24772)))
            Dim value = line.Value
            units.Add(value)
        Next
        ' The null check comes first, so a null hides any length mismatch.
        If components.Contains(Nothing) OrElse counterTypes.Contains(Nothing) OrElse units.Contains(Nothing) Then
            Me._state = CType(EmbeddedResource.ReadInt32(24776), PFValueState.[Enum])
        ElseIf units.Count <> components.Count OrElse units.Count <> counterTypes.Count Then
            Me._state = CType(EmbeddedResource.ReadInt32(24780), PFValueState.[Enum])
        End If
        ' The loop is bounded by the component count. A shorter list makes units(i) or
        ' counterTypes(i) throw, and the Catch turns that into a state change for the row.
        For i As Integer = EmbeddedResource.ReadInt32(24788) To components.Count - EmbeddedResource.ReadInt32(24784) Step EmbeddedResource.ReadInt32(24804)
            Try
                Dim unitValue As Integer? = Nothing
                ' A unit that is not numeric is stored as Nothing rather than dropping the row.
                If Integer.TryParse(units(i), Nothing) Then
                    unitValue = CInt(units(i))
                End If
                ' An unknown component or counter-type name makes Enum.Parse throw, which sets
                ' _state.
                Dim component As CounterCatalog.[Enum] = CInt([Enum].Parse(GetType(CounterCatalog.[Enum]), components(i)))
                Dim counterType As AlertValueFormatter.[Enum] = CInt([Enum].Parse(GetType(AlertValueFormatter.[Enum]), counterTypes(i)))
                Dim alertName = AlertValueFormatter.FormatAlertValue(component, counterType)
                ' A missing alert name is logged as a warning, while a blank one is skipped
                ' without logging.
                If alertName Is Nothing Then
                    Log.Warn(String.Format(StringTable.ReadString(80393), components(i), counterTypes(i)))
                ElseIf alertName.Trim <> "" Then
                    ' Dictionary.Add throws on a repeated alert name, so a duplicate keeps the
                    ' first value and sets _state.
                    ValuesByName.Add(alertName, unitValue)
                End If
            Catch ex As Exception
                Me._state = CType(EmbeddedResource.ReadInt32(24800), PFValueState.[Enum])
            End Try
        Next
    End Sub
End Class
