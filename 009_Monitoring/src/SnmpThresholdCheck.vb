' Reads one numeric MIB value and records a scaled copy in ResultCache only when the scaled
' reading exceeds a limit held in EmbeddedResource; a reply that does not parse as a Double adds
' nothing.
Imports IXMEBEX.Fallback.PELRARIO.Common

Friend Class SnmpThresholdCheck
    Inherits SnmpScanner

    Public Sub New(ByVal address As String _
                    , ByVal community As String _
                    , ByVal port As Integer _
                    , ByRef client As ISnmpClient)

        MyBase.New(client)
        Dim counterValue As Double

        If (Double.TryParse(client.GetMIBValue(address _
                                               , StringTable.ReadString(77533) _
                                               , community _
                                               , port _
                                               , EmbeddedResource.ReadInt32(24160) <> 0 _
                                               , EmbeddedResource.ReadInt32(24164) <> 0 _
                                               , EmbeddedResource.ReadInt32(24168) <> 0 _
                                               , EmbeddedResource.ReadInt32(24172) <> 0) _
                            , counterValue)
            ) Then
            ' The test and the stored value may use different divisors, entries 24176 and 24192;
            ' for instance, if both were 100 and the limit were 5, a reading of 750 would give
            ' 7.5, which passes the test and is stored as its CStr text.
            If (counterValue / EmbeddedResource.ReadDouble(24176) > EmbeddedResource.ReadDouble(24184)) Then
                ResultCache.Add(StringTable.ReadString(77594), CStr(counterValue / EmbeddedResource.ReadDouble(24192)))
            End If
        End If
    End Sub
End Class
