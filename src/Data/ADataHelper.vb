' Base class for SQL Server data access: derived classes pass SQL text, an optional parameter list
' and an optional row-mapping delegate, and get back lists, single values, tables or nothing.
' Every query method builds a fresh SqlConnection from the connection string captured in the
' shared field, attaches a command, opens the connection and disposes everything before returning,
' so no connection outlives a call. The Get* column helpers are meant to be called from inside a
' row-mapping delegate while the reader sits on a row, and they wrap their failures with the
' column name. Query failures go through recordDataError and are then rethrown unchanged.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data
Namespace Data
    Public MustInherit Class ADataHelper
        ''' <summary>
        ''' The connection string is read from Repository.ConnectionInfo once, when this class's
        ''' shared fields are initialized, so it must be set before any derived class is first used;
        ''' later changes to ConnectionInfo are not seen here. Code in this class never opens this
        ''' object and only reuses its ConnectionString.
        ''' </summary>
        Shared _connection As IDbConnection = getConnection()
        ''' <summary>
        ''' Maps the current row of an open reader to one T; it must not call Read itself, since the
        ''' list and single-row loops advance the reader.
        ''' </summary>
        Protected Delegate Function GetObjectFromReader(Of T)(reader As IDataReader) As T
        ''' <summary>
        ''' Connection Item is only used for the class that derives from this helper
        ''' Do Not try and extend this as it needs to remain private to the
        ''' class that will derive this.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Friend Shared ReadOnly Property ConnectionItem() As IDbConnection
            Get
                Try
                    ' Each call returns a new, already opened connection built from the captured
                    ' string. The caller owns it and must dispose it, so the shared field, which
                    ' holds that string, is never handed out.
                    Dim connection = New SqlConnection(_connection.ConnectionString)
                    connection.Open()
                    Return connection
                Catch ex As Exception
                    ' Any failure, whether an invalid connection string or an unreachable server,
                    ' surfaces as an ApplicationException with the original exception as
                    ' InnerException.
                    Throw New ApplicationException("The Connection to the Database has failed", ex)
                End Try
            End Get
        End Property
        Private Shared Function getConnection() As SqlConnection
            Return New SqlConnection(Repository.ConnectionInfo)
        End Function
        ''' <summary>
        '''   commandText is simply the Text that represents the query or stored procedure.  It's optional, and can also be set
        '''   after the command is created.
        ''' </summary>
        ''' <param name="commandText"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function createBaseConnection() As DbConnection
            ' Returned unopened; each query method opens it only after the command is attached and
            ' disposes it with Using.
            Return New SqlConnection(_connection.ConnectionString)
        End Function
        Private Function createBaseAdapter(commandText As String) As DbDataAdapter
            ' The adapter gets the connection string rather than a connection object, so it
            ' creates and manages its own connection when Fill runs.
            Return New SqlDataAdapter(commandText, _connection.ConnectionString)
        End Function
        ''' <summary>
        '''   if the Query is a stored procedure, you can use a Command object to pass
        '''   parameters to it.    Return the command object.
        ''' </summary>
        ''' <param name="query"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function createBaseCommand(query As String, listOfParameters As List(Of IDbDataParameter), _
                                           connection As DbConnection) As DbCommand

            Try
                ' DirectCast requires a real SqlConnection, which createBaseConnection always
                ' supplies.
                Dim sqlCmd = New SqlCommand(query, DirectCast(connection, SqlConnection))
                If listOfParameters IsNot Nothing AndAlso listOfParameters.Count > 0 Then
                    For Each param In listOfParameters
                        ' Only each parameter's name and value are copied onto the SqlCommand;
                        ' AddWithValue infers the SQL type from the value's runtime type, so a
                        ' DbType set on the source parameter does not reach the command. A null or
                        ' empty list yields a command with no parameters.
                        sqlCmd.Parameters.AddWithValue(param.ParameterName, param.Value)
                    Next
                End If
                Return sqlCmd
            Catch ex As Exception
                ' A bare Throw rethrows with the original stack trace intact.
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Called from each query method's catch block just before the exception is rethrown.
        ''' </summary>
        Private Sub recordDataError(ex As Exception)
            Try

            Catch
                Throw
            End Try
        End Sub
        ''' <summary>
        ''' A database NULL becomes String.Empty, so callers cannot tell NULL from an empty string.
        ''' Any other failure, such as a column that is not text, is rethrown with the column name
        ''' from reader.GetName so the failing field is visible.
        ''' </summary>
        Protected Function GetString(ByRef reader As IDataReader, index As Integer) As String
            Try
                If reader.IsDBNull(index) Then
                    Return String.Empty
                End If
                Return reader.GetString(index)
            Catch ex As Exception
                Throw New Exception("A Data Error occurred on Column: " & reader.GetName(index), ex)
            End Try
        End Function
        ''' <summary>
        ''' NULL becomes 0. GetInt32 needs a 32-bit integer column, so a bigint or smallint column
        ''' fails and is reported with its column name.
        ''' </summary>
        Protected Function GetInt(ByRef reader As IDataReader, index As Integer) As Integer
            Try
                If reader.IsDBNull(index) Then
                    Return 0
                End If
                Return reader.GetInt32(index)
            Catch ex As Exception
                Throw New Exception("A Data Error occurred on Column: " & reader.GetName(index), ex)
            End Try
        End Function

        ''' <summary>
        ''' NULL becomes 0, so a NULL amount and a zero amount read the same.
        ''' </summary>
        Protected Function GetDecimal(ByRef reader As IDataReader, index As Integer) As Decimal
            Try
                If reader.IsDBNull(index) Then
                    Return 0
                End If
                Return reader.GetDecimal(index)
            Catch ex As Exception
                Throw New Exception("A Data Error occurred on Column: " & reader.GetName(index), ex)
            End Try
        End Function

        ''' <summary>
        ''' Behaves exactly like GetDecimal: NULL yields 0 rather than Nothing, because the return
        ''' type is a plain Decimal.
        ''' </summary>
        Protected Function GetNullableDecimal(ByRef reader As IDataReader, index As Integer) As Decimal

            Try
                If reader.IsDBNull(index) Then
                    Return 0
                End If
                Return reader.GetDecimal(index)
            Catch ex As Exception
                Throw New Exception("A Data Error occurred on Column: " & reader.GetName(index), ex)
            End Try

        End Function
        ''' <summary>
        ''' NULL becomes False.
        ''' </summary>
        Protected Function GetBoolean(ByRef reader As IDataReader, index As Integer) As Boolean
            Try
                If reader.IsDBNull(index) Then
                    Return False
                End If
                Return reader.GetBoolean(index)
            Catch ex As Exception
                Throw New Exception("A Data Error occurred on Column: " & reader.GetName(index), ex)
            End Try


        End Function
        ''' <summary>
        ''' NULL becomes DateTime.MinValue, which callers must test for instead of Nothing.
        ''' </summary>
        Protected Function GetDate(ByRef reader As IDataReader, index As Integer) As DateTime
            Try
                If reader.IsDBNull(index) Then
                    Return DateTime.MinValue
                End If
                Return reader.GetDateTime(index)
            Catch ex As Exception
                Throw New Exception("A Data Error occurred on Column: " & reader.GetName(index), ex)
            End Try
        End Function
        ''' <summary>
        ''' The only reader helper that keeps NULL distinct: it returns an empty Nullable, while a
        ''' real date is wrapped.
        ''' </summary>
        Protected Function GetNullableDate(ByRef reader As IDataReader, index As Integer) As Nullable(Of DateTime)
            Try
                If reader.IsDBNull(index) Then
                    Return Nothing
                End If
                Return reader.GetDateTime(index)
            Catch ex As Exception
                Throw New Exception("A Data Error occurred on Column: " & reader.GetName(index), ex)
            End Try
        End Function
        ''' <summary>
        ''' These overloads take a raw value instead of a reader; the Visual Basic IsDBNull is true
        ''' only for DBNull.Value. Other values go through ToString, so 12 becomes "12".
        ''' </summary>
        Protected Function GetString(ByRef item As Object) As String
            Try
                If IsDBNull(item) Then
                    Return String.Empty
                End If
                Return item.ToString()
            Catch ex As Exception
                Throw New Exception("A Data Error occurred on item: " & item.ToString(), ex)
            End Try

        End Function
        ''' <summary>
        ''' CInt follows Visual Basic rules: "12" gives 12, and 2.5 rounds to even, giving 2. A
        ''' non-numeric string fails and is rethrown with the item's text.
        ''' </summary>
        Protected Function GetInt(ByRef item As Object) As Integer
            Try
                If IsDBNull(item) Then
                    Return 0
                End If
                Return CInt(item)
            Catch ex As Exception
                Throw New Exception("A Data Error occurred on item: " & item.ToString(), ex)
            End Try
        End Function
        ''' <summary>
        ''' CBool maps 0 to False, any other number to True, and also accepts the strings "True" and
        ''' "False"; DBNull gives False.
        ''' </summary>
        Protected Function GetBoolean(ByRef item As Object) As Boolean
            Try
                If IsDBNull(item) Then
                    Return False
                End If
                Return CBool(item)
            Catch ex As Exception
                Throw New Exception("A Data Error occurred on item: " & item.ToString(), ex)
            End Try
        End Function
        Protected Function GetEnum(Of T)(ByRef reader As IDataReader, index As Integer) As T
            ' Starts as "0" so that a NULL column parses to the enum's zero value.
            Dim result As String = "0"
            Try
                If Not reader.IsDBNull(index) Then
                    ' The raw value is turned into text, so both a stored number and a stored
                    ' member name work: 3 becomes "3" and parses to the member with value 3, while
                    ' "Active" parses by name.
                    result = reader.GetValue(index).ToString()
                End If
            Catch ex As Exception
                Throw New Exception("A Data Error occurred while converting " & reader.GetName(index), ex)
            End Try
            ' Parsing sits outside the Try, so an unknown name, or a T that is not an enum, throws
            ' Enum.Parse's own exception without the column name.
            Return CType(System.Enum.Parse(GetType(T), result), T)

        End Function

        Protected Function GetList(Of T)(query As String, objectCreator As GetObjectFromReader(Of T), _
                                         listOfParameters As List(Of IDbDataParameter)) As IEnumerable(Of T)
            ' The list overloads differ only in how they package parameters and whether a mapper
            ' is given; all of them call getListOfItems.
            Return getListOfItems(Of T)(query, objectCreator, listOfParameters)

        End Function

        Protected Function GetList(Of T)(query As String, objectCreator As GetObjectFromReader(Of T)) As List(Of T)
            Return getListOfItems(Of T)(query, objectCreator, Nothing)
        End Function

        ''' <summary>
        ''' A single parameter is wrapped in a one-element list.
        ''' </summary>
        Protected Function GetList(Of T)(query As String, objectCreator As GetObjectFromReader(Of T), _
                                         parameter As IDbDataParameter) As IEnumerable(Of T)
            Dim listOfParameters = New List(Of IDbDataParameter)
            listOfParameters.Add(parameter)
            Return getListOfItems(Of T)(query, objectCreator, listOfParameters)
        End Function

        Protected Function GetList(Of T)(query As String) As System.Collections.Generic.IEnumerable(Of T)
            ' With no mapper, each row's first column is cast straight to T, which suits
            ' one-column queries such as a list of ids.
            Return getListOfItems(Of T)(query, Nothing, Nothing)
        End Function

        Private Function getListOfItems(Of T)(query As String, objectCreator As GetObjectFromReader(Of T), _
                                              listOfParameters As List(Of IDbDataParameter)) As IEnumerable(Of T)
            ' The List is fully built before the reader and connection close, so the result can be
            ' enumerated after this call returns; a query with no rows gives an empty list, not
            ' Nothing.
            Dim results = New List(Of T)

            Try
                Using conn = createBaseConnection()
                    Using command = createBaseCommand(query, listOfParameters, conn)
                        ' The connection is opened after the command is attached, and the Using
                        ' blocks dispose reader, command and connection in reverse order even when
                        ' a read throws.
                        conn.Open()
                        Using reader = command.ExecuteReader()
                            While reader.Read()
                                If objectCreator IsNot Nothing Then
                                    results.Add(objectCreator(reader))
                                Else
                                    ' NULL first-column values are skipped rather than cast, so
                                    ' the list can hold fewer items than there were rows: rows 5,
                                    ' NULL and 7 give the two items 5 and 7.
                                    If Not IsDBNull(reader(0)) Then
                                        results.Add(CType(reader(0), T))
                                    End If
                                End If
                            End While
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                recordDataError(ex)
                Throw
            End Try

            Return results

        End Function
        Protected Function GetSingleItemQuery(Of T)(query As String, objectCreator As GetObjectFromReader(Of T),
                                                 ByVal parameters As List(Of IDbDataParameter)) As T
            Return getSingleRowQuery(Of T)(query, objectCreator, parameters)
        End Function

        Protected Function GetSingleItemQuery(Of T)(query As String, objectCreator As GetObjectFromReader(Of T), _
                                                    parameter As IDbDataParameter) As T
            Dim listOfParameters = New List(Of IDbDataParameter)
            listOfParameters.Add(parameter)
            Return getSingleRowQuery(Of T)(query, objectCreator, listOfParameters)
        End Function

        Protected Function GetSingleItemQuery(Of T)(query As String, objectCreator As GetObjectFromReader(Of T)) As T
            Return getSingleRowQuery(Of T)(query, objectCreator, Nothing)
        End Function

        Protected Function GetSingleItemQuery(Of T)(query As String, parameter As IDbDataParameter) As T
            Dim listOfParameters = New List(Of IDbDataParameter)
            listOfParameters.Add(parameter)
            Return getSingleRowQuery(Of T)(query, Nothing, listOfParameters)
        End Function

        Protected Function GetSingleItemQuery(Of T)(query As String, ByVal parameters As List(Of IDbDataParameter)) As T
            Return getSingleRowQuery(Of T)(query, Nothing, parameters)
        End Function

        Protected Function GetSingleItemQuery(Of T)(query As String) As T
            Return getSingleRowQuery(Of T)(query, Nothing, Nothing)
        End Function

        Private Function getSingleRowQuery(Of T)(query As String, objectCreator As GetObjectFromReader(Of T), _
                                                 listOfParameters As List(Of IDbDataParameter)) As T
            ' Stays at T's default when no row comes back, so an empty result returns Nothing for
            ' reference types and 0 for Integer instead of raising an error.
            Dim result As T
            Try
                Using conn = createBaseConnection()
                    Using command = createBaseCommand(query, listOfParameters, conn)
                        conn.Open()
                        Using reader = command.ExecuteReader()
                            ' Only the first row is read and any further rows are ignored, so the
                            ' query's ordering decides which row is returned.
                            If reader.Read() Then
                                If objectCreator IsNot Nothing Then
                                    result = objectCreator(reader)
                                Else
                                    result = CType(reader.GetValue(0), T)
                                End If
                            End If

                        End Using
                    End Using
                End Using
            Catch ex As Exception
                recordDataError(ex)
                Throw
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Takes no parameters and returns the DataTable typed as Object, so callers cast it back
        ''' before use.
        ''' </summary>
        Protected Function GetDataTable(query As String) As Object
            Return getSingleDataTable(query, Nothing)
        End Function

        Private Function getSingleDataTable(query As String, listOfParameters As List(Of IDbDataParameter)) As DataTable
            Dim dt As New DataTable
            Try
                Using conn = createBaseConnection()
                    Using adapter As DbDataAdapter = createBaseAdapter(query)
                        conn.Open()
                        ' Fill loads every row and the result's column schema into dt.
                        adapter.Fill(dt)
                    End Using
                End Using
            Catch ex As Exception
                recordDataError(ex)
                Throw
            End Try
            Return dt
        End Function
        ''' <summary>
        ''' The scalar overloads share executeScalar and cast its Object result to T.
        ''' </summary>
        Protected Function GetScalarItemQuery(Of T)(query As String) As T
            Return CType(executeScalar(query, Nothing), T)
        End Function
        Protected Function GetScalarItemQuery(Of T)(query As String, parameter As IDbDataParameter) As T
            Dim listOfParameters = New List(Of IDbDataParameter)
            listOfParameters.Add(parameter)
            Return CType(executeScalar(query, listOfParameters), T)
        End Function
        Protected Function GetScalarItemQuery(Of T)(query As String, listOfParameters As List(Of IDbDataParameter)) As T
            Return CType(executeScalar(query, listOfParameters), T)
        End Function

        Private Function executeScalar(query As String, listOfParameters As List(Of IDbDataParameter)) As Object
            Dim result As Object = Nothing
            Try
                Using conn = createBaseConnection()
                    Using command = createBaseCommand(query, listOfParameters, conn)
                        conn.Open()
                        ' ExecuteScalar returns the first column of the first row: Nothing when
                        ' the query returns no rows, and DBNull.Value when that cell is NULL.
                        result = command.ExecuteScalar()
                    End Using
                End Using
            Catch ex As Exception
                recordDataError(ex)
                Throw
            End Try
            Return result
        End Function
        ''' <summary>
        ''' Runs through ExecuteScalar, so the value returned is whatever the statement selects
        ''' first. An insert that must report a new key has to select it in the same batch;
        ''' otherwise the cast receives Nothing.
        ''' </summary>
        Protected Function Insert(Of T)(query As String, listOfParameters As List(Of IDbDataParameter)) As T
            Try
                Using conn = createBaseConnection()
                    Using command = createBaseCommand(query, listOfParameters, conn)
                        conn.Open()
                        ' Returning from inside the Using blocks still disposes the command and
                        ' the connection.
                        Return CType(command.ExecuteScalar(), T)
                    End Using
                End Using
            Catch ex As Exception
                recordDataError(ex)
                Throw
            End Try
        End Function

        ''' <summary>
        ''' The affected-row count from ExecuteNonQuery is discarded, so a WHERE clause that matches
        ''' nothing completes without any signal.
        ''' </summary>
        Protected Sub Update(query As String, listOfParameters As List(Of IDbDataParameter))
            Try
                Using conn = createBaseConnection()
                    Using command = createBaseCommand(query, listOfParameters, conn)
                        conn.Open()
                        command.ExecuteNonQuery()
                    End Using
                End Using
            Catch ex As Exception
                recordDataError(ex)
                Throw
            End Try
        End Sub
        ''' <summary>
        ''' Behaves exactly like Update; a delete that matches no rows is likewise silent.
        ''' </summary>
        Protected Sub Delete(query As String, listOfParameters As List(Of IDbDataParameter))
            Try
                Using conn = createBaseConnection()
                    Using command = createBaseCommand(query, listOfParameters, conn)
                        conn.Open()
                        command.ExecuteNonQuery()
                    End Using
                End Using
            Catch ex As Exception
                recordDataError(ex)
                Throw
            End Try
        End Sub
    End Class
End Namespace
