Imports System.IO
Imports System.Xml

Friend Class XmlDocumentWrapper
    Private document As XmlDocument

    ''' <summary>
    ''' Instances come only from Create, so document is always loaded.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Functions"

    Public Shared Function Create(ByVal parser As ReportParser) As XmlDocumentWrapper
        ' Reports with an error or no text give Nothing, not an empty document.
        If parser.HasError Then Return Nothing
        If String.IsNullOrEmpty(parser.Text) Then Return Nothing

        Dim wrapper As New XmlDocumentWrapper
        Try
            With wrapper
                If .document Is Nothing Then .document = New XmlDocument
                .document.Load(New StringReader(parser.Text))
            End With

            Return wrapper
        Catch
        End Try

        ' Text that fails to load as XML also gives Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Get the value of a first node, which matches a spacified path.
    ''' </summary>
    ''' <param name="path">Path as string</param>
    ''' <returns>Value of found node as string</returns>
    Public Shared Function SelectValue(ByVal wrapper As XmlDocumentWrapper, ByVal path As String) As String
        Try
            ' A missing wrapper gives Nothing, but a missing node or a failure gives String.Empty.
            If wrapper Is Nothing Then Return Nothing
            ' The string table prefix is joined directly before path, so path must continue that
            ' XPath; any exception here, such as an invalid expression, ends in an empty string.
            Dim value As XmlNode = wrapper.document.SelectSingleNode(StringTable.ReadString(&HE075) + path)
            If value IsNot Nothing Then Return value.InnerText
        Catch : End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Get the value of a first node, which matches a spacified path.
    ''' </summary>
    ''' <param name="path">Path as string</param>
    ''' <returns>Value of found node as string</returns>
    Public Shared Function SelectValue(ByVal xml As String, ByVal path As String) As String
        Try
            Dim doc As New XmlDocument
            doc.LoadXml(xml)
            Dim value As XmlNode = doc.SelectSingleNode(StringTable.ReadString(&HE075) + path)

            If value IsNot Nothing Then
                Return value.InnerText
            End If
        Catch : End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Get all nodes, which matches a spacified path.
    ''' </summary>
    ''' <param name="path">Path as string</param>
    ''' <returns>All found nodes as XmlNodeList(XmlDocument.SelectNodes)</returns>
    Public Shared Function SelectNodes(ByVal wrapper As XmlDocumentWrapper, ByVal path As String) As XmlNodeList
        If wrapper Is Nothing Then Return Nothing
        Return wrapper.document.SelectNodes(StringTable.ReadString(&HE075) + path)
    End Function

    ''' <summary>
    ''' Get all nodes, which matches a spacified path.
    ''' </summary>
    ''' <param name="path">Path as string</param>
    ''' <returns>All found nodes as XmlNodeList(XmlDocument.SelectNodes)</returns>
    Public Shared Function SelectNodes(ByVal xml As String, ByVal path As String) As XmlNodeList
        Dim doc As New XmlDocument
        ' Unlike SelectValue, parse and XPath errors reach the caller here.
        doc.LoadXml(xml)
        Return doc.SelectNodes(StringTable.ReadString(&HE075) + path)
    End Function

#End Region

End Class
