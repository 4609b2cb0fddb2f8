' Builds a text report of meter readings for one device. It creates an SnmpSession and fills
' meters still marked negative with values taken from a stored configuration text. It then lists
' the strictly positive readings whose phase equals a configured number. BuildReport drives the
' run: GatherParameterData reads the configuration once through ReadConfiguration and passes it to
' ParseFields, ExtractVersion and GetValueForKey. Each of those helpers pulls strings out of that
' text with its own regular expression and writes them into meters' RawValue for ParseData to
' convert. The helpers catch their own errors and log only at trace level.
Imports System.Text.RegularExpressions
Imports IXMEBEX.Edge.Common.Helpers
Imports IXMEBEX.Fallback.PELRARIO.Common.Helpers
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports IXMEBEX.Fallback.PELRARIO.Common.ScanData
Imports Support

#Region "[NORVEVO FILE ALGORITHM]"

''' <summary>
''' One instance serves one serial number and one SNMP client; every field is set once in the
''' constructor, and BuildReport builds a new SnmpSession on each call, so repeated calls start from
''' a freshly loaded state.
''' </summary>
Friend Class SnmpMeterReader
  ''' <summary>
  ''' Selects the prefix put before each standing-no-load line in BuildReport: a string-table entry
  ''' when True, an empty string when False.
  ''' </summary>
  Private ReadOnly _is450 As Boolean
  ''' <summary>
  ''' Inserted into both candidate configuration paths built in ReadConfiguration.
  ''' </summary>
  Private ReadOnly _serialNumber As String
  ''' <summary>
  ''' Used only in ReadConfiguration to read the configuration content.
  ''' </summary>
  Private ReadOnly _parser As FieldParser

  ''' <summary>
  ''' Forwarded unchanged, with the community string, to each new SnmpSession; the community
  ''' defaults to "public" in the constructor.
  ''' </summary>
  Private ReadOnly _snmp As ISnmpClient

  Private ReadOnly _community As String

  ''' <summary>
  ''' Given to SnmpSession's constructor; the session keeps it for LoadNorvevoFile, which takes no
  ''' arguments.
  ''' </summary>
  Private ReadOnly _norvevoFilesPath As String
  ''' <summary>
  ''' Filled from the is450Temp argument, not from is450, and used only as an SnmpSession
  ''' constructor argument.
  ''' </summary>
  Private ReadOnly _isDeviceConfigurator As Boolean

  ''' <summary>
  ''' Shared by all instances; the helpers write stack traces here only when trace logging is on,
  ''' while BuildReport also logs the exception message as an error.
  ''' </summary>
  Private Shared ReadOnly DiagnosticLog As AppendedLogger = AppendedLogger.GetLogger(StringTable.ReadString(111183))


  ''' <summary>
  ''' Stores the arguments as given without validating them.
  ''' </summary>
  Public Sub New(is450 As Boolean, norvevoFilesPath As String, is450Temp As Boolean, serialNumber As String,
                 parser As FieldParser, snmp As ISnmpClient,
                 Optional community As String = "public")
    _is450 = is450
    _serialNumber = serialNumber
    _parser = parser
    _snmp = snmp
    _community = community
    _norvevoFilesPath = norvevoFilesPath
    _isDeviceConfigurator = is450Temp
  End Sub

  ''' <summary>
  ''' Returns the whole report as one concatenated string, or an empty string if any step throws, so
  ''' a failure looks the same to the caller as a device with nothing to report; only the error log
  ''' tells them apart.
  ''' </summary>
  Public Function BuildReport() As String
    Dim result As String = ""
    Try
      ' The order matters. The NORVEVO file is loaded first, then gaps are filled from the stored
      ' configuration, and only then is ParseData called, so the raw values written by
      ' GatherParameterData are in place before parsing.
      Dim session As SnmpSession = New SnmpSession(_norvevoFilesPath, _isDeviceConfigurator, _snmp, _community)
      session.LoadNorvevoFile()

      Call GatherParameterData(session)

      Call session.ParseData()

      ' The first pass uses the session itself as the meter dictionary with no prefix; the second
      ' pass covers the session's StandingNoLoads, with a string-table prefix only when _is450 is
      ' True.
      result &= GenerateStandingNoLoadReportItem(session, "")
      result &= GenerateStandingNoLoadReportItem(DirectCast(session, IMeterSource).StandingNoLoads,
                                                 If(_is450, StringTable.ReadString(98585), ""))

      ' Third pass over the main meter index: keys are written as they are, not through
      ' OidFormatter, and the phase is compared with a different resource value from the one
      ' GenerateStandingNoLoadReportItem uses.
      For Each item In DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).MeterCollection
        Dim entry As MeterEntry = item.Value
        ' Entries with a blank key or a missing entry are skipped rather than reported.
        If Not HelperExtensions.IsNullOrWhiteSpace(item.Key) AndAlso entry IsNot Nothing Then
          ' Only strictly positive readings are listed, so zero and the negative values left in
          ' unfilled meters never appear; the phase is converted to Integer to compare it with the
          ' resource value.
          If DirectCast(entry, IValueHolder(Of Decimal)).Value > 0 AndAlso
             CInt(DirectCast(entry, IMeterState).Phase) = EmbeddedResource.ReadInt32(32136) Then
            ' Each line is the key, a separator string, the value formatted by CStr under the
            ' current culture, and a terminator string; a value of 12.5 prints as 12.5, or as 12,5
            ' under a comma-decimal culture.
            result = result & item.Key & StringTable.ReadString(4609) &
                     CStr(DirectCast(entry, IValueHolder(Of Decimal)).Value) & StringTable.ReadString(4647)
          End If
        End If
      Next

    Catch ex As Exception
      ' Only the message goes to the error log; the stack trace follows only when trace logging is
      ' enabled.
      DiagnosticLog.Error(StringTable.ReadString(96179), New String() {ex.Message})
      If DiagnosticLog.IsTraceEnabled Then
        DiagnosticLog.Trace(ex.StackTrace)
      End If

      ' Drops any lines built before the failure, so a partial report is never returned.
      result = ""
    End Try
    Return result
  End Function

  ''' <summary>
  ''' Builds report lines for one meter dictionary, keeping entries with a positive value whose
  ''' phase equals the resource value and formatting each key through OidFormatter; an empty
  ''' dictionary yields String.Empty. Being Shared, it depends only on its arguments.
  ''' </summary>
  Private Shared Function GenerateStandingNoLoadReportItem(meters As Dictionary(Of MeterKey, MeterEntry),
                                                           Optional prefix As String = "") As String
    Dim result = String.Empty

    For Each item In meters
      Dim entry As MeterEntry = item.Value
      ' Missing entries are skipped, and values of zero or below are left out, as in BuildReport's
      ' own loop.
      If entry IsNot Nothing Then
        If DirectCast(entry, IValueHolder(Of Decimal)).Value > 0 AndAlso
           CInt(DirectCast(entry, IMeterState).Phase) = EmbeddedResource.ReadInt32(32176) Then
          ' The prefix is repeated on every line rather than written once before the block.
          result = result & prefix & OidFormatter.FormatKey(item.Key) & StringTable.ReadString(4609) &
                   CStr(DirectCast(entry, IValueHolder(Of Decimal)).Value) & StringTable.ReadString(4647)
        End If
      End If
    Next

    Return result
  End Function

