' Finds which entry of a fixed lookup table appears in a text, and reports that entry's number and
' description. A shared constructor fills one table before any instance exists, and every instance
' uses that same table. Each new instance scans its input once and stores the matched key in
' ParsedValue. GetCodeNumber and GetDescription then look that key up, and fall back to fixed
' results when it is empty or unknown. The getters read ParsedValue each time they are called, so
' they answer for its current value, even if it was reassigned after construction.
Option Explicit On
Option Strict On
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Friend Class CodeParser

    ''' <summary>
    ''' Runs FindKey once on the input. Nothing, empty or unmatched input leaves ParsedValue as an
    ''' empty string rather than Nothing.
    ''' </summary>
    Public Sub New(ByVal inputText As String)
        ParsedValue = ""
        ParsedValue = FindKey(inputText)
    End Sub

    ''' <summary>
    ''' The setter is public, so callers can store any string here, including one that is not a
    ''' table key. The two getters treat that case differently.
    ''' </summary>
    Public Property ParsedValue As String

#Region "Declarations"
    'Dictionary to store the values of Arizona Counties
    Private Shared Property CodeDictionary As Dictionary(Of String, CodeEntry)

#End Region

#Region "Get Value"

    ''' <summary>
    ''' Returns the corresponding County Code.
    ''' </summary>
    ''' <returns>County Code</returns>
    Public Function GetCodeNumber() As String
        Dim result As String

        ' Both Nothing and "" give an empty result, and the dictionary is not consulted.
        If String.IsNullOrEmpty(ParsedValue) Then
            result = String.Empty
        ElseIf CodeDictionary.ContainsKey(ParsedValue) Then
            ' Any value FindKey stored is a key of the table, so this branch is the normal path
            ' after construction. The entry's CodeNumber is returned in its string form.
            result = CodeDictionary.Item(ParsedValue).CodeNumber.ToString()
        Else
            ' This branch is reached only when ParsedValue was assigned from outside to a non-key.
            ' The result is empty, the same as for no match at all.
            result = String.Empty
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the Meaning to the Drop Down Value.
    ''' </summary>
    ''' <returns>Drop Down Meaning</returns>
    Public Function GetDescription() As String
        Dim result As String

        ' An empty ParsedValue, meaning nothing was found in the input, gives an empty
        ' description.
        If String.IsNullOrEmpty(ParsedValue) Then
            result = String.Empty
        ElseIf CodeDictionary.ContainsKey(ParsedValue) Then
            ' For a key found by FindKey, this returns the stored description text.
            result = CodeDictionary.Item(ParsedValue).Description
        Else
            ' A non-empty value that is not a key gives the marker text "Error Flag" instead of an
            ' empty string. For such a value GetCodeNumber returns "" while this returns the
            ' marker, so callers can tell it apart from no match only through this method.
            result = "Error Flag"
        End If

        Return result
    End Function

#End Region

