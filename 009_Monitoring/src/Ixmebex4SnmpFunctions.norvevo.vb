''' <summary>
''' Reads one value and stores it only when the device returns a non-empty string. Any exception is
''' swallowed, so a failed read leaves no entry and does not stop the caller.
''' </summary>
Friend Class SingleValueReader
    Inherits SnmpScanner

    Public Sub New(ByVal address As String, ByVal community As String, ByVal port As Integer, ByRef client As ISnmpClient)
        MyBase.New(client)
        Try
            Dim value As String = client.GetMIBValue(address, StringTable.ReadString(101052), community, port, EmbeddedResource.ReadInt32(30640) <> 0, EmbeddedResource.ReadInt32(30644) <> 0, EmbeddedResource.ReadInt32(30648) <> 0, EmbeddedResource.ReadInt32(30652) <> 0)

            If Not String.IsNullOrEmpty(value) Then
                ResultCache.Add(StringTable.ReadString(101113), value)
            End If
        Catch ex As Exception
            'unhandled Exception in fxTestPrinterSupplesNORVEVO
        End Try
    End Sub
End Class

'Old FXTestPrinterSuppliesNORVEVO
''' <summary>
''' Reads three SNMP tables and pairs their values by position. The first table decides whether an
''' entry is kept, the third (upper-cased) becomes the label, and the second is the stored value.
''' Pairing by position assumes all three walks return their rows in the same order.
''' </summary>
Friend Class SnmpTableReader2
    Inherits SnmpScanner

    Dim _address As String
    Dim _community As String
    Dim _port As Integer

    Public Sub New(ByVal address As String, ByVal community As String, ByVal port As Integer, ByRef client As ISnmpClient)
        MyBase.New(client)
        _address = address
        _community = community
        _port = port

        '*1.3.6.1.2.1.43.7.1.1.2
        'prtMarkerSupplies Description
        '*1.3.6.1.2.1.43.8.2.1.5
        'prtMarkerSuppliesDescription
        'new methodology 7/18/2012
        Dim dtPrtMarkerSuppliesDescriptionVals As List(Of String) = Me.GetSuppliesValues(client.SNMP_GetAllTreeValues(address, StringTable.ReadString(101136), community, port, EmbeddedResource.ReadInt32(30672) <> 0, EmbeddedResource.ReadInt32(30676) <> 0))
        ' Each list is empty when its walk returns Nothing, has too few entries or fails; see
        ' GetSuppliesValues.
        Dim WorkingArray As List(Of String) = Me.GetSuppliesValues(client.SNMP_GetAllTreeValues(address, StringTable.ReadString(101199), community, port, EmbeddedResource.ReadInt32(30680) <> 0, EmbeddedResource.ReadInt32(30684) <> 0))

        '*1.3.6.1.2.1.43.7.1.1.3 prtMarkerSuppliesIndex
        '*1.3.6.1.2.1.43.7.1.1.4 prtMarkerSuppliesClass
        '*1.3.6.1.2.1.43.7.1.1.5 prtMarkerSuppliesType
        '*(10)other, (11)unknown, (3)toner, (4)wasteToner, (5)ink
        '*(6)inkCartridge, (7)inkRibbon, (8)ribbonWax, (9)developer, (12)drumCartridge, (18)fuserOilWick
        '*(13)solidWaxCartridge, (14)ribbonCartridge, (17)corona, (20)fuserOiler, (21)waterBottle
        'prtMarkerSuppliesType
        '01.03.01.00.01.04.01.00.02.06.01.00.03.05.01.00.04.03.01.00.05.05.01.00.06.05.01.00.10.03.01.00.11.03.01.00.18.03.01.00.20.03.01.00.21.05.01.00
        '01.03.01.00.01.04.01.00.02.06.01.00.03.05.01.00.04.03.01.00.05.05.01.00.06.05.01.00.10.03.01.00.11.03.01.00.18.03.01.00.20.03.01.00.21.05.01.00
        '1.3.6.1.2.1.43.7.1.1.6.1.1
        'prtMarkerSuppliesSupplyUnit [SupInfo]
        '1.3.6.1.2.1.43.7.1.1.7.1.1
        'prtMarkerSuppliesMaxCapacity
        '1.3.6.1.2.1.43.7.1.1.8.1.1
        'prtMarkerSuppliesLevel
        Dim dtPrtMarkerSuppliesTypeVals As List(Of String) = Me.GetSuppliesValues(client.SNMP_GetAllTreeValues(address, StringTable.ReadString(101262), community, port, EmbeddedResource.ReadInt32(30688) <> 0, EmbeddedResource.ReadInt32(30692) <> 0))
        ' Count starts at zero and is the shared position into all three lists.
        Dim Count As Integer
        Try
            For Each strIndex As String In dtPrtMarkerSuppliesDescriptionVals
                Dim parsedIndex As Integer
                If Integer.TryParse(strIndex, parsedIndex) Then
                    ' Convert.ToBoolean is True for any non-zero integer. So only entries whose
                    ' first-table value parses to a non-zero number are stored, and non-numeric
                    ' values are skipped without error.
                    Select Case Convert.ToBoolean(parsedIndex)
                        Case True
                            ' A position past the end of either of the other lists throws. The
                            ' Catch then ends the loop, and entries already added stay in
                            ' ResultCache.
                            If Not (String.IsNullOrEmpty(WorkingArray(Count))) Then Me.ResultCache.Add(dtPrtMarkerSuppliesTypeVals(Count).ToUpper, WorkingArray(Count))
                    End Select
                End If
                ' Count advances on every entry, kept or skipped, so a skipped entry never shifts
                ' the position read from the other two lists.
                Count += EmbeddedResource.ReadInt32(30696)
            Next
        Catch
            'not implemented - FX_Test 2.0
        End Try
    End Sub

    ''' <summary>
    ''' Turns a walk result into a list of its values in the dictionary's enumeration order; keys
    ''' are dropped. Nothing, too few entries or any exception all give an empty list, never
    ''' Nothing.
    ''' </summary>
    Private Function GetSuppliesValues(ByVal values As Dictionary(Of String, String)) As List(Of String)
        Try
            If Not values Is Nothing Then
                Select Case values.Count > EmbeddedResource.ReadInt32(30656)
                    Case True
                        ' The array length is derived from the entry count. If it is too short to
                        ' hold all values from the start index, CopyTo throws and the Catch
                        ' returns an empty list.
                        Dim valueArray(values.Values.Count - EmbeddedResource.ReadInt32(30660) + EmbeddedResource.ReadInt32(30664) - 1) As String
                        values.Values.CopyTo(valueArray, EmbeddedResource.ReadInt32(30668))
                        Return New List(Of String)(valueArray)
                    Case Else
                End Select
            End If
        Catch ex As Exception
        End Try
        Return New List(Of String)
    End Function