#Region "[GET DATA]"

  ''' <summary>
  ''' Returns the first non-blank content from two candidate paths. If both are blank, it returns
  ''' the second read. If a read throws, it returns what was held before the throw, which is an
  ''' empty string when the first read fails.
  ''' </summary>
  Private Function ReadConfiguration() As String
    Dim result As String = ""
    ' Both paths share the same leading entry and serial number and differ only in the trailing
    ' string-table entry; their order decides which file is preferred.
    Dim paths As String() = {
      StringTable.ReadString(10967) & _serialNumber & StringTable.ReadString(110145),
      StringTable.ReadString(10967) & _serialNumber & StringTable.ReadString(110186)}
    Try
      For Each path In paths
        ' The flag is True exactly when the resource integer is non-zero, and the same flag is
        ' used for both paths.
        result = _parser.ReadContent(path, EmbeddedResource.ReadInt32(32224) <> 0)
        ' Whitespace-only content counts as missing, so the loop moves on to the second path.
        If result.Trim() <> "" Then
          Exit For
        End If
      Next

    Catch ex As Exception
      ' Failures are logged only at trace level and otherwise ignored; result keeps whatever it
      ' held at the moment of the exception.
      If DiagnosticLog.IsTraceEnabled Then
        DiagnosticLog.Trace(ex.StackTrace)
      End If
    End Try
    Return result
  End Function

  ''' <summary>
  ''' Fills gaps in the freshly loaded session from the configuration text. For each checked meter
  ''' whose Value is negative, a string is extracted and stored in the RawValue of a meter chosen by
  ''' its own resource key, for ParseData to convert later. Meters with a Value of zero or more keep
  ''' what the NORVEVO file gave them. Because the helpers catch their own errors, a failed
  ''' extraction does not stop the later checks.
  ''' </summary>
  Private Sub GatherParameterData(ByRef session As SnmpSession)
    Dim config As String = ReadConfiguration()
    ' With blank configuration nothing is filled, and the session keeps exactly what was loaded.
    If config.Trim() <> "" Then
      ' A negative Value marks a meter that is still missing after LoadNorvevoFile.
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32240), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        ' RawValue is a property passed ByRef, so Visual Basic copies it in, lets ParseFields
        ' assign the parameter, and writes the parameter back to the property after the call; when
        ' no match sets it, the old value is written back unchanged. The number of empty arguments
        ' before it selects which ParseFields output lands here; none means the first.
        ParseFields(config, DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32248), MeterKey)), IValueHolder(Of Decimal)).RawValue)
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32252), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        ' One empty argument, so this meter receives the second ParseFields output; each following
        ' block shifts one position further.
        ParseFields(config, , DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32260), MeterKey)), IValueHolder(Of Decimal)).RawValue)
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32264), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        ParseFields(config, , , DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32272), MeterKey)), IValueHolder(Of Decimal)).RawValue)
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32276), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        ParseFields(config, , , , DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32284), MeterKey)), IValueHolder(Of Decimal)).RawValue)
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32288), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        ParseFields(config, , , , , DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32296), MeterKey)), IValueHolder(Of Decimal)).RawValue)
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32300), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        ParseFields(config, , , , , , DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32308), MeterKey)), IValueHolder(Of Decimal)).RawValue)
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32312), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        ParseFields(config, , , , , , , DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32320), MeterKey)), IValueHolder(Of Decimal)).RawValue)
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32324), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        ParseFields(config, , , , , , , , DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32332), MeterKey)), IValueHolder(Of Decimal)).RawValue)
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32336), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        ParseFields(config, , , , , , , , , DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32344), MeterKey)), IValueHolder(Of Decimal)).RawValue)
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32348), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        ParseFields(config, , , , , , , , , , DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32356), MeterKey)), IValueHolder(Of Decimal)).RawValue)
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32360), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        ' Twelve positions, so this meter receives the last ParseFields output, while the next
        ' block receives the eleventh; the block order does not follow the parameter order here.
        ParseFields(config, , , , , , , , , , , , DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32368), MeterKey)), IValueHolder(Of Decimal)).RawValue)
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32372), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        ParseFields(config, , , , , , , , , , , DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32380), MeterKey)), IValueHolder(Of Decimal)).RawValue)
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32384), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        ' ExtractVersion sets its ByRef target to an empty string when no usable version match
        ' exists, so the old RawValue is replaced even on failure.
        ExtractVersion(config, DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32392), MeterKey)), IValueHolder(Of Decimal)).RawValue)
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32396), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        ' From here on, each missing meter is filled by GetValueForKey, using a third resource key
        ' that names the entry to look up; every call rescans the whole configuration text.
        DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32404), MeterKey)), IValueHolder(Of Decimal)).RawValue = GetValueForKey(config, CType(EmbeddedResource.ReadInt32(32408), MeterKey))
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32412), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32420), MeterKey)), IValueHolder(Of Decimal)).RawValue = GetValueForKey(config, CType(EmbeddedResource.ReadInt32(32424), MeterKey))
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32428), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32436), MeterKey)), IValueHolder(Of Decimal)).RawValue = GetValueForKey(config, CType(EmbeddedResource.ReadInt32(32440), MeterKey))
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32444), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32452), MeterKey)), IValueHolder(Of Decimal)).RawValue = GetValueForKey(config, CType(EmbeddedResource.ReadInt32(32456), MeterKey))
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32460), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32468), MeterKey)), IValueHolder(Of Decimal)).RawValue = GetValueForKey(config, CType(EmbeddedResource.ReadInt32(32472), MeterKey))
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32476), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32484), MeterKey)), IValueHolder(Of Decimal)).RawValue = GetValueForKey(config, CType(EmbeddedResource.ReadInt32(32488), MeterKey))
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32492), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32500), MeterKey)), IValueHolder(Of Decimal)).RawValue = GetValueForKey(config, CType(EmbeddedResource.ReadInt32(32504), MeterKey))
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32508), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32516), MeterKey)), IValueHolder(Of Decimal)).RawValue = GetValueForKey(config, CType(EmbeddedResource.ReadInt32(32520), MeterKey))
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32524), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32532), MeterKey)), IValueHolder(Of Decimal)).RawValue = GetValueForKey(config, CType(EmbeddedResource.ReadInt32(32536), MeterKey))
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32540), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32548), MeterKey)), IValueHolder(Of Decimal)).RawValue = GetValueForKey(config, CType(EmbeddedResource.ReadInt32(32552), MeterKey))
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32556), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32564), MeterKey)), IValueHolder(Of Decimal)).RawValue = GetValueForKey(config, CType(EmbeddedResource.ReadInt32(32568), MeterKey))
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32572), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32580), MeterKey)), IValueHolder(Of Decimal)).RawValue = GetValueForKey(config, CType(EmbeddedResource.ReadInt32(32584), MeterKey))
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32588), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32596), MeterKey)), IValueHolder(Of Decimal)).RawValue = GetValueForKey(config, CType(EmbeddedResource.ReadInt32(32600), MeterKey))
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32604), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32612), MeterKey)), IValueHolder(Of Decimal)).RawValue = GetValueForKey(config, CType(EmbeddedResource.ReadInt32(32616), MeterKey))
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32620), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32628), MeterKey)), IValueHolder(Of Decimal)).RawValue = GetValueForKey(config, CType(EmbeddedResource.ReadInt32(32632), MeterKey))
      End If
      If DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32636), MeterKey)), IValueHolder(Of Decimal)).Value < 0 Then
        DirectCast(DirectCast(session, IMeterIndex(Of MeterKey, MeterEntry)).Meter(CType(EmbeddedResource.ReadInt32(32644), MeterKey)), IValueHolder(Of Decimal)).RawValue = GetValueForKey(config, CType(EmbeddedResource.ReadInt32(32648), MeterKey))
      End If
    End If
  End Sub

