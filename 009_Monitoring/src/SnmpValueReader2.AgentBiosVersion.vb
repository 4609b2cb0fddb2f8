' Reads identification text through the class's SnmpClient and _formatter, swallowing exceptions
' so a failed lookup yields blank text rather than an error. ResolveFirstOid tries OID variants
' around one base in order. GetCombinedMibValue merges two MIB lookups into one parenthesised
' label. JoinTableEntries flattens a StatusNameReader cache into one string.
Imports IXMEBEX.Edge.Common.DB
Imports IXMEBEX.Edge.Common
Imports System.Text.RegularExpressions

Partial Friend Class SnmpValueReader2
    Implements IDisposable

#Region "Properties"
#End Region

#Region "Private Functions"
    Private Function ResolveFirstOid(ByVal baseOid As String) As String

        Dim result As String = ""
        ' Every candidate shares the same prefix and baseOid and differs only in its suffix, so
        ' array order sets lookup priority.
        Dim candidates(9) As String
        candidates(0) = StringTable.ReadString(10967) & baseOid & StringTable.ReadString(31036)
        candidates(1) = StringTable.ReadString(10967) & baseOid & StringTable.ReadString(31081)
        candidates(2) = StringTable.ReadString(10967) & baseOid & StringTable.ReadString(31134)
        candidates(3) = StringTable.ReadString(10967) & baseOid & StringTable.ReadString(31169)
        candidates(4) = StringTable.ReadString(10967) & baseOid & StringTable.ReadString(31196)
        candidates(5) = StringTable.ReadString(10967) & baseOid & StringTable.ReadString(31291)
        candidates(6) = StringTable.ReadString(10967) & baseOid & StringTable.ReadString(31402)
        candidates(7) = StringTable.ReadString(10967) & baseOid & StringTable.ReadString(4639)
        candidates(8) = StringTable.ReadString(10967) & baseOid & StringTable.ReadString(31036)
        candidates(9) = StringTable.ReadString(10967) & baseOid & StringTable.ReadString(31507)

        Try
            For Each candidate As String In candidates
                ' The flag passed to ParseValue is recomputed each pass but is the same for every
                ' candidate.
                result = Me._formatter.ParseValue(candidate, EmbeddedResource.ReadInt32(10248) <> 0)
                ' Stops at the first non-blank result; if all ten are blank, the last candidate's
                ' result is returned.
                If Not result.Trim = "" Then Exit For
            Next
        Catch ex As Exception
        End Try
        ' If ParseValue throws, this holds the last blank result or the initial empty string.
        Return result

    End Function
#End Region


#Region "Public Functions"
    Public Function CleanValue(ByVal value As String) As String
        Try
            ' Strips everything except letters, digits, underscore, @ and dot, so "v1.2-beta (x)"
            ' becomes "v1.2betax"; on an exception the input comes back unchanged.
            value = Regex.Replace(value, "[^a-zA-Z0-9_@\.]", "", RegexOptions.Multiline)
        Catch
        End Try
        Return value
    End Function

    Public Function GetCombinedMibValue(ByVal host As String, ByVal community As String, ByVal port As Integer) As String

        Dim result As String = ""
        Try
            Dim agentVersion = Me.SnmpClient.GetMIBValue(host, "\Root\CIMV2\SoftwareLicensingProduct\Version", community, port, True, True, True, True)
            Dim biosVersion = Me.SnmpClient.GetMIBValue(host, "\Root\WMI\HP_WOA_Inventory\BIOSVersion", community, port, EmbeddedResource.ReadInt32(10280) <> 0, EmbeddedResource.ReadInt32(10284) <> 0, EmbeddedResource.ReadInt32(10288) <> 0, EmbeddedResource.ReadInt32(10292) <> 0)
            ' Result is assigned only after both lookups succeed, so an exception from either
            ' returns an empty string.
            If Not agentVersion.Trim = "" Then
                result = "IXMEBEX: " & agentVersion
            End If
            If Not biosVersion.Trim = "" Then
                ' The comma appears only when the agent part exists, e.g. "IXMEBEX: a, BIOS: b".
                result = result & If(result.Trim = "", "", ",") & " BIOS: " & biosVersion
            End If
            If Not result.Trim = "" Then result = "(" & result & ")"
        Catch
        End Try
        Return result

    End Function

    Private Function JoinTableEntries(ByVal host As String, ByVal community As String, ByVal port As Integer) As String

        Dim result As String = ""

        Try
            For Each entry As KeyValuePair(Of String, String) In New StatusNameReader(host, community, port, Me.SnmpClient).ResultCache
                ' Every entry, including the last, ends with a trailing comma.
                result = result & StringTable.ReadString(7240) & entry.Key & " = " & entry.Value & ","
            Next
        Catch
            ' A failure anywhere discards entries already joined, so the caller never gets a
            ' partial list.
            result = ""
        End Try
        Return result

    End Function
#End Region

End Class
