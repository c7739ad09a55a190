Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq
Imports System.Runtime.CompilerServices

Namespace Extensions
Public Module XMLExtensions
    Private defaultXml As String = "<DUMMY_XML>This xml is from the Exstensions object because there was no initial XML</DUMMY_XML>"

    ''' <summary>
    ''' A string extension method to convert XML to Queryable (IQueryable) of XElement
    ''' </summary>
    <Extension>
    Public Function ToQueryable(xmlData As String) As IQueryable(Of XElement)
        ' Empty or missing text is replaced by a one-element placeholder document, so callers get
        ' an element instead of an error.
        If String.IsNullOrEmpty(xmlData) Then xmlData = defaultXml
        Try
            Dim ms As New MemoryStream(Encoding.UTF8.GetBytes(xmlData))
            Dim xmlReader = System.Xml.XmlReader.Create(ms)
            Dim xmlDoc = XDocument.Load(xmlReader)
            ' Only the root element is returned, as a one-item sequence.
            Return From xml In xmlDoc.Elements().AsQueryable Select xml
        Catch exception As Exception
            ' Throw rethrows the XML parse error unchanged, with its original stack.
            Throw
        End Try
    End Function
    <Extension>
    Public Function ToQueryable(xmlByteArray As Byte()) As IQueryable(Of XElement)

        Try
            ' An empty array fails to load as XML.
            Dim ms As New MemoryStream(xmlByteArray)
            Dim xmlReader = System.Xml.XmlReader.Create(ms)
            Dim xmlDoc = XDocument.Load(xmlReader)
            Return From xml In xmlDoc.Elements().AsQueryable Select xml
        Catch exception As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates an XmlReader over the given XML text, or over a placeholder
    ''' document when no XML is given.
    ''' </summary>
    ''' <param name="xmlData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function ToXmlReader(ByVal xmlData As String) As XmlReader
        If String.IsNullOrEmpty(xmlData) Then xmlData = defaultXml
        ' The stream stays open behind the returned reader, and the caller owns both.
        Dim ms As New MemoryStream(Encoding.UTF8.GetBytes(xmlData))
        Return XmlReader.Create(ms)
    End Function
End Module
End Namespace