#Region "Class Methods"

    ''' <summary>
    ''' Initializes the Dictionary
    ''' </summary>
    Shared Sub New()
        ' Entries are collected in a local dictionary and handed to CodeDictionary only at the
        ' end. The shared property is therefore set once, after every AddEntry call has run.
        Dim codes As New Dictionary(Of String, CodeEntry)

        ' Each of the 67 calls adds one entry built from two strings read from StringTable and one
        ' Int32 read from EmbeddedResource. The resource offsets rise by four per call, from 31864
        ' to 32128 ((32128 - 31864) / 4 + 1 = 67). Any exception thrown here escapes the type
        ' initializer, and the class then fails with TypeInitializationException on every later
        ' use.
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(105193), StringTable.ReadString(105204), EmbeddedResource.ReadInt32(31864))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(105301), StringTable.ReadString(105312), EmbeddedResource.ReadInt32(31868))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(105399), StringTable.ReadString(105410), EmbeddedResource.ReadInt32(31872))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(105451), StringTable.ReadString(105462), EmbeddedResource.ReadInt32(31876))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(105521), StringTable.ReadString(105532), EmbeddedResource.ReadInt32(31880))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(105577), StringTable.ReadString(105588), EmbeddedResource.ReadInt32(31884))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(105635), StringTable.ReadString(105646), EmbeddedResource.ReadInt32(31888))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(105697), StringTable.ReadString(105708), EmbeddedResource.ReadInt32(31892))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(105759), StringTable.ReadString(105770), EmbeddedResource.ReadInt32(31896))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(105857), StringTable.ReadString(105868), EmbeddedResource.ReadInt32(31900))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(105937), StringTable.ReadString(105948), EmbeddedResource.ReadInt32(31904))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(106003), StringTable.ReadString(106014), EmbeddedResource.ReadInt32(31908))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(106069), StringTable.ReadString(106080), EmbeddedResource.ReadInt32(31912))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(106149), StringTable.ReadString(106160), EmbeddedResource.ReadInt32(31916))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(106201), StringTable.ReadString(106212), EmbeddedResource.ReadInt32(31920))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(106277), StringTable.ReadString(106288), EmbeddedResource.ReadInt32(31924))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(106353), StringTable.ReadString(106364), EmbeddedResource.ReadInt32(31928))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(106419), StringTable.ReadString(106430), EmbeddedResource.ReadInt32(31932))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(106481), StringTable.ReadString(106492), EmbeddedResource.ReadInt32(31936))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(106567), StringTable.ReadString(106578), EmbeddedResource.ReadInt32(31940))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(106633), StringTable.ReadString(106644), EmbeddedResource.ReadInt32(31944))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(106695), StringTable.ReadString(106706), EmbeddedResource.ReadInt32(31948))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(106757), StringTable.ReadString(106768), EmbeddedResource.ReadInt32(31952))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(106819), StringTable.ReadString(106830), EmbeddedResource.ReadInt32(31956))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(106897), StringTable.ReadString(106908), EmbeddedResource.ReadInt32(31960))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(106963), StringTable.ReadString(106974), EmbeddedResource.ReadInt32(31964))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(107037), StringTable.ReadString(107048), EmbeddedResource.ReadInt32(31968))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(107111), StringTable.ReadString(107122), EmbeddedResource.ReadInt32(31972))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(107181), StringTable.ReadString(107192), EmbeddedResource.ReadInt32(31976))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(107251), StringTable.ReadString(107262), EmbeddedResource.ReadInt32(31980))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(107321), StringTable.ReadString(107332), EmbeddedResource.ReadInt32(31984))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(107391), StringTable.ReadString(107402), EmbeddedResource.ReadInt32(31988))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(107447), StringTable.ReadString(107458), EmbeddedResource.ReadInt32(31992))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(107513), StringTable.ReadString(107524), EmbeddedResource.ReadInt32(31996))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(107601), StringTable.ReadString(107612), EmbeddedResource.ReadInt32(32000))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(107655), StringTable.ReadString(107666), EmbeddedResource.ReadInt32(32004))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(107731), StringTable.ReadString(107742), EmbeddedResource.ReadInt32(32008))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(107787), StringTable.ReadString(107798), EmbeddedResource.ReadInt32(32012))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(107895), StringTable.ReadString(107906), EmbeddedResource.ReadInt32(32016))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(107953), StringTable.ReadString(107964), EmbeddedResource.ReadInt32(32020))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(107991), StringTable.ReadString(108002), EmbeddedResource.ReadInt32(32024))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(108063), StringTable.ReadString(108068), EmbeddedResource.ReadInt32(32028))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(108127), StringTable.ReadString(108138), EmbeddedResource.ReadInt32(32032))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(108169), StringTable.ReadString(108180), EmbeddedResource.ReadInt32(32036))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(108235), StringTable.ReadString(108246), EmbeddedResource.ReadInt32(32040))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(108339), StringTable.ReadString(108350), EmbeddedResource.ReadInt32(32044))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(108429), StringTable.ReadString(108440), EmbeddedResource.ReadInt32(32048))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(108555), StringTable.ReadString(108566), EmbeddedResource.ReadInt32(32052))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(108643), StringTable.ReadString(108654), EmbeddedResource.ReadInt32(32056))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(108723), StringTable.ReadString(108734), EmbeddedResource.ReadInt32(32060))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(108847), StringTable.ReadString(108858), EmbeddedResource.ReadInt32(32064))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(108947), StringTable.ReadString(108958), EmbeddedResource.ReadInt32(32068))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(109001), StringTable.ReadString(109012), EmbeddedResource.ReadInt32(32072))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(109075), StringTable.ReadString(109086), EmbeddedResource.ReadInt32(32076))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(109147), StringTable.ReadString(109158), EmbeddedResource.ReadInt32(32080))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(109221), StringTable.ReadString(109232), EmbeddedResource.ReadInt32(32084))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(109293), StringTable.ReadString(109304), EmbeddedResource.ReadInt32(32088))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(109381), StringTable.ReadString(109392), EmbeddedResource.ReadInt32(32092))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(109453), StringTable.ReadString(109464), EmbeddedResource.ReadInt32(32096))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(109543), StringTable.ReadString(109554), EmbeddedResource.ReadInt32(32100))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(109637), StringTable.ReadString(109642), EmbeddedResource.ReadInt32(32104))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(109681), StringTable.ReadString(109688), EmbeddedResource.ReadInt32(32108))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(109751), StringTable.ReadString(109758), EmbeddedResource.ReadInt32(32112))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(109821), StringTable.ReadString(109828), EmbeddedResource.ReadInt32(32116))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(109889), StringTable.ReadString(109894), EmbeddedResource.ReadInt32(32120))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(109965), StringTable.ReadString(109970), EmbeddedResource.ReadInt32(32124))
        DictionaryHelper.AddEntry(codes, StringTable.ReadString(110043), StringTable.ReadString(110048), EmbeddedResource.ReadInt32(32128))
        ' From this point all instances share this one table, and nothing in the class adds to it
        ' or removes from it afterwards.
        CodeDictionary = codes
    End Sub

    ''' <summary>
    ''' Searches the Value in the Dictionary.
    ''' </summary>
    ''' <param name="inputText">Key</param>
    ''' <returns>Code of key</returns>
    Private Shared Function FindKey(inputText As String) As String
        ' result is left unset here and stays Nothing until a key matches. The check further down
        ' turns that Nothing into an empty string.
        Dim result As String

        ' An empty or Nothing input skips the scan entirely, so no regex is ever run against it.
        If String.IsNullOrEmpty(inputText) Then         'INITIAL CHECK
            result = String.Empty
        Else
            ' Keys are tried in the order the dictionary enumerates them, and the first hit ends
            ' the loop. If several keys appear in the text, only one of them is reported. Each
            ' call costs one regex match per key until a hit, up to 67 matches when nothing
            ' matches.
            For Each key As String In CodeDictionary.Keys
                ' The VB literal "\\" holds two backslashes, which the regex engine reads as one
                ' literal backslash. A key therefore matches only when it stands directly between
                ' backslashes, and matching is case-sensitive. Example: for key ABC the pattern is
                ' \\ABC\\, which matches "C:\data\ABC\log" but not "ABC", "\ABC.txt" or "\abc\".
                If Regex.IsMatch(inputText, "\\" + key + "\\") Then
                    result = key
                    Exit For
                End If
            Next

            ' When no key matched, result is still Nothing. Replacing it with String.Empty means
            ' the constructor always stores a string, and the getters take their empty-value
            ' branches.
            If String.IsNullOrEmpty(result) Then
                result = String.Empty
            End If
        End If

        ' The result is either a key of CodeDictionary or an empty string, never any other value.
        Return result
    End Function

#End Region

End Class
