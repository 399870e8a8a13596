''' <summary>
''' One update package: a blob of the update store's list or a zip already in UpdatesPath, named
''' &lt;prefix&gt;_&lt;version&gt;_&lt;yyyy-MM-dd&gt;.zip with the prefix TA or TAPreRelease, for example
''' TA_5.1.0.12_2026-11-30.zip. Made from "", it stands for the installed server.
''' </summary>
Public Class clsBlobInfo
    Private Shared ReadOnly NameForm As New Text.RegularExpressions.Regex("^(TA|TAPreRelease)_([^_]+)_([^_]+)\.zip$")

    Public ReadOnly Property Name As String
    Public Property Version As String = ""
    Public Property FileDate As Date
    Public Property IsLatest As Boolean
    Public Property CanRollback As Boolean

    Public Sub New(BlobName As String)
        Name = BlobName
        Dim parts As Text.RegularExpressions.Match = NameForm.Match(BlobName)
        If parts.Success Then
            Version = parts.Groups(2).Value
            FileDate = parts.Groups(3).Value.DateFromString
        End If
    End Sub

    Public ReadOnly Property IsUpdate As Boolean
        Get
            Return NameForm.IsMatch(Name) AndAlso VersionNumber IsNot Nothing
        End Get
    End Property

    ''' <summary>The version read number by number, or Nothing when it is empty or unreadable.</summary>
    Private ReadOnly Property VersionNumber As System.Version
        Get
            Dim result As System.Version = Nothing
            System.Version.TryParse(Version, result)
            Return result
        End Get
    End Property

    ''' <summary>True when this version is lower than Other's; an unreadable version is lower than any readable one.</summary>
    Public Function IsLessThan(Other As clsBlobInfo) As Boolean
        Dim otherNumber As System.Version = Other.VersionNumber
        If otherNumber Is Nothing Then Return False
        Dim ownNumber As System.Version = VersionNumber
        Return ownNumber Is Nothing OrElse ownNumber < otherNumber
    End Function

    Public ReadOnly Property VersionText As String
        Get
            Return If(Name.StartsWith("TAPreRelease_"), $"{Version} (Pre-Release)", Version)
        End Get
    End Property

    ''' <summary>Where the download is saved, and where the reinstall finds it.</summary>
    Public ReadOnly Property LocalPath As String
        Get
            Return UpdatesPath & Name
        End Get
    End Property

    Public ReadOnly Property LogFileName As String
        Get
            Return UpdatesPath & IO.Path.ChangeExtension(Name, ".log")
        End Get
    End Property
End Class
