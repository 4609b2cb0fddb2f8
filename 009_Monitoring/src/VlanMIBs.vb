' Queries a device over SNMP and stores every answer in ResultCache under a key assembled from
' looked-up strings. Both classes do all their work in the constructor. The base SnmpScanner is
' first built with the shared client, and then the queries run in a fixed order, each adding its
' entries. SnmpStatusCollector walks seven columns of one table and stores one entry per row.
' SnmpValueCollector5 mixes single-value gets, some of which depend on an index order chosen by
' the caller, with column walks summarised by AddColumnValues.
Option Explicit On

''' <summary>
''' Collects the columns of a status table into the result cache
''' </summary>
Friend Class SnmpStatusCollector
	Inherits SnmpScanner

	''' <summary>
	''' The base constructor must run first, because WalkTable and ResultCache come from
	''' SnmpScanner. Every walk uses the same table string and a different column string. The last
	''' argument of each walk is a stored integer tested against zero.
	''' </summary>
	Public Sub New(ByVal host As String, ByVal community As String, ByVal retries As Integer, ByRef snmp As ISnmpClient)
		MyBase.New(snmp)
		' Each row is keyed as prefix, then the row key in upper case, then a suffix chosen for
		' its column. Rows from different columns that share an index therefore land under
		' different keys, and row keys differing only by case collapse to the same text.
		For Each MyMIB As KeyValuePair(Of String, String) In WalkTable(StringTable.ReadString(77607), StringTable.ReadString(77670), host, community, retries, EmbeddedResource.ReadInt32(24200) <> 0)
			ResultCache.Add(StringTable.ReadString(10550) & MyMIB.Key.ToUpper() & StringTable.ReadString(47891), MyMIB.Value)
		Next
		' This walk has the same shape as the one above, with only the column and the key suffix
		' changed; the remaining walks repeat the pattern.
		For Each MyMIB As KeyValuePair(Of String, String) In WalkTable(StringTable.ReadString(77607), StringTable.ReadString(77733), host, community, retries, EmbeddedResource.ReadInt32(24204) <> 0)
			ResultCache.Add(StringTable.ReadString(10550) & MyMIB.Key.ToUpper() & StringTable.ReadString(27945), MyMIB.Value)
		Next
		For Each MyMIB As KeyValuePair(Of String, String) In WalkTable(StringTable.ReadString(77607), StringTable.ReadString(77796), host, community, retries, EmbeddedResource.ReadInt32(24208) <> 0)
			ResultCache.Add(StringTable.ReadString(10550) & MyMIB.Key.ToUpper() & StringTable.ReadString(27932), MyMIB.Value)
		Next
		For Each MyMIB As KeyValuePair(Of String, String) In WalkTable(StringTable.ReadString(77607), StringTable.ReadString(77859), host, community, retries, EmbeddedResource.ReadInt32(24212) <> 0)
			ResultCache.Add(StringTable.ReadString(10550) & MyMIB.Key.ToUpper() & StringTable.ReadString(77922), MyMIB.Value)
		Next
		For Each MyMIB As KeyValuePair(Of String, String) In WalkTable(StringTable.ReadString(77607), StringTable.ReadString(77943), host, community, retries, EmbeddedResource.ReadInt32(24216) <> 0)
			ResultCache.Add(StringTable.ReadString(10550) & MyMIB.Key.ToUpper() & StringTable.ReadString(78008), MyMIB.Value)
		Next
		For Each MyMIB As KeyValuePair(Of String, String) In WalkTable(StringTable.ReadString(77607), StringTable.ReadString(78049), host, community, retries, EmbeddedResource.ReadInt32(24220) <> 0)
			ResultCache.Add(StringTable.ReadString(10550) & MyMIB.Key.ToUpper() & StringTable.ReadString(78114), MyMIB.Value)
		Next
		For Each MyMIB As KeyValuePair(Of String, String) In WalkTable(StringTable.ReadString(77607), StringTable.ReadString(78155), host, community, retries, EmbeddedResource.ReadInt32(24224) <> 0)
			ResultCache.Add(StringTable.ReadString(10550) & MyMIB.Key.ToUpper() & StringTable.ReadString(78220), MyMIB.Value)
		Next
	End Sub
