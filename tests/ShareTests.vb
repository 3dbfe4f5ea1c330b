Imports DatabaseWizard.NetworkShares

''' <summary>
''' Checks that MatchesPath ignores case, accepts the share folder and paths below it, rejects a
''' sibling folder with the same prefix, and lets a drive root cover all.
''' </summary>
Public Class ShareTests

    <Fact>
    Public Sub APathMatchesItsShareFolderAndWhatIsUnderItOnly()
        Dim share As New Share("", "Data", "C:\Data", ShareType.Disk, "")
        Assert.True(share.MatchesPath("C:\Data"))
        Assert.True(share.MatchesPath("c:\data\logs"))
        Assert.False(share.MatchesPath("C:\Database"))
        Assert.True(New Share("", "C", "C:\", ShareType.Disk, "").MatchesPath("C:\Database"))
    End Sub

End Class
