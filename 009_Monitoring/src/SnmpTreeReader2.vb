' Reads seventeen SNMP subtrees from one device and turns them into named result variables in the
' ResultCache dictionary. Each subtree walk is flattened into an ordered list of values, and a
' value's position in its list is treated as its row number across every list. A configured count
' and value test on the first list picks one of two paths. One path stores a single value per list
' under fixed names. The other path walks every row and builds names from a port label made by
' GetLegacyComPortType. All writes go through AddVariableToResults, which drops empty or excluded
' values and keeps only the first value for each name.
Imports IXMEBEX.Edge.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports Support

''' <summary>
''' Does all of its work in the constructor, so the result variables are filled as soon as an
''' instance is built.
''' </summary>
Class SnmpTreeReader2
    Inherits SnmpScanner

    Public Sub New(ByVal assetIP As String, ByVal community As String, ByVal timeout As Integer, ByRef m_iSnmp As ISnmpClient)
        ' The base class gets the same SNMP client before any walks run.
        MyBase.New(m_iSnmp)
        ' Each walk passes the asset address, a subtree root, the community and the timeout, plus
        ' two flags that are true when their configured integers are nonzero. The returned object
        ' is cast to IDictionary(Of String, String), which throws if it is some other type. It is
        ' then wrapped and reduced to its values in order, so only positions are kept and the keys
        ' are lost.
        Dim Rx_DropList As List(Of String) = (New IndexedDictionary(Of String, String)(CType(m_iSnmp.SNMP_GetAllTreeValues(assetIP, StringTable.ReadString(69466), community, timeout,
                                  EmbeddedResource.ReadInt32(22732) <> 0,
                                  EmbeddedResource.ReadInt32(22736) <> 0), IDictionary(Of String, String)))).ToValueList()
        ' Follows the same pattern as the first walk. The lists line up only through the order
        ' each walk returns, not through any shared key.
        Dim TX_DropList As List(Of String) = (New IndexedDictionary(Of String, String)(CType(m_iSnmp.SNMP_GetAllTreeValues(assetIP, StringTable.ReadString(69537), community, timeout,
                                  EmbeddedResource.ReadInt32(22740) <> 0,
                                  EmbeddedResource.ReadInt32(22744) <> 0), IDictionary(Of String, String)))).ToValueList()
        Dim Rx_IBList As List(Of String) = (New IndexedDictionary(Of String, String)(CType(m_iSnmp.SNMP_GetAllTreeValues(assetIP, StringTable.ReadString(69608), community, timeout,
                                  EmbeddedResource.ReadInt32(22748) <> 0,
                                  EmbeddedResource.ReadInt32(22752) <> 0), IDictionary(Of String, String)))).ToValueList()
        Dim TX_IBList As List(Of String) = (New IndexedDictionary(Of String, String)(CType(m_iSnmp.SNMP_GetAllTreeValues(assetIP, StringTable.ReadString(69679), community, timeout,
                                  EmbeddedResource.ReadInt32(22756) <> 0,
                                  EmbeddedResource.ReadInt32(22760) <> 0), IDictionary(Of String, String)))).ToValueList()
        Dim Rx_TPList As List(Of String) = (New IndexedDictionary(Of String, String)(CType(m_iSnmp.SNMP_GetAllTreeValues(assetIP, StringTable.ReadString(69750), community, timeout,
                                  EmbeddedResource.ReadInt32(22764) <> 0,
                                  EmbeddedResource.ReadInt32(22768) <> 0), IDictionary(Of String, String)))).ToValueList()
        Dim TX_TPList As List(Of String) = (New IndexedDictionary(Of String, String)(CType(m_iSnmp.SNMP_GetAllTreeValues(assetIP, StringTable.ReadString(69821), community, timeout,
                                  EmbeddedResource.ReadInt32(22772) <> 0,
                                  EmbeddedResource.ReadInt32(22776) <> 0), IDictionary(Of String, String)))).ToValueList()
        Dim PortNames_DropList As List(Of String) = (New IndexedDictionary(Of String, String)(CType(m_iSnmp.SNMP_GetAllTreeValues(assetIP, StringTable.ReadString(69892), community, timeout,
                                  EmbeddedResource.ReadInt32(22780) <> 0,
                                  EmbeddedResource.ReadInt32(22784) <> 0), IDictionary(Of String, String)))).ToValueList()
        Dim PortTypes_DropList As List(Of String) = (New IndexedDictionary(Of String, String)(CType(m_iSnmp.SNMP_GetAllTreeValues(assetIP, StringTable.ReadString(69965), community, timeout,
                                  EmbeddedResource.ReadInt32(22788) <> 0,
                                  EmbeddedResource.ReadInt32(22792) <> 0), IDictionary(Of String, String)))).ToValueList()
        Dim PortStatus_DropList As List(Of String) = (New IndexedDictionary(Of String, String)(CType(m_iSnmp.SNMP_GetAllTreeValues(assetIP, StringTable.ReadString(70038), community, timeout,
                                  EmbeddedResource.ReadInt32(22796) <> 0,
                                  EmbeddedResource.ReadInt32(22800) <> 0), IDictionary(Of String, String)))).ToValueList()
        Dim InputIP_DropList As List(Of String) = (New IndexedDictionary(Of String, String)(CType(m_iSnmp.SNMP_GetAllTreeValues(assetIP, StringTable.ReadString(70111), community, timeout,
                                  EmbeddedResource.ReadInt32(22804) <> 0,
                                  EmbeddedResource.ReadInt32(22808) <> 0), IDictionary(Of String, String)))).ToValueList()
        Dim UpTime_DropList As List(Of String) = (New IndexedDictionary(Of String, String)(CType(m_iSnmp.SNMP_GetAllTreeValues(assetIP, StringTable.ReadString(70184), community, timeout,
                                  EmbeddedResource.ReadInt32(22812) <> 0,
                                  EmbeddedResource.ReadInt32(22816) <> 0), IDictionary(Of String, String)))).ToValueList()
        ' The numbered statistic lists are read the same way and are used in both branches exactly
        ' like the named lists.
        Dim Stat12_List As List(Of String) = (New IndexedDictionary(Of String, String)(CType(m_iSnmp.SNMP_GetAllTreeValues(assetIP, StringTable.ReadString(70257), community, timeout,
                                  EmbeddedResource.ReadInt32(22820) <> 0,
                                  EmbeddedResource.ReadInt32(22824) <> 0), IDictionary(Of String, String)))).ToValueList()
        Dim Stat13_List As List(Of String) = (New IndexedDictionary(Of String, String)(CType(m_iSnmp.SNMP_GetAllTreeValues(assetIP, StringTable.ReadString(70330), community, timeout,
                                  EmbeddedResource.ReadInt32(22828) <> 0,
                                  EmbeddedResource.ReadInt32(22832) <> 0), IDictionary(Of String, String)))).ToValueList()
        Dim Stat14_List As List(Of String) = (New IndexedDictionary(Of String, String)(CType(m_iSnmp.SNMP_GetAllTreeValues(assetIP, StringTable.ReadString(70403), community, timeout,
                                  EmbeddedResource.ReadInt32(22836) <> 0,
                                  EmbeddedResource.ReadInt32(22840) <> 0), IDictionary(Of String, String)))).ToValueList()
        Dim Stat15_List As List(Of String) = (New IndexedDictionary(Of String, String)(CType(m_iSnmp.SNMP_GetAllTreeValues(assetIP, StringTable.ReadString(70476), community, timeout,
                                  EmbeddedResource.ReadInt32(22844) <> 0,
                                  EmbeddedResource.ReadInt32(22848) <> 0), IDictionary(Of String, String)))).ToValueList()
        Dim Stat16_List As List(Of String) = (New IndexedDictionary(Of String, String)(CType(m_iSnmp.SNMP_GetAllTreeValues(assetIP, StringTable.ReadString(70549), community, timeout,
                                  EmbeddedResource.ReadInt32(22852) <> 0,
                                  EmbeddedResource.ReadInt32(22856) <> 0), IDictionary(Of String, String)))).ToValueList()
        Dim Stat17_List As List(Of String) = (New IndexedDictionary(Of String, String)(CType(m_iSnmp.SNMP_GetAllTreeValues(assetIP, StringTable.ReadString(70622), community, timeout,
                                  EmbeddedResource.ReadInt32(22860) <> 0,
                                  EmbeddedResource.ReadInt32(22864) <> 0), IDictionary(Of String, String)))).ToValueList()
        ' AndAlso makes sure the first list is indexed only after its count matches the configured
        ' count. A list of the wrong length therefore goes straight to the per-row branch instead
        ' of throwing.
        If Rx_DropList.Count = EmbeddedResource.ReadInt32(22868) AndAlso Rx_DropList(EmbeddedResource.ReadInt32(22872)) = StringTable.ReadString(3988) Then
            ' One configured position is used for every list in this branch.
            Dim DropListIndex As Integer = EmbeddedResource.ReadInt32(22880)
            ' Each list is compared against its own configured count. A list whose length differs
            ' is skipped silently, and its variable is left unset.
            If TX_DropList.Count = EmbeddedResource.ReadInt32(22884) Then
                ' This fixed name is the same string used at the special-row branch below and
                ' returned for code 4 by GetLegacyComPortType. Because the first write wins, only
                ' one of those writes can land.
                AddVariableToResults(StringTable.ReadString(27956), TX_DropList(DropListIndex), ResultCache)
            End If
            If Rx_IBList.Count = EmbeddedResource.ReadInt32(22888) Then
                AddVariableToResults(StringTable.ReadString(70695), Rx_IBList(DropListIndex), ResultCache)
            End If
            If TX_IBList.Count = EmbeddedResource.ReadInt32(22892) Then
                AddVariableToResults(StringTable.ReadString(70716), TX_IBList(DropListIndex), ResultCache)
            End If
            If Rx_TPList.Count = EmbeddedResource.ReadInt32(22896) Then
                AddVariableToResults(StringTable.ReadString(70737), Rx_TPList(DropListIndex), ResultCache)
            End If
            If TX_TPList.Count = EmbeddedResource.ReadInt32(22900) Then
                AddVariableToResults(StringTable.ReadString(70770), TX_TPList(DropListIndex), ResultCache)
            End If
            If PortNames_DropList.Count = EmbeddedResource.ReadInt32(22904) Then
                AddVariableToResults(StringTable.ReadString(70789), PortNames_DropList(DropListIndex), ResultCache)
            End If
            If PortTypes_DropList.Count = EmbeddedResource.ReadInt32(22908) Then
                AddVariableToResults(StringTable.ReadString(70814), PortTypes_DropList(DropListIndex), ResultCache)
            End If
            If PortStatus_DropList.Count = EmbeddedResource.ReadInt32(22912) Then
                AddVariableToResults(StringTable.ReadString(70845), PortStatus_DropList(DropListIndex), ResultCache)
            End If
            If InputIP_DropList.Count = EmbeddedResource.ReadInt32(22916) Then
                AddVariableToResults(StringTable.ReadString(70874), InputIP_DropList(DropListIndex), ResultCache)
            End If
            If UpTime_DropList.Count = EmbeddedResource.ReadInt32(22920) Then
                AddVariableToResults(StringTable.ReadString(70917), UpTime_DropList(DropListIndex), ResultCache)
            End If
            If Stat12_List.Count = EmbeddedResource.ReadInt32(22924) Then
                AddVariableToResults(StringTable.ReadString(70958), Stat12_List(DropListIndex), ResultCache)
            End If
            If Stat13_List.Count = EmbeddedResource.ReadInt32(22928) Then
                AddVariableToResults(StringTable.ReadString(70977), Stat13_List(DropListIndex), ResultCache)
            End If
            If Stat14_List.Count = EmbeddedResource.ReadInt32(22932) Then
                AddVariableToResults(StringTable.ReadString(71004), Stat14_List(DropListIndex), ResultCache)
            End If
            If Stat15_List.Count = EmbeddedResource.ReadInt32(22936) Then
                AddVariableToResults(StringTable.ReadString(71023), Stat15_List(DropListIndex), ResultCache)
            End If
            If Stat16_List.Count = EmbeddedResource.ReadInt32(22940) Then
                AddVariableToResults(StringTable.ReadString(71050), Stat16_List(DropListIndex), ResultCache)
            End If
            If Stat17_List.Count = EmbeddedResource.ReadInt32(22944) Then
                AddVariableToResults(StringTable.ReadString(71069), Stat17_List(DropListIndex), ResultCache)
            End If
        Else
            ' Runs once per value of the first list. An empty first list adds nothing at all.
            For index = 0 To Rx_DropList.Count - 1
                Dim prefix As String
                ' Because the loop bound comes from this same list, this test holds on every pass,
                ' and the empty-string fallback below is never reached.
                If Rx_DropList.Count - 1 >= index Then
                    prefix = Rx_DropList(index)
                Else
                    prefix = ""
                End If

                ' The row's value is converted with CInt, which throws on text that is not
                ' numeric. For example, "1" maps to the label for case 1, and "7" maps to the
                ' default label followed by 7.
                Dim port As String = GetLegacyComPortType(CInt(prefix))
                ' A row whose value equals this configured string gets the same fixed names used
                ' in the single-entry branch for its first two variables, instead of port-prefixed
                ' names.
                If prefix = StringTable.ReadString(23184) Then
                    AddVariableToResults(StringTable.ReadString(27956), If(TX_DropList.Count - 1 >= index, TX_DropList(index), ""), ResultCache)
                Else
                    ' The name is built from a shared leading string followed by the port label.
                    ' Every other field adds the port label in front of a suffix.
                    AddVariableToResults(StringTable.ReadString(71096) & port, If(TX_DropList.Count - 1 >= index, TX_DropList(index), ""), ResultCache)
                End If
                If prefix = StringTable.ReadString(23184) Then
                    AddVariableToResults(StringTable.ReadString(70695), If(Rx_IBList.Count - 1 >= index, Rx_IBList(index), ""), ResultCache)
                Else
                    ' This name ends with the same suffix used at the next receive field, but the
                    ' extra leading string makes it a different key, so both are stored.
                    AddVariableToResults(StringTable.ReadString(71096) & port & StringTable.ReadString(71107), If(Rx_IBList.Count - 1 >= index, Rx_IBList(index), ""), ResultCache)
                End If
                ' Every lookup from here on checks whether the list reaches this row and uses an
                ' empty string if it does not, and AddVariableToResults then drops that value. For
                ' example, with five rows and a three-value list, rows 3 and 4 add nothing for
                ' that list.
                AddVariableToResults(port & StringTable.ReadString(46802), If(TX_IBList.Count - 1 >= index, TX_IBList(index), ""), ResultCache)
                AddVariableToResults(port & StringTable.ReadString(71107), If(Rx_TPList.Count - 1 >= index, Rx_TPList(index), ""), ResultCache)
                AddVariableToResults(port & StringTable.ReadString(71120), If(TX_TPList.Count - 1 >= index, TX_TPList(index), ""), ResultCache)
                ' If two rows produce the same port label, they build identical names, and only
                ' the earlier row's values are kept.
                AddVariableToResults(port & StringTable.ReadString(71131), If(PortNames_DropList.Count - 1 >= index, PortNames_DropList(index), ""), ResultCache)
                AddVariableToResults(port & StringTable.ReadString(13138), If(PortTypes_DropList.Count - 1 >= index, PortTypes_DropList(index), ""), ResultCache)
                AddVariableToResults(port & StringTable.ReadString(47945), If(PortStatus_DropList.Count - 1 >= index, PortStatus_DropList(index), ""), ResultCache)
                AddVariableToResults(port & StringTable.ReadString(71148), If(InputIP_DropList.Count - 1 >= index, InputIP_DropList(index), ""), ResultCache)
                AddVariableToResults(port & StringTable.ReadString(71171), If(UpTime_DropList.Count - 1 >= index, UpTime_DropList(index), ""), ResultCache)
                AddVariableToResults(port & StringTable.ReadString(71192), If(Stat12_List.Count - 1 >= index, Stat12_List(index), ""), ResultCache)
                AddVariableToResults(port & StringTable.ReadString(71203), If(Stat13_List.Count - 1 >= index, Stat13_List(index), ""), ResultCache)
                AddVariableToResults(port & StringTable.ReadString(71222), If(Stat14_List.Count - 1 >= index, Stat14_List(index), ""), ResultCache)
                AddVariableToResults(port & StringTable.ReadString(71233), If(Stat15_List.Count - 1 >= index, Stat15_List(index), ""), ResultCache)
                AddVariableToResults(port & StringTable.ReadString(71252), If(Stat16_List.Count - 1 >= index, Stat16_List(index), ""), ResultCache)
                ' If the list's length differs, rows beyond its end give an empty string, just as
                ' for every other field in this loop.
                AddVariableToResults(port & StringTable.ReadString(71263), If(Stat17_List.Count - 1 >= index, Stat17_List(index), ""), ResultCache)
            Next index
        End If
    End Sub

    ''' <summary>
    ''' Maps a numeric row code to a port label: codes 0, 1, 4 and 5 have fixed labels, and any
    ''' other code gets a generic label with the number attached.
    ''' </summary>
    Private Function GetLegacyComPortType(ByVal index As Integer) As String
        Dim val As String = ""
        Select Case index
            Case 0
                val = StringTable.ReadString(52397)
            Case 1
                val = StringTable.ReadString(69447)
            Case 4
                ' This label is the same string used as a fixed variable name in the constructor.
                ' A row with code 4 therefore produces names that start with that string.
                val = StringTable.ReadString(27956)
            Case 5
                val = StringTable.ReadString(21991)
            Case Else
                ' The & operator turns the integer into text, so code 9 becomes the generic label
                ' followed by "9". Negative codes keep their minus sign.
                val = StringTable.ReadString(363) & index
        End Select
        Return val
    End Function

    ''' <summary>
    ''' Adds a value to the store under the given name, with no effect if the value is filtered out
    ''' or the name is already present. Dictionary is a reference type, so the caller sees the
    ''' change even without ByRef.
    ''' </summary>
    Private Sub AddVariableToResults(ByVal variable As String, ByVal value As String, ByRef store As Dictionary(Of String, String))
        ' Null or empty values are skipped, as are values equal to one configured string. This is
        ' how every missing row in the per-row loop leaves its variable unset.
        If Not String.IsNullOrEmpty(value) AndAlso value <> StringTable.ReadString(35230) Then
            ' The key check keeps the first value for a name and ignores later ones, because
            ' Dictionary.Add would throw on a duplicate key.
            If Not store.ContainsKey(variable) Then store.Add(variable, value)
        End If
    End Sub

End Class
