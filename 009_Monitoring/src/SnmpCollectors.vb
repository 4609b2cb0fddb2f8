Imports IXMEBEX.Fallback.PELRARIO.Common

' Readers SnmpValueReader2 calls. The vendor OIDs they read are hidden literals, so reading fails
' the way a read of the hidden string table does.

Friend Class SnmpValueCollector
    Public ReadOnly Values As New Dictionary(Of String, PFDataValue)

    Public Sub New(host As String, community As String, timeout As Integer, client As ISnmpClient)
        Support.HiddenLiteral.Missing(NameOf(SnmpValueCollector))
    End Sub
End Class

Friend Class SnmpTreeCollector
    Public ReadOnly Values As New Dictionary(Of String, PFDataValue)

    Public Sub New(host As String, community As String, version As Integer, client As ISnmpClient)
        Support.HiddenLiteral.Missing(NameOf(SnmpTreeCollector))
    End Sub
End Class

Friend Class SnmpScalar
    Public ReadOnly ScalarValue As String

    Public Sub New(host As String, community As String, version As Integer, client As ISnmpClient)
        ScalarValue = Support.HiddenLiteral.Missing(NameOf(SnmpScalar))
    End Sub
End Class

Friend Class SnmpReportCollector
    Public Sub New(enableLogging As Boolean, modelName As String, includeDetails As Boolean, host As String, client As ISnmpClient, community As String)
    End Sub

    Public Function BuildReport() As String
        Return Support.HiddenLiteral.Missing(NameOf(SnmpReportCollector))
    End Function
End Class

''' <summary>The largest number in a reply that lists several, as text ("" when there is none).</summary>
Friend Class ValueResult
    Public ReadOnly MaxValue As String = ""

    Public Sub New(reply As String)
        Dim numbers = System.Text.RegularExpressions.Regex.Matches(If(reply, ""), "-?\d+").Cast(Of System.Text.RegularExpressions.Match)().Select(Function(m) Long.Parse(m.Value)).ToList()
        If numbers.Count > 0 Then MaxValue = numbers.Max().ToString()
    End Sub
End Class

''' <summary>A byte count as text in the largest unit that keeps it at or above one, e.g. "1.5 GB".</summary>
Friend Class ScaledNumber
    Public ReadOnly Text As String

    Public Sub New(bytes As Long)
        Dim units As String() = {"B", "KB", "MB", "GB", "TB", "PB"}
        Dim value As Double = bytes
        Dim unit As Integer = 0
        While Math.Abs(value) >= 1024 AndAlso unit < units.Length - 1
            value /= 1024
            unit += 1
        End While
        Text = value.ToString("0.##", Globalization.CultureInfo.InvariantCulture) & " " & units(unit)
    End Sub
End Class

Namespace Global.Support
    ''' <summary>One input tray of a printer and the media it holds.</summary>
    Public Class ResultItem2
        Implements IMeterState, IValueHolder(Of String)

        Public Sub New(name As String, media As String)
            Me.Name = name
            Value = media
            RawValue = media
        End Sub

        Public ReadOnly Property Name As String Implements IMeterState.Name
        Public ReadOnly Property Phase As Integer Implements IMeterState.Phase
        Public Property State As IXMEBEX.Fallback.PELRARIO.Common.PFValueState.Enum = IXMEBEX.Fallback.PELRARIO.Common.PFValueState.Enum.Complete
        Public Property Value As String Implements IValueHolder(Of String).Value
        Public Property RawValue As String Implements IValueHolder(Of String).RawValue

        Private ReadOnly Property MeterState As IXMEBEX.Fallback.PELRARIO.Common.PFValueState.Enum Implements IMeterState.State
            Get
                Return State
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A printer's input trays from the Printer MIB (prtInputName 1.3.6.1.2.1.43.8.2.1.13 and
    ''' prtInputMediaName .12), row by row.
    ''' </summary>
    Public Class ItemSource
        Private Const InputMediaNameOid As String = "1.3.6.1.2.1.43.8.2.1.12"
        Private Const InputNameOid As String = "1.3.6.1.2.1.43.8.2.1.13"
        Private ReadOnly _client As ISnmpClient
        Private ReadOnly _community As String

        Public Sub New(model As String, wideFormat As Boolean, client As ISnmpClient, community As String)
            _client = client
            _community = community
        End Sub

        Public Function GetItems() As List(Of ResultItem2)
            Dim result As New List(Of ResultItem2)
            Dim names = _client.GetBulk(InputNameOid, _community)
            Dim media = _client.GetBulk(InputMediaNameOid, _community)
            If names Is Nothing Then Return result
            For i As Integer = 0 To names.Count - 1
                Dim mediaName As String = If(media IsNot Nothing AndAlso i < media.Count, media(i).ReturnedValue, "")
                result.Add(New ResultItem2(names(i).ReturnedValue, mediaName))
            Next
            Return result
        End Function
    End Class
End Namespace

Namespace Global.IXMEBEX.Fallback.PELRARIO.NORVEVO
    ''' <summary>Hidden constants of the printer class.</summary>
    Friend NotInheritable Class cls_Printer
        ''' <summary>The OID key under which the localization always gives UTF-8.</summary>
        Public Shared ReadOnly Property const_immer_utf8_Sprache As String
            Get
                Return Support.HiddenLiteral.Missing(NameOf(const_immer_utf8_Sprache))
            End Get
        End Property
    End Class
End Namespace
