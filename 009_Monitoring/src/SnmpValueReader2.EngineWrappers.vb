' Part of the SnmpValueReader2 class. It sorts meter result items into four fixed used/total
' string pairs or a list of Reading objects, and records each item's state through SetValueState.
' It also wraps calls to SnmpClient, SnmpQuery and MibValueReader. IsEncodingConfigured and
' GetLanguage read the localization object that ApplyLocalization stores on SnmpClient.
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports Support

Partial Friend Class SnmpValueReader2
#Region "Public members"

#End Region

#Region "Private Interface"

    ''' <summary>
    ''' Each item's field number, minus a base read from the embedded resource, picks its slot.
    ''' Offsets 0 to 3 fill t1/n1 through t4/n4, and any other offset becomes a Reading in the
    ''' returned list. An empty dictionary returns an empty list and leaves every ByRef string
    ''' unchanged. A second item for the same slot overwrites the first.
    ''' </summary>
    Private Function CollectValueRecords(propertyRequests As Dictionary(Of DataField, ResultItem), ByRef t1 As String, ByRef n1 As String, ByRef t2 As String, ByRef n2 As String, ByRef t3 As String, ByRef n3 As String, ByRef t4 As String, ByRef n4 As String) As List(Of Reading)
        Dim propertyRequestItem As ResultItem

        Dim ret As New List(Of Reading)

        For Each propertyRequest As KeyValuePair(Of DataField, ResultItem) In propertyRequests
            propertyRequestItem = propertyRequest.Value

            ' For example, with a base of B, a field of B+2 gives offset 2 and fills t3/n3, while
            ' B+7 falls to Case Else.
            Select Case CInt(propertyRequestItem.Field) - EmbeddedResource.ReadInt32(16580)
                Case 0
                    t1 = CStr(propertyRequestItem.UsedAmount)
                    n1 = CStr(propertyRequestItem.TotalAmount)

                    ' Slot items record their state twice, under two different string-table
                    ' prefixes joined to the item name. Each item must implement IMeterState, or
                    ' DirectCast throws InvalidCastException.
                    SetValueState(StringTable.ReadString(52478) & (DirectCast(propertyRequestItem, IMeterState)).Name, (DirectCast(propertyRequestItem, IMeterState)).State)
                    SetValueState(StringTable.ReadString(52521) & (DirectCast(propertyRequestItem, IMeterState)).Name, (DirectCast(propertyRequestItem, IMeterState)).State)
                Case 1

                    t2 = CStr(propertyRequestItem.UsedAmount)
                    n2 = CStr(propertyRequestItem.TotalAmount)

                    SetValueState(StringTable.ReadString(52478) & (DirectCast(propertyRequestItem, IMeterState)).Name, (DirectCast(propertyRequestItem, IMeterState)).State)
                    SetValueState(StringTable.ReadString(52521) & (DirectCast(propertyRequestItem, IMeterState)).Name, (DirectCast(propertyRequestItem, IMeterState)).State)
                Case 2

                    t3 = CStr(propertyRequestItem.UsedAmount)
                    n3 = CStr(propertyRequestItem.TotalAmount)

                    SetValueState(StringTable.ReadString(52478) & (DirectCast(propertyRequestItem, IMeterState)).Name, (DirectCast(propertyRequestItem, IMeterState)).State)
                    SetValueState(StringTable.ReadString(52521) & (DirectCast(propertyRequestItem, IMeterState)).Name, (DirectCast(propertyRequestItem, IMeterState)).State)
                Case 3

                    t4 = CStr(propertyRequestItem.UsedAmount)
                    n4 = CStr(propertyRequestItem.TotalAmount)

                    SetValueState(StringTable.ReadString(52478) & (DirectCast(propertyRequestItem, IMeterState)).Name, (DirectCast(propertyRequestItem, IMeterState)).State)
                    SetValueState(StringTable.ReadString(52521) & (DirectCast(propertyRequestItem, IMeterState)).Name, (DirectCast(propertyRequestItem, IMeterState)).State)
                Case Else
                    ' Only list items keep Percent, and their StatusCode is cast straight to
                    ' SnmpErrorCodes.ErrorCode.
                    ret.Add(New Reading((DirectCast(propertyRequestItem, IMeterState)).Name, propertyRequestItem.UsedAmount, propertyRequestItem.TotalAmount) With {
                        .Percent = propertyRequestItem.Percent,
                        .Status = CType(propertyRequestItem.StatusCode, SnmpErrorCodes.ErrorCode)
                    })
                    ' List items record their state once, under a prefix different from the slot
                    ' items.
                    SetValueState(StringTable.ReadString(6578) & (DirectCast(propertyRequestItem, IMeterState)).Name, (DirectCast(propertyRequestItem, IMeterState)).State)
            End Select
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Returns the first resource-held flag when the key is missing, when the comparison of
    ''' UsedAmount against the threshold equals the resource flag, or when used equals total.
    ''' Otherwise it returns the second flag. OrElse short-circuits, so readings(key) is only
    ''' indexed once the key is known to exist.
    ''' </summary>
    Private Function MatchesKey(readings As Dictionary(Of String, Reading), key As String) As Boolean
        If (Not readings.ContainsKey(key) OrElse
            (readings(key).UsedAmount > EmbeddedResource.ReadInt32(16612)) = (EmbeddedResource.ReadInt32(16616) <> 0) OrElse
                readings(key).UsedAmount = readings(key).TotalAmount) Then
            Return EmbeddedResource.ReadInt32(16620) <> 0
        Else
            Return EmbeddedResource.ReadInt32(16624) <> 0
        End If
    End Function

