Imports IXMEBEX.Fallback.PELRARIO.Common

''' <summary>
''' Reads a printer's active alerts from the Printer MIB's alert table (prtAlertTable,
''' 1.3.6.1.2.1.43.18.1.1): severity (column 2), group (4), group index (5), location (6), code (7)
''' and description (8). ValueState says whether the table could be read.
''' </summary>
Friend Class PrinterAlertReader
    Private Const AlertTableOid As String = "1.3.6.1.2.1.43.18.1.1"

    Public ReadOnly Values As New List(Of AlertEntry)
    Public ReadOnly ValueState As PFValueState.Enum = PFValueState.Enum.Complete

    Public Class AlertEntry
        Public Severity As String
        Public prtAlertCode As String
        Public prtAlertDescription As String
        Public prtAlertLocation As Integer?
        Public prtAlertGroup As Integer?
        Public prtAlertGroupIndex As Integer?

        Public Sub New(severity As String, description As String, code As String, location As Integer?, group As Integer?, groupIndex As Integer?)
            Me.Severity = severity
            prtAlertDescription = description
            prtAlertCode = code
            prtAlertLocation = location
            prtAlertGroup = group
            prtAlertGroupIndex = groupIndex
        End Sub

        Public ReadOnly Property Details As Dictionary(Of String, String)
            Get
                Return New Dictionary(Of String, String) From {
                    {"Severity", Severity}, {"Code", prtAlertCode}, {"Description", prtAlertDescription},
                    {"Location", If(prtAlertLocation.HasValue, prtAlertLocation.Value.ToString(), "")}}
            End Get
        End Property
    End Class

    Public Sub New(address As String, community As String, port As Integer, model As String, client As ISnmpClient)
        Dim table = client.SNMP_GetAllTreeValues(address, AlertTableOid, community, port)
        If table Is Nothing Then
            ValueState = PFValueState.Enum.NotExist
            Return
        End If
        ' Rows are keyed by the index after the column number: "<root>.<column>.<index...>".
        Dim rows As New SortedDictionary(Of String, Dictionary(Of Integer, String))
        For Each cell As KeyValuePair(Of String, String) In table
            Dim rest As String = cell.Key.TrimStart("."c)
            If Not rest.StartsWith(AlertTableOid & ".") Then Continue For
            rest = rest.Substring(AlertTableOid.Length + 1)
            Dim dot As Integer = rest.IndexOf("."c)
            If dot < 0 Then Continue For
            Dim column As Integer
            If Not Integer.TryParse(rest.Substring(0, dot), column) Then Continue For
            Dim index As String = rest.Substring(dot + 1)
            If Not rows.ContainsKey(index) Then rows.Add(index, New Dictionary(Of Integer, String))
            rows(index)(column) = cell.Value
        Next
        For Each row As Dictionary(Of Integer, String) In rows.Values
            Values.Add(New AlertEntry(Cell(row, 2), Cell(row, 8), Cell(row, 7), Number(row, 6), Number(row, 4), Number(row, 5)))
        Next
    End Sub

    Private Shared Function Cell(row As Dictionary(Of Integer, String), column As Integer) As String
        Return If(row.ContainsKey(column), row(column), "")
    End Function

    Private Shared Function Number(row As Dictionary(Of Integer, String), column As Integer) As Integer?
        Dim value As Integer
        If Integer.TryParse(Cell(row, column), value) Then Return value
        Return Nothing
    End Function

    ''' <summary>Whether an alert with this severity and code, whose description ends with the given one, is held.</summary>
    Public Function ContainsAlert(severity As String, code As String, description As String) As Boolean
        Return Values.Any(Function(e) e.Severity = severity AndAlso e.prtAlertCode = code AndAlso If(e.prtAlertDescription, "").EndsWith(If(description, "")))
    End Function

    ''' <summary>One line per alert: "severity: code description".</summary>
    Public Function BuildAlertText() As String
        Return String.Join(vbCrLf, Values.Select(Function(e) e.Severity & ": " & e.prtAlertCode & " " & e.prtAlertDescription))
    End Function
End Class
