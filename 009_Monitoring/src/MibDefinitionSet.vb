' Turns one XML poll report into string-keyed lists of values for device information, counters and
' supplies, plus one combined view. Populate drives everything in order: it reads two info paths
' into the device info, sums blade counts per mapped supply id, appends the counter-map paths,
' derives three group totals and their combined total from those counter keys, parses the supply
' nodes into a PollDataSet, and finally merges counters, supply data and device info into
' AllValues. The group sums depend on keys that only the counter-map loop writes, so that order
' must hold. Every exception is caught and traced, leaving the views holding whatever was filled
' before it.
Imports IXMEBEX.Edge.Common.Helpers

''' <summary>
''' Nothing in the class clears its dictionaries. A second Populate call on the same instance
''' appends to _deviceInfo, and its first Add into _allValues throws on a key already present; the
''' Catch then ends that call.
''' </summary>
Friend Class MibDefinitionSet

    ''' <summary>
    ''' Flat union of the counters, supply data and device info. It holds the same List instances as
    ''' those dictionaries, so changing a list through one view changes it in the other.
    ''' </summary>
    Private _allValues As New Dictionary(Of String, List(Of String))
    Private _counters As New Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' Stays the default structure, with all four dictionaries Nothing, until Populate reaches
    ''' ParseSupplies. An early exit, or an exception before that point, leaves it so.
    ''' </summary>
    Private _data As PollDataSet = Nothing
    Private _deviceInfo As New Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' _infoMap and _counterMap map an output key to the XML path whose value is stored under that
    ''' key. GetInfoMap and GetCounterMap build them lazily, once per instance.
    ''' </summary>
    Private _infoMap As Dictionary(Of String, String)
    Private _counterMap As Dictionary(Of String, String)
    ''' <summary>
    ''' Shared by all instances; used only to trace caught exceptions, and only when tracing is
    ''' enabled.
    ''' </summary>
    Private Shared _logger As AppendedLogger = AppendedLogger.GetLogger(StringTable.ReadString(88494))

#Region " Data "

    Public ReadOnly Property AllValues As Dictionary(Of String, List(Of String))
        Get
            Return _allValues
        End Get
    End Property

    ''' <summary>
    ''' Returns the current dictionary reference. Populate replaces _counters with a new dictionary,
    ''' so a reference taken before Populate does not see its results.
    ''' </summary>
    Public ReadOnly Property Counters As Dictionary(Of String, List(Of String))
        Get
            Return _counters
        End Get
    End Property

    Public ReadOnly Property Data As PollDataSet
        Get
            Return _data
        End Get
    End Property

    ''' <summary>
    ''' _deviceInfo is filled in place, so a reference taken earlier still sees what Populate adds.
    ''' </summary>
    Public ReadOnly Property DeviceInfo As Dictionary(Of String, List(Of String))
        Get
            Return _deviceInfo
        End Get
    End Property

#End Region