#End Region

#Region "Interface to DE Engine"

    ' Wrapper function between PF and DE
    Public Sub ApplyLocalization(deviceName As String, modelName As String, index As Integer, accessMode As String, languageCode As String)
        Dim oTmpLanguage As SnmpValueLoader
        ' The loader gets device, model, index, client, access mode, config entries and language
        ' code. Only its PrimaryLocalization is kept, and it goes onto SnmpClient so the other
        ' wrappers see it.
        oTmpLanguage = New SnmpValueLoader(deviceName, modelName, index, SnmpClient, accessMode, Config.Entries, languageCode)
        SnmpClient.GeneralCurrentLocalization = oTmpLanguage.PrimaryLocalization
    End Sub

    ' Wrapper function between PF and DE
    Public Function IsEncodingConfigured() As Boolean
        Return SnmpClient.GeneralCurrentLocalization.IsEncodingSet
    End Function

    ' Wrapper function between PF and DE
    Public Function GetLanguage() As String
        Return SnmpClient.GeneralCurrentLocalization.Language
    End Function

    ' Wrapper function between PF and DE
    Private Function FilterCharacters(text As String) As String
        Dim sRet As String
        Dim i As Integer
        Dim o As Char

        sRet = ""
        ' Start and step come from the embedded resource. Each visited character is kept unless it
        ' equals one of the string-table entries checked below.
        For i = EmbeddedResource.ReadInt32(16628) To text.Length - 1 Step EmbeddedResource.ReadInt32(16652)
            o = text(i)
            If CStr(o) <> StringTable.ReadString(52558) AndAlso CStr(o) <> StringTable.ReadString(52561) AndAlso CStr(o) <> StringTable.ReadString(52566) AndAlso CStr(o) <> StringTable.ReadString(52569) AndAlso CStr(o) <> StringTable.ReadString(52561) Then
                sRet = sRet & CStr(o)
            End If
        Next

        Return sRet
    End Function

    ' Wrapper function between PF and DE
    Public Function FormatResult(pointId As String, accessMode As String, pointType As String, defaultText As String, index As Integer) As String
        Dim sStatement As String
        Dim sValue As String
        sValue = ""
        ' Only one access mode triggers a MIB query. Any other mode leaves sValue empty, so the
        ' result is "".
        Select Case accessMode
            Case StringTable.ReadString(4587)
                sValue = SnmpQuery.QueryMibValue(pointId, pointType, index, SnmpClient)
        End Select
        ' A Nothing or whitespace-only value yields an empty statement instead of a wrapped one.
        If Not sValue Is Nothing AndAlso sValue.Trim() <> "" Then
            sStatement = StringTable.ReadString(52572) & sValue & StringTable.ReadString(4647)
        Else
            sStatement = ""
        End If
        Return sStatement
    End Function

    ' Wrapper function between PF and DE
    Public Function GetPointValue(pointId As String, pointType As String, index As Integer) As Integer
        Dim cTempVal As PFDataValue
        Dim nTempVal As MibValueReader.ResultCode

        ' The read value is converted through CInt into a ResultCode. A value that CInt cannot
        ' convert throws here.
        cTempVal = MibValueReader.ReadDataValue(pointId.ToString, pointType, index, SnmpClient)
        nTempVal = CType(CInt(cTempVal.value), MibValueReader.ResultCode)

        Dim isEnabled As Boolean = EmbeddedResource.ReadInt32(16664) <> 0

        ' When the equality of the result code with a resource constant matches isEnabled, an
        ' index below a resource bound is replaced by a resource value. The method returns the
        ' index, never the read value.
        If isEnabled = (CInt(nTempVal) = EmbeddedResource.ReadInt32(16668)) Then
            If index < EmbeddedResource.ReadInt32(16672) Then
                index = EmbeddedResource.ReadInt32(16676)
            End If
        End If

        Return index

    End Function

    ' Wrapper function between PF and DE
    Private Function HasUpperPrefix(value As String) As Boolean
        ' Trimming and upper-casing first means leading whitespace and letter case do not affect
        ' the prefix match.
        If value.Trim().ToUpper().StartsWith(StringTable.ReadString(34215)) Then
            Return EmbeddedResource.ReadInt32(16716) <> 0
        Else
            Return EmbeddedResource.ReadInt32(16720) <> 0
        End If

    End Function

#End Region

End Class
