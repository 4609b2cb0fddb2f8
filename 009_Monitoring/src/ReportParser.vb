' Parses a byte report with a byte-by-byte state machine and exposes the decoded text, status
' flags and an error flag. The constructors or Parse feed bytes into ParseData, which moves a
' ParseStage through header, length, features, command, report and data bytes, keeping progress in
' the ParseState field. ReadResponseField fills the ReportResponse fields in a fixed order, and
' GetFeatures turns one byte into FeatureFlags. State and the Static partial-text buffers stay on
' the instance between calls, so several buffers fed in turn continue one parse.
Imports System.Text
Imports IXMEBEX.Edge.Common.Helpers

''' <summary>
''' The stage thresholds, markers and the flag and mask values all come from
''' EmbeddedResource.ReadInt32, so the exact comparisons depend on those stored values.
''' </summary>
Friend Class ReportParser

    ''' <summary>
    ''' A Structure held in a field, so the With state block in ParseData changes this field
    ''' directly and the changes persist between calls.
    ''' </summary>
    Private state As ParseState
    Private stage As ParseStage
    Private _text As String
    Private _hasFeatures As Boolean
    Private _hasError As Boolean
    ''' <summary>
    ''' Replaced with a new list each time a Features byte is read, so it only holds the statuses
    ''' from the latest features byte.
    ''' </summary>
    Private _statuses As List(Of StatusFlags)

    Private ReadOnly Shared _Logger As AppendedLogger = AppendedLogger.GetLogger(StringTable.ReadString(85980))

    ''' <summary>
    ''' Leaves stage at its default of 0 (Header), and state stays empty until Parse is called.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets the starting stage from a stored value, then goes through Parse, which applies its
    ''' minimum-length check and the stored default mode.
    ''' </summary>
    Public Sub New(ByVal data As Byte())
        state = New ParseState()
        stage = CType(EmbeddedResource.ReadInt32(26668), ParseStage)
        Parse(data)
    End Sub

    ''' <summary>
    ''' C'tor to accept bytes and parse mode
    ''' </summary>
    ''' <param name="data"></param>
    ''' <param name="mode"></param>
    Public Sub New(ByVal data As Byte(), ByVal mode As ParseMode)
        ' Calls ParseData directly, so the minimum-length check in Parse is skipped and the
        ' caller's mode is used.
        state = New ParseState()
        stage = CType(EmbeddedResource.ReadInt32(26672), ParseStage)
        ParseData(New List(Of Byte)(data), mode)
    End Sub

    Public ReadOnly Property Text As String
        Get
            Return _text
        End Get
    End Property

    Public ReadOnly Property HasFeatures As Boolean
        Get
            Return _hasFeatures
        End Get
    End Property

    Public ReadOnly Property Statuses As List(Of StatusFlags)
        Get
            Return _statuses
        End Get
    End Property

    Public ReadOnly Property HasError As Boolean
        Get
            Return _hasError
        End Get
    End Property

    ''' <summary>
    ''' Turns the Contains result into 1 or 0 and compares that number with a stored value, so the
    ''' stored value decides whether presence or absence of the flag gives True.
    ''' </summary>
    Public ReadOnly Property HasDefaultFlag As Boolean
        Get
            Return If(state.Features.Contains(CType(EmbeddedResource.ReadInt32(26324), FeatureFlags)), 1, 0) = EmbeddedResource.ReadInt32(26328)
        End Get
    End Property

    ''' <summary>
    ''' Nothing converts to False for a Boolean, so both Parse overloads always return False.
    ''' Results are read from the properties instead.
    ''' </summary>
    Public Function Parse(ByVal data As Byte()) As Boolean
        If data IsNot Nothing Then
            Parse(New List(Of Byte)(data))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Lists no longer than the stored threshold are ignored, leaving all results unchanged.
    ''' </summary>
    Public Function Parse(ByVal data As List(Of Byte)) As Boolean
        If data IsNot Nothing AndAlso data.Count > EmbeddedResource.ReadInt32(26332) Then
            ParseData(New List(Of Byte)(data), CType(EmbeddedResource.ReadInt32(26336), ParseMode))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Each byte is handled by the current stage, and a stage change takes effect from the next
    ''' byte, except for the Remaining check, which may switch stage before the current byte is
    ''' dispatched.
    ''' </summary>
    Private Sub ParseData(ByVal buffer As List(Of Byte), ByVal mode As ParseMode)
        Dim index As Integer = EmbeddedResource.ReadInt32(26340)
        With state
            Try
                For Each value As Byte In buffer
                    If stage <> ParseStage.Header Then
                        ' We always increment the Index first
                        index += EmbeddedResource.ReadInt32(26344)
                    End If
                    ' Once Length is known, Remaining counts down one per byte. When it reaches
                    ' the threshold and a given feature flag is set, the count is dropped and the
                    ' stage is forced, so that byte is handled by the new stage.
                    If .Remaining.HasValue Then
                        If .Remaining > EmbeddedResource.ReadInt32(26348) Then
                            .Remaining -= EmbeddedResource.ReadInt32(26352)
                        ElseIf .Features.Contains(CType(EmbeddedResource.ReadInt32(26356), FeatureFlags)) Then
                            .Remaining = Nothing
                            stage = CType(EmbeddedResource.ReadInt32(26360), ParseStage)
                        End If
                    End If
                    Select Case stage
                        ' Bytes are discarded here until one equals the stored marker. Only
                        ' Features and Length are reset, so Command, ReportType, Response and Data
                        ' survive from any earlier frame.
                        Case ParseStage.Header
                            ' Clean everything up
                            .Features = New List(Of FeatureFlags)
                            .Length = EmbeddedResource.ReadInt32(26364)
                            If value = EmbeddedResource.ReadInt32(26368) Then
                                index = EmbeddedResource.ReadInt32(26372)
                                stage = CType(EmbeddedResource.ReadInt32(26376), ParseStage)
                            End If
                        Case ParseStage.Length
                            ' Static keeps this text per instance across calls, so a length split
                            ' over two buffers still joins. Each byte is formatted and appended
                            ' until the text reaches the stored length, then converted.
                            Static countText As String = String.Empty
                            countText &= value.ToString(StringTable.ReadString(80097))
                            If countText.Length = EmbeddedResource.ReadInt32(26396) Then
                                .Length = DC.TextHelper.HexToInteger(countText)
                                .Remaining = .Length
                                stage = CType(EmbeddedResource.ReadInt32(26400), ParseStage)
                                countText = String.Empty
                            End If
                        ' Each of the five checked feature flags sets _hasFeatures from a stored
                        ' value and adds its own status, so Statuses keeps that check order.
                        Case ParseStage.Features
                            .Features = GetFeatures(value)
                            _statuses = New List(Of StatusFlags)
                            If .Features.Contains(CType(EmbeddedResource.ReadInt32(26404), FeatureFlags)) Then
                                _hasFeatures = CBool(EmbeddedResource.ReadInt32(26408))
                                _statuses.Add(CType(EmbeddedResource.ReadInt32(26412), StatusFlags))
                            End If
                            If .Features.Contains(CType(EmbeddedResource.ReadInt32(26416), FeatureFlags)) Then
                                _hasFeatures = CBool(EmbeddedResource.ReadInt32(26420))
                                _statuses.Add(CType(EmbeddedResource.ReadInt32(26424), StatusFlags))
                            End If
                            If .Features.Contains(CType(EmbeddedResource.ReadInt32(26428), FeatureFlags)) Then
                                _hasFeatures = CBool(EmbeddedResource.ReadInt32(26432))
                                _statuses.Add(CType(EmbeddedResource.ReadInt32(26436), StatusFlags))
                            End If
                            If .Features.Contains(CType(EmbeddedResource.ReadInt32(26440), FeatureFlags)) Then
                                _hasFeatures = CBool(EmbeddedResource.ReadInt32(26444))
                                _statuses.Add(CType(EmbeddedResource.ReadInt32(26448), StatusFlags))
                            End If
                            If .Features.Contains(CType(EmbeddedResource.ReadInt32(26452), FeatureFlags)) Then
                                _hasFeatures = CBool(EmbeddedResource.ReadInt32(26456))
                                _statuses.Add(CType(EmbeddedResource.ReadInt32(26460), StatusFlags))
                            End If
                            stage = CType(EmbeddedResource.ReadInt32(26464), ParseStage)
                        ' This byte's value is ignored. It only picks the next stage, based on
                        ' whether a Response was built earlier on this instance.
                        Case ParseStage.ResponseCheck
                            If .Response IsNot Nothing Then
                                stage = CType(EmbeddedResource.ReadInt32(26468), ParseStage)
                            Else
                                stage = CType(EmbeddedResource.ReadInt32(26472), ParseStage)
                            End If
                        Case ParseStage.Command
                            ' CStr then Integer.Parse gives the byte's decimal value, for example
                            ' byte 92 gives 92, which matches PrintInternalPages. Any other byte
                            ' leaves Command as it was, but the stage still advances.
                            If [Enum].IsDefined(GetType(CommandType), Integer.Parse(CStr(value))) Then
                                .Command = CType(value, CommandType)
                            End If
                            stage = CType(EmbeddedResource.ReadInt32(26476), ParseStage)
                        Case ParseStage.Report
                            ' If Command is Nothing, the nullable comparison yields Nothing, which
                            ' If treats as False, so every Report byte is skipped.
                            If .Command = EmbeddedResource.ReadInt32(26480) Then
                                If Not .ReportType.HasValue Then
                                    ' Only byte 131 is defined here. It sets ReportType and Exit
                                    ' Select consumes it. Any other byte falls through and is
                                    ' treated as a response byte.
                                    If [Enum].IsDefined(GetType(ReportType), Integer.Parse(CStr(value))) Then
                                        .ReportType = CType(value, ReportType)
                                        Exit Select
                                    End If
                                End If
                                If .Response Is Nothing Then
                                    .Response = New ReportResponse()
                                End If
                                ' Only in the stored mode does a complete DataLength move parsing
                                ' on to Data. Otherwise the response bytes keep arriving here
                                ' until the buffer ends.
                                If .ReportType = EmbeddedResource.ReadInt32(26484) Then
                                    ReadResponseField(value)
                                    If mode = EmbeddedResource.ReadInt32(26488) Then
                                        If .Response.DataLength.HasValue Then
                                            stage = CType(EmbeddedResource.ReadInt32(26492), ParseStage)
                                        End If
                                    End If
                                End If
                            End If
                        ' Each byte is decoded on its own with the stored code page and appended,
                        ' so Data grows by one decoded byte per step.
                        Case ParseStage.Data
                            .Data &= Encoding.GetEncoding(EmbeddedResource.ReadInt32(26496)).GetString(New Byte() {value})
                    End Select
                Next
            Catch ex As Exception
                ' Any exception ends the loop, so later bytes in the buffer are not parsed.
                _Logger.Error(String.Format(StringTable.ReadString(85929), ex.StackTrace))
                If _Logger.IsTraceEnabled Then _Logger.Trace(ex.StackTrace)
                _hasError = CBool(EmbeddedResource.ReadInt32(26508))
            Finally
                ' Runs on success and on failure, so Text holds whatever Data had collected before
                ' an exception.
                _text = .Data
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Fills one field per call, always taking the first one still empty in declaration order. The
    ''' last three fields need several bytes each, gathered in per-instance Static text.
    ''' </summary>
    Private Sub ReadResponseField(ByVal value As Byte)
        With state.Response
            If Not .Command.HasValue Then
                .Command = Integer.Parse(CStr(value))
            ElseIf Not .ReportId.HasValue Then
                ' A byte that is not a defined ReportIDType leaves ReportId empty, so the next
                ' byte is tried for ReportId again. For example 131 gives EventLog, while 5 is
                ' skipped. ReportReturnCode below works the same way.
                If [Enum].IsDefined(GetType(ReportResponse.ReportIDType), Integer.Parse(CStr(value))) Then
                    .ReportId = CType(Integer.Parse(CStr(value)), ReportResponse.ReportIDType)
                End If
            ElseIf Not .MessageIndex.HasValue Then
                .MessageIndex = Integer.Parse(CStr(value))
            ElseIf Not .OffsetMessageIndex.HasValue Then
                .OffsetMessageIndex = Integer.Parse(CStr(value))
            ElseIf Not .ReportType.HasValue Then
                .ReportType = Integer.Parse(CStr(value))
            ElseIf Not .ReportReturnCode.HasValue Then
                If [Enum].IsDefined(GetType(ReportResponse.ReturnCodeValue), Integer.Parse(CStr(value))) Then
                    .ReportReturnCode = CType(Integer.Parse(CStr(value)), ReportResponse.ReturnCodeValue)
                End If
            ElseIf Not .StartIndex.HasValue Then
                ' Bytes are formatted and appended until the stored length is reached, then
                ' converted and the text cleared. A partial value carries over into the next
                ' ParseData call.
                Static startText As String = String.Empty
                startText &= value.ToString(StringTable.ReadString(80097))
                If startText.Length = EmbeddedResource.ReadInt32(26528) Then
                    .StartIndex = CInt(DC.TextHelper.HexToLong(startText))
                    startText = String.Empty
                End If
            ElseIf Not .SubreportLength.HasValue Then
                Static subreportText As String = String.Empty
                subreportText &= value.ToString(StringTable.ReadString(80097))
                If subreportText.Length = EmbeddedResource.ReadInt32(26548) Then
                    .SubreportLength = CInt(DC.TextHelper.HexToLong(subreportText))
                    subreportText = String.Empty
                End If
            ElseIf Not .DataLength.HasValue Then
                Static lengthText As String = String.Empty
                lengthText &= value.ToString(StringTable.ReadString(80097))
                If lengthText.Length = EmbeddedResource.ReadInt32(26568) Then
                    .DataLength = CInt(DC.TextHelper.HexToLong(lengthText))
                    lengthText = String.Empty
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Tests the byte against eight stored masks in turn and adds one flag per match, so the list
    ''' order follows these checks and has at most eight entries.
    ''' </summary>
    Private Function GetFeatures(ByVal value As Byte) As List(Of FeatureFlags)
        Dim features As New List(Of FeatureFlags)
        With features
            If (value And EmbeddedResource.ReadInt32(26572)) > EmbeddedResource.ReadInt32(26576) Then
                .Add(CType(EmbeddedResource.ReadInt32(26580), FeatureFlags))
            End If
            If (value And EmbeddedResource.ReadInt32(26584)) > EmbeddedResource.ReadInt32(26588) Then
                .Add(CType(EmbeddedResource.ReadInt32(26592), FeatureFlags))
            End If
            If (value And EmbeddedResource.ReadInt32(26596)) > EmbeddedResource.ReadInt32(26600) Then
                .Add(CType(EmbeddedResource.ReadInt32(26604), FeatureFlags))
            End If
            If (value And EmbeddedResource.ReadInt32(26608)) > EmbeddedResource.ReadInt32(26612) Then
                .Add(CType(EmbeddedResource.ReadInt32(26616), FeatureFlags))
            End If
            If (value And EmbeddedResource.ReadInt32(26620)) > EmbeddedResource.ReadInt32(26624) Then
                .Add(CType(EmbeddedResource.ReadInt32(26628), FeatureFlags))
            End If
            If (value And EmbeddedResource.ReadInt32(26632)) > EmbeddedResource.ReadInt32(26636) Then
                .Add(CType(EmbeddedResource.ReadInt32(26640), FeatureFlags))
            End If
            If (value And EmbeddedResource.ReadInt32(26644)) > EmbeddedResource.ReadInt32(26648) Then
                .Add(CType(EmbeddedResource.ReadInt32(26652), FeatureFlags))
            End If
            If (value And EmbeddedResource.ReadInt32(26656)) > EmbeddedResource.ReadInt32(26660) Then
                .Add(CType(EmbeddedResource.ReadInt32(26664), FeatureFlags))
            End If
        End With
        Return features
    End Function

    ''' <summary>
    ''' Each field is Nothing until ReadResponseField assigns it, and that emptiness is what moves
    ''' filling on to the next field.
    ''' </summary>
    Private Class ReportResponse
        Public Command As Integer?
        Public ReportId As ReportIDType?
        Public MessageIndex As Integer?
        Public OffsetMessageIndex As Integer?
        Public ReportType As Integer?
        Public ReportReturnCode As ReturnCodeValue?
        Public StartIndex As Integer?
        Public SubreportLength As Integer?
        Public DataLength As Integer?

        Sub New()
        End Sub

        Public Enum ReportIDType As Integer
            MenuPage = 0
            MPSPage = 130
            EventLog = 131
        End Enum

        Public Enum ReturnCodeValue As Integer
            Ok = 0
            InvalidReport = 1
            InvalidAction = 2
            InvalidOffset = 3
            InvalidReportType = 4
            InvalidFormat = 5
            UnknownError = 255
        End Enum
    End Class

    ''' <summary>
    ''' Only 92 is defined, so IsDefined accepts no other command byte.
    ''' </summary>
    Private Enum CommandType As Integer
        PrintInternalPages = 92
    End Enum

    Private Enum ReportType As Integer
        GenerateReport = 131
    End Enum

    ''' <summary>
    ''' Bit values from the low and high ends only. The Features stage adds them to Statuses.
    ''' </summary>
    Public Enum StatusFlags As Integer
        Bit7 = 128
        Bit3 = 8
        Bit2 = 4
        Bit1 = 2
        Bit0 = 1
    End Enum

    ''' <summary>
    ''' One value per bit of a byte, from 1 to 128, matching the eight checks in GetFeatures.
    ''' </summary>
    Private Enum FeatureFlags As Integer
        Bit7 = 128
        Bit6 = 64
        Bit5 = 32
        Bit4 = 16
        Bit3 = 8
        Bit2 = 4
        Bit1 = 2
        Bit0 = 1
    End Enum

    ''' <summary>
    ''' Length and Remaining come from the Length stage. Features is replaced per frame, and the
    ''' other fields are kept until overwritten.
    ''' </summary>
    Private Structure ParseState
        Public Length As Integer
        Public Remaining As Integer?
        Public Features As List(Of FeatureFlags)
        Public Command As CommandType?
        Public ReportType As ReportType?
        Public Response As ReportResponse
        Public Data As String
    End Structure

    Public Enum ParseMode As Integer
        Standard = 0
        Extended = 1
    End Enum

    ''' <summary>
    ''' Reserved is not handled by ParseData's Select, so bytes read in that stage are consumed
    ''' without effect.
    ''' </summary>
    Private Enum ParseStage As Integer
        Header = 0
        Length = 1
        Reserved = 2
        Features = 3
        ResponseCheck = 4
        Command = 5
        Report = 6
        Data = 7
    End Enum

End Class
