''' <summary>
''' Builds a lookup of Reading objects keyed by label from the code strings and raw integers that
''' the base parser exposes through Counts. Each code is turned into a parameter name by
''' GetParameterName, and CreateReading then decodes the raw value according to that name. The
''' constructor keeps only readings that exist and carry a label. Several codes share one name, and
''' NormalizeLabel can fold names together, so one key can be produced more than once; in that case
''' the reading with the smallest UsedAmount wins. Entries is filled once, in the constructor, and
''' is a public field that callers may read or change afterwards.
''' </summary>
Friend Class SyllableTable : Inherits LengthPrefixedParser
    Public Entries As Dictionary(Of String, Reading)

    Sub New(source As String)
        ' The loop below reads Counts only after the base constructor has run on source; the
        ' meaning of the True argument belongs to LengthPrefixedParser.
        MyBase.New(source, True)

        Me.Entries = New Dictionary(Of String, Reading)

        ' Each cell supplies a code as Key and its raw integer as Value. Visit order matters only
        ' when two readings for one label tie on UsedAmount, because the strict comparison below
        ' keeps whichever came first.
        For Each cell In Me.Counts
            Dim parameterName = Me.GetParameterName(cell.Key)
            Dim reading = Me.CreateReading(parameterName, cell.Value)

            ' Names whose case returns Nothing are dropped here, and readings without a label are
            ' dropped by the next check.
            If (reading IsNot Nothing) Then
                If reading.Label IsNot Nothing Then
                    If Not Me.Entries.ContainsKey(reading.Label) Then
                        Me.Entries.Add(reading.Label, reading)
                    Else
                        ' Codes 15 and 58 both map to "Port Width (PWD)". If 15 carries raw 1208
                        ' (UsedAmount 8) and 58 carries 1203 (UsedAmount 3), the key ends up
                        ' holding the 58 reading whichever is seen first.
                        If reading.UsedAmount < Me.Entries(reading.Label).UsedAmount Then
                            Me.Entries(reading.Label) = reading
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Parameter names with no case here fall through and return the Reading with no label set.
    ''' This includes "Port Location", "Restricted" and every "Unknown NORVEVO:" name.
    ''' </summary>
    Private Function CreateReading(parameterName As String, rawValue As Int32) As Reading

        Dim reading As Reading = New Reading

        With reading
            Select Case parameterName
                ' Raw 0 to 5 shifts up by one, so raw 3 gives UsedAmount 4. Any other raw value
                ' leaves UsedAmount as Reading set it, while Label and TotalAmount are still
                ' assigned, so the reading still reaches Entries.
                Case "Speed (SOG)"
                    .Label = Me.NormalizeLabel(parameterName)
                    .TotalAmount = 2

                    Select Case rawValue
                        Case 0
                            .UsedAmount = 1
                        Case 1
                            .UsedAmount = 2
                        Case 2
                            .UsedAmount = 3
                        Case 3
                            .UsedAmount = 4
                        Case 4
                            .UsedAmount = 5
                        Case 5
                            .UsedAmount = 6
                    End Select

                Case "Port Width (PWD)", "Port Length (PLD)", "Port Beam (PBD)", "Clearance Range (CLRG)"
                    ' The "0000" format pads to at least four digits, so raw 1208 gives "1208" and
                    ' raw 5 gives "0005". With four digits, the first two become TotalAmount and
                    ' the last two UsedAmount, so 1208 gives a total of 12 and a used amount of 8.
                    ' A longer string, such as from raw 12345, takes the other branches: f1 parses
                    ' "1" and f2 parses "23".
                    Dim digits = rawValue.ToString("0000")
                    Dim f1 = If(digits.Length = 4, Support.TextHelper.ParseInt(digits.Substring(2, 2)), Support.TextHelper.ParseInt(digits.Substring(0, 1)))
                    Dim f2 = If(digits.Length = 4, Support.TextHelper.ParseInt(digits.Substring(0, 2)), Support.TextHelper.ParseInt(digits.Substring(1, 2)))

                    .Label = Me.NormalizeLabel(parameterName)
                    .TotalAmount = f2
                    .UsedAmount = f1

                ' These groups return at once through the three-argument constructor. rawValue /
                ' 100 is floating division in Visual Basic, so raw 250 passes 2.5. The last
                ' argument is 1 here, 2 for berthing, 3 for the flags, 4 for restricted visibility
                ' and 0 for wind force. NormalizeLabel makes codes 9 and 51 share the key
                ' "MANEUVERING SPEED ZONE".
                Case "Maneuvering Speed Zone", "Port Maneuver Speed", "Port Maneuver Speed (Heavy Craft)"
                    Return New Reading(Me.NormalizeLabel(parameterName), rawValue / 100, 1)

                Case "Berthing Speed Zone", "Port Berthing Speed", "Port Berthing Speed (Heavy Craft)"
                    Return New Reading(Me.NormalizeLabel(parameterName), rawValue / 100, 2)

                ' Unlike the speed-zone groups, these names are used as given, without
                ' NormalizeLabel, so code 12 is keyed as "Berthing Facility (flag A)".
                Case "Flag A", "Flag B", "Berthing Facility (flag A)", "Opposite Berthing Facility (flag B)"
                    Return New Reading(parameterName, rawValue / 100, 3)

                Case "Port Restricted Visibility - Base Speed", "Port Restricted Visibility - Max Allowable Speed"
                    Return New Reading(parameterName, rawValue / 100, 4)

                ' TotalAmount is 0 and raw 0 to 3 becomes UsedAmount 1 to 4, so raw 2 gives 3.
                ' Other raw values leave UsedAmount unset.
                Case "Port Visibility - Low", "Port Visibility - Medium", "Port Visibility - High"
                    .Label = parameterName
                    .TotalAmount = 0

                    Select Case rawValue
                        Case 0
                            .UsedAmount = 1
                        Case 1
                            .UsedAmount = 2
                        Case 2
                            .UsedAmount = 3
                        Case 3
                            .UsedAmount = 4
                    End Select

                Case "Port Waverider Speed"
                    Return Nothing

                Case "Port Wind Force - Low", "Port Wind Force - Medium", "Port Wind Force - High"
                    Return New Reading(Me.NormalizeLabel(parameterName), rawValue / 100, 0)

                ' The raw value is read as a single bit, 1, 2, 4 or 8, and mapped to its bit
                ' position plus one, so raw 4 gives UsedAmount 3. Combined values such as 3 match
                ' no case and leave UsedAmount unset.
                Case "Port Submerged Crossing Frequency"
                    .Label = parameterName
                    .TotalAmount = 3

                    Select Case rawValue
                        Case 1
                            .UsedAmount = 1
                        Case 2
                            .UsedAmount = 2
                        Case 4
                            .UsedAmount = 3
                        Case 8
                            .UsedAmount = 4
                    End Select

                ' Returning Nothing here, and in the next few cases, makes the constructor skip
                ' these names entirely.
                Case "Port Activity", "Port Ship Traffic", "Port Ship Traffic in a day", "Transit Route Utilization (%)"
                    Return Nothing

                Case "Speed Restriction"
                    Return Nothing

                Case "Berthing Combination"
                    Return Nothing

                Case "24HR (OPERATION HOUR)"
                    Return Nothing

                Case "ETOW Clearance"
                    Return Nothing
            End Select


        End With

        ' This line is reached only by the cases that fill fields through the With block and by
        ' names that match no case.
        Return reading
    End Function

    ''' <summary>
    ''' Matching ignores case and outer spaces and tests containment, not equality. "Maneuvering
    ''' Speed Zone" becomes "MANEUVERING SPEED ZONE", while "Port Maneuver Speed" lacks that phrase
    ''' and comes back unchanged. Branches are tried in order, so a name containing "(FLAG B)" is
    ''' rewritten to exactly that text only if no earlier phrase matched.
    ''' </summary>
    Private Function NormalizeLabel(label As String) As String
        If label.Trim.ToUpper.Contains("MANEUVERING SPEED ZONE") = True Then
            Return "MANEUVERING SPEED ZONE"
        ElseIf label.Trim.ToUpper.Contains("BERTHING SPEED ZONE") = True Then
            Return "BERTHING SPEED ZONE"
        ElseIf label.Trim.ToUpper.Contains("BERTHING FACILITY (FLAG A)") = True Then
            Return "BERTHING FACILITY (FLAG A)"
        ElseIf label.Trim.ToUpper.Contains("(FLAG B)") = True Then
            Return "(FLAG B)"
        Else
            Return label
        End If
    End Function

    ''' <summary>
    ''' Codes are compared as exact strings with no trimming, so " 9" falls to the last case. Many
    ''' codes share a name, for example 9 and 51, 15 and 58, or 2, 63 and 66, and their readings
    ''' then compete for one key in the constructor.
    ''' </summary>
    Private Function GetParameterName(code As String) As String
        Dim result As String = ""

        Select Case code
            Case "1"
                Return "Port Location"
            Case "2"
                Return "Port Latitude"
            Case "3"
                Return "Port Longitude"
            Case "4"
                Return "Port Current"
            Case "5"
                Return "Port Tide (HW/LW)"
            Case "6"
                Return "Port Blocked Visibility"
            Case "9"
                Return "Maneuvering Speed Zone"
            Case "10"
                Return "Speed (SOG)"
            Case "11"
                Return "Berthing Speed Zone"
            Case "12"
                Return "Berthing Facility (flag A)"
            Case "13"
                Return "Opposite Berthing Facility (flag B)"
            Case "14"
                Return "Clearance Range (CLRG)"
            Case "15"
                Return "Port Width (PWD)"
            Case "16"
                Return "Port Length (PLD)"
            Case "17"
                Return "Port Beam (PBD)"
            Case "18"
                Return "Port Ship Traffic"
            Case "19"
                Return "Berthing Combination"
            Case "20"
                Return "Port Location"
            Case "21"
                Return "ETOW Clearance"
            Case "22"
                Return "Port Activity"
            Case "23"
                Return "Port Restricted Visibility - Base Speed"
            Case "24"
                Return "Port Restricted Visibility - Max Allowable Speed"
            Case "25"
                Return "Port Wind Force - Low"
            Case "26"
                Return "Port Wind Force - Medium"
            Case "27"
                Return "Port Wind Force - High"
            Case "28"
                Return "Restricted"
            Case "29"
                Return "Port Waverider Speed"
            Case "31"
                Return "Port Visibility - Low"
            Case "32"
                Return "Port Visibility - Medium"
            Case "33"
                Return "Port Visibility - High"
            Case "34"
                Return "Port Submerged Crossing Frequency"
            Case "35"
                Return "Port Activity"
            Case "36"
                Return "ETOW Clearance"
            Case "37"
                Return "Port Ship Traffic in a day"
            Case "41"
                Return "Port Maneuver Speed"
            Case "42"
                Return "Port Berthing Speed"
            Case "51"
                Return "Maneuvering Speed Zone"
            Case "52"
                Return "Port Maneuver Speed"
            Case "53"
                Return "Port Maneuver Speed (Heavy Craft)"
            Case "54"
                Return "Berthing Speed Zone"
            Case "55"
                Return "Port Berthing Speed"
            Case "56"
                Return "Port Berthing Speed (Heavy Craft)"
            Case "57"
                Return "Clearance Range (CLRG)"
            Case "58"
                Return "Port Width (PWD)"
            Case "59"
                Return "Port Length (PLD)"
            Case "60"
                Return "Port Beam (PBD)"
            Case "61"
                Return "Speed Restriction"
            Case "62"
                Return "Berthing Combination"
            Case "63"
                Return "Port Latitude"
            Case "64"
                Return "Port Longitude"
            Case "65"
                Return "24HR (OPERATION HOUR)"
            Case "66"
                Return "Port Latitude"
            Case "67"
                Return "Port Longitude"
            Case "68"
                Return "Port Current"
            Case "69"
                Return "Port Tide (HW/LW)"
            Case "70"
                Return "Port Wind Force - Low"
            Case "71"
                Return "Port Wind Force - Medium"
            Case "72"
                Return "Port Wind Force - High"
            Case "73"
                Return "Transit Route Utilization (%)"
            ' Unlisted codes such as 7, 8 or 30 land here. CreateReading has no case for the
            ' resulting name, so the code never gets a labelled entry.
            Case Else
                Return "Unknown NORVEVO:" & Support.TextHelper.ToText(code)
        End Select

        Return result
    End Function

End Class
