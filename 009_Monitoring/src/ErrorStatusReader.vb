' Reads three numeric status values from a device over SNMP, turns each into a list of condition
' names, and stores the non-empty lists in the inherited ResultCache under three separate keys.
' The nested formatter parses a value as an integer. It names each ScanErrorTable bit whose masked
' value exceeds an embedded threshold and joins the names with a separator from the string table.
' All three queries run before anything is stored, so an exception from any of them leaves all of
' this reader's entries out of the cache.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Friend Class ErrorStatusReader
    Inherits SnmpScanner

    Public Sub New(ByVal ipAddress As String, ByVal community As String, ByVal timeout As Integer, ByRef snmp As ISnmpClient)
        MyBase.New(snmp)

        Try
            Dim _scanError As String = ScanErrorFormatter.FormatScanErrors(snmp.GetMIBValue(ipAddress, StringTable.ReadString(100300), community, timeout, EmbeddedResource.ReadInt32(30400) <> 0, EmbeddedResource.ReadInt32(30404) <> 0, EmbeddedResource.ReadInt32(30408) <> 0, EmbeddedResource.ReadInt32(30412) <> 0))
            Dim _scanError2 As String = ScanErrorFormatter.FormatScanErrors(snmp.GetMIBValue(ipAddress, StringTable.ReadString(100361), community, timeout, EmbeddedResource.ReadInt32(30416) <> 0, EmbeddedResource.ReadInt32(30420) <> 0, EmbeddedResource.ReadInt32(30424) <> 0, EmbeddedResource.ReadInt32(30428) <> 0))
            Dim _scanError3 As String = ScanErrorFormatter.FormatScanErrors(snmp.GetMIBValue(ipAddress, StringTable.ReadString(100422), community, timeout, EmbeddedResource.ReadInt32(30432) <> 0, EmbeddedResource.ReadInt32(30436) <> 0, EmbeddedResource.ReadInt32(30440) <> 0, EmbeddedResource.ReadInt32(30444) <> 0))
            If Not String.IsNullOrEmpty(_scanError) Then
                Select Case _scanError
                    Case Else
                        ResultCache.Add(StringTable.ReadString(21915), _scanError)
                End Select
            End If
            If Not String.IsNullOrEmpty(_scanError2) Then ResultCache.Add(StringTable.ReadString(21991), _scanError2)
            If Not String.IsNullOrEmpty(_scanError3) Then ResultCache.Add(StringTable.ReadString(47912), _scanError3)
        Catch ex As Exception

        End Try
    End Sub

    Private Class ScanErrorFormatter
        ''' <summary>
        ''' Each member is a single bit, so one reported value can carry several conditions. Names
        ''' come out in ascending value order, as GetValues sorts them.
        ''' </summary>
        Public Enum ScanErrorTable
            errorPaperOnContactGlass = 1
            errorADFLiftUp = 2
            errorADFJam = 4
            errorADFCoverOpen = 8
            errorOther = 16
            errorUserMaintenance = 32
            errorServiceCall = 64
            errorPowerOff = 128
            alertOccupied = 256
            alertOther = 512
        End Enum

        Public Enum ScanStatusFlags
            PaperOnContactGlass = 1
            ADFLiftUp = 2
            ADFCoverOpen = 8
            OtherError = 16
            UserMaintenance = 32
            ServiceCall = 64
            PowerOff = 128
            AlertOccupied = 256
            AlertOther = 512
            Reserved1024 = &H400
            Reserved2048 = &H800
        End Enum

        Public Enum ScanStatusFlagsExtended
            PaperOnContactGlass = 1
            ADFLiftUp = 2
            ADFCoverOpen = 8
            OtherError = 16
            UserMaintenance = 32
            ServiceCall = 64
            PowerOff = 128
            AlertOccupied = 256
            AlertOther = 512
            Reserved1024 = &H400
            Reserved2048 = &H800
            Reserved4096 = &H1000
            Reserved8192 = &H2000
        End Enum

        Public Shared Function FormatScanErrors(ByVal value As String) As String
            Dim errorValue As Integer
            ' Non-numeric, empty or null text fails TryParse and yields an empty string, which the
            ' constructor then skips.
            If Integer.TryParse(value, errorValue) Then
                Return GetFlagNames(errorValue, GetType(ScanErrorTable))
            Else
                Return ""
            End If
        End Function

        Private Shared Function GetFlagNames(ByVal value As Integer, ByVal enumType As Type) As String
            Dim result As String = ""
            Try
                For Each v As Integer In [Enum].GetValues(enumType)
                    ' Example: for 12 the masked values are 4 for errorADFJam, 8 for
                    ' errorADFCoverOpen and 0 for the rest. Those two names, each followed by the
                    ' separator, are appended when 4 and 8 exceed the threshold, and the other
                    ' names only if 0 does.
                    If (value And v) > EmbeddedResource.ReadInt32(35128) Then result &= [Enum].GetName(enumType, v) & StringTable.ReadString(50050)
                Next
                ' TrimEnd drops trailing characters found anywhere in the separator, rather than
                ' the separator as a whole string, then Trim strips surrounding whitespace.
                Return result.TrimEnd(StringTable.ReadString(50050).ToCharArray()).Trim()
            Catch ex As Exception

            End Try
            ' Reached only after an exception, returning the names gathered so far without
            ' trimming.
            Return result
        End Function
    End Class
End Class
