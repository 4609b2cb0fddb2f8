' Two classes each read several SNMP value trees from a printer in their constructor and turn the
' returned values into dictionaries, while recording a PFValueState. SnmpPageReader reads four
' trees and walks them in step by position. For each row it resolves a paper-size name and a
' job-type label, then adds two counts under keys built from those names. SnmpLookupReader pairs
' two trees by position into a case-insensitive string map. Each class sets State when a tree
' holds a Nothing value, when the tree lengths differ, or when a row throws, and a later failure
' overwrites an earlier one.
#Region "Imports"

Imports System.Collections.Generic
Imports System.Linq

Imports IXMEBEX.Edge.Common
Imports IXMEBEX.Edge.Common.Helpers
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

#End Region

''' <summary>
''' A snapshot of information configured on a printer as of some period in time.
''' </summary>
Friend Class SnmpPageReader
    Inherits SnmpScanner

    ''' <summary>
    ''' State starts from a fixed value and each failure branch in the constructor replaces it, so
    ''' the last failure reached wins; a row exception after a length mismatch hides the mismatch.
    ''' </summary>
    Public ReadOnly State As PFValueState.Enum

    ''' <summary>
    ''' Keys join the job-type label, the size name and fixed text pieces; a value stays Nothing
    ''' when its count text does not parse as an Integer.
    ''' </summary>
    Public ReadOnly Results As Dictionary(Of String, Integer?)

    Private Shared ReadOnly DiagnosticLog As AppendedLogger = AppendedLogger.GetLogger(StringTable.ReadString(82008))

    ''' <summary>
    ''' All four trees are read in full, one after another, before any row is processed, and only
    ''' each entry's Value is kept, so rows are matched purely by list position and not by entry
    ''' key.
    ''' </summary>
    Public Sub New(ipAddress As String, community As String, timeout As Integer, ByRef snmp As ISnmpClient)
        MyBase.New(snmp)
        State = CType(EmbeddedResource.ReadInt32(25192), PFValueState.Enum)
        Results = New Dictionary(Of String, Integer?)()
        Dim sizeValues As New List(Of String)()
        Dim jobTypeValues As New List(Of String)()
        Dim firstCountValues As New List(Of String)()
        Dim secondCountValues As New List(Of String)()

        For Each entry As KeyValuePair(Of String, String) In snmp.SNMP_GetAllTreeValues(ipAddress, StringTable.ReadString(82067), community, timeout, EmbeddedResource.ReadInt32(25196) <> 0, EmbeddedResource.ReadInt32(25200) <> 0)
            sizeValues.Add(entry.Value)
        Next

        For Each entry As KeyValuePair(Of String, String) In snmp.SNMP_GetAllTreeValues(ipAddress, StringTable.ReadString(82122), community, timeout, EmbeddedResource.ReadInt32(25204) <> 0, EmbeddedResource.ReadInt32(25208) <> 0)
            jobTypeValues.Add(entry.Value)
        Next

        For Each entry As KeyValuePair(Of String, String) In snmp.SNMP_GetAllTreeValues(ipAddress, StringTable.ReadString(82177), community, timeout, EmbeddedResource.ReadInt32(25212) <> 0, EmbeddedResource.ReadInt32(25216) <> 0)
            firstCountValues.Add(entry.Value)
        Next

        For Each entry As KeyValuePair(Of String, String) In snmp.SNMP_GetAllTreeValues(ipAddress, StringTable.ReadString(82232), community, timeout, EmbeddedResource.ReadInt32(25220) <> 0, EmbeddedResource.ReadInt32(25224) <> 0)
            secondCountValues.Add(entry.Value)
        Next

        ' The Nothing checks come before the length checks, so a tree with both a Nothing value
        ' and a different length reports only the Nothing state.
        If sizeValues.Contains(Nothing) OrElse jobTypeValues.Contains(Nothing) OrElse firstCountValues.Contains(Nothing) OrElse secondCountValues.Contains(Nothing) Then
            State = CType(EmbeddedResource.ReadInt32(25228), PFValueState.Enum)
        ElseIf jobTypeValues.Count <> sizeValues.Count OrElse jobTypeValues.Count <> firstCountValues.Count OrElse jobTypeValues.Count <> secondCountValues.Count Then
            State = CType(EmbeddedResource.ReadInt32(25232), PFValueState.Enum)
        End If

        ' The loop bound comes from the job-type list; if another list is shorter, indexing it
        ' throws inside the Try, that row is skipped and State changes, while extra entries in
        ' longer lists are ignored.
        For i As Integer = EmbeddedResource.ReadInt32(25240) To jobTypeValues.Count - EmbeddedResource.ReadInt32(25236) Step EmbeddedResource.ReadInt32(25304)
            Try
                Dim firstCount As Integer? = Nothing
                Dim parsedValue As Integer = EmbeddedResource.ReadInt32(25244)
                ' TryParse only guards the conversion; the stored number comes from CInt on the
                ' same text, not from parsedValue.
                If Integer.TryParse(firstCountValues(i), parsedValue) Then
                    firstCount = CInt(firstCountValues(i))
                End If
                Dim secondCount As Integer? = Nothing
                parsedValue = EmbeddedResource.ReadInt32(25248)
                If Integer.TryParse(secondCountValues(i), parsedValue) Then
                    secondCount = CInt(secondCountValues(i))
                End If
                Dim sizeText As String = sizeValues(i)
                Dim jobTypeText As String = jobTypeValues(i)
                ' Enum.Parse throws on text matching no member, which lands in the Catch; when
                ' either name lookup returns Nothing, the row is traced and skipped without
                ' changing State.
                Dim paperSize As PaperSizeNames.Enum = CType(CInt(System.Enum.Parse(GetType(PaperSizeNames.Enum), sizeText)), PaperSizeNames.Enum)
                Dim jobType As Integer = CInt(System.Enum.Parse(GetType(JobTypeLabels.Enum), jobTypeText))
                Dim sizeName As String = PaperSizeNames.GetPaperSizeName(paperSize)
                Dim jobTypeName As String = JobTypeLabels.GetLabel(CType(jobType, JobTypeLabels.Enum))
                If sizeName Is Nothing OrElse jobTypeName Is Nothing Then
                    If DiagnosticLog.IsTraceEnabled Then
                        DiagnosticLog.Trace(String.Format(StringTable.ReadString(82287), sizeText, jobTypeText))
                    End If
                Else
                    Dim firstKeyParts As String() = New String(EmbeddedResource.ReadInt32(25252) - 1) {}
                    firstKeyParts(EmbeddedResource.ReadInt32(25256)) = StringTable.ReadString(71096)
                    firstKeyParts(EmbeddedResource.ReadInt32(25260)) = jobTypeName
                    firstKeyParts(EmbeddedResource.ReadInt32(25264)) = StringTable.ReadString(80)
                    firstKeyParts(EmbeddedResource.ReadInt32(25268)) = sizeName
                    firstKeyParts(EmbeddedResource.ReadInt32(25272)) = StringTable.ReadString(82376)
                    ' Dictionary.Add throws on a duplicate key, so a second row with the same job
                    ' type and size fails here before its second key is added; that row then
                    ' contributes nothing and State is changed.
                    Results.Add(String.Concat(firstKeyParts), firstCount)
                    Dim secondKeyParts As String() = New String(EmbeddedResource.ReadInt32(25276) - 1) {}
                    secondKeyParts(EmbeddedResource.ReadInt32(25280)) = StringTable.ReadString(71096)
                    secondKeyParts(EmbeddedResource.ReadInt32(25284)) = jobTypeName
                    secondKeyParts(EmbeddedResource.ReadInt32(25288)) = StringTable.ReadString(80)
                    secondKeyParts(EmbeddedResource.ReadInt32(25292)) = sizeName
                    secondKeyParts(EmbeddedResource.ReadInt32(25296)) = StringTable.ReadString(80840)
                    Results.Add(String.Concat(secondKeyParts), secondCount)
                End If
            Catch ex As Exception
                State = CType(EmbeddedResource.ReadInt32(25300), PFValueState.Enum)
            End Try
        Next
    End Sub
