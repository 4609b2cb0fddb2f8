' Parses a printer's device-data XML report and turns it into readings and labelled counts for
' alerting. The constructor asks a FieldParser for content from two candidate keys, keeps the
' first `<deviceDataXml><PageCounts>…</deviceDataXml>` fragment it finds, and loads it into one
' XPathNavigator. Every reader runs an XPath query on that navigator. It wraps each hit's inner
' XML in a new root element and deserializes it with XmlSerializer into one of the nested classes.
' It then parses the string fields as integers. All readers reuse the shared iterator field mIter,
' so each call replaces whatever query the previous one left. When no fragment was found, the
' navigator stays Nothing and every reader returns an empty result or Nothing, except that
' GetPageCount returns 0.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization

Friend Class PrinterStatusReader2
    Inherits Support.DeviceAlertBase

#Region "Member Variables"

    ''' <summary>
    ''' Built once from the page number and used only by ParseLatestValidContent to fetch raw
    ''' content per key.
    ''' </summary>
    Private m_cdata As FieldParser

    Private Shared summaryVersionContent As String
    ''' <summary>
    ''' Holds the fragment chosen in the constructor. It and mXmlNav stay Nothing when no non-blank
    ''' fragment was found, and every reader checks mXmlNav before querying.
    ''' </summary>
    Private mXmlDocument As XPathDocument = Nothing
    Private mXmlNav As XPathNavigator = Nothing
    ''' <summary>
    ''' Shared by every reader and overwritten by each Select, so a method must finish iterating
    ''' before it calls another reader that queries.
    ''' </summary>
    Private mIter As XPathNodeIterator = Nothing

#End Region

