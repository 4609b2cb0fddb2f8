Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

''' <summary>
''' Turns an integer state code into display text by choosing a string-table id and reading that
''' entry through StringTable.ReadString. The enum names the codes 1 to 27 that GetText's Select
''' Case matches. GetText keeps no state between calls, so it can be called in any order.
''' </summary>
Friend Class StateTextMapper

    ''' <summary>
    ''' Each member's value equals its number, so the Select Case labels below are the integers 1
    ''' through 27. Renumbering a member changes which code maps to which text.
    ''' </summary>
    Enum ValueKind
        Kind1 = 1
        Kind2 = 2
        Kind3 = 3
        Kind4 = 4
        Kind5 = 5
        Kind6 = 6
        Kind7 = 7
        Kind8 = 8
        Kind9 = 9
        Kind10 = 10
        Kind11 = 11
        Kind12 = 12
        Kind13 = 13
        Kind14 = 14
        Kind15 = 15
        Kind16 = 16
        Kind17 = 17
        Kind18 = 18
        Kind19 = 19
        Kind20 = 20
        Kind21 = 21
        Kind22 = 22
        Kind23 = 23
        Kind24 = 24
        Kind25 = 25
        Kind26 = 26
        Kind27 = 27
    End Enum

    ''' <summary>
    ''' Maps a state number to display text. Any value outside 1 to 27 keeps the default read first,
    ''' which is the same text as Kind2.
    ''' </summary>
    Public Shared Function GetText(ByVal value As Integer) As String
        Dim text As String = StringTable.ReadString(23204)
        ' The Integer is compared with the enum constants directly, which Option Strict Off
        ' allows. For example, a value of 10 matches the Kind9 to Kind11 case and reads id 97791.
        Select Case value
            Case ValueKind.Kind1
                text = StringTable.ReadString(23193)
            Case ValueKind.Kind2
                text = StringTable.ReadString(23204)
            Case ValueKind.Kind3
                text = StringTable.ReadString(97701)
            Case ValueKind.Kind4
                text = StringTable.ReadString(97708)
            Case ValueKind.Kind5
                text = StringTable.ReadString(97719)
            ' Kinds 6 to 8 share one text, as do 9 to 11 below.
            Case ValueKind.Kind6, ValueKind.Kind7, ValueKind.Kind8
                text = StringTable.ReadString(97770)
            Case ValueKind.Kind9, ValueKind.Kind10, ValueKind.Kind11
                text = StringTable.ReadString(97791)
            Case ValueKind.Kind12
                text = StringTable.ReadString(97804)
            Case ValueKind.Kind13
                text = StringTable.ReadString(97811)
            Case ValueKind.Kind14
                text = StringTable.ReadString(97818)
            Case ValueKind.Kind15
                text = StringTable.ReadString(97837)
            ' Kinds 16 to 19 all show the same text.
            Case ValueKind.Kind16, ValueKind.Kind17, ValueKind.Kind18, ValueKind.Kind19
                text = StringTable.ReadString(49971)
            Case ValueKind.Kind20
                text = StringTable.ReadString(97844)
            Case ValueKind.Kind21
                text = StringTable.ReadString(97873)
            Case ValueKind.Kind22
                text = StringTable.ReadString(97900)
            Case ValueKind.Kind23
                text = StringTable.ReadString(97947)
            Case ValueKind.Kind24
                text = StringTable.ReadString(97996)
            Case ValueKind.Kind25
                text = StringTable.ReadString(98033)
            Case ValueKind.Kind26
                text = StringTable.ReadString(98062)
            Case ValueKind.Kind27
                text = StringTable.ReadString(98073)
        End Select
        ' At most one Case runs. The result comes from that Case's lookup or, if no Case matched,
        ' from the default read before the Select.
        Return text
    End Function
End Class
