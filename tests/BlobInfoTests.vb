Imports Xunit

Public Class BlobInfoTests

    <Fact>
    Public Sub ReadsReleaseAndPreReleaseNames()
        ' The name matches the TA form, so Version comes from its second part and FileDate from
        ' its third, read by DateFromString.
        Dim release As New clsBlobInfo("TA_5.1.0.12_2026-11-30.zip")
        Assert.True(release.IsUpdate)
        Assert.Equal("5.1.0.12", release.VersionText)
        Assert.Equal(New Date(2026, 11, 30), release.FileDate)
        Dim preRelease As New clsBlobInfo("TAPreRelease_5.2.0.1_2026-12-01.zip")
        Assert.True(preRelease.IsUpdate)
        Assert.Equal("5.2.0.1", preRelease.Version)
        ' Only VersionText gets the Pre-Release mark, from the TAPreRelease_ prefix; Version keeps
        ' the bare number.
        Assert.Equal("5.2.0.1 (Pre-Release)", preRelease.VersionText)
    End Sub

    <Fact>
    Public Sub NameOutOfFormIsNoUpdate()
        ' With no date part the name does not match the form, so nothing is parsed.
        Assert.False(New clsBlobInfo("TA_5.1.0.12.zip").IsUpdate)
        ' This name matches the form, but "latest" fails System.Version.TryParse, so IsUpdate is
        ' False.
        Assert.False(New clsBlobInfo("TA_latest_2026-11-30.zip").IsUpdate)
        Assert.Equal("", New clsBlobInfo("").Version)
    End Sub

    <Fact>
    Public Sub ComparesVersionsNumberByNumber()
        Dim older As New clsBlobInfo("TA_5.1.0.9_2026-10-01.zip")
        Dim newer As New clsBlobInfo("TA_5.1.0.12_2026-11-30.zip")
        ' Versions compare as numbers, 9 below 12; as text, "12" would sort first.
        Assert.True(older.IsLessThan(newer))
        Assert.False(newer.IsLessThan(older))
        ' Equal versions with different dates: neither is less.
        Assert.False(newer.IsLessThan(New clsBlobInfo("TA_5.1.0.12_2026-12-02.zip")))
        Dim installed As New clsBlobInfo("")
        ' The installed server made from "" has no readable version, so it is below any readable
        ' one.
        Assert.True(installed.IsLessThan(older))
        Assert.False(older.IsLessThan(installed))
        ' Version is settable, so the installed server's version can be filled in after
        ' construction.
        installed.Version = "5.1.0.12"
        Assert.False(installed.IsLessThan(newer))
        Assert.True(installed.IsLessThan(New clsBlobInfo("TA_5.2.0.0_2026-12-10.zip")))
    End Sub

    <Fact>
    Public Sub DownloadAndLogLieInUpdatesPath()
        ' LocalPath joins UpdatesPath and Name with no separator, so the path must end in "\".
        UpdatesPath = "C:\ProgramData\Server\Updates\"
        Dim blob As New clsBlobInfo("TA_5.1.0.12_2026-11-30.zip")
        Assert.Equal("C:\ProgramData\Server\Updates\TA_5.1.0.12_2026-11-30.zip", blob.LocalPath)
        Assert.Equal("C:\ProgramData\Server\Updates\TA_5.1.0.12_2026-11-30.log", blob.LogFileName)
    End Sub

End Class
