''' <summary>
''' Reads one numeric status and adds a name to ResultCache for each condition found in it.
''' </summary>
Friend Class PrinterStatusDecoder
    Inherits SnmpScanner

    ''' <summary>
    ''' Values fall into ranges by their high bits (0x40, 0x80, 0x100, 0x200, 0x400). Each value is
    ''' compared below as a whole code.
    ''' </summary>
    Private Enum printerSta_Enum As Integer
        offlinekey = &H1
        warmuperr = &H2
        printing = &H3
        powersave = &H4
        fusererr = &H41
        scannererror = &H42
        hwerr = &H43
        coveropen = &H44
        nodev = &H45
        engtesterr = &H46
        tonerempty = &H47
        invalidcartridg = &H48
        tonerlow = &H81
        banderr = &H82
        serialerr = &H83
        memfull = &H84
        outbinfull = &H85
        hightemperr = &H86
        paperjam0 = &H101
        paperjam1 = &H102
        paperjam2 = &H103
        dpaperjam1 = &H104
        dpaperjam2 = &H105
        onestpaperempty = &H201
        mppaperempty = &H202
        optpaperempry = &H203
        op2paperempry = &H204
        manualempty = &H205
        onestpapermismatch = &H401
        mppapermismatch = &H402
        optpapermismatch = &H403
        op2papermismatch = &H404
        manualmismach = &H405
        manualload = &H406
        tray2open = &H407
        tray3open = &H408
        readcloset2 = &H409
        readcloset3 = &H40A
    End Enum

    Public Sub New(ByVal ipAddress As String, ByVal community As String, ByVal timeout As Integer, ByRef client As ISnmpClient)
        MyBase.New(client)


        Dim statusValue As Integer

        ' A reply that does not parse as an integer adds nothing.
        If Integer.TryParse(client.GetMIBValue(ipAddress, StringTable.ReadString(103387), community, timeout, EmbeddedResource.ReadInt32(31184) <> 0, EmbeddedResource.ReadInt32(31188) <> 0, EmbeddedResource.ReadInt32(31192) <> 0, EmbeddedResource.ReadInt32(31196) <> 0), statusValue) Then
            For Each flag As Integer In [Enum].GetValues(GetType(printerSta_Enum))
                ' Every enum value is compared with the whole status, so one status adds at most
                ' one name, under the same key.
                If (statusValue = flag) Then
                    ResultCache.Add(StringTable.ReadString(103444), [Enum].GetName(GetType(printerSta_Enum), flag))
                End If
            Next
        End If

    End Sub

End Class
