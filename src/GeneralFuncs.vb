Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Reflection
Imports ADOX
Imports System.Security
Imports System.Security.Principal
Imports System.Security.Cryptography
Imports System.Text
Public Module GeneralFuncs
    Public Const MinimumDatabaseVersion As String = "1.4.6"
    Public Const DefaultConnectionType As DBConnectionType = DBConnectionType.JetDB
    Public Const ProductName As String = "TimePortrait"

    Public Const DBOptionsTypeMSSQL As String = "Microsoft SQL Server"
    Public Const DBOptionsTypeOracle As String = "Oracle"
    Public Const DBOptionsTypeAccess As String = "Microsoft Access"
    Public Const DBOptionsTypeCustom As String = "Custom"

    Public Const DefaultDSNName As String = ""

    Public Const DefaultSQLServerName As String = ""
    Public Const DefaultSQLDBName As String = ""
    Public Const DefaultMSSQLAuthenticationType As MSSQLAuthenticationType = MSSQLAuthenticationType.Windows
    Public Const DefaultJetDBPassword As String = ""

    'Date surrounders
    Public Const DefaultMSSQLDBOptionsDateSurrounder As String = "'"
    ''' <summary>
    ''' Access puts # around date literals, while SQL Server and Oracle put single quotes around
    ''' them. The date formats below are written between these surrounders.
    ''' </summary>
    Public Const DefaultAccessDBOptionsDateSurrounder As String = "#"
    Public Const DefaultOracleDBOptionsDateSurrounder As String = "'"

    'Date formats
    Public Const DefaultMSSQLDBOptionsDateFormat As String = "M/d/yyyy"
    Public Const DefaultAccessDBOptionsDateFormat As String = "M/d/yyyy"
    ''' <summary>
    ''' Oracle puts the year first. The other two use month/day/year without leading zeros, so the
    ''' ninth of March renders as 3/9/yyyy.
    ''' </summary>
    Public Const DefaultOracleDBOptionsDateFormat As String = "yyyy/M/d"

    'Boolean values - false
    Public Const DefaultMSSQLDBOptionsFalseValue As String = "0"
    ''' <summary>
    ''' Access writes Boolean text as False/True, while SQL Server and Oracle write 0 and 1. The
    ''' True values follow the same split.
    ''' </summary>
    Public Const DefaultAccessDBOptionsFalseValue As String = "False"
    Public Const DefaultOracleDBOptionsFalseValue As String = "0"

    'Boolean values - true
    Public Const DefaultMSSQLDBOptionsTrueValue As String = "1"
    Public Const DefaultAccessDBOptionsTrueValue As String = "True"
    Public Const DefaultOracleDBOptionsTrueValue As String = "1"

    Public Const JetVersion As String = "5"

    Public Const DefaultContactDomainName As String = "contactdomain.example"

    Public Const MaxCategoryTypes As Integer = 10

    Private Const SV_TYPE_SQLSERVER As Integer = 4

    Private Declare Ansi Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As String) As Integer

    ''' <summary>
    ''' Called with info level 101, so the buffer it returns holds ServerInfo records placed back to
    ''' back.
    ''' </summary>
    Private Declare Unicode Function NetServerEnum Lib "Netapi32.dll" Alias "NetServerEnum" _
            (ByVal servername As Integer, _
             ByVal level As Integer, _
             ByRef buffer As Integer, _
             ByVal prefmaxlen As Integer, _
             ByRef entriesread As Integer, _
             ByRef totalentries As Integer, _
             ByVal servertype As Integer, _
             ByVal domainname As String, _
             ByRef resume_handle As Integer) As Integer

    Private Declare Function NetApiBufferFree Lib "Netapi32.dll" Alias "NetApiBufferFree" _
            (ByVal lpBuffer As Integer) As Integer

    Public Features_DBOracle As Boolean = False
    Public Features_DBODBC As Boolean = False

    ''' <summary>
    ''' Key strings for the TripleDES helpers below, one per kind of stored password. Text encrypted
    ''' under one seed decrypts only under the same seed, so changing a seed makes values saved
    ''' earlier unreadable.
    ''' </summary>
    Public JetDBPasswordTDESKeySeed As String = "<JET_DB_PASSWORD_KEY_SEED>"

    Public DSNPasswordTDESKeySeed As String = "<DSN_PASSWORD_KEY_SEED>"

    Public MSSQLDBPasswordTDESKeySeed As String = "<MSSQL_DB_PASSWORD_KEY_SEED>"

    ''' <summary>
    ''' Sends a pair of native window messages to a ListBox or ComboBox and returns the reply to the
    ''' second one. Any other control type falls through both branches, so the function returns 0.
    ''' </summary>
    Public Function SetListIndex(ByRef lst As System.Windows.Forms.Control, ByVal NewIndex As Integer) As Integer
        If TypeOf lst Is System.Windows.Forms.ListBox Then
            SendMessage(lst.Handle.ToInt32, &H186, NewIndex, "0")
            Return SendMessage(lst.Handle.ToInt32, &H188, NewIndex, "0")
        ElseIf TypeOf lst Is System.Windows.Forms.ComboBox Then
            SendMessage(lst.Handle.ToInt32, &H14E, NewIndex, "0")
            Return SendMessage(lst.Handle.ToInt32, &H147, NewIndex, "0")
        End If
    End Function

    ''' <summary>
    ''' The cast makes overload resolution pick the Control version. Without it, this call would
    ''' resolve to itself and recurse.
    ''' </summary>
    Public Function SetListIndex(ByRef lst As System.Windows.Forms.ComboBox, ByVal NewIndex As Integer) As Integer
        Return SetListIndex(CType(lst, System.Windows.Forms.Control), NewIndex)
    End Function

    ''' <summary>
    ''' Selects the first item whose ToString equals NewListValue, ignoring case. With items "Red",
    ''' "GREEN", a value of "green" selects index 1 and returns True. No match, or an empty list,
    ''' leaves the selection alone and returns False.
    ''' </summary>
    Public Function SetComboIndexByListValuePreciseNonCaseSensitive(ByRef lst As System.Windows.Forms.ComboBox, ByVal NewListValue As String, Optional ByRef SetListIndex As Integer = 0) As Boolean
        Dim myCounter As Integer
        Dim myListVal As Object
        SetComboIndexByListValuePreciseNonCaseSensitive = False
        If lst.Items.Count > 0 Then
            For myCounter = 0 To lst.Items.Count - 1
                myListVal = lst.Items(myCounter)
                If myListVal.ToString.ToLower = NewListValue.ToLower Then
                    ' The ByRef parameter named SetListIndex hides the module function inside this
                    ' method, so the call must be qualified with the module name.
                    GeneralFuncs.SetListIndex(lst, myCounter)
                    SetComboIndexByListValuePreciseNonCaseSensitive = True
                    Exit For
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Fills both ByRef outputs in upper case and returns them joined as DOMAIN\USER. The identity
    ''' name is tried first; environment values fill whichever part is still empty.
    ''' </summary>
    Public Function GetWindowsDomainAndUser(ByRef strDomainName As String, ByRef strUserName As String) As String
        Dim strWindowsUser As String = ""
        strDomainName = ""
        strUserName = ""
        Try
            ' This is returned in the DOMAIN\User format, including .\ if on local machine.
            strWindowsUser = WindowsIdentity.GetCurrent().Name.ToUpper
        Catch ex As Exception
            ' Comes here if user is not logged in - e.g during unattended setup.
        End Try
        If strWindowsUser <> "" Then
            ' Splits at the first backslash, so OFFICE\CLERK gives domain OFFICE and user CLERK. A
            ' name without a backslash leaves both parts empty for the fallbacks below.
            Dim BS As Integer = strWindowsUser.IndexOf("\")
            If BS >= 0 Then
                strDomainName = strWindowsUser.Substring(0, BS)
                strUserName = strWindowsUser.Substring(BS + 1)
            End If
        End If
        ' Fallback order is the Environment.UserName property, then the expanded %USERDOMAIN% and
        ' %USERNAME% variables.
        If strUserName = "" Then strUserName = System.Environment.UserName
        If strDomainName = "" Then strDomainName = System.Environment.ExpandEnvironmentVariables("%USERDOMAIN%")
        If strUserName = "" Then strUserName = System.Environment.ExpandEnvironmentVariables("%USERNAME%")
        If strDomainName <> "" Then strDomainName = strDomainName.ToUpper
        If strUserName <> "" Then strUserName = strUserName.ToUpper
        Return strDomainName & "\" & strUserName
    End Function

    ''' <summary>
    ''' Resolves a Jet database path to its network form and, for UNC paths, to the host name. Paths
    ''' shorter than two characters leave both outputs empty.
    ''' </summary>
    Public Sub GetLocationFromJetPath(ByVal JetPath As String, ByRef HostName As String, ByVal getHostName As Boolean, ByRef DBPath As String, ByVal getDBPath As Boolean)
        HostName = ""
        DBPath = ""
        If JetPath.Length > 1 Then
            ' A colon in the second position marks a drive-letter path such as X:\data\tp.mdb.
            ' Only those paths go through PathToUnc; any other path is kept as given.
            If JetPath.Chars(1) = ":" Then
                DBPath = NetworkShares.ShareCollection.PathToUnc(JetPath)
            Else
                DBPath = JetPath
            End If
            ' Host extraction runs only when the resolved path starts with \\. For example,
            ' \\FILESRV\data\tp.mdb yields FILESRV.
            If DBPath.StartsWith("\\") Then
                HostName = GetServerNameFromUNCPath(DBPath)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drops the leading two characters and returns the text up to the next backslash, upper-cased.
    ''' \\srv\share gives SRV, but \\srv alone gives an empty string. Input shorter than two
    ''' characters makes Substring throw.
    ''' </summary>
    Public Function GetServerNameFromUNCPath(ByVal UNCPath As String) As String
        Dim BackslashIndex As Integer
        UNCPath = UNCPath.Substring(2, UNCPath.Length - 2)
        BackslashIndex = UNCPath.IndexOf("\")
        If BackslashIndex > -1 Then
            Return UNCPath.Substring(0, BackslashIndex).ToUpper
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Compares dotted version strings part by part as integers. For example, 1.4.10 against 1.4.6
    ''' returns Newer, because 10 &gt; 6 in the third part, even though a text comparison would say
    ''' otherwise.
    ''' </summary>
    Public Function IsNewerVersion(ByVal strNewer As String, ByVal strOlder As String) As IsNewerVersionType
        Dim newerParts() As String
        Dim olderParts() As String
        Dim partIndex As Integer
        IsNewerVersion = IsNewerVersionType.Same

        newerParts = strNewer.Split("."c)
        olderParts = strOlder.Split("."c)
        ' The shorter list is padded with "0" parts, so 1.4 and 1.4.0 compare as Same.
        If olderParts.GetUpperBound(0) < newerParts.GetUpperBound(0) Then
            partIndex = olderParts.GetUpperBound(0) + 1
            ReDim Preserve olderParts(newerParts.GetUpperBound(0))
            For partIndex = partIndex To olderParts.GetUpperBound(0)
                olderParts(partIndex) = "0"
            Next
        ElseIf olderParts.GetUpperBound(0) > newerParts.GetUpperBound(0) Then
            partIndex = newerParts.GetUpperBound(0) + 1
            ReDim Preserve newerParts(olderParts.GetUpperBound(0))
            For partIndex = partIndex To newerParts.GetUpperBound(0)
                newerParts(partIndex) = "0"
            Next
        End If
        partIndex = 0
        Do
            ' NumberStyles.None accepts digits only, with no sign, spaces or decimal point. A part
            ' such as 2b on either side is skipped and treated as equal.
            If IsNumeric(newerParts(partIndex), System.Globalization.NumberStyles.None) And IsNumeric(olderParts(partIndex), System.Globalization.NumberStyles.None) Then
                If Convert.ToInt32(newerParts(partIndex)) > Convert.ToInt32(olderParts(partIndex)) Then
                    IsNewerVersion = IsNewerVersionType.Newer
                ElseIf Convert.ToInt32(newerParts(partIndex)) < Convert.ToInt32(olderParts(partIndex)) Then
                    IsNewerVersion = IsNewerVersionType.Older
                End If
            End If
            ' The loop stops at the first differing part or after the last part. Equal lists leave
            ' the initial Same.
            partIndex += 1
        Loop Until IsNewerVersion <> IsNewerVersionType.Same Or partIndex > olderParts.GetUpperBound(0)
    End Function

    ''' <summary>
    ''' Empty and whitespace-only strings are rejected before parsing. Parsing uses the invariant
    ''' culture, so results do not depend on the user's regional settings.
    ''' </summary>
    Public Function IsNumeric(ByVal s As String, ByVal style As System.Globalization.NumberStyles) As Boolean
        If s = "" Then
            Return False
        ElseIf s.Trim = "" Then
            Return False
        Else
            Dim d As Double
            Return Double.TryParse(s, style, System.Globalization.NumberFormatInfo.InvariantInfo, d)
        End If
    End Function

    ''' <summary>
    ''' Prefixes the full exception text, stack included, with a marker chosen by Critical, then
    ''' appends it through the text overload.
    ''' </summary>
    Public Sub LogEvent(ByVal ex As Exception, ByVal Critical As Boolean, Optional ByVal logFileName As String = "")
        If Critical Then
            LogEvent("EXCEPTION CAUGHT - " & ex.ToString, logFileName)
        Else
            LogEvent("Non critical exception - " & ex.ToString, logFileName)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the log file; the default path is the executing assembly's location plus .log. A
    ''' missing file is not an error.
    ''' </summary>
    Public Sub LogClear(Optional ByVal logFileName As String = "")
        If logFileName = "" Then
            logFileName = String.Concat(System.Reflection.Assembly.GetExecutingAssembly.Location, ".log")
        End If
        If File.Exists(logFileName) Then
            File.Delete(logFileName)
        End If
    End Sub

    ''' <summary>
    ''' Appends one line to the log, stamped with the long date and long time. The default path is
    ''' the same as in LogClear.
    ''' </summary>
    Public Sub LogEvent(ByVal TextToLog As String, Optional ByVal logFileName As String = "")
        If logFileName = "" Then
            logFileName = String.Concat(System.Reflection.Assembly.GetExecutingAssembly.Location, ".log")
        End If
        Dim myStreamWriter As System.IO.StreamWriter
        Dim myFileStream As System.IO.FileStream
        Dim myFileMode As FileMode
        Dim TxtToLog As String
        TxtToLog = System.DateTime.Now.ToLongDateString & " " & System.DateTime.Now.ToLongTimeString & " - " & TextToLog & System.Environment.NewLine
        'If the file exists, it's opened; otherwise, a new file is created. The file pointer is positioned at the end of the file.
        myFileMode = FileMode.OpenOrCreate
        myFileStream = New System.IO.FileStream(logFileName, myFileMode, System.IO.FileAccess.ReadWrite)
        myStreamWriter = New System.IO.StreamWriter(myFileStream)
        ' This seek is what makes the write an append. OpenOrCreate alone opens at position 0, so
        ' without it new text would overwrite the start of the file.
        myStreamWriter.BaseStream.Seek(0, SeekOrigin.End)
        myStreamWriter.Write(TxtToLog)
        myStreamWriter.Flush()
        myStreamWriter.Close()
    End Sub

    ''' <summary>
    ''' Lists hosts that announce themselves as SQL Server on the network, by way of GetServerList.
    ''' </summary>
    Public Function GetSQLServerList(Optional ByRef ErrorDescription As String = "") As String()
        Return GetServerList(SV_TYPE_SQLSERVER, ErrorDescription)
    End Function
    ''' <summary>
    ''' Returns the names reported by NetServerEnum, in the order given. The result is Nothing when
    ''' no entries are read. It is also Nothing when an exception occurs, in which case
    ''' ErrorDescription receives its text.
    ''' </summary>
    Public Function GetServerList(ByVal serverType As Integer, Optional ByRef ErrorDescription As String = "") As String()
        Dim bufferAddress As Integer
        Dim entryAddress As Integer
        Dim dStr As String
        Dim AllServers() As String
        Dim nLoop As Integer, BufByte As Integer, numserver As Integer

        Dim tServer As ServerInfo

        Try
            NetServerEnum(0, 101, bufferAddress, -1, BufByte, numserver, serverType, dStr, 0)
            entryAddress = bufferAddress
            For nLoop = 0 To BufByte - 1
                tServer = Marshal.PtrToStructure(New IntPtr(entryAddress), GetType(ServerInfo))
                ' Each record is Marshal.SizeOf(ServerInfo) bytes long, so the address steps by
                ' that size to reach the next entry.
                entryAddress += Marshal.SizeOf(tServer)

                ' The array stays Nothing until the first entry, then grows by one slot for each
                ' name.
                If Not IsArray(AllServers) Then
                    ReDim AllServers(0)
                Else
                    ReDim Preserve AllServers(AllServers.GetUpperBound(0) + 1)
                End If
                AllServers(AllServers.GetUpperBound(0)) = tServer.Name

            Next
            GetServerList = AllServers
        Catch ex As Exception
            ErrorDescription = ex.ToString
        Finally
            ' The native buffer is freed in Finally, so it is released even if reading an entry
            ' throws.
            NetApiBufferFree(bufferAddress)
            GC.Collect()
        End Try
    End Function
    ''' <summary>
    ''' Field order and types must match the native level-101 record. Reordering them would misread
    ''' every entry after the first field.
    ''' </summary>
    Private Structure ServerInfo
        Public Platform_ID As Integer
        <MarshalAs(UnmanagedType.LPWStr)> _
        Public Name As String
        Public Version_Major As Integer
        Public Version_Minor As Integer
        Public Type As Integer
        <MarshalAs(UnmanagedType.LPWStr)> _
        Public Comment As String
    End Structure
    ''' <summary>
    ''' Connects to MASTER on ServerName with Windows authentication and a 5-second timeout, and
    ''' returns the database names as an array. A connection or query failure shows a message box
    ''' and returns Nothing.
    ''' </summary>
    Public Function GetSQLDatabaseList(ByVal ServerName As String, Optional ByRef ErrorDescription As String = "") As String()
        Dim strConnection As String = "Data Source=" & ServerName & ";Initial Catalog=MASTER;Integrated Security=SSPI;Connection Timeout=5;"
        Dim strSQL As String = "SELECT name FROM sysdatabases WHERE sid <> 0x01"
        Dim mySQLConnection As System.Data.SqlClient.SqlConnection
        mySQLConnection = New System.Data.SqlClient.SqlConnection
        mySQLConnection.ConnectionString = strConnection
        Try
            mySQLConnection.Open()
        Catch ex As Exception
            MessageBox.Show("Error connecting to SQL Server - " & ex.Message, ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Function
        End Try
        Dim mySQLCmd As System.Data.SqlClient.SqlCommand
        Dim myReader As System.Data.SqlClient.SqlDataReader
        'Set up SQL Command
        mySQLCmd = New System.Data.SqlClient.SqlCommand
        mySQLCmd.CommandText = strSQL
        mySQLCmd.Connection = mySQLConnection
        'Execute 
        Try
            myReader = mySQLCmd.ExecuteReader
        Catch ex As Exception
            MessageBox.Show("Error reading database list from SQL Server - " & ex.Message, ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            mySQLConnection.Close()
            Exit Function
        End Try
        ' The array grows one slot per row. If no rows come back, the function returns Nothing,
        ' the same as on failure.
        If myReader.HasRows Then
            While myReader.Read
                If Not IsArray(GetSQLDatabaseList) Then
                    ReDim GetSQLDatabaseList(0)
                Else
                    ReDim Preserve GetSQLDatabaseList(GetSQLDatabaseList.GetUpperBound(0) + 1)
                End If
                GetSQLDatabaseList.SetValue(myReader.GetString(0), GetSQLDatabaseList.GetUpperBound(0))
            End While
        End If
        myReader.Close()
        mySQLConnection.Close()
    End Function

    ''' <summary>
    ''' The key is the 16-byte MD5 hash of strTDESKey's ASCII bytes. Input is read as ASCII, so
    ''' characters outside that range do not survive the round trip. The ciphertext is padded to
    ''' 8-byte blocks and returned as Base64; for example, 5 characters become 8 bytes and then 12
    ''' Base64 characters. On failure it returns an empty string and sets Ex.
    ''' </summary>
    Public Function EncryptStringTripleDES(ByVal Input As String, ByVal strTDESKey As String, ByRef Ex As Exception) As String
        Dim strOutput As String = ""
        Ex = Nothing
        Try
            'Turn the "key" string into a byte array of MD5 hash values
            Dim objMD5 As System.Security.Cryptography.MD5CryptoServiceProvider = New MD5CryptoServiceProvider
            Dim DesKeyArray() As Byte = objMD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(strTDESKey))
            objMD5 = Nothing

            'Initialize a TripleDES encryption object
            Dim objTDES As New TripleDESCryptoServiceProvider
            objTDES.Key = DesKeyArray
            objTDES.Mode = CipherMode.ECB
            Dim objEncryptor As ICryptoTransform = objTDES.CreateEncryptor
            Dim InputBuff() As Byte = ASCIIEncoding.ASCII.GetBytes(Input)
            Dim OutputBuff() As Byte

            'Do the encryption
            OutputBuff = objEncryptor.TransformFinalBlock(InputBuff, 0, InputBuff.Length)
            strOutput = Convert.ToBase64String(OutputBuff)
            objTDES = Nothing
        Catch exc As Exception
            Ex = exc
        End Try
        Return strOutput
    End Function
    ''' <summary>
    ''' Reverses EncryptStringTripleDES, so it needs the same key string. Input that is not Base64,
    ''' or a wrong key, ends in the Catch: the result is an empty string and Ex is set.
    ''' </summary>
    Public Function DecryptStringTripleDES(ByVal Input As String, ByVal strTDESKey As String, ByRef Ex As Exception) As String
        Dim strOutput As String = ""
        Ex = Nothing
        Try
            'Turn the "key" string into a byte array of MD5 hash values
            Dim objMD5 As System.Security.Cryptography.MD5CryptoServiceProvider = New MD5CryptoServiceProvider
            Dim DesKeyArray() As Byte = objMD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(strTDESKey))
            objMD5 = Nothing

            'Initialize a TripleDES decryption object
            Dim objTDES As New TripleDESCryptoServiceProvider
            objTDES.Key = DesKeyArray
            objTDES.Mode = CipherMode.ECB
            Dim objDecryptor As ICryptoTransform = objTDES.CreateDecryptor
            Dim InputBuff() As Byte = Convert.FromBase64String(Input)
            Dim OutputBuff() As Byte

            'Do the decryption
            OutputBuff = objDecryptor.TransformFinalBlock(InputBuff, 0, InputBuff.Length)
            strOutput = ASCIIEncoding.ASCII.GetString(OutputBuff)
            objTDES = Nothing
        Catch exc As Exception
            Ex = exc
        End Try
        Return strOutput
    End Function
    ''' <summary>
    ''' Delegate types for callbacks that add a ProgressItem with text and a status and return it,
    ''' or that update an existing item's text and status.
    ''' </summary>
    Friend Delegate Function AddProgressItemCallBack(ByVal [text] As String, ByVal [success] As ProgressItem.ProgressStatus) As ProgressItem
    Friend Delegate Sub UpdateProgressItemCallBack(ByVal theProgressItem As ProgressItem, ByVal [text] As String, ByVal [success] As ProgressItem.ProgressStatus)
End Module
''' <summary>
''' Fetches the shell's small or large icon for a path and hands back a managed copy, so the native
''' handle can be destroyed at once.
''' </summary>
Public Class ExtractIcon

    Private Declare Auto Function SHGetFileInfo Lib "shell32" (ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlagsn As SHGFI) As Integer
    Private Declare Function DestroyIcon Lib "user32" (ByVal hIcon As IntPtr) As Integer

    Public Enum IconType
        SmallIcon = &H1
        LargeIcon = &H0
    End Enum

    ''' <summary>
    ''' Passed ByRef to SHGetFileInfo, which fills it in. Only hIcon is read afterwards.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As Integer
        <MarshalAs(UnmanagedType.LPStr)> Public szDisplayName As String
        <MarshalAs(UnmanagedType.LPStr)> Public szTypeName As String
        ''' <summary>
        ''' Visual Basic structures cannot declare a parameterless constructor, so this one takes a
        ''' Boolean it ignores and only zeroes the fields.
        ''' </summary>
        Public Sub New(ByVal B As Boolean)
            hIcon = IntPtr.Zero
            iIcon = 0
            dwAttributes = 0
            szDisplayName = Nothing
            szTypeName = Nothing
        End Sub
    End Structure

    <Flags()> Private Enum SHGFI As Integer
        SmallIcon = &H1
        LargeIcon = &H0
        Icon = &H100
        DisplayName = &H200
        Typename = &H400
        SysIconIndex = &H4000
        UseFileAttributes = &H10
    End Enum

    Public Shared Function GetIcon(ByVal Path As String, Optional ByVal Ico As IconType = IconType.SmallIcon) As Icon
        Dim shfi As SHFILEINFO = New SHFILEINFO(True)
        Dim cbFileInfo As Integer = Marshal.SizeOf(shfi)
        Dim Flags As SHGFI

        ' UseFileAttributes together with the attribute value 256 asks the shell to choose the
        ' icon from the path's name and those attributes.
        Flags = SHGFI.Icon Or SHGFI.UseFileAttributes

        If Ico = IconType.SmallIcon Then
            ' Adding flags works like Or here because the size bits are not yet set. LargeIcon is
            ' 0, so that branch leaves Flags unchanged.
            Flags = Flags + SHGFI.SmallIcon
        Else
            Flags = Flags + SHGFI.LargeIcon
        End If

        SHGetFileInfo(Path, _
            256, _
            shfi, _
            cbFileInfo, _
            Flags)
        ' The icon is copied, so the handle that the shell made can be destroyed here.
        Dim fileIcon As Icon = CType(Icon.FromHandle(shfi.hIcon).Clone(), Icon)
        DestroyIcon(shfi.hIcon)
        Return fileIcon
    End Function
End Class
