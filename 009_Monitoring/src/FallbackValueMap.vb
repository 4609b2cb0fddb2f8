' Builds a table of meter readings from text values and derives composite power figures when the
' direct readings sit at or below configured thresholds. The constructor parses one value for
' every MeterKey member into the private allMeters table. AddDerivedValues reads that table and
' stores only the derived totals in the inherited dictionary itself. The model name, flat-rack
' flag and PF state captured at construction decide which sums are formed. AddDerivedValues must
' run after construction, and its blocks keep a fixed order because the total reuses the earlier
' locals.
Imports IXMEBEX.Fallback.PELRARIO.Common

Friend Class FallbackValueMap
    Inherits Dictionary(Of ScanData.MeterKey, Integer)

#Region "constant field"
    ''' <summary>
    ''' Stays empty when no name is given; otherwise holds the trimmed, upper-cased name that both
    ''' model tests search with case-sensitive String.Contains.
    ''' </summary>
    Private ReadOnly model As String = ""
    Private ReadOnly hasFlatRackPowerMeasurement As Boolean
    Private ReadOnly pfState As PFValueState.[Enum]

#End Region

    ''' <summary>
    ''' Raw readings are kept apart from the inherited dictionary, so the base collection holds only
    ''' derived results.
    ''' </summary>
    Private ReadOnly allMeters As New Dictionary(Of ScanData.MeterKey, Integer)

#Region "Private Sub"
    Friend Sub New(
                 modelName As String,
                 flatRackMeasured As Boolean,
                 meterTypeNames As Dictionary(Of ScanData.MeterKey, String),
                 flatRackPowerReading As PFValueState.[Enum]
                 )
        If Not String.IsNullOrEmpty(modelName) Then
            model = modelName.Trim().ToUpper()
        End If
        hasFlatRackPowerMeasurement = flatRackMeasured
        pfState = flatRackPowerReading
        ' Enum.GetValues yields each defined MeterKey member, so every key has an entry before
        ' AddDerivedValues looks one up.
        For Each meter As Integer In [Enum].GetValues(GetType(ScanData.MeterKey))
            ' initialize value for each meter
            allMeters.Add(CType(meter, ScanData.MeterKey), EmbeddedResource.ReadInt32(23520))

            If meterTypeNames.ContainsKey(CType(meter, ScanData.MeterKey)) Then
                Dim power As String = meterTypeNames(CType(meter, ScanData.MeterKey))
                ' UInteger.TryParse accepts surrounding whitespace but no sign or letters, so " 42
                ' " stores 42, while "-5" or "n/a" sets the fallback resource value; keys absent
                ' from meterTypeNames keep the initial value.
                If UInteger.TryParse(power, allMeters(CType(meter, ScanData.MeterKey))) = False Then allMeters(CType(meter, ScanData.MeterKey)) = EmbeddedResource.ReadInt32(23524)
            End If
        Next
    End Sub

#End Region

