' Walks three SNMP subtrees on a host and pairs their values by position, building a map from a
' paper-type/paper-size label to a nullable integer fault value. All work runs in the constructor,
' so ResultState and ReadingsByName are fixed once New returns. Row i of each list is taken to
' describe the same entry.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports IXMEBEX.Edge.Common.Helpers
Imports IXMEBEX.Fallback.PELRARIO.Common

Friend Class SnmpPortStateReader
    Inherits SnmpScanner

    Public Sub New(host As String, community As String, timeout As Integer, ByRef client As ISnmpClient)
        MyBase.New(client)
        Me.ResultState = CType(EmbeddedResource.ReadInt32(24808), PFValueState.[Enum])
        Me.ReadingsByName = New Dictionary(Of String, Integer?)()
        Dim sizeCodes As New List(Of String)()
        Dim typeCodes As New List(Of String)()
        Dim faultValues As New List(Of String)()
        For Each e As KeyValuePair(Of String, String) In client.SNMP_GetAllTreeValues(host, "1.3.6.1.4.1.287.1.1.6.1.1.1.1.1.1.3", community, timeout, EmbeddedResource.ReadInt32(24812) <> 0, EmbeddedResource.ReadInt32(24816) <> 0)
            sizeCodes.Add(e.Value)
        Next
        For Each e As KeyValuePair(Of String, String) In client.SNMP_GetAllTreeValues(host, "1.3.6.1.4.1.287.1.1.6.1.1.1.1.1.1.4", community, timeout, EmbeddedResource.ReadInt32(24820) <> 0, EmbeddedResource.ReadInt32(24824) <> 0)
            typeCodes.Add(e.Value)
        Next
        For Each e As KeyValuePair(Of String, String) In client.SNMP_GetAllTreeValues(host, "1.3.6.1.4.1.287.1.1.6.1.1.1.1.1.1.5", community, timeout, EmbeddedResource.ReadInt32(24828) <> 0, EmbeddedResource.ReadInt32(24832) <> 0)
            faultValues.Add(e.Value)
        Next
        ' A null in any list takes priority and skips the count check, and a later failing row can
        ' still overwrite this state.
        If sizeCodes.Contains(Nothing) OrElse typeCodes.Contains(Nothing) OrElse faultValues.Contains(Nothing) Then
            Me.ResultState = CType(EmbeddedResource.ReadInt32(24836), PFValueState.[Enum])
        ElseIf typeCodes.Count <> sizeCodes.Count OrElse typeCodes.Count <> faultValues.Count Then
            Me.ResultState = CType(EmbeddedResource.ReadInt32(24840), PFValueState.[Enum])
        End If
        ' The bound comes from typeCodes.Count, so if another list is shorter, indexing it throws
        ' and the catch records the failure instead of ending the walk.
        For i As Integer = EmbeddedResource.ReadInt32(24848) To typeCodes.Count - EmbeddedResource.ReadInt32(24844) Step EmbeddedResource.ReadInt32(24860)
            Try
                Dim faultValue As Integer? = Nothing
                Dim nErr As Integer = EmbeddedResource.ReadInt32(24852)
                ' A non-integer value leaves faultValue as Nothing, so the key is still added with
                ' no reading.
                If Integer.TryParse(faultValues(i), nErr) Then
                    faultValue = CInt(faultValues(i))
                End If
                Dim paperSize As PaperSizeNames.[Enum] = CType([Enum].Parse(GetType(PaperSizeNames.[Enum]), sizeCodes(i)), PaperSizeNames.[Enum])
                Dim paperType As Integer = CInt([Enum].Parse(GetType(PaperTypes.[Enum]), typeCodes(i)))
                Dim sizeName As String = PaperSizeNames.GetPaperSizeName(paperSize)
                Dim typeName As String = PaperTypes.DescribePaperKind(CType(paperType, PaperTypes.[Enum]))
                If sizeName Is Nothing OrElse typeName Is Nothing Then
                    Log.Warn(String.Format("(void) MIB-2: Bad OID 1.3.6.1.4.1.287.1.1.6.1.1.1.1.1.1.5 found: {0},{1}", typeCodes(i), sizeCodes(i)))
                Else
                    ' The key joins both descriptions, e.g. Plain and A4 give Plain_A4_Fault_Type,
                    ' and a repeated pair makes Add throw into the catch.
                    ReadingsByName.Add(String.Concat(typeName, "_", sizeName, "_Fault_Type"), faultValue)
                End If
            Catch ex As Exception
                ' Only the state changes, and rows already added stay in the map.
                Me.ResultState = CType(EmbeddedResource.ReadInt32(24856), PFValueState.[Enum])
            End Try
        Next
    End Sub

    Public ReadOnly ResultState As PFValueState.[Enum]
    Public ReadOnly ReadingsByName As Dictionary(Of String, Integer?)
    Private Shared ReadOnly Log As AppendedLogger = AppendedLogger.GetLogger("ProtectionFaultStatus51")
End Class
