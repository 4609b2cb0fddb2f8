' Queries thermal label printers over SNMP and turns numeric replies into enum member names stored
' in ResultCache. Each nested query class does all its reads in its constructor. Each read passes
' the address, community and version to the client, along with four flags read from
' EmbeddedResource integers, where nonzero means true. The media info query splits its reads into
' three independent Try blocks, so a failure in one group still lets the later groups run. The
' counter query has no Try and lets a conversion failure reach the caller.
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter

''' <summary>
''' Base class for thermal media queries.
''' </summary>
Friend Class ThermalMediaQueryBase
    Inherits SnmpScanner

    ''' <summary>
    ''' Only the client reaches SnmpScanner. Address, community and version are not used at this
    ''' level, and derived constructors use their own copies for each query.
    ''' </summary>
    Protected Sub New(address As String, community As String, version As Integer, ByRef objService As ISnmpClient)
        MyBase.New(objService)
    End Sub

    ''' <summary>
    ''' Reads label dimensions, transfer type, ribbon status and media stock type.
    ''' </summary>
    Friend Class ThermalMediaInfoQuery
        Inherits ThermalMediaQueryBase

        Public Sub New(address As String, community As String, version As Integer, ByRef objService As ISnmpClient)
            MyBase.New(address, community, version, objService)

            Dim unitsValue, widthValue, lengthValue As Integer?

            ' Units, width and length are stored together or not at all. A non-numeric reply makes
            ' CInt throw, and the empty Catch discards the whole group, because every Add comes
            ' after all three reads.
            Try
                unitsValue = CInt(objService.GetMIBValue(address, StringTable.ReadString(131922), community, version,
                                                         EmbeddedResource.ReadInt32(34824) <> 0,
                                                         EmbeddedResource.ReadInt32(34828) <> 0,
                                                         EmbeddedResource.ReadInt32(34832) <> 0,
                                                         EmbeddedResource.ReadInt32(34836) <> 0))
                widthValue = CInt(objService.GetMIBValue(address, StringTable.ReadString(131995), community, version,
                                                         EmbeddedResource.ReadInt32(34840) <> 0,
                                                         EmbeddedResource.ReadInt32(34844) <> 0,
                                                         EmbeddedResource.ReadInt32(34848) <> 0,
                                                         EmbeddedResource.ReadInt32(34852) <> 0))
                lengthValue = CInt(objService.GetMIBValue(address, StringTable.ReadString(132068), community, version,
                                                          EmbeddedResource.ReadInt32(34856) <> 0,
                                                          EmbeddedResource.ReadInt32(34860) <> 0,
                                                          EmbeddedResource.ReadInt32(34864) <> 0,
                                                          EmbeddedResource.ReadInt32(34868) <> 0))

                If unitsValue.HasValue Then
                    If widthValue.HasValue Then
                        If lengthValue.HasValue Then
                            ' Enum.GetName returns Nothing for an undefined number, so a units
                            ' reply of 4 stores none of the three values, even when width and
                            ' length converted.
                            Dim unitsName As String = [Enum].GetName(GetType(LabelDimensionUnits), unitsValue)
                            If Not String.IsNullOrEmpty(unitsName) Then
                                ResultCache.Add(StringTable.ReadString(132143), unitsName)
                                ' Width and length are stored as decimal text with no unit
                                ' conversion; their unit is given only by the separate units
                                ' entry.
                                ResultCache.Add(StringTable.ReadString(132178), CStr(widthValue.Value))
                                ResultCache.Add(StringTable.ReadString(132199), CStr(lengthValue.Value))
                            End If
                        End If
                    End If
                End If
            Catch
            End Try

            ' Transfer type and ribbon status share one Try, so a bad reply for either one skips
            ' both. Once both convert, each name is stored on its own.
            Try
                Dim transferValue As Integer? = CInt(objService.GetMIBValue(address, StringTable.ReadString(132222), community, version,
                                                                            EmbeddedResource.ReadInt32(34872) <> 0,
                                                                            EmbeddedResource.ReadInt32(34876) <> 0,
                                                                            EmbeddedResource.ReadInt32(34880) <> 0,
                                                                            EmbeddedResource.ReadInt32(34884) <> 0))
                Dim ribbonValue As Integer? = CInt(objService.GetMIBValue(address, StringTable.ReadString(132295), community, version,
                                                                          EmbeddedResource.ReadInt32(34888) <> 0,
                                                                          EmbeddedResource.ReadInt32(34892) <> 0,
                                                                          EmbeddedResource.ReadInt32(34896) <> 0,
                                                                          EmbeddedResource.ReadInt32(34900) <> 0))

                If transferValue.HasValue Then
                    If ribbonValue.HasValue Then
                        Dim transferName As String = [Enum].GetName(GetType(TransferType), transferValue)
                        Dim ribbonName As String = [Enum].GetName(GetType(ThermalMediaRibbonStatus), ribbonValue)
                        If Not String.IsNullOrEmpty(transferName) Then
                            ResultCache.Add(StringTable.ReadString(132368), transferName)
                        End If
                        ' A ribbon reply outside 1 to 7 yields no name, yet the transfer name
                        ' above may already have been stored.
                        If Not String.IsNullOrEmpty(ribbonName) Then
                            ResultCache.Add(StringTable.ReadString(132393), ribbonName)
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try

            ' Stock type is read alone, so a failure here cannot undo the values already stored by
            ' the two blocks above.
            Try
                Dim stockValue As Integer? = CInt(objService.GetMIBValue(address, StringTable.ReadString(132418), community, version,
                                                                         EmbeddedResource.ReadInt32(34904) <> 0,
                                                                         EmbeddedResource.ReadInt32(34908) <> 0,
                                                                         EmbeddedResource.ReadInt32(34912) <> 0,
                                                                         EmbeddedResource.ReadInt32(34916) <> 0))

                If stockValue.HasValue Then
                    Dim stockName As String = [Enum].GetName(GetType(ThermalMediaStockType), stockValue)
                    If Not String.IsNullOrEmpty(stockName) Then
                        ResultCache.Add(StringTable.ReadString(132491), stockName)
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Member numbers are the integer replies matched by GetName, and the member name text
        ''' itself becomes the stored value, so renaming a member changes the output.
        ''' </summary>
        Private Enum LabelDimensionUnits As Integer
            Dots = 1
            Inches = 2
            Millimeters = 3
        End Enum

        ''' <summary>
        ''' Ribbon replies 1 through 7 map to names; the member spelled Ribbonlow is stored with
        ''' exactly that casing.
        ''' </summary>
        Private Enum ThermalMediaRibbonStatus As Integer
            Unknown = 1
            NotInstalled = 2
            RibbonPresent = 3
            Ribbonlow = 4
            RibbonOut = 5
            RibbonFault = 6
            NotApplicable = 7
        End Enum

        ''' <summary>
        ''' Stock type replies from 1 to 6 have names; any other number is dropped by the empty-name
        ''' check above.
        ''' </summary>
        Private Enum ThermalMediaStockType As Integer
            Unknown = 1
            Custom = 2
            Gap = 3
            Continuous = 4
            Mark = 5
            ContinuousFix = 6
        End Enum

        ''' <summary>
        ''' Only replies 1 and 2 name a transfer type; other numbers leave the transfer entry
        ''' unstored.
        ''' </summary>
        Private Enum TransferType As Integer
            Direct = 1
            Transfer = 2
        End Enum

    End Class

    ''' <summary>
    ''' Reads a usage counter and stores it under a key named after its unit.
    ''' </summary>
    Friend Class ThermalCounterQuery
        Inherits ThermalMediaQueryBase

        Public Sub New(address As String, community As String, version As Integer, ByRef objService As ISnmpClient)
            MyBase.New(address, community, version, objService)

            Dim unitsValue, counterValue As Integer?

            ' There is no Try here: a non-numeric reply from either read throws out of the
            ' constructor to the caller before anything is stored.
            unitsValue = CInt(objService.GetMIBValue(address, StringTable.ReadString(132510), community, version,
                                                     EmbeddedResource.ReadInt32(34920) <> 0,
                                                     EmbeddedResource.ReadInt32(34924) <> 0,
                                                     EmbeddedResource.ReadInt32(34928) <> 0,
                                                     EmbeddedResource.ReadInt32(34932) <> 0))
            counterValue = CInt(objService.GetMIBValue(address, StringTable.ReadString(132585), community, version,
                                                       EmbeddedResource.ReadInt32(34936) <> 0,
                                                       EmbeddedResource.ReadInt32(34940) <> 0,
                                                       EmbeddedResource.ReadInt32(34944) <> 0,
                                                       EmbeddedResource.ReadInt32(34948) <> 0))

            If unitsValue.HasValue Then
                If counterValue.HasValue Then
                    Dim unitsName As String = [Enum].GetName(GetType(ThermalCounterUnits), unitsValue)
                    If Not String.IsNullOrEmpty(unitsName) Then
                        ' The key is a fixed prefix plus the upper-cased unit name, and the
                        ' counter is the value. For example, a units reply of 3 gives "meters",
                        ' which is appended as "METERS".
                        ResultCache.Add(StringTable.ReadString(132660) & unitsName.ToUpper(), CStr(counterValue.Value))
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' The numbers skip 2, so a units reply of 2 has no name and the counter is not stored.
        ''' </summary>
        Private Enum ThermalCounterUnits As Integer
            forms = 1
            meters = 3
        End Enum

    End Class

End Class
