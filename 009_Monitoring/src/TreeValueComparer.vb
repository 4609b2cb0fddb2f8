''' <summary>
''' Builds a key-to-key mapping from two Printer MIB subtree walks during construction and stores
''' each pair in the inherited ResultCache. Both walks are wrapped in IndexedDictionary so their
''' keys can be listed in order. The lists are paired by position only when the first holds more
''' than three entries and both have the same count.
''' </summary>
Friend Class TreeValueComparer
    Inherits SnmpScanner

    Public Sub New(ByVal deviceIp As String, ByVal community As String, ByVal version As Integer, ByRef snmpHelper As ISnmpClient)

        MyBase.New(snmpHelper)

        Dim _pageCountDic As Support.IndexedDictionary(Of String, String) = New Support.IndexedDictionary(Of String, String)(snmpHelper.SNMP_GetAllTreeValues(deviceIp, "1.3.6.1.2.1.43.10.2.1.4.1", community, version, 1 = 1, 1 = 1))
        Dim _pageSizeDic As Support.IndexedDictionary(Of String, String) = New Support.IndexedDictionary(Of String, String)(snmpHelper.SNMP_GetAllTreeValues(deviceIp, "1.3.6.1.2.1.43.16.1.1.2.1", community, version, 1 = 1, 1 = 1))

        If Not _pageCountDic Is Nothing AndAlso _pageCountDic.Count > 3 AndAlso Not _pageSizeDic Is Nothing Then
            If _pageSizeDic.Count = _pageCountDic.Count Then
                Dim list_1 As Generic.List(Of String) = _pageCountDic.getKeys()
                Dim list_2 As Generic.List(Of String) = _pageSizeDic.getKeys()

                ' Each first-tree key is matched with the second-tree key at the same index. Pairs
                ' with an empty first key, a Nothing second key, or a second key that trims to ":"
                ' are skipped.
                For Each good_key As String In list_1
                    Dim key As String = list_2(list_1.IndexOf(good_key))

                    If Not String.IsNullOrEmpty(good_key) AndAlso Not key Is Nothing Then
                        If Not key.Trim() = ":" Then
                            ResultCache.Add(good_key, key)
                        End If

                    End If
                Next
            End If
        End If

    End Sub

End Class
