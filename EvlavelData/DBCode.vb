Public Class DBCode
    'The database of the last OpenDBConnection, Nothing when it could not be opened.
    Public Shared Property ConnectionInfo As ConnectionInfo

    'Opens the database named in HKCU\Software\Evlavel\<sApplicationName>: DBType, and ConnectionString, an OLE DB connection string.
    Public Shared Sub OpenDBConnection(ByVal sApplicationName As String, ByRef oKHData As KHData)
        oKHData = Nothing
        ConnectionInfo = Nothing
        Dim AppKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Evlavel\" & sApplicationName)
        If AppKey Is Nothing Then Return
        Try
            Dim oInfo As New ConnectionInfo With {.DBType = AppKey.GetValue("DBType", ""), .ConnectionString = AppKey.GetValue("ConnectionString", "")}
            Dim oBuilder As New DbConnectionStringBuilder With {.ConnectionString = oInfo.ConnectionString}
            Dim arSource As String() = oBuilder("Data Source").ToString.Split(","c)
            oInfo.Server = arSource(0)
            oInfo.Port = If(arSource.Length > 1, arSource(1), "")
            oInfo.Database = oBuilder("Initial Catalog")
            oKHData = New KHData(oInfo)
            ConnectionInfo = oInfo
        Catch ex As Exception
        End Try
    End Sub
End Class
