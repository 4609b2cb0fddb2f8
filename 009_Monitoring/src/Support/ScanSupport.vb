' Scan entry points and checks of the Support namespace.
Imports System.Net
Imports IXMEBEX.Edge.Common.Models
Imports IXMEBEX.Fallback.PELRARIO.Common

Namespace Global.Support
    ''' <summary>
    ''' The SNMP client a scan through this library runs on: the engine's legacy SNMP wrapper for one
    ''' device (its IAsyncSnmp queue), which a scanner derived from this class passes to the scan.
    ''' </summary>
    Public MustInherit Class ConfigHandler
        Inherits IXMEBEX.Edge.Engine.Scanning.LegacySnmpWrapper

        Protected Sub New(asyncSnmp As IXMEBEX.Edge.Engine.Communication.IAsyncSnmp, device As IXMEBEX.Edge.Engine.Models.SnmpDevice)
            MyBase.New(asyncSnmp, device)
        End Sub

        Public MustOverride Overrides Function Scan(cancellationToken As Threading.CancellationToken) As IEnumerable(Of ScannedData)
    End Class

    Public NotInheritable Class ScanLib
        ''' <summary>The labelled values of a scan as the engine's scanned data.</summary>
        Public Shared Function Scan(values As Dictionary(Of String, PFDataValue)) As IEnumerable(Of ScannedData)
            Return DataConversion.SnmpScanExtensions.ToScannedData(values)
        End Function

        ' The OIDs of the vendor feature table are hidden literals: reading one fails the way a read of
        ' the hidden string table does.
        Public Shared ReadOnly Property const_oid_Feature_Name As String
            Get
                Return HiddenLiteral.Missing(NameOf(const_oid_Feature_Name))
            End Get
        End Property
        Public Shared ReadOnly Property const_oid_Feature_PJL As String
            Get
                Return HiddenLiteral.Missing(NameOf(const_oid_Feature_PJL))
            End Get
        End Property
        Public Shared ReadOnly Property const_oid_Feature_maxValue As String
            Get
                Return HiddenLiteral.Missing(NameOf(const_oid_Feature_maxValue))
            End Get
        End Property
        Public Shared ReadOnly Property const_oid_Feature_Value As String
            Get
                Return HiddenLiteral.Missing(NameOf(const_oid_Feature_Value))
            End Get
        End Property
        Public Shared ReadOnly Property const_oid_Feature_MinV1 As String
            Get
                Return HiddenLiteral.Missing(NameOf(const_oid_Feature_MinV1))
            End Get
        End Property
        Public Shared ReadOnly Property const_oid_Feature_MaxV1 As String
            Get
                Return HiddenLiteral.Missing(NameOf(const_oid_Feature_MaxV1))
            End Get
        End Property
        Public Shared ReadOnly Property const_oid_Feature_MinV2 As String
            Get
                Return HiddenLiteral.Missing(NameOf(const_oid_Feature_MinV2))
            End Get
        End Property
        Public Shared ReadOnly Property const_oid_Feature_MaxV2 As String
            Get
                Return HiddenLiteral.Missing(NameOf(const_oid_Feature_MaxV2))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Reads a hidden literal (a model list, an OID, a label): it throws, so the caller ends in its own
    ''' error path as a read of the hidden string table does.
    ''' </summary>
    Public NotInheritable Class HiddenLiteral
        Public Shared Function Missing(name As String) As String
            Throw New NotSupportedException("The literal data behind " & name & " is not in this repository.")
        End Function

        Public Shared Function MissingCheck(name As String) As Boolean
            Missing(name)
            Return False
        End Function
    End Class

    ''' <summary>Checks of model names against hidden vendor model lists.</summary>
    Public NotInheritable Class ProtocolHelpers
        Public Shared Function NeedsModeLookup(model As String) As Boolean
            Return HiddenLiteral.MissingCheck(NameOf(NeedsModeLookup))
        End Function

        Public Shared Function IsWideFormat(model As String) As Boolean
            Return HiddenLiteral.MissingCheck(NameOf(IsWideFormat))
        End Function

        Public Shared Function HasTrayTable(model As String) As Boolean
            Return HiddenLiteral.MissingCheck(NameOf(HasTrayTable))
        End Function
    End Class

    Public NotInheritable Class InputValidator
        Public Shared Function IsEmpty(value As String) As Boolean
            Return String.IsNullOrWhiteSpace(value)
        End Function

        Public Shared Function IsMeterModel(model As String) As Boolean
            Return HiddenLiteral.MissingCheck(NameOf(IsMeterModel))
        End Function
    End Class

    Public NotInheritable Class ValueStateHelper
        ''' <summary>Sets the state stored for a key, adding the key if it is new.</summary>
        Public Shared Sub UpdateState(states As Dictionary(Of String, PFValueState.Enum), key As String, state As PFValueState.Enum)
            states(key) = state
        End Sub
    End Class

    Public NotInheritable Class SeverityConverter
        ''' <summary>The normalized severity as an alert severity: its words capitalized, as in "Critical".</summary>
        Public Shared Function ToAlertSeverity(severity As String) As String
            If String.IsNullOrEmpty(severity) Then Return ""
            Return Globalization.CultureInfo.InvariantCulture.TextInfo.ToTitleCase(severity.Trim().ToLowerInvariant())
        End Function
    End Class

    ''' <summary>Whether a text is an IPv4 address in dotted form.</summary>
    Public NotInheritable Class IpFormatChecker
        Public Shared Function IsValid(text As String) As Boolean
            Dim address As IPAddress = Nothing
            Return text IsNot Nothing AndAlso text.Trim().Split("."c).Length = 4 AndAlso IPAddress.TryParse(text.Trim(), address)
        End Function

        Public Shared Function IsMatch(text As String) As Boolean
            Return IsValid(text)
        End Function
    End Class

    Public NotInheritable Class HexValueParser
        ''' <summary>
        ''' For a row under rootOid, gives its index and the number its hex value spells (ASCII
        ''' digits); False for other rows or values that are no number.
        ''' </summary>
        Public Shared Function TryParse(rootOid As String, oid As String, hexValue As Byte(), ByRef result As KeyValuePair(Of String, Single)) As Boolean
            If oid Is Nothing OrElse hexValue Is Nothing Then Return False
            Dim trimmed As String = oid.TrimStart("."c)
            If Not trimmed.StartsWith(rootOid) Then Return False
            Dim number As Single
            If Not Single.TryParse(Text.Encoding.ASCII.GetString(hexValue).Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then Return False
            result = New KeyValuePair(Of String, Single)(trimmed.Substring(rootOid.Length).TrimStart("."c), number)
            Return True
        End Function
    End Class
End Namespace

Namespace Global.IXMEBEX3
    ''' <summary>Device marks of a hidden constant table.</summary>
    Friend NotInheritable Class EdgeConst
        Public Shared ReadOnly Property CMark00171 As String
            Get
                Return Support.HiddenLiteral.Missing(NameOf(CMark00171))
            End Get
        End Property
        Public Shared ReadOnly Property CMark00172 As String
            Get
                Return Support.HiddenLiteral.Missing(NameOf(CMark00172))
            End Get
        End Property
        Public Shared ReadOnly Property CMark00173 As String
            Get
                Return Support.HiddenLiteral.Missing(NameOf(CMark00173))
            End Get
        End Property
        Public Shared ReadOnly Property CMark00174 As String
            Get
                Return Support.HiddenLiteral.Missing(NameOf(CMark00174))
            End Get
        End Property
        Public Shared ReadOnly Property CMark00175 As String
            Get
                Return Support.HiddenLiteral.Missing(NameOf(CMark00175))
            End Get
        End Property
        Public Shared ReadOnly Property CMark00176 As String
            Get
                Return Support.HiddenLiteral.Missing(NameOf(CMark00176))
            End Get
        End Property
        Public Shared ReadOnly Property CMark00177 As String
            Get
                Return Support.HiddenLiteral.Missing(NameOf(CMark00177))
            End Get
        End Property
        Public Shared ReadOnly Property CMark00179 As String
            Get
                Return Support.HiddenLiteral.Missing(NameOf(CMark00179))
            End Get
        End Property
    End Class
End Namespace
