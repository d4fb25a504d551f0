' Offers single-call INI reads and writes by file name, with no object or cached state. Before
' every write, convertANSI2UNICODE checks the file and makes it UTF-16, so the wide profile API
' keeps writing Unicode text. Reads go straight to the API and return the default when the file
' does not exist.
Imports System
Imports System.Drawing
Imports System.Text
Imports System.Windows
Imports System.IO
Imports System.IO.Path
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Permissions

Module INIunicodeDirect

#Region "Deklarationen"

    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" _
(<MarshalAs(UnmanagedType.LPTStr)> ByVal lpApplicationName As String, _
<MarshalAs(UnmanagedType.LPTStr)> ByVal lpKeyName As String, _
<MarshalAs(UnmanagedType.LPTStr)> ByVal lpString As String, _
<MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer

    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" _
(<MarshalAs(UnmanagedType.LPTStr)> ByVal lpApplicationName As String, _
<MarshalAs(UnmanagedType.LPTStr)> ByVal lpKeyName As String, _
<MarshalAs(UnmanagedType.LPTStr)> ByVal lpDefault As String, _
ByVal lpReturnedString As String, _
ByVal nSize As Integer, _
<MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer

#End Region


#Region "Directly"


    Public Function DirectWrite(ByVal nFileName As String, nSektion As String, nKey As String, nValue As String) As Long
        On Error Resume Next
        DirectWrite = 0
        convertANSI2UNICODE(nFileName)
        ' Returns the raw API result: nonzero means the write succeeded, and 0 means it failed or
        ' an error was skipped.
        DirectWrite = WritePrivateProfileString(nSektion, nKey, nValue, nFileName)

    End Function

    Public Function DirectRead(ByVal nFile As String, ByVal nSektion As String, ByVal nKey As String, _
Optional ByVal nDefault As String = "", _
               Optional ByVal nBufferSize As Integer = 1024) As String
        On Error Resume Next
        Dim ReturnString As String, RetVal As Integer
        DirectRead = nDefault
        If System.IO.File.Exists(nFile) = False Then Exit Function

        ' The buffer is padded to nBufferSize characters, and Left cuts it to the copied length.
        ' Unlike WertLesen, an empty stored value is returned as empty and not as the default.
        ReturnString = Space(nBufferSize)
        RetVal = GetPrivateProfileString(nSektion, nKey, nDefault, ReturnString, nBufferSize, nFile)
        DirectRead = Left(ReturnString, RetVal)

    End Function




    'Return Value: -1 = Fehler, -2 = Datei ist leer , 0 = Datei ist bereits Unicode , 1 = Datei wurde neu angelegt mit Unicode , 2 = Datei wurde zu Unicode konvertiert
    Private Function convertANSI2UNICODE(ByVal nFile As String) As Integer

        ' Repeats the check on every write call, because this module keeps no record of files
        ' already converted.
        Try
            If (File.Exists(nFile) = False) Then
                Using DateiWriter As New StreamWriter(nFile, True, Encoding.Unicode)
                    DateiWriter.Write("")
                    DateiWriter.Close()
                    Return 1
                End Using
            End If
            Dim myIsUnicode As Boolean = True
            Using DateiReader As New StreamReader(nFile, True) 'fälschliche Meldungen von StreamReader, ANSI wird oft als Unicode erkannt und umgekehrt
                DateiReader.ReadLine()
                If (DateiReader.CurrentEncoding.EncodingName.ToLower() <> "Unicode".ToLower()) Then myIsUnicode = False
            End Using

            If myIsUnicode = False Then
                File.WriteAllText(nFile, File.ReadAllText(nFile, Encoding.Default), Encoding.Unicode)
                Return 2
            Else
                Return 0
            End If


        Catch ex As Exception
            Return -1
        End Try

        Return -2
    End Function

#End Region

End Module
