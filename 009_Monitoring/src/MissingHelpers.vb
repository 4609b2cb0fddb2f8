' Helpers this library's files call that the repository lacks, written from their callers.
Imports IXMEBEX.Fallback.PELRARIO.Common

''' <summary>OIDs of the logging MIB, literals of the original that are not in this repository.</summary>
Friend NotInheritable Class LogsMIB
    Public Shared ReadOnly Property isGERFallback_OID As String
        Get
            Return Support.HiddenLiteral.Missing(NameOf(isGERFallback_OID))
        End Get
    End Property
    Public Shared ReadOnly Property isGERFallback_Table_OID As String
        Get
            Return Support.HiddenLiteral.Missing(NameOf(isGERFallback_Table_OID))
        End Get
    End Property
    Public Shared ReadOnly Property isGERFallback_TableEntry_OID As String
        Get
            Return Support.HiddenLiteral.Missing(NameOf(isGERFallback_TableEntry_OID))
        End Get
    End Property
    Public Shared ReadOnly Property isGERFallback_Column_OID As String
        Get
            Return Support.HiddenLiteral.Missing(NameOf(isGERFallback_Column_OID))
        End Get
    End Property
End Class

''' <summary>Checks of device descriptions against lists that are not in this repository, and the version clamp they lead to.</summary>
Friend NotInheritable Class InputRules
    Public Shared Function ContainsBlockedText(description As String) As Boolean
        Return Support.HiddenLiteral.MissingCheck(NameOf(ContainsBlockedText))
    End Function

    ''' <summary>Raises an SNMP version below 1 to 1.</summary>
    Public Shared Function ClampToMinimum(version As Integer) As Integer
        Return Math.Max(version, 1)
    End Function
End Class

Friend NotInheritable Class TextClassifier
    Public Shared Function ClassifyText(text As String) As Boolean
        Return Support.HiddenLiteral.MissingCheck(NameOf(ClassifyText))
    End Function
End Class

Friend NotInheritable Class PFTranslator
    ''' <summary>A MAC address as its twelve hex digits, upper case, without separators.</summary>
    Public Shared Function RawMAC(mac As String) As String
        If mac Is Nothing Then Return Nothing
        Return New String(mac.Where(Function(c) Uri.IsHexDigit(c)).ToArray()).ToUpperInvariant()
    End Function
End Class

''' <summary>A code of the code table and what it stands for.</summary>
Friend Class CodeEntry
    Public ReadOnly Description As String
    Public ReadOnly CodeNumber As Integer

    Public Sub New(description As String, codeNumber As Integer)
        Me.Description = description
        Me.CodeNumber = codeNumber
    End Sub
End Class

Friend NotInheritable Class DictionaryHelper
    Public Shared Sub AddEntry(codes As Dictionary(Of String, CodeEntry), key As String, description As String, codeNumber As Integer)
        codes(key) = New CodeEntry(description, codeNumber)
    End Sub
End Class

''' <summary>The four fields ExtractTokens reads from a line; "" where a field did not match.</summary>
Friend Structure ParsedRecord
    Public Key As String
    Public Owner As String
    Public Category As String
    Public Note As String
End Structure

''' <summary>The field a supply result is for.</summary>
Friend Enum DataField
    Unknown
End Enum

''' <summary>One supply result: its field, amounts and status.</summary>
Friend Class ResultItem
    Implements Support.IMeterState

    Public Property Field As DataField
    Public Property UsedAmount As Integer?
    Public Property TotalAmount As Integer?
    Public Property Percent As Double
    Public Property StatusCode As Integer
    Public Property Name As String Implements Support.IMeterState.Name
    Public Property Phase As Integer Implements Support.IMeterState.Phase
    Public Property State As PFValueState.Enum Implements Support.IMeterState.State
End Class
