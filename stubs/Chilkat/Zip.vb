' Stand-in for the Chilkat library's Zip class and its entries and events: only what the update
' tool calls, handed on to System.IO.Compression.

Public Class Zip
    Public Event OnPercentDone(sender As Object, args As PercentDoneEventArgs)
    Public Event OnFileUnzipped(sender As Object, args As FileUnzippedEventArgs)
    Public Event OnSkippedForUnzip(sender As Object, args As ToBeUnzippedEventArgs)

    Private Archive As ZipArchive

    Public Property TempDir As String = ""
    Public Property IgnoreAccessDenied As Boolean
    Public Property LastErrorText As String = ""

    ''' <summary>The stand-in accepts no code and gates nothing: the program ignores the answer.</summary>
    Public Function UnlockComponent(UnlockCode As String) As Boolean
        Return False
    End Function

    Public Function OpenZip(ZipPath As String) As Boolean
        Try
            CloseZip()
            Archive = ZipFile.OpenRead(ZipPath)
            Return True
        Catch ex As Exception
            LastErrorText = $"OpenZip:{vbCrLf}  {ex.Message}"
            Return False
        End Try
    End Function

    Public ReadOnly Property NumEntries As Integer
        Get
            Return If(Archive Is Nothing, 0, Archive.Entries.Count)
        End Get
    End Property

    Public Function GetEntryByIndex(Index As Integer) As ZipEntry
        Return New ZipEntry(Archive.Entries(Index).FullName)
    End Function

    ''' <summary>
    ''' Writes every file of the zip under Folder, making subfolders and replacing files that are
    ''' there. Gives the number of files written, or -1 with LastErrorText set when a file could not
    ''' be written (unless IgnoreAccessDenied skips it) or a handler aborted.
    ''' </summary>
    Public Function Unzip(Folder As String) As Integer
        Dim written As Integer
        Dim entries = Archive.Entries
        For n As Integer = 0 To entries.Count - 1
            Dim progress As New PercentDoneEventArgs With {.PercentDone = n * 100 \ entries.Count}
            RaiseEvent OnPercentDone(Me, progress)
            If progress.Abort Then
                LastErrorText = $"Unzip:{vbCrLf}  Aborted by the application."
                Return -1
            End If
            Dim target As String = Path.Combine(Folder, entries(n).FullName)
            If entries(n).FullName.EndsWith("/") Then
                Directory.CreateDirectory(target)
                Continue For
            End If
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                entries(n).ExtractToFile(target, True)
                written += 1
                RaiseEvent OnFileUnzipped(Me, New FileUnzippedEventArgs With {.FileName = entries(n).FullName})
            Catch When IgnoreAccessDenied
                RaiseEvent OnSkippedForUnzip(Me, New ToBeUnzippedEventArgs With {.FileName = entries(n).FullName})
            Catch ex As Exception
                LastErrorText = $"Unzip:{vbCrLf}  Failed to write {target}{vbCrLf}  {ex.Message}"
                Return -1
            End Try
        Next
        RaiseEvent OnPercentDone(Me, New PercentDoneEventArgs With {.PercentDone = 100})
        Return written
    End Function

    Public Sub CloseZip()
        Archive?.Dispose()
        Archive = Nothing
    End Sub
End Class

Public Class ZipEntry
    Friend Sub New(EntryName As String)
        FileName = EntryName
    End Sub

    ''' <summary>0: an entry read from the zip, the only kind the stand-in has.</summary>
    Public ReadOnly Property EntryType As Integer = 0

    ''' <summary>The path inside the zip, with "/" between folders.</summary>
    Public ReadOnly Property FileName As String

    Public ReadOnly Property IsDirectory As Boolean
        Get
            Return FileName.EndsWith("/")
        End Get
    End Property
End Class

Public Class PercentDoneEventArgs
    Inherits EventArgs
    Public Property PercentDone As Integer
    Public Property Abort As Boolean
End Class

Public Class FileUnzippedEventArgs
    Inherits EventArgs
    Public Property FileName As String
End Class

Public Class ToBeUnzippedEventArgs
    Inherits EventArgs
    Public Property FileName As String
End Class
