' Text and number helpers of the Support namespace.
Imports System.Globalization
Imports System.Text

Namespace Global.Support
    Public NotInheritable Class TextHelper
        Private Sub New()
        End Sub

        Private Shared Function Digits(value As String) As String
            If value Is Nothing Then Return ""
            Dim result As New StringBuilder()
            For Each ch As Char In value.Trim()
                If Char.IsDigit(ch) OrElse (ch = "-"c AndAlso result.Length = 0) Then result.Append(ch)
            Next
            Return result.ToString()
        End Function

        Public Shared Function ParseLong(value As String) As Long
            Dim result As Long
            If value IsNot Nothing AndAlso Long.TryParse(value.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then Return result
            Return 0
        End Function

        Public Shared Function ParseInt(value As String) As Integer
            Dim result As Integer
            If value IsNot Nothing AndAlso Integer.TryParse(value.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then Return result
            Return 0
        End Function

        Public Shared Function ToInt(value As String) As Integer
            Return ParseInt(value)
        End Function

        Public Shared Function ToInteger(value As String) As Integer
            Return ParseInt(value)
        End Function

        Public Shared Function ParseInteger(value As String) As Integer
            Return ParseInt(value)
        End Function

        Public Shared Function StringToInteger(value As String) As Long
            Return ParseLong(value)
        End Function

        ''' <summary>Reads the number in a text that may carry units or separators; 0 when there is none.</summary>
        Public Shared Function DirtyIntegerConversion(value As Object) As Long
            Return ParseLong(Digits(If(value Is Nothing, "", value.ToString())))
        End Function

        Public Shared Function CleanNumber(value As String) As String
            Dim result As String = Digits(value)
            Return If(result = "" OrElse result = "-", "0", result)
        End Function

        Public Shared Function ConvertToDecimalCommon(value As String) As Decimal
            Dim result As Decimal
            If value IsNot Nothing AndAlso Decimal.TryParse(value.Trim().Replace(","c, "."c), NumberStyles.Number, CultureInfo.InvariantCulture, result) Then Return result
            Return 0D
        End Function

        Public Shared Function ToNumber(value As String) As Decimal
            Return ConvertToDecimalCommon(value)
        End Function

        Public Shared Function HexToLong(value As String) As Long
            If String.IsNullOrWhiteSpace(value) Then Return 0
            Return Convert.ToInt64(value.Trim(), 16)
        End Function

        Public Shared Function HexToInteger(value As String) As Integer
            Return CInt(HexToLong(value))
        End Function

        Public Shared Function ParseByte(value As String) As Byte
            Return Convert.ToByte(value.Trim(), 16)
        End Function

        ''' <summary>Turns hex digits (with or without separators) into the text they encode.</summary>
        Public Shared Function HexToText(value As String) As String
            Dim hex As String = If(value, "").Replace(" ", "").Replace("-", "").Replace(":", "")
            Dim result As New StringBuilder()
            For i As Integer = 0 To hex.Length - 2 Step 2
                result.Append(ChrW(Convert.ToInt32(hex.Substring(i, 2), 16)))
            Next
            Return result.ToString()
        End Function

        Public Shared Function DecodeHexValue(value As String) As String
            Return FilterPrintableChars(HexToText(value))
        End Function

        ''' <summary>A hex number becomes its decimal value; other text is returned as it is.</summary>
        Public Shared Function DecodeValue(value As String) As Object
            Dim result As Long
            If value IsNot Nothing AndAlso value.StartsWith("0X", StringComparison.OrdinalIgnoreCase) AndAlso Long.TryParse(value.Substring(2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, result) Then Return result
            Return value
        End Function

        Public Shared Function Decode_SNMP_Value(bytes As Byte()) As String
            Return Encoding.UTF8.GetString(bytes)
        End Function

        Public Shared Function FilterPrintableChars(value As String) As String
            If value Is Nothing Then Return Nothing
            Dim result As New StringBuilder()
            For Each ch As Char In value
                If Not Char.IsControl(ch) Then result.Append(ch)
            Next
            Return result.ToString()
        End Function

        Public Shared Function CleanText(value As String) As String
            Return If(FilterPrintableChars(value), "").Trim()
        End Function

        Public Shared Function CleanDescription(value As String) As String
            Return CleanText(value).Replace("  ", " ")
        End Function

        ''' <summary>Makes a value safe for one field of a comma-separated line.</summary>
        Public Shared Function CleanValue(value As String) As String
            Return CleanText(value).Replace(",", ";")
        End Function

        Public Shared Function Normalize(value As String) As Object
            Return CleanText(value)
        End Function

        Public Shared Function NormalizeValue(value As String) As String
            Return CleanText(value)
        End Function

        Public Shared Function ToDisplayValue(value As String) As Object
            Return CleanText(value)
        End Function

        ''' <summary>"TONER_BLACK" or "TonerBlack" becomes "Toner Black".</summary>
        Public Shared Function FormatName(value As String) As String
            If value Is Nothing Then Return ""
            Dim result As New StringBuilder()
            For i As Integer = 0 To value.Length - 1
                Dim ch As Char = value(i)
                If ch = "_"c Then
                    result.Append(" "c)
                Else
                    If i > 0 AndAlso Char.IsUpper(ch) AndAlso Char.IsLower(value(i - 1)) Then result.Append(" "c)
                    result.Append(ch)
                End If
            Next
            Return result.ToString()
        End Function

        Public Shared Function FormatDate(value As DateTime) As String
            Return value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function

        Public Shared Function SafeLength(value As String) As Integer
            Return If(value Is Nothing, 0, value.Length)
        End Function

        Public Shared Function GetLength(value As String) As Integer
            Return SafeLength(value)
        End Function

        ' Positions below are 1-based as in Visual Basic's InStr; 0 means not found.
        Public Shared Function InStrSafe(value As String, find As String) As Integer
            If value Is Nothing OrElse find Is Nothing Then Return 0
            Return value.IndexOf(find, StringComparison.Ordinal) + 1
        End Function

        Public Shared Function InStrSafe(start As Integer, value As String, find As String) As Integer
            If value Is Nothing OrElse find Is Nothing OrElse start < 1 OrElse start > value.Length + 1 Then Return 0
            Return value.IndexOf(find, start - 1, StringComparison.Ordinal) + 1
        End Function

        Public Shared Function FindPosition(value As String, find As String) As Integer
            Return InStrSafe(value, find)
        End Function

        Public Shared Function FindTextPosition(value As String, find As String) As Integer
            Return InStrSafe(value, find)
        End Function

        Public Shared Function IndexOfText(value As String, find As String) As Integer
            Return InStrSafe(value, find)
        End Function

        ''' <summary>0-based position of find, or no value when it is absent.</summary>
        Public Shared Function FindIndex(value As String, find As String) As Long?
            Dim position As Integer = If(value Is Nothing OrElse find Is Nothing, -1, value.IndexOf(find, StringComparison.Ordinal))
            Return If(position < 0, CType(Nothing, Long?), position)
        End Function

        ' Substrings below clip to the text instead of throwing.
        Public Shared Function SafeSubstring(value As String, start As Integer, length As Integer) As String
            If value Is Nothing OrElse start >= value.Length OrElse length <= 0 Then Return ""
            start = Math.Max(start, 0)
            Return value.Substring(start, Math.Min(length, value.Length - start))
        End Function

        Public Shared Function MidString(value As String, start As Integer, length As Integer) As String
            Return SafeSubstring(value, start, length)
        End Function

        Public Shared Function SubstringRange(value As String, start As Integer, [end] As Integer) As String
            Return SafeSubstring(value, start, [end] - start)
        End Function

        ''' <summary>Like Mid: start is 1-based.</summary>
        Public Shared Function GetPartOfString(value As String, start As Integer, length As Integer) As String
            Return SafeSubstring(value, start - 1, length)
        End Function

        Public Shared Function Left(value As String, length As Integer) As String
            Return SafeSubstring(value, 0, length)
        End Function

        Public Shared Function LeftString(value As String, length As Integer) As String
            Return Left(value, length)
        End Function

        Public Shared Function LeftSafe(value As String, length As Integer) As String
            Return Left(value, length)
        End Function

        Public Shared Function RightString(value As String, length As Integer) As String
            If value Is Nothing OrElse length <= 0 Then Return ""
            Return value.Substring(Math.Max(value.Length - length, 0))
        End Function

        Public Shared Function ToText(value As Object) As String
            Return If(value Is Nothing, "", value.ToString())
        End Function
    End Class
End Namespace
