' Stand-in for SQL Server Compact (System.Data.SqlServerCe), which no registry serves here.
' Only the members DB.CE calls; each hands on to SQLite through Mono.Data.Sqlite, so the
' statements run against a real database file named by the connection string's Data Source,
' which must exist, as SQL Server Compact opens no missing file.
Imports System.Data
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Class SqlCeConnection
        Friend ReadOnly Inner As New SqliteConnection

        Public Property ConnectionString As String
            Get
                Return Inner.ConnectionString
            End Get
            Set(value As String)
                Dim dataDir = TryCast(AppDomain.CurrentDomain.GetData("DataDirectory"), String)
                If dataDir IsNot Nothing Then value = value.Replace("|DataDirectory|", dataDir.TrimEnd("\"c, "/"c) & "/")
                Inner.ConnectionString = value & ";FailIfMissing=True"
            End Set
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub
    End Class

    Public Class SqlCeCommand
        Implements IDisposable
        Private ReadOnly Inner As New SqliteCommand
        Public ReadOnly Property Parameters As New SqlCeParameterCollection(Inner.Parameters)

        Public WriteOnly Property Connection As SqlCeConnection
            Set(value As SqlCeConnection)
                Inner.Connection = value.Inner
            End Set
        End Property

        Public WriteOnly Property CommandType As CommandType
            Set(value As CommandType)
                Inner.CommandType = value
            End Set
        End Property

        Public WriteOnly Property CommandText As String
            Set(value As String)
                Inner.CommandText = value
            End Set
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return Inner.ExecuteScalar()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class SqlCeParameterCollection
        Private ReadOnly Inner As SqliteParameterCollection

        Friend Sub New(inner As SqliteParameterCollection)
            Me.Inner = inner
        End Sub

        Public Function AddWithValue(parameterName As String, value As Object) As SqlCeParameter
            Return New SqlCeParameter(Inner.AddWithValue(parameterName, value))
        End Function

        Public Function Add(parameterName As String, sqlType As SqlDbType) As SqlCeParameter
            Return New SqlCeParameter(Inner.Add(parameterName, ToDbType(sqlType)))
        End Function

        Default Public ReadOnly Property Item(parameterName As String) As SqlCeParameter
            Get
                Return New SqlCeParameter(Inner(parameterName))
            End Get
        End Property

        Private Shared Function ToDbType(sqlType As SqlDbType) As DbType
            Select Case sqlType
                Case SqlDbType.DateTime : Return DbType.DateTime
                Case SqlDbType.Bit : Return DbType.Boolean
                Case SqlDbType.SmallInt : Return DbType.Int16
                Case SqlDbType.TinyInt : Return DbType.Byte
                Case SqlDbType.Int : Return DbType.Int32
                Case SqlDbType.BigInt : Return DbType.Int64
                Case SqlDbType.Money : Return DbType.Currency
                Case SqlDbType.VarBinary, SqlDbType.Image : Return DbType.Binary
                Case Else : Return DbType.String
            End Select
        End Function
    End Class

    Public Class SqlCeParameter
        Private ReadOnly Inner As SqliteParameter

        Friend Sub New(inner As SqliteParameter)
            Me.Inner = inner
        End Sub

        Public WriteOnly Property Value As Object
            Set(value As Object)
                Inner.Value = value
            End Set
        End Property
    End Class

End Namespace
