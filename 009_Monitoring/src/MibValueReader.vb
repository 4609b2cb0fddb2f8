' Reads one MIB value from an SNMP agent through the supplied client and maps the reply onto a
' PFDataValue that pairs a value state with a ResultCode. The object identifier, the four request
' flags, every comparison setting and every returned state and code come from StringTable and
' EmbeddedResource entries, so the mapping is changed there rather than in this code. The branches
' are tested top to bottom and the first one that fires returns.
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports Microsoft.VisualBasic.CompilerServices

Friend Class MibValueReader

    Public Enum ResultCode
        Failed = -2
        Absent = -1
        Ok = 0
        Warning = 1
        Critical = 2
    End Enum

    Public Shared ReadCount As Integer

    Public Shared Function ReadDataValue(ByVal address As String _
                                         , ByVal community As String _
                                         , ByVal port As Integer _
                                         , ByRef client As ISnmpClient) As PFDataValue

        Dim mibValue As String = client.GetMIBValue(address _
                                                    , StringTable.ReadString(76888) _
                                                    , community _
                                                    , port _
                                                    , EmbeddedResource.ReadInt32(23848) <> 0 _
                                                    , EmbeddedResource.ReadInt32(23852) <> 0 _
                                                    , EmbeddedResource.ReadInt32(23856) <> 0 _
                                                    , EmbeddedResource.ReadInt32(23860) <> 0 _
                                                    )
        ' Every branch compares its test to this flag, so when the flag is False each test is
        ' inverted and a branch fires when its condition does not hold.
        Dim matchValue As Boolean = EmbeddedResource.ReadInt32(23864) <> 0
        If matchValue = (mibValue Is Nothing) Then
            Return New PFDataValue(CType(EmbeddedResource.ReadInt32(23868), PFValueState.[Enum]), CType(EmbeddedResource.ReadInt32(23872), ResultCode))
        ElseIf matchValue = (Operators.CompareString(mibValue.Trim(), "", EmbeddedResource.ReadInt32(23876) <> 0) = EmbeddedResource.ReadInt32(23880)) Then
            Return New PFDataValue(CType(EmbeddedResource.ReadInt32(23884), PFValueState.[Enum]), CType(EmbeddedResource.ReadInt32(23888), ResultCode))
        ElseIf matchValue = (Operators.CompareString(mibValue, StringTable.ReadString(11121), EmbeddedResource.ReadInt32(23892) <> 0) = EmbeddedResource.ReadInt32(23896)) Then
            Return New PFDataValue(CType(EmbeddedResource.ReadInt32(23900), PFValueState.[Enum]), CType(EmbeddedResource.ReadInt32(23904), ResultCode))
        ElseIf matchValue = (Operators.CompareString(mibValue, StringTable.ReadString(3988), EmbeddedResource.ReadInt32(23908) <> 0) = EmbeddedResource.ReadInt32(23912)) Then
            Return New PFDataValue(CType(EmbeddedResource.ReadInt32(23916), PFValueState.[Enum]), CType(EmbeddedResource.ReadInt32(23920), ResultCode))
        ElseIf matchValue = (Operators.CompareString(mibValue, StringTable.ReadString(23178), EmbeddedResource.ReadInt32(23924) <> 0) = EmbeddedResource.ReadInt32(23928)) Then
            Return New PFDataValue(CType(EmbeddedResource.ReadInt32(23932), PFValueState.[Enum]), CType(EmbeddedResource.ReadInt32(23936), ResultCode))
        Else
            'unknown value returned
            Return New PFDataValue(CType(EmbeddedResource.ReadInt32(23940), PFValueState.[Enum]), CType(EmbeddedResource.ReadInt32(23944), ResultCode))
        End If
    End Function
End Class
