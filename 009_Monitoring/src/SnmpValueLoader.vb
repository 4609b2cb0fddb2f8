' Reads three SNMP subtrees from one host and joins them by position into a dictionary of
' PFDataValue entries, keyed by the first subtree's trimmed keys. The constructor must store the
' client before calling LoadValues, because LoadValues reads every tree through that field. Two
' single MIB reads then return strings that serve as keys into the finished dictionary, selecting
' the primary and secondary localizations. If a key is absent, the matching field keeps its
' default LocalizationValue.
Option Strict Off
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports IXMEBEX.Fallback.PELRARIO.Common.Vendors

Friend Class SnmpValueLoader

    Dim snmpClient As ISnmpClient
    Public ValuesByOid As New Dictionary(Of String, PFDataValue)

    Public PrimaryLocalization As New LocalizationValue
    Public SecondaryLocalization As New LocalizationValue


    Public Sub New(ByVal host As String, ByVal community As String, ByVal port As Integer, ByRef client As ISnmpClient, ByVal language As String, ByVal languageList As List(Of String), ByVal defaultLanguage As String)
        Dim primaryKey As String
        Dim secondaryKey As String

        snmpClient = client
        ValuesByOid = LoadValues(host, community, port, language, languageList, defaultLanguage)

        primaryKey = snmpClient.GetMIBValue(host, StringTable.ReadString(97601), community, port, (EmbeddedResource.ReadInt32(29796) <> 0), (EmbeddedResource.ReadInt32(29800) <> 0), (EmbeddedResource.ReadInt32(29804) <> 0), (EmbeddedResource.ReadInt32(29808) <> 0))
        secondaryKey = snmpClient.GetMIBValue(host, StringTable.ReadString(97650), community, port, (EmbeddedResource.ReadInt32(29812) <> 0), (EmbeddedResource.ReadInt32(29816) <> 0), (EmbeddedResource.ReadInt32(29820) <> 0), (EmbeddedResource.ReadInt32(29824) <> 0))

        ' The MIB reads are used as keys, so a match needs the returned string to equal a key as
        ' stored, that is, after the Replace in LoadValues.
        If ValuesByOid.ContainsKey(primaryKey) Then
            PrimaryLocalization = ValuesByOid(primaryKey).value
        End If
        If ValuesByOid.ContainsKey(secondaryKey) Then
            SecondaryLocalization = ValuesByOid(secondaryKey).value
        End If

    End Sub

    Private Function LoadValues(ByVal host As String, ByVal community As String, ByVal port As Integer, ByVal language As String, ByVal languageList As List(Of String), ByVal defaultLanguage As String) As Dictionary(Of String, PFDataValue)

        Dim result As New Dictionary(Of String, PFDataValue)
        Dim keyList As New List(Of String)
        Dim valueList As New List(Of String)
        Dim codeList As New List(Of String)
        Dim detailList As New List(Of String)
        ' Key and value come from the same enumeration, so keyList and valueList have equal
        ' length. Each key has one stored text fragment removed wherever it occurs.
        For Each entry In snmpClient.SNMP_GetAllTreeValues(host, StringTable.ReadString(97415), community,
        port, (EmbeddedResource.ReadInt32(29736) <> 0), (EmbeddedResource.ReadInt32(29740) <> 0))
            keyList.Add(entry.Key.Replace(StringTable.ReadString(97460), ""))
            valueList.Add(entry.Value)
        Next

        ' Codes and details are collected without their keys, so they pair with the first tree
        ' purely by position.
        For Each entry In snmpClient.SNMP_GetAllTreeValues(host, StringTable.ReadString(97511), community, port, (EmbeddedResource.ReadInt32(29744) <> 0), (EmbeddedResource.ReadInt32(29748) <> 0))
            codeList.Add(entry.Value)
        Next

        For Each entry In snmpClient.SNMP_GetAllTreeValues(host, StringTable.ReadString(97556), community, port, (EmbeddedResource.ReadInt32(29752) <> 0), (EmbeddedResource.ReadInt32(29756) <> 0))
            detailList.Add(entry.Value)
        Next

        Dim index As Integer
        Dim state As IXMEBEX.Fallback.PELRARIO.Common.PFValueState.[Enum]
        Dim code As String

        ' Start, end offset and step are all read from stored data, so the positions visited are
        ' not fixed here.
        For index = EmbeddedResource.ReadInt32(29764) To valueList.Count - EmbeddedResource.ReadInt32(29760) Step EmbeddedResource.ReadInt32(29792)
            state = EmbeddedResource.ReadInt32(29768)

            Dim key As String = keyList(index)
            Dim value As String = valueList(index)
            code = ""

            ' When the code tree is too short for this position, code stays empty and the state is
            ' overwritten, which avoids an out-of-range index.
            If (codeList.Count - EmbeddedResource.ReadInt32(29772)) >= index Then
                code = codeList(index)
            Else
                state = EmbeddedResource.ReadInt32(29776)
            End If

            Dim detail As String = ""
            If (detailList.Count - EmbeddedResource.ReadInt32(29780)) >= index Then
                detail = detailList(index)
            Else
                ' This runs after the code check, so a short detail tree decides the final state
                ' even when the code tree was short too.
                state = EmbeddedResource.ReadInt32(29784)
            End If

            Dim localization As New LocalizationValue
            ' Only entries whose state equals the stored value get a populated localization; all
            ' others carry a default LocalizationValue.
            If state = EmbeddedResource.ReadInt32(29788) Then
                localization = New LocalizationValue(value, code, detail, language, languageList, defaultLanguage)
            End If

            ' A duplicate key does not raise; the later position overwrites the earlier entry.
            If Not result.ContainsKey(key) Then
                result.Add(key, PFDataValue.Create(state, localization))
            Else
                result(key) = PFDataValue.Create(state, localization)
            End If
        Next

        Return result
    End Function

End Class
