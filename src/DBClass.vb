Imports ADOX
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.Text


Partial Public Class DBClass

#Region "Constants"

    ' Table prefix
    Private Const tableNamePrefix As String = "table"

    ' Table names
    Public Const TableNameBOSComputers As String = "tableBOSComputers"
    Public Const TableNameCatPrefix As String = "tableCat"
    Public Const TableNameCatType As String = "tableCatType"
    Public Const TableNameExtraSettings As String = "tableExtraSettings"
    Public Const TableNameGroup As String = "tableGroup"
    Public Const TableNameGroup_AssignedGlobal_Role As String = "tableGroupGlobRole"
    Public Const TableNameGroup_AssignedGroup_RoleName As String = "tableGroupGroupRole"
    Public Const TableNameGroup_AssignedPerson_RoleName As String = "tableGroupPersRole"
    Public Const TableNameGroup_AssignedTask_Role As String = "tableGroupTaskRole"
    Public Const TableNameGroup_WorkRule As String = "tableGroupWrkRule"
    Public Const TableNameGroupGroup As String = "tableGroupGroup"
    Public Const TableNameGroupPerson As String = "tableGroupPerson"
    Public Const TableNamePerson As String = "tablePerson"
    Public Const TableNamePerson_AssignedGlobal_Role As String = "tablePersGlobRole"
    Public Const TableNamePerson_AssignedGroup_Role As String = "tablePersGroupRole"
    Public Const TableNamePerson_AssignedPerson_Role As String = "tablePersPersRole"
    Public Const TableNamePerson_AssignedTask_Role As String = "tablePersTaskRole"
    Public Const TableNamePerson_WinID As String = "tablePersonWinID"
    Public Const TableNamePerson_WorkRule As String = "tablePersWrkRule"
    Public Const TableNameRole As String = "tableRole"
    Public Const TableNameSettings As String = "tableSettings"
    Public Const TableNameStatistics As String = "tableStatistics"
    Public Const TableNameTask As String = "tableTask"
    Public Const TableNameTaskCatPrefix As String = "tableTaskCat"
    Public Const TableNameTaskType As String = "tableTaskType"
    Public Const TableNameVersion As String = "tableVersion"
    Public Const TableNameWinIdentity As String = "tableWinIdentity"
    Public Const TableNameWorkItem As String = "tableWorkItem"
    Public Const TableNameWorkItemCatPrefix As String = "tableWorkItemCat"
    Public Const TableNameWorkRule As String = "tableWorkRule"

#End Region

#Region "Fields"

' Keep this comment handy to ensure that enough variables are initialised and reset in each of the separately declared Sub New(), ClearAllFields(), ClearDBRelatedFields() methods

    ' The database connection type used for the current session
    Private m_SelectedDBConnectionType As DBConnectionType = DBConnectionType.DefaultConnectionType

    ' MSSQL Server & Database, stored here as they must be common to both User and DBA credentials
    Private m_MSSqlServer As String = "$$$NOTSET$$$"
    ''' <summary>
    ''' "$$$NOTSET$$$" marks a value that has never been assigned. DBName checks for it, so keep the
    ''' same text in every reset.
    ''' </summary>
    Private m_MSSqlDatabase As String = "$$$NOTSET$$$"

    ' This next block of fields defines the user and DBA credentials for MSSQL authentication, if MSSQL databases are being used.
    Friend MSSQLAuthenticationDBASameAsUser As Boolean = True
    Friend MSSQLAuthenticationUser As MSSQLAuthenticationType = MSSQLAuthenticationType.DefaultAuthenticationType
    Friend MSSQLAuthenticationDBA As MSSQLAuthenticationType = MSSQLAuthenticationType.DefaultAuthenticationType
    Friend MSSQLUserIDUser As String = "$$$NOTSET$$$"
    Friend MSSQLUserIDDBA As String = "$$$NOTSET$$$"
    Friend MSSQLPasswordUser As String = "$$$NOTSET$$$"
    Friend MSSQLPasswordDBA As String = "$$$NOTSET$$$"

    ' This next block of fields defines the user and DBA MDB credentials, if MDB databases are being used.
    Private m_JetDBPath As String = "$$$NOTSET$$$"
    ' Password, if required for .MDB databases.
    Friend JetDBPassword As String = "$$$NOTSET$$$"


    ' Reset in ClearDBRelatedFields
    Friend strDatabaseVersion As String = ""
    
#End Region

#Region "Constructor / Initialisation"

    ' Initialise any managed fields here
    Public Sub New()
        ' Don't set anything here that will be invalidated by a change in the value of SelectedDBConnectionType.  This is because some other fields / values have a filed overload to set SelectedDBConnectionType.
        ' This can lead to an order dependency, so whenever SelectedDBConnectionType is set it should nominate the values EXPLICITLY!
        MyBase.New()
    End Sub

    ''' <summary>
    ''' This writes the backing fields directly, so none of the setters' cache clearing runs.
    ''' strDatabaseVersion keeps its value here and is reset only by ClearDBRelatedFields.
    ''' </summary>
    Friend Sub ClearAllFields()
        m_SelectedDBConnectionType = DBConnectionType.DefaultConnectionType
        m_MSSqlServer = "$$$NOTSET$$$"
        m_MSSqlDatabase = "$$$NOTSET$$$"
        MSSQLAuthenticationDBASameAsUser = True
        MSSQLAuthenticationUser = MSSQLAuthenticationType.DefaultAuthenticationType
        MSSQLAuthenticationDBA = MSSQLAuthenticationType.DefaultAuthenticationType
        MSSQLUserIDUser = "$$$NOTSET$$$"
        MSSQLUserIDDBA = "$$$NOTSET$$$"
        MSSQLPasswordUser = "$$$NOTSET$$$"
        MSSQLPasswordDBA = "$$$NOTSET$$$"
        m_JetDBPath = "$$$NOTSET$$$"
        JetDBPassword = "$$$NOTSET$$$"
    End Sub

    ''' <summary>
    ''' Put anything cached for one particular database here. The property setters call this
    ''' whenever the target database may have changed.
    ''' </summary>
    Private Sub ClearDBRelatedFields()
        ' An internal method to reset any fields that will be invalidated if a "new" DB is referenced
        strDatabaseVersion = ""
    End Sub

