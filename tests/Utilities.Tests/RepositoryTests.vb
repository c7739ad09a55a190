Imports System.Data.SqlClient
Imports Utilities.Extensions
Imports Utilities.OptionKeys
Imports Xunit

''' <summary>
''' The "Database" collection shares one StandInDatabase fixture and runs its tests one at a time.
''' Options rows and the Repository connection string therefore carry over between tests, and no
''' rows are removed between them.
''' </summary>
<Collection("Database")>
Public Class RepositoryTests

    Private ReadOnly _database As StandInDatabase

    ''' <summary>
    ''' xUnit passes in the collection fixture, whose server port the first test needs.
    ''' </summary>
    Public Sub New(database As StandInDatabase)
        _database = database
    End Sub

    <Fact>
    Public Sub ConnectionStringFromPartsOrWholeReachesTheServer()
        ' Builds the string from "host,port", catalog, user and password. It names the same server
        ' the fixture set, so later tests still reach it.
        Repository.CreateConnectionString("127.0.0.1," & _database.Server.Port, "Records", "records", "secret")
        Dim fromParts = New SqlConnectionStringBuilder(Repository.ConnectionInfo)
        Assert.Equal("Records", fromParts.InitialCatalog)
        ' Execute opens its connection from Repository.ConnectionInfo, so a result from SELECT
        ' proves the new string reaches the server.
        Assert.Equal(1, CInt(StandInDatabase.Execute("SELECT 1")))

        ' A whole connection string is expected to be stored unchanged.
        Repository.CreateConnectionString(fromParts.ConnectionString)
        Assert.Equal(fromParts.ConnectionString, Repository.ConnectionInfo)
        Assert.Equal(2, CInt(StandInDatabase.Execute("SELECT 2")))

        Repository.SetApplicationId("Recorder")
        Assert.Equal("Recorder", Repository.ApplicationId)
    End Sub

    <Fact>
    Public Sub OptionsAreReadChangedAndDeleted()
        ' Each test uses its own option keys, because rows added here stay in the shared table.
        StandInDatabase.AddOption("print.copies", "3")
        StandInDatabase.AddOption("print.printer", "front", 7)
        Dim options = Repository.Options
        Assert.Equal("3", options("print.copies"))
        ' The typed overload converts "3" to Integer. The overloads taking 7 read the row for user
        ' 7.
        Assert.Equal(3, options.GetValueFromOptions(Of Integer)("print.copies"))
        Assert.Equal("front", options.GetValueFromOptions(7, "print.printer"))
        Assert.Equal("front", options.GetValueFromOptions(Of String)(7, "print.printer"))

        ' Without a user id, the change writes the new value and records "clerk" in the row's
        ' LastModifiedBy.
        options.ChangeOptionsValue("4", "print.copies", "clerk")
        Assert.Equal("4", options.GetValueFromOptions("print.copies"))
        Assert.Equal("clerk", StandInDatabase.Execute("SELECT LastModifiedBy FROM Options WHERE OptionKey = 'print.copies'"))
        options.ChangeOptionsValue("back", "print.printer", 7, "clerk")
        Assert.Equal("back", options.GetValueFromOptions(7, "print.printer"))

        options.DeleteOptionRow("print.copies")
        ' After deletion, the indexer gives Nothing for the key.
        Assert.Null(options("print.copies"))
    End Sub

    <Fact>
    Public Sub MissingOrUnreadableOptionsGiveDefaults()
        StandInDatabase.AddOption("print.margin", "abc")
        StandInDatabase.AddOption("print.tray", "mine", 1)
        ' A missing key gives Nothing, or 0 from the Integer overload. "abc" cannot convert and
        ' also gives 0. A row saved for user 1 is not found for user 2.
        Assert.Null(Repository.Options.GetValueFromOptions("print.none"))
        Assert.Equal(0, Repository.Options.GetValueFromOptions(Of Integer)("print.none"))
        Assert.Equal(0, Repository.Options.GetValueFromOptions(Of Integer)("print.margin"))
        Assert.Null(Repository.Options.GetValueFromOptions(2, "print.tray"))
    End Sub

    <Fact>
    Public Sub ChangesAndDeletesReachOneUserOrEveryRow()
        StandInDatabase.AddOption("print.bin", "1", 1)
        StandInDatabase.AddOption("print.bin", "1", 2)
        ' With a user id, only that user's row changes, so user 1 keeps "1". Without one, every
        ' row of the key becomes "3", and DeleteOptionRow removes both rows.
        Repository.Options.ChangeOptionsValue("2", "print.bin", 2, "clerk")
        Assert.Equal({"1", "2"}, {Repository.Options.GetValueFromOptions(1, "print.bin"), Repository.Options.GetValueFromOptions(2, "print.bin")})
        Repository.Options.ChangeOptionsValue("3", "print.bin", "clerk")
        Assert.Equal({"3", "3"}, {Repository.Options.GetValueFromOptions(1, "print.bin"), Repository.Options.GetValueFromOptions(2, "print.bin")})
        Repository.Options.DeleteOptionRow("print.bin")
        Assert.Equal(0, CInt(StandInDatabase.Execute("SELECT COUNT(*) FROM Options WHERE OptionKey = 'print.bin'")))
    End Sub

    <Fact>
    Public Sub ResourcePathIsReadSetAndJoined()
        ' The stored path ends in a backslash, which the getter drops. SubPath and the indexer
        ' join with "/".
        StandInDatabase.AddOption(AKeys(Of ResourceKeys).Instance.DocuProResourcePath, "C:\Resources\")
        Repository.AuditUser = "clerk"
        Assert.Equal("C:\Resources", Repository.Paths.DocurProResourcePath)
        Assert.Equal("C:\Resources/Images", Repository.Paths.SubPath("Images"))
        ' Setting the path writes the option with AuditUser as LastModifiedBy, so AuditUser must
        ' be set before this line.
        Repository.Paths.DocurProResourcePath = "D:\Shared"
        Assert.Equal("D:\Shared/Labels", Repository.Paths("Labels"))
        Assert.Equal("clerk", StandInDatabase.Execute("SELECT LastModifiedBy FROM Options WHERE OptionKey = 'resource_path'"))
    End Sub

    <Fact>
    Public Sub AutoFormatTimeAddsSecondsOnlyWhenTheOptionSaysYes()
        ' This class sets no culture in its constructor, so the test sets en-US itself for the
        ' AM/PM output.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("en-US")
        ' Without the option, times are short: "837" reads as 8:37, and "2500" has no valid hour
        ' and gives an empty string.
        Assert.Equal({"8:37 AM", "11:54 AM", "1:15 PM", "8:37 PM", ""},
                     {"837", "1154", "01:15", "8:37 pm", "2500"}.Select(Function(time) time.AutoFormatTime()))
        ' Once UseLongTimeFormat is "yes", seconds are shown, as 00 when none were given. "10:37"
        ' without am or pm reads as AM.
        StandInDatabase.AddOption(FormattingKeys.Instance.UseLongTimeFormat, "yes")
        Try
            Assert.Equal({"8:37:15 PM", "8:37:00 AM", "8:37:15 AM", "10:37:00 PM", "10:37:00 AM"},
                         {"8:37:15 pm", "8:37 am", "83715", "10:37pm", "10:37"}.Select(Function(time) time.AutoFormatTime()))
        Finally
            ' The row is deleted in Finally, so later time formatting in the run is short again
            ' even if an assertion fails.
            Repository.Options.DeleteOptionRow(FormattingKeys.Instance.UseLongTimeFormat)
        End Try
    End Sub

End Class