#Region "Public Sub"
    ''' <summary>
    ''' Each block keeps a direct reading above its threshold; otherwise it sums component readings
    ''' and adds the sum only if it clears a threshold. Dictionary.Add throws ArgumentException on
    ''' an existing key, so a second call that reaches the same Add fails.
    ''' </summary>
    Public Sub AddDerivedValues()
        Dim lanInputsPower As Integer = allMeters(CType(EmbeddedResource.ReadInt32(23344), ScanData.MeterKey))
        If lanInputsPower <= EmbeddedResource.ReadInt32(23348) Then
            ' The LAN sum is formed only in one PF state; in any other state lanInputsPower keeps
            ' the direct reading, which still feeds the total below.
            If pfState = EmbeddedResource.ReadInt32(23352) Then
                lanInputsPower = allMeters(CType(EmbeddedResource.ReadInt32(23356), ScanData.MeterKey)) + allMeters(CType(EmbeddedResource.ReadInt32(23360), ScanData.MeterKey)) + allMeters(CType(EmbeddedResource.ReadInt32(23364), ScanData.MeterKey))
                If lanInputsPower > EmbeddedResource.ReadInt32(23368) Then
                    Add(CType(EmbeddedResource.ReadInt32(23372), ScanData.MeterKey), lanInputsPower)
                End If
            End If
        End If

        Dim facingDCPower As Integer = allMeters(CType(EmbeddedResource.ReadInt32(23376), ScanData.MeterKey))
        If facingDCPower <= EmbeddedResource.ReadInt32(23380) AndAlso pfState = EmbeddedResource.ReadInt32(23384) Then
            facingDCPower = allMeters(CType(EmbeddedResource.ReadInt32(23388), ScanData.MeterKey)) + allMeters(CType(EmbeddedResource.ReadInt32(23392), ScanData.MeterKey)) + allMeters(CType(EmbeddedResource.ReadInt32(23396), ScanData.MeterKey))
            If facingDCPower > EmbeddedResource.ReadInt32(23400) Then
                Add(CType(EmbeddedResource.ReadInt32(23404), ScanData.MeterKey), facingDCPower)
            End If
        End If

        Dim corNetPower As Integer = allMeters(CType(EmbeddedResource.ReadInt32(23408), ScanData.MeterKey))
        If corNetPower <= EmbeddedResource.ReadInt32(23412) Then
            corNetPower = allMeters(CType(EmbeddedResource.ReadInt32(23416), ScanData.MeterKey)) + allMeters(CType(EmbeddedResource.ReadInt32(23420), ScanData.MeterKey))
            If IsDCPMInput() Then
                corNetPower += allMeters(CType(EmbeddedResource.ReadInt32(23424), ScanData.MeterKey))
            Else
                corNetPower += (allMeters(CType(EmbeddedResource.ReadInt32(23428), ScanData.MeterKey)) + allMeters(CType(EmbeddedResource.ReadInt32(23432), ScanData.MeterKey)))
            End If
            If IsSdPMInput() Then
                ' The pair sum is divided by a resource double, and CInt rounds half to even, so a
                ' quotient of 62.5 adds 62 and 63.5 adds 64.
                corNetPower += CInt((allMeters(CType(EmbeddedResource.ReadInt32(23436), ScanData.MeterKey)) + allMeters(CType(EmbeddedResource.ReadInt32(23440), ScanData.MeterKey))) / EmbeddedResource.ReadDouble(23444))
            End If
            If corNetPower > EmbeddedResource.ReadInt32(23452) Then
                Add(CType(EmbeddedResource.ReadInt32(23456), ScanData.MeterKey), corNetPower)
            End If
        End If

        Dim totalPower As Integer = allMeters(CType(EmbeddedResource.ReadInt32(23460), ScanData.MeterKey))

        If hasFlatRackPowerMeasurement AndAlso (totalPower <= EmbeddedResource.ReadInt32(23464)) Then

            ' Reuses the locals above, each holding its direct reading or its computed sum even
            ' when that sum was not added.
            totalPower = facingDCPower + lanInputsPower
            If IsDCPMInput() Then
                totalPower += allMeters(CType(EmbeddedResource.ReadInt32(23468), ScanData.MeterKey))
            End If

            ' The subtraction applies only when the other reading exceeds the network figure, so
            ' the difference stays positive.
            If totalPower <= EmbeddedResource.ReadInt32(23472) Then
                If allMeters(CType(EmbeddedResource.ReadInt32(23476), ScanData.MeterKey)) > corNetPower Then
                    totalPower = allMeters(CType(EmbeddedResource.ReadInt32(23480), ScanData.MeterKey)) - corNetPower
                End If
            End If

            If totalPower <= EmbeddedResource.ReadInt32(23484) Then
                totalPower = allMeters(CType(EmbeddedResource.ReadInt32(23488), ScanData.MeterKey)) + allMeters(CType(EmbeddedResource.ReadInt32(23492), ScanData.MeterKey))
            End If

            If totalPower > EmbeddedResource.ReadInt32(23496) Then

                Add(CType(EmbeddedResource.ReadInt32(23500), ScanData.MeterKey), totalPower)

            End If

        End If

    End Sub
#End Region

#Region "Private Sub"
    ''' <summary>
    ''' Picks one of two resource flags by whether the model name contains a table string; the
    ''' result depends only on the fixed model.
    ''' </summary>
    Private Function IsDCPMInput() As Boolean
        If model.Contains(StringTable.ReadString(74170)) Then
            Return CBool(EmbeddedResource.ReadInt32(23504))
        Else
            Return CBool(EmbeddedResource.ReadInt32(23508))
        End If
    End Function

    Private Function IsSdPMInput() As Boolean
        If model.Contains(StringTable.ReadString(74197)) Then
            Return CBool(EmbeddedResource.ReadInt32(23512))
        Else
            Return CBool(EmbeddedResource.ReadInt32(23516))
        End If
    End Function
#End Region
End Class
