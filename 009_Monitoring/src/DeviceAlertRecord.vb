''' <summary>
''' Holds the raw text fields of one device alert and derives views from them: a name-to-value
''' dictionary, a description looked up from the alert code, a folded severity, and a one-line
''' display string. Both lookup methods compare a stored field against entries read from StringTable
''' and return another entry, so their results follow that table's contents. Nothing is cached: each
''' call reads the properties as they are at that moment, so setting a property changes every later
''' result.
''' </summary>
Friend Class DeviceAlertRecord
    Inherits Support.DeviceAlertBase
    '''<summary>
    '''Gets or sets the raw value of device alert configuration table node
    '''</summary>
    Public Property DeviceAlertConfigTableNode As String

    '''<summary>
    '''Gets or sets the raw value of device alert configuration table index
    '''</summary>
    Public Property DeviceAlertConfigTableIndex As String

    '''<summary>
    '''Gets or sets the raw value of device alert severity
    '''</summary>
    Public Property DeviceAlertSeverity As String

    '''<summary>
    '''Gets or sets the raw value of device alert code
    '''</summary>
    Public Property DeviceAlertCode As String

    '''<summary>
    '''Gets or sets the raw value of device alert description
    '''</summary>
    Public Property DeviceAlertDescription As String

    '''<summary>
    '''Gets or sets the raw value of device alert data
    '''</summary>
    Public Property DeviceAlertData As String

    '''<summary>
    '''Gets or sets the raw value of device alert time
    '''</summary>
    Public Property DeviceAlertTime As String


    ''' <summary>
    ''' A fresh dictionary is built on every read, so editing the returned dictionary never writes
    ''' back to the properties. The keys equal the property names, and values may be Nothing.
    ''' </summary>
    Public ReadOnly Property AlertValues As Dictionary(Of String, String)
        Get
            Return New Dictionary(Of String, String)() From {
                {"DeviceAlertConfigTableNode", DeviceAlertConfigTableNode},
                {"DeviceAlertConfigTableIndex", DeviceAlertConfigTableIndex},
                {"DeviceAlertSeverity", DeviceAlertSeverity},
                {"DeviceAlertCode", DeviceAlertCode},
                {"DeviceAlertDescription", DeviceAlertDescription},
                {"DeviceAlertData", DeviceAlertData},
                {"DeviceAlertTime", DeviceAlertTime}
            }
        End Get
    End Property

    ''' <summary>
    ''' Maps the alert code to a StringTable entry by exact string match. A code that matches no
    ''' case yields an empty string. In one case the key and result are the same entry, which
    ''' returns the code's own text, and the first two cases return each other's entry.
    ''' </summary>
    Public Function DescribeAlertCode() As String
        Dim description As String = ""
        ' Select Case tests cases from top to bottom and stops at the first match. If two indexes
        ' read the same text, the earlier case wins. The comparison follows the file's Option
        ' Compare setting.
        Select Case DeviceAlertCode
            Case StringTable.ReadString(3988)
                description = StringTable.ReadString(23178)
            Case StringTable.ReadString(23178)
                description = StringTable.ReadString(3988)
            Case StringTable.ReadString(23181)
                description = StringTable.ReadString(23181)
            Case StringTable.ReadString(23184)
                description = StringTable.ReadString(23184)
            Case StringTable.ReadString(23187)
                description = StringTable.ReadString(23187)
            Case StringTable.ReadString(23190)
                description = StringTable.ReadString(23190)
            ' Each of these three codes gets the same description.
            Case StringTable.ReadString(85663), StringTable.ReadString(85670), StringTable.ReadString(85677)
                description = StringTable.ReadString(28225)
            Case StringTable.ReadString(85684)
                description = StringTable.ReadString(28231)
            Case StringTable.ReadString(85691)
                description = StringTable.ReadString(1904)
            Case StringTable.ReadString(85698)
                description = StringTable.ReadString(500)
            ' Both codes share one description.
            Case StringTable.ReadString(85705), StringTable.ReadString(85712)
                description = StringTable.ReadString(1924)
            Case StringTable.ReadString(85719)
                description = StringTable.ReadString(1929)
            Case StringTable.ReadString(85726)
                description = StringTable.ReadString(1934)
            Case StringTable.ReadString(28222)
                description = StringTable.ReadString(85670)
            Case StringTable.ReadString(28225)
                description = StringTable.ReadString(85817)
            Case StringTable.ReadString(85733)
                description = StringTable.ReadString(85824)
            Case StringTable.ReadString(85740)
                description = StringTable.ReadString(85831)
            Case StringTable.ReadString(85747)
                description = StringTable.ReadString(85838)
            Case StringTable.ReadString(85754)
                description = StringTable.ReadString(85845)
            Case StringTable.ReadString(85761)
                description = StringTable.ReadString(85852)
            Case StringTable.ReadString(85768)
                description = StringTable.ReadString(85859)
            Case StringTable.ReadString(85775)
                description = StringTable.ReadString(85866)
            Case StringTable.ReadString(85782)
                description = StringTable.ReadString(85873)
            Case StringTable.ReadString(85789)
                description = StringTable.ReadString(85880)
            Case StringTable.ReadString(85796)
                description = StringTable.ReadString(85889)
            Case StringTable.ReadString(85803)
                description = StringTable.ReadString(85898)
            Case StringTable.ReadString(85810)
                description = StringTable.ReadString(85907)
        End Select
        Return description
    End Function

    ''' <summary>
    ''' Folds the severity into one of three StringTable values: the first pair maps to one value,
    ''' one entry maps to itself, and the last pair maps to a third. An unmatched severity returns
    ''' an empty string rather than Nothing.
    ''' </summary>
    Public Function NormalizeSeverity() As String
        Select Case DeviceAlertSeverity
            Case StringTable.ReadString(23178), StringTable.ReadString(23181)
                Return StringTable.ReadString(3988)
            Case StringTable.ReadString(23184)
                Return StringTable.ReadString(23184)
            Case StringTable.ReadString(23187), StringTable.ReadString(23190)
                Return StringTable.ReadString(23181)
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Builds "severity:  description (code)" followed by a line feed, and drops any empty parts.
    ''' For example, severity S, description D and code C give "S:  D (C)" plus vbLf.
    ''' </summary>
    Public Function BuildDisplayText() As String
        Dim text As String = String.Empty

        ' The separator is added only when a severity exists, so a missing severity leaves no
        ' stray colon.
        If Not String.IsNullOrEmpty(DeviceAlertSeverity) Then
            text = String.Concat(text, DeviceAlertSeverity, ":  ")
        End If

        ' A Nothing description adds nothing to the text, because VB string concatenation treats
        ' Nothing as empty.
        text += DeviceAlertDescription

        ' The code is appended unless it is empty or equals the literal "M0024". And evaluates
        ' both sides, and both are safe for Nothing.
        If Not String.IsNullOrEmpty(DeviceAlertCode) And DeviceAlertCode <> "M0024" Then
            text = String.Concat(text, " (", DeviceAlertCode, ")")
        End If

        ' The line feed is added only when some text was produced, so an alert with every part
        ' empty returns an empty string.
        If Not String.IsNullOrEmpty(text) Then
            text += vbLf
        End If

        Return text
    End Function
End Class
