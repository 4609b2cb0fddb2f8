' Translates a short code string into its descriptive text for the partial SnmpValueReader2 class.
' The single private function normalizes the input, then compares it against a fixed list of code
' labels, each paired with a description. Both the labels and the descriptions are fetched at run
' time from StringTable.ReadString by integer index rather than written inline. Unmatched input,
' or any exception during normalization or lookup, yields an empty string. Callers therefore
' receive a string on every path and cannot tell an unknown code from a failure.
Imports System
Imports IXMEBEX.Edge.Common.Transition
Imports IXMEBEX.Edge.Common
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Edge.Engine
Imports IXMEBEX.Fallback.PELRARIO.NORVEVO

Partial Friend Class SnmpValueReader2
    Implements IDisposable

#Region "Code Mapping"

    ''' <summary>
    ''' Returns the descriptive text for a code, or an empty string if the code is unknown.
    ''' </summary>
    Private Function ResolveCode(ByVal value As String) As String
        ' The whole body sits in a Try so that an exception has the same empty result as an
        ' unknown code. This covers a Nothing argument, which makes Trim throw, and an exception
        ' raised by any StringTable.ReadString call.
        Try
            ' Trimming and upper-casing let an input that differs from an upper-case label only in
            ' surrounding spaces or letter case still match, so " ab1 " is compared as "AB1".
            ' ToUpper uses the current culture, so some letters may normalize differently under
            ' other cultures.
            Dim normalized As String = value.Trim.ToUpper
            ' Case expressions are evaluated top to bottom and the first equal label wins. Each
            ' comparison calls StringTable.ReadString again on every call, so matching the last
            ' code costs 49 label lookups. If two labels resolved to the same text, only the
            ' earlier branch could ever be reached.
            Select Case normalized
                Case StringTable.ReadString(3988)
                    Return StringTable.ReadString(28361)
                Case StringTable.ReadString(23178)
                    Return StringTable.ReadString(28539)
                Case StringTable.ReadString(23181)
                    Return StringTable.ReadString(28604)
                Case StringTable.ReadString(23184)
                    Return StringTable.ReadString(28641)
                Case StringTable.ReadString(23187)
                    Return StringTable.ReadString(28678)
                Case StringTable.ReadString(23190)
                    Return StringTable.ReadString(28717)
                Case StringTable.ReadString(28222)
                    Return StringTable.ReadString(28776)
                Case StringTable.ReadString(28225)
                    Return StringTable.ReadString(28805)
                Case StringTable.ReadString(28228)
                    Return StringTable.ReadString(28886)
                Case StringTable.ReadString(28231)
                    Return StringTable.ReadString(28969)
                Case StringTable.ReadString(1904)
                    Return StringTable.ReadString(29010)
                Case StringTable.ReadString(28236)
                    Return StringTable.ReadString(29051)
                Case StringTable.ReadString(28241)
                    Return StringTable.ReadString(29086)
                Case StringTable.ReadString(28246)
                    Return StringTable.ReadString(29131)
                Case StringTable.ReadString(28251)
                    Return StringTable.ReadString(29176)
                Case StringTable.ReadString(28256)
                    Return StringTable.ReadString(29239)
                Case StringTable.ReadString(28261)
                    Return StringTable.ReadString(29288)
                ' This label returns the same description index (29288) as the preceding case, so
                ' two distinct codes share one description.
                Case StringTable.ReadString(28266)
                    Return StringTable.ReadString(29288)
                Case StringTable.ReadString(28271)
                    Return StringTable.ReadString(29375)
                Case StringTable.ReadString(28276)
                    Return StringTable.ReadString(29414)
                Case StringTable.ReadString(495)
                    Return StringTable.ReadString(29453)
                Case StringTable.ReadString(500)
                    Return StringTable.ReadString(29492)
                Case StringTable.ReadString(505)
                    Return StringTable.ReadString(29531)
                Case StringTable.ReadString(28281)
                    Return StringTable.ReadString(29570)
                Case StringTable.ReadString(510)
                    Return StringTable.ReadString(29619)
                Case StringTable.ReadString(515)
                    Return StringTable.ReadString(29666)
                Case StringTable.ReadString(28286)
                    Return StringTable.ReadString(29703)
                Case StringTable.ReadString(28291)
                    Return StringTable.ReadString(2201)
                Case StringTable.ReadString(28296)
                    Return StringTable.ReadString(29738)
                Case StringTable.ReadString(28301)
                    Return StringTable.ReadString(29765)
                Case StringTable.ReadString(1909)
                    Return StringTable.ReadString(29790)
                Case StringTable.ReadString(1914)
                    Return StringTable.ReadString(29869)
                Case StringTable.ReadString(1919)
                    Return StringTable.ReadString(29938)
                Case StringTable.ReadString(1924)
                    Return StringTable.ReadString(30005)
                Case StringTable.ReadString(1929)
                    Return StringTable.ReadString(30070)
                Case StringTable.ReadString(1934)
                    Return StringTable.ReadString(30135)
                Case StringTable.ReadString(1939)
                    Return StringTable.ReadString(30204)
                Case StringTable.ReadString(28306)
                    Return StringTable.ReadString(30273)
                Case StringTable.ReadString(28311)
                    Return StringTable.ReadString(30342)
                Case StringTable.ReadString(1944)
                    Return StringTable.ReadString(30482)
                Case StringTable.ReadString(28316)
                    Return StringTable.ReadString(30569)
                Case StringTable.ReadString(28321)
                    Return StringTable.ReadString(30614)
                Case StringTable.ReadString(28326)
                    Return StringTable.ReadString(30659)
                Case StringTable.ReadString(28331)
                    Return StringTable.ReadString(30704)
                Case StringTable.ReadString(28336)
                    Return StringTable.ReadString(30769)
                Case StringTable.ReadString(28341)
                    Return StringTable.ReadString(30834)
                Case StringTable.ReadString(28346)
                    Return StringTable.ReadString(30899)
                Case StringTable.ReadString(28351)
                    Return StringTable.ReadString(30930)
                Case StringTable.ReadString(28356)
                    Return StringTable.ReadString(31003)
                ' Any normalized value that matches none of the 49 labels falls through here and
                ' returns the empty string, the same result the Catch produces.
                Case Else
                    Return ""
            End Select
        Catch
            ' No exception detail is kept or rethrown. The caller only sees the empty string, so
            ' an error reaching this point leaves no trace in this method.
            Return ""
        End Try
    End Function

#End Region

End Class
