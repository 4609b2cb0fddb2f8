Imports System.Net

' Members of FieldParser that its callers use and the repository lacks. FieldParser reads a
' device's web pages; the page addresses, markers and formats of the original are literals that
' are not in this repository, so the members that need them fail through HiddenLiteral the way a
' read of the missing string table does.
Partial Friend Class FieldParser
  Private ReadOnly _timeout As Integer

  Public Sub New(ByVal timeout As Integer)
    _timeout = If(timeout > 0, timeout, 5000)
  End Sub

  ''' <summary>The text of a page (HTTP GET), waiting at most the parser's timeout.</summary>
  Private Function FetchContent(ByVal address As String) As String
    Dim request = DirectCast(WebRequest.Create(address), HttpWebRequest)
    request.Timeout = _timeout
    request.ReadWriteTimeout = _timeout
    Using response = request.GetResponse(), reader As New IO.StreamReader(response.GetResponseStream())
      Return reader.ReadToEnd()
    End Using
  End Function

  Public Function ReadPathValue(ByVal address As String) As String
    Return FetchContent(address)
  End Function

  Public Function ReadField(ByVal address As String) As String
    Return FetchContent(address)
  End Function

  Public Function ReadContent(ByVal address As String, ByVal trimResult As Boolean) As String
    Dim content As String = FetchContent(address)
    Return If(trimResult, content.Trim(), content)
  End Function

  Public Function GetDataGenericContent(ByVal address As String) As String
    Return FetchContent(address)
  End Function

  ''' <summary>The field at index in a record split by separator ("" past the end); index moves on by one.</summary>
  Private Function ReadNextField(ByVal record As String, ByRef index As Integer, ByVal separator As String) As String
    Dim fields As String() = record.Split(New String() {separator}, StringSplitOptions.None)
    Dim result As String = If(index >= 0 AndAlso index < fields.Length, fields(index), "")
    index += 1
    Return result
  End Function

  ''' <summary>Parses a fetched page into the eight fields, as ParseFields does.</summary>
  Private Sub ParseContentFields(ByVal content As String, ByRef field1 As String, ByRef field2 As String, ByRef field3 As String,
                                 ByRef field4 As String, ByRef field5 As String, ByRef field6 As String, ByRef field7 As String, ByRef field8 As String)
    ParseFields(content, field1, field2, field3, field4, field5, field6, field7, field8)
  End Sub

  Public Function Parse(ByVal query As String, Optional ByVal strict As Boolean = False) As String
    Return Support.HiddenLiteral.Missing("FieldParser.Parse")
  End Function

  Public Function ParseValue(ByVal candidate As String, ByVal strict As Boolean) As String
    Return Support.HiddenLiteral.Missing("FieldParser.ParseValue")
  End Function

  Public Sub ParseValue(ByVal text As String, ByRef result As String)
    Support.HiddenLiteral.Missing("FieldParser.ParseValue")
  End Sub

  Public Sub ReadFieldValue(ByVal host As String, ByRef fieldValue As String, ByVal fieldIndex As Integer)
    Support.HiddenLiteral.Missing("FieldParser.ReadFieldValue")
  End Sub

  Public Sub ReadFallbackValue(ByVal host As String, ByRef result As String)
    Support.HiddenLiteral.Missing("FieldParser.ReadFallbackValue")
  End Sub

  Public Sub ReadFallback(ByVal host As String, ByRef result As String)
    Support.HiddenLiteral.Missing("FieldParser.ReadFallback")
  End Sub

  Public Sub ReadCounters(ByVal host As String, ByRef upper As String, ByRef lowerLimit As String, ByRef upperLimit As String, ByRef lowerLimitOid As String,
                          ByRef upperLimitOid As String, ByRef printed As String, ByRef printedOid As String, ByRef fax As String, ByVal status As Long)
    Support.HiddenLiteral.Missing("FieldParser.ReadCounters")
  End Sub

  Public Function Query(ByVal command As String) As String
    Return Support.HiddenLiteral.Missing("FieldParser.Query")
  End Function

  Public Sub ProcessLicenseLimit(ByVal content As String, ByVal first As String, ByVal second As String, ByRef result As String)
    Support.HiddenLiteral.Missing("FieldParser.ProcessLicenseLimit")
  End Sub

  Public Sub ProcessOverallStatus(ByVal content As String, ByVal first As String, ByVal second As String, ByRef result As String)
    Support.HiddenLiteral.Missing("FieldParser.ProcessOverallStatus")
  End Sub

  Public Sub ProcessNodeStatus(ByVal content As String, ByRef result As String)
    Support.HiddenLiteral.Missing("FieldParser.ProcessNodeStatus")
  End Sub

  Public Sub ParseFirstFormat(ByVal line As String, ByRef result As String, ByVal first As String, ByVal second As String)
    Support.HiddenLiteral.Missing("FieldParser.ParseFirstFormat")
  End Sub

  Public Sub ParseSecondFormat(ByVal line As String, ByRef result As String, ByVal first As String, ByVal second As String)
    Support.HiddenLiteral.Missing("FieldParser.ParseSecondFormat")
  End Sub

  Public Function GetResponseText(ByVal oid As String) As String
    Return Support.HiddenLiteral.Missing("FieldParser.GetResponseText")
  End Function

  Public Function readINIEx(ByVal key As String) As String
    Return Support.HiddenLiteral.Missing("FieldParser.readINIEx")
  End Function
End Class
