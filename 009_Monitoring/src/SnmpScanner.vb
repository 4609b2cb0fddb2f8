' Wraps an ISnmpClient given at construction and turns SNMP reads into dictionaries and result
' objects. WalkTable bulk-reads a key column and a value column and pairs their rows by the OID
' suffix left after the column prefix is removed. WalkMultiColumns pairs rows the same way but
' fetches each cell with its own GET, and WalkColumn collects the values of one column.
' ValidateValue sorts a single GET into three outcomes, and the shared ToDataValueLists overloads
' wrap each GET reply in a PFDataValue that is Failed when the client returned Nothing and Valid
' otherwise.
Option Strict On

Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports IXMEBEX.Fallback.PELRARIO.Common.Helpers
Imports IXMEBEX.Fallback.PELRARIO.Common.PFDataValue
Imports Support

Friend Class SnmpScanner
    ''' <summary>
    ''' Created empty in the constructor. None of these methods add to it, so Values shows only what
    ''' other code stores there.
    ''' </summary>
    Protected Friend ResultCache As Dictionary(Of String, String)
    ''' <summary>
    ''' The instance methods use this client. The shared ToDataValueLists overloads use the client
    ''' passed to them instead.
    ''' </summary>
    Protected Friend SnmpClient As ISnmpClient

    ''' <summary>What the reader collected: callers read the readers' ResultCache under this name.</summary>
    Public ReadOnly Property Values As Dictionary(Of String, String)
        Get
            Return ResultCache
        End Get
    End Property

    Sub New(ByRef client As ISnmpClient)
        ResultCache = New Dictionary(Of String, String)
        SnmpClient = client
    End Sub

    ''' <summary>
    ''' ipAddress, community and port are not used here. Both requests depend only on the OID, a
    ''' count of 64 and forceBulkPdu.
    ''' </summary>
    Friend Function WalkTable(keyOid As String, valueOid As String, ipAddress As String, community As String, port As Integer, Optional forceBulkPdu As Boolean = False) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        Dim keyResults As IXMEBEX.Fallback.PELRARIO.Common.ScanData.MibResults
        Dim valueResults As IXMEBEX.Fallback.PELRARIO.Common.ScanData.MibResults
        Try

            keyResults = SnmpClient.GetBulk(keyOid, 64, forceBulkPdu)
            valueResults = SnmpClient.GetBulk(valueOid, 64, forceBulkPdu)


            ' Rows are matched by index suffix. For example, a key item at keyOid & ".5" gives the
            ' suffix ".5", so the value looked up is valueOid & ".5", or an empty string if the
            ' value walk lacks it.
            For Each item In keyResults
                Dim suffix As String = item.OidString.Replace(keyOid, "")
                ' Dots in the key value become underscores, and a null key becomes an empty
                ' string. A duplicate key makes Add throw, and the catch then drops every row
                ' collected so far.
                result.Add(If(item.ReturnedValue, String.Empty).Replace(".", "_"), valueResults.ValueIfPresent(valueOid & suffix, String.Empty))
            Next
        Catch
            ' Any failure gives an empty dictionary, never a partial one.
            result = New Dictionary(Of String, String)
        End Try
        Return result
    End Function

    Friend Function WalkMultiColumns(ipAddress As String, community As String, port As Integer, indexOid As String, ParamArray columnOids() As String) As MultiValueScanResult
        Dim result As New MultiValueScanResult
        Dim bulkResults As IXMEBEX.Fallback.PELRARIO.Common.ScanData.MibResults
        ' Unlike WalkTable, this method catches nothing, so an exception from GetBulk or
        ' GetMIBValue leaves the method.
        bulkResults = SnmpClient.GetBulk(indexOid, 64, True)
        For Each item In bulkResults
            Dim suffix As String = item.OidString.Replace(indexOid, "")
            Dim columnValues As New List(Of String)
            For Each columnOid As String In columnOids
                ' Each cell is its own GET, built from the column OID plus the row's index suffix.
                ' A Nothing reply stays in the list as Nothing and marks the whole result
                ' incomplete.
                Dim value As String = SnmpClient.GetMIBValue(ipAddress, columnOid & suffix, community, port, True, True, True, True)
                If value Is Nothing Then
                    result.Complete = False
                End If
                columnValues.Add(value)
            Next
            ' Rows are keyed by the returned index value. A repeated index value makes Add throw.
            result.Values.Add(If(item.ReturnedValue, String.Empty), columnValues)
        Next
        Return result
    End Function

    Friend Function WalkColumn(ipAddress As String, community As String, port As Integer, columnOid As String) As ScanResult
        Dim result As New ScanResult
        ' A blank column OID returns an empty result that is still marked Complete.
        If HelperExtensions.IsNullOrWhiteSpace(columnOid) Then
            Return result
        Else
            Try
                Dim bulkResults = SnmpClient.GetBulk(columnOid, 64, True)
                For Each item In bulkResults
                    result.Values.Add(If(item.ReturnedValue, String.Empty))
                Next
            Catch
                ' Values read before the exception stay in the list. Only the flag shows that the
                ' list was cut short.
                result.Complete = False
            End Try
            Return result
        End If
    End Function

    Friend Enum ValueCheckResult As Integer
        Unknown = 0
        Match = 1
        Mismatch = 2
    End Enum

    Friend Function ValidateValue(oid As String, ipAddress As String, community As String, port As Integer) As ValueCheckResult
        Dim requestedOid As String = ""
        Dim value As String = ""
        Try
            requestedOid = oid
            ' A Nothing reply counts as Mismatch, an empty string as Unknown, and any other text
            ' as Match.
            value = SnmpClient.GetMIBValue(ipAddress, requestedOid, community, port, True, True, True, True)
            If value Is Nothing Then
                Return ValueCheckResult.Mismatch
            ElseIf value = "" OrElse (requestedOid = "" OrElse TextHelper.Left(requestedOid, oid.Length) <> oid) Then
                Return ValueCheckResult.Unknown
            Else
                Return ValueCheckResult.Match
            End If
        Catch
            ' Any client exception maps to Mismatch, the same as a failed read.
            Return ValueCheckResult.Mismatch
        End Try
    End Function

    ''' <summary>
    ''' Each key has one OID, read with its own GET. Failed entries still carry their Nothing value,
    ''' so every input key appears in the result.
    ''' </summary>
    Public Shared Function ToDataValueLists(oidsByKey As Dictionary(Of String, String), ipAddress As String, community As String, port As Integer, ByRef snmp As ISnmpClient) As Dictionary(Of String, IXMEBEX.Fallback.PELRARIO.Common.PFDataValue)
        Dim result As New Dictionary(Of String, IXMEBEX.Fallback.PELRARIO.Common.PFDataValue)
        For Each entry In oidsByKey
            Dim value As String = snmp.GetMIBValue(ipAddress, entry.Value, community, port, True, True, True, True)
            If value Is Nothing Then
                result.Add(entry.Key, New IXMEBEX.Fallback.PELRARIO.Common.PFDataValue(IXMEBEX.Fallback.PELRARIO.Common.PFValueState.[Enum].Failed, value))
            Else
                result.Add(entry.Key, New IXMEBEX.Fallback.PELRARIO.Common.PFDataValue(IXMEBEX.Fallback.PELRARIO.Common.PFValueState.[Enum].Valid, value))
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Readings for a key are added in the order of its OID list. A key whose list is empty gets no
    ''' entry in the result.
    ''' </summary>
    Public Shared Function ToDataValueLists(oidsByKey As Dictionary(Of String, List(Of String)), ipAddress As String, community As String, port As Integer, ByRef snmp As ISnmpClient) As Dictionary(Of String, List(Of IXMEBEX.Fallback.PELRARIO.Common.PFDataValue))
        Dim result As New Dictionary(Of String, List(Of IXMEBEX.Fallback.PELRARIO.Common.PFDataValue))
        For Each entry In oidsByKey
            For Each oid As String In entry.Value
                Dim value As String = snmp.GetMIBValue(ipAddress, oid, community, port, True, True, True, True)
                Dim dataValue As IXMEBEX.Fallback.PELRARIO.Common.PFDataValue
                If value Is Nothing Then
                    dataValue = New IXMEBEX.Fallback.PELRARIO.Common.PFDataValue(IXMEBEX.Fallback.PELRARIO.Common.PFValueState.[Enum].Failed, value)
                Else
                    dataValue = New IXMEBEX.Fallback.PELRARIO.Common.PFDataValue(IXMEBEX.Fallback.PELRARIO.Common.PFValueState.[Enum].Valid, value)
                End If
                If Not result.ContainsKey(entry.Key) Then
                    Dim dataValues = New List(Of IXMEBEX.Fallback.PELRARIO.Common.PFDataValue)
                    dataValues.Add(dataValue)
                    result.Add(entry.Key, dataValues)
                Else
                    result(entry.Key).Add(dataValue)
                End If
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Copies each array into a list and passes the work to the list overload, so both overloads
    ''' give the same result.
    ''' </summary>
    Public Shared Function ToDataValueLists(oidsByKey As Dictionary(Of String, String()), ipAddress As String, community As String, port As Integer, ByRef snmp As ISnmpClient) As Dictionary(Of String, List(Of IXMEBEX.Fallback.PELRARIO.Common.PFDataValue))
        Dim oidLists As New Dictionary(Of String, List(Of String))
        For Each entry In oidsByKey
            oidLists.Add(entry.Key, New List(Of String)(entry.Value))
        Next
        Return ToDataValueLists(oidLists, ipAddress, community, port, snmp)
    End Function

    ''' <summary>
    ''' Complete starts True. Only WalkMultiColumns clears it, when a cell read returns Nothing.
    ''' </summary>
    Public Class MultiValueScanResult
        Public Property Complete As Boolean = True
        Public Property Values As New Dictionary(Of String, List(Of String))
    End Class

    ''' <summary>
    ''' Complete starts True. Only WalkColumn clears it, when the bulk read throws.
    ''' </summary>
    Public Class ScanResult
        Public Property Complete As Boolean = True
        Public Property Values As New List(Of String)
    End Class
End Class
