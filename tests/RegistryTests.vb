Imports Microsoft.Win32
Imports Xunit

Public Class RegistryTests
    Implements IDisposable

    ''' <summary>
    ''' Values go under HKEY_LOCAL_MACHINE\SOFTWARE\UpdateToolTests\Registry.
    ''' </summary>
    Private ReadOnly Settings As New clsRegistry("UpdateToolTests", "Registry")

    ''' <summary>
    ''' xUnit disposes each test's instance, so the whole publisher key is deleted after every test;
    ''' False means no error when it is already gone.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\UpdateToolTests", False)
    End Sub

    <Fact>
    Public Sub WrittenValueReadsBackAndMissingValueGivesDefault()
        Settings("ShowReleaseNotes") = "5.1.0.12"
        Assert.Equal("5.1.0.12", Settings("ShowReleaseNotes"))
        ' A missing value gives the default that was passed in.
        Assert.Equal("false", Settings("AvailableBuildCheckPreRelease", "false"))
        ' With no default given, a missing value reads as "".
        Assert.Equal("", Settings("SerialNumber"))
    End Sub

    <Fact>
    Public Sub IntegerValueReadsNumberAndGivesZeroOtherwise()
        Settings("Theme") = "4"
        Settings("RootPath") = "C:\Program Files\Server"
        Assert.Equal(4, Settings.IntegerValue("Theme"))
        ' A value that is not a number fails Integer.TryParse and reads as 0.
        Assert.Equal(0, Settings.IntegerValue("RootPath"))
        Assert.Equal(0, Settings.IntegerValue("Missing"))
    End Sub

    <Fact>
    Public Sub LicenceValueStaysApartFromOrdinaryValue()
        Settings("UD") = "ordinary"
        ' The Licence subkey is a separate key, so the same name holds two different values.
        Settings.LicenceStringValue("UD") = "licence"
        Assert.Equal("ordinary", Settings("UD"))
        Assert.Equal("licence", Settings.LicenceStringValue("UD"))
        Assert.Equal("", Settings.LicenceStringValue("UpgradesUntil"))
    End Sub

End Class
