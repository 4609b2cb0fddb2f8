' Reads hardware and storage identification strings from a device over SNMP through SnmpClient and
' turns the raw replies into plain strings or string arrays. The bulk-walk methods loop over
' MibResults and copy or filter each returned value. ReadMibString classifies the device, runs one
' of two queries, and builds a "Model=...,SerialNumber=...;" record, using SplitAndPick for
' 1-based field extraction. Each method wraps its work in a Try/Catch that returns a fallback
' value (an empty string, a single-entry array, or the input name) instead of raising. Option
' Compare Text makes the = and Select Case string tests in this file case-insensitive.
Option Compare Text

Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports IXMEBEX.Fallback.PELRARIO.Common.ScanData

Partial Friend Class SnmpValueReader2
    Implements IDisposable

#Region "Members"

#End Region


#Region "Public Functions"


    ''' <summary>
    ''' Returns the upper-cased row with the marker removed, so any prefix stays: "CPU 1 Processor
    ''' Serial Number #AB12" has the marker at 6 and gives "CPU 1 AB12".
    ''' </summary>
    Public Function FindMibValue(ipAddress As String, community As String, timeout As Int32) As String
        Dim x As String = ""
        Try
            Dim row As String
            Dim results As MibResults = SnmpClient.GetBulk("1.3.6.1.2.1.47.1.1.1.1.11", "$", False)
            For Each result As MibResult In results
                row = If(result.ReturnedValue, String.Empty)
                ' IndexOf must be above zero, so a row that begins with the marker is not matched
                ' and the loop moves on.
                If row.Trim.ToUpper.IndexOf("PROCESSOR SERIAL NUMBER #") > 0 Then
                    row = row.ToUpper.Replace("PROCESSOR SERIAL NUMBER #", "")
                    row = row.Trim
                    x = row
                    Exit For
                ElseIf row.Trim.ToUpper.IndexOf("PROCESSOR SERIAL NUMBER (") > 0 Then
                    row = row.ToUpper.Replace("PROCESSOR SERIAL NUMBER (", "")
                    row = row.Trim
                    x = row
                    Exit For
                End If
            Next
        Catch
            x = ""
        End Try
        Return x
    End Function

    Public Function GetMibValueList(ipAddress As String, community As String, timeout As Int32) As String()
        Dim x() As String = {""}
        Try
            Dim v As Int32 = 0
            ' The text in w is removed from every bulk value below.
            Dim w As String = SnmpClient.GetMIBValue(ipAddress, "SELECT LoadIndex,ProcessorType from com.dataprocessing.UpdWorkload", community, timeout, True, False, False, True)
            Dim results As MibResults = SnmpClient.GetBulk("1.3.6.1.4.1.674.10892.1.400.30.1.6.", "$", False)
            For Each result As MibResult In results
                ' The array is resized to v + 15 on each pass, so n results leave n + 15 slots:
                ' with 3 results the upper bound is 17, and slots 3 to 17 stay Nothing.
                ReDim Preserve x(v + 15)
                x(v) = If(result.ReturnedValue, String.Empty)
                x(v) = x(v).Replace(w, "")
                v = v + 1
            Next
        Catch
            ' Any failure shrinks the array to a single empty entry, the same shape returned when
            ' no results arrive.
            ReDim Preserve x(0)
            x(0) = ""
        End Try
        Return (x)
    End Function

    Public Function GetBulkValues(ipAddress As String, community As String, timeout As Int32) As String()
        Dim x() As String = {""}
        Try
            Dim v As Int32 = 0
            Dim results As MibResults = SnmpClient.GetBulk("1.3.6.1.4.1.611.1.117.15.3.1.1.2", "$", False)
            For Each result As MibResult In results
                ' Same growth rule with a margin of 3: 2 results give upper bound 4, which is five
                ' slots, the last three Nothing.
                ReDim Preserve x(v + 3)
                x(v) = If(result.ReturnedValue, String.Empty)
                v = v + 1
            Next
        Catch
            ReDim Preserve x(0)
            x(0) = ""
        End Try
        Return x
    End Function

    Public Function ReadMibString(deviceInfo As String, ByRef ipAddress As String, Optional ByRef community As String = "public", Optional timeout As Int32 = 50) As String
        Dim x As String = String.Empty
        Try
            Dim templatename As String = ClassifyDeviceType(deviceInfo)
            Dim model As String = ""
            Dim serialnumber As String = ""
            Dim returnvalue As String
            ' Under Option Compare Text this test ignores case.
            If templatename = "OpenStorage" Then
                returnvalue = SnmpClient.GetMIBValue(ipAddress, "SELECT RESOURCEURI, SerialNumber, DriveLetter FROM com.dataprocessing.winHardDisk", community, timeout, True, False, False, True)
                If Not returnvalue = "" Then
                    ' Field 1 becomes the model and field 2 the serial number; Replace is
                    ' case-sensitive, so only upper-case prefixes are stripped.
                    model = SplitAndPick(returnvalue, 1, ";").Replace("NAME=", "").Trim
                    serialnumber = SplitAndPick(returnvalue, 2, ";").Replace("MODEL=", "").Trim
                End If
            Else
                returnvalue = SnmpClient.GetMIBValue(ipAddress, "SELECT DriveName, FreeSpace, Size FROM com.dataprocessing.generalinformation", community, timeout, True, False, False, True)
                If returnvalue = "" Then
                    If deviceInfo.Length > 0 Then
                        ' With no reply, the first 20 characters of deviceInfo stand in as the
                        ' model.
                        model = Support.TextHelper.LeftString(deviceInfo, 20)
                    End If
                Else
                    model = "GenericStorage"
                    serialnumber = ""
                    ' The serial number is the whole upper-cased reply minus "SIZE=" when
                    ' IndexOfText reports "=" past zero; otherwise a reply starting with CAPACITY
                    ' in any case gives the literal "Capacity".
                    If Support.TextHelper.IndexOfText(returnvalue.ToLower, "=") > 0 Then
                        serialnumber = returnvalue.ToUpper.Replace("SIZE=", "").Trim
                    ElseIf Support.TextHelper.LeftString(returnvalue, 8).ToUpper = "CAPACITY" Then
                        serialnumber = "Capacity"
                    End If
                End If
            End If
            ' Without a model, no record is built and no further query is made.
            If model = "" Then
                Exit Function
            End If
            If (templatename + serialnumber).Trim = "" Then
                x = ""
            Else
                ' The record is built from the template name, cut to 30 characters, followed by
                ' the serial number.
                x = "Model=" & Support.TextHelper.LeftString(templatename, 30) & ",SerialNumber=" & serialnumber & ";"
            End If
            Dim sysdescr As String = SnmpClient.GetMIBValue(ipAddress, "SystemDescr", community, timeout, False, False, False, True)
            If sysdescr.Trim() <> "" Then
                Dim model_1 As String = SplitAndPick(sysdescr, Nothing)
                model_1 = model_1.ToUpper().Replace("MIB DESCRIPTION: ", "")
                model_1 = model_1.Replace("MODEL=", "")
                If (model_1 <> "") Then
                    x = x & model_1
                End If
            End If
        Catch
            x = String.Empty
        End Try
        Return x
    End Function

    Public Function ExtractTrailingValue(ByRef text As String, ByRef key As String) As String
        Dim x As String = String.Empty
        Try
            ' start is Int16, so a position above 32767 overflows and the catch returns an empty
            ' string.
            Dim start As Int16 = Support.TextHelper.IndexOfText(text.ToUpper, key)
            If start > 0 Then
                ' Keeps the characters after position start + 1: for a 20-character text with
                ' start 5, this is the rightmost 14 characters.
                Dim part = Support.TextHelper.RightString(text, text.Length - start - 1)
                part = SplitAndPick(part, 0, " ") 'Access;BLOCKSIZE=4096;BLOCKS=2130706432; Marker; 141 686 788
                part = SplitAndPick(part, 1, ";") '4096; BLOCKS = 2130706432
                x = part
            End If
        Catch
            x = String.Empty
        End Try
        Return x
    End Function

    Friend Function SplitAndPick(ByRef value As String, ByRef index As Int16, Optional ByRef separator As String = ";") As String
        Dim x As String
        Try
            Dim repl As String = value
            ' Empty fields are dropped before indexing, so "a;;b;c" yields {a, b, c}; index 2
            ' gives "b", and index 7 falls back to the last, "c".
            Dim parts() As String = repl.Split(New String() {separator}, StringSplitOptions.RemoveEmptyEntries)
            Dim maxlength As Int32 = parts.Length()
            If index > maxlength Then
                x = parts.LastOrDefault()
            Else
                ' An index of zero or less makes a negative subscript, which throws and is caught
                ' as an empty string.
                x = parts(index - 1)
            End If
            ' When the split yields no parts, LastOrDefault gives Nothing, which becomes an empty
            ' string here.
            If String.IsNullOrEmpty(x) Then
                x = String.Empty
            End If
        Catch
            x = String.Empty
        End Try
        Return x
    End Function

    Public Function MapTypeName(typeName As String) As String
        Dim x As String
        Try
            ' Matching uses the trimmed, upper-cased name, but unmatched names come back
            ' unchanged, spaces included; five of the names map to PAN.
            Select Case typeName.Trim.ToUpper
                Case "DLSW"
                    x = "DLSW Peer"
                Case "NETBLAZER"
                    x = "PAN"
                Case "APX"
                    x = "PAN"
                Case "NEMO"
                    x = "PAN"
                Case "NITRO"
                    x = "PAN"
                Case "PICO"
                    x = "PAN"
                Case Else
                    x = typeName
            End Select
        Catch
            ' A Nothing typeName throws on Trim and is returned as is.
            x = typeName
        End Try
        Return x
    End Function


#End Region

End Class
