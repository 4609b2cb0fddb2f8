' Reads a set of device counters through the supplied ISnmpClient and keeps them as text in
' Results, keyed by label. Six single values are fetched first, three per side. Then up to three
' totals are added, each only when both of its source values came back non-null. Each query's
' calculate, delta and base-pause options come from per-counter settings or embedded integer
' resources, where any non-zero value means True. Totals are parsed with CDec_Ex or CInt_Ex, which
' ignore the parse result and return whatever the out value holds afterwards.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter


Friend Class SnmpCounterReport

    ''' <summary>
    ''' Holds the raw strings returned by GetMIBValue, some of which may be Nothing, plus the
    ''' derived totals. It is filled completely inside the constructor.
    ''' </summary>
    Public Results As Dictionary(Of String, String)

    Public Sub New(ByVal CMTSName As String,
                   ByVal Community As String,
                   ByVal timeout As Integer,
                   ByRef objMIBValue As ISnmpClient
                   )
        ' A fresh dictionary per instance, and Dictionary.Add throws on a duplicate key, so every
        ' label used below must be distinct.
        Results = New Dictionary(Of String, String)

        ' Each option flag is the comparison setting <> 0, so 1 or -1 both switch it on. _IsTable
        ' is fixed False here, asking for a single value.
        Results.Add(My.VLib.Constants.MIB_Term_Primary_Packet, objMIBValue.GetMIBValue(CMTSName, MIB.Term_Primary_Packet, Community, timeout, _IsTable:=False, _IsCalculate:=(PER_Calculate.Term_Primary_Packet <> 0), _IsDelta:=(PER_Delta.Term_Primary_Packet <> 0), _IsBasePause:=(PER_BasePauseInPer.Term_Primary_Packet <> 0)))
        Results.Add(My.VLib.Constants.MIB_Term_Primary_Byte, objMIBValue.GetMIBValue(CMTSName, MIB.Term_Primary_Byte, Community, timeout, _IsTable:=False, _IsCalculate:=(PER_Calculate.Term_Primary_Byte <> 0), _IsDelta:=(PER_Delta.Term_Primary_Byte <> 0), _IsBasePause:=(PER_BasePauseInPer.Term_Primary_Byte <> 0)))
        ' Unlike the two entries above, this query also takes its table flag from a resource
        ' integer rather than a literal False.
        Results.Add(StringTable.ReadString(74864), objMIBValue.GetMIBValue(CMTSName, StringTable.ReadString(74927), Community, timeout, _IsTable:=(EmbeddedResource.ReadInt32(23688) <> 0), _IsCalculate:=(EmbeddedResource.ReadInt32(23692) <> 0), _IsDelta:=(EmbeddedResource.ReadInt32(23696) <> 0), _IsBasePause:=(EmbeddedResource.ReadInt32(23700) <> 0)))

        Results.Add(My.VLib.Constants.MIB_Stdby_Primary_Packet, objMIBValue.GetMIBValue(CMTSName, MIB.Stdby_Primary_Packet, Community, timeout, _IsTable:=False, _IsCalculate:=(PER_Calculate.Stdby_Primary_Packet <> 0), _IsDelta:=(PER_Delta.Stdby_Primary_Packet <> 0), _IsBasePause:=(PER_BasePauseInPer.Stdby_Primary_Packet <> 0)))
        Results.Add(My.VLib.Constants.MIB_Stdby_Primary_Byte, objMIBValue.GetMIBValue(CMTSName, MIB.Stdby_Primary_Byte, Community, timeout, _IsTable:=False, _IsCalculate:=(PER_Calculate.Stdby_Primary_Byte <> 0), _IsDelta:=(PER_Delta.Stdby_Primary_Byte <> 0), _IsBasePause:=(PER_BasePauseInPer.Stdby_Primary_Byte <> 0)))
        Results.Add(StringTable.ReadString(75258), objMIBValue.GetMIBValue(CMTSName, StringTable.ReadString(75323), Community, timeout, _IsTable:=(EmbeddedResource.ReadInt32(23736) <> 0), _IsCalculate:=(EmbeddedResource.ReadInt32(23740) <> 0), _IsDelta:=(EmbeddedResource.ReadInt32(23744) <> 0), _IsBasePause:=(EmbeddedResource.ReadInt32(23748) <> 0)))

        ' All six keys were added above, so this indexer lookup cannot throw. A Nothing value
        ' simply skips the total.
        If Results(My.VLib.Constants.MIB_Term_Primary_Packet) IsNot Nothing Then
            If Results(My.VLib.Constants.MIB_Stdby_Primary_Packet) IsNot Nothing Then
                ' The sum is done in Decimal so large counters do not overflow, for example
                ' "4000000000" + "1" gives 4000000001, which exceeds Integer.
                Dim GetAllPacket As Decimal = CDec_Ex(Results.Item(My.VLib.Constants.MIB_Term_Primary_Packet)) + CDec_Ex(Results.Item(My.VLib.Constants.MIB_Stdby_Primary_Packet))
                Results.Add(My.VLib.Constants.MIB_All_Primary_Packet, CStr(GetAllPacket))
            End If
        End If
        If Results(My.VLib.Constants.MIB_Term_Primary_Byte) IsNot Nothing Then
            If Results(My.VLib.Constants.MIB_Stdby_Primary_Byte) IsNot Nothing Then
                Dim GetAllByte As Decimal = CDec_Ex(Results.Item(My.VLib.Constants.MIB_Term_Primary_Byte)) + CDec_Ex(Results.Item(My.VLib.Constants.MIB_Stdby_Primary_Byte))
                Results.Add(My.VLib.Constants.MIB_All_Primary_Byte, CStr(GetAllByte))
            End If
        End If
        ' This total is summed as Integer, and VB Integer addition is overflow-checked by default,
        ' so both parts must add up within Integer range.
        If Results(StringTable.ReadString(74864)) IsNot Nothing Then
            If Results(StringTable.ReadString(75258)) IsNot Nothing Then
                Dim GetAllSum As Integer = CInt_Ex(Results.Item(StringTable.ReadString(74864))) + CInt_Ex(Results.Item(StringTable.ReadString(75258)))
                Results.Add(StringTable.ReadString(75552), CStr(GetAllSum))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Parses with default integer styles and the current culture. The Boolean from TryParse is
    ''' discarded, so a failed parse is not reported to the caller.
    ''' </summary>
    Private Function CInt_Ex(ByVal strMIBValue As String) As Integer
        Dim ReturnIntMIBValue As Integer = DefaultUndeterminedValue_Integer
        Dim dummy As Boolean = Integer.TryParse(strMIBValue, ReturnIntMIBValue)
        Return ReturnIntMIBValue
    End Function
    ''' <summary>
    ''' Converts a counter string to Decimal so that large counters can be summed.
    ''' </summary>
    Private Function CDec_Ex(ByVal strMIBValue As String) As Decimal
        ' NumberStyles.Integer accepts surrounding whitespace and a leading sign, but no decimal
        ' point or group separators. For example, "1,000" fails to parse.
        Dim ReturnDecMIBValue As Decimal = DefaultUndeterminedValue_Integer
        Dim dummy As Boolean = Decimal.TryParse(strMIBValue, Globalization.NumberStyles.Integer, Globalization.NumberFormatInfo.CurrentInfo, ReturnDecMIBValue)
        Return ReturnDecMIBValue
    End Function
End Class
