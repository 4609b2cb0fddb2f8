Imports System.Text.RegularExpressions
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
''' <summary>
''' Queries one SNMP value from the given host through the client, once during construction, and
''' exposes it through CleanedValue with only ASCII letters and digits kept.
''' </summary>
Friend Class CleanedValueReader
    
    Public ReadOnly Property CleanedValue As String
        Get
            Return cleaned
        End Get
    End Property
    ''' <summary>
    ''' Assigned only in the constructor, so CleanedValue never changes afterwards.
    ''' </summary>
    Private cleaned As String
    
#Region " Instance Lifecycle "
    ''' <summary>
    ''' The client is used only here; no reference to it is kept.
    ''' </summary>
    Public Sub New(ByVal host As String, ByVal community As String, ByVal port As Integer, _
                ByRef client As ISnmpClient)
        cleaned = client _
                                    .GetMIBValue(host, "1.3.6.1.4.1.1.128.3.38.1.47.1", community, port, False, False, False, False) _
                                    :
        ' Only ASCII letters and digits are kept. Accented letters, spaces and punctuation are
        ' removed.
        cleaned = Regex.Replace(cleaned, "[^A-Za-z0-9]", "")
    End Sub
#End Region
End Class