#Region " Populate "

    ''' <summary>
    ''' Fills every view from one report in a fixed order. Any exception ends the method and is only
    ''' traced, so the views keep whatever was filled before it and the caller gets no signal.
    ''' </summary>
    Public Sub Populate(ByVal report As ReportParser)

        Try
            ' A report flagged with an error, or with empty text, leaves every dictionary as it
            ' was and Data at its default.
            If report.HasError Then Exit Sub

            If String.IsNullOrEmpty(report.Text) Then
                Exit Sub
            End If

            Dim document As XmlDocumentWrapper = XmlDocumentWrapper.Create(report)

            'get the required map info 
            Dim infoMaps As Dictionary(Of String, String) = GetInfoMap()
            ' Each info entry is a key and an XML path. AddValue reads the path, turns the date
            ' key's seconds into a formatted date, and skips empty results.
            For Each map As KeyValuePair(Of String, String) In infoMaps
                AddValue(_deviceInfo, document, map.Key, map.Value)
            Next

            ' This replaces the dictionary rather than merging into it, so it must come before the
            ' counter-map loop below, or those values would be lost.
            _counters = ParseBladeCounts(document)

            Dim counterMaps As Dictionary(Of String, String) = GetCounterMap()

            ' Counter-map values are appended to the same dictionary; a key already produced by
            ' ParseBladeCounts gains a second list entry.
            For Each map As KeyValuePair(Of String, String) In counterMaps
                AddValue(_counters, document, map.Key, map.Value)
            Next

            ' The group sums read counter-map keys filled just above, so they must run after that
            ' loop. Each returns Nothing when none of its keys is present, and then no total key
            ' is written.
            Dim firstTotal As Integer? = SumFirstGroup(_counters)
            If firstTotal.HasValue Then
                ' If the total key already exists, the total is appended to its list rather than
                ' replacing it.
                If Not _counters.ContainsKey(StringTable.ReadString(5727)) Then
                    _counters.Add(StringTable.ReadString(5727), New List(Of String))
                End If
                _counters(StringTable.ReadString(5727)).Add(CStr(firstTotal.Value))
            End If

            Dim secondTotal As Integer? = SumSecondGroup(_counters)
            If secondTotal.HasValue Then
                If Not _counters.ContainsKey(StringTable.ReadString(5766)) Then
                    _counters.Add(StringTable.ReadString(5766), New List(Of String))
                End If
                _counters(StringTable.ReadString(5766)).Add(CStr(secondTotal.Value))
            End If

            ' Built from the two totals already computed, not re-read from the counters, so a
            ' failed or absent group simply drops out of it.
            Dim combinedTotal As Integer? = AddTotals(firstTotal, secondTotal)
            If combinedTotal.HasValue Then
                If Not _counters.ContainsKey(StringTable.ReadString(5696)) Then
                    _counters.Add(StringTable.ReadString(5696), New List(Of String))
                End If
                _counters(StringTable.ReadString(5696)).Add(CStr(combinedTotal.Value))
            End If

            ' The third group is stored on its own and is not part of the combined total.
            Dim thirdTotal As Integer? = SumThirdGroup(_counters)
            If thirdTotal.HasValue Then
                If Not _counters.ContainsKey(StringTable.ReadString(5966)) Then
                    _counters.Add(StringTable.ReadString(5966), New List(Of String))
                End If
                _counters(StringTable.ReadString(5966)).Add(CStr(thirdTotal.Value))
            End If

            ' If any group sum threw, execution never reaches this line and Data stays at its
            ' default.
            _data = ParseSupplies(document)


            ' Merging goes counters, then supply data, then device info. Add throws on a key seen
            ' in an earlier source, and the Catch then leaves _allValues holding only the keys
            ' merged before that key.
            For Each counterItem As KeyValuePair(Of String, List(Of String)) In _counters
                _allValues.Add(counterItem.Key, counterItem.Value)
            Next
            For Each dataItem As KeyValuePair(Of String, List(Of String)) In MergeData(_data)
                _allValues.Add(dataItem.Key, dataItem.Value)
            Next
            For Each infoItem As KeyValuePair(Of String, List(Of String)) In _deviceInfo
                _allValues.Add(infoItem.Key, infoItem.Value)
            Next

        Catch ex As Exception
            If _logger.IsTraceEnabled Then _logger.Trace(String.Format(StringTable.ReadString(86017), ex.Message, ex.StackTrace))
        End Try
    End Sub

    ''' <summary>
    ''' Flattens the four supply dictionaries into one, in the order Entries, Dates, Durations,
    ''' Levels, sharing the lists by reference. All four fields must be set, as ParseSupplies does;
    ''' a default PollDataSet makes the first loop throw, and a key found in two dictionaries makes
    ''' Add throw.
    ''' </summary>
    Private Function MergeData(data As PollDataSet) As Dictionary(Of String, List(Of String))
        Dim dataItems As New Dictionary(Of String, List(Of String))
        Dim parametricItem As KeyValuePair(Of String, List(Of String))
        For Each parametricItem In data.Entries
            dataItems.Add(parametricItem.Key, parametricItem.Value)
        Next
        For Each parametricItem In data.Dates
            dataItems.Add(parametricItem.Key, parametricItem.Value)
        Next
        For Each parametricItem In data.Durations
            dataItems.Add(parametricItem.Key, parametricItem.Value)
        Next
        For Each parametricItem In data.Levels
            dataItems.Add(parametricItem.Key, parametricItem.Value)
        Next
        Return dataItems
    End Function

    Private Function GetInfoMap() As Dictionary(Of String, String)
        ' Builds the two-entry map on first use and reuses it afterwards, rebuilding only when its
        ' count is at or below a threshold read from the embedded resource. Its second key is the
        ' one AddValue treats as a seconds offset to turn into a date.
        If _infoMap Is Nothing OrElse _infoMap.Count <= EmbeddedResource.ReadInt32(26676) Then
            _infoMap = New Dictionary(Of String, String)

            _infoMap.Add(StringTable.ReadString(5592), StringTable.ReadString(86098))
            _infoMap.Add(StringTable.ReadString(10867), StringTable.ReadString(86103))
        End If

        Return _infoMap
    End Function

    Private Function GetCounterMap() As Dictionary(Of String, String)
        ' Fifteen key-to-path pairs. Eleven of the keys use the same string-table ids that the
        ' three group sums look up, so a key changed here must change there too; the other four
        ' are only stored.
        If _counterMap Is Nothing OrElse _counterMap.Count <= EmbeddedResource.ReadInt32(26680) Then

            _counterMap = New Dictionary(Of String, String)

            _counterMap.Add(StringTable.ReadString(86166), StringTable.ReadString(86195))
            _counterMap.Add(StringTable.ReadString(5875), StringTable.ReadString(86258))
            _counterMap.Add(StringTable.ReadString(5906), StringTable.ReadString(86337))
            _counterMap.Add(StringTable.ReadString(5807), StringTable.ReadString(86418))
            _counterMap.Add(StringTable.ReadString(5840), StringTable.ReadString(86495))
            _counterMap.Add(StringTable.ReadString(5939), StringTable.ReadString(86574))
            _counterMap.Add(StringTable.ReadString(27405), StringTable.ReadString(86649))
            _counterMap.Add(StringTable.ReadString(86726), StringTable.ReadString(86757))
            _counterMap.Add(StringTable.ReadString(27700), StringTable.ReadString(86794))
            _counterMap.Add(StringTable.ReadString(86829), StringTable.ReadString(86862))
            _counterMap.Add(StringTable.ReadString(86901), StringTable.ReadString(86930))
            _counterMap.Add(StringTable.ReadString(42855), StringTable.ReadString(86965))
            _counterMap.Add(StringTable.ReadString(87002), StringTable.ReadString(87047))
            _counterMap.Add(StringTable.ReadString(87098), StringTable.ReadString(87141))
            _counterMap.Add(StringTable.ReadString(87190), StringTable.ReadString(87219))
        End If

        Return _counterMap
    End Function

    ''' <summary>
    ''' Sums blade-count text per mapped supply key across all selected nodes; a node missing either
    ''' its id or its count is skipped. The key is a fixed prefix plus MapSupplyId's result, so
    ''' distinct ids that map to the same name, and all unrecognised ids, add into one entry.
    ''' </summary>
    Private Function ParseBladeCounts(document As XmlDocumentWrapper) As Dictionary(Of String, List(Of String))

        ' The selection happens outside the Try, so a failure here reaches Populate's Catch
        ' instead of being traced inside this method.
        Dim xmlSpecifics As System.Xml.XmlNodeList = XmlDocumentWrapper.SelectNodes(document, StringTable.ReadString(87268))

        Dim d As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))


        Try

            If Not (xmlSpecifics Is Nothing) Then

                For Each consumableData As System.Xml.XmlNode In xmlSpecifics

                    ' The id and the count are read from the node's own outer XML, so their paths
                    ' are relative to a single supply node.
                    Dim consumableID As String = XmlDocumentWrapper.SelectValue(consumableData.OuterXml, StringTable.ReadString(87365))
                    Dim blades As String = XmlDocumentWrapper.SelectValue(consumableData.OuterXml, StringTable.ReadString(87378))
                    If Not String.IsNullOrEmpty(consumableID) Then
                        If Not String.IsNullOrEmpty(blades) Then

                            Dim colorKey As String = StringTable.ReadString(10550) & MapSupplyId(consumableID)

                            If Not d.ContainsKey(colorKey) Then

                                ' The first occurrence stores the text unparsed; parsing happens
                                ' only when a second node yields the same key. For example, counts
                                ' "3" then "4" for ids that map to the same key leave the single
                                ' entry "7".
                                d.Add(colorKey, New List(Of String)({blades}))

                            Else

                                ' The list here always holds exactly one entry, which is replaced
                                ' by the running sum. Non-numeric or overflowing text throws, and
                                ' the Catch then traces it, stops the whole loop and returns only
                                ' the sums built so far.
                                d(colorKey) = New List(Of String)({CStr(Integer.Parse(d(colorKey)(EmbeddedResource.ReadInt32(26700))) + Integer.Parse(blades))})

                            End If

                        End If
                    End If
                Next
            End If


        Catch ex As Exception
            If _logger.IsTraceEnabled Then _logger.Trace(String.Format(StringTable.ReadString(86017), ex.Message, ex.StackTrace))
        End Try

        Return d

    End Function

    ''' <summary>
    ''' Builds status, date, duration and level values per supply name. Any exception is traced and
    ''' ends the loop, so later supplies are dropped while earlier ones are kept.
    ''' </summary>
    Private Function ParseSupplies(document As XmlDocumentWrapper) As PollDataSet

        ' As in ParseBladeCounts, the node selection sits outside the Try, so a failure here
        ' reaches Populate's Catch.
        Dim xmlSpecifics As System.Xml.XmlNodeList = XmlDocumentWrapper.SelectNodes(document, StringTable.ReadString(87389))

        ' All four dictionaries are created up front, so MergeData can iterate the result even
        ' when no supply node is found.
        Dim consumablesData As PollDataSet = New PollDataSet() With
            {
                .Entries = New Dictionary(Of String, List(Of String)),
                .Dates = New Dictionary(Of String, List(Of String)),
                .Durations = New Dictionary(Of String, List(Of String)),
                .Levels = New Dictionary(Of String, List(Of String))
            }

        Try

            If Not (xmlSpecifics Is Nothing) Then

                For Each consumableData As System.Xml.XmlNode In xmlSpecifics

                    ' The flag starts from a value read from the embedded resource and is changed
                    ' only in the marker-stripping branch below. It decides whether levels are
                    ' stored as raw text or as a computed descriptor.
                    Dim consumableIsValid As Boolean = EmbeddedResource.ReadInt32(26704) <> 0

                    Dim consumableName As String = XmlDocumentWrapper.SelectValue(consumableData.OuterXml, StringTable.ReadString(87450))

                    If Not String.IsNullOrEmpty(consumableName) Then

                        Dim nameComparison As String
                        ' Matching is on the upper-cased name. A name that contains either marker
                        ' but not the excluded one has both markers removed and is trimmed, and
                        ' its keys then use that upper-cased text; every other name keeps its
                        ' original case.
                        If consumableName.ToUpper.Contains(StringTable.ReadString(56691)) OrElse consumableName.ToUpper.Contains(StringTable.ReadString(3604)) Then
                            If Not consumableName.ToUpper.Contains(StringTable.ReadString(3058)) Then
                                nameComparison = consumableName.ToUpper().Replace(StringTable.ReadString(56691), "").Replace(StringTable.ReadString(3604), "").Trim()
                                consumableIsValid = EmbeddedResource.ReadInt32(26708) <> 0
                            Else
                                nameComparison = consumableName
                            End If
                        Else
                            nameComparison = consumableName
                        End If

                        Dim consumablesStatus As System.Xml.XmlNodeList = XmlDocumentWrapper.SelectNodes(consumableData.OuterXml, StringTable.ReadString(87465))

                        If Not (consumablesStatus Is Nothing) Then

                            ' Only nodes with more status entries than a resource threshold are
                            ' used. The chosen entry sits a resource-given offset back from the
                            ' end of the list, and nodes with too few entries add nothing.
                            If consumablesStatus.Count > EmbeddedResource.ReadInt32(26712) Then

                                Dim lastStatus As String = consumablesStatus(consumablesStatus.Count - EmbeddedResource.ReadInt32(26716)).OuterXml

                                Dim consumableStatus As String = XmlDocumentWrapper.SelectValue(lastStatus, StringTable.ReadString(87522))

                                Dim capacity As String = XmlDocumentWrapper.SelectValue(lastStatus, StringTable.ReadString(87549))

                                ' The capacity text is a number of seconds, added to a fixed base
                                ' date whose year, month and day come from the embedded resource.
                                If Not String.IsNullOrEmpty(capacity) Then

                                    Dim clock As DateTime = New DateTime(EmbeddedResource.ReadInt32(26720), EmbeddedResource.ReadInt32(26724), EmbeddedResource.ReadInt32(26728))

                                    ' The date goes through text and back: CStr writes it in the
                                    ' current culture, and DateTime.Parse reads it back with the
                                    ' current culture and styles from the embedded resource. Only
                                    ' what survives that round trip reaches FormatDate.
                                    capacity = Support.TextHelper.FormatDate(DateTime.Parse(CStr(clock.AddSeconds(CDbl(capacity))), Nothing, CType(EmbeddedResource.ReadInt32(26732), Globalization.DateTimeStyles)))

                                End If

                                Dim consumableNextAvailable As String = XmlDocumentWrapper.SelectValue(lastStatus, StringTable.ReadString(87578))

                                If Not String.IsNullOrEmpty(consumableNextAvailable) Then
                                    ' The suffix is added only to a value that is present, so a
                                    ' missing duration stays empty and AddValue skips it.
                                    consumableNextAvailable += StringTable.ReadString(4636)
                                End If

                                Dim consumableAmount As String = XmlDocumentWrapper.SelectValue(lastStatus, StringTable.ReadString(87597))
                                Dim consumableLevel As String = XmlDocumentWrapper.SelectValue(lastStatus, StringTable.ReadString(87630))

                                ' A direct level value takes precedence; the named level is mapped
                                ' to one of the fixed texts only when the direct value is missing.
                                If String.IsNullOrEmpty(consumableLevel) Then
                                    Dim itemLevel As String = XmlDocumentWrapper.SelectValue(lastStatus, StringTable.ReadString(87671))
                                    If Not String.IsNullOrEmpty(itemLevel) Then

                                        ' List.Contains is case-sensitive, so only an exact enum
                                        ' member name is mapped. Any other text leaves the level
                                        ' empty, and it is then never stored.
                                        Dim supplyValues As New List(Of String)([Enum].GetNames(GetType(BrivotixSupplyLevel)))

                                        If supplyValues.Contains(itemLevel) Then
                                            Dim supplyValue As BrivotixSupplyLevel = CType(CInt([Enum].Parse(GetType(BrivotixSupplyLevel), itemLevel)), BrivotixSupplyLevel)
                                            Select Case supplyValue
                                                ' Empty shares its text with one more member whose
                                                ' value is read from the embedded resource. Members
                                                ' matched by no Case fall to the same default text
                                                ' used below for a missing amount.
                                                Case BrivotixSupplyLevel.Empty, CType(EmbeddedResource.ReadInt32(26736), BrivotixSupplyLevel)
                                                    consumableLevel = StringTable.ReadString(11121)
                                                Case BrivotixSupplyLevel.Low
                                                    consumableLevel = StringTable.ReadString(87714)
                                                Case BrivotixSupplyLevel.NearFull, BrivotixSupplyLevel.Full, BrivotixSupplyLevel.Ok
                                                    consumableLevel = StringTable.ReadString(12059)
                                                Case Else
                                                    consumableLevel = StringTable.ReadString(3599)
                                            End Select
                                        End If
                                    End If
                                End If

                                ' An absent amount gets the same default text as an unmatched
                                ' level.
                                If String.IsNullOrEmpty(consumableAmount) Then
                                    consumableAmount = StringTable.ReadString(3599)
                                End If


                                ' A valid supply stores its amount and level as text under two
                                ' prefixed keys. Any other supply stores one descriptor string,
                                ' and only when both the level and the amount parse as integers.
                                If consumableIsValid Then
                                    AddValue(consumablesData.Levels, StringTable.ReadString(52478) & nameComparison, consumableAmount)
                                    AddValue(consumablesData.Levels, StringTable.ReadString(52521) & nameComparison, consumableLevel)

                                Else

                                    Dim total As Integer
                                    Dim amount As Integer

                                    If Integer.TryParse(consumableLevel, total) Then
                                        If Integer.TryParse(consumableAmount, amount) Then
                                            ' The level is divided by the amount and scaled by a
                                            ' resource multiplier, then formatted; a level below a
                                            ' resource threshold is first replaced by a resource
                                            ' value. For example, level 40 with amount 80, and the
                                            ' level not below the threshold, gives a ratio of 0.5
                                            ' before scaling. The Object operands make this a
                                            ' late-bound division.
                                            Dim level As String = (If(CDbl(consumableLevel) < EmbeddedResource.ReadDouble(26748), CObj(EmbeddedResource.ReadInt32(26756)), consumableLevel) / CObj(consumableAmount) * EmbeddedResource.ReadInt32(26760)).ToString(StringTable.ReadString(4612))
                                            ' The descriptor carries the computed figure next to
                                            ' the raw level and amount it came from.
                                            Dim descriptor As String = String.Format(StringTable.ReadString(87727), level, consumableLevel, consumableAmount)

                                            AddValue(consumablesData.Levels, StringTable.ReadString(6578) & nameComparison, descriptor)
                                        End If
                                    End If
                                End If

                                ' These three values are written for every node that got this far,
                                ' valid or not. AddValue drops empty values, and a repeated supply
                                ' name appends to the same keys.
                                AddValue(consumablesData.Entries, StringTable.ReadString(20907) & nameComparison, consumableStatus)
                                AddValue(consumablesData.Dates, StringTable.ReadString(87754) & nameComparison, capacity)
                                AddValue(consumablesData.Durations, StringTable.ReadString(6593) & nameComparison & StringTable.ReadString(87815), consumableNextAvailable)

                            End If

                        End If

                    End If

                Next

            End If

        Catch ex As Exception
            If _logger.IsTraceEnabled Then _logger.Trace(String.Format(StringTable.ReadString(86017), ex.Message, ex.StackTrace))
        End Try

        Return consumablesData

    End Function

    ''' <summary>
    ''' Maps a supply id to the name used in blade-count keys; cases are tried top to bottom and the
    ''' first exact match wins. Several ids return the same name; for instance, the cases for ids
    ''' 28301 and 2044 both return the text of id 87963. Any unmatched id returns the text of id
    ''' 23193.
    ''' </summary>
    Private Function MapSupplyId(supplyId As String) As String

        Dim s As String

        s = supplyId
        Select Case s
            Case StringTable.ReadString(3988)
                Return StringTable.ReadString(44597)

            Case StringTable.ReadString(23178)
                Return StringTable.ReadString(82941)

            Case StringTable.ReadString(23181)
                Return StringTable.ReadString(87909)

            Case StringTable.ReadString(23184)
                Return StringTable.ReadString(87912)

            Case StringTable.ReadString(23187)
                Return StringTable.ReadString(87915)

            Case StringTable.ReadString(23190)
                Return StringTable.ReadString(87918)

            Case StringTable.ReadString(28222)
                Return StringTable.ReadString(44610)

            Case StringTable.ReadString(28225)
                Return StringTable.ReadString(87921)

            Case StringTable.ReadString(28228)
                Return StringTable.ReadString(44578)

            Case StringTable.ReadString(28231)
                Return StringTable.ReadString(44942)

            Case StringTable.ReadString(1904)
                Return StringTable.ReadString(44935)

            Case StringTable.ReadString(28236)
                Return StringTable.ReadString(2813)

            Case StringTable.ReadString(28241)
                Return StringTable.ReadString(520)

            Case StringTable.ReadString(28246)
                Return StringTable.ReadString(2154)

            Case StringTable.ReadString(28251)
                Return StringTable.ReadString(2159)

            Case StringTable.ReadString(28256)
                Return StringTable.ReadString(2164)

            Case StringTable.ReadString(28261)
                Return StringTable.ReadString(25785)

            Case StringTable.ReadString(28266)
                Return StringTable.ReadString(46895)

            Case StringTable.ReadString(28271)
                Return StringTable.ReadString(44930)

            Case StringTable.ReadString(87834)
                Return StringTable.ReadString(44925)

            Case StringTable.ReadString(87839)
                Return StringTable.ReadString(44920)

            Case StringTable.ReadString(87844)
                Return StringTable.ReadString(44913)

            Case StringTable.ReadString(28276)
                Return StringTable.ReadString(87942)

            Case StringTable.ReadString(495)
                Return StringTable.ReadString(87949)

            Case StringTable.ReadString(500)
                Return StringTable.ReadString(87956)

            Case StringTable.ReadString(505)
                Return StringTable.ReadString(47259)

            Case StringTable.ReadString(28281)
                Return StringTable.ReadString(47268)

            Case StringTable.ReadString(510)
                Return StringTable.ReadString(47277)

            Case StringTable.ReadString(28301)
                Return StringTable.ReadString(87963)

            Case StringTable.ReadString(1909)
                Return StringTable.ReadString(87968)

            Case StringTable.ReadString(1914)
                Return StringTable.ReadString(87973)

            Case StringTable.ReadString(1919)
                Return StringTable.ReadString(87978)

            Case StringTable.ReadString(1924)
                Return StringTable.ReadString(46900)

            Case StringTable.ReadString(1929)
                Return StringTable.ReadString(25790)

            Case StringTable.ReadString(1934)
                Return StringTable.ReadString(46905)

            Case StringTable.ReadString(1939)
                Return StringTable.ReadString(87983)

            Case StringTable.ReadString(28306)
                Return StringTable.ReadString(87988)

            Case StringTable.ReadString(87849)
                Return StringTable.ReadString(87993)

            Case StringTable.ReadString(87854)
                Return StringTable.ReadString(87998)

            Case StringTable.ReadString(28311)
                Return StringTable.ReadString(88005)

            Case StringTable.ReadString(1944)
                Return StringTable.ReadString(88010)

            Case StringTable.ReadString(28316)
                Return StringTable.ReadString(88015)

            Case StringTable.ReadString(28321)
                Return StringTable.ReadString(88020)

            Case StringTable.ReadString(28326)
                Return StringTable.ReadString(88025)

            Case StringTable.ReadString(28331)
                Return StringTable.ReadString(46910)

            Case StringTable.ReadString(28336)
                Return StringTable.ReadString(88030)

            Case StringTable.ReadString(28341)
                Return StringTable.ReadString(88035)

            Case StringTable.ReadString(28346)
                Return StringTable.ReadString(88040)

            Case StringTable.ReadString(28356)
                Return StringTable.ReadString(88045)

            Case StringTable.ReadString(1949)
                Return StringTable.ReadString(88068)

            Case StringTable.ReadString(1954)
                Return StringTable.ReadString(88091)

            Case StringTable.ReadString(1959)
                Return StringTable.ReadString(88114)

            Case StringTable.ReadString(1964)
                Return StringTable.ReadString(88137)

            Case StringTable.ReadString(1969)
                Return StringTable.ReadString(88160)

            Case StringTable.ReadString(1974)
                Return StringTable.ReadString(88189)

            Case StringTable.ReadString(1979)
                Return StringTable.ReadString(88212)

            Case StringTable.ReadString(1984)
                Return StringTable.ReadString(83165)

            Case StringTable.ReadString(1989)
                Return StringTable.ReadString(88235)

            Case StringTable.ReadString(87859)
                Return StringTable.ReadString(88262)

            Case StringTable.ReadString(87864)
                Return StringTable.ReadString(88285)

            Case StringTable.ReadString(2044)
                Return StringTable.ReadString(87963)

            Case StringTable.ReadString(2049)
                Return StringTable.ReadString(87968)

            Case StringTable.ReadString(2054)
                Return StringTable.ReadString(87973)

            Case StringTable.ReadString(2059)
                Return StringTable.ReadString(87978)

            Case StringTable.ReadString(2064)
                Return StringTable.ReadString(46900)

            Case StringTable.ReadString(2069)
                Return StringTable.ReadString(25790)

            Case StringTable.ReadString(2074)
                Return StringTable.ReadString(46905)

            Case StringTable.ReadString(2079)
                Return StringTable.ReadString(87983)

            Case StringTable.ReadString(2084)
                Return StringTable.ReadString(87988)

            Case StringTable.ReadString(2089)
                Return StringTable.ReadString(87993)

            Case StringTable.ReadString(2094)
                Return StringTable.ReadString(87998)

            Case StringTable.ReadString(2124)
                Return StringTable.ReadString(88304)

            Case StringTable.ReadString(2129)
                Return StringTable.ReadString(83121)

            Case StringTable.ReadString(2134)
                Return StringTable.ReadString(83142)

            Case StringTable.ReadString(87869)
                Return StringTable.ReadString(88335)

            Case StringTable.ReadString(87874)
                Return StringTable.ReadString(88342)

            Case StringTable.ReadString(87879)
                Return StringTable.ReadString(88369)

            Case StringTable.ReadString(87884)
                Return StringTable.ReadString(88388)

            Case StringTable.ReadString(87889)
                Return StringTable.ReadString(88411)

            Case StringTable.ReadString(87894)
                Return StringTable.ReadString(88436)

            Case StringTable.ReadString(87899)
                Return StringTable.ReadString(88463)

            Case StringTable.ReadString(87904)
                Return StringTable.ReadString(82909)

            ' Listed on its own, but it returns the same text as Case Else.
            Case StringTable.ReadString(83)
                Return StringTable.ReadString(23193)

            Case Else
                Return StringTable.ReadString(23193)

        End Select

    End Function

    ''' <summary>
    ''' Sums the counter entries for three keys, each read at a list index taken from the embedded
    ''' resource. The total is seeded from a resource value only when the first present key is
    ''' found, so it stays Nothing when none exists. Each step adds a Double and converts back with
    ''' CType, which rounds half to even: 10 plus "2.5" gives 12. Unreadable text, or an index past
    ''' the end of a list, throws into Populate's Catch.
    ''' </summary>
    Private Function SumFirstGroup(values As Dictionary(Of String, List(Of String))) As Integer?

        Dim total As Integer? = Nothing

        If values.ContainsKey(StringTable.ReadString(5875)) AndAlso values(StringTable.ReadString(5875)) IsNot Nothing Then
            If Not total.HasValue Then
                total = EmbeddedResource.ReadInt32(27552)
            End If
            total = CType(total + CDbl(values(StringTable.ReadString(5875))(EmbeddedResource.ReadInt32(27556))), Integer?)
        End If

        If values.ContainsKey(StringTable.ReadString(5807)) AndAlso values(StringTable.ReadString(5807)) IsNot Nothing Then
            If Not total.HasValue Then
                total = EmbeddedResource.ReadInt32(27560)
            End If
            total = CType(total + CDbl(values(StringTable.ReadString(5807))(EmbeddedResource.ReadInt32(27564))), Integer?)
        End If

        If values.ContainsKey(StringTable.ReadString(5939)) AndAlso values(StringTable.ReadString(5939)) IsNot Nothing Then
            If Not total.HasValue Then
                total = EmbeddedResource.ReadInt32(27568)
            End If
            total = CType(total + CDbl(values(StringTable.ReadString(5939))(EmbeddedResource.ReadInt32(27572))), Integer?)
        End If

        Return total

    End Function

    ''' <summary>
    ''' Follows SumFirstGroup's pattern over a second set of three counter keys, each of which
    ''' GetCounterMap also defines.
    ''' </summary>
    Private Function SumSecondGroup(values As Dictionary(Of String, List(Of String))) As Integer?

        Dim total As Integer? = Nothing

        If values.ContainsKey(StringTable.ReadString(5906)) AndAlso values(StringTable.ReadString(5906)) IsNot Nothing Then
            If Not total.HasValue Then
                total = EmbeddedResource.ReadInt32(27576)
            End If
            total = CType(total + CDbl(values(StringTable.ReadString(5906))(EmbeddedResource.ReadInt32(27580))), Integer?)
        End If

        If values.ContainsKey(StringTable.ReadString(5840)) AndAlso values(StringTable.ReadString(5840)) IsNot Nothing Then
            If Not total.HasValue Then
                total = EmbeddedResource.ReadInt32(27584)
            End If
            total = CType(total + CDbl(values(StringTable.ReadString(5840))(EmbeddedResource.ReadInt32(27588))), Integer?)
        End If


        If values.ContainsKey(StringTable.ReadString(27405)) AndAlso values(StringTable.ReadString(27405)) IsNot Nothing Then
            If Not total.HasValue Then
                total = EmbeddedResource.ReadInt32(27592)
            End If
            total = CType(total + CDbl(values(StringTable.ReadString(27405))(EmbeddedResource.ReadInt32(27596))), Integer?)
        End If

        Return total

    End Function

    ''' <summary>
    ''' Adds two optional totals. Both Nothing gives Nothing, and only the first gives the first
    ''' unchanged. Only the second gives the second added to a resource seed, and both give their
    ''' sum: 12 and 30 give 42.
    ''' </summary>
    Private Function AddTotals(firstTotal As Integer?, secondTotal As Integer?) As Integer?

        Dim total As Integer? = Nothing

        If firstTotal.HasValue Then
            total = firstTotal
        End If

        If secondTotal.HasValue Then
            If Not total.HasValue Then
                total = EmbeddedResource.ReadInt32(27600)
            End If
            total += secondTotal
        End If

        Return total

    End Function

    ''' <summary>
    ''' Follows the same pattern over five counter keys. Populate stores its result separately, and
    ''' AddTotals does not include it.
    ''' </summary>
    Private Function SumThirdGroup(values As Dictionary(Of String, List(Of String))) As Integer?

        Dim total As Integer? = Nothing

        If values.ContainsKey(StringTable.ReadString(86726)) AndAlso values(StringTable.ReadString(86726)) IsNot Nothing Then
            If Not total.HasValue Then
                total = EmbeddedResource.ReadInt32(27604)
            End If
            total = CType(total + CDbl(values(StringTable.ReadString(86726))(EmbeddedResource.ReadInt32(27608))), Integer?)
        End If

        If values.ContainsKey(StringTable.ReadString(27700)) AndAlso values(StringTable.ReadString(27700)) IsNot Nothing Then
            If Not total.HasValue Then
                total = EmbeddedResource.ReadInt32(27612)
            End If
            total = CType(total + CDbl(values(StringTable.ReadString(27700))(EmbeddedResource.ReadInt32(27616))), Integer?)
        End If

        If values.ContainsKey(StringTable.ReadString(86829)) AndAlso values(StringTable.ReadString(86829)) IsNot Nothing Then
            If Not total.HasValue Then
                total = EmbeddedResource.ReadInt32(27620)
            End If
            total = CType(total + CDbl(values(StringTable.ReadString(86829))(EmbeddedResource.ReadInt32(27624))), Integer?)
        End If

        If values.ContainsKey(StringTable.ReadString(86901)) AndAlso values(StringTable.ReadString(86901)) IsNot Nothing Then
            If Not total.HasValue Then
                total = EmbeddedResource.ReadInt32(27628)
            End If
            total = CType(total + CDbl(values(StringTable.ReadString(86901))(EmbeddedResource.ReadInt32(27632))), Integer?)
        End If

        If values.ContainsKey(StringTable.ReadString(87190)) AndAlso values(StringTable.ReadString(87190)) IsNot Nothing Then
            If Not total.HasValue Then
                total = EmbeddedResource.ReadInt32(27636)
            End If
            total = CType(total + CDbl(values(StringTable.ReadString(87190))(EmbeddedResource.ReadInt32(27640))), Integer?)
        End If

        Return total

    End Function

    ''' <summary>
    ''' Reads one value from the document at the given path and passes it to the three-argument
    ''' overload. Only the key matching the second info-map entry is converted: its text is read as
    ''' seconds, added to a base date whose parts and DateTimeKind come from the embedded resource,
    ''' and formatted. Non-numeric text for that key throws into Populate's Catch.
    ''' </summary>
    Private Sub AddValue(ByRef target As Dictionary(Of String, List(Of String)), document As XmlDocumentWrapper, key As String, path As String)

        Dim value As String = XmlDocumentWrapper.SelectValue(document, path)

        If key.Equals(StringTable.ReadString(10867)) Then
            If Not String.IsNullOrEmpty(value) Then
                Dim clock As DateTime = DateTime.SpecifyKind(New DateTime(EmbeddedResource.ReadInt32(27644), EmbeddedResource.ReadInt32(27648), EmbeddedResource.ReadInt32(27652)), CType(EmbeddedResource.ReadInt32(27656), DateTimeKind))
                value = Support.TextHelper.FormatDate(clock.AddSeconds(CDbl(value)))
            End If
        End If

        AddValue(target, key, value)

    End Sub

    ''' <summary>
    ''' Appends a non-empty value to the key's list, creating the list on first use. Null or empty
    ''' values are dropped without creating the key, so lists created here are never empty.
    ''' </summary>
    Private Sub AddValue(target As Dictionary(Of String, List(Of String)), key As String, value As String)

        If Not String.IsNullOrEmpty(value) Then
            If target.ContainsKey(key) Then
                target(key).Add(value)
            Else
                target.Add(key, New List(Of String)({value}))
            End If
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Level names that ParseSupplies matches; the report text must equal a member name exactly.
    ''' Empty, Low, NearFull, Full and Ok each have a Case, as does one member chosen by a resource
    ''' value; every other member gets the default text.
    ''' </summary>
    Private Enum BrivotixSupplyLevel As Integer
        Full = 0
        NearFull = 1
        Ok = 2
        Low = 3
        Empty = 4
        Unknown = 5
        Missing = 6
        Defective = 7
        Invalid = 8
        Unsupported = 9
        Uncalibrated = 10
        Replace = 11
    End Enum

    ''' <summary>
    ''' A value type holding four dictionaries, each keyed by a prefix plus a supply name. Copies
    ''' share the same dictionaries, and the default value has all four set to Nothing.
    ''' </summary>
    Public Structure PollDataSet
        Public Entries As Dictionary(Of String, List(Of String))
        Public Dates As Dictionary(Of String, List(Of String))
        Public Durations As Dictionary(Of String, List(Of String))
        Public Levels As Dictionary(Of String, List(Of String))
    End Structure

End Class