#Region "Helper Methods"

  ''' <summary>
  ''' Scans the text with one regular expression. For each match, it compares the upper-cased,
  ''' trimmed tag group with string-table tags and writes that match's upper-cased, trimmed value
  ''' group to the ByRef output mapped to the tag. When a tag occurs more than once, the last match
  ''' wins. Outputs whose tag never matches keep their incoming value, and values assigned to
  ''' omitted optional arguments are simply discarded.
  ''' </summary>
  Public Sub ParseFields(text As String, Optional ByRef value1 As String = Nothing, Optional ByRef value2 As String = Nothing,
                         Optional ByRef value3 As String = Nothing, Optional ByRef value4 As String = Nothing,
                         Optional ByRef value5 As String = Nothing, Optional ByRef value6 As String = Nothing,
                         Optional ByRef value7 As String = Nothing, Optional ByRef value8 As String = Nothing,
                         Optional ByRef value9 As String = Nothing, Optional ByRef value10 As String = Nothing,
                         Optional ByRef value11 As String = Nothing, Optional ByRef value12 As String = Nothing)
    ' The Regex is built before the Try, so an exception while building it reaches the caller
    ' instead of the local handler.
    Dim ro As New Regex(StringTable.ReadString(110217), CType(EmbeddedResource.ReadInt32(32652), RegexOptions))
    Try
      Dim mr = ro.Matches(text)
      ' With no matches, every output keeps its incoming value.
      If mr.Count >= 1 Then
        For m = 0 To mr.Count - 1
          ' Because the tag is upper-cased and trimmed first, a string-table tag can only match if
          ' it is itself upper case with no surrounding spaces.
          Select Case mr(m).Groups(EmbeddedResource.ReadInt32(32668)).Value.ToUpper().Trim()
            Case StringTable.ReadString(110332)
              value2 = mr(m).Groups(EmbeddedResource.ReadInt32(32772)).Value.ToUpper().Trim()
            Case StringTable.ReadString(110345)
              value1 = mr(m).Groups(EmbeddedResource.ReadInt32(32776)).Value.ToUpper().Trim()
            Case StringTable.ReadString(110358)
              ' For these tags the captured text is passed through TextHelper.DecodeValue and
              ' converted back with CStr; the remaining tags keep the captured text as it is.
              value3 = CStr(TextHelper.DecodeValue(mr(m).Groups(EmbeddedResource.ReadInt32(32780)).Value.ToUpper().Trim()))
            Case StringTable.ReadString(110381)
              value4 = CStr(TextHelper.DecodeValue(mr(m).Groups(EmbeddedResource.ReadInt32(32784)).Value.ToUpper().Trim()))
            Case StringTable.ReadString(27956)
              value5 = CStr(TextHelper.DecodeValue(mr(m).Groups(EmbeddedResource.ReadInt32(32788)).Value.ToUpper().Trim()))
            Case StringTable.ReadString(110408)
              value7 = CStr(TextHelper.DecodeValue(mr(m).Groups(EmbeddedResource.ReadInt32(32792)).Value.ToUpper().Trim()))
            Case StringTable.ReadString(110425)
              value8 = CStr(TextHelper.DecodeValue(mr(m).Groups(EmbeddedResource.ReadInt32(32796)).Value.ToUpper().Trim()))
            Case StringTable.ReadString(110446)
              value9 = CStr(TextHelper.DecodeValue(mr(m).Groups(EmbeddedResource.ReadInt32(32800)).Value.ToUpper().Trim()))
            Case StringTable.ReadString(110483)
              value10 = CStr(TextHelper.DecodeValue(mr(m).Groups(EmbeddedResource.ReadInt32(32804)).Value.ToUpper().Trim()))
            Case StringTable.ReadString(110506)
              value11 = mr(m).Groups(EmbeddedResource.ReadInt32(32808)).Value.ToUpper().Trim()
            Case StringTable.ReadString(65914)
              value12 = mr(m).Groups(EmbeddedResource.ReadInt32(32812)).Value.ToUpper().Trim()
          End Select
        Next
      End If

    Catch ex As Exception
      ' Any exception ends the scan; outputs already assigned keep the values written so far.
      If DiagnosticLog.IsTraceEnabled Then
        DiagnosticLog.Trace(ex.StackTrace)
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Looks up one key in the configuration text. Each match yields a section, a name and a value,
  ''' and the recognised section and name pairs are collected into a dictionary keyed by MeterKey.
  ''' It returns the value stored for the requested key, or an empty string when nothing matches,
  ''' the key was not collected, or the scan throws.
  ''' </summary>
  Public Function GetValueForKey(text As String, key As MeterKey) As String
    Dim ro As New Regex(StringTable.ReadString(110519), CType(EmbeddedResource.ReadInt32(32820), RegexOptions))
    Try
      Dim mr = ro.Matches(text)
      If mr.Count >= 1 Then
        ' Built afresh on every call, so nothing carries over between the many calls made by
        ' GatherParameterData.
        Dim values As New Dictionary(Of MeterKey, String)()
        ' Starting section, used until a match supplies a non-blank section group.
        Dim section As String = StringTable.ReadString(46802)
        Dim name As String = ""
        Dim value As String = ""
        For Each match As Match In mr
          ' A blank section group keeps the previous section, so matches without one inherit the
          ' last section seen; the kept or new section then has a string-table substring removed
          ' and is upper-cased and trimmed.
          section = If(match.Groups(StringTable.ReadString(110763)).Value.Trim() <> "",
                       match.Groups(StringTable.ReadString(110763)).Value,
                       section).Replace(StringTable.ReadString(110778), "").ToUpper().Trim()
          ' Four string-table substrings are stripped from the upper-cased name, so names that
          ' differ only by those characters map to the same entry.
          name = match.Groups(StringTable.ReadString(110781)).Value.ToUpper().Trim()
          name = name.Replace(StringTable.ReadString(110792), "")
          name = name.Replace(StringTable.ReadString(60220), "")
          name = name.Replace(StringTable.ReadString(110778), "")
          name = name.Replace(StringTable.ReadString(77), "")
          ' The value is upper-cased as well, so lower-case text in the configuration comes back
          ' in upper case.
          value = match.Groups(StringTable.ReadString(110803)).Value.Replace(StringTable.ReadString(110778), "").ToUpper().Trim()
          ' Six names found under this section are moved to a second section; because the renamed
          ' section carries over to later matches without a section group, those matches are read
          ' under it too.
          If section = StringTable.ReadString(110483) Then
            If name = StringTable.ReadString(110814) OrElse
               name = StringTable.ReadString(65914) OrElse
               name = StringTable.ReadString(110843) OrElse
               name = StringTable.ReadString(110854) OrElse
               name = StringTable.ReadString(110863) OrElse
               name = StringTable.ReadString(110878) Then
              section = StringTable.ReadString(110903)
            End If
          End If
          ' Each match has its own handler because Dictionary.Add throws on a repeated key; the
          ' first value seen for a key is kept, and later duplicates are only logged at trace
          ' level.
          Try
            ' Unrecognised sections, and names not listed under a recognised section, add nothing.
            Select Case section
              Case StringTable.ReadString(73771)
                If name = StringTable.ReadString(110990) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(32928), MeterKey), value)
                ElseIf name = StringTable.ReadString(111011) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(32936), MeterKey), value)
                ElseIf name = StringTable.ReadString(111030) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(32944), MeterKey), value)
                ElseIf name = StringTable.ReadString(104282) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(32952), MeterKey), value)
                End If
              Case StringTable.ReadString(59978)
                If name = StringTable.ReadString(110990) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(32960), MeterKey), value)
                ElseIf name = StringTable.ReadString(111011) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(32968), MeterKey), value)
                End If
              Case StringTable.ReadString(110922)
                If name = StringTable.ReadString(110990) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(32976), MeterKey), value)
                ElseIf name = StringTable.ReadString(111011) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(32984), MeterKey), value)
                ElseIf name = StringTable.ReadString(111030) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(32992), MeterKey), value)
                End If
              Case StringTable.ReadString(110506)
                If name = StringTable.ReadString(110990) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(33000), MeterKey), value)
                ElseIf name = StringTable.ReadString(111011) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(33008), MeterKey), value)
                End If
              Case StringTable.ReadString(110971)
                If name = StringTable.ReadString(110990) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(33016), MeterKey), value)
                ElseIf name = StringTable.ReadString(111011) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(33024), MeterKey), value)
                End If
              Case StringTable.ReadString(110483)
                If name = StringTable.ReadString(110990) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(33032), MeterKey), value)
                ElseIf name = StringTable.ReadString(111011) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(33040), MeterKey), value)
                ElseIf name = StringTable.ReadString(111030) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(33048), MeterKey), value)
                End If
              Case StringTable.ReadString(110903)
                If name = StringTable.ReadString(110814) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(33056), MeterKey), value)
                ElseIf name = StringTable.ReadString(65914) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(33064), MeterKey), value)
                ElseIf name = StringTable.ReadString(110843) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(33072), MeterKey), value)
                ElseIf name = StringTable.ReadString(110854) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(33080), MeterKey), value)
                ElseIf name = StringTable.ReadString(110863) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(33088), MeterKey), value)
                ElseIf name = StringTable.ReadString(110878) Then
                  values.Add(CType(EmbeddedResource.ReadInt32(33096), MeterKey), value)
                End If
            End Select
          Catch ex As Exception
            If DiagnosticLog.IsTraceEnabled Then
              DiagnosticLog.Trace(ex.StackTrace)
            End If
          End Try
        Next
        ' Returns the stored value as is, which can be an empty string when the matched value
        ' group was blank.
        If values.ContainsKey(key) Then
          Return values(key)
        End If
        Return ""
      End If
      ' No match at all gives an empty string, the same result as a key that was never collected.
      Return ""

    Catch ex As Exception
      If DiagnosticLog.IsTraceEnabled Then
        If DiagnosticLog.IsTraceEnabled Then
          DiagnosticLog.Trace(ex.StackTrace)
        End If
      End If
      ' Exceptions during the scan also end as an empty string, indistinguishable from a missing
      ' key.
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Sets version to one capture group of one match, both chosen by resource indexes; if there are
  ''' too few matches or anything else throws, version becomes an empty string instead of keeping
  ''' its old value.
  ''' </summary>
  Public Sub ExtractVersion(text As String, ByRef version As String)
    Try
      Dim ro As New Regex(StringTable.ReadString(111043), CType(EmbeddedResource.ReadInt32(33100), RegexOptions))
      Dim mr = ro.Matches(text)
      ' Indexing a match that does not exist throws, and the handler below turns that into an
      ' empty string, whereas an unknown group number yields an empty Value without throwing.
      version = mr(EmbeddedResource.ReadInt32(33104)).Groups(EmbeddedResource.ReadInt32(33108)).Value
    Catch ex As Exception
      version = ""
    End Try
  End Sub

#End Region

#End Region

End Class
#End Region