End Class

''' <summary>
''' Stores one value read directly, then one entry per row of a paper-type table. Nothing here is
''' wrapped in Try, so an exception from either step leaves the constructor.
''' </summary>
Friend Class PaperTypeReader
    Inherits SnmpScanner

    Dim _address As String
    Dim _community As String
    Dim _port As Integer

    Public Sub New(ByVal address As String, ByVal community As String, ByVal port As Integer, ByRef client As ISnmpClient)
        MyBase.New(client)
        _address = address
        _community = community
        _port = port

        ' Unlike SingleValueReader, the value is stored as returned, even when empty.
        ResultCache.Add(StringTable.ReadString(88), client.GetMIBValue(address, StringTable.ReadString(101409), community, port, EmbeddedResource.ReadInt32(30720) <> 0, EmbeddedResource.ReadInt32(30724) <> 0, EmbeddedResource.ReadInt32(30728) <> 0, EmbeddedResource.ReadInt32(30732) <> 0))

        '     <supInfo.addsupInfo SNMP   oid="1.3.6.1.2.1.43.8.2.1.7.1.1" alias="RISO-Roll3.PaperType" is_missing="Not Available">
        '     <cmd is_script="false">1.3.6.1.2.1.43.8.2.1.7.1.1</cmd>
        '     <else>
        '     <filter reading="1.3.6.1.2.1.43.4.1.LEDGER_FULL_COLOR (1)"/>
        '     <filter reading="1.3.6.1.2.1.43.4.1.LETTER_FULL_COLOR (2)"/>
        '     <filter reading="1.3.6.1.2.1.43.4.1.LEGAL_FULL_COLOR (3)"/>
        '     <filter reading="1.3.6.1.2.1.43.4.1.STATEMENT_FULL_COLOR (4)"/>
        '     <filter reading="1.3.6.1.2.1.43.4.1.IRREG_L_FULL_COLOR (6)"/>
        '     <filter reading="1.3.6.1.2.1.43.4.1.IRREG_S_FULL_COLOR (7)"/>
        '     <filter reading="1.3.6.1.2.1.43.4.1.LEDGER_MONO (8)"/>
        '     <filter reading="1.3.6.1.2.1.43.4.1.LETTER_MONO (9)"/>
        '     <filter reading="1.3.6.1.2.1.43.4.1.LEGAL_MONO (10)"/>
        '     <filter reading="1.3.6.1.2.1.43.4.1.STATEMENT_MONO (11)"/>
        '     <filter reading="1.3.6.1.2.1.43.4.1.IRREG_L_MONO (13)"/>
        '     <filter reading="1.3.6.1.2.1.43.4.1.IRREG_S_MONO (14)"/>
        '     <filter reading="1.3.6.1.2.1.43.4.1.LEDGER_SINGLE_COLOR (15)"/>
        '     <filter reading="1.3.6.1.2.1.43.4.1.LETTER_SINGLE_COLOR (16)"/>
        '     <filter reading="1.3.6.1.2.1.43.4.1.LEGAL_SINGLE_COLOR (17)"/>
        '     <filter reading="1.3.6.1.2.1.43.4.1.STATEMENT_SINGLE_COLOR (18)"/>
        '     <filter reading="1.3.6.1.2.1.43.4.1.IRREG_L_SINGLE_COLOR (20)"/>
        '     <filter reading="1.3.6.1.2.1.43.4.1.IRREG_S_SINGLE_COLOR (21)"/>
        '     <filter transform="lookup" input="1.3.6.1.2.1.43.4.1.LEDGER_FULL_COLOR (1)" output="Ledger, Full Color" default="1.3.6.1.2.1.43.4.1.LEDGER_FULL_COLOR (1)"/>
        '     <filter transform="lookup" input="1.3.6.1.2.1.43.4.1.LETTER_FULL_COLOR (2)" output="Letter, Full Color" default="1.3.6.1.2.1.43.4.1.LETTER_FULL_COLOR (2)"/>
        '     <filter transform="lookup" input="1.3.6.1.2.1.43.4.1.LEGAL_FULL_COLOR (3)" output="Legal, Full Color" default="1.3.6.1.2.1.43.4.1.LEGAL_FULL_COLOR (3)"/>
        '     <filter transform="lookup" input="1.3.6.1.2.1.43.4.1.STATEMENT_FULL_COLOR (4)" output="Statement, Full Color" default="1.3.6.1.2.1.43.4.1.STATEMENT_FULL_COLOR (4)"/>
        '     <filter transform="lookup" input="1.3.6.1.2.1.43.4.1.IRREG_L_FULL_COLOR (6)" output="Irreg_L, Full Color" default="1.3.6.1.2.1.43.4.1.IRREG_L_FULL_COLOR (6)"/>
        '     <filter transform="lookup" input="1.3.6.1.2.1.43.4.1.IRREG_S_FULL_COLOR (7)" output="Irreg_S, Full Color" default="1.3.6.1.2.1.43.4.1.IRREG_S_FULL_COLOR (7)"/>
        '     <filter transform="lookup" input="1.3.6.1.2.1.43.4.1.LEDGER_MONO (8)" output="Ledger, Mono" default="1.3.6.1.2.1.43.4.1.LEDGER_MONO (8)"/>
        '     <filter transform="lookup" input="1.3.6.1.2.1.43.4.1.LETTER_MONO (9)" output="Letter, Mono" default="1.3.6.1.2.1.43.4.1.LETTER_MONO (9)"/>
        '     <filter transform="lookup" input="1.3.6.1.2.1.43.4.1.LEGAL_MONO (10)" output="Legal, Mono" default="1.3.6.1.2.1.43.4.1.LEGAL_MONO (10)"/>
        '     <filter transform="lookup" input="1.3.6.1.2.1.43.4.1.STATEMENT_MONO (11)" output="Statement,Mono" default="1.3.6.1.2.1.43.4.1.STATEMENT_MONO (11)"/>
        '     <filter transform="lookup" input="1.3.6.1.2.1.43.4.1.IRREG_L_MONO (13)" output="Irreg_L, Mono" default="1.3.6.1.2.1.43.4.1.IRREG_L_MONO (13)"/>
        '     <filter transform="lookup" input="1.3.6.1.2.1.43.4.1.IRREG_S_MONO (14)" output="Irreg_S, Mono" default="1.3.6.1.2.1.43.4.1.IRREG_S_MONO (14)"/>
        '     <filter transform="lookup" input="1.3.6.1.2.1.43.4.1.LEDGER_SINGLE_COLOR (15)" output="Ledger, Single Color" default="1.3.6.1.2.1.43.4.1.LEDGER_SINGLE_COLOR (15)"/>
        '     <filter transform="lookup" input="1.3.6.1.2.1.43.4.1.LETTER_SINGLE_COLOR (16)" output="Letter, Single Color" default="1.3.6.1.2.1.43.4.1.LETTER_SINGLE_COLOR (16)"/>
        '     <filter transform="lookup" input="1.3.6.1.2.1.43.4.1.LEGAL_SINGLE_COLOR (17)" output="Legal, Single Color" default="1.3.6.1.2.1.43.4.1.LEGAL_SINGLE_COLOR (17)"/>
        '     <filter transform="lookup" input="1.3.6.1.2.1.43.4.1.STATEMENT_SINGLE_COLOR (18)" output="Statement, Single Color" default="1.3.6.1.2.1.43.4.1.STATEMENT_SINGLE_COLOR (18)"/>
        '     <filter transform="lookup" input="1.3.6.1.2.1.43.4.1.IRREG_L_SINGLE_COLOR (20)" output="Irreg_L, Single Color" default="1.3.6.1.2.1.43.4.1.IRREG_L_SINGLE_COLOR (20)"/>
        '     <filter transform="lookup" input="1.3.6.1.2.1.43.4.1.IRREG_S_SINGLE_COLOR (21)" output="Irreg_S, Single Color" default="1.3.6.1.2.1.43.4.1.IRREG_S_SINGLE_COLOR (21)"/>
        '     </else>
        '</supInfo.addsupInfo>

        LoadPaperTypes()
    End Sub

    ''' <summary>
    ''' Labels each row by its position in the walk, not by its OID key. A running number starts at
    ''' a fixed value and advances per row.
    ''' </summary>
    Private Sub LoadPaperTypes()
        Dim SuppliesTable As Dictionary(Of String, String) = SnmpClient.SNMP_GetAllTreeValues(Me._address, StringTable.ReadString(101325), Me._community, Me._port, EmbeddedResource.ReadInt32(30700) <> 0, EmbeddedResource.ReadInt32(30704) <> 0)

        If Not (SuppliesTable Is Nothing) Then
            If SuppliesTable.Count > EmbeddedResource.ReadInt32(30708) Then
                Dim initialOffset As Integer = EmbeddedResource.ReadInt32(30712)

                For Each conv As KeyValuePair(Of String, String) In SuppliesTable

                    Dim RisoPaperTypeVal As String = Nothing

                    ' The DirectCast works because the enum's underlying type is Integer. Numbers
                    ' with no RisoPaperTypes member, such as 5, 12 or 19, get the
                    ' prefix-plus-number label instead of a name.
                    If New List(Of Integer)(DirectCast([Enum].GetValues(GetType(RisoPaperTypes)), IEnumerable(Of Integer))).Contains(initialOffset) Then
                        RisoPaperTypeVal = [Enum].GetName(GetType(RisoPaperTypes), initialOffset)
                    Else
                        RisoPaperTypeVal = StringTable.ReadString(101388) & initialOffset
                    End If

                    ' Empty values and one fixed placeholder string are not stored, but they still
                    ' use up a number.
                    If Not String.IsNullOrEmpty(conv.Value) Then _
                    If Not conv.Value.Equals(StringTable.ReadString(11121)) Then _
                        ResultCache.Add(RisoPaperTypeVal, conv.Value)

                    ' Advances for every row, stored or not, so a label always matches the row's
                    ' position.
                    initialOffset += EmbeddedResource.ReadInt32(30716)
                Next
            End If
        End If
    End Sub

    '<?xml version="1.0" encoding="UTF-8"?>
    '  <OID name="1.3.6.1.2.1.43.8.2.1.7.1" description="papertype" type="papertype">
    '   <bit index="1">1.3.6.1.2.1.43.4.1.LEDGER_FULL_COLOR (1)</bit>
    '   <bit index="2">1.3.6.1.2.1.43.4.1.LETTER_FULL_COLOR (2)</bit>
    '   <bit index="3">1.3.6.1.2.1.43.4.1.LEGAL_FULL_COLOR (3)</bit>
    '   <bit index="4">1.3.6.1.2.1.43.4.1.STATEMENT_FULL_COLOR (4)</bit>
    '   <bit index="5">1.3.6.1.2.1.43.4.1.IRREG_L_FULL_COLOR (6)</bit>
    '   <bit index="6">1.3.6.1.2.1.43.4.1.IRREG_S_FULL_COLOR (7)</bit>
    '   <bit index="7">1.3.6.1.2.1.43.4.1.LEDGER_MONO (8)</bit>
    '   <bit index="8">1.3.6.1.2.1.43.4.1.LETTER_MONO (9)</bit>
    '   <bit index="9">1.3.6.1.2.1.43.4.1.LEGAL_MONO (10)</bit>
    '   <bit index="10">1.3.6.1.2.1.43.4.1.STATEMENT_MONO (11)</bit>
    '   <bit index="11">1.3.6.1.2.1.43.4.1.IRREG_L_MONO (13)</bit>
    '   <bit index="12">1.3.6.1.2.1.43.4.1.IRREG_S_MONO (14)</bit>
    '   <bit index="13">1.3.6.1.2.1.43.4.1.LEDGER_SINGLE_COLOR (15)</bit>
    '   <bit index="14">1.3.6.1.2.1.43.4.1.LETTER_SINGLE_COLOR (16)</bit>
    '   <bit index="15">1.3.6.1.2.1.43.4.1.LEGAL_SINGLE_COLOR (17)</bit>
    '   <bit index="16">1.3.6.1.2.1.43.4.1.STATEMENT_SINGLE_COLOR (18)</bit>
    '   <bit index="17">1.3.6.1.2.1.43.4.1.IRREG_L_SINGLE_COLOR (20)</bit>
    '   <bit index="18">1.3.6.1.2.1.43.4.1.IRREG_S_SINGLE_COLOR (21)</bit>
    '  </OID>

    Private Enum RisoPaperTypes
        ''' <summary>
        ''' Member names become result labels, so renaming a member changes what is stored.
        ''' </summary>
        LEDGER_FULL_COLOR = 1
        LETTER_FULL_COLOR = 2
        LEGAL_FULL_COLOR = 3
        STATEMENT_FULL_COLOR = 4
        IRREG_L_FULL_COLOR = 6
        IRREG_S_FULL_COLOR = 7
        LEDGER_MONO = 8
        LETTER_MONO = 9
        LEGAL_MONO = 10
        STATEMENT_MONO = 11
        IRREG_L_MONO = 13
        IRREG_S_MONO = 14
        LEDGER_SINGLE_COLOR = 15
        LETTER_SINGLE_COLOR = 16
        LEGAL_SINGLE_COLOR = 17
        STATEMENT_SINGLE_COLOR = 18
        IRREG_L_SINGLE_COLOR = 20
        IRREG_S_SINGLE_COLOR = 21
    End Enum
End Class

''' <summary>
''' Stores five reads as returned, including empty ones. With no Try, an exception stops the
''' remaining reads.
''' </summary>
Friend Class SnmpFieldsReader
    Inherits SnmpScanner

    Public Sub New(ByVal address As String, ByVal community As String, ByVal port As Integer, ByRef client As ISnmpClient)
        MyBase.New(client)

        ResultCache.Add(StringTable.ReadString(101468), client.GetMIBValue(address, StringTable.ReadString(101509), community, port, EmbeddedResource.ReadInt32(30736) <> 0, EmbeddedResource.ReadInt32(30740) <> 0, EmbeddedResource.ReadInt32(30744) <> 0, EmbeddedResource.ReadInt32(30748) <> 0))
        ResultCache.Add(StringTable.ReadString(101570), client.GetMIBValue(address, StringTable.ReadString(101609), community, port, EmbeddedResource.ReadInt32(30752) <> 0, EmbeddedResource.ReadInt32(30756) <> 0, EmbeddedResource.ReadInt32(30760) <> 0, EmbeddedResource.ReadInt32(30764) <> 0))
        ResultCache.Add(StringTable.ReadString(101670), client.GetMIBValue(address, StringTable.ReadString(101693), community, port, EmbeddedResource.ReadInt32(30768) <> 0, EmbeddedResource.ReadInt32(30772) <> 0, EmbeddedResource.ReadInt32(30776) <> 0, EmbeddedResource.ReadInt32(30780) <> 0))
        ' This and the next line query the same OID with different flag settings and store the
        ' results under two labels.
        ResultCache.Add(StringTable.ReadString(101754), client.GetMIBValue(address, StringTable.ReadString(101771), community, port, EmbeddedResource.ReadInt32(30784) <> 0, EmbeddedResource.ReadInt32(30788) <> 0, EmbeddedResource.ReadInt32(30792) <> 0, EmbeddedResource.ReadInt32(30796) <> 0))
        ResultCache.Add(StringTable.ReadString(101832), client.GetMIBValue(address, StringTable.ReadString(101771), community, port, EmbeddedResource.ReadInt32(30800) <> 0, EmbeddedResource.ReadInt32(30804) <> 0, EmbeddedResource.ReadInt32(30808) <> 0, EmbeddedResource.ReadInt32(30812) <> 0))
    End Sub
End Class
