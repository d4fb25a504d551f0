''' <summary>
''' Klasse zum Lesen/Schreiben von Inifiles
''' in beliebiger Codierung (ANSI,Unicode,UTF)
''' 
''' keine Besonderheiten
'''
''' </summary>


Public Class INIunicode

#Region " Konstanten für externen API-Funktionsaufruf "

    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (<MarshalAs(UnmanagedType.LPTStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpSchlüsselName As String,
               <MarshalAs(UnmanagedType.LPTStr)> ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer,
               <MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer
    Private Declare Unicode Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionW" (<MarshalAs(UnmanagedType.LPTStr)> ByVal Section As String, ByVal sReturnedString As String, ByVal lSize As Integer, <MarshalAs(UnmanagedType.LPTStr)> ByVal FileName As String) As Integer
    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (
               <MarshalAs(UnmanagedType.LPTStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpKeyName As String,
               <MarshalAs(UnmanagedType.LPTStr)> ByVal lpString As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Aliased to WritePrivateProfileStringW; the two Integer zeros go as null key and null value,
    ''' which makes the API remove the whole section.
    ''' </summary>
    Private Declare Unicode Function DeletePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileStringW" (<MarshalAs(UnmanagedType.LPTStr)> ByVal Section As String, ByVal NoKey As Integer, NoSetting As Integer, <MarshalAs(UnmanagedType.LPTStr)> ByVal FileName As String) As Integer
#End Region

#Region " Privates Datenfeld "

    Private m_Pfad As String
    Private m_isUnicode As Boolean = False

#End Region

#Region " Konstruktor "

    Public Sub New(ByVal Pfad_der_ini As String)
        Me.Pfad = Pfad_der_ini
        Me.m_isUnicode = False
    End Sub

#End Region

#Region " Objekt-Eigenschaft für den Inifile-Pfad "

    Public Property Pfad() As String
        Get
            Return m_Pfad
        End Get
        Set(ByVal Value As String)
            Me.m_Pfad = Value
            ' A new path may point to a file in another encoding, so the next write checks it
            ' again.
            Me.m_isUnicode = False
        End Set
    End Property

#End Region

#Region "Public Methoden "

    ''' <summary>
    ''' Wert aus dem Inifile lesen
    ''' falls Inifile nicht verfügbar oder
    ''' der Key nicht vorhanden ist, wird der
    ''' Standardwert ausgegeben
    ''' </summary>
    ''' <param name="Sektion">Sektion im Inifile</param>
    ''' <param name="Schlüssel">Schlüssel in der Sektion</param>
    ''' <param name="Standardwert">Rückgabewert, falls Key nicht
    ''' vorhanden ist oder Inifile fehlt</param>
    ''' <param name="BufferSize">Puffergröße (default = 1024)</param>
    Public Function WertLesen(ByVal Sektion As String,
                         ByVal Schlüssel As String,
                           Optional ByVal Standardwert As String = "",
                           Optional ByVal BufferSize As Integer = 1024) As String

        ' Any error leaves Standardwert as the result.
        On Error Resume Next

        Dim groesse As Integer

        Dim Rückgabe As String

        WertLesen = Standardwert 'mit Standardwert füllen
        If Me.m_Pfad = "" Then Exit Function
        If Not System.IO.File.Exists(m_Pfad) Then Exit Function

        ' The API fills this buffer in place, so values longer than BufferSize - 1 characters are
        ' cut off.
        Rückgabe = Space$(BufferSize)  ' Rückgabedatenpuffer 

        'den Wert holen und je nach Puffergröße zurückgeben
        groesse = GetPrivateProfileString(Sektion, Schlüssel,
                                           Standardwert, Rückgabe, BufferSize, Me.m_Pfad)

        ' The API returns the number of characters copied, without the terminating null, so the
        ' padding spaces are dropped here.
        WertLesen = Strings.Left$(Rückgabe, groesse)
        ' A key that is present with an empty value also returns Standardwert.
        If WertLesen = "" Then WertLesen = Standardwert

    End Function

    ''' <summary>
    ''' Textdatei soweit korrigieren, dass die Ini-Datei im UTF-16LE Standard besteht
    ''' Nur damit wird die API -Funktion als Unicode fehlerfrei funktionieren
    ''' </summary>
    Public Function WertSchreiben(ByVal Sektion As String,
                             ByVal Schlüssel As String,
                             ByVal Wert As String) As Boolean

        On Error Resume Next

        WertSchreiben = False

        If Me.m_Pfad = "" Then Exit Function

        ' The file is converted before the first write, since the profile API keeps Unicode text
        ' only in a file that is already UTF-16.
        If Not m_isUnicode Then convertANSI2UNICODE()

        WertSchreiben = WritePrivateProfileString(Sektion, Schlüssel, Wert, Me.m_Pfad) <> 0

    End Function

    ''' <summary>
    ''' Freigeben/löschen eines Schlüsseleintrags
    ''' Wert = Nothing wirft Key-Verweis zum Löschen aus
    ''' </summary>

    Public Function SchlüsselLöschen(ByVal Sektion As String,
                                 ByVal Schlüssel As String) As Boolean

        On Error Resume Next

        SchlüsselLöschen = False

        If m_Pfad = "" Then Exit Function

        ' A Nothing value makes the API delete the key instead of writing it.
        Dim Wert As String = Nothing ' ergibt den Löscheffekt

        Return (WritePrivateProfileString(Sektion, Schlüssel, Wert, Me.m_Pfad)) <> 0

    End Function

    ''' <summary>
    ''' Alle Sektionen aus einer Inidatei auslesen
    ''' und als Stringarray ausgeben
    ''' </summary>
    Public Function SektionenLesen(Optional ByVal BufferSize As Integer = 1024) As String()

        On Error Resume Next

        Dim groesse As Integer

        Dim Liste() As String = "".Split(vbNullChar)
        Dim Rückgabe As String

        If m_Pfad = "" Then Return Liste
        If Not System.IO.File.Exists(m_Pfad) Then Return Liste

        Rückgabe = Space$(BufferSize)

        ' Null section and key names make the API return all section names, each ended by a null,
        ' with an extra null at the end.
        groesse = GetPrivateProfileString(Nothing,
                                               Nothing,
           "", Rückgabe, BufferSize, Me.m_Pfad)

        ' The final nulls leave empty entries after splitting, and callers must skip them.
        Liste = Strings.Left$(Rückgabe, groesse).Split(vbNullChar) ' Rückgabedaten

        Return Liste

    End Function

    ''' <summary>
    ''' Umbenennen einer Sektion in einer Ini-Datei, d.h. die 
    ''' Namen der Sektion neu schreiben
    ''' </summary>
    ''' <remarks>wird in der alten INIdirect über ein SchlüsselLöschen und anschließende 
    ''' Schreiben der ini in memory gemacht. Das kann hier natürlich so nicht gemacht werden, 
    ''' weil in Unicode voll gehanst wird!
    ''' </remarks>
    Public Function SektionRename(ByVal OldSchlüssel As String, _
                                  ByVal NewSchlüssel As String) As Boolean

        On Error Resume Next

        Dim Erfolg As Boolean = False

        If m_Pfad = "" Then Return Erfolg
        If Not System.IO.File.Exists(m_Pfad) Then Return Erfolg
        ' Codierung erzwingen
        If Not m_isUnicode Then convertANSI2UNICODE()

        ' With count -1 and CompareMethod.Text, every "[Old]" is replaced whatever its case, and
        ' this includes matches inside values.
        Call System.IO.File.WriteAllText(Me.m_Pfad, Replace(System.IO.File.ReadAllText(Me.m_Pfad,
                                                            System.Text.Encoding.Unicode),
                                                            "[" & OldSchlüssel & "]", "[" & NewSchlüssel & "]", 1, -1, CompareMethod.Text),
                                                            System.Text.Encoding.Unicode)

        ' True is returned even when no match was found, but not when an error occurred.
        Erfolg = (Err.Number = 0)
        Return Erfolg

    End Function


    ''' <summary>
    ''' Eine Leerzeile am Ende der Sektion einfügen
    ''' </summary>
    Public Function AddEmptyRowAtEnd(ByVal Sektion As String) As Boolean

        On Error Resume Next

        Dim Erfolg As Boolean = False

        If Me.m_Pfad = "" Then Return Erfolg
        ' Codierung erzwingen
        If Not m_isUnicode Then convertANSI2UNICODE()

        ' workaround, add an invisible line (Key = EMPTY) ...

        ' [SECTION]
        ' PP=W:\lmtei.zf

        ' after
        ' [SECTION]
        ' PP=W:\lmtei.zf
    
        ' EMPTY=EMPTY|EMPTY
        Const FakeKey As String = "EMPTY"
        ' The placeholder line written at the end of the section is "EMPTY=EMPTY|EMPTY".
        Const FakeValue As String = FakeKey & "|EMPTY"

        ' The result reflects the placeholder write and its removal.
        Erfolg = WritePrivateProfileString(Sektion, FakeKey, FakeValue, Me.m_Pfad) <> 0

        ' jetzt im file löschen, so das es nicht auf den Monitor kommt ...
        Call System.IO.File.WriteAllText(Me.m_Pfad, Replace(System.IO.File.ReadAllText(Me.m_Pfad,
                                                            System.Text.Encoding.Default),
                                                           FakeKey & "=" & FakeValue, ""),
                                                            System.Text.Encoding.Unicode)
        If Err.Number <> 0 Then Erfolg = False

        Return Erfolg

    End Function

    'Ende AddEmtyRowAtEnd

    Public Function SektionExist(ByVal Sektion As String,
                     Optional ByVal BufferSize As Integer = 1024) As Boolean

        On Error Resume Next

        Dim groesse As Integer

        Dim Liste() As String
        Dim Rückgabe As String

        SektionExist = False

        ' A blank name never matches.
        If Sektion.Trim = "" Then Exit Function

        If m_Pfad = "" Then Exit Function
        If Not System.IO.File.Exists(m_Pfad) Then Exit Function

        Rückgabe = Space$(BufferSize)

        groesse = GetPrivateProfileString(Nothing,
                                               Nothing,
           "", Rückgabe, BufferSize, Me.m_Pfad)

        Liste = Strings.Left$(Rückgabe, groesse).Split(vbNullChar) ' Rückgabedaten

        'Liste abarbeiten
        For i = 0 To UBound(Liste)
            If Liste(i).Trim = "" Then GoTo weiter

            ' Names are compared trimmed and without regard to case.
            If Liste(i).Trim.ToLower = Sektion.Trim.ToLower Then
                Return True
            End If
weiter:
        Next

    End Function

    Public Function SektionGetLines(ByVal Sektion As String,
                     Optional ByVal BufferSize As Integer = 65536) As Array

        On Error Resume Next

        Dim groesse As Integer


        ' The result always holds an empty element at index 0, and the found lines follow from
        ' index 1. A missing path or file returns only that element.
        Dim Liste() As String = New String() {""}
        Dim Zeilen() As String
        Dim Rückgabe As String


        If m_Pfad = "" Then Return Liste
        If Not System.IO.File.Exists(m_Pfad) Then Return Liste

        Rückgabe = Space$(BufferSize)

        ' The section comes back as key=value lines separated by nulls. The return value is the
        ' character count without the final null.
        groesse = GetPrivateProfileSection(Sektion, Rückgabe, BufferSize, Me.m_Pfad)

        Dim Gelesen As Long = BufferSize
        Dim zaehler As Integer
        Dim logline As String

        Zeilen = Rückgabe.Split(vbNullChar)

        If groesse > 0 And groesse <> BufferSize - 2 Then

            Gelesen = BufferSize
            zaehler = 0

            ' Gelesen starts at BufferSize and grows by each line consumed, so the loop ends after
            ' groesse characters. For example, "a=1", null, "b=2", null gives groesse 8; each line
            ' adds 4, and the loop stops at BufferSize + 8.
            Do Until Gelesen >= (BufferSize + groesse)
                logline = Zeilen(zaehler)

                If logline.Length > 0 Then
                    ' The + 1 counts the null that ends each line. Empty entries add nothing, but
                    ' zaehler still moves on.
                    Gelesen += logline.Length + 1

                    'Erkennung, wenn kein Ende der Sektion erkannt worden ist
                    If Left(logline, Len("----------")) = "----------" Then Exit Do

                    ' Comment lines are skipped. Only lines that contain "=" are kept, and they
                    ' are kept trimmed.
                    If logline.Substring(0, 1) = ";" Then GoTo weiter
                    If Trim$(logline) = "" Then GoTo weiter ' Leere Zeile

                    If logline.Contains("=") = True Then
                        ReDim Preserve Liste(UBound(Liste) + 1)
                        Liste(UBound(Liste)) = Trim$(logline)
                    End If
                End If
weiter:
                zaehler += 1
            Loop

        End If

        Return Liste

    End Function

    ''' <summary>
    ''' Komplette Sektion löschen
    ''' </summary>
    Public Function SektionLöschen(ByVal Sektion As String) As Boolean

        On Error Resume Next

        SektionLöschen = False

        If Me.m_Pfad = "" Then Exit Function

        Return DeletePrivateProfileSection(Sektion, 0, 0, Me.m_Pfad) <> 0

    End Function

    ''' <summary>
    ''' Eine Sicherungskopie des Inifiles an
    ''' beliebigem Pfad anlegen
    ''' </summary>
    ''' <param name="ZielDatei">Zielverzeichnis</param>
    Public Function BackupAnlegen(ByVal ZielDatei As String) As Boolean

        On Error Resume Next

        BackupAnlegen = False

        If Me.m_Pfad = "" Then Exit Function

        On Error Resume Next

        ' vorhandene kopie löschen
        If System.IO.File.Exists(ZielDatei) Then System.IO.File.Delete(ZielDatei)
        ' If the old copy cannot be deleted, no copy is made and False is returned.
        If System.IO.File.Exists(ZielDatei) Then Exit Function

        System.IO.File.Copy(Me.m_Pfad, ZielDatei, True)

        ' Success is judged only by the target file existing afterwards.
        If System.IO.File.Exists(ZielDatei) Then BackupAnlegen = True

    End Function

    ''' <summary>
    ''' Inifile im Originalpfad löschen
    ''' falls vorhanden
    ''' </summary>
    Public Function DateiLöschen() As Boolean

        On Error Resume Next

        DateiLöschen = False

        If Me.m_Pfad = "" Then Exit Function

        On Error Resume Next

        If System.IO.File.Exists(Me.m_Pfad) Then System.IO.File.Delete(Me.m_Pfad)
        ' True is also returned when the file never existed.
        If Not System.IO.File.Exists(Me.m_Pfad) Then DateiLöschen = True

    End Function

#End Region

    ''' <summary>
    ''' Returns 1 when the file was created, 2 when it was converted, 0 when it was already UTF-16
    ''' and -1 on an exception. The codes 0, 1 and 2 also set m_isUnicode so later writes skip this
    ''' check.
    ''' </summary>
    Private Function convertANSI2UNICODE() As Integer

        convertANSI2UNICODE = -2

        Try
            If Not System.IO.File.Exists(Me.m_Pfad) Then
                ' An empty file is created with the Unicode encoding so that the API has a UTF-16
                ' file to write into.
                Using iniUnicode As New System.IO.StreamWriter(Me.m_Pfad, True, System.Text.Encoding.Unicode)
                    iniUnicode.Write("")
                    iniUnicode.Close()
                    m_isUnicode = True
                    Return 1
                End Using
            Else
                Dim Unicode As Boolean = True
                ' prüfen ob file im Unicode=UTF-16LE 
                Using iniUnicode As New System.IO.StreamReader(Me.m_Pfad, True)
                    ' CurrentEncoding is only known after a first read, because the byte order
                    ' mark is detected then.
                    iniUnicode.ReadLine()
                    ' Any other detected encoding counts as ANSI and is converted. This includes
                    ' the UTF-8 that the reader reports for files without a byte order mark.
                    If iniUnicode.CurrentEncoding.EncodingName.ToLower <> "Unicode".ToLower Then
                        Unicode = False
                    End If
                End Using

                ' Encoding.Default is the ANSI code page of the system.
                If Unicode = False Then
                    'eigentliche Konvertieroperation f ANSI to UNICODE UTF-16LE
                    Call System.IO.File.WriteAllText(Me.m_Pfad, System.IO.File.ReadAllText(Me.m_Pfad,
                                                            System.Text.Encoding.Default),
                                                            System.Text.Encoding.Unicode)
                    m_isUnicode = True
                    Return 2
                End If
            End If
            m_isUnicode = True
            Return 0
        Catch ex As Exception
            Return -1
        End Try


    End Function

End Class
