' Builds text from a host's SNMP readings: CollectSnmpEntries merges counter entries and value-map
' entries into one keyed collection, derives a total and two parts, then joins the qualifying
' entries into one string. IsDeviceMatch sets a flag from the manufacturer text, and then from a
' MIB query or the device description. FormatSnmpValue reads one MIB value and appends the code
' that ResolveCode derives from it. Every method catches all exceptions, so a failed query returns
' its starting value instead of raising an error.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports Support
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Partial Friend Class SnmpValueReader2
	Implements IDisposable

	''' <summary>
	''' Any exception ends the method early, and it returns whatever text the final loop has built
	''' so far, which is usually empty.
	''' </summary>
	Private Function CollectSnmpEntries(ByVal host As String,
	ByVal deviceIndex As Integer,
	ByVal computeParts As Boolean,
	ByRef community As String,
	ByRef port As Integer) As String


		Dim result As String = ""


		Try

			Dim values As New KeyedValues(Of String)

			' An entry is kept only if its key and value are non-empty and its value, parsed with
			' ToInt, exceeds a stored threshold. A repeated key overwrites the earlier value.
			For Each counterEntry As KeyValuePair(Of String, String) In _
			   _
			   New SnmpCounterLoader(host,
			community,
			port,
			deviceIndex, SnmpClient).ResultCache

				If Not String.IsNullOrEmpty(counterEntry.Key) Then
					If Not String.IsNullOrEmpty(counterEntry.Value) Then
						If TextHelper.ToInt(counterEntry.Value) > EmbeddedResource.ReadInt32(9560) Then
							values.Item((StringTable.ReadString(28076) & counterEntry.Key)) = counterEntry.Value
						End If
					End If
				End If

			Next

			' The total and both parts are looked up under the counter prefix plus fixed indices.
			' The CLng result is turned back into text when it is concatenated.
			Dim totalValue As String = values.Item((StringTable.ReadString(28076) & CLng(EmbeddedResource.ReadInt32(9564))))
			Dim firstPart As String = values.Item((StringTable.ReadString(28076) & CLng(EmbeddedResource.ReadInt32(9568))))
			Dim secondPart As String = values.Item((StringTable.ReadString(28076) & CLng(EmbeddedResource.ReadInt32(9572))))

			' If the counter pass gave no total, it is read directly from the MIB.
			If String.IsNullOrEmpty(totalValue) Then
				totalValue = SnmpClient.GetMIBValue(host,
			StringTable.ReadString(10598), community, port, CBool(EmbeddedResource.ReadInt32(9576)), CBool(EmbeddedResource.ReadInt32(9580)), CBool(EmbeddedResource.ReadInt32(9584)), CBool(EmbeddedResource.ReadInt32(9588)))
			End If

			For Each mapEntry As KeyValuePair(Of String, String) In _
			   _
			   New SnmpValueMap(host,
			community,
			port, SnmpClient).ResultCache

				If Not String.IsNullOrEmpty(mapEntry.Key) Then
					If Not String.IsNullOrEmpty(mapEntry.Value) Then
						If TextHelper.ToInt(mapEntry.Value) > EmbeddedResource.ReadInt32(9592) Then
							values.Item((StringTable.ReadString(10550) & mapEntry.Key)) = mapEntry.Value
						End If
					End If
				End If

			Next

			' A part that equals the marker text is rebuilt as total minus the other part. For
			' example, total 100 and second part 30 make the first part "70". The second check
			' runs afterwards and sees the updated first part.
			If computeParts Then

				If TextHelper.CleanText(firstPart.Trim()) = StringTable.ReadString(11121) Then

					If TextHelper.ToInt(totalValue) <> EmbeddedResource.ReadInt32(9600) And TextHelper.ToInt(secondPart) <> EmbeddedResource.ReadInt32(9604) Then
						firstPart = CStr((TextHelper.ToInt(totalValue) - TextHelper.ToInt(secondPart)))
					End If
				End If

				If TextHelper.CleanText(secondPart.Trim()) = StringTable.ReadString(11121) Then

					If TextHelper.ToInt(totalValue) <> EmbeddedResource.ReadInt32(9612) And TextHelper.ToInt(firstPart) <> EmbeddedResource.ReadInt32(9616) Then
						secondPart = CStr((TextHelper.ToInt(totalValue) - TextHelper.ToInt(firstPart)))
					End If
				End If
			Else
				' Without part computation, the first part simply mirrors the total.
				firstPart = totalValue
			End If

			If TextHelper.ToInt(totalValue) > EmbeddedResource.ReadInt32(9620) Then
				values.Item((StringTable.ReadString(5696))) = totalValue
			End If

			If TextHelper.ToInt(firstPart) > EmbeddedResource.ReadInt32(9624) Then
				values.Item((StringTable.ReadString(5727))) = firstPart
			End If

			If TextHelper.ToInt(secondPart) > EmbeddedResource.ReadInt32(9628) Then
				values.Item((StringTable.ReadString(5766))) = secondPart
			End If

			' Entries are written as key, separator, value, terminator in dictionary order. Values
			' at or below the threshold are skipped.
			For Each valueEntry As KeyValuePair(Of String, String) In DirectCast(values, Dictionary(Of String, String))

				If Not String.IsNullOrEmpty(valueEntry.Key) Then

					If Not String.IsNullOrEmpty(valueEntry.Value) Then

						If TextHelper.ToInt(valueEntry.Value) > EmbeddedResource.ReadInt32(9632) Then
							result &= valueEntry.Key & StringTable.ReadString(4609) & valueEntry.Value & StringTable.ReadString(4647)
						End If

					End If

				End If

			Next

		Catch
		End Try

		Return result

	End Function

