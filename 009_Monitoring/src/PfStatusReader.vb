' Reads six parallel SNMP value trees for one device and flattens them into ResultCache, with one
' row per index of the slot tree. GetTypeName and GetSlotName turn each row's numeric type and
' slot entries into a readable key. AddToDictionaryIfNotNull then stores the row's four data
' values under that key and under three prefixed variants of it. All the work happens in the
' constructor, so the cache and PfState are final once it returns.
Imports IXMEBEX.Fallback.PELRARIO.Common

Friend Class PfStatusReader
    Inherits SnmpScanner

    ''' <summary>
    ''' Default state, kept unless one of the constructor's two checks replaces it.
    ''' </summary>
    Private _pfState As PFValueState.[Enum] = CType(EmbeddedResource.ReadInt32(22628), PFValueState.[Enum])

    Public Sub New(model As String, machineName As String, vendorOid As Integer, ByRef client As ISnmpClient)
        MyBase.New(client)
        Dim slotList As List(Of String)
        Dim typeList As List(Of String)
        Dim firstValueList As List(Of String)
        Dim secondValueList As List(Of String)
        Dim thirdValueList As List(Of String)
        Dim fourthValueList As List(Of String)

        ' Each tree is fetched whole and only its values are kept, in order. The six lists are
        ' later matched purely by position, so a row's fields line up only if the trees return
        ' their entries in the same order.
        slotList = New Support.IndexedDictionary(Of String, String)(CType(client.SNMP_GetAllTreeValues(model, StringTable.ReadString(68954), machineName, vendorOid, EmbeddedResource.ReadInt32(22632) <> 0, EmbeddedResource.ReadInt32(22636) <> 0), IDictionary(Of String, String))).ToValueList()
        typeList = New Support.IndexedDictionary(Of String, String)(CType(client.SNMP_GetAllTreeValues(model, StringTable.ReadString(69025), machineName, vendorOid, EmbeddedResource.ReadInt32(22640) <> 0, EmbeddedResource.ReadInt32(22644) <> 0), IDictionary(Of String, String))).ToValueList()
        firstValueList = New Support.IndexedDictionary(Of String, String)(CType(client.SNMP_GetAllTreeValues(model, StringTable.ReadString(69096), machineName, vendorOid, EmbeddedResource.ReadInt32(22648) <> 0, EmbeddedResource.ReadInt32(22652) <> 0), IDictionary(Of String, String))).ToValueList()
        secondValueList = New Support.IndexedDictionary(Of String, String)(CType(client.SNMP_GetAllTreeValues(model, StringTable.ReadString(69167), machineName, vendorOid, EmbeddedResource.ReadInt32(22656) <> 0, EmbeddedResource.ReadInt32(22660) <> 0), IDictionary(Of String, String))).ToValueList()
        thirdValueList = New Support.IndexedDictionary(Of String, String)(CType(client.SNMP_GetAllTreeValues(model, StringTable.ReadString(69238), machineName, vendorOid, EmbeddedResource.ReadInt32(22664) <> 0, EmbeddedResource.ReadInt32(22668) <> 0), IDictionary(Of String, String))).ToValueList()
        fourthValueList = New Support.IndexedDictionary(Of String, String)(CType(client.SNMP_GetAllTreeValues(model, StringTable.ReadString(69309), machineName, vendorOid, EmbeddedResource.ReadInt32(22672) <> 0, EmbeddedResource.ReadInt32(22676) <> 0), IDictionary(Of String, String))).ToValueList()

        ' The slot count alone decides this first state change. The null check below runs
        ' afterwards, so when both conditions hold, the null-check state is the one that remains.
        If slotList.Count >= EmbeddedResource.ReadInt32(22680) Then
            _pfState = CType(EmbeddedResource.ReadInt32(22684), PFValueState.[Enum])
        End If
        ' A Nothing in any of the six lists sets this state, but the loop still runs. Nothing data
        ' values are later dropped by AddToDictionaryIfNotNull.
        If slotList.Contains(Nothing) OrElse typeList.Contains(Nothing) OrElse firstValueList.Contains(Nothing) OrElse secondValueList.Contains(Nothing) OrElse thirdValueList.Contains(Nothing) OrElse fourthValueList.Contains(Nothing) Then
            _pfState = CType(EmbeddedResource.ReadInt32(22688), PFValueState.[Enum])
        End If

        ' Rows are driven by the slot list only. The other lists may be longer or shorter, and
        ' their entries beyond the slot list's range are never read.
        For i As Integer = EmbeddedResource.ReadInt32(22696) To slotList.Count - EmbeddedResource.ReadInt32(22692) Step EmbeddedResource.ReadInt32(22724)
            Dim slotValue As String
            ' Each of these bound checks gives an empty string for an index past that list's end
            ' instead of throwing. A short list therefore yields blank fields for its missing
            ' rows, and a blank data field is never stored.
            If slotList.Count - EmbeddedResource.ReadInt32(22700) >= i Then
                slotValue = slotList(i)
            Else
                slotValue = ""
            End If
            Dim typeValue As String
            If typeList.Count - EmbeddedResource.ReadInt32(22704) >= i Then
                typeValue = typeList(i)
            Else
                typeValue = ""
            End If
            Dim firstValue As String
            If firstValueList.Count - EmbeddedResource.ReadInt32(22708) >= i Then
                firstValue = firstValueList(i)
            Else
                firstValue = ""
            End If
            Dim secondValue As String
            If secondValueList.Count - EmbeddedResource.ReadInt32(22712) >= i Then
                secondValue = secondValueList(i)
            Else
                secondValue = ""
            End If
            Dim thirdValue As String
            If thirdValueList.Count - EmbeddedResource.ReadInt32(22716) >= i Then
                thirdValue = thirdValueList(i)
            Else
                thirdValue = ""
            End If
            Dim fourthValue As String
            If fourthValueList.Count - EmbeddedResource.ReadInt32(22720) >= i Then
                fourthValue = fourthValueList(i)
            Else
                fourthValue = ""
            End If

            ' CInt throws on an empty or non-numeric string. A row with a missing type or slot
            ' entry is therefore skipped. The first value is stored
            ' under the bare key, and the other three are stored under prefixed keys.
            If String.Equals(typeValue, "") OrElse String.Equals(slotValue, "") Then Continue For
            ' Example: a type of 9 and a slot that hits no named case give the shared fallback
            ' prefix followed by 9, then the same prefix followed by the raw slot number.
            Dim key As String = GetTypeName(CInt(typeValue)) & GetSlotName(CInt(slotValue))
            ' Because AddToDictionaryIfNotNull never overwrites, two rows that map to the same key
            ' keep the earlier row's values.
            AddToDictionaryIfNotNull(key, firstValue, ResultCache)
            AddToDictionaryIfNotNull(StringTable.ReadString(69380) & key, secondValue, ResultCache)
            AddToDictionaryIfNotNull(StringTable.ReadString(69395) & key, thirdValue, ResultCache)
            AddToDictionaryIfNotNull(StringTable.ReadString(69420) & key, fourthValue, ResultCache)
        Next
    End Sub

    ''' <summary>
    ''' Reflects the checks made in the constructor and does not query the device again.
    ''' </summary>
    Public ReadOnly Property PfState() As PFValueState.[Enum]
        Get
            Return _pfState
        End Get
    End Property

    ''' <summary>
    ''' The slot number is shifted by a stored offset before matching, and only the shifted values
    ''' 0, 1, 5, 6 and 7 have names. Shifted values 2, 3 and 4 and all others fall through to the
    ''' fallback, which appends the unshifted value, not the shifted one.
    ''' </summary>
    Private Function GetSlotName(ByVal value As Integer) As String
        Dim result As String = ""
        Select Case value - EmbeddedResource.ReadInt32(22620)
            Case 0
                result = StringTable.ReadString(47945)
            Case 1
                result = StringTable.ReadString(47954)
            Case 5
                result = StringTable.ReadString(47975)
            Case 6
                result = StringTable.ReadString(47994)
            Case 7
                result = StringTable.ReadString(48013)
            Case Else
                result = StringTable.ReadString(363) & CStr(value)
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Maps type numbers 0 to 4 to fixed names. Any other number, including a negative one, becomes
    ''' the same fallback prefix used for slots followed by the number.
    ''' </summary>
    Private Function GetTypeName(ByVal value As Integer) As String
        Dim result As String = ""
        Select Case value
            Case 0
                result = StringTable.ReadString(47891)
            Case 1
                result = StringTable.ReadString(47912)
            Case 2
                result = StringTable.ReadString(47925)
            Case 3
                result = StringTable.ReadString(47936)
            Case 4
                result = StringTable.ReadString(21991)
            Case Else
                result = StringTable.ReadString(363) & CStr(value)
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Stores data only when it is non-empty and differs from one reserved string, compared
    ''' case-insensitively or exactly depending on a stored flag. An existing key is left untouched,
    ''' so the first value written for a key wins.
    ''' </summary>
    Private Sub AddToDictionaryIfNotNull(mpn As String, data As String, ByRef returnDict As Dictionary(Of String, String))
        If Not String.IsNullOrEmpty(data) Then
            If StrComp(data, StringTable.ReadString(35230), If(EmbeddedResource.ReadInt32(22624) <> 0, CompareMethod.Text, CompareMethod.Binary)) <> 0 Then
                If Not returnDict.ContainsKey(mpn) Then
                    returnDict.Add(mpn, data)
                End If
            End If
        End If
    End Sub

End Class
