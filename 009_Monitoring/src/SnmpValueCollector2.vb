' Collects an SNMP walk from a device into indexed text values, converting each raw number through
' a hex-based version format. The constructor does all the work: it walks the tree, retries from
' narrower starting points when the walk comes back empty, pairs each key ending in ".2" or ".3"
' with a sibling index key, and stores the results newest-first in Entries. The indexer and
' ValueDetails look only at the first entry, so a lookup succeeds only when that entry's index
' matches the requested key.
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports IXMEBEX.Edge.Common.Helpers
Imports Support
Friend Class SnmpValueCollector2
    
    ''' <summary>
    ''' Stays NotConfigured unless the walk returns a Nothing value, in which case the constructor
    ''' sets Error.
    ''' </summary>
    Public ReadOnly State As PFValueState.Enum = PFValueState.Enum.NotConfigured
    Public ReadOnly Entries As New List(Of IndexedValue)
    
    Private Shared ReadOnly Logger As AppendedLogger = AppendedLogger.GetLogger(NameOf(SnmpValueCollector2))
    
#Region " Instance Lifecycle "
    Public Sub New(ByVal host As String, ByVal community As String, ByVal port As Integer, _
                ByRef client As ISnmpClient)
        Dim values = client _
                                    .SNMP_GetAllTreeValues(host, "", community, port, False, False) _
                                    :
        ' A result holding only the empty key counts as empty, so the walk is retried from ".1"
        ' and then from ".1.3.6".
        If values Is Nothing OrElse _
           values.Count = 0 OrElse _
           values.Count = 1 AndAlso values.ContainsKey("") Then
            values = client _
                                        .SNMP_GetAllTreeValuesStartingAt(host, "", ".1", community, port, False, False) _
                                        :
        End If
        If values Is Nothing OrElse _
           values.Count = 0 OrElse _
           values.Count = 1 AndAlso values.ContainsKey("") Then
            values = client _
                                        .SNMP_GetAllTreeValuesStartingAt(host, "", ".1.3.6", community, port, False, False) _
                                        :
        End If
        
        If values.ContainsValue(Nothing) Then
            ' One or more values failed to retrieve.
            State = PFValueState.Enum.Error
        End If
        For Each kvp In values
            If kvp.Key.EndsWith(".2") OrElse kvp.Key.EndsWith(".3") Then
                Dim index As Integer? = Nothing
                Dim indexKey As String
                If kvp.Key.EndsWith(".2") Then
                    ' The index sits in a sibling key with the last character swapped: "x.2" pairs
                    ' with "x.1" and "x.3" with "x.0". If that key is absent, Index stays Nothing.
                    indexKey = kvp.Key.Substring(0, kvp.Key.Length - "2".Length) & "1"
                Else
                    indexKey = kvp.Key.Substring(0, kvp.Key.Length - "3".Length) & "0"
                End If
                If values.ContainsKey(indexKey) Then
                    index = CInt(values(indexKey))
                End If
                ' Inserting at position 0 reverses enumeration order, so Entries(0) holds the last
                ' accepted value. Empty and "not normalized" values are skipped.
                If Not kvp.Value Is Nothing AndAlso Not String.IsNullOrEmpty(kvp.Value) AndAlso kvp.Value.Trim() <> "not normalized" Then Entries.Insert(0, New IndexedValue(FormatVersion(CLng(kvp.Value)), index))
            End If
        Next
    End Sub
#End Region

#Region " Private "
    Friend Class IndexedValue
        Public ReadOnly Text As String
        Public ReadOnly Index As Integer?
        
        Public Sub New(textValue As String, indexValue As Integer?)
            Text = textValue
            Index = indexValue
        End Sub
    End Class
    
    Default Public ReadOnly Property Value(ByVal key As String) As String
        Get
            If Entries.Count > 0 Then
                Dim u = 0
                ' A non-numeric key or an empty list returns "". A first entry whose Index is
                ' Nothing also returns "", because its ToString gives "", which fails TryParse.
                If Integer.TryParse(key, u) Then
                    Dim current = Entries(0).Index _
                    :
                    If Integer.TryParse(current.ToString, u) AndAlso _
                       Entries(0).Index = CType(key, Double) Then Return Entries(0).Text
                End If
            End If
            Return ""
        End Get
    End Property
    
    Public ReadOnly Property ValueDetails(ByVal key As String) As Dictionary(Of String, String)
        Get
            If Entries.Count > 0 Then
                Dim u = 0
                If Integer.TryParse(key, u) Then
                    Dim current = Entries(0).Index _
                    :
                    If Integer.TryParse(current.ToString, u) AndAlso _
                       Entries(0).Index = CType(key, Double) Then Return New Dictionary(Of String, String) From {{"NORLAZO value", Entries(0).Text}, {".1.1.107.4.3.2.1.1.2.257", Entries(0).Index.ToString}}
                End If
            End If
            Return New Dictionary(Of String, String)()
        End Get
    End Property
    
    Private Shared Function FormatVersion(ByVal raw As Long) As String
        Try
            ' "X8" gives at least eight uppercase hex digits. The last two, as read by
            ' TextHelper.ParseInt, become the offset.
            Dim hexText = raw.ToString("X8")
            Dim offset = TextHelper.ParseInt(TextHelper.RightString(hexText, 2))
            Select Case offset
                Case 2, 3, 4, 5
                    ' For example, hexText "12345603" with offset 3 gives "3." followed by the
                    ' text from position 5, "603", so the result is "3.603".
                    Return offset & "." & hexText.Substring(2 + offset)
                Case Else
                    If offset = 0 Then
                        ' Returns raw as plain decimal text.
                        Return raw
                    Else
                        Dim mantissa = hexText.Substring(2 + offset, 8 - (2 + offset))
                        ' The result is the offset, then the mantissa in decimal padded to three
                        ' digits, then the offset-2 hex digits starting at position 2, in decimal
                        ' and padded to five digits.
                        Return String.Concat(New String() {offset, ".", Convert.ToInt64(mantissa, 16).ToString.PadLeft(3, "0"c), ".", Convert.ToInt64(hexText.Substring(2, offset - 2), 16).ToString.PadLeft(5, "0"c)})
                    End If
            End Select
        Catch ex As Exception
            ' Any failure is logged, and the function then returns Nothing.
            Logger.Error($"Unhandled exception: {ex.Message}")
            If Logger.IsTraceEnabled Then
                Logger.Trace(ex.StackTrace)
            End If
        End Try
    End Function
#End Region
End Class
