Imports IXMEBEX.Fallback.PELRARIO.Common

' Members of SnmpValueReader2 that its callers use and the repository lacks.
Partial Friend Class SnmpValueReader2

    ''' <summary>
    ''' The device's supply readings: the supply table (SnmpTableReader3) with the vendor supply
    ''' values merged over it (SnmpValueMerger). The toner level and capacity arguments are left as
    ''' the caller passed them.
    ''' </summary>
    Public Function GetSupplyReadings(ByVal ipAddress As String, ByVal sysObject As String, ByVal description As String, ByVal isColor As String,
                                      ByVal community As String, ByVal snmpVersion As Integer,
                                      ByRef levelBlack As String, ByRef levelCyan As String, ByRef levelMagenta As String, ByRef levelYellow As String,
                                      ByRef capacityBlack As String, ByRef capacityCyan As String, ByRef capacityMagenta As String, ByRef capacityYellow As String) As List(Of Reading)
        Dim readings As MergeableDictionary(Of String, Reading) = SnmpTableReader3.ReadSnmpEntries(ipAddress, community, snmpVersion, Not String.IsNullOrEmpty(isColor), SnmpClient)
        SnmpValueMerger.MergeSnmpValues(readings, ipAddress, community, snmpVersion, SnmpClient)
        Return New List(Of Reading)(readings.Values)
    End Function

    ''' <summary>The report BuildReport gives for a device model, taking a mode (or sysObjectID) in the model's place.</summary>
    Public Function BuildReport(ByVal ipAddress As String, ByVal mode As String, ByVal community As String, ByVal snmpPort As Integer, Optional ByVal isFullScan As Boolean = True) As String
        Return BuildReport(ipAddress, community, snmpPort, mode, isFullScan)
    End Function

    ' The reports and labels below are built from vendor OIDs and texts of the original that are
    ' not in this repository; they fail the way a read of the missing string table does.
    Private Function BuildDefaultReport(ByVal ipAddress As String, ByVal community As String, ByVal snmpPort As Integer, ByVal model As String, ByVal isFullScan As Boolean) As String
        Return Support.HiddenLiteral.Missing(NameOf(BuildDefaultReport))
    End Function

    Private Function BuildPaperReport(ByVal ipAddress As String, ByVal community As String, ByVal snmpPort As Integer, ByVal model As String) As String
        Return Support.HiddenLiteral.Missing(NameOf(BuildPaperReport))
    End Function

    Private Function CollectSnmpValues(ByVal ipAddress As String, ByVal community As String, ByVal snmpPort As Integer, ByVal model As String, ByVal isFullScan As Boolean, ByVal isBwOnly As Boolean) As String
        Return Support.HiddenLiteral.Missing(NameOf(CollectSnmpValues))
    End Function

    Private Function GetSimpleErrorMessage(ByVal index As Integer) As String
        Return Support.HiddenLiteral.Missing(NameOf(GetSimpleErrorMessage))
    End Function

    Private Function GetDetailedErrorMessage(ByVal index As Integer) As String
        Return Support.HiddenLiteral.Missing(NameOf(GetDetailedErrorMessage))
    End Function

    Private Function GetCategoryName(ByVal category As Integer) As String
        Return Support.HiddenLiteral.Missing(NameOf(GetCategoryName))
    End Function

    Private Function GetRangeMessage(ByVal index As Integer) As String
        Return Support.HiddenLiteral.Missing(NameOf(GetRangeMessage))
    End Function

    Private Function ContainsPattern(ByVal version As String) As Boolean
        Return Support.HiddenLiteral.MissingCheck(NameOf(ContainsPattern))
    End Function
End Class
