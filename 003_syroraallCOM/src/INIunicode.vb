' Wraps the Windows profile API so INI files can be read and edited as UTF-16 text. The file path
' is stored once, and every method works on that file. Methods that write first call
' convertANSI2UNICODE, because the wide profile functions keep whatever encoding the file already
' has. The m_isUnicode flag caches that this conversion has been done, and it is cleared whenever
' the path changes. A few methods bypass the API and edit the file text directly, always writing
' it back as Unicode.
Imports System
Imports System.Drawing
Imports System.Text
Imports System.Windows
Imports System.IO
Imports System.IO.Path
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Permissions

Public Class INIunicode

    Private m_Pfad As String
    ''' <summary>
    ''' True once convertANSI2UNICODE has run for the current path, so later writes skip the
    ''' encoding check.
    ''' </summary>
    Private m_isUnicode As Boolean = False

#Region "Deklarationen"

    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" _
(<MarshalAs(UnmanagedType.LPTStr)> ByVal lpApplicationName As String, _
<MarshalAs(UnmanagedType.LPTStr)> ByVal lpSchlüsselName As String, _
<MarshalAs(UnmanagedType.LPTStr)> ByVal lpDefault As String, _
ByVal lpReturnedString As String, _
ByVal nSize As Integer, _
<MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer

    Private Declare Unicode Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionW" _
(<MarshalAs(UnmanagedType.LPTStr)> ByVal Section As String, _
ByVal sReturnedString As String, _
ByVal lSize As Integer, _
<MarshalAs(UnmanagedType.LPTStr)> ByVal FileName As String) As Integer

    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" _
(<MarshalAs(UnmanagedType.LPTStr)> ByVal lpApplicationName As String, _
<MarshalAs(UnmanagedType.LPTStr)> ByVal lpKeyName As String, _
<MarshalAs(UnmanagedType.LPTStr)> ByVal lpString As String, _
<MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Aliases WritePrivateProfileStringW with integer key and value parameters, so passing 0 sends
    ''' null pointers; a null key makes the API remove the whole section.
    ''' </summary>
    Private Declare Unicode Function DeletePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileStringW" _
 (<MarshalAs(UnmanagedType.LPTStr)> ByVal Section As String, _
 ByVal NoKey As Integer, _
 ByVal NoSetting As Integer, _
 <MarshalAs(UnmanagedType.LPTStr)> ByVal FileName As String) As Integer

#End Region

    Public Sub New(ByVal Pfad_der_ini As String)
        Pfad = Pfad_der_ini
        m_isUnicode = False
    End Sub

    Public Property Pfad() As String
        Get
            Return m_Pfad
        End Get
        Set(value As String)
            m_Pfad = value
            ' A new path may point to an ANSI file, so the cached conversion state is dropped.
            m_isUnicode = False
        End Set
    End Property

    Public Function WertLesen(ByVal Sektion As String, ByVal Schlüssel As String, _
Optional ByVal Standardwert As String = "", _
               Optional ByVal BufferSize As Integer = 1024) As String
        On Error Resume Next
        Dim ReturnString As String, RetVal As Integer
        WertLesen = Standardwert
        If m_Pfad = "" Then Exit Function
        If System.IO.File.Exists(m_Pfad) = False Then Exit Function

        ' The buffer is pre-filled to BufferSize characters so the API has room to write into it;
        ' RetVal is the count of characters it copied, without the terminator.
        ReturnString = Space(BufferSize)
        RetVal = GetPrivateProfileString(Sektion, Schlüssel, Standardwert, ReturnString, BufferSize, m_Pfad)
        WertLesen = Left(ReturnString, RetVal)
        ' An empty stored value is also replaced by Standardwert, so callers cannot tell an empty
        ' value from a missing key.
        If WertLesen = "" Then WertLesen = Standardwert

    End Function

    Public Function WertSchreiben(ByVal Sektion As String, ByVal Schlüssel As String, _
ByVal Wert As String) As Boolean
        On Error Resume Next
        WertSchreiben = False
        If m_Pfad = "" Then Exit Function
        If m_isUnicode = True Then
        Else
            convertANSI2UNICODE()
        End If

        WertSchreiben = Not WritePrivateProfileString( _
         Sektion, Schlüssel, Wert, m_Pfad) = 0

    End Function

    Public Function SchlüsselLöschen(ByVal Sektion As String, ByVal Schlüssel As String) As Boolean
        On Error Resume Next
        SchlüsselLöschen = False
        If m_Pfad = "" Then Exit Function

        ' A null value string tells the API to remove just this key from the section.
        SchlüsselLöschen = Not WritePrivateProfileString( _
           Sektion, Schlüssel, vbNullString, m_Pfad) = 0

    End Function
    Public Function SektionenLesen(Optional ByVal BufferSize As Integer = 1024) As String()
        On Error Resume Next
        Dim ReturnString As String, RetVal As Integer
        SektionenLesen = "".Split(ControlChars.NullChar)
        If m_Pfad = "" Then Exit Function
        If System.IO.File.Exists(m_Pfad) = False Then Exit Function

        ReturnString = Space(BufferSize)
        ' With a null section and key, the API returns all section names, each ending in a null.
        ' For "A\0B\0" the split gives "A", "B" and a trailing empty entry. For an empty or
        ' missing file the result is a single empty string.
        RetVal = GetPrivateProfileString(vbNullString, vbNullString, "", ReturnString, BufferSize, m_Pfad)
        SektionenLesen = Left(ReturnString, RetVal).Split(ControlChars.NullChar)

    End Function


    Public Function SektionRename(ByVal OldSchlüssel As String, ByVal NewSchlüssel As String) As Boolean
        '===================== Funktion nur einmal pro Sektion aufrufen verhält sich sonst fehlerhaft =====
        On Error Resume Next
        SektionRename = False

        If m_Pfad = "" Then Exit Function
        If System.IO.File.Exists(m_Pfad) = False Then Exit Function
        If m_isUnicode = False Then convertANSI2UNICODE()

        ' Replaces every "[Old]" header case-insensitively in the whole file text, then writes it
        ' back as UTF-16. Success is judged only by the error state.
        System.IO.File.WriteAllText(m_Pfad, Replace(System.IO.File.ReadAllText(m_Pfad, System.Text.Encoding.Unicode), "[" & OldSchlüssel & "]", "[" & NewSchlüssel & "]", 1, -1, CompareMethod.Text), System.Text.Encoding.Unicode)
        SektionRename = (Err.Number = 0)

    End Function

    Public Function AddEmptyRowAtEnd(ByVal Sektion As String) As Boolean
        On Error Resume Next
        AddEmptyRowAtEnd = False

        If m_Pfad = "" Then Exit Function

        If m_isUnicode = True Then
        Else
            convertANSI2UNICODE()
        End If

        ' Writes a placeholder key so the API appends an entry to the section. The next line
        ' strips the placeholder text and leaves an empty line at the end of the section.
        AddEmptyRowAtEnd = Not WritePrivateProfileString( _
         Sektion, "EMPTY", "EMPTY|EMPTY", m_Pfad) = 0

        ' File.ReadAllText still honours a byte-order mark, so the Unicode file written above is
        ' read correctly despite Encoding.Default.
        System.IO.File.WriteAllText(m_Pfad, Replace(System.IO.File.ReadAllText(m_Pfad, System.Text.Encoding.Default), "EMPTY=EMPTY|EMPTY", "", 1, -1, CompareMethod.Binary), System.Text.Encoding.Unicode)
        If Err.Number <> 0 Then AddEmptyRowAtEnd = False

    End Function
    Public Function SektionExist(ByVal Sektion As String, Optional ByVal BufferSize As Integer = 1024) As Boolean
        On Error Resume Next
        SektionExist = False
        If Sektion.Trim = "" Then Exit Function
        If m_Pfad = "" Then Exit Function
        If System.IO.File.Exists(m_Pfad) = False Then Exit Function

        Dim Insgesamt As Integer 'Gesamtzahl der übergebenen Bytes
        Dim ReadSEK() As String
        Dim ReturnString As String = Space(BufferSize) 'erzeugt einen String aus Leerzeichen der 
        'Länge BufferSize

        Insgesamt = GetPrivateProfileString(vbNullString, vbNullString, _
              "", ReturnString, BufferSize, m_Pfad)

        ReadSEK = Left(ReturnString, Insgesamt).Split(ControlChars.NullChar)
        For i As Integer = 0 To UBound(ReadSEK)
            If Not ReadSEK(i).Trim = "" Then
                ' Names are compared trimmed and case-insensitively, and blank entries from the
                ' null-separated list are skipped.
                If ReadSEK(i).Trim.ToLower = Sektion.Trim.ToLower Then SektionExist = True : Exit For
            End If
        Next

    End Function
    Public Function SektionArray(ByVal nSektion As String) As String()
        Dim myStrList As String()
        Try
            If m_Pfad = "" Then Exit Function
            If System.IO.File.Exists(m_Pfad) = False Then Exit Function
            myStrList = System.IO.File.ReadAllLines(m_Pfad, System.Text.Encoding.Default)
            ' Only a line that exactly equals "[name]", ignoring case, counts as the header;
            ' leading or trailing spaces prevent a match.
            Dim StartID As Integer = Array.FindIndex(Of String)(myStrList, Function(s) s.ToLower() = "[" & nSektion.ToLower() & "]")

            If StartID > -1 Then
                ' Reversing the lines makes the search find the last header with this name.
                ' Cutting the reversed array there keeps only the lines after that header. Example
                ' for "A": [A],a=1,[B],b=2 reverses to b=2,[B],a=1,[A]; index 3 trims it to
                ' b=2,[B],a=1, which reverses back to a=1,[B],b=2.
                Array.Reverse(myStrList)
                StartID = Array.FindIndex(Of String)(myStrList, Function(s) s.ToLower() = "[" & nSektion.ToLower() & "]")
                If StartID <= UBound(myStrList) Then Array.Resize(Of String)(myStrList, StartID) 'wenn die letzte Sektion gesucht wird
                Array.Reverse(myStrList)
                ' Cuts at the next header line, so the example above ends as just a=1. Comments
                ' and blank lines inside the section stay in the result.
                StartID = Array.FindIndex(Of String)(myStrList, Function(s) s.StartsWith("[") AndAlso s.EndsWith("]"))
                If StartID > -1 Then Array.Resize(Of String)(myStrList, StartID)
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
        Return myStrList
    End Function
    ''' <summary>
    ''' Scans lines nStartID to nStartID+nMaxCounter, clamped to the array's upper bound, for a
    ''' trimmed line starting with "key=", ignoring case. Example: key "name" and line " Name= Bob "
    ''' give "Bob". A line like "name = x" has a space before "=" and does not match. If nothing
    ''' matches, the result is "".
    ''' </summary>
    Public Function WertArray(ByVal nSortedArray As String(), ByVal nKey As String, ByRef nStartID As Integer, ByVal nMaxCounter As Integer, ByVal nMaxTrueFalse As Boolean) As String
        On Error Resume Next
        Dim myValue As String = ""
        nKey = nKey & "="
        nMaxCounter = nStartID + nMaxCounter
        If nMaxCounter > UBound(nSortedArray) Then nMaxCounter = UBound(nSortedArray)
        For n As Integer = nStartID To nMaxCounter
            If Left(nSortedArray(n).Trim, nKey.Length).ToLower = nKey.ToLower Then
                ' Moving nStartID past the match lets the next call on a sorted array continue
                ' from there.
                If nMaxTrueFalse = True Then nStartID = n + 1
                myValue = Right(nSortedArray(n).Trim, nSortedArray(n).Trim.Length - nKey.Length).Trim
                Exit For
            End If
        Next
        Return myValue
    End Function
    Public Function SektionGetLines(ByVal Sektion As String, Optional ByVal BufferSize As Integer = 65536) As Array
        On Error Resume Next
        'Ergebnis Zeilen Array 0.id ist leer
        Dim return_array(0) As String
        return_array(0) = ""
        If m_Pfad = "" Then Return return_array
        If System.IO.File.Exists(m_Pfad) = False Then Return return_array

        Dim Insgesamt As Integer 'Gesamtzahl der übergebenen Bytes
        Dim ReturnString As String = Space(BufferSize) 'erzeugt einen String aus Leerzeichen der 
        'Länge BufferSize

        Insgesamt = GetPrivateProfileSection(Sektion, _
              ReturnString, BufferSize, m_Pfad)

        Dim ReadArray() As String = ReturnString.Split(ControlChars.NullChar)
        ' The API returns BufferSize-2 when the section does not fit, so truncated results are
        ' ignored, as are empty ones.
        If Insgesamt > 0 And Insgesamt <> BufferSize - 2 Then
            Dim ActLen As Long = BufferSize
            Dim i As Integer = 0
            ' ActLen starts at BufferSize and grows by each entry's length plus its null. The loop
            ' stops once all Insgesamt returned characters have been consumed, which keeps the
            ' padding spaces after the data out of the result.
            Do While ActLen < BufferSize + Insgesamt
                Dim ReadString As String = ReadArray(i)

                If ReadString.Length > 0 Then
                    ActLen += ReadString.Length + 1
                    ' A line starting with ten dashes ends the section early. Lines starting with
                    ' ";" and lines without "=" are skipped.
                    If Left(ReadString, Len("----------")) = "----------" Then Exit Do
                    If Not ReadString.Substring(0, 1) = ";" AndAlso Not Trim(ReadString) = "" Then
                        If ReadString.Contains("=") = True Then
                            ReDim Preserve return_array(UBound(return_array) + 1)
                            return_array(UBound(return_array)) = Trim(ReadString)
                        End If
                    End If
                End If 'Anzahl der Zeichen größer null 1 Zeichen
                i += 1
            Loop

        End If

        Return return_array
    End Function

    Public Function SektionLöschen(ByVal Sektion As String) As Boolean
        On Error Resume Next
        SektionLöschen = False
        If m_Pfad = "" Then Exit Function

        SektionLöschen = Not DeletePrivateProfileSection( _
           Sektion, 0, 0, m_Pfad) = 0

    End Function

    Public Function BackupAnlegen(ByVal ZielDatei As String) As Boolean
        On Error Resume Next
        BackupAnlegen = False
        If m_Pfad = "" Then Exit Function

        On Error Resume Next
        ' An old target is deleted first; if it still exists afterwards, the copy is not
        ' attempted. Success means the target exists after copying.
        If System.IO.File.Exists(ZielDatei) = True Then System.IO.File.Delete(ZielDatei)
        If System.IO.File.Exists(ZielDatei) = True Then Exit Function

        System.IO.File.Copy(m_Pfad, ZielDatei, True)
        If System.IO.File.Exists(ZielDatei) = True Then
            Return True
        End If

    End Function

    Public Function DateiLöschen() As Boolean
        On Error Resume Next
        DateiLöschen = False
        If m_Pfad = "" Then Exit Function

        On Error Resume Next
        If System.IO.File.Exists(m_Pfad) = True Then System.IO.File.Delete(m_Pfad)
        ' Returns True whenever the file is absent afterwards, including when it never existed.
        If System.IO.File.Exists(m_Pfad) = False Then
            Return True
        End If
    End Function

    Private Function convertANSI2UNICODE() As Integer 'Return Value: -1 = Fehler, -2 = Datei ist leer , 0 = Datei ist bereits Unicode , 1 = Datei wurde neu angelegt mit Unicode , 2 = Datei wurde zu Unicode konvertiert

        Try
            If (File.Exists(m_Pfad) = False) Then
                ' A missing file is created empty with a UTF-16 writer, so the profile API later
                ' writes it in Unicode.
                Using DateiWriter As New StreamWriter(m_Pfad, True, Encoding.Unicode)
                    DateiWriter.Write("")
                    DateiWriter.Close()
                    m_isUnicode = True
                    Return 1
                End Using
            End If
            Dim myIsUnicode As Boolean = True
            Using DateiReader As New StreamReader(m_Pfad, True) 'fälschliche Meldungen von StreamReader, ANSI wird oft als Unicode erkannt und umgekehrt
                ' StreamReader only detects the encoding after reading. Any result other than
                ' UTF-16 little-endian, whose EncodingName is "Unicode", is treated as ANSI.
                DateiReader.ReadLine()
                If (DateiReader.CurrentEncoding.EncodingName.ToLower() <> "Unicode".ToLower()) Then myIsUnicode = False
            End Using

            If myIsUnicode = False Then
                ' The whole file is re-read as the system ANSI code page and rewritten as UTF-16.
                File.WriteAllText(m_Pfad, File.ReadAllText(m_Pfad, Encoding.Default), Encoding.Unicode)
                m_isUnicode = True
                Return 2
            Else
                m_isUnicode = True
                Return 0
            End If


        Catch ex As Exception
            Return -1
        End Try

        Return -2
    End Function

End Class
