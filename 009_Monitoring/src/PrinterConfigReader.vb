''' <summary>
''' Gathers vendor-specific printer counters over SNMP into the inherited ResultCache, doing all of
''' its reading inside the constructor. The constructor stores the device address, community and
''' version first, because every later query reads those fields. It then tries five alternate
''' counters, then the main counter list through ReadCounters, then per-paper-size page counts
''' through ReadPageCountsBySize. Counter queries keep only positive integer replies. Size counts
''' come from pairing two SNMP tree walks by position and naming each size through the PaperSizes
''' enumeration.
''' </summary>
Friend Class PrinterConfigReader
    Inherits SnmpScanner

    Private _deviceIp As String
    Private _community As String
    Private _version As Integer

    Public Sub New(ByVal deviceIp As String, ByVal community As String, ByVal version As Integer, ByRef snmpHelper As ISnmpClient, ByVal extendedCounters As Boolean)
        MyBase.New(snmpHelper)

        _deviceIp = deviceIp
        _community = community
        _version = version

        ' Each pair below queries an alternate counter under its own OID suffix. When that yields
        ' no positive integer, it retries the PageCount suffix under the same result name, and the
        ' retry's Boolean is not used further.
        If Not AddAlternateCounter("PageCount", "hp2_laserjet") Then
            Dim do4k_5k_6k As Boolean = AddAlternateCounter("PageCount", "hp2_laserjet")
        End If
        If Not AddAlternateCounter("ScanTotal", "hp3_scanjet") Then
            Dim do4k_5k_6k As Boolean = AddAlternateCounter("PageCount", "hp3_scanjet")
        End If
        If Not AddAlternateCounter("Copies_N_Et_B", "hp4_laserjet") Then
            Dim do4k_5k_6k As Boolean = AddAlternateCounter("PageCount", "hp4_laserjet")
        End If
        If Not AddAlternateCounter("Pages_N_Noir", "5MP") Then
            Dim do4k_5k_6k As Boolean = AddAlternateCounter("PageCount", "5MP")
        End If
        If Not AddAlternateCounter("Recto-Verso", "8MP") Then
            Dim do4k_5k_6k As Boolean = AddAlternateCounter("PageCount", "8MP")
        End If

        ReadCounters(extendedCounters)

        ReadPageCountsBySize()
    End Sub

    ''' <summary>
    ''' Appends the suffix to the base OID ending in .7.2.2.1.1, queries it, and stores the value
    ''' under counterName only when it parses as an integer above zero. A reply of "1234" stores
    ''' 1234 and returns True, while "0", "-5" or non-numeric text stores nothing and returns False.
    ''' </summary>
    Private Function AddCounter(ByVal oidSuffix As String, ByVal counterName As String) As Boolean
        Dim _outcome As Integer
        If Integer.TryParse(SnmpClient.GetMIBValue(_deviceIp, "1.3.6.1.4.1.11.2.4.3.1.4.1.4880.7.2.2.1.1." & oidSuffix, _community, _version, 1 = 1, 1 = 1, 1 = 1, 1 = 1), _outcome) Then
            If _outcome > 0 Then
                ResultCache.Add(counterName, _outcome)
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Works like AddCounter but under the base OID ending in .7.2.3.1.970; the constructor's
    ''' fallback pairs depend on its Boolean result.
    ''' </summary>
    Private Function AddAlternateCounter(ByVal oidSuffix As String, ByVal counterName As String) As Boolean
        Dim _outcome As Integer
        If Integer.TryParse(SnmpClient.GetMIBValue(_deviceIp, "1.3.6.1.4.1.11.2.4.3.1.4.1.4880.7.2.3.1.970." & oidSuffix, _community, _version, 1 = 1, 1 = 1, 1 = 1, 1 = 1), _outcome) Then
            If _outcome > 0 Then
                ResultCache.Add(counterName, _outcome)
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Queries a fixed counter list in order, and the four blocks guarded by extendedCounters are
    ''' skipped when it is False. Return values are ignored, so a counter the device lacks simply
    ''' leaves no entry.
    ''' </summary>
    Private Sub ReadCounters(ByVal extendedCounters As Boolean)

        AddCounter("PageCount", "hp5_laserjet")
        AddCounter("Pages_8_1_2x11", "8MP")
        AddCounter("Pages_Grand_Format", "5MP")
        AddCounter("GrandFormat_Simplex", "hp4_scanjet")

        If extendedCounters = True Then
            AddCounter("Annuler_Simplex", "hp1_over_MFP")
            AddCounter("Annuler_Simplex", "hp1 PageCount x")
            AddCounter("Annuler_Simplex", "hp1_Jobs")
            AddCounter("Copies_N_Et_B", "hp3_laserjet")
            AddCounter("Pages_Noir_Blanc", "hp4_over_MFP")
        End If

        AddCounter("Noir_Blanc", "hp4")
        AddCounter("Annuler_Simplex", "hp5")
        AddCounter("CopyColorTotal", "hp2_laserjet_700_and_4730 (here goes the new norm)")
        AddCounter("CopyBlackWhiteTotal", "hp1_38-44_expired")

        If extendedCounters = True Then
            AddCounter("Noir_Allongee_Parallelo", "hp4_scanjet")
            AddCounter("Neutre_Black", "hp2_RIP_1300")
            AddCounter("Another_counter_Color", "hp3_RIP_1700")
            AddCounter("ScanToEmail", "hp2_RIP_2000")
            AddCounter("Sent_Color", "2500cm_Color_LJ")
        End If

        AddCounter("Sent_Black_White", "2500cm_BlackW_LJ")
        AddCounter("Audit_Color", "2600n_Color_LJ")
        AddCounter("Audit_Black_White", "2600n_BlackW_LJ")
        AddCounter("CopyColorTotal", "3000cm_Color_LJ")

        If extendedCounters = True Then
            AddCounter("CopyBlackWhiteTotal", "3000cm_2Colors_LJ")
            AddCounter("PageCount", "5550_Color_LJ")
            AddCounter("Impression_Couleur_Total", "5500d_DuplexLJ")
            AddCounter("CopyColorTotal", "9085 - hp8MP_Mopier")
            AddCounter("Counter_27", "counter_27")
        End If

        AddCounter("Counter_28", "counter_28")
        AddCounter("Counter_29", "counter_29")
        AddCounter("Counter_30", "counter_30")
        AddCounter("Counter_31", "counter_31")

        If extendedCounters = True Then
            AddCounter("Counter_32", "counter_32")
            AddCounter("Counter_33", "counter_33")
            AddCounter("Counter_34", "counter_34")
            AddCounter("Counter_35", "counter_35")
            AddCounter("Counter_36", "counter_36")
        End If

    End Sub

    ''' <summary>
    ''' Walks a size-code tree and a page-count tree, then matches the Nth size entry with the Nth
    ''' count value. Nothing is added unless the size walk returns more than two entries and the
    ''' count walk more than three.
    ''' </summary>
    Private Sub ReadPageCountsBySize()
        Try
            Dim sizeDic = SnmpClient.SNMP_GetAllTreeValues(_deviceIp, "1.3.6.1.4.1.11.2.4.3.1.2.1.1.3.1.1", _community, _version, 1 = 1, 1 = 1)
            Dim countDic = SnmpClient.SNMP_GetAllTreeValues(_deviceIp, "1.3.6.1.4.1.11.2.4.3.9.3.1.1", _community, _version, 1 = 1, 1 = 1)

            If (Not sizeDic Is Nothing) Then
                If (sizeDic.Count > 2) Then
                    If Not (countDic Is Nothing) Then
                        If (countDic.Count > 3) Then
                            ' Copying the counts into an array lets them be addressed by the same
                            ' index that advances through the size entries.
                            Dim counts As String() = New String(countDic.Values.Count - 1) {}
                            countDic.Values.CopyTo(counts, 0)
                            Dim index = 0
                            For Each entry In sizeDic
                                If Not (String.IsNullOrEmpty(entry.Value)) Then
                                    Dim sizeName As String = GetPaperSizeName(entry.Value)

                                    If Not (String.IsNullOrEmpty(sizeName)) Then
                                        Dim countText = counts(index)
                                        ' TryParse replaces the initial 65535. A count of zero
                                        ' passes the check, and the original text is stored rather
                                        ' than the parsed integer.
                                        Dim countValue = 65535
                                        If (Integer.TryParse(countText, countValue)) Then
                                            If (countValue > -1) Then
                                                ResultCache.Add(sizeName, counts(index))
                                            End If
                                        End If
                                    End If
                                End If
                                ' Advances even for skipped entries so that later sizes stay
                                ' aligned with their counts. If the size tree outnumbers the count
                                ' array, the exception lands in the empty Catch and ends the loop,
                                ' keeping entries already added.
                                index += 1
                            Next
                        End If
                    End If
                End If
            End If

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Enum.ToObject accepts undefined values, whose ToString is just the number, so a name that
    ''' still parses means the code is not in PaperSizes. For example, 999 gives "OTHER999", 15
    ''' gives "A4", and 42 gives "EXEUTIVE" because every lowercase c is removed. A non-numeric code
    ''' returns an empty string, which the caller skips.
    ''' </summary>
    Private Function GetPaperSizeName(ByVal sizeCode As String) As String
        Dim result As String
        result = ""
        Try
            Dim number As Integer

            If Integer.TryParse(sizeCode, number) Then
                Dim enumName As String
                enumName = System.Enum.ToObject(GetType(PaperSizes), number).ToString()
                If (Not Integer.TryParse(enumName, number)) Then
                    result = enumName.Replace("c", "")
                Else
                    result = "other" & number
                End If
            End If

        Catch
        End Try
        Return result.ToUpper()
    End Function

    ''' <summary>
    ''' Maps size and media-type codes to the names used as result keys.
    ''' </summary>
    Private Enum PaperSizes As Integer
        other = 0
        unknown = 1
        A3 = 14
        A4 = 15
        A5 = 16
        A6 = 17

        B4 = 25
        B5 = 26
        B6 = 27

        Ledger = 31
        Size11X14 = 33
        Legal = 37
        Letter = 39
        Executive = 42
        Statement = 43
        Size4X6 = 47
        FLS = 50

        Chinese8K = 57
        Chinese16K = 58
        JPost = 61

        EnvelopeCom10 = 64
        EnvelopeDL = 66
        EnvelopeC6 = 68

        Yokuei1Gou = 71
        Yokuei4Gou = 74
        Yokuei6Gou = 76

        A3Wide = 114

        OtherMediaType = 208
        UnknownMediaType = 209
        PlainPaper = 210
        PlainPaper2Side = 211
        PlainPaperRecycled = 212
        PlainPaperExclusive = 214
        PlainPaperColor = 216
        Thick = 220 ' cardboard
        Thick1 = 222
        Thick12Side = 223
        Thick2 = 224
        Thick22Side = 225
        Thick3 = 226
        Thick32Side = 227
        OHP = 230
        Thin = 236
        Envelope = 240
        Envelope2Side = 241
        Label = 242
        PostCard = 244
        Letterhead = 246
        Tab = 248

    End Enum

End Class
