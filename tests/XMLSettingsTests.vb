Imports System.Globalization
Imports System.Threading

''' <summary>
''' The settings file that keeps the wizard's connection.
''' </summary>
Public Class XMLSettingsTests

    ''' <summary>
    ''' Each call gives its own settings file in a new folder.
    ''' </summary>
    Private Shared Function NewSettings() As XMLSettings
        Return New XMLSettings(TempFile("settings.xml"), True)
    End Function

    <Fact>
    Public Sub AValueThatCannotBeEncryptedIsNotSaved()
        Dim settings As XMLSettings = NewSettings()
        ' Passing Nothing as the last argument makes encryption fail, so the call returns False
        ' and nothing is written, leaving the default to come back.
        Assert.False(settings.SaveSettingEncrypted("Database", "JetDBPassword", "secret", True, Nothing))
        Assert.Equal("none", settings.GetSetting("Database", "JetDBPassword", "none"))
    End Sub

    <Fact>
    Public Sub NumbersAreReadWithTheirStylesAndOthersGiveTheDefault()
        Dim settings As XMLSettings = NewSettings()
        settings.SaveSetting("Database", "Grouped", "1,000", True)
        settings.SaveSetting("Database", "TooLarge", "99999999999", True)
        ' The thousands separator is accepted only because AllowThousands is passed.
        Assert.Equal(1000, settings.GetSetting("Database", "Grouped", 7, NumberStyles.Integer Or NumberStyles.AllowThousands))
        ' 99999999999 is larger than Int32.MaxValue (2,147,483,647), so parsing fails and the
        ' default 7 is returned.
        Assert.Equal(7, settings.GetSetting("Database", "TooLarge", 7, NumberStyles.Integer))
    End Sub

    <Fact>
    Public Sub NamesAreFoundWhateverTheCulture()
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Under Turkish casing, "i" and "I" do not map onto each other, so a name lookup that
        ' depends on the culture could miss the existing key and add a second one.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("tr-TR")
        Try
            Dim settings As XMLSettings = NewSettings()
            settings.SaveSetting("Database", "SelectedDBConnectionType", "3", True)
            settings.SaveSetting("Database", "SelectedDBConnectionType", "1", True)
            Assert.Equal("1", settings.GetSetting("Database", "SelectedDBConnectionType"))
            Dim document As New Xml.XmlDocument
            document.Load(settings.XMLFileName)
            ' The second save must replace the first key, leaving a single Key node.
            Assert.Equal(1, document.SelectNodes("//Key").Count)
        Finally
            ' The culture is restored even if an assert fails, so later tests run under their
            ' usual culture.
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

End Class
