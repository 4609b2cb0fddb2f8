' Reads four SNMP subtrees from a host, aligns their values by position, and stores two nullable
' integer readings, a time and a status, under keys built from each row's paper-type and
' paper-size descriptions. As in SnmpPortStateReader, everything runs in the constructor: one list
' per walk, then a null check and a count check, then per-row parsing and naming. ResultState ends
' as the last state written, whether by those checks or by a failed row.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports IXMEBEX.Edge.Common.Helpers
Imports IXMEBEX.Fallback.PELRARIO.Common

Friend Class SnmpPortStateWithCountersReader
    Inherits SnmpScanner

    Public Sub New(host As String, community As String, timeout As Integer, ByRef client As ISnmpClient)
        MyBase.New(client)
        Me.ResultState = CType(EmbeddedResource.ReadInt32(24864), PFValueState.[Enum])
        Me.ReadingsByName = New Dictionary(Of String, Integer?)()
        Dim sizeCodes As New List(Of String)()
        Dim typeCodes As New List(Of String)()
        Dim timeValues As New List(Of String)()
        Dim statusValues As New List(Of String)()
        ' Values are appended in the order the client returns them, and that order is the only
        ' thing tying a size code to the type, time and status at the same index.
        For Each e As KeyValuePair(Of String, String) In client.SNMP_GetAllTreeValues(host, "1.3.6.1.4.1.287.1.1.6.1.1.1.1.1.2.3", community, timeout, EmbeddedResource.ReadInt32(24868) <> 0, EmbeddedResource.ReadInt32(24872) <> 0)
            sizeCodes.Add(e.Value)
        Next
        For Each e As KeyValuePair(Of String, String) In client.SNMP_GetAllTreeValues(host, "1.3.6.1.4.1.287.1.1.6.1.1.1.1.1.2.4", community, timeout, EmbeddedResource.ReadInt32(24876) <> 0, EmbeddedResource.ReadInt32(24880) <> 0)
            typeCodes.Add(e.Value)
        Next
        For Each e As KeyValuePair(Of String, String) In client.SNMP_GetAllTreeValues(host, "1.3.6.1.4.1.287.1.1.6.1.1.1.1.1.1.1", community, timeout, EmbeddedResource.ReadInt32(24884) <> 0, EmbeddedResource.ReadInt32(24888) <> 0)
            timeValues.Add(e.Value)
        Next
        For Each e As KeyValuePair(Of String, String) In client.SNMP_GetAllTreeValues(host, "1.3.6.1.4.1.287.1.1.6.1.1.1.1.1.1.3", community, timeout, EmbeddedResource.ReadInt32(24892) <> 0, EmbeddedResource.ReadInt32(24896) <> 0)
            statusValues.Add(e.Value)
        Next
        ' A null in any of the four lists wins over a count mismatch, because the ElseIf is then
        ' skipped.
        If sizeCodes.Contains(Nothing) OrElse typeCodes.Contains(Nothing) OrElse timeValues.Contains(Nothing) OrElse statusValues.Contains(Nothing) Then
            Me.ResultState = CType(EmbeddedResource.ReadInt32(24900), PFValueState.[Enum])
        ElseIf typeCodes.Count <> sizeCodes.Count OrElse typeCodes.Count <> timeValues.Count OrElse typeCodes.Count <> statusValues.Count Then
            Me.ResultState = CType(EmbeddedResource.ReadInt32(24904), PFValueState.[Enum])
        End If
        ' Iteration is bounded by typeCodes.Count alone, so a shorter list throws on indexing and
        ' the row falls into the catch.
        For i As Integer = EmbeddedResource.ReadInt32(24912) To typeCodes.Count - EmbeddedResource.ReadInt32(24908) Step EmbeddedResource.ReadInt32(24928)
            Try
                Dim timeValue As Integer? = Nothing
                Dim nErr As Integer = EmbeddedResource.ReadInt32(24916)
                ' An unparsable time leaves timeValue as Nothing without failing the row.
                If Integer.TryParse(timeValues(i), nErr) Then
                    timeValue = CInt(timeValues(i))
                End If
                Dim statusValue As Integer? = Nothing
                nErr = EmbeddedResource.ReadInt32(24920)
                If Integer.TryParse(statusValues(i), nErr) Then
                    statusValue = CInt(statusValues(i))
                End If
                ' Enum.Parse takes a member name or a numeric string, and anything else throws
                ' into the catch.
                Dim paperSize As PaperSizeNames.[Enum] = CType([Enum].Parse(GetType(PaperSizeNames.[Enum]), sizeCodes(i)), PaperSizeNames.[Enum])
                Dim paperType As Integer = CInt([Enum].Parse(GetType(PaperTypes.[Enum]), typeCodes(i)))
                Dim sizeName As String = PaperSizeNames.GetPaperSizeName(paperSize)
                Dim typeName As String = PaperTypes.DescribePaperKind(CType(paperType, PaperTypes.[Enum]))
                ' A code that parses but has no description is only logged, and no key is added
                ' for that row.
                If sizeName Is Nothing OrElse typeName Is Nothing Then
                    Log.Warn(String.Format("(void) MIB-2: Bad OID 1.3.6.1.4.1.287.1.1.6.1.1.1.1.1.2.4 found: {0},{1}", sizeCodes(i), typeCodes(i)))
                Else
                    ' Both keys share the type_size prefix, e.g. Plain_A4_Fault_Time and
                    ' Plain_A4_Fault_Time_Status. If the second Add throws on a duplicate, the
                    ' first key stays in the map.
                    ReadingsByName.Add(String.Concat(typeName, "_", sizeName, "_Fault_Time"), timeValue)
                    ReadingsByName.Add(String.Concat(typeName, "_", sizeName, "_Fault_Time_Status"), statusValue)
                End If
            Catch ex As Exception
                ' Only the state is recorded, and the loop moves on to the next row.
                Me.ResultState = CType(EmbeddedResource.ReadInt32(24924), PFValueState.[Enum])
            End Try
        Next
    End Sub

    Public ReadOnly ResultState As PFValueState.[Enum]
    Public ReadOnly ReadingsByName As Dictionary(Of String, Integer?)
    Private Shared ReadOnly Log As AppendedLogger = AppendedLogger.GetLogger("ProtectionFaultStatus51")
End Class
