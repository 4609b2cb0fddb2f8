' Pulls meter readings out of text returned by a meter's communication port using regular
' expressions. ExtractTokens reads up to four bracketed, labelled values into a ParsedRecord.
' ExtractDuration reads numbered energy register lines and derives a difference from two of them.
' ExtractQuantities applies a caller-supplied pattern to build a Power_Flow/Power_Direction
' summary, using FindTokenValue to pull kWh figures out of combined delivered and received lines
' when no direct value is present. No state is shared between calls, and errors raised during
' matching are caught inside each method.
Imports System.Text.RegularExpressions
Imports IXMEBEX.Edge.Common.Helpers

Partial Friend Class FieldParser
#Region "Meter data parser"

  ''' <summary>
  ''' Returns a ParsedRecord, which is a value type since it is wrapped in Nullable. It returns no
  ''' value when matching throws or when none of the four fields was filled, so callers must test
  ''' HasValue.
  ''' </summary>
  Public Function ExtractTokens(ByVal text As String) As Nullable(Of ParsedRecord)
    Dim record As New ParsedRecord

    ' Each pattern expects a label followed by digits between ChrW(12304) and ChrW(12305). Without
    ' RegexOptions.Multiline, ^ anchors only at the start of the whole text, so a pattern matches
    ' only when its label opens the text.
    Dim firstKeyRegex As New Regex("^Encryption\s+Key\s+#(1):\s+" + ChrW(12304).ToString() + "\d+" + ChrW(12305).ToString(), RegexOptions.IgnoreCase)
    Dim secondKeyRegex As New Regex("^Encryption\s+Key\s+#(2):\s+" + ChrW(12304).ToString() + "\d+" + ChrW(12305).ToString(), RegexOptions.IgnoreCase)
    Dim maxDemandRegex As New Regex("^Max\s+Demand:\s+" + ChrW(12304).ToString() + "\d+" + ChrW(12305).ToString(), RegexOptions.IgnoreCase)
    Dim powerFactorRegex As New Regex("^Power\s+Factor:\s+" + ChrW(12304).ToString() + "\d+" + ChrW(12305).ToString(), RegexOptions.IgnoreCase)
    Try
      ' Empty defaults let the all-empty check after the Try tell "nothing found" apart from a
      ' partly filled record.
      record.Key = ""
      record.Owner = ""
      record.Category = ""
      record.Note = ""

      Dim firstKeyMatches As MatchCollection = firstKeyRegex.Matches(text)
      ' Exactly one match is required; with the start-of-text anchor, zero matches simply leaves
      ' the field empty.
      If firstKeyMatches.Count = 1 Then
        Dim firstKeyText As String = firstKeyMatches.Item(0).Value
        firstKeyText = firstKeyText.ToUpper().Trim()
        ' Keeps the text from the opening bracket onward and then removes only the closing
        ' bracket. For example, "Max Demand: 【42】" leaves "【42" in the field.
        Dim firstKeyStart As Integer = firstKeyText.IndexOf(ChrW(12304))
        firstKeyText = firstKeyText.Substring(firstKeyStart, firstKeyText.Length - firstKeyStart)
        firstKeyText = firstKeyText.ToUpper().Replace(ChrW(12305).ToString(), "")
        record.Key = firstKeyText.ToUpper().Trim()
      End If
      ' The same steps repeat for key #2 into Owner, Max Demand into Category and Power Factor
      ' into Note.
      Dim secondKeyMatches As MatchCollection = secondKeyRegex.Matches(text)
      If secondKeyMatches.Count = 1 Then
        Dim secondKeyText As String = secondKeyMatches.Item(0).Value
        secondKeyText = secondKeyText.ToUpper().Trim()
        Dim secondKeyStart As Integer = secondKeyText.IndexOf(ChrW(12304))
        secondKeyText = secondKeyText.Substring(secondKeyStart, secondKeyText.Length - secondKeyStart)
        secondKeyText = secondKeyText.ToUpper().Replace(ChrW(12305).ToString(), "")
        record.Owner = secondKeyText.ToUpper().Trim()
      End If
      Dim maxDemandMatches As MatchCollection = maxDemandRegex.Matches(text)
      If maxDemandMatches.Count = 1 Then
        Dim maxDemandText As String = maxDemandMatches.Item(0).Value
        maxDemandText = maxDemandText.ToUpper().Trim()
        Dim maxDemandStart As Integer = maxDemandText.IndexOf(ChrW(12304))
        maxDemandText = maxDemandText.Substring(maxDemandStart, maxDemandText.Length - maxDemandStart)
        maxDemandText = maxDemandText.ToUpper().Replace(ChrW(12305).ToString(), "")
        record.Category = maxDemandText.ToUpper().Trim()
      End If
      Dim powerFactorMatches As MatchCollection = powerFactorRegex.Matches(text)
      If powerFactorMatches.Count = 1 Then
        Dim powerFactorText As String = powerFactorMatches.Item(0).Value
        powerFactorText = powerFactorText.ToUpper().Trim()
        Dim powerFactorStart As Integer = powerFactorText.IndexOf(ChrW(12304))
        powerFactorText = powerFactorText.Substring(powerFactorStart, powerFactorText.Length - powerFactorStart)
        powerFactorText = powerFactorText.ToUpper().Replace(ChrW(12305).ToString(), "")
        record.Note = powerFactorText.ToUpper().Trim()
      End If

    Catch ex As Exception
      Return New Nullable(Of ParsedRecord)()
    End Try
    Dim result As New Nullable(Of ParsedRecord)(record)
    If result.HasValue Then
      ' This is reached only when no exception occurred, so result.HasValue is always True here
      ' and this test alone decides between an empty Nullable and the filled record.
      If String.IsNullOrEmpty(result.Value.Key) AndAlso String.IsNullOrEmpty(result.Value.Owner) AndAlso String.IsNullOrEmpty(result.Value.Category) AndAlso String.IsNullOrEmpty(result.Value.Note) Then
        Return New Nullable(Of ParsedRecord)()
      End If
    End If

    Return New Nullable(Of ParsedRecord)(record)
  End Function

  Public Sub ExtractDuration(ByVal text As String, ByRef firstValue As String, ByRef secondValue As String, ByRef thirdValue As String, ByRef fourthValue As String)
    ' Multiline lets ^ match at each line. The groups are the register number, then the kWh, kVARh
    ' and kVAh values, and only the kWh value (group 2) is used.
    Dim energyRegex As New Regex("^Energy\[\s*(\d+)\]\s*:\s+(\S+)\s+kWh\s*\|\s+(\S+)\s+kVARh\s*\|\s+(\S+)\s+kVAh", RegexOptions.Multiline)

    Try
      Dim energyMatches As MatchCollection = energyRegex.Matches(text)
      ' With fewer than three energy lines, all four ByRef values keep their incoming values.
      If energyMatches.Count >= 3 Then
        ' Every match is read.
        For index As Integer = 0 To energyMatches.Count - 1
          Dim registerNumber As String = energyMatches(index).Groups(1).Value.ToUpper().Trim()
          ' Register 2 and any other numbers are skipped, and if a register appears more than
          ' once, the last line wins.
          Select Case registerNumber
            Case "1"
              firstValue = energyMatches(index).Groups(2).Value.ToUpper().Trim()
            Case "3"
              secondValue = energyMatches(index).Groups(2).Value.ToUpper().Trim()
            Case "4"
              thirdValue = energyMatches(index).Groups(2).Value.ToUpper().Trim()
          End Select
        Next
        ' Register 1 minus register 3, converted back to String on assignment. For example,
        ' "120.5" and "20.5" give 100 when both convert as written. If register 1 or 3 was absent,
        ' the caller's incoming value is used in its place.
        fourthValue = Support.TextHelper.ConvertToDecimalCommon(firstValue) - Support.TextHelper.ConvertToDecimalCommon(secondValue)
      End If
    Catch ex As Exception
    End Try
  End Sub

#End Region

#Region "Smart meter related"
  ''' <summary>
  ''' Analyse and parse the meter data returned for the related commands.
  ''' </summary>
  ''' <param name="data">Data returned by the communication port</param>
  ''' <param name="pattern">Command Regex pattern needed to parse the data</param>
  ''' <param name="command">Command being sent</param>
  ''' <param name="extractedData">Actual Data extracted</param>
  ''' <param name="errorMessage">Any Error message encountered</param>
  ''' <remarks></remarks>
  Public Sub ExtractQuantities(ByVal data As String, ByVal pattern As String, ByVal command As Int16, ByRef extractedData As String, ByRef errorMessage As String)
    ' The caller's pattern must define group 1 as a label and group 2 as its value. An invalid
    ' pattern raises to the caller, because this line runs before the Try.
    Dim matcher As New Regex(pattern, RegexOptions.Compiled)
    Dim matches As MatchCollection
    Dim matchCount As Integer
    Dim flowValue As String = ""
    Dim directionValue As String = ""
    Dim index As Integer
    Dim directionPart1, directionPart2, flowPart1, flowPart2 As String
    Dim flowFound, directionFound As Boolean
    Try
      matches = matcher.Matches(data)
      matchCount = matches.Count
      ' With no matches, extractedData and errorMessage keep their incoming values.
      If matchCount > 0 Then
        directionPart1 = ""
        directionPart2 = ""
        flowPart1 = ""
        flowPart2 = ""
        For index = 0 To matchCount - 1 Step 1
          Dim label As String = matches(index).Groups(1).Value
          Dim value As String = matches(index).Groups(2).Value.ToUpper().Trim()
          ' Cases are tested top to bottom and only the first passing one runs, so a label taken
          ' by the flow check is never tested for "[1]".
          Select Case True
            Case label.ContainsAny(True, "EnergyDup", "Energy[", "EnergyDelV")
              flowValue = value
              flowFound = True
            ' The date or time value is passed back through errorMessage; when both labels match,
            ' the later match overwrites the earlier one.
            Case label.ContainsAny(True, "CURRENT MONTH DATE:", "CURRENT MONTH TIME:")
              errorMessage = value
            Case label.ContainsAny(True, "[1]")
              directionValue = value
              directionFound = True
            ' Combined lines are only a fallback: their parts are used after the loop only when no
            ' direct flow or direction label was seen. The flow keywords are tried in the order
            ' EnergyDup, EnergyDelV, Energy[.
            Case label.ContainsAny(True, "DeliveredEnergy")
              If directionFound = False Then
                directionPart1 = FindTokenValue(value, "[1]")
              End If
              If flowFound = False Then
                flowPart1 = FindTokenValue(value, "EnergyDup")
                If flowPart1 = String.Empty Then
                  flowPart1 = FindTokenValue(value, "EnergyDelV")
                  If flowPart1 = String.Empty Then
                    flowPart1 = FindTokenValue(value, "Energy[")
                  End If
                End If
              End If
            Case label.ContainsAny(True, "ReceivedEnergy")
              If directionFound = False Then
                directionPart2 = FindTokenValue(value, "[1]")
              End If
              If flowFound = False Then
                flowPart2 = FindTokenValue(value, "EnergyDup")
                If flowPart2 = String.Empty Then
                  flowPart2 = FindTokenValue(value, "EnergyDelV")
                  If flowPart2 = String.Empty Then
                    flowPart2 = FindTokenValue(value, "Energy[")
                  End If
                End If
              End If
            Case Else : Continue For
          End Select
        Next
        ' Integer.TryParse leaves 0 for empty or non-integer text such as "12.5". So delivered
        ' "150" and received "30" give "180", while an unparsable part counts as 0.
        If flowFound = False Then
          Dim flowNumber1 As Integer
          Dim flowNumber2 As Integer
          Call Integer.TryParse(flowPart2, flowNumber2)
          Call Integer.TryParse(flowPart1, flowNumber1)
          flowValue = (flowNumber1 + flowNumber2).ToString()
        End If
        If directionFound = False Then
          Dim directionNumber1 As Integer
          Dim directionNumber2 As Integer
          Call Integer.TryParse(directionPart2, directionNumber2)
          Call Integer.TryParse(directionPart1, directionNumber1)
          directionValue = (directionNumber1 + directionNumber2).ToString()
        End If

        ' Only positive values are written, each as "Name: value|", for example "Power_Flow:
        ' 180|Power_Direction: 5|". If neither value is positive, the result is empty.
        extractedData = ""
        If Support.TextHelper.ConvertToDecimalCommon(flowValue) > 0 Then
          extractedData &= "Power_Flow: " & flowValue & "|"
        End If
        If Support.TextHelper.ConvertToDecimalCommon(directionValue) > 0 Then
          extractedData &= "Power_Direction: " & directionValue & "|"
        End If
      End If
    Catch ex As Exception
    End Try
  End Sub


  ''' <summary>
  ''' Extract required number that follows the word holding the keyword (eg. [1] ).
  ''' </summary>
  ''' Return extracted required number.
  ''' <param name="text">Original String</param>
  ''' <param name="keyword">Needle keyword to be searched and used as suffix to do number extraction</param>
  ''' <remarks></remarks>
  Private Function FindTokenValue(ByVal text As String, ByVal keyword As String) As String
    ' Stays "" when no word holds the keyword or when the word after it has no kWh suffix.
    Dim result As String = ""
    Try
      ' Splitting on single spaces means two consecutive spaces create an empty word, so a figure
      ' separated by extra spaces is not found.
      Dim words() As String = text.Split(New Char() {" "c})
      For wordIndex As Int16 = 0 To words.GetUpperBound(0)
        If words(wordIndex).ContainsAny(True, keyword) Then
          ' Takes the word after the keyword up to its kWh suffix; for example, "[1] 250KWH"
          ' yields "250". A missing next word or a missing suffix throws, and the Catch turns that
          ' into "".
          result = words(wordIndex + 1).Substring(0, words(wordIndex + 1).IndexOf("kWh", StringComparison.OrdinalIgnoreCase))
          Exit For
        End If
      Next
    Catch ex As Exception
      result = ""
    End Try
    Return result
  End Function

#End Region

End Class
