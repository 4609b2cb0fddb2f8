' Holds the connection details for one device and exposes two groups of single SNMP readings as
' key-value dictionaries. Each property builds a fresh nested query object whose constructor
' performs all of its GetMIBValue reads at once and fills ResultCache. Every property access
' therefore goes back to the device. Both nested queries use the outer class's shared filtering
' helper, which skips empty or reserved values and never replaces a key already present.
Imports IXMEBEX.Fallback.PELRARIO.Common

Friend Class SnmpPoller
    Private _model As String = ""
    Private _machineName As String = ""
    ''' <summary>
    ''' Only a starting value, since the constructor always replaces it.
    ''' </summary>
    Private _vendorOid As Integer = EmbeddedResource.ReadInt32(22616)
    Private _snmpClient As ISnmpClient

    ''' <summary>
    ''' Only stores the arguments; no device access happens until a property is read.
    ''' </summary>
    Public Sub New(model As String, machineName As String, vendorOid As Integer, ByRef client As ISnmpClient)
        _model = model
        _machineName = machineName
        _vendorOid = vendorOid
        _snmpClient = client
    End Sub

    Public ReadOnly Property PrimaryValues() As Dictionary(Of String, String)
        Get
            ' Nothing is kept between calls, so reading this property twice performs the seven
            ' reads twice.
            Dim query As PrimaryValueQuery = New PrimaryValueQuery(_model, _machineName, _vendorOid, _snmpClient)
            Return query.ResultCache
        End Get
    End Property

    Public ReadOnly Property SecondaryValues() As Dictionary(Of String, String)
        Get
            ' Same pattern as PrimaryValues, but the query makes two reads.
            Dim query As SecondaryValueQuery = New SecondaryValueQuery(_model, _machineName, _vendorOid, _snmpClient)
            Return query.ResultCache
        End Get
    End Property

    ''' <summary>
    ''' Shared so the nested query classes can call it without an outer instance. It keeps the same
    ''' rules as the helper in PfStatusReader but reads its case-sensitivity flag from a different
    ''' stored entry, so the two helpers can compare the reserved string differently.
    ''' </summary>
    Private Shared Sub AddToDictionaryIfNotNull(mpn As String, data As String, ByRef returnDict As Dictionary(Of String, String))
        If Not String.IsNullOrEmpty(data) Then
            If StrComp(data, StringTable.ReadString(35230), If(EmbeddedResource.ReadInt32(22612) <> 0, CompareMethod.Text, CompareMethod.Binary)) <> 0 Then
                If Not returnDict.ContainsKey(mpn) Then
                    returnDict.Add(mpn, data)
                End If
            End If
        End If
    End Sub

    Private Class PrimaryValueQuery
        Inherits SnmpScanner

        Public Sub New(model As String, machineName As String, vendorOid As Integer, ByRef client As ISnmpClient)
            MyBase.New(client)
            ' Each read's result is stored under its own fixed key. A read that returns an empty
            ' string or the reserved value leaves that key absent rather than blank, so callers
            ' must check whether the key is present.
            AddToDictionaryIfNotNull(StringTable.ReadString(88), client.GetMIBValue(model, StringTable.ReadString(32855), machineName, vendorOid, EmbeddedResource.ReadInt32(34984) <> 0, EmbeddedResource.ReadInt32(34988) <> 0, EmbeddedResource.ReadInt32(34992) <> 0, EmbeddedResource.ReadInt32(34996) <> 0), ResultCache)
            AddToDictionaryIfNotNull(StringTable.ReadString(132795), client.GetMIBValue(model, StringTable.ReadString(132826), machineName, vendorOid, EmbeddedResource.ReadInt32(35000) <> 0, EmbeddedResource.ReadInt32(35004) <> 0, EmbeddedResource.ReadInt32(35008) <> 0, EmbeddedResource.ReadInt32(35012) <> 0), ResultCache)
            AddToDictionaryIfNotNull(StringTable.ReadString(582), client.GetMIBValue(model, StringTable.ReadString(132897), machineName, vendorOid, EmbeddedResource.ReadInt32(35016) <> 0, EmbeddedResource.ReadInt32(35020) <> 0, EmbeddedResource.ReadInt32(35024) <> 0, EmbeddedResource.ReadInt32(35028) <> 0), ResultCache)
            AddToDictionaryIfNotNull(StringTable.ReadString(132968), client.GetMIBValue(model, StringTable.ReadString(132993), machineName, vendorOid, EmbeddedResource.ReadInt32(35032) <> 0, EmbeddedResource.ReadInt32(35036) <> 0, EmbeddedResource.ReadInt32(35040) <> 0, EmbeddedResource.ReadInt32(35044) <> 0), ResultCache)
            AddToDictionaryIfNotNull(StringTable.ReadString(27956), client.GetMIBValue(model, StringTable.ReadString(133064), machineName, vendorOid, EmbeddedResource.ReadInt32(35048) <> 0, EmbeddedResource.ReadInt32(35052) <> 0, EmbeddedResource.ReadInt32(35056) <> 0, EmbeddedResource.ReadInt32(35060) <> 0), ResultCache)
            AddToDictionaryIfNotNull(StringTable.ReadString(133135), client.GetMIBValue(model, StringTable.ReadString(133164), machineName, vendorOid, EmbeddedResource.ReadInt32(35064) <> 0, EmbeddedResource.ReadInt32(35068) <> 0, EmbeddedResource.ReadInt32(35072) <> 0, EmbeddedResource.ReadInt32(35076) <> 0), ResultCache)
            AddToDictionaryIfNotNull(StringTable.ReadString(133235), client.GetMIBValue(model, StringTable.ReadString(133258), machineName, vendorOid, EmbeddedResource.ReadInt32(35080) <> 0, EmbeddedResource.ReadInt32(35084) <> 0, EmbeddedResource.ReadInt32(35088) <> 0, EmbeddedResource.ReadInt32(35092) <> 0), ResultCache)
        End Sub
    End Class

    Private Class SecondaryValueQuery
        Inherits SnmpScanner

        Public Sub New(model As String, machineName As String, vendorOid As Integer, ByRef client As ISnmpClient)
            MyBase.New(client)
            ' Two reads only; as above, an empty or reserved result simply leaves the key out.
            AddToDictionaryIfNotNull(StringTable.ReadString(133329), client.GetMIBValue(model, StringTable.ReadString(133348), machineName, vendorOid, EmbeddedResource.ReadInt32(35096) <> 0, EmbeddedResource.ReadInt32(35100) <> 0, EmbeddedResource.ReadInt32(35104) <> 0, EmbeddedResource.ReadInt32(35108) <> 0), ResultCache)
            AddToDictionaryIfNotNull(StringTable.ReadString(133419), client.GetMIBValue(model, StringTable.ReadString(133446), machineName, vendorOid, EmbeddedResource.ReadInt32(35112) <> 0, EmbeddedResource.ReadInt32(35116) <> 0, EmbeddedResource.ReadInt32(35120) <> 0, EmbeddedResource.ReadInt32(35124) <> 0), ResultCache)
        End Sub
    End Class

End Class
