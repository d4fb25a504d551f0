Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices


Public Class INIansi


    ''' <summary>
    ''' Pfad is a public field that is read on every call, so changing it later redirects all
    ''' methods. An empty Pfad makes every method skip the file.
    ''' </summary>
    Public Sub New(ByVal Pfad_der_ini As String)
        Pfad = Pfad_der_ini
    End Sub
    'Wert lesen
    'Datei,Sektion,Schlüssel,Standardwert
    Function WertLesen(Sektion As String, Schlüssel As String, Optional Standardwert As String = "", Optional BufferSize As Integer = 1024) As String


        On Error Resume Next

        ' The API also gets Standardwert, so a missing key yields it too. A key with an empty
        ' value also ends as Standardwert. Values longer than BufferSize - 1 characters come back
        ' cut off.
        WertLesen = Standardwert : Dim Size As Integer, Zw As String
        'wenn kein Dateipfad spez ini
        If Pfad = "" Then Exit Function
        'wenn Datei nicht exist
        If File.Exists(Pfad) = False Then Exit Function
        'leerer puffer
        Zw = Space$(BufferSize)
        'lesen aus datei
        Size = GetPrivateProfileString(Sektion, Schlüssel, Standardwert, Zw, BufferSize, Pfad)
        'ergebnis ( im standartwert steht das alte )
        WertLesen = Left$(Zw, Size)
        'wenn nicht lerr dann alten wert zurück
        If WertLesen = "" Then WertLesen = Standardwert
    End Function
    'Wert schreiben
    'Datei,Sektion,Schlüssel,Standardwert
    Function WertSchreiben(Sektion As String, Schlüssel As String, Wert As String) As Boolean

        On Error Resume Next

        WertSchreiben = False

        'wenn kein Dateipfad spez ini
        If Pfad = "" Then Exit Function
        'schreiben in Datei
        WertSchreiben = WritePrivateProfileString(Sektion, Schlüssel, Wert, Pfad)
    End Function
    'Schlüssel löschen
    'Datei,Sektion,Schlüssel
    Function SchlüsselLöschen(Sektion As String, Schlüssel As String) As Boolean
        '
        On Error Resume Next

        ' The False start value is only replaced by the API result; any error leaves it.
        SchlüsselLöschen = False

        'wenn kein Dateipfad spez ini
        If Pfad = "" Then Exit Function
        'wert löschen
        ' A Nothing value makes WritePrivateProfileString remove the key.
        SchlüsselLöschen = WritePrivateProfileString(Sektion, Schlüssel, Nothing, Pfad)
    End Function
    'Sektionen lesen
    Function SektionenLesen(Optional BufferSize As Integer = 1024) As String()
        On Error Resume Next

        ' Starts as a one-element array holding "", so a missing file still returns an array and
        ' never Nothing.
        SektionenLesen = "".Split(vbNullChar) : Dim Zw As String, Size As Integer


        'wenn kein Dateipfad spez ini
        If Pfad = "" Then Exit Function
        'wenn Datei nicht exist
        If File.Exists(Pfad) = False Then Exit Function
        'leerer puffer
        Zw = Space$(BufferSize)
        'lesen aus datei
        Size = GetPrivateProfileString(Nothing, Nothing, "", Zw, BufferSize, Pfad)

        'ergebnis ( im standartwert steht das alte )
        SektionenLesen = Left$(Zw, Size).Split(vbNullChar)

    End Function
    Function SektionRename(OldSchlüssel As String, NewSchlüssel As String) As Boolean

        On Error Resume Next

        ' False without a file or when the read or write fails.
        SektionRename = False
        'wenn kein Dateipfad spez ini
        If Pfad = "" Then Exit Function
        'wenn Datei nicht exist
        If File.Exists(Pfad) = False Then Exit Function

        ' Replaces every "[Old]" anywhere in the text, ignoring case, values included.
        ' Encoding.Default keeps the ANSI code page the A-functions use.
        File.WriteAllText(Pfad, Replace(File.ReadAllText(Pfad, Encoding.Default), "[" & OldSchlüssel & "]", "[" & NewSchlüssel & "]", 1, -1, CompareMethod.Text), Encoding.Default)
        SektionRename = (Err.Number = 0)

    End Function
    Function AddEmptyRowAtEnd(Sektion As String) As Boolean
        'Hack
        On Error Resume Next

        AddEmptyRowAtEnd = False
        'wenn kein Dateipfad spez ini
        If Pfad = "" Then Exit Function

        ' The placeholder key creates the section if needed and gives it a new last line.
        AddEmptyRowAtEnd = WritePrivateProfileString(Sektion, "EMPTY", "EMPTY|EMPTY", Pfad)

        ' The case-sensitive Replace removes only the exact placeholder text and leaves an empty
        ' line in the section. An error here makes the result False.
        File.WriteAllText(Pfad, Replace(File.ReadAllText(Pfad, Encoding.Default), "EMPTY=EMPTY|EMPTY", "", 1, -1, CompareMethod.Binary), Encoding.Default)
        If Err.Number <> 0 Then AddEmptyRowAtEnd = False
    End Function
    Function SektionExist(Sektion As String, Optional BufferSize As Integer = 1024) As Boolean

        On Error Resume Next

        SektionExist = False : Dim Size As Integer, Zwx() As String

        'wenn Sektion leer
        If Sektion.Trim = "" Then Exit Function
        'wenn kein Dateipfad spez ini
        If Pfad = "" Then Exit Function
        'wenn Datei nicht exist
        If File.Exists(Pfad) = False Then Exit Function
        'leerer puffer
        Dim Zw As String = Space$(BufferSize)
        'lesen aus datei
        Size = GetPrivateProfileString(Nothing, Nothing, "", Zw, BufferSize, Pfad)
        'sektionen sind in array
        ' Section names come back separated by null characters. The trailing nulls give empty
        ' entries, which the loop skips.
        Zwx = Left$(Zw, Size).Split(vbNullChar)
        For x As Integer = 0 To UBound(Zwx)
            If Zwx.ElementAt(x).Trim = "" Then Continue For
            ' Names are compared trimmed and case-insensitive.
            If Zwx.ElementAt(x).Trim.ToLower = Sektion.Trim.ToLower Then SektionExist = True : Exit For
        Next

    End Function
    Function WertArray(nSortedArray() As String, ByVal nKey As String, ByRef nStartID As Integer, ByVal nMaxCounter As Integer, ByVal nMaxTrueFalse As Boolean) As String

        On Error Resume Next

        WertArray = ""
        nKey = nKey + "="
        ' The window covers nMaxCounter + 1 entries, clipped to the last index. For example,
        ' nStartID 5 and nMaxCounter 3 scan 5 to 8.
        nMaxCounter = nStartID + nMaxCounter
        If nMaxCounter > UBound(nSortedArray) Then nMaxCounter = UBound(nSortedArray)

        For I As Integer = nStartID To nMaxCounter
            ' Matches "key=" at the start of the trimmed line. "Name=Foo " gives "Foo", but "Name
            ' =Foo" does not match.
            If Strings.Left(nSortedArray(I).Trim, nKey.Length).ToLower = nKey.ToLower Then

                If nMaxTrueFalse = True Then
                    ' Lets the next call resume after the hit. Without a match the result is ""
                    ' and nStartID is unchanged.
                    nStartID = I + 1
                End If
                Return Right(nSortedArray(I).Trim, nSortedArray(I).Trim.Length - nKey.Length).Trim

            End If
        Next

    End Function
    Function SektionArray(nSektion As String) As String()
        Try

        If Pfad <> "" AndAlso File.Exists(Pfad) = True Then

            ' The header must match a whole line exactly, apart from case.
            Dim ReadData() As String = File.ReadAllLines(Pfad, Encoding.Default)

            Dim Zw As Integer = Array.FindIndex(ReadData,
                                    Function(s) s.ToLower = "[" & nSektion.ToLower & "]")

            If Zw > -1 Then
                'neuer Probier
                Array.Reverse(ReadData)

                ' In the reversed lines the last occurrence of the header comes first. Cutting at
                ' it keeps the lines that follow it in the file.
                Zw = Array.FindIndex(ReadData,
                                     Function(s) s.ToLower = "[" & nSektion.ToLower & "]")

                If Zw > UBound(ReadData) = False Then Array.Resize(ReadData, Zw)

                Array.Reverse(ReadData)

                Zw = Array.FindIndex(ReadData,
                                     Function(s) s.StartsWith("[") AndAlso
                                                 s.EndsWith("]"))

                If Zw > -1 Then
                    ' Ends before the next header.
                    Array.Resize(ReadData, Zw)
                End If
            Else
                    ' Nothing also comes back for a missing file or any exception.
                    Return Nothing
            End If

            Return ReadData

        End If
        Catch ex As Exception
        End Try
    End Function
    Function SektionGetLines(Sektion As String, Optional BufferSize As Integer = 65536) As Array

        'Sektion Eigenschaftsliste Return String()

        On Error Resume Next

        ' Element 0 always stays "", so the entries start at index 1.
        Dim Zwx(0) As String : Zwx(0) = "" : If Pfad <> "" AndAlso File.Exists(Pfad) = True Then

            Dim Zw As String = Space$(BufferSize) : Dim Size As Integer = GetPrivateProfileSection(Sektion, Zw, BufferSize, Pfad) : Dim Teile() As String = Zw.Split(vbNullChar)
            If Size > 0 And Size <> BufferSize - 2 Then
                Dim I As Integer = 0
                Dim x As Int64 = BufferSize
                ' x counts the characters used, one entry plus its null at a time. For "a=1" and
                ' "b=22" with Size 9, x goes 1024, 1028, 1033 and stops.
                Do While x < BufferSize + Size

                    Dim Zeile As String = Teile(I)
                    If Zeile.Length > 0 Then
                        x += Zeile.Length + 1
                        ' A line of ten dashes ends the section for this reader.
                        If Strings.Left(Zeile, Strings.Len("----------")) = "----------" Then Exit Do
                        ' Comments starting with ";" and lines without "=" are left out.
                        If Zeile.Substring(0, 1) <> ";" AndAlso Trim(Zeile) <> "" Then
                            If Zeile.Contains("=") Then
                                ReDim Preserve Zwx(UBound(Zwx) + 1)
                                Zwx(UBound(Zwx)) = Trim(Zeile)
                            End If
                        End If
                    End If
                    I += 1
                Loop
            End If

        End If

        Return Zwx

    End Function

    Function SektionLöschen(Sektion As String) As Boolean

        On Error Resume Next

        SektionLöschen = False

        'wenn kein Dateipfad spez ini
        If Pfad = "" Then Exit Function
        'Wert löschen, kein nKey,kein nValue
        SektionLöschen = DeletePrivateProfileSection(Sektion, Nothing, Nothing, Pfad)
    End Function
    Function BackupAnlegen(ZielDatei As String) As Boolean

        On Error Resume Next

        BackupAnlegen = False

        'wenn kein Dateipfad spez ini
        If Pfad = "" Then Exit Function

        On Error Resume Next
        'vorherige Datei
        If File.Exists(ZielDatei) Then File.Delete(ZielDatei)
        ' If the old copy could not be removed, nothing is copied.
        If File.Exists(ZielDatei) Then Exit Function

        File.Copy(Pfad, ZielDatei, True)
        If File.Exists(ZielDatei) Then BackupAnlegen = True

    End Function
    Function DateiLöschen() As Boolean

        On Error Resume Next
        DateiLöschen = False

        'wenn kein Dateipfad spez ini
        If Pfad = "" Then Exit Function

        On Error Resume Next

        If File.Exists(Pfad) Then File.Delete(Pfad)
        ' Also True when the file was never there.
        If File.Exists(Pfad) = False Then DateiLöschen = True

    End Function
    'In einer Initialisierungsdatei können Sie mit der Funktion WritePrivateProfileSection einen ganzen Abschnitt in einem Rutsch löschen. Als Parameter übergeben Sie den Namen des Abschnitts und die Datei, in der Sie die Abschnitte ausradieren möchten. Als drittes und viertes Argument definieren Sie Nothing,Nothing.
    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (<MarshalAs(UnmanagedType.LPTStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpString As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer
    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (<MarshalAs(UnmanagedType.LPTStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpSchlüsselName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer
    Public Pfad As String

#Region "neu"
    Private Declare Ansi Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionA" (<MarshalAs(UnmanagedType.LPTStr)> ByVal Section As String, ByVal sReturnedString As String, ByVal lSize As Integer, <MarshalAs(UnmanagedType.LPTStr)> ByVal FileName As String) As Integer

    ''' <summary>
    ''' The Integer parameters send 0 for key and value, which deletes the whole section.
    ''' </summary>
    Private Declare Ansi Function DeletePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileStringA" (<MarshalAs(UnmanagedType.LPTStr)> ByVal Section As String, ByVal NoKey As Integer, ByVal NoSetting As Integer, <MarshalAs(UnmanagedType.LPTStr)> ByVal FileName As String) As Integer

#End Region

End Class
