' Provides simple whole-file text reading and writing with a choice between the system ANSI code
' page and UTF-16. Errors are suppressed, so a failed read returns an empty string. Encoding
' detection looks first for a byte-order mark from any registered encoding, and otherwise falls
' back to the default encoding.
Imports System
Imports System.Data
Imports System.Text
Imports System.Windows
Imports System.IO
Imports System.IO.Path
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Permissions

Module _WriteRead

    Public Function txt_ReadAll(ByVal nDatei As String, Optional ByVal UnicodeEncoding As Boolean = False) As String
        On Error Resume Next
        Dim myValue As String = ""

        Dim myEncoding As System.Text.Encoding = System.Text.Encoding.Default 'Default = ANSI
        If UnicodeEncoding = True Then myEncoding = System.Text.Encoding.Unicode 'Unicode
        Dim SR As New StreamReader(nDatei, myEncoding)
        myValue = SR.ReadToEnd() ' liest die gesamte Datei
        SR.Close()
        SR = Nothing
        Return myValue
    End Function

    ''' <summary>
    ''' Always returns an empty string, so callers cannot detect a failed write from the result.
    ''' </summary>
    Public Function txt_WriteAll(ByVal nDatei As String, ByVal nValue As String, ByVal nAppend As Boolean, Optional ByVal UnicodeEncoding As Boolean = False) As String
        On Error Resume Next

        Dim myEncoding As System.Text.Encoding = System.Text.Encoding.Default 'Default = ANSI
        If UnicodeEncoding = True Then myEncoding = System.Text.Encoding.Unicode 'Unicode
        Dim SR As New StreamWriter(nDatei, nAppend, myEncoding)
        SR.Write(nValue)
        SR.Close()
        SR = Nothing
        Return ""
    End Function

    Public Function GetEncodingOfFile(ByVal nFile As String) As System.Text.Encoding

        On Error Resume Next
        Dim myEncoding As System.Text.Encoding = System.Text.Encoding.ASCII
        Dim data As Byte() = IO.File.ReadAllBytes(nFile)

        Dim detectedEncoding As System.Text.Encoding = DetectEncodingFromBom(data)
        If detectedEncoding Is Nothing Then
            ' The reader is never read, so CurrentEncoding is simply the Encoding.Default passed
            ' to its constructor.
            Using Reader As New StreamReader(nFile, System.Text.Encoding.Default) '/Read Encoding
                myEncoding = Reader.CurrentEncoding
            End Using
        Else
            myEncoding = detectedEncoding
        End If
        Return myEncoding
    End Function
    Private Function DetectEncodingFromBom(ByVal data As Byte()) As System.Text.Encoding
        On Error Resume Next
        ' Returns the encoding with the longest preamble that matches, or Nothing.
        Return System.Text.Encoding.GetEncodings().Select(Function(info) info.GetEncoding()).OrderByDescending(Function(enc) enc.GetPreamble().Length).FirstOrDefault(Function(enc) DataStartsWithBom(data, enc))
    End Function
    Private Function DataStartsWithBom(ByVal data As Byte(), ByVal enc As System.Text.Encoding) As Boolean
        On Error Resume Next

        Dim bom As Byte() = enc.GetPreamble()
        ' Encodings without a preamble never match. The length check makes sure Zip compares every
        ' BOM byte rather than stopping early on short data.
        If bom.Length <> 0 AndAlso data.Length >= bom.Length Then
            Return data.Zip(bom, Function(x, y) x = y).All(Function(x) x)
        Else
            Return False
        End If
    End Function
End Module
