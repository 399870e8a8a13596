''' <summary>
''' The String and Date extensions that MainWindow and clsGlobals call.
''' </summary>
Public Module ExtensionsModule

    ''' <summary>Adds "\" when the text does not end with one; "" stays "".</summary>
    <Runtime.CompilerServices.Extension>
    Public Function AppendBackSlashIfMissing(Text As String) As String
        If Text.Length = 0 OrElse Text.EndsWith("\") Then Return Text
        Return Text & "\"
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function BoolFromString(Text As String) As Boolean
        Return String.Equals(Text, "true", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Creates the folder when it is missing; False when it is not there and cannot be made.</summary>
    <Runtime.CompilerServices.Extension>
    Public Function CheckDirectoryExistsOrCreate(FolderPath As String) As Boolean
        Try
            IO.Directory.CreateDirectory(FolderPath)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>The file's version information as text, one "Name: value" line each, or "" when it cannot be read.</summary>
    <Runtime.CompilerServices.Extension>
    Public Function GetFileVersion(FilePath As String) As String
        Try
            Return FileVersionInfo.GetVersionInfo(FilePath).ToString
        Catch
            Return ""
        End Try
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function GetFileDate(FilePath As String) As Date
        Return IO.File.GetLastWriteTime(FilePath)
    End Function

    ''' <summary>The text up to the first line break.</summary>
    <Runtime.CompilerServices.Extension>
    Public Function ExtractToEndOfLine(Text As String) As String
        Dim p As Integer = Text.IndexOfAny({ChrW(13), ChrW(10)})
        Return If(p < 0, Text, Text.Substring(0, p))
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function URLEncode(Text As String) As String
        Return Uri.EscapeDataString(Text)
    End Function

    ''' <summary>The first yyyy-MM-dd date in the text, or Date.MinValue when it holds none.</summary>
    <Runtime.CompilerServices.Extension>
    Public Function DateFromString(DateText As String) As Date
        Dim result As Date
        Dim found As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(DateText, "\d{4}-\d{2}-\d{2}")
        If found.Success AndAlso Date.TryParseExact(found.Value, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, result) Then
            Return result
        End If
        Return Date.MinValue
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function DateStringSQLFormat(Value As Date) As String
        Return Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>clsEncryptor.EncryptString's Base64 text, which clsEncryptor.DecryptString reads back.</summary>
    <Runtime.CompilerServices.Extension>
    Public Function EncryptStringToBase64(Text As String) As String
        Return New clsEncryptor().EncryptString(Text)
    End Function

    ''' <summary>The full paths of the files in the folder of PathPattern that match its last part; empty when the folder is missing.</summary>
    <Runtime.CompilerServices.Extension>
    Public Function GetDirectoryToList(PathPattern As String) As List(Of String)
        Dim folder As String = IO.Path.GetDirectoryName(PathPattern)
        If Not IO.Directory.Exists(folder) Then Return New List(Of String)
        Return IO.Directory.GetFiles(folder, IO.Path.GetFileName(PathPattern)).ToList
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function NameFromPath(FilePath As String) As String
        Return IO.Path.GetFileName(FilePath)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function CheckFileExists(FilePath As String) As Boolean
        Return IO.File.Exists(FilePath)
    End Function

    ''' <summary>Deletes the file when it exists; a failure is ignored.</summary>
    <Runtime.CompilerServices.Extension>
    Public Sub KillFile(FilePath As String)
        Try
            If IO.File.Exists(FilePath) Then IO.File.Delete(FilePath)
        Catch
        End Try
    End Sub

    ''' <summary>The error text of a Zip's LastErrorText on one line: its lines trimmed and joined.</summary>
    <Runtime.CompilerServices.Extension>
    Public Function ExtractChilkatError(ErrorText As String) As String
        Return String.Join(" ", ErrorText.Split({ChrW(13), ChrW(10)}, StringSplitOptions.RemoveEmptyEntries).Select(Function(line) line.Trim))
    End Function

End Module
