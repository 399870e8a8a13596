Imports System.IO
Imports Xunit

Public Class ExtensionsTests

    <Fact>
    Public Sub PathRules()
        Assert.Equal("C:\Server\", "C:\Server".AppendBackSlashIfMissing)
        Assert.Equal("C:\Server\", "C:\Server\".AppendBackSlashIfMissing)
        Assert.Equal("", "".AppendBackSlashIfMissing)
        ' A new random folder under the temp path; the Finally block removes it with all its
        ' files.
        Dim folder As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
        Assert.True(folder.CheckDirectoryExistsOrCreate)
        Try
            For Each name In {"TA_5.1.0.8_2026-09-01.zip", "TA_5.1.0.9_2026-10-01.zip", "TA_5.1.0.9_2026-10-01.log", "Other.zip"}
                File.WriteAllText(Path.Combine(folder, name), "")
            Next
            ' The folder part is searched with "TA*.zip" as pattern, so the .log file and
            ' Other.zip are left out.
            Dim files As List(Of String) = Path.Combine(folder, "TA*.zip").GetDirectoryToList
            ' GetFiles gives no fixed order, so the list is sorted before Last is read.
            files.Sort()
            Assert.Equal(2, files.Count)
            Assert.Equal("TA_5.1.0.9_2026-10-01.zip", files.Last.NameFromPath)
            ' A missing folder gives an empty list rather than an exception.
            Assert.Empty(Path.Combine(folder, "Missing", "TA*.zip").GetDirectoryToList)
            Dim news As String = Path.Combine(folder, "newsfeed.xml")
            File.WriteAllText(news, "")
            Assert.True(news.CheckFileExists)
            news.KillFile()
            Assert.False(news.CheckFileExists)
            ' Deleting a file that is already gone does nothing and throws nothing.
            news.KillFile()
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub Dates()
        ' Substring(8) drops "Expires:", and Trim removes the space left before the date.
        Assert.Equal(New Date(2027, 1, 31), "Expires: 2027-01-31".Substring(8).Trim.DateFromString)
        ' Only the first yyyy-MM-dd run is read, so the time part is ignored.
        Assert.Equal(New Date(2026, 11, 30), "2026-11-30T00:00:00".DateFromString)
        Assert.Equal(Date.MinValue, "unknown".DateFromString)
        ' The text has the date's shape, but TryParseExact rejects month 13, giving Date.MinValue.
        Assert.Equal(Date.MinValue, "2027-13-45".DateFromString)
        Assert.Equal("2027-01-31", New Date(2027, 1, 31, 15, 30, 0).DateStringSQLFormat)
    End Sub

    <Fact>
    Public Sub EncryptedSupportDateReadsBack()
        ' Only the round trip is checked: the stored text differs from the date, and DecryptString
        ' gives it back.
        Dim stored As String = New Date(2027, 1, 31).DateStringSQLFormat.EncryptStringToBase64
        Assert.NotEqual("2027-01-31", stored)
        Assert.Equal("2027-01-31", New clsEncryptor().DecryptString(stored))
    End Sub

    <Fact>
    Public Sub ReadsInstalledVersionAsMainWindowDoes()
        Dim info As String = GetType(ExtensionsTests).Assembly.Location.GetFileVersion()
        ' The "FileVersion:" line is not the first line of the version text, so p is above 0.
        Dim p As Integer = info.IndexOf("FileVersion:")
        Assert.True(p > 0)
        Assert.Equal("1.0.0.0", info.Substring(p).ExtractToEndOfLine.Replace("FileVersion:", "").Trim)
    End Sub

    <Fact>
    Public Sub SettingAndErrorTexts()
        Assert.True("True".BoolFromString)
        Assert.False("false".BoolFromString)
        ' The text is split at CR and LF, empty parts dropped, each line trimmed, then joined with
        ' single spaces.
        Assert.Equal("Unzip: Failed to write a.dll Access denied", $"Unzip:{vbCrLf}  Failed to write a.dll{vbCrLf}  Access denied{vbCrLf}".ExtractChilkatError)
        ' EscapeDataString encodes "=", "@", the space and "&" as %3D, %40, %20 and %26.
        Assert.Equal("from%3Dme%40example.com%20%26x", "from=me@example.com &x".URLEncode)
    End Sub

End Class