#Region "Constructor"

    ''' <summary>
    ''' The two candidate keys are tried in array order, so content under the first key wins
    ''' whenever it yields a non-blank fragment.
    ''' </summary>
    Public Sub New(ByVal content As String, ByVal printerPage As Integer)
        m_cdata = New FieldParser(printerPage)

        Dim mDeviceBase As String() = New String() {String.Concat("ZZZ_DefaultKey_ZZZ", content, StringTable.ReadString(67525)), String.Concat("ZZZ_DefaultKey_ZZZ", content, StringTable.ReadString(67564))}

        ' A Nothing or blank result leaves the navigator unset rather than throwing, because
        ' XPathDocument cannot load an empty string.
        Dim xml As String = Me.ParseLatestValidContent(mDeviceBase, printerPage)
        If Not String.IsNullOrEmpty(xml) Then
            If xml.Trim <> "" Then
                mXmlDocument = New XPathDocument(New StringReader(xml))
                mXmlNav = mXmlDocument.CreateNavigator()
            End If
        End If
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Returns the value of the last NumberOfPages node, since the loop overwrites the text on each
    ''' match. It returns -1 when there is no such node or the text is not an integer, and 0 when no
    ''' XML was loaded.
    ''' </summary>
    Private Function GetPageCount() As Integer
        Dim ret As Integer
        Dim pageCountText As String = ""
        If mXmlNav IsNot Nothing Then
            mIter = mXmlNav.Select("/deviceDataXml/PageCounts/NumberOfPages")
            While mIter.MoveNext()
                pageCountText = mIter.Current.Value
            End While
            If Not Integer.TryParse(pageCountText, ret) Then
                ret = -1
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Builds one Reading per cartridge supply. The reading holds its upper-cased colour, an
    ''' absolute level and the maximum capacity.
    ''' </summary>
    Private Function ParseCartridgeInfo() As List(Of Reading)
        Dim retval As New List(Of Reading)

        If mXmlNav IsNot Nothing Then
            mIter = mXmlNav.Select("//deviceDataXml/Supplies/Supply[SupplyType='Cartridge']")
            While mIter.MoveNext()
                ' Wrapping the inner XML in a Cartridge element gives the serializer the root name
                ' it expects for the Cartridge class. The child elements then fill the fields of
                ' the same name.
                Dim xmlSerializer As New XmlSerializer(GetType(Cartridge))
                Dim xml As XmlReader = XmlReader.Create(New StringReader("<Cartridge>" & mIter.Current.InnerXml & "</Cartridge>"), New XmlReaderSettings() With {.CheckCharacters = False})
                Dim cartridge As Cartridge = CType(xmlSerializer.Deserialize(xml), Cartridge)
                Dim actualLeveled As Integer
                ' A failed parse leaves the value at 0, so a missing level or capacity yields a
                ' level of 0 rather than an error.
                Dim convert As Boolean = Integer.TryParse(cartridge.Percent_Level, actualLeveled)
                Dim maxCapacity As Integer
                Dim convert2 As Boolean = Integer.TryParse(cartridge.Max_Capacity, maxCapacity)
                ' Converts the percentage to capacity units. For example, Percent_Level 40 with
                ' Max_Capacity 200 gives 40/100.0*200 = 80. CInt rounds halves to even, so 25% of
                ' 10 (2.5) becomes 2.
                retval.Add(New Reading(cartridge.Color_ID.ToUpper(), New Integer?(CInt(actualLeveled / 100.0 * maxCapacity)), New Integer?(maxCapacity)))
            End While
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Builds one Reading per print-head supply. The label is the upper-cased colour plus "
    ''' Printhead", and the value is its status text.
    ''' </summary>
    Private Function ParsePrintHeadsInfo() As List(Of Reading)
        Dim retval As New List(Of Reading)

        If mXmlNav IsNot Nothing Then
            mIter = mXmlNav.Select("//deviceDataXml/Supplies/Supply[SupplyType='PrintHead']")
            While mIter.MoveNext()
                Dim xmlSerializer As New XmlSerializer(GetType(Printhead))
                Dim xml As XmlReader = XmlReader.Create(New StringReader("<Printhead>" & mIter.Current.InnerXml & "</Printhead>"), New XmlReaderSettings() With {.CheckCharacters = False})
                Dim printhead As Printhead = CType(xmlSerializer.Deserialize(xml), Printhead)
                retval.Add(New Reading(String.Concat(printhead.Color_ID.ToUpper(), " Printhead"), printhead.Status))
            End While
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Maps each cartridge colour to the number of cartridges used, stored as text. An unparsable
    ''' total becomes "0". Each Color_ID must appear once, because Dictionary.Add throws
    ''' ArgumentException on a repeated key.
    ''' </summary>
    Private Function ParseCartridgeReplacementInfo() As Dictionary(Of String, String)
        Dim retval As New Dictionary(Of String, String)

        If mXmlNav IsNot Nothing Then
            mIter = mXmlNav.Select("//deviceDataXml/Supplies/Supply[SupplyType='Cartridge']/CartridgesReplacements")
            While mIter.MoveNext()
                Dim xmlSerializer As New XmlSerializer(GetType(CartridgeReplacement))
                Dim xml As XmlReader = XmlReader.Create(New StringReader("<CartridgeReplacement>" & mIter.Current.InnerXml & "</CartridgeReplacement>"), New XmlReaderSettings() With {.CheckCharacters = False})
                Dim cartridgeReplacement As CartridgeReplacement = CType(xmlSerializer.Deserialize(xml), CartridgeReplacement)

                Dim TotalCartridgesUsed As Integer
                Dim convert As Boolean = Integer.TryParse(cartridgeReplacement.Total_Cartridges_Used, TotalCartridgesUsed)

                retval.Add(cartridgeReplacement.Color_ID, CStr(TotalCartridgesUsed))
            End While
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Maps each print-head colour plus " Printhead" to the number of print heads used. This suffix
    ''' keeps the keys apart from the cartridge keys when GetReplacementCounts merges the two
    ''' dictionaries.
    ''' </summary>
    Private Function ParsePrintheadReplacementInfo() As Dictionary(Of String, String)
        Dim retval As New Dictionary(Of String, String)

        If mXmlNav IsNot Nothing Then
            mIter = mXmlNav.Select("//deviceDataXml/Supplies/Supply[SupplyType='PrintHead']/PrintHeadReplacements")
            While mIter.MoveNext()
                Dim xmlSerializer As New XmlSerializer(GetType(PrintheadReplacement))
                Dim xml As XmlReader = XmlReader.Create(New StringReader("<PrintheadReplacement>" & mIter.Current.InnerXml & "</PrintheadReplacement>"), New XmlReaderSettings() With {.CheckCharacters = False})
                Dim printheadReplacement As PrintheadReplacement = CType(xmlSerializer.Deserialize(xml), PrintheadReplacement)

                Dim TotalPrintheadsUsed As Integer
                Dim convert As Boolean = Integer.TryParse(printheadReplacement.Total_Printheads_Used, TotalPrintheadsUsed)

                retval.Add(String.Concat(printheadReplacement.Color_ID, " Printhead"), CStr(TotalPrintheadsUsed))
            End While
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Each record's key is a table prefix followed by its Name, and its value is the page count
    ''' re-rendered from an integer, so "abc" is stored as "0".
    ''' </summary>
    Private Function ParsePrintRecordPagesCounts() As Dictionary(Of String, String)
        Dim retval As New Dictionary(Of String, String)

        If mXmlNav IsNot Nothing Then
            mIter = mXmlNav.Select("//deviceDataXml/PageCounts/PrintRecordPagesCounts")
            While mIter.MoveNext()
                Dim xmlSerializer As New XmlSerializer(GetType(PageUsage))
                Dim xml As XmlReader = XmlReader.Create(New StringReader("<PrintRecordPagesCounts>" & mIter.Current.InnerXml & "</PrintRecordPagesCounts>"), New XmlReaderSettings() With {.CheckCharacters = False})
                Dim prpCounts As PageUsage = CType(xmlSerializer.Deserialize(xml), PageUsage)

                Dim numberOfPages As Integer
                Dim convert As Boolean = Integer.TryParse(prpCounts.Count, numberOfPages)

                retval.Add(String.Concat(StringTable.ReadString(65816), prpCounts.Name), CStr(numberOfPages))
            End While
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Every CoverageCounts node is added under the same table key, so the document must contain at
    ''' most one such node for Add to succeed.
    ''' </summary>
    Private Function ParseCoverageCounts() As Dictionary(Of String, String)
        Dim retval As New Dictionary(Of String, String)

        If mXmlNav IsNot Nothing Then
            mIter = mXmlNav.Select("//deviceDataXml/PageCounts/CoverageCounts")
            While mIter.MoveNext()
                Dim xmlSerializer As New XmlSerializer(GetType(PageUsage))
                Dim xml As XmlReader = XmlReader.Create(New StringReader("<PrintRecordPagesCounts>" & mIter.Current.InnerXml & "</PrintRecordPagesCounts>"), New XmlReaderSettings() With {.CheckCharacters = False})

                Dim numberOfPages As Integer
                Dim convert As Boolean = Integer.TryParse(CType(xmlSerializer.Deserialize(xml), PageUsage).Count, numberOfPages)

                retval.Add(StringTable.ReadString(65914), CStr(numberOfPages))
            End While
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Keys are the upper-cased Color values. They sit in the same summary dictionary as the
    ''' function-page and tray keys, so the three sets must not overlap.
    ''' </summary>
    Private Function ParsePrinterMode() As Dictionary(Of String, String)
        Dim retval As New Dictionary(Of String, String)

        If mXmlNav IsNot Nothing Then
            mIter = mXmlNav.Select("//deviceDataXml/PageCounts/PrinterMode")
            While mIter.MoveNext()
                Dim xmlSerializer As New XmlSerializer(GetType(ColorUsage))
                Dim xml As XmlReader = XmlReader.Create(New StringReader("<PrinterMode>" & mIter.Current.InnerXml & "</PrinterMode>"), New XmlReaderSettings() With {.CheckCharacters = False})
                Dim printerMode As ColorUsage = CType(xmlSerializer.Deserialize(xml), ColorUsage)

                Dim numberOfPages As Integer
                Dim convert As Boolean = Integer.TryParse(printerMode.Count, numberOfPages)

                retval.Add(printerMode.Color.ToUpper(), CStr(numberOfPages))
            End While
        End If

        Return retval
    End Function

    Private Function ParseFunctionPages() As Dictionary(Of String, String)
        Dim retval As New Dictionary(Of String, String)

        If mXmlNav IsNot Nothing Then
            mIter = mXmlNav.Select("//deviceDataXml/PageCounts/FunctionPages")
            While mIter.MoveNext()
                Dim xmlSerializer As New XmlSerializer(GetType(ColorReplacement))
                Dim xml As XmlReader = XmlReader.Create(New StringReader("<FunctionPages>" & mIter.Current.InnerXml & "</FunctionPages>"), New XmlReaderSettings() With {.CheckCharacters = False})
                Dim functionPages As ColorReplacement = CType(xmlSerializer.Deserialize(xml), ColorReplacement)

                Dim numberOfPages As Integer
                Dim convert As Boolean = Integer.TryParse(functionPages.Count, numberOfPages)

                retval.Add(functionPages.Color.ToUpper(), CStr(numberOfPages))
            End While
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Tray nodes are read with the same class and wrapper as function pages. Each tray's
    ''' upper-cased Color becomes its key and its Count, parsed to an integer, becomes its value.
    ''' </summary>
    Private Function ParsePaperHandlingsAndTrays() As Dictionary(Of String, String)
        Dim retval As New Dictionary(Of String, String)

        If mXmlNav IsNot Nothing Then
            mIter = mXmlNav.Select("//deviceDataXml/PaperHandlingsAndTrays/Tray")
            While mIter.MoveNext()
                Dim xmlSerializer As New XmlSerializer(GetType(ColorReplacement))
                Dim xml As XmlReader = XmlReader.Create(New StringReader("<FunctionPages>" & mIter.Current.InnerXml & "</FunctionPages>"), New XmlReaderSettings() With {.CheckCharacters = False})
                Dim tray As ColorReplacement = CType(xmlSerializer.Deserialize(xml), ColorReplacement)

                Dim dataValue As Integer
                Dim convert As Boolean = Integer.TryParse(tray.Count, dataValue)

                retval.Add(tray.Color.ToUpper(), CStr(dataValue))
            End While
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Returns the last UniversalSerialNumber node's value, or Nothing when the node is absent or
    ''' no XML was loaded.
    ''' </summary>
    Public Function ReadNodeValue() As String
        Dim universalSerialNumber As String = Nothing

        If mXmlNav IsNot Nothing Then
            mIter = mXmlNav.Select("//deviceDataXml/UniversalSerialNumber")
            While mIter.MoveNext()
                universalSerialNumber = mIter.Current.Value
            End While

        End If

        Return universalSerialNumber
    End Function

    ''' <summary>
    ''' Returns the error code of the last LatestErrors event whose Page_Count equals the current
    ''' page count, or Nothing when none matches.
    ''' </summary>
    Public Function FindErrorCode() As String
        Dim retval As String = Nothing

        If mXmlNav IsNot Nothing Then
            ' Read before the Select below, because GetPageCount reassigns mIter and would
            ' otherwise replace the event iterator.
            Dim currentPageCount As Integer = Me.GetPageCount
            ' The relative path still resolves from the document root, because a navigator created
            ' from an XPathDocument starts at the root node.
            mIter = mXmlNav.Select("deviceDataXml/Errors/LatestErrors/Event")
            While mIter.MoveNext()
                Dim xmlSerializer As New XmlSerializer(GetType([Event]))
                Dim xml As XmlReader = XmlReader.Create(New StringReader("<Event>" & mIter.Current.InnerXml & "</Event>"), New XmlReaderSettings() With {.CheckCharacters = False})
                Dim computation As [Event] = CType(xmlSerializer.Deserialize(xml), [Event])
                Dim pageCount As Integer
                ' An unparsable event page count becomes -1. It therefore matches when
                ' GetPageCount also returned -1 because the NumberOfPages node was missing or
                ' unparsable.
                If Not (Integer.TryParse(computation.Page_Count, pageCount)) Then
                    pageCount = -1
                End If
                If currentPageCount = pageCount Then
                    retval = computation.Error_Code
                End If
            End While
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Collects six fields of the event logged at the current page count under fixed table keys.
    ''' Only one event may match, because a second match would Add the same keys again and throw.
    ''' </summary>
    Public ReadOnly Property SupplyInfo As Dictionary(Of String, String)
        Get
            Dim retval As New Dictionary(Of String, String)

            If mXmlNav IsNot Nothing Then
                Dim currentPageCount As Integer = Me.GetPageCount
                mIter = mXmlNav.Select("deviceDataXml/Errors/LatestErrors/Event")
                While mIter.MoveNext()
                    Dim xmlSerializer As New XmlSerializer(GetType([Event]))
                    Dim xml As XmlReader = XmlReader.Create(New StringReader("<Event>" & mIter.Current.InnerXml & "</Event>"), New XmlReaderSettings() With {.CheckCharacters = False})
                    Dim computation As [Event] = CType(xmlSerializer.Deserialize(xml), [Event])
                    Dim pageCount As Integer
                    If Not (Integer.TryParse(computation.Page_Count, pageCount)) Then
                        pageCount = -1
                    End If
                    If currentPageCount = pageCount Then
                        retval.Add(StringTable.ReadString(67208), computation.Number)
                        retval.Add(StringTable.ReadString(67221), computation.Error_Code)
                        retval.Add(StringTable.ReadString(67242), computation.Page_Count)
                        retval.Add(StringTable.ReadString(67263), computation.Error_ID)
                        retval.Add(StringTable.ReadString(67280), computation.Time_Stamp)
                        retval.Add(StringTable.ReadString(67301), computation.Detail)
                    End If
                End While
            End If

            Return retval
        End Get
    End Property

    ''' <summary>
    ''' Cartridge readings come first, followed by print-head readings in document order.
    ''' </summary>
    Public Function GetSupplyLevels() As List(Of Reading)
        Dim retval As List(Of Reading) = ParseCartridgeInfo()

        For Each item As Reading In ParsePrintHeadsInfo()
            retval.Add(item)
        Next

        Return retval
    End Function

    ''' <summary>
    ''' Merges cartridge and print-head replacement counts into the cartridge dictionary. The "
    ''' Printhead" suffix on the print-head keys keeps the two sets from colliding.
    ''' </summary>
    Public Function GetReplacementCounts() As Dictionary(Of String, String)
        Dim retval As Dictionary(Of String, String) = ParseCartridgeReplacementInfo()

        For Each kvp As KeyValuePair(Of String, String) In ParsePrintheadReplacementInfo()
            retval.Add(kvp.Key, kvp.Value)
        Next

        Return retval
    End Function

    ''' <summary>
    ''' Gathers page, coverage, mode, function-page and tray counts into one dictionary. It then
    ''' derives black and colour totals, and finally a remaining-pages figure from the total page
    ''' count. Every value added by the parse helpers comes from CStr of an Integer, so TryParse on
    ''' those values fails only when the key is absent.
    ''' </summary>
    Public Function GetStatusSummary() As Dictionary(Of String, String)
        Dim retval As New Dictionary(Of String, String)
        Dim totalBlack As Integer = 0
        Dim totalColor As Integer = 0
        Dim totalBlackPrintheads As Integer = 0
        Dim totalColorPrintheads As Integer = 0

        retval.Add(StringTable.ReadString(88), CStr(Me.GetPageCount))

        'Print Record Pages Counts Info
        For Each kvp As KeyValuePair(Of String, String) In ParsePrintRecordPagesCounts()
            retval.Add(kvp.Key, kvp.Value)
        Next

        ' Coverage Count Info
        For Each kvp As KeyValuePair(Of String, String) In ParseCoverageCounts()
            retval.Add(kvp.Key, kvp.Value)
        Next

        ' Printer Mode Info
        For Each kvp As KeyValuePair(Of String, String) In ParsePrinterMode()
            retval.Add(kvp.Key, kvp.Value)
        Next

        ' Function Pages Info
        For Each kvp As KeyValuePair(Of String, String) In ParseFunctionPages()
            retval.Add(kvp.Key, kvp.Value)
        Next

        ' Parse Paper Handlings And Trays
        For Each kvp As KeyValuePair(Of String, String) In ParsePaperHandlingsAndTrays()
            retval.Add(kvp.Key, kvp.Value)
        Next

        ' The black total is built only when at least one of its two source keys is present. A
        ' missing key counts as -1. With 120 and 30 present the total is 150, but with only 120
        ' present it is 120 + (-1) = 119.
        If retval.ContainsKey(StringTable.ReadString(67314)) OrElse retval.ContainsKey(StringTable.ReadString(67351)) Then
            Dim parseResult As Integer
            Dim pageCount As Integer
            Dim largeFormatBlackPageCount As Integer
            If Not retval.ContainsKey(StringTable.ReadString(67314)) OrElse Not Integer.TryParse(retval(StringTable.ReadString(67314)), parseResult) Then
                pageCount = -1
            Else
                pageCount = parseResult
            End If
            If Not retval.ContainsKey(StringTable.ReadString(67351)) OrElse Not Integer.TryParse(retval(StringTable.ReadString(67351)), parseResult) Then
                largeFormatBlackPageCount = -1
            Else
                largeFormatBlackPageCount = parseResult
            End If
            totalBlack = pageCount + largeFormatBlackPageCount
            retval.Add(StringTable.ReadString(27382), CStr(totalBlack))
        End If

        ' The colour total follows the same rule with its own pair of keys, for example 200 and an
        ' absent key giving 199.
        If retval.ContainsKey(StringTable.ReadString(67380)) OrElse retval.ContainsKey(StringTable.ReadString(67415)) Then
            Dim parseResult As Integer
            Dim pageCount As Integer
            Dim largeFormatColorPageCount As Integer
            If Not retval.ContainsKey(StringTable.ReadString(67380)) OrElse Not Integer.TryParse(retval(StringTable.ReadString(67380)), parseResult) Then
                pageCount = -1
            Else
                pageCount = parseResult
            End If
            If Not retval.ContainsKey(StringTable.ReadString(67415)) OrElse Not Integer.TryParse(retval(StringTable.ReadString(67415)), parseResult) Then
                largeFormatColorPageCount = -1
            Else
                largeFormatColorPageCount = parseResult
            End If
            totalColor = pageCount + largeFormatColorPageCount
            retval.Add(StringTable.ReadString(27833), CStr(totalColor))
        End If

        'Total Black Prints
        If retval.ContainsKey(StringTable.ReadString(67442)) Then
            retval.Add(StringTable.ReadString(27799), retval(StringTable.ReadString(67442)))
            retval.Remove(StringTable.ReadString(67442))
            totalBlackPrintheads = CInt(retval(StringTable.ReadString(27799)))
        End If

        ' An absent key sets this to -1, so subtracting it below adds 1 to the remainder.
        If Not retval.ContainsKey(StringTable.ReadString(67459)) OrElse Not Integer.TryParse(retval(StringTable.ReadString(67459)), totalColorPrintheads) Then
            totalColorPrintheads = -1
        End If

        ' GetPageCount runs its query again here. For example, 1000 pages minus totals of 300,
        ' 200, 50 and 30 gives 420. If the colour-printhead key is missing, the same figures give
        ' 1000-300-200-50-(-1) = 451.
        retval.Add(StringTable.ReadString(44557), CStr(Me.GetPageCount - totalBlack - totalColor - totalBlackPrintheads - totalColorPrintheads))

        Return retval
    End Function

    ''' <summary>
    ''' Tries each key in order and returns the first match that is not blank. If no key produces
    ''' one, it returns Nothing.
    ''' </summary>
    Private Function ParseLatestValidContent(ByVal deviceBases As String(), ByVal printerPage As Integer) As String
        Dim retval As String = Nothing
        Dim result As String = ""
        For Each base As String In deviceBases
            result = m_cdata.GetDataGenericContent(base)
            ' Without Singleline, "." does not cross line breaks, so the whole fragment must sit
            ' on one line. The greedy .+ extends the match to the last closing tag on that line.
            Dim matches As MatchCollection = New Regex("<deviceDataXml><PageCounts>.+</deviceDataXml>", RegexOptions.Multiline).Matches(result)
            If matches.Count >= 1 Then
                retval = matches(0).Value
            End If

            If Not String.IsNullOrEmpty(retval) Then
                If retval.Trim <> "" Then
                    Exit For
                End If
            End If
        Next

        Return retval
    End Function

