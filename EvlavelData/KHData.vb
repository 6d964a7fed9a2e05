''' <summary>
''' Keeps one database connection, opened as soon as the object is built from a ConnectionInfo. It
''' runs SQL text or stored procedures on that connection and returns each result as a filled
''' DataSet. Dispose closes the connection.
''' </summary>
Public Class KHData
    Implements IDisposable

    'The types of database that ConnectionInfo.DBType holds by number.
    Private Enum DBTypes
        SQLServer = 0
        AzureSQL = 1
    End Enum

    Private ReadOnly oConnectionInfo As ConnectionInfo
    Private ReadOnly oConnection As OleDbConnection

    Public Sub New(ByVal oInfo As ConnectionInfo)
        oConnectionInfo = oInfo
        oConnection = New OleDbConnection(oInfo.ConnectionString)
        ' A failed open throws out of New, so no KHData is made for a database that can't be
        ' reached.
        oConnection.Open()
    End Sub

    Public Function EvlavelServer() As String
        Return oConnectionInfo.Server
    End Function

    Public ReadOnly Property EvlavelDatabase As String
        Get
            Return oConnectionInfo.Database
        End Get
    End Property

    Public Function FillDataSetWithoutTransaction(ByVal sSQL As String, ByVal bStoredProcedure As Boolean) As DataSet
        Return FillDataSetWithoutTransaction(sSQL, New OleDbParameter() {}, bStoredProcedure)
    End Function

    Public Function FillDataSetWithoutTransaction(ByVal sSQL As String, ByVal arParams As OleDbParameter(), ByVal bStoredProcedure As Boolean) As DataSet
        Dim oCommand As New OleDbCommand(sSQL, oConnection)
        If bStoredProcedure Then oCommand.CommandType = CommandType.StoredProcedure
        oCommand.Parameters.AddRange(arParams)
        Dim dsResult As New DataSet
        Dim oAdapter As New OleDbDataAdapter(oCommand)
        oAdapter.Fill(dsResult)
        Return dsResult
    End Function

    'DTValue: the name of the database type that sDBType holds.
    Public Shared Function GetDataValue(ByVal sName As String, ByVal sDBType As String) As String
        If sName <> "DTValue" Then Return ""
        ' CInt throws on text that isn't a number; "1" gives AzureSQL, and a number with no
        ' member, such as 7, gives "7".
        Return CType(CInt(sDBType), DBTypes).ToString
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The connection is opened only in New, so no query works after this.
        oConnection.Close()
    End Sub
End Class
