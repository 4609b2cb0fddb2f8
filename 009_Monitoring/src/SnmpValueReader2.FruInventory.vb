' Reads one SNMP value from a device, chosen by a normalized name, and returns it as text. Each
' accepted name is mapped to a MIB name passed to SnmpClient. Some inventory names instead walk a
' tree or try several MIB names in order until one gives a usable value. An exception or an
' unmatched name yields an empty string.
Imports IXMEBEX.Fallback.PELRARIO.Common
Imports IXMEBEX.Fallback.PELRARIO.Common.NameToOID
Imports IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
Imports IXMEBEX.Edge.Engine

Partial Friend Class SnmpValueReader2
    Implements IDisposable

Public Function GetSnmpValue(ipAddress As String, community As String, port As Integer, mibName As String) As String


            ' Starts empty so a key that matches no case returns "".
            Dim result As String = ""

            Try
                ' Trimming and upper-casing make " sysName " and "sysname" both match "SYSNAME"; a
                ' Nothing mibName throws here and ends in the Catch, giving "".
                Dim key As String = mibName.Trim().ToUpper()

                Select Case key
                    Case "SNMPV2-MIB::SYSNAME.0", "1", "SYSNAME"
                        result = SnmpClient.GetMIBValue(ipAddress, "SNMPV2-MIB::SYSNAME.0", community, port, False, False, True, False)

                    Case "SYS.HEALTH"
                        result = SnmpClient.GetMIBValue(ipAddress, "Sys.Health", community, port, False, True, False, False)

                    Case "FRU-INVENTORY.SERIALNUMBER"
                        ' Every tree entry is visited and the last non-empty value wins: entries
                        ' "", "A1", "B2" give "B2". If all are empty, result stays "".
                        For Each entry As KeyValuePair(Of String, String) In SnmpClient.SNMP_GetAllTreeValues(ipAddress, "FRU-Inventory.SerialNumber", community, port, True, False)
                            If Not String.IsNullOrEmpty(entry.Value) Then

                                result = entry.Value

                            End If
                        Next

                    ' Fallback chain: ProductNumber, then SerialNum, SerialNum.Drive, AssetTag and
                    ' SerialNumber. Each one is queried only while the previous reply is blank or
                    ' "NoSuchObject", so the first usable reply is kept.
                    Case "FRU-INVENTORY.PRODUCTNUMBER", "FRU-INVENTORY.SERIALNUM"

                        result = SnmpClient.GetMIBValue(ipAddress, "FRU-Inventory.ProductNumber", community, port, True, False, False, False)

                        If result.Trim = "" OrElse result.Trim = "NoSuchObject" Then
                            result = SnmpClient.GetMIBValue(ipAddress, "FRU-Inventory.SerialNum", community, port, True, False, False, False)
                        End If


                        If result.Trim = "" OrElse result.Trim = "NoSuchObject" Then
                            result = SnmpClient.GetMIBValue(ipAddress, "FRU-Inventory.SerialNum.Drive", community, port, True, False, False, False)
                        End If
                        If result.Trim = "" OrElse result.Trim = "NoSuchObject" Then
                            result = SnmpClient.GetMIBValue(ipAddress, "FRU-Inventory.AssetTag", community, port, True, False, False, False)
                        End If
                        If result.Trim = "" OrElse result.Trim = "NoSuchObject" Then
                            result = SnmpClient.GetMIBValue(ipAddress, "FRU-Inventory.SerialNumber", community, port, True, False, False, False)
                        End If


                    Case "FRU-INVENTORY.DESCRIPTION"
                        result = SnmpClient.GetMIBValue(ipAddress, "FRU-Inventory.Description", community, port, False, True, False, False)
                        ' Only a blank reply triggers the Drive fallback here; a "NoSuchObject"
                        ' reply is returned as is.
                        If result.Trim = "" Then
                            result = SnmpClient.GetMIBValue(ipAddress, "FRU-Inventory.Description.Drive", community, port, False, True, False, False)
                        End If

                    Case "FRU-INVENTORY.MANUFACTURER"
                        result = SnmpClient.GetMIBValue(ipAddress, "FRU-Inventory.Manufacturer", community, port, True, False, False, False)

                    Case "FRU-INVENTORY.UNITSTATE"
                        result = SnmpClient.GetMIBValue(ipAddress, "FRU-Inventory.UnitState", community, port, False, False, True, False)

                    Case "CHASSIS.HEALTH"
                        result = SnmpClient.GetMIBValue(ipAddress, "Chassis.Health", community, port, False, True, False, False)
                End Select

            Catch
                ' Any failure in a query or the tree walk is swallowed and reported as an empty
                ' string.
                result = ""
            End Try
            Return result

        End Function

End Class
