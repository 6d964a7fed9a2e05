'The database that an application's settings name.
Public Class ConnectionInfo
    Public Property DBType As String
    Public Property Server As String
    Public Property Port As String
    Public Property Database As String
    Public Property ConnectionString As String
End Class
