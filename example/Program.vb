'Logs a handler on to Evlavel through ComponentLogon, doing the calling program's part on the stand-in database:
'mono Example.exe <handler> <password> <application> [<application whose database settings to use>]
Module Program
    Private Const ConnectionString As String = "Provider=SQLOLEDB;Data Source=localhost,5432;Initial Catalog=evlavel;User ID=evlavel;Password=evlavel"

    Sub Main(ByVal args As String())
        Dim sHandler As String = args(0), sPassword As String = args(1), sApplicationName As String = args(2)
        Dim sSetApplicationName As String = If(args.Length > 3, args(3), sApplicationName)

        'The database settings that DBCode reads.
        Dim SetAppKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Evlavel\" & sSetApplicationName)
        SetAppKey.SetValue("DBType", "0")
        SetAppKey.SetValue("ConnectionString", ConnectionString)

        'The handler's logon, remembered for that database as the calling program does after its own logon.
        Dim oKHData As KHData = Nothing
        DBCode.OpenDBConnection(sSetApplicationName, oKHData)
        Dim sCK As String = oKHData.FillDataSetWithoutTransaction("[dbo].[ky_NETGetCK]", True).Tables(0).Rows(0).Item("CK")
        Dim DatabaseKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Evlavel\" & sApplicationName & "\" & oKHData.EvlavelServer() & "\" & oKHData.EvlavelDatabase)
        oKHData.Dispose()
        Dim utEncode As New Text.UTF32Encoding
        Dim HashTool As New Security.Cryptography.HMACSHA512(utEncode.GetBytes(Environment.UserDomainName & "-" & Environment.MachineName & Security.Principal.WindowsIdentity.GetCurrent().Name & sCK))
        DatabaseKey.SetValue("KHDesktopHandler", sHandler)
        DatabaseKey.SetValue("KHDesktopConfirmation", Convert.ToBase64String(HashTool.ComputeHash(utEncode.GetBytes(sPassword))))

        Dim bLoggedOn As Boolean = If(args.Length > 3, LogonHandler.LogonToEvlavel(sApplicationName, sSetApplicationName), LogonHandler.LogonToEvlavel(sApplicationName))
        Console.WriteLine("LogonToEvlavel: {0}, sHandler: {1}, nPrivileges: {2}", bLoggedOn, LogonHandler.sHandler, LogonHandler.nPrivileges)
        Console.WriteLine("DBType: {0}, Server: {1}, Port: {2}, Database: {3}", LogonHandler.DBType, LogonHandler.Server, LogonHandler.Port, LogonHandler.Database)
    End Sub
End Module
