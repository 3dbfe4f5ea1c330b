Partial Public Class DBClass

#Region " Database Creation Stuff "

#Region " LiveCycle Client Database Creation Functions "

    Private Delegate Function CreateTimePortraitDB_VersionSpecific(ByVal BOSUserFirstName As String, _
    ByVal BOSUserLastName As String, _
    ByVal BOSUserUserName As String, _
    ByVal DefaultWindowsDomain As String, _
    ByVal DefaultEmailDomain As String, _
    ByVal DefaultSMTPServer As String) _
    As String

    ''' <summary>
    ''' Create the LiveCycle database
    ''' </summary>
    ''' <param name="theAddProgressItemCallBack"></param>
    ''' <param name="theUpdateProgressItemCallBack"></param>
    ''' <param name="BOSUserFirstName"></param>
    ''' <param name="BOSUserLastName"></param>
    ''' <remarks>This will create the database and set it up with the default data.</remarks>
    Friend Function CreateDatabase( _
    ByVal theAddProgressItemCallBack As GeneralFuncs.AddProgressItemCallBack, _
    ByVal theUpdateProgressItemCallBack As GeneralFuncs.UpdateProgressItemCallBack, _
    ByVal BOSUserFirstName As String, _
    ByVal BOSUserLastName As String, _
    ByVal BOSUserUserName As String, _
    ByVal DefaultWindowsDomain As String, _
    ByVal DefaultEmailDomain As String, _
    ByVal DefaultSMTPServer As String) _
    As String

        ' The default return value, kept only if the version-specific call never replaces it.
        CreateDatabase = "Unknown Error in CreateDatabase method"

        'create the appropriate version specific create database function
        Dim theCreateTimePortraitDBVersionSpecific As CreateTimePortraitDB_VersionSpecific
        ' Always bound to the 1_4_6 routine; add new version routines here.
        theCreateTimePortraitDBVersionSpecific = New CreateTimePortraitDB_VersionSpecific _
        (AddressOf CreateTimePortraitDB1_4_6)

        ' Rejects unsupported connection types before any database work starts; the message
        ' carries the enum's numeric value.
        If SelectedDBConnectionType <> DBConnectionType.MSSqlDB AndAlso _
        SelectedDBConnectionType <> DBConnectionType.JetDB Then Throw New System.Exception _
        (String.Format("Unexpected SelectedDBConnectionType in CreateDatabase.  {0}", Convert.ToInt32(SelectedDBConnectionType)))

        'do the create database tasks.
        SQLCreateDatabase(theAddProgressItemCallBack, theUpdateProgressItemCallBack, True)

        'create the database and load it with default data.
        Dim aProgItem As ProgressItem = theAddProgressItemCallBack.Invoke("      Creating database tables", ProgressItem.ProgressStatus.Working)


        'call the version specific createtimeportraitDB
        CreateDatabase = theCreateTimePortraitDBVersionSpecific.Invoke(BOSUserFirstName, BOSUserLastName, BOSUserUserName, DefaultWindowsDomain, DefaultEmailDomain, DefaultSMTPServer)

        ' An empty string is the only success result; any other text is the error message returned
        ' to the caller.
        If CreateDatabase = "" Then
            theUpdateProgressItemCallBack.Invoke(aProgItem, "$$$NOTSET$$$", ProgressItem.ProgressStatus.Success)
        Else
            theUpdateProgressItemCallBack.Invoke(aProgItem, "$$$NOTSET$$$", ProgressItem.ProgressStatus.Failure)
        End If

    End Function

    ''' <summary>
    ''' Uses the class-level date surrounder; call the other overload to supply one.
    ''' </summary>
    Private Function FormatDateTimeForSQL(ByRef aDate As Date, ByVal IncludeSeconds As Boolean) As String

        'NOTE: if the internationalization stuff goes in it'll be easier to do this with regional settings
        'This version works with the server currently used though it'll work just as well with anything
        'using the same type of configuration.

        Return FormatDateTimeForSQL(aDate, strSQLDateSurrounder, IncludeSeconds)

    End Function

    Private Function FormatDateTimeForSQL(ByRef aDate As Date, ByVal SQLDateSurrounder As String, ByVal IncludeSeconds As Boolean) As String

        ' A new DateTimeFormatInfo is culture-invariant, so the output does not follow the
        ' machine's regional settings.
        Dim SQLDateFormat As New System.Globalization.DateTimeFormatInfo

        ' "/" and ":" in a pattern are placeholders for these separators, so setting them keeps
        ' literal slashes and colons.
        SQLDateFormat.DateSeparator = "/"
        SQLDateFormat.ShortDatePattern = strSQLDateFormat
        SQLDateFormat.TimeSeparator = ":"
        ' HH is a 24-hour clock: 2:05:09 PM gives "14:05", or "14:05:09" with seconds.
        SQLDateFormat.ShortTimePattern = "HH:mm"

        If IncludeSeconds = True Then
            SQLDateFormat.ShortTimePattern &= ":ss"
        End If

        Return SQLDateSurrounder & aDate.ToString(SQLDateFormat.ShortDatePattern & " " & _
                                                    SQLDateFormat.ShortTimePattern, SQLDateFormat) & SQLDateSurrounder

    End Function

#End Region

#End Region

End Class
