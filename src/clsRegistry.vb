''' <summary>
''' The tool's settings, kept in the Windows registry under
''' HKEY_LOCAL_MACHINE\SOFTWARE\&lt;publisher&gt;\&lt;application&gt;. Licence values are kept apart
''' in the subkey Licence.
''' </summary>
Public Class clsRegistry
    Private ReadOnly KeyPath As String

    Public Sub New(Publisher As String, Application As String)
        KeyPath = $"SOFTWARE\{Publisher}\{Application}"
    End Sub

    ''' <summary>The value as a string, or DefaultValue when there is no such value.</summary>
    Default Public Property Item(Name As String, Optional DefaultValue As String = "") As String
        Get
            Return ReadValue(KeyPath, Name, DefaultValue)
        End Get
        Set(value As String)
            WriteValue(KeyPath, Name, value)
        End Set
    End Property

    ''' <summary>The value as an Integer: 0 when there is none or it is not a number.</summary>
    Public ReadOnly Property IntegerValue(Name As String) As Integer
        Get
            Dim result As Integer
            Integer.TryParse(Me(Name), result)
            Return result
        End Get
    End Property

    Public Property LicenceStringValue(Name As String) As String
        Get
            Return ReadValue($"{KeyPath}\Licence", Name, "")
        End Get
        Set(value As String)
            WriteValue($"{KeyPath}\Licence", Name, value)
        End Set
    End Property

    Private Shared Function ReadValue(SubKey As String, Name As String, DefaultValue As String) As String
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(SubKey)
            Dim value As Object = key?.GetValue(Name)
            Return If(value Is Nothing, DefaultValue, value.ToString)
        End Using
    End Function

    Private Shared Sub WriteValue(SubKey As String, Name As String, Value As String)
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(SubKey)
            key.SetValue(Name, Value)
        End Using
    End Sub
End Class
