Imports System.Data.SqlServerCe

Public Class DatabaseTests
    Implements IDisposable

    Private ReadOnly File As String = IO.Path.Combine(IO.Path.GetTempPath(), "valrabex-" & Guid.NewGuid.ToString("N") & ".sdf")
    Private ReadOnly Connection As String = "Data Source=" & File

    Private Sub Run(sql As String)
        Using cmd As New SqlCeCommand
            cmd.Connection = DB.CE.DBFunc.MyConnection
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DB.CE.DBFunc.CloseMyConnection()
        IO.File.Delete(File)
    End Sub

    <Fact>
    Public Sub V16_CeTablesCountedUpdatedAndDeleted()
        IO.File.Create(File).Dispose()
        Assert.True(DB.CE.DBFunc.OpenMyConnection(Connection))
        Assert.True(DB.CE.DBFunc.OpenMyConnectionOnDemand(Connection))
        Run("CREATE TABLE Songs (Id INTEGER, Title TEXT, Plays INTEGER)")
        Run("INSERT INTO Songs VALUES (1, 'Rock''n''Roll', 0), (2, 'Blues', 0), (3, 'Jazz', 0), (4, 'Pop', 0), (5, 'Soul', 0)")
        Assert.Equal(5, DB.CE.DBFunc.RowsCount("Songs"))
        Assert.Equal(1, DB.CE.DBFunc.RowsCountFrom("Songs", "Title", "Rock'n'Roll"))
        Assert.Equal(1, DB.CE.DBFunc.UpdateDataDB("Songs", "Title", "Blue's", "Id", "2"))
        Assert.Equal(1, DB.CE.DBFunc.UpdateDataDBObject("Songs", "Plays", 7, "Title", "Blue's"))
        Assert.Equal(1, DB.CE.DBFunc.UpdateDataDBTwo("Songs", "Plays", "9", "Id", "3", "Title", "Jazz"))
        Assert.Equal((1, 1), (DB.CE.DBFunc.RowsCountFrom("Songs", "Plays", "7"), DB.CE.DBFunc.RowsCountFrom("Songs", "Plays", "9")))

        Dim exe As New DB.CE.DBExe
        Assert.True(exe.OpenMyConnection(Connection))
        Assert.True(exe.OpenMyConnectionOnDemand(Connection))
        Assert.Equal(1, exe.UpdateDataDB("Songs", "Plays", "1", "Id", "1"))
        Assert.Equal(1, exe.DeleteFromTable("Songs", "Id", "1"))
        Assert.Equal(2, exe.DeleteFromTableMultiple("Songs", "Id", "2^3^"))
        Assert.Equal(1, exe.DeleteFromTableTwo("Songs", "Id", "4", "Title", "Pop"))
        Assert.Equal(1, exe.DeleteFromTableThree("Songs", "Id", "5", "Title", "Soul", "Plays", "0"))
        Run("INSERT INTO Songs VALUES (6, 'Funk', 0)")
        Assert.True(exe.DeleteTable("Songs", Connection))
        Assert.Equal(0, DB.CE.DBFunc.RowsCount("Songs"))
    End Sub

    <Fact>
    Public Sub DbErrors_ReturnFailure_AndRaiseConnectionForTheHost()
        IO.File.Create(File).Dispose()
        Using host As New TestHost
            Assert.True(DB.CE.DBFunc.OpenMyConnection(Connection))
            Assert.Equal(-1, DB.CE.DBFunc.RowsCount("Missing"))
            Dim exe As New DB.CE.DBExe
            Assert.False(exe.OpenMyConnection("Data Source=" & File & ".absent.sdf"))
            exe.MyConnection = DB.CE.DBFunc.MyConnection
            Assert.Equal(-1, exe.DeleteFromTable("Missing", "Id", "1"))
            Assert.False(exe.DeleteTable("Missing", True))
            Assert.Equal({(Helper.Messkeys.Media, Helper.ConnectionTypes.ErrorExc, "81"), (Helper.Messkeys.General, Helper.ConnectionTypes.ErrorStop, "103"),
                          (Helper.Messkeys.General, Helper.ConnectionTypes.ErrorStop, " Missing"), (Helper.Messkeys.General, Helper.ConnectionTypes.ErrorStop, " Missing")},
                         host.Requests.Select(Function(r) (r.Key, r.Type, CStr(r.Data1))))
            Assert.All(host.Requests, Sub(r) Assert.NotEmpty(CStr(r.Data2)))
        End Using
    End Sub

    <Fact>
    Public Sub V17_SqlTablesOnTheSqlServerStandIn()
        Dim conn As String = "Data Source=127.0.0.1," & Environment.GetEnvironmentVariable("SQL_PORT") & ";Initial Catalog=valrabex" & Guid.NewGuid.ToString("N") & ";User ID=tester;Password=secret"
        Assert.True(DB.SQL.DBFunc.OpenMyConnection(conn))
        Assert.True(DB.SQL.DBFunc.OpenMyConnectionOnDemand(conn))
        Using cmd As New SqlClient.SqlCommand("CREATE TABLE Songs (Id INTEGER, Title TEXT, Artist TEXT)", DB.SQL.DBFunc.MyConnection)
            cmd.ExecuteNonQuery()
        End Using
        Dim exe As New DB.SQL.DBExe
        Assert.True(exe.OpenMyConnection(conn))
        Assert.True(exe.OpenMyConnectionOnDemand(conn))
        For Each song In {(1, "Dawn", "Kim"), (2, "Tide", "Kim"), (3, "Rock'n'Roll", "Lee")}
            Assert.Equal(1, exe.InsertToDB("Songs", New ArrayList From {"Id", "Title", "Artist"}, New ArrayList From {song.Item1, song.Item2, song.Item3}))
        Next
        Assert.Equal(1, DB.SQL.DBFunc.SelectFromDB("Songs", "Artist", "Lee", "Title"))
        Assert.Equal({"Rock'n'Roll"}, Helper.ARGS)
        Assert.Equal(2, DB.SQL.DBFunc.SelectFromDB("Songs", "Artist", "Kim", "Title*Id"))
        Assert.Equal({"Dawn*1*", "Tide*2*"}, Helper.ARGS)
        Assert.Equal(1, exe.UpdateDataDB("Songs", "Artist", "O'Neil", "Title", "Rock'n'Roll"))
        Assert.Equal(1, DB.SQL.DBFunc.UpdateDataDBObject("Songs", "Id", 7, "Artist", "O'Neil"))
        Assert.Equal(1, exe.DeleteFromTable("Songs", "Id", "7"))
        Assert.Equal(2, DB.SQL.DBFunc.RowsCount("Songs"))
        exe.CloseMyConnection()
        Using host As New TestHost
            Assert.Equal(-1, DB.SQL.DBFunc.RowsCount("Missing"))
            Assert.Equal((Helper.Messkeys.General, Helper.ConnectionTypes.ErrorStop, "103"), host.Requests.Select(Function(r) (r.Key, r.Type, CStr(r.Data1))).Single())
            Assert.Contains("no such table: Missing", CStr(host.Requests(0).Data2))
        End Using
        DB.SQL.DBFunc.CloseMyConnection()
    End Sub

End Class