#Disable Warning IDE1006 ' Naming Styles
	Public Function IsDeviceMatch(ByVal deviceDescription As String,
	ByVal manufacturer As String,
	ByVal host As String,
	ByVal community As String,
	ByVal port As Integer) As Boolean
#Enable Warning IDE1006 ' Naming Styles

		' The flag keeps this stored default unless the manufacturer text matches.
		Dim isMatch As Boolean = CBool(EmbeddedResource.ReadInt32(9660))


		Try
			If manufacturer.Trim().ToUpper() = StringTable.ReadString(10763) Then
				' The MIB query is tried first. The description is checked only when the queried
				' text fails the position test.
				If SnmpClient.GetMIBValue(host, StringTable.ReadString(12615), community, port, CBool(EmbeddedResource.ReadInt32(9668)), CBool(EmbeddedResource.ReadInt32(9672)), CBool(EmbeddedResource.ReadInt32(9676)), CBool(EmbeddedResource.ReadInt32(9680))).Trim().ToUpper().IndexOf(StringTable.ReadString(28101)) > EmbeddedResource.ReadInt32(9684) Then
					isMatch = CBool(EmbeddedResource.ReadInt32(9688))
				ElseIf deviceDescription.Trim().ToUpper().IndexOf(StringTable.ReadString(28118)) > EmbeddedResource.ReadInt32(9692) Then
					isMatch = CBool(EmbeddedResource.ReadInt32(9696))
				End If
			End If
		Catch
		End Try

		Return isMatch
	End Function

	Private Function FormatSnmpValue(ByVal host As String,
	ByVal community As String,
	ByVal port As Integer) As String


		Dim result As String = ""
		Dim rawValue As String = ""
		Dim resolvedCode As String = ""


		Try

			rawValue = SnmpClient.GetMIBValue(host, StringTable.ReadString(28129), community, port, CBool(EmbeddedResource.ReadInt32(9700)), CBool(EmbeddedResource.ReadInt32(9704)), CBool(EmbeddedResource.ReadInt32(9708)), CBool(EmbeddedResource.ReadInt32(9712)))
			' The raw value is uppercased only for this comparison, and the untouched value goes
			' into the result.
			If rawValue.Trim().ToUpper() <> StringTable.ReadString(11121) Then
				resolvedCode = ResolveCode(rawValue)
				result = StringTable.ReadString(28178) & rawValue & StringTable.ReadString(28217) & resolvedCode & StringTable.ReadString(4647)
			End If
		Catch
			' A failed query or a failure in ResolveCode discards any partial result.
			result = ""
		End Try

		Return result
	End Function
End Class
