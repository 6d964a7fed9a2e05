Imports Microsoft.Win32
Imports Microsoft.Win32.Registry
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.Text
Imports EvlavelData
Imports System.Data.OleDb

''' <summary>
''' Every member is Shared, so the handler, privileges and connection info describe the most recent
''' logon for the whole process. A later call to either LogonToEvlavel overload overwrites them.
''' </summary>
Public Class LogonHandler
    ''' <summary>
    ''' Filled from the BitWiseID column of the handler's logon row. It is reset to 0 when the
    ''' stored procedure returns a table with no rows, so an unknown handler carries no privilege
    ''' bits.
    ''' </summary>
    Public Shared Property nPrivileges As Long = 0
    ''' <summary>
    ''' Cleared at the start of each logon, then taken from the first non-empty KHDesktopHandler
    ''' registry value. It stays "" when no key holds one, and the logon then returns False.
    ''' </summary>
    Public Shared Property sHandler As String = ""

    ''' <summary>
    ''' Captured from DBCode.ConnectionInfo right after each connection attempt, before any check
    ''' can fail. The properties below therefore reflect the last attempt, successful or not.
    ''' </summary>
    Private Shared oConnectionInfo As ConnectionInfo

    '''<!-- DB Connection info -->
    Public Shared ReadOnly Property DBType As String
        Get
            If oConnectionInfo Is Nothing Then
                Return "nothing"
            Else
                Return oConnectionInfo.DBType
            End If
        End Get
    End Property
    Public Shared ReadOnly Property Server As String
        Get
            If oConnectionInfo Is Nothing Then
                Return "nothing"
            Else
                Return oConnectionInfo.Server
            End If
        End Get
    End Property
    Public Shared ReadOnly Property Port As String
        Get
            If oConnectionInfo Is Nothing Then
                Return "nothing"
            Else
                Return oConnectionInfo.Port
            End If
        End Get
    End Property
    Public Shared ReadOnly Property Database As String
        Get
            If oConnectionInfo Is Nothing Then
                Return "nothing"
            Else
                Return oConnectionInfo.Database
            End If
        End Get
    End Property
    Public Shared ReadOnly Property ConnectionString As String
        Get
            If oConnectionInfo Is Nothing Then
                Return "nothing"
            Else
                Return oConnectionInfo.ConnectionString
            End If
        End Get
    End Property
    '''<!-- End DB Connection info -->

    Public Shared Function LogonToEvlavel(ByVal sApplicationName As String) As Boolean

        ' The logon runs in five stages: read the CK from the database, decide whether a
        ' KHFramework process shares this session, resolve the handler through a chain of registry
        ' keys, load that handler's logon row, then compare a stored confirmation with a hash
        ' bound to this machine and Windows user. Any stage that fails returns False.
        Dim AppKey As Microsoft.Win32.RegistryKey = GetAppRegistryKey(sApplicationName)

        Dim sPassword As String = ""
        Dim sActive As String = ""
        Dim sSupervisor As String = ""

        Dim dsHandlerID As DataSet = Nothing
        Dim drEvlavel As DataRow = Nothing
        Dim sCK As String = ""
        Dim oKHData As KHData = Nothing

        ' oKHData is filled through the call; it stays Nothing when no connection is made, which
        ' the guards below test before using it.
        DBCode.OpenDBConnection(sApplicationName, oKHData)
        oConnectionInfo = DBCode.ConnectionInfo
        Try
            If Not oKHData Is Nothing Then
                dsHandlerID = oKHData.FillDataSetWithoutTransaction("[dbo].[ky_NETGetCK]", True)
                ' Rows(0) throws on an empty result. The empty Catch swallows that, so sCK stays
                ' "" and every later hash is keyed without a CK.
                drEvlavel = dsHandlerID.Tables(0).Rows(0)
            End If
        Catch ex As Exception

        End Try
        Try
            If Not drEvlavel Is Nothing Then
                sCK = drEvlavel.Item("CK")
                drEvlavel = Nothing
            End If
        Catch ex As Exception
        End Try
        Try
            If Not dsHandlerID Is Nothing Then
                dsHandlerID.Dispose()
                dsHandlerID = Nothing
            End If
        Catch ex As Exception
        End Try

        Dim Proc As Process
        Dim ThisProc As Process

        Dim bApplicationFound As Boolean = False

        Dim Procs As Process()
        ThisProc = Process.GetCurrentProcess

        ' Only processes named exactly KHFramework are searched first; the loop stops at the first
        ' one in this session.
        Procs = Process.GetProcessesByName("KHFramework")

        For Each Proc In Procs
            ' Matching SessionId limits the search to the caller's own logon session, so an
            ' instance running for another user on the same machine does not count.
            If Proc.SessionId = ThisProc.SessionId Then
                bApplicationFound = True
                Exit For
            End If
        Next

        ' The fallback name is searched only when no KHFramework process exists at all. If such
        ' processes exist but all sit in other sessions, this is skipped and bApplicationFound
        ' stays False.
        If Procs.Count = 0 Then
            Procs = Process.GetProcessesByName("KHFramework.vshost")
            For Each Proc In Procs
                If Proc.SessionId = ThisProc.SessionId Then
                    bApplicationFound = True
                    Exit For
                End If
            Next
        End If

        Dim RunningKey As Microsoft.Win32.RegistryKey = Nothing
        ' CURRENTLYRUNNING is consulted only while a framework process runs in this session;
        ' otherwise only the per-database, server and application values decide.
        If bApplicationFound Then
            Try
                RunningKey = AppKey.OpenSubKey("CURRENTLYRUNNING", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
            End Try
        End If

        Dim ServerKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            ' Keys nest as AppKey\server\database, named from the open connection. Each level is
            ' created when it can't be opened, so the first logon against a new server or database
            ' leaves new, empty keys behind.
            ServerKey = AppKey.OpenSubKey(oKHData.EvlavelServer(), RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If ServerKey Is Nothing Then
            Try
                ServerKey = AppKey.CreateSubKey(oKHData.EvlavelServer(), RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
            End Try
        End If

        Dim DatabaseKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            DatabaseKey = ServerKey.OpenSubKey(oKHData.EvlavelDatabase, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If DatabaseKey Is Nothing Then
            Try
                DatabaseKey = ServerKey.CreateSubKey(oKHData.EvlavelDatabase, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
            End Try
        End If
        If DatabaseKey Is Nothing Then Return False

        ' The lookup order is CURRENTLYRUNNING, then database, server and application key. A value
        ' found at server or application level is copied into the database key so the next logon
        ' finds it sooner; a value from CURRENTLYRUNNING is never copied. Example: only AppKey
        ' holds "H1", so sHandler becomes "H1" and DatabaseKey gains KHDesktopHandler = "H1".
        sHandler = ""
        If Not RunningKey Is Nothing Then
            sHandler = RunningKey.GetValue("KHDesktopHandler", "")
        End If

        If sHandler = "" Then
            sHandler = DatabaseKey.GetValue("KHDesktopHandler", "")
            If sHandler = "" Then
                sHandler = ServerKey.GetValue("KHDesktopHandler", "")
                If sHandler = "" Then
                    sHandler = AppKey.GetValue("KHDesktopHandler", "")
                    If Not sHandler = "" Then
                        DatabaseKey.SetValue("KHDesktopHandler", sHandler)
                    End If
                Else
                    DatabaseKey.SetValue("KHDesktopHandler", sHandler)
                End If
            End If
        End If


        If sHandler = "" Then
            If Not oKHData Is Nothing Then oKHData.Dispose()
            Return False
        Else
            Try
                dsHandlerID = Nothing
                If Not oKHData Is Nothing Then
                    ' The handler name is the only parameter of the logon procedure, sent as a
                    ' VarChar of size 10.
                    Dim Handler As New OleDbParameter("Handler", OleDbType.VarChar, 10)
                    Handler.Value = sHandler
                    Dim arParams As OleDbParameter() = New OleDbParameter() {Handler}
                    dsHandlerID = oKHData.FillDataSetWithoutTransaction("[dbo].[ky_NETGetHandlerLogon]", arParams, True)
                End If


                ' A Return inside this Try still runs the Finally, which releases oKHData.
                ' dsHandlerID is set to Nothing first so the Finally does not dispose it twice.
                If dsHandlerID.Tables.Count = 0 Then
                    dsHandlerID.Dispose()
                    dsHandlerID = Nothing
                    Return False
                Else
                    ' An unknown handler is not refused here. Password, Active and Supervisor stay
                    ' "" and nPrivileges 0, leaving the decision to the checks below.
                    If dsHandlerID.Tables(0).Rows.Count = 0 Then

                        sPassword = ""
                        sActive = ""
                        sSupervisor = ""
                        nPrivileges = 0
                    Else

                        sPassword = dsHandlerID.Tables(0).Rows(0).Item("Password")
                        sActive = dsHandlerID.Tables(0).Rows(0).Item("Active")
                        sSupervisor = dsHandlerID.Tables(0).Rows(0).Item("Supervisor")
                        nPrivileges = dsHandlerID.Tables(0).Rows(0).Item("BitWiseID")

                    End If

                End If

            Catch ex As Exception
            Finally
                ' Runs on every path, including swallowed exceptions, so the data object is
                ' released before the registry-only checks that follow.
                If Not dsHandlerID Is Nothing Then
                    Try
                        dsHandlerID.Dispose()
                    Catch ex As Exception
                    End Try
                End If
                dsHandlerID = Nothing
                If Not oKHData Is Nothing Then
                    Try
                        oKHData.Dispose()
                    Catch ex As Exception
                    End Try
                End If
                oKHData = Nothing

            End Try


            ' A handler is refused when its stored Active value equals the HMAC of "No" keyed by
            ' handler name plus CK. Any other value passes this step, including "" from a missing
            ' row, since HashString always returns 88 Base64 characters.
            If sActive = HashString("No", sHandler, sCK) Then Return False

            ' sActive is reused for the confirmation value, which is resolved through the same
            ' four-key chain and copy-down rule as the handler.
            sActive = ""
            If Not RunningKey Is Nothing Then
                sActive = RunningKey.GetValue("KHDesktopConfirmation", "")
            End If

            If sActive = "" Then
                sActive = DatabaseKey.GetValue("KHDesktopConfirmation", "")
                If sActive = "" Then
                    sActive = ServerKey.GetValue("KHDesktopConfirmation", "")
                    If sActive = "" Then
                        sActive = AppKey.GetValue("KHDesktopConfirmation", "")
                        If Not sActive = "" Then DatabaseKey.SetValue("KHDesktopConfirmation", sActive)
                    Else
                        DatabaseKey.SetValue("KHDesktopConfirmation", sActive)
                    End If
                End If
            End If

            ' Without captured connection info the connection type is unknown, so the logon fails
            ' rather than skipping the confirmation check.
            If oConnectionInfo Is Nothing Then
                Return False
            Else

                ' When the connection's DBType maps to "AzureSQL", the confirmation is not
                ' compared, and an active handler succeeds. Otherwise the registry confirmation
                ' must equal the HMAC of the handler's password keyed by CKName, the Windows
                ' account name and the CK. A confirmation copied to another machine, domain or
                ' Windows user therefore no longer matches.
                If KHData.GetDataValue("DTValue", oConnectionInfo.DBType) <> "AzureSQL" Then
                    'Verify the stored confirmation matches the CK before continuing.
                    If Not sActive = HashString(sPassword, CKName() + WindowsIdentity.GetCurrent().Name, sCK) Then Return False
                End If

                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Follows the same stages as the single-argument overload. The database connection is opened
    ''' for sSetApplicationName, while registry values are read and written under sApplicationName,
    ''' so the two names may differ.
    ''' </summary>
    Public Shared Function LogonToEvlavel(ByVal sApplicationName As String, ByVal sSetApplicationName As String) As Boolean

        Dim AppKey As Microsoft.Win32.RegistryKey = GetAppRegistryKey(sApplicationName)

        Dim sPassword As String = ""
        Dim sActive As String = ""
        Dim sSupervisor As String = ""

        Dim dsHandlerID As DataSet = Nothing
        Dim drEvlavel As DataRow = Nothing
        Dim sCK As String = ""
        Dim oKHData As KHData = Nothing

        DBCode.OpenDBConnection(sSetApplicationName, oKHData)
        oConnectionInfo = DBCode.ConnectionInfo
        ' The CK query runs only when connection info was captured; otherwise sCK stays "" and the
        ' hashes below are keyed without it.
        If Not oConnectionInfo Is Nothing Then
            Try
                If Not oKHData Is Nothing Then
                    dsHandlerID = oKHData.FillDataSetWithoutTransaction("[dbo].[ky_NETGetCK]", True)
                End If
                If Not dsHandlerID Is Nothing Then
                    ' Rows(0) can still throw on an empty table; the Catch leaves drEvlavel
                    ' Nothing and sCK "".
                    drEvlavel = dsHandlerID.Tables(0).Rows(0)
                End If
            Catch ex As Exception

            End Try
        End If
        Try
            If Not drEvlavel Is Nothing Then
                sCK = drEvlavel.Item("CK")
                drEvlavel = Nothing
            End If
        Catch ex As Exception
        End Try
        Try
            If Not dsHandlerID Is Nothing Then
                dsHandlerID.Dispose()
                dsHandlerID = Nothing
            End If
        Catch ex As Exception
        End Try

        Dim Proc As Process
        Dim ThisProc As Process

        Dim bApplicationFound As Boolean = False

        Dim Procs As Process()
        ThisProc = Process.GetCurrentProcess

        Procs = Process.GetProcessesByName("KHFramework")

        For Each Proc In Procs
            If Proc.SessionId = ThisProc.SessionId Then
                bApplicationFound = True
                Exit For
            End If
        Next

        ' As in the other overload, the fallback process name is checked only when no KHFramework
        ' process exists in any session.
        If Procs.Count = 0 Then
            Procs = Process.GetProcessesByName("KHFramework.vshost")
            For Each Proc In Procs
                If Proc.SessionId = ThisProc.SessionId Then
                    bApplicationFound = True
                    Exit For
                End If
            Next
        End If

        Dim RunningKey As Microsoft.Win32.RegistryKey = Nothing
        If bApplicationFound Then
            Try
                RunningKey = AppKey.OpenSubKey("CURRENTLYRUNNING", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
            End Try
        End If

        Dim ServerKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            ServerKey = AppKey.OpenSubKey(oKHData.EvlavelServer(), RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If ServerKey Is Nothing Then
            Try
                ServerKey = AppKey.CreateSubKey(oKHData.EvlavelServer(), RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
            End Try
        End If

        Dim DatabaseKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            DatabaseKey = ServerKey.OpenSubKey(oKHData.EvlavelDatabase, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If DatabaseKey Is Nothing Then
            Try
                DatabaseKey = ServerKey.CreateSubKey(oKHData.EvlavelDatabase, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
            End Try
        End If
        If DatabaseKey Is Nothing Then Return False

        sHandler = ""
        If Not RunningKey Is Nothing Then
            sHandler = RunningKey.GetValue("KHDesktopHandler", "")
        End If

        If sHandler = "" Then
            sHandler = DatabaseKey.GetValue("KHDesktopHandler", "")
            If sHandler = "" Then
                sHandler = ServerKey.GetValue("KHDesktopHandler", "")
                If sHandler = "" Then
                    sHandler = AppKey.GetValue("KHDesktopHandler", "")
                    If Not sHandler = "" Then
                        DatabaseKey.SetValue("KHDesktopHandler", sHandler)
                    End If
                Else
                    DatabaseKey.SetValue("KHDesktopHandler", sHandler)
                End If
            End If
        End If


        ' With no handler found in any key, the data object is released here, because the Finally
        ' further down is never reached on this path.
        If sHandler = "" Then
            If Not oKHData Is Nothing Then
                Try
                    oKHData.Dispose()
                Catch ex As Exception

                End Try
                oKHData = Nothing
            End If
            Return False
        Else

            ' This re-tests DBCode.ConnectionInfo, from which oConnectionInfo was set. A
            ' connection that never opened ends the logon here after releasing oKHData, before the
            ' stored procedure is called.
            If DBCode.ConnectionInfo Is Nothing Then
                If Not oKHData Is Nothing Then
                    Try
                        oKHData.Dispose()
                    Catch ex As Exception

                    End Try
                    oKHData = Nothing
                End If
                Return False
            Else
                Try
                    dsHandlerID = Nothing
                    Dim Handler As New OleDbParameter("Handler", OleDbType.VarChar, 10)
                    Handler.Value = sHandler
                    Dim arParams As OleDbParameter() = New OleDbParameter() {Handler}
                    ' Unlike the other overload, oKHData is not re-tested before this call. An
                    ' exception here is swallowed, and the Finally still runs.
                    dsHandlerID = oKHData.FillDataSetWithoutTransaction("[dbo].[ky_NETGetHandlerLogon]", arParams, True)

                    If dsHandlerID.Tables.Count = 0 Then
                        dsHandlerID.Dispose()
                        dsHandlerID = Nothing
                        Return False
                    Else
                        If dsHandlerID.Tables(0).Rows.Count = 0 Then

                            sPassword = ""
                            sActive = ""
                            sSupervisor = ""
                            nPrivileges = 0
                        Else

                            sPassword = dsHandlerID.Tables(0).Rows(0).Item("Password")
                            sActive = dsHandlerID.Tables(0).Rows(0).Item("Active")
                            sSupervisor = dsHandlerID.Tables(0).Rows(0).Item("Supervisor")
                            nPrivileges = dsHandlerID.Tables(0).Rows(0).Item("BitWiseID")

                        End If

                    End If

                Catch ex As Exception
                Finally

                    ' Releases the DataSet and the data object on every path through the Try,
                    ' including the early Return for an empty result.
                    If Not dsHandlerID Is Nothing Then
                        Try
                            dsHandlerID.Dispose()
                        Catch ex As Exception
                        End Try
                        dsHandlerID = Nothing
                    End If
                    If Not oKHData Is Nothing Then oKHData.Dispose()
                    oKHData = Nothing

                End Try


                ' The Active test is identical to the other overload: only a value equal to the
                ' hash of "No" for this handler and CK stops the logon.
                If sActive = HashString("No", sHandler, sCK) Then Return False

                sActive = ""
                If Not RunningKey Is Nothing Then
                    sActive = RunningKey.GetValue("KHDesktopConfirmation", "")
                End If

                If sActive = "" Then
                    sActive = DatabaseKey.GetValue("KHDesktopConfirmation", "")
                    ' Server- or application-level confirmations are copied into the database key,
                    ' as for the handler.
                    If sActive = "" Then
                        sActive = ServerKey.GetValue("KHDesktopConfirmation", "")
                        If sActive = "" Then
                            sActive = AppKey.GetValue("KHDesktopConfirmation", "")
                            If Not sActive = "" Then DatabaseKey.SetValue("KHDesktopConfirmation", sActive)
                        Else
                            DatabaseKey.SetValue("KHDesktopConfirmation", sActive)
                        End If
                    End If
                End If

                ' The AzureSQL exemption and the machine-and-user-bound comparison match the
                ' single-argument overload exactly.
                If Not KHData.GetDataValue("DTValue", oConnectionInfo.DBType) = "AzureSQL" Then
                    If Not sActive = HashString(sPassword, CKName() + WindowsIdentity.GetCurrent().Name, sCK) Then Return False 'Verify the stored confirmation matches the CK before continuing.
                End If

                Return True
            End If
        End If
    End Function


    ''' <summary>
    ''' Opens, or creates when missing, HKCU\Software\Evlavel\sApplicationName with read/write
    ''' access. It returns Nothing as soon as any level can neither be opened nor created.
    ''' </summary>
    Friend Shared Function GetAppRegistryKey(ByVal sApplicationName As String) As Microsoft.Win32.RegistryKey

        Dim SoftwareKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            SoftwareKey = CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If SoftwareKey Is Nothing Then
            Try
                SoftwareKey = CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If SoftwareKey Is Nothing Then Return Nothing

        Dim EvlavelKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            EvlavelKey = SoftwareKey.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If EvlavelKey Is Nothing Then
            Try
                EvlavelKey = SoftwareKey.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If EvlavelKey Is Nothing Then Return Nothing

        Dim AppKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            AppKey = EvlavelKey.OpenSubKey(sApplicationName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If AppKey Is Nothing Then
            Try
                AppKey = EvlavelKey.CreateSubKey(sApplicationName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If AppKey Is Nothing Then Return Nothing

        ' The parent keys are closed once the child key is open. The returned AppKey stays open
        ' and belongs to the caller.
        EvlavelKey.Close()
        SoftwareKey.Close()
        Return AppKey
    End Function

    Private Shared Function HashString(ByVal StringToHash As String, ByVal sPrefix As String, ByVal CK As String) As String
        'Ok, getting a little crazy here...  However, Salted hash is still the best way to store passwords and check them.
        Dim utEncode As UTF32Encoding = New UTF32Encoding
        ' Key and message are both UTF-32, four bytes per character, so "No" becomes an 8-byte
        ' message. The key is sPrefix followed directly by CK, with no separator.
        Dim tKey As Byte() = utEncode.GetBytes(sPrefix & CK)
        Dim tText As Byte() = utEncode.GetBytes(StringToHash)
        ' Compute the hash.
        Dim HashTool As New System.Security.Cryptography.HMACSHA512(tKey)
        ' HMAC-SHA512 yields 64 bytes, which Base64 encodes as 88 characters ending in "==".
        ' Changing the encoding, the concatenation order or the algorithm would make every stored
        ' Active and confirmation value fail to match.
        Dim sha512Hash() As Byte = HashTool.ComputeHash(tText)

        ' Return a string version of the hash.
        Return Convert.ToBase64String(sha512Hash)
    End Function

    Private Shared Function CKName() As String
        Return Environment.UserDomainName + "-" + Environment.MachineName
    End Function

End Class
