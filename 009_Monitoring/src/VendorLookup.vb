Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Friend Class VendorLookup
    ''' <summary>
    ''' Returns the key whose code list matches vendorText. It returns an empty string when the text
    ''' is empty, when nothing matches, or when any step throws.
    ''' </summary>
    Public Shared Function FindVendorKey(vendorText As String, includeAtm As Boolean) As String
        If String.IsNullOrEmpty(vendorText) Then Return ""
        Try
            Dim vendorCodes As New Dictionary(Of String, List(Of String))()
            ' Each key is also the first entry of its own list, so text equal to a key matches
            ' that key.
            vendorCodes.Add(StringTable.ReadString(1856), New List(Of String)({StringTable.ReadString(1856), StringTable.ReadString(98094), StringTable.ReadString(98103), StringTable.ReadString(98114), StringTable.ReadString(98133), StringTable.ReadString(98168), StringTable.ReadString(98183), StringTable.ReadString(98196), StringTable.ReadString(98207), StringTable.ReadString(98218)}))
            ' The three extra vendors are only considered when includeAtm is True. Without it,
            ' only the first key can be returned.
            If includeAtm Then
                vendorCodes.Add(StringTable.ReadString(1867), New List(Of String)({StringTable.ReadString(1867), StringTable.ReadString(98227), StringTable.ReadString(98260), StringTable.ReadString(98271), StringTable.ReadString(98280)}))
                vendorCodes.Add(StringTable.ReadString(1876), New List(Of String)({StringTable.ReadString(1876), StringTable.ReadString(98291)}))
                vendorCodes.Add(StringTable.ReadString(1891), New List(Of String)({StringTable.ReadString(1891), StringTable.ReadString(98330), StringTable.ReadString(98341), StringTable.ReadString(98354), StringTable.ReadString(98391), StringTable.ReadString(98400), StringTable.ReadString(98409), StringTable.ReadString(98426), StringTable.ReadString(98439)}))
            End If

            ' The first key that matches wins, so a code listed under two keys resolves to
            ' whichever key is reached first.
            For Each kvp In vendorCodes
                ' This is a whole-text match. The input is uppercased but list entries are
                ' compared as stored, so the match is case-sensitive against the list.
                If kvp.Value.Contains(vendorText.ToUpper()) Then Return kvp.Key

                For Each str As String In kvp.Value
                    ' Create a list for splitted data
                    Dim ATMSubStrings As List(Of String) = vendorText.ToUpper().Split({"-"c}).ToList()
                    If ATMSubStrings IsNot Nothing Then
                        ' Part matching only applies to text with at least five dash-separated
                        ' parts. "A-B-C-D-E" qualifies and "A-B-C-D" does not. A part must equal a
                        ' code exactly.
                        If ATMSubStrings.Count > 4 AndAlso ATMSubStrings.Contains(str) Then Return kvp.Key

                    End If
                Next
            Next
        Catch ex As Exception

        End Try
        ' This is also reached after a swallowed exception, such as Dictionary.Add throwing when
        ' two keys read the same.
        Return ""
    End Function


    ''' <summary>
    ''' Deze methode init de juiste waarde voor de state. <br></br>
    ''' </summary>
    ''' <param name="state"></param>
    ''' <param name="value"></param>
    ''' <param name="index"></param>
    ''' <param name="includeAtm"></param>
    ''' <returns></returns>
    Public Shared Function FormatColumn(state As String, value As String, index As Integer, includeAtm As Boolean) As String
        Dim s_arr As String() = New String() {StringTable.ReadString(1856), StringTable.ReadString(1867), StringTable.ReadString(1876), StringTable.ReadString(1891)}
        ' These are the same four keys as s_arr, with the first one moved to the end.
        Dim s_atm As String() = New String() {StringTable.ReadString(1867), StringTable.ReadString(1876), StringTable.ReadString(1891), StringTable.ReadString(1856)}
        Dim s_val As String = String.Empty

        If index > 0 And index <= 3 And includeAtm Then
            s_val = If(state = StringTable.ReadString(4557), s_atm(index),
                   s_arr(index))
        ElseIf index = 0 And includeAtm Then
            ' With includeAtm, index 0 always yields the first vendor key, whatever state and
            ' value hold.
            s_val = StringTable.ReadString(1856)
        Else
            ' Without includeAtm the index is ignored. Null or empty gives an empty string, and
            ' any other value gets the text replacement.
            If String.IsNullOrEmpty(value) Then
                s_val = ""
            Else
                s_val = value.Replace(StringTable.ReadString(4647), StringTable.ReadString(77))
            End If
        End If

        Return s_val
    End Function


    ''' <summary>
    ''' Gets value that tells if there are allowed errors to ignore
    ''' </summary>
    '''<param name="code"></param>
    ''' <param name="includeLinkFaults"></param>
    ''' <returns></returns>
    Public Shared Function IsKnownCode(code As Integer, Optional includeLinkFaults As Boolean = True) As Boolean
        Dim ErrorList = New List(Of Integer)
        With ErrorList
            ' Codes 50 and 51 only count as known when includeLinkFaults is True. Codes 52 to 55
            ' and 500 to 502 always do.
            If includeLinkFaults Then
                Select Case code
                    ' Port Connection/Link
                    Case 0
                    Case 1
                End Select
                .Add(50) ' Port Connection cable fault
                .Add(51) ' Port Connection autoneg fault
            End If
            .Add(52) ' Port connection disabled
            .Add(53) ' Port connection Not connected
            .Add(54) ' Port connection powerdown
            .Add(55) ' Port connection unknown
            .Add(500) ' Regular Ethernet port
            .Add(501) ' Management Ethernet port
            .Add(502) ' Trunk Ethernet port
        End With
        Return ErrorList.Contains(code)
    End Function

    ''' <summary>
    ''' Checks the error codes and determines a summary error code 0-3.
    ''' </summary>
    ''' <param name="codes"></param>
    ''' <returns></returns>
    Public Shared Function CountKnownCodes(codes As List(Of String),
                                           Optional includeLinkFaults As Boolean = True) As Integer
        Dim ErrorCode As Integer = 0
        ' A null list throws, and an empty list returns 0.
        For Each e In codes
            Dim [eNum] As Integer
            ' Entries that are not integers are skipped rather than failing the count.
            If Integer.TryParse(e, [eNum]) Then
                Select Case [eNum]
                    Case Else
                        ' Every known entry counts, duplicates included: {"50","x","500","50"}
                        ' gives 3, or 1 when includeLinkFaults is False.
                        If IsKnownCode([eNum], includeLinkFaults) Then ErrorCode += 1
                End Select
            End If
        Next
        Return ErrorCode
    End Function

    ''' <summary>
    ''' Checks state or atm device or othwr text in errormsg
    ''' used to force the fault state either on ok or not ok state
    ''' </summary>
    ''' <param name="state"></param>
    ''' <param name="walker"></param>
    ''' <param name="errorMessage"></param>
    ''' <returns></returns>
    Public Shared Function IsExcludedModel(state As String, walker As SnmpWalker, errorMessage As String) As Boolean
        ' OrElse stops at the first True test, so walker and errorMessage are only read when
        ' earlier tests fail, and a null state throws at once. State is trimmed and uppercased
        ' before an exact compare.
        If state.Trim().ToUpper() = StringTable.ReadString(18822) OrElse walker.Entries.Contains(StringTable.ReadString(98446)) OrElse errorMessage.ToUpper().Contains(StringTable.ReadString(62897)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Checks state or atm device or othwr text in errormsg
    ''' used to force the fault state either on ok or not ok state
    ''' </summary>
    ''' <param name="errorMessage"></param>
    ''' <returns></returns>
    Public Shared Function ContainsKeyword(errorMessage As String) As Boolean
        Dim alloweds As New List(Of String)
        alloweds.Add(StringTable.ReadString(98457))
        alloweds.Add(StringTable.ReadString(67678))
        alloweds.Add(StringTable.ReadString(67709))
        alloweds.Add(StringTable.ReadString(67738))
        alloweds.Add(StringTable.ReadString(98488))
        alloweds.Add(StringTable.ReadString(98519))
        For Each allowed As String In alloweds
            ' Both sides are uppercased, so the substring match ignores case. A null errorMessage
            ' throws.
            If errorMessage.ToUpper().Contains(allowed.ToUpper()) Then Return True
        Next
        Return False
    End Function

End Class
