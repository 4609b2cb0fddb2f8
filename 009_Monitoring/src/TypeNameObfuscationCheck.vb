' Reports the check as tripped when this class's runtime type name differs from a stored string,
' and takes its display name from StringTable.
Imports IXMEBEX.Edge.Common

Public Class TypeNameObfuscationCheck
    Inherits ObfuscationCheck

    Public Overrides ReadOnly Property FriendlyName As String
        Get
            Return StringTable.ReadString(62017)
        End Get
    End Property

    Protected Overrides Function IsObfuscated() As Boolean
        Return GetType(TypeNameObfuscationCheck).Name <> StringTable.ReadString(62040)
    End Function
End Class
