Option Compare Text
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
''' <summary>
''' Groups database helpers for two providers: CE holds the SQL Server Compact versions and SQL
''' holds the SqlClient versions. Each provider has DBExe, whose connection belongs to an instance,
''' and DBFunc, whose connection is Shared. Every helper runs on whatever connection its class
''' holds, so a connection must be opened first.
''' </summary>
Public Class DB
    ''' <summary>
    ''' Reads and writes the AppDomain "DataDirectory" slot. ADO.NET substitutes that slot for the
    ''' |DataDirectory| token in connection strings, so setting this before opening a connection
    ''' decides which folder a relative database path resolves to.
    ''' </summary>
    Public Shared Property DataDir() As String
        Get
            ' GetData returns Object; the property converts it to String when it returns, so an
            ' unset slot comes back as Nothing.
            Return AppDomain.CurrentDomain.GetData("DataDirectory")
        End Get
        Set(ByVal value As String)
            AppDomain.CurrentDomain.SetData("DataDirectory", value)
        End Set
    End Property
    ''' <summary>
    ''' Builds one equality condition for a WHERE clause. Prefix is inserted exactly as given,
    ''' without brackets, so callers may pass a bare column name, a bracketed name or an expression.
    ''' Only the value is quoted.
    ''' </summary>
    Public Shared Function ValidSelectStatement(ByVal Prefix As String, ByVal QueryToCheck As String) As String
        ' Any runtime error inside the function is skipped, so it always returns a string to the
        ' caller and never raises.
        On Error Resume Next
        ' InStr returns 0 when QueryToCheck is Nothing, so a null value skips Replace and never
        ' dereferences Nothing. Each single quote is doubled so it stays inside the SQL string
        ' literal.
        If InStr(QueryToCheck, "'") > 0 Then
            QueryToCheck = QueryToCheck.Replace("'", "''")
        End If
        ' Example: Prefix "Name", value "O'Brien" gives Name = 'O''Brien'. A Nothing value joins
        ' as an empty string and gives Name = ''.
        ValidSelectStatement = Prefix & " = " & "'" & QueryToCheck & "'"
    End Function

    ''' <summary>
    ''' Helpers for SQL Server Compact, built on SqlCeConnection and SqlCeCommand.
    ''' </summary>
    Public Class CE
        ''' <summary>
        ''' Helpers bound to one SqlCeConnection per instance. Open it with OpenMyConnection or
        ''' OpenMyConnectionOnDemand before calling the delete or update methods. Only the second
        ''' DeleteTable overload opens and closes the connection itself.
        ''' </summary>
        Public Class DBExe
            ''' <summary>
            ''' Each DBExe instance owns its own connection, so two instances can point at different
            ''' databases at the same time.
            ''' </summary>
            Public MyConnection As New SqlCeConnection
            ''' <summary>
            ''' Returns True when Open succeeds. On any exception it raises the General/ErrorStop
            ''' event with the exception message and returns False. An exception thrown because the
            ''' connection is already open also counts as a failure here; OpenMyConnectionOnDemand
            ''' checks the state first instead.
            ''' </summary>
            Public Function OpenMyConnection(ByVal MyConnectionString As String) As Boolean
                Try
                    MyConnection.ConnectionString = MyConnectionString
                    MyConnection.Open()
                Catch ex As Exception
                    OpenMyConnection = True
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                ' The function's value starts as False, the VB default for Boolean. The Catch sets
                ' it to True and this line inverts it, so success gives True and failure gives
                ' False.
                OpenMyConnection = Not OpenMyConnection
            End Function
            ''' <summary>
            ''' Opens the connection only if it is not already open, and keeps the existing
            ''' connection string when it is. Returns True if the connection is usable afterwards
            ''' and False after raising the error event.
            ''' </summary>
            Public Function OpenMyConnectionOnDemand(ByVal MyConnectionString As String) As Boolean
                Try
                    ' Exit Try jumps past the Catch to the inversion below, so an already-open
                    ' connection returns True without touching the connection string.
                    If MyConnection.State = ConnectionState.Open Then
                        Exit Try
                    ElseIf Not MyConnection.State = ConnectionState.Open Then
                        MyConnection.ConnectionString = MyConnectionString
                        MyConnection.Open()
                    End If
                Catch ex As Exception
                    OpenMyConnectionOnDemand = True
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                OpenMyConnectionOnDemand = Not OpenMyConnectionOnDemand
            End Function
            ''' <summary>
            ''' Errors from Close are ignored because of On Error Resume Next. The return value is
            ''' always False, whether or not the close worked.
            ''' </summary>
            Public Function CloseMyConnection() As Boolean
                On Error Resume Next
                MyConnection.Close()
                CloseMyConnection = False
            End Function
            ''' <summary>
            ''' Removes every row of TableName on the current connection, which must already be
            ''' open. Returns True on success. On failure it raises the error event with the table
            ''' name and returns False. The Boolean second argument is what selects this overload
            ''' over the connection-string one.
            ''' </summary>
            Public Function DeleteTable(ByVal TableName As String, ByVal UseOpenedConnection As Boolean) As Boolean
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    ' With no WHERE clause every row is deleted, but the table itself remains. The
                    ' name is wrapped in square brackets, so it must not already include them.
                    MySQLCommand.CommandText = "DELETE FROM [" & TableName & "]"
                    MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    DeleteTable = True
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, SI(2) & " " & TableName, ex.Message)
                End Try
                MySQLCommand.Dispose()
                DeleteTable = Not DeleteTable
            End Function
            ''' <summary>
            ''' Opens the connection with MyConnectionString only if it is Closed, runs the Boolean
            ''' overload, and then always closes the connection, including one that was already open
            ''' before the call.
            ''' </summary>
            Public Function DeleteTable(ByVal TableName As String, ByVal MyConnectionString As String) As Boolean
                Try
                    ' Only a Closed state triggers opening; any other state leaves the connection
                    ' string unchanged.
                    If MyConnection.State = ConnectionState.Closed Then
                        MyConnection.ConnectionString = MyConnectionString
                        MyConnection.Open()
                    End If
                    ' Passing True selects the Boolean overload. A success (True) is inverted to
                    ' False here and back to True by the final inversion. A failure (False)
                    ' becomes True and then False.
                    DeleteTable = Not DeleteTable(TableName, True)
                Catch ex As Exception
                    DeleteTable = True
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, SI(2) & " " & TableName, ex.Message)
                End Try
                ' Runs after the Try block on both success and failure, so later calls on this
                ' instance must reopen the connection.
                MyConnection.Close()
                DeleteTable = Not DeleteTable
            End Function
            ''' <summary>
            ''' Deletes the rows where KolumnName equals QueryToDel, compared as a quoted string
            ''' literal built by ValidSelectStatement. Returns the number of rows deleted, or -1
            ''' after raising the error event.
            ''' </summary>
            Public Function DeleteFromTable(ByVal TableName As String, ByVal KolumnName As String, ByVal QueryToDel As String) As Integer
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    Dim ValidSelect As String = ValidSelectStatement(KolumnName, QueryToDel)
                    MySQLCommand.CommandText = "DELETE FROM [" & TableName & "] Where " & ValidSelect
                    DeleteFromTable = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    DeleteFromTable = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, SI(2) & " " & TableName, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Deletes the rows whose KolumnName matches any of the caret-separated values in
            ''' MultipleIds. Each value is bound as a string parameter instead of being written into
            ''' the SQL text. Returns the number of rows deleted, or -1 on failure.
            ''' </summary>
            Public Function DeleteFromTableMultiple(ByVal TableName As String, ByVal KolumnName As String, ByVal MultipleIds As String) As Integer
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text

                    ' Example: "5^^7" splits into "5", "" and "7". The empty middle piece is
                    ' skipped below.
                    Dim ArrID As String() = Split(MultipleIds, "^")
                    Dim query As String = ""
                    For i As Integer = 0 To ArrID.Length - 1
                        ' Only non-empty pieces become conditions. Each parameter keeps its
                        ' original index, so the names can have gaps, such as @Id0 and @Id2.
                        If ArrID(i) > "" Then
                            ' Every condition ends with " OR ", a four-character joiner that the
                            ' line after the loop removes.
                            query = query & KolumnName & "= @Id" & i & " OR "
                            MySQLCommand.Parameters.AddWithValue("@Id" & i, ArrID(i))
                        End If

                    Next

                    ' Strips the trailing " OR ". Example: "Id= @Id0 OR Id= @Id2 OR " becomes "Id=
                    ' @Id0 OR Id= @Id2". If every piece was empty, the query is empty and Mid gets
                    ' a negative length and throws, so the Catch returns -1.
                    query = Trim(Mid(query, 1, query.Length - 4))

                    ' The table name is bracketed, but KolumnName goes into the text as given.
                    MySQLCommand.CommandText = "DELETE FROM [" & TableName & "] Where " & query
                    DeleteFromTableMultiple = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    DeleteFromTableMultiple = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, SI(2) & " " & TableName, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function

            ''' <summary>
            ''' Deletes the rows where both column conditions hold, joined with AND. Both values are
            ''' quoted by ValidSelectStatement. Returns the number of rows deleted, or -1 after
            ''' raising the error event.
            ''' </summary>
            Public Function DeleteFromTableTwo(ByVal TableName As String, _
                            ByVal KolumnName1 As String, ByVal QueryToDel1 As String, ByVal KolumnName2 As String, ByVal QueryToDel2 As String) As Integer
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text

                    Dim ValidSelect As String = ValidSelectStatement(KolumnName1, QueryToDel1)
                    Dim ValidSelect1 As String = ValidSelectStatement(KolumnName2, QueryToDel2)
                    MySQLCommand.CommandText = "DELETE FROM [" & TableName & "] Where " & ValidSelect & " AND " & _
                                                ValidSelect1
                    DeleteFromTableTwo = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    DeleteFromTableTwo = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, SI(2) & " " & TableName, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Same as DeleteFromTableTwo, but with three equality conditions joined by AND.
            ''' </summary>
            Public Function DeleteFromTableThree(ByVal TableName As String, _
                            ByVal KolumnName1 As String, ByVal QueryToDel1 As String, ByVal KolumnName2 As String, _
                            ByVal QueryToDel2 As String, ByVal KolumnName3 As String, ByVal QueryToDel3 As String) As Integer
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text

                    Dim ValidSelect As String = ValidSelectStatement(KolumnName1, QueryToDel1)
                    Dim ValidSelect1 As String = ValidSelectStatement(KolumnName2, QueryToDel2)
                    Dim ValidSelect2 As String = ValidSelectStatement(KolumnName3, QueryToDel3)
                    MySQLCommand.CommandText = "DELETE FROM [" & TableName & "] Where " & ValidSelect & " AND " & _
                                                ValidSelect1 & " AND " & ValidSelect2
                    DeleteFromTableThree = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    DeleteFromTableThree = -1
                    ' Unlike the other CE delete methods, this failure path raises the event with
                    ' ConnectionTypes.ErrorExc instead of ErrorStop.
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorExc, SI(2) & " " & TableName, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Sets one column to a string value on the rows matching one equality condition. The
            ''' new value is written into the SQL text as a quoted literal. Returns the number of
            ''' rows updated, or -1 after raising the Media/ErrorExc event.
            ''' </summary>
            Public Function UpdateDataDB(ByVal tablica As String, _
                           ByVal kolumn As String, ByVal dane As String, _
                            ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text

                    ' Doubles single quotes so the value stays inside the '...' literal. Example:
                    ' dane "it's" is written as 'it''s'. A Nothing dane skips this step and is
                    ' written as ''.
                    If InStr(dane, "'") > 0 Then
                        dane = dane.Replace("'", "''")
                    End If
                    ' Table and column names are both bracketed. The WHERE part is built by
                    ' ValidSelectStatement, which doubles the quotes of its own value.
                    MySQLCommand.CommandText = "UPDATE [" & tablica & "] SET [" & kolumn & "] = '" & dane & "' WHERE " & _
                    ValidSelectStatement(wherekolumn, existdanetocheck)
                    UpdateDataDB = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDB = -1
                    RaiseMyEvent(Messkeys.Media, ConnectionTypes.ErrorExc, 81, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
        End Class
        ''' <summary>
        ''' Shared SQL Server Compact helpers that all callers in the process reach through one
        ''' connection. Open it once with OpenMyConnection or OpenMyConnectionOnDemand before
        ''' calling RowsCount or any update method.
        ''' </summary>
        Public Class DBFunc
            ''' <summary>
            ''' Shared by every caller in the AppDomain. Closing it through CloseMyConnection
            ''' affects every method in DBFunc.
            ''' </summary>
            Public Shared MyConnection As New SqlCeConnection
            ''' <summary>
            ''' Assigns the connection string and opens the shared connection. Returns True on
            ''' success; on any exception it returns False after raising the General/ErrorStop
            ''' event. It uses the same False-by-default and invert pattern as the DBExe version.
            ''' </summary>
            Public Shared Function OpenMyConnection(ByVal MyConnectionString As String) As Boolean
                Try
                    MyConnection.ConnectionString = MyConnectionString
                    MyConnection.Open()
                Catch ex As Exception
                    OpenMyConnection = True
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                OpenMyConnection = Not OpenMyConnection
            End Function
            ''' <summary>
            ''' Closes the shared connection and ignores any error. The return value is always
            ''' False.
            ''' </summary>
            Public Shared Function CloseMyConnection() As Boolean
                On Error Resume Next
                MyConnection.Close()
                CloseMyConnection = False
            End Function
            ''' <summary>
            ''' Leaves an already-open shared connection untouched and returns True. Otherwise it
            ''' sets the connection string, opens the connection, and returns True, or returns False
            ''' after raising the error event.
            ''' </summary>
            Public Shared Function OpenMyConnectionOnDemand(ByVal MyConnectionString As String) As Boolean
                Try
                    If MyConnection.State = ConnectionState.Open Then
                        Exit Try
                    ElseIf Not MyConnection.State = ConnectionState.Open Then
                        MyConnection.ConnectionString = MyConnectionString
                        MyConnection.Open()
                    End If
                Catch ex As Exception
                    OpenMyConnectionOnDemand = True
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                OpenMyConnectionOnDemand = Not OpenMyConnectionOnDemand
            End Function

            ''' <summary>
            ''' Returns the number of rows in the table from SELECT count(*), or -1 after raising
            ''' the Media/ErrorExc event. An empty table returns 0, so -1 is the only failure value.
            ''' </summary>
            Public Shared Function RowsCount(ByVal tablica As String) As Integer
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    MySQLCommand.CommandText = "SELECT count(*) from [" & tablica & "]"
                    ' ExecuteScalar returns the single count as an Object, and CInt converts it to
                    ' an Integer.
                    RowsCount = CInt(MySQLCommand.ExecuteScalar())
                Catch ex As Exception
                    RowsCount = -1
                    RaiseMyEvent(Messkeys.Media, ConnectionTypes.ErrorExc, 81, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Counts the rows where column "where" equals the quoted value "what". Returns the
            ''' count, or -1 on failure. Example: where "City", what "Oslo" produces WHERE (City =
            ''' 'Oslo').
            ''' </summary>
            Public Shared Function RowsCountFrom(ByVal tablica As String, ByVal where As String, ByVal what As String) As Integer
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    ' The condition is wrapped in parentheses; Exp1 only names the count column,
                    ' and only the scalar value is read.
                    MySQLCommand.CommandText = "SELECT count(*) AS Exp1 " & _
                    "FROM [" & tablica & "] WHERE (" & ValidSelectStatement(where, what) & ")"
                    RowsCountFrom = CInt(MySQLCommand.ExecuteScalar())
                Catch ex As Exception
                    RowsCountFrom = -1
                    RaiseMyEvent(Messkeys.Media, ConnectionTypes.ErrorExc, 81, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Sets one string column on the rows matching two AND-joined equality conditions. It
            ''' quotes the new value the same way UpdateDataDB does. Returns the number of rows
            ''' updated, or -1 on failure.
            ''' </summary>
            Public Shared Function UpdateDataDBTwo(ByVal tablica As String, _
                            ByVal kolumn As String, ByVal dane As String, _
                            ByVal wherekolumn As String, ByVal existdanetocheck As String, _
                            ByVal wherekolumn2 As String, ByVal existdanetocheck2 As String) As Integer
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    If InStr(dane, "'") > 0 Then
                        dane = dane.Replace("'", "''")
                    End If
                    MySQLCommand.CommandText = "UPDATE [" & tablica & "] SET [" & kolumn & "] = '" & dane & _
                    "' WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck) & " AND " & _
                    ValidSelectStatement(wherekolumn2, existdanetocheck2)
                    UpdateDataDBTwo = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBTwo = -1
                    RaiseMyEvent(Messkeys.Media, ConnectionTypes.ErrorExc, 81, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Shared counterpart of DBExe.UpdateDataDB: one column is set to a quoted string
            ''' literal where one equality condition holds. Returns the number of rows updated, or
            ''' -1 after raising the Media/ErrorExc event.
            ''' </summary>
            Public Shared Function UpdateDataDB(ByVal tablica As String, _
                                ByVal kolumn As String, ByVal dane As String, _
                                 ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    If InStr(dane, "'") > 0 Then
                        dane = dane.Replace("'", "''")
                    End If
                    MySQLCommand.CommandText = "UPDATE [" & tablica & "] SET [" & kolumn & "] = '" & dane & "' WHERE " & _
                    ValidSelectStatement(wherekolumn, existdanetocheck)
                    UpdateDataDB = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDB = -1
                    RaiseMyEvent(Messkeys.Media, ConnectionTypes.ErrorExc, 81, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            Public Shared Function UpdateDataDBObject(ByVal tablica As String, _
                           ByVal kolumn As String, ByVal dane As Date, _
                          ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    ' In the CE overloads the table name goes into the text without brackets, so
                    ' it must be valid unquoted or the caller must add the brackets. The column
                    ' name is still bracketed.
                    MySQLCommand.CommandText = "UPDATE " & tablica & " SET [" & kolumn & _
                            "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck)

                    ' The parameter is declared as DateTime before its value is set; the WHERE
                    ' value is still a quoted literal from ValidSelectStatement.
                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.DateTime)
                    MySQLCommand.Parameters("@Dane").Value = dane
                    UpdateDataDBObject = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBObject = -1
                    RaiseMyEvent(Messkeys.Media, ConnectionTypes.ErrorExc, 81, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Boolean value bound as a Bit parameter. Returns the number of rows updated, or -1 on
            ''' failure.
            ''' </summary>
            Public Shared Function UpdateDataDBObject(ByVal tablica As String, _
                          ByVal kolumn As String, ByVal dane As Boolean, _
                          ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    MySQLCommand.CommandText = "UPDATE " & tablica & " SET [" & kolumn & _
                            "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck)
                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.Bit)
                    MySQLCommand.Parameters("@Dane").Value = dane
                    UpdateDataDBObject = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBObject = -1
                    RaiseMyEvent(Messkeys.Media, ConnectionTypes.ErrorExc, 81, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Short value bound as a SmallInt parameter. Returns the number of rows updated, or -1
            ''' on failure.
            ''' </summary>
            Public Shared Function UpdateDataDBObject(ByVal tablica As String, _
                                   ByVal kolumn As String, ByVal dane As Short, _
                                   ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    MySQLCommand.CommandText = "UPDATE " & tablica & " SET [" & kolumn & _
                            "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck)
                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.SmallInt)
                    MySQLCommand.Parameters("@Dane").Value = dane
                    UpdateDataDBObject = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBObject = -1
                    RaiseMyEvent(Messkeys.Media, ConnectionTypes.ErrorExc, 81, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Byte value bound as a TinyInt parameter, so callers must pass a Byte-typed value to
            ''' reach this overload.
            ''' </summary>
            Public Shared Function UpdateDataDBObject(ByVal tablica As String, _
                          ByVal kolumn As String, ByVal dane As Byte, _
                          ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    MySQLCommand.CommandText = "UPDATE " & tablica & " SET [" & kolumn & _
                            "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck)
                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.TinyInt)
                    MySQLCommand.Parameters("@Dane").Value = dane
                    UpdateDataDBObject = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBObject = -1
                    RaiseMyEvent(Messkeys.Media, ConnectionTypes.ErrorExc, 81, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Integer value bound as an Int parameter; plain integer literals resolve to this
            ''' overload.
            ''' </summary>
            Public Shared Function UpdateDataDBObject(ByVal tablica As String, _
                                 ByVal kolumn As String, ByVal dane As Integer, _
                                 ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    MySQLCommand.CommandText = "UPDATE " & tablica & " SET [" & kolumn & _
                            "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck)
                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.Int)
                    MySQLCommand.Parameters("@Dane").Value = dane
                    UpdateDataDBObject = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBObject = -1
                    RaiseMyEvent(Messkeys.Media, ConnectionTypes.ErrorExc, 81, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Decimal values are bound with SqlDbType.Money, not Decimal, so the target column has
            ''' to accept that type.
            ''' </summary>
            Public Shared Function UpdateDataDBObject(ByVal tablica As String, _
                                ByVal kolumn As String, ByVal dane As Decimal, _
                                ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    MySQLCommand.CommandText = "UPDATE " & tablica & " SET [" & kolumn & _
                            "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck)
                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.Money)
                    MySQLCommand.Parameters("@Dane").Value = dane
                    UpdateDataDBObject = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBObject = -1
                    RaiseMyEvent(Messkeys.Media, ConnectionTypes.ErrorExc, 81, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function


            ''' <summary>
            ''' Long value bound as a BigInt parameter. Returns the number of rows updated, or -1 on
            ''' failure.
            ''' </summary>
            Public Shared Function UpdateDataDBObject(ByVal tablica As String, _
                           ByVal kolumn As String, ByVal dane As Long, _
                           ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    MySQLCommand.CommandText = "UPDATE " & tablica & " SET [" & kolumn & _
                            "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck)
                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.BigInt)
                    MySQLCommand.Parameters("@Dane").Value = dane
                    UpdateDataDBObject = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBObject = -1
                    RaiseMyEvent(Messkeys.Media, ConnectionTypes.ErrorExc, 81, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Byte array bound as VarBinary. UpdateDataDBImages takes the same arguments but binds
            ''' them as the Image type.
            ''' </summary>
            Public Shared Function UpdateDataDBObject(ByVal tablica As String, _
                           ByVal kolumn As String, ByVal dane As Byte(), _
                           ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    MySQLCommand.CommandText = "UPDATE " & tablica & " SET [" & kolumn & _
                                "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck)
                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.VarBinary)
                    MySQLCommand.Parameters("@Dane").Value = dane
                    UpdateDataDBObject = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBObject = -1
                    RaiseMyEvent(Messkeys.Media, ConnectionTypes.ErrorExc, 81, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Writes a byte array into the column as an Image parameter. Because its signature
            ''' matches the Byte() overload of UpdateDataDBObject, the parameter type is chosen by
            ''' the method name rather than by overload resolution.
            ''' </summary>
            Public Shared Function UpdateDataDBImages(ByVal tablica As String, _
                           ByVal kolumn As String, ByVal Images As Byte(), _
                           ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlCeCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    MySQLCommand.CommandText = "UPDATE " & tablica & " SET [" & kolumn & _
                               "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck)
                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.Image)
                    MySQLCommand.Parameters("@Dane").Value = Images
                    UpdateDataDBImages = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBImages = -1
                    RaiseMyEvent(Messkeys.Media, ConnectionTypes.ErrorExc, 81, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
        End Class
    End Class
    ''' <summary>
    ''' Helpers for SQL Server through SqlClient, mirroring the CE set. DBExe adds InsertToDB, and
    ''' DBFunc adds reader-based selects and several multi-column updates.
    ''' </summary>
    Public Class SQL
        ''' <summary>
        ''' Instance helpers on one SqlConnection per object. Except for the connection-string
        ''' overload of DeleteTable, every method expects the connection to be open already.
        ''' </summary>
        Public Class DBExe
            ''' <summary>
            ''' Owned by this DBExe instance and kept after each call until CloseMyConnection or the
            ''' connection-string DeleteTable closes it.
            ''' </summary>
            Public MyConnection As New SqlClient.SqlConnection
            ''' <summary>
            ''' Returns True when Open succeeds. If Open throws while the connection is already
            ''' open, the function exits early with True and raises no event. Any other failure
            ''' raises the General/ErrorStop event and returns False.
            ''' </summary>
            Public Function OpenMyConnection(ByVal MyConnectionString As String) As Boolean
                Try
                    MyConnection.ConnectionString = MyConnectionString
                    MyConnection.Open()
                Catch ex As Exception
                    ' Checking the state inside the Catch tells an already-open connection apart
                    ' from a real failure to connect.
                    If MyConnection.State = ConnectionState.Open Then
                        OpenMyConnection = True
                        Exit Function
                    Else
                        OpenMyConnection = True
                        RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                    End If
                End Try
                ' Only the success path and the real-failure path reach this line: False becomes
                ' True on success, and True becomes False after a failure.
                OpenMyConnection = Not OpenMyConnection
            End Function
            ''' <summary>
            ''' Closes the connection and swallows any error; the return value is always False.
            ''' </summary>
            Public Function CloseMyConnection() As Boolean
                On Error Resume Next
                MyConnection.Close()
                CloseMyConnection = False
            End Function
            ''' <summary>
            ''' Opens the connection only when it is not already open. Returns True when the
            ''' connection is usable afterwards, or False after raising the error event.
            ''' </summary>
            Public Function OpenMyConnectionOnDemand(ByVal MyConnectionString As String) As Boolean
                Try
                    If MyConnection.State = ConnectionState.Open Then
                        Exit Try
                    ElseIf Not MyConnection.State = ConnectionState.Open Then
                        MyConnection.ConnectionString = MyConnectionString
                        MyConnection.Open()
                    End If
                Catch ex As Exception
                    OpenMyConnectionOnDemand = True
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                OpenMyConnectionOnDemand = Not OpenMyConnectionOnDemand
            End Function
            ''' <summary>
            ''' Deletes every row of the bracketed table on the already-open connection. Returns
            ''' True on success, or False after raising the General/ErrorStop event. The Boolean
            ''' argument only selects this overload.
            ''' </summary>
            Public Function DeleteTable(ByVal TableName As String, ByVal UseOpenedConnection As Boolean) As Boolean
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    MySQLCommand.CommandText = "DELETE FROM [" & TableName & "]"
                    MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    DeleteTable = True
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
                DeleteTable = Not DeleteTable
            End Function
            ''' <summary>
            ''' Opens the connection if it is Closed, deletes every row through the Boolean
            ''' overload, then closes the connection no matter how it was found. Returns True only
            ''' if the delete succeeded.
            ''' </summary>
            Public Function DeleteTable(ByVal TableName As String, ByVal MyConnectionString As String) As Boolean
                Try
                    If MyConnection.State = ConnectionState.Closed Then
                        MyConnection.ConnectionString = MyConnectionString
                        MyConnection.Open()
                    End If
                    ' The inner True or False is inverted twice: here, and again at the end. A
                    ' successful delete therefore returns True.
                    DeleteTable = Not DeleteTable(TableName, True)
                Catch ex As Exception
                    DeleteTable = True
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                ' Runs on both success and failure, so later calls on this instance have to reopen
                ' the connection.
                MyConnection.Close()
                DeleteTable = Not DeleteTable
            End Function
            ''' <summary>
            ''' Deletes the rows where KolumnName equals the quoted QueryToDel. Returns the number
            ''' of rows affected, or -1 after raising the error event.
            ''' </summary>
            Public Function DeleteFromTable(ByVal TableName As String, ByVal KolumnName As String, _
                                            ByVal QueryToDel As String) As Integer
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    Dim ValidSelect As String = ValidSelectStatement(KolumnName, QueryToDel)
                    MySQLCommand.CommandText = "DELETE FROM [" & TableName & "] Where " & ValidSelect
                    DeleteFromTable = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    DeleteFromTable = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function

            ''' <summary>
            ''' Deletes the rows matching two equality conditions joined with AND. Returns the
            ''' number of rows deleted, or -1 on failure.
            ''' </summary>
            Public Function DeleteFromTableTwo(ByVal TableName As String, _
                            ByVal KolumnName1 As String, ByVal QueryToDel1 As String, ByVal KolumnName2 As String, ByVal QueryToDel2 As String) As Integer
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    Dim ValidSelect As String = ValidSelectStatement(KolumnName1, QueryToDel1)
                    Dim ValidSelect1 As String = ValidSelectStatement(KolumnName2, QueryToDel2)
                    MySQLCommand.CommandText = "DELETE FROM [" & TableName & "] Where " & ValidSelect & " AND " & _
                                                ValidSelect1
                    DeleteFromTableTwo = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    DeleteFromTableTwo = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Deletes the rows matching three AND-joined equality conditions. Unlike the CE
            ''' version, a failure raises the event with ErrorStop.
            ''' </summary>
            Public Function DeleteFromTableThree(ByVal TableName As String, _
                            ByVal KolumnName1 As String, ByVal QueryToDel1 As String, ByVal KolumnName2 As String, _
                            ByVal QueryToDel2 As String, ByVal KolumnName3 As String, ByVal QueryToDel3 As String) As Integer
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    Dim ValidSelect As String = ValidSelectStatement(KolumnName1, QueryToDel1)
                    Dim ValidSelect1 As String = ValidSelectStatement(KolumnName2, QueryToDel2)
                    Dim ValidSelect2 As String = ValidSelectStatement(KolumnName3, QueryToDel3)
                    MySQLCommand.CommandText = "DELETE FROM [" & TableName & "] Where " & ValidSelect & " AND " & _
                                                ValidSelect1 & " AND " & ValidSelect2
                    DeleteFromTableThree = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    DeleteFromTableThree = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Sets one column to a quoted string value where one equality condition holds; a
            ''' Nothing value is written as ''. Returns the number of rows updated, or -1 after
            ''' raising the General/ErrorStop event.
            ''' </summary>
            Public Function UpdateDataDB(ByVal tablica As String, _
                           ByVal kolumn As String, ByVal dane As String, _
                           ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text

                    If InStr(dane, "'") > 0 Then
                        dane = dane.Replace("'", "''")
                    End If
                    MySQLCommand.CommandText = "UPDATE [" & tablica & "] SET [" & kolumn & "] = '" & dane & "' WHERE " & _
                    ValidSelectStatement(wherekolumn, existdanetocheck)
                    UpdateDataDB = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDB = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Inserts one row built from two parallel lists: parametersNames supplies the column
            ''' and parameter names, and parametersData supplies the values at the same positions.
            ''' Returns the number of rows inserted, or 0 on failure, with the exception message
            ''' stored in ActionState.ReturnString2.
            ''' </summary>
            Public Function InsertToDB(ByVal tableName As String, _
                       ByVal parametersNames As ArrayList, ByVal parametersData As ArrayList) As Integer
                ' The result is set to 0 up front, so 0 is what comes back on failure, not -1 as
                ' in the other methods.
                InsertToDB = 0
                Try
                    Dim MySQLCommand As New SqlClient.SqlCommand
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    Dim SqlText As String = "INSERT INTO [" & tableName & "] ("
                    For indx As Integer = 0 To parametersNames.Count - 1
                        SqlText = SqlText & "[" & CStr(parametersNames.Item(indx)) & "],"
                    Next
                    ' Cuts the text just before the last comma, which drops the trailing one.
                    ' Example: INSERT INTO [T] ([a],[b], becomes INSERT INTO [T] ([a],[b]. With no
                    ' names, LastIndexOf returns -1 and Left throws, so the Catch path runs and
                    ' the method returns 0.
                    SqlText = Left(SqlText, SqlText.LastIndexOf(","))
                    SqlText = SqlText & ") VALUES ("
                    For indx As Integer = 0 To parametersNames.Count - 1
                        ' Each column gets a placeholder with the same name. Example: names a and
                        ' b give VALUES (@a,@b).
                        SqlText = SqlText & "@" & CStr(parametersNames.Item(indx)) & ","
                    Next
                    SqlText = Left(SqlText, SqlText.LastIndexOf(","))
                    MySQLCommand.CommandText = SqlText & ")"
                    ' Values are paired with names by index, so parametersData needs at least as
                    ' many items as parametersNames; any extra items are ignored. The parameter
                    ' name is passed as written in parametersNames.
                    For indx As Integer = 0 To parametersNames.Count - 1
                        MySQLCommand.Parameters.Add(New SqlClient.SqlParameter(CStr(parametersNames.Item(indx)), parametersData.Item(indx)))
                    Next
                    InsertToDB = MySQLCommand.ExecuteNonQuery()
                    MySQLCommand.Dispose()
                Catch ex As Exception
                    ' Besides raising the event, the failure message is saved in
                    ' ActionState.ReturnString2 for the caller to read.
                    ActionState.ReturnString2 = ex.Message
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
            End Function
        End Class
        ''' <summary>
        ''' Shared SqlClient helpers on one process-wide connection. SelectFromDB and
        ''' SelectFromDBTwo fill the shared ARGS list and return its count, so a result is only
        ''' valid until the next select call.
        ''' </summary>
        Public Class DBFunc
            ''' <summary>
            ''' One connection for the whole AppDomain, used by every DBFunc method.
            ''' </summary>
            Public Shared MyConnection As New SqlClient.SqlConnection
            ''' <summary>
            ''' Same result rules as the DBExe version: True on success or when Open throws on an
            ''' already-open connection, otherwise False after the error event.
            ''' </summary>
            Public Shared Function OpenMyConnection(ByVal MyConnectionString As String) As Boolean
                Try
                    MyConnection.ConnectionString = MyConnectionString
                    MyConnection.Open()
                Catch ex As Exception
                    ' An already-open connection counts as success and skips the error event.
                    If MyConnection.State = ConnectionState.Open Then
                        OpenMyConnection = True
                        Exit Function
                    Else
                        OpenMyConnection = True
                        RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                    End If
                End Try
                OpenMyConnection = Not OpenMyConnection
            End Function
            ''' <summary>
            ''' Closes the shared connection with errors ignored; the return value is always False.
            ''' </summary>
            Public Shared Function CloseMyConnection() As Boolean
                On Error Resume Next
                MyConnection.Close()
                CloseMyConnection = False
            End Function
            ''' <summary>
            ''' Leaves an open shared connection alone; otherwise it sets the string and opens.
            ''' Returns True when the connection is usable afterwards, or False after the error
            ''' event.
            ''' </summary>
            Public Shared Function OpenMyConnectionOnDemand(ByVal MyConnectionString As String) As Boolean
                Try
                    If MyConnection.State = ConnectionState.Open Then
                        Exit Try
                    ElseIf Not MyConnection.State = ConnectionState.Open Then
                        MyConnection.ConnectionString = MyConnectionString
                        MyConnection.Open()
                    End If
                Catch ex As Exception
                    OpenMyConnectionOnDemand = True
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                OpenMyConnectionOnDemand = Not OpenMyConnectionOnDemand
            End Function

            ''' <summary>
            ''' Returns SELECT count(*) for the bracketed table, or -1 after raising the
            ''' General/ErrorStop event.
            ''' </summary>
            Public Shared Function RowsCount(ByVal tablica As String) As Integer
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    MySQLCommand.CommandText = "SELECT count(*) from [" & tablica & "]"
                    RowsCount = CInt(MySQLCommand.ExecuteScalar())
                Catch ex As Exception
                    RowsCount = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Reads rows where column wherekolumnfrom compares to existdanetocheck using the
            ''' operator in Statement, "=" by default, and stores the trimmed values of
            ''' elementtoread in ARGS. Returns ARGS.Count, which is the number of rows stored.
            ''' </summary>
            Public Shared Function SelectFromDB(ByVal tablica As String, _
                           ByVal wherekolumnfrom As String, ByVal existdanetocheck As String, _
                           ByVal elementtoread As String, Optional ByVal Statement As String = "=") As Integer

                ' With On Error Resume Next, errors neither raise the event nor stop the method.
                ' Each failing statement is skipped, and the count reports whatever was added
                ' before the failure.
                On Error Resume Next
                ' ARGS is cleared first, so it holds only this call's rows, and any earlier
                ' results are lost.
                ARGS.Clear()
                Dim MySQLCommand As New SqlClient.SqlCommand
                MySQLCommand.Connection = MyConnection
                MySQLCommand.CommandType = CommandType.Text
                ' The column name and the operator are inserted as given, without brackets. Only
                ' the compared value is a parameter. Statement can therefore be another operator,
                ' such as LIKE or >, and it applies to the single @Value.
                MySQLCommand.CommandText = "SELECT * FROM [" & tablica & "] WHERE " & _
                 wherekolumnfrom & " " & Statement & " @Value"
                ' A Nothing value is bound as an empty string, so the query still has a value to
                ' compare against.
                MySQLCommand.Parameters.AddWithValue("@Value", If(existdanetocheck, ""))
                Dim drec As SqlClient.SqlDataReader = MySQLCommand.ExecuteReader()
                If drec Is Nothing = False Then
                    If drec.HasRows Then
                        ' An asterisk in elementtoread requests several columns per row. Each row
                        ' becomes one string with every field followed by an asterisk.
                        If InStr(elementtoread, "*") > 0 Then
                            Dim fiedl() As String = Split(elementtoread, "*")
                            Do While drec.Read
                                Tempstring = ""
                                For i As Integer = 0 To fiedl.Length - 1
                                    ' Example: elementtoread "Name*City" and a row with Name "Ann
                                    ' " and City "Oslo" give "Ann*Oslo*", trailing asterisk
                                    ' included.
                                    Tempstring = Tempstring & Trim(drec(fiedl(i))) & "*"
                                Next
                                ARGS.Add(Tempstring)
                            Loop
                        Else
                            Do While drec.Read
                                ' Single-column case: one trimmed value is added per row.
                                ARGS.Add(Trim(drec(elementtoread)))
                            Loop
                        End If
                    End If
                End If
                ' The reader is closed before returning, because an open SqlDataReader keeps the
                ' shared connection busy and would block the next command on it.
                drec.Close()
                drec = Nothing
                ' ARGS was cleared at the start, so its count equals the number of rows read in
                ' this call. If ExecuteReader failed, drec stayed Nothing, no rows were added, and
                ' the result is 0.
                SelectFromDB = ARGS.Count

            End Function
            ''' <summary>
            ''' Like SelectFromDB, but with two AND-joined conditions that share the operator in
            ''' Statemento. It reads only one column per row and has no asterisk splitting. The
            ''' result is also ARGS.Count.
            ''' </summary>
            Public Shared Function SelectFromDBTwo(ByVal tablica As String, _
                           ByVal kolumn As String, ByVal existdanetocheck As String, ByVal kolumn2 As String, ByVal existdanetocheck2 As String, _
                           ByVal elementtoread As String, Optional ByVal Statemento As String = "=") As Integer

                On Error Resume Next
                ARGS.Clear()
                Dim MySQLCommand As New SqlClient.SqlCommand
                MySQLCommand.Connection = MyConnection
                MySQLCommand.CommandType = CommandType.Text
                ' Example: kolumn "A", kolumn2 "B" and Statemento "=" give WHERE A = @Value1 AND B
                ' = @Value2.
                MySQLCommand.CommandText = "SELECT * FROM [" & tablica & "] WHERE " & _
                 kolumn & " " & Statemento & " @Value1 AND " & kolumn2 & " " & Statemento & " @Value2"
                MySQLCommand.Parameters.AddWithValue("@Value1", If(existdanetocheck, ""))
                MySQLCommand.Parameters.AddWithValue("@Value2", If(existdanetocheck2, ""))
                Dim drec As SqlClient.SqlDataReader = MySQLCommand.ExecuteReader()
                If drec Is Nothing = False Then
                    If drec.HasRows Then
                        Do While drec.Read
                            ARGS.Add(Trim(drec(elementtoread)))
                        Loop
                    End If
                End If
                drec.Close()
                drec = Nothing
                SelectFromDBTwo = ARGS.Count
            End Function
            ''' <summary>
            ''' Sets two string columns at once on the rows matching two AND-joined equality
            ''' conditions. Returns the number of rows updated, or -1 after raising the
            ''' General/ErrorStop event.
            ''' </summary>
            Public Shared Function UpdateDataDBTwoByTwo(ByVal tablica As String, _
                            ByVal kolumn As String, ByVal dane As String, _
                            ByVal kolumn2 As String, ByVal dane2 As String, _
                            ByVal wherekolumn As String, ByVal existdanetocheck As String, _
                            ByVal wherekolumn2 As String, ByVal existdanetocheck2 As String) As Integer
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    If InStr(dane, "'") > 0 Then
                        dane = dane.Replace("'", "''")
                    End If
                    If InStr(dane2, "'") > 0 Then
                        dane2 = dane2.Replace("'", "''")
                    End If
                    ' Both new values are written as quoted literals after their quotes are
                    ' doubled. Example: dane "x'y" becomes 'x''y'.
                    MySQLCommand.CommandText = "UPDATE [" & tablica & "] SET [" & kolumn & "] = '" & dane & _
                        "', [" & kolumn2 & "] = '" & dane2 & "' WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck) & " AND " & _
                    ValidSelectStatement(wherekolumn2, existdanetocheck2)

                    UpdateDataDBTwoByTwo = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBTwoByTwo = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Sets one string column on the rows matching two AND-joined equality conditions.
            ''' Returns the number of rows updated, or -1 on failure.
            ''' </summary>
            Public Shared Function UpdateDataDBTwo(ByVal tablica As String, _
                            ByVal kolumn As String, ByVal dane As String, _
                            ByVal wherekolumn As String, ByVal existdanetocheck As String, _
                            ByVal wherekolumn2 As String, ByVal existdanetocheck2 As String) As Integer
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    If InStr(dane, "'") > 0 Then
                        dane = dane.Replace("'", "''")
                    End If
                    MySQLCommand.CommandText = "UPDATE [" & tablica & "] SET [" & kolumn & "] = '" & dane & _
                    "' WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck) & " AND " & _
                    ValidSelectStatement(wherekolumn2, existdanetocheck2)
                    UpdateDataDBTwo = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBTwo = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Sets one string column as a quoted literal where one equality condition holds.
            ''' Returns the number of rows updated, or -1 after raising the General/ErrorStop event.
            ''' </summary>
            Public Shared Function UpdateDataDB(ByVal tablica As String, _
                           ByVal kolumn As String, ByVal dane As String, _
                           ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    If InStr(dane, "'") > 0 Then
                        dane = dane.Replace("'", "''")
                    End If
                    MySQLCommand.CommandText = "UPDATE [" & tablica & "] SET [" & kolumn & "] = '" & dane & "' WHERE " & _
                    ValidSelectStatement(wherekolumn, existdanetocheck)
                    UpdateDataDB = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDB = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Date value bound as a DateTime parameter. As in all the typed overloads, the
            ''' compile-time type of the argument picks the overload.
            ''' </summary>
            Public Shared Function UpdateDataDBObject(ByVal tablica As String, _
                           ByVal kolumn As String, ByVal dane As Date, _
                          ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    ' Unlike the CE overloads, the SqlClient versions bracket the table name, so
                    ' callers pass it without brackets.
                    MySQLCommand.CommandText = "UPDATE [" & tablica & "] SET [" & kolumn & _
                            "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck)

                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.DateTime)
                    MySQLCommand.Parameters("@Dane").Value = dane
                    UpdateDataDBObject = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBObject = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Boolean value bound as a Bit parameter. Returns the number of rows updated, or -1 on
            ''' failure.
            ''' </summary>
            Public Shared Function UpdateDataDBObject(ByVal tablica As String, _
                          ByVal kolumn As String, ByVal dane As Boolean, _
                          ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text

                    MySQLCommand.CommandText = "UPDATE [" & tablica & "] SET [" & kolumn & _
                            "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck)
                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.Bit)
                    MySQLCommand.Parameters("@Dane").Value = dane
                    UpdateDataDBObject = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBObject = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Short value bound as SmallInt; the argument must be typed Short to reach this
            ''' overload.
            ''' </summary>
            Public Shared Function UpdateDataDBObject(ByVal tablica As String, _
                                   ByVal kolumn As String, ByVal dane As Short, _
                                   ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    MySQLCommand.CommandText = "UPDATE [" & tablica & "] SET [" & kolumn & _
                            "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck)
                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.SmallInt)
                    MySQLCommand.Parameters("@Dane").Value = dane
                    UpdateDataDBObject = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBObject = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Byte value bound as TinyInt. Returns the number of rows updated, or -1 on failure.
            ''' </summary>
            Public Shared Function UpdateDataDBObject(ByVal tablica As String, _
                          ByVal kolumn As String, ByVal dane As Byte, _
                          ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    MySQLCommand.CommandText = "UPDATE [" & tablica & "] SET [" & kolumn & _
                            "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck)
                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.TinyInt)
                    MySQLCommand.Parameters("@Dane").Value = dane
                    UpdateDataDBObject = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBObject = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Integer value bound as Int; untyped integer literals select this overload.
            ''' </summary>
            Public Shared Function UpdateDataDBObject(ByVal tablica As String, _
                                 ByVal kolumn As String, ByVal dane As Integer, _
                                 ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    MySQLCommand.CommandText = "UPDATE [" & tablica & "] SET [" & kolumn & _
                            "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck)
                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.Int)
                    MySQLCommand.Parameters("@Dane").Value = dane
                    UpdateDataDBObject = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBObject = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Decimal value bound with SqlDbType.Money, matching the CE overload.
            ''' </summary>
            Public Shared Function UpdateDataDBObject(ByVal tablica As String, _
                                ByVal kolumn As String, ByVal dane As Decimal, _
                                ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    MySQLCommand.CommandText = "UPDATE [" & tablica & "] SET [" & kolumn & _
                            "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck)
                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.Money)
                    MySQLCommand.Parameters("@Dane").Value = dane
                    UpdateDataDBObject = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBObject = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function


            ''' <summary>
            ''' Long value bound as BigInt. Returns the number of rows updated, or -1 on failure.
            ''' </summary>
            Public Shared Function UpdateDataDBObject(ByVal tablica As String, _
                           ByVal kolumn As String, ByVal dane As Long, _
                           ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    MySQLCommand.CommandText = "UPDATE [" & tablica & "] SET [" & kolumn & _
                            "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck)
                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.BigInt)
                    MySQLCommand.Parameters("@Dane").Value = dane
                    UpdateDataDBObject = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBObject = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Sets a Boolean column, bound as a Bit parameter, on the rows matching two AND-joined
            ''' equality conditions. Returns the number of rows updated, or -1 on failure.
            ''' </summary>
            Public Shared Function UpdateDataDBObjectTwo(ByVal tablica As String, _
                         ByVal kolumn As String, ByVal dane As Boolean, _
                         ByVal wherekolumn As String, ByVal existdanetocheck As String, _
                            ByVal wherekolumn2 As String, ByVal existdanetocheck2 As String) As Integer
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text

                    MySQLCommand.CommandText = "UPDATE [" & tablica & "] SET [" & kolumn & _
                            "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck) & " AND " & _
                    ValidSelectStatement(wherekolumn2, existdanetocheck2)
                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.Bit)
                    MySQLCommand.Parameters("@Dane").Value = dane
                    UpdateDataDBObjectTwo = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBObjectTwo = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Byte array bound as VarBinary. UpdateDataDBImages writes the same kind of data but
            ''' binds it as Image.
            ''' </summary>
            Public Shared Function UpdateDataDBObject(ByVal tablica As String, _
                           ByVal kolumn As String, ByVal dane As Byte(), _
                           ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    MySQLCommand.CommandText = "UPDATE [" & tablica & "] SET [" & kolumn & _
                                "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck)
                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.VarBinary)
                    MySQLCommand.Parameters("@Dane").Value = dane
                    UpdateDataDBObject = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBObject = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
            ''' <summary>
            ''' Writes a byte array as an Image parameter into the bracketed table and column.
            ''' Returns the number of rows updated, or -1 after raising the General/ErrorStop event.
            ''' </summary>
            Public Shared Function UpdateDataDBImages(ByVal tablica As String, _
                           ByVal kolumn As String, ByVal Images As Byte(), _
                           ByVal wherekolumn As String, ByVal existdanetocheck As String) As Integer
                Dim MySQLCommand As New SqlClient.SqlCommand
                Try
                    MySQLCommand.Connection = MyConnection
                    MySQLCommand.CommandType = CommandType.Text
                    MySQLCommand.CommandText = "UPDATE [" & tablica & "] SET [" & kolumn & _
                               "] = @Dane WHERE " & ValidSelectStatement(wherekolumn, existdanetocheck)
                    MySQLCommand.Parameters.Add("@Dane", SqlDbType.Image)
                    MySQLCommand.Parameters("@Dane").Value = Images
                    UpdateDataDBImages = MySQLCommand.ExecuteNonQuery()
                Catch ex As Exception
                    UpdateDataDBImages = -1
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStop, 103, ex.Message)
                End Try
                MySQLCommand.Dispose()
            End Function
        End Class
    End Class
End Class
