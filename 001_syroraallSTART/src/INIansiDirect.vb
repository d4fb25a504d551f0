' Reads or writes a single INI value without keeping a path, with each call naming the file
' itself; errors are swallowed and give False or the default.
Imports System.Runtime.InteropServices
Imports System.IO

Module INIansiDirect

    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (<MarshalAs(UnmanagedType.LPTStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpString As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer
    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (<MarshalAs(UnmanagedType.LPTStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpSchlüsselName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer

    Public Function DirectWrite(ByVal nFile As String, ByVal nSektion As String, ByVal nKey As String, ByVal nValue As String) As Boolean

        On Error Resume Next

        ' Unlike INIansi.WertSchreiben, there is no check for an empty path.
        DirectWrite = WritePrivateProfileString(nSektion, nKey, nValue, nFile)

    End Function

    Public Function DirectRead(ByVal nFile As String, ByVal nSektion As String, ByVal nKey As String, Optional ByVal nDefault As String = "", Optional ByVal nBufferSize As Integer = 1024) As String

        On Error Resume Next

        Dim sReturn As String = nDefault
        Dim lngReturn As Integer
        Dim sBuffer As String

        ' A missing file returns nDefault; otherwise the API itself falls back to nDefault when
        ' the key is absent.
        If IO.File.Exists(nFile) = False Then Return sReturn
        sBuffer = Space(nBufferSize)
        lngReturn = GetPrivateProfileString(nSektion, nKey, nDefault, sBuffer, nBufferSize, nFile)
        ' Unlike INIansi.WertLesen, a key that is present but empty gives back an empty string,
        ' not nDefault.
        sReturn = Left(sBuffer, lngReturn)

        Return sReturn

    End Function

End Module
