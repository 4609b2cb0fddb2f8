Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

''' <summary>
''' Reads the device's SNMP tree once, during construction, and exposes the result as TreeValues
''' keyed by element name. Nothing is refreshed later; reading the tree again needs a new instance.
''' </summary>
Friend Class SnmpTreeReader
	Inherits SnmpScanner

	''' <summary>
	''' Filled only by the constructor. Each key is the name built from an OID, and each value holds
	''' the raw string together with a state flag for a present or missing value.
	''' </summary>
	Public TreeValues As Dictionary(Of String, PFDataValue)

	''' <summary>
	'''  Creates a representation of the Tree parameters of SNMP device.
	''' </summary>
	''' <param name="docType">!DOCTYPE string contained in the associated xml document definitions.</param>
	''' <param name="ipAddress">SNMP IP address.</param>
	''' <param name="port">SNMP port.</param>
	''' <param name="client">The object reference to your ISnmpClient instance.</param>
	''' <remarks>Gets all the device data using SNMP and maps the tree values into TreeValues.</remarks>
	Public Sub New(ByVal docType As String, ByVal ipAddress As String, ByVal port As Integer, ByRef client As ISnmpClient)

		' The base scanner receives the same client before any tree read.
		MyBase.New(client)

		' The dictionary is created before the loop, so every entry from this read goes into a
		' fresh, empty map.
		TreeValues = New Dictionary(Of String, PFDataValue)()

		' The walk starts at this configured root OID, and only OIDs below it are returned.
		Dim rootOid As String = StringTable.ReadString(127015)
		' One call returns the whole subtree under the root OID as OID/value string pairs, so the
		' device is read once per reader. The two trailing booleans are configured integers, where
		' any nonzero number means True. Entries are handled in the order the client yields them.
		For Each oDic As KeyValuePair(Of String, String) In client.SNMP_GetAllTreeValues(docType, rootOid, ipAddress, port, EmbeddedResource.ReadInt32(34736) <> 0, EmbeddedResource.ReadInt32(34740) <> 0)
			' The test must come before any translation, because the parser begins with Trim on
			' the key and a Nothing key would raise NullReferenceException there. No Try block
			' surrounds the loop, so an exception from the parser for one malformed OID leaves the
			' constructor, and the caller gets no reader at all, not even the entries read before
			' it.
			If oDic.Key Is Nothing Then
				' A missing key cannot be a dictionary key, so the entry is passed over.
				Continue For
			ElseIf TreeValues.ContainsKey(KeyNameGetFromOid3(oDic.Key)) Then
				' Reached when a later OID translates to a name already stored, so the entry that
				' comes later in the client's order replaces the earlier one. The state here comes
				' from its own configured number and is chosen without checking whether oDic.Value
				' is Nothing, unlike the Add branch below. Each entry's name is translated twice,
				' once for ContainsKey and once here, and both calls give the same key as long as
				' the configured values read during translation stay the same between them.
				TreeValues(KeyNameGetFromOid3(oDic.Key)) = PFDataValue.Create(CType(EmbeddedResource.ReadInt32(34748), PFValueState.[Enum]), oDic.Value)
			Else
				' A key with no value is still stored, under its own state flag, so readers can
				' tell a missing value from an empty one. The stored value stays Nothing.
				If oDic.Value Is Nothing Then
					' A name already in TreeValues is handled by the update branch above, so
					' two OIDs that translate to the same element name keep the later value.
					TreeValues.Add(KeyNameGetFromOid3(oDic.Key), PFDataValue.Create(CType(EmbeddedResource.ReadInt32(34752), PFValueState.[Enum]), oDic.Value))
				Else
					' Normal case: the element name comes from the OID, and the raw string value
					' is kept unchanged with the state flag for a present value.
					TreeValues.Add(KeyNameGetFromOid3(oDic.Key), PFDataValue.Create(CType(EmbeddedResource.ReadInt32(34756), PFValueState.[Enum]), oDic.Value))
				End If
			End If
		Next

	End Sub

	''' <summary>
	''' Parses an OID into two integers, returned through the ByRef arguments, and both are always
	''' overwritten. Input whose split has too few parts throws IndexOutOfRangeException. A part
	''' that is not numeric throws InvalidCastException from CInt, and one too large for Integer
	''' throws OverflowException.
	''' </summary>
	Private Sub KeyNameGetFromOid3(ByRef part1 As Integer, ByRef part2 As Integer, ByVal oid As String)
		' Trimming first lets the suffix test below see the real last characters. An OID arriving
		' with a trailing space or line break would otherwise fail EndsWith and keep its suffix,
		' which would then change how the split below lines up.
		oid = oid.Trim
		' Replace removes every occurrence of this text, not only a leading one, so it is also
		' stripped from the middle of the OID.
		oid = oid.Replace(StringTable.ReadString(113095), "")
		' The EndsWith test only decides whether to strip. Replace then removes every occurrence
		' of the suffix text anywhere in the string, not just the trailing one.
		If oid.EndsWith(StringTable.ReadString(43643)) Then oid = oid.Replace(StringTable.ReadString(43643), "")

		' The array length comes from configuration, and only the slot set on the next line holds
		' a separator.
		Dim separators As String() = New String(EmbeddedResource.ReadInt32(33376) - 1) {}
		' The index read here must be below the configured length from the line above, or the
		' assignment throws IndexOutOfRangeException. Slots left as Nothing are skipped by
		' String.Split, so the split uses just this one separator text.
		separators(EmbeddedResource.ReadInt32(33380)) = StringTable.ReadString(113166)
		' The configured number is cast straight to StringSplitOptions. With None, each leading
		' separator and each doubled separator adds an empty part, which shifts every later part
		' up one index. The same OID written with an extra separator then selects different parts
		' or lands on an empty string, which CInt rejects with InvalidCastException. With
		' RemoveEmptyEntries those empty parts are dropped before indexing.
		Dim sNumberArray As String() = oid.Split(separators, CType(EmbeddedResource.ReadInt32(33384), StringSplitOptions))

		' Which split parts become part1 and part2 is fixed by configured indexes. The selected
		' parts must exist and be numeric, or the call throws as described above.
		part1 = CInt(sNumberArray(EmbeddedResource.ReadInt32(33388)))
		' The two indexes are read independently. If they are configured equal, part1 and part2
		' hold the same number, and every rule that tests part2 then tests the same digit group as
		' part1. Parts beyond the highest configured index are never read, so OIDs that differ
		' only after it give the same pair and the same name, and in TreeValues the later one
		' overwrites the earlier.
		part2 = CInt(sNumberArray(EmbeddedResource.ReadInt32(33392)))

	End Sub

	''' <summary>
	''' Translates a numeric OID into the configured element name, using the two integers parsed
	''' from it. The result is used directly as a TreeValues key, so distinct OIDs must produce
	''' distinct names.
	''' </summary>
	Private Function KeyNameGetFromOid3(ByVal oid As String) As String
		' Every branch of the chain below, the final Else included, assigns result, so it always
		' has a value at the Return.
		Dim result As String
		' Both variables are initialised only because they are passed ByRef. The parser always
		' replaces them before they are read.
		Dim part1 As Integer = EmbeddedResource.ReadInt32(33396)
		' If the parser throws, neither starting value is used at all. The exception leaves this
		' function and, through the ContainsKey call, the constructor too.
		Dim part2 As Integer = EmbeddedResource.ReadInt32(33400)
		' With three arguments this call binds to the Sub overload of the same name, not to this
		' one-argument Function. Both numbers come back through the ByRef arguments rather than a
		' return value.
		KeyNameGetFromOid3(part1, part2, oid)
		' Every rule compares its test against this one configured flag. The flag's value
		' therefore decides whether a rule fires on a match or on a mismatch.
		Dim flag As Boolean = EmbeddedResource.ReadInt32(33404) <> 0

		' Each paired rule compares the flag with a conditional value. If part1 differs from the
		' rule's first number, the value is a fixed configured number. If part1 matches, the value
		' is 1 only when part2 equals the rule's second number. The ElseIf chain stops at the
		' first match, so an earlier rule shadows any later rule that would accept the same pair.
		' Reordering the branches changes the names produced.
		If If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33408), EmbeddedResource.ReadInt32(33416), If(part2 = EmbeddedResource.ReadInt32(33412), 1, 0)) Then
			' Call A the number part1 is compared with, B the number part2 is compared with, and C
			' the number used when part1 differs from A. The right side is then C when part1
			' differs from A, 1 when part1 equals A and part2 equals B, and 0 otherwise. Taking A
			' = 4, B = 1, C = 0 with the flag True as an example: the pair (4, 1) gives 1 = 1 and
			' fires, while (4, 2) and (7, 1) fall through. With the flag False, the same numbers
			' fire for (4, 2) and (7, 1) instead.
			result = StringTable.ReadString(27893)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33420), EmbeddedResource.ReadInt32(33428), If(part2 = EmbeddedResource.ReadInt32(33424), 1, 0)) Then
			' Reached only when the first rule did not fire, so a pair that both rules accept
			' always gets the earlier name. The same holds for every later branch against all
			' branches above it.
			result = StringTable.ReadString(113173)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33432), EmbeddedResource.ReadInt32(33440), If(part2 = EmbeddedResource.ReadInt32(33436), 1, 0)) Then
			' Each rule reads its numbers only when control gets this far, because ElseIf
			' conditions are evaluated in order and stop at the first true one. An OID that
			' matches near the end of the chain therefore costs several hundred configuration
			' reads, and the constructor translates every OID twice.
			result = StringTable.ReadString(107)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33444), EmbeddedResource.ReadInt32(33452), If(part2 = EmbeddedResource.ReadInt32(33448), 1, 0)) Then
			' If two paired rules are configured with the same three numbers, their conditions are
			' identical, and the later rule can never fire because the earlier one catches every
			' pair it would accept.
			result = StringTable.ReadString(88)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33456), EmbeddedResource.ReadInt32(33464), If(part2 = EmbeddedResource.ReadInt32(33460), 1, 0)) Then
			result = StringTable.ReadString(98894)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33468), EmbeddedResource.ReadInt32(33476), If(part2 = EmbeddedResource.ReadInt32(33472), 1, 0)) Then
			result = StringTable.ReadString(99667)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33480), EmbeddedResource.ReadInt32(33488), If(part2 = EmbeddedResource.ReadInt32(33484), 1, 0)) Then
			' A fixed rule gives the same name for every pair it accepts. When the fallback number
			' lets a rule fire for any part1 other than its own, many different OIDs collapse onto
			' one TreeValues key, and only the last of them in the client's order survives.
			result = StringTable.ReadString(27814)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33492), EmbeddedResource.ReadInt32(33500), If(part2 = EmbeddedResource.ReadInt32(33496), 1, 0)) Then
			result = StringTable.ReadString(44557)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33504), EmbeddedResource.ReadInt32(33512), If(part2 = EmbeddedResource.ReadInt32(33508), 1, 0)) Then
			result = StringTable.ReadString(71603)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33516), EmbeddedResource.ReadInt32(33524), If(part2 = EmbeddedResource.ReadInt32(33520), 1, 0)) Then
			' The flag was read once before the chain and is reused here, so every rule in one
			' call shares the same match-or-mismatch sense. Each rule's own numbers, by contrast,
			' are read as the chain reaches it.
			result = StringTable.ReadString(99317)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33528), EmbeddedResource.ReadInt32(33536), If(part2 = EmbeddedResource.ReadInt32(33532), 1, 0)) Then
			result = StringTable.ReadString(27833)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33540), EmbeddedResource.ReadInt32(33548), If(part2 = EmbeddedResource.ReadInt32(33544), 1, 0)) Then
			' This is the last paired rule before the chain switches to single-number rules, which
			' ignore part2 in the test and append its name instead.
			result = StringTable.ReadString(49070)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33552)) Then
			' Here the Boolean flag is compared directly with the test part1 = X, where X is the
			' number read on this line. With the flag True the rule fires exactly when part1
			' equals X. With it False the rule fires whenever part1 differs from X. EnumNameGet3
			' runs only once the branch is taken. Every part2 whose offset is outside 0 to 3 gives
			' the bare prefix. For example, with a base of 3, part2 values 9 and 10 share one key,
			' and the later OID replaces the earlier one.
			result = StringTable.ReadString(113210) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33556)) Then
			' With the flag False, this line is reached only when part1 equals the number tested
			' on the line above. This rule therefore fires for every such OID unless its own
			' number is the same, and the rules below are then reachable only when consecutive
			' numbers are configured equal. With the flag True, each rule below simply checks one
			' value of part1 in turn.
			result = StringTable.ReadString(113245) & EnumNameGet3(part2)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33560), EmbeddedResource.ReadInt32(33568), If(part2 = EmbeddedResource.ReadInt32(33564), 1, 0)) Then
			' The paired rules resume after the two single-number rules above. With the flag True,
			' a part1 equal to either of those two numbers never reaches this rule, whatever part2
			' is.
			result = StringTable.ReadString(113288)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33572), EmbeddedResource.ReadInt32(33580), If(part2 = EmbeddedResource.ReadInt32(33576), 1, 0)) Then
			result = StringTable.ReadString(113315)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33584), EmbeddedResource.ReadInt32(33592), If(part2 = EmbeddedResource.ReadInt32(33588), 1, 0)) Then
			result = StringTable.ReadString(27799)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33596), EmbeddedResource.ReadInt32(33604), If(part2 = EmbeddedResource.ReadInt32(33600), 1, 0)) Then
			result = StringTable.ReadString(49053)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33608), EmbeddedResource.ReadInt32(33616), If(part2 = EmbeddedResource.ReadInt32(33612), 1, 0)) Then
			' Within a paired rule, part2 matters only when part1 equals the rule's number. For
			' any other part1 the outcome depends on the fallback number alone and is the same for
			' every part2.
			result = StringTable.ReadString(113340)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33620), EmbeddedResource.ReadInt32(33628), If(part2 = EmbeddedResource.ReadInt32(33624), 1, 0)) Then
			result = StringTable.ReadString(113371)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33632), EmbeddedResource.ReadInt32(33640), If(part2 = EmbeddedResource.ReadInt32(33636), 1, 0)) Then
			result = StringTable.ReadString(99557)
		ElseIf If(flag, 1, 0) = If(part1 <> EmbeddedResource.ReadInt32(33644), EmbeddedResource.ReadInt32(33652), If(part2 = EmbeddedResource.ReadInt32(33648), 1, 0)) Then
			' This is the last rule that can give a fixed name. From the next line on, every name
			' except the empty one from the final Else carries the EnumNameGet3 suffix.
			result = StringTable.ReadString(27956)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33656)) Then
			' With the flag True, the single-number rules act as a lookup by part1: the first line
			' whose number equals part1 supplies the prefix. If the same number is configured on
			' two lines, the later line is unreachable for it.
			result = StringTable.ReadString(113400) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33660)) Then
			result = StringTable.ReadString(113437) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33664)) Then
			result = StringTable.ReadString(113472) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33668)) Then
			result = StringTable.ReadString(113511) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33672)) Then
			result = StringTable.ReadString(113552) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33676)) Then
			result = StringTable.ReadString(113591) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33680)) Then
			result = StringTable.ReadString(113630) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33684)) Then
			result = StringTable.ReadString(113669) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33688)) Then
			result = StringTable.ReadString(113708) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33692)) Then
			result = StringTable.ReadString(113747) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33696)) Then
			result = StringTable.ReadString(113786) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33700)) Then
			result = StringTable.ReadString(113827) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33704)) Then
			result = StringTable.ReadString(113866) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33708)) Then
			result = StringTable.ReadString(113905) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33712)) Then
			result = StringTable.ReadString(113944) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33716)) Then
			result = StringTable.ReadString(113987) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33720)) Then
			result = StringTable.ReadString(114030) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33724)) Then
			result = StringTable.ReadString(114073) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33728)) Then
			result = StringTable.ReadString(114118) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33732)) Then
			result = StringTable.ReadString(114157) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33736)) Then
			result = StringTable.ReadString(114202) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33740)) Then
			result = StringTable.ReadString(114241) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33744)) Then
			' Only part1 decides which prefix is chosen here, and part2 affects just the suffix.
			' Two OIDs that share part1 get different names when their part2 offsets differ within
			' 0 to 3, and the same name when both offsets fall outside that range.
			result = StringTable.ReadString(114282) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33748)) Then
			result = StringTable.ReadString(114321) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33752)) Then
			result = StringTable.ReadString(114358) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33756)) Then
			result = StringTable.ReadString(114395) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33760)) Then
			result = StringTable.ReadString(114432) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33764)) Then
			result = StringTable.ReadString(114469) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33768)) Then
			result = StringTable.ReadString(114506) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33772)) Then
			result = StringTable.ReadString(114543) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33776)) Then
			result = StringTable.ReadString(114582) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33780)) Then
			result = StringTable.ReadString(114619) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33784)) Then
			result = StringTable.ReadString(114656) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33788)) Then
			result = StringTable.ReadString(114693) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33792)) Then
			result = StringTable.ReadString(114734) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33796)) Then
			result = StringTable.ReadString(114775) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33800)) Then
			result = StringTable.ReadString(114816) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33804)) Then
			result = StringTable.ReadString(114859) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33808)) Then
			result = StringTable.ReadString(114896) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33812)) Then
			result = StringTable.ReadString(114939) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33816)) Then
			result = StringTable.ReadString(114976) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33820)) Then
			result = StringTable.ReadString(115015) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33824)) Then
			result = StringTable.ReadString(115062) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33828)) Then
			result = StringTable.ReadString(115107) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33832)) Then
			result = StringTable.ReadString(115152) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33836)) Then
			result = StringTable.ReadString(115197) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33840)) Then
			result = StringTable.ReadString(115242) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33844)) Then
			' Tracing an OID whose part1 equals the number on this line, with the flag True, no
			' earlier single-number rule configured with that number, and a part2 one above the
			' EnumNameGet3 base: every earlier condition is false, this one is true, and the name
			' is this prefix followed by the second of the four names in EnumNameGet3.
			result = StringTable.ReadString(115287) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33848)) Then
			result = StringTable.ReadString(115332) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33852)) Then
			result = StringTable.ReadString(115379) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33856)) Then
			result = StringTable.ReadString(115424) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33860)) Then
			result = StringTable.ReadString(115469) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33864)) Then
			result = StringTable.ReadString(115514) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33868)) Then
			result = StringTable.ReadString(115563) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33872)) Then
			result = StringTable.ReadString(115612) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33876)) Then
			result = StringTable.ReadString(115661) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33880)) Then
			result = StringTable.ReadString(115712) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33884)) Then
			result = StringTable.ReadString(115757) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33888)) Then
			result = StringTable.ReadString(115808) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33892)) Then
			result = StringTable.ReadString(115853) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33896)) Then
			result = StringTable.ReadString(115900) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33900)) Then
			result = StringTable.ReadString(115953) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33904)) Then
			result = StringTable.ReadString(116004) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33908)) Then
			result = StringTable.ReadString(116055) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33912)) Then
			result = StringTable.ReadString(116106) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33916)) Then
			result = StringTable.ReadString(116157) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33920)) Then
			result = StringTable.ReadString(116208) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33924)) Then
			result = StringTable.ReadString(116259) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33928)) Then
			result = StringTable.ReadString(116312) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33932)) Then
			result = StringTable.ReadString(116363) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33936)) Then
			result = StringTable.ReadString(116414) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33940)) Then
			result = StringTable.ReadString(116465) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33944)) Then
			' No step compares results across rules. If one rule's prefix plus a suffix spells the
			' same text as another rule's result, two different OIDs share one TreeValues entry
			' and the later one wins.
			result = StringTable.ReadString(116520) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33948)) Then
			result = StringTable.ReadString(116575) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33952)) Then
			result = StringTable.ReadString(116630) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33956)) Then
			result = StringTable.ReadString(116687) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33960)) Then
			result = StringTable.ReadString(116738) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33964)) Then
			result = StringTable.ReadString(116795) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33968)) Then
			result = StringTable.ReadString(116846) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33972)) Then
			result = StringTable.ReadString(116899) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33976)) Then
			result = StringTable.ReadString(116948) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33980)) Then
			result = StringTable.ReadString(116995) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33984)) Then
			result = StringTable.ReadString(117042) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33988)) Then
			result = StringTable.ReadString(117089) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33992)) Then
			result = StringTable.ReadString(117136) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(33996)) Then
			result = StringTable.ReadString(117183) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34000)) Then
			result = StringTable.ReadString(117230) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34004)) Then
			result = StringTable.ReadString(117279) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34008)) Then
			result = StringTable.ReadString(117326) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34012)) Then
			result = StringTable.ReadString(117373) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34016)) Then
			result = StringTable.ReadString(117420) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34020)) Then
			result = StringTable.ReadString(117471) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34024)) Then
			result = StringTable.ReadString(117522) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34028)) Then
			result = StringTable.ReadString(117573) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34032)) Then
			result = StringTable.ReadString(117626) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34036)) Then
			result = StringTable.ReadString(117673) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34040)) Then
			result = StringTable.ReadString(117726) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34044)) Then
			result = StringTable.ReadString(117773) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34048)) Then
			result = StringTable.ReadString(117822) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34052)) Then
			result = StringTable.ReadString(117861) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34056)) Then
			result = StringTable.ReadString(117898) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34060)) Then
			result = StringTable.ReadString(117935) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34064)) Then
			result = StringTable.ReadString(117972) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34068)) Then
			result = StringTable.ReadString(118009) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34072)) Then
			result = StringTable.ReadString(118046) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34076)) Then
			result = StringTable.ReadString(118083) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34080)) Then
			result = StringTable.ReadString(118122) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34084)) Then
			result = StringTable.ReadString(118159) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34088)) Then
			result = StringTable.ReadString(118196) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34092)) Then
			result = StringTable.ReadString(118233) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34096)) Then
			result = StringTable.ReadString(118274) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34100)) Then
			result = StringTable.ReadString(118315) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34104)) Then
			result = StringTable.ReadString(118356) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34108)) Then
			result = StringTable.ReadString(118399) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34112)) Then
			result = StringTable.ReadString(118436) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34116)) Then
			result = StringTable.ReadString(118479) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34120)) Then
			result = StringTable.ReadString(118516) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34124)) Then
			result = StringTable.ReadString(118555) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34128)) Then
			result = StringTable.ReadString(118604) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34132)) Then
			result = StringTable.ReadString(118651) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34136)) Then
			result = StringTable.ReadString(118698) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34140)) Then
			result = StringTable.ReadString(118745) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34144)) Then
			' Among the single-number rules with the flag True, swapping two lines changes a
			' result only when both are configured with the same number, because the upper one
			' then takes every OID with that part1.
			result = StringTable.ReadString(118792) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34148)) Then
			result = StringTable.ReadString(118839) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34152)) Then
			result = StringTable.ReadString(118886) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34156)) Then
			result = StringTable.ReadString(118935) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34160)) Then
			result = StringTable.ReadString(118982) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34164)) Then
			result = StringTable.ReadString(119029) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34168)) Then
			result = StringTable.ReadString(119076) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34172)) Then
			result = StringTable.ReadString(119127) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34176)) Then
			result = StringTable.ReadString(119178) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34180)) Then
			result = StringTable.ReadString(119229) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34184)) Then
			result = StringTable.ReadString(119282) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34188)) Then
			result = StringTable.ReadString(119329) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34192)) Then
			result = StringTable.ReadString(119382) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34196)) Then
			result = StringTable.ReadString(119429) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34200)) Then
			result = StringTable.ReadString(119478) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34204)) Then
			result = StringTable.ReadString(119525) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34208)) Then
			result = StringTable.ReadString(119570) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34212)) Then
			result = StringTable.ReadString(119615) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34216)) Then
			result = StringTable.ReadString(119660) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34220)) Then
			result = StringTable.ReadString(119705) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34224)) Then
			result = StringTable.ReadString(119750) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34228)) Then
			result = StringTable.ReadString(119795) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34232)) Then
			result = StringTable.ReadString(119842) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34236)) Then
			result = StringTable.ReadString(119887) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34240)) Then
			result = StringTable.ReadString(119932) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34244)) Then
			' An OID whose part1 matches none of these numbers evaluates every remaining condition
			' down to the range rule at the end before it gets a name.
			result = StringTable.ReadString(119977) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34248)) Then
			result = StringTable.ReadString(120026) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34252)) Then
			result = StringTable.ReadString(120075) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34256)) Then
			result = StringTable.ReadString(120124) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34260)) Then
			result = StringTable.ReadString(120175) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34264)) Then
			result = StringTable.ReadString(120220) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34268)) Then
			result = StringTable.ReadString(120271) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34272)) Then
			result = StringTable.ReadString(120316) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34276)) Then
			result = StringTable.ReadString(120363) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34280)) Then
			result = StringTable.ReadString(120414) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34284)) Then
			result = StringTable.ReadString(120463) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34288)) Then
			result = StringTable.ReadString(120512) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34292)) Then
			result = StringTable.ReadString(120561) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34296)) Then
			result = StringTable.ReadString(120610) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34300)) Then
			result = StringTable.ReadString(120659) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34304)) Then
			result = StringTable.ReadString(120708) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34308)) Then
			result = StringTable.ReadString(120759) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34312)) Then
			result = StringTable.ReadString(120808) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34316)) Then
			result = StringTable.ReadString(120857) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34320)) Then
			result = StringTable.ReadString(120906) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34324)) Then
			result = StringTable.ReadString(120959) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34328)) Then
			result = StringTable.ReadString(121012) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34332)) Then
			result = StringTable.ReadString(121065) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34336)) Then
			result = StringTable.ReadString(121120) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34340)) Then
			result = StringTable.ReadString(121169) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34344)) Then
			result = StringTable.ReadString(121224) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34348)) Then
			result = StringTable.ReadString(121273) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34352)) Then
			result = StringTable.ReadString(121324) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34356)) Then
			result = StringTable.ReadString(121365) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34360)) Then
			result = StringTable.ReadString(121406) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34364)) Then
			result = StringTable.ReadString(121469) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34368)) Then
			result = StringTable.ReadString(121532) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34372)) Then
			result = StringTable.ReadString(121589) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34376)) Then
			result = StringTable.ReadString(121646) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34380)) Then
			result = StringTable.ReadString(121711) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34384)) Then
			result = StringTable.ReadString(121776) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34388)) Then
			result = StringTable.ReadString(121847) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34392)) Then
			result = StringTable.ReadString(121918) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34396)) Then
			result = StringTable.ReadString(121985) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34400)) Then
			result = StringTable.ReadString(122052) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34404)) Then
			result = StringTable.ReadString(122109) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34408)) Then
			result = StringTable.ReadString(122166) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34412)) Then
			result = StringTable.ReadString(122233) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34416)) Then
			result = StringTable.ReadString(122300) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34420)) Then
			result = StringTable.ReadString(122365) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34424)) Then
			result = StringTable.ReadString(122430) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34428)) Then
			result = StringTable.ReadString(122499) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34432)) Then
			result = StringTable.ReadString(122568) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34436)) Then
			result = StringTable.ReadString(122621) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34440)) Then
			result = StringTable.ReadString(122692) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34444)) Then
			' Each prefix is read from the string table only when its branch is taken, so the cost
			' of a translation grows with how far down the chain the matching rule sits, not with
			' the total number of rules.
			result = StringTable.ReadString(122743) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34448)) Then
			result = StringTable.ReadString(122808) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34452)) Then
			result = StringTable.ReadString(122873) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34456)) Then
			result = StringTable.ReadString(122938) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34460)) Then
			result = StringTable.ReadString(123003) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34464)) Then
			result = StringTable.ReadString(123064) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34468)) Then
			result = StringTable.ReadString(123105) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34472)) Then
			result = StringTable.ReadString(123144) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34476)) Then
			result = StringTable.ReadString(123191) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34480)) Then
			result = StringTable.ReadString(123244) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34484)) Then
			result = StringTable.ReadString(123293) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34488)) Then
			result = StringTable.ReadString(123332) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34492)) Then
			result = StringTable.ReadString(123381) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34496)) Then
			result = StringTable.ReadString(123428) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34500)) Then
			result = StringTable.ReadString(123479) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34504)) Then
			result = StringTable.ReadString(123532) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34508)) Then
			result = StringTable.ReadString(123599) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34512)) Then
			result = StringTable.ReadString(123666) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34516)) Then
			result = StringTable.ReadString(123733) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34520)) Then
			result = StringTable.ReadString(123800) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34524)) Then
			result = StringTable.ReadString(123867) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34528)) Then
			result = StringTable.ReadString(123918) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34532)) Then
			result = StringTable.ReadString(123979) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34536)) Then
			result = StringTable.ReadString(124030) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34540)) Then
			result = StringTable.ReadString(124075) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34544)) Then
			result = StringTable.ReadString(124128) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34548)) Then
			result = StringTable.ReadString(124187) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34552)) Then
			result = StringTable.ReadString(124242) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34556)) Then
			result = StringTable.ReadString(124287) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34560)) Then
			result = StringTable.ReadString(124342) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34564)) Then
			result = StringTable.ReadString(124395) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34568)) Then
			result = StringTable.ReadString(124452) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34572)) Then
			result = StringTable.ReadString(124505) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34576)) Then
			result = StringTable.ReadString(124552) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34580)) Then
			result = StringTable.ReadString(124607) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34584)) Then
			result = StringTable.ReadString(124668) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34588)) Then
			result = StringTable.ReadString(124725) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34592)) Then
			result = StringTable.ReadString(124772) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34596)) Then
			result = StringTable.ReadString(124829) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34600)) Then
			result = StringTable.ReadString(124884) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34604)) Then
			result = StringTable.ReadString(124943) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34608)) Then
			result = StringTable.ReadString(125026) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34612)) Then
			result = StringTable.ReadString(125129) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34616)) Then
			result = StringTable.ReadString(125226) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34620)) Then
			result = StringTable.ReadString(125331) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34624)) Then
			result = StringTable.ReadString(125442) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34628)) Then
			result = StringTable.ReadString(125549) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34632)) Then
			result = StringTable.ReadString(125646) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34636)) Then
			result = StringTable.ReadString(125753) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34640)) Then
			result = StringTable.ReadString(125858) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34644)) Then
			result = StringTable.ReadString(125967) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34648)) Then
			result = StringTable.ReadString(126020) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34652)) Then
			result = StringTable.ReadString(126067) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34656)) Then
			result = StringTable.ReadString(126122) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34660)) Then
			result = StringTable.ReadString(126183) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34664)) Then
			result = StringTable.ReadString(126240) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34668)) Then
			result = StringTable.ReadString(126287) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34672)) Then
			result = StringTable.ReadString(126344) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34676)) Then
			result = StringTable.ReadString(126399) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34680)) Then
			result = StringTable.ReadString(126458) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34684)) Then
			result = StringTable.ReadString(126513) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34688)) Then
			result = StringTable.ReadString(126562) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34692)) Then
			result = StringTable.ReadString(126619) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34696)) Then
			result = StringTable.ReadString(126682) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34700)) Then
			result = StringTable.ReadString(126741) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34704)) Then
			result = StringTable.ReadString(126790) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34708)) Then
			result = StringTable.ReadString(126849) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34712)) Then
			result = StringTable.ReadString(126906) & EnumNameGet3(part2)
		ElseIf flag = (part1 = EmbeddedResource.ReadInt32(34716)) Then
			' This is the last single-number rule. With the flag True, any part1 not claimed above
			' goes on to the range rule next, which puts part1 itself into the name.
			result = StringTable.ReadString(126967) & EnumNameGet3(part2)
		ElseIf If(flag, 1, 0) = If(part1 <= EmbeddedResource.ReadInt32(34720), EmbeddedResource.ReadInt32(34728), If(part2 > EmbeddedResource.ReadInt32(34724), 1, 0)) Then
			' Call D the number part1 is compared with, E the number part2 must exceed, and F the
			' fallback. With the flag True, the rule fires when part1 is above D and part2 is
			' above E, or when part1 is at most D and F is 1. Taking D = 100, E = 0, F = 0 as an
			' example: part1 = 250 with part2 = 3 fires and builds the prefix, then "250", then
			' the separator text, then EnumNameGet3(3). Part1 = 50 falls through to Else. Because
			' part1's digits are in the name, OIDs that differ in part1 get different keys here.
			result = StringTable.ReadString(363) & CStr(part1) & StringTable.ReadString(80) & EnumNameGet3(part2)
		Else
			' Any OID that no rule matches gets the empty string as its name. A second unmatched
			' OID in one tree maps to the same "" key and replaces the earlier entry.
			result = ""
		End If

		' The single exit returns whatever the ElseIf chain chose, including "" for an OID with no
		' rule.
		Return result

	End Function

	''' <summary>
	''' Maps an enumeration value to its name by its offset from a configured base. Offsets 0 to 3
	''' pick one of four names, and any other offset gives "". For example, with a base of 3, an
	''' enumValue of 5 is offset 2 and selects the third name.
	''' </summary>
	Private Function EnumNameGet3(ByVal enumValue As Integer) As String

		' Every call to this function passes part2 of a parsed OID, and every caller appends the
		' result to a prefix.
		Dim val1 As Integer = enumValue
		' Each Case branch, Case Else included, assigns sResult, so it always has a value at the
		' Return.
		Dim sResult As String

		' With VB's default integer overflow checking, a subtraction whose result falls outside
		' the Integer range throws OverflowException instead of landing in Case Else.
		Select Case val1 - EmbeddedResource.ReadInt32(34732)
			' Offset 0 means enumValue equals the configured base exactly. A value one below the
			' base gives -1 and falls to Case Else, so the mapping never wraps around.
			Case 0
				sResult = StringTable.ReadString(111011)
			' Each Case tests a single offset, so at most one branch is taken, and reordering
			' these cases would not change the result.
			Case 1
				sResult = StringTable.ReadString(126998)
			' Within offsets 0 to 3, distinct enumeration values always get distinct names. Values
			' outside that range all share the empty name, which is where key collisions in the
			' caller come from.
			Case 2
				sResult = StringTable.ReadString(47945)
			' Offset 3 is the highest value mapped. A value four or more above the base misses
			' every Case, so the name built for such a part2 ends at the prefix.
			Case 3
				sResult = StringTable.ReadString(46802)
			Case Else
				' Callers append this result to a prefix. An unknown value therefore yields the
				' bare prefix, not an error.
				sResult = ""
		End Select

		' The result is one of the four string-table texts or the empty string. Callers
		' concatenate it directly, so it decides the tail of the TreeValues key.
		Return sResult

	End Function

End Class
