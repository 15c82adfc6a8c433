' Stand-in for System.Data.OleDb and SQL Server, which can't be had here: the members that the data layer
' calls, handing the work to PostgreSQL through Npgsql. Each SQL Server database stands as a PostgreSQL
' schema (schema.sql beside this file), so a query's Db..Table is run as Db.Table.
Namespace System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Connection As NpgsqlConnection

        Public Sub New(ByVal connectionString As String)
            Dim builder As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            ' The Provider keyword is removed here, so the connection opens without one; the real
            ' OleDbConnection requires it to choose an OLE DB provider.
            builder.Remove("Provider")
            Connection = New NpgsqlConnection(builder.ConnectionString)
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Dim command As NpgsqlCommand

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            ' The query text is rewritten so Db..Table becomes Db.Table; the real OleDbCommand
            ' passes its text on unchanged.
            command = New NpgsqlCommand(Regex.Replace(commandText, "(\w)\.\.(\w)", "$1.$2"), connection.Connection)
        End Sub

        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Return New OleDbDataReader(command.ExecuteReader(behavior))
        End Function
    End Class

    Public Class OleDbDataReader
        Implements IDisposable
        Dim reader As NpgsqlDataReader

        Friend Sub New(ByVal npgsqlReader As NpgsqlDataReader)
            reader = npgsqlReader
        End Sub

        Public ReadOnly Property FieldCount As Integer
            Get
                Return reader.FieldCount
            End Get
        End Property

        Public Function Read() As Boolean
            Return reader.Read()
        End Function

        Public Function GetValue(ByVal ordinal As Integer) As Object
            Return reader.GetValue(ordinal)
        End Function

        Public Function GetName(ByVal ordinal As Integer) As String
            Return reader.GetName(ordinal)
        End Function

        Public Function GetOrdinal(ByVal name As String) As Integer
            Return reader.GetOrdinal(name)
        End Function

        Public Function GetBytes(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer As Byte(), ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Return reader.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Sub Close()
            reader.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            reader.Dispose()
        End Sub
    End Class
End Namespace
