' Reads and edits one INI file through the Windows ANSI profile API, using the path kept in Pfad.
' Values, key lists and section lists come back through space-filled string buffers that the API
' fills, and the code trims them to the returned length. Renaming a section and adding an empty
' row work instead by rewriting the whole file text in the system default encoding. Every method
' turns on On Error Resume Next, so a failure gives back the default value, an empty array or
' False rather than an exception.
Imports System
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Array

Public Class INIansi

    ''' <summary>
    ''' The ByVal String buffer is marshalled as ANSI and filled in place by the API; the Integer
    ''' result is the count of characters copied.
    ''' </summary>
    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (<MarshalAs(UnmanagedType.LPTStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpSchlüsselName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer
    Private Declare Ansi Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionA" (<MarshalAs(UnmanagedType.LPTStr)> ByVal Section As String, ByVal sReturnedString As String, ByVal lSize As Integer, <MarshalAs(UnmanagedType.LPTStr)> ByVal FileName As String) As Integer
    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (<MarshalAs(UnmanagedType.LPTStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpString As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Same API as WritePrivateProfileStringA, but with Integer parameters so that 0 is passed as a
    ''' null pointer; a null key name makes the API delete the whole section.
    ''' </summary>
    Private Declare Ansi Function DeletePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileStringA" (<MarshalAs(UnmanagedType.LPTStr)> ByVal Section As String, ByVal NoKey As Integer, ByVal NoSetting As Integer, <MarshalAs(UnmanagedType.LPTStr)> ByVal FileName As String) As Integer

    ''' <summary>
    ''' An empty path makes every method return its default at once without touching the disk.
    ''' </summary>
    Public Pfad As String

#Region "Constructors, Properties, etc"

    Public Sub New(ByVal Pfad_der_ini As String)

        Pfad = Pfad_der_ini

    End Sub

#End Region

#Region "Main Functions"

    Public Function WertLesen(ByVal Sektion As String, ByVal Schlüssel As String, Optional ByVal Standardwert As String = "", Optional ByVal BufferSize As Integer = 1024) As String

        On Error Resume Next

        Dim R As Integer
        Dim buffer As String

        ' Set first so that any early exit, or an error swallowed later, still returns the
        ' default.
        WertLesen = Standardwert

        If Pfad = "" Then Exit Function
        If IO.File.Exists(Pfad) = False Then Exit Function

        buffer = Space(BufferSize)
        R = GetPrivateProfileString(Sektion, Schlüssel, Standardwert, buffer, BufferSize, Pfad)
        ' Only the first R characters hold data, for example R = 3 for the value abc in a
        ' 1024-space buffer.
        WertLesen = Left(buffer, R)

        ' A key that is present but empty also reads as Standardwert, so callers can't tell it
        ' apart from a missing key.
        If WertLesen = "" Then WertLesen = Standardwert

    End Function

    Public Function WertSchreiben(ByVal Sektion As String, ByVal Schlüssel As String, ByVal Wert As String) As Boolean

        On Error Resume Next

        WertSchreiben = False

        If Pfad = "" Then Exit Function

        ' The API's nonzero Integer result becomes True and 0 becomes False.
        WertSchreiben = WritePrivateProfileString(Sektion, Schlüssel, Wert, Pfad)

    End Function

    Public Function SchlüsselLöschen(ByVal Sektion As String, ByVal Schlüssel As String) As Boolean

        On Error Resume Next

        SchlüsselLöschen = False

        If Pfad = "" Then Exit Function

        ' Passing Nothing as the value makes the API remove the key line.
        SchlüsselLöschen = WritePrivateProfileString(Sektion, Schlüssel, Nothing, Pfad)

    End Function

    Public Function SektionenLesen(Optional ByVal BufferSize As Integer = 1024) As String()

        On Error Resume Next

        Dim R As Integer
        Dim sa As String()
        Dim buffer As String

        ' Splitting an empty string gives a one-element array holding "", which is returned when
        ' there is no file.
        sa = "".Split(vbNullChar)

        If Pfad = "" Then Return sa
        If IO.File.Exists(Pfad) = False Then Return sa

        buffer = Space(BufferSize)
        ' Null section and key make the API list all section names, separated by null characters;
        ' the split result may hold empty entries.
        R = GetPrivateProfileString(Nothing, Nothing, "", buffer, BufferSize, Pfad)
        sa = Left(buffer, R).Split(vbNullChar)

        Return sa

    End Function

    Public Function SektionRename(ByVal OldSchlüssel As String, ByVal NewSchlüssel As String) As Boolean

        On Error Resume Next

        SektionRename = False

        If Pfad = "" Then Exit Function
        If IO.File.Exists(Pfad) = False Then Exit Function

        ' Replaces every bracketed occurrence of the old name anywhere in the file, value text
        ' included, ignoring case.
        IO.File.WriteAllText(Pfad, Replace(IO.File.ReadAllText(Pfad, Encoding.Default), "[" & OldSchlüssel & "]", "[" & NewSchlüssel & "]", 1, -1, CompareMethod.Text), Encoding.Default)
        ' Since errors are swallowed, Err.Number is the only sign that the read or write failed.
        SektionRename = (Err.Number = 0)

    End Function

    Public Function AddEmptyRowAtEnd(ByVal Sektion As String) As Boolean

        On Error Resume Next

        AddEmptyRowAtEnd = False

        If Pfad = "" Then Exit Function

        ' The API appends a placeholder key at the end of the section, creating the section if
        ' needed, and the next line then strips that text again.
        AddEmptyRowAtEnd = WritePrivateProfileString(Sektion, "EMPTY", "EMPTY|EMPTY", Pfad)
        ' Removing only the key=value text leaves its line break behind, which gives the empty
        ' row.
        IO.File.WriteAllText(Pfad, Replace(IO.File.ReadAllText(Pfad, Encoding.Default), "EMPTY=EMPTY|EMPTY", "", 1, -1, CompareMethod.Binary), Encoding.Default)
        If Err.Number <> 0 Then AddEmptyRowAtEnd = False

    End Function

    Public Function SektionExist(ByVal Sektion As String, Optional ByVal BufferSize As Integer = 1024) As Boolean

        On Error Resume Next

        Dim R As Integer
        Dim res As String()

        SektionExist = False

        If Sektion.Trim = "" Then Exit Function
        If Pfad = "" Then Exit Function
        If IO.File.Exists(Pfad) = False Then Exit Function

        Dim buffer As String = Space(BufferSize)
        R = GetPrivateProfileString(Nothing, Nothing, "", buffer, BufferSize, Pfad)
        res = Left(buffer, R).Split(vbNullChar)

        For i = 0 To UBound(res)
            ' Matching is by trimmed, lower-cased name, and empty entries from the split are
            ' skipped.
            If res(i).Trim <> "" AndAlso res(i).Trim.ToLower = Sektion.Trim.ToLower Then
                SektionExist = True
                Exit For
            End If
        Next

    End Function

    ' Read All Settings from a Section
    Public Function SektionGetLines(ByVal Sektion As String, Optional ByVal BufferSize As Integer = 65536) As Array

        On Error Resume Next

        Dim sa As String()
        ' The result always starts with one empty element, and found lines are appended after it.
        sa = {""}

        If Pfad <> "" AndAlso IO.File.Exists(Pfad) = True Then

            Dim R As Integer
            Dim lines As String()
            Dim buffer As String
            buffer = Space(BufferSize)
            R = GetPrivateProfileSection(Sektion, buffer, BufferSize, Pfad)
            lines = buffer.Split(vbNullChar)

            ' The API returns BufferSize - 2 when the section didn't fit, so a truncated section
            ' yields only the initial empty element.
            If R > 0 And R <> BufferSize - 2 Then

                ' The counter starts at BufferSize and grows by each line length plus its null
                ' separator, so the loop stops after R characters of real data.
                Dim zähler As Long = BufferSize

                Dim i As Integer = 0
                Dim l As String

                While zähler < BufferSize + R

                    l = lines(i)

                    If l.Length > 0 Then

                        zähler = zähler + l.Length + 1

                        ' A line starting with ten dashes ends the reading, and lines after it are
                        ' ignored.
                        If Left(l, Len("----------")) = "----------" Then
                            Exit While
                        ElseIf l.Substring(0, 1) <> ";" AndAlso Trim(l) <> "" Then
                            ' Comment lines starting with ; are dropped, and so is any line
                            ' without an equals sign.
                            If l.Contains("=") Then
                                ReDim Preserve sa(UBound(sa) + 1)
                                sa(UBound(sa)) = Trim(l)
                            End If
                        End If

                    End If

                    i += 1

                End While

            End If

        End If

        Return sa

    End Function

    Public Function SektionLöschen(ByVal Sektion As String) As Boolean

        On Error Resume Next

        SektionLöschen = False

        If Pfad = "" Then Exit Function

        SektionLöschen = DeletePrivateProfileSection(Sektion, 0, 0, Pfad)

    End Function

#End Region

#Region "Advanced Functions"

    Public Function BackupAnlegen(ByVal ZielDatei As String) As Boolean

        On Error Resume Next

        BackupAnlegen = False

        If Pfad = "" Then Exit Function

        ' An old target is deleted first; if it is still there afterwards, the method gives up
        ' instead of copying.
        On Error Resume Next : If IO.File.Exists(ZielDatei) = True Then IO.File.Delete(ZielDatei)
        If IO.File.Exists(ZielDatei) = True Then Exit Function
        IO.File.Copy(Pfad, ZielDatei, True)
        ' Success is judged only by whether the target file exists after the copy.
        If IO.File.Exists(ZielDatei) = True Then BackupAnlegen = True

    End Function

    Public Function DateiLöschen() As Boolean

        On Error Resume Next

        DateiLöschen = False

        If Pfad = "" Then Exit Function

        On Error Resume Next : If IO.File.Exists(Pfad) = True Then IO.File.Delete(Pfad)
        ' Also returns True when the file didn't exist beforehand.
        If IO.File.Exists(Pfad) = False Then DateiLöschen = True

    End Function

#End Region

End Class
