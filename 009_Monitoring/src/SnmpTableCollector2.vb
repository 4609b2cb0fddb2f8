' Collects scheduler settings for a device, but only when the given instance name is in a fixed
' list checked by CheckMIBForScheduler. For such instances it walks a multi-column table through
' the base class and maps each row key to a normalized name with GetKeyScheduler. Each row is
' stored twice in ResultCache under prefixed keys. While looping, it remembers the start-time and
' gap-time values and whether an interval-name row was seen. If the walk reports Complete and no
' interval-name row appeared, start plus gap is stored as the scheduling value.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

Friend Class SnmpTableCollector2 : Inherits SnmpScanner


    Public Sub New(ByVal CMTSName As String,
                    ByVal Community As String,
                    ByVal timeout As Integer,
                    ByRef objMIBValue As ISnmpClient,
                    ByVal InstancebyTS As String)
        ' The client is handed to the base class before any walk below runs.
        MyBase.New(objMIBValue)

        ' Instances not in the list leave ResultCache untouched by this class.
        If CheckMIBForScheduler(InstancebyTS) = True Then
            Dim ScheduleValue As String() = {"Pause"}

            Dim SchedulerMIB = WalkMultiColumns(CMTSName,
                                                Community,
                                                timeout,
                                                StringTable.ReadString(76802),
                                                ScheduleValue
                                                )

            ' A Nothing walk result records nothing at all.
            If SchedulerMIB IsNot Nothing Then
                ' Rows are only processed when their count exceeds a threshold read from a
                ' resource.
                If SchedulerMIB.Values.Count > EmbeddedResource.ReadInt32(23784) Then
                    ' These default to zero, so a missing start or gap row contributes 0 to the
                    ' sum. For example, start 3600 with no gap row gives 3600.
                    Dim CurrentTime As Integer = 0
                    Dim GapSched As Integer = 0
                    Dim bPauseScheduled As Boolean = False
                    For Each arrItem In SchedulerMIB.Values

                        ' Several raw spellings collapse to one constant here, so the comparisons
                        ' below match either variant.
                        Dim KeyPrt As String = GetKeyScheduler(arrItem.Key)

                        If KeyPrt = My.VLib.Constants.Type_Sched_StartTime Then
                            ' The value column is read only when the key column is non-empty. CInt
                            ' throws InvalidCastException on non-numeric text, and if several rows
                            ' match, the last one wins.
                            If arrItem.Value(My.VLib.Constants.ScheduleTypeKeyIndex) <> "" Then
                                CurrentTime = CInt(arrItem.Value(My.VLib.Constants.ScheduleTypeValueIndex))
                            End If
                        End If

                        If KeyPrt = My.VLib.Constants.Type_Sched_GapTime Then
                            If arrItem.Value(My.VLib.Constants.ScheduleTypeKeyIndex) <> "" Then
                                GapSched = CInt(arrItem.Value(My.VLib.Constants.ScheduleTypeValueIndex))
                            End If
                        End If

                        ' Any row that normalizes to the interval name suppresses the scheduling
                        ' total below.
                        If KeyPrt = My.VLib.Constants.Type_Sched_IntervalName Then
                            bPauseScheduled = True
                        End If

                        ' Each row contributes two entries: a prefix plus the normalized key, each
                        ' holding a different column of the row.
                        ResultCache.Add(StringTable.ReadString(76865) & KeyPrt, arrItem.Value(EmbeddedResource.ReadInt32(23840)))
                        ResultCache.Add(StringTable.ReadString(5696) & GetKeyScheduler(arrItem.Key), arrItem.Value(EmbeddedResource.ReadInt32(23844)))
                    Next
                    ' Both keys receive the same text. For example, start 100 and gap 20 store
                    ' "120" twice.
                    If SchedulerMIB.Complete AndAlso Not bPauseScheduled Then
                        ResultCache.Add(My.VLib.Constants.MIB_Scheduling, CStr(CurrentTime + GapSched))
                        ResultCache.Add(My.VLib.Constants.MIB_Scheduling_Type, CStr(CurrentTime + GapSched))
                    End If
                End If
            End If
        End If
    End Sub

    Private Function GetKeyScheduler(ByVal strKey As String) As String
        Dim ReturnKey As String = ""
        ' Matching ignores case and surrounding spaces. An unmatched key is returned exactly as
        ' received, not upper-cased or trimmed.
        Select Case strKey.ToUpper().Trim()
            Case StringTable.ReadString(75633)
                ReturnKey = StringTable.ReadString(47945)
            Case My.VLib.Constants.Type_Sched_IntervalName
                ReturnKey = My.VLib.Constants.Type_Sched_IntervalName
            Case StringTable.ReadString(75654), StringTable.ReadString(75675)
                ReturnKey = My.VLib.Constants.Type_Sched_GapTime
            Case StringTable.ReadString(75696), StringTable.ReadString(75717)
                ReturnKey = My.VLib.Constants.Type_Sched_StartTime
            Case Else
                ReturnKey = strKey
        End Select
        Return ReturnKey
    End Function

    ''' <summary>
    ''' Rebuilds the list on every call. List.Contains uses exact, case-sensitive string equality,
    ''' so " x" or a differently cased name returns False.
    ''' </summary>
    Private Function CheckMIBForScheduler(ByVal InstancebyTS As String) As Boolean
        Dim SchedulerInstances As New List(Of String)
        With SchedulerInstances
            .Add(StringTable.ReadString(75759))
            .Add(StringTable.ReadString(75790))
            .Add(StringTable.ReadString(75821))
            .Add(StringTable.ReadString(75866))
            .Add(StringTable.ReadString(75897))
            .Add(StringTable.ReadString(75928))
            .Add(StringTable.ReadString(75959))
            .Add(StringTable.ReadString(75990))
            .Add(StringTable.ReadString(76021))
            .Add(StringTable.ReadString(76038))
            .Add(StringTable.ReadString(76055))
            .Add(StringTable.ReadString(76072))
            .Add(StringTable.ReadString(76091))
            .Add(StringTable.ReadString(76110))
            .Add(StringTable.ReadString(76131))
            .Add(StringTable.ReadString(76150))
            .Add(StringTable.ReadString(76169))
            .Add(StringTable.ReadString(76188))
            .Add(StringTable.ReadString(76207))
            .Add(StringTable.ReadString(76226))
            .Add(StringTable.ReadString(76247))
            .Add(StringTable.ReadString(76268))
            .Add(StringTable.ReadString(76289))
            .Add(StringTable.ReadString(76310))
            .Add(StringTable.ReadString(76331))
            .Add(StringTable.ReadString(76352))
            .Add(StringTable.ReadString(76373))
            .Add(StringTable.ReadString(76392))
            .Add(StringTable.ReadString(76411))
            .Add(StringTable.ReadString(76432))
            .Add(StringTable.ReadString(76455))
            .Add(StringTable.ReadString(76476))
            .Add(StringTable.ReadString(76497))
            .Add(StringTable.ReadString(76518))
            .Add(StringTable.ReadString(76535))
            .Add(StringTable.ReadString(76556))
            .Add(StringTable.ReadString(76575))
            .Add(StringTable.ReadString(76594))
            .Add(StringTable.ReadString(76613))
            .Add(StringTable.ReadString(76632))
            .Add(StringTable.ReadString(76653))
            .Add(StringTable.ReadString(76676))
            .Add(StringTable.ReadString(76697))
            .Add(StringTable.ReadString(76718))
        End With
        Return SchedulerInstances.Contains(InstancebyTS)
    End Function

End Class