#End Region

#Region "Fields & Properties"

    ''' <summary>
    ''' The setter always drops cached per-database values, even when the new type equals the old
    ''' one. Set this before MSSqlServer, MSSqlDatabase or JetDBPath, because those setters only
    ''' clear the cache when the type already matches theirs.
    ''' </summary>
    Friend Property SelectedDBConnectionType() As DBConnectionType
        Get
            Return m_SelectedDBConnectionType
        End Get
        Set(ByVal Value As DBConnectionType)
            ClearDBRelatedFields()

            m_SelectedDBConnectionType = Value
        End Set
    End Property

    Friend Property MSSqlServer() As String
        Get
            Return m_MSSqlServer
        End Get
        Set(ByVal Value As String)
            ' The cache is cleared only while SQL Server is the selected type. Setting the server
            ' while Jet is selected keeps any version read from the Jet file.
            If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
                ' Reset any DB related fields if we're given a "new" DB to reference
                ' We're acting on the assumtion that since MSSqlDatabase is not set, then the current database is invalid.
                ' (Otherwise if the MSSqlServer field is being validly modified - ie. an existing database exists, then we can simply throw away the existing fields.
                ' As it stands we'll lose the existing values if we set the MSSqlServer field to an invalid value first, but that can be overcome by setting them again)
                ClearDBRelatedFields()
            End If

            m_MSSqlServer = Value
        End Set
    End Property

    Friend Property MSSqlDatabase() As String
        Get
            Return m_MSSqlDatabase
        End Get
        Set(ByVal Value As String)
            If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
                ' Reset any DB related fields if we're given a "new" DB to reference
                ' We're acting on the assumtion that since MSSqlDatabase is not set, then the current database is invalid.
                ' (Otherwise if the MSSqlServer field is being validly modified - ie. an existing database exists, then we can simply throw away the existing fields.
                ' As it stands we'll lose the existing values if we set the MSSqlServer field to an invalid value first, but that can be overcome by setting them again)
                ClearDBRelatedFields()
            End If

            m_MSSqlDatabase = Value
        End Set
    End Property

    Friend Property JetDBPath() As String
        Get
            Return m_JetDBPath
        End Get
        Set(ByVal Value As String)
            ' The cache is cleared only while Jet is selected, so choose the type first and then
            ' the path.
            If SelectedDBConnectionType = DBConnectionType.JetDB Then
                ' Reset any DB related fields if we're given a "new" DB to reference
                ClearDBRelatedFields()
            End If

            m_JetDBPath = Value
        End Set
    End Property

    ''' <summary>
    ''' SQL Server date literals are enclosed in single quotes, and Jet date literals in #
    ''' characters. Any other connection type throws.
    ''' </summary>
    Private ReadOnly Property strSQLDateSurrounder() As String
        Get
            Select Case SelectedDBConnectionType
                Case DBConnectionType.MSSqlDB
                    Return "'"
                Case DBConnectionType.JetDB
                    Return "#"
                Case Else
                    Throw New Exception(String.Format("Unexpected SelectedDBConnectionType in strSQLDateSurrounder - {0}", Convert.ToInt32(SelectedDBConnectionType)))
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Both engines are given month-first dates with no leading zeros, so the same format string
    ''' works for each.
    ''' </summary>
    Private ReadOnly Property strSQLDateFormat() As String
        Get
            Select Case SelectedDBConnectionType
                Case DBConnectionType.MSSqlDB
                    Return "M/d/yyyy"
                Case DBConnectionType.JetDB
                    Return "M/d/yyyy"
                Case Else
                    Throw New Exception(String.Format("Unexpected SelectedDBConnectionType in strSQLDateSurrounder - {0}", Convert.ToInt32(SelectedDBConnectionType)))
            End Select
        End Get
    End Property

    ''' <summary>
    ''' DBName returns "" until every part it needs has moved off the "$$$NOTSET$$$" marker. It also
    ''' returns "" for any other connection type. For example, server SRV and database Db1 give
    ''' "SRV\Db1".
    ''' </summary>
    Friend ReadOnly Property DBName() As String
        Get
            Dim ReturnString As String = ""
            If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
                ' SQL Server...
                If MSSqlServer <> "$$$NOTSET$$$" AndAlso MSSqlDatabase <> "$$$NOTSET$$$" Then
                    ' Both the server & database must be set, so...
                    ' Compound the server and database
                    ReturnString = MSSqlServer & "\" & MSSqlDatabase
                End If
            ElseIf SelectedDBConnectionType = DBConnectionType.JetDB Then
                ' .MDB...
                If JetDBPath <> "$$$NOTSET$$$" Then
                    ' The path must be set, so...
                    ReturnString = JetDBPath
                End If
            End If
            Return ReturnString
        End Get
    End Property

    ''' <summary>
    ''' An empty OverrideMSSqlDatabase means MSSqlDatabase is used. Callers pass "Master" to reach
    ''' the server when the target database may not exist yet. For example, server S, database D and
    ''' integrated security give "Data Source=S;Initial Catalog=D;Integrated Security=SSPI;". Values
    ''' are appended exactly as stored.
    ''' </summary>
    Friend ReadOnly Property ConnectionString(Optional ByVal OverrideMSSqlDatabase As String = "") As String
        ' Various objects expect a "connection string" to a database, which looks something like this - 
        '      Data Source = MyServer;Initial Catalog = MyDB;Integrated Security = SSPI;User ID=TestUserName;Password=TestPassword;
        '      Provider = Microsoft.Jet.OLEDB.4.0;Data Source = MyDatabase.mdb;User Id=TestUserName;Password=TestPassword;"
        Get
            ' 50 is only the starting capacity, and the builder grows as needed.
            Dim ReturnString As New StringBuilder(50)

            If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
                ' SQL Server...
                ' Set the user or DBA user ID and password depending on the value of MSSQLAuthenticationDBASameAsUser
                Dim MSSQLAuthentication As MSSQLAuthenticationType
                Dim User As String
                Dim Password As String

                If MSSQLAuthenticationDBASameAsUser Then
                    ' The credentials for the user are to be used
                    MSSQLAuthentication = MSSQLAuthenticationUser
                    User = MSSQLUserIDUser
                    Password = MSSQLPasswordUser
                Else
                    ' The credentials for the DBA are to be used
                    MSSQLAuthentication = MSSQLAuthenticationDBA
                    User = MSSQLUserIDDBA
                    Password = MSSQLPasswordDBA
                End If
                ReturnString.Append("Data Source=")
                ReturnString.Append(MSSqlServer)
                ReturnString.Append(";")
                ' Only the Initial Catalog differs between the two branches. The server and
                ' credentials are the same either way.
                If OverrideMSSqlDatabase = "" Then
                    ReturnString.Append("Initial Catalog=")
                    ReturnString.Append(MSSqlDatabase)
                    ReturnString.Append(";")
                Else
                    ReturnString.Append("Initial Catalog=")
                    ReturnString.Append(OverrideMSSqlDatabase)
                    ReturnString.Append(";")
                End If
                ' Only the SQLServer authentication type sends a user ID and password. Every other
                ' value falls through to Windows integrated security, and any stored credentials
                ' are ignored.
                If MSSQLAuthentication = MSSQLAuthenticationType.SQLServer Then
                    ReturnString.Append("User Id=")
                    ReturnString.Append(User)
                    ReturnString.Append(";Password=")
                    ReturnString.Append(Password)
                    ReturnString.Append(";")
                Else
                    ReturnString.Append("Integrated Security=SSPI;")
                End If
            ElseIf SelectedDBConnectionType = DBConnectionType.JetDB Then
                ' .MDB...
                If JetDBPath = "" OrElse JetDBPath.Trim = "" Then
                    ' If there is no path then don't even try to generate a connection string
                    Return ""
                End If
                ReturnString.Append("Provider=Microsoft.Jet.OLEDB.4.0;Data Source = ")
                ReturnString.Append(JetDBPath)
                ReturnString.Append(";")
                ' With no Jet password, the default "admin" account with an empty password is sent
                ' instead of leaving the password out.
                If JetDBPassword = "" Then
                    ' Some database access components simply don't seem to handle the absence of the password very well!
                    ReturnString.Append("User Id=admin;Password=;")
                Else
                    ReturnString.Append("Jet OLEDB:Database Password = ")
                    ReturnString.Append(JetDBPassword)
                    ReturnString.Append(";")
                End If
            Else
                Throw New Exception(String.Format("Unexpected value for SelectedDBConnectionType in ConnectionString ({0})", Convert.ToInt32(SelectedDBConnectionType)))
            End If

            Return ReturnString.ToString
        End Get
    End Property

    ' The current database version if this can be determined, otherwise throw an exception
    Friend ReadOnly Property DatabaseVersion() As String
        Get
            ' An empty string means not yet read. Once a non-empty version has been read, it is
            ' reused until ClearDBRelatedFields runs. An empty version column throws just as a
            ' failed query does.
            If strDatabaseVersion = "" Then
                Dim ErrorDescription As String = ""
                GetDBVersionInfo(, , strDatabaseVersion, ErrorDescription)
                If strDatabaseVersion = "" OrElse ErrorDescription <> "" Then
                    Throw New Exception("Error getting database version - " & ErrorDescription)
                End If
            End If
            Return strDatabaseVersion
        End Get
    End Property