End Class

''' <summary>
''' Collects single values and column results into the result cache
''' </summary>
Friend Class SnmpValueCollector5
	Inherits SnmpScanner

	''' <summary>
	''' Each GetMIBValue call passes host, an object string, community, retries and four Boolean
	''' flags. Each flag is a stored integer tested for non-zero, so every call can be tuned
	''' separately.
	''' </summary>
	Public Sub New(ByVal host As String, ByVal community As String, ByVal retries As Integer, ByRef snmp As ISnmpClient, ByVal swapIndexes As Boolean)
		MyBase.New(snmp)
		Dim firstIndex As String
		Dim secondIndex As String
		ResultCache.Add(StringTable.ReadString(25969), snmp.GetMIBValue(host, StringTable.ReadString(78261), community, retries, EmbeddedResource.ReadInt32(24256) <> 0, EmbeddedResource.ReadInt32(24260) <> 0, EmbeddedResource.ReadInt32(24264) <> 0, EmbeddedResource.ReadInt32(24268) <> 0))
		ResultCache.Add(StringTable.ReadString(26071), snmp.GetMIBValue(host, StringTable.ReadString(78324), community, retries, EmbeddedResource.ReadInt32(24272) <> 0, EmbeddedResource.ReadInt32(24276) <> 0, EmbeddedResource.ReadInt32(24280) <> 0, EmbeddedResource.ReadInt32(24284) <> 0))
		' Default order of the two index strings; every lookup below that uses firstIndex or
		' secondIndex depends on this order.
		firstIndex = StringTable.ReadString(23181)
		secondIndex = StringTable.ReadString(23184)
		' When swapIndexes is True, the two strings trade places. Every entry built from
		' firstIndex then reads the other index, and every entry built from secondIndex reads this
		' one, while the cache keys stay the same.
		If swapIndexes Then
			firstIndex = StringTable.ReadString(23184)
			secondIndex = StringTable.ReadString(23181)
		End If
		' The same base object string gets each index appended in turn, giving two separate cached
		' values.
		ResultCache.Add(StringTable.ReadString(25756), snmp.GetMIBValue(host, StringTable.ReadString(78387) & firstIndex, community, retries, EmbeddedResource.ReadInt32(24288) <> 0, EmbeddedResource.ReadInt32(24292) <> 0, EmbeddedResource.ReadInt32(24296) <> 0, EmbeddedResource.ReadInt32(24300) <> 0))
		ResultCache.Add(StringTable.ReadString(27587), snmp.GetMIBValue(host, StringTable.ReadString(78387) & secondIndex, community, retries, EmbeddedResource.ReadInt32(24304) <> 0, EmbeddedResource.ReadInt32(24308) <> 0, EmbeddedResource.ReadInt32(24312) <> 0, EmbeddedResource.ReadInt32(24316) <> 0))
		' Column walks are reduced to a few keyed entries by AddColumnValues, each with its own
		' key prefix.
		AddColumnValues(host, StringTable.ReadString(76865), StringTable.ReadString(78448), community, retries)
		AddColumnValues(host, StringTable.ReadString(78511), StringTable.ReadString(78536), community, retries)
		' String.Format places firstIndex into the column pattern, so this walk also follows the
		' swap.
		AddColumnValues(host, StringTable.ReadString(78599), String.Format(StringTable.ReadString(78618), firstIndex), community, retries)
		ResultCache.Add(StringTable.ReadString(27529), snmp.GetMIBValue(host, StringTable.ReadString(78685), community, retries, EmbeddedResource.ReadInt32(24320) <> 0, EmbeddedResource.ReadInt32(24324) <> 0, EmbeddedResource.ReadInt32(24328) <> 0, EmbeddedResource.ReadInt32(24332) <> 0))
		ResultCache.Add(StringTable.ReadString(27558), snmp.GetMIBValue(host, StringTable.ReadString(78752), community, retries, EmbeddedResource.ReadInt32(24336) <> 0, EmbeddedResource.ReadInt32(24340) <> 0, EmbeddedResource.ReadInt32(24344) <> 0, EmbeddedResource.ReadInt32(24348) <> 0))
		ResultCache.Add(StringTable.ReadString(27632), snmp.GetMIBValue(host, StringTable.ReadString(78819), community, retries, EmbeddedResource.ReadInt32(24352) <> 0, EmbeddedResource.ReadInt32(24356) <> 0, EmbeddedResource.ReadInt32(24360) <> 0, EmbeddedResource.ReadInt32(24364) <> 0))
		ResultCache.Add(StringTable.ReadString(27665), snmp.GetMIBValue(host, StringTable.ReadString(78882), community, retries, EmbeddedResource.ReadInt32(24368) <> 0, EmbeddedResource.ReadInt32(24372) <> 0, EmbeddedResource.ReadInt32(24376) <> 0, EmbeddedResource.ReadInt32(24380) <> 0))
		' The same format pattern is filled with each index, so these two entries also follow the
		' swap.
		ResultCache.Add(StringTable.ReadString(27700), snmp.GetMIBValue(host, String.Format(StringTable.ReadString(78945), firstIndex), community, retries, EmbeddedResource.ReadInt32(24384) <> 0, EmbeddedResource.ReadInt32(24388) <> 0, EmbeddedResource.ReadInt32(24392) <> 0, EmbeddedResource.ReadInt32(24396) <> 0))
		ResultCache.Add(StringTable.ReadString(27729), snmp.GetMIBValue(host, String.Format(StringTable.ReadString(78945), secondIndex), community, retries, EmbeddedResource.ReadInt32(24400) <> 0, EmbeddedResource.ReadInt32(24404) <> 0, EmbeddedResource.ReadInt32(24408) <> 0, EmbeddedResource.ReadInt32(24412) <> 0))
		ResultCache.Add(StringTable.ReadString(27766), snmp.GetMIBValue(host, StringTable.ReadString(79012), community, retries, EmbeddedResource.ReadInt32(24416) <> 0, EmbeddedResource.ReadInt32(24420) <> 0, EmbeddedResource.ReadInt32(24424) <> 0, EmbeddedResource.ReadInt32(24428) <> 0))
	End Sub

	''' <summary>
	''' Walks one column through WalkColumn and stores up to three chosen elements under keyPrefix
	''' plus fixed suffixes. Which keys appear depends on how many values came back and on whether
	''' the walk reported Complete.
	''' </summary>
	Private Sub AddColumnValues(ByVal host As String, ByVal keyPrefix As String, ByVal column As String, ByVal community As String, ByVal retries As Integer)
		Dim result As SnmpScanner.ScanResult = WalkColumn(host, community, retries, column)
		' A Nothing result stores nothing for this prefix.
		If result IsNot Nothing Then
			' The count must exceed a stored threshold before any element is read. If it does not,
			' no key for this prefix is added.
			If result.Values.Count > EmbeddedResource.ReadInt32(24228) Then
				ResultCache.Add(keyPrefix & StringTable.ReadString(47945), result.Values(EmbeddedResource.ReadInt32(24232)))
				' A complete walk with exactly the stored count stores one element under one
				' suffix. An incomplete walk, or one with any other count, stores a different
				' element under a different suffix.
				If result.Complete AndAlso result.Values.Count = EmbeddedResource.ReadInt32(24236) Then
					ResultCache.Add(keyPrefix & StringTable.ReadString(13138), result.Values(EmbeddedResource.ReadInt32(24240)))
				Else
					ResultCache.Add(keyPrefix & StringTable.ReadString(75738), result.Values(EmbeddedResource.ReadInt32(24244)))
				End If
				' A third entry is added only when the walk completed with this other exact count;
				' otherwise no key with this suffix exists.
				If result.Complete AndAlso result.Values.Count = EmbeddedResource.ReadInt32(24248) Then
					ResultCache.Add(keyPrefix & StringTable.ReadString(47954), result.Values(EmbeddedResource.ReadInt32(24252)))
				End If
			End If
		End If
	End Sub
End Class
