' Reads and writes single INI key values through the ANSI kernel32 profile functions. Each call
' takes the file path itself, so no state is shared between the two functions.
Imports System.IO
Imports System.Runtime.InteropServices
Module INIansiDirect
    ''' <summary>
    ''' INI Datei direct schreiben
    ''' </summary>
    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (<MarshalAs(UnmanagedType.LPTStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpString As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer
    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (<MarshalAs(UnmanagedType.LPTStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpSchlüsselName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer
    Function DirectWrite(nFile As String, nSektion As String, nKey As String, nValue As String) As Boolean

        On Error Resume Next

        DirectWrite = False
        'schreiben
        DirectWrite = WritePrivateProfileString(nSektion, nKey, nValue, nFile) <> 0

    End Function
    Function DirectRead(nFile As String, nSektion As String, nKey As String, Optional nDefault As String = "", Optional nBufferSize As Integer = 1024) As String
        On Error Resume Next
        DirectRead = nDefault
        ' When the file is missing, nDefault is returned without calling the API.
        If Not File.Exists(nFile) Then Exit Function
        'leerer puffer
        Dim Zw As String = Space$(nBufferSize)
        'lesen aus datei
        Dim Size As Integer = GetPrivateProfileString(nSektion, nKey, nDefault, Zw, nBufferSize, nFile)
        'ergebnis ( im standartwert steht das alte )
        DirectRead = Left$(Zw, Size)

    End Function
End Module
