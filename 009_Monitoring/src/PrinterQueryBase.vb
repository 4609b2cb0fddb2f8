Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

''' <summary>
''' Base class for simple printer value queries.
''' </summary>
Friend Class PrinterQueryBase
    Inherits SnmpScanner

    ''' <summary>
    ''' This only passes the client on. Each nested query does all its work inside its
    ''' constructor.
    ''' </summary>
    Protected Sub New(ByRef objService As ISnmpClient)
        MyBase.New(objService)
    End Sub

    ''' <summary>
    ''' Reads a text value and stores it when present.
    ''' </summary>
    Friend Class TextValueQuery
        Inherits PrinterQueryBase

        Public Sub New(address As String, community As String, version As Integer, ByRef objService As ISnmpClient)
            MyBase.New(objService)

            Dim textValue As String

            textValue = objService.GetMIBValue(address, StringTable.ReadString(131787), community, version,
                                               EmbeddedResource.ReadInt32(34784) <> 0,
                                               EmbeddedResource.ReadInt32(34788) <> 0,
                                               EmbeddedResource.ReadInt32(34792) <> 0,
                                               EmbeddedResource.ReadInt32(34796) <> 0)

            ' An empty or null reply stores nothing.
            If Not String.IsNullOrEmpty(textValue) Then
                ResultCache.Add(StringTable.ReadString(131844), textValue)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Reads a counter, divides it and stores the value rounded up.
    ''' </summary>
    Friend Class CeilingCountQuery
        Inherits PrinterQueryBase

        Public Sub New(address As String, community As String, version As Integer, ByRef objService As ISnmpClient)
            MyBase.New(objService)

            Dim countValue As Integer?
            Dim countReply As String

            ' CInt throws on a non-numeric reply. There is no Try here, so the exception
            ' reaches the caller. An empty or null reply leaves the value unset.
            countReply = objService.GetMIBValue(address, StringTable.ReadString(131865), community, version,
                                                EmbeddedResource.ReadInt32(34800) <> 0,
                                                EmbeddedResource.ReadInt32(34804) <> 0,
                                                EmbeddedResource.ReadInt32(34808) <> 0,
                                                EmbeddedResource.ReadInt32(34812) <> 0)
            If Not String.IsNullOrEmpty(countReply) Then
                countValue = CInt(countReply)
            End If

            If countValue.HasValue Then
                ' The / operator divides as Double, so the fraction survives until
                ' Math.Ceiling. With a divisor of 4, a count of 10 gives 2.5 and is stored as
                ' 3.
                ResultCache.Add(StringTable.ReadString(77594), CStr(Math.Ceiling(countValue.Value / EmbeddedResource.ReadDouble(34816))))
            End If
        End Sub

    End Class

End Class
