' Reads an SNMP value for an OID and turns it into an integer code, and holds fixed lists of
' device strings plus two on/off enums. GetSnmpInt calls GetSnmpString, which asks
' SnmpClient.GetMIBValue for the value. GetSnmpString seeds the request with a sentinel string
' from StringTable and reports a value only when that sentinel has been replaced. GetSnmpInt then
' cuts a prefix off the text, keeps the part before a marker string and parses it. Every literal
' number, offset and flag comes from EmbeddedResource or StringTable at run time, so the exact
' parsing depends on those stored values.
#Region "Imports"

Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

#End Region

Partial Friend Class SnmpValueReader2

    Implements IDisposable

    Public Function GetSnmpInt(ByVal oid As String, Optional ByRef community As String = "public", Optional ByRef timeout As Integer = 50) As Integer
        ' Preset result, returned unchanged when no value comes back, the marker is not found or
        ' the text does not parse.
        Dim err As Integer = EmbeddedResource.ReadInt32(17964)
        Try
            Dim ErrorMessage As String = GetSnmpString(oid, community, timeout)
            ' In Visual Basic, comparing a String with Nothing treats Nothing as the empty string,
            ' so the empty result GetSnmpString gives on failure also skips parsing.
            If (ErrorMessage <> Nothing) Then

                ' Skips as many characters as the sentinel string has, plus a stored offset; a
                ' shorter reply throws ArgumentOutOfRangeException and ends in the Catch.
                ErrorMessage = ErrorMessage.Substring(StringTable.ReadString(53971).Length + EmbeddedResource.ReadInt32(17972))

                ' IndexOf returns -1 when the marker is absent; storing the index in a Short
                ' throws OverflowException past 32767, which the Catch also handles.
                Dim ErrorCodeStartIndex As Short = ErrorMessage.IndexOf(StringTable.ReadString(4622), CType(EmbeddedResource.ReadInt32(17976), StringComparison))
                If (ErrorCodeStartIndex > EmbeddedResource.ReadInt32(17980)) Then

                    ' The second argument is a length, not an end index. For example, with a
                    ' stored start of 0 and the marker at index 3 in "404 x", the kept text is
                    ' "404".
                    ErrorMessage = ErrorMessage.Substring(EmbeddedResource.ReadInt32(17984), ErrorCodeStartIndex)


                    Dim ErrorNumber As Integer

                    ' A failed TryParse throws nothing and leaves err at its preset value.
                    If Integer.TryParse(ErrorMessage, ErrorNumber) = True Then
                        err = ErrorNumber
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception in the steps above gives this separate stored value instead of the
            ' preset one.
            err = EmbeddedResource.ReadInt32(17988)
        End Try

        Return err
    End Function

    ''' <summary>
    ''' Returns the fetched text, or an empty string when nothing was written back or the call
    ''' threw. The ByRef parameters pass the caller's variables straight through to SnmpClient.
    ''' </summary>
    Private Function GetSnmpString(ByRef oid As String, Optional ByRef community As String = "public", Optional ByRef timeout As Integer = 50) As String

        Try
            ' The sentinel doubles as the initial value handed to GetMIBValue, so a later change
            ' in it marks a successful read.
            Dim defaultValue As String = StringTable.ReadString(53971)

            ' The four Boolean options come from stored integers, where any nonzero value means
            ' True.
            Dim mibResult As String = SnmpClient.GetMIBValue(oid, defaultValue, community, timeout, EmbeddedResource.ReadInt32(17992) <> 0, EmbeddedResource.ReadInt32(17996) <> 0, EmbeddedResource.ReadInt32(18000) <> 0, EmbeddedResource.ReadInt32(18004) <> 0)
            ' The text is taken from defaultValue, not from the call's return value. It succeeds
            ' only if the call wrote something other than the sentinel back into that argument.
            If (defaultValue <> StringTable.ReadString(53971)) Then

                Return defaultValue
            End If

        Catch ex As Exception

            ' Errors are swallowed here, so GetSnmpInt sees the same empty result as for a missing
            ' value.
            Return ""
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Holds shared string lists, each filled from StringTable once, on first use of the class.
    ''' </summary>
    Private Class DeviceExceptions

        ''' <summary>
        ''' Three entries. Unlike the other two lists, this property has a setter, so code can
        ''' replace the whole list as well as change its contents.
        ''' </summary>
        Public Shared Property RicohExceptions() As New List(Of String) From
                {StringTable.ReadString(127084), StringTable.ReadString(127123), StringTable.ReadString(25875)}

        ''' <summary>
        ''' Six entries. ReadOnly stops only reassignment of the property; the List itself can still
        ''' have items added or removed.
        ''' </summary>
        Public Shared ReadOnly Property ToshibaExceptions() As New List(Of String) From {StringTable.ReadString(127146), StringTable.ReadString(127161), StringTable.ReadString(127174), StringTable.ReadString(127189), StringTable.ReadString(127202), StringTable.ReadString(127217)}

        ''' <summary>
        ''' The largest list, built from a long run of StringTable reads in the order shown, so
        ''' index positions follow that order.
        ''' </summary>
        Public Shared ReadOnly Property ScanFaxExceptions() As New List(Of String) From
{StringTable.ReadString(127230), StringTable.ReadString(127261), StringTable.ReadString(127292), StringTable.ReadString(127323), StringTable.ReadString(127354), StringTable.ReadString(127371), StringTable.ReadString(127388), StringTable.ReadString(127403), StringTable.ReadString(127420), StringTable.ReadString(127435), StringTable.ReadString(127452), StringTable.ReadString(127467), StringTable.ReadString(127484), StringTable.ReadString(127499), StringTable.ReadString(127514), StringTable.ReadString(127529), StringTable.ReadString(127544), StringTable.ReadString(127559), StringTable.ReadString(127574), StringTable.ReadString(127603), StringTable.ReadString(127632), StringTable.ReadString(127661), StringTable.ReadString(127690), StringTable.ReadString(127727), StringTable.ReadString(127756), StringTable.ReadString(127785), StringTable.ReadString(127820), StringTable.ReadString(127849), StringTable.ReadString(127880), StringTable.ReadString(127917), StringTable.ReadString(127948), StringTable.ReadString(127985), StringTable.ReadString(128016), StringTable.ReadString(128047), StringTable.ReadString(128092), StringTable.ReadString(128123), StringTable.ReadString(128170), StringTable.ReadString(128203), StringTable.ReadString(128224), StringTable.ReadString(128245), StringTable.ReadString(128266), StringTable.ReadString(128287), StringTable.ReadString(128308), StringTable.ReadString(128329), StringTable.ReadString(128350), StringTable.ReadString(128373), StringTable.ReadString(128394), StringTable.ReadString(128415), StringTable.ReadString(128436), StringTable.ReadString(128457), StringTable.ReadString(128478), StringTable.ReadString(128501), StringTable.ReadString(128524), StringTable.ReadString(128549), StringTable.ReadString(128572), StringTable.ReadString(128595), StringTable.ReadString(128618), StringTable.ReadString(128641), StringTable.ReadString(128664), StringTable.ReadString(128679), StringTable.ReadString(128694), StringTable.ReadString(128715), StringTable.ReadString(128730), StringTable.ReadString(128745), StringTable.ReadString(128760), StringTable.ReadString(128775), StringTable.ReadString(128796), StringTable.ReadString(128811), StringTable.ReadString(128832), StringTable.ReadString(128847), StringTable.ReadString(128868), StringTable.ReadString(128889), StringTable.ReadString(128910), StringTable.ReadString(128931), StringTable.ReadString(128952), StringTable.ReadString(128975), StringTable.ReadString(128996), StringTable.ReadString(129023), StringTable.ReadString(129050), StringTable.ReadString(129077), StringTable.ReadString(129106), StringTable.ReadString(129133), StringTable.ReadString(129160), StringTable.ReadString(129187), StringTable.ReadString(129214), StringTable.ReadString(129241), StringTable.ReadString(129268), StringTable.ReadString(129297), StringTable.ReadString(129332), StringTable.ReadString(129357), StringTable.ReadString(129386), StringTable.ReadString(129417), StringTable.ReadString(129454), StringTable.ReadString(129485), StringTable.ReadString(129522), StringTable.ReadString(129549), StringTable.ReadString(129578), StringTable.ReadString(129605), StringTable.ReadString(129634), StringTable.ReadString(129663), StringTable.ReadString(129692), StringTable.ReadString(129727), StringTable.ReadString(129754), StringTable.ReadString(129787), StringTable.ReadString(129816), StringTable.ReadString(129851), StringTable.ReadString(129876), StringTable.ReadString(129907), StringTable.ReadString(129944), StringTable.ReadString(129975), StringTable.ReadString(130012), StringTable.ReadString(130039), StringTable.ReadString(130068), StringTable.ReadString(130097), StringTable.ReadString(130132), StringTable.ReadString(130161), StringTable.ReadString(130196), StringTable.ReadString(130225), StringTable.ReadString(130260), StringTable.ReadString(130291), StringTable.ReadString(130328), StringTable.ReadString(130359), StringTable.ReadString(130396), StringTable.ReadString(130425), StringTable.ReadString(130454), StringTable.ReadString(130489), StringTable.ReadString(130518), StringTable.ReadString(130545), StringTable.ReadString(130578), StringTable.ReadString(130607), StringTable.ReadString(130642), StringTable.ReadString(130671), StringTable.ReadString(130706), StringTable.ReadString(130737), StringTable.ReadString(130774), StringTable.ReadString(130805), StringTable.ReadString(130842), StringTable.ReadString(130871), StringTable.ReadString(130906), StringTable.ReadString(130933), StringTable.ReadString(130966), StringTable.ReadString(130995), StringTable.ReadString(131030), StringTable.ReadString(131059), StringTable.ReadString(131094), StringTable.ReadString(131123), StringTable.ReadString(131154), StringTable.ReadString(131191), StringTable.ReadString(131222), StringTable.ReadString(131259), StringTable.ReadString(131288), StringTable.ReadString(131323), StringTable.ReadString(131352), StringTable.ReadString(131387), StringTable.ReadString(131418), StringTable.ReadString(131455), StringTable.ReadString(131486), StringTable.ReadString(131523), StringTable.ReadString(131554), StringTable.ReadString(131591), StringTable.ReadString(131622), StringTable.ReadString(131659), StringTable.ReadString(131688), StringTable.ReadString(131723), StringTable.ReadString(131752)}
    End Class

    ''' <summary>
    ''' Two-state value where Off is 0 and On is 1, so it converts directly to and from those
    ''' integers.
    ''' </summary>
    Private Enum ByteOrder
        Off = 0
        [On] = 1
    End Enum

    ''' <summary>
    ''' Same 0/1 layout as ByteOrder but a distinct type, so the two cannot be mixed without an
    ''' explicit conversion.
    ''' </summary>
    Private Enum SwitchState
        Off = 0
        [On] = 1
    End Enum

End Class
