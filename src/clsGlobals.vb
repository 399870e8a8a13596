' Central holder of application-wide settings and helpers: fixed product strings, install and data
' paths read once from the registry, and the presence, version, status, start and stop of three
' Windows services whose executables sit in the install root. Each service name is only set when
' its executable file is found under ApplicationRoot, and every status and start/stop member
' returns "Not Installed" or False when that name is empty. Failures in start/stop go through
' SystemError, which shows a WPF message box. clsEncryptor decrypts the stored access key with a
' fixed TripleDES key, and clsIdleTime reports how long the user has been idle.
Imports System.Reflection
Imports System.IO
Imports System.Security.Cryptography
Imports System.Runtime.CompilerServices
Imports System.Windows

Public Class clsGlobals


    Public MyTheme As New clsTheme


    ''' <summary>
    ''' Receives the error description only when SystemError itself fails while building or showing
    ''' its message box.
    ''' </summary>
    Public SystemErrorLast As String = ""


    Public PSL As String = "Seldelio Software"
    Public AppName As String = "ThinkAutomation"
    Public AppTitle As String = "ThinkAutomation"
    Public AppDomain As String = "http://product.example"
    Public AppOrderPage As String = "http://product.example/pricing/"
    Public AppSupportPage As String = "http://product.example/support.aspx"
    Public ApplicationMainWindow As MainWindow
    ''' <summary>
    ''' Field initializers run in declaration order, so PSL and AppName already hold their values
    ''' when this registry helper is constructed; moving this line above them would pass empty
    ''' strings.
    ''' </summary>
    Public Registry As New clsRegistry(PSL, AppName)
    Public StringEncrypt As New clsEncryptor

    Private _ChilkatLicence As String = "<CHILKAT_UNLOCK_CODE>"
    Public ReadOnly Property ChilkatLicence As String
        Get
            Return _ChilkatLicence
        End Get
    End Property

    Private _nSoftwareLic As String = "<NSOFTWARE_RUNTIME_LICENSE>"
    Public ReadOnly Property nSoftwareLic As String
        Get
            Return _nSoftwareLic
        End Get
    End Property
    Private _nSoftwareAzureLicence As String = "<NSOFTWARE_AZURE_RUNTIME_LICENSE>"
    Public ReadOnly Property nSoftwareAzureLicence As String
        Get
            Return _nSoftwareAzureLicence
        End Get
    End Property
    ''' <summary>
    ''' Stored Base64 ciphertext; TAAccessKey decrypts it again on every read and yields "" if
    ''' decryption throws.
    ''' </summary>
    Private strAccessKeyEnc As String = "<ENCRYPTED_ACCESS_KEY>"
    Public ReadOnly Property TAAccessKey() As String
        Get
            Return StringEncrypt.DecryptString(strAccessKeyEnc)
        End Get
    End Property
    Public ReadOnly Property TAAccount As String
        Get
            Return "ta5"
        End Get
    End Property
    ''' <summary>
    ''' Lazy caches for the properties below; an empty string means the value has not been resolved
    ''' yet.
    ''' </summary>
    Private strDataPath As String = ""
    Private strRootPath As String = ""
    Private strLocalServiceName As String = ""
    Private strLocalMessageReaderServiceName As String = ""
    Private strLocalMessageProcessorServiceName As String = ""

    ''' <summary>
    ''' Reads RootPath once, adds a trailing backslash, and caches it; if the stored result is still
    ''' empty the registry is queried again on the next read. Callers concatenate file names
    ''' directly onto it, so the trailing backslash is required.
    ''' </summary>
    Public ReadOnly Property ApplicationRoot As String
        Get
            If strRootPath.Length = 0 Then
                strRootPath = Registry("RootPath", "").AppendBackSlashIfMissing
            End If
            Return strRootPath
        End Get
    End Property

    ''' <summary>
    ''' Same caching rule as ApplicationRoot, but reads the DDFPath registry value.
    ''' </summary>
    Public ReadOnly Property DataPath As String
        Get
            If strDataPath.Length = 0 Then
                strDataPath = Registry("DDFPath", "").AppendBackSlashIfMissing
            End If
            Return strDataPath
        End Get
    End Property

    ''' <summary>
    ''' Full path of the server executable, or "" when it is not in the install root or the file
    ''' check throws.
    ''' </summary>
    Public ReadOnly Property ApplicationServerExePath As String
        Get
            Try
                If My.Computer.FileSystem.FileExists($"{ApplicationRoot}ThinkAutomationServer.exe") Then
                    Return ApplicationRoot & "ThinkAutomationServer.exe"
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property ApplicationMessageReaderExePath As String
        Get
            Try
                ' Calls the presence property first, so the same file is tested twice; both must
                ' succeed for a non-empty path.
                If ApplicationMessageReaderServerPresent AndAlso My.Computer.FileSystem.FileExists($"{ApplicationRoot}ThinkAutomationMessageReader.exe") Then
                    Return ApplicationRoot & "ThinkAutomationMessageReader.exe"
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property ApplicationMessageProcessorExePath As String
        Get
            Try
                If ApplicationMessageProcessorServerPresent AndAlso My.Computer.FileSystem.FileExists($"{ApplicationRoot}ThinkAutomationMessageProcessor.exe") Then
                    Return ApplicationRoot & "ThinkAutomationMessageProcessor.exe"
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' True only when the server executable exists under ApplicationRoot; any exception from the
    ''' file check counts as absent.
    ''' </summary>
    Public ReadOnly Property ApplicationServerCorePresent As Boolean
        Get
            Try
                If My.Computer.FileSystem.FileExists($"{ApplicationRoot}ThinkAutomationServer.exe") Then
                    Return True
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Get
    End Property
    Public ReadOnly Property ApplicationMessageReaderServerPresent As Boolean
        Get
            Try
                If My.Computer.FileSystem.FileExists($"{ApplicationRoot}ThinkAutomationMessageReader.exe") Then
                    Return True
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Get
    End Property
    Public ReadOnly Property ApplicationMessageProcessorServerPresent As Boolean
        Get
            Try
                If My.Computer.FileSystem.FileExists($"{ApplicationRoot}ThinkAutomationMessageProcessor.exe") Then
                    Return True
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' The name is assigned once, when the executable is first found, and then kept for the life of
    ''' this object even if the file later disappears; while absent it stays "" and disables every
    ''' service call below.
    ''' </summary>
    Public ReadOnly Property ApplicationServerServiceName As String
        Get
            If strLocalServiceName.Length = 0 AndAlso ApplicationServerCorePresent Then
                strLocalServiceName = "ThinkAutomationServer"
            End If
            Return strLocalServiceName
        End Get
    End Property
    Public ReadOnly Property ApplicationMessageReaderServiceName As String
        Get
            If strLocalMessageReaderServiceName.Length = 0 AndAlso ApplicationMessageReaderServerPresent Then
                strLocalMessageReaderServiceName = "ThinkAutomationMessageReader"
            End If
            Return strLocalMessageReaderServiceName
        End Get
    End Property
    Public ReadOnly Property ApplicationMessageProcessorServiceName As String
        Get
            If strLocalMessageProcessorServiceName.Length = 0 AndAlso ApplicationMessageProcessorServerPresent Then
                strLocalMessageProcessorServiceName = "ThinkAutomationMessageProcessor"
            End If
            Return strLocalMessageProcessorServiceName
        End Get
    End Property

    ''' <summary>
    ''' "No local instance." when the path is "" (FileExists is False for an empty path); "" only
    ''' when reading the file version throws.
    ''' </summary>
    Public ReadOnly Property ApplicationServerExeVersion As String
        Get
            Try
                If My.Computer.FileSystem.FileExists(ApplicationServerExePath) Then
                    Return FileVersionInfo.GetVersionInfo(ApplicationServerExePath).FileVersion
                Else
                    Return "No local instance."
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property ApplicationMessageReaderExeVersion As String
        Get
            Try
                If My.Computer.FileSystem.FileExists(ApplicationMessageReaderExePath) Then
                    Return FileVersionInfo.GetVersionInfo(ApplicationMessageReaderExePath).FileVersion
                Else
                    Return "No local instance."
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property ApplicationMessageProcessorExeVersion As String
        Get
            Try
                If My.Computer.FileSystem.FileExists(ApplicationMessageProcessorExePath) Then
                    Return FileVersionInfo.GetVersionInfo(ApplicationMessageProcessorExePath).FileVersion
                Else
                    Return "No local instance."
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the ServiceControllerStatus name, for example "Running" or "Stopped". Constructing
    ''' the controller does not check the service, but reading Status for a service that is not
    ''' registered throws, which the Catch maps to "Not Installed".
    ''' </summary>
    Public ReadOnly Property ApplicationServiceStatus() As String
        Get
            Try
                If ApplicationServerServiceName.Length > 0 Then
                    Using srv As New System.ServiceProcess.ServiceController(ApplicationServerServiceName)
                        If srv IsNot Nothing Then
                            Return srv.Status.ToString
                        Else
                            Return "Not Installed"
                        End If
                    End Using
                Else
                    Return "Not Installed"
                End If
            Catch
                Return "Not Installed"
            End Try
        End Get
    End Property
    Public ReadOnly Property ApplicationMessageReaderServiceStatus() As String
        Get
            Try
                If ApplicationMessageReaderServiceName.Length > 0 Then
                    Using srv As New System.ServiceProcess.ServiceController(ApplicationMessageReaderServiceName)
                        If srv IsNot Nothing Then
                            Return srv.Status.ToString
                        Else
                            Return "Not Installed"
                        End If
                    End Using
                Else
                    Return "Not Installed"
                End If
            Catch
                Return "Not Installed"
            End Try
        End Get
    End Property
    Public ReadOnly Property ApplicationMessageProcessorServiceStatus() As String
        Get
            Try
                If ApplicationMessageProcessorServiceName.Length > 0 Then
                    Using srv As New System.ServiceProcess.ServiceController(ApplicationMessageProcessorServiceName)
                        If srv IsNot Nothing Then
                            Return srv.Status.ToString
                        Else
                            Return "Not Installed"
                        End If
                    End Using
                Else
                    Return "Not Installed"
                End If
            Catch
                Return "Not Installed"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Unlike the reader and processor variants, this one waits for the service and reports True
    ''' when it is already Running or StartPending.
    ''' </summary>
    Public Function ApplicationServiceStart() As Boolean
        Try
            If ApplicationServerServiceName.Length > 0 Then
                Using serviceController As New System.ServiceProcess.ServiceController(ApplicationServerServiceName)
                If serviceController.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                    Dim timeOut As TimeSpan = TimeSpan.FromSeconds(5)
                    serviceController.Start()
                    ' WaitForStatus throws a timeout exception if Running is not reached within 5
                    ' seconds; the Catch then shows the error box and returns False even though
                    ' the start request was sent.
                    serviceController.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, timeOut)
                    Return True
                ElseIf serviceController.Status <> ServiceProcess.ServiceControllerStatus.Running And serviceController.Status <> ServiceProcess.ServiceControllerStatus.StartPending Then
                    Return False
                Else
                    Return True
                End If
                End Using
            Else
                Return False
            End If
        Catch
            SystemError("ApplicationServiceStart")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Issues Start only from the Stopped state and returns without waiting, so True means the
    ''' request was sent, not that the service is running; any other state, including already
    ''' Running, returns False.
    ''' </summary>
    Public Function ApplicationMessageReaderServiceStart() As Boolean
        Try
            If ApplicationMessageReaderServiceName.Length > 0 Then
                Using srv As New System.ServiceProcess.ServiceController(ApplicationMessageReaderServiceName)
                    If srv IsNot Nothing Then
                        If srv.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            srv.Start()
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                End Using
            Else
                Return False
            End If
        Catch
            SystemError("ApplicationMessageReaderServiceStart")
            Return False
        End Try
    End Function
    Public Function ApplicationMessageProcessorServiceStart() As Boolean
        Try
            If ApplicationMessageProcessorServiceName.Length > 0 Then
                Using srv As New System.ServiceProcess.ServiceController(ApplicationMessageProcessorServiceName)
                    If srv IsNot Nothing Then
                        If srv.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            srv.Start()
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                End Using
            Else
                Return False
            End If
        Catch
            SystemError("ApplicationMessageProcessorServiceStart")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only a Running service is stopped; it then waits up to 5 seconds for Stopped, and a timeout
    ''' ends in the Catch with an error box and False.
    ''' </summary>
    Public Function ApplicationServiceStop() As Boolean
        Try

            If ApplicationServerServiceName.Length > 0 Then
                Using srv As New System.ServiceProcess.ServiceController(ApplicationServerServiceName)
                    If srv IsNot Nothing Then
                        If srv.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            Dim timeOut As TimeSpan = TimeSpan.FromSeconds(5)
                            srv.Stop()
                            srv.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped, timeOut)
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                End Using
            Else
                Return False
            End If
        Catch
            SystemError("ApplicationServiceStop")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends Stop only when Running and returns immediately without waiting for the Stopped state;
    ''' every other state returns False.
    ''' </summary>
    Public Function ApplicationMessageReaderServiceStop() As Boolean
        Try
            If ApplicationMessageReaderServiceName.Length > 0 Then
                Using srv As New System.ServiceProcess.ServiceController(ApplicationMessageReaderServiceName)
                    If srv IsNot Nothing Then
                        If srv.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            srv.Stop()
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                End Using
            Else
                Return False
            End If

        Catch
            SystemError("ApplicationMessageReaderServiceStop")
            Return False
        End Try
    End Function
    Public Function ApplicationMessageProcessorServiceStop() As Boolean
        Try
            If ApplicationMessageProcessorServiceName.Length > 0 Then
                Using srv As New System.ServiceProcess.ServiceController(ApplicationMessageProcessorServiceName)
                    If srv IsNot Nothing Then
                        If srv.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            srv.Stop()
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                End Using
            Else
                Return False
            End If

        Catch
            SystemError("ApplicationMessageProcessorServiceStop")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shows an error box naming the failing procedure. ErrDesc takes priority; when it is empty
    ''' the message comes from the VB Err object, which a Catch block without an exception variable
    ''' fills from the caught exception.
    ''' </summary>
    Public Sub SystemError(ProcName As String, Optional ByRef ErrDesc As String = "")
        Dim strMessageErrLast As String = ""
        If ErrDesc.Length > 0 Then
            strMessageErrLast = ErrDesc
        Else
            strMessageErrLast = Err.Description
        End If
        Try
            ' First cut to 300 characters and flatten CRLF pairs to spaces, then cut to 170 for
            ' display: a 400-character message becomes 300, then 170 plus "...", 173 characters in
            ' all.
            If strMessageErrLast.Length > 300 Then
                strMessageErrLast = Mid$(strMessageErrLast, 1, 300)
            End If
            strMessageErrLast = Replace(strMessageErrLast, vbCrLf, " ")
            Dim strMessageComplete As String = $"{My.Application.Info.AssemblyName} {strMessageErrLast} FROM {ProcName}"
            If strMessageErrLast.Length > 170 Then
                strMessageErrLast = Mid$(strMessageErrLast, 1, 170) + "..."
            End If
            MessageBox.Show($"{strMessageErrLast} From {ProcName}", $"A System Error Has Occurred", MessageBoxButton.OK, MessageBoxImage.Error)
        Catch
            ' Anything thrown while formatting or showing the box is recorded here instead of
            ' propagating.
            SystemErrorLast = Err.Description
        End Try
    End Sub

End Class

''' <summary>
''' Symmetric TripleDES string cipher whose key and IV are derived in the constructor from fixed
''' inputs, so every instance produces and accepts the same ciphertext.
''' </summary>
Public Class clsEncryptor
    Private ReadOnly TripleDes As New TripleDESCryptoServiceProvider

    Public Function EncryptString(plaintext As String) As String
        Try
            ' UTF-16 bytes: "ab" gives 4 bytes, padded to one 8-byte block, which Base64 encodes
            ' as 12 characters.
            Dim plaintextBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(plaintext)
            Dim ms As New System.IO.MemoryStream
            Using encStream As New CryptoStream(ms, TripleDes.CreateEncryptor(), CryptoStreamMode.Write)
                encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
                ' The final padded block is written only by FlushFinalBlock, so reading the memory
                ' stream before this call would return truncated ciphertext.
                encStream.FlushFinalBlock()

                ' Any exception, such as a null input, makes the result "" rather than
                ' propagating.
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        Catch
            Return ""
        End Try
    End Function

    Public Function DecryptString(encryptedtext As String) As String
        Try
            ' Input that is not valid Base64, or that does not decrypt to correctly padded data,
            ' throws here or at FlushFinalBlock and the function returns "".
            Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)

            Dim ms As New System.IO.MemoryStream
            Using decStream As New CryptoStream(ms, TripleDes.CreateDecryptor(), CryptoStreamMode.Write)
                decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
                decStream.FlushFinalBlock()

                ' Decodes as UTF-16 to mirror EncryptString; text encrypted with any other
                ' encoding would come back garbled.
                Return System.Text.Encoding.Unicode.GetString(ms.ToArray())
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Derives a byte array of exactly the given length from a SHA-1 hash of the key's UTF-16
    ''' bytes.
    ''' </summary>
    Private Function TruncateHash(key As String, length As Integer) As Byte()
        Using sha1 As New SHA1CryptoServiceProvider

            ' Hash the key. 
            Dim keyBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(key)
            Dim hash() As Byte = sha1.ComputeHash(keyBytes)

            ' Truncate or pad the hash. 
            ReDim Preserve hash(length - 1)
            Return hash

        End Using
    End Function

    Sub New()
        Dim sCryptoKey As String = "<ENCRYPTION_KEY>"

        ' KeySize and BlockSize are in bits; with the provider's default 192-bit key and 64-bit
        ' block this requests 24 and 8 bytes.
        Me.TripleDes.Key = Me.TruncateHash(sCryptoKey, Me.TripleDes.KeySize \ 8)
        ' The IV is derived from a constant input, so it is identical for every instance and every
        ' call.
        Me.TripleDes.IV = Me.TruncateHash("", Me.TripleDes.BlockSize \ 8)
    End Sub
End Class

''' <summary>
''' Reports the time since the last keyboard or mouse input in the current session, using the Win32
''' GetLastInputInfo call.
''' </summary>
Public Class clsIdleTime
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
    Public Structure LASTINPUTINFO
        ''' <summary>
        ''' Size of this structure in bytes, which must be filled in before calling GetLastInputInfo
        ''' or the call fails.
        ''' </summary>
        Public cbSize As Integer
        ''' <summary>
        ''' Tick count in milliseconds at the last input event, on the same clock as
        ''' Environment.TickCount.
        ''' </summary>
        Public dwTime As Integer
    End Structure

    Private Declare Function GetLastInputInfo Lib "User32.dll" (ByRef lastInput As LASTINPUTINFO) As Boolean

    Public ReadOnly Property IdleSeconds As Integer
        Get
            Try
                Dim lastInput As New LASTINPUTINFO()
                lastInput.cbSize = System.Runtime.InteropServices.Marshal.SizeOf(lastInput)
                ' When the call returns False the property reports 0, the same value as no idle
                ' time.
                If GetLastInputInfo(lastInput) Then
                    Dim idleTime As Integer = Environment.TickCount - lastInput.dwTime
                    ' CInt rounds half to even: 2500 ms gives 2.5 and returns 2, while 3500 ms
                    ' returns 4.
                    Return CInt(idleTime / 1000.0)
                End If
                Return 0
            Catch
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property IdleMinutes As Integer
        Get
            Try
                Dim lastInput As New LASTINPUTINFO()
                lastInput.cbSize = System.Runtime.InteropServices.Marshal.SizeOf(lastInput)
                If GetLastInputInfo(lastInput) Then
                    Dim idleTime As Integer = Environment.TickCount - lastInput.dwTime
                    ' Same rounding in minutes: 90000 ms gives 1.5 and returns 2, while 29000 ms
                    ' gives about 0.48 and returns 0.
                    Return CInt(idleTime / 1000.0 / 60.0)
                End If
                Return 0
            Catch
                Return 0
            End Try
        End Get
    End Property

End Class
