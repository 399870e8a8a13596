Imports System.Data.SqlClient
Imports System.Windows.Threading

''' <summary>
''' Folder paths shared across the program, set in the main window constructor.
''' </summary>
Module GlobalsModule
    Public AppDataPath As String
    Public UpdatesPath As String
End Module
