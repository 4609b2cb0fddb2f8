' Collections of the Support namespace.
Namespace Global.Support
    ''' <summary>Reading one row of a walk's results by its OID.</summary>
    Public Module MibResultsExtensions
        ''' <summary>The value read for oid (with or without its leading dot), or defaultValue where the walk holds no such row.</summary>
        <Runtime.CompilerServices.Extension>
        Public Function ValueIfPresent(results As IXMEBEX.Fallback.PELRARIO.Common.ScanData.MibResults, oid As String, defaultValue As String) As String
            Dim wanted As String = oid.TrimStart("."c)
            For Each result In results
                If result.OidString IsNot Nothing AndAlso result.OidString.TrimStart("."c) = wanted Then Return result.ReturnedValue
            Next
            Return defaultValue
        End Function
    End Module

    ''' <summary>
    ''' A dictionary that takes whole dictionaries. Add refuses a dictionary whose keys it already
    ''' holds (with other values) and hands the refused dictionary back in the exception; Merge
    ''' takes every entry, the newer value winning.
    ''' </summary>
    Public Class MergeableDictionary(Of TKey, TValue)
        Inherits Dictionary(Of TKey, TValue)

        Public Sub New()
        End Sub

        Public Sub New(values As Dictionary(Of TKey, TValue))
            Merge(values)
        End Sub

        Public Class MergeConflictException
            Inherits Exception

            Public ReadOnly ConflictingDictionary As Dictionary(Of TKey, TValue)

            Public Sub New(conflicting As Dictionary(Of TKey, TValue))
                MyBase.New("The dictionary holds keys that are already present with other values.")
                ConflictingDictionary = conflicting
            End Sub
        End Class

        Public Overloads Sub Add(values As Dictionary(Of TKey, TValue))
            If values Is Nothing Then Return
            For Each pair As KeyValuePair(Of TKey, TValue) In values
                If ContainsKey(pair.Key) AndAlso Not Object.Equals(Me(pair.Key), pair.Value) Then Throw New MergeConflictException(values)
            Next
            Merge(values)
        End Sub

        Public Sub Merge(values As Dictionary(Of TKey, TValue))
            If values Is Nothing Then Return
            For Each pair As KeyValuePair(Of TKey, TValue) In values
                AddPair(pair)
            Next
        End Sub

        Public Sub AddPair(pair As KeyValuePair(Of TKey, TValue))
            Me(pair.Key) = pair.Value
        End Sub
    End Class

    ''' <summary>A copy of a dictionary whose keys and values can be read by position.</summary>
    Public Class IndexedDictionary(Of TKey, TValue)
        Inherits Dictionary(Of TKey, TValue)

        Public Sub New(values As Dictionary(Of TKey, TValue))
            MyBase.New(If(values, New Dictionary(Of TKey, TValue)()))
        End Sub

        Public Function GetKeys() As List(Of TKey)
            Return New List(Of TKey)(Keys)
        End Function

        Public Function GetValues() As List(Of TValue)
            Return New List(Of TValue)(Values)
        End Function

        Public Function ValueList() As List(Of TValue)
            Return GetValues()
        End Function

        Public Function ToValueList() As List(Of TValue)
            Return GetValues()
        End Function

        Public Function KeyList() As List(Of TKey)
            Return GetKeys()
        End Function
    End Class

    ''' <summary>Values by name; reading a missing name gives Nothing, writing one adds it.</summary>
    Public Class KeyedValues(Of TValue)
        Inherits Dictionary(Of String, TValue)

        Public Property Entry(key As String) As TValue
            Get
                Dim result As TValue = Nothing
                TryGetValue(key, result)
                Return result
            End Get
            Set(value As TValue)
                Me(key) = value
            End Set
        End Property

        Public Property Value(key As String) As TValue
            Get
                Return Entry(key)
            End Get
            Set(value As TValue)
                Me(key) = value
            End Set
        End Property
    End Class

    ''' <summary>One error record of a scan: its source and details, as the scan result carries them.</summary>
    Public Class Pair(Of TKey, TValue)
        Inherits DataConversion.SerializableDictionary(Of TKey, TValue)
    End Class

    ''' <summary>The errors a scan met, and the state they leave the scan's Errors value in.</summary>
    Public Class ErrorLog
        Public ReadOnly Values As New List(Of Pair(Of String, String))
        Public Property ValueState As IXMEBEX.Fallback.PELRARIO.Common.PFValueState.Enum = IXMEBEX.Fallback.PELRARIO.Common.PFValueState.Enum.Complete

        Public Sub UpdateState(state As IXMEBEX.Fallback.PELRARIO.Common.PFValueState.Enum)
            ValueState = state
        End Sub

        ''' <summary>Records the details under the source's name, unless there are none.</summary>
        Public Sub AddIfNotNull(source As String, details As Dictionary(Of String, String), state As IXMEBEX.Fallback.PELRARIO.Common.PFValueState.Enum)
            If details Is Nothing OrElse details.Count = 0 Then Return
            Dim record As New Pair(Of String, String)()
            record.Add("Source", source)
            For Each detail As KeyValuePair(Of String, String) In details
                record(detail.Key) = detail.Value
            Next
            Values.Add(record)
            UpdateState(state)
        End Sub
    End Class

    ''' <summary>Base of the alert and status records: Details lists their text values by name.</summary>
    Public Class DeviceAlertBase
        Public ReadOnly Property Details As Dictionary(Of String, String)
            Get
                Dim result As New Dictionary(Of String, String)
                For Each prop As Reflection.PropertyInfo In Me.GetType().GetProperties()
                    If prop.GetIndexParameters().Length > 0 OrElse prop.Name = NameOf(Details) Then Continue For
                    If prop.PropertyType Is GetType(String) Then
                        result(prop.Name) = CStr(prop.GetValue(Me))
                    ElseIf prop.PropertyType Is GetType(Dictionary(Of String, String)) Then
                        Dim values = CType(prop.GetValue(Me), Dictionary(Of String, String))
                        If values IsNot Nothing Then
                            For Each pair As KeyValuePair(Of String, String) In values
                                result(pair.Key) = pair.Value
                            Next
                        End If
                    End If
                Next
                Return result
            End Get
        End Property
    End Class
End Namespace
