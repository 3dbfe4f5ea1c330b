''' <summary>
''' Pins down IsNewerVersion: parts compare as numbers, the shorter version is padded with zeros,
''' non-numeric parts are skipped, and Same is -2.
''' </summary>
Public Class GeneralFuncsTests

    <Fact>
    Public Sub IsNewerVersionComparesPartByPart()
        Assert.Equal(IsNewerVersionType.Newer, IsNewerVersion("1.4.6", "1.4.5"))
        Assert.Equal(IsNewerVersionType.Older, IsNewerVersion("1.4.5", "1.4.6"))
        ' Numeric comparison makes 9 smaller than 42, though as text "9" sorts after "42".
        Assert.Equal(IsNewerVersionType.Older, IsNewerVersion("1.0.9.0", "1.0.42.0"))
    End Sub

    <Fact>
    Public Sub IsNewerVersionPadsTheShorterWithZeros()
        Assert.Equal(IsNewerVersionType.Same, IsNewerVersion("1.4", "1.4.0.0"))
        Assert.Equal(IsNewerVersionType.Newer, IsNewerVersion("1.4.6.1", "1.4.6"))
        Assert.Equal(IsNewerVersionType.Older, IsNewerVersion("1.4", "1.4.0.1"))
    End Sub

    <Fact>
    Public Sub IsNewerVersionSkipsNonNumericParts()
        ' With beta and alpha skipped, 1.5 against 1.6 decides, giving Older.
        Assert.Equal(IsNewerVersionType.Older, IsNewerVersion("1.beta.5", "1.alpha.6"))
        Assert.Equal(IsNewerVersionType.Same, IsNewerVersion("1.4.x", "1.4.y"))
    End Sub

    <Fact>
    Public Sub IsNewerVersionSameIsMinusTwoAndNotBetweenOlderAndNewer()
        Dim result As IsNewerVersionType = IsNewerVersion("1.0.42.0", "1.0.42.0")
        Assert.Equal(-2, CInt(result))
        Assert.NotEqual(IsNewerVersionType.Older, result)
        Assert.NotEqual(IsNewerVersionType.Newer, result)
    End Sub

End Class
