Imports System.Data
Imports System.Data.SqlClient
Imports Utilities.Data
Imports Xunit

''' <summary>
''' None is 0. The null-column test expects a NULL Kind to read back as None.
''' </summary>
Public Enum ShelfKind
    None
    Book
    Map
End Enum

Public Class ShelfItem
    Public Id As Integer
    Public Name As String
    Public Price As Decimal
    Public OnLoan As Boolean
    Public Added As Date
    Public Returned As Date?
    Public Kind As ShelfKind
End Class

''' <summary>
''' A caller's own data class, as the records program writes them on top of ADataHelper.
''' </summary>
Public Class Shelf
    Inherits ADataHelper

    Private Const Columns As String = "SELECT ItemID, Name, Price, OnLoan, Added, Returned, Kind FROM Shelf"

    ''' <summary>
    ''' The ordinals 0 to 6 follow the column order in Columns, so changing one means changing the
    ''' other.
    ''' </summary>
    Private Function Read(reader As IDataReader) As ShelfItem
        Return New ShelfItem With {.Id = GetInt(reader, 0), .Name = GetString(reader, 1), .Price = GetDecimal(reader, 2),
            .OnLoan = GetBoolean(reader, 3), .Added = GetDate(reader, 4), .Returned = GetNullableDate(reader, 5),
            .Kind = GetEnum(Of ShelfKind)(reader, 6)}
    End Function

    ''' <summary>
    ''' Takes alternating name and value arguments. The integer division drops an odd last item: 10
    ''' items give 5 parameters, and 3 items give 1.
    ''' </summary>
    Private Shared Function Parameters(ParamArray pairs As Object()) As List(Of IDbDataParameter)
        Return Enumerable.Range(0, pairs.Length \ 2).Select(Function(i) CType(New SqlParameter(CStr(pairs(2 * i)), pairs(2 * i + 1)), IDbDataParameter)).ToList()
    End Function

    Public Sub CreateTable()
        Update("CREATE TABLE Shelf (ItemID INTEGER PRIMARY KEY, Name NVARCHAR(50), Price DECIMAL(10,2), OnLoan BIT, Added DATETIME, Returned DATETIME, Kind INT)", Nothing)
    End Sub

    Public Function Add(name As Object, price As Object, onLoan As Object, added As Object, kind As Object) As Integer
        ' MAX(ItemID) is the row just added only while no other insert interleaves. Tests in the
        ' "Database" collection run one at a time.
        Return Insert(Of Integer)("INSERT INTO Shelf (Name, Price, OnLoan, Added, Kind) VALUES (@Name, @Price, @OnLoan, @Added, @Kind); SELECT MAX(ItemID) FROM Shelf",
                                  Parameters("@Name", name, "@Price", price, "@OnLoan", onLoan, "@Added", added, "@Kind", kind))
    End Function

    Public Function Find(id As Integer) As ShelfItem
        ' When no row matches, the result is Nothing; the test checks this after Remove.
        Return GetSingleItemQuery(Of ShelfItem)(Columns & " WHERE ItemID = @Id", AddressOf Read, New SqlParameter("@Id", id))
    End Function

    Public Function All() As List(Of ShelfItem)
        Return GetList(Of ShelfItem)(Columns & " ORDER BY ItemID", AddressOf Read)
    End Function

    Public Function Names() As IEnumerable(Of String)
        ' Here GetList takes no reader delegate. The null-column test checks that a NULL Name
        ' yields no Nothing in the result.
        Return GetList(Of String)("SELECT Name FROM Shelf ORDER BY ItemID")
    End Function

    Public Function Count() As Integer
        Return GetScalarItemQuery(Of Integer)("SELECT COUNT(*) FROM Shelf")
    End Function

    Public Function Table() As DataTable
        Return CType(GetDataTable(Columns), DataTable)
    End Function

    Public Sub Lend(id As Integer, returned As Date)
        Update("UPDATE Shelf SET OnLoan = 0, Returned = @Returned WHERE ItemID = @Id", Parameters("@Returned", returned, "@Id", id))
    End Sub

    Public Sub Remove(id As Integer)
        Delete("DELETE FROM Shelf WHERE ItemID = @Id", Parameters("@Id", id))
    End Sub

    ''' <summary>
    ''' Reads the text column Name as a decimal on purpose. Both getters are expected to fail with a
    ''' message naming the column.
    ''' </summary>
    Public Function NameAsDecimal(id As Integer, nullable As Boolean) As Decimal
        Return GetSingleItemQuery(Of Decimal)("SELECT Name FROM Shelf WHERE ItemID = @Id",
            Function(reader) If(nullable, GetNullableDecimal(reader, 0), GetDecimal(reader, 0)), New SqlParameter("@Id", id))
    End Function

    Public Function Scalar(query As String) As Object
        Return GetScalarItemQuery(Of Object)(query)
    End Function

    ''' <summary>
    ''' Disposes the connection from ConnectionItem after reading its State. The test expects Open,
    ''' so ConnectionItem hands back an opened connection.
    ''' </summary>
    Public Shared Function OpenState() As ConnectionState
        Using connection = ConnectionItem
            Return connection.State
        End Using
    End Function