#End Region

#Region "General Methods"

    ''' <summary>
    ''' Every non-empty password is replaced as plain text wherever it occurs, so a password "abc"
    ''' turns "Password=abc;" into "Password=********;" and also masks any other "abc" in the
    ''' message. Call this on any text built from ConnectionString before it is logged.
    ''' </summary>
    Private Function StarOutPasswords(ByVal initialString As String) As String
        ' An unabashed hack to remove (if it's known) a password from a string for error logging purposes 
        ' (this is required because passwords are stored plain-text in connection strings)
        If JetDBPassword <> "" Then
            initialString = initialString.Replace(JetDBPassword, "********")
        End If
        If MSSQLPasswordUser <> "" Then
            initialString = initialString.Replace(MSSQLPasswordUser, "********")
        End If
        If MSSQLPasswordDBA <> "" Then
            initialString = initialString.Replace(MSSQLPasswordDBA, "********")
        End If
        Return initialString
    End Function

    ''' <summary>
    ''' Failures in opening the connection or running the query come back as return codes with
    ''' ErrorDescription filled in. A missing row or a non-numeric value throws, wrapped with the
    ''' original exception as its inner exception. ErrorDescription becomes "" only after a value
    ''' has actually been read.
    ''' </summary>
    Private Function QueryCountRowsFromDatabase(ByVal strSQL As String, ByRef ErrorDescription As String, Optional ByVal OverrideMSSQLDatabase As String = "") As Integer
        ' Runs a SQL <strSQL> that is expected to return a single column - a count of the number rows in the DB, or some other value
        ' Returns Int32, > 0 indicates a number of rows, or other value are:
        '   -1      SQL query failed (check ErrorDescription for human-readable details)
        '   -2      SQL connection failed (check ErrorDescription for human-readable details)
        '   -4      Unknown failure

        ErrorDescription = "Unknown Error in QueryCountRowsFromDatabase method"
        Dim ReturnValue As Integer = -4
        Dim Reader As IDataReader

        Dim ConnectionString As String = Me.ConnectionString(OverrideMSSQLDatabase)

        ' Create connection, command and data reader
        Dim DBCommand As IDbCommand
        Dim DBConnection As IDbConnection
        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            DBConnection = New SqlConnection
            DBCommand = New SqlCommand
        ElseIf SelectedDBConnectionType = DBConnectionType.JetDB Then
            DBConnection = New OleDbConnection
            DBCommand = New OleDbCommand
        Else
            Throw New Exception(String.Format("Unexpected value for SelectedDBConnectionType in QueryCountRowsFromDatabase ({0})", Convert.ToInt32(SelectedDBConnectionType)))
        End If
        DBConnection.ConnectionString = ConnectionString

        Try
            Try
                DBConnection.Open()
            Catch ex As Exception
                ErrorDescription = String.Format("SQL query ({0}) failed - Couldn't open database connection ({1}) - {2}", strSQL, StarOutPasswords(ConnectionString), ex.Message)
                LogEvent(ErrorDescription, "")
                LogEvent(ex, False, "")
                ' Returning from inside the Try still runs the Finally block, so the connection is
                ' closed and disposed on the -1 and -2 paths too.
                Return -2
            End Try

            DBCommand.CommandText = strSQL
            DBCommand.Connection = DBConnection
            Try
                Reader = DBCommand.ExecuteReader
            Catch ex As Exception
                ErrorDescription = String.Format("SQL query ({0}) failed - {1}", strSQL, ex.Message)
                LogEvent(ErrorDescription, "")
                LogEvent(ex, False, "")
                Return -1
            End Try

            ' Only the first column of the first row is read, and any further rows or columns are
            ' ignored.
            If Reader.Read Then
                If IsNumeric(Convert.ToString(Reader.Item(0)), Globalization.NumberStyles.Integer) Then
                    ReturnValue = Convert.ToInt32(Reader.Item(0))
                Else
                    Throw New Exception(String.Format("Non-numeric value returned.  Value={0} Query={1}", Convert.ToString(Reader.Item(0)), strSQL))
                End If
            Else
                Throw New Exception(String.Format("No rows returned.  Query={0}", strSQL))
            End If
            ErrorDescription = ""
        Catch ex As Exception
            Throw New Exception("Error counting rows in database - " & ex.Message, ex)
        Finally
            ' Reader is still Nothing when the method returned before ExecuteReader, so it must be
            ' checked before it is closed.
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then
                ' If the reader is nothing or closed, then nothing needs to be done...
                Reader.Close()
                Reader.Dispose()
            End If
            If DBCommand IsNot Nothing Then
                ' If the command is nothing, then nothing needs to be done...
                DBCommand.Dispose()
            End If
            If DBConnection IsNot Nothing Then
                ' If the connection is nothing, then nothing needs to be done...
                DBConnection.Close()
                DBConnection.Dispose()
            End If
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' A connection or query failure never throws here. The caller gets an empty DataTable, and
    ''' ErrorDescription holds the message. An empty ErrorDescription is the only sign of success,
    ''' because a successful query can also return no rows.
    ''' </summary>
    Private Function GetDataTableFromDatabase(ByVal strSQL As String, ByRef ErrorDescription As String, Optional ByVal OverrideMSSQLDatabase As String = "") As DataTable
        ' Runs a SQL <strSQL> that is expected to return a DataTable - returns the DataTable, populates ErrorDescription 
        ' with "" for success, or details of any errors that occur otherwise.

        ErrorDescription = "Unknown Error in GetDataTableFromDatabase method"
        Dim ReturnDataTable As New DataTable

        Dim ConnectionString As String = Me.ConnectionString(OverrideMSSQLDatabase)

        ' Create connection, command, data adapter, dataset and datatable
        Dim DBCommand As IDbCommand
        Dim DBConnection As IDbConnection
        ' The SQL Server and Jet branches differ only in their provider classes. A change to one
        ' should be made to the other as well.
        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            DBConnection = New SqlConnection
            DBCommand = New SqlCommand
            Dim DBDataAdapter As IDbDataAdapter = New SqlDataAdapter
            DBConnection.ConnectionString = ConnectionString
            Try
                ' Try to open the database connection
                Dim ConnectionFailed As Boolean = False
                Try
                    DBConnection.Open()
                Catch ex As Exception
                    ErrorDescription = String.Format("SQL query ({0}) failed - Couldn't open database connection ({1}) - {2}", strSQL, StarOutPasswords(ConnectionString), ex.Message)
                    LogEvent(ErrorDescription, "")
                    LogEvent(ex, False, "")
                    ConnectionFailed = True
                End Try

                If Not ConnectionFailed Then
                    ' If the connection attempt failed the skip everything else
                    DBCommand.CommandText = strSQL
                    DBCommand.Connection = DBConnection
                    DirectCast(DBDataAdapter, SqlDataAdapter).SelectCommand = CType(DBCommand, SqlClient.SqlCommand)
                    Dim MyDataSet As New DataSet
                    Try
                        ' Try to run SQL query to fill the DataTable
                        DBDataAdapter.Fill(MyDataSet)
                        ' A batch that produces more than one result set, or none, is treated as a
                        ' query failure even when the statements themselves succeeded.
                        If MyDataSet.Tables.Count <> 1 Then
                            Throw New Exception(String.Format("Unexpected number of tables returned ({0}) for query ""{1}""", MyDataSet.Tables.Count, strSQL))
                        Else
                            ' If the SQL query succeeded, then populated the returning DataTable and exit with no error.
                            ReturnDataTable = MyDataSet.Tables.Item(0)
                            ErrorDescription = ""
                        End If
                    Catch ex As Exception
                        ' If the SQL query failed, then log the error, but proceeed with a blank datatable.
                        ErrorDescription = String.Format("SQL query ({0}) failed - {1}", strSQL, ex.Message)
                        LogEvent(ErrorDescription, "")
                        LogEvent(ex, False, "")
                    End Try
                End If
            Catch ex As Exception
                Throw New Exception("Error getting datatable from database - " & ex.Message, ex)
            Finally
                ' Cleanup
                If DBDataAdapter IsNot Nothing Then
                    ' If the dbDataAdapter is nothing, then nothing needs to be done...
                    If TypeOf DBDataAdapter Is SqlDataAdapter Then
                        DirectCast(DBDataAdapter, SqlDataAdapter).Dispose()
                    ElseIf TypeOf DBDataAdapter Is OleDbDataAdapter Then
                        DirectCast(DBDataAdapter, OleDbDataAdapter).Dispose()
                    End If
                End If
                If DBCommand IsNot Nothing Then
                    ' If the dbCommand is nothing, then nothing needs to be done...
                    DBCommand.Dispose()
                End If
                If DBConnection IsNot Nothing Then
                    ' If the dbCommand is nothing, then nothing needs to be done...
                    DBConnection.Close()
                    DBConnection.Dispose()
                End If
            End Try
        ElseIf SelectedDBConnectionType = DBConnectionType.JetDB Then

            DBConnection = New OleDbConnection
            DBCommand = New OleDbCommand
            Dim DBDataAdapter As IDbDataAdapter = New OleDbDataAdapter
            DBConnection.ConnectionString = ConnectionString
            Try
                ' Try to open the database connection
                Dim ConnectionFailed As Boolean = False
                Try
                    DBConnection.Open()
                Catch ex As Exception
                    ErrorDescription = String.Format("SQL query ({0}) failed - Couldn't open database connection ({1}) - {2}", strSQL, StarOutPasswords(ConnectionString), ex.Message)
                    LogEvent(ErrorDescription, "")
                    LogEvent(ex, False, "")
                    ConnectionFailed = True
                End Try

                If Not ConnectionFailed Then
                    ' If the connection attempt failed the skip everything else
                    DBCommand.CommandText = strSQL
                    DBCommand.Connection = DBConnection
                    DirectCast(DBDataAdapter, OleDbDataAdapter).SelectCommand = CType(DBCommand, OleDbCommand)
                    Dim MyDataSet As New DataSet
                    Try
                        ' Try to run SQL query to fill the DataTable
                        DBDataAdapter.Fill(MyDataSet)
                        If MyDataSet.Tables.Count <> 1 Then
                            Throw New Exception(String.Format("Unexpected number of tables returned ({0}) for query ""{1}""", MyDataSet.Tables.Count, strSQL))
                        Else
                            ' If the SQL query succeeded, then populated the returning DataTable and exit with no error.
                            ReturnDataTable = MyDataSet.Tables.Item(0)
                            ErrorDescription = ""
                        End If
                    Catch ex As Exception
                        ' If the SQL query failed, then log the error, but proceeed with a blank datatable.
                        ErrorDescription = String.Format("SQL query ({0}) failed - {1}", strSQL, ex.Message)
                        LogEvent(ErrorDescription, "")
                        LogEvent(ex, False, "")
                    End Try
                End If
            Catch ex As Exception
                Throw New Exception("Error getting datatable from database - " & ex.Message, ex)
            Finally
                ' Cleanup
                If DBDataAdapter IsNot Nothing Then
                    ' If the dbDataAdapter is nothing, then nothing needs to be done...
                    If TypeOf DBDataAdapter Is SqlDataAdapter Then
                        DirectCast(DBDataAdapter, SqlDataAdapter).Dispose()
                    ElseIf TypeOf DBDataAdapter Is OleDbDataAdapter Then
                        DirectCast(DBDataAdapter, OleDbDataAdapter).Dispose()
                    End If
                End If
                If DBCommand IsNot Nothing Then
                    ' If the dbCommand is nothing, then nothing needs to be done...
                    DBCommand.Dispose()
                End If
                If DBConnection IsNot Nothing Then
                    ' If the dbCommand is nothing, then nothing needs to be done...
                    DBConnection.Close()
                    DBConnection.Dispose()
                End If
            End Try
        Else
            Throw New Exception(String.Format("Unexpected value for SelectedDBConnectionType in GetDataTableFromDatabase ({0})", Convert.ToInt32(SelectedDBConnectionType)))
        End If

        Return ReturnDataTable
    End Function

    ''' <summary>
    ''' tableName is placed into the SQL unquoted, so it must be a plain table name such as the
    ''' constants at the top of this class. Any code other than those listed, including -4, throws.
    ''' </summary>
    Private Function QueryTableHasRows(ByVal tableName As String, ByRef ErrorDescription As String, ByRef RowCount As Long) As TableHasRowsType
        ' Determines and returns if a particular table has any rows, possible values are "Yes", "No" 
        ' Throws an error with an explanitory message otherwise

        Dim intRowCount As Long = QueryCountRowsFromDatabase("SELECT Count(*) FROM " & tableName, ErrorDescription, "")
        RowCount = intRowCount
        Select Case intRowCount
            Case 0
                Return TableHasRowsType.No
            Case Is > 0
                Return TableHasRowsType.Yes
            Case -1
                Return TableHasRowsType.SQLQueryError
            Case -2
                Return TableHasRowsType.SQLConnectionError
            Case -3
                Return TableHasRowsType.SQLDatabaseNotSet
            Case Else
                Throw New Exception(String.Format("Unexpected RowCount returned from QueryCountRowsFromDatabase in QueryTableHasRows ({0})", RowCount))
        End Select
    End Function

    ''' <summary>
    ''' The returned string is either "" or a complete error message, never a bare code. If the
    ''' command fails or the connection cannot be opened, RowCount keeps the value it was passed.
    ''' </summary>
    Private Function ExecuteNonQueryOnDatabase(ByVal strSQL As String, Optional ByVal OverrideMSSQLDatabase As String = "", Optional ByRef RowCount As Integer = -4, Optional ByRef CommandTimeOut As Integer = -1) As String
        ' Runs  aSQL <strSQL> NonQuery (eg UPDATE data) against the current database with optional override 
        ' database name, optionally (if provided) updates RowCount with the number of rows affected, 
        ' sets CommandTimeOut if that value is provided.

        ' Returns "" with success
        ' "-1" - failure in executing <strSQL>, check the returned string for details.
        ' "-2" - failure in opening the database connection, check the returned string for details.

        Dim ReturnValue As String = "Unknown Error in ExecuteNonQueryOnDatabase method"

        Dim ConnectionString As String = Me.ConnectionString(OverrideMSSQLDatabase)

        ' Create connection, command 
        Dim dbCommand As IDbCommand
        Dim dbConnection As IDbConnection
        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            dbConnection = New SqlConnection
            dbCommand = New SqlCommand
        ElseIf SelectedDBConnectionType = DBConnectionType.JetDB Then
            dbConnection = New OleDbConnection
            dbCommand = New OleDbCommand
        Else
            Throw New Exception(String.Format("Unexpected SelectedDBConnectionType in ExecuteNonQueryOnDatabase.  {0}", Convert.ToInt32(SelectedDBConnectionType)))
        End If
        dbConnection.ConnectionString = ConnectionString
        Try
            ' Try to open the database connection
            Dim ConnectionFailed As Boolean = False
            Try
                dbConnection.Open()
            Catch ex As Exception
                ReturnValue = String.Format("SQL query ({0}) failed - Couldn't open database connection ({1}) - {2}", strSQL, StarOutPasswords(ConnectionString), ex.Message)
                LogEvent(ReturnValue, "")
                LogEvent(ex, False, "")
                ConnectionFailed = True
            End Try

            If Not ConnectionFailed Then
                ' If the connection attempt failed then skip everything else
                dbCommand.CommandText = strSQL
                dbCommand.Connection = dbConnection
                ' A value of -1 or less leaves the provider's default timeout in place. In
                ' ADO.NET, 0 means the command waits without limit.
                If CommandTimeOut > -1 Then
                    ' Set the command timeout if requested
                    dbCommand.CommandTimeout = CommandTimeOut
                End If
                Try
                    ' Try to run SQL NonQuery to update data
                    RowCount = dbCommand.ExecuteNonQuery
                    ReturnValue = ""
                Catch ex As Exception
                    ReturnValue = String.Format("SQL command ({0}) failed - {1}", strSQL, ex.Message)
                    LogEvent(ReturnValue, "")
                    LogEvent(ex, False, "")
                End Try

            End If

        Catch ex As Exception
            Throw New Exception(String.Format("Error in ExecuteNonQueryOnDatabase - {0}", ex.Message), ex)
        Finally
            ' Cleanup
            If dbCommand IsNot Nothing Then
                ' If the command is nothing there is nothing to finalise.
                dbCommand.Dispose()
            End If
            If dbConnection IsNot Nothing Then
                ' If the connection is nothing there is nothing to finalise.
                dbConnection.Close()
                dbConnection.Dispose()
            End If
        End Try

        Return ReturnValue
    End Function

    Friend Function DatabaseExists() As Boolean
        ' Look up & determine if the database exists
        Dim DatabaseReallyExists As Boolean = False
        Dim ReturnCount As Integer
        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            Dim ErrorDescription As String = ""
            ' The existence check runs against the Master catalog, because the target database may
            ' not exist. Single quotes in the name are doubled, so a'b becomes 'a''b'.
            ReturnCount = QueryCountRowsFromDatabase("SELECT count(*) FROM sysdatabases WHERE name='" & Replace(MSSqlDatabase, "'", "''") & "'", ErrorDescription, "Master")
            ' Any connection or query error throws, so a server that cannot be reached is never
            ' reported as "does not exist".
            If ErrorDescription <> "" Then
                Throw New Exception(ErrorDescription)
            ElseIf ReturnCount < 0 Then
                Throw New Exception(String.Format("Unexpected return from QueryCountRowsFromDatabase ({0}) in DatabaseExists", ReturnCount))
            End If
            DatabaseReallyExists = (ReturnCount > 0)
        ElseIf SelectedDBConnectionType = DBConnectionType.JetDB Then
            ' For Jet, existence means only that the file is present. The file is not opened or
            ' validated.
            DatabaseReallyExists = File.Exists(JetDBPath)
        Else
            Throw New Exception(String.Format("Unexpected value for SelectedDBConnectionType in DatabaseExists ({0})", Convert.ToInt32(SelectedDBConnectionType)))
        End If

        Return DatabaseReallyExists
    End Function

    Friend Function SQLDropDatabase() As String
        ' Some databases (like SQL Server) allow us to kill all the non-system processes that are stopping a DROP DATABASE command from working.
        ' Other databases (like Microsoft Access Jet) don't allow for this, so simply dropping the database will have to suffice.
        ' Side note - VB6 version of this command used to run a "kill" for Jet databases, but that was pointless because Jet databases don't have processes!

        ' Returns "" with success, an error description if something went wrong otherwise.

        Dim ReturnString As String = "Unknown Error in SQLDropDatabase method"
        Dim KilledProcesses As Integer
        Dim JetKilledProcesses As Integer

        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            ' First, kill any non-system processes
            ReturnString = KillSleepingProcessesInSQLConnectionPool(KilledProcesses)
            If ReturnString <> "" Then
                Return ReturnString
            End If

            ' Now attempt to drop the database
            ReturnString = "Unknown Error in SQLDropDatabase method (2)"
            ' The drop runs from Master because a database cannot be dropped while the connection
            ' is using it. Closing brackets in the name are doubled, so a]b becomes [a]]b].
            ReturnString = ExecuteNonQueryOnDatabase("DROP DATABASE [" & Replace(MSSqlDatabase, "]", "]]") & "]", "Master")

            If ReturnString <> "" Then
                Return ReturnString
            End If

            ' Release all connections stored in the pool of the given connection
            ReleaseKilledPooledConnections(KilledProcesses)
            ReturnString = ""
        ElseIf SelectedDBConnectionType = DBConnectionType.JetDB Then
            ' First, kill any non-system processes
            ' NB - Jet doesn't have any processes per se, however the VB6 version of this code used to pretend it did ;-)
            ReturnString = KillSleepingProcessesInSQLConnectionPool(JetKilledProcesses)
            If ReturnString <> "" Then
                Return ReturnString
            End If

            ' Now attempt to drop the database
            ' NB - We can't send a DROP DATABASE command either via the UI SELECT Query tool, or via ADO provider, so we'll just whack the file instead
            ReturnString = "Unknown Error in RestoreDatabase method (2)"
            Try
                ' File.Delete does not throw when the file is already missing, so dropping a Jet
                ' database that does not exist still counts as success.
                File.Delete(JetDBPath)
                ReturnString = ""
            Catch ex As Exception
                ReturnString = String.Format("Couldn't drop MDB database ({0}) - {1}", JetDBPath, ex.Message)
                LogEvent(ReturnString, "")
                LogEvent(ex, False, "")
            End Try

            If ReturnString <> "" Then
                Return ReturnString
            End If

            ' Release all connections stored in the pool of the given connection
            ReleaseKilledPooledConnections(JetKilledProcesses)
            ReturnString = ""

        Else
            Throw New Exception(String.Format("Unexpected SelectedDBConnectionType in SQLDropDatabase.  {0}", Convert.ToInt32(SelectedDBConnectionType)))
        End If
        Return ReturnString
    End Function

    Friend Function SQLCreateDatabase(ByVal theAddProgressItemCallBack As AddProgressItemCallBack, ByVal theUpdateProgressItemCallBack As UpdateProgressItemCallBack, ByVal DropExisting As Boolean) As String
        ' Creates a new (blank) database, DropExisting as required.
        ' Returns "" on success, otherwise an error description is returned.

        Dim ReturnString As String = "Unknown Error in SQLCreateDatabase method"

        ' First, drop any old database
        Dim dropProgressItem As ProgressItem
        ' DatabaseExists can throw for SQL Server, and that exception leaves this method before
        ' any progress item is added. The drop step runs only when DropExisting is true.
        If DropExisting AndAlso Me.DatabaseExists Then
            dropProgressItem = theAddProgressItemCallBack.Invoke("      Deleting existing database", ProgressItem.ProgressStatus.Working)
            ReturnString = Me.SQLDropDatabase
            If ReturnString = "" Then
                theUpdateProgressItemCallBack.Invoke(dropProgressItem, "$$$NOTSET$$$", ProgressItem.ProgressStatus.Success)
                ReturnString = "Unknown Error in SQLCreateDatabase method (2)"
            Else
                theUpdateProgressItemCallBack.Invoke(dropProgressItem, "$$$NOTSET$$$", ProgressItem.ProgressStatus.Failure)
                ' A failed drop stops here, so no creation is attempted over a database that could
                ' not be removed.
                Return ReturnString
            End If
        End If

        ' Now do the work
        Dim createProgressItem As ProgressItem = theAddProgressItemCallBack.Invoke("      Creating blank database", ProgressItem.ProgressStatus.Working)
        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            ' Like the drop, the creation runs from Master, with the database name quoted the same
            ' way.
            ReturnString = Me.ExecuteNonQueryOnDatabase("CREATE DATABASE [" & Replace(MSSqlDatabase, "]", "]]") & "]", "Master")
        ElseIf SelectedDBConnectionType = DBConnectionType.JetDB Then
            Dim strPassword As String
            If JetDBPassword = "" OrElse JetDBPassword = "$$$NOTSET$$$" Then
                strPassword = ""
            Else
                ' The password clause is added only when a Jet password is set. Otherwise the file
                ' is created without one.
                strPassword = "Jet OLEDB:Database Password = " & JetDBPassword & ";"
            End If
            Dim ThisAccessCatalog As ADOX.Catalog
            ThisAccessCatalog = New ADOX.Catalog
            Try
                ' 4.0 represents Jet 4.0
                ThisAccessCatalog.Create(String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Engine Type={0};Data Source={1};{2}", JetVersion, JetDBPath, strPassword))
                ReturnString = ""
            Catch ex As Exception
                ReturnString = String.Format("Couldn't create MDB database ({0}) - {1}", JetDBPath, ex.Message)
                LogEvent(ReturnString, "")
                LogEvent(ex, False, "")
            End Try
        Else
            Throw New Exception(String.Format("Unexpected SelectedDBConnectionType in DropDatabase.  {0}", Convert.ToInt32(SelectedDBConnectionType)))
        End If
        ' Whenever a creation was attempted, its progress item is closed with either success or
        ' failure, so the caller's progress list is never left showing Working.
        If ReturnString = "" Then
            theUpdateProgressItemCallBack.Invoke(createProgressItem, "$$$NOTSET$$$", ProgressItem.ProgressStatus.Success)
        Else
            theUpdateProgressItemCallBack.Invoke(createProgressItem, "$$$NOTSET$$$", ProgressItem.ProgressStatus.Failure)
        End If
        Return ReturnString

    End Function


    ''' <summary>
    ''' The three outputs are reset to "" before the query runs, so on any failure the caller sees
    ''' empty strings with ErrorDescription set. Only the first row of tableVersion is read. A
    ''' missing column or a NULL value leaves its output as "". Values are trimmed.
    ''' </summary>
    Public Sub GetDBVersionInfo(Optional ByRef MinimumBOSVersion As String = "", Optional ByRef MinimumMSOIVersion As String = "", Optional ByRef DatabaseVersion As String = "", Optional ByRef ErrorDescription As String = "")
        ' Returns 3 values from the tableVersion database table

        Dim MyDataTable As DataTable
        MinimumBOSVersion = ""
        MinimumMSOIVersion = ""
        DatabaseVersion = ""

        Dim strSQL As String = "SELECT MinimumBOSVersion, MinimumMSOIVersion, DatabaseVersion FROM tableVersion"

        MyDataTable = GetDataTableFromDatabase(strSQL, ErrorDescription, "")

        ' A successful query on an empty tableVersion leaves all three values "" with no error.
        ' DatabaseVersion treats that case as a failure.
        If ErrorDescription = "" AndAlso MyDataTable.Rows.Count > 0 Then
            ' If ErrorDescription is not "" then MyDataTable will be empty (ie. there will be 0 rows)
            If MyDataTable.Columns.Contains("MinimumBOSVersion") AndAlso Not TypeOf (MyDataTable.Rows(0).Item("MinimumBOSVersion")) Is DBNull Then
                MinimumBOSVersion = Convert.ToString(MyDataTable.Rows(0).Item("MinimumBOSVersion")).Trim
            End If
            If MyDataTable.Columns.Contains("MinimumMSOIVersion") AndAlso Not TypeOf (MyDataTable.Rows(0).Item("MinimumMSOIVersion")) Is DBNull Then
                MinimumMSOIVersion = Convert.ToString(MyDataTable.Rows(0).Item("MinimumMSOIVersion")).Trim
            End If
            If MyDataTable.Columns.Contains("DatabaseVersion") AndAlso Not TypeOf (MyDataTable.Rows(0).Item("DatabaseVersion")) Is DBNull Then
                DatabaseVersion = Convert.ToString(MyDataTable.Rows(0).Item("DatabaseVersion")).Trim
            End If
        End If

    End Sub

#End Region

End Class
