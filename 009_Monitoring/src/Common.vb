' Holds usage readings and gathers values collected over SNMP. Reading stores a label, used and
' total amounts, a computed percentage, a note, a priority and a status. Its first constructor and
' Recalculate apply the same rules for choosing the total and rounding the percentage, so a change
' to one should be mirrored in the other. ValueCollector.CollectValidValues builds a table of keys
' and value arrays and passes it, with the caller's expression, path, platform type and SNMP
' client, to SnmpScanner.ToDataValueLists. It then keeps at most one accepted value per key.
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Friend Class Reading
    Public Label As String = Nothing
    Public UsedAmount As Integer? = Nothing
    Public TotalAmount As Integer? = Nothing
    ''' <summary>
    ''' Percent and Status start from values read from the embedded resource, so a Reading built
    ''' with the parameterless or note constructor carries those defaults.
    ''' </summary>
    Public Percent As Double = EmbeddedResource.ReadDouble(33136)
    Public Note As String = Nothing
    ''' <summary>
    ''' No constructor sets Priority; it stays Nothing unless assigned through an initializer or
    ''' copied by Clone.
    ''' </summary>
    Public Priority As Integer?
    Public Status As SnmpErrorCodes.ErrorCode = CType(EmbeddedResource.ReadInt32(33144), SnmpErrorCodes.ErrorCode)

    Public Sub New()
    End Sub

    Public Sub New(ByVal labelText As String, ByVal used As Integer?, ByVal total As Integer?, ByVal state As SnmpErrorCodes.ErrorCode?, Optional ByVal decimalPlaces As Integer = 0)
        Me.Label = labelText
        ' A Nothing state keeps the default Status rather than clearing it.
        If state.HasValue Then
            Me.Status = state.Value
        End If

        Me.UsedAmount = used

        ' TotalAmount has not been assigned yet at this point, so the HasValue test is always
        ' false and the branch depends only on Status matching the resource code. When it matches,
        ' the total argument is ignored and a fixed total is stored instead.
        If CInt(Me.Status) = EmbeddedResource.ReadInt32(33160) AndAlso (Not Me.TotalAmount.HasValue OrElse If(Me.TotalAmount.Value = EmbeddedResource.ReadInt32(33164), 1, 0) = EmbeddedResource.ReadInt32(33168)) Then
            Me.TotalAmount = EmbeddedResource.ReadInt32(33172)
        Else
            Me.TotalAmount = total
        End If

        ' Percent is recomputed only when both amounts exist; otherwise it keeps its default. For
        ' used 3 and total 4 the quotient is 0.75, which is scaled by the resource multiplier,
        ' turned into text, parsed back and rounded to decimalPlaces.
        If Me.UsedAmount.HasValue AndAlso Me.TotalAmount.HasValue Then
            Me.Percent = Global.System.Math.Round(Double.Parse(CStr(Me.UsedAmount / Me.TotalAmount * EmbeddedResource.ReadDouble(33176))), decimalPlaces)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the constructor above, this one ignores Status, always stores the given total and
    ''' does not round Percent.
    ''' </summary>
    Public Sub New(ByVal labelText As String, ByVal used As Integer?, ByVal total As Integer?)
        Me.Label = labelText
        Me.UsedAmount = used
        Me.TotalAmount = total
        Me.Percent = CDbl(used / total * EmbeddedResource.ReadDouble(33196))
    End Sub

    ''' <summary>
    ''' Text-only reading: the amounts stay Nothing, and Percent and Status keep their defaults.
    ''' </summary>
    Public Sub New(ByVal labelText As String, ByVal noteText As String)
        Me.Label = labelText
        Me.Note = noteText
    End Sub

    ''' <summary>
    ''' Copies every field into a new instance. All fields are strings or value types, so later
    ''' assignments on either object do not affect the other.
    ''' </summary>
    Public Function Clone() As Reading
        Return New Reading() With {.Label = Label, .UsedAmount = UsedAmount, .TotalAmount = TotalAmount, .Percent = Percent, .Note = Note, .Priority = Priority, .Status = Status}
    End Function

    Public Sub Recalculate(ByVal used As Integer?, ByVal total As Integer?, ByVal state As SnmpErrorCodes.ErrorCode?, Optional ByVal decimalPlaces As Integer = 0)
        If state.HasValue Then
            Me.Status = state.Value
        End If

        Me.UsedAmount = used

        ' Here TotalAmount still holds the previous total. The fixed total is used when Status
        ' matches and either no total was stored before or the old total's comparison against the
        ' resource value gives the expected flag. Otherwise the new total replaces it.
        If CInt(Me.Status) = EmbeddedResource.ReadInt32(33112) AndAlso (Not Me.TotalAmount.HasValue OrElse If(Me.TotalAmount.Value = EmbeddedResource.ReadInt32(33116), 1, 0) = EmbeddedResource.ReadInt32(33120)) Then
            Me.TotalAmount = EmbeddedResource.ReadInt32(33124)
        Else
            Me.TotalAmount = total
        End If

        ' As in the constructor, a missing amount leaves the previous Percent in place instead of
        ' clearing it.
        If Me.UsedAmount.HasValue AndAlso Me.TotalAmount.HasValue Then
            Me.Percent = Global.System.Math.Round(Double.Parse(CStr(Me.UsedAmount / Me.TotalAmount * EmbeddedResource.ReadDouble(33128))), decimalPlaces)
        End If
    End Sub
End Class


Friend Class ValueCollector

    Public Sub New()
    End Sub

#Region "Get Data Patch"
    ''' <summary>
    ''' The returned dictionary uses the same keys as the lookup table built below and holds, for
    ''' each key, the first data value that passes the filter; keys with no accepted value are left
    ''' out. snmpClient is passed on by reference to the scanner.
    ''' </summary>
    Public Shared Function CollectValidValues(ByVal exp As String, ByVal path As String, ByVal platformType As Integer, ByRef snmpClient As ISnmpClient) As Dictionary(Of String, PFDataValue)

        ' Each key maps to an array whose length comes from the resource. Only one or two slots
        ' are filled, and the rest stay Nothing. Add throws if two keys read from the string table
        ' are equal.
        Dim legacyCodeMask As Dictionary(Of String, String()) = New Dictionary(Of String, String())
        Dim key As String
        Dim values As String()

        key = StringTable.ReadString(21771)
        values = New String(EmbeddedResource.ReadInt32(33216) - 1) {}
        values(EmbeddedResource.ReadInt32(33220)) = StringTable.ReadString(111232)
        legacyCodeMask.Add(key, values)

        key = StringTable.ReadString(102351)
        values = New String(EmbeddedResource.ReadInt32(33224) - 1) {}
        values(EmbeddedResource.ReadInt32(33228)) = StringTable.ReadString(111307)
        legacyCodeMask.Add(key, values)

        key = StringTable.ReadString(111382)
        values = New String(EmbeddedResource.ReadInt32(33232) - 1) {}
        values(EmbeddedResource.ReadInt32(33236)) = StringTable.ReadString(111405)
        values(EmbeddedResource.ReadInt32(33240)) = StringTable.ReadString(111482)
        legacyCodeMask.Add(key, values)

        key = StringTable.ReadString(111559)
        values = New String(EmbeddedResource.ReadInt32(33244) - 1) {}
        values(EmbeddedResource.ReadInt32(33248)) = StringTable.ReadString(111600)
        legacyCodeMask.Add(key, values)

        key = StringTable.ReadString(21297)
        values = New String(EmbeddedResource.ReadInt32(33252) - 1) {}
        values(EmbeddedResource.ReadInt32(33256)) = StringTable.ReadString(111677)
        legacyCodeMask.Add(key, values)

        key = StringTable.ReadString(111752)
        values = New String(EmbeddedResource.ReadInt32(33260) - 1) {}
        values(EmbeddedResource.ReadInt32(33264)) = StringTable.ReadString(14281)
        legacyCodeMask.Add(key, values)

        key = StringTable.ReadString(111761)
        values = New String(EmbeddedResource.ReadInt32(33268) - 1) {}
        values(EmbeddedResource.ReadInt32(33272)) = StringTable.ReadString(111792)
        legacyCodeMask.Add(key, values)

        key = StringTable.ReadString(111869)
        values = New String(EmbeddedResource.ReadInt32(33276) - 1) {}
        values(EmbeddedResource.ReadInt32(33280)) = StringTable.ReadString(111886)
        legacyCodeMask.Add(key, values)

        key = StringTable.ReadString(111963)
        values = New String(EmbeddedResource.ReadInt32(33284) - 1) {}
        values(EmbeddedResource.ReadInt32(33288)) = StringTable.ReadString(111988)
        legacyCodeMask.Add(key, values)

        key = StringTable.ReadString(112065)
        values = New String(EmbeddedResource.ReadInt32(33292) - 1) {}
        values(EmbeddedResource.ReadInt32(33296)) = StringTable.ReadString(112080)
        legacyCodeMask.Add(key, values)

        key = StringTable.ReadString(112157)
        values = New String(EmbeddedResource.ReadInt32(33300) - 1) {}
        values(EmbeddedResource.ReadInt32(33304)) = StringTable.ReadString(112172)
        legacyCodeMask.Add(key, values)

        key = StringTable.ReadString(112249)
        values = New String(EmbeddedResource.ReadInt32(33308) - 1) {}
        values(EmbeddedResource.ReadInt32(33312)) = StringTable.ReadString(112276)
        legacyCodeMask.Add(key, values)

        key = StringTable.ReadString(112353)
        values = New String(EmbeddedResource.ReadInt32(33316) - 1) {}
        values(EmbeddedResource.ReadInt32(33320)) = StringTable.ReadString(112382)
        legacyCodeMask.Add(key, values)

        key = StringTable.ReadString(112459)
        values = New String(EmbeddedResource.ReadInt32(33324) - 1) {}
        values(EmbeddedResource.ReadInt32(33328)) = StringTable.ReadString(112492)
        legacyCodeMask.Add(key, values)

        key = StringTable.ReadString(112569)
        values = New String(EmbeddedResource.ReadInt32(33332) - 1) {}
        values(EmbeddedResource.ReadInt32(33336)) = StringTable.ReadString(112602)
        legacyCodeMask.Add(key, values)

        key = StringTable.ReadString(112679)
        values = New String(EmbeddedResource.ReadInt32(33340) - 1) {}
        values(EmbeddedResource.ReadInt32(33344)) = StringTable.ReadString(112712)
        legacyCodeMask.Add(key, values)

        key = StringTable.ReadString(112789)
        values = New String(EmbeddedResource.ReadInt32(33348) - 1) {}
        values(EmbeddedResource.ReadInt32(33352)) = StringTable.ReadString(112804)
        legacyCodeMask.Add(key, values)

        key = StringTable.ReadString(112881)
        values = New String(EmbeddedResource.ReadInt32(33356) - 1) {}
        values(EmbeddedResource.ReadInt32(33360)) = StringTable.ReadString(112906)
        legacyCodeMask.Add(key, values)

        key = StringTable.ReadString(112983)
        values = New String(EmbeddedResource.ReadInt32(33364) - 1) {}
        values(EmbeddedResource.ReadInt32(33368)) = StringTable.ReadString(113018)
        legacyCodeMask.Add(key, values)

        Dim validValues As Dictionary(Of String, PFDataValue) = New Dictionary(Of String, PFDataValue)

        For Each entry As KeyValuePair(Of String, List(Of PFDataValue)) In SnmpScanner.ToDataValueLists(legacyCodeMask, exp, path, platformType, snmpClient)
            For Each dataValue As PFDataValue In entry.Value
                ' A value is kept only when its state matches the resource code and its text form
                ' is non-empty.
                If CInt(dataValue.valuestate) = EmbeddedResource.ReadInt32(33372) Then
                    If Not String.IsNullOrEmpty(CStr(dataValue.value)) Then
                        ' When a key yields several acceptable values, only the first in list
                        ' order is stored, because later ones fail this check.
                        If Not validValues.ContainsKey(entry.Key) Then
                            validValues.Add(entry.Key, dataValue)
                        End If
                    End If
                End If
            Next
        Next

        ' The result can be empty when the scanner returns no acceptable values.
        Return validValues
    End Function

#End Region
End Class