End Class

<Collection("Database")>
Public Class DataHelperTests

    ''' <summary>
    ''' xUnit builds a new DataHelperTests for each test, but this Shelf is shared by all of them.
    ''' </summary>
    Private Shared ReadOnly Shelf As New Shelf()

    Public Sub New(database As StandInDatabase)
        ' The constructor runs before every test. The lock and the check against SQLite's
        ' sqlite_master catalog make sure the table is created only once.
        SyncLock Shelf
            If CInt(StandInDatabase.Execute("SELECT COUNT(*) FROM sqlite_master WHERE name = 'Shelf'")) = 0 Then Shelf.CreateTable()
        End SyncLock
    End Sub

    <Fact>
    Public Sub CallersClassReadsWritesAndDeletesRows()
        Dim added = New Date(2026, 3, 16, 9, 30, 0)
        Dim id = Shelf.Add("Atlas", 12.5D, True, added, ShelfKind.Map)
        Dim item = Shelf.Find(id)
        Assert.Equal({"Atlas", "12.50", "True", added.ToString("s"), "Map"},
                     {item.Name, item.Price.ToString(Globalization.CultureInfo.InvariantCulture), item.OnLoan.ToString(), item.Added.ToString("s"), item.Kind.ToString()})
        Assert.Null(item.Returned)

        Shelf.Lend(id, added.AddDays(7))
        Assert.Equal(added.AddDays(7), Shelf.Find(id).Returned.Value)
        Assert.Contains(Shelf.All(), Function(row) row.Id = id AndAlso Not row.OnLoan)
        Assert.Contains("Atlas", Shelf.Names())
        Assert.Equal(Shelf.All().Count, Shelf.Count())
        Assert.Equal("Atlas", Shelf.Table().Select("ItemID = " & id).Single()("Name"))
        Assert.Equal(ConnectionState.Open, Shelf.OpenState())

        Shelf.Remove(id)
        Assert.Null(Shelf.Find(id))
    End Sub

    <Fact>
    Public Sub NullColumnsReadAsTheGettersSay()
        ' Every column except ItemID is NULL. The getters give "", 0, False, Date.MinValue and
        ' None, and the nullable date gives Nothing.
        Dim id = Shelf.Add(DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value)
        Dim item = Shelf.Find(id)
        Assert.Equal({"", "0", "False", Date.MinValue.ToString("s"), "None"},
                     {item.Name, item.Price.ToString(), item.OnLoan.ToString(), item.Added.ToString("s"), item.Kind.ToString()})
        Assert.Null(item.Returned)
        Assert.DoesNotContain(Nothing, Shelf.Names())
        Shelf.Remove(id)
    End Sub

    <Fact>
    Public Sub DecimalGettersReportAColumnTheyCannotRead()
        Dim id = Shelf.Add("Atlas", 12.5D, False, Date.Today, ShelfKind.Book)
        For Each nullable In {False, True}
            ' xUnit's Throws matches the exact type, so the getters must throw a plain Exception,
            ' not a subclass.
            Dim failure = Assert.Throws(Of Exception)(Function() Shelf.NameAsDecimal(id, nullable))
            Assert.Contains("Name", failure.Message)
        Next
        Shelf.Remove(id)
    End Sub

    <Fact>
    Public Sub FailingStatementComesBackAsSqlException()
        Dim failure = Assert.Throws(Of SqlException)(Function() Shelf.Scalar("SELECT Missing FROM Shelf"))
        Assert.Contains("Missing", failure.Message)
    End Sub

End Class
