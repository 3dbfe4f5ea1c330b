''' <summary>
''' Integer-backed enumerations naming application variants, database connection kinds, database and
''' query states, version comparisons and SQL Server authentication modes.
''' </summary>
Public Enum ApplicationNameType As Integer
    SeltaZoBOS = 0
    SeltaZoClient = 1
    SeltaZoDatabaseWizard = 2
End Enum

Public Enum DBConnectionType As Integer
    DefaultConnectionType = 0
    JetDB = 1
    DSN = 2
    MSSqlDB = 3
    FoxPro = 4
    Oracle = 5
    MSOracle = 6
    MySQL = 7
End Enum

Public Enum DatabaseStateType As Integer
    ''' <summary>
    ''' Every state other than the unknown one is negative, so zero alone marks an undetermined
    ''' state.
    ''' </summary>
    DatabaseUnknownState = 0
    DatabasePopulated = -1
    DatabaseEmpty = -2
    DatabaseAlmostEmpty = -3
    DatabaseInvalid = -4
    DatabaseConnectionError = -5
    DatabaseNotSet = -6
    DatabaseOutOfDate = -7
    ApplicationOutOfDate = -8
End Enum

Public Enum ExistingDBAction As Integer
    NotSet = -1
    Update = 0
    Overwrite = 1
End Enum

Public Enum IsNewerVersionType As Integer
    Same = -2
    Older = 0
    Newer = 1
End Enum

Public Enum MSSQLAuthenticationType As Integer
    DefaultAuthenticationType = -1
    Windows = 0
    SQLServer = 1
End Enum

Public Enum TableHasRowsType As Integer
    ''' <summary>
    ''' Yes and No hold the integer values of True and False in VB, and every error code is below
    ''' -1.
    ''' </summary>
    Yes = -1
    No = 0
    SQLQueryError = -2
    SQLConnectionError = -3
    SQLDatabaseNotSet = -4
End Enum
