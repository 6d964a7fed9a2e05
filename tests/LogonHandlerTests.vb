'Runs on the stand-in database that stubs/start-postgres.sh starts, and on registry keys of its own applications.
'One class: its tests don't run in parallel, as the Shared sHandler asks.
Public Class LogonHandlerTests
    Private Const CK As String = "TestCK"
    Private Const Password As String = "Password1"
    Private Const ConnectionString As String = "Provider=SQLOLEDB;Data Source=localhost,5432;Initial Catalog=evlavel;User ID=evlavel;Password=evlavel"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with this CK row and both
    ''' handlers; the DELETEs keep repeated runs from adding duplicates.
    ''' </summary>
    Public Sub New()
        Execute("DELETE FROM dbo.""CK""; INSERT INTO dbo.""CK"" VALUES (@p0)", CK)
        ' TActive is active with privileges 5 and TInactive is inactive with 6; the active flag is
        ' stored hashed, keyed by the handler's name.
        SaveHandler("TActive", "Yes", 5)
        SaveHandler("TInactive", "No", 6)
    End Sub

    <Fact>
    Public Sub LogonGivesTheRememberedHandlerAndItsPrivileges()
        ' The key is Server\Database, here localhost\evlavel, taken from the Data Source and
        ' Initial Catalog of ConnectionString.
        Remember(NewApplication("LogonTests1").CreateSubKey("localhost\evlavel"), "TActive", Confirmation(Password))

        Assert.True(Logon("LogonTests1"))
        Assert.Equal("TActive", LogonHandler.sHandler)
        Assert.Equal(5L, LogonHandler.nPrivileges)
    End Sub

    <Fact>
    Public Sub LogonUsesTheSettingsOfAnotherApplication()
        NewApplication("LogonTests2Settings")
        ' LogonTests2 has no database settings of its own, so the logon can only use those of
        ' LogonTests2Settings.
        Remember(NewApplication("LogonTests2", Nothing).CreateSubKey("localhost\evlavel"), "TActive", Confirmation(Password))

        Assert.True(Logon("LogonTests2", "LogonTests2Settings"))
        Assert.Equal(5L, LogonHandler.nPrivileges)
    End Sub

    <Fact>
    Public Sub ConnectionPropertiesShowTheDatabaseOfTheLastLogon()
        ' Remembered at the application key rather than a database key.
        Remember(NewApplication("LogonTests3"), "TActive", Confirmation(Password))

        Assert.True(Logon("LogonTests3"))
        ' Port is the part of Data Source after the comma, and DBType is the stored text, not the
        ' enum name.
        Assert.Equal({"0", "localhost", "5432", "evlavel", ConnectionString},
                     {LogonHandler.DBType, LogonHandler.Server, LogonHandler.Port, LogonHandler.Database, LogonHandler.ConnectionString})
    End Sub

    <Fact>
    Public Sub InactiveHandlerOrWrongConfirmationFails()
        NewApplication("LogonTests4Settings")
        ' Both pairs must fail, an inactive handler with the right password and an active one with
        ' a wrong password, with the application's own settings and with another application's.
        For Each arLogon As String() In {({"TInactive", Password}), ({"TActive", "Wrong"})}
            Remember(NewApplication("LogonTests4"), arLogon(0), Confirmation(arLogon(1)))
            Assert.False(Logon("LogonTests4"))
            Assert.False(Logon("LogonTests4", "LogonTests4Settings"))
        Next
        'A database that can't be opened fails the logon too.
        Remember(NewApplication("LogonTests4", Nothing), "TActive", Confirmation(Password))
        Assert.False(Logon("LogonTests4"))
        ' Naming the application itself as the source of settings fails the same way.
        Assert.False(Logon("LogonTests4", "LogonTests4"))
    End Sub

    <Fact>
    Public Sub AzureSqlSkipsTheConfirmation()
        ' DBType 1 is AzureSQL: a wrong confirmation still logs on, but an inactive handler still
        ' fails.
        Remember(NewApplication("LogonTests5", "1"), "TActive", Confirmation("Wrong"))
        Assert.True(Logon("LogonTests5"))

        Remember(NewApplication("LogonTests5", "1"), "TInactive", Confirmation(Password))
        Assert.False(Logon("LogonTests5"))
    End Sub

    <Fact>
    Public Sub HandlerAtTheApplicationKeyIsCopiedToTheDatabaseKey()
        Remember(NewApplication("LogonTests6"), "TActive", Confirmation(Password))

        Assert.True(Logon("LogonTests6"))
        Dim DatabaseKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Evlavel\LogonTests6\localhost\evlavel")
        Assert.Equal("TActive", DatabaseKey.GetValue("KHDesktopHandler"))
        Assert.Equal(Confirmation(Password), DatabaseKey.GetValue("KHDesktopConfirmation"))
    End Sub

    <Fact>
    Public Sub CurrentlyRunningIsReadWhileKHFrameworkRuns()
        Dim AppKey As RegistryKey = NewApplication("LogonTests7")
        Remember(AppKey, "TInactive", Confirmation(Password))
        Remember(AppKey.CreateSubKey("CURRENTLYRUNNING"), "TActive", Confirmation(Password))
        ' With no KHFramework process, the values under CURRENTLYRUNNING are not used, so the
        ' inactive handler at the application key makes the logon fail.
        Assert.False(Logon("LogonTests7"))

        Dim sFramework As String = IO.Path.Combine(IO.Path.GetTempPath(), "KHFramework")
        ' A copy of /bin/sleep named KHFramework gives a process of that name for up to 60
        ' seconds, and Finally kills it.
        IO.File.Copy("/bin/sleep", sFramework, True)
        Using Framework As Process = Process.Start(sFramework, "60")
            Try
                Assert.True(Logon("LogonTests7"))
                'Without database settings the remembered logon is not enough.
                Remember(NewApplication("LogonTests7", Nothing).CreateSubKey("CURRENTLYRUNNING"), "TActive", Confirmation(Password))
                Assert.False(Logon("LogonTests7"))
                Assert.Equal("nothing", LogonHandler.Server)
            Finally
                Framework.Kill()
            End Try
        End Using
    End Sub

    Private Shared Function Logon(ByVal sApplicationName As String, Optional ByVal sSetApplicationName As String = Nothing) As Boolean
        If sSetApplicationName Is Nothing Then Return LogonHandler.LogonToEvlavel(sApplicationName)
        Return LogonHandler.LogonToEvlavel(sApplicationName, sSetApplicationName)
    End Function

    'A new registry key for the application, with the stand-in database's settings unless sDBType is Nothing.
    Private Shared Function NewApplication(ByVal sApplicationName As String, Optional ByVal sDBType As String = "0") As RegistryKey
        ' With False, deleting a missing key does nothing; deleting first drops values left by
        ' earlier runs or loop passes that reuse the name.
        Registry.CurrentUser.DeleteSubKeyTree("Software\Evlavel\" & sApplicationName, False)
        Dim AppKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Evlavel\" & sApplicationName)
        If sDBType IsNot Nothing Then
            AppKey.SetValue("DBType", sDBType)
            AppKey.SetValue("ConnectionString", ConnectionString)
        End If
        Return AppKey
    End Function

    Private Shared Sub Remember(ByVal Key As RegistryKey, ByVal sHandler As String, ByVal sConfirmation As String)
        Key.SetValue("KHDesktopHandler", sHandler)
        Key.SetValue("KHDesktopConfirmation", sConfirmation)
    End Sub

    'The salted hash that the calling program makes: HMACSHA512 keyed with prefix & CK, all UTF-32, in Base64.
    Private Shared Function Hash(ByVal sValue As String, ByVal sPrefix As String) As String
        Dim utEncode As New Text.UTF32Encoding
        ' The key is prefix & CK in UTF-32 at four bytes per character: prefix "TActive" gives
        ' "TActiveTestCK", 13 characters, 52 bytes.
        Return Convert.ToBase64String(New Security.Cryptography.HMACSHA512(utEncode.GetBytes(sPrefix & CK)).ComputeHash(utEncode.GetBytes(sValue)))
    End Function

    Private Shared Function Confirmation(ByVal sPassword As String) As String
        ' There is no separator between the machine name and the user name, the same string that
        ' Program.vb builds.
        Return Hash(sPassword, Environment.UserDomainName & "-" & Environment.MachineName & Security.Principal.WindowsIdentity.GetCurrent().Name)
    End Function

    Private Shared Sub SaveHandler(ByVal sHandler As String, ByVal sActive As String, ByVal nBitWiseID As Long)
        ' The values fill the columns by position: handler, password, hashed active flag, hashed
        ' "No", privilege bits.
        Execute("DELETE FROM dbo.""Handlers"" WHERE ""Handler"" = @p0; INSERT INTO dbo.""Handlers"" VALUES (@p0, @p1, @p2, @p3, @p4)",
                sHandler, Password, Hash(sActive, sHandler), Hash("No", sHandler), nBitWiseID)
    End Sub

    'Runs SQL on the stand-in database, with the values as @p0, @p1, ...
    Private Shared Sub Execute(ByVal sSQL As String, ByVal ParamArray arValues As Object())
        ' Connects through Npgsql directly, so the setup goes through neither KHData nor the OleDb
        ' classes.
        Using oConnection As New NpgsqlConnection("Host=localhost;Port=5432;Database=evlavel;Username=evlavel;Password=evlavel")
            oConnection.Open()
            Dim oCommand As New NpgsqlCommand(sSQL, oConnection)
            For i As Integer = 0 To arValues.Length - 1
                ' Names follow position as p0, p1, and so on, and @p0 may appear more than once,
                ' as in SaveHandler's DELETE and INSERT.
                oCommand.Parameters.AddWithValue("p" & i, arValues(i))
            Next
            oCommand.ExecuteNonQuery()
        End Using
    End Sub
End Class
