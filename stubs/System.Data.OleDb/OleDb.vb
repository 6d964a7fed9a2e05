' Stands in for Microsoft's System.Data.OleDb where OLE DB can't run (Mono has none), with only the members that
' EvlavelData and ComponentLogon call. The work is handed on to PostgreSQL, which stands in for SQL Server, through Npgsql.

Public Enum OleDbType
    VarChar = 200
End Enum

'Passed by position, so the name is not kept; VarChar is the only type.
Public Class OleDbParameter
    Public Property Size As Integer
    Public Property Value As Object

    Public Sub New(ByVal name As String, ByVal dataType As OleDbType, ByVal size As Integer)
        Me.Size = size
    End Sub
End Class

Public Class OleDbConnection
    Friend ReadOnly Connection As NpgsqlConnection

    'An OLE DB connection string for SQL Server: Data Source=host,port;Initial Catalog=...;User ID=...;Password=...
    Public Sub New(ByVal connectionString As String)
        Dim oOleDb As New Common.DbConnectionStringBuilder With {.ConnectionString = connectionString}
        Dim arSource As String() = oOleDb("Data Source").ToString.Split(","c)
        Dim oNpgsql As New NpgsqlConnectionStringBuilder With {.Host = arSource(0), .Database = oOleDb("Initial Catalog"), .Username = oOleDb("User ID"), .Password = oOleDb("Password")}
        If arSource.Length > 1 Then oNpgsql.Port = arSource(1)
        Connection = New NpgsqlConnection(oNpgsql.ConnectionString)
    End Sub

    Public Sub Open()
        Connection.Open()
    End Sub

    Public Sub Close()
        Connection.Close()
    End Sub
End Class

Public Class OleDbCommand
    Public Property CommandText As String
    Public Property Connection As OleDbConnection
    Public Property CommandType As CommandType = CommandType.Text
    Public ReadOnly Property Parameters As New List(Of OleDbParameter)

    Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
        CommandText = cmdText
        Me.Connection = connection
    End Sub
End Class

Public Class OleDbDataAdapter
    Private ReadOnly oSelectCommand As OleDbCommand

    Public Sub New(ByVal selectCommand As OleDbCommand)
        oSelectCommand = selectCommand
    End Sub

    Public Function Fill(ByVal dataSet As DataSet) As Integer
        Dim oCommand As New NpgsqlCommand(oSelectCommand.CommandText, oSelectCommand.Connection.Connection) With {.CommandType = oSelectCommand.CommandType}
        'SQL Server's [dbo].[name] is "dbo"."name" here.
        If oCommand.CommandType = CommandType.StoredProcedure Then oCommand.CommandText = oCommand.CommandText.Replace("[", """").Replace("]", """")
        'OLE DB passes parameters by position, not by name.
        For Each oParameter In oSelectCommand.Parameters
            oCommand.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Varchar, .Size = oParameter.Size, .Value = oParameter.Value})
        Next
        Return New NpgsqlDataAdapter(oCommand).Fill(dataSet)
    End Function
End Class