#End Region

    <Serializable>
    Friend Class [Event]
        Public Number As String
        Public Error_Code As String
        Public Page_Count As String
        Public Error_ID As String
        Public Time_Stamp As String
        Public Detail As String
    End Class

    <Serializable>
    Friend Class Cartridge
        Public ID As String
        Public Color_ID As String
        Public Product_Number As String
        Public Status As String
        Public Supply_Units As String
        Public Max_Capacity As String
        Public Percent_Level As String
    End Class

    <Serializable>
    Friend Class Printhead
        Public ID As String
        Public Color_ID As String
        Public Product_Number As String
        Public Status As String
    End Class

    <Serializable>
    Friend Class CartridgeReplacement
        Public ID As String
        Public Color_ID As String
        Public Supply_Units As String
        Public Total_Usage As String
        Public Total_Cartridges_Used As String
    End Class

    <Serializable>
    Friend Class PrintheadReplacement
        Public ID As String
        Public Color_ID As String
        Public Supply_Units As String
        Public Total_Usage As String
        Public Total_Printheads_Used As String
    End Class

    ''' <summary>
    ''' Filled from PrintRecordPagesCounts and CoverageCounts nodes. Only Name and Count are read,
    ''' and Count is parsed as an integer by the callers.
    ''' </summary>
    Friend Class PageUsage
        Public Name As String
        Public Count As String
    End Class

    ''' <summary>
    ''' Filled from PrinterMode nodes. Color supplies the dictionary key and Count the parsed page
    ''' value.
    ''' </summary>
    Friend Class ColorUsage
        Public Name As String
        Public Color As String
        Public Count As String
    End Class

    ''' <summary>
    ''' Shared by FunctionPages and Tray nodes, whose Color field becomes the key and whose Count
    ''' field becomes the parsed value.
    ''' </summary>
    Friend Class ColorReplacement
        Public Name As String
        Public Color As String
        Public Count As String
    End Class
End Class
