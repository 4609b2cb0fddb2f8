' Queries a host over SNMP, extracts one named regex group from the reply, and turns the length of
' that extracted text into a device-type label; a separate method labels a free-text description
' by keyword search. GetSnmpValue makes one query with the given community, and if the extracted
' text is too short it retries once, either with one alternate community or with the same
' community through GetSnmpString. ExtractMatchedValue serves both attempts. Every label, keyword,
' threshold and flag is read from StringTable or EmbeddedResource, so changing a mapping means
' changing those entries rather than this code.
Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions

Imports IXMEBEX.Edge.Common.Logger
Imports IXMEBEX.Edge.Common.Logger.EdgeLogger
Imports System.Threading
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter.Firmware
Imports IXMEBEX.Fallback.PELRARIO.Common.Util

Partial Friend Class SnmpValueReader2
    Implements IDisposable

	''' <summary>
	''' Any failure inside the Try is swallowed, so SnmpOID keeps its last value: the table default
	''' if the first query threw, or the first extraction if the retry threw. The community argument
	''' is ByRef but is never reassigned here, and deviceType keeps its table default when no Case
	''' matches.
	''' </summary>
	Public Function GetSnmpValue(ByVal host As String, ByVal alternateCommunities As String, Optional ByRef community As String = "public", Optional ByVal timeout As Integer = 50) As String
		Dim deviceType As String = StringTable.ReadString(52397)
		Dim SnmpOID As String = StringTable.ReadString(11121)
		Dim tempVal As String
		Dim arrList() As String
		Dim iIndex As Integer
		Dim strValue As String
		Try
			' The four Boolean options each come from a resource integer compared with zero. If
			' the query returns Nothing, Trim throws, and the catch below sends the table default
			' for SnmpOID into the Select.
			tempVal = SnmpClient.GetMIBValue(host, StringTable.ReadString(18537), community, timeout, EmbeddedResource.ReadInt32(17512) <> 0, EmbeddedResource.ReadInt32(17516) <> 0, EmbeddedResource.ReadInt32(17520) <> 0, EmbeddedResource.ReadInt32(17524) <> 0).Trim
			SnmpOID = ExtractMatchedValue(tempVal)
			' A retry happens only when the extracted text is shorter than the configured minimum
			' length.
			If Len(SnmpOID) < EmbeddedResource.ReadInt32(17528) Then
				If Not String.IsNullOrEmpty(alternateCommunities) Then
					arrList = alternateCommunities.Split(New Char() {ChrW(EmbeddedResource.ReadInt32(17540))})
					' The start index and step come from resources, and Exit For below ends the
					' loop after the first entry that is non-empty and differs from the excluded
					' table string, so at most one alternate community is tried even if that
					' attempt also fails.
					For iIndex = EmbeddedResource.ReadInt32(17544) To arrList.Length - 1 Step EmbeddedResource.ReadInt32(17548)
						strValue = arrList(iIndex)
						If Not String.IsNullOrEmpty(strValue) Then
							If Not strValue.Equals(StringTable.ReadString(53928)) Then
								tempVal = GetSnmpString(host, strValue, timeout)
								SnmpOID = ExtractMatchedValue(tempVal)
								Exit For
							End If
						End If
					Next iIndex
				Else
					' With no alternates configured, the retry uses the same community but goes
					' through GetSnmpString instead of GetMIBValue.
					tempVal = GetSnmpString(host, community, timeout)
					SnmpOID = ExtractMatchedValue(tempVal)
				End If
			End If
		Catch
		End Try

		' Only the length of the extracted text is compared here, never its content. For example,
		' if the group captured "abc", Len is 3 and the first Case whose resource integer equals 3
		' sets the label. Several lengths share one label, and if two resource integers are equal,
		' the earlier Case wins.
		Select Case Len(SnmpOID)
			Case EmbeddedResource.ReadInt32(17740)
				deviceType = StringTable.ReadString(15034)
			Case EmbeddedResource.ReadInt32(17656), EmbeddedResource.ReadInt32(17696), EmbeddedResource.ReadInt32(17768), EmbeddedResource.ReadInt32(17792)
				deviceType = StringTable.ReadString(3664)
			Case EmbeddedResource.ReadInt32(17712)
				deviceType = StringTable.ReadString(13169)
			Case EmbeddedResource.ReadInt32(17640)
				deviceType = StringTable.ReadString(15449)
			Case EmbeddedResource.ReadInt32(17672)
				deviceType = StringTable.ReadString(13240)
			Case EmbeddedResource.ReadInt32(17572), EmbeddedResource.ReadInt32(17660), EmbeddedResource.ReadInt32(17812), EmbeddedResource.ReadInt32(17836), EmbeddedResource.ReadInt32(17840)
				deviceType = StringTable.ReadString(10763)
			Case EmbeddedResource.ReadInt32(17568), EmbeddedResource.ReadInt32(17764), EmbeddedResource.ReadInt32(17780), EmbeddedResource.ReadInt32(17784), EmbeddedResource.ReadInt32(17788), EmbeddedResource.ReadInt32(17832), EmbeddedResource.ReadInt32(17856), EmbeddedResource.ReadInt32(17872), EmbeddedResource.ReadInt32(17880)
				deviceType = StringTable.ReadString(53937)
			Case EmbeddedResource.ReadInt32(17700)
				deviceType = StringTable.ReadString(4353)
			Case EmbeddedResource.ReadInt32(17716), EmbeddedResource.ReadInt32(17720), EmbeddedResource.ReadInt32(17744), EmbeddedResource.ReadInt32(17804), EmbeddedResource.ReadInt32(17852)
				deviceType = StringTable.ReadString(11124)
			Case EmbeddedResource.ReadInt32(17676)
				deviceType = StringTable.ReadString(4557)
			Case EmbeddedResource.ReadInt32(17632)
				deviceType = StringTable.ReadString(4293)
			Case EmbeddedResource.ReadInt32(17652), EmbeddedResource.ReadInt32(17756)
				deviceType = StringTable.ReadString(22909)
			Case EmbeddedResource.ReadInt32(17900)
				deviceType = StringTable.ReadString(11153)
			Case EmbeddedResource.ReadInt32(17760)
				deviceType = StringTable.ReadString(13216)
			Case EmbeddedResource.ReadInt32(17692)
				deviceType = StringTable.ReadString(15480)
			Case EmbeddedResource.ReadInt32(17636), EmbeddedResource.ReadInt32(17704)
				deviceType = StringTable.ReadString(4587)
			Case EmbeddedResource.ReadInt32(17616)
				deviceType = StringTable.ReadString(13197)
			Case EmbeddedResource.ReadInt32(17904)
				deviceType = StringTable.ReadString(13251)
			Case EmbeddedResource.ReadInt32(17588), EmbeddedResource.ReadInt32(17628), EmbeddedResource.ReadInt32(17848), EmbeddedResource.ReadInt32(17876), EmbeddedResource.ReadInt32(17884)
				deviceType = StringTable.ReadString(13186)
			Case EmbeddedResource.ReadInt32(17892)
				deviceType = StringTable.ReadString(13231)
			Case EmbeddedResource.ReadInt32(17576), EmbeddedResource.ReadInt32(17608)
				deviceType = StringTable.ReadString(4572)
			Case EmbeddedResource.ReadInt32(17680), EmbeddedResource.ReadInt32(17724)
				deviceType = StringTable.ReadString(15458)
			Case EmbeddedResource.ReadInt32(17896)
				deviceType = StringTable.ReadString(18822)
			Case EmbeddedResource.ReadInt32(17748)
				deviceType = StringTable.ReadString(53944)
			Case EmbeddedResource.ReadInt32(17584)
				deviceType = StringTable.ReadString(10779)
			Case EmbeddedResource.ReadInt32(17592), EmbeddedResource.ReadInt32(17596), EmbeddedResource.ReadInt32(17668), EmbeddedResource.ReadInt32(17800), EmbeddedResource.ReadInt32(17860)
				deviceType = StringTable.ReadString(4594)
			Case EmbeddedResource.ReadInt32(17612), EmbeddedResource.ReadInt32(17620), EmbeddedResource.ReadInt32(17808), EmbeddedResource.ReadInt32(17828)
				deviceType = StringTable.ReadString(10768)
		End Select
		' When SnmpOID has a length that no Case lists, including when every query failed, the
		' default read at the top is returned.
		Return deviceType
	End Function

	''' <summary>
	''' The pattern is one table string with a substring replaced, then another table string
	''' appended. On a match, the value of the named group is returned. Otherwise the result is a
	''' resource integer as text, whose digit count then goes into GetSnmpValue's length Select. A
	''' Nothing input makes Regex.Match throw, which GetSnmpValue's Try absorbs.
	''' </summary>
	Public Function ExtractMatchedValue(ByVal rawValue As String) As String
		Dim oMatch As Match = Regex.Match(rawValue, StringTable.ReadString(53971).Replace(StringTable.ReadString(4622), StringTable.ReadString(53994)) & StringTable.ReadString(53999))
		If oMatch.Success Then
			Return oMatch.Groups(StringTable.ReadString(54052)).Value
		Else
			Return CStr(EmbeddedResource.ReadInt32(17908))
		End If
	End Function

	''' <summary>
	''' The checks run in a fixed order against the upper-cased description, and the first hit
	''' decides, so moving a branch can change the result for text containing several keywords.
	''' IndexOf gives -1 when a keyword is absent, and each branch compares against its own resource
	''' threshold. Some branches search for one string but return a different label. A Nothing
	''' description makes Trim throw, and the catch returns an empty string.
	''' </summary>
	Public Function ClassifyDeviceType(ByVal description As String) As String
		Dim strResult As String = String.Empty
		Try
			If description.Trim = "" Then Return strResult
			If description.ToUpper.IndexOf(StringTable.ReadString(13186)) > EmbeddedResource.ReadInt32(17916) Then
				strResult = StringTable.ReadString(13186)
			ElseIf description.ToUpper.IndexOf(StringTable.ReadString(22909)) > EmbeddedResource.ReadInt32(17920) Then
				strResult = StringTable.ReadString(22909)
			ElseIf description.ToUpper.IndexOf(StringTable.ReadString(54085)) > EmbeddedResource.ReadInt32(17924) Then
				strResult = StringTable.ReadString(4293)
			ElseIf description.ToUpper.IndexOf(StringTable.ReadString(10768)) > EmbeddedResource.ReadInt32(17928) Then
				strResult = StringTable.ReadString(10768)
			ElseIf description.ToUpper.IndexOf(StringTable.ReadString(3664)) > EmbeddedResource.ReadInt32(17932) Then
				strResult = StringTable.ReadString(3664)
			ElseIf description.ToUpper.IndexOf(StringTable.ReadString(54094)) > EmbeddedResource.ReadInt32(17936) Then
				strResult = StringTable.ReadString(10763)
			ElseIf description.ToUpper.IndexOf(StringTable.ReadString(54101)) > EmbeddedResource.ReadInt32(17940) Then
				strResult = StringTable.ReadString(10763)
			ElseIf description.ToUpper.IndexOf(StringTable.ReadString(15034)) > EmbeddedResource.ReadInt32(17944) Then
				strResult = StringTable.ReadString(15034)
			ElseIf description.ToUpper.IndexOf(StringTable.ReadString(4557)) > EmbeddedResource.ReadInt32(17948) Then
				strResult = StringTable.ReadString(4557)
			ElseIf description.ToUpper.IndexOf(StringTable.ReadString(35466)) > EmbeddedResource.ReadInt32(17952) Then
				strResult = StringTable.ReadString(35466)
			ElseIf description.ToUpper.IndexOf(StringTable.ReadString(12527)) > EmbeddedResource.ReadInt32(17956) Then
				strResult = StringTable.ReadString(12527)
			ElseIf description.ToUpper.IndexOf(StringTable.ReadString(15480)) > EmbeddedResource.ReadInt32(17960) Then
				strResult = StringTable.ReadString(15480)
			End If
		Catch
			' Any exception produces the same empty result as a blank description or a description
			' that matches no branch.
			strResult = String.Empty
		End Try
		Return strResult
	End Function
End Class
