''' <summary>
''' Reads and writes single INI values in a file named on each call, through the wide-character
''' Win32 profile functions, and keeps no state between calls. DirectWrite first makes sure the file
''' exists and is stored as UTF-16LE, so that the Unicode API writes Unicode text. DirectRead does
''' no conversion and returns the default when the file is missing.
''' </summary>
Module INIunicodeDirect

    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (
               <MarshalAs(UnmanagedType.LPTStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpKeyName As String,
               <MarshalAs(UnmanagedType.LPTStr)> ByVal lpString As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer

    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (<MarshalAs(UnmanagedType.LPTStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpSchlüsselName As String,
           <MarshalAs(UnmanagedType.LPTStr)> ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer,
           <MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Returns the API result: nonzero on success, and 0 when the write fails or an error is
    ''' skipped by On Error Resume Next.
    ''' </summary>
    Public Function DirectWrite(ByVal nFileName As String, ByVal nSektion As String, ByVal nKey As String, ByVal nValue As String) As Long

        On Error Resume Next

        DirectWrite = 0

        ' es muss eine Dummydatei vorhanden sein, sonst geht das Ändern NICHT
        convertANSI2UNICODE(nFileName)

        DirectWrite = WritePrivateProfileString(nSektion, nKey, nValue, nFileName)

    End Function

    Public Function DirectRead(ByVal nFile As String,
                               ByVal nSektion As String,
                               ByVal nKey As String,
                               Optional ByVal nDefault As String = "",
                               Optional ByVal nBufferSize As Integer = 1024) As String

        Dim Groesse As Integer
        Dim strRetVal As String


        On Error Resume Next

        DirectRead = nDefault ' als default setzen, falls keine datei

        If Not System.IO.File.Exists(nFile) Then Exit Function

        strRetVal = Space$(nBufferSize)

        ' The API returns the number of characters copied, without the terminating null, so Left$
        ' cuts off the space padding. For example, the value "abc" in a 1024-space buffer gives
        ' Groesse 3 and the result "abc".
        Groesse = GetPrivateProfileString(nSektion, nKey, nDefault, strRetVal, nBufferSize, nFile)

        DirectRead = Left$(strRetVal, Groesse)

    End Function

    ''' <summary>
    ''' Returns 1 when it created an empty file, 2 when it converted the file, 0 when the file was
    ''' already Unicode, and -1 on an exception.
    ''' </summary>
    Private Function convertANSI2UNICODE(ByVal nFile As String) As Integer

        convertANSI2UNICODE = -2

        Try
            If Not System.IO.File.Exists(nFile) Then
                Using iniUnicode As New System.IO.StreamWriter(nFile, True, System.Text.Encoding.Unicode)
                    iniUnicode.Write("")
                    iniUnicode.Close()
                    Return 1
                End Using
            Else
                Dim Unicode As Boolean = True
                ' prüfen ob file im Unicode=UTF-16LE 
                Using iniUnicode As New System.IO.StreamReader(nFile, True)
                    ' The reader detects the encoding from the byte order mark only after a read.
                    ' A file without a byte order mark therefore counts as not Unicode.
                    iniUnicode.ReadLine()
                    If iniUnicode.CurrentEncoding.EncodingName.ToLower <> "Unicode".ToLower Then
                        Unicode = False
                    End If
                End Using

                If Unicode = False Then
                    'eigentliche Konvertieroperation f ANSI to UNICODE UTF-16LE
                    Call System.IO.File.WriteAllText(nFile, System.IO.File.ReadAllText(nFile,
                                                            System.Text.Encoding.Default),
                                                            System.Text.Encoding.Unicode)
                    Return 2
                End If
            End If

            Return 0
        Catch ex As Exception
            Return -1
        End Try


    End Function

End Module
