''' <summary>The starter program (002) on a stand-in installation, and INIRegistry.</summary>
Public Class StarterTests

    ''' <summary>
    ''' The trailing backslash lets hive prefix, this path and "win32" or "win64" join into one
    ''' path, which TypeLibKeys then splits into segments.
    ''' </summary>
    Friend Const TypeLib As String = "TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\"

    ''' <summary>The ten keys, as hive folder and key path, that must hold the DLL path.</summary>
    Friend Shared ReadOnly TypeLibKeys As String()() = (
        From hive In {"ClassesRoot\", "ClassesRoot\Wow6432Node\", "LocalMachine\SOFTWARE\Classes\", "LocalMachine\SOFTWARE\Classes\Wow6432Node\", "LocalMachine\SOFTWARE\Wow6432Node\Classes\"}
        From bits In {"win32", "win64"}
        Select (hive & TypeLib & bits).Split("\"c)).ToArray()

    ''' <summary>A registry folder and a folder with the stand-in program installed by its script.</summary>
    Friend Shared Function Install(ByRef registry As String) As String
        ' Each call makes a new registry folder, so tests never share registry state.
        registry = NewFolder()
        Dim target As String = Path.Combine(NewFolder(), "cad")
        Dim info As New ProcessStartInfo("sh", """" & Path.Combine(RepoRoot, "stubs", "cadinstall", "install.sh") & """ """ & target & """") With {.UseShellExecute = False}
        ' The install script's registry writes go to the new folder rather than to a shared one.
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = registry
        ' Waiting for the script to end ensures the installed files exist before the caller uses
        ' the target.
        WaitForEnd(Process.Start(info))
        Return target
    End Function

    Friend Shared Function StartStarter(ByVal registry As String) As Process
        Return Start(Path.Combine(AppFolder("002_syroraallSTART"), "allSTART.exe"), "", New Dictionary(Of String, String) From {{"MONO_REGISTRY_PATH", registry}}, True)
    End Function

    ''' <summary>The default value of a key in Mono's registry files, or Nothing.</summary>
    Friend Shared Function DefaultValue(ByVal registry As String, ByVal key As String()) As String
        ' Only the first segment keeps its case; the rest are lowercased. Example:
        ' {"ClassesRoot","Wow6432Node","TypeLib",…,"win32"} gives
        ' registry/ClassesRoot/wow6432node/typelib/…/win32/values.xml.
        Dim file As String = Path.Combine({registry, key(0)}.Concat(key.Skip(1).Select(Function(k) k.ToLowerInvariant())).Concat({"values.xml"}).ToArray())
        If Not IO.File.Exists(file) Then Return Nothing
        ' The default value is the value element with an empty name attribute; FirstOrDefault
        ' yields Nothing when the key has none.
        Return Xml.Linq.XDocument.Load(file).Root.Elements("value").Where(Function(v) v.Attribute("name").Value = "").Select(Function(v) v.Value).FirstOrDefault()
    End Function

    <Fact>
    Public Sub Starter_RegistersTypeLibraryAndStartsProgram()
        Dim registry As String = Nothing
        Dim target As String = Install(registry)

        WaitForEnd(StartStarter(registry))

        ' For a target of "/tmp/a/cad" this traces to "/" & "tmp" & "/a/cad" &
        ' "\NemAll_AllplanComServer10.dll", i.e. the target path with a backslash before the file
        ' name.
        Dim dll As String = "/" & target.Split("/"c)(1) & target.Substring(target.IndexOf("/"c, 1)) & "\NemAll_AllplanComServer10.dll"
        For Each key As String() In TypeLibKeys
            Assert.Equal(dll, DefaultValue(registry, key))
        Next
        Dim log As String = Path.Combine(target, "started.log")
        ' The launched program runs on after the starter ends, so the log is polled every 100 ms
        ' for up to 20 seconds; if it never appears, ReadAllText throws and the test fails.
        Dim deadline As Date = Now.AddSeconds(20)
        While Not File.Exists(log) AndAlso Now < deadline
            Threading.Thread.Sleep(100)
        End While
        Assert.Contains("started with:", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub Registry_CreatesQueriesListsAndDeletesKeysAndValues()
        Dim reg As New syrora.allSTART.INIRegistry
        Dim machine As syrora.allSTART.INIRegistry.ERegistryPossibleRoots = syrora.allSTART.INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE
        Const Key As String = "SOFTWARE\syrora\Test"

        ' On a missing key, QueryValue returns the given default and QueryAllValues returns False.
        Assert.False(reg.DoesKeyExist(machine, Key))
        Assert.Equal("none", reg.QueryValue(machine, Key, "Text", "none"))
        Assert.False(reg.QueryAllValues(machine, Key, New List(Of String), New List(Of String)))

        Assert.True(reg.CreateKey(machine, Key & "\Child"))
        Assert.True(reg.CreateValue(machine, Key, "Text", "Wert"))
        Assert.True(reg.CreateValue(machine, Key, "Bytes", New Byte() {1, 2, 3}))
        Assert.True(reg.CreateValue(machine, Key, "Number", 42))
        ' 5000000000 is beyond the Integer range; it is read back as the string "5000000000".
        Assert.True(reg.CreateValue(machine, Key, "Big", 5000000000L))
        ' Below the root folder, only the hive folder keeps its case; each key segment is stored
        ' lowercased.
        Assert.True(File.Exists(Path.Combine(RegistryFolder, "LocalMachine", "software", "syrora", "test", "values.xml")))

        Assert.Equal("Wert", reg.QueryValue(machine, Key, "Text", ""))
        Assert.Equal(New Byte() {1, 2, 3}, reg.QueryValue(machine, Key, "Bytes", New Byte() {}))
        Assert.Equal(42, reg.QueryValue(machine, Key, "Number", 0))
        Assert.Equal("5000000000", reg.QueryValue(machine, Key, "Big", ""))
        ' The XorX_LOCAL_MACHINE root reads the same stored value as HKEY_LOCAL_MACHINE.
        Assert.Equal("Wert", reg.QueryValue(syrora.allSTART.INIRegistry.ERegistryPossibleRoots.XorX_LOCAL_MACHINE, Key, "Text", ""))

        Dim names As New List(Of String), values As New List(Of String)
        Assert.True(reg.QueryAllValues(machine, Key, names, values))
        ' Both lists are sorted before comparing, so the order in which names are listed does not
        ' matter.
        Assert.Equal({"Text", "Bytes", "Number", "Big"}.OrderBy(Function(n) n), names.OrderBy(Function(n) n))
        Assert.Equal("Wert", values(names.IndexOf("Text")))
        ' The child name is lowercased before comparing, since the stored folder name is
        ' lowercase.
        Assert.Equal({"child"}, reg.GetAllChildSubKeys(machine, Key).Select(Function(k) k.ToLowerInvariant()))

        Assert.True(reg.DeleteValue(machine, Key, "Text"))
        Assert.Equal("none", reg.QueryValue(machine, Key, "Text", "none"))
        ' While Child still exists, DeleteKey without the extra flag must throw; passing True
        ' removes the key together with its child.
        Assert.ThrowsAny(Of Exception)(Function() reg.DeleteKey(machine, Key))
        Assert.True(reg.DeleteKey(machine, Key, True))
        Assert.False(reg.DoesKeyExist(machine, Key))
        ' Listing the children of a deleted key gives an empty result rather than an exception.
        Assert.Empty(reg.GetAllChildSubKeys(machine, Key))
    End Sub

End Class
