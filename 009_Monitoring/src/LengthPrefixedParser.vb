' Parses a string of fixed-layout records into Counts, keyed by record name. Each record is an
' 11-character name, then a 5-character field that is read only when noKeyField is False, then one
' length digit, then that many characters of value. The input must be non-blank and end with "=",
' or Counts stays empty. A state machine advances a single position cursor through the text, and
' an "=" found where a record would start ends the loop.
Option Strict On

Imports Support

Class LengthPrefixedParser

    ''' <summary>
    ''' Maps each record name to its parsed value. Only the constructor fills it, in input order.
    ''' </summary>
    Public Counts As New Dictionary(Of String, Integer)

    Sub New(rawText As String, Optional noKeyField As Boolean = True)
        'ParseIXMEBEX4IntValueToDictionary
        If rawText.Trim <> "" Then
            ' The loop stops only when it meets an "=" at a record start, so input that does not
            ' end in one is not parsed at all.
            If rawText.EndsWith("=") Then
                Dim state As ParseState = ParseState.Start
                Dim name As String = ""
                Dim lengthDigits As Integer = 0
                Dim value As Integer = 0
                Dim position As Integer = 0

                Do Until state = ParseState.Done

                    Select Case state
                        Case ParseState.Start

                            ' Example with noKeyField True: "ABCDEFGHIJK3042=" gives the name
                            ' ABCDEFGHIJK, the length digit 3 and the value text "042". The "=" at
                            ' position 15 then ends the loop.
                            If rawText.Substring(position, 1) <> "=" Then

                                ' Names are always 11 characters. A record shorter than that makes
                                ' Substring throw, and the exception leaves the constructor
                                ' uncaught.
                                name = rawText.Substring(position, 11)

                                position += 11

                                state = If(noKeyField, ParseState.ReadLength, ParseState.ReadKey)

                            Else

                                position += 1

                                state = ParseState.Done

                            End If

                            Exit Select

                        Case ParseState.ReadKey

                            ' The 5-character field only moves the cursor forward; its text is
                            ' never stored.
                            Dim keyField As String = rawText.Substring(position, 5)

                            position += 5

                            state = ParseState.ReadLength
                            ''IXMEBEX3 Bug: Not sure this is the best way to handle a 0 that indicated invalid leader...we will use 0 if that is the case
                            Exit Select

                        Case ParseState.ReadLength
                            Try
                                ' Only one character is read, so a value can be at most 9
                                ' characters long. If the conversion throws, the length becomes 0.
                                lengthDigits = TextHelper.ToInteger(rawText.Substring(position, 1))
                            Catch ex As Exception
                                lengthDigits = 0
                            End Try

                            position += 1

                            state = ParseState.ReadValue

                            Exit Select

                        Case ParseState.ReadValue

                            Try
                                ' With a length of 0, an empty substring is read and the cursor
                                ' does not move.
                                value = TextHelper.ToInteger(rawText.Substring(position, lengthDigits))
                            Catch ex As Exception
                                value = 0
                            End Try

                            position += lengthDigits

                            ' Dictionary.Add throws on a repeated name, which ends the parse with
                            ' that exception.
                            Counts.Add(name, value)

                            state = ParseState.Start

                            name = ""

                            lengthDigits = 0

                            value = 0

                            Exit Select

                    End Select
                Loop
            End If
        End If
    End Sub

    Private Enum ParseState
        Start
        ReadKey
        ReadLength
        ReadValue
        Done
    End Enum

End Class
