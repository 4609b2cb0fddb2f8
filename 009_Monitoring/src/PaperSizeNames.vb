''' <summary>
''' Maps a paper-size code to a display string through a chain of comparisons. Each test reads a
''' 32-bit constant from EmbeddedResource at a fixed offset and compares it with the code. When a
''' test is taken, the name is read from StringTable at that test's own offset. A flag read at the
''' start of each call decides whether a test is taken on equality or on inequality. No state is
''' kept between calls, and the nested enum defines the codes in numbered blocks with unassigned
''' gaps between them.
''' </summary>
Friend Class PaperSizeNames
	
	''' <summary>
	''' Returns the string from the first test that is taken, or Nothing if none is. The argument
	''' goes through CInt, so a code outside the enum is compared like any other integer.
	''' </summary>
	Friend Shared Function GetPaperSizeName(ByVal value As PaperSizeNames.[Enum]) As String
		Dim name As String
		' Every test below compares its own equality result with u. If u is False, a branch fires
		' when the code differs from its constant rather than when it matches.
		Dim u As Boolean = EmbeddedResource.ReadInt32(25452) <> 0
		' The first test is built differently. The 0/1 Long from the equality is compared with the
		' resource value masked to its unsigned 32-bit range (0 to 4294967295). CInt turns that
		' Boolean into 0 or -1, and the result is compared with another resource value before it
		' meets u. For example, on a match 1 > masked value is True only when the masked value is
		' 0, giving -1.
		If u = (CInt(If(CInt(value) = EmbeddedResource.ReadInt32(25456), 1L, 0L) > (EmbeddedResource.ReadInt32(25460) And &HFFFFFFFFL)) = EmbeddedResource.ReadInt32(25464)) Then
			name = StringTable.ReadString(23204)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25468)) Then
			name = StringTable.ReadString(23193)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25472)) Then
			name = StringTable.ReadString(82909)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25476)) Then
			name = StringTable.ReadString(45816)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25480)) Then
			name = StringTable.ReadString(44597)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25484)) Then
			name = StringTable.ReadString(44610)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25488)) Then
			name = StringTable.ReadString(44578)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25492)) Then
			name = StringTable.ReadString(44760)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25496)) Then
			name = StringTable.ReadString(44832)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25500)) Then
			name = StringTable.ReadString(82928)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25504)) Then
			name = StringTable.ReadString(82941)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25508)) Then
			name = StringTable.ReadString(82956)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25512)) Then
			name = StringTable.ReadString(82983)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25516)) Then
			name = StringTable.ReadString(82998)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25520)) Then
			name = StringTable.ReadString(83015)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25524)) Then
			name = StringTable.ReadString(83032)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25528)) Then
			name = StringTable.ReadString(83059)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25532)) Then
			name = StringTable.ReadString(83072)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25536)) Then
			name = StringTable.ReadString(83121)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25540)) Then
			name = StringTable.ReadString(83142)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25544)) Then
			name = StringTable.ReadString(83165)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25548)) Then
			name = StringTable.ReadString(83188)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25552)) Then
			name = StringTable.ReadString(83217)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25556)) Then
			name = StringTable.ReadString(83230)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25560)) Then
			name = StringTable.ReadString(83243)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25564)) Then
			name = StringTable.ReadString(83256)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25568)) Then
			name = StringTable.ReadString(83269)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25572)) Then
			name = StringTable.ReadString(83282)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25576)) Then
			name = StringTable.ReadString(83295)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25580)) Then
			name = StringTable.ReadString(83308)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25584)) Then
			name = StringTable.ReadString(83321)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25588)) Then
			name = StringTable.ReadString(83334)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25592)) Then
			name = StringTable.ReadString(83347)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25596)) Then
			name = StringTable.ReadString(83360)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25600)) Then
			name = StringTable.ReadString(83373)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25604)) Then
			name = StringTable.ReadString(83386)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25608)) Then
			name = StringTable.ReadString(83399)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25612)) Then
			name = StringTable.ReadString(83412)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25616)) Then
			name = StringTable.ReadString(83425)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25620)) Then
			name = StringTable.ReadString(83438)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25624)) Then
			name = StringTable.ReadString(83451)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25628)) Then
			name = StringTable.ReadString(83464)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25632)) Then
			name = StringTable.ReadString(83477)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25636)) Then
			name = StringTable.ReadString(83490)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25640)) Then
			name = StringTable.ReadString(83521)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25644)) Then
			name = StringTable.ReadString(83552)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25648)) Then
			name = StringTable.ReadString(83583)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25652)) Then
			name = StringTable.ReadString(83614)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25656)) Then
			name = StringTable.ReadString(83645)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25660)) Then
			name = StringTable.ReadString(83676)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25664)) Then
			name = StringTable.ReadString(83707)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25668)) Then
			name = StringTable.ReadString(83738)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25672)) Then
			name = StringTable.ReadString(83769)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25676)) Then
			name = StringTable.ReadString(83800)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25680)) Then
			name = StringTable.ReadString(83831)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25684)) Then
			name = StringTable.ReadString(83862)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25688)) Then
			name = StringTable.ReadString(83893)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25692)) Then
			name = StringTable.ReadString(83924)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25696)) Then
			name = StringTable.ReadString(83955)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25700)) Then
			name = StringTable.ReadString(83986)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25704)) Then
			name = StringTable.ReadString(84017)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25708)) Then
			name = StringTable.ReadString(84048)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25712)) Then
			name = StringTable.ReadString(84079)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25716)) Then
			name = StringTable.ReadString(84110)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25720)) Then
			name = StringTable.ReadString(84141)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25724)) Then
			name = StringTable.ReadString(84154)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25728)) Then
			name = StringTable.ReadString(84167)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25732)) Then
			name = StringTable.ReadString(84180)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25736)) Then
			name = StringTable.ReadString(84193)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25740)) Then
			name = StringTable.ReadString(84206)
		ElseIf u = (CInt(value) = EmbeddedResource.ReadInt32(25744)) Then
			name = StringTable.ReadString(84219)
		Else
			' This is reached when no test is taken. The caller gets Nothing rather than an empty
			' string or an exception, and must handle it.
			name = Nothing
		End If
		Return name
	End Function
	
	''' <summary>
	''' Explicit values start each group and the members after them count up by one. This leaves
	''' gaps such as 5 to 7 and 21 to 31 unused.
	''' </summary>
	Friend Enum [Enum]
		unknown = 1
		other
		universal
		custom
		''' <summary>
		''' letter is 8, so the next twelve members run up to hagaki at 20.
		''' </summary>
		letter = 8
		legal
		executive
		folio
		statement
		oficio
		tabloid
		businessCard
		idCard
		card3x5
		card4x6
		bookOriginal
		hagaki
		''' <summary>
		''' envelope7threequarters is 32, and envelopeOther ends the block at 36.
		''' </summary>
		envelope7threequarters = 32
		envelope9
		envelope10
		envelopeDL
		envelopeOther
		''' <summary>
		''' The ISO A, B and C series start on multiples of eight (64, 72, 80), so size n is the
		''' base plus n: isoA4 is 68 and isoC5 is 85.
		''' </summary>
		isoA0 = 64
		isoA1
		isoA2
		isoA3
		isoA4
		isoA5
		isoA6
		isoB0 = 72
		isoB1
		isoB2
		isoB3
		isoB4
		isoB5
		isoB6
		isoC0 = 80
		isoC1
		isoC2
		isoC3
		isoC4
		isoC5
		isoC6
		''' <summary>
		''' The ISO envelope series repeat the same layout from 96, 104 and 112, after a gap that
		''' follows isoC6 at 86. isoEnvelopeC4 is 116.
		''' </summary>
		isoEnvelopeA0 = 96
		isoEnvelopeA1
		isoEnvelopeA2
		isoEnvelopeA3
		isoEnvelopeA4
		isoEnvelopeA5
		isoEnvelopeA6
		isoEnvelopeB0 = 104
		isoEnvelopeB1
		isoEnvelopeB2
		isoEnvelopeB3
		isoEnvelopeB4
		isoEnvelopeB5
		isoEnvelopeB6
		isoEnvelopeC0 = 112
		isoEnvelopeC1
		isoEnvelopeC2
		isoEnvelopeC3
		isoEnvelopeC4
		isoEnvelopeC5
		isoEnvelopeC6
		''' <summary>
		''' jisB0 is 136, after a gap that follows isoEnvelopeC6 at 118, so jisB5 is 141.
		''' </summary>
		jisB0 = 136
		jisB1
		jisB2
		jisB3
		jisB4
		jisB5
		jisB6
	End Enum
	
End Class
