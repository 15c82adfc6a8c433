Public Class classConnection
    Dim connectionString As String

    Public Sub New(ByVal connstr As String)
        connectionString = connstr
    End Sub

    'Closing the reader closes its connection; a query that fails closes it at once.
    Public Function GetDatareader(ByVal query As String, ByVal parameters As Object) As OleDbDataReader
        Dim cn As New OleDbConnection(connectionString)
        cn.Open()
        Try
            Return New OleDbCommand(query, cn).ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            cn.Close()
            Throw
        End Try
    End Function
End Class
