''' <summary>The settings-file classes of 001, and 003's copies.</summary>
Public Class IniTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()

    Private Function FileWith(ParamArray lines As String()) As String
        ' A GUID name keeps the files of one test apart.
        Return WriteLines(Path.Combine(Folder, Guid.NewGuid().ToString("N") & ".ini"), lines)
    End Function

    <Fact>
    Public Sub AnsiValues_WriteReadAndDeleteKey()
        ' The file does not exist yet; the first WertSchreiben creates it.
        Dim ini As New syrora.allSTART.INIansi(Path.Combine(Folder, "new.ini"))

        Assert.Equal("default", ini.WertLesen("Sec", "Key", "default"))
        Assert.True(ini.WertSchreiben("Sec", "Key", "Wert"))
        Assert.True(ini.WertSchreiben("Sec", "Other", "2"))
        ' Spaces around the section name and the case of section and key do not matter. Writing
        ' "key" replaces the "Key" line instead of adding a second one.
        Assert.Equal("Wert", ini.WertLesen(" sec ", "KEY", "default"))
        Assert.True(ini.WertSchreiben("Sec", "key", "Neu"))
        Assert.Equal("Neu", ini.WertLesen("Sec", "Key"))

        Assert.True(ini.SchlüsselLöschen("Sec", "Key"))
        Assert.Equal("default", ini.WertLesen("Sec", "Key", "default"))
        ' Deleting a key removes only its line and leaves the rest of the file as it was.
        Assert.Equal({"[Sec]", "Other=2"}, File.ReadAllLines(ini.Pfad))
    End Sub

    <Fact>
    Public Sub AnsiWertLesen_GivesDefaultForMissingSectionKeyAndEmptyValue()
        ' Spaces around keys and values are trimmed. An empty value counts as absent, and so does
        ' an empty file path.
        Dim ini As New syrora.allSTART.INIansi(FileWith("[S]", "Empty=", " K = v ", "[T]", "K=t"))

        Assert.Equal("v", ini.WertLesen("S", "K", "d"))
        Assert.Equal("t", ini.WertLesen("T", "K", "d"))
        Assert.Equal("d", ini.WertLesen("S", "Empty", "d"))
        Assert.Equal("d", ini.WertLesen("X", "K", "d"))
        Assert.Equal("d", ini.WertLesen("S", "Missing", "d"))
        Assert.Equal("d", New syrora.allSTART.INIansi("").WertLesen("S", "K", "d"))
        ' A buffer size of 4 returns only the first three characters.
        Assert.Equal("abc", ini.WertLesen("S", "Long", "abcdef", 4))
    End Sub

    <Fact>
    Public Sub AnsiSections_ListExistRenameAndDelete()
        Dim ini As New syrora.allSTART.INIansi(FileWith("[A]", "x=1", "", "[B]", "y=2"))

        ' The section list always ends with an empty entry, even for a missing file.
        Assert.Equal({"A", "B", ""}, ini.SektionenLesen())
        Assert.True(ini.SektionExist(" b "))
        Assert.False(ini.SektionExist("C"))
        ' A blank name never matches a section.
        Assert.False(ini.SektionExist(" "))

        Assert.True(ini.SektionRename("B", "C"))
        Assert.True(ini.SektionExist("C"))
        Assert.Equal("2", ini.WertLesen("C", "y"))

        Assert.True(ini.SektionLöschen("A"))
        Assert.Equal({"C", ""}, ini.SektionenLesen())
        ' Without a default, a missing key reads as "".
        Assert.Equal("", ini.WertLesen("A", "x"))
        Assert.Equal({""}, New syrora.allSTART.INIansi(Path.Combine(Folder, "none.ini")).SektionenLesen())
    End Sub

    <Fact>
    Public Sub AnsiSektionGetLines_SkipsCommentsAndStopsAtDashedLine()
        Dim ini As New syrora.allSTART.INIansi(FileWith("[S]", "; comment", "A = 1", "no key", "", "B=2", "----------", "C=3", "[T]", "D=4"))

        ' The lines start with an empty entry. Comments, blank lines and lines without '=' are
        ' skipped, and reading stops at a dashed line.
        Assert.Equal({"", "A = 1", "B=2"}, ini.SektionGetLines("s"))
        Assert.Equal({"", "D=4"}, ini.SektionGetLines("T"))
        Assert.Equal({""}, ini.SektionGetLines("Missing"))
    End Sub

    <Fact>
    Public Sub AnsiAddEmptyRowAtEnd_LeavesEmptyRowAtEndOfSection()
        Dim ini As New syrora.allSTART.INIansi(FileWith("[S]", "A=1", "[T]", "X=1"))

        ' A missing section is created at the end of the file. A key written later goes above the
        ' empty row that closes its section.
        Assert.True(ini.AddEmptyRowAtEnd("S"))
        Assert.True(ini.AddEmptyRowAtEnd("New"))
        Assert.True(ini.WertSchreiben("S", "B", "2"))

        Assert.Equal({"[S]", "A=1", "B=2", "", "[T]", "X=1", "[New]", ""}, File.ReadAllLines(ini.Pfad))
    End Sub

    <Fact>
    Public Sub AnsiFile_BackupAndDelete()
        Dim ini As New syrora.allSTART.INIansi(FileWith("[S]", "A=1"))
        Dim backup As String = WriteLines(Path.Combine(Folder, "backup.ini"), "old")

        ' The backup replaces a file that already has that name.
        Assert.True(ini.BackupAnlegen(backup))
        Assert.Equal(File.ReadAllText(ini.Pfad), File.ReadAllText(backup))

        Assert.True(ini.DateiLöschen())
        Assert.False(File.Exists(ini.Pfad))
        ' Deleting a file that is already gone still counts as success, but backing it up does
        ' not.
        Assert.True(ini.DateiLöschen())
        Assert.False(ini.BackupAnlegen(Path.Combine(Folder, "second.ini")))
    End Sub

    <Fact>
    Public Sub Unicode_FirstWriteConvertsAnsiFileAndKeepsNonAnsiText()
        ' WriteLines produces UTF-8. The first write converts the file to UTF-16LE with a byte
        ' order mark (FF FE) and keeps the text "ä".
        Dim ini As New syrora.allSTART.INIunicode(FileWith("[S]", "A=Wert ä"))

        Assert.True(ini.WertSchreiben("S", "Gruß", "Grüße € 日本"))

        Dim bytes As Byte() = File.ReadAllBytes(ini.Pfad)
        Assert.Equal({CByte(&HFF), CByte(&HFE)}, bytes.Take(2).ToArray())
        Assert.Equal({"[S]", "A=Wert ä", "Gruß=Grüße € 日本"}, File.ReadAllLines(ini.Pfad, Encoding.Unicode))
        Assert.Equal("Wert ä", ini.WertLesen("S", "A"))
        Assert.Equal("Grüße € 日本", ini.WertLesen("S", "gruß"))
        Assert.True(ini.SchlüsselLöschen("S", "A"))
        Assert.Equal("d", ini.WertLesen("S", "A", "d"))
    End Sub

    <Fact>
    Public Sub Unicode_CreatesMissingFileAndWorksOnItsSections()
        Dim ini As New syrora.allSTART.INIunicode(Path.Combine(Folder, "new.ini"))

        ' A missing file is created directly as UTF-16LE.
        Assert.True(ini.WertSchreiben("Straße", "Nr", "1"))
        Assert.True(ini.AddEmptyRowAtEnd("Straße"))
        Assert.True(ini.WertSchreiben("B", "x", "2"))
        Assert.Equal({CByte(&HFF), CByte(&HFE)}, File.ReadAllBytes(ini.Pfad).Take(2).ToArray())
        Assert.Equal({"Straße", "B", ""}, ini.SektionenLesen())
        Assert.True(ini.SektionExist("straße"))
        ' The empty row added above is a blank line, so SektionGetLines skips it.
        Assert.Equal({"", "Nr=1"}, ini.SektionGetLines("Straße"))

        Assert.True(ini.SektionRename("B", "C"))
        Assert.Equal("2", ini.WertLesen("C", "x"))
        Assert.True(ini.SektionLöschen("Straße"))
        Assert.Equal({"C", ""}, ini.SektionenLesen())

        Dim backup As String = Path.Combine(Folder, "copy.ini")
        Assert.True(ini.BackupAnlegen(backup))
        Assert.True(ini.DateiLöschen())
        Assert.Equal("2", New syrora.allSTART.INIunicode(backup).WertLesen("C", "x"))

        ' A rename works on a UTF-8 file that has not yet been converted by a write.
        Dim ansi As New syrora.allSTART.INIunicode(FileWith("[Alt]", "A=Wert ä"))
        Assert.True(ansi.SektionRename("Alt", "Neu"))
        Assert.Equal("Wert ä", ansi.WertLesen("Neu", "A"))
    End Sub

    <Fact>
    Public Sub AllComCopy_ReadsWritesListsAndDeletes()
        Dim ini As New syrora.allCOM.INIansi(FileWith("[allcom]", "ToDo=AllplanBereit", "; c"))

        Assert.Equal("AllplanBereit", ini.WertLesen("ALLCOM", "todo"))
        Assert.True(ini.WertSchreiben("allcom", "result", "true"))
        ' The new key follows the existing one, and the comment line is not listed.
        Assert.Equal({"", "ToDo=AllplanBereit", "result=true"}, ini.SektionGetLines("allcom"))
        Assert.Equal({"allcom", ""}, ini.SektionenLesen())
        Assert.True(ini.SektionExist("ALLCOM"))
        Assert.True(ini.SchlüsselLöschen("allcom", "ToDo"))
        Assert.True(ini.SektionLöschen("allcom"))
        Assert.False(ini.SektionExist("allcom"))
    End Sub

    <Fact>
    Public Sub AllComSektionArray_GivesLinesOfLastHeaderUpToNextHeader()
        ' With two headers that differ only in case, SektionArray returns the lines under the last
        ' one, up to the next header. A missing section gives Nothing.
        Dim ini As New syrora.allCOM.INIansi(FileWith("[S]", "old=1", "[s]", "k=1", "m=2", "[T]", "z=1"))

        Assert.Equal({"k=1", "m=2"}, ini.SektionArray("S"))
        Assert.Equal({"z=1"}, ini.SektionArray("t"))
        Assert.Null(ini.SektionArray("Missing"))
        Assert.Equal({"Grüße=ä"}, New syrora.allCOM.INIansi(FileWith("[Straße]", "Grüße=ä")).SektionArray("straße"))

        Dim unicode As New syrora.allCOM.INIunicode(FileWith("[A]", "x=ä", "[B]"))
        Assert.Equal({"x=ä"}, unicode.SektionArray("a"))
        Assert.True(unicode.SektionRename("A", "C"))
        Assert.Equal("ä", unicode.WertLesen("C", "x"))
    End Sub

    <Fact>
    Public Sub AllComWertArray_FindsKeyInWindowAndMovesStart()
        ' WertArray reads only the array it is given, so the file path plays no part.
        Dim ini As New syrora.allCOM.INIansi("")
        Dim lines As String() = {"a=1", " Name= x ", "b=2", "Name =y", "Name=y", "Name=z"}
        Dim start As Integer = 0

        Assert.Equal("x", ini.WertArray(lines, "name", start, 1, True))
        Assert.Equal(2, start)
        ' With False, start stays at 2.
        Assert.Equal("y", ini.WertArray(lines, "Name", start, 2, False))
        Assert.Equal(2, start)
        Assert.Equal("", ini.WertArray(lines, "Name", start, 0, True))
        Assert.Equal("y", ini.WertArray(lines, "Name", start, 10, True))
        Assert.Equal(5, start)
        Assert.Equal("z", ini.WertArray(lines, "Name", start, 10, True))
        Assert.Equal(6, start)
    End Sub

End Class
