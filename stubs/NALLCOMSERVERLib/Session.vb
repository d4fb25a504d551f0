' Stand-in for the CAD program's COM server (type library NALLCOMSERVERLib). The CAD program is
' not rebuilt: its open session is one plain text file, named by the environment variable
' CAD_SESSION, that a person writes by hand (format in the README, sample in session.ini). Without
' that file no CAD program is running, and AllplApplication cannot be created.

Imports System.IO
Imports System.Globalization

''' <summary>
''' One section of the session file: "[Title]", then "key=value" lines in their order. A key may
''' stand more than once (Alteration); comment lines are kept as they are.
''' </summary>
Friend Class SessionSection
    Public Title As String
    Public ReadOnly Lines As New List(Of String())

    Public Sub New(ByVal title As String)
        Me.Title = title
    End Sub

    ''' <summary>Keys match without regard to case.</summary>
    Public Shared Function IsKey(ByVal line As String(), ByVal key As String) As Boolean
        Return line.Length = 2 AndAlso String.Equals(line(0), key, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function Find(ByVal key As String) As String()
        Return Lines.Find(Function(l) IsKey(l, key))
    End Function

    Public Function GetValue(ByVal key As String) As String
        Dim line As String() = Find(key)
        Return If(line Is Nothing, "", line(1))
    End Function

    Public Sub SetValue(ByVal key As String, ByVal value As String)
        Dim line As String() = Find(key)
        If line Is Nothing Then
            Lines.Add({key, value})
        Else
            line(1) = value
        End If
    End Sub

    ''' <summary>The lines whose key starts with prefix, as (rest of the key, value).</summary>
    Public Function WithPrefix(ByVal prefix As String) As List(Of String())
        Return Lines.Where(Function(l) l.Length = 2 AndAlso l(0).StartsWith(prefix, StringComparison.OrdinalIgnoreCase)) _
                    .Select(Function(l) New String() {l(0).Substring(prefix.Length), l(1)}).ToList()
    End Function
End Class

''' <summary>The open session: read from the file on creation, written back by Save.</summary>
Friend Class Session
    Public ReadOnly FilePath As String
    Public ReadOnly Sections As New List(Of SessionSection)

    Public Sub New()
        FilePath = Environment.GetEnvironmentVariable("CAD_SESSION")
        If String.IsNullOrEmpty(FilePath) OrElse Not File.Exists(FilePath) Then
            Throw New Runtime.InteropServices.COMException("No CAD program is running.", &H800401E3)
        End If
        Dim current As New SessionSection("")
        Sections.Add(current)
        For Each raw As String In File.ReadAllLines(FilePath)
            Dim line As String = raw.Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                current = New SessionSection(line.Substring(1, line.Length - 2).Trim())
                Sections.Add(current)
            ElseIf line.Contains("=") AndAlso Not line.StartsWith(";") Then
                current.Lines.Add({line.Substring(0, line.IndexOf("=")).Trim(), line.Substring(line.IndexOf("=") + 1).Trim()})
            ElseIf line <> "" Then
                current.Lines.Add({raw})
            End If
        Next
    End Sub

    Public Sub Save()
        Using writer As New StreamWriter(FilePath, False)
            For Each section As SessionSection In Sections
                If section.Title <> "" Then writer.WriteLine("[" & section.Title & "]")
                For Each line As String() In section.Lines
                    writer.WriteLine(String.Join("=", line))
                Next
                If section.Title <> "" Then writer.WriteLine()
            Next
        End Using
    End Sub

    ''' <summary>The first section of that title; a missing one is added.</summary>
    Public Function Section(ByVal title As String) As SessionSection
        Dim found As SessionSection = Sections.Find(Function(s) String.Equals(s.Title, title, StringComparison.OrdinalIgnoreCase))
        If found Is Nothing Then
            found = New SessionSection(title)
            Sections.Add(found)
        End If
        Return found
    End Function

    Public Function SectionsNamed(ByVal title As String) As List(Of SessionSection)
        Return Sections.FindAll(Function(s) String.Equals(s.Title, title, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Dates stand in the file as yyyy-MM-dd, with HH:mm:ss where the time counts.</summary>
    Public Shared Function ParseDate(ByVal text As String) As Date
        Dim value As Date
        If Date.TryParseExact(text, {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, value) Then Return value
        Return Date.MinValue
    End Function

    Public Shared Function FormatValue(ByVal value As Object) As String
        If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        Return If(value Is Nothing, "", Convert.ToString(value, CultureInfo.InvariantCulture))
    End Function
End Class