End Class


''' <summary>
''' Builds a string map from two SNMP trees paired by position, skipping blank keys and recording
''' read or pairing problems in State.
''' </summary>
Friend Class SnmpLookupReader

    Public ReadOnly State As PFValueState.Enum
    Public ReadOnly Lookup As Dictionary(Of String, String)

    Public Sub New(ipAddress As String, community As String, timeout As Integer, ByRef snmp As ISnmpClient)
        State = CType(EmbeddedResource.ReadInt32(25308), PFValueState.Enum)
        ' Under the case-insensitive comparer, keys that differ only in letter case collide, so
        ' the later Add throws and sets State.
        Lookup = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        Dim keyValues As New List(Of String)()
        Dim valueValues As New List(Of String)()

        For Each entry As KeyValuePair(Of String, String) In snmp.SNMP_GetAllTreeValues(ipAddress, StringTable.ReadString(82389), community, timeout, EmbeddedResource.ReadInt32(25312) <> 0, EmbeddedResource.ReadInt32(25316) <> 0)
            keyValues.Add(entry.Value)
        Next

        For Each entry As KeyValuePair(Of String, String) In snmp.SNMP_GetAllTreeValues(ipAddress, StringTable.ReadString(82444), community, timeout, EmbeddedResource.ReadInt32(25320) <> 0, EmbeddedResource.ReadInt32(25324) <> 0)
            valueValues.Add(entry.Value)
        Next

        ' As in SnmpPageReader, a Nothing value takes precedence over a length mismatch when State
        ' is chosen.
        If keyValues.Contains(Nothing) OrElse valueValues.Contains(Nothing) Then
            State = CType(EmbeddedResource.ReadInt32(25328), PFValueState.Enum)
        ElseIf valueValues.Count <> keyValues.Count Then
            State = CType(EmbeddedResource.ReadInt32(25332), PFValueState.Enum)
        End If

        ' The bound comes from the key list, so a shorter value list throws on indexing and that
        ' row is dropped, while extra values are never read.
        For i As Integer = EmbeddedResource.ReadInt32(25340) To keyValues.Count - EmbeddedResource.ReadInt32(25336) Step EmbeddedResource.ReadInt32(25356)
            Try
                Dim valueText As String = valueValues(i)
                Dim keyText As String = keyValues(i)
                ' A Nothing key sets State and skips the row; keys that are empty or only
                ' whitespace are skipped without changing State.
                If keyText Is Nothing Then
                    State = CType(EmbeddedResource.ReadInt32(25344), PFValueState.Enum)
                ElseIf keyText.Trim() <> "" Then
                    Lookup.Add(keyText, valueText)
                End If
            Catch ex As Exception
                State = CType(EmbeddedResource.ReadInt32(25352), PFValueState.Enum)
            End Try
        Next
    End Sub
End Class
