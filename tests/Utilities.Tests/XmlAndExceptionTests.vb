Imports System.Text
Imports System.Xml
Imports Utilities.Extensions
Imports Xunit

Public Class XmlAndExceptionTests

    <Fact>
    Public Sub XmlTextAndBytesBecomeTheirRootElement()
        Dim xml = "<Book number=""12""><Page>3</Page></Book>"
        ' Text and UTF-8 bytes both parse to a sequence holding only the root element. Single
        ' therefore gives Book, and its attribute and child can be read from it.
        Dim fromText = xml.ToQueryable().Single()
        Assert.Equal("12", fromText.Attribute("number").Value)
        Assert.Equal("3", Encoding.UTF8.GetBytes(xml).ToQueryable().Single().Element("Page").Value)
        Using reader = xml.ToXmlReader()
            ' A new reader starts before any node; MoveToContent moves it to the root element.
            reader.MoveToContent()
            Assert.Equal("Book", reader.Name)
        End Using
    End Sub

    <Fact>
    Public Sub MissingXmlGivesThePlaceholderAndBadXmlThrows()
        ' An empty string, and Nothing given to ToXmlReader, yield a placeholder root named
        ' DUMMY_XML rather than an error. Malformed text and an empty byte array throw
        ' XmlException.
        Assert.Equal("DUMMY_XML", "".ToQueryable().Single().Name.LocalName)
        Using reader = CStr(Nothing).ToXmlReader()
            reader.MoveToContent()
            Assert.Equal("DUMMY_XML", reader.Name)
        End Using
        Assert.Throws(Of XmlException)(Function() "<Book>".ToQueryable())
        Assert.Throws(Of XmlException)(Function() New Byte() {}.ToQueryable())
    End Sub

    <Fact>
    Public Sub AddDataKeepsEveryValueOfARepeatedKey()
        Dim failure As New Exception("failed")
        ' The first AddData keeps the key "book". Later values for the same key go under new keys
        ' of "book" plus digits, so all three values are kept.
        failure.AddData("book", "12")
        failure.AddData("book", "13")
        failure.AddData("book", "14")
        Assert.Equal("12", failure.Data("book"))
        Assert.Equal(3, failure.Data.Count)
        Dim repeated = failure.Data.Keys.Cast(Of String)().Where(Function(key) key <> "book").ToList()
        Assert.All(repeated, Sub(key) Assert.Matches("^book\d+$", key))
        ' The order of the extra keys is not asserted, so their values are sorted before
        ' comparing.
        Assert.Equal({"13", "14"}, repeated.Select(Function(key) CStr(failure.Data(key))).OrderBy(Function(value) value))
    End Sub

End Class
